/*
 * Shows a modal dialog where the user picks the serial port for the lens controller and sets trace
 * logging, then stores the port in DeviceSettings. ShowSetupDialog makes sure the form runs on an
 * STA thread, starting one if needed. RunSetupDialogApplication turns the result into a process
 * exit code, and TryShowExternalSetupDialog reads that code back when the dialog runs in a
 * separate process started with "/setup". Inside the form, the constructor builds the controls in
 * code and then fills them from stored settings. Port enumeration, the status lamp and the APPLY
 * validation all share the combo box text and treat NoPortsMessage as "no port".
 */
using ASCOM.LocalServer;
using ASCOM.Utilities;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.IO.Ports;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;

namespace ASCOM.FenmeZo.Focuser
{
    /// <summary>
    /// Dark-themed settings form with a single flow: pick or type a port, optionally toggle
    /// tracing, then APPLY to store the port or CANCEL to leave settings untouched.
    /// </summary>
    [ComVisible(false)] // Form not registered for COM
    public class SetupDialogForm : Form
    {
        /// <summary>
        /// Placeholder shown when no port is known. It is also used as a sentinel: every check
        /// compares the combo text to it ignoring case and treats a match as an empty selection.
        /// </summary>
        private const string NoPortsMessage = "No COM ports found";
        /// <summary>
        /// RGB palette for the dark theme. The amber and green accents also carry meaning: green
        /// marks a usable port selection and amber marks none.
        /// </summary>
        private static readonly Color ShellBackColor = Color.FromArgb(24, 28, 31);
        private static readonly Color PanelBackColor = Color.FromArgb(39, 45, 49);
        private static readonly Color PanelLineColor = Color.FromArgb(91, 103, 106);
        private static readonly Color TextColor = Color.FromArgb(229, 235, 232);
        private static readonly Color MutedTextColor = Color.FromArgb(166, 176, 172);
        private static readonly Color AccentAmber = Color.FromArgb(224, 167, 64);
        private static readonly Color AccentGreen = Color.FromArgb(93, 218, 139);
        private static readonly Color DarkInputColor = Color.FromArgb(12, 22, 22);
        /// <summary>
        /// May be null. Every use in this class is guarded, so the dialog works without a logger,
        /// but then tracing is neither logged nor applied.
        /// </summary>
        readonly TraceLogger tl; // Holder for a reference to the driver's trace logger

        private Button cmdOK;
        private Button cmdCancel;
        private Label label1;
        private Label label2;
        private Label statusText;
        private Panel statusLamp;
        private CheckBox chkTrace;
        private ComboBox comboBoxComPort;
        /// <summary>
        /// The timer and its attempt counter are shared by the Shown handler, which creates and
        /// starts the timer, and the Tick handler, which counts attempts and disposes the timer.
        /// </summary>
        private System.Windows.Forms.Timer foregroundTimer;
        private int foregroundAttempts;

        public static DialogResult ShowSetupDialog(TraceLogger tlDriver)
        {
            Server.DebugMarker("SetupDialogForm.ShowSetupDialog apartment=" + Thread.CurrentThread.GetApartmentState());

            // WinForms dialogs need a single-threaded apartment, so an STA caller can show the
            // form directly on its own thread.
            if (Thread.CurrentThread.GetApartmentState() == ApartmentState.STA)
            {
                return ShowModalDialog(tlDriver);
            }

            DialogResult dialogResult = DialogResult.Cancel;
            Exception dialogException = null;

            // Other callers get a dedicated STA thread. The result and any exception are captured
            // in locals so they can be handed back to the caller after Join.
            Thread dialogThread = new Thread(() =>
            {
                try
                {
                    dialogResult = ShowModalDialog(tlDriver);
                }
                catch (Exception ex)
                {
                    dialogException = ex;
                }
            });

            dialogThread.SetApartmentState(ApartmentState.STA);
            dialogThread.Start();
            // Join blocks the calling thread until the dialog closes, so the method stays
            // synchronous whichever thread path is taken.
            dialogThread.Join();

            if (dialogException != null)
            {
                // An exception raised on the dialog thread is rethrown here, so the caller sees
                // the failure instead of an apparent Cancel.
                throw dialogException;
            }

            return dialogResult;
        }

