/*
 * Implements a COM-registered ASCOM ITelescope driver for a mount reached over a serial port. Each
 * supported property or method becomes a short ':...#' text command sent through the
 * SharedResources helpers, and the ASCOM Util helper converts replies between sexagesimal text and
 * doubles. The serial object and chosen port live in SharedResources and are shared by every
 * Telescope instance, while park state, target-set flags and the cached mount name belong to each
 * instance. Callers set Connected first, which configures the port and reads the mount name that
 * SideOfPier and PulseGuide rely on. Slews set target RA and Dec and send :MS#, and the
 * synchronous forms poll Slewing every 100 ms; Rate and AxisRates supply the fixed per-axis rate
 * tables.
 */
using System;
using System.Runtime.InteropServices;
using ASCOM;
using ASCOM.Interface;
using ASCOM.Helper;
using ASCOM.MaxMount;

namespace ASCOM.MaxMount
{
    //
    // Your driver's DeviceID is ASCOM.MaxMount.Telescope
    //
    // The Guid attribute sets the CLSID for ASCOM.MaxMount.Telescope
    // The ClassInterface/None addribute prevents an empty interface called
    // _MaxMount from being created and used as the [default] interface
    //

    [Guid("9a6b1daa-7218-48b1-b641-db2f6094a4f8")]
    [ServedClassName("MaxMount Telescope")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ReferenceCountedObjectBase, ITelescope
    {

        /// <summary>
        /// One AxisRates object per axis, stored in the order primary, secondary, tertiary so that
        /// AxisRates(axis) can map the enum to indexes 0, 1 and 2. They and the tracking-rate list
        /// are built once per instance and not changed afterwards in this class.
        /// </summary>
        internal AxisRates[] m_AxisRates;
        internal TrackingRates m_MaxMountTrackingRates;
        bool mIsPulseGuiding;
        /// <summary>
        /// Park flag held only in this instance: Park sets it, the constructor clears it, and
        /// AbortSlew and FindHome refuse to act while it is true. It is never read back from the
        /// mount.
        /// </summary>
        bool mAtPark;
        bool mAtHome;
        /// <summary>
        /// Target flags stay true until the matching Target setter runs (RA clears it before
        /// sending, Dec after a successful send). The Target getters throw while they are true, so
        /// an unset target is never read from the mount.
        /// </summary>
        bool mTargetDeclinationNotSet = true;
        bool mTargetRightAscensionNotSet = true;
        /// <summary>
        /// Cached mount identity: filled from the :GVP# reply in upper case on connect and reset on
        /// disconnect. SideOfPier compares it with "MAXMOUNT", so it also gates the pier-side and
        /// pulse-guide logic.
        /// </summary>
        string mName = "No Telescope";
        /// <summary>
        /// Helper used for the sexagesimal conversions between mount reply strings and doubles, and
        /// for the 100 ms polling waits.
        /// </summary>
        Util mUtil = new UtilClass();

        //
        // Constructor - Must be public for COM registration!
        //
        public Telescope()
        {
            m_AxisRates = new AxisRates[3];
            m_AxisRates[0] = new AxisRates(TelescopeAxes.axisPrimary);
            m_AxisRates[1] = new AxisRates(TelescopeAxes.axisSecondary);
            m_AxisRates[2] = new AxisRates(TelescopeAxes.axisTertiary);
            m_MaxMountTrackingRates = new TrackingRates();

            // The port setting lives in SharedResources and is shared by all instances, so only an
            // instance that finds it empty loads it from the ASCOM profile. Later instances reuse
            // whatever is already there, including a value set by SetupDialog.
            Profile P = new Profile();
            if (SharedResources.mPort == "")
            {
                SharedResources.mPort = P.GetValue("ASCOM.MaxMount.Telescope", "COM Port");
                if (SharedResources.mPort.Length == 0)
                {
                    /*
                     * see if we can guess the MaxMount's com port, take a stab at the last com port in the list 
                     * MaxMount currently uses for input a USB device which shows up as a virual com port
                     */
                    string[] portList = System.IO.Ports.SerialPort.GetPortNames();
                    // This picks the last port reported by the system and strips the first three
                    // characters ("COM"), leaving only the number for Convert.ToInt16 in
                    // Connected. If no ports are found, the port is left empty.
                    if (portList.Length > 0)
                    {
                        SharedResources.mPort = portList[portList.Length - 1].Substring(3);
                    }
                }
            }
            // The receive timeout is set on the shared serial object on every construction, before
            // any connect.
            SharedResources.SharedSerial.ReceiveTimeout = 2;
            // Each new instance starts unparked regardless of the mount's actual state, since
            // parking is tracked only in memory.
            this.AtPark = false;

            mTargetDeclinationNotSet = true;
            mTargetRightAscensionNotSet = true;

        }




        #region ITelescope Implementation

        /// <summary>
        /// Refuses while the in-memory park flag is set; otherwise sends the stop command :Q# with
        /// no reply expected. Any failure is replaced by a generic exception, so the original error
        /// detail is not passed on.
        /// </summary>
        public void AbortSlew()
        {
            if (mAtPark)
            {
                throw new System.Exception("Requested an abort slew when at Park");
            }
            try
            {
                CommandBlind(":Q#", false);
            }
            catch (System.Exception)
            {
                throw new System.Exception("Slew Abort Failed");
            }

        }

        /// <summary>
        /// Fixed German equatorial answer; the mount is not asked.
        /// </summary>
        public ASCOM.Interface.AlignmentModes AlignmentMode
        {
            get
            {
                return AlignmentModes.algGermanPolar;
            }
        }

        public double Altitude
        {
            get
            {
                string s = CommandString(":GA#", false);
                // An empty reply maps to 0 rather than an error, so a silent mount reads as
                // altitude 0.
                if (s.Length > 0)
                {
                    return mUtil.DMSToDegrees(s);
                }
                else
                {
                    return 0;
                }
            }
            set
            {
                // Formats degrees and minutes with the character of code 223 as the separator and
                // adds an explicit '+' for zero or positive values, then sends it as :Sa...#. The
                // boolean reply of CommandBool is not checked.
                char digitSign = System.Convert.ToChar(223);
                string s = mUtil.DegreesToDM(value, System.Convert.ToString(System.Convert.ToChar(223)));
                if (value >= 0)
                {
                    s = "+" + s;
                }
                CommandBool(":Sa" + s + "#", false);
                return;
            }

        }

        /// <summary>
        /// Aperture, focal length, refraction, guide rates, site elevation and settle time all
        /// throw not-implemented exceptions rather than returning defaults.
        /// </summary>
        public double ApertureArea
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("ApertureArea", false);
            }
        }

