namespace ASCOM.EFW2
{
    partial class SetupDialogForm
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null)) {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupDialogForm));
            this.cmdOK = new System.Windows.Forms.Button();
            this.pictureGARRINIX = new System.Windows.Forms.PictureBox();
            this.StatusLabel = new System.Windows.Forms.Label();
            this.comboBox_slots = new System.Windows.Forms.ComboBox();
            this.comboBox_filters = new System.Windows.Forms.ComboBox();
            this.checkBox_unidirection = new System.Windows.Forms.CheckBox();
            this.button_setName = new System.Windows.Forms.Button();
            this.button_calibrate = new System.Windows.Forms.Button();
            this.button_set_alias = new System.Windows.Forms.Button();
            this.labelSN = new System.Windows.Forms.Label();
            this.labelSNNum = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.pictureGARRINIX)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(277, 167);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(59, 22);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // pictureGARRINIX
            // 
            this.pictureGARRINIX.Image = ((System.Drawing.Image)(resources.GetObject("pictureGARRINIX.Image")));
            this.pictureGARRINIX.Location = new System.Drawing.Point(5, 11);
            this.pictureGARRINIX.Name = "pictureGARRINIX";
            this.pictureGARRINIX.Size = new System.Drawing.Size(132, 93);
            this.pictureGARRINIX.TabIndex = 8;
            this.pictureGARRINIX.TabStop = false;
            // 
            // StatusLabel
            // 
            this.StatusLabel.Location = new System.Drawing.Point(8, 129);
            this.StatusLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.StatusLabel.Name = "StatusLabel";
            this.StatusLabel.Size = new System.Drawing.Size(238, 58);
            this.StatusLabel.TabIndex = 14;
            this.StatusLabel.Text = "Failed to run to the specified position. The filter wheel may be blocked or slipping. Please make sure it is installed correctly.";
            this.StatusLabel.TextAlign = System.Drawing.ContentAlignment.BottomLeft;
            // 
            // comboBox_slots
            // 
            this.comboBox_slots.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox_slots.FormattingEnabled = true;
            this.comboBox_slots.Location = new System.Drawing.Point(143, 50);
            this.comboBox_slots.Name = "comboBox_slots";
            this.comboBox_slots.Size = new System.Drawing.Size(90, 20);
            this.comboBox_slots.TabIndex = 17;
            this.comboBox_slots.SelectedIndexChanged += new System.EventHandler(this.comboBox_slots_SelectedIndexChanged);
            // 
            // comboBox_filters
            // 
            this.comboBox_filters.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox_filters.FormattingEnabled = true;
            this.comboBox_filters.Location = new System.Drawing.Point(145, 15);
            this.comboBox_filters.Name = "comboBox_filters";
            this.comboBox_filters.Size = new System.Drawing.Size(88, 20);
            this.comboBox_filters.TabIndex = 18;
            this.comboBox_filters.SelectedIndexChanged += new System.EventHandler(this.comboBox_filters_SelectedIndexChanged);
            // 
            // checkBox_unidirection
            // 
            this.checkBox_unidirection.AutoSize = true;
            this.checkBox_unidirection.Location = new System.Drawing.Point(145, 84);
            this.checkBox_unidirection.Name = "checkBox_unidirection";
            this.checkBox_unidirection.Size = new System.Drawing.Size(108, 16);
            this.checkBox_unidirection.TabIndex = 19;
            this.checkBox_unidirection.Text = "Unidirectional";
            this.checkBox_unidirection.UseVisualStyleBackColor = true;
            this.checkBox_unidirection.CheckedChanged += new System.EventHandler(this.checkBox_unidirection_CheckedChanged);
            // 
            // button_setName
            // 
            this.button_setName.Location = new System.Drawing.Point(245, 47);
            this.button_setName.Name = "button_setName";
            this.button_setName.Size = new System.Drawing.Size(88, 23);
            this.button_setName.TabIndex = 20;
            this.button_setName.Text = "Edit Wheel";
            this.button_setName.UseVisualStyleBackColor = true;
            this.button_setName.Click += new System.EventHandler(this.button_setName_Click);
            // 
            // button_calibrate
            // 
            this.button_calibrate.Location = new System.Drawing.Point(143, 111);
            this.button_calibrate.Name = "button_calibrate";
            this.button_calibrate.Size = new System.Drawing.Size(85, 23);
            this.button_calibrate.TabIndex = 21;
            this.button_calibrate.Text = "ReCalibrate";
            this.button_calibrate.UseVisualStyleBackColor = true;
            this.button_calibrate.Click += new System.EventHandler(this.button_calibrate_Click);
            // 
            // button_set_alias
            // 
            this.button_set_alias.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.button_set_alias.Location = new System.Drawing.Point(245, 13);
            this.button_set_alias.Name = "button_set_alias";
            this.button_set_alias.Size = new System.Drawing.Size(88, 23);
            this.button_set_alias.TabIndex = 22;
            this.button_set_alias.Text = "Edit Name";
            this.button_set_alias.UseVisualStyleBackColor = true;
            this.button_set_alias.Click += new System.EventHandler(this.button_set_alias_Click);
            // 
            // labelSN
            // 
            this.labelSN.AutoSize = true;
            this.labelSN.Location = new System.Drawing.Point(3, 116);
            this.labelSN.Name = "labelSN";
            this.labelSN.Size = new System.Drawing.Size(23, 12);
            this.labelSN.TabIndex = 23;
            this.labelSN.Text = "SN:";
            // 
            // labelSNNum
            // 
            this.labelSNNum.AutoSize = true;
            this.labelSNNum.Location = new System.Drawing.Point(32, 116);
            this.labelSNNum.Name = "labelSNNum";
            this.labelSNNum.Size = new System.Drawing.Size(53, 12);
            this.labelSNNum.TabIndex = 24;
            this.labelSNNum.Text = "00000000";
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(339, 194);
            this.Controls.Add(this.labelSNNum);
            this.Controls.Add(this.labelSN);
            this.Controls.Add(this.button_set_alias);
            this.Controls.Add(this.button_calibrate);
            this.Controls.Add(this.button_setName);
            this.Controls.Add(this.checkBox_unidirection);
            this.Controls.Add(this.comboBox_filters);
            this.Controls.Add(this.comboBox_slots);
            this.Controls.Add(this.StatusLabel);
            this.Controls.Add(this.pictureGARRINIX);
            this.Controls.Add(this.cmdOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Filter Wheel Setup";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SetupDialogForm_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.pictureGARRINIX)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.PictureBox pictureGARRINIX;
        private System.Windows.Forms.Label StatusLabel;
        private System.Windows.Forms.ComboBox comboBox_slots;
        private System.Windows.Forms.ComboBox comboBox_filters;
        private System.Windows.Forms.CheckBox checkBox_unidirection;
        private System.Windows.Forms.Button button_setName;
        private System.Windows.Forms.Button button_calibrate;
        private System.Windows.Forms.Button button_set_alias;
        private System.Windows.Forms.Label labelSN;
        private System.Windows.Forms.Label labelSNNum;
    }
}
