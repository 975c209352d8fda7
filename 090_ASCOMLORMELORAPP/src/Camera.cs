using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.LORMELOR.APP;
using ASCOM.LORMELOR.APP.Properties;
using ASCOM.LORMELOR.APP.Utils;
using ASCOM.Utilities;
using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Forms;
using System.IO;
using nom.tam.fits;
using nom.tam.util;
using ASCOM.LORMELOR.APP.UI;
using System.Configuration;

namespace ASCOM.LORMELOR.APP
{
    //
    // Your driver's DeviceID is ASCOM.LORMELOR.APP.Camera
    //
    // The Guid attribute sets the CLSID for ASCOM.LORMELOR.APP.Camera
    // The ClassInterface/None attribute prevents an empty interface called
    // _LORMELOR.APP from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Camera Driver for LORMELOR.APP.
    /// </summary>
    [Guid("9d287c2a-15c3-4c83-a17b-4882ee476e84")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Camera : ICameraV2
    {
        #region Internals
        internal static string driverID = "ASCOM.LORMELOR.APP.Camera";
        private static string driverDescription = "LORMELOR.APP";

        internal MainWindow UI;
        internal Thread UiTh;

        internal static DriverAccess.Camera MainCamera;
        internal static DriverAccess.Camera SecondCamera;
        internal static bool IsDithering = false;

        #endregion

        #region Variables

        private bool connectedState; // Is the camera connected?
        // Private variables to hold standard properties
        private Util utilities;
        private AstroUtils astroUtilities;

        /// <summary>
        /// Private variable to hold the trace logger
        /// </summary>
        internal static TraceLogger tl;

        /// <summary>
        /// Private variable to hold the camera's state engine
        /// </summary>
        internal CameraStates cameraState;
        internal bool NewExposureStarted;

        private System.Timers.Timer exposureTimer;
        
        private bool imageReady;
        private int[,] imageArray;
        private object[,] imageArrayVariant;

        private int[,,] imageArrayColour;
        private object[,,] imageArrayVariantColour;

        #endregion

        /// <summary>
        /// Initializes a new instance of the <see cref="Camera"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Camera()
        {
            tl = new TraceLogger("LORMELOR.APP"); 
            ReadProfile(); // Read device configuration from the ASCOM Profile store

            tl.LogMessage("Camera", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object
            CallingProcess = Process.GetCurrentProcess().ProcessName;
            tl.LogMessage("Camera", "Completed initialisation");

            tl.LogMessage("Camera", "Platform Version: " + utilities.PlatformVersion);
            tl.LogMessage("Camera", "Windows Version: " + Environment.OSVersion.VersionString);
            tl.LogMessage("Camera", $"Driver version: {System.Reflection.Assembly.GetExecutingAssembly().GetName().Version}");
            tl.LogMessage("Camera", "Calling process Name: " + CallingProcess);
            tl.LogMessage("Camera", "Path to configuration file: " + ConfigurationManager.OpenExeConfiguration(ConfigurationUserLevel.PerUserRoamingAndLocal).FilePath);
            tl.LogMessage("Camera", "Selected Model: " + Settings.Default.Model);
        }


        //
        // PUBLIC COM INTERFACE ICameraV2 IMPLEMENTATION
        //

        #region Common properties and methods.
        
        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// </summary>
        public void SetupDialog()
        {
            // This message is only informational; the dialog still opens, and settings are saved
            // on OK even while connected.
            if (IsConnected)
            {
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK");
            }

            using (SetupDialogForm F = new SetupDialogForm())
            {
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }

        }

        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// After Dispose, tl is null, so any later call that logs through it throws
        /// NullReferenceException.
        /// </summary>
        public void Dispose()
        {
            // Clean up the tracelogger and util objects
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        
        public bool Connected
        {
            get
            {
                tl.LogMessage("Connected Get", IsConnected.ToString());
                return IsConnected;
            }
            set
            {
                try
                {
                    tl.LogMessage("Connected Set", value.ToString());
                    if (value == connectedState)
                    {
                        tl.LogMessage("Connected Set", "Already connected");
                        return;
                    }
                    if (!value)
                    {
                        tl.LogMessage("Connected Set", "Hiding UI - UI is nothing " + (UI == null).ToString());

                        if (UiTh != null)
                        {
                            tl.LogMessage("Connected Set", "Sending close command to UI");
                            // The close request is marshalled through the window's Dispatcher
                            // because a WPF window may only be touched from the thread that
                            // created it.
                            UI?.Dispatcher.Invoke(() => 
                            { 
                                UI.Close(); 
                            });
                            tl.LogMessage("Connected Set", "Waiting for UI to close");
                            // UI becomes null only in UiThread's finally block, after ShowDialog
                            // returns. This loop therefore polls every 100 ms until the window has
                            // actually closed.
                            while (UI != null) 
                            {
                                tl.LogMessage("Connected Set", "Waiting for UI to close");
                                System.Threading.Thread.Sleep(100);
                            }
                            tl.LogMessage("Connected Set", "UI closed");
                            tl.LogMessage("Connected Set", "Closing UI thread");
                            // Thread.Abort is only reached after the window has closed and
                            // UiThread has left ShowDialog.
                            UiTh.Abort();
                        }

                        tl.LogMessage("Connected Set", "UI is nothing " + (UI == null).ToString());
                        tl.LogMessage("Connected Set", "UI thread is nothing " + (UI == null).ToString());

                        tl.LogMessage("Connected Set", "Disconnecting");
                        try
                        {
                            // The second camera is disconnected before the main one. Any exception
                            // from either camera is logged and swallowed, and in that case
                            // connectedState stays true.
                            if (SecondCamera != null)
                            {
                                SecondCamera.Connected = false;
                                SecondCamera.Dispose();
                            }
                            MainCamera.Connected = false;
                            MainCamera.Dispose();
                            connectedState = false;
                        }
                        catch (Exception ex) 
                        {
                            tl.LogMessage("Connected Set", ex.ToString()); 
                        }
                        return;
                    }
                    // The setup dialog is shown before connecting when no main driver has been
                    // chosen, and always when the host process is named SharpCap.
                    if (String.IsNullOrEmpty(Settings.Default.MainDriverId) || CallingProcess == "SharpCap") 
                    {
                        tl.LogMessage("Connected Set", "Showing Setup Dialog");
                        SetupDialog();
                    }
                    tl.LogMessage("Connected Set", "Selected Main ASCOM Camera Driver: " + Settings.Default.MainDriverId);
                    // A new DriverAccess.Camera is created on every connect. The static MainCamera
                    // field is shared by all instances of this class.
                    MainCamera = new DriverAccess.Camera(Settings.Default.MainDriverId);
                    tl.LogMessage("Connected Set", "Connecting Main Camera");
                    MainCamera.Connected = true;
                    tl.LogMessage("Connected Set", "Main Camera driver info: " + MainCamera.DriverInfo);

                    tl.LogMessage("Connected Set", "Starting UI thread");
                    // The UI thread is created only if no window exists yet. The loop below blocks
                    // until UiThread has assigned UI, or until that thread has ended without a window.
                    if (UI == null)
                    {
                        tl.LogMessage("Connected Set", "Start waiting for UI form to be created");
                        UiTh = new Thread(UiThread);
                        // As a background thread, the UI thread does not keep the host process
                        // alive after the last foreground thread ends.
                        UiTh.IsBackground = true;
                        UiTh.SetApartmentState(ApartmentState.STA);
                        UiTh.Start();
                        tl.LogMessage("Connected Set", "UI thread started OK");
                        while (UI == null && UiTh.IsAlive)
                        {
                            tl.LogMessage("Connected Set", "Waiting for UI to be created");
                            System.Threading.Thread.Sleep(100);
                        }
                        if (UI == null) throw new InvalidOperationException("The main window could not be created");
                        tl.LogMessage("Connected Set", "UI created OK");
                    }
                    tl.LogMessage("Connected Set", "Showing UI - UI is nothing " + (UI == null).ToString());
                    // When the host is named SharpCap, connecting always takes an extra 5 seconds
                    // before it reports connected.
                    if (CallingProcess == "SharpCap")
                    {
                        System.Threading.Thread.Sleep(5000);
                    }

                    // connectedState is set only after every step above succeeds. If any step
                    // throws, the catch below shows a message box and the driver stays
                    // disconnected without rethrowing.
                    connectedState = true;
                }
                catch (Exception ex)
                {
                    System.Windows.MessageBox.Show(ex.Message, "ERROR");
                    tl.LogMessageCrLf("Connected Set", "Exception: " + ex.ToString());
                    tl.LogMessageCrLf("Connected Set", "Inner Exception: " + ex.InnerException?.ToString());
                }
            }


        }

        public string Description
        {
            get
            {
                tl.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = "LORMELOR.APP Version: " + string.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                LogMessage("InterfaceVersion Get", "2");
                return Convert.ToInt16("2");
            }
        }

        public string Name
        {
            get
            {
                string name = "LORMELOR.APP";
                tl.LogMessage("Name Get", name);
                return name;
            }
        }

        #endregion

        #region ICamera Implementation

        /// <summary>
        /// Aborts the current exposure, if any, and returns the camera to Idle state.
        /// Raises an error if the camera is not already exposing and waiting to download an image.
        /// AbortExposure must only abort the exposure; it must not download the image and 
        /// ImageReady must remain False after this method has been called. This method may 
        /// return immediately if an exposure is not in progress. In this case, no error shall be raised.
        /// </summary>
        public void AbortExposure()
        {
            CheckConnected("Can't abort exposure when not connected");
            // When the second camera is focused, both it and the main camera must support
            // aborting, or the method throws before any camera is touched.
            if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera && SecondCamera.CanAbortExposure == false)
            {
                tl.LogMessage("AbortExposure", $"CanAbortExposure is false");
                throw new MethodNotImplementedException("AbortExposure");
            }
            if(MainCamera.CanAbortExposure == false)
            {
                tl.LogMessage("AbortExposure", $"CanAbortExposure is false");
                throw new MethodNotImplementedException("AbortExposure");
            }
            tl.LogMessage("AbortExposure", "start");
            tl.LogMessage("AbortExposure", $"{cameraState}");
            switch (cameraState)
            {
                // The waiting, exposing, reading and download states abort the exposure. An error
                // state throws, and idle returns without doing anything.
                case CameraStates.cameraWaiting:
                case CameraStates.cameraExposing:
                case CameraStates.cameraReading:
                case CameraStates.cameraDownload:
                    // The timer is stopped before the cameras abort, so the elapsed handler cannot
                    // start a download for an aborted exposure.
                    exposureTimer.Enabled = false;
                    MainCamera.AbortExposure();
                    if(SecondCamera != null)
                    {
                        SecondCamera.AbortExposure();
                    }
                    cameraState = CameraStates.cameraIdle;
                    imageReady = false;
                    // The skip-dither flag is cleared so that the next completed exposure dithers
                    // normally.
                    UI.DitheringTempDisabled = false;
                    ExposureActive = false;
                    MainWindow.logger.Info("Exposure aborted");
                    tl.LogMessage("AbortExposure", "done");
                    return;
                case CameraStates.cameraError:
                    tl.LogMessage("AbortExposure", "Camera Error");
                    throw new InvalidOperationException("AbortExposure not possible because of an error");

                case CameraStates.cameraIdle:
                default:
                    tl.LogMessage("AbortExposure", "done");
                    return;
            }
        }

        /// <summary>
        /// Returns X offset of Bayer matrix, as defined in <see cref="SensorType"/>.
        /// </summary>
        public short BayerOffsetX
        {
            get
            {
                // When the second camera is both connected and focused, reads and most writes go
                // to it; otherwise they go to the main camera. This same selection is repeated in
                // the properties that follow.
                short ret = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.BayerOffsetX : MainCamera.BayerOffsetX;
                tl.LogMessage("BayerOffsetX Get", $"{ret}");
                return ret;
            }
        }

        /// <summary>
        /// Returns Y offset of Bayer matrix, as defined in <see cref="SensorType"/>.
        /// </summary>
        public short BayerOffsetY
        {
            get
            {
                short ret = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.BayerOffsetY : MainCamera.BayerOffsetY;
                tl.LogMessage("BayerOffsetY Get", $"{ret}");
                return ret;
            }
        }
        /// <summary>
        /// Returns the current X binning value
        /// </summary>
        public short BinX
        {
            get
            {
                short ret = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.BinX : MainCamera.BinX;
                tl.LogMessage("BinY Get", $"{ret}");
                return ret;
            }
            set
            {
                tl.LogMessage("BinX Set", $"{value}");
                if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    SecondCamera.BinX = value;
                }
                else
                {
                    MainCamera.BinX = value;
                }
            }
        }

        /// <summary>
        /// Returns the current Y binning value
        /// </summary>
        public short BinY
        {
            get
            {
                short ret = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.BinY : MainCamera.BinY;
                tl.LogMessage("BinY Get", $"{ret}");
                return ret;
            }
            set
            {
                tl.LogMessage("BinY Set", $"{value}");
                if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    SecondCamera.BinY = value;
                }
                else
                {
                    MainCamera.BinY = value;
                }
            }
        }

        /// <summary>
        /// Returns the current CCD temperature in degrees Celsius.
        /// </summary>
        public double CCDTemperature
        {
            get
            {
                double cCDTemperature = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CCDTemperature : MainCamera.CCDTemperature;

                tl.LogMessage("CCDTemperature Get", $"{cCDTemperature}");
                return cCDTemperature;
            }
        }

        /// <summary>
        /// Returns the current camera operational state.
        /// </summary>
        public CameraStates CameraState
        {
            get
            {
                tl.LogMessage("CameraState Get", $"{cameraState}");
                return cameraState;
            }
        }

        /// <summary>
        /// Returns the width of the CCD chip in unbinned pixels.
        /// </summary>
        public int CameraXSize
        {
            get
            {
                int cameraXSize = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CameraXSize : MainCamera.CameraXSize;
                tl.LogMessage("CameraXSize Get", $"{cameraXSize}");
                return cameraXSize;
            }
        }

        /// <summary>
        /// Returns the height of the CCD chip in unbinned pixels.
        /// </summary>
        public int CameraYSize
        {
            get
            {
                int cameraYSize = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CameraYSize : MainCamera.CameraYSize;
                tl.LogMessage("CameraYSize Get", $"{cameraYSize}");
                return cameraYSize;
            }
        }

        /// <summary>
        /// Returns true if the camera can abort exposures; false if not.
        /// </summary>
        public bool CanAbortExposure
        {
            get
            {
                bool canAbortExposure = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CanAbortExposure : MainCamera.CanAbortExposure;
                tl.LogMessage("CanAbortExposure Get", $"{canAbortExposure}");
                return canAbortExposure;
            }
        }

        /// <summary>
        /// Returns a flag showing whether this camera supports asymmetric binning
        /// </summary>
        public bool CanAsymmetricBin
        {
            get
            {
                bool canAsymmetricBin = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CanAsymmetricBin : MainCamera.CanAsymmetricBin;
                tl.LogMessage("CanAsymmetricBin Get", $"{canAsymmetricBin}");
                return canAsymmetricBin;
            }
        }

        /// <summary>
        /// Returns true if the camera supports (has) a fast readout mode
        /// </summary>
        public bool CanFastReadout
        {
            get
            {
                bool canFastReadout = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CanFastReadout : MainCamera.CanFastReadout;
                tl.LogMessage("CanFastReadout Get", $"{canFastReadout}");
                return canFastReadout;
            }
        }

        /// <summary>
        /// Returns a flag indicatig whether this camera can measure its cooler power.
        /// </summary>
        public bool CanGetCoolerPower
        {
            get
            {
                bool canGetCoolerPower = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CanGetCoolerPower : MainCamera.CanGetCoolerPower;
                tl.LogMessage("CanGetCoolerPower Get", $"{canGetCoolerPower}");
                return canGetCoolerPower;
            }
        }

        /// <summary>
        /// Returns true if the camera supports pulse guiding via <see cref="PulseGuide(GuideDirections, int)"/>.
        /// </summary>
        public bool CanPulseGuide
        {
            get
            {
                bool canPulseGuide = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CanPulseGuide : MainCamera.CanPulseGuide;
                tl.LogMessage("CanPulseGuide Get", $"{canPulseGuide}");
                return canPulseGuide;
            }
        }

        /// <summary>
        /// Returns true if the camera supports setting of its cooler temperature via <see cref="SetCCDTemperature"/>.
        /// </summary>
        public bool CanSetCCDTemperature
        {
            get
            {
                bool canSetCCDTemperature = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CanSetCCDTemperature : MainCamera.CanSetCCDTemperature;
                tl.LogMessage("CanSetCCDTemperature Get", $"{canSetCCDTemperature}");
                return canSetCCDTemperature;
            }
        }

        /// <summary>
        /// Returns true if the camera can stop an exposure that is in progress.
        /// </summary>
        public bool CanStopExposure
        {
            get
            {
                bool canStopExposure = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CanStopExposure : MainCamera.CanStopExposure;
                tl.LogMessage("CanStopExposure Get", $"{canStopExposure}");
                return canStopExposure;
            }
        }

        /// <summary>
        /// Turns on and off the camera cooler. True = cooler on, False = cooler off.
        /// Can return True if cooler has been turned off while in temperature hold mode, see Remarks.
        /// <see cref="CCDTemperature"/>
        /// </summary>
        public bool CoolerOn
        {
            get
            {
                bool coolerOn = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CoolerOn : MainCamera.CoolerOn;
                tl.LogMessage("CoolerOn Get", $"{coolerOn}");
                return coolerOn;
            }
            set
            {
                tl.LogMessage("CoolerOn Set", $"{value}");
                MainWindow.logger.Info("Main Camera Cooler turned on");
                // The cooler, gain, fast-readout and temperature setters also apply the value to
                // the second camera whenever it is connected, even when it is not focused.
                MainCamera.CoolerOn = value;
                if (Settings.Default.ConnectSecondCamera)
                {
                    MainWindow.logger.Info("Second Camera Cooler turned on");
                    SecondCamera.CoolerOn = value;
                }
            }
        }

        /// <summary>
        /// Returns the present cooler power level in percent.
        /// </summary>
        public double CoolerPower
        {
            get
            {
                double coolerPower = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.CoolerPower : MainCamera.CoolerPower;
                tl.LogMessage("CoolerPower Get", $"{coolerPower}");
                return coolerPower;
            }
        }

        /// <summary>
        /// Returns the gain of the camera in photoelectrons per A/D unit.
        /// </summary>
        public double ElectronsPerADU
        {
            get
            {
                double electronsPerADU = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.ElectronsPerADU : MainCamera.ElectronsPerADU;
                tl.LogMessage("ElectronsPerADU Get", $"{electronsPerADU}");
                return electronsPerADU;
            }
        }

        /// <summary>
        /// Returns the maximum exposure time supported by <see cref="StartExposure(double, bool)"/>.
        /// </summary>
        public double ExposureMax
        {
            get
            {
                double exposureMax = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.ExposureMax : MainCamera.ExposureMax;
                tl.LogMessage("ExposureMax Get", $"{exposureMax}");
                return exposureMax;
            }

        }

        /// <summary>
        /// Returns the Minimium exposure time in seconds that the camera supports through <see cref="StartExposure(double, bool)"/>.
        /// </summary>
        public double ExposureMin
        {
            get
            {
                double exposureMin = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.ExposureMin : MainCamera.ExposureMin;
                tl.LogMessage("ExposureMin Get", $"{exposureMin}");
                return exposureMin;
            }
        }


        /// <summary>
        /// Returns the smallest increment in exposure time supported by <see cref="StartExposure(double, bool)"/>.
        /// </summary>
        public double ExposureResolution
        {
            get
            {
                double exposureResolution = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.ExposureResolution : MainCamera.ExposureResolution;
                tl.LogMessage("ExposureResolution Get", $"{exposureResolution}");
                return exposureResolution;
            }
        }

        /// <summary>
        /// Gets and sets the fast readout mode of the camera.
        /// </summary>
        public bool FastReadout
        {
            get
            {
                bool fastReadout = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.FastReadout : MainCamera.FastReadout;
                tl.LogMessage("FastReadout Get", $"{fastReadout}");
                return fastReadout;
            }
            set
            {
                tl.LogMessage("FastReadout Set", $"{value}");
                MainCamera.FastReadout = value;
                if (Settings.Default.ConnectSecondCamera)
                {
                    SecondCamera.FastReadout = value;
                }
            }
        }

        /// <summary>
        /// Reports the full well capacity of the camera in electrons, at the current camera settings (binning, SetupDialog settings, etc.).
        /// </summary>
        public double FullWellCapacity
        {
            get
            {
                double fullWellCapacity = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.FullWellCapacity : MainCamera.FullWellCapacity;
                tl.LogMessage("FullWellCapacity Get", $"{fullWellCapacity}");
                return fullWellCapacity;
            }
        }

        /// <summary>
        /// Gets and sets the camera's gain. 
        /// </summary>
        public short Gain
        {
            get
            {
                short gain = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.Gain : MainCamera.Gain;
                tl.LogMessage("Gain Get", $"{gain}");
                return gain;
            }
            set
            {
                tl.LogMessage("Gain Set", $"{value}");
                MainCamera.Gain = value;
                if (Settings.Default.ConnectSecondCamera)
                {
                    SecondCamera.Gain = value;
                }
            }
        }

        /// <summary>
        /// Maximum value of <see cref="Gain" />.
        /// </summary>
        public short GainMax
        {
            get
            {
                short gainMax = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.GainMax : MainCamera.GainMax;
                tl.LogMessage("GainMax Get", $"{gainMax}");
                return gainMax;
            }
        }

        /// <summary>
        /// Minimum value of <see cref="Gain" />.
        /// </summary>
        public short GainMin
        {
            get
            {
                short gainMin = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.GainMin : MainCamera.GainMin;
                tl.LogMessage("GainMin Get", $"{gainMin}");
                return gainMin;
            }
        }

        /// <summary>
        /// List of Gain names supported by the camera.
        /// </summary>
        public ArrayList Gains
        {
            get
            {
                ArrayList gains = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.Gains : MainCamera.Gains;
                tl.LogMessage("Gains Get", $"{gains}");
                return gains;
            }
        }

        /// <summary>
        /// Returns a flag indicating whether this camera has a mechanical shutter.
        /// </summary>
        public bool HasShutter
        {
            get
            {
                bool hasShutter = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.HasShutter : MainCamera.HasShutter;
                tl.LogMessage("HasShutter Get", $"{hasShutter}");
                return hasShutter;
            }
        }

        /// <summary>
        /// Returns the current heat sink temperature (called "ambient temperature" by some manufacturers) in degrees Celsius.
        /// </summary>
        public double HeatSinkTemperature
        {
            get
            {
                double heatSinkTemperature = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.HeatSinkTemperature : MainCamera.HeatSinkTemperature;
                tl.LogMessage("HeatSinkTemperature Get", $"{heatSinkTemperature}");
                return heatSinkTemperature;
            }
        }

        /// <summary>
        /// Returns the downloaded image as an integer array.
        /// </summary>
        public Object ImageArray
        {
            get
            {
                if (!imageReady)
                {
                    tl.LogMessage("ImageArray Get", "Throwing InvalidOperationException because of a call to ImageArray before the first image has been taken!");
                    throw new InvalidOperationException("Call to ImageArray before the first image has been taken!");
                }
                tl.LogMessage("ImageArray Get", "");
                MainWindow.logger.Info("Exposure finished");

                return imageArray;
            }
        }

        /// <summary>
        /// Returns a variant of safearray variants
        /// </summary>
        public Object ImageArrayVariant
        {
            get
            {
                if (!imageReady)
                {
                    tl.LogMessage("ImageArrayVariant Get", "Throwing InvalidOperationException because of a call to ImageArrayVariant before the first image has been taken!");
                    throw new InvalidOperationException("Call to ImageArrayVariant before the first image has been taken!");
                }

                tl.LogMessage("ImageArrayVariaint Get", "");
                // Each call builds a new object array boxing every pixel, keeping the dimensions
                // of imageArray. The cost is proportional to the pixel count on every read.
                imageArrayVariant = new object[imageArray.GetLength(0), imageArray.GetLength(1)];
                for (int i = 0; i < imageArray.GetLength(1); i++)
                {
                    for (int j = 0; j < imageArray.GetLength(0); j++)
                    {
                        imageArrayVariant[j, i] = imageArray[j, i];
                    }
                }

                return imageArrayVariant;
            }
        }

        /// <summary>
        /// Returns flag indicating whether the image is ready to be downloaded from the camera.
        /// </summary>
        public bool ImageReady
        {
            get
            {
                tl.LogMessage("ImageReady Get", imageReady.ToString());
                // The imageReady value is logged before the connection check, so the log records
                // it even when the call then throws NotConnectedException.
                CheckConnected("Can not download image when camera is not connected.");
                return imageReady;
            }
        }

        /// <summary>
        /// Returns a flag indicating whether a pulse guide is in progress.
        /// </summary>
        public bool IsPulseGuiding
        {
            get
            {
                bool isPulseGuiding = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.IsPulseGuiding : MainCamera.IsPulseGuiding;
                tl.LogMessage("IsPulseGuiding Get", $"{isPulseGuiding}");
                return isPulseGuiding;
            }
        }

        /// <summary>
        /// Reports the actual exposure duration in seconds (i.e. shutter open time).
        /// </summary>
        public double LastExposureDuration
        {
            get
            {
                if (!imageReady)
                {
                    tl.LogMessage("LastExposureDuration Get", "Throwing InvalidOperationException because of a call to LastExposureDuration before the first image has been taken!");
                    throw new InvalidOperationException("Call to LastExposureDuration before the first image has been taken!");
                }
                double lastExposureDuration = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.LastExposureDuration : MainCamera.LastExposureDuration;
                tl.LogMessage("LastExposureDuration Get", lastExposureDuration.ToString());
                return lastExposureDuration;
            }
        }

        /// <summary>
        /// Reports the actual exposure start in the FITS-standard CCYY-MM-DDThh:mm:ss[.sss...] format.
        /// </summary>
        public string LastExposureStartTime
        {
            get
            {
                if (!imageReady)
                {
                    tl.LogMessage("LastExposureStartTime Get", "Throwing InvalidOperationException because of a call to LastExposureStartTime before the first image has been taken!");
                    throw new InvalidOperationException("Call to LastExposureStartTime before the first image has been taken!");
                }

                string lastExposureStartTime = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.LastExposureStartTime : MainCamera.LastExposureStartTime;

                tl.LogMessage("LastExposureStartTime Get", $"{lastExposureStartTime}");
                return lastExposureStartTime;
            }
        }

        /// <summary>
        /// Reports the maximum ADU value the camera can produce.
        /// </summary>
        public int MaxADU
        {
            get
            {
                int maxADU = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.MaxADU : MainCamera.MaxADU;

                tl.LogMessage("MaxADU Get", $"{maxADU}");
                return maxADU;
            }
        }

        /// <summary>
        /// Returns the maximum allowed binning for the X camera axis.
        /// </summary>
        public short MaxBinX
        {
            get
            {
                short MaxBinX = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.MaxBinX : MainCamera.MaxBinX;
                tl.LogMessage("MaxBinX Get", $"{MaxBinX}");
                return MaxBinX;
            }
        }

        /// <summary>
        /// Returns the maximum allowed binning for the Y camera axis.
        /// </summary>
        public short MaxBinY
        {
            get
            {
                short MaxBinY = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.MaxBinY : MainCamera.MaxBinY;
                tl.LogMessage("MaxBinY Get", $"{MaxBinY}");
                return MaxBinY;
            }
        }

        /// <summary>
        /// Sets/Returns the camera horizontal subframe size.
        /// </summary>
        public int NumX
        {
            get
            {
                int NumX = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.NumX : MainCamera.NumX;
                tl.LogMessage("NumX Get", $"{NumX}");
                return NumX;
            }
            set
            {
                if(Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    SecondCamera.NumX = value;
                    tl.LogMessage("NumX set", $"{value}");
                }
                else
                {
                    MainCamera.NumX = value;
                    tl.LogMessage("NumX set", $"{value}");
                }

            }
        }

        /// <summary>
        /// Sets/Returns the camera vertical subframe size.
        /// </summary>
        public int NumY
        {
            get
            {
                int NumY = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.NumY : MainCamera.NumY;
                tl.LogMessage("NumY Get", $"{NumY}");
                return NumY;
            }
            set
            {
                if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    SecondCamera.NumY = value;
                    tl.LogMessage("NumX set", $"{value}");
                }
                else
                {
                    MainCamera.NumY = value;
                    tl.LogMessage("NumY set", $"{value}");
                }
            }
        }

