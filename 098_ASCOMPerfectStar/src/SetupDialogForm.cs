using System;
using System.Drawing;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.PerfectStar
{
    /// <summary>
    /// The driver's setup dialog: it shows the focuser's settings from the driver's static fields and OK puts
    /// them back; Focuser.SetupDialog then saves them in the Profile and sends them to a connected unit, with
    /// the position when "Set position" is ticked.
    /// </summary>
    [ComVisible(false)]
    public class SetupDialogForm : Form
    {
        private NumericUpDown numMaxStep, numStepSize, numStepPeriod, numBacklash, numCoefficient, numHysteresis, numPosition;
        private CheckBox chkTempComp, chkPolarity, chkMotorOff, chkSetPosition, chkTrace;

        public SetupDialogForm()
        {
            InitializeComponent();
            numMaxStep.Value = Focuser.maxStep;
            numStepSize.Value = (decimal)Focuser.stepSize;
            numStepPeriod.Value = Focuser.stepperPeriod;
            numBacklash.Value = Focuser.backlash;
            numCoefficient.Value = (decimal)Focuser.temperatureCoefficient;
            numHysteresis.Value = (decimal)Focuser.temperatureHysteresis;
            numPosition.Value = Focuser.position;
            chkTempComp.Checked = Focuser.tempCompAvailable;
            chkPolarity.Checked = Focuser.motorPolarity;
            chkMotorOff.Checked = Focuser.motorOffOnIdle;
            chkSetPosition.Checked = Focuser.setPosition;
            chkTrace.Checked = Focuser.traceState;
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            Focuser.maxStep = (int)numMaxStep.Value;
            Focuser.stepSize = (double)numStepSize.Value;
            Focuser.stepperPeriod = (int)numStepPeriod.Value;
            Focuser.backlash = (int)numBacklash.Value;
            Focuser.temperatureCoefficient = (double)numCoefficient.Value;
            Focuser.temperatureHysteresis = (double)numHysteresis.Value;
            Focuser.position = (int)numPosition.Value;
            Focuser.tempCompAvailable = chkTempComp.Checked;
            Focuser.motorPolarity = chkPolarity.Checked;
            Focuser.motorOffOnIdle = chkMotorOff.Checked;
            Focuser.setPosition = chkSetPosition.Checked;
            Focuser.traceState = chkTrace.Checked;
        }

        /// <summary>A labelled number field in the given row; its range is what the unit takes.</summary>
        private NumericUpDown AddNumber(string label, int row, decimal min, decimal max, int decimals)
        {
            Controls.Add(new Label { Text = label, Location = new Point(12, 15 + row * 27), AutoSize = true });
            NumericUpDown num = new NumericUpDown { Location = new Point(190, 12 + row * 27), Size = new Size(100, 20), Minimum = min, Maximum = max, DecimalPlaces = decimals, Increment = decimals == 0 ? 1 : 0.1m };
            Controls.Add(num);
            return num;
        }

        private CheckBox AddCheck(string text, int row)
        {
            CheckBox chk = new CheckBox { Text = text, Location = new Point(15, 12 + row * 27), AutoSize = true };
            Controls.Add(chk);
            return chk;
        }

        private void InitializeComponent()
        {
            SuspendLayout();
            numMaxStep = AddNumber("Maximum position (steps)", 0, 1, 0xFFFFF, 0);
            numStepSize = AddNumber("Step size (microns)", 1, 0.01m, 1000, 2);
            numStepPeriod = AddNumber("Step period", 2, 1, 255, 0);
            numBacklash = AddNumber("Backlash (steps)", 3, -255, 255, 0);
            chkTempComp = AddCheck("Temperature compensation available", 4);
            numCoefficient = AddNumber("Temp. coefficient (steps/°C)", 5, -127, 127, 2);
            numHysteresis = AddNumber("Temp. hysteresis (°C)", 6, 0, 25.5m, 1);
            chkPolarity = AddCheck("Reverse motor polarity", 7);
            chkMotorOff = AddCheck("Motor off when idle", 8);
            chkSetPosition = AddCheck("Set position", 9);
            chkSetPosition.AutoSize = false;
            chkSetPosition.Size = new Size(170, 20);
            numPosition = new NumericUpDown { Location = new Point(190, 12 + 9 * 27), Size = new Size(100, 20), Maximum = 0xFFFFF };
            Controls.Add(numPosition);
            chkTrace = AddCheck("Trace on", 10);
            Button cmdOK = new Button { Text = "OK", DialogResult = DialogResult.OK, Location = new Point(134, 310), Size = new Size(75, 23) };
            Button cmdCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new Point(215, 310), Size = new Size(75, 23) };
            cmdOK.Click += cmdOK_Click;
            Controls.Add(cmdOK);
            Controls.Add(cmdCancel);
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            ClientSize = new Size(304, 345);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SetupDialogForm";
            StartPosition = FormStartPosition.CenterScreen;
            Text = "PerfectStar Setup";
            ResumeLayout(false);
            PerformLayout();
        }
    }
}
