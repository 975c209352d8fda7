using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO.Ports;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;

using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System.Threading;
using System.Timers;

namespace ASCOM.SydeLio
{
    public static class ExtenstionMethods
    {
        public static string ToString_enUS (this float value)
        {
            // Forces a '.' decimal separator for values sent to the device, whatever the machine's
            // locale.
            return value.ToString(new CultureInfo("en-US"));
        }
        public static string ToString_enUS (this double value)
        {
            return value.ToString(new CultureInfo("en-US"));
        }
    }

    /// <summary>
    /// ASCOM Dome driver for SydeLio.
    /// </summary>
    [Guid("6ecd5f86-5654-4d0d-b816-0336ca6ff7c5")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Dome : IDomeV2
    {
        #region Constructor / Public Members

        /// <summary>
        /// Initialises a new instance of the <see cref="SydeLio"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Dome ()
        {
            _Lock = new object();
            _SerialLock = new object ();

            //Get settings from the profile
            ReadProfile();


            tl = new TraceLogger("", "SydeLio");
            tl.Enabled = traceState;
            tl.LogMessage("Dome", "Starting initialisation");

            connectedState = false; // Initialise connected to false
            utilities = new Util(); //Initialise util object
            astroUtilities = new AstroUtils(); // Initialise astro-utilities object
            tl.LogMessage("Dome", "Completed initialisation");

            _Timer = new System.Timers.Timer();
            _Timer.Interval = 1000; // 1 Second
            _Timer.Elapsed += _Timer_Elapsed;
            _Timer.Start ();
        }

        //
        // PUBLIC COM INTERFACE IDomeV2 IMPLEMENTATION
        //

        #region Common properties and methods.

        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog ()
        {
            // consider only showing the setup dialog if not connected
            // or call a different dialog if connected
            if (IsConnected)
                System.Windows.Forms.MessageBox.Show ("Already connected, just press OK");

            using (SetupDialogForm F = new SetupDialogForm ())
            {
                var result = F.ShowDialog ();
                if (result == DialogResult.OK)
                {
                    WriteProfile (); // Persist device configuration values to the ASCOM Profile store
                }
            }
        }

        /// <summary>
        /// Fires every second on a thread-pool thread, independently of callers, and only talks to
        /// the device while the port is open.
        /// </summary>
        void _Timer_Elapsed (object sender, ElapsedEventArgs e)
        {
            // Ensure we have a connection
            if (_Port != null && _Port.IsOpen)
            {
                // Ensure we have an arduino version number
                if (!_Version.HasValue)
                    UpdateVersion ();

                // Update our local dome state
                Volatile ();
            }
        }

        /// <summary>Returns the list of custom action names supported by this driver.</summary>
        /// <value>An ArrayList of strings (SafeArray collection) containing the names of supported actions.</value>
        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList ();
            }
        }

