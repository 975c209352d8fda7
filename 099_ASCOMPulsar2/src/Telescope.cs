/*
 * Exposes a Pulsar 2 mount to ASCOM clients as an ITelescopeV3 COM object by turning each
 * interface member into calls on the Driver class through one handle. Setting Connected creates
 * and initializes that handle from the saved CommPort setting, and Dispose uninitializes and
 * releases it. Most other members first call CheckConnected, which throws NotConnectedException
 * unless the handle exists and Driver reports boolean index 0 as set. Angles come back from Driver
 * in radians and are scaled to the degrees or hours ASCOM uses, and values written are scaled back
 * to radians before SetEQ or SetCoordinates. The static register functions add or remove the
 * driver ID in the ASCOM Profile when the assembly is registered or unregistered for COM.
 */
using System;
using System.Runtime.InteropServices;
using System.Text;
using ASCOM;
using ASCOM.DeviceInterface;
using System.Collections;

namespace ASCOM.Pulsar2
{
    //
    // Your driver's DeviceID is ASCOM.Pulsar2.Telescope
    //
    // The Guid attribute sets the CLSID for ASCOM.Pulsar2.Telescope
    // The ClassInterface/None attribute prevents an empty interface called
    // _Telescope from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Telescope Driver for Pulsar.
    /// </summary>
    [Guid("6e044de3-f88f-4123-8c8b-d58670aaa4ad")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Telescope : ITelescopeV3
    {
        //
        // Driver ID and descriptive string that shows in the Chooser
        //
        private static string driverID = "ASCOM.Pulsar2.Telescope";
        /// <summary>
        /// Passed to the Profile with driverID at registration, and also returned unchanged by
        /// Description.
        /// </summary>
        private static string driverDescription = "ASCOM Telescope Driver for Pulsar 2";
        /// <summary>
        /// Handle returned by Driver.Create; zero means no instance exists, which IsConnected,
        /// CheckConnected, Dispose and the Connected setter all test for. It is created on the
        /// first connect and set back to zero only by Dispose.
        /// </summary>
        private uint DriverHandle;
        /// <summary>
        /// Direction code last passed to Driver.StartMove for the primary axis (3 for a positive
        /// rate, 4 for a negative one), kept so MoveAxis with rate 0 can stop that same movement;
        /// it is reset to 0 after the stop.
        /// </summary>
        private uint LastDirectionRA;
        /// <summary>
        /// Same as LastDirectionRA for the secondary axis, with code 1 for a positive rate and 2
        /// for a negative one.
        /// </summary>
        private uint LastDirectionDec;
        /// <summary>
        /// One collection per axis, index 0 for primary and 1 for secondary, matching the switch in
        /// AxisRates(TelescopeAxes); built once so every call returns the same object.
        /// </summary>
        private AxisRates[] _AxisRates;
        private TrackingRates _TrackingRates;


        /// <summary>
        /// Only builds the rate collections; no Driver handle is created here, that waits until
        /// Connected is set to true.
        /// </summary>
        public Telescope()
        {
            _AxisRates = new AxisRates[2];  // axes supported
            _AxisRates[0] = new AxisRates(TelescopeAxes.axisPrimary);
            _AxisRates[1] = new AxisRates(TelescopeAxes.axisSecondary);
            _TrackingRates = new TrackingRates();
        }

        //
        // PUBLIC COM INTERFACE ITelescopeV3 IMPLEMENTATION
        // Must be public for COM registration, but this is not part of the ASCOM device API and
        // clients should not use these methods
        //

        #region Common properties and methods.

        /// <summary>
        /// Registers or unregisters the driver with ASCOM
        /// </summary>
        /// <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
        private static void RegUnregASCOM(bool bRegister)
        {
            // The Profile is disposed when the block ends; DeviceType is set before Register or
            // Unregister so both act on the Telescope entries.
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Telescope";
                if (bRegister)
                {
                    P.Register(driverID, driverDescription);
                }
                else
                {
                    P.Unregister(driverID);
                }
            }
        }

        /// <summary>
        /// This function registers the driver with the ASCOM Chooser and
        /// is called automatically whenever this class is registered for COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is successfully built.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During setup, when the installer registers the assembly for COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually register a driver with ASCOM.
        /// </remarks>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }

        /// <summary>
        /// This function unregisters the driver from the ASCOM Chooser and
        /// is called automatically whenever this class is unregistered from COM Interop.
        /// </summary>
        /// <param name="t">Type of the class being registered, not used.</param>
        /// <remarks>
        /// This method typically runs in two distinct situations:
        /// <list type="numbered">
        /// <item>
        /// In Visual Studio, when the project is cleaned or prior to rebuilding.
        /// For this to work correctly, the option <c>Register for COM Interop</c>
        /// must be enabled in the project settings.
        /// </item>
        /// <item>During uninstall, when the installer unregisters the assembly from COM Interop.</item>
        /// </list>
        /// This technique should mean that it is never necessary to manually unregister a driver from ASCOM.
        /// </remarks>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                byte val;

                // Short-circuits: with no handle, Driver is never called. Otherwise the GetBoolean
                // call must succeed with a nonzero return, and the value it reads at index 0 must
                // also be nonzero.
                return DriverHandle != 0 &&
                       Driver.GetBoolean(DriverHandle, 0, out val) != 0 &&
                       val != 0;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            // The handle test comes first so an instance that was never connected throws without
            // calling Driver; the message passed in is the caller's member name and goes straight
            // into the exception.
            if (DriverHandle == 0)
            {
                throw new ASCOM.NotConnectedException(message);
            }
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Displays the Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved, otherwise the old values are reloaded.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        public void SetupDialog()
        {
            // consider only showing the setup dialog if not connected
            // or call a different dialog if connected
            if (IsConnected)
            {
                // Only a notice; execution still falls through and opens the form whether or not
                // the mount is connected.
                System.Windows.Forms.MessageBox.Show("Already connected, just press OK");
            }

            using (SetupDialogForm F = new SetupDialogForm())
            {
                var result = F.ShowDialog();
                // OK saves whatever the form wrote into the Settings object, including the
                // CommPort that the Connected setter reads on the next connect; any other result
                // reloads the stored values and drops the edits.
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    Properties.Settings.Default.Save();
                }
                else
                {
                    Properties.Settings.Default.Reload();
                }
            }
        }

