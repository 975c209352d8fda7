using System;
using System.Drawing;
using System.Windows.Forms;
using ASCOM.DeviceInterface;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// The hand control window (ShowHc setting): while a direction button is held, its axis moves at the rate shown
    /// (the hand controller's rates 1 to 9, kept as HcRate) through DorrovanMount.MoveHC; letting go stops it. It
    /// stays on top with HcOnTop. The mount shows it on the server window's thread when it connects and hides it
    /// when the last client leaves; closing it only hides it.
    /// </summary>
    internal class HandControlForm : Form
    {
        private readonly NumericUpDown rate = new NumericUpDown { Name = "rate", Minimum = 1, Maximum = 9, Location = new Point(55, 105), Width = 55 };

        internal HandControlForm()
        {
            Text = "Dorrovan HC";
            FormBorderStyle = FormBorderStyle.FixedToolWindow;
            ClientSize = new Size(165, 135);
            rate.ValueChanged += (s, e) => DorrovanMount.hcRate = (int)rate.Value;
            Controls.Add(rate);
            Add("Dec/Alt +", 45, 5, TelescopeAxes.axisSecondary, 1);
            Add("Dec/Alt -", 45, 70, TelescopeAxes.axisSecondary, -1);
            Add("RA/Az -", 5, 37, TelescopeAxes.axisPrimary, -1);
            Add("RA/Az +", 85, 37, TelescopeAxes.axisPrimary, 1);
        }

        private void Add(string text, int x, int y, TelescopeAxes axis, int sign)
        {
            var button = new Button { Text = text, Name = text, Location = new Point(x, y), Size = new Size(75, 30) };
            button.MouseDown += (s, e) => MoveAxis(axis, sign * (int)rate.Value);
            button.MouseUp += (s, e) => MoveAxis(axis, 0);
            Controls.Add(button);
        }

        private void MoveAxis(TelescopeAxes axis, int button)
        {
            try { DorrovanMount.MoveHC(axis, button); }
            catch (Exception ex) { MessageBox.Show(ex.Message, Text); }
        }

        protected override void OnVisibleChanged(EventArgs e)
        {
            base.OnVisibleChanged(e);
            if (!Visible) return;
            TopMost = DorrovanMount.hcOnTop;
            rate.Value = Math.Max(1, Math.Min(9, DorrovanMount.hcRate));
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                Hide();
            }
            base.OnFormClosing(e);
        }
    }
}
