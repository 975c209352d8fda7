/*
 * A settings window for one of two focusers: it picks and saves a serial port name, reads and
 * writes the backlash step count and the reverse flag through SharedResources, and switches a
 * light or dark MaterialSkin theme. IsSecondaryFocuser, set in the constructor, chooses which
 * serial port, which settings key and which device every call uses. When the form is shown, it
 * reads the connection state and fills the port list, then sets initDone. Before that, switch
 * events from designer setup or device reads are not sent back to the device. Edits to user
 * settings are saved as they happen through a PropertyChanged handler, which the form removes in
 * Dispose.
 */
using ASCOM.ArcoEsatto.Properties;
using MaterialSkin;
using MaterialSkin.Controls;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Text.RegularExpressions;
using System.Windows.Forms;

namespace ASCOM.ArcoEsatto
{
    public class MultiTab : MaterialForm
    {
        #region Private variables and constants

        readonly MaterialSkinManager materialSkinManager;
        /// <summary>
        /// Primary dark shade for the light scheme; the two schemes differ only in this color and
        /// share Red, LightRed and Orange.
        /// </summary>
        private readonly Color LightTheme = Color.FromArgb(255, 50, 50, 50);

        private readonly Color DarkTheme = Color.FromArgb(255, 33, 33, 33);

        private readonly Color Red = Color.FromArgb(255, 198, 40, 40);

        private readonly Color LightRed = Color.FromArgb(255, 235, 80, 80);

        private readonly Color Orange = Color.FromArgb(255, 255, 109, 0);

        /// <summary>
        /// Rebuilt by UpdateSerialItems in the same order as cbSerial's items, so a combo index is
        /// also an index into this list; comPort holds the entry picked there.
        /// </summary>
        private System.Collections.Generic.List<COMPortInfo> comPorts;
        private COMPortInfo comPort;
        /// <summary>
        /// False until the Shown handler ends, so switch changes made while loading, such as
        /// setting the reverse switch from the device, are not written back.
        /// </summary>
        private bool initDone;
        private bool isSerialConnected;

        private double currentBackLash;

        private System.ComponentModel.IContainer components;
        private MaterialTabControl materialTabControl1;
        private TabPage tabPage1;
        private TabPage tabPage2;
        private MaterialComboBox cbSerial;
        private MaterialButton btnReloadSerial;
        private PictureBox logoJALLETIX;
        private MaterialSwitch swEnaLog;
        private MaterialSwitch swEnaDrkm;
        private MaterialLabel lbSerial;
        private MaterialLabel lbBkl;
        private MaterialTextBox textBkl;
        private MaterialButton btnSetBkl;
        private ImageList imageList1;
        private MaterialCard materialCard1;
        private PictureBox pictureBox1;
        private MaterialCard materialCard4;
        private MaterialCard materialCard3;
        private MaterialCard materialCard2;
        private MaterialCard materialCard5;
        private MaterialCard materialCard6;
        private MaterialSwitch swEnaReverse;
        private MaterialButton btnSetSerial;

        #endregion

        /// <summary>
        /// Selects SecondarySerial and COMportSecondary when true, PrimarySerial and COMport when
        /// false, and is passed to every SharedResources call.
        /// </summary>
        public bool IsSecondaryFocuser;

        #region Constructor dispose and load stuff

        /// <summary>
        /// InitializeComponent must run first because UpdateWindowStyle sets swEnaDrkm and focuses
        /// cbSerial; the skin manager is the shared MaterialSkin instance, so its theme applies to
        /// all forms it manages.
        /// </summary>
        public MultiTab(bool isSec)
        {
            IsSecondaryFocuser = isSec;
            InitializeComponent();

            Settings.Default.PropertyChanged += Default_PropertyChanged;

            // Initialize MaterialSkinManager
            materialSkinManager = MaterialSkinManager.Instance;
            materialSkinManager.EnforceBackcolorOnAllComponents = true;
            materialSkinManager.AddFormToManage(this);

            UpdateWindowStyle();
        }    

