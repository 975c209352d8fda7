/*
 * Wraps a camera behind the ASCOM ICameraV2 interface, passing each property and method through to
 * a GenCamera instance, here a CameraAVT, created in the constructor. The camera's parameter
 * object a_CameraParameters is the shared state: binning, area of interest, gain and exposure
 * limits are read from it, and the area-of-interest setters write into it. Connecting opens device
 * 0 and resets binning, area of interest and gain, and StartExposure then pushes the stored area
 * of interest and exposure time before one grab. Grab events raised by the camera move the public
 * State field through exposing, reading, downloading, idle and error. COM registration hooks add
 * the driver to the ASCOM profile store and remove it.
 */
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Linq;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.IO;
using System.Reflection;

namespace ASCOM.AVT
{
    //
    // Your driver's DeviceID is ASCOM.AVT.Camera
    //
    // The Guid attribute sets the CLSID for ASCOM.AVT.Camera
    // The ClassInterface/None attribute prevents an empty interface called
    // _AVT from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Camera Driver for AVT.
    /// </summary>
    [Guid("5956b74c-3a23-499e-ad83-49c2bdfe65cc")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Camera : ICameraV2
    {
        /// <summary>
        /// Private variable for this class is ID.
        /// </summary>
        private static string driverID = "ASCOM.AVT.Camera";
        private static string driverDescription = "ASCOM Camera Driver for AVT.";

        /// <summary>
        /// Number of 32-bit integers in one license record, which is also the number of decimal
        /// digits in the key rebuilt from it.
        /// </summary>
        private const int KEY_SIZE = 8;

        /// <summary>
        /// The only link to the hardware; every property below reads or writes through this object
        /// and its a_CameraParameters.
        /// </summary>
        private GenCamera Cameras;
        private string CameraName;
        private string CameraModel;
        private string Serial;
        /// <summary>
        /// Gates StartExposure: when false, a message box is shown instead of a grab. The
        /// constructor sets it to true.
        /// </summary>
        private bool License;
        /// <summary>
        /// Set only after OneShot returns without throwing; until then LastExposureDuration throws
        /// ValueNotSetException.
        /// </summary>
        private bool HasExposed;

        private Camera_settings_Form Settings;
        /// <summary>
        /// Written by the event callbacks below and by Connected, and returned as-is by
        /// CameraState, so it only changes when one of those runs.
        /// </summary>
        public CameraStates State;
        /// <summary>
        /// Camera constructor.
        /// </summary>
        public Camera()
        {
            // Enumeration failures are caught and reported but do not stop construction, so a
            // driver object exists even with no camera attached.
            try
            {
                Cameras = new CameraAVT();
                List<DeviceEnumeratorAVT.Device> EnumeratedDevices = DeviceEnumeratorAVT.EnumerateDevices();
                // With an empty list the name, model and serial fields stay null; the model-based
                // lookups further down read CameraModel.
                if (EnumeratedDevices.Count == 0)
                    MessageBox.Show("No AVT camera detected", "Error on Camera instanciation");
                else
                {
                    // With several devices the fields end up holding the last device in the list,
                    // while Connected opens device index 0.
                    foreach (DeviceEnumeratorAVT.Device Device in EnumeratedDevices)
                    {
                        CameraName = Device.Name;
                        CameraModel = Device.Model;
                        Serial = Device.Serial;
                        System.Console.WriteLine("Enumaratd devices : " + CameraName + " - " + CameraModel + " " + Serial);
                    }
                }
            }
            catch (Exception e)
            {
                ShowException(e, (Cameras.GetLastErrorMessage() + " Constructor"));
                MessageBox.Show("Error in camera enumeration", "AVT enumeration error");
            }
            // Initial state is set after enumeration, whether or not it succeeded.
            License = true;
            State = CameraStates.cameraIdle;
            try
            {
                // Subscribing the callbacks here ties the camera's grab events to the State field
                // for the life of this object.
                Cameras.GrabTimeOutEvent += OnGrabTimeOutEventCallback;
                Cameras.GrabErrorEvent += OnGrabErrorEventCallback;
                Cameras.GrabbingStartedEvent += OnGrabbingStartedEventCallback;
                Cameras.ImageReadyEvent += OnImageReadyEventCallback;
                Cameras.LostFrameEvent += OnLostFrameEventCallback;
                Cameras.ExceptionEvent += OnCameraExceptionEventCallback;
                // optional events
                Cameras.CameraReadingEvent += OnCamerareadingEventCallback;
                Cameras.CameraDownloadingEvent += OnCameraDownloadingEvent;
            }
            catch (Exception e)
            {
                ShowException(e, (Cameras.GetLastErrorMessage() + " Camera event registration"));
            }
            try
            {
                // Camera control is initialised once here, before any Connected call opens the
                // device.
                Cameras.m_InitializeCameraControl();
            }
            catch (Exception e)
            {
                ShowException(e, (Cameras.GetLastErrorMessage() + " Camera cotnrol initialization"));
            }
        }

        //
        // Register or unregister the driver with the ASCOM Platform.
        // This is harmless if the driver is already registered/unregistered.
        //
        private static void RegUnregASCOM(bool bRegister)
        {
            // The Profile object is disposed at the end of the block; DeviceType must be set
            // before Register or Unregister so the entry goes under the camera device class.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Camera";					//  Requires Helper 5.0.3 or later
                if (bRegister)
                {
                    P.Register(driverID, driverDescription);
                }
                else
                {
                    P.Unregister(driverID);
                }
            }
        }

        /// <summary>
        /// Run by COM registration of the assembly, so registering the class also adds it to the
        /// ASCOM profile; the unregister hook below removes it.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        #region ICamera Members

        public void SetupDialog()
        {
            // Connected: show the gain dialog bounded by the camera's current gain range. Not
            // connected: show the driver setup form.
            if (IsConnected)
            {
                using (Settings = new Camera_settings_Form(GainMin, GainMax, Gain))
                {
                    Settings.ShowDialog();
                    // The gain from the form is applied after it closes whatever button was used,
                    // and goes through the Gain setter, which logs rather than throws on failure.
                    Gain = (short)Settings.gain;
                }
            }
            else
            {
                using (SetupDialogForm F = new SetupDialogForm())
                {
                    System.Windows.Forms.DialogResult result = F.ShowDialog();
                    // OK keeps the edited application settings by saving them; any other result
                    // reloads the saved values, discarding edits made in the form.
                    if (result == System.Windows.Forms.DialogResult.OK)
                    {
                        Properties.Settings.Default.Save();
                    }
                    else
                    {
                        Properties.Settings.Default.Reload();
                    }
                }
            }
        }

        public ArrayList SupportedActions
        {
            get { return new ArrayList(); }
        }

        /// <summary>
        /// Event handlers raised by the camera wrapper: start of grab means exposing, reading and
        /// downloading map to their states, a ready image returns to idle, and timeouts, grab
        /// errors, lost frames and exceptions all set the error state.
        /// </summary>
        public void OnCameraDownloadingEvent() { State = CameraStates.cameraDownload; }
        public void OnCamerareadingEventCallback() { State = CameraStates.cameraReading; }
        public void OnGrabTimeOutEventCallback() { State = CameraStates.cameraError; }
        public void OnGrabErrorEventCallback() { State = CameraStates.cameraError; }
        public void OnGrabbingStartedEventCallback() { State = CameraStates.cameraExposing; }
        public void OnLostFrameEventCallback() { State = CameraStates.cameraError; }
        public void OnCameraExceptionEventCallback() { State = CameraStates.cameraError; }
        public void OnImageReadyEventCallback() { State = CameraStates.cameraIdle; }

        public string Action(string actionName, string actionParameters)
        {
            throw new ASCOM.MethodNotImplementedException("Action");
        }

        public void CommandBlind(string command, bool raw)
        {
            // The connection check comes first, so a disconnected caller gets
            // NotConnectedException; otherwise CommandString's MethodNotImplementedException
            // propagates out of this call.
            CheckConnected("CommandBlind");
            CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            CommandString(command, raw);
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        public void Dispose()
        {
            throw new System.NotImplementedException();
        }
        #endregion

        #region ICameraV2 Members

        public bool Connected
        {
            get
            {
                return IsConnected;
            }
            set
            {
                // Setting the same value again does nothing, so connecting twice does not reset
                // binning, area of interest or gain.
                if (value == IsConnected)
                    return;
                if (value)
                {
                    // Opens device index 0 and loads its stored parameters into a_CameraParameters
                    // before anything is changed.
                    Cameras.m_Open(0);
                    Cameras.m_GetCameraParameters(0); // Update camera with storaged values   
                    // Resets binning to 1x1 so that WidthMax and HeightMax read next describe the
                    // full unbinned frame.
                    Cameras.m_Set_BinningX(0, 1); //Default values
                    Cameras.m_Set_BinningY(0, 1);
                    // The area of interest is set to the full frame at origin 0,0 and then pushed
                    // to the camera in one call.
                    Cameras.a_CameraParameters.AOI_X = Cameras.a_CameraParameters.WidthMax;
                    Cameras.a_CameraParameters.AOI_Y = Cameras.a_CameraParameters.HeightMax;
                    Cameras.a_CameraParameters.AoI_PosX = 0;
                    Cameras.a_CameraParameters.AoI_PosY = 0;
                    Cameras.m_Set_AOI_Rectangle();
                    State = CameraStates.cameraIdle;
                    // Parameters are re-read after the changes so a_CameraParameters matches the
                    // camera before GainMax is used.
                    Cameras.m_DisableAoIcenterMode();
                    Cameras.m_GetCameraParameters(0);
                    // Gain starts at half the maximum, rounded: GainMax 32 gives 16; GainMax 33
                    // gives 16.5, which Math.Round takes to the even value 16.
                    Cameras.m_SetGain(0, (long)Math.Round((double)(Cameras.a_CameraParameters.GainMax / 2f)));
                }
                else
                {
                    // Close is only called when the camera reports itself open.
                    if (Cameras.IsOpen())
                        Cameras.Close();

                }
            }
        }

        public string Description
        {
            get
            {
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {

                return "AVT camera driver by Quamevik";
            }
        }
        public string DriverVersion
        {
            get
            {
                // Get our own assembly
                System.Reflection.Assembly thisAssembly = System.Reflection.Assembly.GetExecutingAssembly();
                // Get the Name property of this assembly
                var r = thisAssembly.GetName().Version;
                return String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", r.Major, r.Minor);
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                return 2;
            }
        }

        private bool IsConnected
        {
            get
            {
                // Connection status is read live from the camera each time; no flag is cached in
                // this class.
                return Cameras.IsOpen();
            }
        }

        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }
        private void ShowException(Exception e, string additionalErrorMessage)
        {
            // The text passed in is usually the camera's last error message, which may come from
            // an earlier failure, hence the caveat in the message.
            string message = "\n\nLast error message (may not belong to the exception):" + "\n" + additionalErrorMessage;
            // Errors are written through the camera's exception writer and not shown in a dialog,
            // so callers of ShowException carry on normally.
            Cameras.m_WriteException(e.Message + "  " + message);
         }
        private bool IsLicensed(string serial)
        {
            // The license file is looked for next to the driver's assembly, not in the working
            // directory.
            string path = Assembly.GetAssembly(typeof(Camera)).Location;
            string esriDirectory = Path.GetDirectoryName(path);
            string licenseFilePath = Path.Combine(esriDirectory, "genie.bin");
            // A null serial is rejected before the file is opened.
            if (serial == null)
                return false;
            if (File.Exists(licenseFilePath))
            {
                BinaryReader licenseFile;
                try
                {
                    licenseFile = new BinaryReader(File.Open(licenseFilePath, FileMode.Open, FileAccess.Read));
                }
                catch (Exception e)
                {
                    ShowException(e, Cameras.GetLastErrorMessage() + " IsLicensed : no license file");
                    MessageBox.Show(licenseFilePath, "Error opening license file");
                    return false;
                }
                // Compute the current camera code wich has to be matched
                int numberOfTest = KEY_SIZE;
                // The serial must parse as an int; a code of zero is treated as unlicensed.
                long current_cameraCode = int.Parse(serial);
                if (current_cameraCode == 0)
                    return false;
                int[] phrase = new int[KEY_SIZE];
                int offset = 10;
                // Builds one fixed offset per key position: phrase[0] is 10 and each later entry
                // is the previous one minus 2*i plus 10, so 10, 18, 24, 28 and so on.
                for (int i = 0; i < KEY_SIZE; i++)
                {
                    if (i > 0)
                        phrase[i] = phrase[i - 1] - 2 * i + offset;
                    else
                        phrase[i] = -2 * i + offset;
                }

                // Reads the file one record of KEY_SIZE integers at a time and compares each
                // rebuilt key with the camera code; the first match returns true.
                while (numberOfTest == KEY_SIZE)
                {
                    int[] token = new int[KEY_SIZE];
                    int[] decrypt = new int[KEY_SIZE];
                    long key = 0;
                    numberOfTest = 0;
                    for (int i = 0; i < KEY_SIZE; i++)
                    {
                        try
                        { token[i] = licenseFile.ReadInt32(); numberOfTest++; }
                        catch (Exception e) { ShowException(e, Cameras.GetLastErrorMessage() + " Is Licensed : Unexpected end of license file"); if (i != 0) return false; }
                        // Each integer minus its position's offset, raised by 10 until it is not
                        // negative, becomes one digit; position 0 is the most significant,
                        // weighted by 10 to the power 7, and the last by 10 to the power 0.
                        decrypt[i] = token[i] - phrase[i];
                        while (decrypt[i] < 0) decrypt[i] += 10;
                        double pow = 10;
                        key += decrypt[i] * (long)Math.Pow(pow, (KEY_SIZE - i - 1));;
                    }
                    if (current_cameraCode == key) return true;
                }
                // Reached when no record matched; the BinaryReader is not closed on any path in
                // this method.
                return false;
            }
            else
            {
                MessageBox.Show(licenseFilePath, "License file not present");
                return false;
            }
        }
        public void AbortExposure()
        {
            // Returns quietly when idle; any other state, including error, throws
            // InvalidOperationException.
            if (State == CameraStates.cameraIdle)
                return;
            throw new InvalidOperationException("AbortExposure");
        }

        public short BayerOffsetX
        {
            get { throw new ASCOM.MethodNotImplementedException("BayerOffsetX"); }
        }

        public short BayerOffsetY
        {
            get { throw new ASCOM.MethodNotImplementedException("BayerOffsetY"); }
        }

        public short BinX
        {
            get
            {
                return (short)Cameras.a_CameraParameters.BinningX;
            }
            set
            {
                try
                {
                    // Accepted values run from 1 to the camera's BinningXMax; anything else
                    // throws, and that exception is caught below like any camera failure.
                    if (value > 0 && value <= Cameras.a_CameraParameters.BinningXMax)
                    {
                        Cameras.m_Set_BinningX(0, value);
                        // After the binning change the parameters are re-read, and NumX is set to
                        // the new WidthMax, so the area of interest width follows the binned frame
                        // width.
                        Cameras.m_GetCameraParameters(0); // To update NumX and and correct naulity image
                        NumX = (int)Cameras.a_CameraParameters.WidthMax;
                    }
                    else throw (new InvalidOperationException());
                }
                catch (Exception e)
                {
                    // Errors are logged, not rethrown, so a rejected binning value leaves the
                    // caller without an exception and the old binning in place.
                    ShowException(e, (Cameras.GetLastErrorMessage() + " BinX"));
                }
            }
        }

        public short BinY
        {
            get
            {
                return (short)Cameras.a_CameraParameters.BinningY;
            }
            set
            {
                try
                {
                    if (value > 0 && value <= Cameras.a_CameraParameters.BinningYMax)
                    {
                        Cameras.m_Set_BinningY(0, value);
                        Cameras.m_GetCameraParameters(0);
                        // Same as BinX: the area of interest height becomes the binned HeightMax.
                        NumY = (int)Cameras.a_CameraParameters.HeightMax;
                    }
                    else throw (new InvalidOperationException());
                }
                catch (Exception e)
                {
                    ShowException(e, (Cameras.GetLastErrorMessage() + " BinY"));
                }
            }
        }


        public double CCDTemperature
        {
            get { throw new ASCOM.PropertyNotImplementedException("CCDTemperature", false); }
        }

        public CameraStates CameraState
        {
            get { return State; }
        }

        public int CameraXSize
        {
            get
            {
                // Sensor size comes from the camera parameters as loaded at connect or after
                // binning changes.
                return (int) Cameras.a_CameraParameters.SensorWidth;
            }
        }

        public int CameraYSize
        {
            get
            {
                return (int)Cameras.a_CameraParameters.SensorHeight;
            }
        }

        public bool CanAbortExposure
        {
            get
            {
                return true;
            }
        }

        public bool CanAsymmetricBin
        {
            get
            {
                return false;
            }
        }

        public bool CanFastReadout
        {
            get
            {
                return false;
            }
        }

        public bool CanGetCoolerPower
        {
            get
            {
                return false;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                return false;
            }
        }

        public bool CanSetCCDTemperature
        {
            get
            {
                return false;
            }
        }

        public bool CanStopExposure
        {
            get
            {
                return false;
            }
        }

        public bool CoolerOn
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("CoolerOn", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("CoolerOn", true);
            }
        }

        public double CoolerPower
        {
            get { throw new ASCOM.PropertyNotImplementedException("CoolerPower", false); }
        }

        public double ElectronsPerADU
        {
            get { throw new ASCOM.PropertyNotImplementedException("ElectronsPerADU", false); }
        }

        public double ExposureMax
        {
            get
            {
                // Camera exposure limits are in microseconds, and ASCOM uses seconds, so for
                // example 35 µs / 1e6 gives 0.000035.
                return (double)Cameras.a_CameraParameters.ExposureTimeAbsMax / 1e6;
            }
        }

        /// <summary>
        /// Same microsecond to second scaling as ExposureMax.
        /// </summary>
        public double ExposureMin
        {
            get
            {
                return (double)Cameras.a_CameraParameters.ExposureTimeAbsMin / 1e6;
            }
        }

        public double ExposureResolution
        {
            get
            {
                return (double)Cameras.a_CameraParameters.ExposureTimeAbsInc / 1e6;

            }
        }

        public bool FastReadout
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("FastReadout", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("FastReadout", false);
            }
        }

