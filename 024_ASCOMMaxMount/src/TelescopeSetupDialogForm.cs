using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.MaxMount
{
    // The setting that the driver keeps: the number n of the port COMn that the mount is on.
    // Telescope.SetupDialog fills port and writes it to the profile when the dialog ends with OK.
    [ComVisible(false)]					// Form not registered for COM!
    public class TelescopeSetupDialogForm : Form
    {
        public string port;

        private Label lblPort;
        private TextBox txtPort;
        private Button cmdOK;
        private Button cmdCancel;

        public TelescopeSetupDialogForm()
        {
            lblPort = new Label { Text = "COM Port number", Location = new System.Drawing.Point(12, 15), AutoSize = true };
            txtPort = new TextBox { Name = "txtPort", Location = new System.Drawing.Point(120, 12), Width = 60 };
            cmdOK = new Button { Name = "cmdOK", Text = "OK", DialogResult = DialogResult.OK, Location = new System.Drawing.Point(40, 48) };
            cmdCancel = new Button { Name = "cmdCancel", Text = "Cancel", DialogResult = DialogResult.Cancel, Location = new System.Drawing.Point(125, 48) };
            cmdOK.Click += cmdOK_Click;
            Controls.AddRange(new Control[] { lblPort, txtPort, cmdOK, cmdCancel });
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            ClientSize = new System.Drawing.Size(215, 85);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "MaxMount Setup";
            Load += (s, e) => txtPort.Text = port;
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            port = txtPort.Text.Trim();
        }
    }
}
