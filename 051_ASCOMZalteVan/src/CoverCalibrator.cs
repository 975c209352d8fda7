using System;
using System.Globalization;
using System.Collections;
using System.Linq;
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.IO.Ports;
using  System.Threading;

namespace ASCOM.ZalteVan
{
    //
    // Your driver's DeviceID is ASCOM.ZalteVan.CoverCalibrator
    //
    // The Guid attribute sets the CLSID for ASCOM.ZalteVan.CoverCalibrator
    // The ClassInterface/None attribute prevents an empty interface called
    // _ZalteVan from being created and used as the [default] interface
    //
    [Guid("da0f1073-62b8-450a-bab0-d35e787cb608")]
    [ClassInterface(ClassInterfaceType.None)]
    public class CoverCalibrator : ICoverCalibratorV1
    {
        // Driver ID and descriptive string that shows in the Chooser
        internal static string driverID = "ASCOM.ZalteVan.CoverCalibrator";
        private static string driverDescription = "WelriDexs All-in-one(1) 1.0";
        internal static string comPortProfileName = "COM Port"; // Constants used for Profile persistence
        internal static string comPortDefault = "COM1";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";
        internal static string firmware;       //the firmware version of the device
        internal static double position;       //the position of cover, used for V4
        internal static double open;            //record the open position of cover, used for V4
        internal static double close;           //record the closed position of cover, used for V4
        internal static double voltage;         //real-time voltage, used for V4
        /// <summary>
        /// Starts at 2, which CoverState maps to Unknown for the V3 models. This field and the
        /// other static fields are shared by every instance of the driver in the process.
        /// </summary>
        internal static int coverstatus = 2;    //used to track the cover motor movement
        internal static string comPort; // Variables to hold the current device configuration
        /// <summary>
        /// Used only for probing during the port scan. It is closed before the ASCOM Serial object
        /// opens the same port.
        /// </summary>
        public static SerialPort SP = new SerialPort();         //serial port used to probe for the device
        private int lightstatus = 0;        //the lightboard brightness
        internal static bool manualCOM;
        private Form1 M;                    //the showvisualvalues form for V4
        internal static string lang;
        internal static string model;       //the model of WelriDexs
        /// <summary>
        /// The connection used for all commands after connecting. It is null until a connect
        /// succeeds, so cover and light calls fail before that.
        /// </summary>
        public static Serial objSerial;             //serial port with ASCOM SDK
        /// <summary>
        /// Private variable to hold the connected state
        /// </summary>
        private bool connectedState;
        /// <summary>
        /// Private variable to hold an ASCOM Utilities object
        /// </summary>
        private Util utilities;

        /// <summary>
        /// Private variable to hold an ASCOM AstroUtilities object to provide the Range method
        /// </summary>
        private AstroUtils astroUtilities;

