/*
 * Builds and runs the setup window for the Meross switch driver. The constructor takes a
 * DriverSettings object, InitializeComponent lays out the themed controls, and LoadValues copies
 * the settings into them. Each action button except IMPORT first calls ApplyValues, which commits
 * any grid edit, writes the controls back into that same Settings object, validates the routing
 * grid and normalizes the result. The connection tests, key lookup and export then read from
 * Settings, not from the controls. The routing grid holds one row per ASCOM switch id and its row
 * count follows the MAX SWITCH spinner, while import and export carry the same data through a JSON
 * file with a fixed type marker.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;
using System.Windows.Forms;

namespace ASCOM.Meross.Switch
{
    internal sealed class SetupDialogForm : Form
    {
        /// <summary>
        /// Input controls are created once as fields so LoadValues, ApplyValues and the grid
        /// helpers can read and write them after InitializeComponent has placed them in the layout.
        /// </summary>
        private readonly TextBox hostTextBox = new TextBox();
        private readonly NumericUpDown portNumeric = new NumericUpDown();
        private readonly CheckBox useHttpsCheckBox = new CheckBox();
        private readonly TextBox keyTextBox = new TextBox();
        private readonly Button findKeyButton = new Button();
        private readonly NumericUpDown maxSwitchNumeric = new NumericUpDown();
        private readonly DataGridView mappingGrid = new DataGridView();
        private readonly NumericUpDown timeoutNumeric = new NumericUpDown();
        private readonly CheckBox traceCheckBox = new CheckBox();
        private readonly Button testButton = new Button();
        private readonly Button exportButton = new Button();
        private readonly Button importButton = new Button();
        private readonly Button okButton = new Button();
        private readonly Button cancelButton = new Button();
        /// <summary>
        /// Shared dark palette used by the static styling helpers; StyleCommandButton compares
        /// against PanelLineColor by value to choose light or dark button text.
        /// </summary>
        private static readonly Color PanelBackColor = Color.FromArgb(37, 44, 50);
        private static readonly Color PanelFaceColor = Color.FromArgb(48, 57, 64);
        private static readonly Color PanelLineColor = Color.FromArgb(86, 96, 102);
        private static readonly Color TextColor = Color.FromArgb(231, 235, 238);
        private static readonly Color MutedTextColor = Color.FromArgb(174, 183, 188);
        private static readonly Color InputBackColor = Color.FromArgb(229, 234, 234);
        private static readonly Color AccentColor = Color.FromArgb(231, 168, 60);
        private static readonly Color GreenLampColor = Color.FromArgb(82, 205, 118);
        private static readonly Color RedButtonColor = Color.FromArgb(160, 58, 56);

        /// <summary>
        /// Keeps a reference to the caller's settings object instead of a copy, so APPLY, TEST,
        /// EXPORT and IMPORT all write their values straight into the caller's instance.
        /// </summary>
        public SetupDialogForm(DriverSettings settings)
        {
            if (settings == null)
            {
                throw new ArgumentNullException("settings");
            }

            // Settings must be assigned before InitializeComponent and LoadValues, because
            // LoadValues reads every value from it.
            Settings = settings;
            InitializeComponent();
            LoadValues();
        }

        public DriverSettings Settings { get; private set; }

        /// <summary>
        /// Lays out three stacked rows: a 74 px header, a content area that fills the rest, and a
        /// 58 px footer. The content area has a fixed 360 px left column with NETWORK CONTROL above
        /// DRIVER OUTPUT, and the routing matrix on the right spanning both rows. The footer
        /// buttons flow right to left, so CANCEL, added first, ends up rightmost. Enter triggers
        /// APPLY through AcceptButton, and Escape triggers CANCEL, which closes with
        /// DialogResult.Cancel.
        /// </summary>
        private void InitializeComponent()
        {
            Text = "Meross Switch Control Panel";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            MaximizeBox = false;
            MinimizeBox = false;
            ClientSize = new Size(860, 600);
            Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 9F, FontStyle.Regular);
            BackColor = PanelBackColor;

            TableLayoutPanel outer = new TableLayoutPanel();
            outer.Dock = DockStyle.Fill;
            outer.ColumnCount = 1;
            outer.RowCount = 3;
            outer.Padding = new Padding(14);
            outer.BackColor = PanelBackColor;
            outer.RowStyles.Add(new RowStyle(SizeType.Absolute, 74F));
            outer.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            outer.RowStyles.Add(new RowStyle(SizeType.Absolute, 58F));

            outer.Controls.Add(CreateHeaderPanel(), 0, 0);

            TableLayoutPanel content = new TableLayoutPanel();
            content.Dock = DockStyle.Fill;
            content.ColumnCount = 2;
            content.RowCount = 2;
            content.Margin = new Padding(0, 10, 0, 10);
            content.BackColor = PanelBackColor;
            content.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 360F));
            content.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            content.RowStyles.Add(new RowStyle(SizeType.Absolute, 278F));
            content.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));

            TableLayoutPanel networkBody;
            Panel networkGroup = CreateSection("NETWORK CONTROL", out networkBody);
            networkBody.ColumnCount = 2;
            networkBody.RowCount = 4;
            networkBody.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 96F));
            networkBody.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));

            AddSettingRow(networkBody, "HOST / IP", hostTextBox, 0);
            portNumeric.Minimum = 1;
            portNumeric.Maximum = 65535;
            AddSettingRow(networkBody, "PORT", portNumeric, 1);
            useHttpsCheckBox.Text = "Use HTTPS";
            StyleToggle(useHttpsCheckBox);
            AddSettingRow(networkBody, "HTTPS", useHttpsCheckBox, 2);

            TableLayoutPanel keyRow = new TableLayoutPanel();
            keyRow.Dock = DockStyle.Fill;
            keyRow.ColumnCount = 2;
            keyRow.RowCount = 1;
            keyRow.Margin = new Padding(0);
            keyRow.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            keyRow.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 54F));
            keyRow.RowStyles.Add(new RowStyle(SizeType.Absolute, 25F));
            StyleInput(keyTextBox);
            keyTextBox.Dock = DockStyle.Fill;
            findKeyButton.Text = "TEST";
            findKeyButton.Dock = DockStyle.Top;
            findKeyButton.Height = 25;
            StyleActionButton(findKeyButton, AccentColor);
            findKeyButton.Click += FindKeyButton_Click;
            keyRow.Controls.Add(keyTextBox, 0, 0);
            keyRow.Controls.Add(findKeyButton, 1, 0);
            AddSettingRow(networkBody, "MEROSS KEY", keyRow, 3);

            content.Controls.Add(networkGroup, 0, 0);

            TableLayoutPanel outputBody;
            Panel outputGroup = CreateSection("DRIVER OUTPUT", out outputBody);
            outputBody.ColumnCount = 2;
            outputBody.RowCount = 3;
            outputBody.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 118F));
            outputBody.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));

            maxSwitchNumeric.Minimum = 1;
            maxSwitchNumeric.Maximum = 32;
            maxSwitchNumeric.ValueChanged += MaxSwitchNumeric_ValueChanged;
            AddSettingRow(outputBody, "MAX SWITCH", maxSwitchNumeric, 0);
            timeoutNumeric.Minimum = 1000;
            timeoutNumeric.Maximum = 60000;
            timeoutNumeric.Increment = 500;
            AddSettingRow(outputBody, "TIMEOUT ms", timeoutNumeric, 1);
            traceCheckBox.Text = "Enable ASCOM trace logging";
            StyleToggle(traceCheckBox);
            AddSettingRow(outputBody, "TRACE LOG", traceCheckBox, 2);

            content.Controls.Add(outputGroup, 0, 1);

            TableLayoutPanel matrixBody;
            Panel matrixGroup = CreateSection("SWITCH ROUTING MATRIX", out matrixBody);
            matrixBody.ColumnCount = 1;
            matrixBody.RowCount = 1;
            matrixBody.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            matrixBody.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            ConfigureMappingGrid();
            matrixBody.Controls.Add(mappingGrid, 0, 0);

            content.Controls.Add(matrixGroup, 1, 0);
            content.SetRowSpan(matrixGroup, 2);
            outer.Controls.Add(content, 0, 1);

            Panel footer = new Panel();
            footer.Dock = DockStyle.Fill;
            footer.Padding = new Padding(0, 8, 0, 0);
            footer.BackColor = PanelBackColor;

            Label footerText = new Label();
            footerText.AutoSize = false;
            footerText.Dock = DockStyle.Left;
            footerText.Width = 200;
            footerText.Text = "ASCOM Meross Switch Driver";
            footerText.ForeColor = TextColor;
            footerText.BackColor = PanelBackColor;
            footerText.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 8.5F, FontStyle.Bold);
            footerText.TextAlign = ContentAlignment.MiddleLeft;

            FlowLayoutPanel buttons = new FlowLayoutPanel();
            buttons.FlowDirection = FlowDirection.RightToLeft;
            buttons.Dock = DockStyle.Right;
            buttons.Width = 600;
            buttons.BackColor = PanelBackColor;
            buttons.WrapContents = false;
            okButton.Text = "APPLY";
            StyleCommandButton(okButton, AccentColor);
            okButton.Click += OkButton_Click;
            cancelButton.Text = "CANCEL";
            StyleCommandButton(cancelButton, PanelLineColor);
            cancelButton.DialogResult = DialogResult.Cancel;
            testButton.Text = "TEST LINK";
            StyleCommandButton(testButton, GreenLampColor);
            testButton.Click += TestButton_Click;
            exportButton.Text = "EXPORT";
            StyleCommandButton(exportButton, AccentColor);
            exportButton.Click += ExportButton_Click;
            importButton.Text = "IMPORT";
            StyleCommandButton(importButton, PanelLineColor);
            importButton.Click += ImportButton_Click;

            buttons.Controls.Add(cancelButton);
            buttons.Controls.Add(okButton);
            buttons.Controls.Add(exportButton);
            buttons.Controls.Add(importButton);
            buttons.Controls.Add(testButton);

            footer.Controls.Add(buttons);
            footer.Controls.Add(footerText);
            outer.Controls.Add(footer, 0, 2);

            AcceptButton = okButton;
            CancelButton = cancelButton;
            Controls.Add(outer);
        }

        /// <summary>
        /// Creates the title bar with the window caption docked left and a right-docked strip of
        /// three status lamps.
        /// </summary>
        private static Panel CreateHeaderPanel()
        {
            Panel panel = new Panel();
            panel.Dock = DockStyle.Fill;
            panel.BackColor = PanelFaceColor;
            panel.BorderStyle = BorderStyle.FixedSingle;
            panel.Padding = new Padding(16, 10, 16, 10);

            Label title = new Label();
            title.AutoSize = false;
            title.Dock = DockStyle.Left;
            title.Width = 420;
            title.Text = "MEROSS SWITCH CONTROL PANEL";
            title.ForeColor = TextColor;
            title.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 14F, FontStyle.Bold);
            title.TextAlign = ContentAlignment.MiddleLeft;

            FlowLayoutPanel lamps = new FlowLayoutPanel();
            lamps.Dock = DockStyle.Right;
            lamps.Width = 280;
            lamps.FlowDirection = FlowDirection.LeftToRight;
            lamps.WrapContents = false;
            lamps.Padding = new Padding(0, 13, 0, 0);
            lamps.BackColor = PanelFaceColor;
            // Each lamp's color is fixed when it is created here; nothing in this class changes a
            // lamp after construction.
            lamps.Controls.Add(CreatePilotLight("LAN", GreenLampColor));
            lamps.Controls.Add(CreatePilotLight("KEY", AccentColor));
            lamps.Controls.Add(CreatePilotLight("ASCOM", GreenLampColor));

            panel.Controls.Add(lamps);
            panel.Controls.Add(title);
            return panel;
        }

        /// <summary>
        /// Returns a fixed-size 84 by 28 label showing a bullet glyph in front of the text, drawn
        /// in the given color on the header background.
        /// </summary>
        private static Control CreatePilotLight(string text, Color color)
        {
            Label label = new Label();
            label.AutoSize = false;
            label.Width = 84;
            label.Height = 28;
            label.Margin = new Padding(8, 0, 0, 0);
            label.Text = "● " + text;
            label.ForeColor = color;
            label.BackColor = PanelFaceColor;
            label.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 9F, FontStyle.Bold);
            label.TextAlign = ContentAlignment.MiddleLeft;
            return label;
        }

        /// <summary>
        /// Creates a bordered section panel with a 30 px accent-colored title row and returns the
        /// empty body table through the out parameter. The caller must set the body's column and
        /// row counts and fill it; the right margin of 10 keeps the left and right columns of the
        /// content area apart.
        /// </summary>
        private static Panel CreateSection(string title, out TableLayoutPanel body)
        {
            Panel panel = new Panel();
            panel.Dock = DockStyle.Fill;
            panel.BackColor = PanelFaceColor;
            panel.BorderStyle = BorderStyle.FixedSingle;
            panel.Padding = new Padding(10);
            panel.Margin = new Padding(0, 0, 10, 0);

            TableLayoutPanel outer = new TableLayoutPanel();
            outer.Dock = DockStyle.Fill;
            outer.ColumnCount = 1;
            outer.RowCount = 2;
            outer.Margin = new Padding(0);
            outer.BackColor = PanelFaceColor;
            outer.RowStyles.Add(new RowStyle(SizeType.Absolute, 30F));
            outer.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));

            Label header = new Label();
            header.Dock = DockStyle.Fill;
            header.Text = title;
            header.ForeColor = AccentColor;
            header.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 9.5F, FontStyle.Bold);
            header.TextAlign = ContentAlignment.MiddleLeft;

            body = new TableLayoutPanel();
            body.Dock = DockStyle.Fill;
            body.Margin = new Padding(0);
            body.BackColor = PanelFaceColor;

            outer.Controls.Add(header, 0, 0);
            outer.Controls.Add(body, 0, 1);
            panel.Controls.Add(outer);
            return panel;
        }

        /// <summary>
        /// Adds one label and control pair at the given row index and appends a fixed 45 px row
        /// style. Because the style is appended rather than placed at an index, callers must add
        /// rows in order 0, 1, 2 and so on for each row's height to line up.
        /// </summary>
        private static void AddSettingRow(TableLayoutPanel layout, string text, Control control, int row)
        {
            layout.RowStyles.Add(new RowStyle(SizeType.Absolute, 45F));

            Label label = new Label();
            label.Text = text;
            label.ForeColor = MutedTextColor;
            label.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 8.5F, FontStyle.Bold);
            label.TextAlign = ContentAlignment.MiddleLeft;
            label.Dock = DockStyle.Fill;
            label.Margin = new Padding(0, 0, 8, 6);

            control.Margin = new Padding(0, 0, 0, 6);
            control.Anchor = AnchorStyles.Left | AnchorStyles.Right;

            // Checkboxes keep their toggle styling, and the key row is a nested table whose text
            // box was styled on its own, so only plain inputs such as the text box and spinners
            // get the input colors here.
            if (!(control is CheckBox) && !(control is TableLayoutPanel))
            {
                StyleInput(control);
            }

            layout.Controls.Add(label, 0, row);
            layout.Controls.Add(control, 1, row);
        }

        /// <summary>
        /// Gives an input a light background, dark bold text and a 25 px height, matching the
        /// height of the key row's TEST button.
        /// </summary>
        private static void StyleInput(Control control)
        {
            control.BackColor = InputBackColor;
            control.ForeColor = Color.FromArgb(22, 27, 30);
            control.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 9F, FontStyle.Bold);
            control.Height = 25;
        }

        /// <summary>
        /// Builds a four-column grid whose rows can only be added or removed through
        /// UpdateMappingRowCount and LoadMappingRows, because user add and delete are turned off.
        /// The read-only Id column holds the ASCOM switch number, and the Host, Channel and Name
        /// columns are edited as text and parsed later by ApplyMappingRows.
        /// </summary>
        private void ConfigureMappingGrid()
        {
            mappingGrid.AllowUserToAddRows = false;
            mappingGrid.AllowUserToDeleteRows = false;
            mappingGrid.AllowUserToResizeRows = false;
            mappingGrid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill;
            mappingGrid.BackgroundColor = Color.FromArgb(27, 32, 36);
            mappingGrid.BorderStyle = BorderStyle.None;
            mappingGrid.CellBorderStyle = DataGridViewCellBorderStyle.SingleHorizontal;
            mappingGrid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single;
            mappingGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            mappingGrid.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(63, 74, 82);
            mappingGrid.ColumnHeadersDefaultCellStyle.ForeColor = TextColor;
            mappingGrid.ColumnHeadersDefaultCellStyle.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 8.5F, FontStyle.Bold);
            mappingGrid.ColumnHeadersDefaultCellStyle.SelectionBackColor = Color.FromArgb(63, 74, 82);
            mappingGrid.Dock = DockStyle.Fill;
            mappingGrid.EnableHeadersVisualStyles = false;
            mappingGrid.GridColor = PanelLineColor;
            mappingGrid.MultiSelect = false;
            mappingGrid.RowHeadersVisible = false;
            mappingGrid.RowTemplate.Height = 28;
            mappingGrid.SelectionMode = DataGridViewSelectionMode.CellSelect;
            mappingGrid.DefaultCellStyle.BackColor = Color.FromArgb(220, 227, 227);
            mappingGrid.DefaultCellStyle.ForeColor = Color.FromArgb(21, 26, 28);
            mappingGrid.DefaultCellStyle.SelectionBackColor = Color.FromArgb(231, 168, 60);
            mappingGrid.DefaultCellStyle.SelectionForeColor = Color.FromArgb(21, 26, 28);
            mappingGrid.AlternatingRowsDefaultCellStyle.BackColor = Color.FromArgb(202, 211, 211);
            // Column names are used as cell keys in UpdateMappingRowCount and ApplyMappingRows, so
            // renaming one here requires matching changes there.
            mappingGrid.Columns.Add(new DataGridViewTextBoxColumn { Name = "Id", HeaderText = "ASCOM ID", ReadOnly = true, FillWeight = 18 });
            mappingGrid.Columns.Add(new DataGridViewTextBoxColumn { Name = "Host", HeaderText = "IP address", FillWeight = 42 });
            mappingGrid.Columns.Add(new DataGridViewTextBoxColumn { Name = "Channel", HeaderText = "Channel", FillWeight = 18 });
            mappingGrid.Columns.Add(new DataGridViewTextBoxColumn { Name = "Name", HeaderText = "Switch name", FillWeight = 42 });
        }

        private static void StyleToggle(CheckBox checkBox)
        {
            checkBox.ForeColor = TextColor;
            checkBox.BackColor = PanelFaceColor;
            checkBox.FlatStyle = FlatStyle.Flat;
            checkBox.AutoSize = true;
            checkBox.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 9F, FontStyle.Bold);
        }

        private static void StyleActionButton(Button button, Color accent)
        {
            button.BackColor = accent;
            button.ForeColor = Color.FromArgb(20, 24, 26);
            button.FlatStyle = FlatStyle.Flat;
            button.FlatAppearance.BorderColor = Color.FromArgb(245, 216, 150);
            button.FlatAppearance.BorderSize = 1;
            button.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 8F, FontStyle.Bold);
        }

        private static void StyleCommandButton(Button button, Color color)
        {
            button.Width = 112;
            button.Height = 34;
            button.Margin = new Padding(8, 0, 0, 0);
            button.BackColor = color;
            // Gray buttons get light text and all other colors get dark text, so CANCEL and IMPORT
            // read light on gray while APPLY, EXPORT and TEST LINK read dark on amber or green.
            button.ForeColor = color == PanelLineColor ? TextColor : Color.FromArgb(20, 24, 26);
            button.FlatStyle = FlatStyle.Flat;
            button.FlatAppearance.BorderColor = Color.FromArgb(214, 220, 222);
            button.FlatAppearance.BorderSize = 1;
            button.Font = new Font(SystemFonts.MessageBoxFont.FontFamily, 8.5F, FontStyle.Bold);
        }

        /// <summary>
        /// NumericUpDown throws when given a value outside its range, so the saved port must lie in
        /// 1–65535, the switch count in 1–32 and the timeout in 1000–60000 ms.
        /// </summary>
        private void LoadValues()
        {
            hostTextBox.Text = Settings.Host;
            portNumeric.Value = Settings.Port;
            useHttpsCheckBox.Checked = Settings.UseHttps;
            keyTextBox.Text = Settings.DeviceKey;
            // Setting the switch count raises ValueChanged, which resizes the grid with default
            // rows. LoadMappingRows runs next and rebuilds every row from Settings, replacing
            // those defaults.
            maxSwitchNumeric.Value = Settings.MaxSwitchCount;
            LoadMappingRows();
            timeoutNumeric.Value = Settings.TimeoutMilliseconds;
            traceCheckBox.Checked = Settings.TraceEnabled;
        }

        /// <summary>
        /// A validation or parse error thrown by ApplyValues is shown in a message box and the
        /// dialog stays open. Only a clean apply sets DialogResult.OK and closes it.
        /// </summary>
        private void OkButton_Click(object sender, EventArgs e)
        {
            try
            {
                ApplyValues();
                DialogResult = DialogResult.OK;
                Close();
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, "Meross Switch Setup", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Applies the current values, then builds a separate client for each switch id from that
        /// switch's own settings and reads the power state of its channel. For example, with two
        /// switches it produces lines like "ASCOM 0 -&gt; host channel 0: On". The first failing
        /// switch throws out of the loop, so no partial report is shown, only the failure message.
        /// </summary>
        private void TestButton_Click(object sender, EventArgs e)
        {
            try
            {
                ApplyValues();
                StringBuilder detail = new StringBuilder();
                for (short id = 0; id < Settings.MaxSwitchCount; id++)
                {
                    string host = Settings.GetHostForSwitch(id);
                    short channel = Settings.GetChannelForSwitch(id);
                    MerossClient client = new MerossClient(Settings.CreateForSwitch(id), delegate { });
                    bool state = client.GetPowerState(channel);
                    detail.AppendLine("ASCOM " + id + " -> " + host + " channel " + channel + ": " + (state ? "On" : "Off"));
                }
                MessageBox.Show(this, "Connected." + Environment.NewLine + detail, "Meross Switch", MessageBoxButtons.OK, MessageBoxIcon.Information);
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, BuildConnectionFailureMessage(ex), "Meross Switch Test Failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// With a key already entered, this only checks it against every mapped switch. With a
        /// blank key it asks the client to discover one from the configured host. A discovered key
        /// is written to both the text box and Settings so that a later APPLY keeps it.
        /// </summary>
        private void FindKeyButton_Click(object sender, EventArgs e)
        {
            try
            {
                ApplyValues();

                if (!string.IsNullOrWhiteSpace(Settings.DeviceKey))
                {
                    TestConfiguredKey();
                    return;
                }

                // Discovery uses the dialog-wide Settings, meaning the top-level host, port and
                // HTTPS choice rather than any per-switch routing entry.
                MerossClient client = new MerossClient(Settings, delegate { });
                MerossKeyDiscoveryResult result = client.FindDeviceKeyFromIp();

                if (result.Found)
                {
                    keyTextBox.Text = result.DeviceKey;
                    Settings.DeviceKey = result.DeviceKey;
                    MessageBox.Show(this, result.Message, "Meross Key", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
                else
                {
                    MessageBox.Show(this, result.Message, "Meross Key Not Found", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, BuildConnectionFailureMessage(ex), "Meross Key Check Failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Performs the same per-switch power-state check as TEST LINK and reports success in
        /// Japanese. Any exception propagates to the caller's handler.
        /// </summary>
        private void TestConfiguredKey()
        {
            StringBuilder detail = new StringBuilder();
            for (short id = 0; id < Settings.MaxSwitchCount; id++)
            {
                string host = Settings.GetHostForSwitch(id);
                short channel = Settings.GetChannelForSwitch(id);
                MerossClient client = new MerossClient(Settings.CreateForSwitch(id), delegate { });
                bool state = client.GetPowerState(channel);
                detail.AppendLine("ASCOM " + id + " -> " + host + " channel " + channel + ": " + (state ? "On" : "Off"));
            }

            MessageBox.Show(this, "入力されたMeross keyで接続できました。" + Environment.NewLine + detail, "Meross Key", MessageBoxButtons.OK, MessageBoxIcon.Information);
        }

        /// <summary>
        /// Looks for a WebException either as the exception itself or as its direct inner
        /// exception. Only a ConnectionClosed status gets the extended hint text about the HTTPS
        /// setting, the usual port 80, and checking that the key belongs to the device's account.
        /// Every other error returns its plain message, and a null exception gets a generic
        /// connection-failure text.
        /// </summary>
        private static string BuildConnectionFailureMessage(Exception ex)
        {
            if (ex == null)
            {
                return "Meross機器への接続に失敗しました。";
            }

            WebException web = ex as WebException;
            WebException innerWeb = ex.InnerException as WebException;
            if (web == null)
            {
                web = innerWeb;
            }

            if (web != null && web.Status == WebExceptionStatus.ConnectionClosed)
            {
                return "Meross機器が接続を閉じました。" + Environment.NewLine +
                    "HTTPSは通常オフ、Portは通常80です。" + Environment.NewLine +
                    "それでも同じ場合は、Meross keyがその機器を登録したアカウントのキーか確認してください。" + Environment.NewLine +
                    Environment.NewLine +
                    "詳細: " + ex.Message;
            }

            return ex.Message;
        }

        /// <summary>
        /// Pushes every control value into Settings and throws InvalidOperationException on a bad
        /// grid row, so callers must catch. On a throw, the fields assigned before the failing step
        /// have already been written into Settings.
        /// </summary>
        private void ApplyValues()
        {
            // Commits a cell that is still being edited, so text the user has typed but not
            // confirmed is included instead of the cell's previous value.
            if (mappingGrid.IsCurrentCellDirty)
            {
                mappingGrid.CommitEdit(DataGridViewDataErrorContexts.Commit);
            }
            mappingGrid.EndEdit();

            Settings.Host = hostTextBox.Text.Trim();
            Settings.Port = (int)portNumeric.Value;
            Settings.UseHttps = useHttpsCheckBox.Checked;
            Settings.DeviceKey = keyTextBox.Text.Trim();
            // MaxSwitchCount must be set before ApplyMappingRows, which sizes its arrays from it.
            // The spinner's 1–32 range keeps the short cast exact.
            Settings.MaxSwitchCount = (short)maxSwitchNumeric.Value;
            ApplyMappingRows();
            Settings.TimeoutMilliseconds = (int)timeoutNumeric.Value;
            Settings.TraceEnabled = traceCheckBox.Checked;
            // Normalize runs last so it sees the complete set of maps and top-level values
            // together.
            Settings.Normalize();
        }

        /// <summary>
        /// Keeps the grid's row count equal to the spinner as the user changes it, preserving the
        /// edits already made in the remaining rows.
        /// </summary>
        private void MaxSwitchNumeric_ValueChanged(object sender, EventArgs e)
        {
            UpdateMappingRowCount((int)maxSwitchNumeric.Value);
        }

        /// <summary>
        /// Rebuilds the grid from scratch with one row per switch, filling the Id, Host, Channel
        /// and Name cells in column order.
        /// </summary>
        private void LoadMappingRows()
        {
            mappingGrid.Rows.Clear();
            for (short id = 0; id < Settings.MaxSwitchCount; id++)
            {
                mappingGrid.Rows.Add(
                    id.ToString(),
                    Settings.GetHostForSwitch(id),
                    Settings.GetChannelForSwitch(id).ToString(),
                    Settings.GetSwitchName(id));
            }
        }

        /// <summary>
        /// Grows or shrinks the grid to count rows. A new first row takes the host text box value,
        /// and each later row copies the host of the row above. The channel cycles as id % 4 and
        /// the name is numbered from 1; for example, adding id 5 gives channel 1 and the name
        /// "Meross Outlet 6". Rows are removed from the end, and the Id column is then rewritten as
        /// 0..n-1.
        /// </summary>
        private void UpdateMappingRowCount(int count)
        {
            while (mappingGrid.Rows.Count < count)
            {
                int id = mappingGrid.Rows.Count;
                string host = id == 0 ? hostTextBox.Text.Trim() : Convert.ToString(mappingGrid.Rows[mappingGrid.Rows.Count - 1].Cells["Host"].Value);
                int channel = id % 4;
                mappingGrid.Rows.Add(id.ToString(), host, channel.ToString(), "Meross Outlet " + (id + 1));
            }

            while (mappingGrid.Rows.Count > count)
            {
                mappingGrid.Rows.RemoveAt(mappingGrid.Rows.Count - 1);
            }

            for (int row = 0; row < mappingGrid.Rows.Count; row++)
            {
                mappingGrid.Rows[row].Cells["Id"].Value = row.ToString();
            }
        }

        /// <summary>
        /// Reads exactly MaxSwitchCount rows into fresh host, channel and name arrays, then
        /// replaces all three maps at once. Nothing in Settings changes if any row fails
        /// validation.
        /// </summary>
        private void ApplyMappingRows()
        {
            string[] hosts = new string[Settings.MaxSwitchCount];
            short[] channels = new short[Settings.MaxSwitchCount];
            string[] names = new string[Settings.MaxSwitchCount];

            for (int i = 0; i < Settings.MaxSwitchCount; i++)
            {
                if (i >= mappingGrid.Rows.Count)
                {
                    throw new InvalidOperationException("Switch mapping row " + i + " is missing.");
                }

                DataGridViewRow row = mappingGrid.Rows[i];
                string host = Convert.ToString(row.Cells["Host"].Value).Trim();
                if (string.IsNullOrWhiteSpace(host))
                {
                    throw new InvalidOperationException("ASCOM ID " + i + " のIP addressを入力してください。");
                }

                int channel;
                // A channel must parse as an integer in 0–32767, so the later cast to short cannot
                // overflow. For example, "-1", "abc" or "40000" are all rejected.
                if (!int.TryParse(Convert.ToString(row.Cells["Channel"].Value).Trim(), out channel) || channel < 0 || channel > 32767)
                {
                    throw new InvalidOperationException("ASCOM ID " + i + " のChannelは0以上の数値で入力してください。");
                }

                hosts[i] = host;
                channels[i] = (short)channel;
                names[i] = Convert.ToString(row.Cells["Name"].Value).Trim();
                // A blank name falls back to a numbered default, so row index 2 becomes "Meross
                // Outlet 3".
                if (string.IsNullOrWhiteSpace(names[i]))
                {
                    names[i] = "Meross Outlet " + (i + 1);
                }
            }

            Settings.HostMap = hosts;
            Settings.ChannelMap = channels;
            Settings.SwitchNames = names;
        }

        /// <summary>
        /// Serializes from Settings, not from the grid, so callers must run ApplyValues first. The
        /// FileType marker written here is the same string ParseExportJson requires.
        /// </summary>
        private string BuildExportJson()
        {
            SettingsExportFile file = new SettingsExportFile();
            file.FileType = "ASCOM.Meross.Switch.Settings";
            file.Version = 1;
            file.NetworkControl = new NetworkControlExport
            {
                Host = Settings.Host,
                Port = Settings.Port,
                UseHttps = Settings.UseHttps,
                DeviceKey = Settings.DeviceKey
            };
            file.SwitchRoutingMatrix = new List<SwitchRouteExport>();

            for (short id = 0; id < Settings.MaxSwitchCount; id++)
            {
                file.SwitchRoutingMatrix.Add(new SwitchRouteExport
                {
                    AscomId = id,
                    Host = Settings.GetHostForSwitch(id),
                    Channel = Settings.GetChannelForSwitch(id),
                    SwitchName = Settings.GetSwitchName(id)
                });
            }

            JavaScriptSerializer serializer = new JavaScriptSerializer();
            return serializer.Serialize(file);
        }

        /// <summary>
        /// Rejects empty text, unparseable JSON, a wrong FileType, and missing sections. It also
        /// checks that the row count and port fit the dialog's spinner ranges and that every row is
        /// present, has a channel in 0–32767 and a non-blank host. After these checks,
        /// ApplyImportedSettings and LoadValues cannot fail on range or null.
        /// </summary>
        private static SettingsExportFile ParseExportJson(string json)
        {
            if (string.IsNullOrWhiteSpace(json))
            {
                throw new InvalidOperationException("インポートファイルが空です。");
            }

            SettingsExportFile file;
            try
            {
                JavaScriptSerializer serializer = new JavaScriptSerializer();
                file = serializer.Deserialize<SettingsExportFile>(json);
            }
            catch (Exception ex)
            {
                // Wraps serializer errors in a localized message while keeping the original
                // exception as the inner exception.
                throw new InvalidOperationException("設定ファイルをJSONとして読み込めません。詳細: " + ex.Message, ex);
            }

            if (file == null || file.FileType != "ASCOM.Meross.Switch.Settings" || file.NetworkControl == null || file.SwitchRoutingMatrix == null)
            {
                throw new InvalidOperationException("Meross Switch設定ファイルではありません。");
            }

            if (file.SwitchRoutingMatrix.Count < 1 || file.SwitchRoutingMatrix.Count > 32)
            {
                throw new InvalidOperationException("Switch routing matrixの行数は1から" + 32 + "の範囲で指定してください。");
            }

            if (file.NetworkControl.Port < 1 || file.NetworkControl.Port > 65535)
            {
                throw new InvalidOperationException("Network controlのPortは1から65535の範囲で指定してください。");
            }

            for (int i = 0; i < file.SwitchRoutingMatrix.Count; i++)
            {
                SwitchRouteExport route = file.SwitchRoutingMatrix[i];
                if (route == null)
                {
                    throw new InvalidOperationException("Switch routing matrix row " + i + " が空です。");
                }
                if (route.Channel < 0 || route.Channel > 32767)
                {
                    throw new InvalidOperationException("ASCOM ID " + i + " のChannelは0以上の数値で指定してください。");
                }
                if (string.IsNullOrWhiteSpace(route.Host))
                {
                    throw new InvalidOperationException("ASCOM ID " + i + " のIP addressを指定してください。");
                }
            }

            return file;
        }

        /// <summary>
        /// Writes the imported values straight into Settings, normalizes them, and then reloads
        /// every control from Settings. The routing row count becomes the new switch count. Row
        /// hosts can be trimmed without a null check here only because ParseExportJson has already
        /// rejected blank hosts.
        /// </summary>
        private void ApplyImportedSettings(SettingsExportFile imported)
        {
            Settings.Host = imported.NetworkControl.Host == null ? string.Empty : imported.NetworkControl.Host.Trim();
            Settings.Port = imported.NetworkControl.Port;
            Settings.UseHttps = imported.NetworkControl.UseHttps;
            Settings.DeviceKey = imported.NetworkControl.DeviceKey == null ? string.Empty : imported.NetworkControl.DeviceKey.Trim();
            Settings.MaxSwitchCount = (short)imported.SwitchRoutingMatrix.Count;

            string[] hosts = new string[Settings.MaxSwitchCount];
            short[] channels = new short[Settings.MaxSwitchCount];
            string[] names = new string[Settings.MaxSwitchCount];

            for (int i = 0; i < imported.SwitchRoutingMatrix.Count; i++)
            {
                SwitchRouteExport route = imported.SwitchRoutingMatrix[i];
                hosts[i] = route.Host.Trim();
                channels[i] = (short)route.Channel;
                names[i] = string.IsNullOrWhiteSpace(route.SwitchName) ? "Meross Outlet " + (i + 1) : route.SwitchName.Trim();
            }

            Settings.HostMap = hosts;
            Settings.ChannelMap = channels;
            Settings.SwitchNames = names;
            Settings.Normalize();
            LoadValues();
        }

        /// <summary>
        /// Applies the current controls first so the exported file matches what is on screen. A
        /// grid validation error stops the export before any file dialog opens.
        /// </summary>
        private void ExportButton_Click(object sender, EventArgs e)
        {
            try
            {
                ApplyValues();
                using (SaveFileDialog dialog = new SaveFileDialog())
                {
                    dialog.Title = "Export Meross Switch Settings";
                    dialog.Filter = "Meross switch settings (*.json)|*.json|All files (*.*)|*.*";
                    dialog.DefaultExt = "json";
                    dialog.FileName = "MerossSwitchSettings.json";
                    dialog.AddExtension = true;
                    dialog.OverwritePrompt = true;

                    if (dialog.ShowDialog(this) != DialogResult.OK)
                    {
                        return;
                    }

                    // File.WriteAllText with Encoding.UTF8 writes a byte order mark, and the
                    // import path reads the file back with the same encoding.
                    File.WriteAllText(dialog.FileName, BuildExportJson(), Encoding.UTF8);
                    MessageBox.Show(this, "設定をエクスポートしました。", "Meross Switch Settings", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, "Meross Switch Export Failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Unlike the other actions, this does not apply the current controls first: the imported
        /// file replaces Settings and the controls completely. The dialog still has to be closed
        /// with APPLY to return OK.
        /// </summary>
        private void ImportButton_Click(object sender, EventArgs e)
        {
            try
            {
                using (OpenFileDialog dialog = new OpenFileDialog())
                {
                    dialog.Title = "Import Meross Switch Settings";
                    dialog.Filter = "Meross switch settings (*.json)|*.json|All files (*.*)|*.*";
                    dialog.CheckFileExists = true;
                    dialog.Multiselect = false;

                    if (dialog.ShowDialog(this) != DialogResult.OK)
                    {
                        return;
                    }

                    SettingsExportFile imported = ParseExportJson(File.ReadAllText(dialog.FileName, Encoding.UTF8));
                    ApplyImportedSettings(imported);
                    MessageBox.Show(this, "設定をインポートしました。保存するにはAPPLYを押してください。", "Meross Switch Settings", MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, "Meross Switch Import Failed", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Root of the JSON file. With JavaScriptSerializer, property names become the keys, giving
        /// a shape like
        /// {"FileType":...,"Version":1,"NetworkControl":{...},"SwitchRoutingMatrix":[...]}.
        /// </summary>
        private sealed class SettingsExportFile
        {
            public string FileType { get; set; }
            public int Version { get; set; }
            public NetworkControlExport NetworkControl { get; set; }
            public List<SwitchRouteExport> SwitchRoutingMatrix { get; set; }
        }

        /// <summary>
        /// Top-level connection values. Port and the key are validated or trimmed on import, and a
        /// null host or key becomes an empty string.
        /// </summary>
        private sealed class NetworkControlExport
        {
            public string Host { get; set; }
            public int Port { get; set; }
            public bool UseHttps { get; set; }
            public string DeviceKey { get; set; }
        }

        /// <summary>
        /// One routing row per ASCOM switch. Import takes the switch id from the row's list
        /// position, using Host, Channel and SwitchName from each entry.
        /// </summary>
        private sealed class SwitchRouteExport
        {
            public int AscomId { get; set; }
            public string Host { get; set; }
            public int Channel { get; set; }
            public string SwitchName { get; set; }
        }
    }
}