        /// <summary>
        /// Every settings change is saved at once, including drkmd and trace written by the bound
        /// switches; for drkmd the theme converted to a boolean is compared with the flag, and the
        /// window is restyled only when they differ.
        /// </summary>
        private void Default_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            Settings.Default.Save();
            if (e.PropertyName == "drkmd")
            {
                if (Convert.ToBoolean(materialSkinManager.Theme) != Settings.Default.drkmd) {
                    UpdateWindowStyle();
                }
                    
            }
        }


        #endregion
        #region Form load and focus

        /// <summary>
        /// A minimized window is only restored; otherwise raising TopMost briefly and dropping it
        /// brings the form to the front without leaving it always on top.
        /// </summary>
        private void MultiTab_Load(object sender, EventArgs e)
        {
            if (WindowState == FormWindowState.Minimized)
            {
                this.WindowState = FormWindowState.Normal;
                return;
            }

            TopMost = true;
            Focus();
            BringToFront();
            TopMost = false;
        }

        /// <summary>
        /// Runs on Shown, after the designer has set the bound switches, so reading device state
        /// here happens before initDone allows events through.
        /// </summary>
        private void MultiTab_Loaded(object sender, EventArgs e) // on form show
        {
            UpdateSerialStatus();
            UpdateSerialItems();

            cbSerial.Focus();

            initDone = true;
        }

        #endregion

        /// <summary>
        /// Both branches set the switch caption, theme and color scheme together; Invalidate forces
        /// a repaint with the new colors.
        /// </summary>
        private void UpdateWindowStyle()
        {
            if (Settings.Default.drkmd)
            {
                swEnaDrkm.Text = "Dark Mode ON";
                materialSkinManager.Theme = MaterialSkinManager.Themes.DARK;
                materialSkinManager.ColorScheme = new ColorScheme(Red, DarkTheme, LightRed, Orange, TextShade.WHITE);
            }
            else
            {
                swEnaDrkm.Text = "Dark Mode OFF";
                materialSkinManager.Theme = MaterialSkinManager.Themes.LIGHT;
                materialSkinManager.ColorScheme = new ColorScheme(Red, LightTheme, LightRed, Orange, TextShade.WHITE);
            }
            cbSerial.Focus();
            Invalidate();
        }

        /// <summary>
        /// While the port is open, port selection is locked and the device controls are enabled and
        /// refreshed from the device; when it is closed, the reverse and dark mode switches are
        /// disabled because their handlers talk to the device.
        /// </summary>
        private void UpdateSerialStatus()
        {
            if (IsSecondaryFocuser)
            {
                isSerialConnected = SharedResources.SecondarySerial.IsOpen;
            }
            else
            {
                isSerialConnected = SharedResources.PrimarySerial.IsOpen;
            }
            


            if (isSerialConnected) {
                lbSerial.Text = "COM connected: ✔️";
                textBkl.Enabled = true;
                btnSetBkl.Enabled = true;

                UpdateBacklash();
                swEnaDrkm.Enabled = true;
                cbSerial.Enabled = false;
                btnReloadSerial.Enabled = false;
                btnSetSerial.Enabled = false;
                UpdateReverseStatus();
                swEnaReverse.Enabled = true;
            }
            else
            {
                lbSerial.Text = "COM connected: ❌";
                textBkl.Enabled = false;
                btnSetBkl.Enabled = false;
                cbSerial.Enabled = true;
                btnReloadSerial.Enabled = true;
                btnSetSerial.Enabled = true;
                swEnaReverse.Enabled = false;
                swEnaDrkm.Enabled = false;
            }

            
        }

