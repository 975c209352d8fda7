namespace ASCOM.GarviTia
{
    /// <summary>
    /// Log settings of Helper.LogWrite: the dome driver's log file name, and the days its logs are kept
    /// (as Loco.Utils keeps them).
    /// </summary>
    public static class SLP
    {
        public static int limitDays = 5;
        public static string logFileName = DomeConfiguration.logFileName;
    }
}
