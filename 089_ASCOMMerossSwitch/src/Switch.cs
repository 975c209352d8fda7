/*
 * Exposes a set of smart-plug outlets as an ASCOM Switch V2 device over COM, mapping each switch
 * id through DriverSettings to a host and channel. Settings live in the ASCOM Profile under the
 * driver id and are reloaded at construction, on connect and after an accepted setup dialog; each
 * reload also reallocates the per-switch state cache. Reads and writes go through a MerossClient
 * built per call from a one-switch copy of the settings. GetSwitch serves cached states for up to
 * 10 seconds, and after a failed read it falls back to an entry up to 30 seconds old before
 * rethrowing. Connected must be true before GetSwitch, GetSwitchValue, SetSwitch or
 * SetSwitchValue, while names, descriptions and limits work without a connection.
 */
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.Meross.Switch
{
    /// <summary>
    /// The GUID and ProgId identify this class to COM clients, and ClassInterfaceType.None exposes
    /// only the implemented interfaces, not a generated class interface.
    /// </summary>
    [ComVisible(true)]
    [Guid("4241a99e-df28-428d-96b3-01b1162629d4")]
    [ProgId("ASCOM.Meross.Switch")]
    [ClassInterface(ClassInterfaceType.None)]
    public sealed class Switch : ISwitchV2
    {
        /// <summary>
        /// Created once in the constructor; only its Enabled flag changes, following
        /// settings.TraceEnabled on every reload.
        /// </summary>
        private readonly TraceLogger traceLogger;
        /// <summary>
        /// Replaced wholesale by ReloadSettings; its MaxSwitchCount bounds every id check and sizes
        /// the cache arrays.
        /// </summary>
        private DriverSettings settings;
        /// <summary>
        /// Only a flag: connecting contacts no device, so a wrong host or key first shows up as a
        /// failure in GetSwitch or SetSwitch.
        /// </summary>
        private bool connected;
        /// <summary>
        /// Once set, the Connected setter, SetupDialog, GetSwitch and SetSwitch throw
        /// ObjectDisposedException.
        /// </summary>
        private bool disposed;

        // Read states are cached briefly so that repeated GetSwitch polls
        // do not query the plug every time.
        private const int DefaultCacheMilliseconds = 10000;
        /// <summary>
        /// These three arrays run in parallel, are indexed by switch id and always share the length
        /// set by AllocateCaches.
        /// </summary>
        private bool[] cachedStates;
        /// <summary>
        /// Kept apart from the timestamp so an entry can be invalidated without losing its stored
        /// value.
        /// </summary>
        private bool[] cachedStateValid;
        private DateTime[] cachedStateTimestampUtc;
        /// <summary>
        /// Guards the three cache arrays; every cache helper takes it for its whole read or update.
        /// </summary>
        private readonly object cacheSync = new object();


        /// <summary>
        /// Window during which a failed read may still return the last known state; it is also the
        /// age past which TryGetCachedState clears an entry's valid flag.
        /// </summary>
        private const int ErrorRetryMilliseconds = 30000;

        /// <summary>
        /// Settings are loaded before the logger so its Enabled flag can come from them, and caches
        /// are allocated afterwards so their size matches MaxSwitchCount.
        /// </summary>
        public Switch()
        {
            settings = DriverSettings.Load();
            traceLogger = new TraceLogger("ASCOM.Meross.Switch", "Driver")
            {
                Enabled = settings.TraceEnabled
            };
            AllocateCaches();
            Trace("Switch", "Created");
        }

        public bool Connected
        {
            get
            {
                return connected;
            }
            set
            {
                ThrowIfDisposed();
                // Setting the current value again does nothing, so repeated connects neither
                // reload settings nor drop cached states.
                if (value == connected)
                    return;

                if (value)
                {
                    // Reloading on connect picks up Profile changes saved since construction, for
                    // example by another driver instance's setup dialog.
                    ReloadSettings();
                    InvalidateAllCachedStates();
                    connected = true;
                    Trace("Connected", "True");
                }
                else
                {
                    connected = false;
                    // Clearing the cache on disconnect keeps a later session from serving states
                    // read in an earlier one.
                    InvalidateAllCachedStates();
                    Trace("Connected", "False");
                }
            }
        }

        public string Description
        {
            get { return "Controls Meross smart plug outlets over the local network."; }
        }

        public string DriverInfo
        {
            get { return "ASCOM Switch V2 driver for Meross smart plugs using the local Meross HTTP protocol."; }
        }

        public string DriverVersion
        {
            get
            {
                // Taken from the assembly's metadata, so it changes only when the assembly version
                // does.
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                return version.ToString();
            }
        }

        public short InterfaceVersion
        {
            // Matches the ISwitchV2 interface this class implements.
            get { return 2; }
        }

        public string Name
        {
            get { return "ASCOM Meross Switch Driver"; }
        }

        public ArrayList SupportedActions
        {
            // No custom actions exist; Action throws for any name.
            get { return new ArrayList(); }
        }

        public short MaxSwitch
        {
            // Can exceed the stored MaxSwitch value, because Load raises the count when the host
            // or channel map lists more entries.
            get { return settings.MaxSwitchCount; }
        }

        public void SetupDialog()
        {
            ThrowIfDisposed();

            // The dialog works on a freshly loaded copy, not the live settings, so cancelling
            // leaves the driver unchanged.
            DriverSettings currentSettings = DriverSettings.Load();
            using (SetupDialogForm form = new SetupDialogForm(currentSettings))
            {
                if (form.ShowDialog() == DialogResult.OK)
                {
                    form.Settings.Save();
                    // Makes the saved values live immediately, even while connected, and
                    // reallocates the caches to the new switch count.
                    ReloadSettings();
                    InvalidateAllCachedStates();
                }
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            throw new ActionNotImplementedException(actionName);
        }

        public void CommandBlind(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandString");
        }

        public bool CanWrite(short id)
        {
            // Every valid id is writable; an out-of-range id throws instead of returning false.
            ValidateSwitchId(id);
            return true;
        }

        public bool GetSwitch(short id)
        {
            // The id is checked before the connection, so a bad id is reported even while
            // disconnected.
            ValidateSwitchId(id);
            EnsureConnected();

            bool cachedState;
            // A hit means a successful read or write for this id within the last 10 seconds.
            if (TryGetCachedState(id, out cachedState))
            {
                Trace("GetSwitch", "Returning cached state for switch " + id + ": " + cachedState);
                return cachedState;
            }

            try
            {
                // A new client per call means host or channel changes from a reload take effect on
                // the next read.
                MerossClient client = CreateClient(id);
                bool state = client.GetPowerState();
                // A successful read restarts both the 10-second cache window and the 30-second
                // fallback window.
                UpdateCachedState(id, state);
                return state;
            }
            catch (Exception ex)
            {
                // Example: a read at t=0 s caches true; at t=15 s the cache misses, the plug read
                // throws, and the entry is still valid and under 30 s old, so true is returned. At
                // t=35 s the lookup clears the flag and the exception propagates.
                bool staleState;
                if (TryGetRecentStaleState(id, out staleState))
                {
                    Trace("GetSwitch", "Read failed for switch " + id + ", returning stale cached state: " + staleState + ". Error: " + ex.Message);
                    return staleState;
                }

                // A bare throw keeps the original exception and its stack trace for the caller.
                throw;
            }
        }

        public string GetSwitchDescription(short id)
        {
            ValidateSwitchId(id);
            // Built only from settings, so it needs no connection and never contacts the plug.
            return "Meross smart plug channel " + settings.GetChannelForSwitch(id) + " at " + settings.GetHostForSwitch(id) + " mapped to ASCOM switch " + id + ".";
        }

        public string GetSwitchName(short id)
        {
            ValidateSwitchId(id);
            return settings.GetSwitchName(id);
        }

        public double GetSwitchValue(short id)
        {
            // Delegates to GetSwitch, so it inherits id validation, the connection check and the
            // caching rules.
            return GetSwitch(id) ? 1.0 : 0.0;
        }

        public double MaxSwitchValue(short id)
        {
            ValidateSwitchId(id);
            return 1.0;
        }

        public double MinSwitchValue(short id)
        {
            ValidateSwitchId(id);
            return 0.0;
        }

        public void SetSwitch(short id, bool state)
        {
            ValidateSwitchId(id);
            EnsureConnected();

            // The cache is updated only after SetPowerState returns; if it throws, the cached
            // entry is left as it was. On success the written state is cached without being read
            // back.
            MerossClient client = CreateClient(id);
            client.SetPowerState(state);
            UpdateCachedState(id, state);
        }

        public void SetSwitchName(short id, string name)
        {
            ValidateSwitchId(id);
            // The name is persisted to the Profile at once and needs no connection.
            settings.SetSwitchName(id, name);
            settings.Save();
        }

        public void SetSwitchValue(short id, double value)
        {
            ValidateSwitchId(id);
            // A tolerance of 0.000001 absorbs floating-point noise: 0.0000005 counts as off, while
            // 0.5 or 2 is rejected.
            if (Math.Abs(value) < 0.000001)
                SetSwitch(id, false);
            else if (Math.Abs(value - 1.0) < 0.000001)
                SetSwitch(id, true);
            else
                throw new InvalidValueException("SetSwitchValue", value.ToString(), "0 or 1");
        }

        public double SwitchStep(short id)
        {
            ValidateSwitchId(id);
            return 1.0;
        }

        public void Dispose()
        {
            // Repeated calls do nothing after the first, because the flag is set at the end.
            if (disposed)
                return;

            connected = false;
            InvalidateAllCachedStates();
            traceLogger.Dispose();
            disposed = true;
        }

        [ComRegisterFunction]
        public static void RegisterASCOM(Type type)
        {
            using (Profile profile = new Profile())
            {
                profile.DeviceType = "Switch";
                profile.Register("ASCOM.Meross.Switch", "ASCOM Meross Switch Driver");
            }
        }

        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type type)
        {
            using (Profile profile = new Profile())
            {
                profile.DeviceType = "Switch";
                // Checking first lets unregistration run even when the driver was never
                // registered.
                if (profile.IsRegistered("ASCOM.Meross.Switch"))
                    profile.Unregister("ASCOM.Meross.Switch");
            }
        }

        private void ReloadSettings()
        {
            // Reads the Profile again and reallocates the caches, which discards every cached
            // state, including ones still fresh.
            settings = DriverSettings.Load();
            traceLogger.Enabled = settings.TraceEnabled;
            AllocateCaches();
        }

        private MerossClient CreateClient(short id)
        {
            // Passes a one-switch settings copy and this class's Trace method as the client's
            // logging callback.
            return new MerossClient(settings.CreateForSwitch(id), Trace);
        }

        private void EnsureConnected()
        {
            ThrowIfDisposed();
            if (!connected)
                throw new NotConnectedException("The Meross switch is not connected.");
        }

        private void ValidateSwitchId(short id)
        {
            // Valid ids run from 0 to MaxSwitchCount-1; with 4 switches, id 4 throws with the
            // range "0 to 3".
            if (id < 0 || id >= settings.MaxSwitchCount)
                throw new InvalidValueException("Switch id", id.ToString(), "0 to " + (settings.MaxSwitchCount - 1));
        }

        private void ThrowIfDisposed()
        {
            if (disposed)
                throw new ObjectDisposedException("ASCOM.Meross.Switch");
        }

        private void Trace(string identifier, string message)
        {
            // Messages are dropped while tracing is disabled in settings.
            if (traceLogger != null && traceLogger.Enabled)
                traceLogger.LogMessage(identifier, message);
        }

        private void AllocateCaches()
        {
            // At least one slot is kept; new arrays start with every valid flag false, so nothing
            // is cached after allocation.
            int count = Math.Max(1, (int)settings.MaxSwitchCount);
            cachedStates = new bool[count];
            cachedStateValid = new bool[count];
            cachedStateTimestampUtc = new DateTime[count];
        }

        private bool TryGetCachedState(short id, out bool state)
        {
            lock (cacheSync)
            {
                // An id outside the current arrays counts as a miss rather than throwing.
                if (cachedStateValid == null || id < 0 || id >= cachedStateValid.Length)
                {
                    state = false;
                    return false;
                }

                if (!cachedStateValid[id])
                {
                    state = false;
                    return false;
                }

                TimeSpan age = DateTime.UtcNow - cachedStateTimestampUtc[id];
                // Example: at an age of 12 s this is a miss but the flag stays set for the
                // fallback; at an age of 31 s the flag is cleared as well.
                if (age.TotalMilliseconds > DefaultCacheMilliseconds)
                {
                    // The flag is cleared only past ErrorRetryMilliseconds, so a later failed read
                    // can still fall back to this entry until then.
                    if (age.TotalMilliseconds > ErrorRetryMilliseconds)
                        cachedStateValid[id] = false;
                    state = false;
                    return false;
                }

                state = cachedStates[id];
                return true;
            }
        }

        /// <summary>
        /// Accepts any valid entry up to 30 seconds old, including one still inside the 10-second
        /// window; GetSwitch calls it only after a read has failed.
        /// </summary>
        private bool TryGetRecentStaleState(short id, out bool state)
        {
            lock (cacheSync)
            {
                if (cachedStateValid == null || id < 0 || id >= cachedStateValid.Length)
                {
                    state = false;
                    return false;
                }

                if (!cachedStateValid[id])
                {
                    state = false;
                    return false;
                }

                TimeSpan age = DateTime.UtcNow - cachedStateTimestampUtc[id];
                if (age.TotalMilliseconds > ErrorRetryMilliseconds)
                {
                    state = false;
                    return false;
                }

                state = cachedStates[id];
                return true;
            }
        }

        /// <summary>
        /// Ids outside the arrays are ignored, for example when a reload has shrunk the switch
        /// count since the id was validated.
        /// </summary>
        private void UpdateCachedState(short id, bool state)
        {
            lock (cacheSync)
            {
                if (cachedStates == null || id < 0 || id >= cachedStates.Length)
                    return;

                cachedStates[id] = state;
                cachedStateValid[id] = true;
                cachedStateTimestampUtc[id] = DateTime.UtcNow;
            }
        }

        private void InvalidateAllCachedStates()
        {
            lock (cacheSync)
            {
                if (cachedStateValid == null)
                    return;

                for (int i = 0; i < cachedStateValid.Length; i++)
                {
                    cachedStateValid[i] = false;
                    // MinValue makes the computed age enormous, so even a re-set valid flag would
                    // not pass the age checks.
                    cachedStateTimestampUtc[i] = DateTime.MinValue;
                }
            }
        }
    }

    /// <summary>
    /// Holds the driver configuration. Load starts from defaults, overlays clamped Profile values,
    /// grows the count to fit the maps and then calls Normalize. After Normalize, HostMap,
    /// ChannelMap and SwitchNames all have MaxSwitchCount entries, and Channel and SwitchName equal
    /// the first map entries.
    /// </summary>
    internal sealed class DriverSettings
    {
        public const string DriverId = "ASCOM.Meross.Switch";
        public const string DriverName = "ASCOM Meross Switch Driver";
        /// <summary>
        /// Caps both the switch count and the number of entries parsed from map text.
        /// </summary>
        public const short MaxSupportedSwitches = 32;

        private const string DefaultSwitchName = "Meross Outlet";

        public string Host { get; set; }
        public int Port { get; set; }
        public bool UseHttps { get; set; }
        public string DeviceKey { get; set; }
        public short Channel { get; set; }
        public short MaxSwitchCount { get; set; }
        public string[] HostMap { get; set; }
        public short[] ChannelMap { get; set; }
        public string SwitchName { get; set; }
        public string[] SwitchNames { get; set; }
        public int TimeoutMilliseconds { get; set; }
        public bool TraceEnabled { get; set; }

        public static DriverSettings Load()
        {
            // These defaults describe one switch on channel 0 and stand whenever a Profile value
            // is missing or unparsable.
            DriverSettings settings = new DriverSettings
            {
                Host = string.Empty,
                Port = 80,
                UseHttps = false,
                DeviceKey = string.Empty,
                Channel = 0,
                MaxSwitchCount = 1,
                HostMap = new string[] { string.Empty },
                ChannelMap = new short[] { 0 },
                SwitchName = DefaultSwitchName,
                SwitchNames = new string[] { DefaultSwitchName },
                TimeoutMilliseconds = 1500,
                TraceEnabled = false
            };

            using (Profile profile = new Profile())
            {
                profile.DeviceType = "Switch";
                settings.Host = profile.GetValue(DriverId, "Host", string.Empty, settings.Host).Trim();
                settings.Port = ReadInt(profile, "Port", settings.Port, 1, 65535);
                settings.UseHttps = ReadBool(profile, "UseHttps", settings.UseHttps);
                settings.DeviceKey = profile.GetValue(DriverId, "DeviceKey", string.Empty, settings.DeviceKey);
                settings.Channel = (short)ReadInt(profile, "Channel", settings.Channel, 0, short.MaxValue);
                // The stored count is clamped to 1..32 before the maps can raise it.
                settings.MaxSwitchCount = (short)ReadInt(profile, "MaxSwitch", settings.MaxSwitchCount, 1, MaxSupportedSwitches);
                settings.SwitchName = profile.GetValue(DriverId, "SwitchName", string.Empty, settings.SwitchName).Trim();

                string hostMapText = profile.GetValue(DriverId, "HostMap", string.Empty, string.Empty);
                string channelMapText = profile.GetValue(DriverId, "ChannelMap", string.Empty, string.Empty);
                int hostCount = CountHostValues(hostMapText);
                int channelCount = CountChannelValues(channelMapText);
                // Example: MaxSwitch stored as 2 with HostMap "a,b,c" gives a host count of 3, so
                // MaxSwitchCount becomes 3.
                if (hostCount > settings.MaxSwitchCount)
                    settings.MaxSwitchCount = (short)Math.Min(hostCount, MaxSupportedSwitches);
                if (channelCount > settings.MaxSwitchCount)
                    settings.MaxSwitchCount = (short)Math.Min(channelCount, MaxSupportedSwitches);

                // The maps are parsed only after the count is settled, so each is padded or cut to
                // the final length.
                settings.HostMap = ParseHostMap(hostMapText, settings.Host, settings.MaxSwitchCount);
                settings.ChannelMap = ParseChannelMap(channelMapText, settings.Channel, settings.MaxSwitchCount);
                settings.SwitchNames = ParseSwitchNames(profile.GetValue(DriverId, "SwitchNames", string.Empty, string.Empty), settings.SwitchName, settings.MaxSwitchCount);

                // The timeout is clamped to 1000..60000 ms, and garbage falls back to 1500.
                settings.TimeoutMilliseconds = ReadInt(profile, "TimeoutMilliseconds", settings.TimeoutMilliseconds, 1000, 60000);
                settings.TraceEnabled = ReadBool(profile, "TraceEnabled", settings.TraceEnabled);
            }

            settings.Normalize();
            return settings;
        }

        public void Save()
        {
            // Normalizing first keeps the map texts the same length as the MaxSwitch value written
            // with them.
            Normalize();
            using (Profile profile = new Profile())
            {
                profile.DeviceType = "Switch";
                profile.WriteValue(DriverId, "Host", Host ?? string.Empty);
                profile.WriteValue(DriverId, "Port", Port.ToString());
                profile.WriteValue(DriverId, "UseHttps", UseHttps.ToString());
                profile.WriteValue(DriverId, "DeviceKey", DeviceKey ?? string.Empty);
                profile.WriteValue(DriverId, "Channel", Channel.ToString());
                profile.WriteValue(DriverId, "MaxSwitch", MaxSwitchCount.ToString());
                profile.WriteValue(DriverId, "HostMap", GetHostMapText());
                profile.WriteValue(DriverId, "ChannelMap", GetChannelMapText());
                profile.WriteValue(DriverId, "SwitchName", SwitchName ?? string.Empty);
                profile.WriteValue(DriverId, "SwitchNames", GetSwitchNamesText());
                profile.WriteValue(DriverId, "TimeoutMilliseconds", TimeoutMilliseconds.ToString());
                profile.WriteValue(DriverId, "TraceEnabled", TraceEnabled.ToString());
            }
        }

        public void Normalize()
        {
            // Clamps the count to 1..32 first, because every later step sizes arrays from it.
            MaxSwitchCount = (short)Math.Max(1, Math.Min((int)MaxSupportedSwitches, (int)MaxSwitchCount));
            Host = string.IsNullOrWhiteSpace(Host) ? string.Empty : Host.Trim();

            if (HostMap == null || HostMap.Length == 0)
                HostMap = BuildHostMap(Host, MaxSwitchCount);
            else if (HostMap.Length != MaxSwitchCount)
                HostMap = ResizeHostMap(HostMap, Host, MaxSwitchCount);

            // Blank map entries take the main Host, which is empty when none is set.
            for (int i = 0; i < HostMap.Length; i++)
                HostMap[i] = string.IsNullOrWhiteSpace(HostMap[i]) ? Host : HostMap[i].Trim();

            // When no main host is set, the first per-switch host is used instead.
            if (string.IsNullOrWhiteSpace(Host) && HostMap.Length > 0)
                Host = HostMap[0];

            if (ChannelMap == null || ChannelMap.Length == 0)
                ChannelMap = BuildSequentialChannelMap(Channel, MaxSwitchCount);
            else if (ChannelMap.Length != MaxSwitchCount)
                ChannelMap = ResizeChannelMap(ChannelMap, MaxSwitchCount);

            // Channel always follows the first map entry, so editing Channel alone does nothing
            // once ChannelMap is set.
            Channel = ChannelMap[0];

            if (string.IsNullOrWhiteSpace(SwitchName))
                SwitchName = DefaultSwitchName;

            if (SwitchNames == null || SwitchNames.Length == 0)
                SwitchNames = BuildSwitchNames(SwitchName, MaxSwitchCount);
            else if (SwitchNames.Length != MaxSwitchCount)
                SwitchNames = ResizeSwitchNames(SwitchNames, SwitchName, MaxSwitchCount);

            for (int i = 0; i < SwitchNames.Length; i++)
            {
                // Blank names get the numbered default; for example, with base name "Dome", index
                // 2 becomes "Dome 3".
                if (string.IsNullOrWhiteSpace(SwitchNames[i]))
                    SwitchNames[i] = BuildDefaultSwitchName(SwitchName, i);
                else
                    SwitchNames[i] = SwitchNames[i].Trim();
            }

            SwitchName = SwitchNames[0];
        }

        public string GetHostForSwitch(short id)
        {
            // Normalizing first keeps the array length equal to the count; the id is not
            // range-checked here, so callers validate it.
            Normalize();
            return HostMap[id];
        }

        public short GetChannelForSwitch(short id)
        {
            Normalize();
            return ChannelMap[id];
        }

        public DriverSettings CreateForSwitch(short id)
        {
            // Builds a one-switch settings copy for a client; port, HTTPS flag, device key and
            // timeout are shared by all switches.
            Normalize();
            return new DriverSettings
            {
                Host = HostMap[id],
                Port = Port,
                UseHttps = UseHttps,
                DeviceKey = DeviceKey,
                Channel = ChannelMap[id],
                MaxSwitchCount = 1,
                HostMap = new string[] { HostMap[id] },
                ChannelMap = new short[] { ChannelMap[id] },
                SwitchName = SwitchNames[id],
                SwitchNames = new string[] { SwitchNames[id] },
                TimeoutMilliseconds = TimeoutMilliseconds,
                TraceEnabled = TraceEnabled
            };
        }

        public string GetHostMapText()
        {
            Normalize();
            // Comma-joined, which ReadHostValues can split again on load.
            return string.Join(",", HostMap);
        }

        public void SetHostMapFromText(string value)
        {
            // Parsed to the current count: extra entries are dropped and missing ones repeat the
            // last host. Unlike Load, this never raises MaxSwitchCount.
            HostMap = ParseHostMap(value, Host, MaxSwitchCount);
            Normalize();
        }

        public string GetSwitchName(short id)
        {
            Normalize();
            return SwitchNames[id];
        }

        public void SetSwitchName(short id, string name)
        {
            Normalize();
            // A blank name becomes the numbered default built from DefaultSwitchName, not from the
            // current SwitchName.
            SwitchNames[id] = string.IsNullOrWhiteSpace(name) ? BuildDefaultSwitchName(DefaultSwitchName, id) : name.Trim();
            SwitchName = SwitchNames[0];
        }

        public string GetChannelMapText()
        {
            Normalize();
            // Produces text such as "0,1,2" that ReadShortValues parses back into the same
            // channels.
            return string.Join(",", Array.ConvertAll(ChannelMap, value => value.ToString()));
        }

        public void SetChannelMapFromText(string value)
        {
            ChannelMap = ParseChannelMap(value, Channel, MaxSwitchCount);
            Normalize();
        }

        public string GetSwitchNamesText()
        {
            Normalize();
            // Joined with "|", which ParseSwitchNames accepts as a separator, so names must not
            // contain it.
            return string.Join("|", SwitchNames);
        }

        public void SetSwitchNamesFromText(string value)
        {
            SwitchNames = ParseSwitchNames(value, SwitchName, MaxSwitchCount);
            Normalize();
        }

        private static int ReadInt(Profile profile, string key, int defaultValue, int min, int max)
        {
            // The stored text falls back to the default's string form, which then parses back to
            // the default.
            string text = profile.GetValue(DriverId, key, string.Empty, defaultValue.ToString());
            int value;
            if (!int.TryParse(text, out value))
                return defaultValue;

            // Out-of-range values are clamped rather than rejected; for example, a stored Port of
            // "70000" reads as 65535.
            return Math.Max(min, Math.Min(max, value));
        }

        private static bool ReadBool(Profile profile, string key, bool defaultValue)
        {
            string text = profile.GetValue(DriverId, key, string.Empty, defaultValue.ToString());
            bool value;
            // bool.TryParse accepts "True" or "false" in any case; any other text yields the
            // default.
            if (!bool.TryParse(text, out value))
                return defaultValue;

            return value;
        }

        private static int CountHostValues(string value)
        {
            return ReadHostValues(value).Count;
        }

        /// <summary>
        /// Pads with the last parsed host; for example, "a,b" with a count of 4 gives a,b,b,b. Text
        /// with no hosts gives every switch firstHost.
        /// </summary>
        private static string[] ParseHostMap(string value, string firstHost, short count)
        {
            List<string> parsed = ReadHostValues(value);
            if (parsed.Count == 0)
                return BuildHostMap(firstHost, count);

            string[] result = new string[count];
            for (int i = 0; i < result.Length; i++)
                result[i] = i < parsed.Count ? parsed[i] : parsed[parsed.Count - 1];

            return result;
        }

        /// <summary>
        /// Splits on commas, semicolons, bars and whitespace; a token ending in "*N" repeats its
        /// host N times, so "plugA*3,plugB" gives plugA three times, then plugB.
        /// </summary>
        private static List<string> ReadHostValues(string value)
        {
            List<string> parsed = new List<string>();
            if (string.IsNullOrWhiteSpace(value))
                return parsed;

            string[] tokens = value.Split(new char[] { ',', ';', '|', ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string token in tokens)
            {
                string text = token.Trim();
                int repeatCount = 1;

                int starIndex = text.LastIndexOf('*');
                int repeat;
                // The star must have text on both sides and a numeric suffix; otherwise the token
                // is kept whole, and a count below 1 is raised to 1.
                if (starIndex > 0 && starIndex < text.Length - 1 && int.TryParse(text.Substring(starIndex + 1), out repeat))
                {
                    repeatCount = Math.Max(1, repeat);
                    text = text.Substring(0, starIndex).Trim();
                }

                if (!string.IsNullOrWhiteSpace(text))
                {
                    // Stops at 32 entries even in the middle of a repeat.
                    for (int i = 0; i < repeatCount && parsed.Count < MaxSupportedSwitches; i++)
                        parsed.Add(text);

                    if (parsed.Count >= MaxSupportedSwitches)
                        break;
                }
            }

            return parsed;
        }

        private static string[] BuildHostMap(string firstHost, short count)
        {
            string[] result = new string[count];
            for (int i = 0; i < result.Length; i++)
                result[i] = string.IsNullOrWhiteSpace(firstHost) ? string.Empty : firstHost.Trim();

            return result;
        }

        /// <summary>
        /// Truncates or pads with the last existing value, and uses the trimmed firstHost only when
        /// the array is empty.
        /// </summary>
        private static string[] ResizeHostMap(string[] values, string firstHost, short count)
        {
            string[] result = new string[count];
            string fallback = string.IsNullOrWhiteSpace(firstHost) ? string.Empty : firstHost.Trim();
            for (int i = 0; i < result.Length; i++)
                result[i] = i < values.Length ? values[i] : values.Length > 0 ? values[values.Length - 1] : fallback;

            return result;
        }

        private static int CountChannelValues(string value)
        {
            return ReadShortValues(value).Count;
        }

        /// <summary>
        /// Missing channels continue upward from the previous one, so "2" with a count of 3 gives
        /// 2,3,4, saturating at short.MaxValue. result[i - 1] always exists here because at least
        /// one value was parsed.
        /// </summary>
        private static short[] ParseChannelMap(string value, short firstChannel, short count)
        {
            List<short> parsed = ReadShortValues(value);
            if (parsed.Count == 0)
                return BuildSequentialChannelMap(firstChannel, count);

            short[] result = new short[count];
            for (int i = 0; i < result.Length; i++)
            {
                if (i < parsed.Count)
                {
                    result[i] = parsed[i];
                }
                else
                {
                    short previous = result[i - 1];
                    result[i] = previous == short.MaxValue ? previous : (short)(previous + 1);
                }
            }

            return result;
        }

        /// <summary>
        /// Non-numeric tokens are skipped silently, and numbers are clamped to 0..32767, so "-1"
        /// reads as channel 0.
        /// </summary>
        private static List<short> ReadShortValues(string value)
        {
            List<short> parsed = new List<short>();
            if (string.IsNullOrWhiteSpace(value))
                return parsed;

            string[] tokens = value.Split(new char[] { ',', ';', '|', ' ', '\t', '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
            foreach (string token in tokens)
            {
                int number;
                if (int.TryParse(token.Trim(), out number))
                {
                    parsed.Add((short)Math.Max(0, Math.Min(short.MaxValue, number)));
                    if (parsed.Count >= MaxSupportedSwitches)
                        break;
                }
            }

            return parsed;
        }

        /// <summary>
        /// Example: firstChannel 0 with a count of 3 gives 0,1,2.
        /// </summary>
        private static short[] BuildSequentialChannelMap(short firstChannel, short count)
        {
            short[] result = new short[count];
            for (int i = 0; i < result.Length; i++)
            {
                int next = firstChannel + i;
                result[i] = (short)Math.Max(0, Math.Min(short.MaxValue, next));
            }

            return result;
        }

        /// <summary>
        /// Normalize calls this only with a non-empty array, so result[0] comes from values and
        /// result[i - 1] is always set.
        /// </summary>
        private static short[] ResizeChannelMap(short[] values, short count)
        {
            short[] result = new short[count];
            for (int i = 0; i < result.Length; i++)
            {
                if (i < values.Length)
                    result[i] = values[i];
                else
                {
                    short previous = result[i - 1];
                    result[i] = previous == short.MaxValue ? previous : (short)(previous + 1);
                }
            }

            return result;
        }

        /// <summary>
        /// Splits only on bars, semicolons and newlines, not commas or spaces, so names may contain
        /// spaces; missing names get numbered defaults.
        /// </summary>
        private static string[] ParseSwitchNames(string value, string firstName, short count)
        {
            string[] parsed = string.IsNullOrWhiteSpace(value)
                ? new string[] { }
                : value.Split(new char[] { '|', '\r', '\n', ';' }, StringSplitOptions.RemoveEmptyEntries);

            if (parsed.Length == 0)
                return BuildSwitchNames(firstName, count);

            string[] result = new string[count];
            for (int i = 0; i < result.Length; i++)
                result[i] = i < parsed.Length ? parsed[i].Trim() : BuildDefaultSwitchName(firstName, i);

            return result;
        }

        private static string[] BuildSwitchNames(string firstName, short count)
        {
            string[] result = new string[count];
            for (int i = 0; i < result.Length; i++)
                result[i] = BuildDefaultSwitchName(firstName, i);

            return result;
        }

        private static string[] ResizeSwitchNames(string[] values, string firstName, short count)
        {
            string[] result = new string[count];
            for (int i = 0; i < result.Length; i++)
                result[i] = i < values.Length ? values[i] : BuildDefaultSwitchName(firstName, i);

            return result;
        }

        private static string BuildDefaultSwitchName(string firstName, int id)
        {
            string baseName = string.IsNullOrWhiteSpace(firstName) ? DefaultSwitchName : firstName.Trim();
            // Index 0 keeps the base name, and later indexes are numbered from 2, as in "Meross
            // Outlet 2".
            return id == 0 ? baseName : baseName + " " + (id + 1);
        }
    }
    /// <summary>
    /// Immutable outside this class: values are set only through the Success and Failure factories.
    /// </summary>
    internal sealed class MerossKeyDiscoveryResult
    {
        public bool Found { get; private set; }
        public string DeviceKey { get; private set; }
        public string Message { get; private set; }

        /// <summary>
        /// A null key becomes an empty string, so DeviceKey is never null on success.
        /// </summary>
        public static MerossKeyDiscoveryResult Success(string deviceKey, string message)
        {
            return new MerossKeyDiscoveryResult
            {
                Found = true,
                DeviceKey = deviceKey ?? string.Empty,
                Message = message
            };
        }

        /// <summary>
        /// Found is false and DeviceKey empty, so callers can test either one.
        /// </summary>
        public static MerossKeyDiscoveryResult Failure(string message)
        {
            return new MerossKeyDiscoveryResult
            {
                Found = false,
                DeviceKey = string.Empty,
                Message = message
            };
        }
    }
}