        /// <summary>
        /// Returns the progress of the current exposure, in percent.
        /// </summary>
        public short PercentCompleted
        {
            get
            {
                short percentCompleted = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.PercentCompleted : MainCamera.PercentCompleted;
                tl.LogMessage("PercentCompleted Get", $"{percentCompleted}");
                return percentCompleted;
            }
        }

        /// <summary>
        /// Returns the size of the CCD camera's pixels in microns.
        /// </summary>
        public double PixelSizeX
        {
            get
            {
                double pixelSizeX = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.PixelSizeX : MainCamera.PixelSizeX;

                tl.LogMessage("PixelSizeX Get", pixelSizeX.ToString());
                return pixelSizeX;
            }
        }

        /// <summary>
        /// Returns the camera's vertical pixel size in μm.
        /// </summary>
        public double PixelSizeY
        {
            get
            {
                double pixelSizeY = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.PixelSizeY : MainCamera.PixelSizeY;

                tl.LogMessage("PixelSizeY Get", pixelSizeY.ToString());
                return pixelSizeY;
            }
        }
        /// <summary>
        /// Activates the Camera's mount control sytem to instruct the mount to move (slew) in a particular direction for a fixed period of time
        /// </summary>
        /// <param name="Direction">The direction in which the guide-rate motion is to be made</param>
        /// <param name="Duration">The duration of the guide-rate motion(milliseconds)</param>
        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            tl.LogMessage("PulseGuide", $"Direction: {Direction}, Duration: {Duration}");
            if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
            {
                SecondCamera.PulseGuide(Direction, Duration);
            }
            else
            {
                MainCamera.PulseGuide(Direction, Duration);
            }
        }

        /// <summary>
        /// Gets and sets the camera readout mode as an index into the array <see cref="ReadoutModes">ReadoutModes</see>
        /// </summary>
        public short ReadoutMode
        {
            get
            {

                short readoutMode = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.ReadoutMode : MainCamera.ReadoutMode;
                tl.LogMessage("ReadoutMode Get", $"{readoutMode}");
                return readoutMode;
            }
            set
            {
                tl.LogMessage("ReadoutMode Set", $"{value}");
                // When the second camera is connected but not focused, it receives the readout
                // mode as well as the main camera, so its ReadoutModes list needs the same index.
                if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    SecondCamera.ReadoutMode = value;
                }
                else
                {
                    if (Settings.Default.ConnectSecondCamera)
                    {
                        SecondCamera.ReadoutMode = value;
                    }
                    MainCamera.ReadoutMode = value;
                }
            }
        }

        /// <summary>
        /// This property provides an array of strings, each of which describes an available readout mode of the camera. At least one string must be present in the list.
        /// </summary>
        public ArrayList ReadoutModes
        {
            get
            {
                ArrayList readoutModes = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.ReadoutModes : MainCamera.ReadoutModes;
                tl.LogMessage("ReadoutModes Get", $"{readoutModes}");
                return readoutModes;
            }
        }

        /// <summary>
        /// Camera's sensor name.
        /// </summary>
        public string SensorName
        {
            get
            {
                string sensorName = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.SensorName : MainCamera.SensorName;

                tl.LogMessage("SensorName Get", $"{sensorName}");
                return sensorName;
            }
        }

        /// <summary>
        /// Returns a value indicating whether the sensor is monochrome, or what Bayer matrix it encodes.
        /// </summary>
        public SensorType SensorType
        {
            get
            {
                try
                {
                    tl.LogMessage("SensorType", $"MainCamera Sensor type: {MainCamera.SensorType}");
                    SensorType sensorType = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.SensorType : MainCamera.SensorType;

                    tl.LogMessage("SensorType Get", sensorType.ToString());
                    return sensorType;
                }
                catch { return SensorType.Monochrome; }
            }
        }

        /// <summary>
        /// Get or Set the CCD Temperature Setpoint
        /// <see cref="CoolerOn"/>
        /// </summary>
        public double SetCCDTemperature
        {
            get
            {
                double setCCDTemperature = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? SecondCamera.SetCCDTemperature : MainCamera.SetCCDTemperature;
                tl.LogMessage("SetCCDTemperature Set", $"{setCCDTemperature}");
                return setCCDTemperature;
            }
            set
            {
                tl.LogMessage("SetCCDTemperature Set", $"{value}");
                if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    MainWindow.logger.Info("Second Camera: Set CCD Temperature to {0}", value);
                    SecondCamera.SetCCDTemperature = value;
                }
                else
                {
                    if (Settings.Default.ConnectSecondCamera)
                    {
                        MainWindow.logger.Info("Second Camera: Set CCD Temperature to {0}", value);
                        SecondCamera.SetCCDTemperature = value;
                    }
                        MainWindow.logger.Info("Main Camera: Set CCD Temperature to {0}", value);
                        MainCamera.SetCCDTemperature = value;
                }
            }
        }

        /// <summary>
        /// Starts an exposure. Use <see cref="ImageReady"/> to check when the exposure is complete.
        /// </summary>
        /// <param name="Duration">Duration of exposure in seconds</param>
        /// <param name="Light"><see langword="true"/> if the exposure is a light frame, <see langword="false" /> if it is a dark frame.</param>
        public void StartExposure(double Duration, bool Light)
        {
            // A second StartExposure while one is active returns silently rather than throwing.
            // The request is dropped, and the caller still sees the earlier exposure's state.
            if(ExposureActive)
            {
                // The return here skips all validation and the change of state.
                return;
            }
            tl.LogMessage("StartExposure", $"Duration {Duration}s, Light {Light}");
            MainWindow.logger.Info($"Start Exposure, Duration {Duration}s, Light {Light}");
            tl.LogMessage("StartExposure", $"Check if camera is connected: {IsConnected}");

            if (Light)
            {
                // Duration is checked against the limits only for light frames; dark frames accept
                // any duration.
                if (Duration > ExposureMax || Duration < ExposureMin)
                {
                    tl.LogMessage("StartExposure", $"Incorrect exposure Duration {Duration}");
                    throw new ASCOM.InvalidValueException("StartExposure Duration", Duration.ToString(CultureInfo.InvariantCulture), string.Format(CultureInfo.InvariantCulture, "{0} to {1}", ExposureMax, ExposureMin));
                }
            }
            if (BinX > MaxBinX || BinX < 1)
            {
                tl.LogMessage("StartExposure", $"Incorrect BinX {BinX}");
                throw new ASCOM.InvalidValueException("StartExposure BinX", BinX.ToString(CultureInfo.InvariantCulture), string.Format(CultureInfo.InvariantCulture, "1 to {0}", MaxBinX));
            }
            if (BinY > MaxBinY || BinY < 1)
            {
                tl.LogMessage("StartExposure", $"Incorrect BinY {BinY}");
                throw new ASCOM.InvalidValueException("StartExposure BinY", BinY.ToString(CultureInfo.InvariantCulture), string.Format(CultureInfo.InvariantCulture, "1 to {0}", MaxBinY));
            }
            // The subframe start and size are in binned pixels, so they are multiplied by the bin
            // factor before comparing with the unbinned sensor size. For example, with CameraXSize
            // 4000 and BinX 2, StartX 100 with NumX 1900 gives 4000, which is accepted.
            if (StartX < 0 || StartX * BinX > CameraXSize)
            {
                tl.LogMessage("StartExposure", $"Incorrect Start X {StartX}");
                throw new ASCOM.InvalidValueException("StartExposure StartX", StartX.ToString(CultureInfo.InvariantCulture), string.Format(CultureInfo.InvariantCulture, "0 to {0}", CameraXSize / BinX));
            }
            if (StartY < 0 || StartY * BinY > CameraYSize)
            {
                tl.LogMessage("StartExposure", $"Incorrect Start Y {StartY}");
                throw new ASCOM.InvalidValueException("StartExposure StartX", StartY.ToString(CultureInfo.InvariantCulture), string.Format(CultureInfo.InvariantCulture, "0 to {0}", CameraYSize / BinY));
            }
            if (NumX < 1 || ((NumX + StartX) * BinX) > CameraXSize)
            {
                tl.LogMessage("StartExposure", $"Incorrect Num X {NumX}");
                throw new ASCOM.InvalidValueException("StartExposure NumX", NumX.ToString(CultureInfo.InvariantCulture), string.Format(CultureInfo.InvariantCulture, "1 to {0}", CameraXSize / BinX));
            }
            if (NumY < 1 || (NumY + StartY) * BinY > CameraYSize)
            {
                tl.LogMessage("StartExposure", $"Incorrect Num Y {NumY}");
                throw new ASCOM.InvalidValueException("StartExposure NumY", NumY.ToString(CultureInfo.InvariantCulture), string.Format(CultureInfo.InvariantCulture, "1 to {0}", CameraYSize / BinY));
            }

            cameraState = CameraStates.cameraExposing;
            // Exposures shorter than the SkipDithering setting mark dithering as temporarily
            // disabled. Dither then clears the flag and returns without counting the frame. For
            // example, with SkipDithering = 5, a 2 s exposure skips dithering and a 10 s exposure
            // does not.
            UI.DitheringTempDisabled = Duration < Settings.Default.SkipDithering;
            imageReady = false;
            NewExposureStarted = true;
            ExposureActive = true;

            // When the second camera is focused, only it is exposed. Otherwise the second camera,
            // if connected, starts before the main camera.
            if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
            {
                tl.LogMessage("StartExposure", "Focus second camera");
                SecondCamera.StartExposure(Duration, Light);
            }
            else
            {
                if (Settings.Default.ConnectSecondCamera)
                {
                    tl.LogMessage("StartExposure", "Forwarding StartExposure to second camera");
                    SecondCamera.StartExposure(Duration, Light);
                }
                tl.LogMessage("StartExposure", "Forwarding StartExposure to main camera");
                MainCamera.StartExposure(Duration, Light);
            }


            // The timer and its handler are created once and reused for later exposures, so the
            // handler is attached only once.
            if (exposureTimer == null)
            {
                tl.LogMessage("StartExposure", "Initialize exposure timer");
                exposureTimer = new System.Timers.Timer();
                exposureTimer.Elapsed += new System.Timers.ElapsedEventHandler(ExposureTimer_Elapsed);
            }

            tl.LogMessage("StartExposure", "Set exposure timer");
            // The timer interval is in milliseconds and is clamped to at least 1, because
            // System.Timers.Timer rejects an interval of zero. For example, a 0.0004 s exposure
            // truncates to 0 ms and becomes 1 ms, and 2.5 s becomes 2500 ms.
            exposureTimer.Interval = Math.Max((int)(Duration * 1000.0), 1);
            tl.LogMessage("StartExposure", "Start exposure timer");
            exposureTimer.Enabled = true;
            tl.LogMessage("StartExposure", "Exposure started");
        }

        /// <summary>
        /// Sets/Returns the camera subframe X axis start position.
        /// </summary>
        public int StartX
        {
            get
            {
                if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    var startX = SecondCamera.StartX;
                    tl.LogMessage("StartX Get", $"{startX}");
                    return startX;
                }
                else
                {
                    var startX = MainCamera.StartX;
                    tl.LogMessage("StartX Get", $"{startX}");
                    return startX;
                }
            }
            set
            {
                if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    SecondCamera.StartX = value;
                }
                else
                {
                    MainCamera.StartX = value;
                }
                tl.LogMessage("StartX Set", $"{value}");
            }
        }

        /// <summary>
        /// Sets/Returns the camera subframe Y axis start position.
        /// </summary>
        public int StartY
        {
            get
            {
                if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    var startY = SecondCamera.StartY;
                    tl.LogMessage("StartY Get", $"{startY}");
                    return startY;
                }
                else
                {
                    var startY = MainCamera.StartY;
                    tl.LogMessage("StartY Get", $"{startY}");
                    return startY;
                }
            }
            set
            {
                if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera)
                {
                    SecondCamera.StartY = value;
                }
                else
                {
                    MainCamera.StartY = value;
                }
                tl.LogMessage("StartY set", $"{value}");
            }
        }

        /// <summary>
        /// Stops the current exposure, if any, and returns the camera to Idle state.
        /// Raises an error if the camera is not exposing, or if camera exposure can not be stopped. Only supported when <see cref="CanStopExposure" /> is true.
        /// StopExposure must terminate the exposure and download an image, i.e. <see cref="ImageReady"/> becomes true;
        /// this allows script clients to perform exposures of a predetermined duration, then abort and download a partial exposure at any time. 
        /// This method may return immediately if an exposure is not in progress. In this case, no error shall be raised.
        /// </summary>
        public void StopExposure()
        {
            CheckConnected("Can't stop exposure when not connected");
            // StopExposure checks CanAbortExposure, not CanStopExposure, on both cameras.
            if (Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera && SecondCamera.CanAbortExposure == false)
            {
                tl.LogMessage("StopExposure", $"CanStopExposure is false");
                throw new MethodNotImplementedException("StopExposure");
            }
            if (MainCamera.CanAbortExposure == false)
            {
                tl.LogMessage("StopExposure", $"CanStopExposure is false");
                throw new MethodNotImplementedException("StopExposure");
            }
            tl.LogMessage("StopExposure", $"{cameraState}");
            MainWindow.logger.Info("Exposure stopped");

            // Stopping an active exposure downloads and dithers on the caller's thread, then
            // reports the image ready. An idle camera returns without doing anything, and an error
            // state throws.
            switch (cameraState)
            {
                case CameraStates.cameraWaiting:
                case CameraStates.cameraExposing:
                case CameraStates.cameraReading:
                case CameraStates.cameraDownload:
                    // The timer is stopped so that the elapsed handler does not download the same
                    // frame a second time.
                    exposureTimer.Enabled = false;
                    MainCamera.StopExposure();
                    if(SecondCamera != null)
                    {
                        SecondCamera.StopExposure();
                    }
                    MainWindow.logger.Info("Downloading Image");
                    DownloadImage();
                    Dither();
                    MainWindow.logger.Info("Image ready");
                    imageReady = true;
                    cameraState = CameraStates.cameraIdle;
                    imageReady = true;
                    ExposureActive = false;
                    return;
                case CameraStates.cameraIdle:
                    return;
                case CameraStates.cameraError:
                default:
                    tl.LogMessage("StopExposure", "Not exposing");
                    throw new InvalidOperationException("StopExposure not possible if not exposing");
            }
        }

        private string _CallingProcess;
        private string CallingProcess
        {
            get { return _CallingProcess; }
            set
            {
                _CallingProcess = value;
            }
        }

        /// <summary>
        /// This dithers once every DitherParams.period frames, and only when the guider is
        /// connected and DitherParams.enable equals 255. If the guider is disconnected, the frame
        /// count resets to zero.
        /// </summary>
        private void Dither()
        {
            // The temporary-disable flag applies to one frame only. It is cleared here and the
            // frame is not counted toward the dither period.
            if(UI.DitheringTempDisabled)
            {
                UI.DitheringTempDisabled = false;
                return;
            }
            if (UI.DeviceConnected)
            {
                if (UI.DitherParams.enable == 255)
                {
                    MainWindow.ImageCounter++;
                    // For example, with period = 3, the counter goes 1, 2, 3; the third frame
                    // dithers and the counter resets to 0.
                    if (MainWindow.ImageCounter >= UI.DitherParams.period)
                    {
                        tl.LogMessage("Dither", "Dithering started");
                        UI.Dither();
                        // SettleGuiding runs synchronously after Dither, so this method does not
                        // return until the settle step completes.
                        UI.SettleGuiding(Settings.Default.Settle);
                        tl.LogMessage("Dither", "Dithering completed");

                        MainWindow.ImageCounter = 0;
                    }
                }
            }
            else
            {
                MainWindow.ImageCounter = 0;
            }
        }

        private void DownloadImage()
        {
            tl.LogMessage("DownloadImage", "Started");

            // The cast to int[,] requires the focused camera to deliver a 32-bit two-dimensional
            // array. Any other element type throws InvalidCastException here, before imageReady is
            // set.
            imageArray = Settings.Default.ConnectSecondCamera && Settings.Default.FocusSecondCamera ? (int[,])SecondCamera.ImageArray : (int[,])MainCamera.ImageArray;

            if (Settings.Default.ConnectSecondCamera)
            {
                tl.LogMessage("DownloadImage", "Writing FITS file");
                // The FITS file is written on a thread-pool task, so the "Done writing FITS file"
                // log below only marks that the task was queued. A failure inside WriteFits is not
                // seen here and does not affect the exposure result.
                Task.Run(() => WriteFits(SecondCamera.ImageArray, SecondCamera.MaxADU));
                tl.LogMessage("DownloadImage", "Done writing FITS file");
            }

            tl.LogMessage("DownloadImage", "Completed");
        }

        private bool _ExposureActive;
        private bool ExposureActive
        {
            get { return _ExposureActive; }
            set
            {
                _ExposureActive = value;
            }
        }


        /// <summary>
        /// This handler runs on a thread-pool thread when the exposure time has passed. It waits
        /// for image data, downloads it, and may dither before reporting ImageReady, so the client
        /// sees ImageReady only after the guider has settled.
        /// </summary>
        private void ExposureTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {

            tl.LogMessage("ExposureTimer", "Exposure Timer elapsed");
            MainWindow.logger.Info("Exposure Time elapsed");
            // The timer is disabled first so that the handler fires only once per exposure.
            exposureTimer.Enabled = false;
            cameraState = CameraStates.cameraDownload;
            if (UI.ExposureRunning)
            {
                UI.ExposureRunning = false;
            }
            Stopwatch sw = new Stopwatch();
            tl.LogMessage("ExposureTimer", "Starting stopwatch for measuring download times");
            sw.Start();

            if (Settings.Default.ConnectSecondCamera)
            {
                tl.LogMessage("ExposureTimer", "Waiting for Main camera and Second camera to report ImageReady");
                // With a second camera connected this loop waits until every exposing camera
                // reports ImageReady; the main camera is not exposed when the second is focused.
                while ((!Settings.Default.FocusSecondCamera && MainCamera.ImageReady == false) || SecondCamera.ImageReady == false)
                {
                    Thread.Sleep(100);
                }
            }
            else
            {
                tl.LogMessage("ExposureTimer", "Waiting for Main camera to report ImageReady");
                while (MainCamera.ImageReady == false)
                {
                    Thread.Sleep(100);
                }
            }

            sw.Stop();

            tl.LogMessage("ExposureTimer", "Image ready");
            tl.LogMessage("ExposureTimer", $"Time elapsed: {sw.ElapsedMilliseconds}ms");

            tl.LogMessage("ExposureTimer", "Downloading Image");
            MainWindow.logger.Info("Downloading Image");
            sw.Restart();
            DownloadImage();
            sw.Stop();
            tl.LogMessage("ExposureTimer", $"Time elapsed: {sw.ElapsedMilliseconds}ms");

            tl.LogMessage("ExposureTimer", "Start dithering");
            sw.Restart();
            // Dither is called before imageReady is set, so any dither and settle time adds to the
            // time before the client can read the frame.
            Dither();
            sw.Stop();

            tl.LogMessage("ExposureTimer", "Dithering completed");

            tl.LogMessage("ExposureTimer", $"Time elapsed: {sw.ElapsedMilliseconds}ms");

            MainWindow.logger.Info("Image ready");
            // imageReady is set before cameraState returns to idle, so a client polling ImageReady
            // can see true while CameraState still reports cameraDownload.
            imageReady = true;
            ExposureActive = false;
            cameraState = CameraStates.cameraIdle;
            tl.LogMessage("ExposureTimer", "Done downloading Image");
        }



        #endregion

        #region Private properties and methods

        // -------------
        // UI Thread
        // -------------

        private void UiThread()
        {
            // The window is shown modally, so this thread stays in ShowDialog until the window
            // closes. The finally block then nulls UI, and the connect and disconnect loops depend
            // on that.
            if (UI == null)
            {
                try
                {
                    UI = new MainWindow(tl);

                    tl.LogMessage("UiThread", "UI form is nothing " + (UI == null).ToString());
                    if (UI != null)
                    {
                        UI.ShowDialog();
                    }
                    return;
                }
                catch (Exception ex)
                {
                    System.Windows.MessageBox.Show(ex.ToString());
                    tl.LogMessage("UiThread", "Exception: " + ex.ToString());
                    // After the error is shown and logged, the thread ends with UI null, which
                    // ends the connect loop.
                }
                finally
                {
                    UI = null;
                }
            }

        }

        /// <summary>
        /// This converts the raw image to a FITS HDU. Rectangular arrays are rotated clockwise and
        /// turned into jagged arrays first, while arrays of arrays are passed through unchanged.
        /// The file is named from the local time to the second, so two frames written within the
        /// same second target the same path, and FileMode.Create overwrites the earlier file.
        /// </summary>
        private static void WriteFits(object RawImage, int MaxADU)
        {
            BasicHDU imageHDU;
            Fits fits;
            if (ArrayFuncs.IsArrayOfArrays(RawImage) == false)
            {
                // The dispatch is on the runtime type name, so only these rectangular element
                // types are accepted. Any other type throws FitsException.
                switch (RawImage.GetType().ToString())
                {
                    case "System.Int16[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((short[,])RawImage)));
                        break;
                    case "System.Int32[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((int[,])RawImage)));
                        break;
                    case "System.Int64[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((long[,])RawImage)));
                        break;
                    case "System.Single[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((float[,])RawImage)));
                        break;
                    case "System.Double[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((double[,])RawImage)));
                        break;
                    case "System.Boolean[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((bool[,])RawImage)));
                        break;
                    case "System.Byte[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((byte[,])RawImage)));
                        break;
                    case "System.SByte[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((sbyte[,])RawImage)));
                        break;
                    case "System.Char[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((char[,])RawImage)));
                        break;
                    case "System.UInt16[,]":
                        imageHDU = FitsFactory.HDUFactory(ArrayConverter.ToJaggedArray(ArrayRotator.Clockwise((ushort[,])RawImage)));
                        break;
                    default:
                        throw new FitsException("Invalid Object Type for FITS data: " + RawImage.GetType().ToString());
                }
            }
            else
            {
                imageHDU = FitsFactory.HDUFactory(RawImage);
            }

            fits = new Fits();

            fits.AddHDU(imageHDU);
            // FolderPath comes from the settings and is combined with the timestamp file name. The
            // directory is not created here.
            var bdc = new BufferedDataStream(new FileStream(Path.Combine(Settings.Default.FolderPath, DateTime.Now.ToString("yyyy-MM-dd_HH-mm-ss") + ".fits"), FileMode.Create));

            fits.Write(bdc);
            bdc.Flush();
            bdc.Close();
        }

        /// <summary>
        /// The rotation maps src[c, r] to dest[cols - 1 - r, c] and swaps the dimensions. For
        /// example, a 2×3 source gives a 3×2 result.
        /// </summary>
        private static object[,] RotateArrayClockwise(object[,] src)
        {
            int rows = src.GetUpperBound(0) + 1;
            // +1 b/c GetUpperBound()==0 based
            int cols = src.GetUpperBound(1) + 1;
            object[,] dest = new object[cols, rows];
            for (int rowSrc = 0; rowSrc < cols; rowSrc++)
                for (int colSrc = 0; colSrc < rows; colSrc++)
                {
                    int rowDest = colSrc;
                    int colDest = cols - (rowSrc + 1);
                    dest[colDest, rowDest] = src[colSrc, rowSrc];
                }
            return dest;
        }

        /// <summary>
        /// The rows are copied in reverse order, so row 0 of the result is the last source row; the
        /// columns keep their order. The count is upper bound + 1, which assumes a lower bound of
        /// zero.
        /// </summary>
        private static object[][] ToJaggedArray123(object[,] twoDimensionalArray)
        {
            int rowsFirstIndex = twoDimensionalArray.GetLowerBound(0);
            int rowsLastIndex = twoDimensionalArray.GetUpperBound(0);
            int numberOfRows = rowsLastIndex + 1;

            int columnsFirstIndex = twoDimensionalArray.GetLowerBound(1);
            int columnsLastIndex = twoDimensionalArray.GetUpperBound(1);
            int numberOfColumns = columnsLastIndex + 1;

            object[][] jaggedArray = new object[numberOfRows][];

            int i = 0;
            for (int rows = rowsLastIndex; rows >= rowsFirstIndex; rows--)
            {
                jaggedArray[i] = new object[numberOfColumns];

                for (int columns = columnsLastIndex; columns >= columnsFirstIndex; columns--)
                {
                    jaggedArray[i][columns] = twoDimensionalArray[rows, columns];
                }
                i++;
            }
            return jaggedArray;
        }

        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered. 
        //
        /// <summary>
        /// Register or unregister the driver with ASCOM. This is harmless if the driver is already registered/unregistered.
        /// </summary>
        /// <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
        private static void RegUnregASCOM(bool bRegister)
        {
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Camera";
                if (bRegister)
                {
                    P.Register(Camera.driverID, Camera.driverDescription);
                }
                else
                {
                    P.Unregister(Camera.driverID);
                }
            }
        }

        /// <summary>
        /// This function registers the driver with the ASCOM Chooser and
        /// is called automatically whenever this class is registered for COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is successfully built.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During setup, when the installer registers the assembly for COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually register a driver with ASCOM.
        /// </remarks>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            Camera.RegUnregASCOM(true);
        }

        /// <summary>
        /// This function unregisters the driver from the ASCOM Chooser and
        /// is called automatically whenever this class is unregistered from COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is cleaned or prior to rebuilding.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During uninstall, when the installer unregisters the assembly from COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually unregister a driver from ASCOM.
        /// </remarks>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            Camera.RegUnregASCOM(false);
        }

        #endregion

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                tl.LogMessage("Not Connected", message);
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
            }
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            // message is a composite format string, so a literal brace in it must be doubled or
            // string.Format throws.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        #endregion
    }
}
