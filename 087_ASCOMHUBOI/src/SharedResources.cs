using System;
using ASCOM.Utilities;

namespace ASCOM.HUBOI
{
    /// <summary>
    /// What the driver instances and the server's window share: the count of connected clients, the trace, the
    /// target, and the mount's state as the window last read it (position, flags, side of the pier, rates).
    /// </summary>
    public static class SharedResources
    {
        /// <summary>The trace of the driver and the window; on while the Profile's "Trace Level" is.</summary>
        public static TraceLogger tl = new TraceLogger("", "Hubo-i.Server");

        public static int connections;

        // The mount's position (RA hours, degrees) and RA axis angle (degrees, 0 with the counterweight down).
        public static double ra, dec, alt, az, dbRaAxisAngle;
        public static double dbTargetRA, dbTargetDEC;
        public static bool bIsTargetRightAscensionSet, bIsTargetDeclinationSet;
        public static volatile bool bIsPark, bIsAtHome, bIsSlewing, bIsPulseGuiding;
        public static int nPierSide;                // 0 east, 1 west
        public static int nTrackingRate;            // 1 sidereal, 2 solar, 3 lunar
        // The move speeds that ":RC#" and ":RS#" select, times the sidereal rate, and all three in degrees a second.
        public static int nSlewSpeed1, nSlewSpeed3;
        public static double dbSlewSpeed1Deg, dbSlewSpeed2Deg, dbSlewSpeed3Deg;

        static SharedResources()
        {
            using (Profile profile = new Profile { DeviceType = "Telescope" })
                tl.Enabled = Convert.ToBoolean(profile.GetValue(Telescope.driverID, Telescope.traceStateProfileName, string.Empty, Telescope.traceStateDefault));
        }

        /// <summary>True while any client is connected; setting it counts a client in or out.</summary>
        public static bool Connected
        {
            get { return connections > 0; }
            set
            {
                if (value) connections++;
                else if (connections > 0) connections--;
            }
        }
    }
}