        public double ApertureDiameter
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("ApertureDiameter", false);
            }
        }

        public bool AtHome
        {
            get
            {
                return mAtHome;
            }
            set
            {
                mAtHome = value;
            }
        }

        public bool AtPark
        {
            get
            {
                return mAtPark;
            }
            set
            {
                mAtPark = value;
            }
        }

        /// <summary>
        /// Maps the axis enum onto the array built in the constructor; any value outside the three
        /// known axes yields null rather than an exception.
        /// </summary>
        public ASCOM.Interface.IAxisRates AxisRates(ASCOM.Interface.TelescopeAxes Axis)
        {

            switch (Axis)
            {
                case TelescopeAxes.axisPrimary:
                    return m_AxisRates[0];
                case TelescopeAxes.axisSecondary:
                    return m_AxisRates[1];
                case TelescopeAxes.axisTertiary:
                    return m_AxisRates[2];
                default:
                    return null;
            }
        }

        public double Azimuth
        {
            get
            {
                // Unlike Altitude, any failure here is rethrown as a generic "Azimuth Read failed"
                // exception.
                try
                {
                    string s = CommandString(":GZ#", false);
                    if (s.Length > 0)
                    {
                        return mUtil.DMSToDegrees(s);
                    }
                    else
                    {
                        return 0;
                    }
                }
                catch (System.Exception)
                {
                    throw new System.Exception("Azimuth Read failed");
                }
            }
            set
            {
                // The set path mirrors Altitude but sends :Sz; unlike the getter, its failures are
                // not wrapped.
                char digitSign = System.Convert.ToChar(223);
                string s = mUtil.DegreesToDM(value, System.Convert.ToString(System.Convert.ToChar(223)));
                if (value >= 0)
                {
                    s = "+" + s;
                }
                CommandBool(":Sz" + s + "#", false);
                return;
            }
        }

        /// <summary>
        /// The Can* answers are fixed and pair with the members below: FindHome, Park and the
        /// slew-to-coordinates methods are supported, while Unpark, the sync methods, MoveAxis and
        /// the rate and pier setters throw.
        /// </summary>
        public bool CanFindHome
        {
            get
            {
                return true;
            }
        }

        public bool CanMoveAxis(ASCOM.Interface.TelescopeAxes Axis)
        {
            return false;
        }

        public bool CanPark
        {
            get
            {
                return true;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                return false;
            }
        }

        public bool CanSetDeclinationRate
        {
            get
            {
                return false;
            }
        }

        public bool CanSetGuideRates
        {
            get
            {
                return false;
            }
        }

        public bool CanSetPark
        {
            get
            {
                return false;
            }
        }

        public bool CanSetPierSide
        {
            get
            {
                return false;
            }
        }

        public bool CanSetRightAscensionRate
        {
            get
            {
                return false;
            }
        }

        public bool CanSetTracking
        {
            get
            {
                return false;
            }
        }

        public bool CanSlew
        {
            get
            {
                return true;
            }
        }

        public bool CanSlewAltAz
        {
            get
            {
                return false;
            }
        }

        public bool CanSlewAltAzAsync
        {
            get
            {
                return false;
            }
        }

        public bool CanSlewAsync
        {
            get
            {
                return true;
            }
        }

        public bool CanSync
        {
            get
            {
                return false;
            }
        }

        public bool CanSyncAltAz
        {
            get
            {
                return false;
            }
        }

        public bool CanUnpark
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// All three Command methods ignore the Raw flag and pass the command text unchanged to the
        /// shared serial helpers. Callers must therefore include the leading ':' and trailing '#'
        /// themselves, as each call in this class does.
        /// </summary>
        public void CommandBlind(string Command, bool Raw)
        {
            SharedResources.CommandBlind(Command);
        }

        public bool CommandBool(string Command, bool Raw)
        {
            return SharedResources.CommandBool(Command);
        }

        public string CommandString(string Command, bool Raw)
        {
            return SharedResources.CommandString(Command);
        }

        public bool Connected
        {
            get
            {
                return SharedResources.SharedSerial.Connected;
            }
            set
            {
                // The port is reconfigured on every set, for connect and disconnect alike. The
                // port text must be a plain number, e.g. "5" from the constructor's guess; text
                // such as "COM5" makes Convert.ToInt16 throw, which lands in the catch below.
                try
                {
                    SharedResources.SharedSerial.Speed = ASCOM.Helper.PortSpeed.ps9600;
                    SharedResources.SharedSerial.Port = Convert.ToInt16(SharedResources.mPort);
                    // The flag is raised just before the actual connect, so a failure at or after
                    // this point shows a message box. Failures earlier, in the port conversion,
                    // show one only if the flag was still true from a previous call.
                    SharedResources.mShowNextConnectException = true;
                    SharedResources.SharedSerial.Connected = value;

                    if (value)
                    {
                        // After connecting, the length of the :GD# reply is checked, and :U# is
                        // sent once if it is shorter than 9 characters. The name is then read and
                        // upper-cased so that the exact comparison in SideOfPier works.
                        string telDescription = CommandString(":GD#", false);
                        if (telDescription.Length < 9)
                        {
                            CommandBlind(":U#", false);
                        }
                        mName = CommandString(":GVP#", false);
                        mName = mName.ToUpper();

                    }
                    else
                    {
                        mName = "No Telescope";
                    }

                }
                catch (System.Exception)
                {
                    // If SharedResources.mShowNextConnectException is true, then disconnect failed - show msg
                    if (SharedResources.mShowNextConnectException)
                    {
                        if (value)
                        {
                            System.Windows.Forms.MessageBox.Show("Attempt to connect to MaxMount on port " + SharedResources.mPort + " failed", "MaxMount",
                                System.Windows.Forms.MessageBoxButtons.OK,
                                System.Windows.Forms.MessageBoxIcon.Error);
                        }
                        else
                        {
                            System.Windows.Forms.MessageBox.Show("Attempt to disconnect from MaxMount on port " + SharedResources.mPort + " failed", "MaxMount",
                                System.Windows.Forms.MessageBoxButtons.OK,
                                System.Windows.Forms.MessageBoxIcon.Error);
                        }
                    }
                    // The setter never rethrows, so callers learn of a failure only by reading
                    // Connected afterwards. After a failure the flag is cleared, and the next call
                    // raises it again only if it gets past the port conversion.
                    SharedResources.mShowNextConnectException = false;
                }
            }
        }

        /// <summary>
        /// Connects on demand. It returns at once when already connected; otherwise it configures
        /// the port and goes through the Connected setter. Because that setter catches its own
        /// errors, the catch here only sees port conversion failures, and the final answer comes
        /// from the shared serial state.
        /// </summary>
        private bool isConnected2()
        {
            if (this.Connected)
            {
                return true;
            }
            try
            {
                SharedResources.SharedSerial.Speed = ASCOM.Helper.PortSpeed.ps9600;
                SharedResources.SharedSerial.Port = Convert.ToInt16(SharedResources.mPort);
                this.Connected = true;
            }
            catch (System.Exception)
            {
                // If SharedResources.mShowNextConnectException is true, then disconnect failed - show msg
                if (SharedResources.mShowNextConnectException)
                {
                    System.Windows.Forms.MessageBox.Show("Failed Connect to MaxMount on com port " + SharedResources.mPort, "MaxMount",
                        System.Windows.Forms.MessageBoxButtons.OK,
                        System.Windows.Forms.MessageBoxIcon.Error);
                    return false;
                }
            }
            return SharedResources.SharedSerial.Connected;

        }

        public double Declination
        {
            get
            {
                string s = CommandString(":GD#", false);
                // An empty reply reads as 0 degrees, as in the other coordinate getters.
                if (s.Length > 0)
                {
                    return mUtil.DMSToDegrees(s);
                }
                else
                {
                    return 0;
                }
            }
        }

        public double DeclinationRate
        {
            get
            {
                return 0.0;
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("DeclinationRate", true);
            }
        }

        public string Description
        {
            get
            {
                // Starts from a fixed placeholder, which is returned when not connected. When
                // connected, the result is Name followed by the replies to :GVN#, :GVD# and :GVT#.
                // Any failure while querying is rethrown as a generic exception rather than
                // falling back to the placeholder.
                String Description = "No Description Available";
                try
                {
                    if (Connected)
                    {
                        Description = Name;
                        Description = Description + "     " + "Rom " + CommandString(":GVN#", false);
                        Description = Description + "  " + CommandString(":GVD#", false);
                        Description = Description + " " + CommandString(":GVT#", false);
                    }

                }
                catch (Exception)
                {
                    throw new System.Exception("Failed getting description");
                }
                return Description;
            }
        }

        public ASCOM.Interface.PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            throw new ASCOM.MethodNotImplementedException("DestinationSideOfPier");
        }

        public bool DoesRefraction
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("DoesRefraction", true);
            }
        }

        public string DriverInfo
        {
            get
            {
                // Built from DriverVersion so that the two strings stay in step.
                return "MaxMount ASCOM Driver, Version " + DriverVersion + " " + "January 26, 2012" + ", Copyright (c) 2011-2012 Example Instruments Co.";
            }
        }

        public string DriverVersion
        {
            get
            {
                return "1.0.0.0";
            }
        }

        public ASCOM.Interface.EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                return ASCOM.Interface.EquatorialCoordinateType.equLocalTopocentric;
            }
        }

        public void FindHome()
        {
            // A parked mount gets a message box and a normal return, not an exception.
            if (AtPark)
            {
                System.Windows.Forms.MessageBox.Show("Telescope is parked, request to home has been cancelled");
                return;
            }

            // Starts the home search, then polls :h?# every 100 ms while the reply byte is '2'. A
            // final '0' throws, '1' shows a confirmation box, and any other byte returns without
            // comment.
            CommandBlind(":hF#", false);
            byte homingResult;
            while ((homingResult = SharedResources.CommandByte(":h?#")) == '2')
            {
                mUtil.WaitForMilliseconds(100);
            }

            if (homingResult==(byte)'0')
            {
                throw new System.Exception("Home Search Failed");
            }
            else
            {
                if (homingResult == (byte)'1' )
                {
                    System.Windows.Forms.MessageBox.Show("Home Search found");
                }
            }
            return;
        }

        public double FocalLength
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("FocalLength", false);
            }
        }

        public double GuideRateDeclination
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("GuideRateDeclination", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("GuideRateDeclination", true);
            }
        }

        public double GuideRateRightAscension
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("GuideRateRightAscension", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("GuideRateRightAscension", true);
            }
        }

        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                return 2;
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("IsPulseGuiding", false);
            }
        }
        public void MoveAxis(ASCOM.Interface.TelescopeAxes Axis, double Rate)
        {
            throw new ASCOM.MethodNotImplementedException("MoveAxis");
        }

        public string Name
        {
            get
            {
                // Returns the cached mName only while the shared serial reports a connection;
                // otherwise it returns the fixed default text.
                if (this.Connected)
                {
                    return mName;
                }
                else
                {
                    return "No Telescope";
                }
            }
        }

        public void Park()
        {
            // Calling Park when already parked does nothing. Otherwise it sends :hP# without
            // waiting for a reply, records the park in memory and then disconnects. Unpark throws,
            // so the flag clears only through the AtPark setter or a new instance.
            if (AtPark) return;
            CommandBlind(":hP#", false);
            this.AtPark = true;
            this.Connected = false;
            return;

        }

        public void PulseGuide(ASCOM.Interface.GuideDirections Direction, int Duration)
        {
            string s = ":Mg"; 
            // East and west are swapped when SideOfPier reports west, so on that side a guideEast
            // request sends the 'w' command. Reading SideOfPier queries the mount and throws
            // unless the cached name is MAXMOUNT, so this method needs a connected mount of that
            // name.
            bool isNormalPier = true;
            if (this.SideOfPier == PierSide.pierWest)
            {
                isNormalPier = false;
            }

            switch (Direction)
            {
                case GuideDirections.guideEast:
                    if (isNormalPier)
                    {
                        s += "e";
                    }
                    else
                    {
                        s += "w";
                    }
                    break;
                case GuideDirections.guideWest:
                    if (isNormalPier)
                    {
                        s += "w";
                    }
                    else
                    {
                        s += "e";
                    }
                    break;
                case GuideDirections.guideNorth:
                    s += "n";
                    break;
                case GuideDirections.guideSouth:
                    s += "s";
                    break;
                default:
                    throw new System.Exception("Bad Guide direction");
            }
            // Duration is in milliseconds and capped at 120000, and zero or negative durations
            // return before anything is sent. Example: guideNorth for 500 ms produces :Mgn500#,
            // and a request for 200000 ms is sent as 120000.
            int durationInMs=Duration;
            if (durationInMs > 120000)
            {
                durationInMs = 120000;
            }
            if (durationInMs <= 0)
            {
                return;
            }
            {
                s += durationInMs.ToString();
                s += "#";
                // The flag is set only around the send itself.
                mIsPulseGuiding = true;
                SharedResources.CommandBlind(s);
                mIsPulseGuiding = false;
            }
        }

        public double RightAscension
        {
            get
            {
                string rightAscension = CommandString(":GR#", false);
                if (rightAscension.Length > 0)
                {
                    // The reply is hours-minutes-seconds text converted to decimal hours; an empty
                    // reply gives 0.
                    return mUtil.HMSToHours(rightAscension);
                }
                else
                {
                    return 0;
                }
            }
        }

        public double RightAscensionRate
        {
            get
            {
                return 0.0;
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("RightAscensionRate", true);
            }
        }

        public void SetPark()
        {
            throw new ASCOM.MethodNotImplementedException("SetPark");
        }

        public void SetupDialog()
        {
            // Reloads the port from the profile, overwriting any in-memory value such as the
            // constructor's guess, and shows it in the form. Only on OK is the new port stored for
            // all instances and written back to the profile.
            TelescopeSetupDialogForm tl = new TelescopeSetupDialogForm();
            Profile P = new Profile();
            SharedResources.mPort = P.GetValue("ASCOM.MaxMount.Telescope", "COM Port");
            tl.port = SharedResources.mPort;
            if (tl.ShowDialog() == System.Windows.Forms.DialogResult.OK)
            {
                SharedResources.mPort = tl.port;
                P.WriteValue("ASCOM.MaxMount.Telescope", "COM Port", tl.port);
            }
        }

        public ASCOM.Interface.PierSide SideOfPier
        {
            get            
            {
                ASCOM.Interface.PierSide p = ASCOM.Interface.PierSide.pierUnknown;
                // Pier side is computed only for a mount whose cached name is exactly MAXMOUNT;
                // any other name, including the not-connected default, throws.
                if (mName == "MAXMOUNT")
                {
                    // The :Gm# reply is read as degrees (0 if empty), then compared against the
                    // hour angle computed below from sidereal time and right ascension.
                    string hourAngle=SharedResources.CommandString(":Gm#");
                    double hourAngleDegrees = 0;
                    if (hourAngle.Length > 0)
                    {
                        hourAngleDegrees = mUtil.DMSToDegrees(hourAngle);
                    }

                    // Hour angle in hours, wrapped into -12..12. Example: sidereal time 2 h and RA
                    // 22 h give -20, which becomes +4.
                    double hourAngleHours = SiderealTime - RightAscension;
                    if (hourAngleHours < -12)
                    {
                        hourAngleHours += 24;
                    }
                    if (hourAngleHours > 12)
                    {
                        hourAngleHours -= 24;
                    }
                    // East when the hour angle is negative and the mount angle is at least -90, or
                    // when the hour angle is zero or positive and the angle exceeds 90; otherwise
                    // west. Example: hour angle +4 with 120 gives east, and with 45 gives west.
                    if ( ( (hourAngleHours < 0) && (hourAngleDegrees >= -90)) ||
                       ( (hourAngleHours >= 0) && (hourAngleDegrees>90))
                       )
                    {
                        p=ASCOM.Interface.PierSide.pierEast;
                    }
                    else
                    {
                        p=ASCOM.Interface.PierSide.pierWest;
                    }
                }
                else
                {
                    throw new ASCOM.InvalidOperationException("Unknown side of pier");
                }
                return p;
            }
            set
            {
                // Writing is refused with InvalidOperationException, matching CanSetPierSide being
                // false.
                throw new ASCOM.InvalidOperationException("SideOfPier");
            }
        }

        public double SiderealTime
        {
            get
            {
                // The reply is parsed as hours without the empty check used by the coordinate
                // getters.
                string sidereal=CommandString(":GS#",false);
                double s = mUtil.HMSToHours(sidereal);
                return s;
            }
        }

        public double SiteElevation
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("SiteElevation", true);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("SiteElevation", true);
            }
        }

        public double SiteLatitude
        {
            get
            {
                double degrees = mUtil.DMSToDegrees(CommandString(":Gt#", false));
                return degrees;
            }
            set
            {
                // The range is checked before formatting. A valid value goes out as :St, an
                // explicit '+' for zero or north, then degrees and minutes with the character of
                // code 223 between them.
                if ((value < -90) || (value > 90))
                {
                    throw new ASCOM.InvalidValueException("Site Latitude out of range");
                }
                char digitSign = System.Convert.ToChar(223);
                string s = mUtil.DegreesToDM(value, System.Convert.ToString(System.Convert.ToChar(223)));
                if (value >= 0)
                {
                    s = "+" + s;
                }
                CommandBool(":St" + s + "#", false);
                return;
            }
        }

        public double SiteLongitude
        {
            get
            {
                string degrees = CommandString(":Gg#", false);
                
                // MaxMount represents negative longitudes as "+xxx" or "0xxx", where ASCOM as "-xxx"
                switch (degrees[0])
                {
                    // Examples: a reply starting "+075" is read as "-075", "-010" as "+010", and
                    // an unsigned "075" as "-075"; any other first character is passed on
                    // unchanged. An empty reply makes the first-character test throw.
                    case '+':
                        degrees = '-' + degrees.Substring(1);
                        break;
                    case '-':
                        degrees = '+' + degrees.Substring(1);
                        break;
                    case '0':
                    case '1':
                    case '2':
                    case '3':
                    case '4':
                    case '5':
                    case '6':
                    case '7':
                    case '8':
                    case '9':
                        degrees = '-' + degrees;
                        break;
                    default:
                        break;
                }
                
                double d = mUtil.DMSToDegrees(degrees);
                
                return d;
            }
            set
            {
                if ((value < -180) || (value > 180))
                {
                    throw new ASCOM.InvalidValueException("Site Longitude out of range");
                }
                char digitSign = System.Convert.ToChar(223);
                // The setter reverses the same convention by flipping the sign first. So 75.5
                // becomes -75.5 and gets no '+', while -75.5 becomes 75.5 and is sent with '+'.
                value = -value;

                string s = mUtil.DegreesToDM(value, System.Convert.ToString(System.Convert.ToChar(223)));
                if (value >= 0)
                {
                    s = "+" + s;
                }
                CommandBool(":Sg" + s + "#", false);
                return;
            }
        }

        public short SlewSettleTime
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("SlewSettleTime", false);
            }
            set
            {
                throw new ASCOM.PropertyNotImplementedException("SlewSettleTime", true);
            }
        }

        public void SlewToAltAz(double az, double alt)
        {
            // Capability is checked first; since CanSlewAltAz returns false, the call throws
            // before any command goes out.
            if (!CanSlewAltAz)
            {
                throw new System.Exception("Cannot Slew Alt Az");
            }

            // Any failure during the async start or the polling is replaced by a generic
            // exception.
            try
            {
                SlewToAltAzAsync(az, alt);
                while (this.Slewing)
                {
                    mUtil.WaitForMilliseconds(100);
                }
            }
            catch (System.Exception)
            {
                throw new System.Exception("Alt Az Slew failed");
            }
        }

        public void SlewToAltAzAsync(double az, double alt)
        {
            if (!CanSlewAltAzAsync)
            {
                throw new ASCOM.InvalidOperationException("Cannot Slew Alt Az Async");
            }

            // Azimuth and altitude are set before the :MA# slew command, and the reply is not
            // checked.
            this.Azimuth = az;
            this.Altitude = alt;
            CommandBool(":MA#", false);
            return;

        }

        public void SlewToCoordinates(double r, double d)
        {
            // The async start runs outside the try, so its errors, including a rejected slew,
            // reach the caller unchanged. Only failures while polling Slewing every 100 ms become
            // "Slew failed".
            SlewToCoordinatesAsync(r, d);
            try
            {
                while (this.Slewing)
                {
                    mUtil.WaitForMilliseconds(100);
                }
            }
            catch (System.Exception)
            {
                throw new ASCOM.InvalidOperationException("Slew failed");
            }
        }

        public void SlewToCoordinatesAsync(double r, double d)
        {

            //
            // normalize Right ascension according to help
            //
            int multiplier;
            // Brings RA into 0..24 hours. Examples: 25.5 gives multiplier 1 and then 1.5; -1 gives
            // multiplier 0 (the cast truncates toward zero) and then 23; exactly 24 gives 0.
            multiplier = (int)(r / 24.0);
            r -= (multiplier * 24.0);
            if (r >= 24.0)
            {
                r -= 24.0;
            }
            if (r < 0)
            {
                r += 24.0;
            }

            // RA is set before Dec. Both setters send to the mount immediately, and if either
            // fails it throws before the slew is started.
            this.TargetRightAscension = r;
            this.TargetDeclination=d;

            this.SlewToTargetAsync(); 

        }

        public void SlewToTarget()
        {
            // Same start-then-poll pattern as SlewToCoordinates, using the target the mount
            // currently holds.
            SlewToTargetAsync();
            try
            {
                while (this.Slewing)
                {
                    mUtil.WaitForMilliseconds(100);
                }
            }
            catch (System.Exception)
            {
                throw new ASCOM.InvalidOperationException("Slew failed");
            }
        }

        public void SlewToTargetAsync()
        {
            // A reply of '0' means the slew started. Any other byte is followed by an error text,
            // which is read and discarded so that it does not pollute the next reply. An exception
            // is then raised.
            byte r = SharedResources.CommandByte(":MS#");
            char returnCharacter = System.Convert.ToChar(r);
            switch (returnCharacter)
            {
                //0 = Slewing
                case '0':
                    break;
                default:
                    SharedResources.readString();
                    throw new ASCOM.InvalidOperationException("Slew rejected by mount");
            }
        }

        public bool Slewing
        {
            get
            {
                string mStatus;
                // Any non-empty reply to :D# counts as slewing, and an empty reply means stopped.
                // The polling loops in the slew methods end only when this reply becomes empty.
                mStatus = SharedResources.CommandString(":D#");
                if (mStatus.Length > 0)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }
 
        /// <summary>
        /// The sync methods all refuse with InvalidOperationException, consistent with CanSync and
        /// CanSyncAltAz being false.
        /// </summary>
        public void SyncToAltAz(double Azimuth, double Altitude)
        {
            throw new ASCOM.InvalidOperationException("SyncToAltAz");
        }

        public void SyncToCoordinates(double RightAscension, double Declination)
        {
            throw new ASCOM.InvalidOperationException("SyncToCoordinates");
        }

        public void SyncToTarget()
        {
            throw new ASCOM.InvalidOperationException("SyncToTarget");
        }

        public double TargetDeclination
        {
            get 
            {
                // The getter reads the target back from the mount with :Gd#, but only after this
                // instance has set one; an empty reply gives 0.
                if (mTargetDeclinationNotSet)
                {
                    throw new ASCOM.InvalidValueException("Target Declination was not set before a Target Declination read");
                }
                string s = CommandString(":Gd#", false);
                if (s.Length > 0)
                {
                    return mUtil.DMSToDegrees(s);
                }
                else
                {
                    return 0;
                }
            }
            set 
            {
                try
                {
                    // The range check throws inside the try, so an out-of-range value also
                    // surfaces as the generic "Attempt to set" exception. Valid values are sent as
                    // degrees, minutes and seconds with an explicit '+' for zero and above.
                    if ((value < -90) || (value > 90))
                    {
                        throw new ASCOM.InvalidValueException("Target Declination out of range");
                    }
                    char digitSign = System.Convert.ToChar(223);
                    string s = mUtil.DegreesToDMS(value, System.Convert.ToString(System.Convert.ToChar(223)));
                    if (value >= 0)
                    {
                        s = "+" + s;
                    }
                    // The value sent is written to the trace output on every set.
                    System.Diagnostics.Trace.WriteLine("Set Target Declination  " + s);
                    CommandBool(":Sd" + s + "#", false);
                    // Cleared only after the command returns, so a failed send leaves the getter
                    // locked.
                    mTargetDeclinationNotSet = false;
                }
                catch (System.Exception)
                {
                    throw new System.Exception("Attempt to set Target Declination Failed");
                }
            }
        }

        public double TargetRightAscension
        {
            get 
            {
                if (mTargetRightAscensionNotSet)
                {
                    throw new ASCOM.InvalidValueException("Target Right Ascension was not set before a Target Right Ascension read");
                }
                string s = CommandString(":Gr#", false);
                if (s.Length > 0)
                {
                    return mUtil.HMSToHours(s);
                }
                else
                {
                    return 0;
                }
            }
            set 
            {
                try
                {
                    // Accepts 0 to 24 inclusive; values passed in by SlewToCoordinatesAsync always
                    // lie below 24 after its normalization.
                    if ((value < 0) || (value > 24))
                    {
                        throw new ASCOM.InvalidValueException("Target Right Ascension out of range");
                    }
                    // The flag is cleared before formatting and sending, so it stays cleared even
                    // if the send fails.
                    mTargetRightAscensionNotSet = false;
                    string s = mUtil.HoursToHMS(value);
                    CommandBool(":Sr" + s + "#", false);
                }
                catch (System.Exception)
                {
                    throw new System.Exception("Attempt to set Target Right Ascension Failed");
                }
            }
        }

        public bool Tracking
        {
            // Reports tracking as always on; setting it throws, matching CanSetTracking being
            // false.
            get 
            {
                /*
                 * do not know if tracking can be stopped...
                 */
                return true;
            }
            set
            {
                throw new ASCOM.MethodNotImplementedException("Tracking");
            }
        }

        public ASCOM.Interface.DriveRates TrackingRate
        {
            // Reading the rate queries the mount's tracking frequency, so it needs a connected
            // mount that answers :GT#.
            get
            {
                /*
                 * only handled sidereal
                 */
                double f = trackingFrequency;
                if (f == 60.1)
                {
                    return DriveRates.driveSidereal;
                }
                else
                {
                    return DriveRates.driveSidereal;
                }
            }
            set
            {
                /*
                 * only handles sidereal; therefore do not set if the requested value is not sidereal
                 */
                if (value == DriveRates.driveSidereal)
                { 
                    // Sidereal is written as 60.1 through the private frequency setter; any other
                    // requested rate is ignored without an error.
                    trackingFrequency=60.1;
                }
            }
        }

        public ASCOM.Interface.ITrackingRates TrackingRates
        {
            get
            {
                return m_MaxMountTrackingRates;
            }
        }

        public DateTime UTCDate
        {
            get 
            {
                DateTime l;
                // Joins the :GC# date and :GL# time with two spaces and parses them with
                // DateTime.Parse under the current culture. It then adds the :GG# reply as a
                // number of hours; for example, a :GG# reply of 5 moves the parsed time forward 5
                // hours.
                l = DateTime.Parse(CommandString(":GC#",false)+"  "+CommandString(":GL#",false)) + TimeSpan.FromHours(System.Convert.ToDouble(CommandString(":GG#",false)));
                return l;
            }
            set 
            {
                throw new ASCOM.PropertyNotImplementedException("UTCDate", true);
            }
        }

        public void Unpark()
        {
            throw new ASCOM.MethodNotImplementedException("Unpark");
        }

        private double trackingFrequency
        {
            get 
            { 
                string s="";
                try
                {
                    s = CommandString(":GT#",false);
                }
                catch (Exception)
                {
                    throw new System.Exception("Bad Tracking Frequency reported");
                }
                if (s[0] == '+')
                {
                    s = s.Substring(1);
                }
                return System.Convert.ToDouble(s);
            }
            set 
            {
                // Formatted with at least three integer digits and one decimal, so 60.1 goes out
                // as :ST060.1#. The returned byte is not inspected; only an exception from the
                // send produces the message box and the rethrow.
                string s=String.Format("{0:000.0}",value);
                try
                {
                    byte b = SharedResources.CommandByte(":ST" + s + "#");
                }
                catch (Exception)
                {
                    System.Windows.Forms.MessageBox.Show("Could not set tracking frequency " + value + " " + s);
                    throw new System.Exception("Could not set tracking frequency " + value);
                }
            }
        }
        #endregion


    }

    /// <summary>
    /// Plain minimum/maximum pair for one axis rate range. Both bounds stay publicly settable after
    /// construction, while creation is limited to this assembly.
    /// </summary>
    [Guid("07533c35-1264-4ca6-a1bb-a54b2a3d0d5c")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Rate : IRate
    {
        private double m_dMaximum;
        private double m_dMinimum;

        internal Rate(double Minimum, double Maximum)
        {
            m_dMaximum = Maximum;
            m_dMinimum = Minimum;
        }

        public double Maximum
        {
            get
            {
                return m_dMaximum;
            }
            set
            {
                m_dMaximum = value;
            }
        }
        public double Minimum
        {
            get
            {
                return m_dMinimum;
            }
            set
            {
                m_dMinimum = value;
            }
        }
    }

    /// <summary>
    /// Exposes a fixed list of rate ranges for one axis, built in the constructor. Each of the
    /// three known axes gets a single range with maximum 4.0 and minimum 0.1, 0.2 or 0.4 for
    /// primary, secondary and tertiary respectively.
    /// </summary>
    [Guid("cc82d9a1-7d70-4b21-9bc7-af4695184bcd")]
    [ClassInterface(ClassInterfaceType.None)]
    public class AxisRates : IAxisRates, System.Collections.IEnumerable
    {
        private TelescopeAxes m_Axis;
        private Rate[] m_Rates;

        internal AxisRates(TelescopeAxes Axis)
        {
            m_Axis = Axis;
            switch (Axis)
            {
                // The default case is written first but matches only values other than the three
                // axes; for those, m_Rates is left null.
                default: 
                        break;
                case TelescopeAxes.axisPrimary:
                    m_Rates = new Rate[1] { new Rate(0.1, 4.0) };
                    break;
                case TelescopeAxes.axisSecondary:
                    m_Rates = new Rate[1] { new Rate(0.2, 4.0) };
                    break;
                case TelescopeAxes.axisTertiary:
                    m_Rates = new Rate[1] { new Rate(0.4, 4.0) };
                    break;
            }
        }

        public int Count
        {
            get { return m_Rates.Length; }
        }

        public System.Collections.IEnumerator GetEnumerator()
        {
            // Enumerates the underlying array directly in zero-based order, so foreach and the
            // indexer see the same ranges.
            return m_Rates.GetEnumerator();
        }

        public IRate this[int Index]
        {
            // Example: this[1] returns the single range stored at array index 0, while this[0]
            // falls outside the array.
            get { return m_Rates[Index - 1]; } 	// 1-based
        }

    }

}
