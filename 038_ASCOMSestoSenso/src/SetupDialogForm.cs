/*
 * Takes a DriverSettings, a data provider, a device and a command factory, fills the controls from
 * the settings and from the provider's port and speed lists, and on OK copies every control back
 * into the same settings object. Commands to the focuser go through Execute, which gets a command
 * from the factory, sets its single integer parameter and runs it on the device. Any exception
 * from that is shown in a message box and not passed on. Set position is enabled only if the
 * device was connected when the dialog opened.
 */
using System;
using System.Linq;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using ASCOM.SestoSenso.Commands;
using ASCOM.SestoSenso.Communications;
using ASCOM.SestoSenso.Settings;
using ASCOM.Utilities;

namespace ASCOM.SestoSenso
{
    /// <summary>
    /// Edits the driver settings; OK puts the edits into the settings, which the driver then saves. While the
    /// focuser is connected, OK also sends the backlash to it, and Set position redefines its position.
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        private DriverSettings settings;
        private ICommDevice device;
        private ICommandFactory commandFactory;

        internal SetupDialogForm(DriverSettings settings, IDataProvider dataProvider, ICommDevice device, ICommandFactory commandFactory)
        {
            InitializeComponent();
            this.settings = settings;
            this.device = device;
            this.commandFactory = commandFactory;
            // The three fields must be set before this call, because InitUI reads both the
            // settings and device.Connected.
            InitUI(dataProvider);
        }

        private void InitUI(IDataProvider dataProvider)
        {
            comboBoxComPort.Items.AddRange(dataProvider.AvailableComPorts);
            comboBoxComPort.Text = settings.CommunicationSettings.PortName;
            comboBoxSpeed.Items.AddRange(dataProvider.AvailableComSpeeds.Cast<object>().ToArray());
            // SelectedItem is a boxed int and is matched by Equals, so the speed is found only if
            // the provider's list holds int values, which cmdOK_Click also needs for its (int)
            // unboxing.
            comboBoxSpeed.SelectedItem = (int)settings.CommunicationSettings.Speed;
            numericUpDownTimeout.Value = settings.CommunicationSettings.Timeout;
            chkTrace.Checked = settings.TracingEnabled;
            numericUpDownBacklash.Value = settings.StepperSettings.Backlash;
            chkLock.Checked = settings.StepperSettings.Lock;
            numericUpDownPosition.Maximum = Constants.MaxFocuserRange;
            // Read once here, so the button does not follow a later connect or disconnect.
            buttonSetPosition.Enabled = device.Connected;
            chkTempCompAvailable.Checked = settings.TemperatureCompensationSettings.Available;
            numericUpDownTempCompParameter.Value = settings.TemperatureCompensationSettings.Parameter;
            numericUpDownHysteresis.Value = settings.TemperatureCompensationSettings.Hysteresis;
            numericUpDownCheckInterval.Value = settings.TemperatureCompensationSettings.CheckInterval;
            chkTempCompReverse.Checked = settings.TemperatureCompensationSettings.Reverse;
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            settings.CommunicationSettings.PortName = comboBoxComPort.Text;
            // If no speed is chosen, the stored speed is kept.
            if (comboBoxSpeed.SelectedItem != null)
                settings.CommunicationSettings.Speed = (SerialSpeed)(int)comboBoxSpeed.SelectedItem;
            settings.CommunicationSettings.Timeout = (int)numericUpDownTimeout.Value;
            settings.TracingEnabled = chkTrace.Checked;
            settings.StepperSettings.Backlash = (int)numericUpDownBacklash.Value;
            settings.StepperSettings.Lock = chkLock.Checked;
            settings.TemperatureCompensationSettings.Available = chkTempCompAvailable.Checked;
            settings.TemperatureCompensationSettings.Parameter = (int)numericUpDownTempCompParameter.Value;
            // Unlike the other numbers, the hysteresis is assigned without an int cast, so its
            // fraction is kept.
            settings.TemperatureCompensationSettings.Hysteresis = numericUpDownHysteresis.Value;
            settings.TemperatureCompensationSettings.CheckInterval = (int)numericUpDownCheckInterval.Value;
            settings.TemperatureCompensationSettings.Reverse = chkTempCompReverse.Checked;
            // The backlash is sent last, so a failed send still leaves all the edits above in the
            // settings.
            if (device.Connected)
                Execute(Commands.Commands.Backlash, settings.StepperSettings.Backlash);
        }

        private void buttonSetPosition_Click(object sender, EventArgs e)
        {
            // The position is sent at once, is not stored in the settings and is not undone by
            // Cancel.
            Execute(Commands.Commands.SetPosition, (int)numericUpDownPosition.Value);
        }

        private void Execute(Commands.Commands kind, int parameter)
        {
            try
            {
                var command = commandFactory.GetCommand(kind);
                command.Parameter = parameter;
                device.ExecuteCommand(command);
            }
            catch (Exception ex)
            {
                // The error is only shown, so callers such as cmdOK_Click carry on as if the
                // command had run.
                MessageBox.Show(ex.Message, "SestoSenso", MessageBoxButtons.OK, MessageBoxIcon.Hand);
            }
        }
    }
}
