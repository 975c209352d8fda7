namespace ASCOM.AVT
{
    partial class Camera_settings_Form
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.TrackBar Gain_Trackbar;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.Label GainMin_Label;
        private System.Windows.Forms.Label Gainmax_label;
        private System.Windows.Forms.Label gain_Label;
        private System.Windows.Forms.Button Apply_button;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Camera_settings_Form));
            this.Gain_Trackbar = new System.Windows.Forms.TrackBar();
            this.label1 = new System.Windows.Forms.Label();
            this.GainMin_Label = new System.Windows.Forms.Label();
            this.Gainmax_label = new System.Windows.Forms.Label();
            this.gain_Label = new System.Windows.Forms.Label();
            this.Apply_button = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.Gain_Trackbar)).BeginInit();
            this.SuspendLayout();
            // 
            // Gain_Trackbar
            // 
            this.Gain_Trackbar.Location = new System.Drawing.Point(36, 34);
            this.Gain_Trackbar.Name = "Gain_Trackbar";
            this.Gain_Trackbar.Size = new System.Drawing.Size(189, 45);
            this.Gain_Trackbar.TabIndex = 0;
            this.Gain_Trackbar.TickStyle = System.Windows.Forms.TickStyle.TopLeft;
            this.Gain_Trackbar.Scroll += new System.EventHandler(this.Gain_Trackbar_Scroll);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(33, 7);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(66, 13);
            this.label1.TabIndex = 1;
            this.label1.Text = "Camera gain";
            // 
            // GainMin_Label
            // 
            this.GainMin_Label.AutoSize = true;
            this.GainMin_Label.Location = new System.Drawing.Point(5, 39);
            this.GainMin_Label.Name = "GainMin_Label";
            this.GainMin_Label.Size = new System.Drawing.Size(10, 13);
            this.GainMin_Label.TabIndex = 2;
            this.GainMin_Label.Text = ".";
            // 
            // Gainmax_label
            // 
            this.Gainmax_label.AutoSize = true;
            this.Gainmax_label.Location = new System.Drawing.Point(231, 39);
            this.Gainmax_label.Name = "Gainmax_label";
            this.Gainmax_label.Size = new System.Drawing.Size(10, 13);
            this.Gainmax_label.TabIndex = 3;
            this.Gainmax_label.Text = ".";
            // 
            // gain_Label
            // 
            this.gain_Label.AutoSize = true;
            this.gain_Label.Location = new System.Drawing.Point(111, 74);
            this.gain_Label.Name = "gain_Label";
            this.gain_Label.Size = new System.Drawing.Size(10, 13);
            this.gain_Label.TabIndex = 4;
            this.gain_Label.Text = ".";
            // 
            // Apply_button
            // 
            this.Apply_button.Location = new System.Drawing.Point(92, 99);
            this.Apply_button.Name = "Apply_button";
            this.Apply_button.Size = new System.Drawing.Size(75, 23);
            this.Apply_button.TabIndex = 5;
            this.Apply_button.Text = "Apply";
            this.Apply_button.UseVisualStyleBackColor = true;
            this.Apply_button.Click += new System.EventHandler(this.Apply_button_Click);
            // 
            // Camera_settings_Form
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(264, 134);
            this.ControlBox = false;
            this.Controls.Add(this.Apply_button);
            this.Controls.Add(this.gain_Label);
            this.Controls.Add(this.Gainmax_label);
            this.Controls.Add(this.GainMin_Label);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.Gain_Trackbar);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "Camera_settings_Form";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Text = "AVT camera settings";
            ((System.ComponentModel.ISupportInitialize)(this.Gain_Trackbar)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion
    }
}