        public static DialogResult RunSetupDialogApplication(TraceLogger tlDriver)
        {
            DialogResult result = ShowSetupDialog(tlDriver);
            // Exit code 0 means the user applied settings, and 1 covers Cancel or closing the
            // window. TryShowExternalSetupDialog relies on this convention.
            Environment.ExitCode = result == DialogResult.OK ? 0 : 1;
            return result;
        }

        public static bool TryShowExternalSetupDialog()
        {
            try
            {
                Server.DebugMarker("TryShowExternalSetupDialog start");

                // Restarts this same executable with the "/setup" argument. The working directory
                // is the application base directory, so relative paths in the child process
                // resolve as they do here.
                ProcessStartInfo startInfo = new ProcessStartInfo
                {
                    FileName = Application.ExecutablePath,
                    Arguments = "/setup",
                    UseShellExecute = true,
                    WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory
                };

                using (Process process = Process.Start(startInfo))
                {
                    if (process == null)
                    {
                        Server.DebugMarker("TryShowExternalSetupDialog no process");
                        return false;
                    }

                    // Waits for the child process to end. A true result therefore means the dialog
                    // in that process returned OK, as long as the child reports through
                    // RunSetupDialogApplication.
                    process.WaitForExit();
                    Server.DebugMarker("TryShowExternalSetupDialog exitCode=" + process.ExitCode);
                    return process.ExitCode == 0;
                }
            }
            catch (Exception e)
            {
                // A failed launch, for example the user declining an elevation prompt, lands here
                // and is reported as false rather than thrown.
                Server.DebugMarker("TryShowExternalSetupDialog exception: " + e);
                return false;
            }
        }

        public SetupDialogForm(TraceLogger tlDriver)
        {
            Server.DebugMarker("SetupDialogForm ctor start");
            // BuildSettingsUi must run before InitUI, because InitUI writes to chkTrace and
            // comboBoxComPort, which only exist once the UI has been built.
            tl = tlDriver;

            // Build the WinForms UI in code so the .cs files stay the source of truth.
            BuildSettingsUi();

            // initialise controls and data
            InitUI();
            Server.DebugMarker("SetupDialogForm ctor end");
        }

        static DialogResult ShowModalDialog(TraceLogger tlDriver)
        {
            // The using block disposes the form and its controls as soon as ShowDialog returns, so
            // the form instance is never reused.
            using (SetupDialogForm dialog = new SetupDialogForm(tlDriver))
            {
                return dialog.ShowDialog();
            }
        }

