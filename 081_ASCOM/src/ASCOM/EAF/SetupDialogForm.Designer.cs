namespace ASCOM.EAF
{
    partial class SetupDialogForm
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

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupDialogForm));
            this.cmdOK = new System.Windows.Forms.Button();
            this.pictureGARRINIX = new System.Windows.Forms.PictureBox();
            this.StatusLabel = new System.Windows.Forms.Label();
            this.checkBox_direction = new System.Windows.Forms.CheckBox();
            this.button_move = new System.Windows.Forms.Button();
            this.label_target_pos = new System.Windows.Forms.Label();
            this.textBox_target_step = new System.Windows.Forms.TextBox();
            this.comboBox_focuser = new System.Windows.Forms.ComboBox();
            this.label_current_pos = new System.Windows.Forms.Label();
            this.label_currentStep = new System.Windows.Forms.Label();
            this.button_move_left = new System.Windows.Forms.Button();
            this.button_move_right = new System.Windows.Forms.Button();
            this.textBox_move_step = new System.Windows.Forms.TextBox();
            this.checkBox_beep = new System.Windows.Forms.CheckBox();
            this.label_maxstep = new System.Windows.Forms.Label();
            this.textBox_maxstep = new System.Windows.Forms.TextBox();
            this.label_backlash = new System.Windows.Forms.Label();
            this.textBox_backlash = new System.Windows.Forms.TextBox();
            this.label_temperature = new System.Windows.Forms.Label();
            this.checkBox_advanced = new System.Windows.Forms.CheckBox();
            this.button_set_zero = new System.Windows.Forms.Button();
            this.button_set_alias = new System.Windows.Forms.Button();
            this.checkBox_reconncet = new System.Windows.Forms.CheckBox();
            ((System.ComponentModel.ISupportInitialize)(this.pictureGARRINIX)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(324, 162);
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
            this.pictureGARRINIX.Location = new System.Drawing.Point(10, 5);
            this.pictureGARRINIX.Name = "pictureGARRINIX";
            this.pictureGARRINIX.Size = new System.Drawing.Size(102, 80);
            this.pictureGARRINIX.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.pictureGARRINIX.TabIndex = 8;
            this.pictureGARRINIX.TabStop = false;
            // 
            // StatusLabel
            // 
            this.StatusLabel.AutoSize = true;
            this.StatusLabel.Location = new System.Drawing.Point(10, 172);
            this.StatusLabel.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.StatusLabel.Name = "StatusLabel";
            this.StatusLabel.Size = new System.Drawing.Size(107, 12);
            this.StatusLabel.TabIndex = 14;
            this.StatusLabel.Text = "Focuser Connected";
            // 
            // checkBox_direction
            // 
            this.checkBox_direction.AutoSize = true;
            this.checkBox_direction.Location = new System.Drawing.Point(75, 100);
            this.checkBox_direction.Name = "checkBox_direction";
            this.checkBox_direction.Size = new System.Drawing.Size(66, 16);
            this.checkBox_direction.TabIndex = 19;
            this.checkBox_direction.Text = "Reverse";
            this.checkBox_direction.UseVisualStyleBackColor = true;
            this.checkBox_direction.CheckedChanged += new System.EventHandler(this.checkBox_direction_CheckedChanged);
            // 
            // button_move
            // 
            this.button_move.Location = new System.Drawing.Point(324, 60);
            this.button_move.Name = "button_move";
            this.button_move.Size = new System.Drawing.Size(50, 23);
            this.button_move.TabIndex = 20;
            this.button_move.Text = "Goto";
            this.button_move.UseVisualStyleBackColor = true;
            this.button_move.Click += new System.EventHandler(this.button_move_Click);
            // 
            // label_target_pos
            // 
            this.label_target_pos.AutoSize = true;
            this.label_target_pos.Location = new System.Drawing.Point(118, 65);
            this.label_target_pos.Name = "label_target_pos";
            this.label_target_pos.Size = new System.Drawing.Size(101, 12);
            this.label_target_pos.TabIndex = 24;
            this.label_target_pos.Text = "Target position:";
            // 
            // textBox_target_step
            // 
            this.textBox_target_step.Location = new System.Drawing.Point(240, 62);
            this.textBox_target_step.Name = "textBox_target_step";
            this.textBox_target_step.Size = new System.Drawing.Size(60, 21);
            this.textBox_target_step.TabIndex = 25;
            // 
            // comboBox_focuser
            // 
            this.comboBox_focuser.FormattingEnabled = true;
            this.comboBox_focuser.Location = new System.Drawing.Point(120, 7);
            this.comboBox_focuser.Name = "comboBox_focuser";
            this.comboBox_focuser.Size = new System.Drawing.Size(98, 20);
            this.comboBox_focuser.TabIndex = 26;
            this.comboBox_focuser.SelectedIndexChanged += new System.EventHandler(this.comboBox_focuser_SelectedIndexChanged);
            // 
            // label_current_pos
            // 
            this.label_current_pos.AutoSize = true;
            this.label_current_pos.Location = new System.Drawing.Point(118, 35);
            this.label_current_pos.Name = "label_current_pos";
            this.label_current_pos.Size = new System.Drawing.Size(107, 12);
            this.label_current_pos.TabIndex = 28;
            this.label_current_pos.Text = "Current position:";
            // 
            // label_currentStep
            // 
            this.label_currentStep.AutoSize = true;
            this.label_currentStep.Location = new System.Drawing.Point(238, 35);
            this.label_currentStep.Name = "label_currentStep";
            this.label_currentStep.Size = new System.Drawing.Size(29, 12);
            this.label_currentStep.TabIndex = 29;
            this.label_currentStep.Text = "1000";
            // 
            // button_move_left
            // 
            this.button_move_left.Location = new System.Drawing.Point(165, 97);
            this.button_move_left.Name = "button_move_left";
            this.button_move_left.Size = new System.Drawing.Size(53, 23);
            this.button_move_left.TabIndex = 30;
            this.button_move_left.Text = "IN";
            this.button_move_left.UseVisualStyleBackColor = true;
            this.button_move_left.Click += new System.EventHandler(this.button_move_left_Click);
            // 
            // button_move_right
            // 
            this.button_move_right.Location = new System.Drawing.Point(324, 97);
            this.button_move_right.Name = "button_move_right";
            this.button_move_right.Size = new System.Drawing.Size(52, 23);
            this.button_move_right.TabIndex = 31;
            this.button_move_right.Text = "OUT";
            this.button_move_right.UseVisualStyleBackColor = true;
            this.button_move_right.Click += new System.EventHandler(this.button_move_right_Click);
            // 
            // textBox_move_step
            // 
            this.textBox_move_step.Location = new System.Drawing.Point(240, 98);
            this.textBox_move_step.Name = "textBox_move_step";
            this.textBox_move_step.Size = new System.Drawing.Size(60, 21);
            this.textBox_move_step.TabIndex = 32;
            this.textBox_move_step.Text = "10";
            this.textBox_move_step.TextChanged += new System.EventHandler(this.textBox_move_step_TextChanged);
            // 
            // checkBox_beep
            // 
            this.checkBox_beep.AutoSize = true;
            this.checkBox_beep.Location = new System.Drawing.Point(328, 133);
            this.checkBox_beep.Name = "checkBox_beep";
            this.checkBox_beep.Size = new System.Drawing.Size(48, 16);
            this.checkBox_beep.TabIndex = 33;
            this.checkBox_beep.Text = "Beep";
            this.checkBox_beep.UseVisualStyleBackColor = true;
            this.checkBox_beep.CheckedChanged += new System.EventHandler(this.checkBox_beep_CheckedChanged);
            // 
            // label_maxstep
            // 
            this.label_maxstep.AutoSize = true;
            this.label_maxstep.Location = new System.Drawing.Point(8, 135);
            this.label_maxstep.Name = "label_maxstep";
            this.label_maxstep.Size = new System.Drawing.Size(59, 12);
            this.label_maxstep.TabIndex = 34;
            this.label_maxstep.Text = "Max Step:";
            // 
            // textBox_maxstep
            // 
            this.textBox_maxstep.Location = new System.Drawing.Point(77, 131);
            this.textBox_maxstep.Name = "textBox_maxstep";
            this.textBox_maxstep.Size = new System.Drawing.Size(60, 21);
            this.textBox_maxstep.TabIndex = 35;
            this.textBox_maxstep.TextChanged += new System.EventHandler(this.textBox_maxstep_TextChanged);
            // 
            // label_backlash
            // 
            this.label_backlash.AutoSize = true;
            this.label_backlash.Location = new System.Drawing.Point(148, 135);
            this.label_backlash.Name = "label_backlash";
            this.label_backlash.Size = new System.Drawing.Size(59, 12);
            this.label_backlash.TabIndex = 36;
            this.label_backlash.Text = "Backlash:";
            this.label_backlash.Visible = false;
            // 
            // textBox_backlash
            // 
            this.textBox_backlash.Location = new System.Drawing.Point(240, 131);
            this.textBox_backlash.Name = "textBox_backlash";
            this.textBox_backlash.Size = new System.Drawing.Size(60, 21);
            this.textBox_backlash.TabIndex = 37;
            this.textBox_backlash.Visible = false;
            this.textBox_backlash.TextChanged += new System.EventHandler(this.textBox_backlash_TextChanged);
            // 
            // label_temperature
            // 
            this.label_temperature.AutoSize = true;
            this.label_temperature.Location = new System.Drawing.Point(289, 10);
            this.label_temperature.Name = "label_temperature";
            this.label_temperature.Size = new System.Drawing.Size(29, 12);
            this.label_temperature.TabIndex = 39;
            this.label_temperature.Text = "23 C";
            // 
            // checkBox_advanced
            // 
            this.checkBox_advanced.AutoSize = true;
            this.checkBox_advanced.Location = new System.Drawing.Point(2, 99);
            this.checkBox_advanced.Name = "checkBox_advanced";
            this.checkBox_advanced.Size = new System.Drawing.Size(72, 16);
            this.checkBox_advanced.TabIndex = 40;
            this.checkBox_advanced.Text = "Advanced";
            this.checkBox_advanced.UseVisualStyleBackColor = true;
            this.checkBox_advanced.CheckedChanged += new System.EventHandler(this.checkBox_advanced_CheckedChanged);
            // 
            // button_set_zero
            // 
            this.button_set_zero.Location = new System.Drawing.Point(324, 29);
            this.button_set_zero.Name = "button_set_zero";
            this.button_set_zero.Size = new System.Drawing.Size(62, 23);
            this.button_set_zero.TabIndex = 41;
            this.button_set_zero.Text = "Set zero";
            this.button_set_zero.UseVisualStyleBackColor = true;
            this.button_set_zero.Click += new System.EventHandler(this.button_set_zero_Click);
            // 
            // button_set_alias
            // 
            this.button_set_alias.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.button_set_alias.Location = new System.Drawing.Point(225, 5);
            this.button_set_alias.Name = "button_set_alias";
            this.button_set_alias.Size = new System.Drawing.Size(58, 23);
            this.button_set_alias.TabIndex = 42;
            this.button_set_alias.Text = "Edit";
            this.button_set_alias.UseVisualStyleBackColor = true;
            this.button_set_alias.Click += new System.EventHandler(this.button_set_alias_Click);
            // 
            // checkBox_reconncet
            // 
            this.checkBox_reconncet.AutoSize = true;
            this.checkBox_reconncet.Location = new System.Drawing.Point(343, 7);
            this.checkBox_reconncet.Name = "checkBox_reconncet";
            this.checkBox_reconncet.Size = new System.Drawing.Size(78, 16);
            this.checkBox_reconncet.TabIndex = 43;
            this.checkBox_reconncet.Text = "Reconnect";
            this.checkBox_reconncet.UseVisualStyleBackColor = true;
            this.checkBox_reconncet.CheckedChanged += new System.EventHandler(this.checkBox_reconncet_CheckedChanged);
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(418, 190);
            this.Controls.Add(this.checkBox_reconncet);
            this.Controls.Add(this.button_set_alias);
            this.Controls.Add(this.button_set_zero);
            this.Controls.Add(this.checkBox_advanced);
            this.Controls.Add(this.label_temperature);
            this.Controls.Add(this.textBox_backlash);
            this.Controls.Add(this.label_backlash);
            this.Controls.Add(this.textBox_maxstep);
            this.Controls.Add(this.label_maxstep);
            this.Controls.Add(this.checkBox_beep);
            this.Controls.Add(this.textBox_move_step);
            this.Controls.Add(this.button_move_right);
            this.Controls.Add(this.button_move_left);
            this.Controls.Add(this.label_currentStep);
            this.Controls.Add(this.label_current_pos);
            this.Controls.Add(this.comboBox_focuser);
            this.Controls.Add(this.textBox_target_step);
            this.Controls.Add(this.label_target_pos);
            this.Controls.Add(this.button_move);
            this.Controls.Add(this.checkBox_direction);
            this.Controls.Add(this.StatusLabel);
            this.Controls.Add(this.pictureGARRINIX);
            this.Controls.Add(this.cmdOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "GARRINIX EAF Setup";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.SetupDialogForm_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.pictureGARRINIX)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.PictureBox pictureGARRINIX;
        private System.Windows.Forms.Label StatusLabel;
        private System.Windows.Forms.CheckBox checkBox_direction;
        private System.Windows.Forms.Button button_move;
        private System.Windows.Forms.Label label_target_pos;
        private System.Windows.Forms.TextBox textBox_target_step;
        private System.Windows.Forms.ComboBox comboBox_focuser;
        private System.Windows.Forms.Label label_current_pos;
        private System.Windows.Forms.Label label_currentStep;
        private System.Windows.Forms.Button button_move_left;
        private System.Windows.Forms.Button button_move_right;
        private System.Windows.Forms.TextBox textBox_move_step;
        private System.Windows.Forms.CheckBox checkBox_beep;
        private System.Windows.Forms.Label label_maxstep;
        private System.Windows.Forms.TextBox textBox_maxstep;
        private System.Windows.Forms.Label label_backlash;
        private System.Windows.Forms.TextBox textBox_backlash;
        private System.Windows.Forms.Label label_temperature;
        private System.Windows.Forms.CheckBox checkBox_advanced;
        private System.Windows.Forms.Button button_set_zero;
        private System.Windows.Forms.Button button_set_alias;
        private System.Windows.Forms.CheckBox checkBox_reconncet;
    }
}
