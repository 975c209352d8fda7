using System.Windows.Forms;

namespace ASCOM.Dorrovan
{
    /// <summary>
    /// The focuser's setup dialog: its backlash in steps (the sign gives the direction every move ends in, 0 for
    /// none); OK keeps it.
    /// </summary>
    internal class SetupFocuserDialog : Form
    {
        private readonly NumericUpDown backlash = new NumericUpDown { Name = "backlash", Minimum = -10000, Maximum = 10000, Left = 80, Top = 12 };

        internal SetupFocuserDialog()
        {
            Text = "Dorrovan Focuser Setup";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            ClientSize = new System.Drawing.Size(230, 80);
            var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Left = 60, Top = 45 };
            var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Left = 145, Top = 45 };
            Controls.AddRange(new Control[] { new Label { Text = "Backlash", Left = 10, Top = 15, AutoSize = true }, backlash, ok, cancel });
            AcceptButton = ok;
            CancelButton = cancel;
        }

        internal int Backlash
        {
            get { return (int)backlash.Value; }
            set { backlash.Value = value; }
        }
    }
}
