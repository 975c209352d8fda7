using System;
using System.Windows.Forms;

namespace ASCOM.SyvoRix
{
    /// <summary>
    /// The control panel that the driver shows while it is connected: the positions and the firmware, and the
    /// settings that the driver keeps in its statics (reverse, backlash), go to zero and halt. A
    /// go to zero is carried out by the driver on the next Position read.
    /// </summary>
    public partial class Form1 : Form
    {
        public Form1()
        {
            InitializeComponent();
            labelFirmware.Text = "Firmware: " + Rotator.firmware;
            numericUpDownBacklash.Value = (decimal)Rotator.backlash;
        }

        private void Form1_Load(object sender, EventArgs e)
        {
            // The timer runs on the thread that shows the form.
            timer1_Tick(sender, e);
            timer1.Start();
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            labelPosition.Text = "Position: " + Rotator.rotatorPosition.ToString("0.00") + "°";
            labelMechanical.Text = "Mechanical: " + Rotator.mechanicalPosition.ToString("0.00") + "°";
            checkBoxReverse.Checked = Rotator.ReverseState;
        }

        private void checkBoxReverse_CheckedChanged(object sender, EventArgs e)
        {
            Rotator.ReverseState = checkBoxReverse.Checked;
            Rotator.reversecoefficient = checkBoxReverse.Checked ? -1 : 1;
        }

        private void numericUpDownBacklash_ValueChanged(object sender, EventArgs e)
        {
            Rotator.backlash = (double)numericUpDownBacklash.Value;
        }

        private void buttonZero_Click(object sender, EventArgs e)
        {
            Rotator.GoZero = true;
        }

        private void buttonHalt_Click(object sender, EventArgs e)
        {
            Rotator.haltcommand = true;
        }
    }
}
