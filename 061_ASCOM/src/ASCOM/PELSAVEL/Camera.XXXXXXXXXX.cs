using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Text;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System.Threading;

namespace ASCOM.PELSAVEL
{
    /// <summary>
    /// The Guid is the COM class identity under which clients create this driver, and
    /// ClassInterfaceType.None means no class interface is generated, so COM callers use the
    /// interfaces it implements, here ICameraV3. Most members read or write static Common fields,
    /// so two instances in one process share the connection flag and camera handle; only the fields
    /// declared in this class are per instance.
    /// </summary>
    [Guid("b35e5d84-970b-426c-ade8-4a8907a4ccfa")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Camera : ICameraV3
    {
        // Driver ID and descriptive string that shows in the Chooser
        internal static string driverID = Assembly.GetExecutingAssembly().GetName().Name.ToString();
        /// <summary>
        /// driverDescription is passed with driverID to Profile.Register when the assembly is
        /// registered for COM, and it is what the Description property returns. driverID is the
        /// assembly name, so it also names the Profile key that ReadProfile and WriteProfile use.
        /// </summary>
        private static string driverDescription = "NORRETIA-Cameras2-Capture";

        //Register Profile
        internal const string STR_LastCameraID = "LastCamId";
        /// <summary>
        /// These strings are the value names under the camera's subkey in the Profile store.
        /// ReadProfile and WriteProfile must use the same string for a setting to survive a
        /// restart, because a name that is not found just yields the default passed to GetValue.
        /// </summary>
        internal const string STR_CameraID = "CameraID";
        internal const string STR_PixelSizeX = "PixelSizeX";
        internal const string STR_PixelSizeY = "PixelSizeY";
        internal const string STR_FullWellCapacity = "FullWellCapacity";
        internal const string STR_MaxADU = "MaxADU";
        internal const string STR_ElectronsPerADU = "ElectronsPerADU";
        internal const string STR_CameraXSize = "CameraXSize";
        internal const string STR_CameraYSize = "CameraYSize";
        internal const string STR_CanAsymmetricBin = "CanAsymmetricBin";
        internal const string STR_MaxBinX = "MaxBinX";
        internal const string STR_MaxBinY = "MaxBinY";
        internal const string STR_CanSetBin11 = "CanSetBin11";
        internal const string STR_CanSetBin22 = "CanSetBin22";
        internal const string STR_CanSetBin33 = "CanSetBin33";
        internal const string STR_CanSetBin44 = "CanSetBin44";
        internal const string STR_HasShutter = "HasShutter";
        internal const string STR_HasCooler = "HasCooler";
        internal const string STR_CanSetCCDTemperature = "CanSetCCDTemperature";
        internal const string STR_CanGetCoolerPower = "CanGetCoolerPower";
        internal const string STR_SetCCDTemperature = "SetCCDTemperature";
        internal const string STR_CanAbortExposure = "CanAbortExposure";
        internal const string STR_CanStopExposure = "CanStopExposure";
        internal const string STR_MinExposure = "MinExposure";
        internal const string STR_MaxExposure = "MaxExposure";
        internal const string STR_StepExposure = "StepExposure";
        internal const string STR_CanPulseGuide = "CanPulseGuide"; 
        internal const string STR_CanSetGain = "CanSetGain";
        internal const string STR_Gain = "Gain";
        internal const string STR_GainMax = "MaxGain";
        internal const string STR_GainMin = "MinGain";
        internal const string STR_GainStep = "StepGain";
        internal const string STR_CanSetOffset = "CanSetOffset";
        internal const string STR_Offset = "Offset";
        internal const string STR_OffsetMax = "MaxOffset";
        internal const string STR_OffsetMin = "MinOffset";
        internal const string STR_OffsetStep = "StepOffset";
        internal const string STR_CanSetSpeed = "CanSetSpeed";
        internal const string STR_Speed = "Speed";
        internal const string STR_CanSetCFW = "CanSetCFW";
        internal const string STR_RemoveOverscan = "RemoveOverscan";
        internal const string STR_CanSetUsbTraffic = "CanSetUSBTraffic";
        internal const string STR_usbtraffic = "USBTraffic";
        internal const string STR_usbtrafficMax = "MaxUSBTraffic";
        internal const string STR_usbtrafficMin = "MinUSBTraffic";
        internal const string STR_usbtrafficStep = "StepUSBTraffic";
        /// <summary>
        /// The three Preset lists are each stored as one comma-separated string and split back into
        /// Common arrays by ReadProfile; STR_PresetIndex saves which slot of presetOffsetList
        /// CommandString updates.
        /// </summary>
        internal const string STR_presetKeywords = "PresetKeywords";
        internal const string STR_presetGains = "PresetGains";
        internal const string STR_presetOffsets = "PresetOffsets";
        internal const string STR_PresetIndex = "PresetIndex";
        internal const string STR_CanSetTransferBits = "CanSetTransferBits";
        internal const string STR_TransferBits = "TransferBits";
        internal const string STR_CanSetRENLATORGuidePortOnOff = "CanSetRENLATORGuidePortOnOff";
        internal const string STR_RENLATORGuidePortOnOff = "RENLATORGuidePortOnOff";
        internal const string STR_CanRemoveRowNoise = "CanRemoveRowNoise";
        internal const string STR_RemoveRowNoise = "RemoveRowNoise";    
        internal const string STR_CanDDRBufferCapacity = "CanDDRBufferCapacity";
        /// <summary>
        /// The saved read mode is applied with SetNORRETIAReadMode when Connected opens the camera,
        /// before InitNORRETIA runs.
        /// </summary>
        internal const string STR_currentReadMode = "CurrentReadMode";    

        /// <summary>
        /// Windows adds the directory passed here to the DLL search path, so native libraries
        /// loaded afterwards are looked up there. The constructor calls it before any libqhyccd
        /// entry point is touched; a false return means the call failed.
        /// </summary>
        [DllImport("kernel32.dll", CharSet = CharSet.Auto)]
        [return: MarshalAs(UnmanagedType.Bool)]
        static extern bool SetDllDirectory(string path);
        /// <summary>
        /// True while InitNORRETIAResource has succeeded and no disconnect has happened since; both
        /// InitialiseNORRETIA and the Connected setter read and set it.
        /// </summary>
        bool isNORRETIAResouceInitialized = false;
        /// <summary>
        /// Pixel and chip dimensions as reported by GetNORRETIAChipInfo at connect. PixelSizeX and
        /// PixelSizeY return the pixel values; before the first connect they hold what ReadProfile
        /// loaded.
        /// </summary>
        double ccdpixelw;
        double ccdpixelh;
        double ccdchipw;
        double ccdchiph;
        /// <summary>
        /// ccdimagew and ccdimageh are the full image width and height in unbinned pixels. They
        /// back CameraXSize and CameraYSize, size ImgData, and bound the region checks in
        /// StartExposure; with overscan removal on they become the effective area size.
        /// </summary>
        uint ccdimagew;
        uint ccdimageh;
        /// <summary>
        /// These three defaults hold until ReadProfile loads saved values; none of them is read
        /// from the camera.
        /// </summary>
        double fullWellCapacity = 65535;
        uint maxADU = 255;
        double electronsPerADU = 1.0;
        bool canAsymmetricBin = false;

        /// <summary>
        /// Width and height of the last frame the SDK returned. Connect sets them to the chip size,
        /// DownloadImage overwrites them, and ImageArray compares them with NumX and NumY before
        /// handing out the image.
        /// </summary>
        uint curCCDimageW;
        uint curCCDimageH;
        /// <summary>
        /// Bits per pixel and channel count of the last frame; FillImageArray unpacks two bytes per
        /// pixel when ccdbpp is 16 and one byte for any other value.
        /// </summary>
        uint ccdbpp;
        uint ccdchannels;
        /// <summary>
        /// Effective area from GetNORRETIAEffectiveArea; only the two sizes are used, to replace
        /// the image size when overscan removal is on.
        /// </summary>
        uint effectiveStartX;
        uint effectiveStartY;
        uint effectiveSizeX;
        uint effectiveSizeY;
        /// <summary>
        /// Current binning per axis. The BinX and BinY setters accept only 1 to 4, and GetOneFrame
        /// sends both with SetNORRETIABinMode before every frame.
        /// </summary>
        uint binx = 1;
        uint biny = 1;
        SensorType sensorType = SensorType.Monochrome;
        string sensorName = "NORRETIA";
        /// <summary>
        /// Region of interest set through StartX, StartY, NumX and NumY, in binned pixels:
        /// StartExposure multiplies these by the bin factor before comparing with the unbinned
        /// image size. Each connect resets the size to the full image and leaves the start as it
        /// was.
        /// </summary>
        uint roistartx = 0;
        uint roistarty = 0;
        uint roisizex = 0;
        uint roisizey = 0;
        /// <summary>
        /// Copy of the region last sent with SetNORRETIAResolution; GetOneFrame compares the four
        /// roi fields against it to decide whether the region must be sent again.
        /// </summary>
        uint lastroistartx = 0;
        uint lastroistarty = 0;
        uint lastroisizex = 0;
        uint lastroisizey = 0;
        /// <summary>
        /// Driver-side cooler switch. The target temperature is sent to the SDK from the
        /// CCDTemperature getter only while this is true, and CoolerPower reports 0 while it is
        /// false.
        /// </summary>
        bool coolerOnState = false;
        double coolerPower = 0.0;
        double ccdTemperature = 25.0;
        double ccdSetTemperature = 0.0;   //default target Temperature while open camera
        bool fastReadout = false;
        bool canAbortExposure = true;     //the default value, from info in configuration 
        bool canStopExposure = true;      //the default value, from info in configuration 
        /// <summary>
        /// Index into readoutModes; the ReadoutMode setter only stores it.
        /// </summary>
        short readoutMode = 0;
        internal ArrayList readoutModes;
        /// <summary>
        /// Local time taken when StartExposure accepts an exposure; LastExposureStartTime converts
        /// it to UTC for output.
        /// </summary>
        DateTime exposureStart = DateTime.MinValue;
        /// <summary>
        /// Exposure in seconds last accepted by the camera, -1 until the first success.
        /// LastExposureDuration returns it, so after a dark frame shorter than ExposureMin it
        /// reports the raised value.
        /// </summary>
        double cameraLastExposureDuration = -1;
        /// <summary>
        /// cameraLastOffset, cameraLastSpeed, cameraLastUSBTraffic and cameraLastGain each hold the
        /// value of their control that the camera last accepted in GetOneFrame; the Connected
        /// setter resets them when it closes the camera.
        /// </summary>
        uint cameraLastOffset = 0xFFFFFFFF;
        uint cameraLastSpeed = 0xFFFFFFFF;
        bool cameraLightOrDarkMode = true; //true->light, false->dark.   light is open shutter, dark is close shutter
        uint cameraLastUSBTraffic = 0xFFFFFFFF;
        uint cameraLastGain = 0xFFFFFFFF;
        /// <summary>
        /// Set to true just before and back to false just after the blocking ControlNORRETIAGuide
        /// call in PulseGuide.
        /// </summary>
        bool isPulseGuiding = false;
        /// <summary>
        /// False from the start of each StartExposure until DownloadImage has filled
        /// cameraImageArray; ImageReady, ImageArrayVariant and the two LastExposure properties test
        /// it.
        /// </summary>
        bool cameraImageReady;
        /// <summary>
        /// Pixel values indexed [x, y], allocated by StartExposure at NumX by NumY and filled by
        /// FillImageArray; ImageArray returns this array itself.
        /// </summary>
        int[,] cameraImageArray;
        /// <summary>
        /// Boxed copy rebuilt on every ImageArrayVariant read.
        /// </summary>
        object[,] cameraImageArrayVariant;
        /// <summary>
        /// Raw bytes from C_GetNORRETIASingleFrame. Connected allocates it once at width times
        /// height times two, enough for one full 16-bit frame.
        /// </summary>
        byte[] ImgData;

        /// <summary>
        /// Written by StartExposure and by the GetOneFrame and DownloadImage threads; read by
        /// CameraState, StopExposure and the disconnect wait loop, which spins until it returns to
        /// cameraIdle.
        /// </summary>
        CameraStates cameraState = CameraStates.cameraIdle;
        /// <summary>
        /// oneFrameThread runs GetOneFrame for each exposure; threadDownload runs DownloadImage,
        /// started from inside GetOneFrame.
        /// </summary>
        Thread oneFrameThread;
        Thread threadDownload;
        /// <summary>
        /// cfwStatus mirrors colorFilter[0], the request flag read from shared memory, and
        /// colorFilter[1] is the requested slot. The array has six slots for get_filter_sharedData
        /// to fill.
        /// </summary>
        int cfwStatus = 0;
        int[] colorFilter = new int[6];
        /// <summary>
        /// Requested wheel position as a digit character; cfwPosQueryTimer_Elapsed stops polling
        /// once the reported position text equals it.
        /// </summary>
        char targetCFWPos = '0';
        /// <summary>
        /// Shared-memory channel for the filter wheel: aTimer reads move requests from it and the
        /// position timer writes the current position back. Connect initialises it and disconnect
        /// closes it.
        /// </summary>
        ShareMemCFW cfw = new ShareMemCFW();

        private System.Timers.Timer aTimer;          //open the cfw fliter moving
        private System.Timers.Timer cfwStatusTimer;  //in addition query the status of cfw fliter
        /// <summary>
        /// Fires every 10 ms during a capture to read the DDR buffer level; created at connect and
        /// started by startCheckDDRStatus.
        /// </summary>
        private System.Timers.Timer ddrStatusTimer;
        
        /// <summary>
        /// Set by stopCheckDDRStatus when the frame has finished; the next ddrStatusTimer tick
        /// prints End Capture and stops the timer itself.
        /// </summary>
        private bool ddrStatusTimer_stopped = false;

        /// <summary>
        /// Static, so one status window serves every instance; Connected and
        /// SetDDRStatusLoggerEnabled create it again if it is missing or has been disposed.
        /// </summary>
        private static DDRStatusInfo ddrStatusDialog= null;
        /// <summary>
        /// lastDDRNum is reset to uint.MaxValue at the start of each capture, so the first valid
        /// reading always counts as a change and is printed.
        /// </summary>
        private uint lastDDRNum = 0xFFFFFFFF;
        /// <summary>
        /// curDDRNum is the latest DDR fill level and ddrReadThreshold the value read from
        /// DDR_BUFFER_READ_THRESHOLD; a level at or above the threshold is reported as the start of
        /// data transfer.
        /// </summary>
        uint curDDRNum = 0;
        uint ddrReadThreshold = 0xFFFFFFFF;
        /// <summary>
        /// True from the start of a capture until a zero buffer level has been reported; the
        /// transfer message is printed only once this is false.
        /// </summary>
        bool waitForDataEnter = false;
        /// <summary>
        /// Frame counter shown in the status dialog; reset on connect and incremented by
        /// GetOneFrame after every attempt, aborted or not.
        /// </summary>
        int currentFrameIndex = 0;
        /// <summary>
        /// Count of captures whose End Capture line is in the dialog; startCheckDDRStatus clears
        /// the dialog once it passes 5.
        /// </summary>
        int shownMsgCount =0;
        /// <summary>
        /// Armed by startCheckDDRStatus when a threshold was read, and cleared after the transfer
        /// message, so that message prints at most once per capture.
        /// </summary>
        bool startDataTransfer = false;
        bool forceStop = false;      //Abortexposure and stopExoposure will set it as true

        //Constructor - Must be public for COM registration!
        public Camera()
        {
            // The native SDK DLL is loaded from the x64 or x86 subfolder next to this assembly,
            // matching the process bitness. This must be set before InitialiseNORRETIA makes the
            // first libqhyccd call.
            string ExecPathName = Process.GetCurrentProcess().MainModule.FileName;
            // IntPtr.Size is 8 in a 64-bit process and 4 in a 32-bit one, so a 64-bit host gets
            // the x64 folder beside the assembly.
            bool is64BitProcess = (IntPtr.Size == 8);
            var driverExeDir = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
            String dllDirectory = Path.Combine(driverExeDir, (is64BitProcess ? "x64" : "x86"));
            // If the folder cannot be set the constructor throws, so COM creation of the driver
            // fails before the SDK is started.
            if (SetDllDirectory(dllDirectory) == false)
            {
                throw new System.ComponentModel.Win32Exception();
            }
            // InitialiseNORRETIA loads the saved profile and starts the SDK; if
            // InitNORRETIAResource fails the constructor throws DriverException.
            InitialiseNORRETIA();
            Trace.WriteLine("ASCOM|Driver.cs|Camera()|DriverID:" + driverID);
            // Fixed list of two modes; ReadoutMode is an index into it, 0 for Fast and 1 for
            // Normal.
            readoutModes = new ArrayList();
            readoutModes.Add("Fast");
            readoutModes.Add("Normal");
        }

        #region ICamera Implementation
        /// <summary>
        /// Runs whether or not a camera is connected. The form scans for devices itself, and the
        /// dialog is shown only if at least one was found.
        /// </summary>
        public void SetupDialog()
        {
            // Logging is always done on Debug for the Setup Dialog
            // otherwise we could not see what is going on if we are setting up the properties

            bool beenhere = IsConnected;

            using (SetupDialogForm F = new SetupDialogForm())
            {
                Log.LogMessage("SetupDialog", "init properties");
                F.showAscomDriverVersion();
                // A count of zero skips the dialog and shows a message box instead, leaving all
                // settings and the profile untouched.
                int foundCamerasCount = F.ScanNORRETIADevices();
                if (foundCamerasCount > 0)
                {
                    F.showFWInfo();
                    DialogResult result = F.ShowDialog();
                    if (result == DialogResult.OK)
                    {
                        // Both axes take the single bin value chosen in the form, which keeps binx
                        // equal to biny as StartExposure requires when CanAsymmetricBin is false.
                        binx = Common.curbinmode;
                        biny = Common.curbinmode;
                        // Saved only when the dialog closes with OK; any other result leaves the
                        // profile as it was.
                        WriteProfile();
                    }
                }
                else
                {
                    MessageBox.Show("Not found NORRETIA cameras, Please make sure camera is connected properly.");
                }
            }
            Log.LogMessage("SetupDialog", "done");

        }

        /// <summary>
        /// A new empty list on every read, so clients see no custom actions.
        /// </summary>
        public ArrayList SupportedActions
        {
            get
            {
                Log.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList();
            }
        }

        /// <summary>
        /// Throws in both cases: ActionNotImplementedException when connected,
        /// NotConnectedException otherwise.
        /// </summary>
        public string Action(string actionName, string actionParameters)
        {
            if (IsConnected)
                throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
            else
                throw new ASCOM.NotConnectedException("no camera connected");
        }

        /// <summary>
        /// Checks the connection, then runs the command through CommandString and discards its text
        /// result.
        /// </summary>
        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            CommandString(command, raw);
        }

        /// <summary>
        /// The command runs through CommandString and its result is ignored; every call that does
        /// not throw returns false.
        /// </summary>
        public bool CommandBool(string command, bool raw)
        {

            CheckConnected("CommandBool");
            CommandString(command, raw);

            return false;
        }

        /// <summary>
        /// Matches by substring and has no connection check. get_offset returns the stored offset;
        /// any other text is handled as a set request whose number follows the prefix 'set_offset
        /// '.
        /// </summary>
        public string CommandString(string command, bool raw)
        {
            if (command.Contains("get_offset"))
            {
                return Common.curoffset.ToString();
            }
            // The SDK call in this block sends Common.curoffset as it stood before this command.
            // The new number parsed below is stored afterwards and reaches the camera through
            // GetOneFrame's offset check on the next frame, because it then differs from
            // cameraLastOffset.
            if (command.Contains("set_offset"))
            {
                // As elsewhere in this class, a 0 result from IsNORRETIAControlAvailable is taken
                // to mean the control exists.
                uint ret = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, StructModel.CONTROL_ID.CONTROL_OFFSET);
                if (ret == 0)
                {
                    ret = libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_OFFSET, Common.curoffset);
                    if (ret != 0)
                    {
                        return "Setup OFFSET Failed";
                    }
                }
                else
                {
                    return "Not Support OFFSET";
                }
            }

