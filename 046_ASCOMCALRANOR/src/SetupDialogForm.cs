/*
 * Drives a Windows Forms setup dialog for cameras reached through the TUCAMERA.TUCamera native
 * API. The constructor builds the controls, and InitUI picks the current camera from
 * Camera.m_opCamList, fills the camera, port and kind lists, and seeds per-port trigger-output
 * defaults. It then calls InitInformation, InitCameraControl and RefreshValue to read device state
 * into the controls; picking another camera reruns those three. Most handlers write a change
 * straight to the device when m_opCam.hIdxTUCam is non-zero, but input-trigger choices wait in the
 * m_nTri* fields until Apply. Trigger settings are mirrored into fields on Camera, and a
 * one-second timer shows the sensor temperature until TucamDispose stops it.
 */
using System;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using System.Diagnostics;
using System.Resources;
using ASCOM.Utilities.Exceptions;

namespace ASCOM.CALRANOR
{
  [System.Runtime.InteropServices.ComVisible(false)] // Form not registered for COM!
  public partial class SetupDialogForm : Form
  {
    /// <summary>
    /// Builds the dialog and loads the selected camera's state into it. The controls exist only
    /// after InitializeComponent, so it has to run before InitUI. The temperature timer starts
    /// last, once m_opCam has been set.
    /// </summary>
    public SetupDialogForm()
    {
      InitializeComponent();
      InitUI();

      // Elapsed fires every 1000 ms. SynchronizingObject = this marshals each tick onto the form's
      // UI thread, so Temperature_timer can write label_Current directly.
      timer = new System.Timers.Timer(1000);
      timer.Elapsed += new System.Timers.ElapsedEventHandler(Temperature_timer );
      timer.SynchronizingObject = this;
      timer.AutoReset = true;
      timer.Enabled = true;
    }

    /// <summary>
    /// Stops and releases the temperature timer and disposes the five combo boxes, setting each
    /// field to null. It runs both from the OK click and from FormClosed. The null checks make the
    /// second call skip anything the first call already released.
    /// </summary>
    public void TucamDispose()
    {
      if (timer != null)
      {
        // The timer is disabled before it is disposed, so no further tick reaches
        // Temperature_timer after this point.
        timer.Enabled = false;
        timer.Dispose();
        timer = null;
      }

      if (CamCombox != null)
      {
        CamCombox.Dispose();
        CamCombox = null;
      }

      if (Portcombox != null)
      {
        Portcombox.Dispose();
        Portcombox = null;
      }
      if (Kindcombox != null)
      {
        Kindcombox.Dispose();
        Kindcombox = null;
      }
      if (FanCombox != null)
      {
        FanCombox.Dispose();
        FanCombox = null;
      }
      if (ResCombox != null)
      {
        ResCombox.Dispose();
        ResCombox = null;
      }
    }

    /// <summary>
    /// cmdOK carries DialogResult.OK, so the form closes after this handler returns. FormClosed
    /// then calls TucamDispose again, which finds the fields already null.
    /// </summary>
    private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
    {
      TucamDispose();
    }

    /// <summary>
    /// Opens the ASCOM site through the shell. It is wired to both Click and DoubleClick on the
    /// ASCOM logo, so a double click can start the browser twice.
    /// </summary>
    private void BrowseToAscom(object sender, System.EventArgs e) // Click on ASCOM logo event handler
    {
      try
      {
        System.Diagnostics.Process.Start("http://ascom-standards.org/");
      }
      catch (System.ComponentModel.Win32Exception noBrowser)
      {
        // Only a Win32Exception carrying this exact ErrorCode shows a message box. A
        // Win32Exception with any other code ends here with no message.
        if (noBrowser.ErrorCode == -2147467259)
          MessageBox.Show(noBrowser.Message);
      }
      catch (System.Exception other)
      {
        MessageBox.Show(other.Message);
      }
    }


