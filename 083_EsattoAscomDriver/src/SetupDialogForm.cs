/*
 * A WinForms dialog for editing two driver settings held on FocuserB: the serial port name and the
 * communications-logging flag. The constructor builds the controls, lists the serial ports present
 * right now, and preselects the stored port and log state. OK copies the choices back to FocuserB,
 * and its DialogResult ends a modal dialog. Cancel closes without writing anything back.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using ASCOM.Utilities;
using ASCOM.Utilities.Exceptions;
using System.Diagnostics;
using System.ComponentModel;
using System.IO.Ports;

namespace EsattoAscomDriver
{
    [System.Runtime.InteropServices.ComVisible(false)]						// Form not registered for COM!
    public class SetupDialogForm : Form
    {
        private Button OkButton;
        private Button CancelCmdButton;
        private GroupBox groupBox1;
        private ComboBox ComPortCombo;
        private Label label2;
        private CheckBox LogCheck;
        private IContainer components = null;

        public SetupDialogForm()
        {
            InitializeComponent();
            // Initialise current values of user settings from the ASCOM Profile
            InitUI();
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {

            // Place any validation constraint checks here
            // Update the state variables with results from the dialogue
            FocuserB.comPort = (string)ComPortCombo.SelectedItem;
            FocuserB.logEnabled = LogCheck.Checked;
        }



        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }

        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            // A failed browser launch shows a message box. A Win32Exception with any other error
            // code is swallowed silently.
            try
            {
                Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        private void InitUI()
        {
            ComPortCombo.Items.Clear();
            // set the list of com ports to those that are currently available
            ComPortCombo.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames());

            // select the current port if possible
            if (ComPortCombo.Items.Contains(FocuserB.comPort))
            {
                ComPortCombo.SelectedItem = FocuserB.comPort;
            }
            LogCheck.Checked = FocuserB.logEnabled;

        }

        private void LogCheck_CheckedChanged(object sender, EventArgs e)
        {

        }

        protected override void Dispose(bool disposing)
        {
            // Only managed components are released, and only when disposing is true.
            if (disposing && components != null)
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            OkButton = new Button();
            CancelCmdButton = new Button();
            groupBox1 = new GroupBox();
            ComPortCombo = new ComboBox();
            label2 = new Label();
            LogCheck = new CheckBox();
            groupBox1.SuspendLayout();
            this.SuspendLayout();
            //
            // OkButton
            //
            OkButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            OkButton.DialogResult = DialogResult.OK;
            OkButton.Location = new System.Drawing.Point(245, 89);
            OkButton.Name = "OkButton";
            OkButton.Size = new System.Drawing.Size(59, 24);
            OkButton.TabIndex = 0;
            OkButton.Text = "OK";
            OkButton.UseVisualStyleBackColor = true;
            OkButton.Click += new EventHandler(cmdOK_Click);
            //
            // CancelCmdButton
            //
            CancelCmdButton.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            CancelCmdButton.DialogResult = DialogResult.Cancel;
            CancelCmdButton.Location = new System.Drawing.Point(310, 88);
            CancelCmdButton.Name = "CancelCmdButton";
            CancelCmdButton.Size = new System.Drawing.Size(59, 25);
            CancelCmdButton.TabIndex = 1;
            CancelCmdButton.Text = "Cancel";
            CancelCmdButton.UseVisualStyleBackColor = true;
            CancelCmdButton.Click += new EventHandler(cmdCancel_Click);
            //
            // groupBox1
            //
            groupBox1.Controls.Add(ComPortCombo);
            groupBox1.Controls.Add(label2);
            groupBox1.Location = new System.Drawing.Point(12, 12);
            groupBox1.Name = "groupBox1";
            groupBox1.Size = new System.Drawing.Size(357, 68);
            groupBox1.TabIndex = 8;
            groupBox1.TabStop = false;
            groupBox1.Text = "Connection settings";
            //
            // ComPortCombo
            //
            ComPortCombo.FormattingEnabled = true;
            ComPortCombo.Location = new System.Drawing.Point(70, 27);
            ComPortCombo.Name = "ComPortCombo";
            ComPortCombo.Size = new System.Drawing.Size(90, 21);
            ComPortCombo.TabIndex = 9;
            //
            // label2
            //
            label2.AutoSize = true;
            label2.Location = new System.Drawing.Point(6, 30);
            label2.Name = "label2";
            label2.Size = new System.Drawing.Size(58, 13);
            label2.TabIndex = 8;
            label2.Text = "Comm Port";
            //
            // LogCheck
            //
            LogCheck.AutoSize = true;
            LogCheck.Location = new System.Drawing.Point(12, 93);
            LogCheck.Name = "LogCheck";
            LogCheck.Size = new System.Drawing.Size(147, 17);
            LogCheck.TabIndex = 9;
            LogCheck.Text = "Log communications (v 3)";
            LogCheck.UseVisualStyleBackColor = true;
            LogCheck.CheckedChanged += new EventHandler(LogCheck_CheckedChanged);
            //
            // SetupDialogForm
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(379, 123);
            this.Controls.Add(LogCheck);
            this.Controls.Add(groupBox1);
            this.Controls.Add(CancelCmdButton);
            this.Controls.Add(OkButton);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = SizeGripStyle.Hide;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Esatto Setup";
            groupBox1.ResumeLayout(false);
            groupBox1.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
