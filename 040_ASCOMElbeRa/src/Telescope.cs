using System;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.ElbeRa;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System.Collections;
using System.Collections.Generic;
using System.Windows.Forms;

namespace ASCOM.ElbeRa
{
	//
	// Your driver's DeviceID is ASCOM.ElbeRa.Telescope
	//
	// The Guid attribute sets the CLSID for ASCOM.ElbeRa.Telescope
	// The ClassInterface/None attribute prevents an empty interface called
	// _Telescope from being created and used as the [default] interface
	//

	/// <summary>
	/// ASCOM Telescope Driver for ElbeRa.
	/// </summary>
	[ServedClassName("ElbeRa Telescope")]
	[ProgId("ASCOM.ElbeRa.Telescope")]
	[Guid("627ffdd6-9d1a-4791-8741-9f31cc4f9fb5")]
	[ClassInterface(ClassInterfaceType.None)]
	public class Telescope : ReferenceCountedObjectBase, ITelescopeV3
	{
		private static string driverDescription = "ASCOM Telescope Driver for ElbeRa";
		private long objectId;

		/// <summary>
		/// Initializes a new instance of the <see cref="Telescope"/> class.
		/// Must be public for COM registration.
		/// </summary>
		public Telescope()
		{
			try {
				// The ProgID must be stored on the shared mount state before Init runs. Any
				// failure here is logged and shown in a message box rather than rethrown, so COM
				// creation still yields an instance.
				ElbeRaMount.driverID = Marshal.GenerateProgIdForType(GetType());
				ElbeRaMount.Init();
				objectId = Serial.GetId();
				Log.Message("Telescope", "Instance ID: {0}, new: Driver ID: {1}", objectId, ElbeRaMount.driverID);
			} catch (Exception e) { // Serious error occurred during initialisation, try to make this as bulletproof as possible 
				// Tracing is forced on so the failure is recorded even when logging was disabled;
				// the inner catch stops a logging failure from hiding the message box.
				try { Log.trace.Enabled = true; Log.Issue("Constructor", "Error: " + e.ToString()); } catch { }
				MessageBox.Show("Exception in Constructor: " + e.ToString());
			}
		}

		#region utility methods

		public void SetupDialog()
		{
			ElbeRaMount.SetupDialog();
		}
		#endregion

		#region not implemented but must return empty arrays

		public ArrayList SupportedActions
		{
			get
			{
				Log.Message("SupportedActions", "Get - Returning empty arraylist");
				return new ArrayList();
			}
		}
		#endregion

		#region not implemented

