using ASCOM.SelteDex.Properties;

namespace ASCOM.SelteDex
{
    partial class SetupDialogForm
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
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.tfComPort = new System.Windows.Forms.TextBox();
            this.label2 = new System.Windows.Forms.Label();
            this.chkBaud115200 = new System.Windows.Forms.CheckBox();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.label3 = new System.Windows.Forms.Label();
            this.chkAutoSetTimeUTC = new System.Windows.Forms.CheckBox();
            this.chkAutoUnpark = new System.Windows.Forms.CheckBox();
            this.chkAutoSynchToEncoders = new System.Windows.Forms.CheckBox();
            this.chkAutoStartTrack = new System.Windows.Forms.CheckBox();
            this.label4 = new System.Windows.Forms.Label();
            this.chkSupressSetTime = new System.Windows.Forms.CheckBox();
            this.chkSupressSetGeoPosition = new System.Windows.Forms.CheckBox();
            this.chkSupressUnpark = new System.Windows.Forms.CheckBox();
            this.chkSupressPark = new System.Windows.Forms.CheckBox();
            this.chkSupressDefinePark = new System.Windows.Forms.CheckBox();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(320, 80);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(59, 24);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(320, 110);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(59, 25);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // label1
            // 
            this.label1.Location = new System.Drawing.Point(8, 8);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(260, 32);
            this.label1.TabIndex = 2;
            this.label1.Text = "Ascom Driver for GarneNix telescope controllers";
            // 
            // picASCOM
            // 
            this.picASCOM.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = global::ASCOM.SelteDex.Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(326, 9);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            // 
            // tfComPort
            // 
            this.tfComPort.Location = new System.Drawing.Point(77, 42);
            this.tfComPort.Name = "tfComPort";
            this.tfComPort.Size = new System.Drawing.Size(158, 20);
            this.tfComPort.TabIndex = 5;
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(13, 45);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(58, 13);
            this.label2.TabIndex = 4;
            this.label2.Text = "Comm Port:";
            // 
            // chkBaud115200
            // 
            this.chkBaud115200.AutoSize = true;
            this.chkBaud115200.Location = new System.Drawing.Point(77, 70);
            this.chkBaud115200.Name = "baud115200";
            this.chkBaud115200.Size = new System.Drawing.Size(69, 12);
            this.chkBaud115200.TabIndex = 6;
            this.chkBaud115200.Text = "115200 Baud (uncheck for MC3)";
            this.chkBaud115200.UseVisualStyleBackColor = true;
            // 
            // chkTrace
            // 
            this.chkTrace.AutoSize = true;
            this.chkTrace.Location = new System.Drawing.Point(77, 90);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.Size = new System.Drawing.Size(69, 17);
            this.chkTrace.TabIndex = 7;
            this.chkTrace.Text = "Trace on";
            this.chkTrace.UseVisualStyleBackColor = true;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.Location = new System.Drawing.Point(5, 140);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(120, 13);
            this.label3.TabIndex = 99;
            this.label3.Text = "Do automatically at startup:";
            // 
            // chkAutoSetTimeUTC
            // 
            this.chkAutoSetTimeUTC.AutoSize = true;
            this.chkAutoSetTimeUTC.Location = new System.Drawing.Point(20, 160);
            this.chkAutoSetTimeUTC.Name = "chkAutoSetTimeUTC";
            this.chkAutoSetTimeUTC.Size = new System.Drawing.Size(69, 17);
            this.chkAutoSetTimeUTC.TabIndex = 8;
            this.chkAutoSetTimeUTC.Text = "Set time";
            this.chkAutoSetTimeUTC.UseVisualStyleBackColor = true;
            // 
            // chkAutoUnpark
            // 
            this.chkAutoUnpark.AutoSize = true;
            this.chkAutoUnpark.Location = new System.Drawing.Point(20, 180);
            this.chkAutoUnpark.Name = "chkAutoUnpark";
            this.chkAutoUnpark.Size = new System.Drawing.Size(69, 17);
            this.chkAutoUnpark.TabIndex = 9;
            this.chkAutoUnpark.Text = "Unpark";
            this.chkAutoUnpark.UseVisualStyleBackColor = true;
            // 
            // chkAutoSynchToEncoders
            // 
            this.chkAutoSynchToEncoders.AutoSize = true;
            this.chkAutoSynchToEncoders.Location = new System.Drawing.Point(20, 200);
            this.chkAutoSynchToEncoders.Name = "chkAutoSynchToEncoders";
            this.chkAutoSynchToEncoders.Size = new System.Drawing.Size(69, 17);
            this.chkAutoSynchToEncoders.TabIndex = 9;
            this.chkAutoSynchToEncoders.Text = "Sync to absolute encoders";
            this.chkAutoSynchToEncoders.UseVisualStyleBackColor = true;
            // 
            // chkAutoStartTrack
            // 
            this.chkAutoStartTrack.AutoSize = true;
            this.chkAutoStartTrack.Location = new System.Drawing.Point(20, 220);
            this.chkAutoStartTrack.Name = "chkAutoStartTrack";
            this.chkAutoStartTrack.Size = new System.Drawing.Size(69, 17);
            this.chkAutoStartTrack.TabIndex = 10;
            this.chkAutoStartTrack.Text = "Start sidereal tracking";
            this.chkAutoStartTrack.UseVisualStyleBackColor = true;
            // 
            // label4
            // 
            this.label4.AutoSize = true;
            this.label4.Location = new System.Drawing.Point(180, 140);
            this.label4.Name = "label4";
            this.label4.Size = new System.Drawing.Size(120, 13);
            this.label4.TabIndex = 99;
            this.label4.Text = "Supress:";
            // 
            // chkSupressSetTime
            // 
            this.chkSupressSetTime.AutoSize = true;
            this.chkSupressSetTime.Location = new System.Drawing.Point(180, 160);
            this.chkSupressSetTime.Name = "chkSupressSetTime";
            this.chkSupressSetTime.Size = new System.Drawing.Size(69, 17);
            this.chkSupressSetTime.TabIndex = 11;
            this.chkSupressSetTime.Text = "Set time";
            this.chkSupressSetTime.UseVisualStyleBackColor = true;
            // 
            // chkSupressSetGeoPosition
            // 
            this.chkSupressSetGeoPosition.AutoSize = true;
            this.chkSupressSetGeoPosition.Location = new System.Drawing.Point(180, 180);
            this.chkSupressSetGeoPosition.Name = "chkSupressSetGeoPosition";
            this.chkSupressSetGeoPosition.Size = new System.Drawing.Size(69, 17);
            this.chkSupressSetGeoPosition.TabIndex = 12;
            this.chkSupressSetGeoPosition.Text = "Set geographic position";
            this.chkSupressSetGeoPosition.UseVisualStyleBackColor = true;
            // 
            // chkSupressUnpark
            // 
            this.chkSupressUnpark.AutoSize = true;
            this.chkSupressUnpark.Location = new System.Drawing.Point(180, 200);
            this.chkSupressUnpark.Name = "chkSupressUnpark";
            this.chkSupressUnpark.Size = new System.Drawing.Size(69, 17);
            this.chkSupressUnpark.TabIndex = 13;
            this.chkSupressUnpark.Text = "Unpark";
            this.chkSupressUnpark.UseVisualStyleBackColor = true;
            // 
            // chkSupressPark
            // 
            this.chkSupressPark.AutoSize = true;
            this.chkSupressPark.Location = new System.Drawing.Point(180, 220);
            this.chkSupressPark.Name = "chkSupressPark";
            this.chkSupressPark.Size = new System.Drawing.Size(69, 17);
            this.chkSupressPark.TabIndex = 14;
            this.chkSupressPark.Text = "Park";
            this.chkSupressPark.UseVisualStyleBackColor = true;
            // 
            // chkSupressDefinePark
            // 
            this.chkSupressDefinePark.AutoSize = true;
            this.chkSupressDefinePark.Location = new System.Drawing.Point(180, 240);
            this.chkSupressDefinePark.Name = "chkSupressDefinePark";
            this.chkSupressDefinePark.Size = new System.Drawing.Size(69, 17);
            this.chkSupressDefinePark.TabIndex = 15;
            this.chkSupressDefinePark.Text = "Define park";
            this.chkSupressDefinePark.UseVisualStyleBackColor = true;
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(400, 280);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.tfComPort);
            this.Controls.Add(this.chkBaud115200);
            this.Controls.Add(this.chkTrace);
            this.Controls.Add(this.label3);
            this.Controls.Add(this.chkAutoStartTrack);
            this.Controls.Add(this.chkAutoUnpark);
            this.Controls.Add(this.chkAutoSynchToEncoders);
            this.Controls.Add(this.chkAutoSetTimeUTC);
            this.Controls.Add(this.label4);
            this.Controls.Add(this.chkSupressSetTime);
            this.Controls.Add(this.chkSupressSetGeoPosition);
            this.Controls.Add(this.chkSupressUnpark);
            this.Controls.Add(this.chkSupressPark);
            this.Controls.Add(this.chkSupressDefinePark);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "GarneNix Ascom MultiDriver Setup (V 1.1. beta)";
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

         }

        #endregion

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.TextBox tfComPort;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.CheckBox chkBaud115200;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.Label label3;
        private System.Windows.Forms.CheckBox chkAutoSetTimeUTC;
        private System.Windows.Forms.CheckBox chkAutoUnpark;
        private System.Windows.Forms.CheckBox chkAutoSynchToEncoders;
        private System.Windows.Forms.CheckBox chkAutoStartTrack;
        private System.Windows.Forms.Label label4;
        private System.Windows.Forms.CheckBox chkSupressSetTime;
        private System.Windows.Forms.CheckBox chkSupressSetGeoPosition;
        private System.Windows.Forms.CheckBox chkSupressUnpark;
        private System.Windows.Forms.CheckBox chkSupressPark;
        private System.Windows.Forms.CheckBox chkSupressDefinePark;


    }
}
