/*
 * Fills the camera list and selects the entry whose serial number matches the stored index, then
 * shows the stored options. Once a connected camera is handed in, it overwrites those options with
 * what the sensor reports. Two maps link each checkbox and number box to a sensor setting, so
 * reading the sensor is one loop per kind of control. Picking another camera reloads that camera's
 * options. OK copies every control back into the config and saves it, while Cancel leaves the
 * stored values untouched.
 */
using DLAPIWrapperLib;
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace ASCOM.PriraDex
{
    /// <summary>
    /// Chooses the camera among those attached (USB first, then network) and edits its stored options, which
    /// PersistedValues keeps in the Profile under the camera's serial. While the driver is connected the camera and
    /// sensor can't be changed, and the options show what the sensor holds now; those it lacks are greyed out.
    /// </summary>
    public partial class SetupDialogForm : Form
    {
        /// <summary>
        /// Holds the options of the camera currently picked in the list; every control is filled
        /// from it and written back to it.
        /// </summary>
        private PersistedValues config = new PersistedValues();
        /// <summary>
        /// Stays null until SetCamera runs, so sensor values are only read for a connected driver.
        /// </summary>
        private CameraExt camera;
        private Dictionary<CheckBox, SensorSetting> flags;
        private Dictionary<NumericUpDown, SensorSetting> numbers;

        public SetupDialogForm()
        {
            InitializeComponent();
            Icon = Properties.Resources.DefaultIcon;
            flags = new Dictionary<CheckBox, SensorSetting>
            {
                { chkOverscan, SensorSetting.SensorSettingUseOverscan },
                { chkExtTrigger, SensorSetting.SensorSettingUseExtTrigger },
                { chkOnChipBin, SensorSetting.SensorSettingUseOnChipBinning },
                { chkDefog, SensorSetting.SensorSettingUseWindowHeater },
                { chkStatusLED, SensorSetting.SensorSettingEnableStatusLED },
                { chkAutoFan, SensorSetting.SensorSettingAutoFanMode },
                { chkFWAsShutter, SensorSetting.SensorSettingUseFWAsShutter },
            };
            numbers = new Dictionary<NumericUpDown, SensorSetting>
            {
                { numFanSpeed, SensorSetting.SensorSettingFanSpeed },
                { numSubExp, SensorSetting.SensorSettingPartialExposureLength },
                { numRBIDuration, SensorSetting.SensorSettingRbiPreflashDuration },
                { numRBIFlushes, SensorSetting.SensorSettingRbiPreflashFlushCount },
                { numGainHi, SensorSetting.SensorSettingAnalogGain0 },
                { numGainLo, SensorSetting.SensorSettingAnalogGain1 },
            };
            config.Load(true);
            chkTrace.Checked = CameraExt.tl.Enabled;
            // Items keep the order queryCameras returns them in; if no serial matches, nothing is
            // selected.
            foreach (CameraConnectionDetails details in CameraExt.queryCameras())
            {
                comboCamera.Items.Add(details);
                if (details.serialNumber == config.serialIndex)
                {
                    comboCamera.SelectedItem = details;
                }
            }
            ShowValues();
        }

        /// <summary>
        /// Stored values are shown first and then replaced by whatever the sensor can report.
        /// </summary>
        public void SetCamera(CameraExt camera)
        {
            this.camera = camera;
            comboCamera.Enabled = false;
            chkExtSensor.Enabled = false;
            ShowValues();
        }

        private void ShowValues()
        {
            chkExtSensor.Checked = config.useExtSensor;
            chkOverscan.Checked = config.useOverscan;
            chkExtTrigger.Checked = config.useExtTrigger;
            chkOnChipBin.Checked = config.useOnChipBin;
            chkDefog.Checked = config.useDefog;
            chkStatusLED.Checked = config.useStatusLED;
            chkAutoFan.Checked = config.useAutoFanSpeed;
            chkFWAsShutter.Checked = config.useFWAsShutter;
            chkRBI.Checked = config.rbiEnabled;
            numFanSpeed.Value = config.fanSpeed;
            numSubExp.Value = config.subExpLength;
            numRBIDuration.Value = config.rbiDuration;
            numRBIFlushes.Value = config.rbiFlushes;
            numReadoutMode.Value = config.defaultReadoutMode;
            numGainHi.Value = config.gainAdjustmentHi;
            numGainLo.Value = config.gainAdjustmentLo;
            // Without a camera only stored values appear, and every control stays enabled.
            if (camera == null)
            {
                return;
            }
            int value;
            foreach (var flag in flags)
            {
                try
                {
                    camera.GetSetting(flag.Value, out value);
                    // Any nonzero value counts as on.
                    flag.Key.Checked = value != 0;
                }
                catch (Exception)
                {
                    // A setting the sensor cannot report is disabled, and nothing here enables it
                    // again.
                    flag.Key.Enabled = false;
                }
            }
            foreach (var number in numbers)
            {
                try
                {
                    camera.GetSetting(number.Value, out value);
                    // The sensor value is clamped because assigning a NumericUpDown a value
                    // outside its range throws; with range 0–100, a reported 150 shows as 100.
                    number.Key.Value = Math.Max(number.Key.Minimum, Math.Min(number.Key.Maximum, value));
                }
                catch (Exception)
                {
                    number.Key.Enabled = false;
                }
            }
            // The RBI checkbox has no sensor setting of its own, so it follows whether the RBI
            // duration could be read.
            chkRBI.Enabled = numRBIDuration.Enabled;
        }

        private void comboCamera_SelectedIndexChanged(object sender, EventArgs e)
        {
            // Each camera keeps its own options, under its serial.
            config.serialNumber = comboCamera.SelectedItem.ToString();
            config.Load(false);
            ShowValues();
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            // Tracing is applied before the selection check, so it changes even when no camera is
            // chosen.
            CameraExt.tl.Enabled = chkTrace.Checked;
            var details = comboCamera.SelectedItem as CameraConnectionDetails;
            // With no camera selected nothing is stored, and edits to the other options are
            // dropped.
            if (details == null)
            {
                return;
            }
            // The picked connection is shared through a static field, so the driver uses it on its
            // next connect.
            CameraExt.connectionSettings = details;
            config.serialIndex = (int)details.serialNumber;
            config.serialNumber = details.serialString;
            config.useExtSensor = chkExtSensor.Checked;
            config.useOverscan = chkOverscan.Checked;
            config.useExtTrigger = chkExtTrigger.Checked;
            config.useOnChipBin = chkOnChipBin.Checked;
            config.useDefog = chkDefog.Checked;
            config.useStatusLED = chkStatusLED.Checked;
            config.useAutoFanSpeed = chkAutoFan.Checked;
            config.useFWAsShutter = chkFWAsShutter.Checked;
            config.rbiEnabled = chkRBI.Checked;
            // The int casts drop any fractional part of the box values.
            config.fanSpeed = (int)numFanSpeed.Value;
            config.subExpLength = (int)numSubExp.Value;
            config.rbiDuration = (int)numRBIDuration.Value;
            config.rbiFlushes = (int)numRBIFlushes.Value;
            config.defaultReadoutMode = (int)numReadoutMode.Value;
            config.gainAdjustmentHi = (int)numGainHi.Value;
            config.gainAdjustmentLo = (int)numGainLo.Value;
            // Only this call persists the options; until then every edit lives in the config
            // object alone.
            config.Save();
        }

        private void cmdCancel_Click(object sender, EventArgs e)
        {
            // Closes without touching the config or the trace flag.
            Close();
        }
    }
}