        /// <summary>
        /// Clears both the list and the combo, then lists ports again in the same order. It selects
        /// the saved port for this focuser by FindString, a prefix match, so the name matches the
        /// "name separator description" text. If the name is not found, it falls back to the first
        /// entry, and it leaves nothing selected when no ports exist.
        /// </summary>
        private void UpdateSerialItems()
        {
            if (comPorts != null && comPorts.Count > 0)
            {
                comPorts.Clear();
            }

            comPorts = COMPortInfo.GetCOMPortsInfo();

            if(cbSerial.Items.Count > 0)
            {
                cbSerial.Items.Clear();
            }

            foreach (COMPortInfo comPort in comPorts)
            {
                cbSerial.Items.Add(string.Format("{0} \u0096 {1}", comPort.Name, comPort.Description));
            }

            int n;
            if (IsSecondaryFocuser) {
                n = cbSerial.FindString(Settings.Default.COMportSecondary);
            }
            else {
                n = cbSerial.FindString(Settings.Default.COMport);
            }
                

            if (n == -1)
            {
                if (cbSerial.Items.Count > 0)
                    cbSerial.SelectedIndex = 0;
            }
            else
            {
                cbSerial.SelectedIndex = n;
            }
        }

        

        /// <summary>
        /// Reads the value from the device only when connected, so the label keeps its old text
        /// while the port is closed.
        /// </summary>
        private void UpdateBacklash()
        {
            if (!isSerialConnected) return;

            currentBackLash = SharedResources.Focuser_GetBackLash(IsSecondaryFocuser);

            lbBkl.Text = "Current BackLash: " + currentBackLash.ToString() + " steps";
        }

        /// <summary>
        /// A Win32Exception shows a message only for the one error code checked; other Win32 errors
        /// show nothing, and any other exception shows its message.
        /// </summary>
        private void OpenJALLETIXSite()
        {
            //This opens the selected site in your default browser.
            try
            {
                Process.Start("https://www.pellevo.com/");

            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                if (noBrowser.ErrorCode == -2147467259)
                {
                    MessageBox.Show(noBrowser.Message);
                }
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        #region Form items events

        private void swEnaLog_CheckedChanged(object sender, EventArgs e)
        {
            if (!initDone) return;

        }

        /// <summary>
        /// Sends the dark mode state to this focuser's device; the drkmd setting itself is updated
        /// by the data binding.
        /// </summary>
        private void swEnaDrkm_CheckedChanged(object sender, EventArgs e)
        {
            if (!initDone) return;
            SharedResources.Focuser_SetDarkMode(swEnaDrkm.Checked, IsSecondaryFocuser);
        }

        private void UpdateReverseStatus()
        {
            swEnaReverse.Checked = SharedResources.Rotator_GetReverse(IsSecondaryFocuser);
        }

        /// <summary>
        /// Writes the reverse flag to the device only after initDone, so setting Checked in
        /// UpdateReverseStatus does not echo the value back.
        /// </summary>
        private void swEnaReverse_CheckedChanged(object sender, EventArgs e)
        {
            if (!initDone) return;
            SharedResources.Rotator_SetReverse(swEnaReverse.Checked, IsSecondaryFocuser);
        }

        /// <summary>
        /// Relies on cbSerial's items and comPorts having matching indices.
        /// </summary>
        private void cbSerial_SelectedIndexChanged(object sender, EventArgs e)
        {
            comPort = comPorts[cbSerial.SelectedIndex];
        }

        private void btnReloadSerial_Click(object sender, EventArgs e)
        {
            UpdateSerialItems();
        }

        /// <summary>
        /// Saves the port name under the key for this focuser, which also triggers the settings
        /// save handler; the form closes in both branches, even after the "Select a COM" message.
        /// </summary>
        private void btnSetSerial_Click(object sender, EventArgs e)
        {
            if (comPort != null)
            {
                if (IsSecondaryFocuser)
                {
                    Settings.Default.COMportSecondary = comPort.Name;
                }
                else
                {
                    Settings.Default.COMport = comPort.Name;
                }
                    
            }
            else
            {
                MessageBox.Show("Select a COM");
            }
                
            Close();
        }
        

        private void logoJALLETIX_Click(object sender, EventArgs e)
        {
            OpenJALLETIXSite();
        }

        private void logoJALLETIX1_Click(object sender, EventArgs e)
        {
            OpenJALLETIXSite();
        }

        private void btnSetBkl_Click(object sender, EventArgs e)
        {
            if (textBkl.Text == null)
            {
                System.Windows.Forms.MessageBox.Show("Please enter a valid value");
                textBkl.Text = "";
                return;
            }
            if (textBkl.Text.Length < 1)
            {
                System.Windows.Forms.MessageBox.Show("Please enter a valid value");
                textBkl.Text = "";
                return;
            }
            // Any non-digit, including a minus sign or a space, rejects the input, so only
            // unsigned digits reach parsing; for example "12a" is refused here.
            if (Regex.IsMatch(textBkl.Text, "[^0-9]"))
            {
                MessageBox.Show("Please enter only numbers.");
                textBkl.Text = "";
                return;
            }
            int val;
            // A digit string too large for int fails to parse; for example "99999999999" becomes
            // -1 and is reported as out of range.
            if (!int.TryParse(textBkl.Text, out val))
                val = -1;
            // Accepts 0 to 7000 inclusive: "7000" is sent, "7001" shows the range message; in
            // every case the box is cleared and the label is reread from the device.
            if (val >= 0 && val <= 7000)
            {
                SharedResources.Focuser_SetBackLash(val, IsSecondaryFocuser);
            }
            else
            {
                MessageBox.Show("BackLash not in range 0<-->7000");
            }
            textBkl.Text = "";
            UpdateBacklash();
        }

        /// <summary>
        /// Removes only the last character when any non-digit is present, which handles a single
        /// wrong keystroke typed at the end.
        /// </summary>
        private void textBkl_TextChanged(object sender, EventArgs e)
        {
            if (Regex.IsMatch(textBkl.Text, "[^0-9]"))
            {
                MessageBox.Show("Please enter only numbers.");
                textBkl.Text = textBkl.Text.Remove(textBkl.Text.Length - 1);
            }
        }
        #endregion

        #region Dispose
        /// <summary>
        /// Unhooking from Settings.Default matters because that object outlives the form and would
        /// otherwise keep calling the handler on a closed window.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                Settings.Default.PropertyChanged -= Default_PropertyChanged;
                if (components != null)
                {
                    components.Dispose();
                }
                
            }
            base.Dispose(disposing);
        }

