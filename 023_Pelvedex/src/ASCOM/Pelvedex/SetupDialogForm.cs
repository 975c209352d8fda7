using ASCOM.Utilities;
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.Pelvedex
{
    /// <summary>
    /// The driver's setup dialog: the camera to use, among those attached, and its capture settings. OK stores
    /// them in the Profile (the camera id, and each setting under the model's name, where Connected reads them)
    /// and hands them to the driver through the public fields. While connected the camera can't be changed, nor
    /// the bit depth and raw mode.
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public class SetupDialogForm : Form
    {
        public ToupTek.ToupCam.InstanceV2 tinst;
        public string camid;
        public bool bitdepth, raw, skip, islcg;
        public ushort speed, blacklevel, again;

        private readonly string driverID;
        private readonly bool connected, hasrgb;
        private ulong flag;
        private readonly ToupTek.ToupCam.InstanceV2[] cameras = ToupTek.ToupCam.EnumV2();
        private ComboBox comboBoxCamera = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 220 };
        private CheckBox chkBitDepth = new CheckBox { Text = "High bit depth", AutoSize = true };
        private CheckBox chkRaw = new CheckBox { Text = "Raw", AutoSize = true };
        private CheckBox chkSkip = new CheckBox { Text = "Skip", AutoSize = true };
        private CheckBox chkLcg = new CheckBox { Text = "Low conversion gain", AutoSize = true };
        private NumericUpDown numSpeed = new NumericUpDown();
        private NumericUpDown numBlackLevel = new NumericUpDown();
        private NumericUpDown numAgain = new NumericUpDown { Maximum = 100 };

        public SetupDialogForm(string driverID, string camid, ToupTek.ToupCam cam, bool connected, bool hasrgb)
        {
            this.driverID = driverID;
            this.connected = connected;
            this.hasrgb = hasrgb;
            Text = "Pelvedex Setup";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            AutoSize = true;
            var cmdOK = new Button { Text = "OK", DialogResult = DialogResult.OK };
            var cmdCancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel };
            cmdOK.Click += cmdOK_Click;
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            var table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Padding = new Padding(10) };
            string[] labels = { "Camera", "", "", "", "", "Speed", "Black level", "Analog gain (%)" };
            Control[] controls = { comboBoxCamera, chkBitDepth, chkRaw, chkSkip, chkLcg, numSpeed, numBlackLevel, numAgain };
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

            foreach (var c in cameras)
                comboBoxCamera.Items.Add(c.model.name + " (" + c.id + ")");
            comboBoxCamera.SelectedIndexChanged += (s, e) => ShowSettings();
            comboBoxCamera.SelectedIndex = Math.Max(0, Array.FindIndex(cameras, c => c.id == (camid ?? Stored("Camid", ""))));
            cmdOK.Enabled = cameras.Length > 0;
            // The camera, bit depth and raw mode set the frame layout when connecting.
            comboBoxCamera.Enabled = !connected;
        }

        private string Stored(string name, string def, string model = "")
        {
            using (var p = new Profile { DeviceType = "Camera" })
                return p.GetValue(driverID, name, model, def);
        }

        /// <summary>The stored settings of the chosen camera's model, within what the model has.</summary>
        private void ShowSettings()
        {
            var m = cameras[comboBoxCamera.SelectedIndex].model;
            flag = m.flag;
            chkBitDepth.Enabled = !connected && 0 != (flag & ToupTek.ToupCam.eFLAG.FLAG_BITDEPTH);
            // Without RGB frames on offer the data stays raw.
            chkRaw.Enabled = !connected && hasrgb;
            chkSkip.Enabled = 0 != (flag & ToupTek.ToupCam.eFLAG.FLAG_AGAIN);
            chkLcg.Enabled = 0 != (flag & ToupTek.ToupCam.eFLAG.FLAG_CG);
            numBlackLevel.Enabled = 0 != (flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVELV3);
            numSpeed.Maximum = m.maxspeed;
            // The black level runs to 31, scaled as Connected scales it for the model's bit depth.
            int scale = 0 != (flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVEL14) ? 4 : 0 != (flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVEL16) ? 16
                : 0 != (flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVEL12) ? 64 : 0 != (flag & ToupTek.ToupCam.eFLAG.FLAG_BLACKLEVEL10) ? 256 : 1;
            numBlackLevel.Maximum = 31 * scale;
            chkBitDepth.Checked = Stored("BitDepth", "false", m.name) == "true";
            chkRaw.Checked = !hasrgb || Stored("Raw", "true", m.name) == "true";
            chkSkip.Checked = Stored("Skip", "false", m.name) == "true";
            chkLcg.Checked = Stored("Lcg", "false", m.name) == "true";
            numSpeed.Value = Math.Min(numSpeed.Maximum, decimal.TryParse(Stored("Speed", m.maxspeed.ToString(), m.name), out decimal v) ? v : 0);
            numBlackLevel.Value = Math.Min(numBlackLevel.Maximum, decimal.TryParse(Stored("BlackLevel", "0", m.name), out v) ? v : 0);
            numAgain.Value = Math.Min(100, decimal.TryParse(Stored("Again", "100", m.name), out v) ? v : 100);
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            tinst = cameras[comboBoxCamera.SelectedIndex];
            camid = tinst.id;
            bitdepth = chkBitDepth.Checked && 0 != (flag & ToupTek.ToupCam.eFLAG.FLAG_BITDEPTH);
            raw = chkRaw.Checked;
            skip = chkSkip.Checked && chkSkip.Enabled;
            islcg = chkLcg.Checked && chkLcg.Enabled;
            speed = (ushort)numSpeed.Value;
            blacklevel = (ushort)numBlackLevel.Value;
            again = (ushort)numAgain.Value;
            using (var p = new Profile { DeviceType = "Camera" })
            {
                string model = tinst.model.name;
                p.WriteValue(driverID, "Camid", camid);
                p.WriteValue(driverID, "BitDepth", bitdepth ? "true" : "false", model);
                p.WriteValue(driverID, "Raw", raw ? "true" : "false", model);
                p.WriteValue(driverID, "Skip", skip ? "true" : "false", model);
                p.WriteValue(driverID, "Lcg", islcg ? "true" : "false", model);
                p.WriteValue(driverID, "Speed", speed.ToString(), model);
                p.WriteValue(driverID, "BlackLevel", blacklevel.ToString(), model);
                p.WriteValue(driverID, "Again", again.ToString(), model);
            }
        }
    }
}
