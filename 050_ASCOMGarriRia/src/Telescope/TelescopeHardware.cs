using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using ASCOM.GarriRia.Connection;
using ASCOM.GarriRia.Device;
using ASCOM.GarriRia.TelescopeDriver;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;

namespace ASCOM.GarriRia.Telescope
{
    /// <summary>
    /// ASCOM Telescope hardware class for GarriRia.
    /// </summary>
    [HardwareClass()] // Class attribute flags this as an ASCOM hardware class that needs special handling
    internal static class TelescopeHardware
    {
        // Constants used for Profile persistence
        internal const string traceStateProfileName = "Trace Level";
        internal const string traceStateDefault = "false";

        internal const string experimentalModeProfileName = "Experimental Mode";
        internal const string experimentalModeDefault = "false";

        internal const string connectionTypeProfileName = "Connection Type";
        internal const string connectionTypeDefault = "UDP";

        internal const string ipAddressProfileName = "IP Address";
        internal const string ipAddressDefault = "Auto";

        internal const string portProfileName = "Port";
        internal const string portDefault = "60023";

        internal const string piersideProfileName = "Side Of Pier";
        internal const string piersideDefault = "pierEast";

        internal const string atParkProfileName = "At Park";
        internal const string atParkDefault = "false";

        internal const string parkPositionAltProfileName = "Park Position Alt";
        internal const double parkPositionAltDefault = 0.0;

        internal const string parkPositionAzProfileName = "Park Position Az";
        internal const double parkPositionAzDefaultNorth = 270.0;
        internal const double parkPositionAzDefaultSouth = 90.0;

        internal const string initMountProfileName = "Init Mount";
        internal const string initMountDefault = "true";

        #region Private variables and hardware interface methods

        private static string DriverProgId = ""; // ASCOM DriverID (COM ProgID) for this driver, the value is set by the driver's class initialiser.
        private static string DriverDescription = ""; // The value is set by the driver's class initialiser.
        internal static string comPort; // COM port name (if required)
        private static bool connectedState; // Local server's connected state
        private static bool runOnce = false; // Flag to enable "one-off" activities only to run once.

        internal static Util utilities; // ASCOM Utilities object for use as required
        internal static AstroUtils astroUtilities; // ASCOM AstroUtilities object for use as required
        internal static TraceLogger tl; // Local server's trace logger object for diagnostic log with information that you specify

        internal static bool isExperimental = false;

        internal static WirelessUnit device = null;

        internal static ConnectionParam tcpParam = new ConnectionParam { type = ConnectionType.TCP, ipAddress = "192.168.4.1", port = 60023 };
        internal static ConnectionParam udpParam = new ConnectionParam { type = ConnectionType.UDP, ipAddress = "192.168.6.1", port = 60023 };

        private static bool _isAtHome;
        private static bool _isAtPark;

        private static double _parkPositionAlt;
        private static double _parkPositionAz;

        private static double _targetRightAscension = double.NaN;
        private static double _targetDeclination = double.NaN;

        private static double _axisPrimaryRate = 0;
        private static double _axisSecondaryRate = 0;

        private static double _elevation = 0;
        #endregion

        /// <summary>
        /// Initializes static members of the <see cref="TelescopeHardware"/> class.
        /// Initialises the hardware (once only).
        /// Must be private, to prevent code outside this class from running it.
        /// </summary>
        /// <exception cref="Exception"></exception>
        static TelescopeHardware()
        {
            try
            {
                // This static constructor is called (once only) the first time this class is used by any instance.
                // It is used to perform one-off initialisation.
                // Note that, in the spirit of "no surprises", this constructor does as little as possible.

                // Create the hardware trace logger in the static initialiser.
                // All other initialisation is performed in InitialiseHardware().
                // Hardware trace logging is initially enabled, so the InitialiseHardware() method can log its initialisation.
                tl = new TraceLogger("", "GarriRia.Hardware");

                // Init some things we can use elsewhere from the outset.
                DriverProgId = Telescope.DriverProgId;
                // The device object must exist before ReadProfile, because the profile values are
                // stored onto it.
                device = new WirelessUnit();
                // The profile is read here so that the trace state and connection settings apply
                // before the first connect.
                ReadProfile();

                LogMessage("TelescopeHardware", $"Static initialiser completed.");
            }
            catch (Exception ex)
            {
                try { LogMessage("TelescopeHardware", $"Initialisation exception: {ex}"); } catch { }
                MessageBox.Show($"{ex.Message}", $"Exception creating {Telescope.DriverProgId}", MessageBoxButtons.OK, MessageBoxIcon.Error);
                // The exception is rethrown after showing it, so the type initialiser fails and
                // every later use of this class throws TypeInitializationException.
                throw;
            }
        }

        /// <summary>
        /// Place device initialisation code here
        /// </summary>
        /// <remarks>Called every time a new instance of the driver is created.</remarks>
        internal static void InitialiseHardware()
        {
            // This method is called by the driver Init() method as a part of the driver's initialisation.
            // Note that in the spirit of "no surprises", this method does as little as possible.

            LogMessage("InitialiseHardware", $"Start.");

            // Initialise once
            if (!runOnce)
            {
                LogMessage("InitialiseHardware", $"Starting one-off initialisation.");

                DriverDescription = Telescope.DriverDescription; // Value read from the COM registration.

                LogMessage("InitialiseHardware", $"ProgID: {DriverProgId}, Description: {DriverDescription}");

                connectedState = false; // Initialise connected to false
                utilities = new Util(); //Initialise Util object
                astroUtilities = new AstroUtils(); // Initialise AstroUtils object

                LogMessage("InitialiseHardware", $"Completed basic initialisation");
                LogMessage("InitialiseHardware", $"One-off initialisation complete.");
                runOnce = true; // Set the flag to ensure that this code is not run again
            }
        }

        /// <summary>
        /// Display the ASCOM Setup Dialog form.
        /// If the user clicks the OK button to dismiss the form, then
        /// the new settings are saved.
        /// THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
        /// </summary>
        /// <remarks>
        /// <para>Only called by ASCOM client applications using the ASCOM Diagnostics COM object.</para>
        /// <para><b>OMIT</b> from World Wide Web or other client server systems where it serves no function.</para>
        /// </remarks>
        public static void SetupDialog()
        {
            using (SetupDialogForm F = new SetupDialogForm())
            {
                F.TopMost = true;  // make sure this dialog box is at the front
                var result = F.ShowDialog();
                if (result == System.Windows.Forms.DialogResult.OK)
                {
                    // Settings are saved only when the dialog is closed with OK; cancel leaves the
                    // profile untouched.
                    WriteProfile();
                }
            }
        }

