/*
 * Builds and runs a fixed-size, always-on-top Windows Forms window that drives an ASCOM focuser
 * driver as a lens controller, with aperture and calibration commands sent through the driver's
 * Action method. The driver object is created lazily on the first setup or connect request and
 * reused across disconnects until the form closes. After a connect, a half-second timer polls the
 * focus position, and the aperture range reply is parsed to bound the f-stop input. When the form
 * is opened with the startup flag, it connects itself once shown and closes when the driver
 * reports one or fewer connections. Each button handler checks the connection first and reports
 * errors in the status line and a message box.
 */
using System;
using System.Drawing;
using System.Globalization;
using System.Windows.Forms;
using ASCOM.DriverAccess;

namespace ASCOM.FenmeZo.App
{
    public class LensControlForm : Form
    {
        /// <summary>
        /// ProgID passed to the ASCOM Focuser wrapper. The driver is not created until EnsureDriver
        /// runs.
        /// </summary>
        private const string DriverId = "ASCOM.FenmeZo.Focuser";
        /// <summary>
        /// Set only by the constructor. It controls both the automatic connect in OnShown and the
        /// self-closing check on every timer tick.
        /// </summary>
        private readonly bool connectOnStartup;
        /// <summary>
        /// A Windows Forms timer raises Tick on the UI thread, so polling never runs at the same
        /// time as a button handler and can touch controls directly.
        /// </summary>
        private readonly System.Windows.Forms.Timer statusTimer;

        /// <summary>
        /// Stays null until EnsureDriver runs. After a disconnect it is kept and reused, and it is
        /// disposed and cleared only in OnFormClosing.
        /// </summary>
        private Focuser driver;
        private Button setupButton;
        private Button connectButton;
        private Button calibrateButton;
        private Button openApertureButton;
        private Button closeApertureButton;
        private Button setApertureButton;
        private Button refreshRangeButton;
        private Label connectionStatusLabel;
        private Label apertureRangeLabel;
        private Label focusPositionLabel;
        private Label operationStatusLabel;
        private Label brandCaptionLabel;
        private NumericUpDown apertureValue;

        public LensControlForm() : this(false)
        {
        }

