using ASCOM.Utilities;

namespace ASCOM.Dorvitra
{
    /// <summary>
    /// What the focuser and the rotator share in the local server: one trace log, which each driver
    /// switches on from its own "Trace Level" setting.
    /// </summary>
    public static class SharedResources
    {
        public static readonly TraceLogger tl = new TraceLogger("", "Dorvitra");
    }
}
