using System.Runtime.InteropServices;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ZenvoLix;

namespace ASCOM.SynScanMobile
{
    /// <summary>
    /// The telescope driver, served by the local server: each member is one conversation with the phone app, which
    /// is found when connecting by a query sent to the Profile's "Discovery Address" (by default the broadcast
    /// address, heard by every app on the network). Only the members that reach the conversation engine's jobs:
    /// a getter, a setter and a method each, and each typed conversation.
    /// </summary>
    [ServedClassName("Phone App Telescope")]
    [ProgId("ASCOM.SynScanMobile.Telescope")]
    [Guid("eb7437fb-d8a2-4974-a1d5-558d98ae7d52")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ReferenceCountedObjectBase
    {
        internal const string driverID = "ASCOM.SynScanMobile.Telescope";
        internal const string discoveryAddressProfileName = "Discovery Address";
        internal const string discoveryAddressDefault = "255.255.255.255";

        internal readonly ConversationManager CM = new ConversationManager();
        CommStatsForm StatsForm;

        public void SetupDialog()
        {
            using (var form = new AdvSetupForm())
                form.ShowDialog();
        }

        /// <summary>
        /// Connects to the first app that answers; the statistics window shows while connected when
        /// Test_ShowStats is set.
        /// </summary>
        public bool Connected
        {
            get { return CM.IsConnected; }
            set
            {
                if (value)
                {
                    CM.Connect( FindApp() );
                    if (Properties.Settings.Default.Test_ShowStats)
                        StatsForm = CommStatsForm.Open( CM.CommunicationStats );
                }
                else
                {
                    CM.Disconnect();
                    StatsForm?.CloseFromAnyThread();
                    StatsForm = null;
                }
            }
        }

        /// <summary>
        /// Asks for the app's name on the app's port (the one that Connect uses).
        /// </summary>
        string FindApp()
        {
            string address;
            using (var profile = new Profile { DeviceType = "Telescope" })
                address = profile.GetValue( driverID, discoveryAddressProfileName, string.Empty, discoveryAddressDefault );
            var finder = new UDPDeviceFinder( address, 11881, (int)Properties.Settings.Default.CommTimeoutMs );
            var hosts = CM.FindDevices( finder, new Command( "Name" ), args => args.TypeMatch( typeof( string ) ) );
            if (hosts.Count == 0)
                throw new NotConnectedException( "No app answered at " + address );
            return hosts[0];
        }

        public double RightAscension
            => CM.ConverseGetDouble( "RightAscension", 0, 24 );

        public double Declination
            => CM.ConverseGetDouble( "Declination", -90, 90 );

        public bool Slewing
            => CM.ConverseGetBoolean( "Slewing" );

        public void SlewToCoordinatesAsync( double RightAscension, double Declination )
            => CM.Converse( new Command( "SlewToCoordinatesAsync", RightAscension, Declination ) );

        public void FindHome()
            => CM.Converse( new Command( "FindHome" ) );

        /// <summary>
        /// When the app stops answering, the last reply stands for ten read timeouts.
        /// </summary>
        public bool Tracking
        {
            get { return CM.ConverseGetBoolean( "Tracking", new ConverseParams( useCache: true ) ); }
            set { CM.ConverseSetBoolean( "Tracking", value ); }
        }

        public DriveRates TrackingRate
        {
            get { return CM.ConverseGetEnum<DriveRates>( "TrackingRate" ); }
            set { CM.ConverseSetEnum( "TrackingRate", value ); }
        }

        public double SiteLatitude
        {
            get { return CM.ConverseGetDouble( "SiteLatitude", -90, 90 ); }
            set { CM.ConverseSetDouble( "SiteLatitude", value ); }
        }

        public double SiteElevation
        {
            get { return CM.ConverseGetDouble( "SiteElevation" ); }
            set { CM.ConverseSetDouble( "SiteElevation", value ); }
        }

        public short SlewSettleTime
        {
            get { return (short)CM.ConverseGetInteger( "SlewSettleTime", 0, short.MaxValue ); }
            set { CM.ConverseSetInteger( "SlewSettleTime", value ); }
        }
    }
}