        /// <summary>
        /// The controls must exist before UpdateUiState runs, because it reads and sets every
        /// button and label, so BuildUi comes first. The timer is only created here;
        /// ConnectButton_Click starts it.
        /// </summary>
        public LensControlForm(bool connectOnStartup)
        {
            this.connectOnStartup = connectOnStartup;

            BuildUi();

            statusTimer = new System.Windows.Forms.Timer
            {
                Interval = 500
            };
            statusTimer.Tick += StatusTimer_Tick;

            // Starts the form in the disconnected look, with every command control disabled.
            UpdateUiState();
        }

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            BringToFront();
            Activate();
            if (connectOnStartup)
            {
                // BeginInvoke queues the connect behind the pending show and paint messages. The
                // window therefore appears before the connect call blocks the UI thread.
                BeginInvoke(new Action(ConnectOnStartup));
            }
        }

        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            // The timer is stopped before the driver is disconnected and disposed, so no later
            // tick can reach a driver that is going away.
            statusTimer.Stop();
            try
            {
                // Reading IsConnected can itself reach the driver, which is why it sits inside the
                // try block.
                if (IsConnected)
                {
                    driver.Connected = false;
                }
            }
            catch
            {
                // Closing should not be blocked by a disconnect failure.
            }
            // Disposal runs whether or not the disconnect threw. Clearing the field afterwards
            // makes IsConnected false for anything that runs later.
            driver?.Dispose();
            driver = null;
            base.OnFormClosing(e);
        }

        private void ConnectOnStartup()
        {
            // Skips the connect if the form is already connected, so the toggle handler cannot
            // turn a live connection off.
            if (IsConnected)
            {
                return;
            }

            // Reuses the normal connect handler, so error reporting and UI state updates match a
            // manual click.
            ConnectButton_Click(connectButton, EventArgs.Empty);
        }

        /// <summary>
        /// Lays out five stacked rows in one column: title and connection state, connection
        /// buttons, aperture controls, calibration, and a status bar. The first four rows are fixed
        /// heights (72, 82, 236 and 112), and the status bar takes whatever height is left.
        /// </summary>
        private void BuildUi()
        {
            Font = new Font("Segoe UI", 10F, FontStyle.Regular, GraphicsUnit.Point);
            AutoScaleMode = AutoScaleMode.Font;
            BackColor = Color.FromArgb(28, 32, 35);
            ClientSize = new Size(680, 630);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false;
            MinimumSize = new Size(696, 669);
            StartPosition = FormStartPosition.CenterScreen;
            Text = "FenmeZo Lens Control";
            TopMost = true;

            var content = new TableLayoutPanel
            {
                BackColor = BackColor,
                ColumnCount = 1,
                Dock = DockStyle.Fill,
                Padding = new Padding(18),
                RowCount = 5
            };
            content.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            content.RowStyles.Add(new RowStyle(SizeType.Absolute, 72F));
            content.RowStyles.Add(new RowStyle(SizeType.Absolute, 82F));
            content.RowStyles.Add(new RowStyle(SizeType.Absolute, 236F));
            content.RowStyles.Add(new RowStyle(SizeType.Absolute, 112F));
            content.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));

            var titleLabel = new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                Font = new Font("Segoe UI Semibold", 14F, FontStyle.Bold, GraphicsUnit.Point),
                ForeColor = Color.White,
                Text = "Lens Aperture Control",
                TextAlign = ContentAlignment.MiddleLeft,
                AutoEllipsis = true
            };

            connectionStatusLabel = new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                Font = new Font("Consolas", 9.5F, FontStyle.Bold, GraphicsUnit.Point),
                ForeColor = Color.FromArgb(224, 167, 64),
                Text = "DISCONNECTED",
                TextAlign = ContentAlignment.MiddleLeft
            };

            var titlePanel = CreatePanel();
            titlePanel.Padding = new Padding(14, 8, 14, 8);
            var titleLayout = new TableLayoutPanel
            {
                BackColor = titlePanel.BackColor,
                ColumnCount = 1,
                Dock = DockStyle.Fill,
                RowCount = 2
            };
            titleLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            titleLayout.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            titleLayout.RowStyles.Add(new RowStyle(SizeType.Absolute, 22F));
            titleLayout.Controls.Add(titleLabel, 0, 0);
            titleLayout.Controls.Add(connectionStatusLabel, 0, 1);
            titlePanel.Controls.Add(titleLayout);
            content.Controls.Add(titlePanel, 0, 0);

            var connectionPanel = CreatePanel();
            connectionPanel.Padding = new Padding(14);
            var connectionButtons = new FlowLayoutPanel
            {
                Dock = DockStyle.Fill,
                FlowDirection = FlowDirection.LeftToRight,
                WrapContents = false
            };
            setupButton = CreateButton("COM Setup", Color.FromArgb(120, 150, 180));
            setupButton.Click += SetupButton_Click;

            connectButton = CreateButton("Connect", Color.FromArgb(93, 218, 139));
            connectButton.Click += ConnectButton_Click;

            refreshRangeButton = CreateButton("Refresh Range", Color.FromArgb(224, 167, 64));
            refreshRangeButton.Click += RefreshRangeButton_Click;
            connectionButtons.Controls.Add(setupButton);
            connectionButtons.Controls.Add(connectButton);
            connectionButtons.Controls.Add(refreshRangeButton);
            connectionPanel.Controls.Add(connectionButtons);
            content.Controls.Add(connectionPanel, 0, 1);

            var aperturePanel = CreatePanel();
            aperturePanel.Padding = new Padding(14);
            var apertureLayout = new TableLayoutPanel
            {
                ColumnCount = 3,
                Dock = DockStyle.Fill,
                RowCount = 4
            };
            apertureLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 124F));
            apertureLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            apertureLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 168F));
            apertureLayout.RowStyles.Add(new RowStyle(SizeType.Absolute, 32F));
            apertureLayout.RowStyles.Add(new RowStyle(SizeType.Absolute, 60F));
            apertureLayout.RowStyles.Add(new RowStyle(SizeType.Absolute, 38F));
            apertureLayout.RowStyles.Add(new RowStyle(SizeType.Absolute, 62F));

            apertureRangeLabel = CreateValueLabel("Range: n/a");
            apertureLayout.Controls.Add(CreateSectionLabel("Aperture"), 0, 0);
            // GetControlFromPosition fetches the section label that was just added, so it can span
            // all three columns.
            apertureLayout.SetColumnSpan(apertureLayout.GetControlFromPosition(0, 0), 3);
            apertureLayout.Controls.Add(CreateCaptionLabel("f-stop"), 0, 1);
            // Starts with fixed bounds. ApplyApertureBounds replaces Minimum and Maximum once the
            // driver reports a valid range.
            apertureValue = new NumericUpDown
            {
                DecimalPlaces = 2,
                Dock = DockStyle.Fill,
                Font = new Font("Segoe UI Semibold", 16F, FontStyle.Bold, GraphicsUnit.Point),
                Increment = new decimal(new int[] { 1, 0, 0, 65536 }),
                Maximum = new decimal(new int[] { 32767, 0, 0, 131072 }),
                Minimum = decimal.Zero,
                Value = new decimal(new int[] { 56, 0, 0, 65536 })
            };
            // Lets Enter in the field trigger Set Aperture.
            apertureValue.KeyDown += ApertureValue_KeyDown;
            setApertureButton = CreateLargeButton("Set Aperture", Color.FromArgb(93, 218, 139));
            setApertureButton.Click += SetApertureButton_Click;
            openApertureButton = CreateLargeButton("OPEN", Color.FromArgb(93, 218, 139));
            openApertureButton.Click += OpenApertureButton_Click;
            closeApertureButton = CreateLargeButton("CLOSE", Color.FromArgb(224, 167, 64));
            closeApertureButton.Click += CloseApertureButton_Click;

            var boundButtons = new FlowLayoutPanel
            {
                Dock = DockStyle.Fill,
                FlowDirection = FlowDirection.LeftToRight,
                WrapContents = false
            };
            boundButtons.Controls.Add(openApertureButton);
            boundButtons.Controls.Add(closeApertureButton);
            apertureLayout.Controls.Add(apertureValue, 1, 1);
            apertureLayout.Controls.Add(setApertureButton, 2, 1);
            apertureLayout.Controls.Add(apertureRangeLabel, 1, 2);
            apertureLayout.SetColumnSpan(apertureRangeLabel, 2);
            apertureLayout.Controls.Add(boundButtons, 1, 3);
            apertureLayout.SetColumnSpan(boundButtons, 2);
            aperturePanel.Controls.Add(apertureLayout);
            content.Controls.Add(aperturePanel, 0, 2);

            var positionPanel = CreatePanel();
            positionPanel.Padding = new Padding(14);
            var positionLayout = new TableLayoutPanel
            {
                ColumnCount = 2,
                Dock = DockStyle.Fill,
                RowCount = 2
            };
            positionLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            positionLayout.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 168F));
            positionLayout.RowStyles.Add(new RowStyle(SizeType.Absolute, 34F));
            positionLayout.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            focusPositionLabel = CreateValueLabel("Position: n/a");
            calibrateButton = CreateButton("Calibrate", Color.FromArgb(224, 167, 64));
            calibrateButton.Click += CalibrateButton_Click;
            positionLayout.Controls.Add(CreateSectionLabel("Manual Calibration"), 0, 0);
            positionLayout.SetColumnSpan(positionLayout.GetControlFromPosition(0, 0), 2);
            positionLayout.Controls.Add(focusPositionLabel, 0, 1);
            positionLayout.Controls.Add(calibrateButton, 1, 1);
            positionPanel.Controls.Add(positionLayout);
            content.Controls.Add(positionPanel, 0, 3);

            // Every handler writes its latest progress or error text to this label through
            // SetOperationStatus.
            operationStatusLabel = new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                ForeColor = Color.FromArgb(190, 198, 195),
                Text = "Ready",
                TextAlign = ContentAlignment.MiddleLeft
            };
            brandCaptionLabel = new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                Font = new Font("Segoe UI Semibold", 14F, FontStyle.Bold, GraphicsUnit.Point),
                ForeColor = Color.FromArgb(224, 167, 64),
                Text = "TaldeTo",
                TextAlign = ContentAlignment.MiddleRight
            };

            var statusPanel = new TableLayoutPanel
            {
                BackColor = BackColor,
                ColumnCount = 2,
                Dock = DockStyle.Fill,
                RowCount = 1
            };
            statusPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Percent, 100F));
            statusPanel.ColumnStyles.Add(new ColumnStyle(SizeType.Absolute, 220F));
            statusPanel.RowStyles.Add(new RowStyle(SizeType.Percent, 100F));
            statusPanel.Controls.Add(operationStatusLabel, 0, 0);
            statusPanel.Controls.Add(brandCaptionLabel, 1, 0);
            content.Controls.Add(statusPanel, 0, 4);

            Controls.Add(content);
        }

        /// <summary>
        /// Gives every section the same dark bordered card look. The 10-pixel bottom margin
        /// separates stacked sections.
        /// </summary>
        private Panel CreatePanel()
        {
            return new Panel
            {
                BackColor = Color.FromArgb(39, 45, 49),
                BorderStyle = BorderStyle.FixedSingle,
                Dock = DockStyle.Fill,
                Margin = new Padding(0, 0, 0, 10)
            };
        }

        /// <summary>
        /// Builds a flat button. The colour argument sets only the border, which marks each
        /// action's role.
        /// </summary>
        private Button CreateButton(string text, Color borderColor)
        {
            return new Button
            {
                BackColor = Color.FromArgb(48, 54, 57),
                FlatStyle = FlatStyle.Flat,
                Font = new Font("Segoe UI Semibold", 9F, FontStyle.Bold, GraphicsUnit.Point),
                ForeColor = Color.White,
                Margin = new Padding(0, 0, 10, 0),
                Size = new Size(138, 36),
                Text = text,
                UseVisualStyleBackColor = false,
                FlatAppearance =
                {
                    BorderColor = borderColor,
                    MouseDownBackColor = Color.FromArgb(31, 35, 37),
                    MouseOverBackColor = Color.FromArgb(61, 68, 71)
                }
            };
        }

        /// <summary>
        /// Reuses the standard button's colours and border, then uses a larger font and size for
        /// the aperture actions.
        /// </summary>
        private Button CreateLargeButton(string text, Color borderColor)
        {
            var button = CreateButton(text, borderColor);
            button.Font = new Font("Segoe UI Semibold", 11F, FontStyle.Bold, GraphicsUnit.Point);
            button.Size = new Size(148, 46);
            return button;
        }

        private Label CreateSectionLabel(string text)
        {
            return new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                Font = new Font("Consolas", 9F, FontStyle.Bold, GraphicsUnit.Point),
                ForeColor = Color.FromArgb(224, 167, 64),
                Text = text.ToUpperInvariant(),
                TextAlign = ContentAlignment.MiddleLeft
            };
        }

        private Label CreateCaptionLabel(string text)
        {
            return new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                ForeColor = Color.FromArgb(229, 235, 232),
                Text = text,
                TextAlign = ContentAlignment.MiddleLeft
            };
        }

        private Label CreateValueLabel(string text)
        {
            return new Label
            {
                AutoSize = false,
                Dock = DockStyle.Fill,
                Font = new Font("Consolas", 10F, FontStyle.Regular, GraphicsUnit.Point),
                ForeColor = Color.FromArgb(93, 218, 139),
                Text = text,
                TextAlign = ContentAlignment.MiddleLeft
            };
        }

        /// <summary>
        /// Setup opens the driver's own dialog and can only be reached while disconnected, because
        /// UpdateUiState disables it while connected.
        /// </summary>
        private void SetupButton_Click(object sender, EventArgs e)
        {
            try
            {
                EnsureDriver();
                if (driver == null)
                {
                    return;
                }

                driver.SetupDialog();
                SetOperationStatus("COM setup closed.");
            }
            catch (System.Exception ex)
            {
                ShowError("An error occurred while opening COM setup.", ex);
            }
        }

        /// <summary>
        /// Works as a toggle. While connected it stops polling and drops the connection but keeps
        /// the driver object. Otherwise it creates the driver if needed, connects, starts polling
        /// and reads the range and position once.
        /// </summary>
        private void ConnectButton_Click(object sender, EventArgs e)
        {
            try
            {
                if (IsConnected)
                {
                    statusTimer.Stop();
                    driver.Connected = false;
                    SetOperationStatus("Disconnected.");
                }
                else
                {
                    EnsureDriver();
                    if (driver == null)
                    {
                        return;
                    }

                    SetOperationStatus("Connecting...");
                    // If this assignment throws, the timer is never started and the catch reports
                    // the error.
                    driver.Connected = true;
                    statusTimer.Start();
                    // This call catches its own failures. A bad range reply therefore leaves the
                    // range reading "n/a" without failing the connect, which still ends with
                    // "Connected.".
                    RefreshApertureRange();
                    RefreshFocusPosition();
                    SetOperationStatus("Connected.");
                }
            }
            catch (System.Exception ex)
            {
                ShowError("An error occurred while connecting to the lens controller.", ex);
            }
            finally
            {
                // Runs on every path, including failures, so the button text and enabled states
                // always match the driver's current Connected value.
                UpdateUiState();
            }
        }

        private void RefreshRangeButton_Click(object sender, EventArgs e)
        {
            // Buttons are only disabled after a connect click. If the driver drops the link on its
            // own they stay enabled, and this check catches that case.
            if (!RequireConnection())
            {
                return;
            }

            RefreshApertureRange();
        }

        private void OpenApertureButton_Click(object sender, EventArgs e)
        {
            if (!RequireConnection())
            {
                return;
            }

            // The smallest f-number is the widest opening, so OPEN targets the input's Minimum.
            // The bound is read at click time, before any range refresh inside SetApertureToBound.
            SetApertureToBound(apertureValue.Minimum, "Aperture opened to f/");
        }

        private void CloseApertureButton_Click(object sender, EventArgs e)
        {
            if (!RequireConnection())
            {
                return;
            }

            // CLOSE targets the input's Maximum, the largest f-number the control allows.
            SetApertureToBound(apertureValue.Maximum, "Aperture closed to f/");
        }

        private void SetApertureButton_Click(object sender, EventArgs e)
        {
            if (!RequireConnection())
            {
                return;
            }

            try
            {
                // Sends the value shown in the input. SetApertureValue still clamps it to the
                // current bounds first.
                SetApertureValue(apertureValue.Value, "Aperture set to f/");
            }
            catch (System.Exception ex)
            {
                ShowError("An error occurred while setting the aperture.", ex);
            }
        }

        private void CalibrateButton_Click(object sender, EventArgs e)
        {
            if (!RequireConnection())
            {
                return;
            }

            try
            {
                SetOperationStatus("Calibrating...");
                // The Action call blocks the UI thread until the driver returns. The position is
                // re-read afterwards so the label shows the result of calibration.
                driver.Action("Calibrate", string.Empty);
                RefreshFocusPosition();
                SetOperationStatus("Calibration completed.");
            }
            catch (System.Exception ex)
            {
                ShowError("An error occurred during calibration.", ex);
            }
        }

        private void ApertureValue_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                // PerformClick goes through the normal click path, so the connection check and
                // error handling still apply.
                setApertureButton.PerformClick();
                // Stops the Enter key from being processed any further by the input control.
                e.SuppressKeyPress = true;
            }
        }

        private void StatusTimer_Tick(object sender, EventArgs e)
        {
            // Runs every 500 ms while connected. Position errors are absorbed inside
            // RefreshFocusPosition, so the tick never throws from here.
            RefreshFocusPosition();
            if (connectOnStartup)
            {
                // Only a form opened with the startup flag closes itself when other clients go
                // away. A manually opened form keeps running.
                CloseWhenExternalClientDisconnected();
            }
        }

        /// <summary>
        /// Creates the wrapper only once. Later calls keep the same instance, including its
        /// settings from the setup dialog.
        /// </summary>
        private void EnsureDriver()
        {
            if (driver == null)
            {
                driver = new Focuser(DriverId);
            }
        }

        /// <summary>
        /// Returns true without prompting when connected. Otherwise it shows an information box and
        /// returns false so the caller stops.
        /// </summary>
        private bool RequireConnection()
        {
            if (IsConnected)
            {
                return true;
            }

            MessageBox.Show(this, "Connect to the lens controller first.", "FenmeZo Lens Control",
                MessageBoxButtons.OK, MessageBoxIcon.Information);
            return false;
        }

        /// <summary>
        /// Both conditions are needed: a null driver counts as disconnected without touching the
        /// driver, and a live one is asked for its current state on every read.
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return driver != null && driver.Connected;
            }
        }

        /// <summary>
        /// If the range label still ends in "n/a", no range has been read yet, so it tries one
        /// refresh before sending the bound.
        /// </summary>
        private void SetApertureToBound(decimal value, string statusPrefix)
        {
            try
            {
                if (apertureRangeLabel.Text.EndsWith("n/a", StringComparison.OrdinalIgnoreCase))
                {
                    RefreshApertureRange();
                }

                // The value was captured by the caller, so bounds changed by the refresh above
                // take effect here only through clamping.
                SetApertureValue(value, statusPrefix);
            }
            catch (System.Exception ex)
            {
                ShowError("An error occurred while setting the aperture.", ex);
            }
        }

        /// <summary>
        /// Clamps the requested value into the input's current bounds, shows it, and sends it to
        /// the driver. The status line uses the "0.##" format, so a value of 5.6 gives "Aperture
        /// set to f/5.6.".
        /// </summary>
        private void SetApertureValue(decimal value, string statusPrefix)
        {
            apertureValue.Value = Math.Min(Math.Max(value, apertureValue.Minimum), apertureValue.Maximum);
            // The argument passed to SetAperture is formatted with the current culture, not the
            // invariant culture used to parse the range reply.
            var number = apertureValue.Value.ToString(CultureInfo.CurrentCulture);
            driver.Action("SetAperture", number);
            // The status only updates after the driver call returns. If that call throws, the
            // caller reports the error and the input keeps the clamped value.
            SetOperationStatus(statusPrefix + apertureValue.Value.ToString("0.##", CultureInfo.CurrentCulture) + ".");
        }

        /// <summary>
        /// Asks the driver for its client count. When the reply parses as an integer of one or
        /// less, it closes the form. A reply that does not parse leaves the form open.
        /// </summary>
        private void CloseWhenExternalClientDisconnected()
        {
            try
            {
                var countText = driver.Action("GetConnectionCount", string.Empty);
                if (int.TryParse(countText, NumberStyles.Integer, CultureInfo.InvariantCulture, out var count) && count <= 1)
                {
                    SetOperationStatus("External client disconnected. Closing lens control.");
                    // Close goes through OnFormClosing, which stops the timer and disconnects and
                    // disposes the driver.
                    Close();
                }
            }
            catch
            {
                // Keep polling even if the count endpoint is temporarily unavailable.
            }
        }

        /// <summary>
        /// Expects a reply of two numbers joined by a hyphen, open aperture first. For "1.8-22" the
        /// label becomes "Range: f/1.8 - f/22" in current-culture format, and the input bounds
        /// become 1.8 to 22.
        /// </summary>
        private void RefreshApertureRange()
        {
            try
            {
                var result = driver.Action("GetApertureRange", string.Empty);
                // Splitting on every hyphen means a reply with a negative number yields more than
                // two parts. That reply falls to the raw-text branch and the bounds stay as they
                // were.
                var parts = result.Split('-');
                if (parts.Length == 2)
                {
                    var openAperture = LocalizeFloat(parts[0]);
                    var closeAperture = LocalizeFloat(parts[1]);
                    apertureRangeLabel.Text = "Range: f/" + openAperture + " - f/" + closeAperture;
                    // The raw invariant strings are passed here, not the localized display
                    // strings, because ApplyApertureBounds parses with the invariant culture.
                    ApplyApertureBounds(parts[0], parts[1]);
                }
                else
                {
                    apertureRangeLabel.Text = "Range: " + result;
                }
            }
            catch (Exception ex)
            {
                // Any failure, including LocalizeFloat's FormatException, resets the label to
                // "n/a". SetApertureToBound then treats the range as not yet read.
                apertureRangeLabel.Text = "Range: n/a";
                SetOperationStatus("Could not read aperture range: " + ex.Message);
            }
        }

        /// <summary>
        /// The two values can arrive in either order, because Min and Max sort them. A negative
        /// lower bound becomes 0. If either value fails to parse, or the range is empty or
        /// inverted, the current bounds are left unchanged.
        /// </summary>
        private void ApplyApertureBounds(string maximumText, string minimumText)
        {
            if (!decimal.TryParse(maximumText, NumberStyles.Float, CultureInfo.InvariantCulture, out var parsedMaximum))
            {
                return;
            }

            if (!decimal.TryParse(minimumText, NumberStyles.Float, CultureInfo.InvariantCulture, out var parsedMinimum))
            {
                return;
            }

            var minimum = Math.Min(parsedMaximum, parsedMinimum);
            var maximum = Math.Max(parsedMaximum, parsedMinimum);
            if (minimum < 0)
            {
                minimum = 0;
            }

            // Example: a reply of "-5" and "0" becomes minimum 0 and maximum 0 after the negative
            // value is raised to 0, so no bounds are applied.
            if (maximum <= minimum)
            {
                return;
            }

            // Minimum is assigned before Maximum, and then the current value is pulled inside the
            // new range. The input therefore never keeps a value outside the bounds it shows.
            apertureValue.Minimum = minimum;
            apertureValue.Maximum = maximum;
            if (apertureValue.Value < minimum)
            {
                apertureValue.Value = minimum;
            }

            if (apertureValue.Value > maximum)
            {
                apertureValue.Value = maximum;
            }
        }

        /// <summary>
        /// Writes the driver's current position, or "n/a" when disconnected or when reading the
        /// position throws. It is called on connect, after calibration, and on every timer tick.
        /// </summary>
        private void RefreshFocusPosition()
        {
            if (!IsConnected)
            {
                focusPositionLabel.Text = "Position: n/a";
                return;
            }

            try
            {
                focusPositionLabel.Text = "Position: " + driver.Position.ToString(CultureInfo.CurrentCulture);
            }
            catch
            {
                focusPositionLabel.Text = "Position: n/a";
            }
        }

        /// <summary>
        /// Parses with the invariant culture and reformats with the current culture to at most two
        /// decimals. For example, "2.80" becomes "2.8", or "2,8" under a comma-decimal culture.
        /// Unparseable text throws, and RefreshApertureRange catches it.
        /// </summary>
        private static string LocalizeFloat(string input)
        {
            if (!float.TryParse(input, NumberStyles.Float, CultureInfo.InvariantCulture, out var value))
            {
                throw new FormatException("Invalid float value: '" + input + "'");
            }

            return value.ToString("0.##", CultureInfo.CurrentCulture);
        }

        /// <summary>
        /// Reads IsConnected once and derives every control's state from that value. Setup is
        /// allowed only while disconnected, and every command control only while connected. When
        /// disconnected, the range and position labels are cleared.
        /// </summary>
        private void UpdateUiState()
        {
            var connected = IsConnected;
            setupButton.Enabled = !connected;
            connectButton.Text = connected ? "Disconnect" : "Connect";
            refreshRangeButton.Enabled = connected;
            setApertureButton.Enabled = connected;
            openApertureButton.Enabled = connected;
            closeApertureButton.Enabled = connected;
            calibrateButton.Enabled = connected;
            apertureValue.Enabled = connected;
            connectionStatusLabel.Text = connected ? "CONNECTED" : "DISCONNECTED";
            connectionStatusLabel.ForeColor = connected ? Color.FromArgb(93, 218, 139) : Color.FromArgb(224, 167, 64);

            if (!connected)
            {
                apertureRangeLabel.Text = "Range: n/a";
                focusPositionLabel.Text = "Position: n/a";
            }
        }

        private void SetOperationStatus(string message)
        {
            operationStatusLabel.Text = message;
        }

        /// <summary>
        /// Reports the same message twice: a lasting copy in the status line and a modal error box
        /// owned by this form.
        /// </summary>
        private void ShowError(string message, Exception ex)
        {
            SetOperationStatus(message + " " + ex.Message);
            MessageBox.Show(this, message + "\n\n" + ex.Message, "FenmeZo Lens Control",
                MessageBoxButtons.OK, MessageBoxIcon.Error);
        }
    }
}