        public double FullWellCapacity
        {
            get
            {
                // Full well values are only known for two model strings; every other model reports
                // 0.
                if (CameraModel == "acA640-100gm")
                    return 8000;
                if (CameraModel == "acA1300-30gm")
                    return 6500;
                else
                    return 0;
            }
        }

        public short Gain
        {
            get
            {
                return (short) Cameras.a_CameraParameters.Gain;
            }
            set
            {
                try
                {
                    // The value is sent straight to the camera; failures are logged and not
                    // rethrown.
                    Cameras.m_SetGain(0, value);
                }
                catch (Exception e)
                {
                    ShowException(e, (Cameras.GetLastErrorMessage() + " Set Gain"));
                }
            }
        }

        public short GainMax
        {
            get
            {
                return (short)Cameras.a_CameraParameters.GainMax;
            }
        }

        public short GainMin
        {
            get
            {
                return (short) Cameras.a_CameraParameters.GainMin;
            }
        }

        public ArrayList Gains
        {
            get { throw new ASCOM.PropertyNotImplementedException("Gains", false); }
        }

        public bool HasShutter
        {
            get { return false; }
        }

        public double HeatSinkTemperature
        {
            get { throw new ASCOM.PropertyNotImplementedException("HeatSinkTemperature", false); }
        }

