using System;
using System.ComponentModel;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace SestoSenso2AscomDriver
{
    /// <summary>
    /// The driver's setup dialog: the port (a "COMn" name, as the driver's constructor reads it) and the log
    /// flag. OK puts them into Focuser.comPort and Focuser.traceEnabled; Focuser.SetupDialog saves them.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(false)]                      // Form not registered for COM!
    public class SetupDialogForm : Form
    {
        private Button OkButton;
        private Button CancelCmdButton;
        private Label label1;
        private ComboBox ComPortCombo;
        private CheckBox LogCheck;
        private IContainer components = null;

        public SetupDialogForm()
        {
            InitializeComponent();
            InitUI();
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // With no port listed the one stored before stays.
            if (ComPortCombo.SelectedItem != null)
                Focuser.comPort = (string)ComPortCombo.SelectedItem;
            Focuser.traceEnabled = LogCheck.Checked;
        }

        private void InitUI()
        {
            // The ports as the ASCOM serial object names them, so that the driver opens the one chosen.
            using (var serial = new Serial())
                ComPortCombo.Items.AddRange(serial.AvailableCOMPorts);
            if (ComPortCombo.Items.Contains(Focuser.comPort))
                ComPortCombo.SelectedItem = Focuser.comPort;
            LogCheck.Checked = Focuser.traceEnabled;
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            OkButton = new Button();
            CancelCmdButton = new Button();
            label1 = new Label();
            ComPortCombo = new ComboBox();
            LogCheck = new CheckBox();
            this.SuspendLayout();
            //
            // OkButton
            //
            OkButton.DialogResult = DialogResult.OK;
            OkButton.Location = new System.Drawing.Point(180, 76);
            OkButton.Name = "OkButton";
            OkButton.Size = new System.Drawing.Size(59, 24);
            OkButton.TabIndex = 3;
            OkButton.Text = "OK";
            OkButton.Click += new EventHandler(cmdOK_Click);
            //
            // CancelCmdButton
            //
            CancelCmdButton.DialogResult = DialogResult.Cancel;
            CancelCmdButton.Location = new System.Drawing.Point(245, 76);
            CancelCmdButton.Name = "CancelCmdButton";
            CancelCmdButton.Size = new System.Drawing.Size(59, 24);
            CancelCmdButton.TabIndex = 4;
            CancelCmdButton.Text = "Cancel";
            //
            // label1
            //
            label1.AutoSize = true;
            label1.Location = new System.Drawing.Point(12, 18);
            label1.Name = "label1";
            label1.Text = "Comm Port";
            //
            // ComPortCombo
            //
            ComPortCombo.DropDownStyle = ComboBoxStyle.DropDownList;
            ComPortCombo.Location = new System.Drawing.Point(90, 15);
            ComPortCombo.Name = "ComPortCombo";
            ComPortCombo.Size = new System.Drawing.Size(120, 21);
            ComPortCombo.TabIndex = 1;
            //
            // LogCheck
            //
            LogCheck.AutoSize = true;
            LogCheck.Location = new System.Drawing.Point(15, 46);
            LogCheck.Name = "LogCheck";
            LogCheck.TabIndex = 2;
            LogCheck.Text = "Log communications";
            //
            // SetupDialogForm
            //
            this.AcceptButton = OkButton;
            this.CancelButton = CancelCmdButton;
            this.ClientSize = new System.Drawing.Size(316, 112);
            this.Controls.Add(label1);
            this.Controls.Add(ComPortCombo);
            this.Controls.Add(LogCheck);
            this.Controls.Add(OkButton);
            this.Controls.Add(CancelCmdButton);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "SESTO SENSO 2 Setup";
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
