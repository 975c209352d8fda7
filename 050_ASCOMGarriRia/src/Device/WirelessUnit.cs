using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Timers;
using ASCOM.GarriRia.Connection;
using ASCOM.GarriRia.Telescope;
using System.Net.Sockets;
using Timer = System.Timers.Timer;
using System.Windows.Forms;
using System.Threading.Tasks;
using ASCOM.GarriRia.Update;

namespace ASCOM.GarriRia.Device
{
    /// <summary>
    /// The Wireless Unit module that controls Garnenor Mounts
    /// </summary>
    public class WirelessUnit
    {
        /// <summary>
        /// Required firmware version
        /// </summary>
        public const double REQUIRE_FIRMWARE_VERSION = 1.39;

        /// <summary>
        /// The latest firmware version
        /// </summary>
        public const double LATEST_FIRMWARE_VERSION = 2.6;

        /// <summary>
        /// The interval of telescope status polling in ms
        /// </summary>
        public const int POLLING_INTERVAL = 1000;

        /// <summary>
        /// The interval of re-send MV command in ms
        /// </summary>
        public const int MOVING_INTERVAL = 1500;

        /// <summary>
        /// The connection module of the WirelessUnit
        /// </summary>
        private IConnection _connection = null;

        /// <summary>
        /// The telescope status polling timer
        /// </summary>
        private Timer _pollingTimer = null;

        /// <summary>
        /// The telescope re-sending move command timer
        /// </summary>
        private Timer _movingTimer = null;

        /// <summary>
        /// recorded timer for pulsed guidning
        /// </summary>
        private Timer _pulseGuidingTimer = new Timer();

        // Telescope parameters

        /// <summary>
        /// WiFi module firmware version
        /// </summary>
        public double firmwareVersion = 0;

        /// <summary>
        /// Mount firmware version
        /// </summary>
        public float mountVersion = -1;

        /// <summary>
        /// Mount model (PMC and EQ-platform)
        /// </summary>
        public int mountModel = 0;

        /// <summary>
        /// Mount type (PMC only)
        /// </summary>
        public int mountType = 0;

        /// <summary>
        /// Mount motor power (PMC only)
        /// </summary>
        public int mountDrivePower = 0;

        /// <summary>
        /// the current goto slew speed
        /// </summary>
        public int gotoSpeed = 0;
        
        /// <summary>
        /// The maximum goto slew speed
        /// </summary>
        public int maxGotoSpeed = 0;

        /// <summary>
        /// RA autoguide speed rate
        /// </summary>
        public float guideSpeedRA = 0;

        /// <summary>
        /// DEC autoguide speed rate
        /// </summary>
        public float guideSpeedDEC = 0;

        /// <summary>
        /// RA clutch slip
        /// </summary>
        public int backlashCompensationRA = 0;

        /// <summary>
        /// DEC clutch slip
        /// </summary>
        public int backlashCompensationDEC = 0;

        /// <summary>
        /// The crossover meridian object stopping point (+/-)
        /// </summary>
        public int crossoverMeridianStoppoint = 0;

        /// <summary>
        /// The crossover meridian object flip point (+/-)
        /// </summary>
        public int crossoverMeridianGotoFlip = 0;

        /// <summary>
        /// The LED brightness level of mount module
        /// </summary>
        public int ledPower = 0;

        /// <summary>
        /// The LED brightness level of polar module
        /// </summary>
        public int polarLEDPower = 5;

        /// <summary>
        /// The UTC date of the current mount
        /// </summary>
        public DateTime utcdate = DateTime.MinValue;

        /// <summary>
        /// the current MJD date
        /// </summary>
        public double mjd = 0;

        /// <summary>
        /// the current mount status (Refer to MountStatus)
        /// </summary>
        public int mountStatus = 0;

        /// <summary>
        /// the target object type
        /// </summary>
        public int targetObjectType = 0;

        /// <summary>
        /// A primary coordinate on the celestial sphere of the object expressed in hours
        /// </summary>
        public double rightAscension = 0;

        /// <summary>
        /// A primary coordinate on the celestial sphere of the object expressed in degrees
        /// </summary>
        public double declination = 0;

        /// <summary>
        /// The azimuth of a position on the horizontal coordinate system
        /// </summary>
        public double azimuth = 0;

        /// <summary>
        /// The altitude of a position on the horizontal coordinate system
        /// </summary>
        public double altitude = 0;

        /// <summary>
        /// The DEC angle of the mount
        /// Exists only in non fork mounts (PMC8/PMC-Eight)
        /// </summary>
        public double mechanicalX = 0;

        /// <summary>
        /// the GARNENOR DEC angle
        /// </summary>
        public double mechanicalY = 0;

        /// <summary>
        /// the current side of pier (PMC8/PMC-Eight only)
        /// </summary>
        public int destinationSideOfPier = 0;

        /// <summary>
        /// the longitude
        /// </summary>
        public double longitude = 0;

        /// <summary>
        /// the latitude
        /// </summary>
        public double latitude = 0;

        /// <summary>
        /// the timezone in hour representation
        /// </summary>
        public float timezone = 0;

        /// <summary>
        /// the latest updated IP address for PMC-Eight
        /// </summary>
        public string latestUpdateAddress;

        /// <summary>
        /// the latest move axis query string
        /// </summary>
        private string _latestMoveQuery;

        /// <summary>
        /// Connection IP address is available?
        /// </summary>
        public string connectIPAddress = "";

        /// <summary>
        /// The SSID stationMode in PMC8
        /// </summary>
        public int stationModeConnected;

        /// <summary>
        /// The connected SSID for StationMode (PMC8)
        /// </summary>
        public string stationModeSSID;

        /// <summary>
        /// The SSID available list when queried
        /// </summary>
        public List<string> listSSID = new List<string>();

