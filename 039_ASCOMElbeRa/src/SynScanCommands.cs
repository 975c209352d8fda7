namespace ASCOM.ElbeRa
{
    /// <summary>
    /// Values are those sent with the set tracking command.
    /// </summary>
    internal enum TrackMode
    {
        off = 0,
        altAz = 1,
        equatorial = 2,
        equatorialPlusPEC = 3,
    }

    /// <summary>
    /// Values near the top of the 16-bit range stand for built-in rates.
    /// </summary>
    internal enum TrackRates
    {
        sidereal = 65535,
        solar = 65534,
        lunar = 65533,
    }

    /// <summary>
    /// Single-byte serial command characters; replies end with the '#' terminator.
    /// </summary>
    internal enum SynScanCommand : byte
    {
        cr = 0x0D,
        comma = 0x2C,
        question = 0x3F, // '?'
        terminator = 0x23, // '#'
        /// <summary>
        /// Digit and hex characters used when building or reading numeric fields.
        /// </summary>
        SS_0 = 0x30,
        SS_1 = 0x31,
        SS_9 = 0x39,
        SS_A = 0x41,
        SS_F = 0x46,
        
        /// <summary>
        /// Lp and Hp pairs are the low and high precision forms of one operation.
        /// </summary>
        setAltAzLp = 0x42, // 'B'
        syncLp = 0x53, // 'S'

        echoCmd = 0x4B, // 'K'
        isAligned = 0x4A, // 'J'
        isSlewing = 0x4C, // 'L'
        abortSlew = 0x4D, // 'M'
        setTracking = 0x54, // 'T'

        setLocation = 0x57, // 'W'
        setTime = 0x48, // 'H'

        getAltAzLp = 0x5A, // 'Z'
        getRaDecLp = 0x45, // 'E'

        getAltAzHp = 0x7A, // 'z'
        setAltAzHp = 0x62, // 'b'

        setRaDecHp = 0x72, // 'r'
        syncHp = 0x73, // 's'
        getRaDecHp = 0x65, // 'e'

        getDestPierSide = 0x67, // 'g'
        getLocation = 0x77, // 'w'
        getLst = 0x6C, // 'l'
        getPierSide = 0x70, // 'p'
        getModel = 0x6D, // 'm'
        getVersion = 0x56, // 'V'
        getTime = 0x68, // 'h'
        getTracking = 0x74, // 't'
        undoSync = 0x75, // 'u'
        /// <summary>
        /// Passes a raw command through to an auxiliary device such as a motor controller.
        /// </summary>
        auxCmd = 0x50, // 'P'

        // The names that the mount code calls, on the commands above.
        escape = abortSlew, goTo = setRaDecHp, sync = syncHp, setTrackMode = setTracking, getTrackMode = getTracking,
        gotoInProgress = isSlewing, getAltAz = getAltAzLp, getPreciseAltAz = getAltAzHp, getRaDec = getRaDecLp,
        getPreciseRaDec = getRaDecHp, getPointingState = getPierSide, check_unknown1 = isAligned,
        GetLocation = getLocation, SetLocation = setLocation,
        passThrough = setAltAzHp, // SlewAxis sends the two-axis goto frame, 8 hex digits ',' 8 hex digits
    }
}
