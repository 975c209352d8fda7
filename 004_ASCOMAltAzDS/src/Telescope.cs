using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;

namespace ASCOM.AltAzDS
{
#if OLDER_TELESCOPE // 067's newer Telescope, Rate and AxisRates are built instead
    // 
    // Your driver's DeviceID is ASCOM.AltAzDS.Telescope
    // 
    // The Guid attribute sets the CLSID for ASCOM.AltAzDS.Telescope
    // The ClassInterface/None attribute prevents an empty interface called
    // _AltAzDS from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Telescope Driver for AltAzDS.
    /// </summary>
    [Guid("fed7f453-3e68-4315-b73d-feaa72bd0d8f")]
    [ProgId("ASCOM.AltAzDS.Telescope")]
    [ServedClassName("Jalrobex Alt-Az Server")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Telescope : ReferenceCountedObjectBase, ITelescopeV3
    {
        private readonly string uniqueDriverID;

        /// <summary>
        /// Initializes a new instance of the <see cref="Telescope"/> class.
        /// Must be public to successfully register for COM.
        /// </summary>
        public Telescope()
        {
            // The ID is built from this class's ProgID, and the connected-client list is keyed on
            // it. Connected, and disconnection from the finalizer, both act on this ID.
            uniqueDriverID = SharedResources.GetUniqueDriverIdTelescope(Marshal.GenerateProgIdForType(GetType()));
            Jalrobex.EventLogger.LogInfo("Server Telescope object constructed");
        }

        /// <summary>
        /// The finalizer removes this client from the connected list in case the client released
        /// the object without setting Connected to false. It runs on the finalizer thread, at a
        /// time set by the garbage collector.
        /// </summary>
        ~Telescope()
        {
            SharedResources.DisconnectClientTelescope(uniqueDriverID);
            Jalrobex.EventLogger.LogInfo("Server Telescope object deconstructed");
        }


        #region Private variables and methods

        /// <summary>
        /// This flag is cleared only in Dispose, and nothing in this class reads it.
        /// </summary>
        bool realDriverExists = false;

        /// <summary>
        /// Used to ensure that the RealObject exists
        /// </summary>
        void CheckRealDriverExists()
        {
        }

        #endregion

        #region ITelescope Implementation

        /// <summary>
        /// Forwards to the shared mount driver, so the setup form belongs to the real driver and
        /// affects every client.
        /// </summary>
        public void SetupDialog()
        {
            // Tell the real driver to display the SetupDialogForm
            SharedResources.RealTelescope.SetupDialog();
        }

        public string Action(string actionName, string actionParameters)
        {
            CheckRealDriverExists();

            // return back the value returned by the realObject.
            return SharedResources.RealTelescope.Action(actionName, actionParameters);
        }

        public void CommandBlind(string command, bool raw)
        {
            SharedResources.RealTelescope.CommandBlind(command, raw);
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckRealDriverExists();
            return SharedResources.RealTelescope.CommandBool(command, raw);
        }

        public string CommandString(string command, bool raw)
        {
            CheckRealDriverExists();
            return SharedResources.RealTelescope.CommandString(command, raw);
        }

        public void Dispose()
        {
            Jalrobex.EventLogger.LogInfo("Disconnecting this client from the real telescope driver and setting realDriverExists to false");
            // A call to this method implies we are completely finished and that hereafter any calls into this COM driver indicates
            // an error by some client
            SharedResources.DisconnectClientTelescope(uniqueDriverID);
            realDriverExists = false;
        }

        public void AbortSlew()
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.AbortSlew();
        }

        public IAxisRates AxisRates(TelescopeAxes axis)
        {
            CheckRealDriverExists();
            // The mount's list is wrapped rather than returned directly, so the client receives
            // the COM-visible AxisRates type for the same axis.
            return new AxisRates(SharedResources.RealTelescope.AxisRates(axis), axis);
        }

        public bool CanMoveAxis(TelescopeAxes axis)
        {
            CheckRealDriverExists();
            return SharedResources.RealTelescope.CanMoveAxis(axis);
        }

        public PierSide DestinationSideOfPier(double rightAscension, double declination)
        {
            CheckRealDriverExists();
            return SharedResources.RealTelescope.DestinationSideOfPier(rightAscension, declination);
        }

        public void FindHome()
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.FindHome();
        }