        /// <summary>
        /// The password for selected SSID (PMC8)
        /// </summary>
        public string stationModePassword;

        /// <summary>
        /// The enable Auto connect for StationMode (PMC8)
        /// </summary>
        public int enableAutoConnect = 0;

        /// <summary>
        /// The sent IPv4 broadcast for StationMode take from UdpClient
        /// </summary>
        public string stationModeIPAddress = "";

        /// <summary>
        /// The received SSIB broadcast for StationMode take from UdpClient
        /// </summary>
        public string remoteEndPointAddress = "";

        /// <summary>
        /// Is the mount tracking
        /// </summary>
        public bool isTracking = false;

        /// <summary>
        /// Is the mount a tracking object
        /// </summary>
        public bool isManualTracking = false;

        /// <summary>
        /// Is the mount Slewing to target
        /// </summary>
        public bool isSlewing = false;

        /// <summary>
        /// Is the mount moving by the axis
        /// </summary>
        public bool isAxisMoving = false;

        /// <summary>
        /// Latest goto tried to lower than horizon
        /// </summary>
        public bool isGotoHorizonError = false;

        /// <summary>
        /// Execute pulsed guiding
        /// </summary>
        public bool isPulseGuiding = false;
        
        /// <summary>
        /// To initialize mount setting when the driver is firstly started
        /// </summary>
        public bool initMount = true;

        /// <summary>
        /// Start connection and initial information acquisition
        /// when progress exists execute progress it after every commands finished
        /// </summary>
        /// <param name="param">The parameter for connection type and address</param>
        /// <param name="isMountInit">Mount initialization flag</param>
        /// <param name="progress">progress bar if exists</param>
        /// <param name="callback">progress bar callback function</param>
        /// <returns></returns>
        public bool StartSetup(ConnectionParam param, bool isMountInit,
            ProgressBar progress, Delegate callback)
        {
            // Any earlier link is closed before a new one is built, so only one connection and one
            // pair of timers stays live at a time.
            if (_connection != null)
            {
                StopConnection();
            }

            // If param.type matches none of these cases, _connection is left null or keeps its
            // closed instance, and the StartConnection call below runs on it.
            switch (param.type)
            {
                case ConnectionType.TCP:
                    _connection = new TcpConnection(param);
                    break;
                case ConnectionType.UDP:
                    _connection = new UdpConnection(param);
                    break;
                case ConnectionType.Serial:    // not registered in driver
                    _connection = new SerialConnection();
                    break;
            }

            // A failed link is both stopped and dropped here, so IsConnected reads false
            // afterwards rather than asking a half-open connection.
            if (!_connection.StartConnection())
            {
                _connection.StopConnection();
                _connection = null;
                return false;
            }

            // Progress runs on the UI thread through Invoke, so progress must be a live control
            // with a handle, even though the summary says "if exists".
            progress.Invoke(callback, 0);
            // The budget counts rounds, not commands: each round resumes from the phase that
            // failed, so up to 16 rounds are shared across all 15 phases.
            int retryCount = 0;
            int maxRetry = 15;
            // Phases run from 1 to 15, and StartSetupCommands returns 16 once phase 15 is done,
            // which ends the loop.
            int phase = 1; // connect & initialize(1) + get varialbes(14)
            while (phase <= 15)
            {
                // When the retry budget runs out, the connection is torn down so a later
                // IsConnected returns false.
                if (retryCount > maxRetry)
                {
                    _connection.StopConnection();
                    _connection = null;
                    return false;
                }

                // The returned phase is the first step that failed, or 16 when every step passed,
                // so the next round picks up where this one stopped.
                phase = StartSetupCommands(phase, isMountInit, progress, callback);
                retryCount++;
            }

            return true;
        }

        /// <summary>
        /// Retry getting all of the parameters even WiFi module is connected directly
        /// </summary>
        /// <param name="isMountInit">Mount initialization flag</param>
        /// <param name="progress">progress bar if exists</param>
        /// <param name="callback">progress bar callback function</param>
        /// <returns></returns>
        public bool StartSetupIsConnected(bool isMountInit,
            ProgressBar progress, Delegate callback)
        {
            // This runs the same setup sequence as StartSetup but keeps the existing link, so
            // _connection must already be set or the first command fails.
            progress.Invoke(callback, 0);
            int retryCount = 0;
            int maxRetry = 15;
            int phase = 1; // connect & initialize(1) + get varialbes(14)
            while (phase <= 15)
            {
                // On failure the existing link is closed and cleared here as well, even though
                // this method did not open it.
                if (retryCount > maxRetry)
                {
                    _connection.StopConnection();
                    _connection = null;
                    return false;
                }

                phase = StartSetupCommands(phase, isMountInit, progress, callback);
                retryCount++;
            }

            return true;
        }

