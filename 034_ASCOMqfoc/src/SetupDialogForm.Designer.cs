namespace ASCOM.qfoc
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

        #region Windows Form Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.label_title = new System.Windows.Forms.Label();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.label_com_port = new System.Windows.Forms.Label();
            this.comboBoxComPort = new System.Windows.Forms.ComboBox();
            this.checkBox_reset_pos = new System.Windows.Forms.CheckBox();
            this.checkBox_keep_force = new System.Windows.Forms.CheckBox();
            this.radioButton_connected = new System.Windows.Forms.RadioButton();
            this.label_version = new System.Windows.Forms.Label();
            this.button_test_con = new System.Windows.Forms.Button();
            this.label_auto = new System.Windows.Forms.Label();
            this.checkBox_revret_dir = new System.Windows.Forms.CheckBox();
            this.checkBox_out_sensor_temp = new System.Windows.Forms.CheckBox();
            this.label_max_step = new System.Windows.Forms.Label();
            this.numericUpDown_max_step = new System.Windows.Forms.NumericUpDown();
            this.comboBox_language = new System.Windows.Forms.ComboBox();
            this.numericUpDown_init_position = new System.Windows.Forms.NumericUpDown();
            this.button_in = new System.Windows.Forms.Button();
            this.button_out = new System.Windows.Forms.Button();
            this.numericUpDown_move = new System.Windows.Forms.NumericUpDown();
            this.timer_check_moving = new System.Windows.Forms.Timer(this.components);
            this.label_pos = new System.Windows.Forms.Label();
            this.button_reset_to_zero = new System.Windows.Forms.Button();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.checkBox_high_speed = new System.Windows.Forms.CheckBox();
            this.label_current_pos = new System.Windows.Forms.Label();
            this.label_out_sensor_value = new System.Windows.Forms.Label();
            this.label_note_keep_force = new System.Windows.Forms.Label();
            this.label_note_set_pos = new System.Windows.Forms.Label();
            this.label_note_set_limit = new System.Windows.Forms.Label();
            this.label_note_out_sensor = new System.Windows.Forms.Label();
            this.button_close = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_max_step)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_init_position)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_move)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            this.cmdOK.BackColor = System.Drawing.Color.FromArgb(27, 65, 138);
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.FlatAppearance.BorderSize = 0;
            this.cmdOK.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(7, 45, 118);
            this.cmdOK.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(67, 105, 178);
            this.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmdOK.Font = new System.Drawing.Font("宋体", 15F, System.Drawing.FontStyle.Bold);
            this.cmdOK.ForeColor = System.Drawing.Color.White;
            this.cmdOK.Location = new System.Drawing.Point(406, 678);
            this.cmdOK.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(87, 34);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = false;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right;
            this.cmdCancel.BackColor = System.Drawing.Color.FromArgb(27, 65, 138);
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.FlatAppearance.BorderSize = 0;
            this.cmdCancel.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(7, 45, 118);
            this.cmdCancel.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(67, 105, 178);
            this.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.cmdCancel.Font = new System.Drawing.Font("宋体", 15F, System.Drawing.FontStyle.Bold);
            this.cmdCancel.ForeColor = System.Drawing.Color.White;
            this.cmdCancel.Location = new System.Drawing.Point(502, 678);
            this.cmdCancel.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(87, 35);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = false;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // label_title
            // 
            this.label_title.BackColor = System.Drawing.Color.Transparent;
            this.label_title.Font = new System.Drawing.Font("Arial", 12F);
            this.label_title.Location = new System.Drawing.Point(10, 16);
            this.label_title.Name = "label_title";
            this.label_title.Size = new System.Drawing.Size(196, 39);
            this.label_title.TabIndex = 2;
            this.label_title.Text = "QFocuser   Setup";
            // 
            // picASCOM
            // 
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = global::ASCOM.qfoc.Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(538, 76);
            this.picASCOM.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            // 
            // label_com_port
            // 
            this.label_com_port.BackColor = System.Drawing.Color.Transparent;
            this.label_com_port.Font = new System.Drawing.Font("Arial", 11F);
            this.label_com_port.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.label_com_port.Location = new System.Drawing.Point(4, 210);
            this.label_com_port.Name = "label_com_port";
            this.label_com_port.Size = new System.Drawing.Size(104, 22);
            this.label_com_port.TabIndex = 5;
            this.label_com_port.Text = "Comm Port";
            this.label_com_port.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // comboBoxComPort
            // 
            this.comboBoxComPort.BackColor = System.Drawing.Color.WhiteSmoke;
            this.comboBoxComPort.Font = new System.Drawing.Font("Arial", 11F);
            this.comboBoxComPort.ForeColor = System.Drawing.Color.Black;
            this.comboBoxComPort.FormattingEnabled = true;
            this.comboBoxComPort.Location = new System.Drawing.Point(114, 209);
            this.comboBoxComPort.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.comboBoxComPort.Name = "comboBoxComPort";
            this.comboBoxComPort.Size = new System.Drawing.Size(107, 25);
            this.comboBoxComPort.TabIndex = 7;
            this.comboBoxComPort.SelectedIndexChanged += new System.EventHandler(this.comboBoxComPort_SelectedIndexChanged);
            // 
            // checkBox_reset_pos
            // 
            this.checkBox_reset_pos.AutoSize = true;
            this.checkBox_reset_pos.BackColor = System.Drawing.Color.Transparent;
            this.checkBox_reset_pos.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.checkBox_reset_pos.Font = new System.Drawing.Font("微软雅黑", 14F);
            this.checkBox_reset_pos.ForeColor = System.Drawing.Color.White;
            this.checkBox_reset_pos.Location = new System.Drawing.Point(242, 690);
            this.checkBox_reset_pos.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.checkBox_reset_pos.Name = "checkBox_reset_pos";
            this.checkBox_reset_pos.Size = new System.Drawing.Size(153, 29);
            this.checkBox_reset_pos.TabIndex = 6;
            this.checkBox_reset_pos.Text = "Reset Positon";
            this.checkBox_reset_pos.UseVisualStyleBackColor = false;
            this.checkBox_reset_pos.Visible = false;
            this.checkBox_reset_pos.CheckedChanged += new System.EventHandler(this.checkBosx_reset_pos_CheckedChanged);
            this.checkBox_reset_pos.Paint += new System.Windows.Forms.PaintEventHandler(this.checkBox_revret_dir_Paint);
            // 
            // checkBox_keep_force
            // 
            this.checkBox_keep_force.AutoSize = true;
            this.checkBox_keep_force.BackColor = System.Drawing.Color.Transparent;
            this.checkBox_keep_force.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.checkBox_keep_force.Font = new System.Drawing.Font("Arial", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.checkBox_keep_force.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.checkBox_keep_force.Location = new System.Drawing.Point(27, 570);
            this.checkBox_keep_force.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.checkBox_keep_force.Name = "checkBox_keep_force";
            this.checkBox_keep_force.Size = new System.Drawing.Size(127, 26);
            this.checkBox_keep_force.TabIndex = 6;
            this.checkBox_keep_force.Text = "Keep Force";
            this.checkBox_keep_force.UseVisualStyleBackColor = false;
            this.checkBox_keep_force.CheckedChanged += new System.EventHandler(this.checkBox_keep_force_CheckedChanged);
            this.checkBox_keep_force.Paint += new System.Windows.Forms.PaintEventHandler(this.checkBox_revret_dir_Paint);
            // 
            // radioButton_connected
            // 
            this.radioButton_connected.Appearance = System.Windows.Forms.Appearance.Button;
            this.radioButton_connected.AutoSize = true;
            this.radioButton_connected.BackColor = System.Drawing.Color.WhiteSmoke;
            this.radioButton_connected.FlatAppearance.BorderSize = 0;
            this.radioButton_connected.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.radioButton_connected.Font = new System.Drawing.Font("Arial", 10F);
            this.radioButton_connected.ForeColor = System.Drawing.Color.Black;
            this.radioButton_connected.Location = new System.Drawing.Point(226, 209);
            this.radioButton_connected.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.radioButton_connected.Name = "radioButton_connected";
            this.radioButton_connected.Size = new System.Drawing.Size(26, 26);
            this.radioButton_connected.TabIndex = 8;
            this.radioButton_connected.TabStop = true;
            this.radioButton_connected.Text = "  ";
            this.radioButton_connected.UseVisualStyleBackColor = false;
            this.radioButton_connected.CheckedChanged += new System.EventHandler(this.radioButton_connected_CheckedChanged);
            // 
            // label_version
            // 
            this.label_version.BackColor = System.Drawing.Color.Transparent;
            this.label_version.Font = new System.Drawing.Font("微软雅黑", 8F);
            this.label_version.ForeColor = System.Drawing.Color.White;
            this.label_version.Location = new System.Drawing.Point(4, 696);
            this.label_version.Name = "label_version";
            this.label_version.Size = new System.Drawing.Size(232, 23);
            this.label_version.TabIndex = 2;
            this.label_version.Text = "Version: ";
            // 
            // button_test_con
            // 
            this.button_test_con.BackColor = System.Drawing.Color.WhiteSmoke;
            this.button_test_con.FlatAppearance.BorderSize = 0;
            this.button_test_con.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_test_con.Font = new System.Drawing.Font("Arial", 11F);
            this.button_test_con.ForeColor = System.Drawing.Color.Black;
            this.button_test_con.Location = new System.Drawing.Point(257, 209);
            this.button_test_con.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.button_test_con.Name = "button_test_con";
            this.button_test_con.Size = new System.Drawing.Size(77, 25);
            this.button_test_con.TabIndex = 9;
            this.button_test_con.Text = "Auto";
            this.button_test_con.UseVisualStyleBackColor = false;
            this.button_test_con.Click += new System.EventHandler(this.button_test_con_Click);
            // 
            // label_auto
            // 
            this.label_auto.BackColor = System.Drawing.Color.Transparent;
            this.label_auto.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.label_auto.Font = new System.Drawing.Font("微软雅黑", 10F);
            this.label_auto.ForeColor = System.Drawing.Color.White;
            this.label_auto.Location = new System.Drawing.Point(12, 76);
            this.label_auto.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_auto.Name = "label_auto";
            this.label_auto.Size = new System.Drawing.Size(357, 101);
            this.label_auto.TabIndex = 10;
            this.label_auto.Text = "...";
            this.label_auto.Click += new System.EventHandler(this.label_auto_Click);
            // 
            // checkBox_revret_dir
            // 
            this.checkBox_revret_dir.AutoSize = true;
            this.checkBox_revret_dir.BackColor = System.Drawing.Color.Transparent;
            this.checkBox_revret_dir.FlatAppearance.BorderSize = 0;
            this.checkBox_revret_dir.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.checkBox_revret_dir.Font = new System.Drawing.Font("微软雅黑", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.checkBox_revret_dir.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.checkBox_revret_dir.Location = new System.Drawing.Point(202, 352);
            this.checkBox_revret_dir.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.checkBox_revret_dir.Name = "checkBox_revret_dir";
            this.checkBox_revret_dir.Size = new System.Drawing.Size(74, 25);
            this.checkBox_revret_dir.TabIndex = 6;
            this.checkBox_revret_dir.Text = "Revert";
            this.checkBox_revret_dir.UseVisualStyleBackColor = false;
            this.checkBox_revret_dir.CheckedChanged += new System.EventHandler(this.checkBox_revret_dir_CheckedChanged);
            this.checkBox_revret_dir.Paint += new System.Windows.Forms.PaintEventHandler(this.checkBox_revret_dir_Paint);
            // 
            // checkBox_out_sensor_temp
            // 
            this.checkBox_out_sensor_temp.AutoSize = true;
            this.checkBox_out_sensor_temp.BackColor = System.Drawing.Color.Transparent;
            this.checkBox_out_sensor_temp.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.checkBox_out_sensor_temp.Font = new System.Drawing.Font("Arial", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.checkBox_out_sensor_temp.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.checkBox_out_sensor_temp.Location = new System.Drawing.Point(26, 629);
            this.checkBox_out_sensor_temp.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.checkBox_out_sensor_temp.Name = "checkBox_out_sensor_temp";
            this.checkBox_out_sensor_temp.Size = new System.Drawing.Size(121, 26);
            this.checkBox_out_sensor_temp.TabIndex = 6;
            this.checkBox_out_sensor_temp.Text = "out_sensor";
            this.checkBox_out_sensor_temp.UseVisualStyleBackColor = false;
            this.checkBox_out_sensor_temp.CheckedChanged += new System.EventHandler(this.checkBox_out_sensor_temp_CheckedChanged);
            this.checkBox_out_sensor_temp.Paint += new System.Windows.Forms.PaintEventHandler(this.checkBox_revret_dir_Paint);
            // 
            // label_max_step
            // 
            this.label_max_step.BackColor = System.Drawing.Color.Transparent;
            this.label_max_step.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.label_max_step.Font = new System.Drawing.Font("Arial", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_max_step.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.label_max_step.Location = new System.Drawing.Point(312, 417);
            this.label_max_step.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_max_step.Name = "label_max_step";
            this.label_max_step.Size = new System.Drawing.Size(74, 28);
            this.label_max_step.TabIndex = 12;
            this.label_max_step.Text = "max";
            this.label_max_step.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // numericUpDown_max_step
            // 
            this.numericUpDown_max_step.BackColor = System.Drawing.Color.WhiteSmoke;
            this.numericUpDown_max_step.Font = new System.Drawing.Font("微软雅黑", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.numericUpDown_max_step.ForeColor = System.Drawing.Color.Black;
            this.numericUpDown_max_step.Location = new System.Drawing.Point(403, 417);
            this.numericUpDown_max_step.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.numericUpDown_max_step.Maximum = new decimal(new int[] { 100000, 0, 0, 0 });
            this.numericUpDown_max_step.Name = "numericUpDown_max_step";
            this.numericUpDown_max_step.Size = new System.Drawing.Size(90, 29);
            this.numericUpDown_max_step.TabIndex = 13;
            this.numericUpDown_max_step.Value = new decimal(new int[] { 30000, 0, 0, 0 });
            this.numericUpDown_max_step.ValueChanged += new System.EventHandler(this.numericUpDown_max_step_ValueChanged);
            // 
            // comboBox_language
            // 
            this.comboBox_language.BackColor = System.Drawing.Color.WhiteSmoke;
            this.comboBox_language.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.comboBox_language.Font = new System.Drawing.Font("Arial", 11F);
            this.comboBox_language.FormattingEnabled = true;
            this.comboBox_language.Location = new System.Drawing.Point(454, 76);
            this.comboBox_language.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.comboBox_language.Name = "comboBox_language";
            this.comboBox_language.Size = new System.Drawing.Size(79, 25);
            this.comboBox_language.TabIndex = 14;
            this.comboBox_language.SelectedIndexChanged += new System.EventHandler(this.comboBox1_SelectedIndexChanged);
            // 
            // numericUpDown_init_position
            // 
            this.numericUpDown_init_position.BackColor = System.Drawing.Color.WhiteSmoke;
            this.numericUpDown_init_position.Font = new System.Drawing.Font("微软雅黑", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.numericUpDown_init_position.ForeColor = System.Drawing.Color.Black;
            this.numericUpDown_init_position.Location = new System.Drawing.Point(146, 417);
            this.numericUpDown_init_position.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.numericUpDown_init_position.Maximum = new decimal(new int[] { 10000, 0, 0, 0 });
            this.numericUpDown_init_position.Minimum = new decimal(new int[] { 10000, 0, 0, -2147483648 });
            this.numericUpDown_init_position.Name = "numericUpDown_init_position";
            this.numericUpDown_init_position.Size = new System.Drawing.Size(90, 29);
            this.numericUpDown_init_position.TabIndex = 15;
            this.numericUpDown_init_position.Value = new decimal(new int[] { 2000, 0, 0, 0 });
            this.numericUpDown_init_position.ValueChanged += new System.EventHandler(this.numericUpDown_init_position_ValueChanged);
            // 
            // button_in
            // 
            this.button_in.BackColor = System.Drawing.Color.Transparent;
            this.button_in.BackgroundImage = global::ASCOM.qfoc.Properties.Resources.bg_l;
            this.button_in.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.button_in.FlatAppearance.BorderSize = 0;
            this.button_in.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.button_in.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.button_in.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_in.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.button_in.ForeColor = System.Drawing.Color.Black;
            this.button_in.Location = new System.Drawing.Point(187, 286);
            this.button_in.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.button_in.Name = "button_in";
            this.button_in.Size = new System.Drawing.Size(38, 45);
            this.button_in.TabIndex = 16;
            this.button_in.UseVisualStyleBackColor = false;
            this.button_in.EnabledChanged += new System.EventHandler(this.button_in_EnabledChanged);
            this.button_in.Click += new System.EventHandler(this.button_in_Click);
            this.button_in.MouseDown += new System.Windows.Forms.MouseEventHandler(this.button_in_MouseDown);
            this.button_in.MouseEnter += new System.EventHandler(this.button_in_MouseHover);
            this.button_in.MouseLeave += new System.EventHandler(this.button_out_MouseLeave);
            this.button_in.MouseHover += new System.EventHandler(this.button_in_MouseHover);
            // 
            // button_out
            // 
            this.button_out.BackColor = System.Drawing.Color.Transparent;
            this.button_out.BackgroundImage = global::ASCOM.qfoc.Properties.Resources.bg_r;
            this.button_out.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.button_out.FlatAppearance.BorderSize = 0;
            this.button_out.FlatAppearance.MouseDownBackColor = System.Drawing.Color.Transparent;
            this.button_out.FlatAppearance.MouseOverBackColor = System.Drawing.Color.Transparent;
            this.button_out.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_out.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.button_out.ForeColor = System.Drawing.Color.Black;
            this.button_out.Location = new System.Drawing.Point(373, 286);
            this.button_out.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.button_out.Name = "button_out";
            this.button_out.Size = new System.Drawing.Size(39, 45);
            this.button_out.TabIndex = 17;
            this.button_out.UseVisualStyleBackColor = false;
            this.button_out.EnabledChanged += new System.EventHandler(this.button_out_EnabledChanged);
            this.button_out.Click += new System.EventHandler(this.button_out_Click);
            this.button_out.MouseEnter += new System.EventHandler(this.button_out_MouseHover);
            this.button_out.MouseLeave += new System.EventHandler(this.button_out_MouseLeave);
            this.button_out.MouseHover += new System.EventHandler(this.button_out_MouseHover);
            // 
            // numericUpDown_move
            // 
            this.numericUpDown_move.BackColor = System.Drawing.Color.WhiteSmoke;
            this.numericUpDown_move.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.numericUpDown_move.Font = new System.Drawing.Font("微软雅黑", 24F);
            this.numericUpDown_move.ForeColor = System.Drawing.Color.Black;
            this.numericUpDown_move.Increment = new decimal(new int[] { 100, 0, 0, 0 });
            this.numericUpDown_move.Location = new System.Drawing.Point(242, 286);
            this.numericUpDown_move.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.numericUpDown_move.Maximum = new decimal(new int[] { 10000, 0, 0, 0 });
            this.numericUpDown_move.Minimum = new decimal(new int[] { 100, 0, 0, 0 });
            this.numericUpDown_move.Name = "numericUpDown_move";
            this.numericUpDown_move.Size = new System.Drawing.Size(114, 46);
            this.numericUpDown_move.TabIndex = 18;
            this.numericUpDown_move.Value = new decimal(new int[] { 100, 0, 0, 0 });
            // 
            // timer_check_moving
            // 
            this.timer_check_moving.Interval = 1000;
            this.timer_check_moving.Tick += new System.EventHandler(this.timer_check_moving_Tick);
            // 
            // label_pos
            // 
            this.label_pos.AutoSize = true;
            this.label_pos.BackColor = System.Drawing.Color.Transparent;
            this.label_pos.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label_pos.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.label_pos.Location = new System.Drawing.Point(491, 205);
            this.label_pos.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_pos.Name = "label_pos";
            this.label_pos.Size = new System.Drawing.Size(54, 30);
            this.label_pos.TabIndex = 19;
            this.label_pos.Text = "  -- ";
            // 
            // button_reset_to_zero
            // 
            this.button_reset_to_zero.BackColor = System.Drawing.Color.FromArgb(27, 65, 138);
            this.button_reset_to_zero.FlatAppearance.BorderSize = 0;
            this.button_reset_to_zero.FlatAppearance.MouseDownBackColor = System.Drawing.SystemColors.ActiveBorder;
            this.button_reset_to_zero.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_reset_to_zero.Font = new System.Drawing.Font("Arial", 9.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.button_reset_to_zero.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.button_reset_to_zero.Location = new System.Drawing.Point(27, 417);
            this.button_reset_to_zero.Margin = new System.Windows.Forms.Padding(2, 2, 2, 2);
            this.button_reset_to_zero.Name = "button_reset_to_zero";
            this.button_reset_to_zero.Size = new System.Drawing.Size(108, 28);
            this.button_reset_to_zero.TabIndex = 20;
            this.button_reset_to_zero.Text = "Set Pos. as";
            this.button_reset_to_zero.UseVisualStyleBackColor = false;
            this.button_reset_to_zero.Click += new System.EventHandler(this.button_reset_to_zero_Click);
            // 
            // chkTrace
            // 
            this.chkTrace.AutoSize = true;
            this.chkTrace.BackColor = System.Drawing.Color.Transparent;
            this.chkTrace.FlatAppearance.BorderSize = 0;
            this.chkTrace.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.chkTrace.Font = new System.Drawing.Font("微软雅黑", 14F);
            this.chkTrace.ForeColor = System.Drawing.Color.White;
            this.chkTrace.Location = new System.Drawing.Point(143, 690);
            this.chkTrace.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.Size = new System.Drawing.Size(108, 29);
            this.chkTrace.TabIndex = 6;
            this.chkTrace.Text = "Trace on";
            this.chkTrace.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.chkTrace.UseVisualStyleBackColor = false;
            this.chkTrace.Visible = false;
            this.chkTrace.CheckedChanged += new System.EventHandler(this.chkTrace_CheckedChanged);
            this.chkTrace.Paint += new System.Windows.Forms.PaintEventHandler(this.checkBox_revret_dir_Paint);
            // 
            // checkBox_high_speed
            // 
            this.checkBox_high_speed.AutoSize = true;
            this.checkBox_high_speed.BackColor = System.Drawing.Color.Transparent;
            this.checkBox_high_speed.FlatAppearance.BorderSize = 0;
            this.checkBox_high_speed.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.checkBox_high_speed.Font = new System.Drawing.Font("微软雅黑", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.checkBox_high_speed.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.checkBox_high_speed.Location = new System.Drawing.Point(328, 352);
            this.checkBox_high_speed.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.checkBox_high_speed.Name = "checkBox_high_speed";
            this.checkBox_high_speed.Size = new System.Drawing.Size(114, 25);
            this.checkBox_high_speed.TabIndex = 6;
            this.checkBox_high_speed.Text = "High Speed";
            this.checkBox_high_speed.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            this.checkBox_high_speed.UseVisualStyleBackColor = false;
            this.checkBox_high_speed.CheckedChanged += new System.EventHandler(this.checkBox_high_speed_CheckedChanged);
            this.checkBox_high_speed.Paint += new System.Windows.Forms.PaintEventHandler(this.checkBox_revret_dir_Paint);
            // 
            // label_current_pos
            // 
            this.label_current_pos.BackColor = System.Drawing.Color.Transparent;
            this.label_current_pos.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.label_current_pos.Font = new System.Drawing.Font("微软雅黑", 12F);
            this.label_current_pos.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.label_current_pos.Location = new System.Drawing.Point(380, 207);
            this.label_current_pos.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_current_pos.Name = "label_current_pos";
            this.label_current_pos.Size = new System.Drawing.Size(115, 25);
            this.label_current_pos.TabIndex = 12;
            this.label_current_pos.Text = "Position";
            this.label_current_pos.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // label_out_sensor_value
            // 
            this.label_out_sensor_value.AutoSize = true;
            this.label_out_sensor_value.BackColor = System.Drawing.Color.Transparent;
            this.label_out_sensor_value.Font = new System.Drawing.Font("微软雅黑", 16F, System.Drawing.FontStyle.Bold);
            this.label_out_sensor_value.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.label_out_sensor_value.Location = new System.Drawing.Point(159, 629);
            this.label_out_sensor_value.Margin = new System.Windows.Forms.Padding(2, 0, 2, 0);
            this.label_out_sensor_value.Name = "label_out_sensor_value";
            this.label_out_sensor_value.Size = new System.Drawing.Size(54, 30);
            this.label_out_sensor_value.TabIndex = 19;
            this.label_out_sensor_value.Text = "  -- ";
            // 
            // label_note_keep_force
            // 
            this.label_note_keep_force.BackColor = System.Drawing.Color.Transparent;
            this.label_note_keep_force.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_note_keep_force.ForeColor = System.Drawing.Color.White;
            this.label_note_keep_force.Location = new System.Drawing.Point(163, 574);
            this.label_note_keep_force.Name = "label_note_keep_force";
            this.label_note_keep_force.Size = new System.Drawing.Size(332, 55);
            this.label_note_keep_force.TabIndex = 2;
            this.label_note_keep_force.Text = "勾选此选项，可以使电机发热并维持当前位置。 用于设备负载较大或者天气寒冷的情况";
            // 
            // label_note_set_pos
            // 
            this.label_note_set_pos.BackColor = System.Drawing.Color.Transparent;
            this.label_note_set_pos.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_note_set_pos.ForeColor = System.Drawing.Color.White;
            this.label_note_set_pos.Location = new System.Drawing.Point(43, 467);
            this.label_note_set_pos.Name = "label_note_set_pos";
            this.label_note_set_pos.Size = new System.Drawing.Size(214, 80);
            this.label_note_set_pos.TabIndex = 2;
            this.label_note_set_pos.Text = "重置合焦点位置数值";
            // 
            // label_note_set_limit
            // 
            this.label_note_set_limit.BackColor = System.Drawing.Color.Transparent;
            this.label_note_set_limit.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_note_set_limit.ForeColor = System.Drawing.Color.White;
            this.label_note_set_limit.Location = new System.Drawing.Point(338, 467);
            this.label_note_set_limit.Name = "label_note_set_limit";
            this.label_note_set_limit.Size = new System.Drawing.Size(202, 80);
            this.label_note_set_limit.TabIndex = 2;
            this.label_note_set_limit.Text = "以零位为中心的前后边界         用于限制电调移动防止过转";
            // 
            // label_note_out_sensor
            // 
            this.label_note_out_sensor.BackColor = System.Drawing.Color.Transparent;
            this.label_note_out_sensor.Font = new System.Drawing.Font("Arial", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.label_note_out_sensor.ForeColor = System.Drawing.Color.White;
            this.label_note_out_sensor.Location = new System.Drawing.Point(221, 638);
            this.label_note_out_sensor.Name = "label_note_out_sensor";
            this.label_note_out_sensor.Size = new System.Drawing.Size(305, 30);
            this.label_note_out_sensor.TabIndex = 2;
            this.label_note_out_sensor.Text = "* 需要链接外部温度传感器";
            // 
            // button_close
            // 
            this.button_close.AutoSize = true;
            this.button_close.BackColor = System.Drawing.Color.Transparent;
            this.button_close.FlatAppearance.BorderColor = System.Drawing.Color.Silver;
            this.button_close.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.button_close.Font = new System.Drawing.Font("微软雅黑", 18F, System.Drawing.FontStyle.Bold);
            this.button_close.ForeColor = System.Drawing.Color.Red;
            this.button_close.Location = new System.Drawing.Point(562, 4);
            this.button_close.Margin = new System.Windows.Forms.Padding(0);
            this.button_close.Name = "button_close";
            this.button_close.Size = new System.Drawing.Size(43, 43);
            this.button_close.TabIndex = 9;
            this.button_close.Text = "X";
            this.button_close.UseVisualStyleBackColor = false;
            this.button_close.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackgroundImage = global::ASCOM.qfoc.Properties.Resources.bg_header;
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.ClientSize = new System.Drawing.Size(614, 723);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.button_reset_to_zero);
            this.Controls.Add(this.label_out_sensor_value);
            this.Controls.Add(this.label_pos);
            this.Controls.Add(this.numericUpDown_move);
            this.Controls.Add(this.button_out);
            this.Controls.Add(this.button_in);
            this.Controls.Add(this.numericUpDown_init_position);
            this.Controls.Add(this.comboBox_language);
            this.Controls.Add(this.numericUpDown_max_step);
            this.Controls.Add(this.label_current_pos);
            this.Controls.Add(this.label_max_step);
            this.Controls.Add(this.label_auto);
            this.Controls.Add(this.button_close);
            this.Controls.Add(this.button_test_con);
            this.Controls.Add(this.radioButton_connected);
            this.Controls.Add(this.comboBoxComPort);
            this.Controls.Add(this.checkBox_out_sensor_temp);
            this.Controls.Add(this.checkBox_high_speed);
            this.Controls.Add(this.checkBox_revret_dir);
            this.Controls.Add(this.checkBox_keep_force);
            this.Controls.Add(this.checkBox_reset_pos);
            this.Controls.Add(this.chkTrace);
            this.Controls.Add(this.label_com_port);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.label_note_set_limit);
            this.Controls.Add(this.label_note_out_sensor);
            this.Controls.Add(this.label_note_set_pos);
            this.Controls.Add(this.label_note_keep_force);
            this.Controls.Add(this.label_version);
            this.Controls.Add(this.label_title);
            this.DoubleBuffered = true;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "qfoc Setup";
            this.Load += new System.EventHandler(this.SetupDialogForm_Load);
            this.MouseDown += new System.Windows.Forms.MouseEventHandler(this.SetupDialogForm_MouseDown);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_max_step)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_init_position)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_move)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.Label label_title;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.Label label_com_port;
        private System.Windows.Forms.ComboBox comboBoxComPort;
        private System.Windows.Forms.CheckBox checkBox_reset_pos;
        private System.Windows.Forms.CheckBox checkBox_keep_force;
        private System.Windows.Forms.RadioButton radioButton_connected;
        private System.Windows.Forms.Label label_version;
        private System.Windows.Forms.Button button_test_con;
        private System.Windows.Forms.Label label_auto;
        private System.Windows.Forms.CheckBox checkBox_revret_dir;
        private System.Windows.Forms.CheckBox checkBox_out_sensor_temp;
        private System.Windows.Forms.Label label_max_step;
        private System.Windows.Forms.NumericUpDown numericUpDown_max_step;
        private System.Windows.Forms.ComboBox comboBox_language;
        private System.Windows.Forms.NumericUpDown numericUpDown_init_position;
        private System.Windows.Forms.Button button_in;
        private System.Windows.Forms.Button button_out;
        private System.Windows.Forms.NumericUpDown numericUpDown_move;
        private System.Windows.Forms.Timer timer_check_moving;
        private System.Windows.Forms.Label label_pos;
        private System.Windows.Forms.Button button_reset_to_zero;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.CheckBox checkBox_high_speed;
        private System.Windows.Forms.Label label_current_pos;
        private System.Windows.Forms.Label label_out_sensor_value;
        private System.Windows.Forms.Label label_note_keep_force;
        private System.Windows.Forms.Label label_note_set_pos;
        private System.Windows.Forms.Label label_note_set_limit;
        private System.Windows.Forms.Label label_note_out_sensor;
        private System.Windows.Forms.Button button_close;
    }
}