            // Strips the prefix and parses the rest: 'set_offset 30' gives 30. Text that is not a
            // plain unsigned number makes Convert.ToUInt32 throw, and nothing below runs.
            Common.curoffset = Convert.ToUInt32(command.Replace("set_offset ", ""));
            // The same value is copied into the preset slot chosen by Common.presetIndex, so the
            // preset list saved next holds it too.
            Common.presetOffsetList[Common.presetIndex] = Convert.ToUInt32(command.Replace("set_offset ", ""));
            // WriteProfile saves the new offset and preset list under the current camera's subkey.
            WriteProfile();

            return "Setup OFFSET Success";
        }

        /// <summary>
        /// Releases only the three timers; the camera handle is closed by setting Connected to
        /// false, not here.
        /// </summary>
        public void Dispose()
        {
            Log.LogMessage("Dispose", "Dispose...");
            if (aTimer != null)
                aTimer.Dispose();
            if (cfwStatusTimer != null)
                cfwStatusTimer.Dispose();
            if (ddrStatusTimer != null)
                ddrStatusTimer.Dispose();
        }

        /// <summary>
        /// Runs on a thread-pool thread every 300 ms while aTimer is running. A status of 1 in the
        /// shared block is a move request: the handler clears the flag, starts position polling and
        /// sends the order to the wheel.
        /// </summary>
        public void aTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            if (IsConnected)
            {
                //start ->"camera0", target->"postion 1", readout->"current pos = 2"

                cfw.get_filter_sharedData(ref colorFilter);
                cfwStatus = colorFilter[0];
                if (cfwStatus == 1)
                {
                    // Adding 48 maps a slot number 0 to 9 onto its ASCII digit, e.g. 2 becomes
                    // '2', which is the form both SendOrder2QHYCCDCFW and the position comparison
                    // use.
                    targetCFWPos = Convert.ToChar(colorFilter[1] + 48);

                    //clear filter status
                    cfw.set_filter_status(0); //clear filter only once

                    Log.LogMessage("aTimer", "start cfwStatusTimer...tartgetPos - (char code){0}", targetCFWPos);
                    // Polling starts before the order is sent so no early position report is
                    // missed; it is started even if the order then fails.
                    start_cfwPosQueryTimer(); //start getting filter positon while moving
                    // Sends the one-character position string; the result is only logged.
                    uint ret = libqhyccd.SendOrder2QHYCCDCFW(Common.camhandle, targetCFWPos.ToString(), 1);
                    if (ret == 0)
                    {
                        Log.LogMessage("aTimer", "SendOrder2QHYCCDCFW " + targetCFWPos.ToString());
                    }
                }

            }
        }

        /// <summary>
        /// Connected calls this on every connect. The null check keeps a single Elapsed handler
        /// across reconnects, and setting Enabled then calling Stop leaves the timer configured at
        /// 300 ms, repeating, but not running until start_aTimer.
        /// </summary>
        public void create_aTimer()
        {
            if (aTimer == null)
            {
                aTimer = new System.Timers.Timer();
                aTimer.Elapsed += new System.Timers.ElapsedEventHandler(aTimer_Elapsed);
            }
            aTimer.Interval = 300;
            aTimer.AutoReset = true;
            aTimer.Enabled = true;
            aTimer.Stop();
        }

        /// <summary>
        /// create_aTimer must have run first; before that aTimer is null and this throws
        /// NullReferenceException.
        /// </summary>
        public void start_aTimer()
        {
            aTimer.Start();
        }

        public void stop_aTimer()
        {
            aTimer.Stop();
        }

        /// <summary>
        /// Runs every 500 ms while polling. GetQHYCCDCFWStatus fills Common.curCFWPos, whose first
        /// element is the position digit; it is published to shared memory and compared with the
        /// target.
        /// </summary>
        public void cfwPosQueryTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            if (IsConnected && Common.canSetCFW == true)
            {
                uint ret = libqhyccd.GetQHYCCDCFWStatus(Common.camhandle, Common.curCFWPos);
                if (ret == 0)
                {
                    Log.LogMessage("cfwStatusTimer", "cfw status " + Common.curCFWPos[0].ToString());
                    // The first element is converted through its text, so a reported '3' is stored
                    // as the integer 3.
                    cfw.set_filter_curPos(Convert.ToInt32(Common.curCFWPos[0].ToString()));

                    // Equality of the two one-character strings means the wheel reached the
                    // target, and polling stops until the next request.
                    if (string.Compare(Common.curCFWPos[0].ToString(), targetCFWPos.ToString()) == 0) //cfw pos move done
                    {
                        Log.LogMessage("cfwStatusTimer", "CFW move done.  stop cfwStatusTimer");
                        stop_cfwPosQueryTimer();
                    }
                }
            }
        }

        /// <summary>
        /// Same pattern as create_aTimer with a 500 ms interval: one handler across reconnects,
        /// configured but stopped.
        /// </summary>
        public void create_cfwPosQueryTimer()
        {
            if (cfwStatusTimer == null)
            {
                cfwStatusTimer = new System.Timers.Timer();
                cfwStatusTimer.Elapsed += new System.Timers.ElapsedEventHandler(cfwPosQueryTimer_Elapsed);
            }
            cfwStatusTimer.Interval = 500;
            cfwStatusTimer.AutoReset = true;
            cfwStatusTimer.Enabled = true;
            cfwStatusTimer.Stop();
        }

        public void start_cfwPosQueryTimer()
        {
            cfwStatusTimer.Start();
        }

        public void stop_cfwPosQueryTimer()
        {
            cfwStatusTimer.Stop();
        }

        /// <summary>
        /// The getter just reports Common.connectedState. The setter returns at once when the value
        /// already matches; otherwise it runs the open or close sequence below, throwing
        /// DriverException when a required step fails.
        /// </summary>
        public bool Connected
        {
            get
            {
                Log.LogMessage("Connected Get", IsConnected.ToString());
                return IsConnected;
            }
            set
            {
                Log.LogMessage("Connected Set", value.ToString());

                if (value == IsConnected)
                    return;

                if (value)
                {
                    uint ret;
                    // The constructor has already called InitNORRETIAResource. This repeats it only
                    // after a disconnect has cleared the flag.
                    if (isNORRETIAResouceInitialized == false)
                    {
                        // Failure here throws before any device is scanned, so the driver stays
                        // disconnected.
                        ret = libqhyccd.InitNORRETIAResource();
                        if (ret == 0)
                        {
                            Log.LogMessage("Connected Set", "InitNORRETIAResource Success");
                            isNORRETIAResouceInitialized = true;
                        }
                        else
                            throw new ASCOM.DriverException("Init NORRETIA Resource failed, please contact the author");
                    }
                    Log.LogMessage("Connected Set", "ScanNORRETIA");
                    // ScanNORRETIA returns the number of cameras found; zero goes to the not-found
                    // branch at the end.
                    ret = libqhyccd.ScanNORRETIA();
                    if (ret > 0)
                    {
                        Log.LogMessage("Connected Set", "OpenNORRETIA");
                        // Common.camid comes from the LastCamId value read by ReadProfile, so this
                        // opens the camera last chosen in the setup dialog rather than simply the
                        // first one found.
                        Common.camhandle = libqhyccd.OpenNORRETIA(Common.camid);
                        // A zero handle means the open failed; the else branch clears
                        // connectedState and throws.
                        if (Common.camhandle != (IntPtr)0)
                        {
                            Log.LogMessage("Connected Set", "Connected to camera " + Common.curCamId);

                            // ret is set to a non-zero value first, so that if SetNORRETIAReadMode
                            // throws, the failure is logged and connecting goes on without the
                            // read mode.
                            ret = 1;
                            try {
                                ret = libqhyccd.SetNORRETIAReadMode(Common.camhandle, Common.currentReadMode);
                            } catch (Exception)
                            {
                                Trace.WriteLine("ASCOM|Driver.cs|Connected|Call libqhyccd.SetNORRETIAReadMode failur");
                            }

                            // A failed read mode is only traced; connecting goes on.
                            if (ret != 0)
                            {
                                Trace.WriteLine("ASCOM|Driver.cs|Connected|SetNORRETIAReadMode failur");
                            }
                            else
                            {
                                Trace.WriteLine("ASCOM|Driver.cs|Connected|SetNORRETIAReadMode Success.Mode =" + Common.currentReadMode.ToString());
                                Log.LogMessage("SetNORRETIAReadMode", "SetNORRETIAReadMode success");
                            }

                            // Stream mode 0 is set before InitNORRETIA, and this driver takes one
                            // frame at a time.
                            ret = libqhyccd.SetNORRETIAStreamMode(Common.camhandle, 0);

                            // InitNORRETIA must succeed before chip info and the effective area are
                            // read. Those calls below depend on the opened and initialised handle.
                            ret = libqhyccd.InitNORRETIA(Common.camhandle);
                            // Unlike the read mode, a failed InitNORRETIA throws, and
                            // connectedState stays false.
                            if (ret != 0)
                                throw new ASCOM.DriverException("Init NORRETIA failed.");
                            Log.LogMessage("Connected Set", "InitNORRETIA success");

                            // The shared filter block is reset on each connect, then told whether
                            // this camera model can report its wheel position.
                            cfw.init_filter();
                            // Common.camid holds the camera id text; it is passed so the model
                            // prefix before the first dash can be matched.
                            if (CanQueryCFWStatus(Common.camid.ToString()) == true)
                            {
                                cfw.set_filter_canQueryPos(1);
                            }
                            else
                            {
                                cfw.set_filter_canQueryPos(0);
                            }


                            // Fills chip size, image size, pixel size and bits per pixel through
                            // the ref arguments, replacing the values ReadProfile loaded earlier.
                            ret = libqhyccd.GetNORRETIAChipInfo(Common.camhandle, ref ccdchipw, ref ccdchiph, ref ccdimagew, ref ccdimageh, ref ccdpixelw, ref ccdpixelh, ref ccdbpp);
                            if (ret != 0)
                                throw new ASCOM.DriverException("Get NORRETIA Chip Info failed");
                            // The current size starts at the full chip size read from the camera;
                            // the ROI starts at CameraXSize by CameraYSize, set below.
                            curCCDimageW = ccdimagew;
                            curCCDimageH = ccdimageh;
                            // The effective area is read on every connect but only used when
                            // overscan removal is on.
                            ret = libqhyccd.GetNORRETIAEffectiveArea(Common.camhandle, ref effectiveStartX, ref effectiveStartY, ref effectiveSizeX, ref effectiveSizeY);
                            if (ret != 0)
                                throw new ASCOM.DriverException("Get NORRETIA effective area failed");
                            // With overscan removal on, the exposed image size becomes the
                            // effective area: a 3032 by 2016 image with a 3000 by 2000 effective
                            // area makes CameraXSize report 3000. GetOneFrame sends the same flag
                            // to the SDK before each frame.
                            if (Common.removeOverscan == true)
                            {
                                ccdimagew = effectiveSizeX;
                                ccdimageh = effectiveSizeY;
                            }
                            // Each connect resets the region size to the whole image; StartX and
                            // StartY keep their earlier values.
                            roisizex = ccdimagew;
                            roisizey = ccdimageh;

                            // Two bytes per pixel covers a 16-bit frame: 800 by 600 gives 960000
                            // bytes. The buffer is sized from the unbinned, possibly trimmed size
                            // and is not resized later.
                            uint length = ccdimagew * ccdimageh * 2u;
                            if (length > 0)
                            {
                                ImgData = new byte[length];
                            }
                            else
                            {
                                Log.LogMessage("new ImgData failed", " 0 ");
                                throw new ASCOM.DriverException("MaxFrameLength is 0, Please contact the developer.");
                            }                

                            // From here on IsConnected is true, so the property getters work and
                            // the timer handlers start acting.
                            Common.connectedState = true;

                            // The three optional settings below are sent only when the profile
                            // marks them supported; their results are not checked.
                            if (Common.canSetRENLATORGuidePortOnOff == true)
                            {
                                libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CAM_RENLATOR_GUIDE_MODE, Common.renlatorGuidePortOnOff);
                                Log.LogMessage("Connected Set", "RENLATOR Guide Mode " + Common.renlatorGuidePortOnOff.ToString());
                            }
                            if (Common.canSetTransferBits == true)
                            {
                                libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_TRANSFERBIT, Common.curbits);
                                Log.LogMessage("Connected Set", "transferBits " + Common.curbits.ToString());
                            }
                            if (Common.canDelRowNoise == true)
                            {
                                libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_ROWNOISERE, Common.delRowNoise);
                                Log.LogMessage("Connected Set", "DelRowNoise " + Common.delRowNoise.ToString());
                            }

                            // Timers are created before the DDR dialog, and aTimer is started
                            // last, once the handle and the shared block are ready for its
                            // handler.
                            create_aTimer();
                            create_cfwPosQueryTimer();

                            create_ddrStatusTimer();
                            // The dialog is static and may outlive an earlier instance; it is
                            // replaced only if missing or disposed.
                            if (ddrStatusDialog == null || ddrStatusDialog.IsDisposed)
                            {
                                Log.LogMessage("Connect Set", "new DDRStatusInfo");
                                ddrStatusDialog = new DDRStatusInfo();
                            }

                            // Frame numbering in the status dialog restarts at 0 for each
                            // connection.
                            currentFrameIndex = 0;

                            Log.LogMessage("Connected Set", "start aTimer");
                            start_aTimer();
                        }
                        else
                        {
                            // Reached when OpenNORRETIA returned a zero handle.
                            Common.connectedState = false;
                            throw new ASCOM.DriverException("connect " + Common.curCamId + " failure");
                        }
                    }
                    else
                    {
                        // Reached when ScanNORRETIA found no camera; a message box is shown and
                        // then DriverException is thrown.
                        Log.LogMessage("Connected Get", IsConnected.ToString());
                        MessageBox.Show("ASCom---Connected  set end2");
                        throw new ASCOM.DriverException("Not found NORRETIA device. Please check the usblink or the power");
                    }
                }
                else
                {
                    // Disconnect path: timers are stopped first so no handler calls the SDK while
                    // the camera is being closed. ddrStatusDialog must already exist here, which a
                    // successful connect ensures.
                    stop_aTimer();
                    stop_cfwPosQueryTimer();

                    stop_ddrStatusTimer();
                    ddrStatusDialog.ClearMsg();
                    ddrStatusDialog.Hide();
                    // Clearing this flag makes startCheckDDRStatus and the DDR timer handler do
                    // nothing until SetDDRStatusLoggerEnabled turns it on again.
                    Common.ddrStatusLoggerEnabled = false;

                    uint ret = uint.MaxValue;
                    if (Common.camhandle != (IntPtr)0)
                    {                       

                        // this is a hack to make stop worky
                        // we want to stop a video frame and return.
                        // cancelling and closing while not exposing
                        // may be a bug to be fixed in SDK
                        ret = libqhyccd.CancelNORRETIAExposingAndReadout(Common.camhandle);
                        this.forceStop = true; //cancel read down trigger
                        if (ret == 0)
                            Log.LogMessage("Connected Set", "CancelNORRETIAExposingAndReadout");
                        else
                            Log.LogMessage("Connected Set", "CancelNORRETIAExposingAndReadout failure");

                        // Waits with no timeout for the exposure threads to set cameraIdle.
                        // forceStop makes GetOneFrame leave its wait loop and skip the download,
                        // so an aborted frame ends within about 100 ms; a DownloadImage already
                        // running must still finish first.
                        while (cameraState != CameraStates.cameraIdle)
                        {
                            Thread.Sleep(1);
                        }

                        // Binning goes back to 1x1 before the handle is closed; the result is
                        // overwritten by the close call without being checked.
                        ret = libqhyccd.SetNORRETIABinMode(Common.camhandle, 1, 1);
                        Log.LogMessage("Connected set", "Reset Bin before close");

                        ret = libqhyccd.CloseNORRETIA(Common.camhandle);

                        if (ret == 0)
                            Log.LogMessage("Connected Set", "CloseNORRETIA");
                        else
                            Log.LogMessage("Connected Set", "CloseNORRETIA failure");

                        // The camera opens again with its own defaults, so the next frame sends every setting.
                        cameraLastExposureDuration = -1;
                        cameraLastGain = cameraLastOffset = cameraLastSpeed = cameraLastUSBTraffic = 0xFFFFFFFF;
                        // All four region caches go to 0, and since NumX and NumY must be at least
                        // 1 for an exposure, the first region after reconnecting always differs
                        // and is sent again.
                        lastroistartx = lastroistarty = lastroisizex = lastroisizey = 0;
                        // Resets the shutter cache to light mode, so the next light frame sends no
                        // shutter command and the next dark frame sends one.
                        cameraLightOrDarkMode = true;
                    }

                    // The shared filter block is closed even when no handle was open.
                    cfw.close_filter();

                    // Only the flag is cleared here. The next connect calls InitNORRETIAResource
                    // again because of this flag.
                    if (isNORRETIAResouceInitialized == true)
                    {
                        isNORRETIAResouceInitialized = false;
                        Log.LogMessage("Connected Set", "reset status");
                    }

                    // Cleared last, after the close; getters that check the connection throw
                    // NotConnectedException from here on.
                    Common.connectedState = false;
                    Log.LogMessage("Connected Set", "Disconnecting camera done! ");
                }
            }
        }

        public string Description
        {
            get
            {
                Log.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
      
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
              
                string driverInfo = "Information about the driver itself. Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                Log.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
    
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
    
                // Same major.minor form as DriverInfo, e.g. '1.2'.
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                Log.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                Log.LogMessage("InterfaceVersion Get", "3");
                // Parses the literal to give 3, the interface version of ICameraV3.
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                // Name is the camera id text loaded from the profile, and it is returned even when
                // disconnected.
                string name = Common.camid.ToString();
                Log.LogMessage("Name Get", name);
                return name;
            }
        }

        public void AbortExposure()
        {
            if (IsConnected)
            {
                // The flag comes from the profile; when it is false the call throws even if
                // nothing is exposing.
                if (canAbortExposure)
                {
                    // Only cameraExposing is acted on; in any other state, including reading or
                    // download, the call returns without effect.
                    if (cameraState == CameraStates.cameraExposing)
                    {
                        Log.LogMessage("AbortExposure", "called AbortExposure");

                        // The SDK cancel comes first, then forceStop lets the GetOneFrame thread
                        // leave its wait loop, skip the download and set cameraIdle.
                        libqhyccd.CancelNORRETIAExposingAndReadout(Common.camhandle);
                        this.forceStop = true; //cancel read down trigger
                    }
                }
                else
                {
                    throw new ASCOM.InvalidOperationException("not support AbortExposure");
                }
            }
            else
            {
                throw new ASCOM.NotConnectedException("no camera connected");

            }
        }

        public short BayerOffsetX
        {
            get
            {
                // Throws whenever read, connected or not.
                Log.LogMessage("BayerOffsetX Get Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("BayerOffsetX", false);
            }
        }

        public short BayerOffsetY
        {
            get
            {
                Log.LogMessage("BayerOffsetY Get Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("BayerOffsetY", false);
            }
        }

        public short BinX
        {
            get
            {
                Log.LogMessage("BinX Get", binx.ToString());
                return (short)binx;
            }
            set
            {
                Log.LogMessage("BinX Set", value.ToString());
                // The range check uses the profile's maxBinX and the switch then requires the
                // matching CanSetBin flag: with maxBinX 4 and only 1x1 and 2x2 allowed, a value of
                // 3 passes the first check and is rejected by the second.
                if (value > Common.maxBinX || value < 1)
                {
                    throw new ASCOM.InvalidValueException("BinX", value.ToString(), Common.maxBinX.ToString());
                }

                switch (value)
                {
                    case 1:
                        if (Common.canSetBin11 == true)
                        {
                            binx = 1;
                            // Common.curbinmode is shared by both axes, so it holds whichever of
                            // BinX or BinY was set last.
                            Common.curbinmode = 1;
                        }
                        else
                            throw new ASCOM.InvalidValueException("BinX", value.ToString(), "1");
                        break;
                    case 2:
                        if (Common.canSetBin22 == true)
                        {
                            binx = 2;
                            Common.curbinmode = 2;
                        }
                        else
                            throw new ASCOM.InvalidValueException("BinX", value.ToString(), "2");
                        break;
                    case 3:
                        if (Common.canSetBin33 == true)
                        {
                            binx = 3;
                            Common.curbinmode = 3;
                        }
                        else
                            throw new ASCOM.InvalidValueException("BinX", value.ToString(), "3");
                        break;
                    case 4:
                        if (Common.canSetBin44 == true)
                        {
                            binx = 4;
                            Common.curbinmode = 4;
                        }
                        else
                            throw new ASCOM.InvalidValueException("BinX", value.ToString(), "4");
                        break;
                    default:
                        break;
                }
            }
        }

        public short BinY
        {
            get
            {
                Log.LogMessage("BinY Get", biny.ToString());
                return (short)biny;
            }
            set
            {
                Log.LogMessage("BinY Set", value.ToString());
                // Same checks as BinX, against maxBinY and the same square-bin flags.
                if (value > Common.maxBinY || value < 1)
                {
                    throw new ASCOM.InvalidValueException("BinY", value.ToString(), Common.maxBinY.ToString());
                }

                switch (value)
                {
                    case 1:
                        if (Common.canSetBin11 == true)
                        {
                            biny = 1;
                            Common.curbinmode = 1;
                        }
                        else
                            throw new ASCOM.InvalidValueException("BinY", value.ToString(), "1");
                        break;
                    case 2:
                        if (Common.canSetBin22 == true)
                        {
                            biny = 2;
                            Common.curbinmode = 2;
                        }
                        else
                            throw new ASCOM.InvalidValueException("BinY", value.ToString(), "2");
                        break;
                    case 3:
                        if (Common.canSetBin33 == true)
                        {
                            biny = 3;
                            Common.curbinmode = 3;
                        }
                        else
                            throw new ASCOM.InvalidValueException("BinY", value.ToString(), "3");
                        break;
                    case 4:
                        if (Common.canSetBin44 == true)
                        {
                            biny = 4;
                            Common.curbinmode = 4;
                        }
                        else
                            throw new ASCOM.InvalidValueException("BinY", value.ToString(), "4");
                        break;
                    default:
                        break;
                }
            }
        }

        public double CCDTemperature
        {
            get
            {
                // CanSetCCDTemperature throws NotConnectedException when disconnected, so this
                // getter does too.
                if (CanSetCCDTemperature == true)
                {
                    if (coolerOnState == true)
                    {
                        // Each read fetches the current temperature and then re-sends the target
                        // through ControlNORRETIATemp, so the camera is driven toward
                        // SetCCDTemperature only as often as a client reads this property.
                        ccdTemperature = libqhyccd.GetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_CURTEMP);
                        libqhyccd.ControlNORRETIATemp(Common.camhandle, ccdSetTemperature);
                    }
                    else
                        ccdTemperature = 25.0;

                }
                else
                    ccdTemperature = 25.0;

                // Any reading outside -280 to 100 degrees throws instead of being returned; the
                // fixed 25.0 used when the cooler is off passes.
                if (-280.0f > ccdTemperature || 100.0f < ccdTemperature)
                {
                    throw new ASCOM.InvalidValueException("value of CCDTemperature is invalid.");
                }

                return ccdTemperature;
            }
        }


        public CameraStates CameraState
        {
            get
            {
                if (IsConnected)
                {
                    return cameraState;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public int CameraXSize
        {
            get
            {
                // Full or overscan-trimmed width in unbinned pixels, as set at connect.
                if (IsConnected)
                {
                    Log.LogMessage("CameraXSize Get", ccdimagew.ToString());
                    return (int)ccdimagew;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public int CameraYSize
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("CameraYSize Get", ccdimageh.ToString());
                    return (int)ccdimageh;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool CanAbortExposure
        {
            get
            {
                // Returns the profile flag that AbortExposure also checks.
                if (IsConnected)
                {
                    Log.LogMessage("CanAbortExposure Get", true.ToString());
                    return canAbortExposure;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool CanAsymmetricBin
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("CanAsymmetricBin Get", false.ToString());
                    return canAsymmetricBin;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool CanFastReadout
        {
            get
            {
                if (IsConnected)
                {
                    // Fast readout is offered exactly when the profile says the speed can be set,
                    // and in that case the ReadoutMode setter refuses to change the mode.
                    Log.LogMessage("CanFastReadout Get", Common.canSetSpeed.ToString());
                    return Common.canSetSpeed;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool CanGetCoolerPower
        {
            get
            {
                if (IsConnected)
                {
                    // Reported from the cooler flag, not from the separate CanGetCoolerPower
                    // profile value.
                    Log.LogMessage("CanGetCoolerPower Get", Common.hasCooler.ToString());
                    return Common.hasCooler;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connnected");
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("CanPulseGuide Get", Common.hasGuiderPort.ToString());
                    return Common.hasGuiderPort; // does this camera have a auto guide port
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool CanSetCCDTemperature
        {
            get
            {
                if (IsConnected)
                {
                    // Also taken from the cooler flag, so any camera with a cooler is treated as
                    // able to set its temperature.
                    Log.LogMessage("CanSetCCDTemperature Get", Common.hasCooler.ToString());
                    return Common.hasCooler;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool CanStopExposure
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("CanStopExposure Get", true.ToString());
                    return canStopExposure;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool CoolerOn
        {
            get
            {
                if (IsConnected)
                {
                    if (Common.hasCooler == true)
                    {
                        Log.LogMessage("CoolerOn Get", coolerOnState.ToString());
                        return coolerOnState;
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException("CoolerOn", false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
            set
            {
                if (IsConnected)
                {
                    if (Common.hasCooler == true)
                    {
                        Log.LogMessage("CoolerOn Set", value.ToString());
                        // Turning the cooler on only sets the flag; no SDK call is made until the
                        // next CCDTemperature read sends the target. Turning it off sets manual
                        // PWM to 0 at once.
                        if (value == true)
                        {
                            coolerOnState = true;
                        }
                        else
                        {
                            coolerOnState = false;
                            Log.LogMessage("CoolerOn Set", "SetNORRETIAParam stop cooler");
                            libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_MANULPWM, 0);
                        }
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException("CoolerOn", false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public double CoolerPower
        {
            get
            {
                if (IsConnected)
                {
                    if (CanGetCoolerPower)
                    {
                        if (coolerOnState == true)
                        {
                            // The PWM reading is scaled from 0 to 255 onto a percentage: 128 gives
                            // 128 / 255 * 100, about 50.2.
                            coolerPower = libqhyccd.GetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_CURPWM) / 255.0 * 100.0;
                        }
                        else
                        {
                            coolerPower = 0.0;

                        }
                        
                        return coolerPower; //power percentage
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException("CoolerPower", false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public double ElectronsPerADU
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("ElectronsPerADU Get Get", "1.0");
                    return electronsPerADU;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public double ExposureMax
        {
            get
            {
                if (IsConnected)
                {
                    // Both exposure limits come from the profile; an inverted or equal pair makes
                    // both ExposureMax and ExposureMin throw.
                    if (Common.expmax <= Common.expmin)
                    {
                        throw new ASCOM.InvalidValueException("Invalid value of ExposureMax.");
                    }
                    Log.LogMessage("ExposureMax Get", Common.expmax.ToString());
                    return Common.expmax;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected.");
            }
        }

        public double ExposureMin
        {
            get
            {
                if (IsConnected)
                {
                    if (Common.expmin >= Common.expmax)
                    {
                        throw new ASCOM.InvalidValueException("Invalid value of ExposureMin.");
                    }
                    Log.LogMessage("ExposureMin Get", Common.expmin.ToString());
                    return Common.expmin;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected.");
            }
        }

        public double ExposureResolution
        {
            get
            {
                if (IsConnected)
                {
                    // Reports 0 as the exposure step while connected; Common.expstep is not used
                    // here.
                    return 0;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected.");
            }
        }

        public bool FastReadout
        {
            get
            {
                if (IsConnected)
                {
                    if (CanFastReadout == false)
                    {
                        Log.LogMessage("FastReadout Get", "Not implemented");
                        throw new ASCOM.PropertyNotImplementedException("FastReadout", false);
                    }

                    Log.LogMessage("FastReadout", "get {0}", fastReadout);
                    return fastReadout;
                }
                else
                    throw new ASCOM.NotConnectedException("No camera connected");
            }
            set
            {
                if (IsConnected)
                {
                    // The flag is only stored; GetOneFrame sends Common.curspeed, not this value.
                    if (CanFastReadout == false)
                    {
                        Log.LogMessage("FastReadout Set", "Not implemented");
                        throw new ASCOM.PropertyNotImplementedException("FastReadout", true);
                    }


                    Log.LogMessage("FastReadout", "get {0}", value);
                    fastReadout = value;
                }
                else
                    throw new ASCOM.NotConnectedException("No camera connected");
            }
        }

        public double FullWellCapacity
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("FullWellCapacity Get", fullWellCapacity.ToString());
                    return fullWellCapacity;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public short Gain
        {
            get
            {
                if (IsConnected)
                {
                    if (Common.canSetGain == true)
                    {
                        Log.LogMessage("Gain Get", Common.curgain.ToString());
                        return (short)Common.curgain;
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException(STR_Gain, false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
            set
            {
                if (IsConnected)
                {
                    if (Common.canSetGain == true)
                    {
                        // Range check uses the profile limits; the value is sent at once and kept
                        // in Common.curgain. cameraLastGain is not updated, so GetOneFrame sends
                        // this gain again before the next frame because the two then differ.
                        if (value > Common.gainmax || value < Common.gainmin)
                        {
                            throw new ASCOM.InvalidValueException("gain value out of range.");
                        }
                        Log.LogMessage("Gain Set", value.ToString());
                        Common.curgain = (uint)value;
                        libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_GAIN, value);
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException(STR_Gain, false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public short GainMax
        {
            get
            {
                if (IsConnected)
                {
                    if (Common.canSetGain == true)
                    {
                        Log.LogMessage("GainMax Get", Common.gainmax.ToString());
                        return (short)Common.gainmax;
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException("GainMax", false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public short GainMin
        {
            get
            {
                if (IsConnected)
                {
                    if (Common.canSetGain == true)
                    {
                        Log.LogMessage("GainMin Get", Common.gainmin.ToString());
                        return (short)Common.gainmin;
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException("GainMin", false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public ArrayList Gains
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("Gains Get", "Not implemented");
                    throw new ASCOM.PropertyNotImplementedException("Gains", true);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public int Offset
        {
            get
            {
                if (IsConnected)
                {
                    if (Common.canSetOffset == true)
                    {
                        Log.LogMessage("Offset Get", Common.curoffset.ToString());
                        return (int)Common.curoffset;
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException(STR_Offset, false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
            set
            {
                if (IsConnected)
                {
                    if (Common.canSetOffset == true)
                    {
                        // Same pattern as Gain: the value is sent at once, and cameraLastOffset is
                        // left unchanged so the next frame sends it again.
                        if (value > Common.offsetmax || value < Common.offsetmin)
                        {
                            throw new ASCOM.InvalidValueException("offset value out of range.");
                        }
                        Log.LogMessage("Offset Set", value.ToString());
                        Common.curoffset = (uint)value;
                        libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_OFFSET, value);
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException(STR_Offset, false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public int OffsetMax
        {
            get
            {
                if (IsConnected)
                {
                    if (Common.canSetOffset == true)
                    {
                        Log.LogMessage("OffsetMax Get", Common.offsetmax.ToString());
                        return (int)Common.offsetmax;
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException("OffsetMax", false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public int OffsetMin
        {
            get
            {
                if (IsConnected)
                {
                    if (Common.canSetOffset == true)
                    {
                        Log.LogMessage("OffsetMin Get", Common.offsetmin.ToString());
                        return (int)Common.offsetmin;
                    }
                    else
                        throw new ASCOM.PropertyNotImplementedException("OffsetMin", false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public ArrayList Offsets
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("Offsets Get", "Not implemented");
                    throw new ASCOM.PropertyNotImplementedException("Offsets", true);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public double SubExposureDuration
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("SubExposureDuration Get", "Not implemented");
                    throw new ASCOM.PropertyNotImplementedException("SubExposureDuration", true);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
            set
            {
                if (IsConnected)
                {
                    Log.LogMessage("SubExposureDuration Set", "Not implemented");
                    throw new ASCOM.PropertyNotImplementedException("SubExposureDuration", true);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool HasShutter
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("HasShutter Get", Common.hasMechanicalShutter.ToString());
                    return Common.hasMechanicalShutter;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public double HeatSinkTemperature
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("HeatSinkTemperature Get", "Not implemented");
                    throw new ASCOM.PropertyNotImplementedException("HeatSinkTemperature", false);
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public object ImageArray
        {
            get
            {
                if (IsConnected)
                {
                    // A missing image is only logged here; the size check below decides whether
                    // the array is returned.
                    if (!cameraImageReady)
                    {
                        Log.LogMessage("ImageArray Get", "Throwing InvalidOperationException because of a call to ImageArray before the first image has been taken!");
                    }
                    // The last frame size must match the current NumX and NumY: changing NumX from
                    // 800 to 400 after a frame was taken makes this throw until a new 400-wide
                    // frame is downloaded.
                    if ((curCCDimageW != roisizex) || (curCCDimageH != roisizey))
                    {
                        Log.LogMessage("ImageArray Get", "The image size getted from NORRETIA was not equals to NumX,NumY, can not display the Image data");
                        Log.LogMessage("ImageArray Get", "curCCDimageW " + curCCDimageW.ToString() + ",curCCDimageH " + curCCDimageH.ToString() + ",roisizex " + roisizex.ToString() + ",roisizey " + roisizey.ToString());
                        throw new ASCOM.InvalidOperationException("Can not show image with wrong size.");
                    }
                    // The live array is returned, not a copy; StartExposure replaces the field
                    // with a new array on the next exposure.
                    return cameraImageArray;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public object ImageArrayVariant
        {
            get
            {
                if (IsConnected)
                {
                    if (!cameraImageReady)
                    {
                        Log.LogMessage("ImageArrayVariant", "No Image Available");
                        throw new InvalidOperationException("There is no image available");
                    }
                    // Copies each pixel into a boxed object at the same [x, y] index, so an 800 by
                    // 600 image yields 480000 boxed values.
                    cameraImageArrayVariant = new object[cameraImageArray.GetLength(0), cameraImageArray.GetLength(1)];
                    for (int j = 0; j < cameraImageArray.GetLength(1); j++)
                    {
                        for (int i = 0; i < cameraImageArray.GetLength(0); i++)
                        {
                            cameraImageArrayVariant[i, j] = cameraImageArray[i, j];
                        }
                    }
                    GC.Collect();  // Force a garbage collection to release the memory
                    GC.WaitForPendingFinalizers();   // Wait until all finalisers have been called
                    return cameraImageArrayVariant;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool ImageReady
        {
            get
            {
                if (IsConnected)
                {
                    return cameraImageReady;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("IsPulseGuiding Get", isPulseGuiding.ToString());
                    return isPulseGuiding;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public double LastExposureDuration
        {
            get
            {
                // No connection check; once an image is ready it returns the duration last
                // accepted by the camera.
                if (!cameraImageReady)
                {
                    Log.LogMessage("LastExposureDuration Get", "Throwing InvalidOperationException because of a call to LastExposureDuration before the first image has been taken!");
                    throw new ASCOM.InvalidOperationException("Call to LastExposureDuration before the first image has been taken!");
                }
                Log.LogMessage("LastExposureDuration Get", cameraLastExposureDuration.ToString());
                return cameraLastExposureDuration;
            }
        }

        public string LastExposureStartTime
        {
            get
            {
                // No connection check; it throws only while no image is ready.
                if (!cameraImageReady)
                {
                    throw new ASCOM.InvalidOperationException("Call to LastExposureStartTime before the first image has been taken!");
                }
                // This is the UTC time at which StartExposure began the exposure, formatted as an
                // ISO-style timestamp.
                return exposureStart.ToUniversalTime().ToString("yyyy-MM-ddTHH:mm:ss");
            }
        }

        public int MaxADU
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("MaxADU Get", maxADU.ToString());
                    // From the profile, default 255.
                    return (int)maxADU;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public short MaxBinX
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("MaxBinX Get", Common.maxBinX.ToString());
                    return (short)Common.maxBinX;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public short MaxBinY
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("MaxBinY Get", Common.maxBinY.ToString());
                    return (short)Common.maxBinY;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public int NumX
        {
            get
            {
                // Neither get nor set checks the connection or the range; StartExposure validates
                // the region.
                Log.LogMessage("NumX Get", roisizex.ToString());
                return (int)roisizex;
            }
            set
            {
                // A negative value wraps through the uint cast, e.g. -1 becomes 4294967295, which
                // StartExposure's NumX check then rejects.
                roisizex = (uint)value;
                Log.LogMessage("NumX set", value.ToString());
            }
        }

        public int NumY
        {
            get
            {
                Log.LogMessage("NumY Get", roisizey.ToString());
                return (int)roisizey;
            }
            set
            {
                roisizey = (uint)value;
                Log.LogMessage("NumY set", value.ToString());
            }
        }

        public short PercentCompleted
        {
            //returns percentage of exposure complete
            get
            {
                // Always 100, whatever the exposure state.
                return 100;
            }
        }

        public double PixelSizeX
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("PixelSizeX Get", ccdpixelw.ToString());
                    return ccdpixelw;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public double PixelSizeY
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("PixelSizeY Get", ccdpixelh.ToString());
                    return ccdpixelh;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            if (IsConnected)
            {
                if (Common.hasGuiderPort)
                {
                    // The duration in milliseconds is cut to 16 bits: 70000 becomes 70000 - 65536
                    // = 4464.
                    ushort duration = (ushort)Duration;
                    // The guide call blocks, so isPulseGuiding is true only while it runs on this
                    // thread and is false again once PulseGuide returns.
                    isPulseGuiding = true;

                    // Direction codes passed to the SDK: west 0, south 1, north 2, east 3.
                    if (Direction == GuideDirections.guideNorth)
                    {
                        libqhyccd.ControlNORRETIAGuide(Common.camhandle, 2, duration);
                    }
                    else
                        if (Direction == GuideDirections.guideSouth)
                        {
                            libqhyccd.ControlNORRETIAGuide(Common.camhandle, 1, duration);
                        }
                        else
                            if (Direction == GuideDirections.guideEast)
                            {
                                libqhyccd.ControlNORRETIAGuide(Common.camhandle, 3, duration);

                            }
                            else
                                if (Direction == GuideDirections.guideWest)
                                {
                                    libqhyccd.ControlNORRETIAGuide(Common.camhandle, 0, duration);
                                }
                    isPulseGuiding = false;
                }
                else
                {
                    Log.LogMessage("PulseGuide", "Not implemented");
                    throw new MethodNotImplementedException("PulseGuide");
                }
            }
            else
                throw new ASCOM.NotConnectedException("no camera connected");
        }

        public short ReadoutMode
        {
            get
            {
                if (IsConnected)
                {
                    if ((readoutModes == null) || (readoutModes.Count < 1))
                    {
                        Log.LogMessage("ReadoutMode", "PropertyNotImplemented because readoutModes == null || readoutModes.Count < 1");
                        throw new PropertyNotImplementedException("ReadoutMode", false);
                    }
                    // The stored index is returned and used to log the mode name, e.g. 0 logs
                    // Fast.
                    short ret = readoutMode;
                    Log.LogMessage("ReadoutMode", "get {0}, mode {1}", ret, readoutModes[ret]);
                    return ret;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
            set
            {
                if (IsConnected)
                {
                    if ((readoutModes == null) || (readoutModes.Count < 1))
                    {
                        Log.LogMessage("ReadoutMode", "PropertyNotImplemented readoutModes == null || readoutModes.Count < 1");
                        throw new PropertyNotImplementedException("ReadoutMode", true);
                    }
                    // When fast readout is supported the mode cannot be set here; FastReadout is
                    // the control in that case.
                    if (CanFastReadout)
                    {
                        Log.LogMessage("ReadoutMode", "PropertyNotImplemented canFastReadout is true");
                        throw new PropertyNotImplementedException("ReadoutMode", true);
                    }
                    // Valid indices are 0 to Count - 1, which is 0 or 1 with the two built-in
                    // modes.
                    if ((value < 0) || (value > readoutModes.Count - 1))
                    {
                        Log.LogMessage("ReadoutMode", "InvalidValueException, value {0}, range 0 to {1}", value, readoutModes.Count - 1);
                        throw new InvalidValueException("ReadoutMode", value.ToString(CultureInfo.InvariantCulture), String.Format(CultureInfo.InvariantCulture, "0 to {0}", readoutModes.Count - 1));
                    }
                    readoutMode = value;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public ArrayList ReadoutModes
        {
            get
            {
                // Returns the driver's own list, not a copy.
                CheckConnected("ReadoutModes");
                Log.LogMessage("ReadoutModes", "ReadoutModes {0}", readoutModes.Count);
                return readoutModes;
            }
        }

        public string SensorName
        {
            get
            {
                // The field value is returned whether or not a camera is connected.
                Log.LogMessage("SensorName", "get {0}", sensorName);
                return sensorName;
            }
        }

        public SensorType SensorType
        {
            get
            {
                if (IsConnected)
                {
                    // The colour check is made against the SDK on every read; iscolor is the 0
                    // result compared against below.
                    uint iscolor = 0;
                    uint ret = uint.MaxValue;
                    ret = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, StructModel.CONTROL_ID.CAM_IS_COLOR);
                    // The result of IsNORRETIAControlAvailable is 0 when the control is available,
                    // so 0 here is read as a colour sensor and reported as RGGB.
                    if (ret == iscolor)
                    {
                        sensorType = SensorType.RGGB;
                    }
                    else //return mono or color filter wheel sensor. - because fw have rgbl
                    {
                        sensorType = SensorType.Monochrome;
                    }

                    return sensorType;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera Connected");
            }
        }

        public double SetCCDTemperature
        {
            get
            {
                if (IsConnected)
                {
                    if(CanSetCCDTemperature==true)
                        return ccdSetTemperature;
                   else
                        throw new ASCOM.PropertyNotImplementedException(STR_SetCCDTemperature, false); 
                }
                else
                    throw new ASCOM.NotConnectedException("no camera Connected");
            }
            set
            {
                if (IsConnected)
                {
                    if (CanSetCCDTemperature == false)
                    {
                        Log.LogMessage("SetCCDTemperature Set", "Not implemented");
                        throw new ASCOM.PropertyNotImplementedException(STR_SetCCDTemperature, true);
                    }
                    // Targets outside -50 to 50 degrees are rejected; an accepted value is only
                    // stored and reaches the camera on the next CCDTemperature read while the
                    // cooler is on.
                    if (value < -50 || value > 50)
                        throw new ASCOM.InvalidValueException(STR_SetCCDTemperature, System.Convert.ToString(value), "[-50,50]");
                    
                    Log.LogMessage("SetCCDTemperature Set", value.ToString());
                    ccdSetTemperature = value;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera Connected");
            }
        }

        /// <summary>
        /// Runs on threadDownload, started by GetOneFrame. The SDK fills ImgData and reports the
        /// frame's width, height, bits per pixel and channels through the ref fields; the frame is
        /// unpacked only if the call succeeded and the frame fits cameraImageArray.
        /// </summary>
        public void DownloadImage()
        {
            uint OK = 0;
            uint ret = uint.MaxValue;
            

            Log.LogMessage("StartExposure", "GetNORRETIASingleFrame start...");
            ret = libqhyccd.C_GetNORRETIASingleFrame(Common.camhandle,
                ref curCCDimageW,
                ref curCCDimageH,
                ref ccdbpp,
                ref ccdchannels,
                ImgData);

            // A frame larger than the array that StartExposure made for NumX by NumY counts as a
            // failed readout.
            if (ret == OK && curCCDimageW <= cameraImageArray.GetLength(0) && curCCDimageH <= cameraImageArray.GetLength(1))
            {
                Log.LogMessage("StartExposure", "GetNORRETIASingleFrame done");
                // The state moves to download only for a good frame, and cameraImageReady is set
                // after the array is complete, so ImageReady never reports a half-filled image.
                cameraState = CameraStates.cameraDownload;
                FillImageArray();
                cameraImageReady = true;
            }

            Log.LogMessage("StartExposure", "DownloadImage finished, camera is Idle.");
            // Reached on success and failure alike; after a failed read the state is idle but
            // cameraImageReady stays false.
            cameraState = CameraStates.cameraIdle;
        }

        /// <summary>
        /// Runs on oneFrameThread for one exposure of curDuration seconds. It sends changed
        /// settings, then overscan, binning and region, starts the exposure, sleeps through most of
        /// it, downloads on a second thread, and finally ends the DDR logging for the frame.
        /// </summary>
        public void GetOneFrame(double curDuration)
        {
            uint OK = 0;
            uint ret = uint.MaxValue;
      
            // These two codes are compared against what the SDK returns: cameraIsExpMode against
            // the result of SetNORRETIABinMode, and cameraIsReadMode against the result of
            // ExpNORRETIASingleFrame. Neither is a plain success code, so they are checked by exact
            // value.
            uint cameraIsReadMode = 8193;//read down
            uint cameraIsExpMode = 8192;
            // Settings are pushed only when they differ from the last value the camera accepted.
            // The "last" fields start at -1 or 0xFFFFFFFF so the first frame after construction
            // or a disconnect always sends them. A failed call leaves the cache unchanged, so the next frame tries
            // again.
            if (curDuration != cameraLastExposureDuration)
            {
                // The SDK takes microseconds: 0.5 s becomes 500000.
                double exp_usec = curDuration * 1000 * 1000;

                ret = libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_EXPOSURE, exp_usec);
                if (ret == OK)
                {
                    cameraLastExposureDuration = curDuration;
                    Log.LogMessage("StartExposure", "Set Exposure " + curDuration.ToString() + "s");
                }
                else
                {
                    Log.LogMessage("StartExposure", "Set Exposure Failed!");
                }
            }

            // Each optional control is sent only if the profile marks it supported and its value
            // changed, in the order gain, USB traffic, speed, offset.
            if ((Common.canSetGain == true) && (Common.curgain != cameraLastGain))
            {
                ret = libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_GAIN, Common.curgain);
                if (ret == OK)
                {
                    Log.LogMessage("StartExposure", "Set Gain " + Common.curgain.ToString());
                    cameraLastGain = Common.curgain;
                }
                else
                {
                    Log.LogMessage("StartExposure", "Set Gain Failed!");
                }
            }

            if ((Common.canUsbTraffic == true) && (Common.curUsbtraffic != cameraLastUSBTraffic))
            {
                ret = libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_USBTRAFFIC, Common.curUsbtraffic);
                if (ret == OK)
                {
                    Log.LogMessage("StartExpose", "Set usbtraffic " + Common.curUsbtraffic.ToString());
                    cameraLastUSBTraffic = Common.curUsbtraffic;
                    
                }
                else
                {
                    Log.LogMessage("StartExposure", "Set usbtraffic Failure!");
                }
            }

            if ((Common.canSetSpeed == true) && (Common.curspeed != cameraLastSpeed))
            {
                ret = libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_SPEED, Common.curspeed);
                if (ret == OK)
                {
                    Log.LogMessage("StartExposure", "Set Speed " + Common.curspeed.ToString());
                    cameraLastSpeed = Common.curspeed;
                }
                else
                {
                    Log.LogMessage("StartExposure", "Set Speed Failed!");
                }
            }

            if ((Common.canSetOffset == true) && (Common.curoffset != cameraLastOffset))
            {
                ret = libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CONTROL_OFFSET, Common.curoffset);
                if (ret == OK)
                {
                    cameraLastOffset = Common.curoffset;
                    Log.LogMessage("StartExposure", "Set Offset " + Common.curoffset.ToString());
                }
                else
                {
                    Log.LogMessage("StartExposure", "Set Offset Failed!");
                }
            }

            // Overscan removal is sent before every frame, unlike the cached settings above, and
            // its result is not checked.
            if (Common.removeOverscan == true)
            {
                libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CAM_IGNOREOVERSCAN_INTERFACE, 1);
            }
            else
            {
                libqhyccd.SetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.CAM_IGNOREOVERSCAN_INTERFACE, 0);                
            }
            Log.LogMessage("StartExposure", "IgnoreOverscan " + Common.removeOverscan.ToString());

            // Binning is also sent before every frame, whether or not it changed.
            ret = libqhyccd.SetNORRETIABinMode(Common.camhandle, binx, biny);
            if (ret == cameraIsExpMode)
            {
                Thread.Sleep(200);
                Log.LogMessage("StartExposure", "Set Binning " + binx.ToString() + ", " + biny.ToString());
            }
            else if (ret == OK)
            {
                Log.LogMessage("StartExposure", "Set Binning " + binx.ToString() + ", " + biny.ToString());
            }
            else
            {
                Log.LogMessage("StartExposure", "Set Binning Failed!");
            }

            // The region is resent only when one of its four values changed since the last frame.
            // The last* copies are updated before the call, so a failed SetNORRETIAResolution is not
            // retried until the region changes again.
            if (lastroistartx != roistartx || lastroistarty != roistarty || lastroisizex != roisizex || lastroisizey != roisizey)
            {
                lastroistartx = roistartx;
                lastroistarty = roistarty;
                lastroisizex = roisizex;
                lastroisizey = roisizey;
                ret = libqhyccd.SetNORRETIAResolution(Common.camhandle, lastroistartx, lastroistarty, lastroisizex, lastroisizey);
                if (ret == OK)
                {
                    Log.LogMessage("StartExposure", "Set Resolution " + lastroistartx.ToString() + "," + lastroistarty.ToString() + "," + lastroisizex.ToString() + "," + lastroisizey.ToString());
                }
                else
                {
                    Log.LogMessage("StartExposure", "Set Resolution Failed!");
                }
            }

            //start to check the DDR status
            startCheckDDRStatus();
            Log.LogMessage("StartExposure", "ExpNORRETIASingleFrame");
            ret = libqhyccd.ExpNORRETIASingleFrame(Common.camhandle);      
            
            // Unless the SDK returned cameraIsReadMode, the thread sleeps for the exposure time
            // minus 3 s in 100 ms steps before downloading: 10 s waits about 7000 ms, while 2 s
            // (2000 ms, not above 3000) waits not at all. forceStop ends the wait early.
            if (ret != cameraIsReadMode)
            {
                // Convert.ToInt32 rounds the exposure to the nearest millisecond.
                int timeLimited = Convert.ToInt32(curDuration * 1000);
                if (timeLimited > 3000)
                {
                    timeLimited -= 3000;
                    int curTime = Environment.TickCount;
                    int afterTime = curTime;
                    int passedTime = 0;
                    while (passedTime <= timeLimited&&forceStop==false)
                    {                   
                        Thread.Sleep(100);
                        afterTime = Environment.TickCount;
                        passedTime = afterTime - curTime;
                    }
                }                
            }

            // An abort during the wait skips the download. Otherwise DownloadImage runs on its own
            // thread while this one polls every millisecond until that thread leaves the Running
            // state.
            if (!forceStop)
            {
                threadDownload = new Thread(() => DownloadImage());
                threadDownload.Start();
                while (threadDownload.ThreadState == System.Threading.ThreadState.Running)
                    Thread.Sleep(1);
            }
            else
            {
                // On abort no download runs, so this is where cameraIdle is set, which also
                // releases the disconnect wait loop.
                cameraState = CameraStates.cameraIdle;
            }

            //frame accumulator 
            currentFrameIndex++;

            // Only flags the DDR timer to stop; it prints End Capture on its next tick.
            stopCheckDDRStatus();            
        }

        //do a single frame
        public void StartExposure(double Duration, bool Light)
        {
            // Validates the request, prepares a fresh image array and state, sets the shutter if
            // needed, then starts GetOneFrame on a new thread and returns while the exposure runs.
            if (IsConnected)
            {
                Log.LogMessage("StartExposure", Duration.ToString() + " " + Light.ToString());
                // Only light frames are range-checked here; a dark frame below ExposureMin is
                // raised to it further down, and one above ExposureMax passes unchanged.
                if (Light == true)
                {
                    if (Duration < Common.expmin || Duration > Common.expmax)
                    {
                        Log.LogMessage("StartExposure", "Incorrect exposure Duration {0:#.######}", Duration);
                        throw new ASCOM.InvalidValueException("StartExposure Duration",
                                                                 Duration.ToString(CultureInfo.InvariantCulture),
                                                                 String.Format(CultureInfo.InvariantCulture,
                                                                               "{0:#.######} to {1:#.##}",Common.expmin, Common.expmax));
                    }
                }

                // binx and biny differ only if BinX and BinY were set to different values.
                if (!CanAsymmetricBin && (binx != biny))
                {
                    throw new ASCOM.InvalidOperationException("the binning must be equal on the X and Y axes when CanAsymmetricBin is false");
                }

                // Repeats the range check of the BinX and BinY setters against the current maxima.
                if (binx > Common.maxBinX || binx < 1)
                {
                    Log.LogMessage("StartExposure", "Incorrect BinX {0}", binx);
                    throw new ASCOM.InvalidValueException("StartExposure BinX",
                                                            binx.ToString(CultureInfo.InvariantCulture),
                                                            String.Format(CultureInfo.InvariantCulture, string.Format(CultureInfo.InvariantCulture,
                                                                          "1 to {0}", Common.maxBinX)));
                }

                if (biny > Common.maxBinY || biny < 1)
                {
                    Log.LogMessage("StartExposure", "Incorrect BinY {0}", biny);
                    throw new ASCOM.InvalidValueException("StartExposure BinY",
                                                            biny.ToString(CultureInfo.InvariantCulture),
                                                            String.Format(CultureInfo.InvariantCulture, string.Format(CultureInfo.InvariantCulture,
                                                                          "1 to {0}", Common.maxBinY)));
                }

                // Region values are in binned pixels and are scaled by the bin factor before
                // comparison with the unbinned size: with width 800 and binx 2, StartX 100 passes
                // since 200 is not above 800.
                if (roistartx < 0 || roistartx * binx > ccdimagew)
                {
                    Log.LogMessage("StartExposure", "Incorrect Start X {0}", roistartx);
                    throw new ASCOM.InvalidValueException("StartExposure StartX",
                                                            roistartx.ToString(CultureInfo.InvariantCulture),
                                                            String.Format(CultureInfo.InvariantCulture, string.Format(CultureInfo.InvariantCulture,
                                                                          "0 to {0}", ccdimagew /binx)));
                }

                if (roistarty < 0 || roistarty * biny > ccdimageh)
                {
                    Log.LogMessage("StartExposure", "Incorrect Start Y {0}", roistarty);
                    throw new ASCOM.InvalidValueException("StartExposure StartY",
                                                            roistarty.ToString(CultureInfo.InvariantCulture),
                                                            String.Format(CultureInfo.InvariantCulture, string.Format(CultureInfo.InvariantCulture,
                                                                          "0 to {0}",ccdimageh/biny)));
                }

                // The far edge must fit too: width 800, binx 2 and StartX 100 allow NumX up to
                // 300, since (300 + 100) * 2 = 800; NumX 301 gives 802 and throws. The message
                // reports 1 to width / binx, here 400.
                if (roisizex < 1 || (roisizex + roistartx) * binx > ccdimagew)
                {
                    Log.LogMessage("StartExposure", "Incorrect Num X {0}", roisizex);
                    throw new ASCOM.InvalidValueException("StartExposure NumX",
                                                            roisizex.ToString(CultureInfo.InvariantCulture),
                                                            String.Format(CultureInfo.InvariantCulture, string.Format(CultureInfo.InvariantCulture,
                                                                          "1 to {0}",ccdimagew/binx)));
                }

                if (roisizey < 1 || (roisizey + roistarty) * biny > ccdimageh)
                {
                    Log.LogMessage("StartExposure", "Incorrect Num Y {0}", roisizey);
                    throw new ASCOM.InvalidValueException("StartExposure NumY",
                                                            roisizey.ToString(CultureInfo.InvariantCulture),
                                                            String.Format(CultureInfo.InvariantCulture, string.Format(CultureInfo.InvariantCulture, 
                                                                          "1 to {0}",ccdimageh/biny)));
                }

                // Dark frames shorter than the minimum are raised to it: with ExposureMin 0.001 a
                // dark request of 0 exposes for 0.001 s.
                if (Light==false && Duration<Common.expmin) {
                    Duration = Common.expmin;
                }
                // Cleared before the thread starts, so ImageReady reads false for the whole
                // exposure.
                cameraImageReady = false;

                // Reset here so that an abort of the previous frame does not skip this one; it
                // must happen before the thread starts.
                forceStop = false;
                // a new array

                cameraImageArray = null;
                GC.Collect();  // Force a garbage collection to release the memory occupied by the previous array.
                GC.WaitForPendingFinalizers();   // Wait until all finalisers have been called
                // The array size comes from the region, and DownloadImage rejects any frame larger
                // than NumX by NumY.
                cameraImageArray = new int[roisizex, roisizey];
              
                // The start time is recorded before the thread sends the settings and starts the
                // exposure, so it comes slightly before the camera begins exposing.
                exposureStart = System.DateTime.Now;
                // sat state to exposing
                cameraState = CameraStates.cameraExposing;

                // The shutter is commanded only when switching between light and dark: 0 for a
                // light frame, 1 for a dark one. The cache starts in light mode, so a first light
                // frame sends nothing.
                if (cameraLightOrDarkMode != Light)
                {
                    cameraLightOrDarkMode = Light;
                    if (Light)
                    {
                        libqhyccd.ControlNORRETIAShutter(Common.camhandle, 0);
                        Log.LogMessage("StartExposure", "ControlNORRETIAShutter 0");
                    }
                    else
                    {
                        libqhyccd.ControlNORRETIAShutter(Common.camhandle, 1);
                        Log.LogMessage("StartExposure", "ControlNORRETIAShutter 1");
                    }
                }


                Log.LogMessage("StartExposure", Duration.ToString() + " " + Light.ToString());
                //thread to download image data
                oneFrameThread = new Thread(() => GetOneFrame(Duration));
                // The exposure now runs on oneFrameThread; cameraState stays cameraExposing until
                // that thread moves it on.
                oneFrameThread.Start();
            }
            else
                throw new ASCOM.NotConnectedException("no camera connected");

        }

        public int StartX
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("StartX Get", roistartx.ToString());
                    return (int)roistartx;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
            set
            {
                if (IsConnected)
                {
                    // Stored without validation through a uint cast; StartExposure checks it
                    // against the image size.
                    roistartx = (uint)value;
                    Log.LogMessage("StartX Set", value.ToString());
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public int StartY
        {
            get
            {
                if (IsConnected)
                {
                    Log.LogMessage("StartY Get", roistarty.ToString());
                    return (int)roistarty;
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
            set
            {
                if (IsConnected)
                {
                    roistarty = (uint)value;
                    Log.LogMessage("StartY set", value.ToString());
                }
                else
                    throw new ASCOM.NotConnectedException("no camera connected");
            }
        }

        public void StopExposure()
        {
            CheckConnected("Can't stop exposure when not connected");

            // CanStopExposure also throws when disconnected, but the connection was already
            // checked above.
            if (CanStopExposure == false)
            {
                Log.LogMessage("StopExposure", "Not implemented");
                throw new MethodNotImplementedException("StopExposure");
            }

            Log.LogMessage("StopExposure", "state {0}", cameraState);
            // Any active state cancels in the SDK and sets forceStop; idle is a no-op; cameraError
            // and anything else throw.
            switch (cameraState)
            {
                case CameraStates.cameraWaiting:
                case CameraStates.cameraExposing:
                case CameraStates.cameraReading:
                case CameraStates.cameraDownload:
                    // Stop read down    
                    Log.LogMessage("StopExposure", "called stop exposure");
               
                    libqhyccd.CancelNORRETIAExposingAndReadout(Common.camhandle);
                    this.forceStop = true; //cancel read down trigger
                    break;

                case CameraStates.cameraIdle:

                    break;

                case CameraStates.cameraError:
                default:
                    Log.LogMessage("StopExposure", "Not exposing");
                    throw new ASCOM.InvalidOperationException("StopExposure not possible if not exposing");
            }
        }

        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development
        #region ASCOM Registration

        // Register or unregister driver for ASCOM. This is harmless if already
        // registered or unregistered.
        // 
        private static void RegUnregASCOM(bool bRegister)
        {

            // Profile.Register adds driverID with its description to the Camera list the ASCOM
            // Chooser shows; Unregister removes it.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Camera";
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
        /// Returns true if there is a valid connection to the camera module + camera head
        /// </summary>
        private bool IsConnected
        {
            get
            {
                // Common is static, so every Camera instance in the process shares this one flag.
                return Common.connectedState;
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
                // The caller's text becomes the exception message.
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            // Loads settings from the subkey named by the root LastCamId value; if that value is
            // missing or empty nothing is loaded and every field keeps its current value.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";

                string refStrCam = driverProfile.GetValue(driverID, STR_LastCameraID);
                
                if (!string.IsNullOrEmpty(refStrCam))
                {
                    Common.lastCamId = refStrCam;
                    Common.camid = new StringBuilder(refStrCam);

                    // Each GetValue below reads from the refStrCam subkey and returns its last
                    // argument when the value is missing, e.g. an unset CameraXSize gives 800.
                    Common.curCamId = driverProfile.GetValue(driverID, STR_CameraID, refStrCam);
                    
                    ccdpixelw = Convert.ToDouble(driverProfile.GetValue(driverID, STR_PixelSizeX, refStrCam, "0.0"), CultureInfo.InvariantCulture);
                    ccdpixelh = Convert.ToDouble(driverProfile.GetValue(driverID, STR_PixelSizeY, refStrCam, "0.0"), CultureInfo.InvariantCulture);
                    fullWellCapacity = Convert.ToDouble(driverProfile.GetValue(driverID, STR_FullWellCapacity, refStrCam, "65535"), CultureInfo.InvariantCulture);
                    maxADU = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_MaxADU, refStrCam, "255"), CultureInfo.InvariantCulture);
                    electronsPerADU = Convert.ToDouble(driverProfile.GetValue(driverID, STR_ElectronsPerADU, refStrCam, "1.0"), CultureInfo.InvariantCulture);
                    ccdimagew = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_CameraXSize, refStrCam, "800"), CultureInfo.InvariantCulture);
                    ccdimageh = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_CameraYSize, refStrCam, "600"), CultureInfo.InvariantCulture);
                    
                    canAsymmetricBin = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanAsymmetricBin, refStrCam, "false"), CultureInfo.InvariantCulture);
                    Common.maxBinX = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_MaxBinX, refStrCam, "4"), CultureInfo.InvariantCulture);
                    Common.maxBinY = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_MaxBinY, refStrCam, "4"), CultureInfo.InvariantCulture);
                    Common.canSetBin11 = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetBin11, refStrCam, "false"), CultureInfo.InvariantCulture);
                    Common.canSetBin22 = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetBin22, refStrCam, "false"), CultureInfo.InvariantCulture);
                    Common.canSetBin33 = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetBin33, refStrCam, "false"), CultureInfo.InvariantCulture);
                    Common.canSetBin44 = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetBin44, refStrCam, "false"), CultureInfo.InvariantCulture);
                   
                    Common.hasMechanicalShutter = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_HasShutter, refStrCam, "false"), CultureInfo.InvariantCulture);
                    Common.hasCooler = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_HasCooler, refStrCam, "false"), CultureInfo.InvariantCulture);
                    Common.canSetCcdTemperature = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetCCDTemperature, refStrCam, "false"), CultureInfo.InvariantCulture);
                    Common.canGetCoolerPower = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanGetCoolerPower, refStrCam, "false"), CultureInfo.InvariantCulture);
                    ccdSetTemperature = Convert.ToDouble(driverProfile.GetValue(driverID, STR_SetCCDTemperature, refStrCam, "0"), CultureInfo.InvariantCulture);
                    canAbortExposure = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanAbortExposure, refStrCam, "true"), CultureInfo.InvariantCulture);
                    canStopExposure = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanStopExposure, refStrCam, "true"), CultureInfo.InvariantCulture);
                    Common.expmax = Convert.ToDouble(driverProfile.GetValue(driverID, STR_MaxExposure, refStrCam, "3600"), CultureInfo.InvariantCulture);
                    Common.expmin = Convert.ToDouble(driverProfile.GetValue(driverID, STR_MinExposure, refStrCam, "0.001"), CultureInfo.InvariantCulture);
                    Common.expstep = Convert.ToDouble(driverProfile.GetValue(driverID, STR_StepExposure, refStrCam, "0.001"), CultureInfo.InvariantCulture);
                    Common.hasGuiderPort = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanPulseGuide, refStrCam, "false"), CultureInfo.InvariantCulture);
                    Common.canSetCFW = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetCFW, refStrCam, "false"), CultureInfo.InvariantCulture);
                    
                    Common.canSetGain = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetGain, refStrCam, "false"), CultureInfo.InvariantCulture);
                    // The gain range is loaded only when gain is supported; otherwise the Common
                    // gain fields keep what they held. Offset, speed, USB traffic, transfer bits
                    // and guide mode follow the same rule.
                    if (Common.canSetGain == true)
                    {
                        Common.curgain = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_Gain, refStrCam, "0"), CultureInfo.InvariantCulture);
                        Common.gainmax = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_GainMax, refStrCam, "100"), CultureInfo.InvariantCulture);
                        Common.gainmin = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_GainMin, refStrCam, "0"), CultureInfo.InvariantCulture);
                        Common.gainstep = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_GainStep, refStrCam, "1"), CultureInfo.InvariantCulture);
                    }
                    Common.canSetOffset = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetOffset, refStrCam, "false"), CultureInfo.InvariantCulture);
                    if (Common.canSetOffset == true)
                    {
                        Common.curoffset = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_Offset, refStrCam, "140"), CultureInfo.InvariantCulture);
                        Common.offsetmax = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_OffsetMax, refStrCam, "255"), CultureInfo.InvariantCulture);
                        Common.offsetmin = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_OffsetMin, refStrCam, "0"), CultureInfo.InvariantCulture);
                        Common.offsetstep = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_OffsetStep, refStrCam, "1"), CultureInfo.InvariantCulture);
                    }
                    Common.canSetSpeed = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetSpeed, refStrCam, "false"), CultureInfo.InvariantCulture);
                    if (Common.canSetSpeed == true)
                    {
                        Common.curspeed = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_Speed, refStrCam, "0"), CultureInfo.InvariantCulture);
                    }
                    Common.canUsbTraffic = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetUsbTraffic, refStrCam, "false"), CultureInfo.InvariantCulture);
                    if (Common.canUsbTraffic == true)
                    {
                        Common.curUsbtraffic = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_usbtraffic, refStrCam, "0"), CultureInfo.InvariantCulture);
                        Common.usbtrafficMax = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_usbtrafficMax, refStrCam, "30"), CultureInfo.InvariantCulture);
                        Common.usbtrafficMin = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_usbtrafficMin, refStrCam, "0"), CultureInfo.InvariantCulture);
                        Common.usbtrafficStep = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_usbtrafficStep, refStrCam, "1"), CultureInfo.InvariantCulture);
                    }
                    Common.removeOverscan = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_RemoveOverscan, refStrCam, "false"), CultureInfo.InvariantCulture);
                    Common.canSetTransferBits = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetTransferBits, refStrCam, "false"), CultureInfo.InvariantCulture);
                    if (Common.canSetTransferBits == true)
                    {
                        Common.curbits = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_TransferBits, refStrCam, "16"), CultureInfo.InvariantCulture);
                    }
                    Common.canSetRENLATORGuidePortOnOff = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanSetRENLATORGuidePortOnOff, refStrCam, "false"), CultureInfo.InvariantCulture);
                    if (Common.canSetRENLATORGuidePortOnOff == true)
                    {
                        Common.renlatorGuidePortOnOff = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_RENLATORGuidePortOnOff, refStrCam, "1"), CultureInfo.InvariantCulture);
                    }
                    
                    //presetKeyWords
                    Common.presetIndex = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_PresetIndex, refStrCam, "0"), CultureInfo.InvariantCulture);
                    
                    //gain list
                    string preVauleList = driverProfile.GetValue(driverID, STR_presetKeywords, refStrCam);

                    // The comma-separated list fills slots from 0 upward: 'a,b,c' sets slots 0 to
                    // 2 and leaves the rest as they were. More entries than the array holds make
                    // the loop throw IndexOutOfRangeException.
                    if (!string.IsNullOrEmpty(preVauleList))
                    {
                        string[] arr = preVauleList.Split(',');
                        for (int i = 0; i < arr.Length; i++)
                        {
                            Common.presetKeywordList[i] = arr[i];
                        }
                    }
                    if (Common.canSetGain == true)
                    {
                        preVauleList = driverProfile.GetValue(driverID, STR_presetGains, refStrCam);
                        if (!string.IsNullOrEmpty(preVauleList))
                        {
                            string[] arr = preVauleList.Split(',');
                            for (int i = 0; i < arr.Length; i++)
                            {
                                Common.presetsGainList[i] = Convert.ToUInt32(arr[i], CultureInfo.InvariantCulture);
                            }
                        }
                        else
                        {
                            // Without a saved list, slots 0 and 1 get 30% of the maximum gain,
                            // rounded by Convert.ToUInt32, and the rest get the minimum: gainmax
                            // 100 gives 30, 30, then gainmin in every other slot.
                            Common.presetsGainList[0] = Convert.ToUInt32(Common.gainmax * 0.3);
                            Common.presetsGainList[1] = Convert.ToUInt32(Common.gainmax * 0.3);
                            for (int i = 2; i < Common.presetsGainList.Length; i++)
                            {
                                Common.presetsGainList[i] = Common.gainmin;
                            }
                        }
                    }
                    //presetOffsets
                    if (Common.canSetOffset == true)
                    {
                        preVauleList = driverProfile.GetValue(driverID, STR_presetOffsets, refStrCam);
                        if (!string.IsNullOrEmpty(preVauleList))
                        {
                            string[] arr = preVauleList.Split(',');
                            for (int i = 0; i < arr.Length; i++)
                            {
                                Common.presetOffsetList[i] = Convert.ToUInt32(arr[i], CultureInfo.InvariantCulture);
                            }
                        }
                        else
                        {
                            // Without a saved list, slot 0 gets 30% of the maximum offset and
                            // every other slot the minimum. Convert.ToUInt32 rounds halves to
                            // even, so offsetmax 255 gives 76.5 and then 76.
                            Common.presetOffsetList[0] = Convert.ToUInt32(Common.offsetmax * 0.3);
                            Common.presetOffsetList[1] = Common.offsetmin;
                            for (int i = 2; i < Common.presetOffsetList.Length; i++)
                            {
                                Common.presetOffsetList[i] = Common.offsetmin;
                            }
                        }
                    }
                    Common.canDelRowNoise = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanRemoveRowNoise, refStrCam, "false"), CultureInfo.InvariantCulture);
                    if (Common.canDelRowNoise == true)
                    {
                        Common.delRowNoise = Convert.ToUInt32(driverProfile.GetValue(driverID, STR_RemoveRowNoise, refStrCam, "0"), CultureInfo.InvariantCulture);
                    }

                   
                    // The DDR logger is enabled per camera by this flag; SetDDRStatusLoggerEnabled
                    // and the DDR checks do nothing without it.
                    Common.canDDRStatusLogger = Convert.ToBoolean(driverProfile.GetValue(driverID, STR_CanDDRBufferCapacity, refStrCam, "false"), CultureInfo.InvariantCulture);

                    // The read mode loaded here is applied at the next connect.
                    Common.currentReadMode =  Convert.ToUInt32(driverProfile.GetValue(driverID, STR_currentReadMode, refStrCam, "0"), CultureInfo.InvariantCulture);
                    Trace.WriteLine("ASCOM|Driver.cs|ReadProfile|GetValue currentReadMode" + Common.currentReadMode.ToString( CultureInfo.InvariantCulture)+ " driverID:" + driverID);

                }
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            // Writes LastCamId at the root and everything else under the subkey named by
            // Common.curCamId. ReadProfile reads from the subkey named by LastCamId, so a saved
            // setting is found again only when lastCamId and curCamId name the same camera.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";
                driverProfile.WriteValue(driverID, STR_LastCameraID, Common.lastCamId);
                // The subkey is created before any value is written into it.
                driverProfile.CreateSubKey(driverID, Common.curCamId);

                driverProfile.WriteValue(driverID, STR_CameraID, Common.curCamId, Common.curCamId);
                driverProfile.WriteValue(driverID, STR_PixelSizeX, ccdpixelw.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_PixelSizeY, ccdpixelh.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_FullWellCapacity, fullWellCapacity.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_MaxADU, maxADU.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_ElectronsPerADU, electronsPerADU.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CameraXSize, ccdimagew.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CameraYSize, ccdimageh.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanAsymmetricBin, canAsymmetricBin.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_MaxBinX, Common.maxBinX.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_MaxBinY, Common.maxBinY.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanSetBin11, Common.canSetBin11.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanSetBin22, Common.canSetBin22.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanSetBin33, Common.canSetBin33.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanSetBin44, Common.canSetBin44.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_HasShutter, Common.hasMechanicalShutter.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_HasCooler, Common.hasCooler.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanSetCCDTemperature, Common.canSetCcdTemperature.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanGetCoolerPower, Common.canGetCoolerPower.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_SetCCDTemperature, ccdSetTemperature.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanAbortExposure, canAbortExposure.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanStopExposure, canStopExposure.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_MaxExposure, Common.expmax.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_MinExposure, Common.expmin.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_StepExposure, Common.expstep.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanPulseGuide, Common.hasGuiderPort.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanSetCFW, Common.canSetCFW.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanSetGain, Common.canSetGain.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                // Each optional group is written when supported and deleted when not, so values
                // for an unsupported control are removed rather than left behind.
                if (Common.canSetGain == true)
                {
                    driverProfile.WriteValue(driverID, STR_Gain, Common.curgain.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                    driverProfile.WriteValue(driverID, STR_GainMax, Common.gainmax.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                    driverProfile.WriteValue(driverID, STR_GainMin, Common.gainmin.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                    driverProfile.WriteValue(driverID, STR_GainStep, Common.gainstep.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                }
                else
                {
                    driverProfile.DeleteValue(driverID, STR_Gain, Common.curCamId);
                    driverProfile.DeleteValue(driverID, STR_GainMax, Common.curCamId);
                    driverProfile.DeleteValue(driverID, STR_GainMin, Common.curCamId);
                    driverProfile.DeleteValue(driverID, STR_GainStep, Common.curCamId);
                }
                driverProfile.WriteValue(driverID, STR_CanSetOffset, Common.canSetOffset.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                if (Common.canSetOffset == true)
                {
                    driverProfile.WriteValue(driverID, STR_Offset, Common.curoffset.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                    driverProfile.WriteValue(driverID, STR_OffsetMax, Common.offsetmax.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                    driverProfile.WriteValue(driverID, STR_OffsetMin, Common.offsetmin.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                    driverProfile.WriteValue(driverID, STR_OffsetStep, Common.offsetstep.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                }
                else
                {
                    driverProfile.DeleteValue(driverID, STR_Offset, Common.curCamId);
                    driverProfile.DeleteValue(driverID, STR_OffsetMax, Common.curCamId);
                    driverProfile.DeleteValue(driverID, STR_OffsetMin, Common.curCamId);
                    driverProfile.DeleteValue(driverID, STR_OffsetStep, Common.curCamId);
                }
                driverProfile.WriteValue(driverID, STR_CanSetSpeed, Common.canSetSpeed.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                if (Common.canSetSpeed == true)
                {
                    driverProfile.WriteValue(driverID, STR_Speed, Common.curspeed.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                }
                else
                {
                    driverProfile.DeleteValue(driverID, STR_Speed, Common.curCamId);
                }
                driverProfile.WriteValue(driverID, STR_CanSetUsbTraffic, Common.canUsbTraffic.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                if (Common.canUsbTraffic == true)
                {
                    driverProfile.WriteValue(driverID, STR_usbtraffic, Common.curUsbtraffic.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                    driverProfile.WriteValue(driverID, STR_usbtrafficMax, Common.usbtrafficMax.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                    driverProfile.WriteValue(driverID, STR_usbtrafficMin, Common.usbtrafficMin.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                    driverProfile.WriteValue(driverID, STR_usbtrafficStep, Common.usbtrafficStep.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                }
                else
                {
                    driverProfile.DeleteValue(driverID, STR_usbtraffic, Common.curCamId);
                    driverProfile.DeleteValue(driverID, STR_usbtrafficMax, Common.curCamId);
                    driverProfile.DeleteValue(driverID, STR_usbtrafficMin, Common.curCamId);
                    driverProfile.DeleteValue(driverID, STR_usbtrafficStep, Common.curCamId);
                }
                driverProfile.WriteValue(driverID, STR_RemoveOverscan, Common.removeOverscan.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                driverProfile.WriteValue(driverID, STR_CanSetTransferBits, Common.canSetTransferBits.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                if (Common.canSetTransferBits == true)
                {
                    driverProfile.WriteValue(driverID, STR_TransferBits, Common.curbits.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                }
                else
                {
                    driverProfile.DeleteValue(driverID, STR_TransferBits, Common.curCamId);
                }
                driverProfile.WriteValue(driverID, STR_CanSetRENLATORGuidePortOnOff, Common.canSetRENLATORGuidePortOnOff.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                if (Common.canSetRENLATORGuidePortOnOff == true)
                {
                    driverProfile.WriteValue(driverID, STR_RENLATORGuidePortOnOff, Common.renlatorGuidePortOnOff.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                }
                else
                {
                    driverProfile.DeleteValue(driverID, STR_RENLATORGuidePortOnOff, Common.curCamId);
                }
                //presetindex
                driverProfile.WriteValue(driverID, STR_PresetIndex, Common.presetIndex.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                //PresetKeywords
                if ((Common.presetKeywordList != null) && (Common.presetKeywordList.Length > 0))
                {
                    // Keywords are joined with commas in slot order for ReadProfile to split back.
                    StringBuilder sb = new StringBuilder();
                    for (int i = 0; i < Common.presetKeywordList.Length; i++)
                    {
                        if (sb.Length > 0)
                        {
                            sb.Append(",");
                        }
                        sb.Append(Common.presetKeywordList[i]);
                    }
                    driverProfile.WriteValue(driverID, STR_presetKeywords, sb.ToString(), Common.curCamId);
                }
                
                //preset gain list
                if ((Common.presetsGainList != null) && (Common.presetsGainList.Length > 0) && (Common.canSetGain == true))
                {
                    // Gains are joined the same way: slots [30, 30, 0] are saved as '30,30,0'.
                    StringBuilder sb = new StringBuilder();
                    for (int i = 0; i < Common.presetsGainList.Length; i++)
                    {
                        if (sb.Length > 0)
                        {
                            sb.Append(",");
                        }
                        sb.Append(Common.presetsGainList[i]);
                    }
                    driverProfile.WriteValue(driverID, STR_presetGains, sb.ToString(), Common.curCamId);
                }
                //preset offset list
                if ((Common.presetOffsetList != null) && (Common.presetOffsetList.Length > 0 && (Common.canSetOffset == true)))
                {
                    StringBuilder sb = new StringBuilder();
                    for (int i = 0; i < Common.presetOffsetList.Length; i++)
                    {
                        if (sb.Length > 0)
                        {
                            sb.Append(",");
                        }
                        sb.Append(Common.presetOffsetList[i]);
                    }
                    driverProfile.WriteValue(driverID, STR_presetOffsets, sb.ToString(), Common.curCamId);
                }
                driverProfile.WriteValue(driverID, STR_CanRemoveRowNoise, Common.canDelRowNoise.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                if (Common.canDelRowNoise == true)
                {
                    driverProfile.WriteValue(driverID, STR_RemoveRowNoise, Common.delRowNoise.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                }
                else
                {
                    driverProfile.DeleteValue(driverID, STR_RemoveRowNoise, Common.curCamId);
                }
                driverProfile.WriteValue(driverID, STR_CanDDRBufferCapacity, Common.canDDRStatusLogger.ToString(CultureInfo.InvariantCulture), Common.curCamId);

                // Saved so the next connect sets this read mode before InitNORRETIA.
                driverProfile.WriteValue(driverID, STR_currentReadMode, Common.currentReadMode.ToString(CultureInfo.InvariantCulture), Common.curCamId);
                Trace.WriteLine("QHYCCDASCOM | Driver.cs | WriteProfile | currentReadMode"+ Common.currentReadMode.ToString(CultureInfo.InvariantCulture));
            }
        }

        private void InitialiseNORRETIA()
        {
            uint ret;

            // The profile is read first so Common.camid and the capability flags are in place
            // before the SDK starts.
            ReadProfile();
            isNORRETIAResouceInitialized = false;

            // This starts the SDK once per Camera instance. The Connected setter uses
            // isNORRETIAResouceInitialized to avoid starting it a second time.
            ret = libqhyccd.InitNORRETIAResource();
            // A nonzero result throws here, and so from the constructor.
            if (ret == 0)
            {
                Log.LogMessage("Camera", "InitNORRETIAResource Success");
                isNORRETIAResouceInitialized = true;
            }
            else
                throw new ASCOM.DriverException("Init NORRETIA Resource failed, please contact the author");
        }

        private void FillImageArray()
        {
            int x = 0;
            int y = 0;

            // Pixels arrive row by row; index i maps to x = i % width and y = i / width, so with
            // width 800, i = 801 is x 1, y 1. The width is the one the SDK reported for this
            // frame.
            if (ccdbpp == 16)
            {
                int index = 0;
                for (int i = 0; i < curCCDimageW * curCCDimageH; i++)
                {
                    y = i / (int)curCCDimageW;
                    x = i % (int)curCCDimageW;

                    // Two bytes per pixel, low byte first: bytes 0x34 then 0x12 give 0x12 * 256 +
                    // 0x34 = 4660.
                    cameraImageArray[x, y] = ImgData[index + 1] * 256 + ImgData[index];
                    index = index + 2;
                }
            }
            else
            {
                // Any depth other than 16 is read as one byte per pixel.
                for (int i = 0; i < curCCDimageH * curCCDimageW; i++)
                {
                    y = i / (int)curCCDimageW;
                    x = i % (int)curCCDimageW;

                    cameraImageArray[x, y] = ImgData[i];
                }
            }
        }

        /// <summary>
        /// if camera can query fw status, can interact with cfw through ASCOM
        /// </summary>
        /// <param name="cameraid"></param>
        /// <returns></returns>
        private bool CanQueryCFWStatus(string cameraid)
        {

            // The model id is the text before the first dash; '695A-X' gives '695A', which is in
            // the list. An empty id returns false; an id with no dash makes Substring throw
            // ArgumentOutOfRangeException.
            if (cameraid.Length > 0)
            {
                int posDash = cameraid.IndexOf('-');
                string modelId = cameraid.Substring(0, posDash);
                if (modelId.CompareTo("16200A") == 0 || modelId.CompareTo("695A") == 0 || modelId.CompareTo("90A") == 0
                    || modelId.CompareTo("16803") == 0 || modelId.CompareTo("MINICAM5F") == 0 || modelId.CompareTo("09000") == 0
                    || modelId.CompareTo("814") == 0 || modelId.CompareTo("MINICAM6F") == 0
                    )
                {
                    return true;
                }
                return false;
            }
            else
            {
                return false;
            }
        }


        #region DDRStatusLogger Function
        //host using the function to set ddrDialog visiable 
        public static void SetDDRStatusLoggerEnabled(bool enabled)
        {

            // Static, so a host can call it without an instance. Nothing happens unless the
            // profile enables the DDR logger; otherwise it ensures the dialog exists, records the
            // flag, shows or hides the window and clears its text.
            if (Common.canDDRStatusLogger == true)
            {
                if (ddrStatusDialog == null || ddrStatusDialog.IsDisposed)
                {
                    Log.LogMessage("SetDDRStatusDialogVisible", "new DDRStatusInfo");
                    ddrStatusDialog = new DDRStatusInfo();
                }
                Common.ddrStatusLoggerEnabled = enabled;
                if (enabled == true)
                {
                    ddrStatusDialog.Show(); 
                }
                else
                    ddrStatusDialog.Hide();
                ddrStatusDialog.ClearMsg();
            }
        }


        private void startCheckDDRStatus()
        {
            // Runs just before each exposure starts. It reads the threshold, clears the dialog
            // after more than five finished captures, prints the frame number, resets the
            // per-capture flags and starts the 10 ms timer.
            if (Common.canDDRStatusLogger == true && Common.ddrStatusLoggerEnabled == true)
            {
                uint ddrReadValue = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.DDR_BUFFER_READ_THRESHOLD));
                // A uint.MaxValue reading keeps the previous threshold and does not arm the
                // transfer message for this capture.
                if (ddrReadValue != uint.MaxValue)
                {
                    ddrReadThreshold = ddrReadValue;
                    startDataTransfer = true;
                }
                // shownMsgCount grows by one per End Capture line, so the dialog is cleared at the
                // start of the seventh logged capture.
                if (shownMsgCount > 5)
                {
                    ddrStatusDialog.ClearMsg();
                    shownMsgCount = 0;
                }
                ddrStatusDialog.AddLineMsg(  "Begin Capture the " + currentFrameIndex.ToString() + " frame");
                waitForDataEnter = true;
                // Forcing lastDDRNum to uint.MaxValue makes the first valid reading count as a
                // change.
                lastDDRNum = uint.MaxValue;            
                curDDRNum = 0;

                Log.LogMessage("startCheckDDRStatus", "begin ddrStatusTimer");

                start_ddrStatusTimer();
            }
        }

        private void stopCheckDDRStatus()
        {
            // Only sets the flag; the timer keeps running until its next tick sees it.
            if (Common.canDDRStatusLogger == true && Common.ddrStatusLoggerEnabled == true)
            {
                Log.LogMessage("stopCheckDDRStatus", "end ddrStatusTimer");
                ddrStatusTimer_stopped = true; // frame capture done.
            }         
        }

        private void create_ddrStatusTimer()
        {
            if (ddrStatusTimer == null)
            {
                ddrStatusTimer = new System.Timers.Timer();
                ddrStatusTimer.Elapsed += new System.Timers.ElapsedEventHandler(ddrStatusTimer_Elapsed);
            }
            // Polls every 10 ms and starts disabled; as with the other timers, the null check
            // keeps a single handler across reconnects.
            ddrStatusTimer.Interval = 10;
            ddrStatusTimer.AutoReset = true;
            ddrStatusTimer.Enabled = false;
        }

        private void start_ddrStatusTimer()
        {
            // Returns quietly if called before create_ddrStatusTimer.
            if (ddrStatusTimer == null)
                return;
            ddrStatusTimer_stopped = false;
            ddrStatusTimer.Start();
        }

        private void stop_ddrStatusTimer()
        {
            if (ddrStatusTimer == null)
                return;
            ddrStatusTimer_stopped = true;
            ddrStatusTimer.Stop();
        }

        private void ddrStatusTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Each tick reads the DDR fill level and prints it only when it changed. The first
            // zero of a capture prints the wait message, reaching the threshold after that prints
            // the transfer message once, and other changes print the plain level: with threshold
            // 100, readings 0, 40, 120 print wait, 40, then transfer.
            if (IsConnected && Common.canDDRStatusLogger == true && Common.ddrStatusLoggerEnabled == true)
            {
                curDDRNum = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, StructModel.CONTROL_ID.DDR_BUFFER_CAPACITY));
                if (curDDRNum != uint.MaxValue && curDDRNum != lastDDRNum)
                {
                    lastDDRNum = curDDRNum;
                    if (curDDRNum == 0 && waitForDataEnter == true)
                    {
                        waitForDataEnter = false;
                        ddrStatusDialog.AddLineMsg("Current DDR buffer capacity - 0, wait for data to enter.");
                    }
                    else if (curDDRNum >= ddrReadThreshold && startDataTransfer == true && waitForDataEnter == false)
                    {
                        startDataTransfer = false; //timer will be start when capture pic next time.
                        ddrStatusDialog.AddLineMsg( "Current DDR buffer capacity - " + Convert.ToString(curDDRNum) + ", start transferring data.");
                    }
                    else {
                        ddrStatusDialog.AddLineMsg(  "Current DDR buffer capacity - " + Convert.ToString(curDDRNum, CultureInfo.InvariantCulture));
                    }
                }
                // Checked on every tick, changed reading or not, so End Capture is printed on the
                // first tick after stopCheckDDRStatus.
                if (ddrStatusTimer_stopped == true)
                {
                    ddrStatusDialog.AddLineMsg( "End Capture.");
                    ddrStatusTimer.Stop();
                    shownMsgCount++;
                }
            }


        }
        #endregion

        #endregion
    }
}
