namespace ASCOM.CALRANOR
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
      this.picASCOM = new System.Windows.Forms.PictureBox();
      this.ResCombox = new System.Windows.Forms.ComboBox();
      this.label_Res = new System.Windows.Forms.Label();
      this.picLOGO = new System.Windows.Forms.PictureBox();
      this.picLOGOTU = new System.Windows.Forms.PictureBox();
      this.textBox_Offset = new System.Windows.Forms.TextBox();
      this.trackBar_Offset = new System.Windows.Forms.TrackBar();
      this.label_Offset = new System.Windows.Forms.Label();
      this.label_Gain = new System.Windows.Forms.Label();
      this.textBox_Gain = new System.Windows.Forms.TextBox();
      this.trackBar_Gain = new System.Windows.Forms.TrackBar();
      this.groupBox_Info = new System.Windows.Forms.GroupBox();
      this.Label_ASCOM = new System.Windows.Forms.Label();
      this.label_AS = new System.Windows.Forms.Label();
      this.Label_SDKN = new System.Windows.Forms.Label();
      this.label_SDK = new System.Windows.Forms.Label();
      this.Label_Type = new System.Windows.Forms.Label();
      this.Label_FSN = new System.Windows.Forms.Label();
      this.label_Driver = new System.Windows.Forms.Label();
      this.label_FW = new System.Windows.Forms.Label();
      this.label_SN = new System.Windows.Forms.Label();
      this.Label_SNumber = new System.Windows.Forms.Label();
      this.CamCombox = new System.Windows.Forms.ComboBox();
      this.label_Camera = new System.Windows.Forms.Label();
      this.groupBox_Trigger = new System.Windows.Forms.GroupBox();
      this.DelayUpDown = new System.Windows.Forms.NumericUpDown();
      this.Applybutton = new System.Windows.Forms.Button();
      this.label_TriDelay = new System.Windows.Forms.Label();
      this.groupBox_Edge = new System.Windows.Forms.GroupBox();
      this.Fallingradio = new System.Windows.Forms.RadioButton();
      this.Risingradio = new System.Windows.Forms.RadioButton();
      this.groupBox_Exposure = new System.Windows.Forms.GroupBox();
      this.Timedradio = new System.Windows.Forms.RadioButton();
      this.Widthradio = new System.Windows.Forms.RadioButton();
      this.groupBox_HardWare = new System.Windows.Forms.GroupBox();
      this.Gloabalradio = new System.Windows.Forms.RadioButton();
      this.SHNradio = new System.Windows.Forms.RadioButton();
      this.Standardradio = new System.Windows.Forms.RadioButton();
      this.Offradio = new System.Windows.Forms.RadioButton();
      this.groupBox_Output = new System.Windows.Forms.GroupBox();
      this.OutWidhtUpDown = new System.Windows.Forms.NumericUpDown();
      this.OutDelayUpDown = new System.Windows.Forms.NumericUpDown();
      this.label_OutWidth = new System.Windows.Forms.Label();
      this.label_OutDelay = new System.Windows.Forms.Label();
      this.groupBox_OutEdge = new System.Windows.Forms.GroupBox();
      this.OutFallingradio = new System.Windows.Forms.RadioButton();
      this.OutRisingradio = new System.Windows.Forms.RadioButton();
      this.Kindcombox = new System.Windows.Forms.ComboBox();
      this.label_Kind = new System.Windows.Forms.Label();
      this.Portcombox = new System.Windows.Forms.ComboBox();
      this.label_Port = new System.Windows.Forms.Label();
      this.groupBox_Main = new System.Windows.Forms.GroupBox();
      this.LEDButton = new System.Windows.Forms.Button();
      this.PIButton = new System.Windows.Forms.Button();
      this.groupBox_DPC = new System.Windows.Forms.GroupBox();
      this.DpcHigh = new System.Windows.Forms.CheckBox();
      this.DpcOff = new System.Windows.Forms.CheckBox();
      this.DpcMedium = new System.Windows.Forms.CheckBox();
      this.DpcLow = new System.Windows.Forms.CheckBox();
      this.LGradio = new System.Windows.Forms.RadioButton();
      this.HDRradio = new System.Windows.Forms.RadioButton();
      this.HGradio = new System.Windows.Forms.RadioButton();
      this.groupBox_Temperature = new System.Windows.Forms.GroupBox();
      this.label_Current = new System.Windows.Forms.Label();
      this.label_CurrentT = new System.Windows.Forms.Label();
      this.FanCombox = new System.Windows.Forms.ComboBox();
      this.label_Fan = new System.Windows.Forms.Label();
      ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.picLOGO)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.picLOGOTU)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.trackBar_Offset)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.trackBar_Gain)).BeginInit();
      this.groupBox_Info.SuspendLayout();
      this.groupBox_Trigger.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.DelayUpDown)).BeginInit();
      this.groupBox_Edge.SuspendLayout();
      this.groupBox_Exposure.SuspendLayout();
      this.groupBox_HardWare.SuspendLayout();
      this.groupBox_Output.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.OutWidhtUpDown)).BeginInit();
      ((System.ComponentModel.ISupportInitialize)(this.OutDelayUpDown)).BeginInit();
      this.groupBox_OutEdge.SuspendLayout();
      this.groupBox_Main.SuspendLayout();
      this.groupBox_DPC.SuspendLayout();
      this.groupBox_Temperature.SuspendLayout();
      this.SuspendLayout();
      // 
      // cmdOK
      // 
      this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
      this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
      this.cmdOK.Location = new System.Drawing.Point(533, 462);
      this.cmdOK.Name = "cmdOK";
      this.cmdOK.Size = new System.Drawing.Size(59, 22);
      this.cmdOK.TabIndex = 0;
      this.cmdOK.Text = "OK";
      this.cmdOK.UseVisualStyleBackColor = true;
      this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
      // 
      // picASCOM
      // 
      this.picASCOM.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
      this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
      this.picASCOM.Image = global::ASCOM.CALRANOR.Properties.Resources.ASCOM;
      this.picASCOM.Location = new System.Drawing.Point(326, 8);
      this.picASCOM.Name = "picASCOM";
      this.picASCOM.Size = new System.Drawing.Size(48, 56);
      this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize;
      this.picASCOM.TabIndex = 3;
      this.picASCOM.TabStop = false;
      this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
      this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
      // 
      // ResCombox
      // 
      this.ResCombox.FormattingEnabled = true;
      this.ResCombox.Location = new System.Drawing.Point(79, 20);
      this.ResCombox.Name = "ResCombox";
      this.ResCombox.Size = new System.Drawing.Size(126, 20);
      this.ResCombox.TabIndex = 4;
      this.ResCombox.SelectedIndexChanged += new System.EventHandler(this.ResCombox_SelectedIndexChanged);
      // 
      // label_Res
      // 
      this.label_Res.AutoSize = true;
      this.label_Res.BackColor = System.Drawing.Color.Transparent;
      this.label_Res.ForeColor = System.Drawing.SystemColors.HighlightText;
      this.label_Res.Location = new System.Drawing.Point(6, 23);
      this.label_Res.Name = "label_Res";
      this.label_Res.Size = new System.Drawing.Size(71, 12);
      this.label_Res.TabIndex = 13;
      this.label_Res.Text = "Resolution:";
      // 
      // picLOGO
      // 
      this.picLOGO.Image = ((System.Drawing.Image)(resources.GetObject("picLOGO.Image")));
      this.picLOGO.Location = new System.Drawing.Point(378, 8);
      this.picLOGO.Name = "picLOGO";
      this.picLOGO.Size = new System.Drawing.Size(80, 80);
      this.picLOGO.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
      this.picLOGO.TabIndex = 20;
      this.picLOGO.TabStop = false;
      // 
      // picLOGOTU
      // 
      this.picLOGOTU.Cursor = System.Windows.Forms.Cursors.Hand;
      this.picLOGOTU.Image = ((System.Drawing.Image)(resources.GetObject("picLOGOTU.Image")));
      this.picLOGOTU.Location = new System.Drawing.Point(463, 8);
      this.picLOGOTU.Name = "picLOGOTU";
      this.picLOGOTU.Size = new System.Drawing.Size(100, 56);
      this.picLOGOTU.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
      this.picLOGOTU.TabIndex = 21;
      this.picLOGOTU.TabStop = false;
      this.picLOGOTU.Click += new System.EventHandler(this.picLOGOTU_Click);
      // 
      // textBox_Offset
      // 
      this.textBox_Offset.Enabled = false;
      this.textBox_Offset.Location = new System.Drawing.Point(192, 73);
      this.textBox_Offset.Name = "textBox_Offset";
      this.textBox_Offset.Size = new System.Drawing.Size(57, 21);
      this.textBox_Offset.TabIndex = 19;
      // 
      // trackBar_Offset
      // 
      this.trackBar_Offset.AutoSize = false;
      this.trackBar_Offset.BackColor = System.Drawing.Color.Black;
      this.trackBar_Offset.Location = new System.Drawing.Point(49, 73);
      this.trackBar_Offset.Name = "trackBar_Offset";
      this.trackBar_Offset.Size = new System.Drawing.Size(142, 25);
      this.trackBar_Offset.TabIndex = 18;
      this.trackBar_Offset.TickStyle = System.Windows.Forms.TickStyle.None;
      this.trackBar_Offset.Scroll += new System.EventHandler(this.trackBar_Offset_Scroll);
      // 
      // label_Offset
      // 
      this.label_Offset.AutoSize = true;
      this.label_Offset.BackColor = System.Drawing.Color.Transparent;
      this.label_Offset.ForeColor = System.Drawing.SystemColors.Control;
      this.label_Offset.Location = new System.Drawing.Point(7, 77);
      this.label_Offset.Name = "label_Offset";
      this.label_Offset.Size = new System.Drawing.Size(47, 12);
      this.label_Offset.TabIndex = 17;
      this.label_Offset.Text = "Offset:";
      // 
      // label_Gain
      // 
      this.label_Gain.AutoSize = true;
      this.label_Gain.BackColor = System.Drawing.Color.Transparent;
      this.label_Gain.ForeColor = System.Drawing.SystemColors.Control;
      this.label_Gain.Location = new System.Drawing.Point(19, 50);
      this.label_Gain.Name = "label_Gain";
      this.label_Gain.Size = new System.Drawing.Size(35, 12);
      this.label_Gain.TabIndex = 14;
      this.label_Gain.Text = "Gain:";
      // 
      // textBox_Gain
      // 
      this.textBox_Gain.Enabled = false;
      this.textBox_Gain.Location = new System.Drawing.Point(192, 46);
      this.textBox_Gain.Name = "textBox_Gain";
      this.textBox_Gain.Size = new System.Drawing.Size(57, 21);
      this.textBox_Gain.TabIndex = 16;
      // 
      // trackBar_Gain
      // 
      this.trackBar_Gain.AutoSize = false;
      this.trackBar_Gain.BackColor = System.Drawing.Color.Black;
      this.trackBar_Gain.Location = new System.Drawing.Point(49, 46);
      this.trackBar_Gain.Name = "trackBar_Gain";
      this.trackBar_Gain.Size = new System.Drawing.Size(142, 25);
      this.trackBar_Gain.TabIndex = 15;
      this.trackBar_Gain.TickStyle = System.Windows.Forms.TickStyle.None;
      this.trackBar_Gain.Scroll += new System.EventHandler(this.trackBar_Gain_Scroll);
      // 
      // groupBox_Info
      // 
      this.groupBox_Info.BackColor = System.Drawing.Color.Transparent;
      this.groupBox_Info.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
      this.groupBox_Info.Controls.Add(this.Label_ASCOM);
      this.groupBox_Info.Controls.Add(this.label_AS);
      this.groupBox_Info.Controls.Add(this.Label_SDKN);
      this.groupBox_Info.Controls.Add(this.label_SDK);
      this.groupBox_Info.Controls.Add(this.Label_Type);
      this.groupBox_Info.Controls.Add(this.Label_FSN);
      this.groupBox_Info.Controls.Add(this.label_Driver);
      this.groupBox_Info.Controls.Add(this.label_FW);
      this.groupBox_Info.Controls.Add(this.label_SN);
      this.groupBox_Info.Controls.Add(this.Label_SNumber);
      this.groupBox_Info.Controls.Add(this.CamCombox);
      this.groupBox_Info.Controls.Add(this.label_Camera);
      this.groupBox_Info.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
      this.groupBox_Info.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
      this.groupBox_Info.ForeColor = System.Drawing.SystemColors.HighlightText;
      this.groupBox_Info.Location = new System.Drawing.Point(23, 13);
      this.groupBox_Info.Name = "groupBox_Info";
      this.groupBox_Info.Size = new System.Drawing.Size(265, 178);
      this.groupBox_Info.TabIndex = 22;
      this.groupBox_Info.TabStop = false;
      this.groupBox_Info.Text = "Camera Information";
      // 
      // Label_ASCOM
      // 
      this.Label_ASCOM.AutoSize = true;
      this.Label_ASCOM.Location = new System.Drawing.Point(143, 147);
      this.Label_ASCOM.Name = "Label_ASCOM";
      this.Label_ASCOM.Size = new System.Drawing.Size(47, 12);
      this.Label_ASCOM.TabIndex = 20;
      this.Label_ASCOM.Tag = "";
      this.Label_ASCOM.Text = "1.0.0.0";
      // 
      // label_AS
      // 
      this.label_AS.AutoSize = true;
      this.label_AS.Location = new System.Drawing.Point(9, 146);
      this.label_AS.Name = "label_AS";
      this.label_AS.Size = new System.Drawing.Size(125, 12);
      this.label_AS.TabIndex = 19;
      this.label_AS.Text = "Ascom Driver Version";
      // 
      // Label_SDKN
      // 
      this.Label_SDKN.AutoSize = true;
      this.Label_SDKN.Location = new System.Drawing.Point(143, 121);
      this.Label_SDKN.Name = "Label_SDKN";
      this.Label_SDKN.Size = new System.Drawing.Size(41, 12);
      this.Label_SDKN.TabIndex = 18;
      this.Label_SDKN.Tag = "";
      this.Label_SDKN.Text = "label4";
      // 
      // label_SDK
      // 
      this.label_SDK.AutoSize = true;
      this.label_SDK.Location = new System.Drawing.Point(9, 120);
      this.label_SDK.Name = "label_SDK";
      this.label_SDK.Size = new System.Drawing.Size(89, 12);
      this.label_SDK.TabIndex = 17;
      this.label_SDK.Text = "SDK Serial No.";
      // 
      // Label_Type
      // 
      this.Label_Type.AutoSize = true;
      this.Label_Type.Location = new System.Drawing.Point(142, 103);
      this.Label_Type.Name = "Label_Type";
      this.Label_Type.Size = new System.Drawing.Size(41, 12);
      this.Label_Type.TabIndex = 16;
      this.Label_Type.Tag = "";
      this.Label_Type.Text = "label3";
      // 
      // Label_FSN
      // 
      this.Label_FSN.AutoSize = true;
      this.Label_FSN.Location = new System.Drawing.Point(142, 73);
      this.Label_FSN.Name = "Label_FSN";
      this.Label_FSN.Size = new System.Drawing.Size(41, 12);
      this.Label_FSN.TabIndex = 14;
      this.Label_FSN.Tag = "";
      this.Label_FSN.Text = "label2";
      // 
      // label_Driver
      // 
      this.label_Driver.AutoSize = true;
      this.label_Driver.Location = new System.Drawing.Point(9, 100);
      this.label_Driver.Name = "label_Driver";
      this.label_Driver.Size = new System.Drawing.Size(23, 12);
      this.label_Driver.TabIndex = 13;
      this.label_Driver.Text = "USB";
      // 
      // label_FW
      // 
      this.label_FW.AutoSize = true;
      this.label_FW.Location = new System.Drawing.Point(9, 72);
      this.label_FW.Name = "label_FW";
      this.label_FW.Size = new System.Drawing.Size(119, 12);
      this.label_FW.TabIndex = 12;
      this.label_FW.Text = "Firmwire Serial No.";
      // 
      // label_SN
      // 
      this.label_SN.AutoSize = true;
      this.label_SN.Location = new System.Drawing.Point(9, 51);
      this.label_SN.Name = "label_SN";
      this.label_SN.Size = new System.Drawing.Size(17, 12);
      this.label_SN.TabIndex = 11;
      this.label_SN.Text = "SN";
      // 
      // Label_SNumber
      // 
      this.Label_SNumber.AutoSize = true;
      this.Label_SNumber.Location = new System.Drawing.Point(142, 53);
      this.Label_SNumber.Name = "Label_SNumber";
      this.Label_SNumber.Size = new System.Drawing.Size(41, 12);
      this.Label_SNumber.TabIndex = 15;
      this.Label_SNumber.Text = "label1";
      // 
      // CamCombox
      // 
      this.CamCombox.FormattingEnabled = true;
      this.CamCombox.Location = new System.Drawing.Point(73, 17);
      this.CamCombox.Name = "CamCombox";
      this.CamCombox.Size = new System.Drawing.Size(141, 20);
      this.CamCombox.TabIndex = 2;
      this.CamCombox.SelectedIndexChanged += new System.EventHandler(this.CamCombox_SelectedIndexChanged);
      // 
      // label_Camera
      // 
      this.label_Camera.AutoSize = true;
      this.label_Camera.BackColor = System.Drawing.Color.Transparent;
      this.label_Camera.ForeColor = System.Drawing.SystemColors.HighlightText;
      this.label_Camera.Location = new System.Drawing.Point(7, 19);
      this.label_Camera.Name = "label_Camera";
      this.label_Camera.Size = new System.Drawing.Size(41, 12);
      this.label_Camera.TabIndex = 3;
      this.label_Camera.Text = "Camera";
      // 
      // groupBox_Trigger
      // 
      this.groupBox_Trigger.BackColor = System.Drawing.Color.Transparent;
      this.groupBox_Trigger.Controls.Add(this.DelayUpDown);
      this.groupBox_Trigger.Controls.Add(this.Applybutton);
      this.groupBox_Trigger.Controls.Add(this.label_TriDelay);
      this.groupBox_Trigger.Controls.Add(this.groupBox_Edge);
      this.groupBox_Trigger.Controls.Add(this.groupBox_Exposure);
      this.groupBox_Trigger.Controls.Add(this.groupBox_HardWare);
      this.groupBox_Trigger.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
      this.groupBox_Trigger.ForeColor = System.Drawing.SystemColors.HighlightText;
      this.groupBox_Trigger.Location = new System.Drawing.Point(305, 92);
      this.groupBox_Trigger.Name = "groupBox_Trigger";
      this.groupBox_Trigger.Size = new System.Drawing.Size(286, 194);
      this.groupBox_Trigger.TabIndex = 23;
      this.groupBox_Trigger.TabStop = false;
      this.groupBox_Trigger.Text = "Trigger";
      // 
      // DelayUpDown
      // 
      this.DelayUpDown.BorderStyle = System.Windows.Forms.BorderStyle.None;
      this.DelayUpDown.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
      this.DelayUpDown.Location = new System.Drawing.Point(79, 136);
      this.DelayUpDown.Maximum = new decimal(new int[] {
      10000000,
      0,
      0,
      0});
      this.DelayUpDown.Name = "DelayUpDown";
      this.DelayUpDown.Size = new System.Drawing.Size(105, 17);
      this.DelayUpDown.TabIndex = 88;
      this.DelayUpDown.ValueChanged += new System.EventHandler(this.DelayUpDown_ValueChanged);
      // 
      // Applybutton
      // 
      this.Applybutton.BackColor = System.Drawing.SystemColors.Control;
      this.Applybutton.ForeColor = System.Drawing.SystemColors.ControlText;
      this.Applybutton.Location = new System.Drawing.Point(7, 165);
      this.Applybutton.Name = "Applybutton";
      this.Applybutton.Size = new System.Drawing.Size(54, 23);
      this.Applybutton.TabIndex = 87;
      this.Applybutton.Text = "Apply";
      this.Applybutton.UseVisualStyleBackColor = false;
      this.Applybutton.Click += new System.EventHandler(this.Applybutton_Click);
      // 
      // label_TriDelay
      // 
      this.label_TriDelay.AutoSize = true;
      this.label_TriDelay.Location = new System.Drawing.Point(10, 139);
      this.label_TriDelay.Name = "label_TriDelay";
      this.label_TriDelay.Size = new System.Drawing.Size(71, 12);
      this.label_TriDelay.TabIndex = 84;
      this.label_TriDelay.Text = "Delay(μs):";
      // 
      // groupBox_Edge
      // 
      this.groupBox_Edge.Controls.Add(this.Fallingradio);
      this.groupBox_Edge.Controls.Add(this.Risingradio);
      this.groupBox_Edge.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupBox_Edge.ForeColor = System.Drawing.SystemColors.Control;
      this.groupBox_Edge.Location = new System.Drawing.Point(140, 73);
      this.groupBox_Edge.Name = "groupBox_Edge";
      this.groupBox_Edge.Size = new System.Drawing.Size(140, 47);
      this.groupBox_Edge.TabIndex = 80;
      this.groupBox_Edge.TabStop = false;
      this.groupBox_Edge.Text = "Edge";
      // 
      // Fallingradio
      // 
      this.Fallingradio.AutoSize = true;
      this.Fallingradio.Location = new System.Drawing.Point(75, 20);
      this.Fallingradio.Name = "Fallingradio";
      this.Fallingradio.Size = new System.Drawing.Size(65, 16);
      this.Fallingradio.TabIndex = 5;
      this.Fallingradio.TabStop = true;
      this.Fallingradio.Text = "Falling";
      this.Fallingradio.UseVisualStyleBackColor = true;
      this.Fallingradio.CheckedChanged += new System.EventHandler(this.Fallingradio_CheckedChanged);
      // 
      // Risingradio
      // 
      this.Risingradio.AutoSize = true;
      this.Risingradio.Location = new System.Drawing.Point(8, 20);
      this.Risingradio.Name = "Risingradio";
      this.Risingradio.Size = new System.Drawing.Size(59, 16);
      this.Risingradio.TabIndex = 6;
      this.Risingradio.TabStop = true;
      this.Risingradio.Text = "Rising";
      this.Risingradio.UseVisualStyleBackColor = true;
      this.Risingradio.CheckedChanged += new System.EventHandler(this.Risingradio_CheckedChanged);
      // 
      // groupBox_Exposure
      // 
      this.groupBox_Exposure.Controls.Add(this.Timedradio);
      this.groupBox_Exposure.Controls.Add(this.Widthradio);
      this.groupBox_Exposure.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupBox_Exposure.ForeColor = System.Drawing.SystemColors.Control;
      this.groupBox_Exposure.Location = new System.Drawing.Point(139, 16);
      this.groupBox_Exposure.Name = "groupBox_Exposure";
      this.groupBox_Exposure.Size = new System.Drawing.Size(141, 47);
      this.groupBox_Exposure.TabIndex = 79;
      this.groupBox_Exposure.TabStop = false;
      this.groupBox_Exposure.Text = "Exposure";
      // 
      // Timedradio
      // 
      this.Timedradio.AutoSize = true;
      this.Timedradio.Location = new System.Drawing.Point(9, 21);
      this.Timedradio.Name = "Timedradio";
      this.Timedradio.Size = new System.Drawing.Size(53, 16);
      this.Timedradio.TabIndex = 4;
      this.Timedradio.TabStop = true;
      this.Timedradio.Text = "Timed";
      this.Timedradio.UseVisualStyleBackColor = true;
      this.Timedradio.CheckedChanged += new System.EventHandler(this.Timedradio_CheckedChanged);
      // 
      // Widthradio
      // 
      this.Widthradio.AutoSize = true;
      this.Widthradio.Location = new System.Drawing.Point(78, 21);
      this.Widthradio.Name = "Widthradio";
      this.Widthradio.Size = new System.Drawing.Size(53, 16);
      this.Widthradio.TabIndex = 3;
      this.Widthradio.TabStop = true;
      this.Widthradio.Text = "Width";
      this.Widthradio.UseVisualStyleBackColor = true;
      this.Widthradio.CheckedChanged += new System.EventHandler(this.Widthradio_CheckedChanged);
      // 
      // groupBox_HardWare
      // 
      this.groupBox_HardWare.Controls.Add(this.Gloabalradio);
      this.groupBox_HardWare.Controls.Add(this.SHNradio);
      this.groupBox_HardWare.Controls.Add(this.Standardradio);
      this.groupBox_HardWare.Controls.Add(this.Offradio);
      this.groupBox_HardWare.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupBox_HardWare.ForeColor = System.Drawing.SystemColors.Control;
      this.groupBox_HardWare.Location = new System.Drawing.Point(6, 16);
      this.groupBox_HardWare.Name = "groupBox_HardWare";
      this.groupBox_HardWare.Size = new System.Drawing.Size(128, 114);
      this.groupBox_HardWare.TabIndex = 78;
      this.groupBox_HardWare.TabStop = false;
      this.groupBox_HardWare.Text = "HardWare";
      // 
      // Gloabalradio
      // 
      this.Gloabalradio.AutoSize = true;
      this.Gloabalradio.Location = new System.Drawing.Point(14, 88);
      this.Gloabalradio.Name = "Gloabalradio";
      this.Gloabalradio.Size = new System.Drawing.Size(59, 16);
      this.Gloabalradio.TabIndex = 4;
      this.Gloabalradio.TabStop = true;
      this.Gloabalradio.Text = "Global";
      this.Gloabalradio.UseVisualStyleBackColor = true;
      this.Gloabalradio.CheckedChanged += new System.EventHandler(this.Gloabalradio_CheckedChanged);
      // 
      // SHNradio
      // 
      this.SHNradio.AutoSize = true;
      this.SHNradio.Location = new System.Drawing.Point(14, 66);
      this.SHNradio.Name = "SHNradio";
      this.SHNradio.Size = new System.Drawing.Size(113, 16);
      this.SHNradio.TabIndex = 2;
      this.SHNradio.TabStop = true;
      this.SHNradio.Text = "Synchronization";
      this.SHNradio.UseVisualStyleBackColor = true;
      this.SHNradio.CheckedChanged += new System.EventHandler(this.SHNradio_CheckedChanged);
      // 
      // Standardradio
      // 
      this.Standardradio.AutoSize = true;
      this.Standardradio.Location = new System.Drawing.Point(14, 43);
      this.Standardradio.Name = "Standardradio";
      this.Standardradio.Size = new System.Drawing.Size(71, 16);
      this.Standardradio.TabIndex = 1;
      this.Standardradio.TabStop = true;
      this.Standardradio.Text = "Standard";
      this.Standardradio.UseVisualStyleBackColor = true;
      this.Standardradio.CheckedChanged += new System.EventHandler(this.Standardradio_CheckedChanged);
      // 
      // Offradio
      // 
      this.Offradio.AutoSize = true;
      this.Offradio.Location = new System.Drawing.Point(14, 20);
      this.Offradio.Name = "Offradio";
      this.Offradio.Size = new System.Drawing.Size(41, 16);
      this.Offradio.TabIndex = 0;
      this.Offradio.TabStop = true;
      this.Offradio.Text = "Off";
      this.Offradio.UseVisualStyleBackColor = true;
      this.Offradio.CheckedChanged += new System.EventHandler(this.Offradio_CheckedChanged);
      // 
      // groupBox_Output
      // 
      this.groupBox_Output.BackColor = System.Drawing.Color.Transparent;
      this.groupBox_Output.BackgroundImageLayout = System.Windows.Forms.ImageLayout.None;
      this.groupBox_Output.Controls.Add(this.OutWidhtUpDown);
      this.groupBox_Output.Controls.Add(this.OutDelayUpDown);
      this.groupBox_Output.Controls.Add(this.label_OutWidth);
      this.groupBox_Output.Controls.Add(this.label_OutDelay);
      this.groupBox_Output.Controls.Add(this.groupBox_OutEdge);
      this.groupBox_Output.Controls.Add(this.Kindcombox);
      this.groupBox_Output.Controls.Add(this.label_Kind);
      this.groupBox_Output.Controls.Add(this.Portcombox);
      this.groupBox_Output.Controls.Add(this.label_Port);
      this.groupBox_Output.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
      this.groupBox_Output.ForeColor = System.Drawing.SystemColors.HighlightText;
      this.groupBox_Output.Location = new System.Drawing.Point(307, 296);
      this.groupBox_Output.Name = "groupBox_Output";
      this.groupBox_Output.Size = new System.Drawing.Size(284, 157);
      this.groupBox_Output.TabIndex = 24;
      this.groupBox_Output.TabStop = false;
      this.groupBox_Output.Text = "Output Trigger";
      // 
      // OutWidhtUpDown
      // 
      this.OutWidhtUpDown.AutoSize = true;
      this.OutWidhtUpDown.BorderStyle = System.Windows.Forms.BorderStyle.None;
      this.OutWidhtUpDown.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
      this.OutWidhtUpDown.Location = new System.Drawing.Point(77, 129);
      this.OutWidhtUpDown.Maximum = new decimal(new int[] {
      10000000,
      0,
      0,
      0});
      this.OutWidhtUpDown.Minimum = new decimal(new int[] {
      1,
      0,
      0,
      0});
      this.OutWidhtUpDown.Name = "OutWidhtUpDown";
      this.OutWidhtUpDown.Size = new System.Drawing.Size(102, 17);
      this.OutWidhtUpDown.TabIndex = 92;
      this.OutWidhtUpDown.Value = new decimal(new int[] {
      1,
      0,
      0,
      0});
      this.OutWidhtUpDown.ValueChanged += new System.EventHandler(this.OutWidhtUpDown_ValueChanged);
      // 
      // OutDelayUpDown
      // 
      this.OutDelayUpDown.AutoSize = true;
      this.OutDelayUpDown.BorderStyle = System.Windows.Forms.BorderStyle.None;
      this.OutDelayUpDown.Font = new System.Drawing.Font("宋体", 9F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
      this.OutDelayUpDown.Location = new System.Drawing.Point(77, 102);
      this.OutDelayUpDown.Maximum = new decimal(new int[] {
      10000000,
      0,
      0,
      0});
      this.OutDelayUpDown.Name = "OutDelayUpDown";
      this.OutDelayUpDown.Size = new System.Drawing.Size(102, 17);
      this.OutDelayUpDown.TabIndex = 91;
      this.OutDelayUpDown.ValueChanged += new System.EventHandler(this.OutDelayUpDown_ValueChanged);
      // 
      // label_OutWidth
      // 
      this.label_OutWidth.AutoSize = true;
      this.label_OutWidth.Location = new System.Drawing.Point(8, 130);
      this.label_OutWidth.Name = "label_OutWidth";
      this.label_OutWidth.Size = new System.Drawing.Size(71, 12);
      this.label_OutWidth.TabIndex = 90;
      this.label_OutWidth.Text = "Width(μs):";
      // 
      // label_OutDelay
      // 
      this.label_OutDelay.AutoSize = true;
      this.label_OutDelay.Location = new System.Drawing.Point(7, 105);
      this.label_OutDelay.Name = "label_OutDelay";
      this.label_OutDelay.Size = new System.Drawing.Size(71, 12);
      this.label_OutDelay.TabIndex = 87;
      this.label_OutDelay.Text = "Delay(μs):";
      // 
      // groupBox_OutEdge
      // 
      this.groupBox_OutEdge.Controls.Add(this.OutFallingradio);
      this.groupBox_OutEdge.Controls.Add(this.OutRisingradio);
      this.groupBox_OutEdge.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
      this.groupBox_OutEdge.ForeColor = System.Drawing.SystemColors.Control;
      this.groupBox_OutEdge.Location = new System.Drawing.Point(10, 47);
      this.groupBox_OutEdge.Name = "groupBox_OutEdge";
      this.groupBox_OutEdge.Size = new System.Drawing.Size(140, 49);
      this.groupBox_OutEdge.TabIndex = 81;
      this.groupBox_OutEdge.TabStop = false;
      this.groupBox_OutEdge.Text = "Edge";
      // 
      // OutFallingradio
      // 
      this.OutFallingradio.AutoSize = true;
      this.OutFallingradio.Location = new System.Drawing.Point(75, 20);
      this.OutFallingradio.Name = "OutFallingradio";
      this.OutFallingradio.Size = new System.Drawing.Size(65, 16);
      this.OutFallingradio.TabIndex = 5;
      this.OutFallingradio.TabStop = true;
      this.OutFallingradio.Text = "Falling";
      this.OutFallingradio.UseVisualStyleBackColor = true;
      this.OutFallingradio.CheckedChanged += new System.EventHandler(this.OutFallingradio_CheckedChanged);
      // 
      // OutRisingradio
      // 
      this.OutRisingradio.AutoSize = true;
      this.OutRisingradio.Location = new System.Drawing.Point(8, 20);
      this.OutRisingradio.Name = "OutRisingradio";
      this.OutRisingradio.Size = new System.Drawing.Size(59, 16);
      this.OutRisingradio.TabIndex = 6;
      this.OutRisingradio.TabStop = true;
      this.OutRisingradio.Text = "Rising";
      this.OutRisingradio.UseVisualStyleBackColor = true;
      this.OutRisingradio.CheckedChanged += new System.EventHandler(this.OutRisingradio_CheckedChanged);
      // 
      // Kindcombox
      // 
      this.Kindcombox.FormattingEnabled = true;
      this.Kindcombox.Location = new System.Drawing.Point(156, 23);
      this.Kindcombox.Name = "Kindcombox";
      this.Kindcombox.Size = new System.Drawing.Size(122, 20);
      this.Kindcombox.TabIndex = 16;
      this.Kindcombox.SelectedIndexChanged += new System.EventHandler(this.Kindcombox_SelectedIndexChanged);
      // 
      // label_Kind
      // 
      this.label_Kind.AutoSize = true;
      this.label_Kind.BackColor = System.Drawing.Color.Transparent;
      this.label_Kind.ForeColor = System.Drawing.SystemColors.Control;
      this.label_Kind.Location = new System.Drawing.Point(122, 26);
      this.label_Kind.Name = "label_Kind";
      this.label_Kind.Size = new System.Drawing.Size(35, 12);
      this.label_Kind.TabIndex = 17;
      this.label_Kind.Text = "Kind:";
      // 
      // Portcombox
      // 
      this.Portcombox.FormattingEnabled = true;
      this.Portcombox.Location = new System.Drawing.Point(44, 21);
      this.Portcombox.Name = "Portcombox";
      this.Portcombox.Size = new System.Drawing.Size(72, 20);
      this.Portcombox.TabIndex = 14;
      this.Portcombox.SelectedIndexChanged += new System.EventHandler(this.Portcombox_SelectedIndexChanged);
      // 
      // label_Port
      // 
      this.label_Port.AutoSize = true;
      this.label_Port.BackColor = System.Drawing.Color.Transparent;
      this.label_Port.ForeColor = System.Drawing.SystemColors.Control;
      this.label_Port.Location = new System.Drawing.Point(8, 24);
      this.label_Port.Name = "label_Port";
      this.label_Port.Size = new System.Drawing.Size(35, 12);
      this.label_Port.TabIndex = 15;
      this.label_Port.Text = "Port:";
      // 
      // groupBox_Main
      // 
      this.groupBox_Main.BackColor = System.Drawing.Color.Transparent;
      this.groupBox_Main.Controls.Add(this.LEDButton);
      this.groupBox_Main.Controls.Add(this.PIButton);
      this.groupBox_Main.Controls.Add(this.groupBox_DPC);
      this.groupBox_Main.Controls.Add(this.LGradio);
      this.groupBox_Main.Controls.Add(this.HDRradio);
      this.groupBox_Main.Controls.Add(this.HGradio);
      this.groupBox_Main.Controls.Add(this.textBox_Offset);
      this.groupBox_Main.Controls.Add(this.ResCombox);
      this.groupBox_Main.Controls.Add(this.trackBar_Offset);
      this.groupBox_Main.Controls.Add(this.label_Offset);
      this.groupBox_Main.Controls.Add(this.label_Res);
      this.groupBox_Main.Controls.Add(this.trackBar_Gain);
      this.groupBox_Main.Controls.Add(this.textBox_Gain);
      this.groupBox_Main.Controls.Add(this.label_Gain);
      this.groupBox_Main.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
      this.groupBox_Main.ForeColor = System.Drawing.SystemColors.ControlLightLight;
      this.groupBox_Main.Location = new System.Drawing.Point(23, 197);
      this.groupBox_Main.Name = "groupBox_Main";
      this.groupBox_Main.Size = new System.Drawing.Size(265, 155);
      this.groupBox_Main.TabIndex = 25;
      this.groupBox_Main.TabStop = false;
      this.groupBox_Main.Text = "Main Control";
      // 
      // LEDButton
      // 
      this.LEDButton.BackColor = System.Drawing.SystemColors.Control;
      this.LEDButton.ForeColor = System.Drawing.SystemColors.ControlText;
      this.LEDButton.Location = new System.Drawing.Point(114, 71);
      this.LEDButton.Name = "LEDButton";
      this.LEDButton.Size = new System.Drawing.Size(75, 23);
      this.LEDButton.TabIndex = 50;
      this.LEDButton.Text = "LED Off";
      this.LEDButton.UseVisualStyleBackColor = false;
      this.LEDButton.Click += new System.EventHandler(this.LEDButton_Click);
      // 
      // PIButton
      // 
      this.PIButton.BackColor = System.Drawing.SystemColors.Control;
      this.PIButton.ForeColor = System.Drawing.SystemColors.ControlText;
      this.PIButton.Location = new System.Drawing.Point(19, 71);
      this.PIButton.Name = "PIButton";
      this.PIButton.Size = new System.Drawing.Size(75, 23);
      this.PIButton.TabIndex = 49;
      this.PIButton.Text = "PI Off";
      this.PIButton.UseVisualStyleBackColor = false;
      this.PIButton.Click += new System.EventHandler(this.PIButton_Click);
      // 
      // groupBox_DPC
      // 
      this.groupBox_DPC.BackColor = System.Drawing.Color.Transparent;
      this.groupBox_DPC.Controls.Add(this.DpcHigh);
      this.groupBox_DPC.Controls.Add(this.DpcOff);
      this.groupBox_DPC.Controls.Add(this.DpcMedium);
      this.groupBox_DPC.Controls.Add(this.DpcLow);
      this.groupBox_DPC.ForeColor = System.Drawing.SystemColors.Control;
      this.groupBox_DPC.Location = new System.Drawing.Point(11, 100);
      this.groupBox_DPC.Name = "groupBox_DPC";
      this.groupBox_DPC.Size = new System.Drawing.Size(244, 49);
      this.groupBox_DPC.TabIndex = 27;
      this.groupBox_DPC.TabStop = false;
      this.groupBox_DPC.Text = "Defect Pixel Correction";
      // 
      // DpcHigh
      // 
      this.DpcHigh.AutoSize = true;
      this.DpcHigh.Location = new System.Drawing.Point(189, 20);
      this.DpcHigh.Name = "DpcHigh";
      this.DpcHigh.Size = new System.Drawing.Size(48, 16);
      this.DpcHigh.TabIndex = 30;
      this.DpcHigh.Text = "High";
      this.DpcHigh.UseVisualStyleBackColor = true;
      this.DpcHigh.CheckedChanged += new System.EventHandler(this.DpcHigh_CheckedChanged);
      // 
      // DpcOff
      // 
      this.DpcOff.AutoSize = true;
      this.DpcOff.Location = new System.Drawing.Point(10, 20);
      this.DpcOff.Name = "DpcOff";
      this.DpcOff.Size = new System.Drawing.Size(42, 16);
      this.DpcOff.TabIndex = 27;
      this.DpcOff.Text = "Off";
      this.DpcOff.UseVisualStyleBackColor = true;
      this.DpcOff.CheckedChanged += new System.EventHandler(this.DpcOff_CheckedChanged);
      // 
      // DpcMedium
      // 
      this.DpcMedium.AutoSize = true;
      this.DpcMedium.Location = new System.Drawing.Point(120, 19);
      this.DpcMedium.Name = "DpcMedium";
      this.DpcMedium.Size = new System.Drawing.Size(60, 16);
      this.DpcMedium.TabIndex = 29;
      this.DpcMedium.Text = "Medium";
      this.DpcMedium.UseVisualStyleBackColor = true;
      this.DpcMedium.CheckedChanged += new System.EventHandler(this.DpcMedium_CheckedChanged);
      // 
      // DpcLow
      // 
      this.DpcLow.AutoSize = true;
      this.DpcLow.Location = new System.Drawing.Point(65, 19);
      this.DpcLow.Name = "DpcLow";
      this.DpcLow.Size = new System.Drawing.Size(42, 16);
      this.DpcLow.TabIndex = 28;
      this.DpcLow.Text = "Low";
      this.DpcLow.UseVisualStyleBackColor = true;
      this.DpcLow.CheckedChanged += new System.EventHandler(this.DpcLow_CheckedChanged);
      // 
      // LGradio
      // 
      this.LGradio.AutoSize = true;
      this.LGradio.Location = new System.Drawing.Point(181, 49);
      this.LGradio.Name = "LGradio";
      this.LGradio.Size = new System.Drawing.Size(71, 16);
      this.LGradio.TabIndex = 48;
      this.LGradio.TabStop = true;
      this.LGradio.Tag = "LG_RADIO";
      this.LGradio.Text = "Low Gain";
      this.LGradio.UseVisualStyleBackColor = true;
      this.LGradio.CheckedChanged += new System.EventHandler(this.LGradio_CheckedChanged);
      // 
      // HDRradio
      // 
      this.HDRradio.AutoSize = true;
      this.HDRradio.Location = new System.Drawing.Point(54, 49);
      this.HDRradio.Name = "HDRradio";
      this.HDRradio.Size = new System.Drawing.Size(41, 16);
      this.HDRradio.TabIndex = 46;
      this.HDRradio.TabStop = true;
      this.HDRradio.Tag = "HDG_RADIO";
      this.HDRradio.Text = "HDR";
      this.HDRradio.UseVisualStyleBackColor = true;
      this.HDRradio.CheckedChanged += new System.EventHandler(this.HDRradio_CheckedChanged);
      // 
      // HGradio
      // 
      this.HGradio.AutoSize = true;
      this.HGradio.Location = new System.Drawing.Point(100, 49);
      this.HGradio.Name = "HGradio";
      this.HGradio.Size = new System.Drawing.Size(77, 16);
      this.HGradio.TabIndex = 47;
      this.HGradio.TabStop = true;
      this.HGradio.Tag = "HG_RADIO";
      this.HGradio.Text = "High Gain";
      this.HGradio.UseVisualStyleBackColor = true;
      this.HGradio.CheckedChanged += new System.EventHandler(this.HGradio_CheckedChanged);
      // 
      // groupBox_Temperature
      // 
      this.groupBox_Temperature.BackColor = System.Drawing.Color.Transparent;
      this.groupBox_Temperature.Controls.Add(this.label_Current);
      this.groupBox_Temperature.Controls.Add(this.label_CurrentT);
      this.groupBox_Temperature.Controls.Add(this.FanCombox);
      this.groupBox_Temperature.Controls.Add(this.label_Fan);
      this.groupBox_Temperature.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
      this.groupBox_Temperature.ForeColor = System.Drawing.SystemColors.HighlightText;
      this.groupBox_Temperature.Location = new System.Drawing.Point(23, 358);
      this.groupBox_Temperature.Name = "groupBox_Temperature";
      this.groupBox_Temperature.Size = new System.Drawing.Size(265, 96);
      this.groupBox_Temperature.TabIndex = 26;
      this.groupBox_Temperature.TabStop = false;
      this.groupBox_Temperature.Text = "Temperature Control";
      // 
      // label_Current
      // 
      this.label_Current.AutoSize = true;
      this.label_Current.BackColor = System.Drawing.Color.Transparent;
      this.label_Current.ForeColor = System.Drawing.SystemColors.Control;
      this.label_Current.Location = new System.Drawing.Point(81, 52);
      this.label_Current.Name = "label_Current";
      this.label_Current.Size = new System.Drawing.Size(11, 12);
      this.label_Current.TabIndex = 17;
      this.label_Current.Text = "0";
      // 
      // label_CurrentT
      // 
      this.label_CurrentT.AutoSize = true;
      this.label_CurrentT.BackColor = System.Drawing.Color.Transparent;
      this.label_CurrentT.ForeColor = System.Drawing.SystemColors.Control;
      this.label_CurrentT.Location = new System.Drawing.Point(20, 52);
      this.label_CurrentT.Name = "label_CurrentT";
      this.label_CurrentT.Size = new System.Drawing.Size(53, 12);
      this.label_CurrentT.TabIndex = 16;
      this.label_CurrentT.Text = "Current:";
      // 
      // FanCombox
      // 
      this.FanCombox.FormattingEnabled = true;
      this.FanCombox.Location = new System.Drawing.Point(82, 19);
      this.FanCombox.Name = "FanCombox";
      this.FanCombox.Size = new System.Drawing.Size(126, 20);
      this.FanCombox.TabIndex = 14;
      this.FanCombox.SelectedIndexChanged += new System.EventHandler(this.FanCombox_SelectedIndexChanged);
      // 
      // label_Fan
      // 
      this.label_Fan.AutoSize = true;
      this.label_Fan.BackColor = System.Drawing.Color.Transparent;
      this.label_Fan.ForeColor = System.Drawing.SystemColors.Control;
      this.label_Fan.Location = new System.Drawing.Point(9, 22);
      this.label_Fan.Name = "label_Fan";
      this.label_Fan.Size = new System.Drawing.Size(65, 12);
      this.label_Fan.TabIndex = 15;
      this.label_Fan.Text = "Fan Speed:";
      // 
      // SetupDialogForm
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.AutoValidate = System.Windows.Forms.AutoValidate.EnablePreventFocusChange;
      this.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("$this.BackgroundImage")));
      this.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
      this.ClientSize = new System.Drawing.Size(602, 496);
      this.Controls.Add(this.groupBox_Temperature);
      this.Controls.Add(this.groupBox_Main);
      this.Controls.Add(this.groupBox_Output);
      this.Controls.Add(this.groupBox_Trigger);
      this.Controls.Add(this.groupBox_Info);
      this.Controls.Add(this.picLOGO);
      this.Controls.Add(this.picLOGOTU);
      this.Controls.Add(this.picASCOM);
      this.Controls.Add(this.cmdOK);
      this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
      this.MaximizeBox = false;
      this.MinimizeBox = false;
      this.Name = "SetupDialogForm";
      this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
      this.Text = "CALRANOR CAMERA SETUP";
      this.FormClosed += new System.Windows.Forms.FormClosedEventHandler(this.TUCam_FormClosed);
      this.KeyDown += new System.Windows.Forms.KeyEventHandler(this.SetupDialogForm_KeyDown);
      ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.picLOGO)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.picLOGOTU)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.trackBar_Offset)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.trackBar_Gain)).EndInit();
      this.groupBox_Info.ResumeLayout(false);
      this.groupBox_Info.PerformLayout();
      this.groupBox_Trigger.ResumeLayout(false);
      this.groupBox_Trigger.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.DelayUpDown)).EndInit();
      this.groupBox_Edge.ResumeLayout(false);
      this.groupBox_Edge.PerformLayout();
      this.groupBox_Exposure.ResumeLayout(false);
      this.groupBox_Exposure.PerformLayout();
      this.groupBox_HardWare.ResumeLayout(false);
      this.groupBox_HardWare.PerformLayout();
      this.groupBox_Output.ResumeLayout(false);
      this.groupBox_Output.PerformLayout();
      ((System.ComponentModel.ISupportInitialize)(this.OutWidhtUpDown)).EndInit();
      ((System.ComponentModel.ISupportInitialize)(this.OutDelayUpDown)).EndInit();
      this.groupBox_OutEdge.ResumeLayout(false);
      this.groupBox_OutEdge.PerformLayout();
      this.groupBox_Main.ResumeLayout(false);
      this.groupBox_Main.PerformLayout();
      this.groupBox_DPC.ResumeLayout(false);
      this.groupBox_DPC.PerformLayout();
      this.groupBox_Temperature.ResumeLayout(false);
      this.groupBox_Temperature.PerformLayout();
      this.ResumeLayout(false);
      this.PerformLayout();

    }

    private System.Windows.Forms.Button cmdOK;
    private System.Windows.Forms.PictureBox picASCOM;
    private System.Windows.Forms.ComboBox ResCombox;
    private System.Windows.Forms.Label label_Res;
    private System.Windows.Forms.PictureBox picLOGO;
    private System.Windows.Forms.PictureBox picLOGOTU;
    private System.Windows.Forms.TextBox textBox_Offset;
    private System.Windows.Forms.TrackBar trackBar_Offset;
    private System.Windows.Forms.Label label_Offset;
    private System.Windows.Forms.Label label_Gain;
    private System.Windows.Forms.TextBox textBox_Gain;
    private System.Windows.Forms.TrackBar trackBar_Gain;
    private System.Windows.Forms.GroupBox groupBox_Info;
    private System.Windows.Forms.GroupBox groupBox_Trigger;
    private System.Windows.Forms.GroupBox groupBox_Output;
    private System.Windows.Forms.GroupBox groupBox_Main;
    private System.Windows.Forms.GroupBox groupBox_Temperature;
    private System.Windows.Forms.ComboBox CamCombox;
    private System.Windows.Forms.Label label_Camera;
    private System.Windows.Forms.Label Label_SDKN;
    private System.Windows.Forms.Label label_SDK;
    private System.Windows.Forms.Label Label_Type;
    private System.Windows.Forms.Label Label_FSN;
    private System.Windows.Forms.Label label_Driver;
    private System.Windows.Forms.Label label_FW;
    private System.Windows.Forms.Label label_SN;
    private System.Windows.Forms.Label Label_SNumber;
    private System.Windows.Forms.Label Label_ASCOM;
    private System.Windows.Forms.Label label_AS;
    private System.Windows.Forms.RadioButton LGradio;
    private System.Windows.Forms.RadioButton HDRradio;
    private System.Windows.Forms.RadioButton HGradio;
    private System.Windows.Forms.Button PIButton;
    private System.Windows.Forms.Button LEDButton;
    private System.Windows.Forms.GroupBox groupBox_DPC;
    private System.Windows.Forms.CheckBox DpcHigh;
    private System.Windows.Forms.CheckBox DpcOff;
    private System.Windows.Forms.CheckBox DpcMedium;
    private System.Windows.Forms.CheckBox DpcLow;
    private System.Windows.Forms.ComboBox FanCombox;
    private System.Windows.Forms.Label label_Fan;
    private System.Windows.Forms.Label label_CurrentT;
    private System.Windows.Forms.Label label_Current;
    private System.Windows.Forms.GroupBox groupBox_HardWare;
    private System.Windows.Forms.RadioButton Gloabalradio;
    private System.Windows.Forms.RadioButton SHNradio;
    private System.Windows.Forms.RadioButton Standardradio;
    private System.Windows.Forms.RadioButton Offradio;
    private System.Windows.Forms.Button Applybutton;
    private System.Windows.Forms.Label label_TriDelay;
    private System.Windows.Forms.GroupBox groupBox_Edge;
    private System.Windows.Forms.RadioButton Fallingradio;
    private System.Windows.Forms.RadioButton Risingradio;
    private System.Windows.Forms.GroupBox groupBox_Exposure;
    private System.Windows.Forms.RadioButton Timedradio;
    private System.Windows.Forms.RadioButton Widthradio;
    private System.Windows.Forms.ComboBox Portcombox;
    private System.Windows.Forms.Label label_Port;
    private System.Windows.Forms.ComboBox Kindcombox;
    private System.Windows.Forms.Label label_Kind;
    private System.Windows.Forms.GroupBox groupBox_OutEdge;
    private System.Windows.Forms.RadioButton OutFallingradio;
    private System.Windows.Forms.RadioButton OutRisingradio;
    private System.Windows.Forms.Label label_OutWidth;
    private System.Windows.Forms.Label label_OutDelay;
    private System.Windows.Forms.NumericUpDown DelayUpDown;
    private System.Windows.Forms.NumericUpDown OutWidhtUpDown;
    private System.Windows.Forms.NumericUpDown OutDelayUpDown;
  }
}
