/*
 * Declares the numeric codes the driver works with: device ids, message and command ids, meridian
 * and tracking modes, hand-controller and mount models, protocols, firmware versions and track
 * rates. Each enum has its own backing type: byte where every value fits in one byte, int
 * otherwise. A cast therefore gives the raw number with no further conversion. Several enums give
 * more than one name the same value, so turning a number back into a name with ToString or
 * Enum.GetName can return either name.
 */
namespace ASCOM.Dorrovan
{
    /// <summary>
    /// The only item value is 1, under the name meridianMode.
    /// </summary>
    internal enum ConfigItem : int
    {
        meridianMode = 1,
    }

    /// <summary>
    /// Backed by byte, so every id fits in one byte; values range from 1 to 180.
    /// </summary>
    public enum DeviceId : byte
    {
        main = 1,
        hc = 4,
        azm = 16,
        alt = 17,
        focuser = 18,
        gps = 176,
        rtc = 178,
        SSA = 180,
    }

    internal enum E_MERIDIAN_MODE : int
    {
        favourCurrent = 0,
        favourWest = 1,
        favourEast = 2,
        useMeridian = 3,
    }

    internal enum E_TRACK_MODE : int
    {
        off = 0,
        altAz = 1,
        eqN = 2,
        eqS = 3,
    }

    internal enum HcModel : byte
    {
        unknown = 0,
        legacy = 16,
        nexStarPlus = 17,
        starSense = 19,
    }

    /// <summary>
    /// Each value puts the major number in the high byte and the minor number in the low byte. For
    /// example, version522 = 1302 = 5*256 + 22, and version415 = 1039 = 4*256 + 15. Because of
    /// this, comparing the numbers with &lt; and &gt; orders versions correctly.
    /// </summary>
    internal enum HcVersion : int
    {
        version00 = 0,
        version16 = 262,
        version22 = 514,
        version23 = 515,
        version30 = 768,
        version34 = 772,
        version40 = 1024,
        version41 = 1034,
        version415 = 1039,
        version423 = 1047,
        version4end = 1123,
        version5start = 1280,
        version522 = 1302,
        version524 = 1304,
        version527 = 1307,
        version528 = 1308,
        versionBeta = 10240,
        /// <summary>
        /// Has the same value, 262, as version16, so the two names are interchangeable when
        /// comparing.
        /// </summary>
        ssVer106 = 262,
        /// <summary>
        /// versionGtLo is 100*256 and versionGtHi is 102*256 + 255, so the two values are the ends
        /// of a range of packed versions, not a single version.
        /// </summary>
        versionGtLo = 25600,
        versionGtHi = 26367,
    }

    /// <summary>
    /// Backed by byte. Some values are shared: TEMP_GET and MTR_AUX_GUIDE are both 38; FANS_SET and
    /// MTR_IS_AUX_GUIDE_ACTIVE are both 39; the FOC_ names reuse 42–44; the GPS_ names reuse 1–4. A
    /// byte on its own therefore does not pick out one name.
    /// </summary>
    public enum MessageId : byte
    {
        MC_GET_POSITION = 1,
        MC_GOTO_FAST = 2,
        MC_SET_POSITION = 4,
        MTR_GET_MODEL = 5,
        MC_SET_POS_GUIDERATE = 6,
        MC_SET_NEG_GUIDERATE = 7,
        MC_LEVEL_START = 11,
        MC_PEC_RECORD_START = 12,
        MC_PEC_PLAYBACK = 13,
        MTR_PECBIN = 14,
        MC_SET_POS_BACKLASH = 16,
        MC_SET_NEG_BACKLASH = 17,
        MC_LEVEL_DONE = 18,
        MC_SLEW_DONE = 19,
        MC_PEC_RECORD_DONE = 21,
        MC_PEC_RECORD_STOP = 22,
        MC_GOTO_SLOW = 23,
        MC_AT_INDEX = 24,
        MC_SEEK_INDEX = 25,
        MTR_SLEWLIMITMIN = 26,
        MTR_SLEWLIMITMAX = 27,
        MTR_SLEWLIMITGETMIN = 28,
        MTR_SLEWLIMITGETMAX = 29,
        SET_CUSTOM_RATE9 = 32,
        GET_CUSTOM_RATE9 = 33,
        SET_CUSTOM_RATE9_ENABLED = 34,
        GET_CUSTOM_RATE9_ENABLED = 35,
        MC_MOVE_POS = 36,
        MC_MOVE_NEG = 37,
        MTR_AUX_GUIDE = 38,
        MTR_IS_AUX_GUIDE_ACTIVE = 39,
        TEMP_GET = 38,
        FANS_SET = 39,
        FANS_GET = 40,
        GET_TEMP_SENSOR_ROM = 41,
        GET_TEMP_SENSOR_SCRATCHPAD = 42,
        GET_NUM_TEMP_SENSORS = 43,
        MTR_GETMEI = 44,
        MTR_SETSTOPTHRESHOLD = 45,
        GET_TEMP_SENSOR_ADDRESS = 46,
        SET_TEMP_SENSOR_ADDRESS = 47,
        MC_PEC_READ_DATA = 48,
        MC_PEC_WRITE_DATA = 49,
        MTR_CORDWRAP_ON = 56,
        MTR_CORDWRAP_OFF = 57,
        MTR_CORDWRAP_SET = 58,
        MTR_CORDWRAP_SETTING = 59,
        MTR_CORDWRAP_POSITION = 60,
        MTR_READ_POSBACKLASH = 64,
        MTR_READ_NEGBACKLASH = 65,
        MTR_SET_FAST_APPROACH = 66,
        MTR_SET_SLOW_APPROACH = 67,
        MTR_GET_FAST_APPROACH = 68,
        MTR_GET_SLOW_APPROACH = 69,
        MC_SET_AUTOGUIDE_RATE = 70,
        MC_GET_AUTOGUIDE_RATE = 71,
        MTR_SET_SWITCH_CALIBRATION = 72,
        MTR_GET_SWITCH_CALIBRATION = 73,
        CMD_FORCE_RESET = 128,
        PROGRAMMER_ENABLE = 129,
        PROGRAMMER_SOP = 130,
        PROGRAMMER_DATA = 131,
        PROGRAMMER_DISABLE = 132,
        COH_NUMHEATERS = 176,
        COH_ON_MANUAL = 177,
        COH_ON_ABSOLUTE = 178,
        COH_ON_RELATIVE = 179,
        COH_OFF = 180,
        COH_REPORT = 181,
        COH_TSASSOCIATE = 182,
        COH_DETECTPOWER = 183,
        COH_POWERLOSSACTION = 184,
        COH_RESCAN = 191,
        MTR_GET_STOP_DETECT = 238,
        MTR_STOP_DETECT = 239,
        MTR_GET_CHIPVERSION = 250,
        MTR_GET_BOOTVERSION = 251,
        MTR_GET_APPROACH_DIRECTION = 252,
        MTR_APPROACH_DIRECTION = 253,
        FOC_ENABLE_CALIBRATE = 42,
        FOC_IS_CALIBRATED = 43,
        FOC_GET_HS_POSITIONS = 44,
        /// <summary>
        /// GPS_GET_LAT to GPS_GET_YEAR equal MC_GET_POSITION, MC_GOTO_FAST, the unnamed 3 and
        /// MC_SET_POSITION.
        /// </summary>
        GPS_GET_LAT = 1,
        GPS_GET_LONG = 2,
        GPS_GET_DATE = 3,
        GPS_GET_YEAR = 4,
        GPS_GET_TIME = 51,
        GPS_TIME_VALID = 54,
        GPS_LINKED = 55,
        SSA_CAMERA = 246,
        GET_VER = 254,
    }