        /// <summary>Invokes the specified device-specific custom action.</summary>
        /// <param name="actionName">A well known name agreed by interested parties that represents the action to be carried out.</param>
        /// <param name="actionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
        /// <returns>A string response. The meaning of returned strings is set by the driver author.
        /// <para>Suppose filter wheels start to appear with automatic wheel changers; new actions could be <c>QueryWheels</c> and <c>SelectWheel</c>. The former returning a formatted list
        /// of wheel names and the second taking a wheel name and making the change, returning appropriate values to indicate success or failure.</para>
        /// </returns>
        public string Action (string actionName, string actionParameters)
        {
            throw new ASCOM.ActionNotImplementedException ("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and does not wait for a response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        public void CommandBlind (string command, bool raw = false)
        {
            CheckConnected ("CommandBlind");
            CommandString (command, raw);
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a boolean response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        public bool CommandBool (string command, bool raw = false)
        {
            CheckConnected ("CommandBool");
            return Command<bool> (command, raw);
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a string response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        public T Command<T> (string command, bool raw = false) where T : IConvertible
        {
            string rx = "";
            try
            {
                Type type = typeof (T);
                if (type.Equals (typeof (bool)))
                {
                    rx = CommandString (command, raw);
                    // A bool reply must be an unsigned 16-bit number; "0" gives false, any other
                    // number gives true, and non-numeric text throws a FormatException, which is
                    // logged with the raw reply.
                    return (T)(Object)(Convert.ToUInt16 (rx, new CultureInfo ("en-US")) != 0); 
                }
                else if (type.Equals (typeof (string)))
                {
                    rx = CommandString (command, raw);
                    return (T)(Object)rx;
                }
                else
                {
                    rx = CommandString (command, raw);
                    return (T)Convert.ChangeType (rx, typeof (T), new CultureInfo ("en-US"));
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("Command<> Exception", string.Format("Rx: {0} | Message: {1}", rx, ex.ToString ()));
                // Rethrowing with "throw ex" resets the stack trace to this frame; the full
                // original trace is only in the log line above.
                throw ex;
            }
        }

        /// <summary>
        /// Transmits an arbitrary string to the device and waits for a string response.
        /// Optionally, protocol framing characters may be added to the string before transmission.
        /// </summary>
        /// <param name="command">The literal command string to be transmitted.</param>
        /// <param name="raw">
        /// if set to <c>true</c> the string is transmitted 'as-is'.
        /// If set to <c>false</c> then protocol framing characters may be added prior to transmission.
        /// </param>
        public string CommandString (string command, bool raw = false)
        {
            CheckConnected("CommandString");

            string response;
            try
            {
                // Ensure we have a single access to the lock before accessing the serial port
                lock (_SerialLock)
                {
                    int tryCount = 0;
                    while (true)
                    {
                        try
                        {
                            tl.LogMessage ("CommandString TX", command); 
                            _Port.WriteLine (command);
                            response = _Port.ReadLine ();
                            tl.LogMessage ("CommandString RX", response); 
                            // Discarding after each exchange drops any extra lines the device
                            // sent, so the next command's ReadLine gets its own reply rather than
                            // a stale one.
                            _Port.DiscardInBuffer ();
                            _Port.DiscardOutBuffer ();
                            break;
                        }
                        catch (TimeoutException ex)
                        {
                            // If we've retried 3 tiems then throw the execption
                            if (tryCount > 3)
                                throw ex;

                            // Otherwise clear the buffers and try again
                            _Port.DiscardInBuffer ();
                            _Port.DiscardOutBuffer ();
                            System.Threading.Thread.Sleep (100);
                        }
                        tryCount++;
                    }
                   
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("CommandString Exception", ex.ToString ());
                throw ex;
            }
            return response;
        }

        /// <summary>
        /// Dispose the late-bound interface, if needed. Will release it via COM
        /// if it is a COM object, else if native .NET will just dereference it
        /// for GC.
        /// </summary>
        public void Dispose()
        {
            // The port is disposed before the logger is, so no later log call can reach a disposed
            // port; the timer is not stopped here and can still fire until the object is
            // collected.
            if (_Port != null)
                _Port.Dispose ();
            // Clean up the tracelogger and util objects
            tl.Enabled = false;
            tl.Dispose();
            tl = null;
            utilities.Dispose();
            utilities = null;
            astroUtilities.Dispose();
            astroUtilities = null;
        }

        public bool Connected
        {
            get
            {
                tl.LogMessage("Connected Get", IsConnected.ToString());
                return IsConnected;
            }
            set
            {
                tl.LogMessage("Connected Set", value.ToString());
                if (value == IsConnected)
                    return;

                if (value)
                {
                    // connectedState is set once the port is open, so if Open throws, IsConnected
                    // stays false and the next Connected=true tries again.
                    tl.LogMessage ("Connected Set", "Connecting to port " + comPort);
                    if (_Port == null)
                    {
                        _Port = new SerialPort (comPort);
                        _Port.BaudRate = 115200;
                        _Port.Parity = Parity.None;
                        _Port.StopBits = StopBits.One;
                        _Port.NewLine = "\r";
                        _Port.ReadTimeout = 1000;
                        _Port.WriteTimeout = 1000;
                    }
                    if (!_Port.IsOpen)
                        _Port.Open ();
                    connectedState = true;

                    // Sync with arduino
                    tl.LogMessage ("Connected Syncing", "Starting Sync" + comPort);
                    // Each probe sends "> 0" to "> 4" and waits up to ReadTimeout (1000 ms) for
                    // the echo; a TimeoutException here is not caught and leaves the set accessor.
                    lock (_SerialLock)
                    {
                        for (int i = 0; i < 5; i++)
                        {
                            _Port.WriteLine ("> " + i);
                            string s = _Port.ReadLine ();
                            tl.LogMessage ("Connected Syncing", string.Format ("Syncing {0}, RX:{1} ,Port: {2}", i, s, comPort));

                            // ReadLine strips the "\r" NewLine, so the echo is i alone; if none of the
                            // five tries match, the loop still ends and the connection stays marked as
                            // connected.
                            if (s.Equals (i.ToString ()))
                            {
                                tl.LogMessage ("Connected Syncing", "Sync Successful" + comPort);
                                break;
                            }

                            // Ensure the buffers are clear before we repeat the loop
                            _Port.DiscardInBuffer ();
                            _Port.DiscardOutBuffer ();
                        }
                    }

                    // Fills the cached state at once rather than up to a second later when the
                    // timer next fires; with _Version still null, the V command chosen inside is
                    // the short form.
                    Volatile();
                }
                else
                {
                    connectedState = false;
                    tl.LogMessage ("Connected Set", "Disconnecting from port " + comPort);
                    if (_Port != null && _Port.IsOpen)
                    {
                        _Port.Close ();
                    }
                }
            }
        }

        public string Description
        {
            get
            {
                tl.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        public string DriverInfo
        {
            get
            {
                var version = System.Reflection.Assembly.GetExecutingAssembly ().GetName ().Version;
                string driverInfo = string.Format ("SydeLio Drive Version: {0}.{1}", version.Major, version.Minor);
                tl.LogMessage ("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                var version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);

                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                tl.LogMessage ("InterfaceVersion Get", "2");
                // Reports IDomeV2, interface version 2.
                return Convert.ToInt16 ("2");
            }
        }

        public string Name
        {
            get
            {
                string name = "SydeLio";
                tl.LogMessage("Name Get", name);
                return name;
            }
        }

        private void UpdateVersion ()
        {
            try
            {
                // The version read takes _Lock so it cannot interleave with a Volatile poll or a
                // user command.
                lock (_Lock)
                {
                    string rx = CommandString ("VER", false);

                    double version;
                    if (double.TryParse (rx, NumberStyles.Float | NumberStyles.AllowThousands, new CultureInfo ("en-US"), out version))
                        _Version = version;
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("UpdateVersion Exception", ex.ToString ());
                throw ex;
            }
        }
        // 0 1 2 3 4 5 6    7   8   9  10  11  12
        // 0 0 0 0 0 0 90.1 1.0 0.1 0  Unkown Closed
        private void Volatile()
        {
            if (!connectedState)
                return;

            lock (_Lock)
            {
                try
                {
                    // Different id an array of strings but versions < 1.49 do not send "V 1"
                    var op = (_Version < 1.49) ? "V" : "V 1";
                    var rx = CommandString (op, false);
                    // Split() with no arguments splits on any whitespace, so a trailing "\r" or
                    // doubled spaces would yield extra or empty fields and shift the count checks
                    // below.
                    var v = rx.Split ();
                    // The response should contain at least 3 parameters
                    if (v.Length >= 3)
                    {
                        // Angle
                        _Angle = Convert.ToDouble (v[0], new CultureInfo ("en-US"));
                        // State
                        _State = Convert.ToByte (v[1], new CultureInfo ("en-US"));

                        // If we have detailed status
                        if (v.Length >= 9)
	                    {
                            // Sidereal Time
                            _Sidereal = Convert.ToDouble (v[2], new CultureInfo ("en-US"));
                            // Target Angle
                            _TargetAngle = Convert.ToDouble (v[3], new CultureInfo ("en-US"));
                            // Direction
                            _Direction = (Direction)Convert.ToByte (v[4], new CultureInfo ("en-US"));
                            // ShutterState
                            _ShutterState = Convert.ToByte (v[5], new CultureInfo ("en-US"));
                            // Percentage [-1, 0..100]
                            if (v[6] != "-1")
                                _ShutterPercent = (byte)(Convert.ToDouble (v[6], new CultureInfo ("en-US")) / 10);
                            //Voltage
                            _ShutterVoltage = Convert.ToDouble (v[7], new CultureInfo ("en-US")) / 1000;
                            //Current
                            _ShutterCurrent = Convert.ToDouble (v[8], new CultureInfo ("en-US")) / 1000;

                            // If we have 12 or more (already checked we have at least 9) then we also have
                            if (v.Count() >= 12)
                            {
                                // Encoder
                                _Encoder = Convert.ToInt32 (v[9], new CultureInfo ("en-US"));
                                //Temperature
                                _ShutterTemperature = Convert.ToInt32 (v[10], new CultureInfo ("en-US")) / 1000.0;
                                //Charge Accumulator
                                _ShutterAccCharge = Convert.ToInt32 (v[11], new CultureInfo ("en-US"));

                                // If we have Relay state
                                if (v.Count() >= 13)
                                    _RelayState = (RelayState)Convert.ToInt32 (v[12], new CultureInfo ("en-US"));

                                if (v.Count() >= 14)
                                    _DomeError = (DomeError)Convert.ToUInt32 (v[13], new CultureInfo ("en-US"));
                            }

                        }
                        else
                        {
                            // Old firmware returns 3 parameters only so handle there
                            _ShutterState = Convert.ToByte (v[2], new CultureInfo ("en-US"));
                        }
                    }
                    // These run inside the same try, so a failed parse above skips them and the
                    // home and park flags keep their old values until a later poll succeeds.
                    UpdateAtHome ();
                    UpdateAtPark ();
                    tl.LogMessage ("Volatile", rx);
                }
                catch (Exception ex)
                {
                    // Exceptions are logged and swallowed so that one bad reply does not escape
                    // the timer callback; the cached values simply keep their last readings.
                    tl.LogMessage ("Volatile Exception", ex.ToString ());
                }
            }
        }

        private void UpdateAtHome ()
        {
            try
            {
                lock (_Lock)
                {
                    _AtHome = CommandBool ("HOME ?", false);
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("UpdateAtHome Exception", ex.ToString ());
                throw ex;
            }
        }

        private void UpdateAtPark ()
        {
            try
            {
                lock (_Lock)
                {
                    _AtPark = CommandBool ("PARK ?", false);
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("UpdateAtPark Exception", ex.ToString ());
                throw ex;
            }
        }

        #endregion

        #region IDome Implementation

        public void AbortSlew()
        {
            try
            {
                lock (_Lock)
                {
                    CommandBlind ("STOP", false);
                    tl.LogMessage ("AbortSlew", "Completed");
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("AbortSlew Exception", ex.ToString ());
                throw ex;
            }
        }

        public double Altitude
        {
            get
            {
                tl.LogMessage("Altitude Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("Altitude", false);
            }
        }

        public bool AtHome
        {
            get
            {
                try
                {
                    tl.LogMessage ("AtHome Get", string.Format("AtHome = {0}", _AtHome));
                    return _AtHome;
                }
                catch (Exception ex)
                {
                    tl.LogMessage ("AtHome Exception", ex.ToString ());
                    throw ex;
                }
            }
        }

        public bool AtPark
        {
            get
            {
                try
                {
                    tl.LogMessage ("AtPark Get", string.Format ("AtPark = {0}", _AtPark));
                    return _AtPark;
                }
                catch (Exception ex)
                {
                    tl.LogMessage ("AtPark Exception", ex.ToString ());
                    throw ex;
                }
            }
        }

        public double Azimuth
        {
            get
            {
                try
                {
                    tl.LogMessage("Azimuth Get", string.Format ("Azimuth = {0}", _Angle));
                    return _Angle;
                }
                catch (Exception ex)
                {
                    tl.LogMessage("Azimuth Get Exception", ex.ToString ());
                    throw ex;
                }
            }
        }

        public bool CanFindHome
        {
            get
            {
                tl.LogMessage("CanFindHome Get", true.ToString());
                return true;
            }
        }

        public bool CanPark
        {
            get
            {
                tl.LogMessage("CanPark Get", true.ToString());
                return true;
            }
        }

        public bool CanSetAltitude
        {
            get
            {
                tl.LogMessage("CanSetAltitude Get", false.ToString());
                return false;
            }
        }

        public bool CanSetAzimuth
        {
            get
            {
                tl.LogMessage("CanSetAzimuth Get", true.ToString());
                return true;
            }
        }

        public bool CanSetPark
        {
            get
            {
                tl.LogMessage("CanSetPark Get", true.ToString());
                return true;
            }
        }

        public bool CanSetShutter
        {
            get
            {
                try
                {
                    // A shutter reported as not fitted, or a low-battery bit in the last error
                    // word, disables the shutter commands; _DomeError is only set by firmware that
                    // sends a fourteenth field.
                    if (_ShutterState == (byte)ValdatraShutterState.NotFitted)
                    {
                        tl.LogMessage ("CanSetShutter Get", "false (Shutter not found)");
                        return false;
                    }
                    if (_DomeError.HasValue && (_DomeError & DomeError.ShutterLowBattery) == DomeError.ShutterLowBattery)
                    {
                        tl.LogMessage ("CanSetShutter Get", "false (Shutter battery low)");
                        return false;
                    }

                    tl.LogMessage ("CanSetShutter Get", true.ToString ());
                    return true;
                }
                catch (Exception ex)
                {
                    tl.LogMessage ("CanSetShutter Exception", ex.ToString ());
                    throw ex;
                }
            }
        }

        public bool CanSlave
        {
            get
            {
                tl.LogMessage("CanSlave Get", false.ToString());
                return false;
            }
        }

        public bool CanSyncAzimuth
        {
            get
            {
                tl.LogMessage("CanSyncAzimuth Get", true.ToString());
                return true;
            }
        }

        public void CloseShutter()
        {
            try
            {
                lock (_Lock)
                {
                    // The check runs under _Lock, so a poll cannot change _ShutterState between
                    // the check and the command.
                    if (!CanSetShutter)
                        throw new ASCOM.InvalidOperationException ("Cannot close shutter because no shutter can be found");

                    //Set the shutter status - this will so a UI update if on the main page
                    _ShutterState = (byte)ValdatraShutterState.Closing;
                    CommandBlind ("CLOSE");
                    tl.LogMessage ("CloseShutter", "Request sent");
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("CloseShutter Exception", ex.ToString ());
                throw ex;
            }
        }

        public void FindHome()
        {
            try
            {
                lock (_Lock)
                {
                    CommandBlind ("GO H");
                    tl.LogMessage ("FindHome", "Request sent");

                    //Set the status to force a UI update before the next volatile block 
                    //(assumes that its a valid action at the time it is called)
                    _State = 9;
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("FindHome Exception", ex.ToString ());
                throw ex;
            }
        }

        public void OpenShutter()
        {
            try
            {
                lock (_Lock)
                {
                    if (!CanSetShutter)
                        throw new ASCOM.InvalidOperationException ("Cannot open shutter because no shutter can be found");

                    //Set the shutter status - this will so a UI update if on the main page
                    _ShutterState = (byte)ValdatraShutterState.Opening;
                    CommandBlind ("OPEN");
                    tl.LogMessage ("OpenShutter", "Request sent");
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("OpenShutter Exception", ex.ToString ());
                throw ex;
            }
        }

        /// <summary>
        /// Park the dome, returns when the dome is at park
        /// </summary>
        /// <remarks>This method may take some time to return as the moment the Dome 
        /// driver reports that it is AtPark the park function callwhich really its been requested from the 
        /// of the dome is complete not just when the Dome begins moving.
        ///  
        public void Park()
        {
            try
            {
                lock (_Lock)
                {
                    CommandBlind ("GO P");
                    tl.LogMessage ("Park", "Request sent");
                    // Set the satte to force a UI update before the next volatoile block (assumes 
                    // that this is a valid action at the time it is called)
                    _State = 1;
                }

                // Resolves a bug where park is requested via the ascom panel 
                // the code returns immediately assuming the dom is at park which 
                // prevents shutter close as the dome has not begun moving then 
                // the arduino breaks :(
                for (int i = 0; i < 1000; i++)
                {
                    // _AtPark still holds the value from before the request until the next poll,
                    // so if the dome was already at park this returns at once.
                    if (_AtPark)
                        return;

                    System.Threading.Thread.Sleep (250);
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("Park Exception", ex.ToString ());
                throw ex;
            }
        }

        public void SetPark()
        {
            try
            {
                lock (_Lock)
                {
                    // Uses the cached Azimuth from the last poll or sync, formatted with a '.'
                    // decimal point so the device parses it the same on any locale.
                    CommandBlind ( string.Format("PARK {0}", Azimuth.ToString_enUS()));
                    tl.LogMessage ("SetPark", "Completed");
                }
            }
            catch (Exception ex)
            {
                tl.LogMessage ("SetPark Exception", ex.ToString ());
                throw ex;
            }
        }

        public ASCOM.DeviceInterface.ShutterState ShutterStatus
        {
            get
            {
                try
                {
                    tl.LogMessage("ShutterStatus", _ShutterState.ToString());
                    // Device codes 0 to 4 match ShutterState in order; codes above shutterError,
                    // such as Unkown and NotFitted, are reported as shutterError.
                    return (ASCOM.DeviceInterface.ShutterState)((_ShutterState > (byte)ASCOM.DeviceInterface.ShutterState.shutterError) ? (byte)ASCOM.DeviceInterface.ShutterState.shutterError : _ShutterState);
                }
                catch (Exception ex)
                {
                    tl.LogMessage("ShutterStatus Exception", ex.ToString());
                    throw ex;
                }
            }
        }

        /// <summary>
        /// Control whether the dome is being slaved to the telescope.True if telescope is being slaved to the dome, 
        /// including both mechanical slaving (eg. Gemini) and fork mounts which "self-slave". False if the doem is not being synchronised to the telescope.
        /// <para>However, the set property is never used in this scenario and setting it should raise a <see cref="ASCOM.PropertyNotImplementedException"/></para>
        /// </summary>
        public bool Slaved
        {
            get
            {
                tl.LogMessage("Slaved Get", false.ToString());
                return false;
            }
            set
            {
                tl.LogMessage("Slaved Set", "not implemented");
                throw new ASCOM.PropertyNotImplementedException("Slaved", true);
            }
        }

        public void SlewToAltitude(double Altitude)
        {
            tl.LogMessage("SlewToAltitude", "Not implemented");
            throw new ASCOM.MethodNotImplementedException("SlewToAltitude");
        }

        public void SlewToAzimuth(double Azimuth)
        {
            try
            {
                // The range includes both ends, so 360 is accepted and sent as is rather than
                // wrapped to 0.
                if (Azimuth < 0 || Azimuth > 360)
                    throw new InvalidValueException ("Azimuth must be between 0 and 360");

                lock (_Lock)
                {
                    tl.LogMessage ("SlewToAzimuth", "Start " + Azimuth);
                    // The invariant en-US form keeps "GO 123.5" from becoming "GO 123,5" on
                    // machines with a comma decimal separator.
                    CommandBlind (string.Format ("GO {0}", Azimuth.ToString_enUS()));
                }
                tl.LogMessage ("SlewToAzimuth", "Request sent");
            }
            catch (Exception ex)
            {
                tl.LogMessage ("SlewToAzimuth Exception", ex.ToString ());
                throw ex;
            }
        }

        public bool Slewing
        {
            get
            {
                try
                {
                    tl.LogMessage ("Slewing Get", (_State == 0).ToString ());

                    // Force slewing to true if we have a shutter that is opening / closing 
                    // This catches the usecase where the dome switches to opening / closing state
                    // and we miss it in the arduino polling due to the target azimuth already having been
                    // reached
                    if (_ShutterState == (byte)ValdatraShutterState.Closing ||
                        _ShutterState == (byte)ValdatraShutterState.Opening)
                        return true;

                    return (_State != 0);
                }
                catch (Exception ex)
                {
                    tl.LogMessage ("Slewing Get Exception", ex.ToString ());
                    throw ex;
                }
            }
        }

        public void SyncToAzimuth(double Azimuth)
        {
            try
            {
                if (Azimuth < 0 || Azimuth > 360)
                    throw new InvalidValueException ("Azimuth must be between 0 and 360");

                lock (_Lock)
                {
                    CommandBlind (string.Format ("ANGLE {0}", Azimuth.ToString_enUS())); 
                    // The cache is updated at once so Azimuth reflects the sync before the next
                    // poll reads the device.
                    _Angle = Azimuth;
                }
                tl.LogMessage ("SyncToAzimuth", "Completed");
            }
            catch (Exception ex)
            {
                tl.LogMessage ("SyncToAzimuth Exception", ex.ToString ());
                throw ex;
            }
        }

        #endregion

        #endregion

        #region ASCOM Registration

        /// <summary>
        /// Register or unregister the driver with the ASCOM Platform.
        /// This is harmless if the driver is already registered/unregistered.
        /// </summary>
        [ComRegisterFunction]
        public static void RegisterASCOM (Type t)
        {
            RegUnregASCOM (true);
        }

        /// <summary>
        /// Register or unregister the driver with the ASCOM Platform.
        /// This is harmless if the driver is already registered/unregistered.
        /// </summary>
        [ComUnregisterFunction]
        public static void UnregisterASCOM (Type t)
        {
            RegUnregASCOM (false);
        }

        private static void RegUnregASCOM (bool bRegister)
        {
            using (var P = new ASCOM.Utilities.Profile ())
            {
                P.DeviceType = "Dome";
                if (bRegister)
                {
                    P.Register (driverID, driverDescription);
                }
                else
                {
                    P.Unregister (driverID);
                }
            }
        }

        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        #region ASCOM Registration


        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return connectedState;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected (string message)
        {
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException (message);
            }
        }

        #endregion

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile ()
        {
            using (Profile driverProfile = new Profile ())
            {
                driverProfile.DeviceType = "Dome";
         
                // The trace flag is stored as text, and Convert.ToBoolean throws if the stored
                // value is not "true" or "false".
                traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, string.Empty, traceStateDefault));
                comPort = driverProfile.GetValue (driverID, comPortProfileName, string.Empty, comPortDefault);
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile ()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Dome";

                driverProfile.WriteValue (driverID, traceStateProfileName, traceState.ToString ());
                driverProfile.WriteValue (driverID, comPortProfileName, comPort.ToString ());
            }
        }
        #endregion

        #region Private Variables and Data

        /// <summary>
        /// Data returned by the V command
        /// </summary>
        private enum ValdatraShutterState :int
        {
            Open = 0,
            Closed = 1,
            Opening = 2,
            Closing = 3,
            Error = 4,
            Unkown = 5,
            NotFitted = 6
        }

        /// <summary>
        /// Rotation direction, field 4 of the V 1 status
        /// </summary>
        private enum Direction : byte
        {
            None = 0,
            Clockwise = 1,
            CounterClockwise = 2
        }

        /// <summary>
        /// Rotation relay, field 12 of the V 1 status
        /// </summary>
        private enum RelayState : int
        {
            Off = 0,
            On = 1
        }

        /// <summary>
        /// Error bits, field 13 of the V 1 status
        /// </summary>
        [Flags]
        private enum DomeError : uint
        {
            None = 0,
            ShutterLowBattery = 1
        }

        // Constants used for Profile persistence
        internal static string driverID = "ASCOM.SydeLio.Dome";
        private static string driverDescription = "SydeLio";

        internal static string comPortProfileName = "COM Port";
        internal static string comPortDefault = "COM1";
        internal static string traceStateProfileName = "Trace Level";
        internal static string traceStateDefault = "false";

        /// <summary>
        /// Static, so every Dome instance in the process shares one port name and trace setting,
        /// and the setup dialog's changes are seen by all of them.
        /// </summary>
        internal static string comPort; // Variables to hold the currrent device configuration

        /// <summary>
        /// Private variable to hold the connected state
        /// </summary>
        private bool connectedState;

        /// <summary>
        /// Private variable to hold an ASCOM Utilities object
        /// </summary>
        private Util utilities;

        /// <summary>
        /// Private variable to hold an ASCOM AstroUtilities object to provide the Range method
        /// </summary>
        private AstroUtils astroUtilities;

        /// <summary>
        /// Variable to hold the trace logger object (creates a diagnostic log file with information that you specify)
        /// </summary>
        private TraceLogger tl; 

        internal static bool traceState;
        private SerialPort _Port;
        private object _Lock;

        private object _SerialLock;

        // the current az of the arduino
        double _Angle;
        byte _State;
        byte _ShutterState;
        bool _AtHome;
        bool _AtPark;
        System.Timers.Timer _Timer;
        /// <summary>
        /// Null until the first successful VER reply has been parsed.
        /// </summary>
        double? _Version; // Arduino version

        double _Sidereal;
        double _TargetAngle;
        Direction _Direction;
        byte _ShutterPercent;
        double _ShutterVoltage;
        double _ShutterCurrent;
        int _Encoder;
        double _ShutterTemperature;
        int _ShutterAccCharge;
        RelayState _RelayState;
        DomeError? _DomeError;

        #endregion
    }
}