        public ArrayList SupportedActions
        {
            get
            {
                // A new empty list on every get, so clients see no named actions, which agrees
                // with Action throwing for any name.
                return new ArrayList();
            }
        }

        public string Action(string actionName, string actionParameters)
        {
            throw new MethodNotImplementedException("Action");
        }

        public void CommandBlind(string command, bool raw)
        {
            CheckConnected("CommandBlind");
            CommandString(command, raw);
            throw new MethodNotImplementedException("CommandBlind");
        }

        public bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            CommandString(command, raw);
            throw new MethodNotImplementedException("CommandBool");
        }

        public string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");
            throw new MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Deactivate the device and release memory
        /// </summary>
        public void Dispose()
        {
            // UnInitialize runs before Release, and the handle is zeroed afterwards, so a second
            // Dispose does nothing and a later connect creates a new handle.
            if (DriverHandle != 0)
            {
                Driver.UnInitialize(DriverHandle);
                Driver.Release(DriverHandle);
                DriverHandle = 0;
            }
        }

        /// <summary>
        /// Returns true while the device is connected, false otherwise.
        /// </summary>
        public bool Connected
        {
            get
            {
                return IsConnected;
            }
            set
            {
                // Acts only on a change of state, so setting true while already connected, or
                // false while already disconnected, makes no Driver calls.
                if(value != IsConnected)
                {
                    if(value)
                    {
                        if(DriverHandle == 0)
                        {
                            // An existing handle is reused after a disconnect; a new one is
                            // created only when none exists yet or Dispose has cleared it.
                            DriverHandle = Driver.Create( 1 );
                        }

                        // The port name is read from the saved settings at connect time, so a port
                        // chosen in SetupDialog takes effect on the next connect. Port and device
                        // type 5 are set on the handle before InitializeSync runs.
                        StringBuilder kStringBuilder = new StringBuilder (Properties.Settings.Default.CommPort);
                        Driver.SetPort(DriverHandle , (uint)(Properties.Settings.Default.CommPort.Length - 1), kStringBuilder);
                        Driver.SetDeviceType( DriverHandle, 5);
                        Driver.InitializeSync(DriverHandle);
                    }
                    else
                    {
                        // Disconnecting keeps DriverHandle, so IsConnected keeps reading index 0
                        // through the same handle; only Dispose releases it.
                        Driver.UnInitialize(DriverHandle);
                    }
                }
            }
        }

        /// <summary>
        /// Returns a description of the device, such as manufacturer and modelnumber. Any ASCII characters may be used.
        /// </summary>
        public string Description
        {
            get
            {
                return driverDescription;
            }
        }

        /// <summary>
        /// Returns a description of the device, such as manufacturer and modelnumber. Any ASCII characters may be used.
        /// </summary>
        public string DriverInfo
        {
            get
            {
                throw new ASCOM.PropertyNotImplementedException("DriverInfo", false);
            }
        }

        /// <summary>
        /// Returns a string containing only the major and minor version of the driver.
        /// </summary>
        public string DriverVersion
        {
            get
            {
                // Version numbers with at least two significant parts
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                // Only Major and Minor are used, so an assembly version with Major 1 and Minor 4
                // yields "1.4"; the invariant culture keeps the dot whatever the system locale.
                return string.Format(System.Globalization.CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
            }
        }

        /// <summary>
        /// Returns the interface version number that this device supports.
        /// </summary>
        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                // 3 matches the ITelescopeV3 interface this class implements.
                return 3;
            }
        }
        public void AbortSlew()
        {
            CheckConnected("AbortSlew");
            // Passes a fixed stop code of 5, whereas MoveAxis stops one axis using the direction
            // code it stored when that axis started.
            Driver.StopMove(DriverHandle, 5);
        }

        public ASCOM.DeviceInterface.AlignmentModes AlignmentMode
        {
            get
            {
                int intResult;
                CheckConnected("get AlignmentMode");
                // Driver integer index 0 maps 1 to AltAz, 2 to polar and 3 to German polar; any
                // other value, or a failed read, falls through to the exception.
                if (Driver.GetInteger(DriverHandle, 0, out intResult) != 0)
                {
                    switch (intResult)
                    {
                        case 1: return ASCOM.DeviceInterface.AlignmentModes.algAltAz;
                        case 2: return ASCOM.DeviceInterface.AlignmentModes.algPolar;
                        case 3: return ASCOM.DeviceInterface.AlignmentModes.algGermanPolar;
                    }
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        public double Altitude
        {
            get
            {
                double alt, az;
                CheckConnected("get Altitude");
                // GetAltAz returns radians; multiplying by 180/π gives degrees, e.g. 0.5 rad
                // becomes about 28.65°.
                if (Driver.GetAltAz(DriverHandle, out alt, out az) != 0)
                {
                    return alt * 57.2957795130823208767981548141052;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        public double ApertureArea
        {
            get
            {
                throw new System.NotImplementedException();
            }
        }

        public double ApertureDiameter
        {
            get
            {
                throw new System.NotImplementedException();
            }
        }

        public bool AtHome
        {
            get
            {
                byte val;
                CheckConnected("get AtHome");
                // Each flag is read with GetBoolean at a fixed index, 1 here; AtPark, the Can*
                // flags read from the mount, IsPulseGuiding and Slewing repeat this pattern with
                // other indexes, and a failed read throws.
                if (Driver.GetBoolean(DriverHandle, 1, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        public bool AtPark
        {
            get
            {
                byte val;
                CheckConnected("get AtPark");
                if (Driver.GetBoolean(DriverHandle, 2, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary>
        /// Primary and secondary return the collections built in the constructor; any other axis
        /// value returns null rather than throwing.
        /// </summary>
        public IAxisRates AxisRates( TelescopeAxes Axis)
        {
            switch(Axis)
            {
                case TelescopeAxes.axisPrimary: return _AxisRates[0];
                case TelescopeAxes.axisSecondary: return _AxisRates[1];
                default: return null;
            }
        }

        public double Azimuth
        {
            get
            {
                double alt, az;
                CheckConnected("get Azimuth");
                // Same call as Altitude, but the second output is used, converted from radians to
                // degrees in the same way.
                if (Driver.GetAltAz(DriverHandle, out alt, out az) != 0)
                {
                    return az * 57.2957795130823208767981548141052;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        public bool CanFindHome
        {
            get
            {
                byte val;
                CheckConnected("get CanFindHome");
                if (Driver.GetBoolean(DriverHandle, 3, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary>
        /// Returns true for every axis value and needs no connection; MoveAxis itself accepts only
        /// the primary and secondary axes and throws InvalidValueException for others.
        /// </summary>
        public bool CanMoveAxis(TelescopeAxes Axis)
        {
            // We have two axes
            return true;
        }

        public bool CanPark
        {
            get
            {
                byte val;
                CheckConnected("get CanPark");
                if (Driver.GetBoolean(DriverHandle, 4, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        public bool CanPulseGuide
        {
            get
            {
                byte val;
                CheckConnected("get CanPulseGuide");
                if (Driver.GetBoolean(DriverHandle, 7, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary>
        /// This and the other capability getters that return a constant are fixed here rather than
        /// read from the mount, so they need no connection.
        /// </summary>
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
                byte val;
                CheckConnected("get CanSetPark");
                if (Driver.GetBoolean(DriverHandle, 5, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        public bool CanSetPierSide
        {
            get
            {
                byte val;
                CheckConnected("get CanSetPierSide");
                if (Driver.GetBoolean(DriverHandle, 10, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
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
                byte val;
                CheckConnected("get CanSetTracking");
                if (Driver.GetBoolean(DriverHandle, 8, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        public bool CanSlew
        {
            get
            {
                return false;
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

        /// <summary>
        /// True matches SlewToCoordinatesAsync and SlewToTargetAsync, the only slew methods here
        /// that call the mount.
        /// </summary>
        public bool CanSlewAsync
        {
            get
            {
                return true;
            }
        }

        /// <summary>
        /// True matches SyncToCoordinates and SyncToTarget, both of which call Driver.Synchronize.
        /// </summary>
        public bool CanSync
        {
            get
            {
                return true;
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
                byte val;
                CheckConnected("get CanUnpark");
                if (Driver.GetBoolean(DriverHandle, 6, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        public double Declination
        {
            get
            {
                double ra, dec;
                CheckConnected("get Declination");
                // GetRADec returns both coordinates in radians; only dec is used and converted to
                // degrees, e.g. 0.7854 rad gives 45°. A failed read throws
                // System.NotImplementedException rather than the ASCOM property exception the flag
                // getters use.
                if (Driver.GetRADec(DriverHandle, out ra, out dec) != 0)
                {
                    return dec * 57.2957795130823208767981548141052;
                }
                throw new System.NotImplementedException();
            }
        }

        public double DeclinationRate
        {
            get
            {
                throw new System.NotImplementedException();
            }
            set
            {
                throw new System.NotImplementedException();
            }
        }
        
        public PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            throw new System.NotImplementedException();
        }

        /// <summary>
        /// Always reports refraction as applied; the setter throws for any value.
        /// </summary>
        public bool DoesRefraction
        {
            get
            {
                return true;
            }
            set
            {
                throw new System.NotImplementedException();
            }
        }

        public EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                // Fixed answer with nothing queried from the mount.
                return EquatorialCoordinateType.equLocalTopocentric;
            }
        }

        public void FindHome()
        {
            CheckConnected("FindHome");
            // Returns as soon as Driver.Home returns; its return value is not checked.
            Driver.Home(DriverHandle);
        }

        public double FocalLength
        {
            get
            {
                throw new System.NotImplementedException();
            }
        }

        public double GuideRateDeclination
        {
            get
            {
                throw new System.NotImplementedException();
            }
            set
            {
                throw new System.NotImplementedException();
            }
        }

        public double GuideRateRightAscension
        {
            get
            {
                throw new System.NotImplementedException();
            }
            set
            {
                throw new System.NotImplementedException();
            }
        }

        public bool IsPulseGuiding
        {
            get
            {
                byte val;
                CheckConnected("get IsPulseGuiding");
                if (Driver.GetBoolean(DriverHandle, 14, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        /// <summary>
        /// Rate 0 stops the axis using the direction code stored by its last start and then clears
        /// that code. A nonzero rate picks one of four speed indexes from its magnitude, sets it
        /// with SetSpeed, and starts the axis in the direction given by the sign.
        /// </summary>
        public void MoveAxis( TelescopeAxes Axis, double Rate)
        {
            uint Speed = 0;
            CheckConnected("MoveAxis");
            if (Rate == 0)
            {
                switch( Axis)
                {
                    case TelescopeAxes.axisPrimary:
                            Driver.StopMove(DriverHandle, LastDirectionRA);
                            LastDirectionRA = 0;
                            break;
                    case TelescopeAxes.axisSecondary:
                            Driver.StopMove(DriverHandle, LastDirectionDec);
                            LastDirectionDec = 0;
                            break;
                    default: throw new InvalidValueException();
                }
            }
            else
            {
                double aRate;

                if (Rate < 0)
                    aRate = -Rate;
                else
                    aRate = Rate;
                // The magnitude is bucketed into speed indexes 0 to 3, e.g. Rate -2.0 gives aRate
                // 2.0 and Speed 1, Rate 0.5 gives Speed 0, and Rate 4.0 gives Speed 3.
                if (aRate < 1.5)
                    Speed = 0;
                else if (aRate > 1.5 && aRate < 2.5)
                    Speed = 1;
                else if (aRate > 2.5 && aRate < 3.5)
                    Speed = 2;
                else if (aRate > 3.5)
                    Speed = 3;

                // SetSpeed takes no axis argument, so the speed is set on the handle as a whole,
                // and it is set before StartMove.
                Driver.SetSpeed(DriverHandle, Speed);
                switch( Axis)
                {
                    case TelescopeAxes.axisPrimary:
                            // A negative rate maps to code 4 and a positive one to 3; the code is
                            // stored before StartMove so a later rate of 0 stops this same
                            // direction.
                            if( Rate < 0)
                                LastDirectionRA = 4;
                            else
                                LastDirectionRA = 3;
                            Driver.StartMove(DriverHandle, LastDirectionRA);
                            break;
                    case TelescopeAxes.axisSecondary:
                            // A negative rate maps to code 2 and a positive one to 1, stored the
                            // same way for the later stop.
                            if (Rate < 0)
                                LastDirectionDec = 2;
                            else
                                LastDirectionDec = 1;
                            Driver.StartMove(DriverHandle, LastDirectionDec);
                            break;
                    default: throw new InvalidValueException();
                }
            }
        }


        public string Name
        {
            get
            {
                return "Pulsar 2";
            }
        }

        public void Park()
        {
            CheckConnected("Park");
            Driver.Park(DriverHandle);
        }

        public void PulseGuide(ASCOM.DeviceInterface.GuideDirections Direction, int Duration)
        {
            CheckConnected("PulseGuide");
            switch (Direction)
            {
                // East and west pass the duration as the first argument and north and south as the
                // second, with the sign giving the direction, e.g. guideWest with 500 passes -500
                // and 0.
                case GuideDirections.guideEast: Driver.PulseGuide(DriverHandle, Duration, 0); break;
                case GuideDirections.guideWest: Driver.PulseGuide(DriverHandle, -Duration, 0); break;
                case GuideDirections.guideNorth: Driver.PulseGuide(DriverHandle, 0, Duration); break;
                case GuideDirections.guideSouth: Driver.PulseGuide(DriverHandle, 0, -Duration); break;                
            }
        }

        public double RightAscension
        {
            get
            {
                double ra, dec;
                CheckConnected("get RightAscension");
                if (DriverHandle != 0 && Driver.GetRADec(DriverHandle, out ra, out dec) != 0)
                {
                    // Radians to hours by multiplying by 12/π, e.g. π/2 rad gives 6 hours.
                    return ra * 3.81971863420548805845321432997308;
                }
                throw new System.NotImplementedException();
            }
        }

        public double RightAscensionRate
        {
            get
            {
                throw new System.NotImplementedException();
            }
            set
            {
                throw new System.NotImplementedException();
            }
        }

        public void SetPark()
        {
            CheckConnected("Park");
            Driver.SetPark(DriverHandle);
        }

        public PierSide SideOfPier
        {
            get
            {
                int pierside;
                CheckConnected("get SideOfPier");
                // Codes 2 and 3 map to east and west; any other code from a successful read is
                // reported as unknown, while a failed read throws.
                if (Driver.GetPierSide(DriverHandle, out pierside) != 0)
                {
                    switch(pierside)
                    {
                        case 2: return PierSide.pierEast;
                        case 3: return PierSide.pierWest;
                    }
                    return PierSide.pierUnknown;
                }
                throw new System.NotImplementedException();
            }
            set
            {
                CheckConnected("set SideOfPier");
                int pierside;
                switch( value)
                {
                    case PierSide.pierEast: pierside = 2; break;
                    case PierSide.pierWest: pierside = 3; break;
                    // pierUnknown, and any other value, is sent as code 1; a zero return from
                    // SetPierSide throws.
                    default: pierside = 1; break;
                }
                if (Driver.SetPierSide(DriverHandle, pierside) == 0)
                {
                    throw new System.NotImplementedException();
                }
            }
        }

        public double SiderealTime
        {
            get
            {
                double lmst, ltt;
                CheckConnected("get SiderealTime");
                // Returns the second output exactly as Driver gives it, with no unit conversion,
                // unlike the angle properties.
                if(Driver.GetHAST(DriverHandle, out lmst, out ltt) != 0)
                {
                    return ltt;
                }
                throw new System.NotImplementedException();
            }
        }

        public double SiteElevation
        {
            get
            {
                throw new System.NotImplementedException();
            }
            set
            {
                throw new System.NotImplementedException();
            }
        }

        public double SiteLatitude
        {
            get
            {
                double lon, lat;

                CheckConnected("get SiteLatitude");
                // Latitude and longitude come from the same call in radians; only lat is used and
                // converted to degrees.
                if (Driver.GetLonLat(DriverHandle, out lon, out lat) != 0)
                {
                    return lat * 57.29577951308232387415075885807;
                }
                throw new System.NotImplementedException();
            }
            set
            {
                double lon, lat;

                CheckConnected("set SiteLatitude");
                // The current longitude is read first because SetCoordinates writes both values;
                // it goes back unchanged with the new latitude converted from degrees to radians,
                // e.g. 45° becomes 0.7854.
                if (Driver.GetLonLat(DriverHandle, out lon, out lat) != 0)
                {
                    Driver.SetCoordinates( DriverHandle, lon, value * 0.017453292519943295);
                    return;
                }
                throw new System.NotImplementedException();
            }
        }

        public double SiteLongitude
        {
            get
            {
                double lon, lat;
                CheckConnected("get SiteLongitude");
                if (Driver.GetLonLat(DriverHandle, out lon, out lat) != 0)
                {
                    return lon * 57.29577951308232387415075885807;
                }
                throw new System.NotImplementedException();
            }
            set
            {
                double lon, lat;

                CheckConnected("set SiteLongitude");
                // Mirror of the latitude setter: the stored latitude is passed back unchanged and
                // only the longitude is replaced, converted to radians.
                if (Driver.GetLonLat(DriverHandle, out lon, out lat) != 0)
                {
                    Driver.SetCoordinates( DriverHandle, value * 0.017453292519943295, lat);
                    return;
                }
                throw new System.NotImplementedException();
            }
        }

        public short SlewSettleTime
        {
            get
            {
                throw new System.NotImplementedException();
            }
            set
            {
                throw new System.NotImplementedException();
            }
        }

        public void SlewToAltAz(double Azimuth, double Altitude)
        {
            throw new System.NotImplementedException();
        }

        public void SlewToAltAzAsync(double Azimuth, double Altitude)
        {
            throw new System.NotImplementedException();
        }

        public void SlewToCoordinates(double RightAscension, double Declination)
        {
            throw new System.NotImplementedException();
        }

        public void SlewToCoordinatesAsync(double RightAscension, double Declination)
        {
            CheckConnected("SlewToCoordinatesAsync");
            // Hours become radians via π/12 and degrees via π/180, e.g. RA 6 h gives 1.5708 and
            // Dec 45° gives 0.7854. GoTo takes no coordinates, so SetEQ has to store the target
            // first; the method returns once GoTo does.
            Driver.SetEQ(DriverHandle, RightAscension * 0.26179938779914941065960762313454, Declination * 0.017453292519943295);
            Driver.GoTo(DriverHandle);
        }

        public void SlewToTarget()
        {
            throw new System.NotImplementedException();
        }

        public void SlewToTargetAsync()
        {
            CheckConnected("SlewToTargetAsync");
            // No coordinates are passed: GoTo heads for whatever target SetEQ last stored, whether
            // from the TargetRightAscension or TargetDeclination setters or from an earlier slew
            // or sync.
            Driver.GoTo(DriverHandle);
        }

        public bool Slewing
        {
            get
            {
                byte val;
                CheckConnected("get Slewing");
                if (Driver.GetBoolean(DriverHandle, 13, out val) != 0)
                {
                    return val != 0;
                }
                throw new ASCOM.PropertyNotImplementedException();
            }
        }

        public void SyncToAltAz(double Azimuth, double Altitude)
        {
            throw new System.NotImplementedException();
        }

        public void SyncToCoordinates(double RightAscension, double Declination)
        {
            CheckConnected("SyncToCoordinates");
            // Same conversion as SlewToCoordinatesAsync, then Synchronize; because SetEQ is also
            // the store behind the Target properties, these coordinates remain the target
            // afterwards.
            Driver.SetEQ(DriverHandle, RightAscension * 0.26179938779914941065960762313454, Declination * 0.017453292519943295);
            Driver.Synchronize(DriverHandle);
        }

        public void SyncToTarget()
        {
            CheckConnected("SyncToTarget");
            // Synchronizes on the target last stored through SetEQ, as SlewToTargetAsync does for
            // GoTo.
            Driver.Synchronize(DriverHandle);
        }

        public double TargetDeclination
        {
            get
            {
                double ra, dec;

                CheckConnected("get TargetDeclination");
                // GetTargetRADec returns the stored target in radians; dec is converted here to
                // degrees.
                if(Driver.GetTargetRADec(DriverHandle, out ra, out dec) != 0)
                {
                    return dec * 57.29577951308232387415075885807;
                }
                throw new System.NotImplementedException();
            }
            set
            {
                double ra, dec;

                CheckConnected("set TargetDeclination");
                // The target RA is read back first because SetEQ writes both values; it is passed
                // on in radians unchanged.
                if(Driver.GetTargetRADec(DriverHandle, out ra, out dec) != 0)
                {
                    Driver.SetEQ(DriverHandle, ra, value * 0.017453292519943295);
                    return;
                }
                throw new System.NotImplementedException();
            }
        }

        public double TargetRightAscension
        {
            get
            {
                double ra, dec;

                CheckConnected("get TargetRightAscension");
                if (Driver.GetTargetRADec(DriverHandle, out ra, out dec) != 0)
                {
                    // Radians to hours via 12/π, e.g. π rad gives 12 h.
                    return ra * 3.8197186342054880584532143299731;
                }
                throw new System.NotImplementedException();
            }
            set
            {
                double ra, dec;

                CheckConnected("set TargetRightAscension");
                if (Driver.GetTargetRADec(DriverHandle, out ra, out dec) != 0)
                {
                    // Hours to radians via π/12 with the stored declination kept, e.g. 3 h becomes
                    // 0.7854.
                    Driver.SetEQ(DriverHandle, value * .2617993877991494, dec);
                    return;
                }
                throw new System.NotImplementedException();
            }
        }

        public bool Tracking
        {
            get
            {
                int track;

                CheckConnected("get Tracking");
                if (Driver.GetTracking(DriverHandle, out track) != 0)
                {
                    // Code 1 reads as not tracking; any other code, including the rate codes 2 to
                    // 4 that TrackingRate uses, reads as tracking.
                    return track != 1;
                }
                throw new System.NotImplementedException();
            }
            set
            {
                CheckConnected("set Tracking");
                if (value)
                {
                    // Turning tracking on always sends code 2, the code TrackingRate maps to
                    // sidereal, so a lunar or solar rate chosen earlier is replaced.
                    if (Driver.SetTracking(DriverHandle, 2) == 0)
                    {
                        throw new System.NotImplementedException();
                    }
                }
                else
                {
                    if (Driver.SetTracking(DriverHandle, 1) == 0)
                    {
                        throw new System.NotImplementedException();
                    }
                }
            }
        }

        public DriveRates TrackingRate
        {
            get
            {
                int track;
                CheckConnected("get TrackingRate");
                if (Driver.GetTracking(DriverHandle, out track) != 0)
                {
                    // Codes 2, 3 and 4 map to sidereal, lunar and solar; code 1, which Tracking
                    // reads as off, and any other code throw.
                    switch (track)
                    {
                        case 2: return DriveRates.driveSidereal;
                        case 3: return DriveRates.driveLunar;
                        case 4: return DriveRates.driveSolar;
                        default: throw new System.NotImplementedException();
                    }
                }
                throw new System.NotImplementedException();
            }
            set
            {
                int track;
                CheckConnected("set TrackingRate");

                // Only the three rates that have a code are accepted; any other DriveRates value
                // throws before Driver is called.
                switch (value)
                {
                    case DriveRates.driveSidereal:
                        track = 2;
                        break;
                    case DriveRates.driveLunar:
                        track = 3;
                        break;
                    case DriveRates.driveSolar:
                        track = 4;
                        break;
                    default:
                        throw new System.NotImplementedException();
                }
                // Because the tracking state and the rate share one code, setting a rate here also
                // makes Tracking read true.
                if (Driver.SetTracking(DriverHandle, track) == 0)
                {
                    throw new System.NotImplementedException();
                }
            }
        }

        public ITrackingRates TrackingRates
        {
            get
            {
                // Returns the single collection built in the constructor; needs no connection.
                return _TrackingRates;
            }
        }

        public DateTime UTCDate
        {
            get
            {
                // Returns the computer's own clock, not a time read from the mount, and needs no
                // connection.
                return DateTime.UtcNow;
            }
            set
            {
                CheckConnected("set UTCDate");
                // Each DateTime component, milliseconds included, is sent as a separate argument;
                // a zero return throws.
                if (Driver.SetDateTimeUTC(DriverHandle, value.Year, value.Month, value.Day, 
                                                        value.Hour, value.Minute, value.Second, value.Millisecond) == 0)
                {
                    throw new System.NotImplementedException();
                }
            }
        }

        public void Unpark()
        {
            CheckConnected("Unpark");
            // The return value of Driver.Unpark is not checked.
            Driver.Unpark(DriverHandle);
        }

        #endregion
    }
}
