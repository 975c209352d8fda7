namespace ASCOM.Rotarion
{
    partial class Form1
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(Form1));
            this.btnSetupRotarion = new System.Windows.Forms.Button();
            this.buttonConnect = new System.Windows.Forms.Button();
            this.cmdGoto1 = new System.Windows.Forms.Button();
            this.cmdGoto4 = new System.Windows.Forms.Button();
            this.cmdGoto3 = new System.Windows.Forms.Button();
            this.cmdGoto2 = new System.Windows.Forms.Button();
            this.cmdGoto5 = new System.Windows.Forms.Button();
            this.cmdGetPos = new System.Windows.Forms.Button();
            this.lblPos = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // btnSetupRotarion
            // 
            this.btnSetupRotarion.Location = new System.Drawing.Point(183, 12);
            this.btnSetupRotarion.Name = "btnSetupRotarion";
            this.btnSetupRotarion.Size = new System.Drawing.Size(112, 23);
            this.btnSetupRotarion.TabIndex = 0;
            this.btnSetupRotarion.Text = "Setup rotarion";
            this.btnSetupRotarion.UseVisualStyleBackColor = true;
            this.btnSetupRotarion.Click += new System.EventHandler(this.btnSetupRotarion_Click);
            // 
            // buttonConnect
            // 
            this.buttonConnect.Location = new System.Drawing.Point(57, 41);
            this.buttonConnect.Name = "buttonConnect";
            this.buttonConnect.Size = new System.Drawing.Size(67, 23);
            this.buttonConnect.TabIndex = 1;
            this.buttonConnect.Text = "Connect";
            this.buttonConnect.UseVisualStyleBackColor = true;
            this.buttonConnect.Click += new System.EventHandler(this.buttonConnect_Click);
            // 
            // cmdGoto1
            // 
            this.cmdGoto1.Location = new System.Drawing.Point(90, 70);
            this.cmdGoto1.Name = "cmdGoto1";
            this.cmdGoto1.Size = new System.Drawing.Size(101, 23);
            this.cmdGoto1.TabIndex = 2;
            this.cmdGoto1.Text = "Goto Pos 1";
            this.cmdGoto1.UseVisualStyleBackColor = true;
            this.cmdGoto1.Click += new System.EventHandler(this.cmdGoto1_Click);
            // 
            // cmdGoto4
            // 
            this.cmdGoto4.Location = new System.Drawing.Point(90, 157);
            this.cmdGoto4.Name = "cmdGoto4";
            this.cmdGoto4.Size = new System.Drawing.Size(101, 23);
            this.cmdGoto4.TabIndex = 3;
            this.cmdGoto4.Text = "Goto Pos 4";
            this.cmdGoto4.UseVisualStyleBackColor = true;
            this.cmdGoto4.Click += new System.EventHandler(this.cmdGoto4_Click);
            // 
            // cmdGoto3
            // 
            this.cmdGoto3.Location = new System.Drawing.Point(90, 128);
            this.cmdGoto3.Name = "cmdGoto3";
            this.cmdGoto3.Size = new System.Drawing.Size(101, 23);
            this.cmdGoto3.TabIndex = 4;
            this.cmdGoto3.Text = "Goto Pos 3";
            this.cmdGoto3.UseVisualStyleBackColor = true;
            this.cmdGoto3.Click += new System.EventHandler(this.cmdGoto3_Click);
            // 
            // cmdGoto2
            // 
            this.cmdGoto2.Location = new System.Drawing.Point(90, 99);
            this.cmdGoto2.Name = "cmdGoto2";
            this.cmdGoto2.Size = new System.Drawing.Size(101, 23);
            this.cmdGoto2.TabIndex = 5;
            this.cmdGoto2.Text = "Goto Pos 2";
            this.cmdGoto2.UseVisualStyleBackColor = true;
            this.cmdGoto2.Click += new System.EventHandler(this.cmdGoto2_Click);
            // 
            // cmdGoto5
            // 
            this.cmdGoto5.Location = new System.Drawing.Point(90, 186);
            this.cmdGoto5.Name = "cmdGoto5";
            this.cmdGoto5.Size = new System.Drawing.Size(158, 23);
            this.cmdGoto5.TabIndex = 6;
            this.cmdGoto5.Text = "Goto Pos 5 (err if no FW)";
            this.cmdGoto5.UseVisualStyleBackColor = true;
            this.cmdGoto5.Click += new System.EventHandler(this.cmdGoto5_Click);
            // 
            // cmdGetPos
            // 
            this.cmdGetPos.Location = new System.Drawing.Point(278, 70);
            this.cmdGetPos.Name = "cmdGetPos";
            this.cmdGetPos.Size = new System.Drawing.Size(101, 23);
            this.cmdGetPos.TabIndex = 7;
            this.cmdGetPos.Text = "GetPos";
            this.cmdGetPos.UseVisualStyleBackColor = true;
            this.cmdGetPos.Click += new System.EventHandler(this.cmdGetPos_Click);
            // 
            // lblPos
            // 
            this.lblPos.AutoSize = true;
            this.lblPos.Font = new System.Drawing.Font("Microsoft Sans Serif", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblPos.Location = new System.Drawing.Point(385, 70);
            this.lblPos.Name = "lblPos";
            this.lblPos.Size = new System.Drawing.Size(45, 20);
            this.lblPos.TabIndex = 8;
            this.lblPos.Text = "------";
            // 
            // Form1
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(504, 235);
            this.Controls.Add(this.lblPos);
            this.Controls.Add(this.cmdGetPos);
            this.Controls.Add(this.cmdGoto5);
            this.Controls.Add(this.cmdGoto2);
            this.Controls.Add(this.cmdGoto3);
            this.Controls.Add(this.cmdGoto4);
            this.Controls.Add(this.cmdGoto1);
            this.Controls.Add(this.buttonConnect);
            this.Controls.Add(this.btnSetupRotarion);
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Name = "Form1";
            this.Text = "Rotarion - Tests";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Form1_FormClosing);
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button btnSetupRotarion;
        private System.Windows.Forms.Button buttonConnect;
        private System.Windows.Forms.Button cmdGoto1;
        private System.Windows.Forms.Button cmdGoto4;
        private System.Windows.Forms.Button cmdGoto3;
        private System.Windows.Forms.Button cmdGoto2;
        private System.Windows.Forms.Button cmdGoto5;
        private System.Windows.Forms.Button cmdGetPos;
        private System.Windows.Forms.Label lblPos;
    }
}
