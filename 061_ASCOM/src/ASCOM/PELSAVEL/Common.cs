/*
 * Static fields shared across the whole driver process that hold the connected camera's capability
 * flags, value ranges and current settings, starting from the defaults given here. Nothing in the
 * class checks a current value against its min and max, so any code that writes one must keep it
 * in range itself. The DDR status logger form clears ddrStatusLoggerEnabled when the user hides
 * it.
 */
using System;
using System.Text;

namespace ASCOM.PELSAVEL
{
    class Common
    {
        public static string dllPath = "";
        /// <summary>
        /// Default largest binning factor on each axis is 4, matching the four canSetBin flags
        /// below (1x1 to 4x4).
        /// </summary>
        public static uint maxBinX = 4;
        public static uint maxBinY = 4;
        public static bool canSetBin11 = false;
        public static bool canSetBin22 = false;
        public static bool canSetBin33 = false;
        public static bool canSetBin44 = false;
        /// <summary>
        /// Current binning mode starts at 1, the 1x1 case.
        /// </summary>
        public static uint curbinmode = 1;
        public static bool hasMechanicalShutter = false;
        public static uint bayerOffsetX;
        public static uint bayerOffsetY;
        public static string lastCamId = "";
        public static string curCamId = "";
        public static bool removeOverscan = false;
        public static bool camIsCalibrateFrame = false;
        public static bool hasCooler = false;
        public static bool canSetCcdTemperature = false;
        public static bool canGetCoolerPower = false;
        public static bool canSetGain = false;
        public static uint gainmin = 0;
        public static uint gainmax = 100;
        public static uint gainstep = 1;
        public static uint curgain = 0;
        public static bool canSetOffset = false;
        /// <summary>
        /// Starts at 135, which lies inside the 0..255 range set by offsetmin and offsetmax below.
        /// </summary>
        public static uint curoffset = 135;
        public static uint offsetmax = 255;
        public static uint offsetmin = 0;
        public static uint offsetstep = 1;
        public static bool canSetSpeed = false;
        public static uint curspeed = 0;
        public static bool hasGuiderPort = false;
        public static bool canSetTransferBits = false;
        public static uint curbits = 16;
        public static bool canSetRENLATORGuidePortOnOff = false;
        public static uint renlatorGuidePortOnOff = 1;
        public static bool canSetCFW = false;
        /// <summary>
        /// Exposure limits default to 3600 at the top and 0.000001 at the bottom, with a step of 1.
        /// </summary>
        public static double expmax = 3600;
        public static double expmin = 0.000001;
        public static double expstep = 1;
        public static bool connectedState = false;
        /// <summary>
        /// The StringBuilder starts with a capacity of 127 characters.
        /// </summary>
        public static System.Text.StringBuilder camid = new System.Text.StringBuilder(127);
        public static IntPtr camhandle = IntPtr.Zero;
        public static Byte[] verbuf = new Byte[10];
        public static string verStr = "FW=unknown";
        /// <summary>
        /// The StringBuilder starts with a capacity of 2 characters.
        /// </summary>
        public static System.Text.StringBuilder curCFWPos = new System.Text.StringBuilder(2);
        public static bool canCalibrateFPN = false;
        public static bool canUsbTraffic = false;
        public static uint curUsbtraffic = 0;
        public static uint usbtrafficMax = 30;
        public static uint usbtrafficMin = 0;
        public static uint usbtrafficStep = 1;
        /// <summary>
        /// presetKeywordList, presetsGainList and presetOffsetList are three parallel ten-entry
        /// arrays. The same index picks a name, a gain and an offset, for example entry 1 gives
        /// "Planetary" with gain 30 and offset 0.
        /// </summary>
        public static string[] presetKeywordList = { "DSO", "Planetary", "-Undefined-", "-Undefined-", "-Undefined-",
                                                     "-Undefined-", "-Undefined-", "-Undefined-", "-Undefined-","-Undefined-"};
        public static uint[] presetsGainList = {30,30,0,0,0,0,0,0,0,0};
        public static uint[] presetOffsetList = {30,0,0,0,0,0,0,0,0,0};
        /// <summary>
        /// An index into the three preset arrays; 0 picks "DSO" with gain 30 and offset 30, and any
        /// value of 10 or more is outside them.
        /// </summary>
        public static uint presetIndex = 0;
        public static bool canDelRowNoise = false;
        public static uint delRowNoise = 0;
        public static bool canDDRStatusLogger = false;
        /// <summary>
        /// Enable the DDR status logger?
        /// </summary>
        public static bool ddrStatusLoggerEnabled = false;
        public static uint NumberOfReadModes = 1;
        public static StringBuilder currentReadModeName = new StringBuilder(50);
        /// <summary>
        /// Ten name slots, all empty at first; NumberOfReadModes says how many are in use and
        /// currentReadMode indexes into them.
        /// </summary>
        public static string[] ReadModeName ={"","","","","","","","","",""};
        public static uint currentReadMode = 0;
    }
}