        /// <summary>
        /// Variable to hold the trace logger object (creates a diagnostic log file with information that you specify)
        /// </summary>
        internal TraceLogger tl;
        /// <summary>
        /// Initializes a new instance of the <see cref="CoverCalibrator"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public CoverCalibrator()
        {
            tl = new TraceLogger("", "ZalteVan");
            ReadProfile(); // Read device configuration from the ASCOM Profile store
            ReadCustomization();
            tl.LogMessage("CoverCalibrator", "Starting initialisation");
            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro utilities object

            tl.LogMessage("CoverCalibrator", "Completed initialisation");
        }
        #region Common properties and methods.

        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            // consider only showing the setup dialog if not connected
            // or call a different dialog if connected
            ReadCustomization();
            // Both stores are reloaded before the dialog opens, so the form shows what is saved
            // now, not values left over from this session.
            ReadProfile();
            using (SetupDialogForm F = new SetupDialogForm(tl))
            {
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    WriteCustomization();
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                }
            }
        }

        public System.Collections.ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                // No custom actions are offered, so Action always throws.
                return new System.Collections.ArrayList();
            }
        }




        public string Action(string actionName, string actionParameters)
        {
            LogMessage("", "Action {0}, parameters {1} not implemented", actionName, actionParameters);
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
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
            // it's a good idea to put all the low level communication with the device here,
            // then all communication calls this function
            // you need something to ensure that only one command is in progress at a time

            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Dispose the late-bound interface, if needed. Will release it via COM
        /// if it is a COM object, else if native .NET will just dereference it
        /// for GC.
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
                LogMessage("Connected", "Get {0}", IsConnected);
                return IsConnected;
            }
            set
            {
                // With manualCOM false the driver scans every serial port for the device;
                // otherwise it uses the port stored in the profile. Both branches end with
                // connectedState set only after the port is open and any model-specific reads have
                // finished.
                if (manualCOM == false)
                {
                    // The profile is written even when the requested state already matches.
                    WriteProfile(); // Persist device configuration values to the ASCOM Profile store
                    if (value == IsConnected)
                        return;

                    if (value)
                    {
                        string comPortIndex = "";
                        string com_port = "";
                        LogMessage("Connected Set", "Connecting to port {0}", comPort);
                        string[] names = SerialPort.GetPortNames();
                        int lengthofport = names.Length;
                        for (int i = 0; lengthofport > i; i++)
                        {
                            try
                            {
                                SP.PortName = names[i];
                                SP.BaudRate = 19200;
                                SP.RtsEnable = true;
                                SP.DtrEnable = true;
                                SP.Open();
                            }
                            catch (Exception)
                            {
                                SP.Close();
                                continue;
                            }
                            // Waits two seconds after the port opens before sending the probe, so
                            // the device's reply is not lost. Every port that is tried costs at
                            // least this delay.
                            Thread.Sleep(2000);
                            try
                            {
                                SP.DiscardInBuffer();
                                SP.WriteTimeout = 200;
                                SP.WriteLine("1500001");
                            }
                            catch (Exception)
                            {
                                SP.Close();
                                continue;
                            }
                            string check = "";
                            try
                            {
                                SP.ReadTimeout = 2000;
                                // ReadTo returns the text before the 'A' and drops the 'A' itself,
                                // so model is compared without the terminator. The device sends
                                // its reply fields in a fixed order, each ending in 'A'.
                                check = SP.ReadTo("A");
                            }
                            catch (Exception)
                            {
                                SP.Close();
                                continue;
                            }
                            model = check;
                            // Only a recognised model string stops the scan with com_port set. Any
                            // other reply closes this port and moves on to the next one.
                            if (model == "WelriDexV3")	  //if is the new model, set the comPort directly
                            {
                                try
                                {
                                    firmware = SP.ReadTo("A");
                                    // The firmware field is read as a number and must be at least
                                    // this value. A lower or non-numeric value shows the message
                                    // and breaks out of the scan with com_port still empty, so no
                                    // connection is made.
                                    if (Convert.ToDouble(firmware) < 20220926)
                                    {
                                        System.Windows.Forms.MessageBox.Show("Please upgrade to the latest firmware .\n 请更新固件。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                        break;
                                    }
                                }
                                catch (Exception)
                                {
                                    System.Windows.Forms.MessageBox.Show("Please upgrade to the latest firmware .\n 请更新固件。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                    break;
                                }
                                short statustemp = Convert.ToInt16(SP.ReadTo("A"));
                                // A status of 255 sends an extra command and asks the user to set
                                // the positions. The scan still connects and stores 255 in
                                // coverstatus, so CoverState reports Unknown until the cover is
                                // moved.
                                if (statustemp == 255)
                                {
                                    SP.WriteLine("10000");
                                    System.Windows.Forms.MessageBox.Show("New firmware is detected, please manually set the open and closed position of the cover in the WandererConsole .\n 检测到新固件，请在WandererConsole中设置开合角度。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                }
                                // For the V3 model the startup status from the device seeds
                                // coverstatus, which CoverState maps: 0 closed, 1 open, 10 moving.
                                coverstatus = statustemp;
                                com_port = names[i];
                                SP.Close();
                                break;
                            }
                            else if (model == "WelriDexV3Pro")
                            {

                                com_port = names[i];
                                SP.Close();
                                break;
                            }
                            else if (model == "ZalteVan")
                            {
                                try
                                {
                                    firmware = SP.ReadTo("A");
                                    if (Convert.ToDouble(firmware) < 20230619)
                                    {
                                        System.Windows.Forms.MessageBox.Show("Please upgrade to the latest firmware .\n 请更新固件。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                        break;
                                    }
                                }
                                catch (Exception)
                                {
                                    System.Windows.Forms.MessageBox.Show("Please upgrade to the latest firmware .\n 请更新固件。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                    break;
                                }
                                com_port = names[i];
                                SP.Close();
                                break;
                            }
                            else
                            {
                                SP.Close();
                            }
                        }
                        // Keeps only the digits of the found port name, because the ASCOM Serial
                        // object takes a port number. For example, "COM12" gives "12" and then
                        // port 12. The 48 to 57 range is ASCII '0' to '9'.
                        for (int i = 0; i < com_port.Length; i++)
                        {

                            if (com_port[i] >= 48 && com_port[i] <= 57)
                            {
                                comPortIndex += com_port[i];
                            }
                            else
                            {
                                continue;
                            }
                        }

                        // An empty index means no port answered with an accepted model and
                        // firmware. The setter then returns with connectedState still false and
                        // objSerial not created.
                        if (comPortIndex == "")
                            return;
                        objSerial = new Serial();


                        objSerial.Port = int.Parse(comPortIndex);
                        objSerial.Speed = SerialSpeed.ps19200;
                        objSerial.DTREnable = true;
                        objSerial.RTSEnable = true;
                        objSerial.Connected = true;
                        if (model == "ZalteVan" )     //if new model is detected, get the real-time voltage and open&close position to show on WandererConsole.
                        {
                            objSerial.ClearBuffers();
                            // Discards the first terminated field. The reads after it depend on
                            // the device's fixed order: firmware, close, open, position, voltage.
                            // Changing the order here would put values in the wrong fields.
                            objSerial.ReceiveTerminated("A");
            
                            firmware = objSerial.ReceiveTerminated("A").Split('A')[0];

                            // ReceiveTerminated keeps the trailing 'A', so Split('A')[0] removes
                            // it. Parsing with en-US number formatting reads a decimal point the
                            // same way whatever the PC's locale is.
                            close = Convert.ToDouble(objSerial.ReceiveTerminated("A").Split('A')[0], CultureInfo.GetCultureInfo("en-US").NumberFormat); ;
                            open = Convert.ToDouble(objSerial.ReceiveTerminated("A").Split('A')[0], CultureInfo.GetCultureInfo("en-US").NumberFormat); ;
                            position = Convert.ToDouble(objSerial.ReceiveTerminated("A").Split('A')[0], CultureInfo.GetCultureInfo("en-US").NumberFormat); ;
                            voltage = Convert.ToDouble(objSerial.ReceiveTerminated("A").Split('A')[0], CultureInfo.GetCultureInfo("en-US").NumberFormat); ;

                        }
                        // The profile is rewritten with the port that actually answered, so a
                        // later manual connect uses it.
                        comPort = "COM" + objSerial.Port.ToString();
                        WriteProfile();

                        // Opens the extra window for the ZalteVan model. It must run after the
                        // position and voltage reads, because those fill the static fields.
                        OpenConsoleForm();
                        // DoEvents lets pending Windows messages run before the connection is
                        // reported.
                        System.Windows.Forms.Application.DoEvents();
                        connectedState = true;

                    }
                    else
                    {

                        // M is only created for the ZalteVan model, so it is closed only in that
                        // case.
                        if (model == "ZalteVan")     //close Wandererconsole if disconnected.
                        {
                            M.Close();
                        }
                        objSerial.Connected = false;
                        objSerial.Dispose();
                        connectedState = false;
                        SP.Close();
                        LogMessage("Connected Set", "Disconnecting from port {0}", comPort);
                    }

                }
                else
                {
                    tl.LogMessage("Connected", "Set {0}", value);
                    if (value == IsConnected)
                        return;

                    if (value)
                    {

                        ReadCustomization();
                        LogMessage("Connected Set", "Connecting to port {0}", comPort);
                        string comPortIndex = "";

                        for (int i = 0; i < comPort.Length; i++)
                        {

                            if (comPort[i] >= 48 && comPort[i] <= 57)
                            {
                                comPortIndex += comPort[i];
                            }
                            else
                            {
                                continue;
                            }
                        }

                        objSerial = new Serial();


                        objSerial.Port = int.Parse(comPortIndex);
                        objSerial.Speed = SerialSpeed.ps19200;
                        objSerial.RTSEnable = true;
                        objSerial.DTREnable = true;
                        objSerial.Connected = true;
                        Thread.Sleep(2000);
                        objSerial.Transmit("1500001");
                        // The ASCOM Serial ReceiveTimeout is in seconds, so a silent device fails
                        // this connect after three seconds.
                        objSerial.ReceiveTimeout = 3;
                        string[] version_position;
                        try
                        {
                            // The first terminated reply holds the model before its 'A'. Only element
                            // 0 of the split is used.
                            version_position = objSerial.ReceiveTerminated("A").Split('A');
                            firmware = objSerial.ReceiveTerminated("A");
                        }
                        catch (Exception)
                        {
                            objSerial.Connected = false;
                            connectedState = false;
                            objSerial.Dispose();
                            throw;
                        }
                        // Removes the trailing 'A' so the firmware text can be parsed as a number.
                        firmware = firmware.Split('A')[0];
                        model = version_position[0];
                        if (model == "WelriDexV3")	 
                        {
                            try
                            {
                                if (Convert.ToDouble(firmware) < 20220926)
                                {
                                    System.Windows.Forms.MessageBox.Show("Please upgrade to the latest firmware .\n 请更新固件。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                    // Each rejected check closes and disposes objSerial before
                                    // returning, so connectedState stays false and the port is
                                    // released.
                                    objSerial.Connected = false;
                                    connectedState = false;
                                    objSerial.Dispose();
                                    return;
                                }
                            }
                            catch (Exception)
                            {
                                System.Windows.Forms.MessageBox.Show("Please upgrade to the latest firmware .\n 请更新固件。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                objSerial.Connected = false;
                                connectedState = false;
                                objSerial.Dispose();
                                return;
                            }
                            short statustemp = Convert.ToInt16(objSerial.ReceiveTerminated("A").Split('A')[0]);
                            if (statustemp == 255)
                            {
                                // In the manual path a status of 255 ends the connect attempt
                                // instead of continuing, unlike the scan path.
                                objSerial.Transmit("10000\n");
                                System.Windows.Forms.MessageBox.Show("New firmware is detected, please manually set the open and closed position of the cover in the WandererConsole .\n 检测到新固件，请在WandererConsole中设置开合角度。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                objSerial.Connected = false;
                                connectedState = false;
                                objSerial.Dispose();
                                return;
                            }
                            else { coverstatus = statustemp; }
                        }
                      else if(model == "WelriDexV3Pro")
                        {
                        }
                        else if(model == "ZalteVan")
                        {
                            try
                            {
                                if (Convert.ToDouble(firmware) < 20230619)
                                {
                                    System.Windows.Forms.MessageBox.Show("Please upgrade to the latest firmware .\n 请更新固件。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                    objSerial.Connected = false;
                                    connectedState = false;
                                    objSerial.Dispose();
                                    return;
                                }
                            }
                            catch (Exception)
                            {
                                System.Windows.Forms.MessageBox.Show("Please upgrade to the latest firmware .\n 请更新固件。", "Caution", System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information);
                                objSerial.Connected = false;
                                connectedState = false;
                                objSerial.Dispose();
                                return;
                            }
                            close = Convert.ToDouble(objSerial.ReceiveTerminated("A").Split('A')[0], CultureInfo.GetCultureInfo("en-US").NumberFormat); ;
                            open = Convert.ToDouble(objSerial.ReceiveTerminated("A").Split('A')[0], CultureInfo.GetCultureInfo("en-US").NumberFormat); ;
                            position = Convert.ToDouble(objSerial.ReceiveTerminated("A").Split('A')[0], CultureInfo.GetCultureInfo("en-US").NumberFormat); ;
                            voltage = Convert.ToDouble(objSerial.ReceiveTerminated("A").Split('A')[0], CultureInfo.GetCultureInfo("en-US").NumberFormat); ;
                        }

                        SP.Close();
                        comPort = "COM" + objSerial.Port.ToString();
                        WriteProfile();

                        OpenConsoleForm();
                        System.Windows.Forms.Application.DoEvents();
                        connectedState = true;

                    }
                    else
                    {
                        objSerial.Connected = false;
                        objSerial.Dispose();
                        connectedState = false;
                        if (model == "ZalteVan")
                        {
                            M.Close();
                        }
                        SP.Close();
                        LogMessage("Connected Set", "Disconnecting from port {0}", comPort);
                    }
                }
            }
        }



        private void OpenConsoleForm()
        {
            if (model == "ZalteVan")     //open Wandererconsole if the WC is detected to V4, and start multithreading.
            {
                M = new Form1();
                // ShowDialog blocks, so it runs on a pool thread to let the Connected setter
                // return. M is closed again on disconnect.
                System.Threading.Tasks.Task.Run(() =>
                {

                    M.ShowDialog();
                });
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
                // Empty until a connect has read the firmware field.
                return $"Device Firmware : {firmware}";
            }
        }

        public string DriverVersion
        {
            get
            {
                return "1.0";
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                LogMessage("InterfaceVersion Get", "1");
                return Convert.ToInt16("1");
            }
        }

        public string Name
        {
            get
            {
                return "WelriDexs All-in-one(1) 1.0";
            }
        }
        #endregion


        #region ICoverCalibrator Interface

        public CoverStatus CoverState
        {

            get
            {
                // The V3 models have no position feedback here, so state comes only from
                // coverstatus. Any value other than 0, 1 or 10 is Unknown.
                if (model == "WelriDexV3" || model == "WelriDexV3Pro")    //return the cover status based on the motor status and coverstatus.
                {
                    if (coverstatus == 0)
                    {
                        return CoverStatus.Closed;
                    }
                    else if (coverstatus == 1)
                    {
                        return CoverStatus.Open;
                    }
                    else if (coverstatus == 10)
                    {
                        return CoverStatus.Moving;
                    }
                    else
                    {
                        return CoverStatus.Unknown;
                    }


                }
                else
                {
                    // The ZalteVan model uses a tolerance of 3 position units. For example, with
                    // open at 90 a position of 87 counts as Open, and with close at 0 a position
                    // of 3 counts as Closed. Open is tested first, so it wins if the two bands
                    // overlap. A coverstatus of 10 set by a move command always gives Moving.
                    if ( position + 3 >= open && coverstatus != 10)
                    {
                        return CoverStatus.Open;
                    }
                    else if ( position  - 3 <= close && coverstatus != 10)
                    {
                        return CoverStatus.Closed;
                    }
                    else
                    { return CoverStatus.Moving; }
                }

                 
            }
        }

        public void OpenCover()
        {


            if (model == "WelriDexV3" || model == "WelriDexV3Pro")
            {
                objSerial.ClearBuffers();
                objSerial.Transmit("1001A");
                // Set to 10 before the blocking wait so that CoverState reports Moving during the
                // move.
                coverstatus = 10;
                // Allows 28 seconds for the cover to finish, since the reply only comes back after
                // the move.
                objSerial.ReceiveTimeout = 28;
                try
                {
                // The returned text keeps its 'A' terminator, hence the comparison with "ErrorA".
                // On an error the cover is treated as still closed.
                if (objSerial.ReceiveTerminated("A") == "ErrorA")
                {
                    System.Windows.Forms.MessageBox.Show("Please configure the WelriDex V3 in WandererConsole first! \n请在WandererConsole中设置开合位置！");
                    coverstatus = 0;
                }
                else
                {
                    coverstatus = 1;
                }
                }
                catch (Exception)
                {
                    // On a timeout or read failure coverstatus stays 10, so CoverState keeps
                    // reporting Moving.
                    System.Windows.Forms.MessageBox.Show("USB disconnection detected, insuffcient USB power supply possible. Powered USB hubs or WandererBoxes recommended.");
                }
                objSerial.ClearBuffers();
            }
            else
            {
                objSerial.ClearBuffers();
                // For the ZalteVan model the call does not wait. coverstatus stays 10, and
                // CoverState then reports Moving whatever the position is.
                coverstatus = 10;

                objSerial.Transmit("1001A");
                objSerial.ClearBuffers();
            }
        }

        public void CloseCover()
        {
            if (model == "WelriDexV3" || model == "WelriDexV3Pro")
            {

                objSerial.ClearBuffers();
                // Marked as moving before the command is sent, as in OpenCover.
                coverstatus = 10;
                objSerial.Transmit("1000A");
                objSerial.ReceiveTimeout = 28;
                // This read is outside the try, so a timeout here leaves the method with
                // coverstatus still at 10.
                string reply = objSerial.ReceiveTerminated("A");
                try
                {
                if (reply == "ErrorA")
                {
                    System.Windows.Forms.MessageBox.Show("Please configure the WelriDex V3 in WandererConsole first! \n请在WandererConsole中设置开合位置！");
                    // On an error the cover is treated as still open.
                    coverstatus = 1;

                }
                else
                {
                    coverstatus = 0;
                }
                }
                catch (Exception)
                {
                    System.Windows.Forms.MessageBox.Show("USB disconnection detected, insuffcient USB power supply possible. Powered USB hubs or WandererBoxes recommended.");
                }
                objSerial.ClearBuffers();
            }
            else
            {
                objSerial.ClearBuffers();
                coverstatus = 10;
                objSerial.Transmit("1000A");
                objSerial.ClearBuffers();
            }
        }

        public void HaltCover()
        {
            tl.LogMessage("HaltCover", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("HaltCover");
        }

        public CalibratorStatus CalibratorState
        {
            get
            {
                return CalibratorStatus.Ready;
            }
        }

        public int Brightness
        {
            get
            {
                // Returns the last value sent, not a value read back from the device.
                return this.lightstatus;
            }
        }

        public int MaxBrightness
        {
            get
            {
                return 255;
            }
        }

        public void CalibratorOn(int Brightness)
        {
            objSerial.ClearBuffers();
            // A brightness of 0 sends the same command as CalibratorOff. Other values are sent as
            // decimal text followed by 'A', for example 128 becomes "128A". The value is not
            // checked against MaxBrightness (255).
            if (Brightness != 0)
            {
                objSerial.Transmit(Brightness.ToString() + "A");
                this.lightstatus = Brightness;
                // A short pause after each light command, before another command can follow.
                Thread.Sleep(50);
            }
            else
            {
                objSerial.Transmit("9999A");
                this.lightstatus = Brightness;
                Thread.Sleep(50);
            }
        }

        public void CalibratorOff()
        {
            objSerial.ClearBuffers();
            objSerial.Transmit("9999A");
            this.lightstatus = 0;
            Thread.Sleep(50);
        }
        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development
        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered. 
        //
        /// <summary>
        /// Register or unregister the driver with the ASCOM Platform.
        /// This is harmless if the driver is already registered/unregistered.
        /// </summary>
        /// <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
        private static void RegUnregASCOM(bool bRegister)
        {
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "CoverCalibrator";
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
            RegUnregASCOM(true);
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
            RegUnregASCOM(false);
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
                driverProfile.DeviceType = "CoverCalibrator";
                // A missing trace entry falls back to "false", so tracing is off by default.
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue(driverID, comPortProfileName, string.Empty, comPortDefault);
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "CoverCalibrator";
                driverProfile.WriteValue(driverID, traceStateProfileName, tl.Enabled.ToString());
                // Leaves the stored port unchanged when comPort is null.
                if (comPort != null)
                {
                    driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString());
                }
            }
        }

        /// <summary>
        /// Log helper function that takes formatted strings and arguments
        /// </summary>
        /// <param name="identifier"></param>
        /// <param name="message"></param>
        /// <param name="args"></param>
        internal void LogMessage(string identifier, string message, params object[] args)
        {
            // string.Format throws if the message has placeholders that do not match the args
            // given.
            var msg = string.Format(message, args);
            tl.LogMessage(identifier, msg);
        }
        internal void ReadCustomization()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "CoverCalibrator";
                // Any stored value other than exactly "False" turns manual port selection on.
                if (driverProfile.GetValue(driverID, "manualCOM", string.Empty, "False") == "False")
                {
                    manualCOM = false;
                }
                else
                {
                    manualCOM = true;
                }
                lang = driverProfile.GetValue(driverID, "lang", string.Empty, "en");
            }
        }
        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteCustomization()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "CoverCalibrator";
                driverProfile.WriteValue(driverID, "manualCOM", manualCOM.ToString());
                driverProfile.WriteValue(driverID, "lang", lang);
            }
        }
        #endregion
    }
}
