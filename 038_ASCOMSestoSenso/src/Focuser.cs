using System;
using System.Collections;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.DeviceInterface;
using ASCOM.SestoSenso.Commands;
using ASCOM.SestoSenso.Communications;
using ASCOM.SestoSenso.Settings;
using ASCOM.SestoSenso.Utilities;
using ASCOM.SestoSenso.Workers;
using ASCOM.Utilities;

namespace ASCOM.SestoSenso
{
    //
    // Your driver's DeviceID is ASCOM.SestoSenso.Focuser
    //
    // The Guid attribute sets the CLSID for ASCOM.SestoSenso.Focuser
    // The ClassInterface/None attribute prevents an empty interface called
    // _SestoSenso from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Focuser Driver for SestoSenso.
    /// </summary>
    [ComVisible(true)]
    [Guid("2B05B806-4F74-4920-8908-077AEBC28B89")]
    [ClassInterface(ClassInterfaceType.None)]
    public class Focuser : IFocuserV2
    {
        internal static string driverID = "ASCOM.SestoSenso.Focuser";
        internal static string driverDescription = "ASCOM Sesto Senso Driver";

        internal Util utilities;
        internal TraceLogger tl;
        internal IDataProvider dataProvider;
        internal ISettingsStorage settingsStorage;
        internal DriverSettings settings;
        internal ICommandFactory commandFactory;
        internal ICommDevice device;
        internal TemperatureCompensationWorker tempCompWorker;
        private decimal lastTemp = 0.0M;

        /// <summary>
        /// Initializes a new instance of the <see cref="Focuser"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public Focuser()
        {
            dataProvider = new DataProvider();
            settingsStorage = new AscomProfileSettingsStorage(driverID, "Focuser");
            commandFactory = new CommandFactory();

            ReadProfile();
            tl = new TraceLogger(string.Empty, "SestoSenso");
            tl.Enabled = settings.TracingEnabled;
            tl.LogMessage("Focuser", "Starting initialisation");
            tl.LogMessage("Focuser", System.Reflection.Assembly.GetExecutingAssembly().FullName);

            device = new ComPortDevice(settings, commandFactory.GetCommand(Commands.Commands.Init), commandFactory.GetCommand(Commands.Commands.MaxPosition), settings.StepperSettings.Lock ? commandFactory.GetCommand(Commands.Commands.Halt) : commandFactory.GetCommand(Commands.Commands.ManualFocus), tl);
            settings.StepperSettings.MaxPosition = device.MaxPosition;
            utilities = new ASCOM.Utilities.Util(); //Initialise util object
            tl.LogMessage("Focuser", "Completed initialisation");
        }

        public Focuser(bool v)
        {
        }

        #region Common properties and methods.

        /// <summary>
        /// Displays the Setup Dialog form. If the user clicks the OK button to dismiss the form, then the new settings are saved, otherwise the
        /// new settings are ignored.
        /// </summary>
        public void SetupDialog()
        {
            if (IsConnected) System.Windows.Forms.MessageBox.Show("Already connected, just press OK");

            using (var setupDialogForm = new SetupDialogForm(settings, dataProvider, device, commandFactory))
            {
                var result = setupDialogForm.ShowDialog();
                if (result == DialogResult.OK)
                {
                    WriteProfile();
                }
            }
        }

        #region ASCOM Standard Properties, Methods And Events

        /// <summary>
        /// Returns the list of action names supported by this driver.
        /// </summary>
        /// <value>An ArrayList of strings (SafeArray collection) containing the names of supported actions.</value>
        public ArrayList SupportedActions
        {
            get
            {
                tl.LogMessage("SupportedActions Get", "Returning empty arraylist");
                return new ArrayList();
            }
        }