    /// <summary>
    /// Each value is an ASCII character code: 13 is carriage return, 44 is ',', 63 is '?', 35 is
    /// '#', and 48 is '0'. Casting a value to char gives that character.
    /// </summary>
    internal enum NexStarCommand : byte
    {
        ns_cr = 13,
        nsComma = 44,
        nsQuestion = 63,
        nsTerminator = 35,
        NS_0 = 48,
        NS_1 = 49,
        NS_9 = 57,
        NS_A = 65,
        NS_E = 69,
        NS_F = 70,
        NS_W = 87,
        /// <summary>
        /// Has the same value, 65 ('A'), as NS_A, and getRaDecLp equals NS_E while sync equals
        /// NS_F.
        /// </summary>
        setAltAz = 65,
        setAltAzLp = 66,
        setConfigItem = 67,
        getRaDecLp = 69,
        sync = 70,
        setTime = 72,
        setTimeHp = 73,
        isAligned = 74,
        echoCmd = 75,
        isSlewing = 76,
        abortSlew = 77,
        setAltAzTrackU2K = 78,
        auxCmd = 80,
        setRaDecLp = 82,
        syncLp = 83,
        setTracking = 84,
        getTrackRatesU2K = 85,
        getVersion = 86,
        setLocation = 87,
        lastAlign = 89,
        getAltAzLp = 90,
        setAltAzHp = 98,
        getConfigItem = 99,
        getRaDecHp = 101,
        getDestPierSide = 103,
        getTime = 104,
        getTimeHp = 105,
        getLst = 108,
        getModel = 109,
        setHome = 110,
        gotoHome = 111,
        getPierSide = 112,
        setRaDecHp = 114,
        syncHp = 115,
        getTracking = 116,
        undoSync = 117,
        getHcModel = 118,
        getLocation = 119,
        hibernate = 120,
        wakeUp = 121,
        getAltAzHp = 122,
    }

    internal enum ScopeModel : int
    {
        unknown = 0,
        gps = 1,
        gpsSa = 2,
        iSeries = 3,
        iSeriesSe = 4,
        cge = 5,
        asc = 6,
        slt = 7,
        c20 = 8,
        cpc = 9,
        gt = 10,
        se4_5 = 11,
        se6_8 = 12,
        cge2 = 13,
        eq6 = 14,
        lcm = 15,
        skyProdigy = 16,
        cpc_deluxe = 17,
        gt16 = 18,
        starseeker = 19,
        /// <summary>
        /// Has the same value, 19, as starseeker, so the two names cannot be told apart by number.
        /// </summary>
        avx_error = 19,
        avx = 20,
        cosmos = 21,
        cevo = 22,
        cgx = 23,
        cgxl = 24,
        astrofi = 25,
        elbera = 26,
    }

    internal enum ScopeProtocol : int
    {
        unknown = 0,
        ultima = 1,
        nexStar58 = 2,
        nexStarGps = 3,
        gt = 4,
    }

    /// <summary>
    /// The three values are the top of the unsigned 16-bit range, 65535 down to 65533.
    /// </summary>
    internal enum TrackRates : int
    {
        sidereal = 65535,
        solar = 65534,
        lunar = 65533,
    }
}