        #endregion 

        #region Windows Form Designer generated code

        /// <summary>
        /// Builds two tabs: the first holds the port combo with its reload and set buttons and the
        /// trace switch, and the second holds the connection label, the backlash card, and the dark
        /// mode and reverse switches. It binds the trace and dark mode switches to settings and
        /// wires Load and Shown.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MultiTab));
            this.materialTabControl1 = new MaterialSkin.Controls.MaterialTabControl();
            this.tabPage1 = new System.Windows.Forms.TabPage();
            this.materialCard5 = new MaterialSkin.Controls.MaterialCard();
            this.swEnaLog = new MaterialSkin.Controls.MaterialSwitch();
            this.materialCard1 = new MaterialSkin.Controls.MaterialCard();
            this.btnSetSerial = new MaterialSkin.Controls.MaterialButton();
            this.cbSerial = new MaterialSkin.Controls.MaterialComboBox();
            this.btnReloadSerial = new MaterialSkin.Controls.MaterialButton();
            this.tabPage2 = new System.Windows.Forms.TabPage();
            this.materialCard6 = new MaterialSkin.Controls.MaterialCard();
            this.swEnaReverse = new MaterialSkin.Controls.MaterialSwitch();
            this.materialCard4 = new MaterialSkin.Controls.MaterialCard();
            this.swEnaDrkm = new MaterialSkin.Controls.MaterialSwitch();
            this.materialCard3 = new MaterialSkin.Controls.MaterialCard();
            this.lbBkl = new MaterialSkin.Controls.MaterialLabel();
            this.textBkl = new MaterialSkin.Controls.MaterialTextBox();
            this.btnSetBkl = new MaterialSkin.Controls.MaterialButton();
            this.materialCard2 = new MaterialSkin.Controls.MaterialCard();
            this.lbSerial = new MaterialSkin.Controls.MaterialLabel();
            this.imageList1 = new System.Windows.Forms.ImageList(this.components);
            this.logoJALLETIX = new System.Windows.Forms.PictureBox();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.materialTabControl1.SuspendLayout();
            this.tabPage1.SuspendLayout();
            this.materialCard5.SuspendLayout();
            this.materialCard1.SuspendLayout();
            this.tabPage2.SuspendLayout();
            this.materialCard6.SuspendLayout();
            this.materialCard4.SuspendLayout();
            this.materialCard3.SuspendLayout();
            this.materialCard2.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.logoJALLETIX)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // materialTabControl1
            // 
            this.materialTabControl1.Controls.Add(this.tabPage1);
            this.materialTabControl1.Controls.Add(this.tabPage2);
            this.materialTabControl1.Depth = 0;
            resources.ApplyResources(this.materialTabControl1, "materialTabControl1");
            this.materialTabControl1.ImageList = this.imageList1;
            this.materialTabControl1.MouseState = MaterialSkin.MouseState.HOVER;
            this.materialTabControl1.Multiline = true;
            this.materialTabControl1.Name = "materialTabControl1";
            this.materialTabControl1.SelectedIndex = 0;
            // 
            // tabPage1
            // 
            this.tabPage1.BackColor = System.Drawing.Color.White;
            this.tabPage1.Controls.Add(this.materialCard5);
            this.tabPage1.Controls.Add(this.materialCard1);
            resources.ApplyResources(this.tabPage1, "tabPage1");
            this.tabPage1.Name = "tabPage1";
            // 
            // materialCard5
            // 
            this.materialCard5.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.materialCard5.Controls.Add(this.swEnaLog);
            this.materialCard5.Depth = 0;
            this.materialCard5.ForeColor = System.Drawing.Color.FromArgb(222, 255, 255, 255);
            resources.ApplyResources(this.materialCard5, "materialCard5");
            this.materialCard5.MouseState = MaterialSkin.MouseState.HOVER;
            this.materialCard5.Name = "materialCard5";
            // 
            // swEnaLog
            // 
            resources.ApplyResources(this.swEnaLog, "swEnaLog");
            this.swEnaLog.Checked = Settings.Default.trace;
            this.swEnaLog.DataBindings.Add(new System.Windows.Forms.Binding("Checked", Settings.Default, "trace", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.swEnaLog.Depth = 0;
            this.swEnaLog.MouseLocation = new System.Drawing.Point(-1, -1);
            this.swEnaLog.MouseState = MaterialSkin.MouseState.HOVER;
            this.swEnaLog.Name = "swEnaLog";
            this.swEnaLog.Ripple = true;
            this.swEnaLog.UseVisualStyleBackColor = true;
            this.swEnaLog.CheckedChanged += new System.EventHandler(this.swEnaLog_CheckedChanged);
            // 
            // materialCard1
            // 
            this.materialCard1.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.materialCard1.Controls.Add(this.btnSetSerial);
            this.materialCard1.Controls.Add(this.cbSerial);
            this.materialCard1.Controls.Add(this.btnReloadSerial);
            this.materialCard1.Depth = 0;
            this.materialCard1.ForeColor = System.Drawing.Color.FromArgb(222, 255, 255, 255);
            resources.ApplyResources(this.materialCard1, "materialCard1");
            this.materialCard1.MouseState = MaterialSkin.MouseState.HOVER;
            this.materialCard1.Name = "materialCard1";
            // 
            // btnSetSerial
            // 
            resources.ApplyResources(this.btnSetSerial, "btnSetSerial");
            this.btnSetSerial.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnSetSerial.Density = MaterialSkin.Controls.MaterialButton.MaterialButtonDensity.Default;
            this.btnSetSerial.Depth = 0;
            this.btnSetSerial.HighEmphasis = true;
            this.btnSetSerial.Icon = null;
            this.btnSetSerial.MouseState = MaterialSkin.MouseState.HOVER;
            this.btnSetSerial.Name = "btnSetSerial";
            this.btnSetSerial.NoAccentTextColor = System.Drawing.Color.Empty;
            this.btnSetSerial.TxtAlign = NativeTextRenderer.TextAlignFlags.Center;
            this.btnSetSerial.Type = MaterialSkin.Controls.MaterialButton.MaterialButtonType.Contained;
            this.btnSetSerial.UseAccentColor = false;
            this.btnSetSerial.UseVisualStyleBackColor = true;
            this.btnSetSerial.Click += new System.EventHandler(this.btnSetSerial_Click);
            // 
            // cbSerial
            // 
            this.cbSerial.AutoResize = false;
            this.cbSerial.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.cbSerial.Depth = 0;
            this.cbSerial.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawVariable;
            this.cbSerial.DropDownHeight = 174;
            this.cbSerial.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cbSerial.DropDownWidth = 121;
            resources.ApplyResources(this.cbSerial, "cbSerial");
            this.cbSerial.ForeColor = System.Drawing.Color.FromArgb(222, 255, 255, 255);
            this.cbSerial.FormattingEnabled = true;
            this.cbSerial.MouseState = MaterialSkin.MouseState.OUT;
            this.cbSerial.Name = "cbSerial";
            this.cbSerial.StartIndex = 0;
            this.cbSerial.SelectedIndexChanged += new System.EventHandler(this.cbSerial_SelectedIndexChanged);
            // 
            // btnReloadSerial
            // 
            resources.ApplyResources(this.btnReloadSerial, "btnReloadSerial");
            this.btnReloadSerial.BackColor = System.Drawing.Color.White;
            this.btnReloadSerial.Cursor = System.Windows.Forms.Cursors.Hand;
            this.btnReloadSerial.Density = MaterialSkin.Controls.MaterialButton.MaterialButtonDensity.Default;
            this.btnReloadSerial.Depth = 0;
            this.btnReloadSerial.HighEmphasis = true;
            this.btnReloadSerial.Icon = Resources.baseline_refresh_black_36dp;
            this.btnReloadSerial.MouseState = MaterialSkin.MouseState.HOVER;
            this.btnReloadSerial.Name = "btnReloadSerial";
            this.btnReloadSerial.NoAccentTextColor = System.Drawing.Color.Empty;
            this.btnReloadSerial.Type = MaterialSkin.Controls.MaterialButton.MaterialButtonType.Contained;
            this.btnReloadSerial.UseAccentColor = false;
            this.btnReloadSerial.UseVisualStyleBackColor = true;
            this.btnReloadSerial.Click += new System.EventHandler(this.btnReloadSerial_Click);
            // 
            // tabPage2
            // 
            this.tabPage2.BackColor = System.Drawing.Color.White;
            this.tabPage2.Controls.Add(this.materialCard6);
            this.tabPage2.Controls.Add(this.materialCard4);
            this.tabPage2.Controls.Add(this.materialCard3);
            this.tabPage2.Controls.Add(this.materialCard2);
            resources.ApplyResources(this.tabPage2, "tabPage2");
            this.tabPage2.Name = "tabPage2";
            // 
            // materialCard6
            // 
            this.materialCard6.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.materialCard6.Controls.Add(this.swEnaReverse);
            this.materialCard6.Depth = 0;
            this.materialCard6.ForeColor = System.Drawing.Color.FromArgb(222, 255, 255, 255);
            resources.ApplyResources(this.materialCard6, "materialCard6");
            this.materialCard6.MouseState = MaterialSkin.MouseState.HOVER;
            this.materialCard6.Name = "materialCard6";
            // 
            // swEnaReverse
            // 
            resources.ApplyResources(this.swEnaReverse, "swEnaReverse");
            this.swEnaReverse.Depth = 0;
            this.swEnaReverse.MouseLocation = new System.Drawing.Point(-1, -1);
            this.swEnaReverse.MouseState = MaterialSkin.MouseState.HOVER;
            this.swEnaReverse.Name = "swEnaReverse";
            this.swEnaReverse.Ripple = true;
            this.swEnaReverse.UseVisualStyleBackColor = true;
            this.swEnaReverse.CheckedChanged += new System.EventHandler(this.swEnaReverse_CheckedChanged);
            // 
            // materialCard4
            // 
            this.materialCard4.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.materialCard4.Controls.Add(this.swEnaDrkm);
            this.materialCard4.Depth = 0;
            this.materialCard4.ForeColor = System.Drawing.Color.FromArgb(222, 255, 255, 255);
            resources.ApplyResources(this.materialCard4, "materialCard4");
            this.materialCard4.MouseState = MaterialSkin.MouseState.HOVER;
            this.materialCard4.Name = "materialCard4";
            // 
            // swEnaDrkm
            // 
            resources.ApplyResources(this.swEnaDrkm, "swEnaDrkm");
            this.swEnaDrkm.Checked = Settings.Default.drkmd;
            this.swEnaDrkm.DataBindings.Add(new System.Windows.Forms.Binding("Checked", Settings.Default, "drkmd", true, System.Windows.Forms.DataSourceUpdateMode.OnPropertyChanged));
            this.swEnaDrkm.Depth = 0;
            this.swEnaDrkm.MouseLocation = new System.Drawing.Point(-1, -1);
            this.swEnaDrkm.MouseState = MaterialSkin.MouseState.HOVER;
            this.swEnaDrkm.Name = "swEnaDrkm";
            this.swEnaDrkm.Ripple = true;
            this.swEnaDrkm.UseVisualStyleBackColor = true;
            this.swEnaDrkm.CheckedChanged += new System.EventHandler(this.swEnaDrkm_CheckedChanged);
            // 
            // materialCard3
            // 
            this.materialCard3.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.materialCard3.Controls.Add(this.lbBkl);
            this.materialCard3.Controls.Add(this.textBkl);
            this.materialCard3.Controls.Add(this.btnSetBkl);
            this.materialCard3.Depth = 0;
            this.materialCard3.ForeColor = System.Drawing.Color.FromArgb(222, 255, 255, 255);
            resources.ApplyResources(this.materialCard3, "materialCard3");
            this.materialCard3.MouseState = MaterialSkin.MouseState.HOVER;
            this.materialCard3.Name = "materialCard3";
            // 
            // lbBkl
            // 
            resources.ApplyResources(this.lbBkl, "lbBkl");
            this.lbBkl.Depth = 0;
            this.lbBkl.MouseState = MaterialSkin.MouseState.HOVER;
            this.lbBkl.Name = "lbBkl";
            // 
            // textBkl
            // 
            this.textBkl.AnimateReadOnly = false;
            this.textBkl.BorderStyle = System.Windows.Forms.BorderStyle.None;
            this.textBkl.Cursor = System.Windows.Forms.Cursors.IBeam;
            this.textBkl.Depth = 0;
            this.textBkl.DetectUrls = false;
            resources.ApplyResources(this.textBkl, "textBkl");
            this.textBkl.LeadingIcon = null;
            this.textBkl.MouseState = MaterialSkin.MouseState.OUT;
            this.textBkl.Name = "textBkl";
            this.textBkl.TrailingIcon = null;
            this.textBkl.UseTallSize = false;
            this.textBkl.TextChanged += new System.EventHandler(this.textBkl_TextChanged);
            // 
            // btnSetBkl
            // 
            resources.ApplyResources(this.btnSetBkl, "btnSetBkl");
            this.btnSetBkl.Density = MaterialSkin.Controls.MaterialButton.MaterialButtonDensity.Default;
            this.btnSetBkl.Depth = 0;
            this.btnSetBkl.HighEmphasis = true;
            this.btnSetBkl.Icon = null;
            this.btnSetBkl.MouseState = MaterialSkin.MouseState.HOVER;
            this.btnSetBkl.Name = "btnSetBkl";
            this.btnSetBkl.NoAccentTextColor = System.Drawing.Color.Empty;
            this.btnSetBkl.TxtAlign = NativeTextRenderer.TextAlignFlags.Center;
            this.btnSetBkl.Type = MaterialSkin.Controls.MaterialButton.MaterialButtonType.Contained;
            this.btnSetBkl.UseAccentColor = false;
            this.btnSetBkl.UseVisualStyleBackColor = true;
            this.btnSetBkl.Click += new System.EventHandler(this.btnSetBkl_Click);
            // 
            // materialCard2
            // 
            this.materialCard2.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.materialCard2.Controls.Add(this.lbSerial);
            this.materialCard2.Depth = 0;
            this.materialCard2.ForeColor = System.Drawing.Color.FromArgb(222, 255, 255, 255);
            resources.ApplyResources(this.materialCard2, "materialCard2");
            this.materialCard2.MouseState = MaterialSkin.MouseState.HOVER;
            this.materialCard2.Name = "materialCard2";
            // 
            // lbSerial
            // 
            resources.ApplyResources(this.lbSerial, "lbSerial");
            this.lbSerial.Depth = 0;
            this.lbSerial.MouseState = MaterialSkin.MouseState.HOVER;
            this.lbSerial.Name = "lbSerial";
            // 
            // imageList1
            // 
            this.imageList1.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList1.ImageStream")));
            this.imageList1.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList1.Images.SetKeyName(0, "baseline_cable_black_36dp.png");
            this.imageList1.Images.SetKeyName(1, "baseline_settings_black_36dp.png");
            // 
            // logoJALLETIX
            // 
            this.logoJALLETIX.BackColor = System.Drawing.Color.Transparent;
            this.logoJALLETIX.Cursor = System.Windows.Forms.Cursors.Hand;
            this.logoJALLETIX.Image = Resources.logo;
            resources.ApplyResources(this.logoJALLETIX, "logoJALLETIX");
            this.logoJALLETIX.InitialImage = Resources.logo;
            this.logoJALLETIX.Name = "logoJALLETIX";
            this.logoJALLETIX.TabStop = false;
            this.logoJALLETIX.Click += new System.EventHandler(this.logoJALLETIX_Click);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = Resources.ASCOM;
            this.pictureBox1.InitialImage = Resources.ASCOM;
            resources.ApplyResources(this.pictureBox1, "pictureBox1");
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.TabStop = false;
            // 
            // MultiTab
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.DarkGray;
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.materialTabControl1);
            this.Controls.Add(this.logoJALLETIX);
            this.DrawerAutoShow = true;
            this.DrawerBackgroundWithAccent = true;
            this.DrawerShowIconsWhenHidden = true;
            this.DrawerTabControl = this.materialTabControl1;
            this.MaximizeBox = false;
            this.Name = "MultiTab";
            this.Sizable = false;
            this.TopMost = true;
            this.Load += new System.EventHandler(this.MultiTab_Load);
            this.Shown += new System.EventHandler(this.MultiTab_Loaded);
            this.materialTabControl1.ResumeLayout(false);
            this.tabPage1.ResumeLayout(false);
            this.materialCard5.ResumeLayout(false);
            this.materialCard5.PerformLayout();
            this.materialCard1.ResumeLayout(false);
            this.tabPage2.ResumeLayout(false);
            this.materialCard6.ResumeLayout(false);
            this.materialCard6.PerformLayout();
            this.materialCard4.ResumeLayout(false);
            this.materialCard4.PerformLayout();
            this.materialCard3.ResumeLayout(false);
            this.materialCard3.PerformLayout();
            this.materialCard2.ResumeLayout(false);
            this.materialCard2.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.logoJALLETIX)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion
    } // end class
}// namespace ASCOM.ArcoEsatto
