using System;
using System.Diagnostics;
using System.Drawing;
using System.IO.Ports;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace ASCOM.SolsaVex.BCSIIISerial
{
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {
        MeasurementManager propMgr;
        private AssemblyName assyInfo;
        Utilities.TraceLogger tl;
        /// <summary>
        /// Connection state when the dialog opened. It is set only in the constructor.
        /// </summary>
        private bool wasConnected { get; set; }

        public SetupDialogForm(ASCOM.Utilities.TraceLogger tlDriver, AssemblyName _assyInfo)
        {
            propMgr = MeasurementManager.getInstance();
            // Read before InitUI or any button can connect, so this records only a connection that
            // already existed when the dialog opened. FormClosed uses it to close just the
            // connection this dialog made, and InitUI uses it to lock the port controls.
            wasConnected = propMgr.IsConnected;

            assyInfo = _assyInfo;
            InitializeComponent();
            tl = tlDriver;
            // InitUI reads assyInfo and the designer controls, so it must run after both are set.
            InitUI();
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // ConnectBtn_Click only logs a missing port, but this handler throws.
            if (comboBoxComPort.SelectedItem == null)
            {
                throw new InvalidValueException("You did not select a COM Port. Please select one.");
            }

            propMgr.comPort = (string)comboBoxComPort.SelectedItem; // Update global variable with chosen COM port.  
            tl.Enabled = true;
        }
        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            // cmdCancel also carries DialogResult.Cancel. Closing raises FormClosed, which closes
            // any connection opened in this dialog.
            Close();
        }

        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            try
            {
                System.Diagnostics.Process.Start("https://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // Only this error code shows a message box. Any other Win32Exception from starting
                // the browser is silently dropped.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        private void InitUI()
        {
            // Cleared first so the list holds only the ports present now.
            comboBoxComPort.Items.Clear();
            string[] ports = SerialPort.GetPortNames();
            comboBoxComPort.Items.AddRange(ports);

            // Select first element
            if (ports.Length > 0)
            {
                var prevPort = propMgr?.comPort ?? "";
                // An empty saved port selects the first listed port. Otherwise the saved name is
                // selected again.
                comboBoxComPort.SelectedItem = prevPort.Length == 0 ? ports[0] : propMgr.comPort;
                cmdOK.Enabled = true;
                connectBtn.Enabled = true;
            }

            // Stays visible only until a later status line replaces it.
            log.Text = $"{assyInfo.Name}: v{assyInfo.Version.ToString()}";

            if (propMgr.IsConnected) // When opening with an existing connection
            {
                // Try to connect only if there's no previous attempt
                if (!propMgr.IsInitialized)
                {
                    propMgr.poll();
                    propMgr.PollThresholds();
                }

                // UpdateUI replaces the version line written above with "Connected".
                UpdateUI(true, Color.Lime);
                UpdateThresholdsUI(propMgr);

                // Don't allow connect/disconnect operations while connecting
                if (wasConnected)
                {
                    connectBtn.Enabled = false;
                    disconnectBtn.Enabled = false;
                    comboBoxComPort.Enabled = false;
                }
            }
        }

        #region Event Handlers
        private void ConnectBtn_Click(object sender, EventArgs e)
        {
            if (comboBoxComPort.SelectedItem == null)
            {
                log.Text = "Please select a COM Port";
                return;
            }
            // Every path below reaches the cursor reset, because failures inside the try are
            // caught.
            Cursor.Current = Cursors.WaitCursor;
            // connect() takes no port, so the chosen port is passed through this property first.
            // It stays stored even if connecting fails.
            propMgr.comPort = (string)comboBoxComPort.SelectedItem; // Update global variable with chosen COM port.  

            try
            {
                propMgr.connect();

                // If connect() returns without throwing but IsConnected is still false, this sends
                // the case to the catch so lastError reaches the log. A null lastError gives an
                // empty message, and the log shows only the prefix.
                if (propMgr.IsConnected == false)
                    throw new Exception(propMgr.lastError ?? "");

                UpdateUI(true, Color.Lime);
                // Replaces the "Connected" text that UpdateUI has just written.
                log.Text = $"Connected to: {propMgr.serialNum}";

                // Get thresholds after successful connection
                var res = propMgr.PollThresholds();
                if (res) UpdateThresholdsUI(propMgr);
            }
            catch (Exception ex)
            {
                log.Text = $"Error connecting to BCSIII: {ex.Message}";
            }
            Cursor.Current = Cursors.Default;
        }

        private void DisconnectBtn_Click(object sender, EventArgs e)
        {
            Cursor.Current = Cursors.WaitCursor;
            propMgr.disconnect();
            // If disconnect() leaves the port open, the controls keep their connected state.
            if (propMgr.IsConnected == false)
            {
                UpdateUI(false, Color.Silver);

                // Force resetting thresholds controls
                UpdateThresholdsUI(MeasurementManager.getInstance());
            }
            Cursor.Current = Cursors.Default;
        }

        /// <summary>
        /// When value is true, Connect is disabled and every control that needs the device is
        /// enabled. False reverses this. The status text replaces whatever the log held.
        /// </summary>
        private void UpdateUI(bool value, Color color)
        {
            connectBtn.Enabled = !value;
            disconnectBtn.Enabled = value;
            conditionsGroupBox.Enabled = value;
            connectStatus.BackColor = color;
            saveBtn.Enabled = value;
            fetchBtn.Enabled = value;
            log.Text = value ? "Connected" : "Disconnected";
            btnPollState.Enabled = value;
        }

        /// <summary>
        /// Copies the manager's values into the controls. Each double is cast to decimal and
        /// assigned to Value, which throws if it falls outside the designer range of -2000.0 to
        /// 2000.0. For example, 2500 would throw here. Setting Value does not raise Validating, so
        /// the order of fetched pairs is checked only when the user saves or leaves a field.
        /// </summary>
        private void UpdateThresholdsUI(MeasurementManager pM)
        {
            cloudyChkBox.Checked = pM.clearCloudyRoof;
            cloudyUpDown.Value = (decimal)pM.clearCloudy;

            veryCloudyChkBox.Checked = pM.cloudyVeryCloudyRoof;
            veryCloudyUpDown.Value = (decimal)pM.cloudyVeryCloudy;

            windyChkBox.Checked = pM.calmWindyRoof;
            windyUpDown.Value = (decimal)pM.calmWindy;

            veryWindyChkBox.Checked = pM.windyVeryWindyRoof;
            veryWindyUpDown.Value = (decimal)pM.windyVeryWindy;

            lightChkBox.Checked = pM.darkLightRoof;
            lightUpDown.Value = (decimal)pM.darkLight;
            veryLightChkBox.Checked = pM.lightVeryLightRoof;
            veryLightUpDown.Value = (decimal)pM.lightVeryLight;

            // Always checked, and the designer turns AutoCheck off, so the user cannot clear it.
            // No rain roof flag is read here, and GetInputThresholds writes none back.
            rainDpmChkBox.Checked = true;
            rainDpmUpDown.Value = (decimal)pM.rainDpmThreshold;

            rainSensitivityUpDown.Value = (decimal)pM.rainSensitivity;

            humidityLowChkBox.Checked = pM.humidityLowRoof;
            humidityLowUpDown.Value = (decimal)pM.humidityLow;
            humidityHighChkBox.Checked = pM.humidityHighRoof;
            humidityHighUpDown.Value = (decimal)pM.humidityHigh;

            pressureLowChkBox.Checked = pM.pressureLowRoof;
            pressureLowUpDown.Value = (decimal)pM.pressureLow;
            pressureHighChkBox.Checked = pM.pressureHighRoof;
            pressureHighUpDown.Value = (decimal)pM.pressureHigh;

            voltageLowChkBox.Checked = pM.voltageLowRoof;
            voltageLowUpDown.Value = (decimal)pM.voltageLow;
            voltageHighChkBox.Checked = pM.voltageHighRoof;
            voltageHighUpDown.Value = (decimal)pM.voltageHigh;
        }

        /// <summary>
        /// Copies every control into the manager without saving. SaveThresholds must follow for the
        /// values to be sent. Each decimal is cast to double, and rain has no roof flag to copy.
        /// </summary>
        private void GetInputThresholds()
        {
            propMgr.clearCloudyRoof = cloudyChkBox.Checked;
            propMgr.clearCloudy = (double)cloudyUpDown.Value;

            propMgr.cloudyVeryCloudyRoof = veryCloudyChkBox.Checked;
            propMgr.cloudyVeryCloudy = (double)veryCloudyUpDown.Value;

            propMgr.calmWindyRoof = windyChkBox.Checked;
            propMgr.calmWindy = (double)windyUpDown.Value;

            propMgr.windyVeryWindyRoof = veryWindyChkBox.Checked;
            propMgr.windyVeryWindy = (double)veryWindyUpDown.Value;

            propMgr.darkLightRoof = lightChkBox.Checked;
            propMgr.darkLight = (double)lightUpDown.Value;
            propMgr.lightVeryLightRoof = veryLightChkBox.Checked;
            propMgr.lightVeryLight = (double)veryLightUpDown.Value;

            propMgr.rainDpmThreshold = (double)rainDpmUpDown.Value;

            propMgr.rainSensitivity = (double)rainSensitivityUpDown.Value;

            propMgr.humidityLowRoof = humidityLowChkBox.Checked;
            propMgr.humidityLow = (double)humidityLowUpDown.Value;
            propMgr.humidityHighRoof = humidityHighChkBox.Checked;
            propMgr.humidityHigh = (double)humidityHighUpDown.Value;

            propMgr.pressureLowRoof = pressureLowChkBox.Checked;
            propMgr.pressureLow = (double)pressureLowUpDown.Value;
            propMgr.pressureHighRoof = pressureHighChkBox.Checked;
            propMgr.pressureHigh = (double)pressureHighUpDown.Value;

            propMgr.voltageLowRoof = voltageLowChkBox.Checked;
            propMgr.voltageLow = (double)voltageLowUpDown.Value;
            propMgr.voltageHighRoof = voltageHighChkBox.Checked;
            propMgr.voltageHigh = (double)voltageHighUpDown.Value;
        }

        private void saveThresholdsBtn_Click(object sender, EventArgs e)
        {
            Cursor.Current = Cursors.WaitCursor;
            // Runs the Validating handler of each enabled child. If any handler cancels, nothing
            // is copied and the manager keeps its previous values.
            if (ValidateChildren(ValidationConstraints.Enabled))
            {
                // The manager takes the edited values before SaveThresholds runs, so it still
                // holds them after a failed save.
                GetInputThresholds();
                log.Text = propMgr.SaveThresholds() ? "Saved thresholds successfully" : "Error saving thresholds";
            }
            else
            {
                // Replaces the message the failing handler wrote, but the error marks stay on the
                // fields.
                log.Text = "Error validating thresholds";
            }
            Cursor.Current = Cursors.Default;
        }

        private void fetchBtn_Click(object sender, EventArgs e)
        {
            Cursor.Current = Cursors.WaitCursor;
            // If this returns false, the controls keep their current values.
            var hasValue = propMgr.PollThresholds();
            if (hasValue)
            {
                UpdateThresholdsUI(propMgr);
                log.Text = "Retrieved thresholds successfully";
            }
            else
            {
                log.Text = "Error fetching thresholds";
            }
            Cursor.Current = Cursors.Default;
        }
        #endregion

        #region Validation
        private void cloudyUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            // The text can be blank while Value still holds the last number, so a blank field is
            // rejected before Value is compared.
            if (string.IsNullOrWhiteSpace(cloudyUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                cloudyUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(cloudyUpDown, "Required");
                log.Text = "Cloudy field is required";
            }
            else
            {
                // Low must be strictly below high. For example, cloudy 10.0 with very cloudy 10.0
                // is rejected by both handlers. Only this control gets the error mark; the
                // partner's mark clears when the partner is validated again.
                if (cloudyUpDown.Value >= veryCloudyUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    cloudyUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(cloudyUpDown, "Out of range");
                    log.Text = "Verify: Cloudy < Very Cloudy";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(cloudyUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void veryCloudyUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(veryCloudyUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                veryCloudyUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(veryCloudyUpDown, "Required");
                log.Text = "Very Cloudy field is required";
            }
            else
            {
                // Equal values are rejected here as well. This handler marks only its own control.
                if (veryCloudyUpDown.Value <= cloudyUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    veryCloudyUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(veryCloudyUpDown, "Out of range");
                    log.Text = "Verify: Very Cloudy > Cloudy";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(veryCloudyUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void windyUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(windyUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                windyUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(windyUpDown, "Required");
                log.Text = "Windy field is required";
            }
            else
            {
                // Equal values fail. For example, windy 30.0 with very windy 30.0 is rejected.
                if (windyUpDown.Value >= veryWindyUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    windyUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(windyUpDown, "Out of range");
                    log.Text = "Verify: Windy < Very Windy";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(windyUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void veryWindyUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(veryWindyUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                veryWindyUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(veryWindyUpDown, "Required");
                log.Text = "Very Windy field is required";
            }
            else
            {
                // Same test as in windyUpDown_Validating, so both fields accept or reject the same
                // pair.
                if (windyUpDown.Value >= veryWindyUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    veryWindyUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(veryWindyUpDown, "Out of range");
                    log.Text = "Verify: Very Windy > Windy";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(veryWindyUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void lightUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(lightUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                lightUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(lightUpDown, "Required");
                log.Text = "Light field is required";
            }
            else
            {
                if (lightUpDown.Value >= veryLightUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    lightUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(lightUpDown, "Out of range");
                    log.Text = "Verify: Light < Very Light";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(lightUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void veryLightUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(veryLightUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                veryLightUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(veryLightUpDown, "Required");
                log.Text = "Very Light field is required";
            }
            else
            {
                // Same test as in lightUpDown_Validating, so both fields agree on every pair.
                if (lightUpDown.Value >= veryLightUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    veryLightUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(veryLightUpDown, "Out of range");
                    log.Text = "Verify: Very Light > Light";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(veryLightUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void rainDpmUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(rainDpmUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                rainDpmUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(rainDpmUpDown, "Required");
                log.Text = "Rain Drops/min field is required";
            }
            else
            {
                // Zero is accepted; only negative values are rejected.
                if (rainDpmUpDown.Value < 0)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    rainDpmUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(rainDpmUpDown, "Out of range");
                    log.Text = "Verify: rainDropsPerMin > 0";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(rainDpmUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void rainSensitivityUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(rainSensitivityUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                rainSensitivityUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(rainSensitivityUpDown, "Required");
                log.Text = "Rain Sensitivity field is required";
            }
            else
            {
                // Zero is accepted; only negative values are rejected.
                if (rainSensitivityUpDown.Value < 0)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    rainSensitivityUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(rainSensitivityUpDown, "Out of range");
                    log.Text = "Verify: rainSensitivity > 0";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(rainSensitivityUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void humidityLowUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(humidityLowUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                humidityLowUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(humidityLowUpDown, "Required");
                log.Text = "Humidity Low field is required";
            }
            else
            {
                // Equal low and high are rejected. For example, 80.0 and 80.0 fails.
                if (humidityLowUpDown.Value >= humidityHighUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    humidityLowUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(humidityLowUpDown, "Out of range");
                    log.Text = "Verify: humidityLow < humidityHigh";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(humidityLowUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void humidityHighUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(humidityHighUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                humidityHighUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(humidityHighUpDown, "Required");
                log.Text = "Humidity High field is required";
            }
            else
            {
                if (humidityHighUpDown.Value <= humidityLowUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    humidityHighUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(humidityHighUpDown, "Out of range");
                    log.Text = "Verify: humidityHigh > humidityLow";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(humidityHighUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void pressureLowUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(pressureLowUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                pressureLowUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(pressureLowUpDown, "Required");
                log.Text = "Pressure Low field is required";
            }
            else
            {
                // Equal low and high are rejected, just as for humidity.
                if (pressureLowUpDown.Value >= pressureHighUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    pressureLowUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(pressureLowUpDown, "Out of range");
                    log.Text = "Verify: pressureLow < pressureHigh";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(pressureLowUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void pressureHighUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(pressureHighUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                pressureHighUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(pressureHighUpDown, "Required");
                log.Text = "Pressure High field is required";
            }
            else
            {
                if (pressureHighUpDown.Value <= pressureLowUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    pressureHighUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(pressureHighUpDown, "Out of range");
                    log.Text = "Verify: pressureHigh > pressureLow";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(pressureHighUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void voltageLowUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(voltageLowUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                voltageLowUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(voltageLowUpDown, "Required");
                log.Text = "Voltage Low field is required";
            }
            else
            {
                // Equal low and high are rejected. For example, 12.0 and 12.0 fails.
                if (voltageLowUpDown.Value >= voltageHighUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    voltageLowUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(voltageLowUpDown, "Out of range");
                    log.Text = "Verify: voltageLow < voltageHigh";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(voltageLowUpDown, null);
                    log.Text = "";
                }
            }
        }

        private void voltageHighUpDown_Validating(object sender, System.ComponentModel.CancelEventArgs e)
        {
            if (string.IsNullOrWhiteSpace(voltageHighUpDown.Text))
            {
                // Cancel the event and select the text to be corrected by the user.
                e.Cancel = true;
                voltageHighUpDown.Focus();
                // Set the ErrorProvider error with the text to display.  
                errorProvider.SetError(voltageHighUpDown, "Required");
                log.Text = "Voltage High field is required";
            }
            else
            {
                if (voltageHighUpDown.Value <= voltageLowUpDown.Value)
                {
                    // Cancel the event and select the text to be corrected by the user.
                    e.Cancel = true;
                    voltageHighUpDown.Focus();
                    // Set the ErrorProvider error with the text to display.  
                    errorProvider.SetError(voltageHighUpDown, "Out of range");
                    log.Text = "Verify: voltageHigh > voltageLow";
                }
                else
                {
                    e.Cancel = false;
                    // Set the ErrorProvider error to null.  
                    errorProvider.SetError(voltageHighUpDown, null);
                    log.Text = "";
                }
            }
        }
        #endregion

        private void btnPollState_Click(object sender, EventArgs e)
        {
            log.Text = propMgr.pollEng();
        }

        private void picDL_Click(object sender, EventArgs e)
        {
            try
            {
                System.Diagnostics.Process.Start("https://www.sensor-vendor.example/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // Only this error code shows a message box. Any other Win32Exception is silently
                // dropped.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        private void SetupDialogForm_FormClosed(object sender, FormClosedEventArgs e)
        {
            // A connection that was open before the dialog stays open. One made here is closed
            // whether the dialog ends with OK, Cancel or the title-bar close, because all of them
            // raise FormClosed.
            if (wasConnected == false && propMgr.IsConnected) propMgr.disconnect();
        }
    }
}
