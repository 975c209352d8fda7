/*
 * Setup dialog that connects to an OnStep controller, shows its focuser settings, and saves the
 * chosen connection options back to the Focuser statics. The Shown handler resets the controls and
 * starts a one-shot timer, whose InitUI restores the saved settings and selects the saved port.
 * Selecting the port runs comboBoxComPort_TextChanged, which connects, checks the controller and
 * calls PreloadControls; a one-second refresh timer then polls position and temperature. OK
 * validates and uploads backlash, deadband and temperature-compensation values before saving. All
 * traffic goes to currentComPort, where "" means no open connection.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO.Ports;
using System.Diagnostics;
using System.Windows.Forms;
using ASCOM;
using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System.Globalization;
using System.Threading;

namespace ASCOM.OnStep
{
  [System.Runtime.InteropServices.ComVisible(false)]
  public partial class SetupDialogForm : Form
  {
    /// <summary>
    /// The driver's logger; its Enabled flag is shown in chkTrace and copied back when the dialog
    /// closes.
    /// </summary>
    TraceLogger tl;
    /// <summary>
    /// Empty when nothing is connected; for the "IP Address" entry it holds the address text
    /// instead of a port name.
    /// </summary>
    string currentComPort = "";
    /// <summary>
    /// Read from ChecksumCheckBox only at connect time, so toggling that box has no effect until
    /// the next reconnect.
    /// </summary>
    bool currentEcp;
    /// <summary>
    /// Stays true until InitUI has filled and restored the controls, so the TextChanged and
    /// CheckedChanged events raised meanwhile do not open connections.
    /// </summary>
    bool blockConnections = true;
    int focuserCount = 0;
    bool hasFocuser1 = false, hasFocuser2 = false, hasFocuser3 = false, hasFocuser4 = false, hasFocuser5 = false, hasFocuser6 = false;
    /// <summary>
    /// Last temperature-compensation state seen by refreshTimer_Tick; the labels are rewritten only
    /// when the reported state differs from it.
    /// </summary>
    bool LastTcfEn = false;
    /// <summary>
    /// Set by the OK handler while it validates and uploads. While true, FormClosing cancels a
    /// close; the handler itself closes the dialog with DialogResult OK once all has succeeded.
    /// </summary>
    bool cancelClose = false;

    public SetupDialogForm(TraceLogger tlDriver)
    {
      InitializeComponent();

      tl = tlDriver;
    }

    private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
    {
      Focuser.comPort = (string)comboBoxComPort.SelectedItem;
      tl.Enabled = chkTrace.Checked;
    }

    private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
    {
      Close();
    }

    private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
    {
      // Opens the ASCOM site in the default browser. A Win32Exception is reported only for one
      // error code, and any other exception is always reported.
      try
      {
        System.Diagnostics.Process.Start("http://ascom-standards.org/");
      }
      catch (System.ComponentModel.Win32Exception noBrowser)
      {
        if (noBrowser.ErrorCode == -2147467259)
          MessageBox.Show(noBrowser.Message);
      }
      catch (System.Exception other)
      {
        MessageBox.Show(other.Message);
      }
    }
    /// <summary>
    /// Central reconnect routine, also called by the DTR and focuser-selection handlers. It tears
    /// down the old connection, clears the controls, connects to the selection, and then checks
    /// that the controller has a focuser and a minimum limit of 0.
    /// </summary>
    private void comboBoxComPort_TextChanged(object sender, EventArgs e)
    {
      if (blockConnections) return;

      // Polling is turned back on only at the end of a successful connect, so any failure leaves
      // it off.
      refreshTimer.Enabled = false;
      if (currentComPort != "")
      {
        SharedResources.Disconnect(currentComPort);
        currentComPort = "";
      }
      clearAndLockControls();

      currentComPort = (string)comboBoxComPort.SelectedItem;
      if (currentComPort == "IP Address") currentComPort = IPAddress.Text;
      currentEcp = ChecksumCheckBox.Checked;

      if (currentComPort != "")
      {
        try
        {
          // The timeout argument is the trackbar value divided by 100 using integer division, so
          // 300 gives 3 and 350 also gives 3.
          if (!SharedResources.Connect(currentComPort, (SerialSpeed)Focuser.baudRate, TimeoutTrackBar.Value / 100, EnableDTRcheckBox.Checked)) { currentComPort = ""; return; }
          // Each rejection disconnects and clears currentComPort, so later handlers see the dialog
          // as disconnected.
          if (SharedResources.SendMessage(currentComPort, ":FA#", true, SharedResources.responding.FixedBool, currentEcp) == "0") { MessageBox.Show(@"This driver requires a FOCUSER (Config.h)"); SharedResources.Disconnect(currentComPort); currentComPort = ""; return; }
          if (SharedResources.SendMessage(currentComPort, ":Fi#", true, SharedResources.responding.FixedLong, currentEcp) != "0") { MessageBox.Show(@"This driver requires _LIMIT_MIN set to 0 (Config.h)"); SharedResources.Disconnect(currentComPort); currentComPort = ""; return; }
          // Minor and patch are joined with no separator; for example, 1, 5 and 3 display as
          // "OnStep 1.53".
          connectedDevice.Text = "OnStep " + SharedResources.VersionMajor(currentComPort).ToString() + "." + SharedResources.VersionMinor(currentComPort).ToString() + SharedResources.VersionPatch(currentComPort).ToString();
          PreloadControls();
          refreshTimer.Enabled = true;
        }
        catch (Exception ex)
        {
          SharedResources.Disconnect(currentComPort);
          connectedDevice.Text = "None";
          currentComPort = "";
          MessageBox.Show(ex.Message);
        }
      }
    }

    private void EnableDTRcheckBox_CheckedChanged(object sender, EventArgs e)
    {
      comboBoxComPort_TextChanged(sender, e);
    }

    /// <summary>
    /// CheckedChanged fires on the button being cleared and on the one being set; only the newly
    /// checked button reconnects, so each selection reconnects once.
    /// </summary>
    private void DefaultFocuser_CheckedChanged(object sender, EventArgs e)
    {
      if (DefaultFocuser.Checked) comboBoxComPort_TextChanged(sender, e);
    }

    private void AlwaysFocuser1_CheckedChanged(object sender, EventArgs e)
    {
      if (AlwaysFocuser1.Checked) comboBoxComPort_TextChanged(sender, e);
    }

    private void AlwaysFocuser2_CheckedChanged(object sender, EventArgs e)
    {
      if (AlwaysFocuser2.Checked) comboBoxComPort_TextChanged(sender, e);
    }

    private void AlwaysFocuser3_CheckedChanged(object sender, EventArgs e)
    {
      if (AlwaysFocuser3.Checked) comboBoxComPort_TextChanged(sender, e);
    }

    private void AlwaysFocuser4_CheckedChanged(object sender, EventArgs e)
    {
      if (AlwaysFocuser4.Checked) comboBoxComPort_TextChanged(sender, e);
    }

    private void AlwaysFocuser5_CheckedChanged(object sender, EventArgs e)
    {
      if (AlwaysFocuser5.Checked) comboBoxComPort_TextChanged(sender, e);
    }

    private void AlwaysFocuser6_CheckedChanged(object sender, EventArgs e)
    {
      if (AlwaysFocuser6.Checked) comboBoxComPort_TextChanged(sender, e);
    }

    /// <summary>
    /// Runs only after a successful connect. For Version above 1000 it probes focusers 1 to 6 one
    /// by one; otherwise focuser 1 is assumed and only a second one is probed. For example, with
    /// focusers 1 and 2 present the count is 2, radios 1 and 2 are enabled, and radios 3 to 6 are
    /// disabled.
    /// </summary>
    private void PreloadControls() {
      cmdOK.Enabled = true;

      // travel group
      TravelGroupBox.Enabled = true;
      FocuserSelectGroupBox.Enabled = true;

      focuserCount = 0;
      if (SharedResources.Version(currentComPort)>1000) {
        if (CommandBool(":F1a#")) { focuserCount++; hasFocuser1 = true; } else hasFocuser1 = false;
        if (CommandBool(":F2a#")) { focuserCount++; hasFocuser2 = true; } else hasFocuser2 = false;
        if (CommandBool(":F3a#")) { focuserCount++; hasFocuser3 = true; } else hasFocuser3 = false;
        if (CommandBool(":F4a#")) { focuserCount++; hasFocuser4 = true; } else hasFocuser4 = false;
        if (CommandBool(":F5a#")) { focuserCount++; hasFocuser5 = true; } else hasFocuser5 = false;
        if (CommandBool(":F6a#")) { focuserCount++; hasFocuser6 = true; } else hasFocuser6 = false;
      } else {
        focuserCount++; hasFocuser1 = true;
        if (CommandBool(":fA#")) { focuserCount++; hasFocuser2 = true; } else hasFocuser2 = false;
        hasFocuser3 = false; hasFocuser4 = false; hasFocuser5 = false; hasFocuser6 = false;
      }

      string ret;
      // Sends the selection for whichever "always" radio is checked; the reply is not examined.
      if (AlwaysFocuser1.Checked) ret = SharedResources.SendMessage(currentComPort, ":FA1#", true, SharedResources.responding.FixedBool, currentEcp);
      if (AlwaysFocuser2.Checked) ret = SharedResources.SendMessage(currentComPort, ":FA2#", true, SharedResources.responding.FixedBool, currentEcp);
      if (AlwaysFocuser3.Checked) ret = SharedResources.SendMessage(currentComPort, ":FA3#", true, SharedResources.responding.FixedBool, currentEcp);
      if (AlwaysFocuser4.Checked) ret = SharedResources.SendMessage(currentComPort, ":FA4#", true, SharedResources.responding.FixedBool, currentEcp);
      if (AlwaysFocuser5.Checked) ret = SharedResources.SendMessage(currentComPort, ":FA5#", true, SharedResources.responding.FixedBool, currentEcp);
      if (AlwaysFocuser6.Checked) ret = SharedResources.SendMessage(currentComPort, ":FA6#", true, SharedResources.responding.FixedBool, currentEcp);

      // With only one focuser, every fixed-focuser radio stays disabled and only Default can be
      // used.
      if (focuserCount > 1) {
        AlwaysFocuser1.Enabled = hasFocuser1;
        AlwaysFocuser2.Enabled = hasFocuser2;
        AlwaysFocuser3.Enabled = hasFocuser3;
        AlwaysFocuser4.Enabled = hasFocuser4;
        AlwaysFocuser5.Enabled = hasFocuser5;
        AlwaysFocuser6.Enabled = hasFocuser6;
      } else {
        AlwaysFocuser1.Enabled = false;
        AlwaysFocuser2.Enabled = false;
        AlwaysFocuser3.Enabled = false;
        AlwaysFocuser4.Enabled = false;
        AlwaysFocuser5.Enabled = false;
        AlwaysFocuser6.Enabled = false;
      }

      // Three version tiers: above 1000 the active focuser number is read directly; from 417 to
      // 1000 a boolean reply picks 1 or 2; at 416 or below the selection is forced to Default.
      if (SharedResources.Version(currentComPort)>1000) {
        int activeFocuser = CommandInt(":FA#");
        DefaultFocuser.Text = "Default (" + activeFocuser.ToString()+ ")";
      } else
      if (SharedResources.Version(currentComPort)>416) {
        if (CommandBool(":Fa#")) DefaultFocuser.Text = @"Default (1)"; else DefaultFocuser.Text = @"Default (2)";
      } else {
        DefaultFocuser.Text = @"Default";
        DefaultFocuser.Checked = true;
        AlwaysFocuser1.Enabled = false;
        AlwaysFocuser2.Enabled = false;
        AlwaysFocuser3.Enabled = false;
        AlwaysFocuser4.Enabled = false;
        AlwaysFocuser5.Enabled = false;
        AlwaysFocuser6.Enabled = false;
      }

      // A reply of "1" takes the DC-motor branch and reads the power percentage into the 0–100
      // trackbar. Otherwise the motion and temperature groups are enabled only for Version above
      // 416.
      ret = SharedResources.SendMessage(currentComPort, ":Fp#", true, SharedResources.responding.FixedBool, currentEcp);
      if (ret == @"1")
      {
        // dc motor group
        DcPowerGroupBox.Enabled = true;
        ret = SharedResources.SendMessage(currentComPort, ":FP#", true, SharedResources.responding.FixedLong, currentEcp);
        DcPower.Value = Convert.ToInt32(ret);
        DcPowerLabel.Text = DcPower.Value.ToString() + "%";
      } else
      {
        // motion group
        if (SharedResources.Version(currentComPort) > 416) MotionGroupBox.Enabled = true;
        // tcf group
        if (SharedResources.Version(currentComPort) > 416) TcfGroupBox.Enabled = true;
      }

      // Limits and microns per step are shown exactly as the controller returns them.
      ret = SharedResources.SendMessage(currentComPort, ":Fi#", true, SharedResources.responding.FixedLong, currentEcp);
      LimitMin.Text = ret;
      ret = SharedResources.SendMessage(currentComPort, ":Fm#", true, SharedResources.responding.FixedLong, currentEcp);
      LimitMax.Text = ret;
      ret = SharedResources.SendMessage(currentComPort, ":Fu#", true, SharedResources.responding.FixedLong, currentEcp);
      MicronsPerStep.Text = ret;

      // These reads depend on the group enablement decided above, so a DC motor or an older
      // controller leaves the fields blank.
      if (MotionGroupBox.Enabled)
      {
        ret = SharedResources.SendMessage(currentComPort, ":Fb#", true, SharedResources.responding.FixedLong, currentEcp);
        BacklashAmount.Text = ret;
        ret = SharedResources.SendMessage(currentComPort, ":Fd#", true, SharedResources.responding.FixedLong, currentEcp);
        DeadbandAmount.Text = ret;
      }
      if (TcfGroupBox.Enabled)
      {
        ret = SharedResources.SendMessage(currentComPort, ":Fc#", true, SharedResources.responding.FixedBool, currentEcp);
        // TcfEnable's text names the action that checking it requests ("Activate" or "Disable");
        // the OK handler decides what to send from this text.
        if (ret == @"0") { TcfEnable.Text = @"Activate"; TcfGroupBox.Text = "Temperature Compensation (Disabled)"; } else { TcfEnable.Text = @"Disable"; TcfGroupBox.Text = "Temperature Compensation (Active)"; }
        ret = SharedResources.SendMessage(currentComPort, ":FC#", true, SharedResources.responding.FixedLong, currentEcp);
        TcfCoef.Text = ret;
      }
    }

    private void ReturnHome_Click(object sender, EventArgs e)
    {
      // Sent with responding.None, so no reply is awaited or checked.
      SharedResources.SendMessage(currentComPort, ":Fh#", true, SharedResources.responding.None, currentEcp);
    }

    private void AtZero_Click(object sender, EventArgs e)
    {
      SharedResources.SendMessage(currentComPort, ":FZ#", true, SharedResources.responding.None, currentEcp);
    }

    private void HalfTravel_Click(object sender, EventArgs e)
    {
      SharedResources.SendMessage(currentComPort, ":FH#", true, SharedResources.responding.None, currentEcp);
    }
    /// <summary>
    /// Only the label follows the slider here.
    /// </summary>
    private void DcPower_Scroll(object sender, EventArgs e)
    {
      DcPowerLabel.Text = DcPower.Value.ToString() + "%";
    }
    /// <summary>
    /// The trackbar range of 100–500 maps to 1000–5000 ms; for example, 300 shows 3000ms. The
    /// clamps keep the label inside that span.
    /// </summary>
    private void TimeoutTrackBar_ValueChanged(object sender, EventArgs e)
    {
      Int32 v = TimeoutTrackBar.Value * 10;
      if (v < 1000) v = 1000;
      if (v > 5000) v = 5000;
      TimeoutLabel.Text = "Retry Timeout (" + v.ToString() + "ms)";
    }
    /// <summary>
    /// Runs every 1000 ms while connected. It refreshes the active-focuser label and the position,
    /// and for stepper controllers above Version 416 it also shows the temperature and the
    /// compensation amount.
    /// </summary>
    private void refreshTimer_Tick(object sender, EventArgs e)
    {
      string ret;

      if (SharedResources.Version(currentComPort) > 1000) {
        int activeFocuser = CommandInt(":FA#");
        DefaultFocuser.Text = "Default (" + activeFocuser.ToString() + ")";
      } else
      if (SharedResources.Version(currentComPort) > 416) {
        if (CommandBool(":Fa#")) DefaultFocuser.Text = @"Default (1)"; else DefaultFocuser.Text = @"Default (2)";
      }

      ret = SharedResources.SendMessage(currentComPort, ":Fg#", true, SharedResources.responding.FixedLong, currentEcp);
      CurrentPosition.Text = ret;

      if (TcfGroupBox.Enabled)
      {
        ret = SharedResources.SendMessage(currentComPort, ":Fe#", true, SharedResources.responding.FixedLong, currentEcp);
        double t;
        // A reply that cannot be parsed as an en-US number is shown as 0.0.
        try { t = Convert.ToDouble(ret, System.Globalization.CultureInfo.GetCultureInfo("en-us")); } catch { t = 0.0; }
        TcfTemp.Text = String.Format(new CultureInfo("en-us"), "{0:0.0}", t) + "°C";

        double c = 0.0;
        // The coefficient comes from the text box as currently edited, not from the controller.
        try { c = Convert.ToDouble(TcfCoef.Text, System.Globalization.CultureInfo.GetCultureInfo("en-us")); } catch { c = 0.0; }

        // Compensation is minus temperature times coefficient; for example, 2.5 °C with a
        // coefficient of 10 gives -25.0um.
        t = -t*c;

        bool en = false;
        ret = SharedResources.SendMessage(currentComPort, ":Fc#", true, SharedResources.responding.FixedBool, currentEcp);
        if (ret == @"1") en = true;

        if (en != LastTcfEn)
        {
          if (!en)
          {
            // Zero is shown only on the tick where the state changes to disabled; later ticks show
            // the computed value again.
            t = 0.0;
            TcfEnable.Text = @"Activate";
            TcfGroupBox.Text = "Temperature Compensation (Disabled)";
          }
          else
          {
            TcfEnable.Text = @"Disable";
            TcfGroupBox.Text = "Temperature Compensation (Active)";
          }
          LastTcfEn = en;
        }

        TcfComp.Text = String.Format(new CultureInfo("en-us"), "{0:0.0}", t) + "um";
      }
    }

    /// <summary>
    /// One-shot: it disables itself so InitUI runs once, 500 ms after Shown.
    /// </summary>
    private void startupTimer_Tick(object sender, EventArgs e)
    {
      startupTimer.Enabled = false;
      InitUI();
    }

    /// <summary>
    /// Resets every displayed value to a placeholder and disables OK and the control groups, so
    /// nothing can be sent until PreloadControls enables them again.
    /// </summary>
    private void clearAndLockControls()
    {
      // disable the ok button
      connectedDevice.Text = "None";
      cmdOK.Enabled = false;

      LimitMin.Text = "-";
      CurrentPosition.Text = "-";
      LimitMax.Text = "-";

      BacklashAmount.Text = "";
      DeadbandAmount.Text = "";

      DcPower.Value = 0;
      DcPowerLabel.Text = @"-";

      TcfGroupBox.Text = "Temperature Compensation";
      TcfEnable.Text = @"-";
      TcfEnable.Checked = false;
      TcfCoef.Text = "";
      TcfTemp.Text = "-";
      TcfComp.Text = "-";

      DefaultFocuser.Text = @"Default (-)";
      AlwaysFocuser1.Enabled = false;
      AlwaysFocuser2.Enabled = false;

      // lock the control groups
      TravelGroupBox.Enabled = false;
      MotionGroupBox.Enabled = false;
      DcPowerGroupBox.Enabled = false;
      MotionGroupBox.Enabled = false;
      TcfGroupBox.Enabled = false;
      FocuserSelectGroupBox.Enabled = false;
    }
    /// <summary>
    /// The order matters: the focuser radios and the trackbar are restored while blockConnections
    /// is still true. Focuser.readTimeout is multiplied by 100, so it must be 1 to 5 to fit the
    /// trackbar range of 100–500.
    /// </summary>
    private void InitUI()   // Initialise the UI
    {
      chkTrace.Checked = tl.Enabled;

      Version AssemblyVersion = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version;
      string sAssemblyVersion = string.Format(CultureInfo.InvariantCulture, "{0}.{1}", AssemblyVersion.Major, AssemblyVersion.Minor);
      DriverVersion.Text = sAssemblyVersion;

      // restore focuser mode
      if (Focuser.startupMode == 0) DefaultFocuser.Checked = true;
      if (Focuser.startupMode == 1) AlwaysFocuser1.Checked = true;
      if (Focuser.startupMode == 2) AlwaysFocuser2.Checked = true;
      if (Focuser.startupMode == 3) AlwaysFocuser3.Checked = true;
      if (Focuser.startupMode == 4) AlwaysFocuser4.Checked = true;
      if (Focuser.startupMode == 5) AlwaysFocuser5.Checked = true;
      if (Focuser.startupMode == 6) AlwaysFocuser6.Checked = true;

      // The list starts with an empty entry meaning no connection and ends with the "IP Address"
      // entry.
      comboBoxComPort.Items.Clear();
      comboBoxComPort.Items.Add("");
      comboBoxComPort.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames());
      comboBoxComPort.Items.Add("IP Address");
      IPAddress.Text = Focuser.ipAddress;
      TimeoutTrackBar.Value = Focuser.readTimeout * 100;

      // Selecting the saved port raises TextChanged, which makes the single initial connect; if
      // that port is no longer present, no connection is attempted.
      blockConnections = false;
      if (comboBoxComPort.Items.Contains(Focuser.comPort)) comboBoxComPort.SelectedItem = Focuser.comPort;
    }

    private void SetupDialogForm_Shown(object sender, EventArgs e)
    {
      comboBoxComPort.Focus();
      WindowState = FormWindowState.Minimized;
      Show();
      WindowState = FormWindowState.Normal;

      // These checkbox changes run while blockConnections is still true, so the DTR handler does
      // not connect yet.
      EnableDTRcheckBox.Checked = Focuser.dtrControl;
      ChecksumCheckBox.Checked = Focuser.errorCorrection;

      // Controls stay locked until a connection succeeds.
      clearAndLockControls();
      startupTimer.Enabled = true;
    }
    /// <summary>
    /// While cancelClose is set, the close is vetoed and the connection is kept. Otherwise polling
    /// stops, the port is disconnected and the trace setting is applied.
    /// </summary>
    private void SetupDialogForm_FormClosing(object sender, FormClosingEventArgs e)
    {
      if (!cancelClose)
      {
        refreshTimer.Enabled = false;
        if (currentComPort != "")
        {
          SharedResources.Disconnect(currentComPort);
          currentComPort = "";
        }
        tl.Enabled = chkTrace.Checked;
      }
      e.Cancel = cancelClose;
    }

    /// <summary>
    /// cancelClose is set first, so every early return on a failed check leaves the dialog open.
    /// Uploads happen one at a time, so values already sent stay on the controller when a later one
    /// fails. Text that cannot be parsed becomes -9999, which falls outside every accepted range.
    /// </summary>
    private void cmdOK_Click_1(object sender, EventArgs e) // OK button event handler
    {
      cancelClose = true;
      if (MotionGroupBox.Enabled)
      {
        int i;
        try { i = Convert.ToInt32(BacklashAmount.Text); } catch { i = -9999; }
        if (i < 0 || i > 32767)
        {
          MessageBox.Show(@"Backlash is invalid, use a value between 0 and 32767 (steps)");
          return;
        }
        else
        {
          string ret = SharedResources.SendMessage(currentComPort, ":Fb" + i.ToString() + "#", true, SharedResources.responding.FixedBool, currentEcp);
          if (ret != "1")
          {
            MessageBox.Show(@"Backlash upload to OnStep failed: " + i.ToString());
            return;
          }
        }

        try { i = Convert.ToInt32(DeadbandAmount.Text); } catch { i = -9999; }
        // Deadband must be at least 1, while backlash may be 0.
        if ((i < 1) || (i > 32767))
        {
          MessageBox.Show(@"Deadband is invalid, use a value between 1 and 32767 (steps)");
          return;
        }
        else
        {
          string ret = SharedResources.SendMessage(currentComPort, ":Fd" + i.ToString() + "#", true, SharedResources.responding.FixedBool, currentEcp);
          if (ret != "1")
          {
            MessageBox.Show(@"Deadband upload to OnStep failed: " + i.ToString());
            return;
          }
        }
      }

      if (TcfGroupBox.Enabled)
      {
        string cmd = @"";
        // A command is sent only when the box is checked, and its text decides the direction;
        // "Disable" sends the disable command.
        if ((TcfEnable.Text == @"Disable") && (TcfEnable.Checked == true)) cmd = @":Fc0#";
        if ((TcfEnable.Text == @"Activate") && (TcfEnable.Checked == true)) cmd = @":Fc1#";
        if (cmd != "")
        {
          string ret = SharedResources.SendMessage(currentComPort, cmd, true, SharedResources.responding.FixedBool, currentEcp);
          if (ret != "1")
          {
            MessageBox.Show(@"TCF Enable upload to OnStep failed");
            return;
          }
        }

        double i;
        try { i = Convert.ToDouble(TcfCoef.Text, System.Globalization.CultureInfo.GetCultureInfo("en-us")); } catch { i = -9999.0; }
        if (i < -999.0 || i > 999.0)
        {
          MessageBox.Show(@"TCF Coefficient is invalid, use a value between -999.0 and 999.0 (um/°C)");
          return;
        }
        else
        {
          // Formatted in en-US so the decimal point is a period; for example, 12.5 is sent as
          // ":FC12.5#".
          string ret = SharedResources.SendMessage(currentComPort,":FC" + i.ToString(System.Globalization.CultureInfo.GetCultureInfo("en-us")) + "#", true, SharedResources.responding.FixedBool, currentEcp);
          if (ret != "1")
          {
            MessageBox.Show(@"TCF Coefficient upload to OnStep failed: " + i.ToString());
            return;
          }
        }
      }

      // Math.Round rounds halves to even here, so 350 saves 4, 250 saves 2, and 300 saves 3.
      Focuser.readTimeout = (int)Math.Round(TimeoutTrackBar.Value / 100.0);

      Focuser.comPort = (string)comboBoxComPort.SelectedItem;
      currentComPort = Focuser.comPort;
      if (currentComPort == "IP Address") currentComPort = IPAddress.Text;
      Focuser.ipAddress = IPAddress.Text;
      Focuser.errorCorrection = ChecksumCheckBox.Checked;
      Focuser.dtrControl = EnableDTRcheckBox.Checked;

      // save focuser select
      if (DefaultFocuser.Checked) Focuser.startupMode = 0;
      if (AlwaysFocuser1.Checked) Focuser.startupMode = 1;
      if (AlwaysFocuser2.Checked) Focuser.startupMode = 2;
      // Modes 3 to 6 are saved only when Version is at least 10; otherwise startupMode keeps the
      // value it already held.
      if (SharedResources.Version(currentComPort) >= 10) {
        if (AlwaysFocuser3.Checked) Focuser.startupMode = 3;
        if (AlwaysFocuser4.Checked) Focuser.startupMode = 4;
        if (AlwaysFocuser5.Checked) Focuser.startupMode = 5;
        if (AlwaysFocuser6.Checked) Focuser.startupMode = 6;
      }

      cancelClose = false;
      // Setting DialogResult closes the dialog, and with cancelClose cleared FormClosing then
      // disconnects.
      DialogResult = DialogResult.OK;
      return;
    }
    private void cmdCancel_Click_1(object sender, EventArgs e) // Cancel button event handler
    {
      // Clearing cancelClose lets Cancel close the dialog even after a failed OK attempt.
      cancelClose = false;
      Close();
    }

  	protected override void Dispose( Boolean disposing )
    {
      if ( disposing )
      {
        // Disposes the timers held by the designer's components container.
        components?.Dispose();
      }
      base.Dispose( disposing );
    }
  }
}
