/*
 * A small dialog with two checkboxes that are bound two-way to boolean settings and an OK button;
 * the close handler then either saves or discards what the checkboxes changed. The constructor
 * builds the controls and their bindings, then sets the window icon from resources.
 */
using System.ComponentModel;
using System.Drawing;
using System.IO.Ports;
using System.Windows.Forms;

namespace ASCOM.SynScanMobile
{
    public class AdvSetupForm : Form
    {
        public AdvSetupForm()
        {
            InitializeComponent();
            Icon = ASCOM.SynScanMobile.Properties.Resources.DefaultIcon;
        }

        /// <summary>
        /// The checkboxes write into the settings as they are toggled, so the settings already hold
        /// the new values here. Only the OK button gives DialogResult.OK. Any other way of closing
        /// reloads the saved settings instead of saving them.
        /// </summary>
        private void AdvSetupForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            if (DialogResult == DialogResult.OK) {
                Properties.Settings.Default.Save();
            } else {
                Properties.Settings.Default.Reload();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.cbRealtimeLog = new System.Windows.Forms.CheckBox();
            this.cbShowCommStats = new System.Windows.Forms.CheckBox();
            this.btnOk = new System.Windows.Forms.Button();
            this.SuspendLayout();
            // 
            // cbRealtimeLog
            // 
            this.cbRealtimeLog.AutoSize = true;
            this.cbRealtimeLog.Checked = global::ASCOM.SynScanMobile.Properties.Settings.Default.Test_LiveLog;
            this.cbRealtimeLog.DataBindings.Add(new System.Windows.Forms.Binding("Checked", global::ASCOM.SynScanMobile.Properties.Settings.Default, "Test_LiveLog", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.cbRealtimeLog.Location = new System.Drawing.Point(13, 13);
            this.cbRealtimeLog.Name = "cbRealtimeLog";
            this.cbRealtimeLog.Size = new System.Drawing.Size(126, 17);
            this.cbRealtimeLog.TabIndex = 0;
            this.cbRealtimeLog.Text = "Output to realtime log";
            this.cbRealtimeLog.UseVisualStyleBackColor = true;
            // 
            // cbShowCommStats
            // 
            this.cbShowCommStats.AutoSize = true;
            this.cbShowCommStats.Checked = global::ASCOM.SynScanMobile.Properties.Settings.Default.Test_ShowStats;
            this.cbShowCommStats.DataBindings.Add(new System.Windows.Forms.Binding("Checked", global::ASCOM.SynScanMobile.Properties.Settings.Default, "Test_ShowStats", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.cbShowCommStats.Location = new System.Drawing.Point(13, 37);
            this.cbShowCommStats.Name = "cbShowCommStats";
            this.cbShowCommStats.Size = new System.Drawing.Size(170, 17);
            this.cbShowCommStats.TabIndex = 1;
            this.cbShowCommStats.Text = "Show communication statistics";
            this.cbShowCommStats.UseVisualStyleBackColor = true;
            // 
            // btnOk
            // 
            this.btnOk.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnOk.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btnOk.Location = new System.Drawing.Point(113, 64);
            this.btnOk.Name = "btnOk";
            this.btnOk.Size = new System.Drawing.Size(75, 23);
            this.btnOk.TabIndex = 2;
            this.btnOk.Text = "OK";
            this.btnOk.UseVisualStyleBackColor = true;
            // 
            // AdvSetupForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(200, 99);
            this.Controls.Add(this.btnOk);
            this.Controls.Add(this.cbShowCommStats);
            this.Controls.Add(this.cbRealtimeLog);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "AdvSetupForm";
            this.Text = "Advanced Setup";
            this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.AdvSetupForm_FormClosed);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.CheckBox cbRealtimeLog;
        /// <summary>
        /// Bound to Test_ShowStats with OnPropertyChanged, so each toggle updates the setting at
        /// once, before OK is pressed.
        /// </summary>
        private System.Windows.Forms.CheckBox cbShowCommStats;
        /// <summary>
        /// Its DialogResult of OK is what makes the close handler save rather than reload.
        /// </summary>
        private System.Windows.Forms.Button btnOk;
    }
}