		/// <summary>
		/// Invokes the specified device-specific custom action.
		/// </summary>
		/// <param name="actionName">A well known name agreed by interested parties that represents the action to be carried out. </param>
		/// <param name="actionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
		/// <returns>A string response. The meaning of returned strings is set by the driver author.
		/// <para>Suppose filter wheels start to appear with automatic wheel changers; new actions could be <c>QueryWheels</c> and <c>SelectWheel</c>. The former returning a 
		/// formatted list of wheel names and the second taking a wheel name and making the change, returning appropriate values to indicate success or failure.</para> </returns>
		public string Action(string actionName, string actionParameters)
		{
			string msg = Log.Message("Action", "name {0}, parameters {1} not implemented", actionName, actionParameters);
			throw new ASCOM.ActionNotImplementedException(msg);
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
		public void CommandBlind(string command, bool raw)
		{
			throw new ASCOM.MethodNotImplementedException("CommandBlind");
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
		/// <returns>
		/// Returns the interpreted boolean response received from the device.
		/// </returns>
		public bool CommandBool(string command, bool raw)
		{
			throw new ASCOM.MethodNotImplementedException("CommandBool");
		}

		/// <summary>
		/// Transmits an arbitrary string to the device and waits for a string response.
		/// </summary>
		/// <param name="command">The literal command string to be transmitted.</param>
		/// <param name="raw">Not used.</param>
		/// <returns>
		/// Returns the string response received from the device.
		/// </returns>
		public string CommandString(string command, bool raw)
		{
			// Passes the command straight to the serial link; the raw flag is ignored, so framing
			// is whatever Serial.CommandString applies.
			return Serial.CommandString(command);
		}

		/// <summary>
		/// Nothing to release.
		/// </summary>
		public void Dispose()
		{
		}
		#endregion

		#region IDevice members

		public bool Connected
		{
			get
			{
				return Serial.IsConnected;
			}
			set
			{
				try {
					// The instance id goes with the request so the shared serial connection can
					// count which driver instances want it open.
					Serial.SetConnected(objectId, value);
				} catch (Exception e) {
					Log.Issue("Connected", "set {0}, id {1}, error {2}", value, objectId, e);
					// Rethrown after logging so the client still sees the connection failure.
					throw;
				}
			}
		}

		public string Description
		{
			get
			{
				Log.Message("Description", "Get {0}", driverDescription);
				return driverDescription;
			}
		}

		public string DriverInfo
		{
			get
			{
				StringBuilder ret = new StringBuilder();
				Assembly asm = Assembly.GetExecutingAssembly();
				ret.AppendFormat("{0}, {1}", asm.GetName().Name, asm.GetName().Version.ToString());
				object[] o = asm.GetCustomAttributes( typeof(AssemblyDescriptionAttribute), false );
				if (o.Length > 0) {
					ret.AppendLine();
					ret.AppendFormat("{0}", (o[0] as AssemblyDescriptionAttribute).Description);
				}
				o = asm.GetCustomAttributes(typeof(AssemblyCopyrightAttribute), false);
				if (o.Length > 0) {
					ret.AppendLine();
					ret.AppendFormat("{0}", (o[0] as AssemblyCopyrightAttribute).Copyright);
				}
				// Scope model and HC version are only appended while connected, since they come
				// from the mount.
				if (Serial.IsConnected) {
					ret.AppendLine();
					ret.AppendFormat("Scope Type {0}, HC Version {1}", ElbeRaMount.scopeModel, ElbeRaMount.HcVersion);
				}
				Log.Message("DriverInfo", "get {0}", ret);
				return ret.ToString();
			}
		}

		public string DriverVersion
		{
			get
			{
				System.Version driverVersion = Assembly.GetExecutingAssembly().GetName().Version;
				string version = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}", driverVersion.ToString(2));
				Log.Message("DriverVersion Get", version);
				return version;
			}
		}

		public short InterfaceVersion
		{
			get
			{
				Log.Message("InterfaceVersion Get", "3");
				return Convert.ToInt16("3");
			}
		}

		public string Name
		{
			get
			{
				string name = "ElbeRa driver," + ElbeRaMount.scopeModel;
				Log.Message("Name", name);
				return name;
			}
		}
		#endregion

		#region ITelescope Implementation

		public void AbortSlew()
		{
			ElbeRaMount.AbortSlew();
		}

		public AlignmentModes AlignmentMode
		{
			get
			{
				return ElbeRaMount.AlignmentMode;
			}
		}

		public double Altitude
		{
			get
			{
				return ElbeRaMount.Altitude;
			}
		}

		public double ApertureArea
		{
			get
			{
				return Optics.ApertureArea;
			}
		}

		public double ApertureDiameter
		{
			get
			{
				// Configured in millimetres but reported in metres, e.g. 200 mm becomes 0.2.
				double result = Optics.ApertureDiameter / 1000.0;	//Diameter mm in conf mm we are using meters
				Log.Message("ApertureDiameter", "Get {0}", result);
				return result;
			}
		}

		public bool AtHome
		{
			get
			{
				return ElbeRaMount.AtHome;
			}
		}

		public bool AtPark
		{
			get
			{
				return ElbeRaMount.atPark;
			}
		}

		public IAxisRates AxisRates(TelescopeAxes Axis)
		{
			Log.Message("AxisRates", "Get - " + Axis.ToString());
			// Rejects axis values outside 0 to 2 before an AxisRates object is built for them.
			ElbeRaMount.CheckRange("AxisRates", 0, (int)Axis, 2);
			return new AxisRates(Axis);
		}

		public double Azimuth
		{
			get
			{
				return ElbeRaMount.Azimuth;
			}
		}

		public bool CanFindHome
		{
			get
			{
				return ElbeRaMount.CanFindHome;
			}
		}

		public bool CanMoveAxis(TelescopeAxes Axis)
		{
			ElbeRaMount.CheckConnected("CanMoveAxis");
			switch (Axis) {
				case TelescopeAxes.axisPrimary:
				case TelescopeAxes.axisSecondary:
					// Primary and secondary axes can only be moved when the hand controller is at
					// or above the minimum version.
					bool primary = ElbeRaMount.HcMinimumOrMore;
					Log.Message("CanMoveAxis", "Get {0} - {1}", Axis, primary);
					return primary;
				case TelescopeAxes.axisTertiary:
					Log.Message("CanMoveAxis", "Get {0} - {1}", Axis, false);
					return false;
				default:
					Log.Message("CanMoveAxis", "Invalid Value {0}", Axis);
					throw new ASCOM.InvalidValueException("CanMoveAxis", Axis.ToString(), "0 to 2");
			}
		}

		public bool CanPark
		{
			get
			{
				ElbeRaMount.CheckConnected("CanPark");
				bool result = ElbeRaMount.CanPark;
				Log.Message("CanPark", "Get {0}", result);
				return result;
			}
		}

		public bool CanPulseGuide
		{
			get
			{
				ElbeRaMount.CheckConnected("CanPulseGuide");
				bool result = ASCOM.ElbeRa.PulseGuide.CanPulseGuide;
				Log.Message("CanPulseGuide", "Get {0}", result);
				return result;
			}
		}

		public bool CanSetDeclinationRate
		{
			get
			{
				Log.Message("CanSetDeclinationRate", "Get {0}", false);
				return false;
			}
		}

		public bool CanSetGuideRates
		{
			get
			{
				Log.Message("CanSetGuideRates", "Get {0}", ASCOM.ElbeRa.PulseGuide.CanPulseGuide);
				return ASCOM.ElbeRa.PulseGuide.CanPulseGuide;
			}
		}

		public bool CanSetPark
		{
			get
			{
				ElbeRaMount.CheckConnected("CanSetPark");
				bool result = ElbeRaMount.CanSetPark;
				Log.Message("CanSetPark", "Get {0}", result);
				return result;
			}
		}

		public bool CanSetPierSide
		{
			get
			{
				Log.Message("CanSetPierSide", "Get - false");
				return false;
			}
		}

		public bool CanSetRightAscensionRate
		{
			get
			{
				Log.Message("CanSetRightAscensionRate", "Get - false");
				return false;
			}
		}

		public bool CanSetTracking
		{
			get
			{
				ElbeRaMount.CheckConnected("CanSetTracking");
				Log.Message("CanSetTracking", "Get {0}", ElbeRaMount.CanSetTracking);
				return ElbeRaMount.CanSetTracking;
			}
		}

		public bool CanSlew
		{
			get
			{
				Log.Message("CanSlew", "Get true");
				return true;
			}
		}

		public bool CanSlewAltAz
		{
			get
			{
				bool result = ElbeRaMount.CanSlewAltAz;
				Log.Message("CanSlewAltAz", "Get {0}", result);
				return result;
			}
		}

		public bool CanSlewAltAzAsync
		{
			get
			{
				bool result = ElbeRaMount.CanSlewAltAz;
				Log.Message("CanSlewAltAzAsync", "Get {0}", result);
				return result;
			}
		}

		public bool CanSlewAsync
		{
			get
			{
				bool result = ElbeRaMount.CanSlewAsync;
				Log.Message("CanSlewAsync", "Get {0}", result);
				return result;
			}
		}

		public bool CanSync
		{
			get
			{
				bool result = ElbeRaMount.CanSync;
				Log.Message("CanSync", "Get {0}", result);
				return result;
			}
		}

		public bool CanSyncAltAz
		{
			get
			{
				Log.Message("CanSyncAltAz", "Get false");
				return false;
			}
		}

		public bool CanUnpark
		{
			get
			{
				bool result = ElbeRaMount.CanUnpark;
				Log.Message("CanUnpark", "Get {0}", result);
				return result;
			}
		}

		public double Declination
		{
			get
			{
				double result = ElbeRaMount.Declination;
				Log.Message("Declination", "Get {0}", SUtil.DegreesToDMS(result, ":", ":"));
				return result;
			}
		}

		public double DeclinationRate // Not supported
		{
			get
			{
				double result = 0.0;
				Log.Message("DeclinationRate", "Get {0}", result);
				return result;
			}
			set
			{
				Log.Message("DeclinationRate", "Set Not implemented");
				throw new ASCOM.PropertyNotImplementedException("DeclinationRate", true);
			}
		}	// Declination tracking rate (arcseconds per second)

		public PierSide DestinationSideOfPier(double RightAscension, double Declination)
		{
			throw new ASCOM.MethodNotImplementedException("DestinationSideOfPier");
		}

		public bool DoesRefraction
		{
			get
			{
				// so that refraction is NOT included in the coordinates we send to a SynScan (or EQMOD) via TargetRA and TargetDec
				Log.Message("DoesRefraction", "Get false");
				// Always false, so coordinates sent to the mount carry no refraction correction.
				return false;
			}
			set
			{
				Log.Message("DoesRefraction", "Set Not implemented");
				throw new ASCOM.PropertyNotImplementedException("DoesRefraction", true);
			}
		}

		public EquatorialCoordinateType EquatorialSystem
		{
			get
			{
				EquatorialCoordinateType result = EquatorialCoordinateType.equJ2000;
				Log.Message("EquatorialSystem", "Get {0}", result);
				return result;
			}
		}

		public void FindHome()
		{
			Log.Message("FindHome", "Not implemented");
			throw new ASCOM.MethodNotImplementedException("FindHome");
		}

		public double FocalLength
		{
			get
			{
				// Configured in millimetres but reported in metres, e.g. 1000 mm becomes 1.0.
				double result = Optics.FocalLength / 1000.0;	//FL mm in conf mm we are using meters
				Log.Message("FocalLength", "Get {0}", result);
				return result;
			}
		}

		public double GuideRateDeclination
		{
			get
			{
				double result = ASCOM.ElbeRa.PulseGuide.GuideRateDeclination;
				Log.Message("GuideRateDeclination", "Get {0}", result);
				return result;
			}
			set
			{
				// Bounds are 0.5 to 15 arcseconds per second expressed in degrees per second: 0.5
				// / 3600 = 0.000138889 and 15 / 3600 = 0.0041667.
				ElbeRaMount.CheckRange("GuideRateDeclination", 0.0001388888888888889, value, 0.004166666666666667);
				Log.Message("GuideRateDeclination", "Set {0}", value);
				ASCOM.ElbeRa.PulseGuide.GuideRateDeclination = value;
			}
		}

		public double GuideRateRightAscension
		{
			get
			{
				double result = ASCOM.ElbeRa.PulseGuide.GuideRateRightAscension;
				Log.Message("GuideRateRightAscension", "Get {0}", result);
				return result;
			}
			set
			{
				// Same bounds as the declination guide rate, 0.5 to 15 arcseconds per second in
				// degrees per second.
				ElbeRaMount.CheckRange("GuideRateRightAscension", 0.0001388888888888889, value, 0.004166666666666667);
				Log.Message("GuideRateRightAscension", "Set {0}", value);
				ASCOM.ElbeRa.PulseGuide.GuideRateRightAscension = value;
			}
		}

		public bool IsPulseGuiding
		{
			get
			{
				ElbeRaMount.CheckConnected("IsPulseGuiding");
				// The capability is checked after the connection check, so a disconnected mount
				// reports not connected rather than not implemented.
				if (!CanPulseGuide) throw new ASCOM.PropertyNotImplementedException("IsPulseGuiding", false);
				bool result = ASCOM.ElbeRa.PulseGuide.IsGuiding;
				Log.Message("IsPulseGuiding", "Get {0}", result);
				return result;
			}
		}

		public void MoveAxis(TelescopeAxes Axis, double Rate)
		{
			ElbeRaMount.MoveAxis(Axis, Rate);
		}

		public void Park()
		{
			ElbeRaMount.Park();
		}

		public void PulseGuide(GuideDirections Direction, int Duration)
		{
			ASCOM.ElbeRa.PulseGuide.Guide(Direction, Duration);
		}

		public double RightAscension
		{
			get
			{
				double result = ElbeRaMount.RightAscension;
				Log.Message("RightAscension", "Get {0}", SUtil.HoursToHMS(result));
				return result;
			}
		}

		public double RightAscensionRate
		{
			get
			{
				double result = 0.0;
				Log.Message("RightAscensionRate", "Get - " + result.ToString());
				return result;
			}
			set
			{
				Log.Message("RightAscensionRate Set", "Not implemented");
				throw new ASCOM.PropertyNotImplementedException("RightAscensionRate", true);
			}
		}

		public void SetPark()
		{
			ElbeRaMount.SetPark();
		}

		public PierSide SideOfPier
		{
			get
			{
				return ElbeRaMount.SideOfPier;
			}
			set
			{
				ElbeRaMount.SideOfPier = value;
			}
		}

		public double SiderealTime
		{
			get
			{
				return ElbeRaMount.SiderealTime;
			}
		}

		public double SiteElevation
		{
			get
			{
				return Location.Elevation;
			}
			set
			{
				ElbeRaMount.CheckConnected("Site Elevation");
				// Elevation is kept only in the driver and is not written to the hand controller.
				ElbeRaMount.CheckRange("Site Elevation", -300, value, 10000);
				Location.Elevation = value;
				// no HC equivalent
			}
		}

		public double SiteLatitude
		{
			get
			{
				ElbeRaMount.CheckConnected("SiteLatitude");
				// Reads the location back from the hand controller on each get so the value
				// reflects the mount.
				Location.Update();
				return Location.Latitude;
			}
			set
			{
				ElbeRaMount.CheckConnected("SiteLatitude");
				ElbeRaMount.CheckRange("Site Latitude", -90, value, 90);
				Location.Latitude = value;
				// The new latitude is pushed to the hand controller at once; longitude keeps
				// whatever value Location already holds.
				Location.WriteHc();
			}
		}

		public double SiteLongitude
		{
			get
			{
				ElbeRaMount.CheckConnected("SiteLongitude");
				Location.Update();
				return Location.Longitude;
			}
			set
			{
				ElbeRaMount.CheckConnected("SiteLongitude");
				ElbeRaMount.CheckRange("Site Longitude", -180, value, 180);
				Location.Longitude = value;
				// The new longitude is pushed to the hand controller at once, together with the
				// stored latitude.
				Location.WriteHc();
			}
		}

		public short SlewSettleTime
		{
			get
			{
				Log.Message("SlewSettleTime", "Get {0}", ElbeRaMount.SlewSettleTime);
				return (short)ElbeRaMount.SlewSettleTime;
			}
			set
			{
				// Settle time is limited to 0 to 100 seconds, which also keeps the short cast in
				// the getter exact.
				ElbeRaMount.CheckRange("", 0, value, 100);
				Log.Message("SlewSettleTime", "Set {0}", value);
				ElbeRaMount.SlewSettleTime = value;
			}
		}

		public void SlewToAltAz(double Azimuth, double Altitude)
		{
			ElbeRaMount.SlewToAltAz(Azimuth, Altitude, false, "SlewToAltAz");
		}

		public void SlewToAltAzAsync(double Azimuth, double Altitude)
		{
			ElbeRaMount.SlewToAltAz(Azimuth, Altitude, true, "SlewToAltAzAsync");
		}

		public void SlewToCoordinates(double rightAscension, double declination)
		{
			ElbeRaMount.Slew("SlewToCoordinates", rightAscension, declination, false);
		}

		public void SlewToCoordinatesAsync(double rightAscension, double declination)
		{
			ElbeRaMount.Slew("SlewToCoordinatesAsync", rightAscension, declination, true);
		}

		public void SlewToTarget()
		{
			ElbeRaMount.Slew("SlewToTarget", false);
		}

		public void SlewToTargetAsync()
		{
			ElbeRaMount.Slew("SlewToTargetAsync", true);
		}

		public bool Slewing
		{
			get
			{
				bool result = ElbeRaMount.Slewing;
				Log.Message("Slewing", "get {0}", result);
				return result;
			}
		}

		public void SyncToAltAz(double Azimuth, double Altitude)
		{
			Log.Message("SyncToAltAz", "Not implemented");
			throw new ASCOM.MethodNotImplementedException("SyncToAltAz");
		}

		public void SyncToCoordinates(double rightAscension, double declination)
		{
			Log.Message("SyncToCoordinates", "Ra {0}, Dec {1}", rightAscension, declination);
			// Sync works through the target coordinates, so calling this overwrites any target the
			// client set earlier.
			ElbeRaMount.TargetRightAscension = rightAscension;
			ElbeRaMount.TargetDeclination = declination;
			ElbeRaMount.Sync("SyncToCoordinates");
		}

		public void SyncToTarget()
		{
			Log.Message("SyncToTarget", "start");
			ElbeRaMount.Sync("SyncToTarget");
		}

		public double TargetDeclination
		{
			get
			{
				return ElbeRaMount.TargetDeclination;
			}
			set
			{
				ElbeRaMount.TargetDeclination = value;
			}
		}

		public double TargetRightAscension
		{
			get
			{
				return ElbeRaMount.TargetRightAscension;
			}
			set
			{
				ElbeRaMount.TargetRightAscension = value;
			}
		}

		public bool Tracking
		{
			get
			{
				bool result = ElbeRaMount.Tracking;
				Log.Message("Tracking", "Get {0}", result);
				return result;
			}
			set
			{
				Log.Message("Tracking", "Set {0}", value);
				ElbeRaMount.Tracking = value;
			}
		}

		public DriveRates TrackingRate
		{
			get
			{
				DriveRates result = ElbeRaMount.TrackingRate;
				Log.Message("TrackingRate", "Get {0}", result);
				return result;
			}
			set
			{
				Log.Message("TrackingRate", "Set {0}", value);
				ElbeRaMount.TrackingRate = value;
			}
		}

		public ITrackingRates TrackingRates
		{
			get
			{
				ElbeRaMount.CheckConnected("");
				// Lunar and solar rates are only offered when the hand controller is at or above
				// the minimum version; otherwise only sidereal.
				TrackingRates tr = new TrackingRates(ElbeRaMount.HcMinimumOrMore);
				Log.Message("TrackingRates", "Get - {0}", tr.Count);
				foreach (DriveRates driveRate in tr) {
					Log.Message("TrackingRates", "      {0}", driveRate);
				}
				return tr;
			}
		}

		public DateTime UTCDate
		{
			get
			{
				DateTime result = ElbeRaMount.UTCDate;
				Log.Message("UTCDate", "Get {0}", result);
				return result;
			}
			set
			{
				ElbeRaMount.UTCDate = value;
			}
		}

		public void Unpark()
		{
			ElbeRaMount.Unpark();
		}
		#endregion
	}
}
