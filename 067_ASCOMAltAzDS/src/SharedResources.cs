// The hub's shared state. Its Telescope and Rotator hand their calls to Core1 (the real telescope and rotator), its
// Rotator2 to Core2 (a second real rotator). Each core keeps the clients connected through it and keeps the real
// drivers connected while a client needs them. Once a second the real telescope's tracking and slewing state is
// read, and Core1's rotator is derotated (started again after each stop) while the telescope tracks and is not
// slewing. Settings, in the Profile of the hub's rotators (device type Rotator): ASCOM.AltAzDS.Rotator holds
// "Telescope ProgId", "Rotator ProgId", "Derot Steps Per Adj", "Derotation Disabled" and "Low Res Pyxis";
// ASCOM.AltAzDS2.Rotator holds "Rotator ProgId" (and may hold "Telescope ProgId").
using System;
using System.Collections.Generic;
using System.Threading;
using ASCOM.Utilities;
using Optec;

namespace ASCOM.AltAzDS
{
    public static class SharedResources
    {
        const string settingsId = "ASCOM.AltAzDS.Rotator";
        static readonly object gate = new object();
        static int driverCount;

        public static readonly MainCore Core1 = new MainCore(settingsId);
        public static readonly MainCore Core2 = new MainCore("ASCOM.AltAzDS2.Rotator");
        public static readonly bool DerotationDisabled = Setting("Derotation Disabled");
        public static readonly bool DriverIsLowResPyxis = Setting("Low Res Pyxis");
        static readonly Timer poll = new Timer(Poll, null, 1000, 1000);

        public static DriverAccess.Telescope RealTelescope => Core1.Telescope;
        public static DriverAccess.Rotator RealRotator => Core1.Rotator;
        public static bool LastTrackingState { get; private set; }
        public static bool LastSlewingState { get; private set; }

        /// <summary>The derotation of Core1's rotator, made when it is first due.</summary>
        public static AltAzDerotationServer2 Derotation { get; private set; }

        static bool Setting(string name)
        {
            using (var profile = new Profile { DeviceType = "Rotator" })
                return bool.TryParse(profile.GetValue(settingsId, name), out bool value) && value;
        }

        public static string GetUniqueDriverIdTelescope(string progId) => progId + "#" + Interlocked.Increment(ref driverCount);

        public static string GetUniqueDriverIdRotator(string progId) => progId + "#" + Interlocked.Increment(ref driverCount);

        public static void ConnectClientTelescope(MainCore core, string id)
        {
            lock (gate)
            {
                if (!core.Telescope.Connected) core.Telescope.Connected = true;
                core.TelescopeClients.Add(id);
            }
        }

        /// <summary>A rotator client needs the telescope too: its derotation follows the telescope.</summary>
        public static void ConnectClientRotator(MainCore core, string id)
        {
            lock (gate)
            {
                if (!core.Rotator.Connected) core.Rotator.Connected = true;
                if (core.Telescope != null && !core.Telescope.Connected) core.Telescope.Connected = true;
                core.RotatorClients.Add(id);
            }
        }

        public static void DisconnectClientTelescope(MainCore core, string id)
        {
            lock (gate)
                if (core.TelescopeClients.Remove(id)) ReleaseTelescope(core);
        }

        /// <summary>The last rotator client stops the derotation and disconnects the real rotator.</summary>
        public static void DisconnectClientRotator(MainCore core, string id)
        {
            lock (gate)
            {
                if (!core.RotatorClients.Remove(id) || core.RotatorClients.Count > 0) return;
                if (core == Core1) Derotation?.StopDerotation();
                core.Rotator.Connected = false;
                ReleaseTelescope(core);
            }
        }

        public static bool IsTelescopeClientConnected(MainCore core, string id)
        {
            lock (gate) return core.TelescopeClients.Contains(id);
        }

        public static bool IsRotatorClientConnected(MainCore core, string id)
        {
            lock (gate) return core.RotatorClients.Contains(id);
        }

        // The real telescope is disconnected once no client of the core needs it.
        static void ReleaseTelescope(MainCore core)
        {
            if (core.Telescope != null && core.TelescopeClients.Count + core.RotatorClients.Count == 0) core.Telescope.Connected = false;
        }

        static void Poll(object state)
        {
            lock (gate)
            {
                try
                {
                    if (Core1.Telescope == null || Core1.TelescopeClients.Count + Core1.RotatorClients.Count == 0) return;
                    LastTrackingState = Core1.Telescope.Tracking;
                    LastSlewingState = Core1.Telescope.Slewing;
                    if (Core1.RotatorClients.Count == 0 || !LastTrackingState || LastSlewingState || Core1.Rotator.IsMoving) return;
                    if (Derotation == null) Derotation = new AltAzDerotationServer2();
                    if (!Derotation.DerotationIsInProgress) Derotation.StartDerotation();
                }
                catch (Exception ex)
                {
                    EventLogger.LogMessage(ex, "Derotation check failed");
                }
            }
        }
    }

    /// <summary>A real rotator and the real telescope that it is derotated for, shared by the hub's drivers.</summary>
    public class MainCore
    {
        internal readonly HashSet<string> TelescopeClients = new HashSet<string>(), RotatorClients = new HashSet<string>();

        internal MainCore(string hubRotatorId)
        {
            using (var profile = new Profile { DeviceType = "Rotator" })
            {
                string telescopeId = profile.GetValue(hubRotatorId, "Telescope ProgId"), rotatorId = profile.GetValue(hubRotatorId, "Rotator ProgId");
                if (telescopeId != "") Telescope = new DriverAccess.Telescope(telescopeId);
                if (rotatorId != "") Rotator = new DriverAccess.Rotator(rotatorId);
            }
        }

        public DriverAccess.Telescope Telescope { get; }
        public DriverAccess.Rotator Rotator { get; }
        public bool IsMoving => Rotator.IsMoving;

        /// <summary>The real rotator's position angle, taken into 0 to 360 degrees.</summary>
        public float CorrectedPosition => Normalize(Rotator.Position);

        /// <summary>Moves the real rotator to an angle taken into 0 to 360 degrees (a relative move may pass either end).</summary>
        public void MoveRotator(float position) => Rotator.MoveAbsolute(Normalize(position));

        static float Normalize(float angle) => (angle % 360f + 360f) % 360f;
    }
}