        private void BuildSettingsUi()
        {
            Server.DebugMarker("BuildSettingsUi start");
            // SuspendLayout defers layout while many controls and properties are set. The
            // ResumeLayout and PerformLayout calls at the end apply all of it in one pass.
            SuspendLayout();

            Font = new Font("Segoe UI", 9F, FontStyle.Regular, GraphicsUnit.Point);
            // Font autoscaling is set after the base font, so the fixed pixel sizes below scale
            // with the system font settings.
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = ShellBackColor;

            ClientSize = new Size(568, 346);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimizeBox = false;
            Name = "SetupDialogForm";
            ShowInTaskbar = true;
            SizeGripStyle = SizeGripStyle.Hide;
            StartPosition = FormStartPosition.CenterScreen;
            Text = "FenmeZo Setup";

            label1 = new Label
            {
                AutoSize = false,
                Dock = DockStyle.Top,
                Font = new Font(Font, FontStyle.Regular),
                ForeColor = MutedTextColor,
                Height = 38,
                Text = "Select the COM port used by the Cyraren EF / EF-S Lens Controller.",
                TextAlign = ContentAlignment.TopLeft
            };

            label2 = new Label
            {
                AutoSize = true,
                Anchor = AnchorStyles.Left,
                ForeColor = TextColor,
                Text = "COM Port",
            };

            comboBoxComPort = new ComboBox
            {
                Anchor = AnchorStyles.Left | AnchorStyles.Right,
                BackColor = DarkInputColor,
                DropDownStyle = ComboBoxStyle.DropDown,
                FlatStyle = FlatStyle.Flat,
                ForeColor = AccentGreen,
                FormattingEnabled = true,
            };
            // Both events feed the indicator, so the lamp and status text follow a list selection
            // and free typing alike.
            comboBoxComPort.SelectedIndexChanged += (s, e) => UpdatePortIndicator();
            comboBoxComPort.TextChanged += (s, e) => UpdatePortIndicator();

            chkTrace = new CheckBox
            {
                Anchor = AnchorStyles.Left,
                AutoSize = true,
                BackColor = PanelBackColor,
                ForeColor = TextColor,
                Text = "Enable trace logging",
                UseVisualStyleBackColor = false,
            };

            Button buttonScan = new Button
            {
                Anchor = AnchorStyles.Left,
                Size = new Size(100, 34),
                Text = "SCAN",
                UseVisualStyleBackColor = false
            };
            StylePanelButton(buttonScan, AccentAmber);
            buttonScan.Click += (s, e) => LoadComPorts();

            cmdOK = new Button
            {
                DialogResult = DialogResult.None,
                Size = new Size(100, 34),
                Text = "APPLY",
                UseVisualStyleBackColor = false
            };
            StylePanelButton(cmdOK, AccentGreen);
            cmdOK.Click += CmdOK_Click;

            cmdCancel = new Button
            {
                DialogResult = DialogResult.Cancel,
                Size = new Size(100, 34),
                Text = "CANCEL",
                UseVisualStyleBackColor = false
            };
            StylePanelButton(cmdCancel, PanelLineColor);
            cmdCancel.Click += CmdCancel_Click;

            TableLayoutPanel containerPanel = new TableLayoutPanel
            {
                BackColor = ShellBackColor,
                ColumnCount = 1,
                Dock = DockStyle.Fill,
                Padding = new Padding(14),
                RowCount = 5
            };
            containerPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            // Five rows of 72, 132, 72, flexible and 46 pixels. Row 3 is left empty as a spacer,
            // so it takes up the leftover height and keeps the button row at the bottom.
            containerPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 72));
            containerPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 132));
            containerPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 72));
            containerPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            containerPanel.RowStyles.Add(new RowStyle(SizeType.Absolute, 46));

            Panel statusPanel = CreateSectionPanel();
            statusPanel.Padding = new Padding(14, 10, 14, 10);

            TableLayoutPanel statusTable = new TableLayoutPanel
            {
                BackColor = PanelBackColor,
                ColumnCount = 3,
                Dock = DockStyle.Fill,
                RowCount = 2
            };
            // The title and subtitle share the stretching first column. The lamp (26 px) and the
            // status text (94 px) get fixed columns and span both rows, which centres them
            // vertically.
            statusTable.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            statusTable.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 26));
            statusTable.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 94));
            statusTable.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            statusTable.RowStyles.Add(new RowStyle(SizeType.Absolute, 22));

            Label fieldTitle = new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                Font = new Font("Segoe UI Semibold", 12F, FontStyle.Bold, GraphicsUnit.Point),
                ForeColor = TextColor,
                Text = "FENMEZO CONTROL PANEL",
                TextAlign = ContentAlignment.MiddleLeft
            };

            Label fieldSubtitle = new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                Font = new Font(Font.FontFamily, 8.5F, FontStyle.Regular, GraphicsUnit.Point),
                ForeColor = MutedTextColor,
                Text = "EF / EF-S Lens Controller setup",
                TextAlign = ContentAlignment.MiddleLeft
            };

            statusLamp = new Panel
            {
                Anchor = AnchorStyles.None,
                BackColor = PanelBackColor,
                Size = new Size(18, 18)
            };
            statusLamp.Paint += StatusLamp_Paint;

            statusText = new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                Font = new Font("Consolas", 8.5F, FontStyle.Bold, GraphicsUnit.Point),
                ForeColor = AccentAmber,
                Text = "NO PORT",
                TextAlign = ContentAlignment.MiddleLeft
            };

            statusTable.Controls.Add(fieldTitle, 0, 0);
            statusTable.Controls.Add(fieldSubtitle, 0, 1);
            statusTable.Controls.Add(statusLamp, 1, 0);
            statusTable.SetRowSpan(statusLamp, 2);
            statusTable.Controls.Add(statusText, 2, 0);
            statusTable.SetRowSpan(statusText, 2);

            statusPanel.Controls.Add(statusTable);

            Panel comPanel = CreateSectionPanel();
            comPanel.Padding = new Padding(14, 10, 14, 12);
            TableLayoutPanel comTable = new TableLayoutPanel
            {
                BackColor = PanelBackColor,
                ColumnCount = 3,
                Dock = DockStyle.Fill,
                RowCount = 3
            };
            // The label column is fixed at 92 px and the SCAN column at 112 px. The combo box
            // column stretches to fill what remains of the panel width.
            comTable.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 92));
            comTable.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100));
            comTable.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 112));
            comTable.RowStyles.Add(new RowStyle(SizeType.Absolute, 28));
            comTable.RowStyles.Add(new RowStyle(SizeType.Absolute, 44));
            comTable.RowStyles.Add(new RowStyle(SizeType.Percent, 100));

            Label sectionTitle = CreateSectionTitleLabel("COM LINK");
            comTable.Controls.Add(sectionTitle, 0, 0);
            comTable.SetColumnSpan(sectionTitle, 3);
            comTable.Controls.Add(label1, 0, 1);
            comTable.SetColumnSpan(label1, 3);
            comTable.Controls.Add(label2, 0, 2);
            comTable.Controls.Add(comboBoxComPort, 1, 2);
            comTable.Controls.Add(buttonScan, 2, 2);

            comPanel.Controls.Add(comTable);

            Panel diagnosticsPanel = CreateSectionPanel();
            diagnosticsPanel.Padding = new Padding(14, 10, 14, 10);
            TableLayoutPanel diagnosticsTable = new TableLayoutPanel
            {
                BackColor = PanelBackColor,
                ColumnCount = 1,
                Dock = DockStyle.Fill,
                RowCount = 2
            };
            diagnosticsTable.RowStyles.Add(new RowStyle(SizeType.Absolute, 28));
            diagnosticsTable.RowStyles.Add(new RowStyle(SizeType.Percent, 100));
            diagnosticsTable.Controls.Add(CreateSectionTitleLabel("DIAGNOSTICS"), 0, 0);
            diagnosticsTable.Controls.Add(chkTrace, 0, 1);
            diagnosticsPanel.Controls.Add(diagnosticsTable);

            FlowLayoutPanel buttonPanel = new FlowLayoutPanel
            {
                Anchor = AnchorStyles.Right | AnchorStyles.Bottom,
                AutoSize = true,
                BackColor = ShellBackColor,
                FlowDirection = FlowDirection.LeftToRight,
                WrapContents = false
            };
            buttonPanel.Controls.Add(cmdOK);
            buttonPanel.Controls.Add(cmdCancel);

            containerPanel.Controls.Add(statusPanel, 0, 0);
            containerPanel.Controls.Add(comPanel, 0, 1);
            containerPanel.Controls.Add(diagnosticsPanel, 0, 2);
            containerPanel.Controls.Add(buttonPanel, 0, 4);
            Controls.Add(containerPanel);

            // AcceptButton sends Enter through CmdOK_Click, so keyboard confirmation goes through
            // the same validation. CancelButton maps Escape to cancel.
            AcceptButton = cmdOK;
            CancelButton = cmdCancel;
            // The handlers are attached here, before the form is shown, so Load and Shown fire on
            // the first display.
            Load += SetupDialogForm_Load;
            Shown += SetupDialogForm_Shown;

            ResumeLayout(false);
            PerformLayout();
            Server.DebugMarker("BuildSettingsUi end");
        }

        private Panel CreateSectionPanel()
        {
            // Shared frame for each section: a bordered panel filling its table cell, with 10 px
            // of bottom margin to separate it from the next section.
            return new Panel
            {
                BackColor = PanelBackColor,
                BorderStyle = BorderStyle.FixedSingle,
                Dock = DockStyle.Fill,
                Margin = new Padding(0, 0, 0, 10)
            };
        }

        private Label CreateSectionTitleLabel(string text)
        {
            return new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                Font = new Font("Consolas", 9F, FontStyle.Bold, GraphicsUnit.Point),
                ForeColor = AccentAmber,
                Text = text,
                TextAlign = ContentAlignment.MiddleLeft
            };
        }

        private void StylePanelButton(Button button, Color accentColor)
        {
            // Every panel button gets the same dark flat look. Only the border colour passed in
            // differs, so APPLY, SCAN and CANCEL can be told apart.
            button.BackColor = Color.FromArgb(48, 54, 57);
            button.FlatStyle = FlatStyle.Flat;
            button.Font = new Font("Segoe UI Semibold", 9F, FontStyle.Bold, GraphicsUnit.Point);
            button.ForeColor = TextColor;
            button.FlatAppearance.BorderColor = accentColor;
            button.FlatAppearance.BorderSize = 1;
            button.FlatAppearance.MouseDownBackColor = Color.FromArgb(31, 35, 37);
            button.FlatAppearance.MouseOverBackColor = Color.FromArgb(61, 68, 71);
        }

        void StatusLamp_Paint(object sender, PaintEventArgs e)
        {
            // The lamp is drawn by hand. The background is cleared first so the earlier colour
            // does not show around the edges when the colour changes.
            e.Graphics.SmoothingMode = SmoothingMode.AntiAlias;
            e.Graphics.Clear(PanelBackColor);

            // The colour comes from the current combo text on every repaint, so
            // UpdatePortIndicator only has to invalidate the panel.
            Color lampColor = HasSelectedPort() ? AccentGreen : AccentAmber;
            Rectangle glowRect = new Rectangle(2, 2, statusLamp.Width - 5, statusLamp.Height - 5);

            using (SolidBrush glowBrush = new SolidBrush(Color.FromArgb(70, lampColor)))
            {
                // The halo uses alpha 70 over the whole panel. For the 18x18 lamp this is an
                // ellipse at 0,0 with size 17x17, and the solid core below is the 13x13 rectangle
                // inset at 2,2.
                e.Graphics.FillEllipse(glowBrush, 0, 0, statusLamp.Width - 1, statusLamp.Height - 1);
            }

            using (SolidBrush lampBrush = new SolidBrush(lampColor))
            {
                e.Graphics.FillEllipse(lampBrush, glowRect);
            }

            using (Pen borderPen = new Pen(Color.FromArgb(20, 24, 24), 2f))
            {
                e.Graphics.DrawEllipse(borderPen, glowRect);
            }
        }

        // ── Event handlers ───────────────────────────────────────────────────
        void CmdOK_Click(object sender, EventArgs e)
        {
            // A false result means validation failed and a message was shown. The dialog stays
            // open so the user can correct the port.
            if (!ApplyUserSettings())
            {
                return;
            }

            DialogResult = DialogResult.OK;
            Close();
        }

        void CmdCancel_Click(object sender, EventArgs e)
        {
            DialogResult = DialogResult.Cancel;
            Close();
        }

        void BrowseToAscom(object sender, EventArgs e)
        {
            try
            {
                // Opens the web page through the shell's default handler.
                Process.Start("https://ascom-standards.org/");
            }
            catch (Win32Exception noBrowser)
            {
                // For a Win32Exception, a message is shown only when the error code is this
                // specific value. Any other Win32 error is not shown. All other exception types
                // always show their message.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        // ── UI initialisation ────────────────────────────────────────────────

        /// <summary>
        /// Populate controls from stored settings and enumerate available
        /// serial ports (including virtual ports created by USB-to-serial
        /// adapters that appear as COM ports).
        /// </summary>
        void InitUI()
        {
            // A failure here is only logged, so a damaged settings store cannot stop the dialog
            // from opening.
            try { DeviceSettings.ReadComPort(); }
            catch (Exception ex) { LogMessage("InitUI", "ReadComPort failed: " + ex); }

            chkTrace.Checked = ReadTraceEnabled();
            // LoadComPorts runs after the trace state has been read. It builds the port list and
            // selects the stored port or the first entry.
            LoadComPorts();

            LogMessage("InitUI", "Trace: " + chkTrace.Checked + ", COM Port: " + comboBoxComPort.Text);
        }

        /// <summary>
        /// Store the chosen COM port and apply the trace setting.
        /// Called when the user clicks APPLY.
        /// </summary>
        bool ApplyUserSettings()
        {
            // The combo box text is read rather than SelectedItem, so a typed port name counts
            // too.
            string comPort = comboBoxComPort.Text.Trim();

            // Selecting the placeholder entry is treated like leaving the field blank, which leads
            // to the warning below.
            if (string.Equals(comPort, NoPortsMessage, StringComparison.OrdinalIgnoreCase))
            {
                comPort = string.Empty;
            }

            if (string.IsNullOrWhiteSpace(comPort))
            {
                MessageBox.Show("Please select or enter a COM port before pressing OK.", "FenmeZo Setup",
                    MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return false;
            }

            // Names are stored in upper case, so " com3 " typed by the user is saved as "COM3".
            // This matches the upper-case names produced by GetAvailableComPorts.
            DeviceSettings.ComPort = comPort.ToUpperInvariant();

            // The trace choice is applied to the live logger only. Without a logger, the checkbox
            // state is not stored by this method.
            if (tl != null)
            {
                tl.Enabled = chkTrace.Checked;
            }

            LogMessage("Setup OK", "COM Port: " + DeviceSettings.ComPort + ", Trace: " + chkTrace.Checked);
            return true;
        }

        /// <summary>
        /// Refresh the port list.  Virtual COM ports created by USB-to-serial
        /// drivers are included because the port names are read both from
        /// SerialPort and from the SERIALCOMM registry key.
        /// </summary>
        void LoadComPorts()
        {
            // The text typed or selected by the user is kept across a rescan. When there is none,
            // or only the placeholder, the stored DeviceSettings.ComPort is used instead.
            string comPort = comboBoxComPort.Text.Trim();

            if (string.IsNullOrWhiteSpace(comPort) || string.Equals(comPort, NoPortsMessage, StringComparison.OrdinalIgnoreCase))
            {
                comPort = DeviceSettings.ComPort;
            }

            comboBoxComPort.BeginUpdate();
            // The list is rebuilt from scratch each time, and BeginUpdate/EndUpdate stop the
            // control from redrawing for each item.
            comboBoxComPort.Items.Clear();
            string[] availablePorts = GetAvailableComPorts();
            comboBoxComPort.Items.AddRange(availablePorts);

            // A remembered port that enumeration did not find goes to the top of the list. For
            // example, with COM1 and COM4 present and COM7 saved, the list becomes COM7, COM1,
            // COM4 with COM7 selected.
            if (!string.IsNullOrWhiteSpace(comPort) && !comboBoxComPort.Items.Contains(comPort))
            {
                comboBoxComPort.Items.Insert(0, comPort.ToUpperInvariant());
            }

            // An empty list only happens when enumeration found nothing and there was no
            // remembered port. The placeholder is then the only, and selected, entry, which keeps
            // the status at NO PORT.
            if (comboBoxComPort.Items.Count == 0)
            {
                comboBoxComPort.Items.Add(NoPortsMessage);
                comboBoxComPort.SelectedItem = NoPortsMessage;
            }
            else if (comboBoxComPort.Items.Contains(comPort))
            {
                comboBoxComPort.SelectedItem = comPort;
            }
            else
            {
                // When the remembered port does not match any item exactly, the first entry is
                // selected.
                comboBoxComPort.SelectedIndex = 0;
            }

            comboBoxComPort.EndUpdate();
            // The indicator is refreshed explicitly after EndUpdate, so the lamp reflects the
            // final selection.
            UpdatePortIndicator();
        }

        private bool HasSelectedPort()
        {
            // Returns false if the combo box has not been created yet.
            if (comboBoxComPort == null)
            {
                return false;
            }

            // Uses the same trim and placeholder rules as ApplyUserSettings, so the lamp is green
            // only when APPLY would accept the input.
            string comPort = comboBoxComPort.Text.Trim();
            return !string.IsNullOrWhiteSpace(comPort) && !string.Equals(comPort, NoPortsMessage, StringComparison.OrdinalIgnoreCase);
        }

        private void UpdatePortIndicator()
        {
            bool hasPort = HasSelectedPort();

            if (statusText != null)
            {
                statusText.Text = hasPort ? "LINK READY" : "NO PORT";
                statusText.ForeColor = hasPort ? AccentGreen : AccentAmber;
            }

            if (statusLamp != null)
            {
                // Invalidate schedules a repaint, and StatusLamp_Paint then picks the new colour.
                statusLamp.Invalidate();
            }
        }

        private bool ReadTraceEnabled()
        {
            // When a logger is present, its current Enabled state takes priority over any stored
            // value.
            if (tl != null)
            {
                return tl.Enabled;
            }

            try
            {
                // Without a logger, the stored trace state is read. If that read throws, the
                // checkbox defaults to checked.
                return DeviceSettings.ReadTraceState("Focuser", "ASCOM.FenmeZo.Focuser");
            }
            catch (Exception ex)
            {
                LogMessage("InitUI", "ReadTraceState failed: " + ex);
                return true;
            }
        }

        private string[] GetAvailableComPorts()
        {
            // The set removes duplicates from the two sources, ignoring case, and keeps the names
            // in ordinal order. With this order "COM10" sorts before "COM2".
            SortedSet<string> portNames = new SortedSet<string>(StringComparer.OrdinalIgnoreCase);

            try
            {
                // Each source has its own try block, so if one fails the names from the other are
                // still returned.
                foreach (string portName in SerialPort.GetPortNames())
                {
                    if (!string.IsNullOrWhiteSpace(portName))
                    {
                        portNames.Add(portName.Trim().ToUpperInvariant());
                    }
                }
            }
            catch (Exception ex)
            {
                LogMessage("InitUI", "SerialPort.GetPortNames failed: " + ex);
            }

            try
            {
                // Each value under this registry key holds a port name as its data. Values that
                // are not strings, or that are blank, are skipped.
                using (RegistryKey portKey = Registry.LocalMachine.OpenSubKey(@"HARDWARE\DEVICEMAP\SERIALCOMM"))
                {
                    if (portKey != null)
                    {
                        foreach (string valueName in portKey.GetValueNames())
                        {
                            string portName = portKey.GetValue(valueName) as string;
                            if (!string.IsNullOrWhiteSpace(portName))
                            {
                                portNames.Add(portName.Trim().ToUpperInvariant());
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                LogMessage("InitUI", "Registry COM port enumeration failed: " + ex);
            }

            return portNames.ToArray();
        }

        private void LogMessage(string identifier, string message)
        {
            // Any exception thrown by the logger is swallowed, so logging can never break the
            // dialog.
            try
            {
                if (tl != null)
                {
                    tl.LogMessage(identifier, message);
                }
            }
            catch
            {
            }
        }

        private void SetupDialogForm_Load(object sender, EventArgs e)
        {
            // A dialog that would open minimized is restored first, so the user sees it.
            if (WindowState == FormWindowState.Minimized)
            {
                WindowState = FormWindowState.Normal;
            }

            BringSetupDialogToFront();
        }

        private void SetupDialogForm_Shown(object sender, EventArgs e)
        {
            foregroundAttempts = 0;
            // After the first display, the timer tries to bring the window to the front again
            // every 250 ms. This helps when another window takes the focus while the dialog is
            // opening.
            foregroundTimer = new System.Windows.Forms.Timer();
            foregroundTimer.Interval = 250;
            foregroundTimer.Tick += ForegroundTimer_Tick;
            foregroundTimer.Start();

            BringSetupDialogToFront();
        }

        private void ForegroundTimer_Tick(object sender, EventArgs e)
        {
            foregroundAttempts++;

            BringSetupDialogToFront();

            // The timer stops after 20 ticks, about five seconds, and is disposed and cleared so
            // no further ticks arrive.
            if (foregroundAttempts >= 20)
            {
                foregroundTimer.Stop();
                foregroundTimer.Dispose();
                foregroundTimer = null;
            }
        }

        private void BringSetupDialogToFront()
        {
            ShowInTaskbar = true;
            // TopMost is set on every call and is not reset anywhere in this class, so the dialog
            // stays above other windows until it closes.
            TopMost = true;
            WindowState = FormWindowState.Normal;
            BringToFront();
            // BringToFront, Focus and Activate are called together so the window is raised, takes
            // keyboard focus and becomes the active window.
            Focus();
            Activate();
        }
    }
}