        /// <summary>
        /// The commands for initialize WiFi module and telescope
        /// </summary>
        /// <param name="phase">tracking phase</param>
        /// <param name="isMountInit">Mount initialization flag</param>
        /// <param name="progress">progress bar if exists</param>
        /// <param name="callback">progress bar callback function</param>
        /// <returns></returns>
        private int StartSetupCommands(int phase,
            bool isMountInit, ProgressBar progress, Delegate callback)
        {
            // i tracks the next phase to run; each case falls through to the next with goto, so
            // one call runs every remaining step until one fails.
            int i = phase;
            switch (phase)
            {
                // Mount initialisation is sent at most once per round, and its result is ignored,
                // so a failed $MTINI never holds up the sequence.
                case 1:
                    if (isMountInit)
                    {
                        InitMountSetting();
                    }
                    i++;
                    goto case 2;
                case 2:
                    if (!RequestSystemVersion())
                    {
                        // Returning the failing phase unchanged makes the caller retry this same
                        // step next round without repeating the earlier ones.
                        return i;
                    }
                    // The percentage divides by 14 because phase 1 sends no progress. For example,
                    // i = 2 gives 14%, i = 7 gives 50%, and i = 14 gives 100%.
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 3;
                case 3:
                    if (!RequestLocation())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 4;
                case 4:
                    if (!RequestMountModel())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 5;
                case 5:
                    if (!RequestMotorPower())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 6;
                case 6:
                    if (!RequestMountVersion())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 7;
                case 7:
                    if (!RequestAutoguideSpeed())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 8;
                case 8:
                    if (!RequestGoToSpeed())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 9;
                case 9:
                    if (!RequestBacklashCompensation())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 10;
                case 10:
                    if (!RequestCrossoverMeridianSettings())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 11;
                case 11:
                    if (!RequestMountType())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 12;
                case 12:
                    if (!RequestLEDPower())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 13;
                case 13:
                    if (!RequestTimeUTC())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 14;
                case 14:
                    // This waits up to 30 s, so a silent controller can hold setup here for a long
                    // time on each retry round.
                    if(!RequestInfoStationMode())
                    {
                        return i;
                    }
                    progress.Invoke(callback, (int)(i / 14.0 * 100));
                    i++;
                    goto case 15;
                // The station-mode connection query is the last step, and its result is ignored,
                // so setup always finishes once phase 14 has passed.
                case 15:
                    RequestConnectionStationMode();
                    i++;
                    break;
            }

            return i;
        }

        /// <summary>
        /// Start connection and initial information acquisition
        /// </summary>
        /// <param name="param">The parameter for connection type and address</param>
        /// <returns></returns>
        public bool StartConnection(ConnectionParam param)
        {
            // Unlike StartSetup, a failure below leaves _connection set, so IsConnected keeps
            // asking that instance.
            if (_connection != null)
            {
                StopConnection();
            }

            switch (param.type)
            {
                case ConnectionType.TCP:
                    _connection = new TcpConnection(param);
                    break;
                case ConnectionType.UDP:
                    _connection = new UdpConnection(param);
                    break;
                case ConnectionType.Serial:    // not registered in driver
                    _connection = new SerialConnection();
                    break;
            }

            if (!_connection.StartConnection())
            {
                return false;
            }

            // There are five phases but the loop exits at phase 5, so $MTRAT (phase 5) runs only
            // when reached by falling through from phase 4 in the same round.
            int retryCount = 0;
            int maxRetry = 5;
            int phase = 1;
            // At most 6 rounds are allowed. A failure ends the method with false before the timers
            // below are created.
            while(phase < 5)
            {
                if (retryCount > maxRetry)
                {
                    return false;
                }

                phase = StartConnectionCommands(phase);
                retryCount++;
            }

            // Start telescope status polling
            _pollingTimer = new Timer(POLLING_INTERVAL);
            _pollingTimer.Elapsed += new ElapsedEventHandler(ReadScopeStatus);
            _pollingTimer.Start();

            // This timer runs for the whole connection; it resends only while isAxisMoving is set,
            // and otherwise clears the stored query on each tick.
            _movingTimer = new Timer(MOVING_INTERVAL);
            _movingTimer.Elapsed += new ElapsedEventHandler(RepeatMoveCommand);
            _movingTimer.Start();
            return true;
        }

        /// <summary>
        /// The commands for connecting WiFi module and telescope
        /// </summary>
        /// <param name="phase">tracking phase</param>
        /// <returns></returns>
        private int StartConnectionCommands(int phase)
        {
            // A failed step returns its own number so the caller retries from there; step 5 sets i
            // to 6 on success and leaves it at 5 on failure.
            int i = phase;
            switch (phase)
            {
                case 1:
                    if (!RequestLocation())
                    {
                        return i;
                    }
                    i = 2;
                    goto case 2;
                case 2:
                    if(!RequestAutoguideSpeed())
                    {
                        return i;
                    }
                    i = 3;
                    goto case 3;
                case 3:
                    if(!RequestMountModel())
                    {
                        return i;
                    }
                    i = 4;
                    goto case 4;
                case 4:
                    if (!RequestMountStatus())
                    {
                        return i;
                    }
                    i = 5;
                    goto case 5;
                // Reaching step 5 already ends the caller's loop (phase < 5), so a failed
                // move-rate query does not cause a retry.
                case 5:
                    if(RequestMountMoveRate())
                    {
                        i = 6;
                    }
                    break;
            }

            return i;
        }

        /// <summary>
        /// Stops the link and both timers. _pulseGuidingTimer is not stopped here, and _connection
        /// stays set, so IsConnected then depends on that instance.
        /// </summary>
        public void StopConnection()
        {
            if (_connection != null)
            {
                _connection.StopConnection();
            }

            if (_pollingTimer != null)
            {
                _pollingTimer.Stop();
            }

            if (_movingTimer != null)
            {
                _movingTimer.Stop();
            }
        }

        /// <summary>
        /// Is the WifiModule connected mount?
        /// </summary>
        public bool IsConnected
        {
            get
            {
                // With no connection object, the answer is false without touching the network.
                if (_connection == null)
                {
                    return false;
                }
                return _connection.IsConnected();
            }
        }

        /// <summary>
        /// Parse the current telescope status
        /// </summary>
        private void ReadScopeStatus(object sender, ElapsedEventArgs e)
        {
            // This runs on a thread-pool thread every POLLING_INTERVAL ms, so the fields it writes
            // can change while other threads read them.
            RequestMountStatus();
        }

        /// <summary>
        /// The move command is resent every MOVING_INTERVAL while an axis moves, which keeps the
        /// motion going for longer than the duration sent in one command.
        /// </summary>
        private void RepeatMoveCommand(object sender, ElapsedEventArgs e)
        {
            if (isAxisMoving)
            {
                // _latestMoveQuery is written by MoveRaDec on another thread; it holds whatever
                // that method stored last.
                _connection.SendCommand(_latestMoveQuery);
            }
            else
            {
                _latestMoveQuery = string.Empty;
            }
        }

