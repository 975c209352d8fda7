namespace ASCOM.SyvoRix
{
    partial class Form1
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.labelPosition = new System.Windows.Forms.Label();
            this.labelMechanical = new System.Windows.Forms.Label();
            this.labelFirmware = new System.Windows.Forms.Label();
            this.checkBoxReverse = new System.Windows.Forms.CheckBox();
            this.labelBacklash = new System.Windows.Forms.Label();
            this.numericUpDownBacklash = new System.Windows.Forms.NumericUpDown();
            this.buttonZero = new System.Windows.Forms.Button();
            this.buttonHalt = new System.Windows.Forms.Button();
            this.timer1 = new System.Windows.Forms.Timer(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownBacklash)).BeginInit();
            this.SuspendLayout();
            this.labelPosition.Location = new System.Drawing.Point(12, 12);
            this.labelPosition.Size = new System.Drawing.Size(200, 18);
            this.labelMechanical.Location = new System.Drawing.Point(12, 34);
            this.labelMechanical.Size = new System.Drawing.Size(200, 18);
            this.labelFirmware.Location = new System.Drawing.Point(12, 56);
            this.labelFirmware.Size = new System.Drawing.Size(200, 18);
            this.checkBoxReverse.Location = new System.Drawing.Point(12, 80);
            this.checkBoxReverse.Size = new System.Drawing.Size(200, 20);
            this.checkBoxReverse.Text = "Reverse";
            this.checkBoxReverse.CheckedChanged += new System.EventHandler(this.checkBoxReverse_CheckedChanged);
            this.labelBacklash.Location = new System.Drawing.Point(12, 108);
            this.labelBacklash.Size = new System.Drawing.Size(90, 18);
            this.labelBacklash.Text = "Backlash (°)";
            this.numericUpDownBacklash.DecimalPlaces = 2;
            this.numericUpDownBacklash.Increment = new decimal(new int[] { 1, 0, 0, 65536 });
            this.numericUpDownBacklash.Maximum = new decimal(new int[] { 360, 0, 0, 0 });
            this.numericUpDownBacklash.Location = new System.Drawing.Point(112, 106);
            this.numericUpDownBacklash.Size = new System.Drawing.Size(100, 20);
            this.numericUpDownBacklash.ValueChanged += new System.EventHandler(this.numericUpDownBacklash_ValueChanged);
            this.buttonZero.Location = new System.Drawing.Point(12, 138);
            this.buttonZero.Size = new System.Drawing.Size(95, 26);
            this.buttonZero.Text = "Go Zero";
            this.buttonZero.Click += new System.EventHandler(this.buttonZero_Click);
            this.buttonHalt.Location = new System.Drawing.Point(117, 138);
            this.buttonHalt.Size = new System.Drawing.Size(95, 26);
            this.buttonHalt.Text = "Halt";
            this.buttonHalt.Click += new System.EventHandler(this.buttonHalt_Click);
            this.timer1.Interval = 500;
            this.timer1.Tick += new System.EventHandler(this.timer1_Tick);
            this.ClientSize = new System.Drawing.Size(224, 176);
            this.Controls.AddRange(new System.Windows.Forms.Control[] { this.labelPosition, this.labelMechanical, this.labelFirmware,
                this.checkBoxReverse, this.labelBacklash, this.numericUpDownBacklash, this.buttonZero, this.buttonHalt });
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.MaximizeBox = false;
            this.Name = "Form1";
            this.Load += new System.EventHandler(this.Form1_Load);
            this.Text = "SyvoRix";
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownBacklash)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Label labelPosition;
        private System.Windows.Forms.Label labelMechanical;
        private System.Windows.Forms.Label labelFirmware;
        private System.Windows.Forms.CheckBox checkBoxReverse;
        private System.Windows.Forms.Label labelBacklash;
        private System.Windows.Forms.NumericUpDown numericUpDownBacklash;
        private System.Windows.Forms.Button buttonZero;
        private System.Windows.Forms.Button buttonHalt;
        private System.Windows.Forms.Timer timer1;
    }
}
