/*
 * Exposes the server port stored in the application Settings through IConnectionSettings, reading
 * it directly and persisting each change.
 */
using ASCOM.SynScanMobile.Properties;
using ZenvoLix;

namespace ASCOM.SynScanMobile
{
    class DriverConnectionSettings : IConnectionSettings
    {
        private Settings _Settings;

        public DriverConnectionSettings(Settings settings)
        {
            this._Settings = settings;
        }

        public ushort ServerPort
        {
            get { return _Settings.ServerPort; }
            set
            {
                _Settings.ServerPort = value;
                // Saves on every assignment, so a new port persists at once.
                _Settings.Save();
            }
        }
    }
}
