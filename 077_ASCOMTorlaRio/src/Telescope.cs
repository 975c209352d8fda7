/*
 * Exposes a telescope mount to ASCOM clients over COM. Telescope implements ITelescopeV3 by
 * forwarding almost every member to the static TelescopeHardware class, which holds the mount
 * state and writes the log. Each Telescope instance gets an id when it is constructed and passes
 * that id to TelescopeHardware.SetConnected whenever its connection changes. AxisRates and
 * TrackingRates are the 1-based rate collections that the interface hands back, and a new one is
 * built on each request. SetupDialogFormDriver is a modal form that only shows a tip, and it picks
 * the tip's language from the installed UI culture, as MoveAxis does for its park error.
 */
using System;
using System.Collections;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.Drawing;
using ASCOM;
using ASCOM.DeviceInterface;
using System.Windows.Forms;
using System.Reflection;
using System.Globalization;
using static ASCOM.TorlaRio.TelescopeHardware;

namespace ASCOM.TorlaRio
{
    /// <summary>
    /// COM-creatable driver class; with ClassInterfaceType.None, clients reach it only through its
    /// implemented interfaces. The only state it holds itself is its id, driver ID and language.
    /// Every other value is read from or written to TelescopeHardware members, so a change made
    /// through one instance is seen by all of them.
    /// </summary>
    [Guid("452ffb3e-b625-4f1b-abb9-f99408ee0596")]
    [ProgId("ASCOM.TorlaRio.Telescope")]
    [ServedClassName("ZALDETIA Mount")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ReferenceCountedObjectBase, ITelescopeV3
    {
        /// <summary>
        /// Set from GetId in the constructor and passed to SetConnected. It stays 0 if an earlier
        /// constructor step throws, because the constructor catches that exception.
        /// </summary>
        private long objectId;

        /// <summary>
        /// Lowercased name of the OS installed UI culture, not the thread culture; for example
        /// "zh-CN" becomes "zh-cn". Only that exact value selects the Chinese messages in MoveAxis,
        /// so "zh-TW" or "en-US" get English.
        /// </summary>
        private string Lang = CultureInfo.InstalledUICulture.Name.ToLower();
        /// <summary>
        /// driver ID
        /// </summary>
        private string driverID = "ASCOM.TorlaRio.Telescope";

        /// <summary>
        /// Logs the version first, then replaces the literal driverID with the ProgId generated for
        /// this type, which comes from its ProgId attribute. It then fetches the instance id and
        /// logs the host paths. Any exception is shown in a message box instead of being thrown, so
        /// COM activation still returns an object, possibly with objectId still 0.
        /// </summary>
        public Telescope()
        {
            try
            {
                WriteToLog("DriverVersion", DriverVersion);
                driverID = Marshal.GenerateProgIdForType(GetType());
                objectId = GetId();
                WriteToLog("New connection", "Instance ID: " + objectId + ", Driver ID: " + driverID);
                // MainModule.FileName is the image of the host process and ExecutablePath is the
                // WinForms application path; logging both records which executable is hosting the
                // driver.
                string moduleName = Process.GetCurrentProcess().MainModule.FileName, executablePath = Application.ExecutablePath;
                WriteToLog("ModuleName", moduleName);
                WriteToLog("ExecutablePath", executablePath);
            }
            catch (Exception ex)
            {
                MessageBox.Show("Telescope New: " + ex.ToString());
            }
        }

        //
        // PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION
        //

        #region Common properties and methods.

        public void SetupDialog()
        {
            // DriverActions is told before the form opens and again after ShowDialog returns. The
            // close notice therefore depends on the modal loop ending normally.
            DriverActions(DRIVER_ACTIONS.SETUPDIALOG,"");

            using (SetupDialogFormDriver F = new SetupDialogFormDriver())
            {
                F.BringToFront();
                // TopMost keeps the dialog above the client's windows, and ShowDialog blocks this
                // call until the user closes the form.
                F.TopMost = true;
                var result = F.ShowDialog();
            }
            DriverActions(DRIVER_ACTIONS.SETUPDIALOG_CLOSE,"");
        }

        /// <summary>
        /// Returns a new empty list on every call, which tells clients there are no custom actions;
        /// Action below rejects every name.
        /// </summary>
        public ArrayList SupportedActions
        {
            get {
                WriteToLog("SupportedActions Get","Returning empty arraylist");
                return new ArrayList();
            }
        }

        /// <summary>
        /// Logs the requested name and parameters, then always throws
        /// ActionNotImplementedException, whatever the input, including null.
        /// </summary>
        public string Action(string actionName, string actionParameters)
        {
            string strLog = string.Format("Action {0}, parameters {1} not implemented", actionName, actionParameters);
            WriteToLog("Action", strLog);
            throw new ASCOM.ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
        }

        /// <summary>
        /// All three raw command methods throw MethodNotImplementedException without logging, so no
        /// text ever reaches the mount through them.
        /// </summary>
        public void CommandBlind(string Command, bool Raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string Command, bool Raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string Command, bool Raw)
        {
            throw new ASCOM.MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Only writes a log line; the shared connection state in TelescopeHardware is left as it
        /// is.
        /// </summary>
        public void Dispose()
        {
            WriteToLog("Telescope", "Dispose");
        }

        public bool Connected
        {
            get
            {
                // Reports the shared hardware flag, so every instance reads the same value no
                // matter which one connected.
                return TelescopeHardware.Connected;
            }
            set
            {
                // DriverActions gets "true" or "false", because bool.ToString gives "True"/"False"
                // and the call lowercases it. After that, this instance's id and the value go to
                // SetConnected.
                DriverActions(DRIVER_ACTIONS.CONNECT,value.ToString().ToLower());
                TelescopeHardware.SetConnected(objectId, value);
            }
        }

        public string Description
        {
            get {
                return "ZALDETIA Mount";
            }
        }

        public string DriverInfo
        {
            get
            {
                // Full assembly display name: simple name, version, culture and public key token,
                // logged on each read.
                string fullName = Assembly.GetExecutingAssembly().FullName;
                WriteToLog("DriverInfo", fullName);
                return fullName;
               
            }
        }

        public string DriverVersion
        {
            get
            {
                // Get our own assembly
                System.Reflection.Assembly myAssembly = System.Reflection.Assembly.GetExecutingAssembly();
                // Get the version information
                string myVersion = myAssembly.GetName().Version.ToString();
                WriteToLog("DriverVersion", myVersion);
                return myVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                WriteToLog("InterfaceVersion Get", "3");
                // Parses the string "3" into the short 3, the ITelescopeV3 interface version.
                return Convert.ToInt16("3");
            }
        }

        public string Name
        {
            get
            {
                return "ZALDETIA Mount";
            }
        }

        #endregion

        #region ITelescope Implementation
        /// <summary>
        /// Most members from here on pass straight to TelescopeHardware. Apart from the park check
        /// in MoveAxis and the flag set in Park, this class adds no connection or range checks of
        /// its own.
        /// </summary>
        public void AbortSlew()
        {
            TelescopeHardware.AbortSlew();
        }

        public AlignmentModes AlignmentMode
        {
            get
            {
                return TelescopeHardware.AlignmentMode;
            }
        }

        public double Altitude
        {
            get
            {
                return TelescopeHardware.Altitude;
            }
        }

        public double ApertureArea
        {
            get
            {
                return TelescopeHardware.ApertureArea;
            }
        }

        public double ApertureDiameter
        {
            get
            {
                return TelescopeHardware.ApertureDiameter;
            }
        }

        public Boolean AtHome
        {
            get
            {
                return TelescopeHardware.AtHome;
            }
        }

        public Boolean AtPark
        {
            get
            {
                return TelescopeHardware.AtPark;
            }
        }

        /// <summary>
        /// Builds three new AxisRates on every call and returns the one for the requested axis,
        /// logging it first. An axis value outside the three enum members falls through to the
        /// tertiary entry, which holds no rates.
        /// </summary>
        public IAxisRates AxisRates(TelescopeAxes Axis)
        {
            WriteToLog("AxisRates Get", Axis.ToString());
            // don't worry about 'Axis' being out of range, the client is required to get this right.
            AxisRates[] rates = new AxisRates[]
            {
                new AxisRates(TelescopeAxes.axisPrimary),
                new AxisRates(TelescopeAxes.axisSecondary),
                new AxisRates(TelescopeAxes.axisTertiary),
            };

            switch (Axis)
            {
                case TelescopeAxes.axisPrimary:
                    WriteToLog("AxisRates",rates[0].ToString());
                    return rates[0];
                case TelescopeAxes.axisSecondary:
                    WriteToLog("AxisRates", rates[1].ToString());
                    return rates[1];
                case TelescopeAxes.axisTertiary:
                    WriteToLog("AxisRates", rates[2].ToString());
                    return rates[2];
            }
            WriteToLog("AxisRates", rates[2].ToString());
            return rates[2];
        }

        public double Azimuth
        {
            get
            {
                return TelescopeHardware.Azimuth;
            }
        }

        public Boolean CanFindHome
        {
            get
            {
                return TelescopeHardware.CanFindHome;
            }
        }

        /// <summary>
        /// The answer comes from the hardware layer, while the rates come from the fixed tables in
        /// AxisRates: a range exists only for the primary and secondary axes.
        /// </summary>
        public Boolean CanMoveAxis(TelescopeAxes Axis)
        {
            return TelescopeHardware.CanMoveAxis(Axis);
        }

        public Boolean CanPark
        {
            get
            {
                return TelescopeHardware.CanPark;
            }
        }

        public Boolean CanPulseGuide
        {
            get
            {
                return TelescopeHardware.CanPulseGuide;
            }
        }

        public Boolean CanSetDeclinationRate
        {
                get
                {
                    return TelescopeHardware.CanSetDeclinationRate;
                }
        }

        public Boolean CanSetGuideRates
        {
                get
                {
                    return TelescopeHardware.CanSetGuideRates;
                }
        }

        public Boolean CanSetPark
        {
                get
                {
                    return TelescopeHardware.CanSetPark;
                }
        }

        public Boolean CanSetPierSide
        {
                get
                {
                    return TelescopeHardware.CanSetPierSide;
                }
        }

        public Boolean CanSetRightAscensionRate
        {
                get
                {
                    return TelescopeHardware.CanSetRightAscensionRate;
                }
        }

        public Boolean CanSetTracking
        {
                get
                {
                    return TelescopeHardware.CanSetTracking;
                }
        }

        public Boolean CanSlew
        {
                get
                {
                    return TelescopeHardware.CanSlew;
                }
        }

        public Boolean CanSlewAltAz
        {
                get
                {
                    return TelescopeHardware.CanSlewAltAz;
                }
        }

        public Boolean CanSlewAltAzAsync
        {
                get
                {
                    return TelescopeHardware.CanSlewAltAzAsync;
                }
        }

        public Boolean CanSlewAsync
        {
                get
                {
                    return TelescopeHardware.CanSlewAsync;
                }
        }

        public Boolean CanSync
        {
                get
                {
                    return TelescopeHardware.CanSync;
                }
        }

        public Boolean CanSyncAltAz
        {
            get
            {
                return TelescopeHardware.CanSyncAltAz;
            }
        }

        public Boolean CanUnpark
        {
            get
            {
                return TelescopeHardware.CanUnpark;
            }
        }

        public double Declination
        {
            // See http://en.wikipedia.org/wiki/Declination
            get
            {
                return TelescopeHardware.Declination;
            }
        }

        public double DeclinationRate
        {
            get
            {
                return TelescopeHardware.DeclinationRate;
            }
            set
            {
                TelescopeHardware.DeclinationRate = value;
            }
        }

        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            return TelescopeHardware.DestinationSideOfPier(RightAscension, Declination);
        }

        public Boolean DoesRefraction
        {
            get
            {
                return TelescopeHardware.DoesRefraction;
            }
            set
            {
                TelescopeHardware.DoesRefraction = value;
            }
        }

        public EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                return TelescopeHardware.EquatorialSystem;
            }
        }

