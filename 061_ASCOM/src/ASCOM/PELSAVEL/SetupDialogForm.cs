/*
 * Runs the camera driver's setup dialog. It shows camera capabilities and saved settings, and
 * writes the user's choices back into the shared static `Common` fields. Choosing a camera while
 * not connected first sets `Common.camid`. `QueryCamProperties` then opens the camera and records
 * what it supports, `readProfileValues` overlays the saved ASCOM profile values, and
 * `setValue4UIControls` copies the result into the controls. On OK, `SaveProperties` copies the
 * controls back into `Common`. The handle the dialog opens is held in both `Common.camhandle` and
 * `queryHandle`, so OK, Cancel or a plain close can release it unless a connection already owns
 * the camera.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.Windows.Forms;
using ASCOM;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System.Runtime.InteropServices;
using System.Reflection;
using System.Text;
using static ASCOM.PELSAVEL.StructModel;

namespace ASCOM.PELSAVEL
{
    /// <summary>
    /// 用于提供 <see cref="SetupDialogForm"/>类。 使用该选项更改相机的行为。
    /// </summary>
    [ComVisibleAttribute(false)]
    public class SetupDialogForm : Form
    {
        /// <summary>
        /// 返回SetupForm
        /// </summary>
        public SetupDialogForm()
        {
            // Must run first: `get_SDKVersion` writes to the `SDKVersion` label, which only exists
            // once the designer code has created it.
            InitializeComponent();
            // Sets the same Dpi scaling mode that `InitializeComponent` already assigns.
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            get_SDKVersion();
        }

        #region 
        /// <summary>Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            // The designer pattern: `components` is only disposed when non-null, and nothing in
            // this class assigns it, so the child controls are released by `base.Dispose`.
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }
        #region Windows Form Designer generated code

        /// <summary>
        /// Container for designer-created non-control components; it stays null here.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupDialogForm));
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.picNORRETIA = new System.Windows.Forms.PictureBox();
            this.labelVer = new System.Windows.Forms.Label();
            this.btnCalibrateFrame = new System.Windows.Forms.Button();
            this.groupBox_advanced = new System.Windows.Forms.GroupBox();
            this.labelReadMode = new System.Windows.Forms.Label();
            this.comboBoxReadMode = new System.Windows.Forms.ComboBox();
            this.checkBox_debugLog = new System.Windows.Forms.CheckBox();
            this.checkBox_renlatorGuideMode = new System.Windows.Forms.CheckBox();
            this.checkBox_delRowNoise = new System.Windows.Forms.CheckBox();
            this.chkBox_removeOverscan = new System.Windows.Forms.CheckBox();
            this.groupBox_gainOffset = new System.Windows.Forms.GroupBox();
            this.numUpDwOffset = new System.Windows.Forms.NumericUpDown();
            this.numUpDwGain = new System.Windows.Forms.NumericUpDown();
            this.label_presets = new System.Windows.Forms.Label();
            this.comboBox_presets = new System.Windows.Forms.ComboBox();
            this.btnEditPresets = new System.Windows.Forms.Button();
            this.offsetValue = new System.Windows.Forms.Label();
            this.trackBar_offset = new System.Windows.Forms.TrackBar();
            this.label_offset = new System.Windows.Forms.Label();
            this.trkBarGain = new System.Windows.Forms.TrackBar();
            this.gainValue = new System.Windows.Forms.Label();
            this.labelGain = new System.Windows.Forms.Label();
            this.groupBox_bin = new System.Windows.Forms.GroupBox();
            this.label_binMode = new System.Windows.Forms.Label();
            this.raBtn_1x1 = new System.Windows.Forms.RadioButton();
            this.raBtn_3x3 = new System.Windows.Forms.RadioButton();
            this.raBtn_2x2 = new System.Windows.Forms.RadioButton();
            this.raBtn_4x4 = new System.Windows.Forms.RadioButton();
            this.groupBox_speed = new System.Windows.Forms.GroupBox();
            this.label_usbtraffic = new System.Windows.Forms.Label();
            this.numericUpDown_usbtraffic = new System.Windows.Forms.NumericUpDown();
            this.panel_speed = new System.Windows.Forms.Panel();
            this.label_speed = new System.Windows.Forms.Label();
            this.raBtn_HighSpeed = new System.Windows.Forms.RadioButton();
            this.raBtn_lowSpeed = new System.Windows.Forms.RadioButton();
            this.groupBox_camchooser = new System.Windows.Forms.GroupBox();
            this.label1 = new System.Windows.Forms.Label();
            this.label3 = new System.Windows.Forms.Label();
            this.coboCamereName = new System.Windows.Forms.ComboBox();
            this.SDKVersion = new System.Windows.Forms.Label();
            this.labelAscomDriverVersion = new System.Windows.Forms.Label();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.picNORRETIA)).BeginInit();
            this.groupBox_advanced.SuspendLayout();
            this.groupBox_gainOffset.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numUpDwOffset)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numUpDwGain)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_offset)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.trkBarGain)).BeginInit();
            this.groupBox_bin.SuspendLayout();
            this.groupBox_speed.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_usbtraffic)).BeginInit();
            this.panel_speed.SuspendLayout();
            this.groupBox_camchooser.SuspendLayout();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.AutoSize = true;
            this.cmdOK.Cursor = System.Windows.Forms.Cursors.Hand;
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cmdOK.Location = new System.Drawing.Point(528, 326);
            this.cmdOK.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(69, 28);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.TabStop = false;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdCancel.AutoSize = true;
            this.cmdCancel.Cursor = System.Windows.Forms.Cursors.Hand;
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.cmdCancel.Location = new System.Drawing.Point(528, 368);
            this.cmdCancel.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(69, 28);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.TabStop = false;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // picASCOM
            // 
            this.picASCOM.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = global::ASCOM.PELSAVEL.Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(336, 14);
            this.picASCOM.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 56);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            // 
            // picNORRETIA
            // 
            this.picNORRETIA.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.picNORRETIA.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picNORRETIA.Image = global::ASCOM.PELSAVEL.Properties.Resources.norretia;
            this.picNORRETIA.Location = new System.Drawing.Point(390, 14);
            this.picNORRETIA.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.picNORRETIA.Name = "picNORRETIA";
            this.picNORRETIA.Size = new System.Drawing.Size(131, 40);
            this.picNORRETIA.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
            this.picNORRETIA.TabIndex = 9;
            this.picNORRETIA.TabStop = false;
            this.picNORRETIA.Click += new System.EventHandler(this.picNORRETIA_Click);
            // 
            // labelVer
            // 
            this.labelVer.AutoSize = true;
            this.labelVer.BackColor = System.Drawing.Color.Transparent;
            this.labelVer.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.labelVer.Location = new System.Drawing.Point(323, 326);
            this.labelVer.Name = "labelVer";
            this.labelVer.Size = new System.Drawing.Size(103, 15);
            this.labelVer.TabIndex = 15;
            this.labelVer.Text = "Firmware Version";
            // 
            // btnCalibrateFrame
            // 
            this.btnCalibrateFrame.AutoSize = true;
            this.btnCalibrateFrame.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.btnCalibrateFrame.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnCalibrateFrame.Location = new System.Drawing.Point(5, 49);
            this.btnCalibrateFrame.Name = "btnCalibrateFrame";
            this.btnCalibrateFrame.Size = new System.Drawing.Size(155, 25);
            this.btnCalibrateFrame.TabIndex = 57;
            this.btnCalibrateFrame.Text = "Calibrate Frame";
            this.btnCalibrateFrame.UseVisualStyleBackColor = false;
            this.btnCalibrateFrame.MouseClick += new System.Windows.Forms.MouseEventHandler(this.btnCalibrateFrame_MouseClick);
            // 
            // groupBox_advanced
            // 
            this.groupBox_advanced.AutoSize = true;
            this.groupBox_advanced.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_advanced.Controls.Add(this.labelReadMode);
            this.groupBox_advanced.Controls.Add(this.comboBoxReadMode);
            this.groupBox_advanced.Controls.Add(this.checkBox_debugLog);
            this.groupBox_advanced.Controls.Add(this.checkBox_renlatorGuideMode);
            this.groupBox_advanced.Controls.Add(this.checkBox_delRowNoise);
            this.groupBox_advanced.Controls.Add(this.chkBox_removeOverscan);
            this.groupBox_advanced.Controls.Add(this.btnCalibrateFrame);
            this.groupBox_advanced.ForeColor = System.Drawing.SystemColors.Info;
            this.groupBox_advanced.Location = new System.Drawing.Point(319, 77);
            this.groupBox_advanced.Name = "groupBox_advanced";
            this.groupBox_advanced.Size = new System.Drawing.Size(278, 233);
            this.groupBox_advanced.TabIndex = 61;
            this.groupBox_advanced.TabStop = false;
            this.groupBox_advanced.Text = "Advanced";
            this.groupBox_advanced.Enter += new System.EventHandler(this.groupBox_advanced_Enter);
            // 
            // labelReadMode
            // 
            this.labelReadMode.AutoSize = true;
            this.labelReadMode.Location = new System.Drawing.Point(4, 193);
            this.labelReadMode.Name = "labelReadMode";
            this.labelReadMode.Size = new System.Drawing.Size(70, 15);
            this.labelReadMode.TabIndex = 83;
            this.labelReadMode.Text = "ReadMode:";
            // 
            // comboBoxReadMode
            // 
            this.comboBoxReadMode.BackColor = System.Drawing.SystemColors.Window;
            this.comboBoxReadMode.Cursor = System.Windows.Forms.Cursors.Hand;
            this.comboBoxReadMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBoxReadMode.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.comboBoxReadMode.FormattingEnabled = true;
            this.comboBoxReadMode.Location = new System.Drawing.Point(80, 190);
            this.comboBoxReadMode.Name = "comboBoxReadMode";
            this.comboBoxReadMode.Size = new System.Drawing.Size(155, 23);
            this.comboBoxReadMode.TabIndex = 82;
            this.comboBoxReadMode.SelectedIndexChanged += new System.EventHandler(this.comboBoxReadMode_SelectedIndexChanged);
            // 
            // checkBox_debugLog
            // 
            this.checkBox_debugLog.AutoSize = true;
            this.checkBox_debugLog.BackColor = System.Drawing.Color.Transparent;
            this.checkBox_debugLog.ForeColor = System.Drawing.SystemColors.Info;
            this.checkBox_debugLog.Location = new System.Drawing.Point(7, 153);
            this.checkBox_debugLog.Name = "checkBox_debugLog";
            this.checkBox_debugLog.Size = new System.Drawing.Size(133, 19);
            this.checkBox_debugLog.TabIndex = 81;
            this.checkBox_debugLog.Text = "DDR Status Logger";
            this.checkBox_debugLog.UseVisualStyleBackColor = false;
            this.checkBox_debugLog.CheckedChanged += new System.EventHandler(this.checkBox_debugLog_CheckedChanged);
            // 
            // checkBox_renlatorGuideMode
            // 
            this.checkBox_renlatorGuideMode.AutoSize = true;
            this.checkBox_renlatorGuideMode.Location = new System.Drawing.Point(7, 82);
            this.checkBox_renlatorGuideMode.Name = "checkBox_renlatorGuideMode";
            this.checkBox_renlatorGuideMode.Size = new System.Drawing.Size(248, 19);
            this.checkBox_renlatorGuideMode.TabIndex = 80;
            this.checkBox_renlatorGuideMode.Text = "Disable 12bit ADC to enable guiding port";
            this.checkBox_renlatorGuideMode.UseVisualStyleBackColor = true;
            // 
            // checkBox_delRowNoise
            // 
            this.checkBox_delRowNoise.AutoSize = true;
            this.checkBox_delRowNoise.Location = new System.Drawing.Point(7, 128);
            this.checkBox_delRowNoise.Name = "checkBox_delRowNoise";
            this.checkBox_delRowNoise.Size = new System.Drawing.Size(146, 19);
            this.checkBox_delRowNoise.TabIndex = 79;
            this.checkBox_delRowNoise.Text = "Row Noise Reduction";
            this.checkBox_delRowNoise.UseVisualStyleBackColor = true;
            // 
            // chkBox_removeOverscan
            // 
            this.chkBox_removeOverscan.AutoSize = true;
            this.chkBox_removeOverscan.Location = new System.Drawing.Point(7, 24);
            this.chkBox_removeOverscan.Name = "chkBox_removeOverscan";
            this.chkBox_removeOverscan.Size = new System.Drawing.Size(155, 19);
            this.chkBox_removeOverscan.TabIndex = 8;
            this.chkBox_removeOverscan.Text = "Remove OverScan Area";
            this.chkBox_removeOverscan.UseVisualStyleBackColor = true;
            // 
            // groupBox_gainOffset
            // 
            this.groupBox_gainOffset.AutoSize = true;
            this.groupBox_gainOffset.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_gainOffset.Controls.Add(this.numUpDwOffset);
            this.groupBox_gainOffset.Controls.Add(this.numUpDwGain);
            this.groupBox_gainOffset.Controls.Add(this.label_presets);
            this.groupBox_gainOffset.Controls.Add(this.comboBox_presets);
            this.groupBox_gainOffset.Controls.Add(this.btnEditPresets);
            this.groupBox_gainOffset.Controls.Add(this.offsetValue);
            this.groupBox_gainOffset.Controls.Add(this.trackBar_offset);
            this.groupBox_gainOffset.Controls.Add(this.label_offset);
            this.groupBox_gainOffset.Controls.Add(this.trkBarGain);
            this.groupBox_gainOffset.Controls.Add(this.gainValue);
            this.groupBox_gainOffset.Controls.Add(this.labelGain);
            this.groupBox_gainOffset.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.groupBox_gainOffset.Location = new System.Drawing.Point(8, 99);
            this.groupBox_gainOffset.Name = "groupBox_gainOffset";
            this.groupBox_gainOffset.Size = new System.Drawing.Size(304, 121);
            this.groupBox_gainOffset.TabIndex = 63;
            this.groupBox_gainOffset.TabStop = false;
            this.groupBox_gainOffset.Text = "Gain/Offset Setting";
            // 
            // numUpDwOffset
            // 
            this.numUpDwOffset.Location = new System.Drawing.Point(205, 78);
            this.numUpDwOffset.Maximum = new decimal(new int[] {
            10000,
            0,
            0,
            0});
            this.numUpDwOffset.Name = "numUpDwOffset";
            this.numUpDwOffset.Size = new System.Drawing.Size(53, 21);
            this.numUpDwOffset.TabIndex = 84;
            this.numUpDwOffset.ValueChanged += new System.EventHandler(this.numUpDwOffset_ValueChanged);
            // 
            // numUpDwGain
            // 
            this.numUpDwGain.Location = new System.Drawing.Point(205, 50);
            this.numUpDwGain.Maximum = new decimal(new int[] {
            10000,
            0,
            0,
            0});
            this.numUpDwGain.Name = "numUpDwGain";
            this.numUpDwGain.Size = new System.Drawing.Size(53, 21);
            this.numUpDwGain.TabIndex = 83;
            this.numUpDwGain.ValueChanged += new System.EventHandler(this.numUpDwGain_ValueChanged);
            // 
            // label_presets
            // 
            this.label_presets.AutoSize = true;
            this.label_presets.Location = new System.Drawing.Point(6, 25);
            this.label_presets.Name = "label_presets";
            this.label_presets.Size = new System.Drawing.Size(53, 15);
            this.label_presets.TabIndex = 82;
            this.label_presets.Text = "Presets:";
            // 
            // comboBox_presets
            // 
            this.comboBox_presets.BackColor = System.Drawing.SystemColors.Window;
            this.comboBox_presets.Cursor = System.Windows.Forms.Cursors.Hand;
            this.comboBox_presets.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.comboBox_presets.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.comboBox_presets.FormattingEnabled = true;
            this.comboBox_presets.Location = new System.Drawing.Point(61, 21);
            this.comboBox_presets.Name = "comboBox_presets";
            this.comboBox_presets.Size = new System.Drawing.Size(110, 23);
            this.comboBox_presets.TabIndex = 81;
            this.comboBox_presets.SelectedIndexChanged += new System.EventHandler(this.comboBox_presets_SelectedIndexChanged);
            // 
            // btnEditPresets
            // 
            this.btnEditPresets.BackColor = System.Drawing.SystemColors.ButtonFace;
            this.btnEditPresets.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btnEditPresets.Location = new System.Drawing.Point(175, 21);
            this.btnEditPresets.Name = "btnEditPresets";
            this.btnEditPresets.Size = new System.Drawing.Size(43, 23);
            this.btnEditPresets.TabIndex = 78;
            this.btnEditPresets.Text = "Edit";
            this.btnEditPresets.UseVisualStyleBackColor = false;
            this.btnEditPresets.Click += new System.EventHandler(this.btnEditPresets_Click);
            // 
            // offsetValue
            // 
            this.offsetValue.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.offsetValue.AutoSize = true;
            this.offsetValue.Location = new System.Drawing.Point(262, 81);
            this.offsetValue.Name = "offsetValue";
            this.offsetValue.Size = new System.Drawing.Size(39, 15);
            this.offsetValue.TabIndex = 80;
            this.offsetValue.Text = "Offset";
            // 
            // trackBar_offset
            // 
            this.trackBar_offset.AutoSize = false;
            this.trackBar_offset.BackColor = System.Drawing.SystemColors.ControlText;
            this.trackBar_offset.Location = new System.Drawing.Point(53, 79);
            this.trackBar_offset.Maximum = 255;
            this.trackBar_offset.Name = "trackBar_offset";
            this.trackBar_offset.Size = new System.Drawing.Size(152, 22);
            this.trackBar_offset.TabIndex = 79;
            this.trackBar_offset.TickStyle = System.Windows.Forms.TickStyle.None;
            this.trackBar_offset.ValueChanged += new System.EventHandler(this.trackBar_offset_ValueChanged);
            this.trackBar_offset.Scroll += new System.EventHandler(this.trackBar_offset_Scroll);
            // 
            // label_offset
            // 
            this.label_offset.AutoSize = true;
            this.label_offset.Location = new System.Drawing.Point(5, 80);
            this.label_offset.Name = "label_offset";
            this.label_offset.Size = new System.Drawing.Size(42, 15);
            this.label_offset.TabIndex = 77;
            this.label_offset.Text = "Offset:";
            // 
            // trkBarGain
            // 
            this.trkBarGain.AutoSize = false;
            this.trkBarGain.BackColor = System.Drawing.Color.Black;
            this.trkBarGain.Location = new System.Drawing.Point(53, 51);
            this.trkBarGain.Maximum = 100;
            this.trkBarGain.Name = "trkBarGain";
            this.trkBarGain.Size = new System.Drawing.Size(152, 22);
            this.trkBarGain.TabIndex = 76;
            this.trkBarGain.TickStyle = System.Windows.Forms.TickStyle.None;
            this.trkBarGain.ValueChanged += new System.EventHandler(this.trkBarGain_ValueChanged);
            this.trkBarGain.Scroll += new System.EventHandler(this.trkBarGain_Scroll);
            // 
            // gainValue
            // 
            this.gainValue.AutoSize = true;
            this.gainValue.BackColor = System.Drawing.Color.Transparent;
            this.gainValue.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.gainValue.ForeColor = System.Drawing.Color.White;
            this.gainValue.Location = new System.Drawing.Point(262, 53);
            this.gainValue.Name = "gainValue";
            this.gainValue.Size = new System.Drawing.Size(33, 15);
            this.gainValue.TabIndex = 74;
            this.gainValue.Text = "Gain";
            // 
            // labelGain
            // 
            this.labelGain.AutoSize = true;
            this.labelGain.BackColor = System.Drawing.Color.Transparent;
            this.labelGain.Font = new System.Drawing.Font("Arial", 10.5F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.labelGain.ForeColor = System.Drawing.Color.White;
            this.labelGain.Location = new System.Drawing.Point(5, 52);
            this.labelGain.Name = "labelGain";
            this.labelGain.Size = new System.Drawing.Size(42, 16);
            this.labelGain.TabIndex = 75;
            this.labelGain.Text = "Gain:";
            // 
            // groupBox_bin
            // 
            this.groupBox_bin.AutoSize = true;
            this.groupBox_bin.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_bin.Controls.Add(this.label_binMode);
            this.groupBox_bin.Controls.Add(this.raBtn_1x1);
            this.groupBox_bin.Controls.Add(this.raBtn_3x3);
            this.groupBox_bin.Controls.Add(this.raBtn_2x2);
            this.groupBox_bin.Controls.Add(this.raBtn_4x4);
            this.groupBox_bin.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.groupBox_bin.Location = new System.Drawing.Point(8, 226);
            this.groupBox_bin.Name = "groupBox_bin";
            this.groupBox_bin.Size = new System.Drawing.Size(304, 84);
            this.groupBox_bin.TabIndex = 64;
            this.groupBox_bin.TabStop = false;
            this.groupBox_bin.Text = "Binning Setting";
            // 
            // label_binMode
            // 
            this.label_binMode.AutoSize = true;
            this.label_binMode.Location = new System.Drawing.Point(5, 22);
            this.label_binMode.Name = "label_binMode";
            this.label_binMode.Size = new System.Drawing.Size(61, 15);
            this.label_binMode.TabIndex = 69;
            this.label_binMode.Text = "Bin Mode:";
            // 
            // raBtn_1x1
            // 
            this.raBtn_1x1.AutoSize = true;
            this.raBtn_1x1.Checked = true;
            this.raBtn_1x1.Location = new System.Drawing.Point(72, 20);
            this.raBtn_1x1.Margin = new System.Windows.Forms.Padding(0);
            this.raBtn_1x1.Name = "raBtn_1x1";
            this.raBtn_1x1.Size = new System.Drawing.Size(67, 19);
            this.raBtn_1x1.TabIndex = 65;
            this.raBtn_1x1.TabStop = true;
            this.raBtn_1x1.Text = "BIN 1*1";
            this.raBtn_1x1.UseVisualStyleBackColor = true;
            // 
            // raBtn_3x3
            // 
            this.raBtn_3x3.AutoSize = true;
            this.raBtn_3x3.Location = new System.Drawing.Point(72, 45);
            this.raBtn_3x3.Margin = new System.Windows.Forms.Padding(0);
            this.raBtn_3x3.Name = "raBtn_3x3";
            this.raBtn_3x3.Size = new System.Drawing.Size(67, 19);
            this.raBtn_3x3.TabIndex = 67;
            this.raBtn_3x3.Text = "BIN 3*3";
            this.raBtn_3x3.UseVisualStyleBackColor = true;
            // 
            // raBtn_2x2
            // 
            this.raBtn_2x2.AutoSize = true;
            this.raBtn_2x2.Location = new System.Drawing.Point(157, 20);
            this.raBtn_2x2.Margin = new System.Windows.Forms.Padding(0);
            this.raBtn_2x2.Name = "raBtn_2x2";
            this.raBtn_2x2.Size = new System.Drawing.Size(67, 19);
            this.raBtn_2x2.TabIndex = 66;
            this.raBtn_2x2.Text = "BIN 2*2";
            this.raBtn_2x2.UseVisualStyleBackColor = true;
            // 
            // raBtn_4x4
            // 
            this.raBtn_4x4.AutoSize = true;
            this.raBtn_4x4.Location = new System.Drawing.Point(157, 45);
            this.raBtn_4x4.Margin = new System.Windows.Forms.Padding(0);
            this.raBtn_4x4.Name = "raBtn_4x4";
            this.raBtn_4x4.Size = new System.Drawing.Size(67, 19);
            this.raBtn_4x4.TabIndex = 68;
            this.raBtn_4x4.Text = "BIN 4*4";
            this.raBtn_4x4.UseVisualStyleBackColor = true;
            // 
            // groupBox_speed
            // 
            this.groupBox_speed.AutoSize = true;
            this.groupBox_speed.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_speed.Controls.Add(this.label_usbtraffic);
            this.groupBox_speed.Controls.Add(this.numericUpDown_usbtraffic);
            this.groupBox_speed.Controls.Add(this.panel_speed);
            this.groupBox_speed.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.groupBox_speed.Location = new System.Drawing.Point(8, 317);
            this.groupBox_speed.Name = "groupBox_speed";
            this.groupBox_speed.Size = new System.Drawing.Size(304, 90);
            this.groupBox_speed.TabIndex = 65;
            this.groupBox_speed.TabStop = false;
            this.groupBox_speed.Text = "Readout Speed";
            // 
            // label_usbtraffic
            // 
            this.label_usbtraffic.AutoSize = true;
            this.label_usbtraffic.Location = new System.Drawing.Point(5, 51);
            this.label_usbtraffic.Name = "label_usbtraffic";
            this.label_usbtraffic.Size = new System.Drawing.Size(68, 15);
            this.label_usbtraffic.TabIndex = 76;
            this.label_usbtraffic.Text = "USBTraffic:";
            // 
            // numericUpDown_usbtraffic
            // 
            this.numericUpDown_usbtraffic.AutoSize = true;
            this.numericUpDown_usbtraffic.Location = new System.Drawing.Point(82, 49);
            this.numericUpDown_usbtraffic.Name = "numericUpDown_usbtraffic";
            this.numericUpDown_usbtraffic.Size = new System.Drawing.Size(55, 21);
            this.numericUpDown_usbtraffic.TabIndex = 75;
            // 
            // panel_speed
            // 
            this.panel_speed.Controls.Add(this.label_speed);
            this.panel_speed.Controls.Add(this.raBtn_HighSpeed);
            this.panel_speed.Controls.Add(this.raBtn_lowSpeed);
            this.panel_speed.Location = new System.Drawing.Point(0, 17);
            this.panel_speed.Name = "panel_speed";
            this.panel_speed.Size = new System.Drawing.Size(221, 25);
            this.panel_speed.TabIndex = 70;
            // 
            // label_speed
            // 
            this.label_speed.AutoSize = true;
            this.label_speed.Location = new System.Drawing.Point(5, 5);
            this.label_speed.Name = "label_speed";
            this.label_speed.Size = new System.Drawing.Size(46, 15);
            this.label_speed.TabIndex = 70;
            this.label_speed.Text = "Speed:";
            // 
            // raBtn_HighSpeed
            // 
            this.raBtn_HighSpeed.AutoSize = true;
            this.raBtn_HighSpeed.Location = new System.Drawing.Point(72, 5);
            this.raBtn_HighSpeed.Name = "raBtn_HighSpeed";
            this.raBtn_HighSpeed.Size = new System.Drawing.Size(51, 19);
            this.raBtn_HighSpeed.TabIndex = 0;
            this.raBtn_HighSpeed.TabStop = true;
            this.raBtn_HighSpeed.Text = "High";
            this.raBtn_HighSpeed.UseVisualStyleBackColor = true;
            // 
            // raBtn_lowSpeed
            // 
            this.raBtn_lowSpeed.AutoSize = true;
            this.raBtn_lowSpeed.Checked = true;
            this.raBtn_lowSpeed.Location = new System.Drawing.Point(157, 3);
            this.raBtn_lowSpeed.Name = "raBtn_lowSpeed";
            this.raBtn_lowSpeed.Size = new System.Drawing.Size(48, 19);
            this.raBtn_lowSpeed.TabIndex = 2;
            this.raBtn_lowSpeed.TabStop = true;
            this.raBtn_lowSpeed.Text = "Low";
            this.raBtn_lowSpeed.UseVisualStyleBackColor = true;
            // 
            // groupBox_camchooser
            // 
            this.groupBox_camchooser.AutoSize = true;
            this.groupBox_camchooser.BackColor = System.Drawing.Color.Transparent;
            this.groupBox_camchooser.Controls.Add(this.label1);
            this.groupBox_camchooser.Controls.Add(this.label3);
            this.groupBox_camchooser.Controls.Add(this.coboCamereName);
            this.groupBox_camchooser.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.groupBox_camchooser.Location = new System.Drawing.Point(8, 8);
            this.groupBox_camchooser.Name = "groupBox_camchooser";
            this.groupBox_camchooser.Size = new System.Drawing.Size(304, 87);
            this.groupBox_camchooser.TabIndex = 66;
            this.groupBox_camchooser.TabStop = false;
            this.groupBox_camchooser.Text = "Camera chooser";
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.BackColor = System.Drawing.Color.Transparent;
            this.label1.ForeColor = System.Drawing.Color.White;
            this.label1.Location = new System.Drawing.Point(7, 20);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(211, 15);
            this.label1.TabIndex = 17;
            this.label1.Text = "Please chose one camera to connect";
            this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // label3
            // 
            this.label3.AutoSize = true;
            this.label3.BackColor = System.Drawing.Color.Transparent;
            this.label3.ForeColor = System.Drawing.Color.White;
            this.label3.Location = new System.Drawing.Point(5, 47);
            this.label3.Name = "label3";
            this.label3.Size = new System.Drawing.Size(55, 15);
            this.label3.TabIndex = 19;
            this.label3.Text = "Camera:";
            this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // coboCamereName
            // 
            this.coboCamereName.BackColor = System.Drawing.SystemColors.Window;
            this.coboCamereName.Cursor = System.Windows.Forms.Cursors.Hand;
            this.coboCamereName.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.coboCamereName.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.coboCamereName.FormattingEnabled = true;
            this.coboCamereName.ImeMode = System.Windows.Forms.ImeMode.NoControl;
            this.coboCamereName.Location = new System.Drawing.Point(61, 44);
            this.coboCamereName.Name = "coboCamereName";
            this.coboCamereName.Size = new System.Drawing.Size(217, 23);
            this.coboCamereName.TabIndex = 18;
            this.coboCamereName.SelectedIndexChanged += new System.EventHandler(this.coboCamereName_SelectedIndexChanged);
            // 
            // SDKVersion
            // 
            this.SDKVersion.AutoSize = true;
            this.SDKVersion.BackColor = System.Drawing.Color.Transparent;
            this.SDKVersion.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.SDKVersion.Location = new System.Drawing.Point(321, 344);
            this.SDKVersion.Name = "SDKVersion";
            this.SDKVersion.Size = new System.Drawing.Size(76, 15);
            this.SDKVersion.TabIndex = 67;
            this.SDKVersion.Text = "SDK Version";
            // 
            // labelAscomDriverVersion
            // 
            this.labelAscomDriverVersion.AutoSize = true;
            this.labelAscomDriverVersion.BackColor = System.Drawing.Color.Transparent;
            this.labelAscomDriverVersion.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(255)))), ((int)(((byte)(255)))), ((int)(((byte)(192)))));
            this.labelAscomDriverVersion.Location = new System.Drawing.Point(321, 362);
            this.labelAscomDriverVersion.Name = "labelAscomDriverVersion";
            this.labelAscomDriverVersion.Size = new System.Drawing.Size(124, 15);
            this.labelAscomDriverVersion.TabIndex = 68;
            this.labelAscomDriverVersion.Text = "Ascom Driver Version";
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("$this.BackgroundImage")));
            this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.ClientSize = new System.Drawing.Size(609, 415);
            this.Controls.Add(this.labelAscomDriverVersion);
            this.Controls.Add(this.SDKVersion);
            this.Controls.Add(this.groupBox_camchooser);
            this.Controls.Add(this.groupBox_speed);
            this.Controls.Add(this.groupBox_bin);
            this.Controls.Add(this.groupBox_gainOffset);
            this.Controls.Add(this.groupBox_advanced);
            this.Controls.Add(this.labelVer);
            this.Controls.Add(this.picNORRETIA);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.Font = new System.Drawing.Font("Arial", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Margin = new System.Windows.Forms.Padding(3, 4, 3, 4);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Northwind Setup";
            this.Load += new System.EventHandler(this.SetupDialogForm_Load);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.picNORRETIA)).EndInit();
            this.groupBox_advanced.ResumeLayout(false);
            this.groupBox_advanced.PerformLayout();
            this.groupBox_gainOffset.ResumeLayout(false);
            this.groupBox_gainOffset.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numUpDwOffset)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numUpDwGain)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.trackBar_offset)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.trkBarGain)).EndInit();
            this.groupBox_bin.ResumeLayout(false);
            this.groupBox_bin.PerformLayout();
            this.groupBox_speed.ResumeLayout(false);
            this.groupBox_speed.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_usbtraffic)).EndInit();
            this.panel_speed.ResumeLayout(false);
            this.panel_speed.PerformLayout();
            this.groupBox_camchooser.ResumeLayout(false);
            this.groupBox_camchooser.PerformLayout();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion
        #endregion

        /// <summary>
        /// Designer-created control fields. `labelVer`, `trkBarGain`, `gainValue` and `labelGain`
        /// are internal or public, so code outside the class can reach them; the rest are private.
        /// </summary>
        private Button cmdOK;
        private Button cmdCancel;
        private PictureBox picASCOM;
        private PictureBox picNORRETIA;
        internal Label labelVer;
        private Button btnCalibrateFrame;
        private GroupBox groupBox_advanced;
        private CheckBox chkBox_removeOverscan;
        private GroupBox groupBox_gainOffset;
        private Label label_presets;
        private ComboBox comboBox_presets;
        private Button btnEditPresets;
        private Label offsetValue;
        private TrackBar trackBar_offset;
        private Label label_offset;
        public TrackBar trkBarGain;
        public Label gainValue;
        public Label labelGain;
        private GroupBox groupBox_bin;
        private GroupBox groupBox_speed;
        private GroupBox groupBox_camchooser;
        private Label label1;
        private Label label3;
        private Label label_binMode;
        private RadioButton raBtn_1x1;
        private RadioButton raBtn_3x3;
        private RadioButton raBtn_2x2;
        private RadioButton raBtn_4x4;
        private Panel panel_speed;
        private RadioButton raBtn_HighSpeed;
        private RadioButton raBtn_lowSpeed;
        private NumericUpDown numericUpDown_usbtraffic;
        private Label label_speed;
        private Label label_usbtraffic;
        private CheckBox checkBox_delRowNoise;
        private CheckBox checkBox_renlatorGuideMode;
        private CheckBox checkBox_debugLog;
        private Label SDKVersion;
        private ComboBox coboCamereName;
        private Label labelAscomDriverVersion;
        private ComboBox comboBoxReadMode;
        private Label labelReadMode;
        private NumericUpDown numUpDwGain;
        private NumericUpDown numUpDwOffset;
        /// <summary>
        /// Handle that this dialog opened in `QueryCamProperties`, kept apart from
        /// `Common.camhandle` so the dialog can close what it opened; `IntPtr.Zero` means nothing
        /// is open.
        /// </summary>
        private IntPtr queryHandle = IntPtr.Zero;

        /// <summary>
        /// Closes the handle and zeroes `queryHandle`, so a second call (Cancel followed by
        /// `OnFormClosed`) does nothing. Only `queryHandle` is reset; `Common.camhandle` keeps its
        /// value.
        /// </summary>
        private void closeQueryHandle()
        {
            if (queryHandle != IntPtr.Zero)
            {
                libqhyccd.CloseNORRETIA(queryHandle);
                queryHandle = IntPtr.Zero;
            }
        }

        private void get_SDKVersion()
        {
            uint year = 0;
            uint month = 0;
            uint day = 0;
            uint subday = 0;
            libqhyccd.GetQHYCCDSDKVersion(ref year, ref month, ref day, ref subday);
            SDKVersion.Text = "SDK Version:" + year.ToString() + "." + month.ToString() + "." + day.ToString() + "." + subday.ToString();

        }

        /// <summary>
        /// The button's DialogResult is OK, so the form closes after this handler. `OnFormClosed`
        /// then skips `closeQueryHandle`, which makes this the only place the handle is closed on
        /// OK.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e)
        {
            // Runs before the handle is closed so `Common` holds the dialog's choices whatever
            // happens next.
            SaveProperties();
            // The camera combo is enabled only when not connected (see `SetupDialogForm_Load`), so
            // only a handle opened by the dialog is closed; a live connection's handle is left
            // open.
            if ((Common.camhandle != IntPtr.Zero) && (coboCamereName.Enabled == true ))
            {
                libqhyccd.CloseNORRETIA(Common.camhandle);
            }
        }

        /// <summary>
        /// Clears the camera text and releases the dialog's own handle before disposing the form;
        /// the button's DialogResult is Cancel.
        /// </summary>
        private void cmdCancel_Click(object sender, EventArgs e)
        {
            this.coboCamereName.ResetText();
            closeQueryHandle();
            Dispose();

        }

        protected override void OnFormClosed(FormClosedEventArgs e)
        {
            // Covers every close except OK, including the title-bar close. `closeQueryHandle` is a
            // no-op once Cancel has already run it.
            if (DialogResult != DialogResult.OK)
            {
                closeQueryHandle();
            }
            base.OnFormClosed(e);
        }

        /// <summary>
        /// Opens the ASCOM site through the shell's default handler. Only a `Win32Exception` with
        /// this one error code is shown; any other `Win32Exception` is ignored, and every other
        /// exception type shows its message.
        /// </summary>
        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo image
        {
            try
            {
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // Only this specific `ErrorCode` produces a message box.
                if (noBrowser.ErrorCode == -2147467259) MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        /// <summary>
        /// Same shell launch and error handling as `BrowseToAscom`, for the second logo.
        /// </summary>
        private void picNORRETIA_Click(object sender, EventArgs e)
        {
            try
            {
                System.Diagnostics.Process.Start("http://northwind.example/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                if (noBrowser.ErrorCode == -2147467259) MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        /// <summary>
        /// 选择切换不同相机时调用该方法
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void coboCamereName_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Raised when a camera is picked by the user, and also when `ScanNORRETIADevices` sets
            // `SelectedIndex` to 0. An empty selection text does nothing.
            string activeItemText = coboCamereName.Text;
            if (!string.IsNullOrEmpty(activeItemText))
            {
                // While connected, the camera is neither reopened nor reread from the profile; the
                // controls are refilled from the current `Common` values only.
                if (Common.connectedState == false)
                {
                    // `Common.camid` is set before `QueryCamProperties`, which opens the camera by
                    // this id.
                    Common.camid = new StringBuilder(activeItemText);
                    QueryCamProperties();
                    // Must follow `QueryCamProperties`: the preset defaults here use `gainmax`,
                    // `gainmin`, `offsetmax`, `offsetmin` and the `canSet` flags that the query
                    // sets.
                    readProfileValues(coboCamereName.Text);
                }
                // Runs on both paths, so a connected camera still gets its controls shown.
                setValue4UIControls();
                showFWInfo();
            }
        }

        /// <summary>
        /// Keeps the number label in step with the track bar however the value changes (drag,
        /// preset, numeric box or code).
        /// </summary>
        private void trkBarGain_ValueChanged(object sender, EventArgs e)
        {
            this.gainValue.Text = this.trkBarGain.Value.ToString();
        }

        private void trackBar_offset_ValueChanged(object sender, EventArgs e)
        {
            this.offsetValue.Text = this.trackBar_offset.Value.ToString();
        }

        /// <summary>
        /// Runs only when connected and no calibration is already flagged. It writes gain 0, 1, 2,
        /// 3 and 4 in that order, restores the slider's gain, and waits 3000 ms on the calling UI
        /// thread before clearing `Common.camIsCalibrateFrame`.
        /// </summary>
        private void btnCalibrateFrame_MouseClick(object sender, MouseEventArgs e)
        {
            if (Common.connectedState && !Common.camIsCalibrateFrame)
            {
                Log.LogMessage("SetupDialogForm", "CalibrateFrame start ", new object[0]);
                // Setting the flag before the gain writes marks the calibration as in progress for
                // as long as the writes and the wait last.
                Common.camIsCalibrateFrame = true;
                libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 0.0);
                libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 1.0);
                libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 2.0);
                libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 3.0);
                libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, 4.0);
                // Restores the user's gain; the int slider value is passed as the double
                // parameter.
                libqhyccd.SetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_GAIN, this.trkBarGain.Value);
                System.Threading.Thread.Sleep(3000);
                Common.camIsCalibrateFrame = false;
                Log.LogMessage("SetupDialogForm", "CalibrateFrame done", new object[0]);
            }
        }

        /// <summary>
        /// 将界面上的设置保存到公共参数中
        /// </summary>
        private void SaveProperties()
        {
            // The selected camera id goes into both `curCamId` and `lastCamId`.
            Common.curCamId = coboCamereName.Text;
            Common.lastCamId = coboCamereName.Text;
            // Gain and offset are taken from the track bars; the numeric boxes are kept equal to
            // them by the `Scroll` and `ValueChanged` handlers.
            Common.curgain = Convert.ToUInt32(trkBarGain.Value);
            Common.curoffset = Convert.ToUInt32(trackBar_offset.Value);

            // Requires a selected preset: the index is used directly in both preset lists, and the
            // current slot is overwritten with the slider values. For example, index 2 with gain
            // 40 stores 40 in `presetsGainList[2]`.
            int presetIndex = comboBox_presets.SelectedIndex;
            Common.presetsGainList[presetIndex] = Convert.ToUInt32(trkBarGain.Value);
            Common.presetOffsetList[presetIndex] = Convert.ToUInt32(trackBar_offset.Value);
            Common.presetIndex = Convert.ToUInt32(presetIndex);

            // Checked in order 4, 3, 2, 1. If no bin button is checked, `curbinmode` keeps its
            // previous value.
            if (raBtn_4x4.Checked)
                Common.curbinmode = 4;
            else if (raBtn_3x3.Checked)
                Common.curbinmode = 3;
            else if (raBtn_2x2.Checked)
                Common.curbinmode = 2;
            else if (raBtn_1x1.Checked)
                Common.curbinmode = 1;

            // High maps to 1 and Low to 0. The radios keep their state even when `panel_speed` is
            // hidden, so `curspeed` is still written; Low is checked by default in the designer.
            if (raBtn_HighSpeed.Checked)
                Common.curspeed = 1;
            else if (raBtn_lowSpeed.Checked)
                Common.curspeed = 0;

            // Booleans become 1u or 0u, the form `setValue4UIControls` compares against 1 when it
            // restores these check boxes.
            Common.renlatorGuidePortOnOff = checkBox_renlatorGuideMode.Checked ? 1u : 0u;
            Common.removeOverscan = chkBox_removeOverscan.Checked;
            // The decimal value of the numeric box becomes a uint.
            Common.curUsbtraffic = Convert.ToUInt32(numericUpDown_usbtraffic.Value);
            Common.delRowNoise = checkBox_delRowNoise.Checked ? 1u : 0u;
        }

        /// <summary>
        /// `Common.verStr` is built by `ScanNORRETIADevices` or `QueryCamProperties`; this only
        /// copies it into the label.
        /// </summary>
        internal void showFWInfo()
        {
            this.labelVer.Text = Common.verStr;
        }

        /// <summary>
        /// Shows the four-part version of the executing driver assembly.
        /// </summary>
        internal void showAscomDriverVersion()
        {
            this.labelAscomDriverVersion.Text = "Ascom Driver Version:" + Assembly.GetExecutingAssembly().GetName().Version.ToString();
        }

        /// <summary>
        /// 扫描已连接的相机并填入相机列表
        /// </summary>
        /// <returns>列表中的相机数量</returns>
        internal int ScanNORRETIADevices()
        {
            // There are two paths. When not connected, it scans and lists every camera found and
            // enables the settings groups only if at least one is listed. When connected, it lists
            // just the connected camera and refreshes the firmware string.
            Log.LogMessage("SetupDialogForm", "ScanNORRETIADevices", new object[0]);
            if (Common.connectedState == false)
            {
                // One 127-capacity buffer is reused for each id; `ToString` reads its current
                // content.
                StringBuilder id = new StringBuilder(127);
                uint count = libqhyccd.ScanNORRETIA();
                for (int i = 0; i < count; i++)
                {
                    // A zero return means the id was read; ids that fail are skipped.
                    if (libqhyccd.GetNORRETIAId(i, id) == 0)
                    {
                        string idText = id.ToString();
                        // Ids containing "POLEMASTER" are left out, so the returned count can be
                        // lower than the scan count: 3 found with one such id gives 2.
                        if (!idText.Contains("POLEMASTER"))
                        {
                            // Entries are appended to whatever items the combo already holds; the
                            // list is not cleared first.
                            coboCamereName.Items.Add(id.ToString());
                        }
                    }
                }

                bool found = coboCamereName.Items.Count > 0;
                if (found)
                {
                    // This raises `coboCamereName_SelectedIndexChanged`, which opens the first
                    // camera and loads its settings before the groups below are enabled.
                    coboCamereName.SelectedIndex = 0;
                }
                // With no cameras, OK and all four settings groups are disabled, so
                // `SaveProperties` cannot run with an empty selection.
                cmdOK.Enabled = found;
                groupBox_gainOffset.Enabled = found;
                groupBox_bin.Enabled = found;
                groupBox_speed.Enabled = found;
                groupBox_advanced.Enabled = found;
                return coboCamereName.Items.Count;
            }

            // Shows only the connected camera's id. Selecting it raises the change handler, which
            // on the connected path only refreshes controls and shows the firmware string as it
            // stood before the code below rebuilds it.
            coboCamereName.Items.Add(Common.camid.ToString());
            coboCamereName.SelectedIndex = 0;
            cmdOK.Enabled = true;
            try
            {
                // A nonzero return or any exception from the call both give "unknown".
                if (libqhyccd.C_GetQHYCCDFWVersion(Common.camhandle, Common.verbuf) == 0)
                {
                    // The high nibble of the first byte is the first field and its low nibble the
                    // second; values of 9 or less get 16 added. For example, 0xA7 and 3 give
                    // "10-7-3", because 10 is above 9 and is left as is.
                    int year = Common.verbuf[0] >> 4;
                    if (year <= 9)
                    {
                        year += 16;
                    }
                    Common.verStr = "Firmware Version:" + Convert.ToString(year) + "-" + Convert.ToString(Common.verbuf[0] & ~0xF0) + "-" + Convert.ToString(Common.verbuf[1]);
                }
                else
                {
                    Common.verStr = "Firmware Version:unknown";
                }
            }
            catch (Exception)
            {
                Common.verStr = "Firmware Version:unknown";
            }
            // Returns 1 on the connected path whatever the firmware read gave.
            return 1;
        }

        /// <summary>
        /// 打开所选相机并读取其支持的功能和参数范围
        /// </summary>
        private void QueryCamProperties()
        {
            // `min`, `max` and `step` are reused for every query, and Common fields change only on
            // a zero return. The 30% defaults below therefore use whatever `gainmax` or
            // `offsetmax` held before if a range query fails.
            double min = 0;
            double max = 0;
            double step = 0;
            Log.LogMessage("SetupDialogForm", "QueryCamProperties", new object[0]);
            // An empty camera id skips everything, including the read-mode query.
            if (Common.camid.Length > 0)
            {
                // Closes a handle left from an earlier selection before opening the next, so
                // switching cameras in the list leaves at most one open.
                closeQueryHandle();
                // The one handle is stored in both `Common.camhandle` and `queryHandle`, which
                // lets `cmdOK_Click` and `closeQueryHandle` each release it.
                Common.camhandle = libqhyccd.OpenNORRETIA(Common.camid);
                queryHandle = Common.camhandle;
                // If opening fails, every capability flag keeps its previous value; the read-mode
                // block further down still runs, with the zero handle.
                if (Common.camhandle != IntPtr.Zero)
                {
                    // Stream mode 0 is set before any capability is queried.
                    libqhyccd.SetNORRETIAStreamMode(Common.camhandle, 0);

                    //曝光时间单位为微秒
                    uint ret = libqhyccd.GetNORRETIAParamMinMaxStep(Common.camhandle, CONTROL_ID.CONTROL_EXPOSURE, ref min, ref max, ref step);
                    // A zero return means success. For exposure, 3600000000 µs maximum becomes
                    // `expmax` = 3600 s.
                    if (ret == 0)
                    {
                        Common.expmax = max / 1e6;
                        Common.expmin = min / 1e6;
                        Common.expstep = step / 1e6;
                    }

                    //增益
                    Common.canSetGain = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_GAIN) == 0;
                    if (Common.canSetGain)
                    {
                        ret = libqhyccd.GetNORRETIAParamMinMaxStep(Common.camhandle, CONTROL_ID.CONTROL_GAIN, ref min, ref max, ref step);
                        if (ret == 0)
                        {
                            Common.gainmax = Convert.ToUInt32(max, CultureInfo.InvariantCulture);
                            Common.gainmin = Convert.ToUInt32(min, CultureInfo.InvariantCulture);
                            Common.gainstep = Convert.ToUInt32(step, CultureInfo.InvariantCulture);
                        }
                        // Default gain is 30% of the maximum, which `readProfileValues` may
                        // overwrite. `Convert.ToUInt32(double)` rounds to nearest, with halves
                        // going to even: `gainmax` 51 gives 15.3, so 15.
                        Common.curgain = Convert.ToUInt32(Common.gainmax * 0.3);
                    }

                    //偏置
                    Common.canSetOffset = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_OFFSET) == 0;
                    if (Common.canSetOffset)
                    {
                        ret = libqhyccd.GetNORRETIAParamMinMaxStep(Common.camhandle, CONTROL_ID.CONTROL_OFFSET, ref min, ref max, ref step);
                        if (ret == 0)
                        {
                            Common.offsetmax = Convert.ToUInt32(max, CultureInfo.InvariantCulture);
                            Common.offsetmin = Convert.ToUInt32(min, CultureInfo.InvariantCulture);
                            Common.offsetstep = Convert.ToUInt32(step, CultureInfo.InvariantCulture);
                        }
                        // Same 30% default for offset: `offsetmax` 255 gives 76.5, which rounds to
                        // even as 76.
                        Common.curoffset = Convert.ToUInt32(Common.offsetmax * 0.3);
                    }

                    //读出速度
                    Common.canSetSpeed = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_SPEED) == 0;
                    if (Common.canSetSpeed)
                    {
                        // The current speed is read from the camera, not from the profile; the
                        // profile may override it later.
                        Common.curspeed = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_SPEED), CultureInfo.InvariantCulture);
                    }

                    //Bin模式
                    Common.canSetBin11 = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_BIN1X1MODE) == 0;
                    // The bin checks run from 1x1 up to 4x4, so `maxBinX` and `maxBinY` end at the
                    // largest supported mode: 1x1 and 2x2 only gives 2. If none is supported, both
                    // keep their earlier values.
                    if (Common.canSetBin11)
                    {
                        Common.maxBinX = 1;
                        Common.maxBinY = 1;
                    }
                    Common.canSetBin22 = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_BIN2X2MODE) == 0;
                    if (Common.canSetBin22)
                    {
                        Common.maxBinX = 2;
                        Common.maxBinY = 2;
                    }
                    Common.canSetBin33 = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_BIN3X3MODE) == 0;
                    if (Common.canSetBin33)
                    {
                        Common.maxBinX = 3;
                        Common.maxBinY = 3;
                    }
                    Common.canSetBin44 = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_BIN4X4MODE) == 0;
                    if (Common.canSetBin44)
                    {
                        Common.maxBinX = 4;
                        Common.maxBinY = 4;
                    }

                    // Drives whether `setValue4UIControls` shows the Calibrate Frame button.
                    Common.canCalibrateFPN = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_CALIBRATEFPN_INTERFACE) == 0;

                    //USB带宽
                    Common.canUsbTraffic = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_USBTRAFFIC) == 0;
                    if (Common.canUsbTraffic)
                    {
                        ret = libqhyccd.GetNORRETIAParamMinMaxStep(Common.camhandle, CONTROL_ID.CONTROL_USBTRAFFIC, ref min, ref max, ref step);
                        if (ret == 0)
                        {
                            Common.usbtrafficMax = Convert.ToUInt32(max, CultureInfo.InvariantCulture);
                            Common.usbtrafficMin = Convert.ToUInt32(min, CultureInfo.InvariantCulture);
                            Common.usbtrafficStep = Convert.ToUInt32(step, CultureInfo.InvariantCulture);
                        }
                        // The current traffic value is read from the camera after its range, so
                        // the numeric box can be loaded within that range.
                        Common.curUsbtraffic = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_USBTRAFFIC), CultureInfo.InvariantCulture);
                    }

                    Common.hasMechanicalShutter = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_MECHANICALSHUTTER) == 0;

                    //制冷
                    bool hasCooler = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_COOLER) == 0;
                    // One CONTROL_COOLER check sets all three cooler-related flags to the same
                    // value.
                    Common.hasCooler = hasCooler;
                    Common.canSetCcdTemperature = hasCooler;
                    Common.canGetCoolerPower = hasCooler;

                    Common.hasGuiderPort = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_ST4PORT) == 0;

                    Common.canSetRENLATORGuidePortOnOff = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_RENLATOR_GUIDE_MODE) == 0;
                    if (Common.canSetRENLATORGuidePortOnOff)
                    {
                        // The camera's current setting is read here; the profile value and then
                        // the check box may replace it.
                        Common.renlatorGuidePortOnOff = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, CONTROL_ID.CAM_RENLATOR_GUIDE_MODE), CultureInfo.InvariantCulture);
                    }

                    //传输位数
                    Common.canSetTransferBits = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_TRANSFERBIT) == 0;
                    if (Common.canSetTransferBits)
                    {
                        Common.curbits = Convert.ToUInt32(libqhyccd.GetNORRETIAParam(Common.camhandle, CONTROL_ID.CONTROL_TRANSFERBIT), CultureInfo.InvariantCulture);
                        // The value read from the camera is replaced by 16 whenever CAM_16BITS is
                        // available: reading 8 still ends as 16.
                        if (libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CAM_16BITS) == 0)
                        {
                            Common.curbits = 16;
                        }
                    }

                    Common.canSetCFW = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_CFWPORT) == 0;
                    Common.canDelRowNoise = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.CONTROL_ROWNOISERE) == 0;
                    Common.canDDRStatusLogger = libqhyccd.IsNORRETIAControlAvailable(Common.camhandle, CONTROL_ID.DDR_BUFFER_CAPACITY) == 0;

                    //固件版本
                    if (libqhyccd.C_GetQHYCCDFWVersion(Common.camhandle, Common.verbuf) == 0)
                    {
                        // Same firmware formatting as in ScanNORRETIADevices: 0x35 and 12 give
                        // "19-5-12".
                        int year = Common.verbuf[0] >> 4;
                        if (year <= 9)
                        {
                            year += 16;
                        }
                        Common.verStr = "Firmware Version:" + Convert.ToString(year) + "-" + Convert.ToString(Common.verbuf[0] & ~0xF0) + "-" + Convert.ToString(Common.verbuf[1]);
                    }
                    else
                    {
                        Common.verStr = "Firmware Version:unknown";
                    }
                }

                //读取模式
                try
                {
                    // Any exception from the read-mode calls is traced and swallowed.
                    // `NumberOfReadModes` and the names then keep whatever they held before.
                    if (libqhyccd.GetNORRETIANumberOfReadModes(Common.camhandle, ref Common.NumberOfReadModes) == 0)
                    {
                        System.Diagnostics.Trace.WriteLine("ASCOM|SetupDialogForm.cs|QueryCamProperties()|GetNORRETIANumberOfReadModes:" + Common.NumberOfReadModes.ToString());
                        for (int mode = 0; mode < Common.NumberOfReadModes; mode++)
                        {
                            // Names are stored by mode index through one shared buffer; a failed
                            // name call leaves that slot's earlier entry in place.
                            if (libqhyccd.GetNORRETIAReadModeName(Common.camhandle, (uint)mode, Common.currentReadModeName) == 0)
                            {
                                Common.ReadModeName[mode] = Common.currentReadModeName.ToString();
                            }
                        }
                    }
                }
                catch (Exception)
                {
                    System.Diagnostics.Trace.WriteLine("ASCOM|SetupDialogForm.cs|QueryCamProperties()|call libqhyccd read mode api error (maybe old sdk version, no such api)");
                }
            }
        }

        /// <summary>
        /// 从配置文件中读取所选相机的已保存参数
        /// </summary>
        /// <param name="subkey">相机ID</param>
        private void readProfileValues(string subkey)
        {
            // Values are read from the Camera profile under a subkey named by the camera id. Each
            // Common field is overwritten only when its stored value is non-empty, so the defaults
            // from `QueryCamProperties` stay for any missing key.
            using (Profile driverProfile = new Profile())
            {
                driverProfile.DeviceType = "Camera";

                string value = driverProfile.GetValue(Camera.driverID, "CameraID", subkey);
                // A missing "CameraID" falls back to the subkey itself.
                Common.curCamId = string.IsNullOrEmpty(value) ? subkey : value;

                value = driverProfile.GetValue(Camera.driverID, "PresetIndex", subkey);
                if (!string.IsNullOrEmpty(value))
                    Common.presetIndex = Convert.ToUInt32(value, CultureInfo.InvariantCulture);

                value = driverProfile.GetValue(Camera.driverID, "Gain", subkey);
                if (!string.IsNullOrEmpty(value))
                    Common.curgain = Convert.ToUInt32(value, CultureInfo.InvariantCulture);

                value = driverProfile.GetValue(Camera.driverID, "Offset", subkey);
                if (!string.IsNullOrEmpty(value))
                    Common.curoffset = Convert.ToUInt32(value, CultureInfo.InvariantCulture);

                value = driverProfile.GetValue(Camera.driverID, "Speed", subkey);
                if (!string.IsNullOrEmpty(value))
                    Common.curspeed = Convert.ToUInt32(value, CultureInfo.InvariantCulture);

                value = driverProfile.GetValue(Camera.driverID, "USBTraffic", subkey);
                if (!string.IsNullOrEmpty(value))
                    Common.curUsbtraffic = Convert.ToUInt32(value, CultureInfo.InvariantCulture);

                value = driverProfile.GetValue(Camera.driverID, "RemoveOverscan", subkey);
                // `Convert.ToBoolean` accepts "True" or "False" in any letter case.
                if (!string.IsNullOrEmpty(value))
                    Common.removeOverscan = Convert.ToBoolean(value, CultureInfo.InvariantCulture);

                value = driverProfile.GetValue(Camera.driverID, "TransferBits", subkey);
                if (!string.IsNullOrEmpty(value))
                    Common.curbits = Convert.ToUInt32(value, CultureInfo.InvariantCulture);

                value = driverProfile.GetValue(Camera.driverID, "RENLATORGuidePortOnOff", subkey);
                if (!string.IsNullOrEmpty(value))
                    Common.renlatorGuidePortOnOff = Convert.ToUInt32(value, CultureInfo.InvariantCulture);

                //预设列表以逗号分隔
                string list = driverProfile.GetValue(Camera.driverID, "PresetKeywords", subkey);
                if (!string.IsNullOrEmpty(list))
                {
                    // Each comma-separated entry fills the matching slot, so the entry count must
                    // not exceed `presetKeywordList.Length`. For example, "Low,High" fills slots 0
                    // and 1 and leaves the rest unchanged.
                    string[] keywords = list.Split(',');
                    for (int i = 0; i < keywords.Length; i++)
                    {
                        Common.presetKeywordList[i] = keywords[i];
                    }
                }

                // Preset gains are loaded only for cameras with a gain control; otherwise the list
                // is left as it was.
                if (Common.canSetGain)
                {
                    list = driverProfile.GetValue(Camera.driverID, "PresetGains", subkey);
                    if (!string.IsNullOrEmpty(list))
                    {
                        string[] gains = list.Split(',');
                        for (int i = 0; i < gains.Length; i++)
                        {
                            Common.presetsGainList[i] = Convert.ToUInt32(gains[i], CultureInfo.InvariantCulture);
                        }
                    }
                    else
                    {
                        // With no saved list, slots 0 and 1 get 30% of the maximum and the rest
                        // the minimum: `gainmax` 100 and `gainmin` 0 give 30, 30, 0, 0 and so on.
                        Common.presetsGainList[0] = Convert.ToUInt32(Common.gainmax * 0.3);
                        Common.presetsGainList[1] = Convert.ToUInt32(Common.gainmax * 0.3);
                        for (int i = 2; i < Common.presetsGainList.Length; i++)
                        {
                            Common.presetsGainList[i] = Common.gainmin;
                        }
                    }
                }

                if (Common.canSetOffset)
                {
                    list = driverProfile.GetValue(Camera.driverID, "PresetOffsets", subkey);
                    if (!string.IsNullOrEmpty(list))
                    {
                        string[] offsets = list.Split(',');
                        for (int i = 0; i < offsets.Length; i++)
                        {
                            Common.presetOffsetList[i] = Convert.ToUInt32(offsets[i], CultureInfo.InvariantCulture);
                        }
                    }
                    else
                    {
                        // With no saved list, only slot 0 gets 30% of `offsetmax`, and every other
                        // slot gets `offsetmin`.
                        Common.presetOffsetList[0] = Convert.ToUInt32(Common.offsetmax * 0.3);
                        Common.presetOffsetList[1] = Common.offsetmin;
                        for (int i = 2; i < Common.presetOffsetList.Length; i++)
                        {
                            Common.presetOffsetList[i] = Common.offsetmin;
                        }
                    }
                }

                if (Common.canDelRowNoise)
                {
                    value = driverProfile.GetValue(Camera.driverID, "RemoveRowNoise", subkey);
                    if (!string.IsNullOrEmpty(value))
                        Common.delRowNoise = Convert.ToUInt32(value, CultureInfo.InvariantCulture);
                }

                // A missing value resets the read mode to 0, not to the previous camera's mode.
                value = driverProfile.GetValue(Camera.driverID, "CurrentReadMode", subkey);
                if (!string.IsNullOrEmpty(value))
                {
                    Common.currentReadMode = Convert.ToUInt32(value, CultureInfo.InvariantCulture);
                    System.Diagnostics.Trace.WriteLine("ASCOM|SetupDialogForm.cs|readProfileValues|" + Common.currentReadMode.ToString());
                }
                else
                {
                    System.Diagnostics.Trace.WriteLine("ASCOM|SetupDialogForm.cs|readProfileValues|subkey is empty, error");
                    Common.currentReadMode = 0;
                }
            }
        }

        /// <summary>
        /// 设置UI控件的值和状态 
        /// </summary>
        private void setValue4UIControls()
        {
            //显示增益值的修改控件
            this.trkBarGain.Visible = Common.canSetGain;
            // Each group of controls is shown only if the camera reported that capability.
            this.numUpDwGain.Visible = Common.canSetGain;
            this.labelGain.Visible = Common.canSetGain;
            this.gainValue.Visible = Common.canSetGain;
            if (Common.canSetGain == true)
            {
                try
                {
                    // An out-of-range value makes TrackBar and NumericUpDown throw
                    // `ArgumentOutOfRangeException`, a `SystemException`, which is rethrown as a
                    // `DriverException`. For example, a saved gain of 150 with `gainmax` 100 does
                    // this.
                    this.trkBarGain.Maximum = (int)Common.gainmax;
                    this.trkBarGain.Minimum = (int)Common.gainmin;
                    this.trkBarGain.SmallChange = (int)Common.gainstep;
                    this.trkBarGain.Value = (int)Common.curgain;
                    this.gainValue.Text = Common.curgain.ToString();
                    this.numUpDwGain.Maximum = Common.gainmax;
                    this.numUpDwGain.Minimum = Common.gainmin;
                    // This raises `numUpDwGain_ValueChanged`, which writes the same value back to
                    // the track bar.
                    this.numUpDwGain.Value = Common.curgain;
                }
                catch (SystemException err)
                {
                    throw new ASCOM.DriverException("\n Set Gain error: \n" + err.Message);
                }
            }

            this.trackBar_offset.Visible = Common.canSetOffset;
            this.numUpDwOffset.Visible = Common.canSetOffset;
            this.label_offset.Visible = Common.canSetOffset;
            this.offsetValue.Visible = Common.canSetOffset;
            if (Common.canSetOffset == true)
            {
                try
                {
                    // For offset, the minimum is set before the maximum, and the value is set
                    // last; a bad value is rethrown the same way as for gain.
                    this.trackBar_offset.Minimum = (int)Common.offsetmin;
                    this.trackBar_offset.Maximum = (int)Common.offsetmax;
                    this.trackBar_offset.SmallChange = (int)Common.offsetstep;
                    this.trackBar_offset.Value = (int)Common.curoffset;
                    this.offsetValue.Text = Common.curoffset.ToString();

                    this.numUpDwOffset.Maximum = Common.offsetmax;
                    this.numUpDwOffset.Minimum = Common.offsetmin;
                    this.numUpDwOffset.Value = Common.curoffset;
                }
                catch (SystemException err)
                {
                    throw new ASCOM.DriverException("\n Set Offset error:\n" + err.Message);
                }
            }
            // The combo is refilled from the keyword list every time the controls are refreshed.
            comboBox_presets.Items.Clear();
            for (int i = 0; i < Common.presetKeywordList.Length; ++i)
            {
                comboBox_presets.Items.Add(Common.presetKeywordList[i]);
            }

            // Items.Clear above leaves SelectedIndex at -1, so this assignment raises
            // comboBox_presets_SelectedIndexChanged. That handler loads the saved preset's gain
            // and offset over the values just set from Common.curgain and Common.curoffset,
            // unless the preset's keyword is "-Undefined-".
            comboBox_presets.SelectedIndex = Convert.ToInt32(Common.presetIndex);

            //speed
            panel_speed.Visible = Common.canSetSpeed;
            // A `curspeed` of 1 checks High; any other value checks Low.
            if (Common.canSetSpeed == true)
            {
                if (Common.curspeed == 1)
                {
                    this.raBtn_HighSpeed.Checked = true;
                }
                else
                {
                    this.raBtn_lowSpeed.Checked = true;
                }
            }

            //Bin Mode
            if (Common.canSetBin11 || Common.canSetBin22 || Common.canSetBin33 || Common.canSetBin44)
            {
                // The group is shown if any one bin mode is supported, and each radio follows its
                // own flag.
                this.groupBox_bin.Visible = true;
                this.label_binMode.Visible = true;
                this.raBtn_1x1.Visible = Common.canSetBin11;
                this.raBtn_2x2.Visible = Common.canSetBin22;
                this.raBtn_3x3.Visible = Common.canSetBin33;
                this.raBtn_4x4.Visible = Common.canSetBin44;
                // The radios are forced from `curbinmode` only while connected; otherwise they
                // keep their current state, which is 1x1 from the designer. Values other than 2, 3
                // and 4 select 1x1.
                if (Common.connectedState == true)
                {
                    if (Common.curbinmode == 4)
                    {
                        this.raBtn_1x1.Checked = false;
                        this.raBtn_2x2.Checked = false;
                        this.raBtn_3x3.Checked = false;
                        this.raBtn_4x4.Checked = true;
                    }
                    else if (Common.curbinmode == 3)
                    {
                        this.raBtn_1x1.Checked = false;
                        this.raBtn_2x2.Checked = false;
                        this.raBtn_3x3.Checked = true;
                        this.raBtn_4x4.Checked = false;
                    }
                    else if (Common.curbinmode == 2)
                    {
                        this.raBtn_1x1.Checked = false;
                        this.raBtn_3x3.Checked = false;
                        this.raBtn_2x2.Checked = true;
                        this.raBtn_4x4.Checked = false;
                    }
                    else
                    {
                        this.raBtn_1x1.Checked = true;
                        this.raBtn_2x2.Checked = false;
                        this.raBtn_3x3.Checked = false;
                        this.raBtn_4x4.Checked = false;
                    }
                }
            }
            else
            {
                this.groupBox_bin.Visible = false;
                this.label_binMode.Visible = false;
            }
            //USBTraffic
            this.numericUpDown_usbtraffic.Visible = Common.canUsbTraffic;
            this.label_usbtraffic.Visible = Common.canUsbTraffic;
            if (Common.canUsbTraffic == true)
            {
                try
                {
                    // The minimum is set before the maximum. A `curUsbtraffic` outside the
                    // camera's range throws and is rethrown as a `DriverException`.
                    this.numericUpDown_usbtraffic.Minimum = Convert.ToDecimal(Common.usbtrafficMin);
                    this.numericUpDown_usbtraffic.Maximum = Convert.ToDecimal(Common.usbtrafficMax);
                    this.numericUpDown_usbtraffic.Increment = Convert.ToDecimal(Common.usbtrafficStep);
                    this.numericUpDown_usbtraffic.Value = Convert.ToDecimal(Common.curUsbtraffic);
                }
                catch (SystemException err)
                {
                    throw new ASCOM.DriverException("\n Set USBTraffic error:\n" + err.Message);
                }
            }
            //renlatorGuideMode
            checkBox_renlatorGuideMode.Visible = Common.canSetRENLATORGuidePortOnOff;
            if (Common.canSetRENLATORGuidePortOnOff == true)
            {
                // Only the value 1 counts as checked.
                if (Common.renlatorGuidePortOnOff == 1)
                {
                    this.checkBox_renlatorGuideMode.Checked = true;
                }
                else
                {
                    this.checkBox_renlatorGuideMode.Checked = false;
                }
                // These options are locked while connected, as are row noise and overscan below.
                this.checkBox_renlatorGuideMode.Enabled = !Common.connectedState;
            }
            //显示Calibrate Frame按钮
            if (Common.canCalibrateFPN == true)
            {
                this.btnCalibrateFrame.Visible = true;
                // Visible whenever supported, but usable only while connected, the same condition
                // `btnCalibrateFrame_MouseClick` checks.
                this.btnCalibrateFrame.Enabled = Common.connectedState;
            }
            else
            {
                this.btnCalibrateFrame.Visible = false;
            }

            // The overscan option is shown for every camera; it has no capability flag.
            this.chkBox_removeOverscan.Checked = Common.removeOverscan;
            this.chkBox_removeOverscan.Enabled = !Common.connectedState;

            //行噪声消除
            this.checkBox_delRowNoise.Visible = Common.canDelRowNoise;
            if (Common.canDelRowNoise == true)
            {
                this.checkBox_delRowNoise.Checked = Common.delRowNoise == 1;
                this.checkBox_delRowNoise.Enabled = !Common.connectedState;
            }

            //是否启用 DDR 缓存级别指示器。
            this.checkBox_debugLog.Visible = Common.canDDRStatusLogger;
            if (Common.canDDRStatusLogger == true)
            {
                // If this changes `Checked`, it raises `checkBox_debugLog_CheckedChanged`, which
                // passes the state on to `Camera.SetDDRStatusLoggerEnabled`.
                this.checkBox_debugLog.Checked = Common.ddrStatusLoggerEnabled;
            }
            //阅读模式列表框
            this.comboBoxReadMode.Items.Clear();
            for (uint i = 0; i < Common.NumberOfReadModes; i++)
            {
                // Names come from `Common.ReadModeName` in index order, as `QueryCamProperties`
                // stored them.
                this.comboBoxReadMode.Items.Add(Common.ReadModeName[i]);
            }
            System.Diagnostics.Trace.WriteLine("ASCOM|SetupDialogForm.cs|setValue4UIControls|" + comboBoxReadMode.SelectedIndex.ToString());
            // Being unsigned, `currentReadMode` can fail only the upper bound: with 2 modes, a
            // saved 3 leaves nothing selected.
            if ((Common.currentReadMode >= 0) && (Common.currentReadMode < Common.NumberOfReadModes))
            {
                // This raises `comboBoxReadMode_SelectedIndexChanged`, which writes the same index
                // back to `Common.currentReadMode`.
                this.comboBoxReadMode.SelectedIndex = (int)Common.currentReadMode;
            }
        }
        /// <summary>
        /// 编辑预设值
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void btnEditPresets_Click(object sender, EventArgs e)
        {
            // The current selection is saved so it can be restored after the list is rebuilt.
            int saveIndex = comboBox_presets.SelectedIndex;
            using (PresetsSettingForm presetsSettingForm = new PresetsSettingForm())
            {
                if (DialogResult.OK == presetsSettingForm.ShowDialog(this))
                {
                    // On OK, the keywords are reread from `Common.presetKeywordList`. Reassigning
                    // the saved index after `Clear` raises
                    // `comboBox_presets_SelectedIndexChanged`, which loads that slot's gain and
                    // offset.
                    comboBox_presets.Items.Clear();
                    for (int i = 0; i < Common.presetKeywordList.Length; ++i)
                    {
                        comboBox_presets.Items.Add(Common.presetKeywordList[i]);
                    }
                    comboBox_presets.SelectedIndex = saveIndex;
                }
            }

        }

        private void comboBox_presets_SelectedIndexChanged(object sender, EventArgs e)
        {
            int index = comboBox_presets.SelectedIndex;
            // A slot whose keyword is exactly "-Undefined-" (ordinal, case-sensitive) leaves gain
            // and offset untouched.
            if(string.Compare(Common.presetKeywordList[index], "-Undefined-") == 0)
                return;
            
            if (Common.canSetGain == true)
            {
                // A preset value outside the control's current range throws from the `Value`
                // setter.
                this.trkBarGain.Value = Convert.ToInt32(Common.presetsGainList[index]);
                // Setting the numeric box raises its `ValueChanged`, which writes the same value
                // to the track bar again.
                this.numUpDwGain.Value = Convert.ToInt32(Common.presetsGainList[index]);
            }
            if (Common.canSetOffset == true)
            {
                this.trackBar_offset.Value = Convert.ToInt32(Common.presetOffsetList[index]);
                this.numUpDwOffset.Value = Convert.ToInt32(Common.presetOffsetList[index]);
            }
        }

        private void checkBox_debugLog_CheckedChanged(object sender, EventArgs e)
        {
            bool cbEnable = checkBox_debugLog.Checked;

            // The state is passed on only for cameras that report the DDR buffer control.
            if (Common.canDDRStatusLogger == true)
            {
                Camera.SetDDRStatusLoggerEnabled(cbEnable);
            }
        }

        private void SetupDialogForm_Load(object sender, EventArgs e)
        {
            // The window title is the assembly name plus a fixed suffix.
            this.Text = Assembly.GetExecutingAssembly().GetName().Name.ToString() + " SETUP (Any CPU)";
            // Camera and read-mode choices can be changed only when not connected. `cmdOK_Click`
            // relies on the camera combo's `Enabled` state to decide whether the handle belongs to
            // the dialog.
            if (Common.connectedState == false)
            {
                this.comboBoxReadMode.Enabled = true;
                this.coboCamereName.Enabled = true;
            }
            else
            {
                this.comboBoxReadMode.Enabled = false;
                this.coboCamereName.Enabled = false;
            }
        }

        private void groupBox_advanced_Enter(object sender, EventArgs e)
        {
        }

        /// <summary>
        /// 用于在参数设置页上选择不同类型的ReadMode
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void comboBoxReadMode_SelectedIndexChanged(object sender, EventArgs e)
        {
            System.Diagnostics.Trace.WriteLine("ASCOM|SetupDialogForm.cs|comboBoxReadMode_SelectedIndexChanged|" + comboBoxReadMode.SelectedIndex.ToString());
            // The selection goes into `Common` at once, not in `SaveProperties`, so Cancel does
            // not undo it.
            Common.currentReadMode = (uint)this.comboBoxReadMode.SelectedIndex;
        }

        private void trkBarGain_Scroll(object sender, EventArgs e)
        {
            // Scroll fires only on user drag; copying the value to the numeric box raises its
            // `ValueChanged`, which sets the track bar to the same value, so the chain ends there.
            this.numUpDwGain.Value = this.trkBarGain.Value;
        }

        private void trackBar_offset_Scroll(object sender, EventArgs e)
        {
            // Same one-way push as for gain: a drag updates the numeric box, and its
            // `ValueChanged` stops the chain.
            this.numUpDwOffset.Value = this.trackBar_offset.Value;
        }

        private void numUpDwGain_ValueChanged(object sender, EventArgs e)
        {
            // The track bar's own `ValueChanged` only updates the label, so this two-way sync
            // cannot loop. A value beyond the track bar's range throws until `setValue4UIControls`
            // has made both ranges match.
            this.trkBarGain.Value = (int)numUpDwGain.Value;
        }

        private void numUpDwOffset_ValueChanged(object sender, EventArgs e)
        {
            // Same as for gain: the box's designer maximum of 10000 stays until
            // `setValue4UIControls` sets it to the camera's offset range.
            this.trackBar_offset.Value = (int)numUpDwOffset.Value;
        }
    }
}
