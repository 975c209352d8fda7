/*
 * Adapts the static Logger to the ILogger interface; logging counts as enabled only while a
 * TraceLogger is assigned.
 */
using ZenvoLix;
using Ascom = ASCOM.DeviceInterface;


namespace ASCOM.SynScanMobile
{
    class AscomLogger : ILogger
    {
        #region ILogger Members

        public bool Enabled
        {
            get { return Logger.Tl != null; }
        }

        public void Log(string message, params object[] args)
        {
            // Passes no identifier; Logger does the formatting and adds the thread id.
            Logger.LogMessage(null, message, args);
        }

        #endregion
    }
}
