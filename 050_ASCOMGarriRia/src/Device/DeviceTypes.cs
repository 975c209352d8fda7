namespace ASCOM.GarriRia.Device
{
    /// <summary>
    /// The mount status field of $MTSTA (field 1): 1 while tracking, 2 during a goto.
    /// </summary>
    public enum MountStatus
    {
        Tracking = 1,
        Slewing = 2
    }

    /// <summary>
    /// The same status field, as the driver compares it while waiting for a goto to end.
    /// </summary>
    public enum MountStatusType
    {
        Goto = 2
    }

    /// <summary>
    /// The target kinds of $MTTGT: the home position, a fixed azimuth/altitude, equatorial coordinates.
    /// </summary>
    public enum GotoTarget
    {
        Home = 1,
        AzimuthAltitude = 2,
        RaDec = 3
    }

    /// <summary>
    /// The target type field of $MTSTA (field 10), which counts like GotoTarget: types from a fixed
    /// position up are real targets, those below are home moves.
    /// </summary>
    public enum TargetObjectType
    {
        Position = 2
    }

    /// <summary>
    /// The same field as object types: from a solar system object up (equatorial targets) the mount tracks.
    /// </summary>
    public enum Types
    {
        Solar = 3
    }

    /// <summary>
    /// The target kinds of $ALIGN: the current goto target, or the coordinates sent with it.
    /// </summary>
    public enum AlignmentTarget
    {
        Targeted = 0,
        AzimuthAltitude = 2,
        RaDec = 3
    }

    /// <summary>
    /// The result of a goto: sent, below the horizon (E0022) or refused (E0201).
    /// </summary>
    public enum GotoResult
    {
        Succeed = 0,
        E0022 = 22,
        E0201 = 201
    }

    /// <summary>
    /// Goto results as the driver names them.
    /// </summary>
    public enum AlignmentRetCode
    {
        TargetBelowHorizon = GotoResult.E0022,
        Failure = GotoResult.E0201
    }

    /// <summary>
    /// The $MTCPI reply: the side of the pier that the tube will be on after the goto.
    /// </summary>
    public enum MeasurementPierSide
    {
        pierOTAOnWestSide = 0,
        pierOTAOnEastSide = 1
    }

    /// <summary>
    /// The mount model numbers of $MTMDL, by controller family.
    /// </summary>
    public static class MountModel
    {
        public enum PMC { None = 1, SXP = 2, SXD2 = 5 }
        public enum EQ { AP = 6, SX2 = 7 }
        public enum PMC8 { AXJ = 10, PMC8 = 11 }
    }
}