        /// <summary>
        /// Returns the list of action names supported by this driver.
        /// </summary>
        /// <value>An ArrayList of strings (SafeArray collection) containing the names of supported actions.</value>
        /// <exception cref="PropertyNotImplementedException">Must throw a <see cref="PropertyNotImplementedException"/> exception if the list is empty,
        /// ie. there are no supported Actions.</exception>
        /// <remarks>
        /// <para>This method must be implemented, but need not return any information (just an empty ArrayList) if the driver 
        /// does not support the Action() method for client access.</para>
        /// <para>This is a method that must be present in device drivers that support Actions (i.e. DriverVersion 2 or higher).</para>
        /// <para>If you wish your driver to provide features that cannot be accessed via the ASCOM Interface Specification 
        /// then this is done by means of Action() commands that your client can send to specify what that additional feature is,
        /// and receive replies.</para>
        /// <para> An example might be a driver for a Camera. The main API allows control of image capture etc., but also offers
        /// control of Peltier cooling, which is not supported in the camera specification. To allow clients to use this, a method in the 
        /// camera called SupportedActions would be provided to return strings that represent methods for which the Peltier
        /// cooling type of device (the camera perspective device) being developed would like to expose to client applications.</para>
        /// <para>In this case, for example, the supported actions might include method names such as EnablePeltier, SetPeltierTemperature, 
        /// GetPeltierDrive ... etc.</para>
        /// <para>The SetupDialog() method is a good place to put code that prompts the users what action they wish, however, DO NOT
        /// display user interface messages unless the client application has set the UserInteractive flag. <see cref="SetupDialog"/>
        /// will only be going if UserInteractive is false (i.e. running from client) the SetupDialog must only log things that
        /// it does, and not display a User Interface.</para>
        /// <para>If you want to call the Action method, you can simply call it directly or you can use the technique shown below
        /// that ensures your client can run on many different device types.</para>
        /// <example>
        /// The code snippet below shows how to ensure compatability with all driver versions, hadling the <see cref="PropertyNotImplementedException"/> 
        /// exception and using the <see cref="DriverInfo"/> (<c>DriverVersion</c> for V1 drivers) property to call the Action method only when it is supported.
        /// <code>
        ///  If Left (Device.DriverInfo, 1) = "2" Then ' The driver reports that it is at least ASCOM V2 so is likely to support Actions
        ///     Try
        ///        Console.WriteLine "Supported Actions:"
        ///        Dim ActionList As ArrayList = Device.SupportedActions  ' Get the list of supported actions
        ///        For Each Action As String In ActionList
        ///           Console.WriteLine " - " & Action  ' Write each supported action to the debug log
        ///        Next
        ///     Catch ex As ASCOM.PropertyNotImplementedException
        ///        Console.WriteLine "The driver threw a PropertyNotImplementedException, so does not really support Actions after all."
        ///        ' Do something appropriate here to handle the driver not supporting Actions...   
        ///     End Try
        ///  Else
        ///     Console.WriteLine "The driver reports that it is not V2 or higher so does not support Actions."
        ///     ' Do something appropriate here to handle the driver not supporting Actions...
        ///  End If
        /// </code>
        /// </example>
        /// </remarks>
        public static System.Collections.ArrayList SupportedActions
        {
            get
            {
                LogMessage("SupportedActions Get", "Returning empty ArrayList");
                return new System.Collections.ArrayList();
            }
        }

