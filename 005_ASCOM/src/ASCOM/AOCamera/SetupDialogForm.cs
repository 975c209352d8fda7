/*
 * Fills the camera list from the scanned infos, selects the given camera and shows setupData's
 * values for it. Picking another camera asks the driver to read that camera's profile and then
 * shows it again. OK copies every control back into setupData and writes that camera's subkey;
 * Cancel reads the stored profile again. ShowSettings therefore expects setupData to hold the
 * settings of the camera that is selected.
 */
using ASCOM.Utilities;
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using Zaldelio.SDK;

namespace ASCOM.AOCamera
{
    /// <summary>
    /// The driver's setup dialog: which of the scanned cameras to use and its capture settings. The
    /// choices go into Camera.setupData, and each camera's capture settings also under a Profile
    /// subkey of its name, so that choosing a camera shows the settings it had last.
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public class SetupDialogForm : Form
    {
        public struct SetupData
        {
            public string cameraName;
            public string friendlyName;
            public AOCameraWrapper.AOCameraPixelFormat pixelFormat;
            public bool monoBin;
            public int usbBandwidth;
            /// <summary>
            /// An index into the flip list: 0 None, 1 Horizontal, 2 Vertical, 3 Both.
            /// </summary>
            public int flip;
        }

        private Camera driver;
        private AOCameraWrapper.AOCameraInfo[] cameraInfos;
        private TraceLogger tl;
        private ComboBox comboBoxCamera = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 260 };
        private ComboBox comboBoxPixelFormat = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, FormattingEnabled = true };
        private CheckBox chkMonoBin = new CheckBox { Text = "Mono bin" };
        private NumericUpDown numericUpDownBandwidth = new NumericUpDown { Minimum = 0, Maximum = 100 };
        private ComboBox comboBoxFlip = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList };
        private CheckBox chkTrace = new CheckBox { Text = "Trace on" };

        public SetupDialogForm(Camera drv, ref AOCameraWrapper cam, ref AOCameraWrapper.AOCameraInfo[] infos, int index, bool connected, TraceLogger tl)
        {
            driver = drv;
            cameraInfos = infos;
            this.tl = tl;
            InitializeComponent();

            foreach (AOCameraWrapper.AOCameraInfo info in infos)
                comboBoxCamera.Items.Add(Camera.BytesToString(info.name) + " (" + Camera.BytesToString(info.friendlyName) + ")");
            // This is set before ShowSettings, which reads the selected camera's info. The change
            // handler is attached only afterwards, so this first selection does not reload the
            // profile over the setupData it was given.
            comboBoxCamera.SelectedIndex = index;
            // The camera in use cannot be changed while it is connected.
            comboBoxCamera.Enabled = !connected;
            ShowSettings();
            chkTrace.Checked = tl.Enabled;
            comboBoxCamera.SelectedIndexChanged += (s, e) =>
            {
                driver.ReadProfile(Camera.BytesToString(cameraInfos[comboBoxCamera.SelectedIndex].name));
                ShowSettings();
            };
        }

        private void InitializeComponent()
        {
            Text = "Zaldelio Camera Setup";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            comboBoxFlip.Items.AddRange(new object[] { "None", "Horizontal", "Vertical", "Both" });
            comboBoxPixelFormat.Format += (s, e) => e.Value = AOCameraWrapper.FormatToString((AOCameraWrapper.AOCameraPixelFormat)e.ListItem);

            var cmdOK = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cmdCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            cmdOK.Click += cmdOK_Click;
            cmdCancel.Click += cmdCancel_Click;
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;

            var table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Padding = new Padding(10) };
            string[] labels = { "Camera", "Pixel format", "", "USB bandwidth (%)", "Flip", "" };
            Control[] controls = { comboBoxCamera, comboBoxPixelFormat, chkMonoBin, numericUpDownBandwidth, comboBoxFlip, chkTrace };
            for (int i = 0; i < labels.Length; i++)
            {
                table.Controls.Add(new Label { Text = labels[i], AutoSize = true, Anchor = AnchorStyles.Left });
                table.Controls.Add(controls[i]);
            }
            var buttons = new FlowLayoutPanel { AutoSize = true };
            buttons.Controls.AddRange(new Control[] { cmdOK, cmdCancel });
            table.Controls.Add(new Label());
            table.Controls.Add(buttons);
            Controls.Add(table);
        }

        /// <summary>Shows setupData's capture settings, the pixel formats offered being those the chosen camera supports.</summary>
        private void ShowSettings()
        {
            AOCameraWrapper.AOCameraInfo info = cameraInfos[comboBoxCamera.SelectedIndex];
            comboBoxPixelFormat.Items.Clear();
            // Entry i of pixelFormats marks format i as supported. For example, with entries 0 and
            // 2 AO_TRUE, the list offers formats 0 and 2 only.
            for (int i = 0; i < info.pixelFormats.Length; i++)
                if (info.pixelFormats[i] == AOCameraWrapper.AOBool.AO_TRUE)
                    comboBoxPixelFormat.Items.Add((AOCameraWrapper.AOCameraPixelFormat)i);
            comboBoxPixelFormat.SelectedItem = Camera.setupData.pixelFormat;
            // A stored format the camera lacks leaves nothing selected, so the first supported
            // format is chosen instead.
            if (comboBoxPixelFormat.SelectedIndex < 0 && comboBoxPixelFormat.Items.Count > 0)
                comboBoxPixelFormat.SelectedIndex = 0;
            chkMonoBin.Checked = Camera.setupData.monoBin;
            // NumericUpDown rejects values outside 0 to 100, so the stored value is clamped first;
            // 150 shows as 100.
            numericUpDownBandwidth.Value = Math.Max(0, Math.Min(100, Camera.setupData.usbBandwidth));
            // A stored value outside 0 to 3, such as -1, shows as None.
            comboBoxFlip.SelectedIndex = Camera.setupData.flip >= 0 && Camera.setupData.flip < 4 ? Camera.setupData.flip : 0;
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            AOCameraWrapper.AOCameraInfo info = cameraInfos[comboBoxCamera.SelectedIndex];
            Camera.setupData.cameraName = Camera.BytesToString(info.name);
            Camera.setupData.friendlyName = Camera.BytesToString(info.friendlyName);
            Camera.setupData.pixelFormat = (AOCameraWrapper.AOCameraPixelFormat)comboBoxPixelFormat.SelectedItem;
            Camera.setupData.monoBin = chkMonoBin.Checked;
            Camera.setupData.usbBandwidth = (int)numericUpDownBandwidth.Value;
            // This is saved as the list index, the same form used when it is shown.
            Camera.setupData.flip = comboBoxFlip.SelectedIndex;
            tl.Enabled = chkTrace.Checked;
            // The driver writes the driver-level values on OK; the camera's own subkey is written here.
            driver.WriteProfile(Camera.setupData.cameraName);
        }

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            // Choosing another camera loaded its settings into setupData: go back to the stored ones.
            driver.ReadProfile();
        }
    }
}