        public Object ImageArray
        {
            get
            {
                // Returns the image as an Array of arrays.
                try
                {
                    // Returns whatever array the camera wrapper holds for the last image; on
                    // failure the error is logged and null returned instead of throwing.
                    return Cameras.m_GetLastImageArray();
                }
                catch(Exception e)
                {
                    ShowException(e, (Cameras.GetLastErrorMessage() + " ImageArray get"));
                    return null;
                }
            }
        }

        public Object ImageArrayVariant
        {
            get
            { throw new ASCOM.PropertyNotImplementedException("ImageArrayVariant", false); }
        }

        public bool ImageReady
        {
            get
            {
                // Read from the camera wrapper rather than from State.
                return Cameras.ImageReady;
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                return false;
            }
        }

        public double LastExposureDuration
        {
            get
            {
                // HasExposed is set once an exposure has started.
                if(!HasExposed) throw new ASCOM.ValueNotSetException("LastExposureDuration");
                // The value comes from the camera's current exposure setting in microseconds.
                return (double)Cameras.a_CameraParameters.ExposureTimeAbs / 1e6;
            } 
        }

        public string LastExposureStartTime
        {
            get { throw new ASCOM.PropertyNotImplementedException("LastExposureStartTime", false); }
        }

        public int MaxADU
        {
            get
            {
                // Mono12 and Mono16 come as 16-bit words (see CameraAVT.Grab), else 8-bit data.
                return (Cameras.a_CameraParameters.PixelFormat == "Mono12" || Cameras.a_CameraParameters.PixelFormat == "Mono16") ? 65535 : 255;
            }
        }