        public void FindHome()
        {
            TelescopeHardware.FindHome();
        }

        public double FocalLength
        {
            get
            {
                return TelescopeHardware.FocalLength;
            }
        }

        public double GuideRateDeclination
        {
            get
            {
                return TelescopeHardware.GuideRateDeclination;
            }
            set
            {
                TelescopeHardware.GuideRateDeclination = value;
            }
        }

        public double GuideRateRightAscension
        {
            get
            {
                return TelescopeHardware.GuideRateRightAscension;
            }
            set
            {
                TelescopeHardware.GuideRateRightAscension = value;
            }
        }

        public Boolean IsPulseGuiding
        {
            get
            {
                return TelescopeHardware.IsPulseGuiding;
            }
        }

        public void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            // While TelescopeHardware.isPark is true, nothing reaches the hardware and the call
            // throws a DriverException with code 0. The message is Chinese when Lang is "zh-cn"
            // and English otherwise.
            if (TelescopeHardware.isPark)
            {
                if (Lang == "zh-cn")
                {
                    throw new ASCOM.DriverException("当前处于Park状态，不能移动", 0);
                }
                else
                {
                    throw new ASCOM.DriverException("The device is in the Park state and cannot be moved", 0);
                }
            }
            else
            {
                TelescopeHardware.MoveAxis(Axis, Rate);
            }
        }

        /// <summary>
        /// isPark is set only after TelescopeHardware.Park returns; if Park throws, the flag keeps
        /// its old value and MoveAxis is still allowed.
        /// </summary>
        public void Park()
        {
            TelescopeHardware.Park();
            TelescopeHardware.isPark = true;
        }

        public void PulseGuide(GuideDirections Direction, int Duration)
        {
            TelescopeHardware.PulseGuide(Direction, Duration);
        }

        public double RightAscension
        {
            // See http://en.wikipedia.org/wiki/Right_ascension
            get
            {
                return TelescopeHardware.RightAscension;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                return TelescopeHardware.RightAscensionRate;
            }
            set
            {
                TelescopeHardware.RightAscensionRate = value;
            }
        }

        public void SetPark()
        {
            TelescopeHardware.SetPark();
        }

        public PierSide SideOfPier // Only for German Equatorial mounts
        {
            get
            {
                return TelescopeHardware.SideOfPier;
            }
            set
            {
                TelescopeHardware.SideOfPier = value;
            }
        }

        // siderealTime is in units of hours
        public double SiderealTime
        {
            // See http://en.wikipedia.org/wiki/Sidereal_time
            get
            {
                return TelescopeHardware.SiderealTime;
            }
        }

        public double SiteElevation
        {
            // See http://en.wikipedia.org/wiki/Height_above_sea_level
            get
            {
                return TelescopeHardware.SiteElevation;
            }
            set
            {
                TelescopeHardware.SiteElevation = value;
            }
        }

        public double SiteLatitude
        {
            // See http://en.wikipedia.org/wiki/Latitude
            get
            {
                return TelescopeHardware.SiteLatitude;
            }
            set
            {
                TelescopeHardware.SiteLatitude = value;
            }
        }

        public double SiteLongitude
        {
            // See http://en.wikipedia.org/wiki/Longitude
            get
            {
                return TelescopeHardware.SiteLongitude;
            }
            set
            {
                TelescopeHardware.SiteLongitude = value;
            }
        }

        public short SlewSettleTime
        {
            get
            {
                return TelescopeHardware.SlewSettleTime;
            }
            set
            {
                TelescopeHardware.SlewSettleTime = value;
            }
        }

        public void SlewToAltAz(double Azimuth, double Altitude)
        {
            TelescopeHardware.SlewToAltAz(Azimuth, Altitude);
        }

        public void SlewToAltAzAsync(double Azimuth, double Altitude)
        {
            TelescopeHardware.SlewToAltAzAsync(Azimuth, Altitude);
        }

        public void SlewToCoordinates(double RightAscension, double Declination)
        {
            TelescopeHardware.SlewToCoordinates(RightAscension, Declination);
        }

        public void SlewToCoordinatesAsync(double RightAscension, double Declination)
        {
            TelescopeHardware.SlewToCoordinatesAsync(RightAscension, Declination);
        }

        public void SlewToTarget()
        {
            TelescopeHardware.SlewToTarget();
        }

        public void SlewToTargetAsync()
        {
            TelescopeHardware.SlewToTargetAsync();
        }

        public Boolean Slewing
        {
            get
            {
                return TelescopeHardware.Slewing;
            }
        }

        public void SyncToAltAz(double Azimuth, double Altitude)
        {
            TelescopeHardware.SyncToAltAz(Azimuth, Altitude);
        }

        public void SyncToCoordinates(double RightAscension, double Declination)
        {
            TelescopeHardware.SyncToCoordinates(RightAscension, Declination);
        }

        public void SyncToTarget()
        {
            TelescopeHardware.SyncToTarget();
        }

        public double TargetDeclination
        {
            // See http://en.wikipedia.org/wiki/Declination
            get
            {
                return TelescopeHardware.TargetDeclination;
            }
            set
            {
                TelescopeHardware.TargetDeclination = value;
            }
        }

        public double TargetRightAscension
        {

            // See http://en.wikipedia.org/wiki/Right_ascension
            get
            {
                return TelescopeHardware.TargetRightAscension;
            }
            set
            {
                TelescopeHardware.TargetRightAscension = value;
            }
        }

        public Boolean Tracking
        {
            get
            {
                return TelescopeHardware.Tracking;
            }
            set
            {
                TelescopeHardware.Tracking = value;
            }
        }

        public DriveRates TrackingRate
        {
            get
            {
                return TelescopeHardware.TrackingRate;
            }
            set
            {
                TelescopeHardware.TrackingRate = value;
            }
        }

        public ITrackingRates TrackingRates
        {
            get
            {
                WriteToLog("TrackingRates Get", "");
                // Creates a TrackingRates holding sidereal, lunar and solar, walks it once only to
                // log each rate, and returns that same object; walking the array does not change
                // it.
                ITrackingRates trackingRates = new TrackingRates();
                foreach(DriveRates driveRate in trackingRates)
                {
                    WriteToLog("TrackingRates", driveRate.ToString());
                }
                return trackingRates;
            }
        }

        public DateTime UTCDate
        {
            get
            {
                return TelescopeHardware.UTCDate;
            }
            set
            {
                TelescopeHardware.UTCDate = value;
            }
        }

        public void Unpark()
        {
            TelescopeHardware.Unpark();
        }

        #endregion

        #region Private properties and methods

        /// <summary>
        /// Reads the same shared flag as Connected. CheckConnected throws NotConnectedException
        /// with the caller's message whenever that flag is false.
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return TelescopeHardware.Connected;
            }
        }

        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        internal void WriteToLog(string strToDo, string strLog)
        {
            // All logging from this class goes through TelescopeHardware.WriteToLog, so the log
            // format and destination are decided there.
            TelescopeHardware.WriteToLog(strToDo, strLog);
        }
        #endregion
    }

    #region This Supporting class library

    /// <summary>
    /// COM-visible collection of the allowed rate ranges for one axis, as returned by
    /// Telescope.AxisRates.
    /// </summary>
    [Guid("3092E2FE-3175-4351-8A21-87B183CC0CB5")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class AxisRates : IAxisRates, IEnumerable
    {
        private TelescopeAxes axis;

        /// <summary>
        /// Set once in the constructor according to the axis and never replaced.
        /// </summary>
        private readonly Rate[] rates;

        internal AxisRates(TelescopeAxes axis)
        {
            this.axis = axis;
            // The primary and secondary axes each get one Rate from 0.0 to 360 * 1 / 60.0. The
            // integer product 360 is divided by 60.0, giving 6.0, in the degrees-per-second units
            // IRate uses. The tertiary axis gets an empty array.
            switch (axis)
            {
                case TelescopeAxes.axisPrimary:
                    rates = new Rate[] { new Rate(0.0, 360 * 1 / 60.0)};
                    break;
                case TelescopeAxes.axisSecondary:
                    rates = new Rate[] { new Rate(0.0, 360 * 1 / 60.0) };
                    break;
                case TelescopeAxes.axisTertiary:
                    rates = new Rate[0];
                    break;
            }
        }

        public int Count
        {
            // 1 for the primary and secondary axes, 0 for the tertiary axis.
            get { return rates.Length; }
        }

        /// <summary>
        /// Nothing to release; the array is managed memory.
        /// </summary>
        public void Dispose()
        {
        }

        public IEnumerator GetEnumerator()
        {
            // Walks the array in order and yields the Rate objects as IRate items.
            return rates.GetEnumerator();
        }

        /// <summary>
        /// For example, index 1 returns rates[0]. Index 0, or any index above Count, throws
        /// IndexOutOfRangeException from the array.
        /// </summary>
        public IRate this[int index]
        {
            // **IMPORTANT** This is a 1 based collection, so subtract one from the index before use
            get { return rates[index - 1]; }
        }
    }

    /// <summary>
    /// Fixed list of supported drive rates in the order sidereal, lunar, solar, so index 1 is
    /// sidereal and index 3 is solar.
    /// </summary>
    [Guid("D4DF378B-1027-4e08-BBCC-69D4E31AE620")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class TrackingRates : ITrackingRates, IEnumerable
    {
        private readonly DriveRates[] trackingRates;

        internal TrackingRates()
        {
            // Built once per instance and read-only afterwards; Count is therefore always 3.
            trackingRates = new DriveRates[]
            {
                DriveRates.driveSidereal,
                DriveRates.driveLunar,
                DriveRates.driveSolar
            };
        }

        public IEnumerator GetEnumerator()
        {
            return trackingRates.GetEnumerator();
        }

        public void Dispose()
        {
        }

        public int Count
        {
            get { return trackingRates.Length; }
        }

        /// <summary>
        /// For example, this[3] reads trackingRates[2], which is driveSolar; this[0] or this[4]
        /// throws IndexOutOfRangeException.
        /// </summary>
        public DriveRates this[int index]
        {
            // **IMPORTANT** This is a 1 based collection, so subtract one from the index before use
            get { return trackingRates[index - 1]; }
        }
    }

    /// <summary>
    /// Form telling the user where the mount is configured
    /// </summary>
    [ComVisible(false)] // Form not registered for COM!
    public class SetupDialogFormDriver : Form
    {
        /// <summary>
        /// English and Chinese tip texts; InitTranslateText chooses one of them from Lang.
        /// </summary>
        private const string strTipsEn = "Please click the \"connect\" button for configuration \n This dialog can be closed";
        private const string strTipsCn = "请点击“连接”按钮进行设置 \n 本对话框关掉即可";
        private System.ComponentModel.IContainer components;
        /// <summary>
        /// Holds the English text until InitTranslateText runs; InitUI copies whatever value it has
        /// at that moment.
        /// </summary>
        private string strTips = "Please click the \"connect\" button for configuration \n This dialog can be closed";
        /// <summary>
        /// Same lowercased installed-culture rule as Telescope.Lang: only "zh-cn" selects Chinese.
        /// </summary>
        private string Lang = CultureInfo.InstalledUICulture.Name.ToLower();
        /// <summary>
        /// The order matters. InitializeComponent must create lbTips before InitUI writes to it,
        /// and InitTranslateText must choose strTips before InitUI copies it into the label.
        /// </summary>
        public SetupDialogFormDriver()
        {
            InitializeComponent();
            InitTranslateText();
            InitUI();
            InitStyle();
        }

        private void InitUI()
        {
            // Replaces the designer title "ZALDETIA Mount Setup v1.0" set in InitializeComponent.
            Text = "ZALDETIA Mount ASCOM";
            // Overwrites the label text set by the designer with the chosen tip.
            lbTips.Text = strTips;
        }

        private void InitTranslateText()
        {
            // Exact comparison with "zh-cn"; any other culture, including other Chinese variants,
            // gets the English tip.
            if (Lang == "zh-cn")
            {
                strTips = strTipsCn;
            }
            else
            {
                strTips = strTipsEn;
            }
        }

        /// <summary>
        /// Called last by the constructor but changes nothing.
        /// </summary>
        private void InitStyle()
        {
        }

        /// <summary>
        /// The components container owns toolTip1, so disposing it with the form also disposes the
        /// tooltip. The check skips this when components is null, for example if
        /// InitializeComponent did not run to the point of creating it.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupDialogFormDriver));
            toolTip1 = new System.Windows.Forms.ToolTip(components);
            lbTips = new System.Windows.Forms.Label();
            SuspendLayout();
            // 
            // toolTip1
            // 
            toolTip1.AutomaticDelay = 100;
            toolTip1.AutoPopDelay = 5000;
            toolTip1.InitialDelay = 300;
            toolTip1.ReshowDelay = 20;
            toolTip1.ShowAlways = true;
            // 
            // lbTips
            // 
            lbTips.AutoSize = true;
            lbTips.Font = new System.Drawing.Font("思源黑体 CN Regular", 21.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            lbTips.Location = new System.Drawing.Point(45, 71);
            lbTips.MinimumSize = new System.Drawing.Size(650, 0);
            lbTips.Name = "lbTips";
            lbTips.Size = new System.Drawing.Size(650, 40);
            lbTips.TabIndex = 0;
            lbTips.Text = "ZALDETIA Mount ASCOM";
            lbTips.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // SetupDialogFormDriver
            // 
            AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            AutoScaleMode = AutoScaleMode.Font;
            ClientSize = new System.Drawing.Size(745, 248);
            Controls.Add(this.lbTips);
            Icon = (Icon)resources.GetObject("$this.Icon");
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SetupDialogFormDriver";
            SizeGripStyle = SizeGripStyle.Hide;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "ZALDETIA Mount Setup v1.0";
            ResumeLayout(false);
            PerformLayout();
        }

        #endregion

        /// <summary>
        /// Registered with components in InitializeComponent, which ties its lifetime to the form's
        /// Dispose.
        /// </summary>
        private System.Windows.Forms.ToolTip toolTip1;
        /// <summary>
        /// Auto-sized label, at least 650 wide, with centered text. It starts with the designer
        /// text and then shows the localized tip set by InitUI.
        /// </summary>
        private Label lbTips;
    }
    #endregion

}