        /// <summary>
        /// Invokes the specified device-specific custom action.
        /// </summary>
        /// <param name="actionName">A well known name that identifies the action to be executed.</param>
        /// <param name="actionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
        /// <returns>A string response. The meaning of returned strings is set by the driver author.
        /// <para>Suppose filter wheels start to appear with automatic wheel changers; new actions could be <c>QueryWheels</c> and <c>SelectWheel</c>. The former returning a formatted list
        /// of wheel names and the second taking a wheel name and making the change, returning appropriate values to indicate success or failure.</para>
        /// </returns>
        public string Action(string actionName, string actionParameters)
        {
            // this method must be there, but its fine to do nothing
            // it is for boutique or proprietary hardware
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
        /// <exception cref = "ASCOM.MethodNotImplementedException">Throws this exception.</exception>
        public void CommandBlind(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandBlind");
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
        /// <exception cref = "ASCOM.MethodNotImplementedException">Throws this exception.</exception>
        public bool CommandBool(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandBool");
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
        /// <exception cref = "ASCOM.MethodNotImplementedException">Throws this exception.</exception>
        public string CommandString(string command, bool raw)
        {
            throw new MethodNotImplementedException("CommandString");
        }

        /// <summary>
        /// Releases all the resources (e.g. COM objects, file handles) associated
        /// with this driver. This function should release all references to hardware
        /// or highly used resources. It is safe to call dispose multiple times.
        /// </summary>
        public void Dispose()
        {
            if (device != null) device.Dispose();
            device = null;
            if (tl != null)
            {
                tl.Enabled = false;
                tl.Dispose();
            }
            tl = null;
            if (utilities != null) utilities.Dispose();
            utilities = null;
        }

        /// <summary>
        /// Set True to connect to the device hardware. Set False to disconnect from the device hardware.
        /// You can also read the property to check whether it is connected. This reports the current hardware state.
        /// </summary>
        /// <value><c>true</c> if connected to the hardware; otherwise, <c>false</c>.</value>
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
                if (value == IsConnected) return;
                try
                {
                    if (value)
                    {
                        tl.LogMessage("Connected Set", "Connecting to port " + settings.CommunicationSettings.PortName);
                        device.Connect();
                        settings.StepperSettings.MaxPosition = device.MaxPosition;
                    }
                    else
                    {
                        tl.LogMessage("Connected Set", "Disconnecting from port " + settings.CommunicationSettings.PortName);


                        if (tempCompWorker != null && tempCompWorker.IsRunning)
                        {
                            try
                            {
                                tempCompWorker.Stop();
                            }
                            finally
                            {
                                tempCompWorker.Dispose();
                                tempCompWorker = null;
                            }                         
                        }

                        device.ExecuteCommand(commandFactory.GetCommand(Commands.Commands.ParamSave));

                        if (!settings.StepperSettings.Lock)
                        {
                            device.ExecuteCommand(commandFactory.GetCommand(Commands.Commands.ManualFocus));
                        }
                        else
                        {
                            device.ExecuteCommand(commandFactory.GetCommand(Commands.Commands.Halt));
                        }

                        device.Disconnect();
                    }
                }
                catch (Exception ex)
                {
                    tl.LogMessage("Connected exception", ex.Message);
                    throw new ASCOM.DriverException(ex.Message, ex);
                }
            }
        }

        /// <summary>
        /// Returns a description of the device, such as manufacturer and model number. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        public string Description
        {
            get
            {
                tl.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        /// <summary>
        /// Returns a description of the driver, such as manufacturer and model number. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        public string DriverInfo
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverInfo = driverDescription + " Version: " + String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverInfo Get", driverInfo);
                return driverInfo;
            }
        }

        /// <summary>
        /// A string containing only the major and minor version of the driver.
        /// </summary>
        public string DriverVersion
        {
            get
            {
                Version version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
                string driverVersion = String.Format(CultureInfo.InvariantCulture, "{0}.{1}", version.Major, version.Minor);
                tl.LogMessage("DriverVersion Get", driverVersion);
                return driverVersion;
            }
        }

        /// <summary>
        /// The interface version number that this device supports.
        /// Should return 2 for this interface version.
        /// </summary>
        /// <value>The interface version.</value>
        public short InterfaceVersion
        {
            // set by the driver wizard
            get
            {
                tl.LogMessage("InterfaceVersion Get", "2");
                return Convert.ToInt16("2");
            }
        }

        /// <summary>
        /// The short name of the driver, for display purposes
        /// </summary>
        /// <value>The name.</value>
        public string Name
        {
            get
            {
                string name = driverID;
                tl.LogMessage("Name Get", name);
                return name;
            }
        }
        #endregion

        #endregion

        #region IFocuserV2 Implementation

        public bool Absolute
        {
            get
            {
                tl.LogMessage("Absolute Get", true.ToString());
                return true; // the focuser is Absolute than can move to exact position
            }
        }

        public void Halt()
        {
            CheckConnected("Halt");
            try
            {
                tl.LogMessage("Halt", "Halt called");
                device.CancelAsync();
            }
            catch (Exception ex)
            {
                tl.LogMessage("Halt exception", ex.Message);
                throw new ASCOM.DriverException(ex.Message, ex);
            }
        }

        public bool IsMoving
        {
            get
            {
                CheckConnected("IsMoving");
                bool isMoving = false;
                try
                {
                    isMoving = device.CommandExecuting;
                    tl.LogMessage("IsMoving Get", isMoving.ToString());
                }
                catch (Exception ex)
                {
                    tl.LogMessage("IsMoving exception", ex.Message);
                    throw new ASCOM.DriverException(ex.Message, ex);
                }
                return isMoving;
            }
        }

        public bool Link
        {
            get
            {
                tl.LogMessage("Link Get", this.Connected.ToString());
                return this.Connected; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
            set
            {
                tl.LogMessage("Link Set", value.ToString());
                this.Connected = value; // Direct function to the connected method, the Link method is just here for backwards compatibility
            }
        }

        public int MaxIncrement
        {
            get
            {
                int ret = settings.StepperSettings.MaxPosition;
                tl.LogMessage("MaxIncrement Get", ret.ToString());
                return ret; // Maximum increment size allowed by the focuser; i.e. the maximum number of steps allowed in one move operation.
            }
        }

        public int MaxStep
        {
            get
            {
                int ret = settings.StepperSettings.MaxPosition;
                tl.LogMessage("MaxStep Get", ret.ToString());
                return ret; // Maximum step position permitted.
            }
        }

        public void Move(int position)
        {
            tl.LogMessage("Move", position.ToString());
            if (TempComp) throw new InvalidOperationException("Can not move while Temperature Compensation is active");
            CheckConnected("Move");

            //Check that the requested position is not outside the component's maxstep limits
            if (position > MaxStep)
            {
                tl.LogMessage("Move", $"Requested position {position} is greater than MaxStep. Limitting it to {MaxStep}.");
                position = MaxStep;
            }

            if (settings.StepperSettings.Reverse)
            {
                position = StepsConverter.DriverStepsToDeviceSteps(settings.StepperSettings, position);
                tl.LogMessage("Move", $"Stepper reversed. Moving to {position}");
            }

            try
            {
                var move = commandFactory.GetCommand(Commands.Commands.Move);
                move.Parameter = position;
                device.ExecuteCommandAsync(move);
            }
            catch (Exception ex)
            {
                tl.LogMessage("Move exception", ex.Message);
                throw new ASCOM.DriverException(ex.Message, ex);
            }
        }

        public int Position
        {
            get
            {
                CheckConnected("Position");
                int pos;
                try
                {
                    if (!IsMoving)
                    {
                        pos = device.ExecuteCommandReturnInt(commandFactory.GetCommand(Commands.Commands.GetPosition));
                    }
                    else
                    {
                        if (tempCompWorker != null && tempCompWorker.IsRunning)
                        {
                            tl.LogMessage("Position Get", "Temp compensation active, returning tempCompWorker.Position.");
                            pos = tempCompWorker.Position;
                        }
                        else
                        {
                            tl.LogMessage("Position Get", "Move is in progress, returning device.Position.");
                            pos = device.Position;
                        }
                    }
                    tl.LogMessage("Position Get", pos.ToString());

                    if (settings.StepperSettings.Reverse)
                    {
                        pos = StepsConverter.DeviceStepsToDriverSteps(settings.StepperSettings, pos);
                        tl.LogMessage("Position Get", $"Stepper reversed. Returning {pos}");
                    }
                }
                catch (Exception ex)
                {
                    tl.LogMessage("Position exception", ex.Message);
                    throw new ASCOM.DriverException(ex.Message, ex);
                }
                return pos;
            }
        }

        public double StepSize
        {
            get
            {
                tl.LogMessage("StepSize Get", "Not implemented");
                throw new ASCOM.PropertyNotImplementedException("StepSize", false);
            }
        }

        public bool TempComp
        {
            get
            {
                bool result = settings.TemperatureCompensationSettings.Available && tempCompWorker != null && tempCompWorker.IsRunning;
                tl.LogMessage("TempComp Get", result.ToString());
                return result;
            }
            set
            {
                tl.LogMessage("TempComp Set", value.ToString());
                CheckConnected("TempComp");

                if (!value && tempCompWorker != null && tempCompWorker.IsRunning)
                {
                    try
                    {
                        tempCompWorker.Stop();
                    }
                    catch (Exception ex)
                    {
                        tl.LogMessage("TempComp", ex.Message);
                    }
                    finally
                    {
                        tempCompWorker.Dispose();
                        tempCompWorker = null;
                    }
                }

                if (value)
                {
                    if (tempCompWorker == null || !tempCompWorker.IsRunning)
                    {
                        if (tempCompWorker == null)
                        {
                            tempCompWorker = new TemperatureCompensationWorker(device, settings, tl);
                        }
                        try
                        {
                            tempCompWorker.Start();
                        }
                        catch (Exception ex)
                        {
                            tl.LogMessage("TempComp", ex.Message);
                            tempCompWorker.Dispose();
                            tempCompWorker = null;
                            throw new ASCOM.DriverException(ex.Message, ex);
                        }
                    }
                }
            }
        }

        public bool TempCompAvailable
        {
            get
            {
                bool result = settings.TemperatureCompensationSettings.Available && !IsMoving;
                tl.LogMessage("TempCompAvailable Get", result.ToString());
                return result;
            }
        }

        public double Temperature
        {
            get
            {
                CheckConnected("Temperature");
                if(IsMoving)
                {
                    tl.LogMessage("Temperature Get", $"Move is in progress, returning last known temp {lastTemp}");
                    return Convert.ToDouble(lastTemp);
                }
                if (tempCompWorker != null && tempCompWorker.IsRunning)
                {
                    var compTemp = tempCompWorker.Temperature;
                    tl.LogMessage("Temperature Get", $"Temp compensation active, returning tempCompWorker.Temperature {compTemp}.");
                    return Convert.ToDouble(compTemp);
                }

                decimal temp;
                try
                {
                    temp = device.ExecuteCommandReturnDecimal(commandFactory.GetCommand(Commands.Commands.Temperature));
                    lastTemp = temp;
                    tl.LogMessage("Temperature Get", temp.ToString());
                }
                catch (Exception ex)
                {
                    tl.LogMessage("Temperature exception", ex.Message);
                    throw new ASCOM.DriverException(ex.Message, ex);
                }
                return Convert.ToDouble(temp);
            }
        }
        #endregion

        #region ASCOM Registration

        private static void RegUnregASCOM(bool bRegister)
        {
            using (var P = new ASCOM.Utilities.Profile())
            {
                P.DeviceType = "Focuser";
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
        /// Register or unregister the driver with ASCOM. This is harmless if already
        /// registered or unregistered. 
        /// </summary>
        /// <param name="t"></param>
        /// <remarks>
        /// Must be public for COM registration.
        /// </remarks>
        [ComRegisterFunction]
        public static void RegisterASCOM(Type t)
        {
            RegUnregASCOM(true);
        }


        /// <summary>
        /// This function unregisters the driver from the ASCOM Chooser and
        /// is called automatically whenever this class is unregistered from COM Interop.
        /// <para>Do not edit this code.</para>
        /// </summary>
        /// <param name="t">Type of the class being unregistered, <c>null</c> if called outside of COM registration.</param>
        [ComUnregisterFunction]
        public static void UnregisterASCOM(Type t)
        {
            RegUnregASCOM(false);
        }

        #endregion

        #region Private properties and methods
        // here are some useful properties and methods that can be used as required
        // to help with driver development

        /// <summary>
        /// Returns true if there is a valid connection to the driver hardware
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return device.Connected;
            }
        }

        /// <summary>
        /// Use this function to throw an exception if we aren't connected to the hardware
        /// </summary>
        /// <param name="message"></param>
        private void CheckConnected(string message)
        {
            if (!IsConnected)
            {
                throw new ASCOM.NotConnectedException(message);
            }
        }

        /// <summary>
        /// Read the device configuration from the ASCOM Profile store
        /// </summary>
        internal void ReadProfile()
        {
            settings = settingsStorage.ReadSettings();
        }

        /// <summary>
        /// Write the device configuration to the  ASCOM  Profile store
        /// </summary>
        internal void WriteProfile()
        {
            settingsStorage.WriteSettings(settings);
        }

        #endregion

    }
}