        public void MoveAxis(TelescopeAxes axis, double rate)
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.MoveAxis(axis, rate);
        }

        public void Park()
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.Park();
        }

        public void PulseGuide(GuideDirections direction, int duration)
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.PulseGuide(direction, duration);
        }

        public void SetPark()
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SetPark();
        }

        public void SlewToAltAz(double azimuth, double altitude)
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SlewToAltAz(azimuth, altitude);
        }

        public void SlewToAltAzAsync(double azimuth, double altitude)
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SlewToAltAzAsync(azimuth, altitude);
        }

        public void SlewToCoordinates(double rightAscension, double declination)
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SlewToCoordinates(rightAscension, declination);
        }

        public void SlewToCoordinatesAsync(double rightAscension, double declination)
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SlewToCoordinatesAsync(rightAscension, declination);
        }

        public void SlewToTarget()
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SlewToTarget();
        }

        public void SlewToTargetAsync()
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SlewToTargetAsync();
        }

        public void SyncToAltAz(double azimuth, double altitude)
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SyncToAltAz(azimuth, altitude);
        }

        public void SyncToCoordinates(double rightAscension, double declination)
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SyncToCoordinates(rightAscension, declination);
        }

        public void SyncToTarget()
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.SyncToTarget();
        }

        public void Unpark()
        {
            CheckRealDriverExists();
            SharedResources.RealTelescope.Unpark();
        }

        /// <summary>
        /// Connection state is tracked per client ID, not on the mount. One client disconnecting
        /// does not change what another client sees from this getter.
        /// </summary>
        public bool Connected
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.IsTelescopeClientConnected(uniqueDriverID);
            }
            set
            {
                Jalrobex.EventLogger.LogInfo("Setting Telescope Driver Connected state to " + value.ToString());
                CheckRealDriverExists();
                // True registers this client ID in the shared list; false removes it. Whether the
                // shared mount itself connects or disconnects depends on SharedResources.
                if (value)
                {
                    SharedResources.ConnectClientTelescope(uniqueDriverID);
                }
                else
                {
                    SharedResources.DisconnectClientTelescope(uniqueDriverID);
                }
            }
        }

        public string Description
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.Description;
            }
        }

        public string DriverInfo
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.DriverInfo;
            }
        }

        public string DriverVersion
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.DriverVersion;
            }
        }

        public short InterfaceVersion
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.InterfaceVersion;
            }
        }

        public string Name
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.Name;
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.SupportedActions;
            }
        }

        public AlignmentModes AlignmentMode
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.AlignmentMode;
            }
        }

        public double Altitude
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.Altitude;
            }
        }

        public double ApertureArea
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.ApertureArea;
            }
        }

        public double ApertureDiameter
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.ApertureDiameter;
            }
        }

        public bool AtHome
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.AtHome;
            }
        }

        public bool AtPark
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.AtPark;
            }
        }

        public double Azimuth
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.Azimuth;
            }
        }

        public bool CanFindHome
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanFindHome;
            }
        }

        public bool CanPark
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanPark;
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanPulseGuide;
            }
        }

        public bool CanSetDeclinationRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSetDeclinationRate;
            }
        }

        public bool CanSetGuideRates
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSetGuideRates;
            }
        }

        public bool CanSetPark
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSetPark;
            }
        }

        public bool CanSetPierSide
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSetPierSide;
            }
        }

        public bool CanSetRightAscensionRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSetRightAscensionRate;
            }
        }

        public bool CanSetTracking
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSetTracking;
            }
        }

        public bool CanSlew
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSlew;
            }
        }

        public bool CanSlewAltAz
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSlewAltAz;
            }
        }

        public bool CanSlewAltAzAsync
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSlewAltAzAsync;
            }
        }

        public bool CanSlewAsync
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSlewAsync;
            }
        }

        public bool CanSync
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSync;
            }
        }

        public bool CanSyncAltAz
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanSyncAltAz;
            }
        }

        public bool CanUnpark
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.CanUnpark;
            }
        }

        public double Declination
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.Declination;
            }
        }

        public double DeclinationRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.DeclinationRate;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.DeclinationRate = value;
            }
        }

        public bool DoesRefraction
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.DoesRefraction;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.DoesRefraction = value;
            }
        }

        public EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.EquatorialSystem;
            }
        }

        public double FocalLength
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.FocalLength;
            }
        }

        public double GuideRateDeclination
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.GuideRateDeclination;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.GuideRateDeclination = value;
            }
        }

        public double GuideRateRightAscension
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.GuideRateRightAscension;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.GuideRateRightAscension = value;
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.IsPulseGuiding;
            }
        }

        public double RightAscension
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.RightAscension;
            }
        }

        public double RightAscensionRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.RightAscensionRate;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.RightAscensionRate = value;
            }
        }

        public PierSide SideOfPier
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.SideOfPier;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.SideOfPier = value;
            }
        }

        public double SiderealTime
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.SiderealTime;
            }
        }

        public double SiteElevation
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.SiteElevation;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.SiteElevation = value;
            }
        }

        public double SiteLatitude
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.SiteLatitude;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.SiteLatitude = value;
            }
        }

        public double SiteLongitude
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.SiteLongitude;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.SiteLongitude = value;
            }
        }

        public bool Slewing
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.Slewing;
            }
        }

        public short SlewSettleTime
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.SlewSettleTime;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.SlewSettleTime = value;
            }
        }

        public double TargetDeclination
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.TargetDeclination;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.TargetDeclination = value;
            }
        }

        public double TargetRightAscension
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.TargetRightAscension;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.TargetRightAscension = value;
            }
        }

        public bool Tracking
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.Tracking;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.Tracking = value;
            }
        }

        public DriveRates TrackingRate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.TrackingRate;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.TrackingRate = value;
            }
        }

        public ITrackingRates TrackingRates
        {
            get
            {
                CheckRealDriverExists();
                // A new snapshot is built on each read, so each caller gets its own enumeration
                // state alongside the per-thread cursor.
                return new TrackingRates(SharedResources.RealTelescope.TrackingRates);
            }
        }

        public DateTime UTCDate
        {
            get
            {
                CheckRealDriverExists();
                return SharedResources.RealTelescope.UTCDate;
            }
            set
            {
                CheckRealDriverExists();
                SharedResources.RealTelescope.UTCDate = value;
            }
        }

        #endregion
    }

    [Guid("b9c1de51-27f0-466e-a8f9-9d0ffc4fea8a")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Rate : ASCOM.DeviceInterface.IRate
    {
        private double maximum;
        private double minimum;

        /// <summary>
        /// The parameters arrive as (minimum, maximum), so callers must pass the lower bound first.
        /// </summary>
        internal Rate(double minimum, double maximum)
        {
            this.maximum = maximum;
            this.minimum = minimum;
        }

        #region IRate Implementation
            
        public void Dispose()
        {
        }

        public double Maximum
        {
            get { return maximum; }
            set { maximum = value; }
        }

        public double Minimum
        {
            get { return minimum; }
            set { minimum = value; }
        }

        #endregion
    }

    [Guid("cb48f65d-6bb6-40e5-8e3c-751118a62d78")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class AxisRates : IAxisRates, IEnumerable
    {
        private TelescopeAxes axis;
        private readonly Rate[] rates;

        /// <summary>
        /// The mount's rate list is copied into local Rate objects so the returned collection is
        /// COM-visible and independent of the real driver. Any axis value not listed leaves rates
        /// null, and Count and enumeration then throw NullReferenceException.
        /// </summary>
        internal AxisRates(CrossCOM.Telescope.IAxisRates AR, CrossCOM.Telescope.TelescopeAxes axis)
        {
            this.axis = (TelescopeAxes)axis;
            switch (axis)
            {
                case CrossCOM.Telescope.TelescopeAxes.axisPrimary:
                case CrossCOM.Telescope.TelescopeAxes.axisSecondary:
                case CrossCOM.Telescope.TelescopeAxes.axisTertiary:
                    int i = 0;
                    // The array is sized from Count before enumerating. If the source enumeration
                    // yields more items than Count reports, the write at rates[i] throws
                    // IndexOutOfRangeException.
                    rates = new Rate[AR.Count];
                    foreach (CrossCOM.Telescope.IRate rate in AR)
                    {
                        rates[i] = new Rate(rate.Minimum, rate.Maximum);
                        i++;
                    }
                    break;
            }
        }

        /// <summary>
        /// Builds an empty collection for any of the three axes, so Count is 0 and enumeration
        /// yields nothing. Any other axis value leaves rates null.
        /// </summary>
        internal AxisRates(DeviceInterface.TelescopeAxes axis)
        {
            this.axis = axis;
            switch (axis)
            {
                case DeviceInterface.TelescopeAxes.axisPrimary:
                    rates = new Rate[0];
                    break;
                case DeviceInterface.TelescopeAxes.axisSecondary:
                    rates = new Rate[0];
                    break;
                case DeviceInterface.TelescopeAxes.axisTertiary:
                    rates = new Rate[0];
                    break;
            }
        }

        #region IAxisRates Implementation

        public int Count
        {
            get { return rates.Length; }
        }

        public void Dispose()
        {
        }

        public IEnumerator GetEnumerator()
        {
            // Enumeration runs directly over the copied array, so it yields Rate objects in the
            // source order, starting from index 0 of the array.
            return rates.GetEnumerator();
        }

        public IRate this[int index]
        {
            // COM clients index this collection from 1, so index 1 maps to rates[0]. For example,
            // with three rates the valid indexes are 1, 2 and 3, and index 0 or Count + 1 throws
            // IndexOutOfRangeException.
            get { return (IRate)rates[index - 1]; }
        }

        #endregion
    }

#endif
    [Guid("e4a9da12-89ac-49cc-873f-35089f4580a5")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class TrackingRates : ITrackingRates, IEnumerable, IEnumerator
    {
        /// <summary>
        /// A single static lock is shared by every TrackingRates instance, so Current and MoveNext
        /// on different collections also serialise against each other.
        /// </summary>
        private static readonly object lockObj = new object();
        private readonly DriveRates[] trackingRates;

        /// <summary>
        /// Each thread gets its own enumeration position, starting at -1, so two threads
        /// enumerating the same object do not move each other's cursor. A thread that calls Current
        /// before MoveNext sees -1 and gets InvalidOperationException.
        /// </summary>
        private readonly ThreadLocal<int> pos = new ThreadLocal<int>(() => -1);

        internal TrackingRates()
        {
            // The parameterless form reports sidereal tracking as the only supported rate, so
            // Count is 1.
            trackingRates = new DriveRates[1] { DriveRates.driveSidereal };
        }
        /// <summary>
        /// Copies the mount's tracking rates once, at construction. Later changes on the mount are
        /// not reflected in this collection.
        /// </summary>
        internal TrackingRates(ITrackingRates TR)
        {
            trackingRates = new DriveRates[TR.Count];
            int i = 0;
            foreach (DriveRates rate in TR)
            {
                trackingRates[i] = rate;
                i++;
            }
        }

        #region ITrackingRates Implementation

        public int Count
        {
            get { return trackingRates.Length; }
        }

        public IEnumerator GetEnumerator()
        {
            // The object acts as its own enumerator, so every GetEnumerator call rewinds the
            // calling thread's cursor. Two nested foreach loops on one thread would share a single
            // position.
            pos.Value = -1;
            return this;
        }

        public void Dispose()
        {
        }

        public DriveRates this[int index]
        {
            // Indexing is 1-based for COM clients: index 1 returns trackingRates[0], and index 0
            // throws IndexOutOfRangeException.
            get { return trackingRates[index - 1]; }
        }

        #endregion

        #region IEnumerator implementation
        public object Current
        {
            get
            {
                lock (lockObj)
                {
                    // The position is -1 before the first MoveNext and equals Length after the
                    // last one. Reading Current in either state throws InvalidOperationException
                    // rather than returning a stale rate.
                    if (pos.Value < 0 || pos.Value >= trackingRates.Length) throw new InvalidOperationException();
                    return trackingRates[pos.Value];
                }
            }
        }

        public bool MoveNext()
        {
            lock (lockObj)
            {
                // The position keeps growing past Length on further calls, and MoveNext then keeps
                // returning false. With two rates, calls return true, true, false, false, with the
                // position at 0, 1, 2, 3.
                return ++pos.Value < trackingRates.Length;
            }
        }

        public void Reset()
        {
            pos.Value = -1;
        }
        #endregion

    }
}