        public short MaxBinX
        {
            get
            {
                // Fixed at 2 for both axes; the BinX and BinY setters check against the camera's
                // own BinningXMax and BinningYMax instead.
                return 2;
            }
        }

        public short MaxBinY
        {
            get
            {
                return 2;
            }
        }

        public string Name
        {
            get { return CameraName; }
        }

        public int NumX
        {
            get
            {
                // NumX, NumY, StartX and StartY only read and write fields of a_CameraParameters;
                // they reach the camera when m_Set_AOI_Rectangle runs in Connected or
                // StartExposure.
                return (int) Cameras.a_CameraParameters.AOI_X;
            }
            set
            {
                Cameras.a_CameraParameters.AOI_X = value;
            }
        }

        public int NumY
        {
            get
            {
                return (int)Cameras.a_CameraParameters.AOI_Y;
            }
            set
            {
                Cameras.a_CameraParameters.AOI_Y = value;
            }
        }

        public short PercentCompleted
        {
            get { throw new ASCOM.PropertyNotImplementedException("PercentCompleted", false); }
        }

        public double PixelSizeX
        {
            get
            {
                // The thread culture is switched to en-US and the backup kept in CultureBackup is
                // not restored afterwards.
                var CultureBackup = System.Threading.Thread.CurrentThread.CurrentCulture;
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
                // Pixel size in micrometres by model string, first match wins; two families are
                // matched on their first five characters, so CameraModel must be at least five
                // characters long when those checks are reached.
                if (CameraModel == "GC1290M")
                    return 3.75;
                if (CameraModel.Substring(0, 5) == "GC655")
                    return 9.9f;
                if (CameraModel.Substring(0, 5) == "GC660")
                    return 5.60f;
                if (CameraModel == "GC1020M")
                    return 4.65f;
                if (CameraModel == "GC1350M")
                    return 4.65f;
                if (CameraModel == "GC1380M")
                    return 6.45f;
                if (CameraModel == "GC1600M")
                    return 4.4f;
                if (CameraModel ==  "GC2450M")
                    return 3.45f;
                if (CameraModel == "GT1290M")
                    return 3.75;
                if (CameraModel == "GT1380M")
                    return 6.45f;
                if (CameraModel == "GT1600M")
                    return 4.4f;
                if (CameraModel == "GT1660M")
                    return 5.5;
                if (CameraModel == "GT1910M")
                    return 5.5;
                if (CameraModel == "GT1920M")
                    return 4.54f;
                if (CameraModel == "GT2000M")
                    return 5.5;
                if (CameraModel == "GT2050M")
                    return 5.5;
                if (CameraModel == "GT2300M")
                    return 5.5;
                if (CameraModel == "GT2450M")
                    return 3.45f;
                if (CameraModel == "GT2450M")
                    return 4.54f;
                if (CameraModel == "GT6600M")
                    return 5.5;
                // Any model not listed reports 9.
                return 9;
                
                
            }
        }

