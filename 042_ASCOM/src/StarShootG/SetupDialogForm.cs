using ASCOM.I18n;
using ASCOM.Utilities;
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.StarShootG
{
    /// <summary>
    /// The driver's setup dialog: the camera to use, among those attached, and its capture settings. OK stores
    /// them in the Profile (the camera id, and each setting under the model's name, where Connected reads them)
    /// and hands them to the driver through the public fields. While connected the camera can't be changed, nor
    /// the bit depth and raw mode. Its texts come from the i18n tables (Resources/enu.xml and the user's language).
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public class SetupDialogForm : Form
    {
        public Toupcam.DeviceV2 dev;
        public string camid;
        public bool bitdepth, raw, skip, islcg, islownoise;
        public ushort speed, blacklevel, again;
        public int heating;

        private readonly string driverID;
        private readonly bool connected, hasrgb;
        private readonly Toupcam cam;
        private ulong flag;
        private readonly Toupcam.DeviceV2[] cameras = Toupcam.EnumV2();
        private ComboBox comboBoxCamera = new ComboBox { DropDownStyle = ComboBoxStyle.DropDownList, Width = 220 };
        private CheckBox chkBitDepth = new CheckBox { AutoSize = true };
        private CheckBox chkRaw = new CheckBox { AutoSize = true };
        private CheckBox chkSkip = new CheckBox { AutoSize = true };
        private CheckBox chkLcg = new CheckBox { AutoSize = true };
        private CheckBox chkLowNoise = new CheckBox { AutoSize = true };
        private NumericUpDown numSpeed = new NumericUpDown();
        private NumericUpDown numBlackLevel = new NumericUpDown();
        private NumericUpDown numAgain = new NumericUpDown { Maximum = 100 };
        private NumericUpDown numHeating = new NumericUpDown();

        public SetupDialogForm(string driverID, string camid, Toupcam cam, bool connected, bool hasrgb)
        {
            this.driverID = driverID;
            this.connected = connected;
            this.hasrgb = hasrgb;
            this.cam = cam;
            var t = new i18n("ASCOM.StarShootG.");
            Text = t.fromid("title");
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = MinimizeBox = false;
            StartPosition = FormStartPosition.CenterScreen;
            AutoSize = true;
            var cmdOK = new Button { Text = t.fromid("ok"), DialogResult = DialogResult.OK };
            var cmdCancel = new Button { Text = t.fromid("cancel"), DialogResult = DialogResult.Cancel };
            cmdOK.Click += cmdOK_Click;
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            var table = new TableLayoutPanel { ColumnCount = 2, AutoSize = true, Padding = new Padding(10) };
            string[] ids = { "camera", "bitdepth", "raw", "skip", "lcg", "lownoise", "speed", "blacklevel", "again", "heating" };
            Control[] controls = { comboBoxCamera, chkBitDepth, chkRaw, chkSkip, chkLcg, chkLowNoise, numSpeed, numBlackLevel, numAgain, numHeating };
            for (int i = 0; i < ids.Length; i++)
            {
                // A check box carries its own text.
                bool box = controls[i] is CheckBox;
                table.Controls.Add(new Label { Text = box ? "" : t.fromid(ids[i]), AutoSize = true, Anchor = AnchorStyles.Left });
                if (box)
                    controls[i].Text = t.fromid(ids[i]);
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
            chkBitDepth.Enabled = !connected && 0 != (flag & 0x20000F000ul);
            // Without RGB frames on offer the data stays raw.
            chkRaw.Enabled = !connected && hasrgb;
            chkSkip.Enabled = 0 != (flag & 0x20ul);
            chkLcg.Enabled = 0 != (flag & 0x4000000ul);
            chkLowNoise.Enabled = 0 != (flag & 0x10000000000ul);
            numHeating.Enabled = 0 != (flag & 0x8000000000ul);
            // The heater's levels are known from the open camera; else Connected keeps the stored level within them.
            if (cam != null && cam.get_Option(Toupcam.eOPTION.OPTION_HEAT_MAX, out int heatMax))
                numHeating.Maximum = heatMax;
            numBlackLevel.Enabled = 0 != (flag & 0x400000ul);
            numSpeed.Maximum = m.maxspeed;
            // The black level runs to 31, scaled as Connected scales it for the model's bit depth.
            int scale = 0 != (flag & 0x1000ul) ? 4 : 0 != (flag & 0x200002000ul) ? 16
                : 0 != (flag & 0x4000ul) ? 64 : 0 != (flag & 0x8000ul) ? 256 : 1;
            numBlackLevel.Maximum = 31 * scale;
            chkBitDepth.Checked = Stored("BitDepth", "false", m.name) == "true";
            chkRaw.Checked = !hasrgb || Stored("Raw", "true", m.name) == "true";
            chkSkip.Checked = Stored("Skip", "false", m.name) == "true";
            chkLcg.Checked = Stored("Lcg", "false", m.name) == "true";
            chkLowNoise.Checked = Stored("LowNoise", "true", m.name) == "true";
            numSpeed.Value = Math.Min(numSpeed.Maximum, decimal.TryParse(Stored("Speed", m.maxspeed.ToString(), m.name), out decimal v) ? v : 0);
            numBlackLevel.Value = Math.Min(numBlackLevel.Maximum, decimal.TryParse(Stored("BlackLevel", "0", m.name), out v) ? v : 0);
            numAgain.Value = Math.Min(100, decimal.TryParse(Stored("Again", "100", m.name), out v) ? v : 100);
            numHeating.Value = Math.Max(0, Math.Min(numHeating.Maximum, decimal.TryParse(Stored("Heating", null, m.name), out v) ? v : 0));
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            dev = cameras[comboBoxCamera.SelectedIndex];
            camid = dev.id;
            bitdepth = chkBitDepth.Checked && 0 != (flag & 0x20000F000ul);
            raw = chkRaw.Checked;
            skip = chkSkip.Checked && chkSkip.Enabled;
            islcg = chkLcg.Checked && chkLcg.Enabled;
            islownoise = chkLowNoise.Checked;
            heating = (int)numHeating.Value;
            speed = (ushort)numSpeed.Value;
            blacklevel = (ushort)numBlackLevel.Value;
            again = (ushort)numAgain.Value;
            using (var p = new Profile { DeviceType = "Camera" })
            {
                string model = dev.model.name;
                p.WriteValue(driverID, "Camid", camid);
                p.WriteValue(driverID, "BitDepth", bitdepth ? "true" : "false", model);
                p.WriteValue(driverID, "Raw", raw ? "true" : "false", model);
                p.WriteValue(driverID, "Skip", skip ? "true" : "false", model);
                p.WriteValue(driverID, "Lcg", islcg ? "true" : "false", model);
                p.WriteValue(driverID, "Speed", speed.ToString(), model);
                p.WriteValue(driverID, "BlackLevel", blacklevel.ToString(), model);
                p.WriteValue(driverID, "Again", again.ToString(), model);
                p.WriteValue(driverID, "LowNoise", islownoise ? "true" : "false", model);
                if (numHeating.Enabled)
                    p.WriteValue(driverID, "Heating", heating.ToString(), model);
            }
        }
    }
}