    /// <summary>
    /// Polled once a second by the timer on the UI thread. It reads TUIDP_TEMPERATURE for the
    /// current camera and shows it to two decimals with a ℃ suffix; for example, -10.456 shows as
    /// "-10.46℃". If there is no open handle or the read fails, the label keeps its last text.
    /// </summary>
    public void Temperature_timer(object source, System.Timers.ElapsedEventArgs e)
    {
      double CurrentT = 0;

      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Prop_GetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_TEMPERATURE, ref CurrentT, 0) )
        {
          label_Current.Text = CurrentT.ToString("f2") + "℃";
        }
      }
    }

    /// <summary>
    /// Sets the dialog up for Camera.m_nCamIndex. It names every camera in the list, fills the
    /// fixed port and kind lists, seeds the three per-port output-trigger slots, and then loads
    /// device state through InitInformation, InitCameraControl and RefreshValue.
    /// </summary>
    private void InitUI()
    {
      int nCount = 0;

      m_opCam = Camera.m_opCamList[Camera.m_nCamIndex];

      nCount = 0 ;

      // The array has one entry per camera. If the current handle is zero, the loop below is
      // skipped and every entry stays null.
      string[] arr = new string[Camera.m_opCamList.Count];

      valInfo.nTextSize = 64;

      // A 64-character placeholder is copied to unmanaged ANSI memory and used as the output
      // buffer that TUCAM_Dev_GetInfo writes the model text into.
      string chvalText = new string('0', valInfo.nTextSize);

      valInfo.pText = Marshal.StringToHGlobalAnsi(chvalText);

      valInfo.nID = (int)TUIDEVINFO.TUIDI_CAMERA_MODEL;

      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        for (int i = 0; i < Camera.m_opCamList.Count; i++)
        {

          // Each name is the model text, an underscore and the 1-based list position. For example,
          // the camera at index 1 gets the suffix "_2", so the combo index still equals the camera
          // index.
          nCount = i + 1;
          TUCAMERA.TUCamera.TUCAM_Dev_GetInfo(Camera.m_opCamList[i].hIdxTUCam, ref valInfo);

          arr[i] = Marshal.PtrToStringAnsi(valInfo.pText) + "_" + nCount.ToString();
          TUCAMERA.TUCamera.OutputDebugString(arr[i]);
        }
      }

      // Setting DataSource and SelectedIndex raises SelectedIndexChanged. The handler is detached
      // first so that loading the list does not rerun the camera switch. Removing with a new
      // delegate works because delegates compare equal when they have the same target and method.
      this.CamCombox.SelectedIndexChanged -= new System.EventHandler(this.CamCombox_SelectedIndexChanged);
      this.CamCombox.DataSource = arr;
      this.CamCombox.SelectedIndex = Camera.m_nCamIndex;
      this.CamCombox.SelectedIndexChanged += new System.EventHandler(this.CamCombox_SelectedIndexChanged);

      // Combo index 0 to 2 is used directly as the device's nTgrOutPort value.
      string[] tgrPortt = new string[3] { "Port1", "Port2", "Port3" };
      this.Portcombox.SelectedIndexChanged -= new System.EventHandler(this.Portcombox_SelectedIndexChanged);
      this.Portcombox.DataSource = tgrPortt;
      this.Portcombox.SelectedIndex = 0;
      this.Portcombox.SelectedIndexChanged += new System.EventHandler(this.Portcombox_SelectedIndexChanged);

      // The order of these texts has to match the index-to-mode switches in KindChanged and
      // Kindcombox_SelectedIndexChanged.
      string[] tgrKind = new string[5] { "Exposure Start", "Readout End", "Global Exposure", "Low", "High" };
      this.Kindcombox.SelectedIndexChanged -= new System.EventHandler(this.Kindcombox_SelectedIndexChanged);
      this.Kindcombox.DataSource = tgrKind;
      this.Kindcombox.SelectedIndex = 0;
      this.Kindcombox.SelectedIndexChanged += new System.EventHandler(this.Kindcombox_SelectedIndexChanged);

      // initial
      m_tgrOutAttr.nTgrOutPort = 0;
      // Defaults for the three output ports: port 1 signals readout end, port 2 global exposure
      // and port 3 exposure start. All three use the rising edge, zero delay and width 5000.
      m_tgrOutAttr.TgrPort1.nTgrOutMode = (int)TUTRIGTGROUTMO.TUTRGOUTM_READOUTEND;
      m_tgrOutAttr.TgrPort1.nEdgeMode = (int)TUTRIGTGROUTED.TUTRGOUTED_RISING;
      m_tgrOutAttr.TgrPort1.nDelayTm = 0;
      m_tgrOutAttr.TgrPort1.nWidth = 5000;

      m_tgrOutAttr.TgrPort2.nTgrOutMode = (int)TUTRIGTGROUTMO.TUTRGOUTM_GLOBALEXP;
      m_tgrOutAttr.TgrPort2.nEdgeMode = (int)TUTRIGTGROUTED.TUTRGOUTED_RISING;
      m_tgrOutAttr.TgrPort2.nDelayTm = 0;
      m_tgrOutAttr.TgrPort2.nWidth = 5000;

      m_tgrOutAttr.TgrPort3.nTgrOutMode = (int)TUTRIGTGROUTMO.TUTRGOUTM_EXPSTART;
      m_tgrOutAttr.TgrPort3.nEdgeMode = (int)TUTRIGTGROUTED.TUTRGOUTED_RISING;
      m_tgrOutAttr.TgrPort3.nDelayTm = 0;
      m_tgrOutAttr.TgrPort3.nWidth = 5000;

      // PortVal is passed by ref to TUCAM_Cap_GetTriggerOut in RefreshValue. These values are what
      // it holds if that call does not fill it.
      PortVal.nTgrOutPort = 0;
      PortVal.nTgrOutMode = (int)TUTRIGTGROUTMO.TUTRGOUTM_READOUTEND;
      PortVal.nDelayTm = 0;
      PortVal.nWidth = 5000;
      PortVal.nEdgeMode = (int)TUTRIGTGROUTED.TUTRGOUTED_RISING;

      // Once a trigger output has been sent to the device, UpdateOutPutTgr saves the three port
      // slots in Camera.tgrOutAttr. Reopening the dialog restores them here in place of the
      // defaults.
      if (Camera.m_bSetTgrOut == true)
      {
        m_tgrOutAttr.TgrPort1 = Camera.tgrOutAttr.TgrPort1;
        m_tgrOutAttr.TgrPort2 = Camera.tgrOutAttr.TgrPort2;
        m_tgrOutAttr.TgrPort3 = Camera.tgrOutAttr.TgrPort3;
      }
      
      InitInformation();
      InitCameraControl();
      RefreshValue();
    }

    /// <summary>
    /// Fills the Camera Information group from the device: the serial number from a chip register
    /// read, camera ID, firmware text and bus type. It also stores the product ID in m_nPID, which
    /// RefreshValue uses. Each field is only updated when its call succeeds.
    /// </summary>
    private void InitInformation()
    {
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        valInfo.nTextSize = 64;

        string chvalText = "00000000000000000000000000000000000000000000000000000000000000000";
        string chNull = "000000000000000000000000000";

        valInfo.pText = Marshal.StringToHGlobalAnsi(chvalText);

        regRW.nBufSize = 64;
        // regRW gets its own 64-byte unmanaged buffer, separate from valInfo.pText, for the chip
        // register read.
        regRW.pBuf = Marshal.StringToHGlobalAnsi(chvalText);
        regRW.nRegType = (int)TUREGRWTYPE.TUREGRW_CHIP;

        string sFreeSNBuf;
        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Reg_Read(m_opCam.hIdxTUCam, regRW))
        {
          sFreeSNBuf = Marshal.PtrToStringAnsi(regRW.pBuf);
          this.Label_SNumber.Text = sFreeSNBuf;
        }
        else
        {
          this.Label_SNumber.Text = "";
        }

        valInfo.nID = (int)TUIDEVINFO.TUIDI_CAMERA_ID1;

        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Dev_GetInfo(m_opCam.hIdxTUCam, ref valInfo))
        {
          // An nValue of 0 means the ID came back as text. It is shown on two lines split at
          // nTextSize / 2, e.g. 64 gives two 32-character halves. A shorter text gives shorter
          // halves.
          if ( valInfo.nValue == 0 )
          {
            int nStrLen = valInfo.nTextSize / 2;
            string valText = chNull;
            string firstLine = chNull;
            string secondLine = chNull;
            valText = Marshal.PtrToStringAnsi(valInfo.pText);
            firstLine = valText.Substring(0, Math.Min(nStrLen, valText.Length));
            secondLine = valText.Length > nStrLen ? valText.Substring(nStrLen, Math.Min(nStrLen, valText.Length - nStrLen)) : "";
            this.Label_FSN.Text = firstLine + "\r\n" + secondLine;
          }
          else
          {
            // A non-zero nValue is shown in hexadecimal. For example, 4660 becomes "1234" and 255
            // becomes "ff".
            string sSerNumb = valInfo.nValue.ToString();
            this.Label_FSN.Text = Convert.ToString(int.Parse(sSerNumb), 16);
          }
        }

        valInfo.nID = (int)TUIDEVINFO.TUIDI_FIRMWARE_VERSION;

        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Dev_GetInfo(m_opCam.hIdxTUCam, ref valInfo))
        {
          this.Label_SDKN.Text = Marshal.PtrToStringAnsi(valInfo.pText);
        }

        bool bRetDriver = false;

        // The bus type chooses the label texts. USB2 shows "2.0", the two CameraLink bus kinds
        // show their frame-grabber name and switch the driver label to CameraLink, and any other
        // value shows "3.0".
        valInfo.nID = (int)TUIDEVINFO.TUIDI_BUS;

        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Dev_GetInfo(m_opCam.hIdxTUCam, ref valInfo))
        {
          if ((int)TUBUSTYPE.BT_USB2 == valInfo.nValue)
          {
            this.Label_Type.Text = "2.0";
          }
          else if ((int)TUBUSTYPE.BT_CAMERALINK_PCIE == valInfo.nValue)
          {
            this.Label_Type.Text = "FireBird";
            label_Driver.Text = "CameraLink";
            bRetDriver = true;
          }
          else if ((int)TUBUSTYPE.BT_CAMERALINK_EURESYS == valInfo.nValue)
          {
            this.Label_Type.Text = "Euresys";
            label_Driver.Text = "CameraLink";
            bRetDriver = true;
          }
          else
          {
            this.Label_Type.Text = "3.0";
          }
        }

        valInfo.nID = (int)TUIDEVINFO.TUIDI_CAMER;

        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Dev_GetInfo(m_opCam.hIdxTUCam, ref valInfo))
        {
          // m_nPID keeps the product ID. RefreshValue compares it with PID.TUPDCID_PSEUDOColor to
          // hide two of the trigger modes.
          m_nPID = (int)valInfo.nValue;
        }

        // On a CameraLink bus, the serial-number and firmware-ID fields are blanked and disabled,
        // overriding whatever the reads above put in them.
        if (bRetDriver == true)
        {
          this.Label_FSN.Text = " ";
          this.Label_FSN.Enabled = false;
          this.label_FW.Enabled = false;
          this.label_SN.Enabled = false;
          this.Label_SNumber.Enabled = false;
          this.Label_SNumber.Text = " ";
        }

        TUCAMERA.TUCamera.OutputDebugString("Finish Info");
      }
    }

    /// <summary>
    /// Loads the Main Control and Temperature groups from the device: resolution list and value,
    /// fan gear, the PI and LED toggles, gain, black level and defect-pixel correction. A
    /// capability the device does not report is hidden or disabled. Resolution is locked while
    /// Camera.m_bRunning is true.
    /// </summary>
    private void InitCameraControl()
    {
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        int nVal = 0;
        double CurrentT = 0;

        valText.nTextSize = 64;
        string chvalText = new string('0', valText.nTextSize);
        valText.pText = Marshal.StringToHGlobalAnsi(chvalText);

        attrCapa.idCapa = (int)TUIDC.TUIDC_RESOLUTION;

        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Capa_GetAttr(m_opCam.hIdxTUCam, ref attrCapa))
        {
          // The list has nValMax - nValMin + 1 entries, and the text is requested for index values
          // starting at 0. For example, min 0 and max 2 gives three entries for values 0, 1 and 2.
          int nDcount = attrCapa.nValMax - attrCapa.nValMin + 1;
          string[] arrText = new string[nDcount];
          valText.nID = (int)TUIDC.TUIDC_RESOLUTION;
          for (int i = 0; i < nDcount; i++)
          {
            valText.dbValue = i;
            TUCAMERA.TUCamera.TUCAM_Capa_GetValueText(m_opCam.hIdxTUCam, ref valText);
            arrText[i] = Marshal.PtrToStringAnsi(valText.pText);
          }
          
          this.ResCombox.SelectedIndexChanged -= new System.EventHandler(this.ResCombox_SelectedIndexChanged);
          this.ResCombox.DataSource = arrText;
          this.ResCombox.SelectedIndexChanged += new System.EventHandler(this.ResCombox_SelectedIndexChanged);

          // The device value is used directly as the combo index, with the handler detached so the
          // value is not written straight back to the camera.
          if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Capa_GetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_RESOLUTION, ref nVal))
          {
            this.ResCombox.SelectedIndexChanged -= new System.EventHandler(this.ResCombox_SelectedIndexChanged);
            this.ResCombox.SelectedIndex = nVal;
            this.ResCombox.SelectedIndexChanged += new System.EventHandler(this.ResCombox_SelectedIndexChanged);
          }
        }

        attrCapa.idCapa = (int)TUIDC.TUIDC_FANGEAR;

        // If the fan-gear capability is missing, the fan combo and its label are disabled instead
        // of filled.
        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Capa_GetAttr(m_opCam.hIdxTUCam, ref attrCapa))
        {
          this.FanCombox.Enabled = true;
          this.label_Fan.Enabled = true;

          int nDcount = attrCapa.nValMax - attrCapa.nValMin + 1;
          string[] arrText = new string[nDcount];
          valText.nID = (int)TUIDC.TUIDC_FANGEAR;
          for (int i = 0; i < nDcount; i++)
          {
            valText.dbValue = i;
            TUCAMERA.TUCamera.TUCAM_Capa_GetValueText(m_opCam.hIdxTUCam, ref valText);
            arrText[i] = Marshal.PtrToStringAnsi(valText.pText);
          }

          this.FanCombox.SelectedIndexChanged -= new System.EventHandler(this.FanCombox_SelectedIndexChanged);
          this.FanCombox.DataSource = arrText;
          this.FanCombox.SelectedIndexChanged += new System.EventHandler(this.FanCombox_SelectedIndexChanged);

          if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Capa_GetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_FANGEAR, ref nVal))
          {
            this.FanCombox.SelectedIndexChanged -= new System.EventHandler(this.FanCombox_SelectedIndexChanged);
            this.FanCombox.SelectedIndex = nVal;
            this.FanCombox.SelectedIndexChanged += new System.EventHandler(this.FanCombox_SelectedIndexChanged);
          }
        }
        else
        {
          this.FanCombox.Enabled = false;
          this.label_Fan.Enabled = false;
        }

        attrCapa.idCapa = (int)TUIDC.TUIDC_ONSENSORTECT;
        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Capa_GetAttr(m_opCam.hIdxTUCam, ref attrCapa))
        {
          this.PIButton.Enabled = true;

          if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Capa_GetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_ONSENSORTECT, ref nVal))
          {
            // nVal 0 means PI off and any other value means on. m_bPIEnable mirrors this, so that
            // PIButton_Click toggles from the device's real state.
            if (nVal == 0)
            {
              PIButton.Text = "PI Off";
              m_bPIEnable = false;
            }
            else
            {
              PIButton.Text = "PI On";
              m_bPIEnable = true;
            }
          }
        }
        else
        {
          this.PIButton.Enabled = false;
        }

        attrCapa.idCapa = (int)TUIDC.TUIDC_ENABLELED;
        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Capa_GetAttr(m_opCam.hIdxTUCam, ref attrCapa))
        {
          this.LEDButton.Enabled = true;

          if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Capa_GetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_ENABLELED, ref nVal))
          {
            // The same mapping as for PI: 0 means off and anything else means on. m_bLedEnable
            // seeds the next LEDButton_Click.
            if (nVal == 0)
            {
              LEDButton.Text = "Led Off";
              m_bLedEnable = false;
            }
            else
            {
              LEDButton.Text = "Led On";
              m_bLedEnable = true;
            }
          }
        }
        else
        {
          this.LEDButton.Enabled = false;
        }

        int nValue = 0;

        attrProp.nIdxChn = 0;
        attrProp.idProp = (int)TUIDP.TUIDP_GLOBALGAIN;
        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Prop_GetAttr(m_opCam.hIdxTUCam, ref attrProp))
        {
          TUCAMERA.TUCamera.TUCAM_Prop_GetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_GLOBALGAIN, ref CurrentT, 0);
          nValue = (int)CurrentT;
          // The gain property's maximum picks the UI. Above 5, the gain is shown on a slider with
          // a number box. At 5 or below, the three gain-mode radio buttons are shown instead; for
          // example, a maximum of 3 gives the radio buttons.
          nVal = (int)attrProp.dbValMax;

          if (nVal > 5)
          {
            this.HDRradio.Hide();
            this.HGradio.Hide();
            this.LGradio.Hide();
            trackBar_Gain.Show();
            textBox_Gain.Show();
            trackBar_Gain.SetRange((int)attrProp.dbValMin, (int)attrProp.dbValMax);
            // TrackBar.Value throws ArgumentOutOfRangeException for a value outside the range set
            // just above.
            trackBar_Gain.Value = nValue;
            textBox_Gain.Text = nValue.ToString();
          }
          else
          {
            this.HDRradio.Show();
            this.HGradio.Show();
            this.LGradio.Show();
            trackBar_Gain.Hide();
            textBox_Gain.Hide();

            // Current gain 1 checks High Gain, 2 checks Low Gain, 3 leaves all three unchecked,
            // and 0 or any other value checks HDR. A change of Checked raises that button's
            // handler, which sends the matching gain mode back to the device.
            switch (nValue)
            {
              case 1:
                this.HDRradio.Checked = false;
                this.HGradio.Checked = true;
                this.LGradio.Checked = false;
                break;
              case 2:
                this.HDRradio.Checked = false;
                this.HGradio.Checked = false;
                this.LGradio.Checked = true;
                break;
              case 3:
                this.HDRradio.Checked = false;
                this.HGradio.Checked = false;
                this.LGradio.Checked = false;
                break;
              case 0:
              default:
                this.HDRradio.Checked = true;
                this.HGradio.Checked = false;
                this.LGradio.Checked = false;
                break;
            }
          }
        }

        attrProp.nIdxChn = 0;
        attrProp.idProp = (int)TUIDP.TUIDP_BLACKLEVEL;
        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Prop_GetAttr(m_opCam.hIdxTUCam, ref attrProp))
        {
          TUCAMERA.TUCamera.TUCAM_Prop_GetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_BLACKLEVEL, ref CurrentT, 0);
          nVal = (int)CurrentT;

          // The offset slider's range comes from the black-level property. If that property is
          // missing, the slider, its number box and its label are all hidden.
          trackBar_Offset.SetRange((int)attrProp.dbValMin, (int)attrProp.dbValMax);
          trackBar_Offset.Value = nVal;
          textBox_Offset.Text = nVal.ToString();
        }
        else
        {
          trackBar_Offset.Hide();
          textBox_Offset.Hide();
          label_Offset.Hide();
        }

        if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Prop_GetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_DPC, ref CurrentT, 0))
        {
          nVal = (int)CurrentT;
          // DPC level 1, 2 and 3 tick Low, Medium and High, and 0 or any other value ticks Off.
          // These assignments go through the DPC handlers, which keep a single box ticked and
          // resend the level.
          switch (nVal)
          {
            case 1:
              this.DpcOff.Checked = false;
              this.DpcLow.Checked = true;
              this.DpcMedium.Checked = false;
              this.DpcHigh.Checked = false;
              break;
            case 2:
              this.DpcOff.Checked = false;
              this.DpcLow.Checked = false;
              this.DpcMedium.Checked = true;
              this.DpcHigh.Checked = false;
              break;
            case 3:
              this.DpcOff.Checked = false;
              this.DpcLow.Checked = false;
              this.DpcMedium.Checked = false;
              this.DpcHigh.Checked = true;
              break;
            case 0:
            default:
              this.DpcOff.Checked = true;
              this.DpcLow.Checked = false;
              this.DpcMedium.Checked = false;
              this.DpcHigh.Checked = false;
              break;
          }
        }
        else
        {
          // If the DPC value cannot be read, the whole Defect Pixel Correction group is disabled.
          groupBox_DPC.Enabled = false;
        }

        if (Camera.m_bRunning == true)
        {
          this.ResCombox.Enabled = false;
          this.label_Res.Enabled = false;
        }
        else
        {
          this.ResCombox.Enabled = true;
          this.label_Res.Enabled = true;
        }

      }
    }

    /// <summary>
    /// Reads the input trigger and output trigger from the device into the Trigger and Output
    /// Trigger groups, and mirrors them into Camera.attrTgr and Camera.attrTgrOut. If a read fails,
    /// its group is disabled. It also hides the Synchronization and Global modes for one product
    /// ID.
    /// </summary>
    private void RefreshValue()
    {
      TUCAM_TRIGGER_ATTR attrTrig;

      // Defaults placed in the local struct before the by-ref read. On success the device's values
      // replace them.
      attrTrig.nTgrMode = (int)TUTRIGGERMODE.TUCCM_STANDARD;
      attrTrig.nFrames = 1;
      attrTrig.nDelayTm = 0;
      attrTrig.nExpMode = (int)TUTRIGEXPMODE.TUEM_TIMED;
      attrTrig.nEdgeMode = (int)TUTRIGTGREDmode.TUTRGEDGEM_RISING;

      if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Cap_GetTrigger(m_opCam.hIdxTUCam, ref attrTrig))
      {
        m_nTriMode = attrTrig.nTgrMode;
        m_nTriExp = attrTrig.nExpMode;
        m_nTriEdge = attrTrig.nEdgeMode;
        // NumericUpDown.Value throws for a value outside 0 to 10,000,000, which are the limits set
        // in the designer.
        DelayUpDown.Value = attrTrig.nDelayTm;

        if (m_nTriExp == (int)TUTRIGEXPMODE.TUEM_TIMED)
        {
          Timedradio.Checked = true;
          Widthradio.Checked = false;
        }
        else
        {
          Timedradio.Checked = false;
          Widthradio.Checked = true;
        }

        // Device mode to radio button: STANDARD checks Off, SEQUENCE checks Standard, PIPELINE
        // checks Synchronization and GLOBALRESET checks Global. The delay box is enabled only for
        // SEQUENCE with timed exposure.
        if (m_nTriMode == (int)TUTRIGGERMODE.TUCCM_STANDARD )
        {
          Offradio.Checked = true;
          Standardradio.Checked = false;
          SHNradio.Checked = false;
          Gloabalradio.Checked = false;
          DelayUpDown.Enabled = false;
          label_TriDelay.Enabled = false;
        }
        else if (m_nTriMode == (int)TUTRIGGERMODE.TUCCM_SEQUENCE )
        {
          Offradio.Checked = false;
          Standardradio.Checked = true;
          SHNradio.Checked = false;
          Gloabalradio.Checked = false;

          if (m_nTriExp == (int)TUTRIGEXPMODE.TUEM_TIMED )
          {
            DelayUpDown.Enabled = true;
            label_TriDelay.Enabled = true;
          }
          else if (m_nTriExp == (int)TUTRIGEXPMODE.TUEM_WIDTH )
          {
            DelayUpDown.Enabled = false;
            label_TriDelay.Enabled = false;
          }
        }
        else if (m_nTriMode == (int)TUTRIGGERMODE.TUCCM_PIPELINE )
        {
          Offradio.Checked = false;
          Standardradio.Checked = false;
          SHNradio.Checked = true;
          Gloabalradio.Checked = false;
          DelayUpDown.Enabled = false;
          label_TriDelay.Enabled = false;
        }
        else if (m_nTriMode == (int)TUTRIGGERMODE.TUCCM_GLOBALRESET )
        {
          Offradio.Checked = false;
          Standardradio.Checked = false;
          SHNradio.Checked = false;
          Gloabalradio.Checked = true;
          DelayUpDown.Enabled = false;
          label_TriDelay.Enabled = false;
        }
        if (m_nTriEdge == (int)TUTRIGTGREDmode.TUTRGEDGEM_FALLING )
        {
          Risingradio.Checked = false;
          Fallingradio.Checked = true;
        }
        else
        {
          Risingradio.Checked = true;
          Fallingradio.Checked = false;
        }


        // nFrames is fixed at 1 here, whatever count the device returned.
        Camera.attrTgr.nTgrMode = attrTrig.nTgrMode;
        Camera.attrTgr.nExpMode = attrTrig.nExpMode;
        Camera.attrTgr.nEdgeMode = attrTrig.nEdgeMode;
        Camera.attrTgr.nDelayTm = attrTrig.nDelayTm;
        Camera.attrTgr.nFrames = 1;
      }
      else
      {
        groupBox_Trigger.Enabled = false;
      }


      if (TUCAMRET.TUCAMRET_SUCCESS == TUCAMERA.TUCamera.TUCAM_Cap_GetTriggerOut(m_opCam.hIdxTUCam, ref PortVal))
      {
        this.Portcombox.SelectedIndexChanged -= new System.EventHandler(this.Portcombox_SelectedIndexChanged);
        // nTgrOutPort is used directly as the port combo index, with the handler detached so that
        // no write to the device happens here.
        this.Portcombox.SelectedIndex = PortVal.nTgrOutPort;
        this.Portcombox.SelectedIndexChanged += new System.EventHandler(this.Portcombox_SelectedIndexChanged);

        m_nTgrPort = PortVal.nTgrOutPort;
        OutDelayUpDown.Value = PortVal.nDelayTm;
        // OutWidhtUpDown has a minimum of 1, so a width of 0 from the device makes this assignment
        // throw.
        OutWidhtUpDown.Value = PortVal.nWidth;
        if (PortVal.nEdgeMode == (int)TUTRIGTGROUTED.TUTRGOUTED_RISING)
        {
          OutRisingradio.Checked = true;
          OutFallingradio.Checked = false;
        }
        else
        {
          OutRisingradio.Checked = false;
          OutFallingradio.Checked = true;
        }

        // The device reports one port at a time, so only the reported port's slot in m_tgrOutAttr
        // is refreshed. The other two slots keep their defaults or restored values.
        switch (PortVal.nTgrOutPort)
        {
          case 0:
            m_tgrOutAttr.TgrPort1.nTgrOutMode = PortVal.nTgrOutMode;
            m_tgrOutAttr.TgrPort1.nEdgeMode = PortVal.nEdgeMode;
            m_tgrOutAttr.TgrPort1.nDelayTm = PortVal.nDelayTm;
            m_tgrOutAttr.TgrPort1.nWidth = PortVal.nWidth;
            break;
          case 1:
            m_tgrOutAttr.TgrPort2.nTgrOutMode = PortVal.nTgrOutMode;
            m_tgrOutAttr.TgrPort2.nEdgeMode = PortVal.nEdgeMode;
            m_tgrOutAttr.TgrPort2.nDelayTm = PortVal.nDelayTm;
            m_tgrOutAttr.TgrPort2.nWidth = PortVal.nWidth;
            break;
          case 2:
            m_tgrOutAttr.TgrPort3.nTgrOutMode = PortVal.nTgrOutMode;
            m_tgrOutAttr.TgrPort3.nEdgeMode = PortVal.nEdgeMode;
            m_tgrOutAttr.TgrPort3.nDelayTm = PortVal.nDelayTm;
            m_tgrOutAttr.TgrPort3.nWidth = PortVal.nWidth;
            break;
        }

        m_nKind = PortVal.nTgrOutMode;
        m_nEdge = PortVal.nEdgeMode;
        m_nDelay = PortVal.nDelayTm;
        m_nWidth = PortVal.nWidth;
        TUCAMERA.TUCamera.OutputDebugString("Kind =" + m_nKind.ToString());
        // KindChanged selects the matching Kind entry without firing its handler. EnableControl
        // then greys out the edge, delay and width fields that the kind does not use.
        KindChanged(PortVal.nTgrOutMode);
        EnableControl(PortVal.nTgrOutMode);

        Camera.attrTgrOut.nTgrOutPort = PortVal.nTgrOutPort;
        Camera.attrTgrOut.nTgrOutMode = PortVal.nTgrOutMode;
        Camera.attrTgrOut.nEdgeMode = PortVal.nEdgeMode;
        Camera.attrTgrOut.nDelayTm = PortVal.nDelayTm;
        Camera.attrTgrOut.nWidth = PortVal.nWidth;

        // When the reported port is not port one, port one's cached settings are sent first. The
        // reported port's settings are then sent last by the call below.
        if (PortVal.nTgrOutPort != (int)TUTRGPORT.TUTGPORT_ONE)
        {
          global::TUCAM_TRGOUT_ATTR setValue;

          setValue.nTgrOutPort = 0;
          setValue.nTgrOutMode = m_tgrOutAttr.TgrPort1.nTgrOutMode;
          setValue.nEdgeMode = m_tgrOutAttr.TgrPort1.nEdgeMode;
          setValue.nDelayTm = m_tgrOutAttr.TgrPort1.nDelayTm;
          setValue.nWidth = m_tgrOutAttr.TgrPort1.nWidth;
          TUCAMERA.TUCamera.TUCAM_Cap_SetTriggerOut(m_opCam.hIdxTUCam, setValue);
        }

        TUCAMERA.TUCamera.TUCAM_Cap_SetTriggerOut(m_opCam.hIdxTUCam, PortVal);
      }
      else
      {
        groupBox_Output.Enabled = false;
      }


      if ( (int)PID.TUPDCID_PSEUDOColor == m_nPID )
      {
        this.SHNradio.Hide();
        this.Gloabalradio.Hide();
      }
      else
      {
        this.SHNradio.Show();
        this.Gloabalradio.Show();
      }

    }

    /* control event*/
    private void ResCombox_SelectedIndexChanged(object sender, EventArgs e)
    {
      // The combo index is sent directly as the resolution value. This matches the list built from
      // index 0 in InitCameraControl.
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        TUCAMERA.TUCamera.TUCAM_Capa_SetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_RESOLUTION, ResCombox.SelectedIndex);
      }
    }

    /// <summary>
    /// Shows the slider value and sends it as gain. With nImgMode at 0, the value goes straight to
    /// TUIDP_GLOBALGAIN. A positive nImgMode also adjusts TUIDC_HDGAIN_CAP, writing it only when
    /// its current value differs.
    /// </summary>
    private void trackBar_Gain_Scroll(object sender, EventArgs e)
    {
      int nValue = trackBar_Gain.Value;
      int currentHdGainCap = 0;

      textBox_Gain.Text = nValue.ToString();

      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        if (nImgMode == 0)
        {
          TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_GLOBALGAIN, nValue, 0);
        }
        else if (nImgMode > 0)
        {
          TUCAMERA.TUCamera.TUCAM_Capa_GetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_HDGAIN_CAP, ref currentHdGainCap);
          // With nImgMode above 0, slider value 3 sends gain 0 and cap 1. Any other value is sent
          // as gain, with cap 2 when nImgMode is above 1 and cap 0 when it is exactly 1. For
          // example, nImgMode 2 and value 1 give gain 1 and cap 2.
          if (nValue == 3)
          {
            TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_GLOBALGAIN, 0, 0);
            if (currentHdGainCap != 1)
            {
              TUCAMERA.TUCamera.TUCAM_Capa_SetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_HDGAIN_CAP, 1);
            }
          }
          else
          {
            TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_GLOBALGAIN, nValue, 0);
            if (nImgMode > 1)
            {
              if (currentHdGainCap != 2)
              {
                TUCAMERA.TUCamera.TUCAM_Capa_SetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_HDGAIN_CAP, 2);
              }
            }
            else
            {
              if (currentHdGainCap != 0)
              {
                TUCAMERA.TUCamera.TUCAM_Capa_SetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_HDGAIN_CAP, 0);
              }
            }
          }
        }
      }
    }

    private void trackBar_Offset_Scroll(object sender, EventArgs e)
    {
      int nValue = trackBar_Offset.Value;

      textBox_Offset.Text = nValue.ToString();

      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        // The offset slider writes the black-level property directly on every scroll step.
        TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_BLACKLEVEL, nValue, 0);
      }
    }

    /// <summary>
    /// Opens the vendor site from the vendor logo, handling errors the same way as BrowseToAscom.
    /// </summary>
    private void picLOGOTU_Click(object sender, System.EventArgs e) // Click on vendor logo event handler
    {
      try
      {
        System.Diagnostics.Process.Start("http://www.camera-vendor.example/");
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

    private void HDRradio_CheckedChanged(object sender, EventArgs e)
    {
      // Acts only when this button becomes checked. The uncheck raised by clearing a sibling then
      // does nothing, so each selection sends exactly one gain mode.
      if (HDRradio.Checked == true)
      {
        HGradio.Checked = false;
        LGradio.Checked = false;

        if (m_opCam.hIdxTUCam != IntPtr.Zero)
        {
          TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_GLOBALGAIN, (int)TUGAIIODE.TUGAINORMAL, 0);
        }
      }
    }

    private void HGradio_CheckedChanged(object sender, EventArgs e)
    {
      if (HGradio.Checked == true)
      {
        HDRradio.Checked = false;
        LGradio.Checked = false;

        if (m_opCam.hIdxTUCam != IntPtr.Zero)
        {
          TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_GLOBALGAIN, (int)TUGAIIODE.TUGAIN_HG, 0);
        }

      }
    }

    private void LGradio_CheckedChanged(object sender, EventArgs e)
    {
      if (LGradio.Checked == true)
      {
        HGradio.Checked = false;
        HDRradio.Checked = false;

        if (m_opCam.hIdxTUCam != IntPtr.Zero)
        {
          TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_GLOBALGAIN, (int)TUGAIIODE.TUGAIN_LG, 0);
        }
      }
    }

    /// <summary>
    /// Flips the cached PI state, updates the button text and sends enable or disable. The cache is
    /// seeded in InitCameraControl, so the first click inverts the device's current state.
    /// </summary>
    private void PIButton_Click(object sender, EventArgs e)
    {
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        m_bPIEnable = !m_bPIEnable;

        if (m_bPIEnable == true)
        {
          PIButton.Text = "PI On";
          TUCAMERA.TUCamera.TUCAM_Capa_SetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_ONSENSORTECT, (int)TUENENABLE.TUE_ENABLE);
        }
        else
        {
          PIButton.Text = "PI Off";
          TUCAMERA.TUCamera.TUCAM_Capa_SetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_ONSENSORTECT, (int)TUENENABLE.TUE_DISABLE);
        }
      }
    }

    /// <summary>
    /// Same toggle pattern as PIButton_Click, applied to the LED capability.
    /// </summary>
    private void LEDButton_Click(object sender, EventArgs e)
    {
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        m_bLedEnable = !m_bLedEnable;

        if (m_bLedEnable == true)
        {
          LEDButton.Text = "Led On";
          TUCAMERA.TUCamera.TUCAM_Capa_SetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_ENABLELED, (int)TUENENABLE.TUE_ENABLE);
        }
        else
        {
          LEDButton.Text = "Led Off";
          TUCAMERA.TUCamera.TUCAM_Capa_SetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_ENABLELED, (int)TUENENABLE.TUE_DISABLE);
        }
      }
    }

    /// <summary>
    /// The four DPC check boxes act as one choice. If this change leaves no box ticked, the box is
    /// ticked again, which re-enters this handler. Otherwise the other three are cleared, each
    /// clear raising its own handler, and the matching DPC level is sent.
    /// </summary>
    private void DpcOff_CheckedChanged(object sender, EventArgs e)
    {
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        if (DpcOff.Checked == false && DpcLow.Checked == false && DpcMedium.Checked == false && DpcHigh.Checked == false)
        {
          this.DpcOff.Checked = true;
        }
        else
        {
          this.DpcLow.Checked = false;
          this.DpcMedium.Checked = false;
          this.DpcHigh.Checked = false;

          TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_DPC, (int)TUDPCMODE.TUDPCMODE_DISABLE, 0);
        }
      }
    }

    private void DpcLow_CheckedChanged(object sender, EventArgs e)
    {
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        if (DpcOff.Checked == false && DpcLow.Checked == false && DpcMedium.Checked == false && DpcHigh.Checked == false)
        {
          this.DpcLow.Checked = true;
        }
        else
        {
          this.DpcOff.Checked = false;
          this.DpcMedium.Checked = false;
          this.DpcHigh.Checked = false;

          TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_DPC, (int)TUDPCMODE.TUDPCMODE_LOW, 0);
        }
      }
    }

    private void DpcMedium_CheckedChanged(object sender, EventArgs e)
    {
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        if (DpcOff.Checked == false && DpcLow.Checked == false && DpcMedium.Checked == false && DpcHigh.Checked == false)
        {
          this.DpcMedium.Checked = true;
        }
        else
        {
          this.DpcOff.Checked = false;
          this.DpcLow.Checked = false;
          this.DpcHigh.Checked = false;

          TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_DPC, (int)TUDPCMODE.TUDPCMODE_MIDDLE, 0);
        }
      }
    }

    private void DpcHigh_CheckedChanged(object sender, EventArgs e)
    {
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        if (DpcOff.Checked == false && DpcLow.Checked == false && DpcMedium.Checked == false && DpcHigh.Checked == false)
        {
          this.DpcHigh.Checked = true;
        }
        else
        {
          this.DpcOff.Checked = false;
          this.DpcLow.Checked = false;
          this.DpcMedium.Checked = false;

          TUCAMERA.TUCamera.TUCAM_Prop_SetValue(m_opCam.hIdxTUCam, (int)TUIDP.TUIDP_DPC, (int)TUDPCMODE.TUDPCMODE_HIGH, 0);
        }
      }
    }

    /// <summary>
    /// The selected index is sent directly as the fan gear, matching the list built from index 0.
    /// </summary>
    private void FanCombox_SelectedIndexChanged(object sender, EventArgs e)
    {
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        TUCAMERA.TUCamera.TUCAM_Capa_SetValue(m_opCam.hIdxTUCam, (int)TUIDC.TUIDC_FANGEAR, FanCombox.SelectedIndex);
      }
    }

    /// <summary>
    /// Off maps to device mode STANDARD. It only records the pending mode and disables the
    /// exposure, edge and delay controls; nothing reaches the device until Applybutton_Click.
    /// </summary>
    private void Offradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nTriMode = (int)TUTRIGGERMODE.TUCCM_STANDARD;

      this.Timedradio.Enabled = false;
      this.Widthradio.Enabled = false;
      this.Risingradio.Enabled = false;
      this.Fallingradio.Enabled = false;
      this.DelayUpDown.Enabled = false;
      this.label_TriDelay.Enabled = false;
    }

    /// <summary>
    /// Standard maps to device mode SEQUENCE, the only mode whose delay box can be enabled, and
    /// only with timed exposure.
    /// </summary>
    private void Standardradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nTriMode = (int)TUTRIGGERMODE.TUCCM_SEQUENCE;

      this.Timedradio.Enabled = true;
      this.Widthradio.Enabled = true;
      this.Risingradio.Enabled = true;
      this.Fallingradio.Enabled = true;

      if (m_nTriExp == (int)TUTRIGEXPMODE.TUEM_TIMED)
      {
        DelayUpDown.Enabled = true;
        label_TriDelay.Enabled = true;
      }
      else if (m_nTriExp == (int)TUTRIGEXPMODE.TUEM_WIDTH)
      {
        DelayUpDown.Enabled = false;
        label_TriDelay.Enabled = false;
      }
    }

    /// <summary>
    /// Synchronization maps to device mode PIPELINE. It forces width exposure, checks Width and
    /// disables Timed and the delay box.
    /// </summary>
    private void SHNradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nTriMode = (int)TUTRIGGERMODE.TUCCM_PIPELINE;
      m_nTriExp = (int)TUTRIGEXPMODE.TUEM_WIDTH;

      Timedradio.Checked = false;
      Widthradio.Checked = true;

      this.Timedradio.Enabled = false;
      this.Widthradio.Enabled = true;
      this.Risingradio.Enabled = true;
      this.Fallingradio.Enabled = true;
      this.DelayUpDown.Enabled = false;
      this.label_TriDelay.Enabled = false;
    }

    /// <summary>
    /// Global maps to device mode GLOBALRESET. Both exposure modes stay selectable, but the delay
    /// box is disabled.
    /// </summary>
    private void Gloabalradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nTriMode = (int)TUTRIGGERMODE.TUCCM_GLOBALRESET;

      this.Timedradio.Enabled = true;
      this.Widthradio.Enabled = true;
      this.Risingradio.Enabled = true;
      this.Fallingradio.Enabled = true;
      this.DelayUpDown.Enabled = false;
      this.label_TriDelay.Enabled = false;
    }

    private void Timedradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nTriExp = (int)TUTRIGEXPMODE.TUEM_TIMED;

      DelayUpDown.Enabled = true;
      label_TriDelay.Enabled = true;
    }

    private void Widthradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nTriExp = (int)TUTRIGEXPMODE.TUEM_WIDTH;
      // Choosing width exposure also resets the pending delay to 0.
      DelayUpDown.Value = 0;
      DelayUpDown.Enabled = false;
      label_TriDelay.Enabled = false;
    }

    private void Risingradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nTriEdge = (int)TUTRIGTGREDmode.TUTRGEDGEM_RISING;
    }

    private void Fallingradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nTriEdge = (int)TUTRIGTGREDmode.TUTRGEDGEM_FALLING;
    }

    private void DelayUpDown_ValueChanged(object sender, EventArgs e)
    {

    }

    /// <summary>
    /// Sends the pending input-trigger settings (m_nTriMode, m_nTriExp, m_nTriEdge and the delay
    /// box) as one TUCAM_TRIGGER_ATTR with one frame. Camera.attrTgr is updated even with no open
    /// camera, but the device call and the Camera.m_bSetTgr and m_bTgrFlag flags happen only with a
    /// non-zero handle.
    /// </summary>
    private void Applybutton_Click(object sender, EventArgs e)
    {
      
      // PIPELINE and GLOBALRESET always go out with zero delay, so the box is cleared before its
      // value is read below.
      if (m_nTriMode == (int)TUTRIGGERMODE.TUCCM_PIPELINE || 
        m_nTriMode == (int)TUTRIGGERMODE.TUCCM_GLOBALRESET)
      {
        DelayUpDown.Value = 0;
      }

      TUCAM_TRIGGER_ATTR attrTrig;

      attrTrig.nTgrMode = m_nTriMode;
      attrTrig.nExpMode = m_nTriExp;
      attrTrig.nEdgeMode = m_nTriEdge;
      attrTrig.nFrames = 1;
      attrTrig.nDelayTm = (int)DelayUpDown.Value;

      Camera.attrTgr.nTgrMode = attrTrig.nTgrMode;
      Camera.attrTgr.nExpMode = attrTrig.nExpMode;
      Camera.attrTgr.nEdgeMode = attrTrig.nEdgeMode;
      Camera.attrTgr.nDelayTm = attrTrig.nDelayTm;
      Camera.attrTgr.nFrames = 1;

      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        TUCAMERA.TUCamera.TUCAM_Cap_SetTrigger(m_opCam.hIdxTUCam, attrTrig);

        Camera.m_bSetTgr = true;
        Camera.m_bTgrFlag = true;
      }
    }

    /// <summary>
    /// Switches the working output-trigger fields to the chosen port's cached slot and shows them.
    /// All four fields are loaded before any control is set. The ValueChanged and CheckedChanged
    /// handlers raised by those assignments therefore resend the same cached values, and
    /// UpdateOutPutTgr sends them once more at the end.
    /// </summary>
    private void Portcombox_SelectedIndexChanged(object sender, EventArgs e)
    {
      m_nTgrPort = Portcombox.SelectedIndex;
 
      m_tgrOutAttr.nTgrOutPort = m_nTgrPort;
      switch (m_nTgrPort)
      {
        case 0:
          m_nKind = m_tgrOutAttr.TgrPort1.nTgrOutMode;
          m_nEdge = m_tgrOutAttr.TgrPort1.nEdgeMode;
          m_nDelay = m_tgrOutAttr.TgrPort1.nDelayTm;
          m_nWidth = m_tgrOutAttr.TgrPort1.nWidth;
          break;
        case 1:
          m_nKind = m_tgrOutAttr.TgrPort2.nTgrOutMode;
          m_nEdge = m_tgrOutAttr.TgrPort2.nEdgeMode;
          m_nDelay = m_tgrOutAttr.TgrPort2.nDelayTm;
          m_nWidth = m_tgrOutAttr.TgrPort2.nWidth;
          break;
        case 2:
          m_nKind = m_tgrOutAttr.TgrPort3.nTgrOutMode;
          m_nEdge = m_tgrOutAttr.TgrPort3.nEdgeMode;
          m_nDelay = m_tgrOutAttr.TgrPort3.nDelayTm;
          m_nWidth = m_tgrOutAttr.TgrPort3.nWidth;
          break;
      }
      KindChanged(m_nKind);
      OutDelayUpDown.Value = m_nDelay;
      OutWidhtUpDown.Value = m_nWidth;

      // An m_nEdge of 0 checks the rising button, and any other value checks falling.
      if (m_nEdge == 0)
      {
        OutRisingradio.Checked = true;
        OutFallingradio.Checked = false;
      }
      else
      {
        OutRisingradio.Checked = false;
        OutFallingradio.Checked = true;
      }

      UpdateOutPutTgr();
 
    }

    /// <summary>
    /// Converts a device output mode into its Kind combo index. Exposure start, readout end, global
    /// exposure, low and high map to 0 to 4. An unmatched mode leaves index 0. The handler is
    /// detached so that only the display changes.
    /// </summary>
    private void KindChanged(int nKind)
    {
      int nKindIndex = 0;

      switch (nKind)
      {
        case (int)TUTRIGTGROUTMO.TUTRGOUTM_EXPSTART:
          nKindIndex = 0;
          break;
        case (int)TUTRIGTGROUTMO.TUTRGOUTM_READOUTEND:
          nKindIndex = 1;
          break;
        case (int)TUTRIGTGROUTMO.TUTRGOUTM_GLOBALEXP:
          nKindIndex = 2;
          break;
        case (int)TUTRIGTGROUTMO.TUTRGOUTM_LOW:
          nKindIndex = 3;
          break;
        case (int)TUTRIGTGROUTMO.TUTRGOUTM_HIGH:
          nKindIndex = 4;
          break;
      }

      this.Kindcombox.SelectedIndexChanged -= new System.EventHandler(this.Kindcombox_SelectedIndexChanged);
      this.Kindcombox.SelectedIndex = nKindIndex;
      this.Kindcombox.SelectedIndexChanged += new System.EventHandler(this.Kindcombox_SelectedIndexChanged);
    }

    /// <summary>
    /// The reverse of KindChanged: combo index 0 to 4 sets the working mode, which is then sent for
    /// the current port.
    /// </summary>
    private void Kindcombox_SelectedIndexChanged(object sender, EventArgs e)
    {
      int nKind = Kindcombox.SelectedIndex;

      switch (nKind)
      {
        case 0:
          m_nKind = (int)TUTRIGTGROUTMO.TUTRGOUTM_EXPSTART;
          break;
        case 1:
          m_nKind = (int)TUTRIGTGROUTMO.TUTRGOUTM_READOUTEND;
          break;
        case 2:
          m_nKind = (int)TUTRIGTGROUTMO.TUTRGOUTM_GLOBALEXP;
          break;
        case 3:
          m_nKind = (int)TUTRIGTGROUTMO.TUTRGOUTM_LOW;
          break;
        case 4:
          m_nKind = (int)TUTRIGTGROUTMO.TUTRGOUTM_HIGH;
          break;
      }

      UpdateOutPutTgr();
    }

    private void OutRisingradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nEdge = (int)TUTRIGTGROUTED.TUTRGOUTED_RISING;

      UpdateOutPutTgr();
    }

    private void OutFallingradio_CheckedChanged(object sender, EventArgs e)
    {
      m_nEdge = (int)TUTRIGTGROUTED.TUTRGOUTED_FALLING;

      UpdateOutPutTgr();
    }

    private void OutDelayUpDown_ValueChanged(object sender, EventArgs e)
    {
      m_nDelay = (int)OutDelayUpDown.Value;

      UpdateOutPutTgr();
    }

    private void OutWidhtUpDown_ValueChanged(object sender, EventArgs e)
    {
      m_nWidth = (int)OutWidhtUpDown.Value;

      UpdateOutPutTgr();
    }

    /// <summary>
    /// Packs the working port, kind, edge, delay and width, stores them in the current port's slot,
    /// and copies all three slots into Camera.tgrOutAttr. The current port's values go into
    /// Camera.attrTgrOut. The device call and Camera.m_bSetTgrOut happen only with an open handle;
    /// EnableControl runs either way.
    /// </summary>
    private void UpdateOutPutTgr()
    {
      global::TUCAM_TRGOUT_ATTR setValue;

      setValue.nTgrOutPort = m_nTgrPort;
      setValue.nTgrOutMode = m_nKind;
      setValue.nEdgeMode = m_nEdge;
      setValue.nDelayTm = m_nDelay;
      setValue.nWidth = m_nWidth;
      switch (m_nTgrPort)
      {
        case 0:
          m_tgrOutAttr.TgrPort1.nTgrOutMode = setValue.nTgrOutMode;
          m_tgrOutAttr.TgrPort1.nEdgeMode = setValue.nEdgeMode;
          m_tgrOutAttr.TgrPort1.nDelayTm = setValue.nDelayTm;
          m_tgrOutAttr.TgrPort1.nWidth = setValue.nWidth;
          break;
        case 1:
          m_tgrOutAttr.TgrPort2.nTgrOutMode = setValue.nTgrOutMode;
          m_tgrOutAttr.TgrPort2.nEdgeMode = setValue.nEdgeMode;
          m_tgrOutAttr.TgrPort2.nDelayTm = setValue.nDelayTm;
          m_tgrOutAttr.TgrPort2.nWidth = setValue.nWidth;
          break;
        case 2:
          m_tgrOutAttr.TgrPort3.nTgrOutMode = setValue.nTgrOutMode;
          m_tgrOutAttr.TgrPort3.nEdgeMode = setValue.nEdgeMode;
          m_tgrOutAttr.TgrPort3.nDelayTm = setValue.nDelayTm;
          m_tgrOutAttr.TgrPort3.nWidth = setValue.nWidth;
          break;
      }

      Camera.tgrOutAttr.nTgrOutPort = m_nTgrPort;
      Camera.tgrOutAttr.TgrPort1 = m_tgrOutAttr.TgrPort1;
      Camera.tgrOutAttr.TgrPort2 = m_tgrOutAttr.TgrPort2;
      Camera.tgrOutAttr.TgrPort3 = m_tgrOutAttr.TgrPort3;

      Camera.attrTgrOut.nTgrOutPort = setValue.nTgrOutPort;
      Camera.attrTgrOut.nTgrOutMode = setValue.nTgrOutMode;
      Camera.attrTgrOut.nEdgeMode = setValue.nEdgeMode;
      Camera.attrTgrOut.nDelayTm = setValue.nDelayTm;
      Camera.attrTgrOut.nWidth = setValue.nWidth;
      if (m_opCam.hIdxTUCam != IntPtr.Zero)
      {
        TUCAMERA.TUCamera.TUCAM_Cap_SetTriggerOut(m_opCam.hIdxTUCam, setValue);
        Camera.m_bSetTgrOut = true;
      }

      EnableControl(m_nKind);
    }

    /// <summary>
    /// LOW and HIGH kinds disable edge, delay and width. GLOBALEXP keeps edge and delay but
    /// disables width. Every other kind enables all six controls.
    /// </summary>
    private void EnableControl( int nKind )
    {

        switch (nKind)
        {
          case (int)TUTRIGTGROUTMO.TUTRGOUTM_LOW:
          case (int)TUTRIGTGROUTMO.TUTRGOUTM_HIGH:
            OutRisingradio.Enabled = false;
            OutFallingradio.Enabled = false;
            label_OutDelay.Enabled = false;
            OutDelayUpDown.Enabled = false;
            label_OutWidth.Enabled = false;
            OutWidhtUpDown.Enabled = false;
            break;
          case (int)TUTRIGTGROUTMO.TUTRGOUTM_GLOBALEXP:
            OutRisingradio.Enabled = true;
            OutFallingradio.Enabled = true;
            label_OutDelay.Enabled = true;
            OutDelayUpDown.Enabled = true;
            label_OutWidth.Enabled = false;
            OutWidhtUpDown.Enabled = false;
            break;
          default:
            OutRisingradio.Enabled = true;
            OutFallingradio.Enabled = true;
            label_OutDelay.Enabled = true;
            OutDelayUpDown.Enabled = true;
            label_OutWidth.Enabled = true;
            OutWidhtUpDown.Enabled = true;
            break;
        }
    }

    /// <summary>
    /// Switches the dialog to the camera chosen in the list, makes it current in
    /// Camera.m_nCamIndex, and reloads every group from that device.
    /// </summary>
    private void CamCombox_SelectedIndexChanged(object sender, EventArgs e)
    {
      if (Camera.m_opCamList.Count < 1)
      {
        return;
      }

      Camera.m_nCamIndex = CamCombox.SelectedIndex;
      m_opCam = Camera.m_opCamList[Camera.m_nCamIndex];

      InitInformation();
      InitCameraControl();
      RefreshValue();
    }

    private void TUCam_FormClosed(object sender, FormClosedEventArgs e)
    {
      TucamDispose();
    }

    /// <summary>
    /// Any key combination with Alt is swallowed before it reaches the controls, and KeyPreview is
    /// turned off.
    /// </summary>
    private void SetupDialogForm_KeyDown(object sender, KeyEventArgs e)
    {
      if (e.Alt == true)
      {
        e.SuppressKeyPress = true;
        e.Handled = true;
        this.KeyPreview = false;
        TUCAMERA.TUCamera.OutputDebugString("Key Alt");
      }
    }
    /// <summary>
    /// Scratch structs shared by the Init methods. Each call sets the ID it needs before passing
    /// the struct to the native API.
    /// </summary>
    private TUCAM_CAPA_ATTR attrCapa;
    private TUCAM_PROP_ATTR attrProp;
    private TUCAM_VALUE_TEXT valText;
    private TUCAM_VALUE_INFO valInfo;
    private TUCAM_REG_RW regRW;
    /// <summary>
    /// The current camera's open record, copied from Camera.m_opCamList. A zero hIdxTUCam makes
    /// most handlers skip their device calls.
    /// </summary>
    private TUCAM_OPEN m_opCam;

    /// <summary>
    /// Cached settings for all three output ports. The working fields below are loaded from it and
    /// saved back into it.
    /// </summary>
    private TUCAM_TRGOUTPUT m_tgrOutAttr;
    private TUCAM_TRGOUT_ATTR PortVal;

    /// <summary>
    /// Gain path selector for trackBar_Gain_Scroll. It is 0 unless it is changed elsewhere, which
    /// sends the slider value as plain global gain.
    /// </summary>
    private int nImgMode = 0;

    /// <summary>
    /// Pending input-trigger mode, exposure mode and edge, set by the radio handlers and sent only
    /// by Applybutton_Click.
    /// </summary>
    private int m_nTriMode = 0;
    private int m_nTriExp = 0;
    private int m_nTriEdge = 0;

    private int m_nPID = 0;

    //output trigger
    private int m_nTgrPort = 0;
    /// <summary>
    /// Working output-trigger values for the port in m_nTgrPort. UpdateOutPutTgr sends them to the
    /// device and copies them into m_tgrOutAttr.
    /// </summary>
    private int m_nKind = (int)TUTRIGTGROUTMO.TUTRGOUTM_READOUTEND;
    private int m_nEdge = (int)TUTRIGTGROUTED.TUTRGOUTED_RISING;
    private int m_nDelay = 0;
    private int m_nWidth = 5000;

    bool m_bLedEnable = false;
    bool m_bPIEnable = false;

    System.Timers.Timer  timer;
  }
}