        public double PixelSizeY
        {
            get
            {
                var CultureBackup = System.Threading.Thread.CurrentThread.CurrentCulture;
                System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
                // Same lookup and default as PixelSizeX, so pixels are reported as square.
                if (CameraModel == "GC1290M")
                    return 3.75;
                if (CameraModel.Substring(0,5)=="GC655")
                    return 9.9f;
                if (CameraModel.Substring(0, 5) == "GC660")
                    return 5.60f;
                if (CameraModel == "GC1020M")
                    return 4.65f;
                if (CameraModel == "GC1350M")
                    return 4.65f;
                if (CameraModel == "GC1380M")
                    return 6.45f;
                if (CameraModel == "GC1600M")
                    return 4.4f;
                if (CameraModel == "GC2450M")
                    return 3.45f;
                if (CameraModel == "GT1290M")
                    return 3.75;
                if (CameraModel == "GT1380M")
                    return 6.45f;
                if (CameraModel == "GT1600M")
                    return 4.4f;
                if (CameraModel == "GT1660M")
                    return 5.5;
                if (CameraModel == "GT1910M")
                    return 5.5;
                if (CameraModel == "GT1920M")
                    return 4.54f;
                if (CameraModel == "GT2000M")
                    return 5.5;
                if (CameraModel == "GT2050M")
                    return 5.5;
                if (CameraModel == "GT2300M")
                    return 5.5;
                if (CameraModel == "GT2450M")
                    return 3.45f;
                if (CameraModel == "GT2450M")
                    return 4.54f;
                if (CameraModel == "GT6600M")
                    return 5.5;
                return 9;
            }
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            throw new ASCOM.MethodNotImplementedException("PulseGuide");
        }