        /// <summary>
        /// Invokes the specified device-specific custom action.
        /// </summary>
        /// <param name="ActionName">A well known name agreed by interested parties that represents the action to be carried out.</param>
        /// <param name="ActionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
        /// <returns>A string response. May contain significant whitespace to be parsed by the client application.</returns>
        /// <exception cref="ActionNotImplementedException">Throw this exception if it is not possible to carry out an Action on the device or if the action is not implemented</exception>
        /// <exception cref="DriverException">It is recommended that all Action methods should throw an exception on receipt of
        /// an unsupported ActionName value</exception>
        /// <remarks>
        /// <para>
        /// This method is a member of the driver-specific interface and is called by the client as follows:
        /// <code>Dim StringResponse As String = TheDriver.Action("MyAction", "Param1=23|Param2=42| ... |ParamN=99")</code>
        /// </para>
        /// <para>
        /// This method provides an "out-of-band" facility for passing driver-specific configuration commands and data between a client and the
        /// device. The parameters and response are not prescribed by the ASCOM specification and can be used in any way that the driver developer
        /// decides, provided both the driver and client are aware of the interpretation.
        /// </para>
        /// <para>The action name is not case sensitive and may not contain the equals symbol (=) or the vertical bar symbol (|).</para>
        /// <para>In order to facilitate extraction of the returned information by the client you are encouraged to 
        /// return the string in a format similar to the Parameters one, i.e. within a single string multiple values may be returned if they
        /// are separated by a vertical bar symbol (|). Consider whether you can do this in a way that does not rely on the user of the
        /// client to know how to parse the return data.</para>
        /// <para>It is recommended that driver Action names are prefixed with a short 'Vendor:' indication, enough to make it unlikely
        /// that two vendors would use the same Action name, for example 'ACME:Raise by 3 cm'.</para>
        /// <para>If the device does not support actions, it is recommended that the driver return an empty ArrayList.</para>
        /// </remarks>
        public static string Action(string actionName, string actionParameters)
        {
            LogMessage("Action", $"Action {actionName}, parameters {actionParameters} is not implemented");
            throw new ActionNotImplementedException("Action " + actionName + " is not implemented by this driver");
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
        /// <exception cref="MethodNotImplementedException">Throw this exception if no commands are implemented by this driver.</exception>
        /// <exception cref="NotConnectedException">If the device is not connected</exception>
        /// <exception cref="DriverException">It is recommended that all methods throw an exception if no commands are implemented by the driver.</exception>
        /// <remarks>
        /// <b>Typical use:</b> This method may used by client software as a "back-door" to access 
        /// driver features not available or accessible via the ASCOM Telescope interface.
        /// </remarks>
        public static void CommandBlind(string command, bool raw)
        {
            // The connection check comes first, so a disconnected client gets
            // NotConnectedException rather than not-implemented.
            CheckConnected("CommandBlind");
            throw new MethodNotImplementedException($"CommandBlind - Command:{command}, Raw: {raw}.");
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
        /// <exception cref="MethodNotImplementedException">Throw this exception if no commands are implemented by this driver.</exception>
        /// <exception cref="NotConnectedException">If the device is not connected</exception>
        /// <exception cref="DriverException">It is recommended that all methods throw an exception if no commands are implemented by the driver.</exception>
        /// <remarks>
        /// <b>Typical use:</b> This method may used by client software as a "back-door" to access 
        /// driver features not available or accessible via the ASCOM Telescope interface.
        /// </remarks>
        public static bool CommandBool(string command, bool raw)
        {
            CheckConnected("CommandBool");
            throw new MethodNotImplementedException($"CommandBool - Command:{command}, Raw: {raw}.");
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
        /// <returns>
        /// Returns the string response received from the device.
        /// </returns>
        /// <exception cref="MethodNotImplementedException">Throw this exception if no commands are implemented by this driver.</exception>
        /// <exception cref="NotConnectedException">If the device is not connected</exception>
        /// <exception cref="DriverException">It is recommended that all methods throw an exception if no commands are implemented by the driver.</exception>
        /// <remarks>
        /// <b>Typical use:</b> This method may used by client software as a "back-door" to access 
        /// driver features not available or accessible via the ASCOM Telescope interface.
        /// </remarks>
        public static string CommandString(string command, bool raw)
        {
            CheckConnected("CommandString");

            throw new MethodNotImplementedException($"CommandString - Command:{command}, Raw: {raw}.");
        }

        /// <summary>
        /// Dispose the late-bound interface, if needed. Will release it via COM if it is a COM object, else if native .NET will just dereference it
        /// for garbage collection.
        /// </summary>
        public static void Dispose()
        {
            try { LogMessage("Dispose", $"Disposing of assets and closing down."); } catch { }

            // Each resource is released in its own try block so that one failure does not stop the
            // others from being released, including stopping the device connection last.
            try
            {
                // Clean up the trace logger and utility objects
                tl.Enabled = false;
                tl.Dispose();
                tl = null;
            }
            catch { }

            try
            {
                utilities.Dispose();
                utilities = null;
            }
            catch { }

            try
            {
                astroUtilities.Dispose();
                astroUtilities = null;
            }
            catch { }

            try
            {
                device.StopConnection();
            }catch { }
        }

        /// <summary>
        /// Set True to connect to the device hardware. Set False to disconnect from the device hardware.
        /// You can also read the property to check whether it is connected. This reports the current hardware state.
        /// </summary>
        /// <value><c>true</c> if connected to the hardware; otherwise, <c>false</c>.</value>
        /// <exception cref="ASCOM.DriverException">Must throw a <see cref="ASCOM.DriverException"/> if the call was not successful</exception>
        /// <remarks>
        /// <para>
        /// Do not use a NOT CONNECTED exception to signify a link failure. Instead use a DRIVER EXCEPTION because
        /// the NOT CONNECTED exception indicates to a client application that it should set the Connected property to true in
        /// response to the exception, which would likely just result in another NOT CONNECTED exception.
        /// </para>
        /// <para>
        /// If the device hardware connection is shared between two drivers, for example a digital hub and a focuser share the
        /// same serial connection, Connected must return true if either driver is connected.
        /// </para>
        /// </remarks>
        public static bool Connected
        {
            get
            {
                LogMessage("Connected", $"Get {IsConnected}");
                return IsConnected;
            }
            set
            {
                LogMessage("Connected", $"Set {value}");
                // Setting the current state again is a no-op, so repeated connects or disconnects
                // send nothing to the device.
                if (value == IsConnected)
                    return;

                if (value)
                {
                    LogMessage("Connected Set", "Connecting to device");
                    // UDP is the default. A stored address other than "Auto" is used directly on
                    // the fixed port 60023, with no station-mode query.
                    ConnectionParam param = udpParam;
                    if (device.connectIPAddress != ipAddressDefault)
                    {
                        param = new ConnectionParam { type = ConnectionType.UDP, ipAddress = device.connectIPAddress, port= 60023 };
                    }
                    else
                    {
                        // In "Auto" mode the station-mode address is used only when the mount
                        // reports station mode as connected (value 1) and the address it answers
                        // from matches that station address. Otherwise the default UDP parameters
                        // stay in force.
                        if (device.RequestStationModeEnable())
                        {
                            if (device.stationModeConnected == 1)
                            {
                                if (device.remoteEndPointAddress.Equals(device.stationModeIPAddress))
                                {
                                    param = new ConnectionParam { type = ConnectionType.UDP, ipAddress = device.stationModeIPAddress, port = 60023 };
                                }
                            }
                        }
                    }
                    // If the connection fails, it is stopped again so that no half-open link
                    // remains. The property then throws a DriverException with connectedState false.
                    connectedState = device.StartConnection(param);
                    if(connectedState != true)
                    {
                        device.StopConnection();
                        throw new DriverException("Failed to connect to the device");
                    }
                }
                else
                {
                    LogMessage("Connected Set", "Disconnecting from device");

                    device.StopConnection();
                    connectedState = false;
                }
            }
        }

        /// <summary>
        /// Returns a description of the device, such as manufacturer and model number. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        /// <exception cref="ASCOM.NotConnectedException">If the device is not connected</exception>
        /// <exception cref="ASCOM.DriverException">Must throw a <see cref="ASCOM.DriverException"/> if the call was not successful</exception>
        /// <remarks>
        /// <para>
        /// It is recommended that this property be pre-initialised to an appropriate value in the
        /// driver <see cref="TelescopeHardware.InitialiseHardware()"/> method, so that it can be read and used without triggering
        /// exceptions for cases where the driver is not connected, or did not otherwise establish
        /// the driver/device relationship.
        /// </para>
        /// </remarks>
        public static string Description
        {
            get
            {
                LogMessage("Description Get", DriverDescription);
                return DriverDescription;
            }
        }

        /// <summary>
        /// Returns a description of the driver, such as driver name, version, and copyright information. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        /// <exception cref="ASCOM.NotConnectedException">If the device is not connected</exception>
        /// <exception cref="ASCOM.DriverException">Must throw a <see cref="ASCOM.DriverException"/> if the call was not successful</exception>
        /// <remarks>
        /// Should not include a new line (<c>'\n'</c>). If you need to present a multi-line string, you should expose
        /// multiple lines of output to the client, call this method repeatedly to retrieve each
        /// line of output, and display each line separately, on its own line, in the client.
        /// </remarks>
        public static string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = $"Information about the driver itself. Version: {version.Major}.{ version.Minor}";
                LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        /// <summary>
        /// A string containing only the major and minor version of the driver.
        /// </summary>
        /// <exception cref="ASCOM.NotConnectedException">If the device is not connected</exception>
        /// <exception cref="ASCOM.DriverException">Must throw a <see cref="ASCOM.DriverException"/> if the call was not successful</exception>
        /// <remarks>
        /// This must be in the form "<c>n.n</c>".
        /// Not to be confused with the First Edition ASCOM DeviceInterface standard version that is supported by this driver, which is obtained through the <see cref="InterfaceVersion" /> property.
        /// </remarks>
        public static string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, $"{version.Major}.{version.Minor}");
                LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        /// <summary>
        /// The interface version number that this device supports. 
        /// </summary>
        /// <value><c>1</c> for devices that implement the original ITelescope interface as published July 2005, <c>3</c> for Interface Version 3 in .NET</value>
        /// <exception cref="ASCOM.NotConnectedException">If the device is not connected</exception>
        /// <exception cref="ASCOM.DriverException">Must throw a <see cref="ASCOM.DriverException"/> if the call was not successful</exception>
        /// <remarks>Clients can detect the device API version by reading this property.</remarks>
        public static short InterfaceVersion
        {
            get
            {
                LogMessage("InterfaceVersion Get", "3");
                // Reports interface version 3.
                return Convert.ToInt16("3");
            }
        }

        /// <summary>
        /// The short name of the driver, for display purposes
        /// </summary>
        /// <value>The name.</value>
        /// <exception cref="ASCOM.NotConnectedException">If the device is not connected</exception>
        /// <exception cref="ASCOM.DriverException">Must throw a <see cref="ASCOM.DriverException"/> if the call was not successful</exception>
        public static string Name
        {
            get
            {
                string name = "Short driver name - please customise";
                LogMessage("Name Get", name);
                return name;
            }
        }

        #region ITelescope Implementation
        internal static void AbortSlew()
        {
            // A parked mount rejects the abort before any command is sent.
            if (_isAtPark)
                throw new ParkedException();

            // A goto is stopped the same way whatever the target type. Only a goto to a target
            // type below Position also clears the home flag, so after aborting such a goto AtHome
            // no longer reports true.
            if (device.mountStatus == (int)MountStatusType.Goto)
            {
                if(device.targetObjectType >= (int)TargetObjectType.Position)
                {
                    if (!device.StopMount())
                        throw new DriverException("Failed to send command");
                }
                else
                {
                    if (!device.StopMount())
                        throw new DriverException("Failed to send command");
                    _isAtHome = false;
                }
            }
            // Axis motion is stopped by sending zero rates for both axes and clearing the stored
            // rates. A later MoveAxis on one axis therefore does not restart the other.
            if (device.isAxisMoving)
            {
                _axisPrimaryRate = 0;
                _axisSecondaryRate = 0;
                if (!device.MoveRaDec(3, _axisPrimaryRate, _axisSecondaryRate))
                    throw new DriverException("Failed to send command");
            }
        }

        internal static AlignmentModes AlignmentMode => AlignmentModes.algGermanPolar;

        internal static double Altitude
        {
            get
            {
                LogMessage("Altitude", device.altitude.ToString());
                return device.altitude;
            }
        }

        internal static double ApertureArea
        {
            get
            {
                double value = 1.0;
                LogMessage("ApertureArea Get", value.ToString());
                return value;
            }
        }

        internal static double ApertureDiameter
        {
            get
            {
                double value = 1.0;
                LogMessage("ApertureDiameter Get", value.ToString());
                return value;
            }
        }

        internal static bool AtHome
        {
            get
            {
                LogMessage("AtHome", "Get - " + _isAtHome.ToString());
                return _isAtHome;
            }
        }

        internal static bool AtPark
        {
            get
            {
                LogMessage("AtPark", "Get - " + _isAtPark.ToString());
                return _isAtPark;
            }
        }

        internal static IAxisRates AxisRates(TelescopeAxes Axis)
        {
            LogMessage("AxisRates", "Get - " + Axis.ToString());
            return new AxisRates(Axis);
        }

        internal static double Azimuth
        {
            get
            {
                LogMessage("Azimuth Get", device.azimuth.ToString());
                return device.azimuth;
            }
        }

        internal static bool CanFindHome
        {
            get
            {
                bool canFindHome = true;
                LogMessage("CanFindHome", "Get - " + canFindHome.ToString());
                return canFindHome;
            }
        }

        internal static bool CanMoveAxis(TelescopeAxes Axis)
        {
            LogMessage("CanMoveAxis", "Get - " + Axis.ToString());
            switch (Axis)
            {
                case TelescopeAxes.axisPrimary: return true;
                case TelescopeAxes.axisSecondary: return true;
                case TelescopeAxes.axisTertiary: return false;
                default: throw new InvalidValueException("CanMoveAxis", Axis.ToString(), "0 to 2");
            }
        }

        internal static bool CanPark
        {
            get
            {
                LogMessage("CanPark", "Get - " + false.ToString());
                return true;
            }
        }

        internal static bool CanPulseGuide
        {
            get
            {
                bool canPulseGuide = true;
                LogMessage("CanPulseGuide", "Get - " + canPulseGuide.ToString());
                return canPulseGuide;
            }
        }

        internal static bool CanSetDeclinationRate
        {
            get
            {
                LogMessage("CanSetDeclinationRate", "Get - " + false.ToString());
                return false;
            }
        }

        internal static bool CanSetGuideRates
        {
            get
            {
                bool canSetGuideRates = true;
                LogMessage("CanSetGuideRates", "Get - " + canSetGuideRates.ToString());
                return canSetGuideRates;
            }
        }

        internal static bool CanSetPark
        {
            get
            {
                LogMessage("CanSetPark", "Get - " + false.ToString());
                return true;
            }
        }

        internal static bool CanSetPierSide
        {
            get
            {
                LogMessage("CanSetPierSide", "Get - " + false.ToString());
                return false;
            }
        }

        internal static bool CanSetRightAscensionRate
        {
            get
            {
                LogMessage("CanSetRightAscensionRate", "Get - " + false.ToString());
                return false;
            }
        }

        internal static bool CanSetTracking
        {
            get
            {
                bool canSetTracking = true;
                LogMessage("CanSetTracking", "Get - " + canSetTracking.ToString());
                return canSetTracking;
            }
        }

        internal static bool CanSlew
        {
            get
            {
                bool canSlew = true;
                LogMessage("CanSlew", "Get - " + canSlew.ToString());
                return canSlew;
            }
        }

        internal static bool CanSlewAltAz
        {
            get
            {
                bool canSlewAltAz = true;
                LogMessage("CanSlewAltAz", "Get - " + canSlewAltAz.ToString());
                return canSlewAltAz;
            }
        }

        internal static bool CanSlewAltAzAsync
        {
            get
            {
                bool canSlewAltAzAsync = true;
                LogMessage("CanSlewAltAzAsync", "Get - " + canSlewAltAzAsync.ToString());
                return canSlewAltAzAsync;
            }
        }

        internal static bool CanSlewAsync
        {
            get
            {
                bool canSlewAsync = true;
                LogMessage("CanSlewAsync", "Get - " + canSlewAsync.ToString());
                return canSlewAsync;
            }
        }

        internal static bool CanSync
        {
            get
            {
                bool canSync = true;
                LogMessage("CanSync", "Get - " + canSync.ToString());
                return canSync;
            }
        }

        internal static bool CanSyncAltAz
        {
            get
            {
                bool canSyncAltAz = true;
                LogMessage("CanSyncAltAz", "Get - " + canSyncAltAz.ToString());
                return canSyncAltAz;
            }
        }

        internal static bool CanUnpark
        {
            get
            {
                bool canUnpark = true;
                LogMessage("CanUnpark", "Get - " + canUnpark.ToString());
                return canUnpark;
            }
        }

        internal static double Declination
        {
            get
            {
                double declination = device.declination;
                LogMessage("Declination", "Get - " + utilities.DegreesToDMS(declination, ":", ":"));
                return declination;
            }
        }

        internal static double DeclinationRate
        {
            get
            {
                double declinationRate = 0.0;
                LogMessage("DeclinationRate", "Get - " + declinationRate.ToString());
                return declinationRate;
            }
            set
            {
                LogMessage("DeclinationRate Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("DeclinationRate", true);
            }
        }

        internal static PierSide DestinationSideOfPier(double RightAscension, double Declination)
        {
            if (!device.RequestDestinationPierSideRaDec(RightAscension, Declination))
                throw new DriverException("Failed to send command");
            // The mount reports which side the tube will be on. The ASCOM pier side is mirrored by
            // hemisphere, so the same device answer maps to opposite values north and south of the
            // equator. Here latitude 0 counts as northern. Any other device value is reported as
            // unknown rather than thrown.
            switch (device.destinationSideOfPier)
            {
                case (int)MeasurementPierSide.pierOTAOnWestSide:
                    if (device.latitude < 0)
                        return PierSide.pierWest;
                    else
                        return PierSide.pierEast;
                case (int)MeasurementPierSide.pierOTAOnEastSide:
                    if (device.latitude < 0)
                        return PierSide.pierEast;
                    else
                        return PierSide.pierWest;
                default:
                    return PierSide.pierUnknown;
            }
        }

        internal static bool DoesRefraction
        {
            get
            {
                LogMessage("DoesRefraction Get", "Not implemented");
                throw new PropertyNotImplementedException("DoesRefraction", false);
            }
            set
            {
                LogMessage("DoesRefraction Set", "Not implemented");
                throw new PropertyNotImplementedException("DoesRefraction", true);
            }
        }

        internal static EquatorialCoordinateType EquatorialSystem
        {
            get
            {
                EquatorialCoordinateType equatorialSystem = EquatorialCoordinateType.equLocalTopocentric;
                LogMessage("DeclinationRate", "Get - " + equatorialSystem.ToString());
                return equatorialSystem;
            }
        }

        internal static void FindHome()
        {
            if (_isAtPark)
                throw new ParkedException();

            if (!device.GotoHome())
                throw new DriverException("Failed to send command");
            // AtHome is set as soon as the home command is accepted, before the mount gets there.
            // Every later motion or sync clears it.
            _isAtHome = true;
        }

        internal static double FocalLength
        {
            get
            {
                LogMessage("FocalLength Get", "Not implemented");
                throw new PropertyNotImplementedException("FocalLength", false);
            }
        }

        internal static double GuideRateDeclination
        {
            get
            {
                double value = TelescopeUtil.ConvertSiderealRateToDegreePerSecond(device.guideSpeedDEC);
                LogMessage("GuideRateDeclination Get", $"{value.ToString()}");
                return value;
            }
            set
            {
                // The client's guide rate is in degrees per second and the mount takes
                // sidereal-rate units. The RA speed currently on the device is sent back unchanged
                // alongside the new Dec speed, because one command sets both.
                double siderealRate = TelescopeUtil.ConvertDegreePerSecondToSiderealRate(value);
                LogMessage("GuideRateDeclination Set", $"{siderealRate.ToString()}");
                if (!device.SetAutoguideSpeed(device.guideSpeedRA, (float)siderealRate))
                   throw new DriverException("Failed to send command");                
            }
        }

        internal static double GuideRateRightAscension
        {
            get
            {
                double value = TelescopeUtil.ConvertSiderealRateToDegreePerSecond(device.guideSpeedRA);
                LogMessage("GuideRateRightAscension Get", $"{value.ToString()}");
                return value;
            }
            set
            {
                // Same pairing as the Dec setter. The current Dec speed is resent so that only the
                // RA speed changes.
                double siderealRate = TelescopeUtil.ConvertDegreePerSecondToSiderealRate(value);
                LogMessage("GuideRateRightAscension Set", $"{siderealRate.ToString()}");
                if (!device.SetAutoguideSpeed((float)siderealRate, device.guideSpeedDEC))
                    throw new DriverException("Failed to send command");
            }
        }

        internal static bool IsPulseGuiding
        {
            get
            {
                LogMessage("IsPulseGuiding Get", device.isPulseGuiding.ToString());
                return device.isPulseGuiding;
            }
        }

        internal static void MoveAxis(TelescopeAxes Axis, double Rate)
        {
            LogMessage("MoveAxis", "axis:" + Axis.ToString() + " rate:" + Rate.ToString());
            if (_isAtPark)
                throw new ParkedException();
            // The client's rate is in degrees per second, but the mount takes sidereal-rate units,
            // so it is converted before being stored. The range check below still uses the
            // original degrees-per-second value, because AxisRates is expressed in those units.
            double RateValue = TelescopeUtil.ConvertDegreePerSecondToSiderealRate(Rate);
            switch (Axis)
            {
                case TelescopeAxes.axisPrimary:
                    AxisRates rates = new AxisRates(TelescopeAxes.axisPrimary);
                    bool primaryRateAllowed = false;
                    foreach (IRate r in rates)
                    {
                        // A rate of zero is always accepted, since it stops the axis. Otherwise
                        // the absolute value must fall inside at least one range, so negative
                        // rates are checked by magnitude and the sign is kept for direction.
                        if (Rate.Equals(0) || (r.Maximum >= Math.Abs(Rate) && r.Minimum <= Math.Abs(Rate)))
                        {
                            primaryRateAllowed = true;
                            break;
                        }
                    }
                    if (!primaryRateAllowed)
                        throw new InvalidValueException("MoveAxis Primary");
                    // Only this axis's stored rate changes. The command below sends both stored
                    // rates together, so the other axis keeps whatever rate it was last given.
                    _axisPrimaryRate = RateValue;
                    break;
                case TelescopeAxes.axisSecondary:
                    AxisRates axisRates = new AxisRates(TelescopeAxes.axisSecondary);
                    bool secondaryRateAllowed = false;
                    foreach (IRate r in axisRates)
                    {
                        if (Rate.Equals(0) || (r.Maximum >= Math.Abs(Rate) && r.Minimum <= Math.Abs(Rate)))
                        {
                            secondaryRateAllowed = true;
                            break;
                        }
                    }
                    if (!secondaryRateAllowed)
                        throw new InvalidValueException("MoveAxis Secondary");
                    _axisSecondaryRate = RateValue;
                    break;
                case TelescopeAxes.axisTertiary:
                    LogMessage("MoveAxis", "Tertiary Not implemented");
                    throw new ASCOM.MethodNotImplementedException("MoveAxis Tertiary");
                // An axis value outside the enum returns without sending anything and without
                // changing the home flag.
                default:
                    return;
            }
            // Both axis rates always go out in one command, so the device sees the combined
            // motion.
            device.MoveRaDec(3, _axisPrimaryRate, _axisSecondaryRate);
            _isAtHome = false;
        }

        internal static void Park()
        {
            // Any current motion is stopped before the goto is sent. The park target is then
            // re-read from the profile, so a position saved by SetPark or InitParkPosition takes
            // effect here.
            if (!device.StopMount())
                throw new DriverException("Failed to send command");
            ReadParkProfile();
            int result = device.GotoAltAz(_parkPositionAz, _parkPositionAlt);
            switch (result)
            {
                case (int)AlignmentRetCode.Failure:
                    throw new DriverException("Failed to send command");
                case (int)AlignmentRetCode.TargetBelowHorizon:
                    throw new InvalidValueException("It's below the horizon.");
                default:
                    // AtPark is set as soon as the goto is accepted, not when the mount arrives.
                    // From then on every motion command throws ParkedException until Unpark.
                    _isAtPark = true;
                    _isAtHome = false;
                    break;
            }
        }

        internal static void PulseGuide(GuideDirections Direction, int Duration)
        {
            LogMessage("PulseGuide", string.Format("Direction:{0}, Duration:{1}", Direction.ToString(), Duration.ToString()));
            // Uses the logging AtPark and Slewing properties, so each guide pulse writes these
            // checks to the trace log.
            if (AtPark)
                throw new ParkedException();

            // Guiding is refused while a slew or any axis move is in progress, and this check
            // comes after the park check.
            if (Slewing)
                throw new ASCOM.InvalidOperationException();

            if (!TelescopeUtil.IsValidPulseGuideDuration(Duration))
                throw new ASCOM.InvalidValueException();

            {
                // Duration arrives in milliseconds and the device takes seconds. For example, 500
                // ms becomes 0.5.
                double time = Duration / 1000.0;
                switch (Direction)
                {
                    case GuideDirections.guideNorth:
                        // North and south move only the Dec axis at the current Dec guide speed,
                        // with south using the negated speed. East and west move only the RA axis
                        // in the same way.
                        device.MoveRaDecForPulseGuide(time, 0, (double)device.guideSpeedDEC);
                        break;
                    case GuideDirections.guideSouth:
                        device.MoveRaDecForPulseGuide(time, 0, (double)-device.guideSpeedDEC);
                        break;
                    case GuideDirections.guideEast:
                        device.MoveRaDecForPulseGuide(time, (double)device.guideSpeedRA, 0);
                        break;
                    case GuideDirections.guideWest:
                        device.MoveRaDecForPulseGuide(time, (double)-device.guideSpeedRA, 0);
                        break;
                    default:
                        throw new ASCOM.InvalidValueException();
                }
            }
        }

        internal static double RightAscension
        {
            get
            {
                double RightAscension = device.rightAscension;
                LogMessage("RightAscension", "Get - " + TelescopeHardware.utilities.HoursToHMS(RightAscension));
                return RightAscension;
            }
        }

        internal static double RightAscensionRate
        {
            get
            {
                double rightAscensionRate = 0.0;
                LogMessage("RightAscensionRate", "Get - " + rightAscensionRate.ToString());
                return rightAscensionRate;
            }
            set
            {
                LogMessage("RightAscensionRate Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("RightAscensionRate", true);
            }
        }

        internal static void SetPark()
        {
            // The park position is taken from the mount's current alt/az and saved straight away,
            // so it survives restarts through the profile.
            _parkPositionAlt = device.altitude;
            _parkPositionAz = device.azimuth;
            WriteParkProfile();
            LogMessage("SetPark", string.Format("Alt:{0},Az:{1}", _parkPositionAlt, _parkPositionAz));
        }

        internal static PierSide SideOfPier
        {
            get
            {
                PierSide pierSide;
                // The pier side comes only from the magnitude of the mechanical Y axis compared
                // with 90, the value held in parkPositionAzDefaultSouth. Changing that constant
                // for park purposes also moves this threshold. A value of exactly 90 counts as the
                // first branch.
                if (Math.Abs(device.mechanicalY) <= parkPositionAzDefaultSouth)
                {
                    // Within the threshold the side is East in the northern hemisphere, and West
                    // when latitude is below zero. Latitude 0 counts as northern here.
                    if (device.latitude >= 0)
                        pierSide = PierSide.pierEast;
                    else
                        pierSide = PierSide.pierWest;
                }
                else
                {
                    // Beyond the threshold the mapping flips, so the southern hemisphere again
                    // mirrors the northern one.
                    if (device.latitude >= 0)
                        pierSide = PierSide.pierWest;
                    else
                        pierSide = PierSide.pierEast;
                }

                LogMessage("SideOfPier Get", pierSide.ToString());
                return pierSide;
            }
            set
            {
                LogMessage("SideOfPier Set", "Not implemented");
                throw new PropertyNotImplementedException("SideOfPier", true);
            }
        }

        internal static double SiderealTime
        {
            get
            {
                double siderealTime = 0.0;
                // Convert the mount's modified Julian date to a Julian date for the sidereal time calculation
                using (var novas = new ASCOM.Astrometry.NOVAS.NOVAS31())
                {
                    // The mount reports a modified Julian date; adding 2400000.5 turns it into the
                    // full Julian date that NOVAS expects. For example, an mjd of 60000.25 becomes
                    // a jdUT1 of 2460000.75. The same value is passed to DeltaT, so the sidereal
                    // time uses the mount's clock rather than the PC clock.
                    double jdUT1 = device.mjd + 2400000.5;
                    novas.SiderealTime(jdUT1, 0.0, novas.DeltaT(jdUT1), GstType.GreenwichApparentSiderealTime, Method.EquinoxBased, Accuracy.Full, ref siderealTime);
                }

                // Allow for the longitude
                try
                {
                    // Longitude in degrees is turned into hours at 15 degrees per hour. For
                    // example, -75 degrees gives -75 / 360 * 24 = -5 hours, so a Greenwich value
                    // of 3.0 becomes -2.0. ConditionRA below brings that back to 22.0.
                    siderealTime += SiteLongitude / 360.0 * 24.0;
                }
                catch (PropertyNotImplementedException) { } // Ignore a not implemented site longitude in this instance
                catch (Exception) { throw; }
                // Force into the range 0 to 24 hours
                siderealTime = astroUtilities.ConditionRA(siderealTime);

                LogMessage("SiderealTime", "Get - " + siderealTime.ToString());
                return siderealTime;
            }
        }

        internal static double SiteElevation
        {
            get
            {
                return _elevation;
            }
            set
            {
                // Elevation is kept only in memory, in metres, within -300 to 10000 inclusive. It
                // is not sent to the mount and resets to 0 on restart.
                if (value < -300 || value > 10000)
                {
                    throw new ASCOM.InvalidValueException("SiteElevation");
                }
                _elevation = value;
            }
        }

        internal static double SiteLatitude
        {
            get
            {
                LogMessage("SiteLatitude Get", device.latitude.ToString());
                return device.latitude;
            }
            set
            {
                LogMessage("SiteLatitude Set", value.ToString());
                if (!TelescopeUtil.IsValidateLatitude(value))
                {
                    throw new ASCOM.InvalidValueException("SiteLatitude");
                }
                bool mirrorAdjustment = false;
                // A change of hemisphere is detected before the new latitude is sent, because
                // device.latitude still holds the old value at this point. A current latitude of 0
                // counts as either hemisphere, so moving from 0 to any non-zero value also sets
                // the flag.
                if (device.latitude >= 0 && value < 0 || device.latitude <= 0 && value > 0)
                    mirrorAdjustment = true;

                // Only the latitude changes; the current longitude is sent back unchanged. The
                // time zone offset is negated and narrowed to float because SetLocation takes it
                // in that form.
                if (!device.SetLocation(device.longitude, value, -(float)TelescopeHardware.utilities.TimeZoneOffset))
                    throw new DriverException("Failed to send command");

                // After crossing the equator the mount is re-initialised, and the park position is
                // reset to the default for the new hemisphere. Any park position set earlier is
                // overwritten in the profile.
                if (mirrorAdjustment)
                {
                    if (!device.InitMountSetting())
                        throw new DriverException("Failed to send command");
                    InitParkPosition();
                }
            }
        }

        internal static double SiteLongitude
        {
            get
            {
                LogMessage("SiteLongitude Get", device.longitude.ToString());
                return device.longitude;
            }
            set
            {
                LogMessage("SiteLongitude Set", value.ToString());
                if (!TelescopeUtil.IsValidateLongitude(value))
                {
                    throw new ASCOM.InvalidValueException("SiteLongitude");
                }
                // The current latitude is sent back unchanged. Unlike the latitude setter, a
                // longitude change never re-initialises the mount or the park position.
                if (!device.SetLocation(value, device.latitude, -(float)TelescopeHardware.utilities.TimeZoneOffset))
                    throw new DriverException("Failed to send command");
            }
        }

        internal static short SlewSettleTime
        {
            get
            {
                LogMessage("SlewSettleTime Get", "Not implemented");
                throw new PropertyNotImplementedException("SlewSettleTime", false);
            }
            set
            {
                LogMessage("SlewSettleTime Set", "Not implemented");
                throw new PropertyNotImplementedException("SlewSettleTime", true);
            }
        }

        internal static void SlewToAltAz(double Azimuth, double Altitude)
        {
            // Ranges are checked before the park state, so an invalid request throws
            // InvalidValueException even when parked.
            if (!TelescopeUtil.IsValidateAzimuth(Azimuth) || !TelescopeUtil.IsValidateAltitude(Altitude))
            {
                throw new InvalidValueException("SlewToAltAz");
            }
            if (_isAtPark)
                throw new ParkedException();
            int result = device.GotoAltAz(Azimuth, Altitude);
            switch (result)
            {
                case (int)AlignmentRetCode.Failure:
                    throw new DriverException("Failed to send command"); 
                case (int)AlignmentRetCode.TargetBelowHorizon:
                    throw new InvalidValueException("It's below the horizon.");
                default:
                    _isAtHome = false;
                    // The synchronous slew polls once a second until the mount leaves Goto status.
                    // There is no timeout, so the call returns only when the device status
                    // changes.
                    do
                        Thread.Sleep(1000);
                    while (device.mountStatus == (int)MountStatusType.Goto);
                    break;
            }            
        }

        internal static void SlewToAltAzAsync(double Azimuth, double Altitude)
        {
            if (!TelescopeUtil.IsValidateAzimuth(Azimuth) || !TelescopeUtil.IsValidateAltitude(Altitude))
            {
                throw new InvalidValueException("SlewToAltAzAsync");
            }
            if (_isAtPark)
                throw new ParkedException();
            int result = device.GotoAltAz(Azimuth, Altitude);
            switch (result)
            {
                case (int)AlignmentRetCode.Failure:
                    throw new DriverException("Failed to send command");
                case (int)AlignmentRetCode.TargetBelowHorizon:
                    throw new InvalidValueException("It's below the horizon.");
                default:
                    _isAtHome = false;
                    break;
            }
        }

        internal static void SlewToCoordinates(double RightAscension, double Declination)
        {
            LogMessage("SlewToCoordinates", string.Format("RA:{0:f6} DEC:{1:f6}", RightAscension, Declination));
            if (!TelescopeUtil.IsValidateRightAscension(RightAscension) || !TelescopeUtil.IsValidateDeclination(Declination))
            {
                throw new InvalidValueException("SlewToCoordinates");
            }
            if (_isAtPark)
                throw new ParkedException();
            int result = device.GotoRaDec(RightAscension, Declination);
            switch (result)
            {
                case (int)AlignmentRetCode.Failure:
                    throw new DriverException("Failed to send command");
                case (int)AlignmentRetCode.TargetBelowHorizon:
                    throw new InvalidValueException("It's below the horizon.");
                default:
                    // The target is stored only after the mount accepts the goto. A rejected or
                    // below-horizon request leaves the previous target in place.
                    _targetRightAscension = RightAscension;
                    _targetDeclination = Declination;
                    _isAtHome = false;
                    do
                        Thread.Sleep(1000);
                    while (device.mountStatus == (int)MountStatusType.Goto);
                    break;
            }
        }

        internal static void SlewToCoordinatesAsync(double RightAscension, double Declination)
        {
            LogMessage("SlewToCoordinatesAsync", string.Format("RA:{0:f6} DEC:{1:f6}", RightAscension, Declination));
            if (!TelescopeUtil.IsValidateRightAscension(RightAscension) || !TelescopeUtil.IsValidateDeclination(Declination))
            {
                throw new InvalidValueException("SlewToCoordinatesAsync");
            }
            if (_isAtPark)
                throw new ParkedException();
            int result = device.GotoRaDec(RightAscension, Declination);
            switch (result)
            {
                case (int)AlignmentRetCode.Failure:
                    throw new DriverException("Failed to send command");
                case (int)AlignmentRetCode.TargetBelowHorizon:
                    throw new InvalidValueException("It's below the horizon.");
                default:
                    _targetRightAscension = RightAscension;
                    _targetDeclination = Declination;
                    _isAtHome = false;
                    break;
            }
        }

        internal static void SlewToTarget()
        {
            // Both target values start as NaN, so this validation rejects a slew to target until
            // both have been set by the target setters, a coordinate slew or a sync.
            if (!TelescopeUtil.IsValidateRightAscension(_targetRightAscension) || !TelescopeUtil.IsValidateDeclination(_targetDeclination))
            {
                throw new InvalidValueException("SlewToTarget");
            }
            if (_isAtPark)
                throw new ParkedException();
            int result = device.GotoRaDec(_targetRightAscension, _targetDeclination);
            switch (result)
            {
                case (int)AlignmentRetCode.Failure:
                    throw new DriverException("Failed to send command");
                case (int)AlignmentRetCode.TargetBelowHorizon:
                    throw new InvalidValueException("It's below the horizon.");
                default:
                    _isAtHome = false;
                    do
                        Thread.Sleep(1000);
                    while (device.mountStatus == (int)MountStatusType.Goto);
                    break;
            }
        }

        internal static void SlewToTargetAsync()
        {
            if (!TelescopeUtil.IsValidateRightAscension(_targetRightAscension) || !TelescopeUtil.IsValidateDeclination(_targetDeclination))
            {
                throw new InvalidValueException("SlewToTargetAsync");
            }
            if (_isAtPark)
                throw new ParkedException();
            int result = device.GotoRaDec(_targetRightAscension, _targetDeclination);
            switch (result)
            {
                case (int)AlignmentRetCode.Failure:
                    throw new DriverException("Failed to send command");
                case (int)AlignmentRetCode.TargetBelowHorizon:
                    throw new InvalidValueException("It's below the horizon.");
                default:
                    _isAtHome = false;
                    break;
            }
        }

        internal static bool Slewing
        {
            get
            {
                bool slewing = false;
                if (device.isSlewing)
                    slewing = true;
                else if (device.isAxisMoving)
                    slewing = true;
                LogMessage("Slewing Get", slewing.ToString());
                return slewing;
            }
        }

        internal static void SyncToAltAz(double Azimuth, double Altitude)
        {
            if (!TelescopeUtil.IsValidateAzimuth(Azimuth) || !TelescopeUtil.IsValidateAltitude(Altitude))
            {
                throw new InvalidValueException("SyncToAltAz");
            }
            if (_isAtPark)
                throw new ParkedException();
            if (!device.AlignAltAz(Azimuth, Altitude))
                throw new DriverException("Failed to send command");
            _isAtHome = false;
        }

        internal static void SyncToCoordinates(double RightAscension, double Declination)
        {
            if (!TelescopeUtil.IsValidateRightAscension(RightAscension) || !TelescopeUtil.IsValidateDeclination(Declination))
            {
                throw new InvalidValueException("SyncToCoordinates");
            }
            if (_isAtPark)
                throw new ParkedException();
            if (!device.AlignRaDec(RightAscension, Declination))
                throw new DriverException("Failed to send command");
            // A successful sync also becomes the current target, so SlewToTarget afterwards goes
            // to the synced position.
            _targetRightAscension = RightAscension;
            _targetDeclination = Declination;
            _isAtHome = false;
        }

        internal static void SyncToTarget()
        {
            if (!TelescopeUtil.IsValidateRightAscension(_targetRightAscension) || !TelescopeUtil.IsValidateDeclination(_targetDeclination))
            {
                throw new InvalidValueException("SyncToTarget");
            }
            if (_isAtPark)
                throw new ParkedException();
            // Syncs to the driver's stored target values.
            if (!device.AlignRaDec(_targetRightAscension, _targetDeclination))
                throw new DriverException("Failed to send command");
            _isAtHome = false;
        }

        internal static double TargetDeclination
        {
            get
            {
                LogMessage("TargetDeclination Get", _targetDeclination.ToString());
                // NaN means no target has been set since start-up. Reading it then throws rather
                // than returning a meaningless number.
                if (Double.IsNaN(_targetDeclination))
                    throw new InvalidOperationException();
                return _targetDeclination;
            }
            set
            {
                LogMessage("TargetDeclination Set", value.ToString());
                if (!TelescopeUtil.IsValidateDeclination(value))
                {
                    throw new ASCOM.InvalidValueException("TargetDeclination");
                }
                _targetDeclination = value;
            }
        }

        internal static double TargetRightAscension
        {
            get
            {
                LogMessage("TargetRightAscension Get", _targetRightAscension.ToString());
                if (double.IsNaN(_targetRightAscension))
                    throw new InvalidOperationException();
                return _targetRightAscension;
            }
            set
            {
                LogMessage("TargetRightAscension Set", value.ToString());
                if (!TelescopeUtil.IsValidateRightAscension(value))
                {
                    throw new ASCOM.InvalidValueException("TargetRightAscension");
                }
                _targetRightAscension = value;
            }
        }

        internal static bool Tracking
        {
            get
            {
                bool tracking = false;
                // Either of the device's tracking modes counts as tracking for the client.
                if (device.isTracking || device.isManualTracking)
                    tracking = true;
                tl.LogMessage("Tracking", "Get - " + tracking.ToString());
                return tracking;
            }
            set
            {
                LogMessage("Tracking Set", value.ToString());
                if (_isAtPark)
                    throw new ParkedException();
                if (value)
                {
                    if (!device.StartTracking())
                        throw new DriverException("Failed to send command");
                }
                else
                {
                    // Turning tracking off stops the whole mount, so any slew or axis motion in
                    // progress also halts.
                    if (!device.StopMount())
                        throw new DriverException("Failed to send command");
                }
            }
        }

        internal static DriveRates TrackingRate
        {
            get
            {
                LogMessage("TrackingRate Get", string.Format("{0}", DriveRates.driveSidereal));
                return DriveRates.driveSidereal;
            }
            set
            {
                LogMessage("TrackingRate Set", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("TrackingRate", true);
            }
        }

        internal static ITrackingRates TrackingRates
        {
            get
            {
                ITrackingRates trackingRates = new TrackingRates();
                LogMessage("TrackingRates", "Get - ");
                foreach (DriveRates driveRate in trackingRates)
                {
                    LogMessage("TrackingRates", "Get - " + driveRate.ToString());
                }
                return trackingRates;
            }
        }

        internal static DateTime UTCDate
        {
            get
            {
                if (!device.RequestTimeUTC())
                    throw new DriverException("Failed to send command");

                LogMessage("UTCDate", "Get - " + string.Format("{0:MM/dd/yy HH:mm:ss}", device.utcdate));
                return device.utcdate;
            }
            set
            {
                LogMessage("UTCDate", "Set - " + value.ToString());
                if(!device.SetTimeUTC(value))
                    throw new DriverException("Failed to send command");
            }
        }

        internal static void Unpark()
        {
            // Unparking only clears the flag; no command is sent to the mount.
            _isAtPark = false;
        }
        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Returns <c>true</c> if there is a valid connection to the driver hardware
        /// </summary>
        private static bool IsConnected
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
        private static void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                throw new NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal static void ReadProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Telescope";
                // Each value falls back to its default when absent from the profile.
                // Convert.ToBoolean accepts only "true" or "false" text, ignoring case, so any
                // other stored text throws during start-up.
                tl.Enabled = Convert.ToBoolean(driverProfile.GetValue(DriverProgId, traceStateProfileName, string.Empty, traceStateDefault));
                isExperimental = Convert.ToBoolean(driverProfile.GetValue(DriverProgId, experimentalModeProfileName, string.Empty, experimentalModeDefault));
                // "Auto" is the stored marker that makes the connect logic query station mode
                // instead of using a fixed address.
                device.connectIPAddress= Convert.ToString(driverProfile.GetValue(DriverProgId, ipAddressProfileName, string.Empty, ipAddressDefault));
                device.initMount = Convert.ToBoolean(driverProfile.GetValue(DriverProgId, initMountProfileName, string.Empty, initMountDefault));
            }
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal static void WriteProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Telescope";
                // The experimental mode setting is read but never written here, so the setup
                // dialog cannot persist a change to it through this method.
                driverProfile.WriteValue(DriverProgId, traceStateProfileName, tl.Enabled.ToString());
                driverProfile.WriteValue(DriverProgId, ipAddressProfileName, device.connectIPAddress);
                driverProfile.WriteValue(DriverProgId, initMountProfileName, device.initMount.ToString());
            }
        }

        internal static void InitParkPosition()
        {
            _parkPositionAlt = 0;
            // The default park points at azimuth 270 north of the equator and 90 otherwise, always
            // at altitude 0. Latitude 0 counts as southern here, unlike the pier-side logic.
            if (device.latitude > 0)
            {
                _parkPositionAz = parkPositionAzDefaultNorth;
            }
            else
            {
                _parkPositionAz = parkPositionAzDefaultSouth;
            }
            WriteParkProfile();
        }

        internal static void ReadParkProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                _parkPositionAlt = Convert.ToDouble(driverProfile.GetValue(DriverProgId, parkPositionAltProfileName, string.Empty, parkPositionAltDefault.ToString()));
                // The stored azimuth is read under one name in both branches. The hemisphere
                // choice only decides which default is used when nothing has been saved yet.
                if (device.latitude > 0)
                    _parkPositionAz = Convert.ToDouble(driverProfile.GetValue(DriverProgId, parkPositionAzProfileName, string.Empty, parkPositionAzDefaultNorth.ToString()));
                else
                    _parkPositionAz = Convert.ToDouble(driverProfile.GetValue(DriverProgId, parkPositionAzProfileName, string.Empty, parkPositionAzDefaultSouth.ToString()));
            }
        }

        internal static void WriteParkProfile()
        {
            using (Profile driverProfile = new Profile())
            {
                driverProfile.WriteValue(DriverProgId, parkPositionAltProfileName, _parkPositionAlt.ToString());
                driverProfile.WriteValue(DriverProgId, parkPositionAzProfileName, _parkPositionAz.ToString());
            }
        }

        internal static void LogMessage(string identifier, string message)
        {
            tl.LogMessageCrLf(identifier, message);
        }
        /// <summary>
        /// The message is used as a composite format string, so literal braces in it must be
        /// doubled when args are passed.
        /// </summary>
        internal static void LogMessage(string identifier, string message, params object[] args)
        {
            var msg = string.Format(message, args);
            LogMessage(identifier, msg);
        }
        #endregion
    }
}