        /// <summary>
        /// Gets the mount name for the mount model number
        /// </summary>
        /// <returns></returns>
        public string GetMountName()
        {
            // PMC, EQ and PMC8 model values share one int switch, so two enum members with the
            // same value would not compile here.
            string mount;
            switch (mountModel)
            {
                case (int)MountModel.PMC.None: mount = "AXD or AXD2"; break;
                case (int)MountModel.PMC.SXP: mount = "SXP"; break;
                case (int)MountModel.PMC.SXD2: mount = "SXD2"; break;
                case (int)MountModel.EQ.AP: mount = "AP"; break;
                case (int)MountModel.EQ.SX2: mount = "SX2"; break;
                case (int)MountModel.PMC8.AXJ: mount = "AXJ"; break;
                case (int)MountModel.PMC8.PMC8: mount = "SX2"; break;
                default: mount = "Unknown"; break;
            }
            return mount;
        }

        /// <summary>
        /// Execute start tracking
        /// </summary>
        public bool StartTracking()
        {
            // Below 1 degree altitude start tracking by the move rate,
            // otherwise re-target the current position
            if (altitude < 1)
            {
                // Near or below the horizon a goto to the current position would be rejected, so a
                // sidereal move rate is set instead.
                if (!ForceStartTracking())
                {
                    return false;
                }
            }
            else
            {
                // This goes to the current RA/Dec, making the mount track its present position;
                // any other GotoResult value counts as success.
                int bl = GotoRaDec(rightAscension, declination);
                if ((bl == (int)GotoResult.E0022) || (bl == (int)GotoResult.E0201))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Forces the tracking
        /// </summary>
        public bool ForceStartTracking()
        {
            double xRate = 0;
            // Latitude 0 counts as northern, giving a forward rate.
            if (latitude >= 0) // Northern Hemisphere
            {
                xRate = 1; // Forward Sidereal tracking
            }
            else // Southern Hemisphere
            {
                xRate = -1; // Backward Sidereal tracking
            }

            // This sets only the X rate and a zero Y rate; when it succeeds, SetMountMoveRate
            // marks isManualTracking as true.
            if (!SetMountMoveRate(xRate, 0))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Request the current mount status
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestMountStatus()
        {
            string response = _connection.SendCommand("$MTSTA?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the UTC time for the mount
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestTimeUTC()
        {
            string response = _connection.SendCommand("$SYUTM?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the current UTC time for the mount
        /// </summary>
        /// <param name="utcdate">The UTC time</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetTimeUTC(DateTime utcdate)
        {
            // The seconds include the fraction. For example, 12 s and 345 ms give 12.345000, sent
            // with six decimals.
            float second = utcdate.Second + utcdate.Millisecond / 1000f;
            // The invariant culture keeps '.' as the decimal mark whatever the PC's locale, since
            // the controller expects that exact format.
            string query = string.Format(CultureInfo.InvariantCulture,
                "$SYUTM={0:d},{1:d},{2:d},{3:d},{4:d},{5:f6}\r\n",
                                utcdate.Year,
                                utcdate.Month,
                                utcdate.Day,
                                utcdate.Hour,
                                utcdate.Minute,
                                second);

            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current observer location
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestLocation()
        {
            string response = _connection.SendCommand("$SYLOC?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the observation location for the mount
        /// </summary>
        /// <param name="longitude">The longitude</param>
        /// <param name="latitude">The latitude</param>
        /// <param name="timezone">The timezone</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetLocation(double longitude, double latitude, float timezone)
        {
            string query = string.Format(CultureInfo.InvariantCulture,
                "$SYLOC={0:f6},{1:f6},{2:f6}\r\n",
                longitude, latitude, timezone);

            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current WiFi firmware version
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestSystemVersion()
        {
            string response = _connection.SendCommand("$SYVER?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current mount model id
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestMountModel()
        {
            string response = _connection.SendCommand("$MTMDL?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current mount firmware version
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestMountVersion()
        {
            string response = _connection.SendCommand("$MTVER?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current GoTo speed
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestGoToSpeed()
        {
            string response = _connection.SendCommand("$MTGTS?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the mount Goto speed
        /// </summary>
        /// <param name="speed">The speed</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetGoToSpeed(int speed)
        {
            string query = string.Format(CultureInfo.InvariantCulture,
                "$MTGTS={0:d}\r\n", speed);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current RA/Dec autoguide speed
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestAutoguideSpeed()
        {
            string response = _connection.SendCommand("$MTAGS?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the Autoguide speed
        /// </summary>
        /// <param name="ra">RA speed</param>
        /// <param name="dec">DEC speed</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetAutoguideSpeed(float ra, float dec)
        {
            string query = string.Format(CultureInfo.InvariantCulture, 
                "$MTAGS={0:f6},{1:f6}\r\n", ra, dec);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the backlash (clutch slip) compensation on RA/Dec axis
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestBacklashCompensation()
        {
            string response = _connection.SendCommand("$MTBLC?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the backlash compensation on RA/Dec axis
        /// </summary>
        /// <param name="ra">RA compensation amount in steps</param>
        /// <param name="dec">Dec compensation amount in steps</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetBacklashCompensation(int ra, int dec)
        {
            string query = string.Format(CultureInfo.InvariantCulture,
                "$MTBLC={0:d},{1:d}\r\n", ra, dec);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current mount type
        /// </summary>
        /// <returns></returns>
        public bool RequestMountType()
        {
            string response = _connection.SendCommand("$MTTYP?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the mount type
        /// </summary>
        /// <param name="type">The custom mount type for models without type silent (mostly EQ)</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetMountType(int type)
        {
            string query = string.Format(CultureInfo.InvariantCulture,
                "$MTTYP={0:d}\r\n", type);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current mount motor power
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestMotorPower()
        {
            string response = _connection.SendCommand("$MTPWR?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the mount motor power
        /// </summary>
        /// <param name="power">The motor power</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetMotorPower(int power)
        {
            string query = string.Format(CultureInfo.InvariantCulture, 
                "$MTPWR={0:d}\r\n", power);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the crossover meridian settings (PMC8/PMC-Eight only)
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestCrossoverMeridianSettings()
        {
            string response = _connection.SendCommand("$MTCOM?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the crossover meridian settings (PMC8/PMC-Eight only)
        /// </summary>
        /// <param name="stoppoint">Object stopping tracking point (+/- hour)</param>
        /// <param name="gotoFlipPoint">Object flip point (+/- hour)</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetCrossoverMeridianSettings(int stoppoint, int gotoFlipPoint)
        {
            string query = string.Format(CultureInfo.InvariantCulture,
                "$MTCOM={0:d},{1:d}\r\n", stoppoint, gotoFlipPoint);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current LED power
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestLEDPower()
        {
            string response = _connection.SendCommand("$SYLED?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the LED power
        /// </summary>
        /// <param name="level">The LED power (percentage)</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetLEDPower(int level)
        {
            // The second field is always sent as 0.
            int time = 0;
            string query = string.Format(CultureInfo.InvariantCulture,
                "$SYLED={0:d},{1}\r\n", level, time);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the polarscope LED power
        /// </summary>
        /// <param name="level">The LED power (percentage)</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetPolarLEDPower(int level)
        {
            string query = string.Format(CultureInfo.InvariantCulture, 
                "$MTPSL={0:d}\r\n", level);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request the current mount move rates (mpRate)
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestMountMoveRate()
        {
            string response = _connection.SendCommand("$MTRAT?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Set the mount move rate
        /// </summary>
        /// <param name="xRate">X(RA) axis rate</param>
        /// <param name="yRate">Y(DEC) axis rate</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetMountMoveRate(double xRate, double yRate)
        {
            string query = string.Format(CultureInfo.InvariantCulture,
                "$MTRAT={0:f6},{1:f6}\r\n", xRate, yRate);
            string response = _connection.SendCommand(query);

            // A zero rate still sets isManualTracking to true here; only a later $MTRAT? reply
            // with xRate 0 clears it.
            bool result = ParseQueryAnser(response);
            if (result)
            {
                isManualTracking = true;
            }
            return result;
        }

        /// <summary>
        /// Request the destinated mount side of pier expected after the goto command
        /// </summary>
        /// <param name="ra">Right ascension in hours</param>
        /// <param name="dec">Declination in degrees</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestDestinationPierSideRaDec(double ra, double dec)
        {
            int coordinateType = (int)GotoTarget.RaDec;
            string query = string.Format(CultureInfo.InvariantCulture,
                "$MTCPI?{0:d},{1:f6},{2:f6}\r\n", coordinateType, ra, dec);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Execute the mount goto command for equatorial coordinates
        /// </summary>
        /// <param name="rightAscension">Right ascension in hours</param>
        /// <param name="declination">Declination in degrees</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public int GotoRaDec(double rightAscension, double declination)
        {
            int coordinateType = (int)GotoTarget.RaDec;
            string query = string.Format(CultureInfo.InvariantCulture,
                "$MTTGT={0:d},{1:f6},{2:f6},ASCOM\r\n", coordinateType, 
                rightAscension, declination);
            string response = _connection.SendCommand(query);

            // A rejected or unparsable reply is reported as E0201.
            if (!ParseQueryAnser(response))
            {
                return (int)GotoResult.E0201;
            }

            // ParseQueryAnser sets isGotoHorizonError when the reply is BELOWHORIZON; it is
            // cleared here so the next goto starts fresh.
            if (isGotoHorizonError)
            {
                isGotoHorizonError = false;
                return (int)GotoResult.E0022;
            }

            // An RA/Dec goto tracks once it arrives. The next $MTSTA poll overrides these flags
            // based on the real mount status.
            isTracking = true;
            isSlewing = true;
            // The goto status holds until that poll, so a slew that waits on the status can't end
            // on one read before the goto.
            mountStatus = (int)MountStatus.Slewing;
            return (int)GotoResult.Succeed;
        }

        /// <summary>
        /// Execute the mount goto command for the horizontal coordinates
        /// </summary>
        /// <param name="azimuth">Azimuth in degrees</param>
        /// <param name="altitude">Altitude in degrees</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public int GotoAltAz(double azimuth, double altitude)
        {
            int coordinateType = (int)GotoTarget.AzimuthAltitude;
            string query = string.Format(CultureInfo.InvariantCulture,
                "$MTTGT={0:d},{1:f6},{2:f6},ASCOM\r\n", coordinateType, 
                azimuth, altitude);
            string response = _connection.SendCommand(query);

            if (!ParseQueryAnser(response))
            {
                return (int)GotoResult.E0201;
            }

            if (isGotoHorizonError)
            {
                isGotoHorizonError = false;
                return (int)GotoResult.E0022;
            }

            // A horizontal target is held fixed, so both kinds of tracking are cleared.
            isTracking = false;
            isManualTracking = false;
            isSlewing = true;
            mountStatus = (int)MountStatus.Slewing;
            return (int)GotoResult.Succeed;
        }

        /// <summary>
        /// Execute the mount goto command for HOME
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool GotoHome()
        {
            int coordinateType = (int)GotoTarget.Home;
            string query = string.Format(CultureInfo.InvariantCulture,
                "$MTTGT={0:d},270,0,HOME\r\n", coordinateType);
            string response = _connection.SendCommand(query);

            // Regardless whether succeed, assume mount is on HOME
            bool label = ParseQueryAnser(response);
            // Tracking flags are cleared only on an accepted reply, but isSlewing is set in every
            // case so the status poll decides when the slew ends.
            if (label)
            {
                isTracking = false;
                isManualTracking = false;
            }
            isSlewing = true;

            return label;
        }

        /// <summary>
        /// Mount movement by x and y axis coordinates
        /// </summary>
        /// <param name="duration">Target duration in seconds</param>
        /// <param name="speedRA">Target speed for X(RA) axis</param>
        /// <param name="speedDEC">Target speed for Y(DEC) axis</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool MoveRaDec(double duration, double speedRA, double speedDEC)
        {
            // The duration uses the default fixed-point format with two decimals, while the speeds
            // use six.
            string query = string.Format(CultureInfo.InvariantCulture,
                // Use MV2 instead of MV3 because it is PMC8 only.
                "$MTMV2={0:f},{1:f6},{2:f6}\r\n", duration, speedRA, speedDEC);

            // This is stored before the send so the repeat timer resends this exact command,
            // including a zero-speed stop.
            _latestMoveQuery = query;
            // Any nonzero speed counts as moving; both speeds must be exactly zero to stop the
            // repeat.
            if (speedRA.Equals(0) && speedDEC.Equals(0))
            {
                isAxisMoving = false;
            }
            else
            {
                isAxisMoving = true;
            }

            string response = _connection.SendCommand(query);
            bool label = ParseQueryAnser(response);

            // Try again
            if (!label && !isAxisMoving)
            {
                response = _connection.SendCommand(query);
                label = ParseQueryAnser(response);
            }
            return label;
        }

        /// <summary>
        /// Mount movement by x and y axis coordinates
        /// Rewritten for PulseGuidng to avoid premature moving behaviour
        /// </summary>
        /// <param name="duration">Target duration in seconds</param>
        /// <param name="speedRA">Target speed for X(RA) axis</param>
        /// <param name="speedDEC">Target speed for Y(DEC) axis</param>
        public void MoveRaDecForPulseGuide(double duration, double speedRA, double speedDEC)
        {
            string query = string.Format(CultureInfo.InvariantCulture,
                // Use MV2 instead of MV3 because it is PMC8 only.
                "$MTMV2={0:f},{1:f6},{2:f6}\r\n", duration, speedRA, speedDEC);
            // The reply result is ignored, so isPulseGuiding is set even when the mount rejected
            // the command.
            string response = _connection.SendCommand(query);
            ParseQueryAnser(response);
            isPulseGuiding = true;
            // The old timer is stopped and replaced, so a new pulse restarts the countdown instead
            // of overlapping the previous one.
            _pulseGuidingTimer.Stop();
            _pulseGuidingTimer.Dispose();
            // Timer takes milliseconds; duration is in seconds, as in the command above.
            _pulseGuidingTimer = new Timer(duration * 1000);
            // The handler reads the field rather than capturing the timer, so after a replacement
            // it stops the newest timer.
            _pulseGuidingTimer.Elapsed += (sender, e) => 
            {
                isPulseGuiding = false;
                _pulseGuidingTimer.Stop();
            };
            _pulseGuidingTimer.Start();
        }

        /// <summary>
        /// Mount movement by azimuth and altitude
        /// </summary>
        /// <param name="duration">Target duration in seconds</param>
        /// <param name="speedAz">Target speed for the Azimuth axis</param>
        /// <param name="speedAlt">Target speed for the Altitude axis</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool MoveAltAz(double duration, double speedAz, double speedAlt)
        {
            string query = string.Format(CultureInfo.InvariantCulture,
                // Use MV1 instead of MV0 because it is PMC8 only.
                "$MTMV1={0:f},{1:f6},{2:f6}\r\n", duration, speedAz, speedAlt);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Stop the mount tracking
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool StopMount()
        {
            string response = _connection.SendCommand("$MTSTP=1\r\n");
            bool state = ParseQueryAnser(response);
            // The flags are cleared only on an accepted reply; isSlewing is left for the status
            // poll to clear.
            if (state)
            {
                isTracking = false;
                isManualTracking = false;
                isAxisMoving = false;
            }
            return state;
        }

        /// <summary>
        /// Align the currently targeted object
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool AlignTarget()
        {
            int targetID = (int)AlignmentTarget.Targeted;
            string query = string.Format(CultureInfo.InvariantCulture,
                "$ALIGN={0:d},{1:f6},{2:f6},ASCOM\r\n", targetID, 0, 0);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Execute to align the telescope by equatorial coordinates
        /// </summary>
        /// <param name="rightAscension">Right ascension in hours</param>
        /// <param name="declination">Declination in degrees</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool AlignRaDec(double rightAscension, double declination)
        {
            int targetID = (int)AlignmentTarget.RaDec;
            string query = string.Format(CultureInfo.InvariantCulture,
                "$ALIGN={0:d},{1:f6},{2:f6},ASCOM\r\n", targetID,
                rightAscension, declination);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Execute to align the telescope by horizontal coordinates
        /// </summary>
        /// <param name="azimuth">Azimuth in degrees</param>
        /// <param name="altitude">Altitude in degrees</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool AlignAltAz(double azimuth, double altitude)
        {
            int targetID = (int)AlignmentTarget.AzimuthAltitude;
            string query = string.Format(CultureInfo.InvariantCulture,
                "$ALIGN={0:d},{1:f6},{2:f6},ASCOM\r\n", targetID,
                azimuth, altitude);
            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Initialize the mount settings
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool InitMountSetting()
        {
            string response = _connection.SendCommand("$MTINI=1\r\n");
            return ParseQueryAnser(response);
        }
        /// <summary>
        /// Request for update of the firmware by $SYUPD
        /// Send the UpdateQuery object to connection stream after parsed to query string
        /// </summary>
        /// <param name="updateQuery">The object stored query param for $SYUPD</param>
        public bool SystemUpdate(UpdateQuery updateQuery)
        {
            // This waits only POLLING_INTERVAL (1000 ms) for the reply, far shorter than the
            // finish command's wait.
            string response = _connection.SendCommand(updateQuery.GetQueryString(), POLLING_INTERVAL);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request for exiting the updating process by $SYUPD=0
        /// </summary>
        public bool SystemUpdateFinish()
        {
            // The wait is 10 s so the module has time to leave update mode before the reply.
            string response = _connection.SendCommand("$SYUPD=00000000\r\n", 10000);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Query the status of the Wifi module station mode
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestStateWifiStationMode()
        {
            string response = _connection.SendCommand("$WFSTS?\r\n");
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Query the status of the Wifi module station mode
        /// </summary>
        /// <param name="SSID">WiFi SSID what user want to connect it</param>
        /// <param name="password">WiFi password what user want to connect it</param>
        /// <param name="isAutoConnect">Additional AutoConnect option that enable WifiModule to start CLI and connect automatically when startup</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool SetStateWifiStationMode(string SSID, string password, bool isAutoConnect)
        {
            int autoConnect = 0;
            if (isAutoConnect)
            {
                autoConnect = 1;
            }
            int mode = 1;
            // SSID and password are sent as they are; a comma inside either one changes how the
            // fields split on the controller and in ParseQueryAnser.
            string query = string.Format(CultureInfo.InvariantCulture,
                "$WFSTS={0:d},{1:d},{2},{3}\r\n", autoConnect, mode, SSID, password);

            string response = _connection.SendCommand(query);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Query the current connection info for the Wifi module station mode
        /// This command gathers the already connected SSID for StationMode
        /// and the whole SSID available list
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestInfoStationMode()
        {
            // This is the same query as RequestStateWifiStationMode but with a 30 s wait.
            string response = _connection.SendCommand("$WFSTS?\r\n", 30000);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Query the status of the Wifi module station mode
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestConnectionStationMode()
        {
            // Long polling to minimize the packet collision
            string response = _connection.SendCommand("$WFSTC?\r\n", 30000);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Query the current available access point list
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool RequestAvalableAPLists()
        {
            string response = _connection.SendCommand("$WFAPL?\r\n", 5000);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Enable station mode (CLI start & connect)
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool ConnectStationMode()
        {
            // Long polling since $WFSTC=1 invoke wpa connect which hangs program execution for 20 seconds
            string response = _connection.SendCommand("$WFSTC=1\r\n", 30000);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Disable station mode (CLI disconnect & start)
        /// </summary>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        public bool DisconnectStationMode()
        {
            // Use long polling time (as compare to POLLING_INTERVAL as 1000ms) to wait for completion
            string response = _connection.SendCommand("$WFSTC=0\r\n", 30000);
            return ParseQueryAnser(response);
        }

        /// <summary>
        /// Request for connection status when connect mode is failed
        /// refer to https://stackoverflow.com/questions/15494802/get-network-address-from-udpclient
        /// </summary>
        /// <returns></returns>
        public bool RequestStationModeEnable()
        {
            // uc is closed only on the success path; the timeout return leaves the socket open.
            UdpClient uc = new UdpClient();

            byte[] buf = System.Text.Encoding.ASCII.GetBytes("$WFSTC?\r\n");
            uc.EnableBroadcast = true;

            TelescopeHardware.LogMessage("DEBUG", "Broadcast Check Start.");
            // This is a broadcast on UDP port 60023, and the first reply from any host is taken as
            // the answer.
            uc.Send(buf, buf.Length, new System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, 60023));
            Task<UdpReceiveResult> recvTask = uc.ReceiveAsync();

            // Wait blocks the calling thread for up to POLLING_INTERVAL ms.
            if (!recvTask.Wait(POLLING_INTERVAL))
            {
                TelescopeHardware.LogMessage("DEBUG", "Broadcast Check Failed.");
                return false;
            }

            byte[] recieveBuf = recvTask.Result.Buffer;
            string udpReceivedData = System.Text.Encoding.ASCII.GetString(recieveBuf);
            // The sender's address is kept so the caller can reach the controller that answered
            // the broadcast.
            remoteEndPointAddress = recvTask.Result.RemoteEndPoint.Address.ToString();

            uc.Close();

            TelescopeHardware.LogMessage("DEBUG", "Broadcast Check Success");

            return ParseQueryAnser(udpReceivedData);
        }

        /// <summary>
        /// Parse the query answer returned from telescope
        /// </summary>
        /// <param name="answer">The returned string</param>
        /// <returns>TRUE if succeed, FALSE if failed</returns>
        private bool ParseQueryAnser(string answer)
        {
            // Any parse failure, including a null answer, a missing field or a bad number, is
            // logged and counted as failure rather than thrown.
            try
            {
                // The reply format is HEAD=field,field,... A reply with no '=' leaves resultSet
                // empty, so cases that read fields throw and return false.
                string[] result = answer.Replace("\r\n", string.Empty).Split('=');
                TelescopeHardware.LogMessage("DEBUG", "Receive:" + result[0]);

                string[] resultSet = new string[] { };

                // NG handling
                if (result.Length > 1)
                {
                    // Only the first '=' separates the head and the fields; any text after a
                    // second '=' is dropped.
                    resultSet = result[1].Split(',');

                    // NG in the first field marks a rejected command, checked before any field is
                    // parsed.
                    if (resultSet[0] == "NG")
                    {
                        return false;
                    }
                }

                string queryHead = result[0];
                // Unknown heads and set-command echoes with no matching case fall through and
                // count as success.
                switch (queryHead)
                {
                    case "$MTSTA":
                        mjd = double.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        mountStatus = int.Parse(resultSet[1], CultureInfo.InvariantCulture);
                        // Fields 2 and 3 are skipped; at least 11 fields are required or the whole
                        // update fails part-way, leaving earlier fields already written.
                        mechanicalX = double.Parse(resultSet[4], CultureInfo.InvariantCulture);
                        mechanicalY = double.Parse(resultSet[5], CultureInfo.InvariantCulture);
                        azimuth = double.Parse(resultSet[6], CultureInfo.InvariantCulture);
                        altitude = double.Parse(resultSet[7], CultureInfo.InvariantCulture);
                        rightAscension = double.Parse(resultSet[8], CultureInfo.InvariantCulture);
                        declination = double.Parse(resultSet[9], CultureInfo.InvariantCulture);
                        targetObjectType = int.Parse(resultSet[10], CultureInfo.InvariantCulture);

                        // repress isSlewing status if mount status is not Slewing
                        if (mountStatus != (int)MountStatus.Slewing)
                        {
                            isSlewing = false;
                        }

                        if (mountStatus == (int)MountStatus.Tracking ||
                            mountStatus == (int)MountStatus.Slewing)
                        {
                            // Tracking needs both a tracking or slewing status and an object type
                            // of Solar or above; in that case manual tracking is cleared.
                            if (targetObjectType >= (int)Device.Types.Solar)
                            {
                                isTracking = true;
                                isManualTracking = false;
                                break;
                            }
                        }

                        // Every other status clears isTracking but leaves isManualTracking, which
                        // the $MTRAT reply or stop commands manage.
                        isTracking = false;
                        break;
                    case "$MTTGT":
                        if (resultSet[0] == "BELOWHORIZON")
                        {
                            isGotoHorizonError = true;
                        }
                        break;
                    case "$SYVER":
                        firmwareVersion = double.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        break;
                    case "$SYUTM":

                        int year = int.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        int month = int.Parse(resultSet[1], CultureInfo.InvariantCulture);
                        int day = int.Parse(resultSet[2], CultureInfo.InvariantCulture);
                        int hour = int.Parse(resultSet[3], CultureInfo.InvariantCulture);
                        int minute = int.Parse(resultSet[4], CultureInfo.InvariantCulture);
                        double temSecond = double.Parse(resultSet[5], CultureInfo.InvariantCulture);
                        // The fraction becomes milliseconds. For example, 12.345 gives 12 s and
                        // 345 ms, though binary rounding can make it 344.
                        double milliSecond = (temSecond - Math.Floor(temSecond)) * 1000;
                        // The DateTime constructor throws on out-of-range parts, which makes this
                        // reply count as failed.
                        utcdate = new DateTime(year, month, day, hour, minute, (int)temSecond, (int)milliSecond, DateTimeKind.Utc);
                        break;
                    case "$SYLOC":
                        longitude = double.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        latitude = double.Parse(resultSet[1], CultureInfo.InvariantCulture);
                        timezone = float.Parse(resultSet[2], CultureInfo.InvariantCulture);
                        break;
                    case "$MTMDL":
                        mountModel = int.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        maxGotoSpeed = int.Parse(resultSet[1], CultureInfo.InvariantCulture);
                        break;
                    case "$MTVER":
                        mountVersion = float.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        break;
                    case "$MTPWR":
                        mountDrivePower = int.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        break;
                    case "$MTGTS":
                        gotoSpeed = int.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        break;
                    case "$MTAGS":
                        guideSpeedRA = float.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        guideSpeedDEC = float.Parse(resultSet[1], CultureInfo.InvariantCulture);
                        break;
                    case "$MTBLC":
                        backlashCompensationRA = int.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        backlashCompensationDEC = int.Parse(resultSet[1], CultureInfo.InvariantCulture);
                        break;
                    case "$MTTYP":
                        mountType = int.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        break;
                    case "$MTCOM":
                        crossoverMeridianStoppoint = int.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        crossoverMeridianGotoFlip = int.Parse(resultSet[1], CultureInfo.InvariantCulture);
                        break;
                    case "$MTRAT":
                        double xRate = double.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        if (xRate.Equals(0))
                        {
                            isManualTracking = false;
                        }
                        else
                        {
                            isManualTracking = true;
                        }
                        break;
                    case "$SYLED":
                        ledPower = int.Parse(resultSet[0], CultureInfo.InvariantCulture);
                        break;
                    case "$WFSTS":
                        // These parses use the current culture, unlike the others; field 1 is
                        // skipped.
                        enableAutoConnect = int.Parse(resultSet[0]);
                        stationModeSSID = resultSet[2];
                        stationModePassword = resultSet[3];
                        break;
                    case "$WFSTC":
                        // Quotes are stripped from the address; field 0 is the connected state.
                        string tem = resultSet[1].Replace("\"", "");
                        stationModeConnected = int.Parse(resultSet[0]);
                        stationModeIPAddress = tem;
                        break;
                    case "$WFAPL":
                        // The list is cleared before parsing, so a reply that fails part-way
                        // leaves a partial list.
                        listSSID.Clear();
                        int size = int.Parse(resultSet[0]);
                        for (int i = 0; i < size; i++)
                        {
                            // Each access point takes three fields after the count, and the SSID
                            // is the second of each group. For example, AP i = 1 reads index 5.
                            string str = resultSet[2 + i * 3];
                            str = str.Replace("\"", "");
                            // Hidden or blank SSIDs are skipped, so listSSID may hold fewer
                            // entries than the count given.
                            if (!string.IsNullOrEmpty(str))
                            {
                                listSSID.Add(str);
                            }
                        }
                        break;
                    case "$MTCPI":
                        destinationSideOfPier = int.Parse(resultSet[0]);
                        break;
                    case "$SYUPD":
                        latestUpdateAddress = resultSet[0];
                        break;
                }
            }
            catch (Exception e)
            {
                TelescopeHardware.LogMessage("DEBUG",
                    "Query Parse Error:" + e.Message);
                return false;
            }
            return true;
        }
    }
}