        public short ReadoutMode
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("ReadoutMode", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("ReadoutMode", true);
            }
        }

        public ArrayList ReadoutModes
        {
            get { throw new ASCOM.PropertyNotImplementedException("ReadoutModes", false); }
        }

        public string SensorName
        {
            get
            {
                // acA640-100gm : 1/2" Monochrome CCD ; ICX618
                if (CameraModel == "acA640-100gm")
                    return "ICX618";
                // Sensor names are only known for two model strings; all others report "Unknown".
                if (CameraModel == "acA1300-30gm")
                    return "ICX445";
                return "Unknown";
            }
        }

        public SensorType SensorType
        {
            get { return SensorType.Monochrome; }
        }

        public double SetCCDTemperature
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("SetCCDTemperature", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("SetCCDTemperature", true);
            }
        }

        public void StartExposure(double Duration, bool Light)
        {
            // Both the camera's area of interest and the ASCOM view of it are written to the
            // camera's log before the grab, so the two can be compared.
            Cameras.m_WriteException ("Start Exposure, X,Y,Width,height : " + Cameras.a_CameraParameters.AoI_PosX + " " + Cameras.a_CameraParameters.AoI_PosY + " " +
                 Cameras.a_CameraParameters.AOI_X + " " + Cameras.a_CameraParameters.AOI_Y);
            Cameras.m_WriteException("Start Exposure, ASCOM parameters : " + StartX + " " + StartY + " " +
                NumX + " " + NumY);
            // Pushes the area of interest stored by the StartX, StartY, NumX and NumY setters to
            // the camera before the grab.
            Cameras.m_Set_AOI_Rectangle();
            // Duration in seconds is scaled to microseconds in float arithmetic: 0.5 s becomes
            // 500000.
            Cameras.m_SetExposure(0, (float)Duration * 1000000);
            // One grab is started with no wait here; completion is reported through the ImageReady
            // event and the State field.
            if (License)
                try { Cameras.OneShot(); HasExposed = true; }
                catch (Exception e) { ShowException(e, (Cameras.GetLastErrorMessage() + " Startexposure")); }
            else
                MessageBox.Show("No license for this camera, exposure not allowed", "License check");
        }

        public int StartX
        {
            get
            {
                return (int)Cameras.a_CameraParameters.AoI_PosX;
            }
            set
            {
                // Stored only; see the note at NumX about when the area of interest is sent to the
                // camera.
                Cameras.a_CameraParameters.AoI_PosX = value;
            }
        }

        public int StartY
        {
            get
            {
                return (int)Cameras.a_CameraParameters.AoI_PosY;
            }
            set
            {
                Cameras.a_CameraParameters.AoI_PosY = value;
            }
        }

        public void StopExposure()
        {
            throw new ASCOM.MethodNotImplementedException("StopExposure");
        }

        #endregion
    }
}
