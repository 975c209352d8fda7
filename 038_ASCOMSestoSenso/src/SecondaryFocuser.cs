using System;
using System.Globalization;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.DeviceInterface;
using ASCOM.SestoSenso.Commands;
using ASCOM.SestoSenso.Communications;
using ASCOM.SestoSenso.Settings;
using ASCOM.Utilities;

namespace ASCOM.SestoSenso
{
    //
    // Your driver's DeviceID is ASCOM.SestoSenso.SecondaryFocuser
    //
    // The Guid attribute sets the CLSID for ASCOM.SestoSenso.SecondaryFocuser
    // The ClassInterface/None attribute prevents an empty interface called
    // _SestoSenso from being created and used as the [default] interface
    //

    /// <summary>
    /// ASCOM Focuser Driver for SestoSenso.
    /// </summary>
    [ComVisible(true)]
    [Guid("B36C9E4E-17FE-4CE8-ADB3-3FEAF859AF9D")]
    [ClassInterface(ClassInterfaceType.None)]
    public class SecondaryFocuser : Focuser, IFocuserV2
    {
        internal static new string driverID = "ASCOM.SestoSenso.SecondaryFocuser";
        internal static new string driverDescription = "ASCOM Sesto Senso Driver (Secondary)";

        /// <summary>
        /// Initializes a new instance of the <see cref="SecondaryFocuser"/> class.
        /// Must be public for COM registration.
        /// </summary>
        public SecondaryFocuser() : base(false)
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

        #region Common properties and methods specific to SecondaryFocuser

        /// <summary>
        /// Displays the Setup Dialog form. If the user clicks the OK button to dismiss the form, then the new settings are saved, otherwise the
        /// new settings are ignored.
        /// </summary>
        public new void SetupDialog()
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

        /// <summary>
        /// Returns a description of the device, such as manufacturer and modelnumber. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        public new string Description
        {
            get
            {
                tl.LogMessage("Description Get", driverDescription);
                return driverDescription;
            }
        }

        /// <summary>
        /// Returns a description of the driver, such as manufacturer and modelnumber. Any ASCII characters may be used.
        /// </summary>
        /// <value>The description.</value>
        public new string DriverInfo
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
        public new string DriverVersion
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
        /// The short name of the driver, for display purposes
        /// </summary>
        /// <value>The name.</value>
        public new string Name
        {
            get
            {
                string name = driverID;
                tl.LogMessage("Name Get", name);
                return name;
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
                throw new NotConnectedException(message);
            }
        }
        #endregion
    }
}
