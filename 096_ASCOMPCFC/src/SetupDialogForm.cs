/*
 * A setup dialog for a focuser driver that uses the static fields of Focuser as a shared working
 * copy of every setting, and each control's change handler writes its new value straight into
 * those fields. Picking an interface radio button sets Focuser.interfaceType, then readSubProfile
 * loads every setting from the Profile sub-key named by that type, and initSetupDialog pushes
 * those values back into the controls. That order matters because the read uses interfaceType as
 * its sub-key. Setting a control from code raises its change handler only when the value actually
 * changes, and the handler then writes the same value back into Focuser.
 */
using Microsoft.Win32;
using System;
using System.Drawing;
using System.Windows.Forms;

namespace ASCOM.PCFC
{
    [System.Runtime.InteropServices.ComVisible(false)]
    public partial class SetupDialogForm : Form
    {
        // Constructor
        //
        public SetupDialogForm()
        {
            // The designer already checks radioButtonFCUSB before its handler is attached, so the
            // first branch raises no event. The else branch raises the interface handlers, which
            // reload the profile for the second type.
            InitializeComponent();

            // Set Radio button default 
            if (Focuser.interfaceType == Focuser.interfaceTypeDefault)
                radioButtonFCUSB.Checked = true;
            else
                radioButtonFCUSB2.Checked = true;

            // initialize local copy of saved values to cover any changed parameters
            initSetupDialog();
        }

        /// <summary>
        /// The button's DialogResult of OK closes the dialog. By then the change handlers have
        /// already written each edited value into the Focuser fields.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
        }

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            Close();
        }

        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            // Only a Win32Exception with this one error code shows a message; any other
            // Win32Exception is caught and ignored.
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

        private void cmdHelp_Click(object sender, System.EventArgs e)
        {
            try
            {
                // The path points to an htm file under the common program files folder, and the
                // shell opens it with its default handler.
                System.Diagnostics.Process.Start("file:///" + System.Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) + "/ASCOM/Focuser/PCFCComboHelp.htm");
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

        private void chkTrace_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.traceState = chkTrace.Checked;
        }

        private void checkBoxReverse_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.reversed = checkBoxReverse.Checked;
        }

        private void checkBoxLEDEnabled_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.ledEnabled = checkBoxLEDEnabled.Checked;
        }

        /// <summary>
        /// CheckedChanged fires both when the button is checked and when it is unchecked, so this
        /// handler runs in both cases.
        /// </summary>
        private void radioButtonRelative_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.relative = radioButtonRelative.Checked;

            // gray out absolute position 
            labelPosition.ForeColor = SystemColors.InactiveCaption;
            labelPositionNote.ForeColor = SystemColors.InactiveCaption;
            numericPosition.ForeColor = SystemColors.InactiveCaption;
            numericPosition.Enabled = false;
        }

        private void radioButtonAbsolute_CheckedChanged(object sender, EventArgs e)
        {
            // The value is taken from the Relative button, not this one, so Focuser.relative is
            // false whenever Absolute is the checked button.
            Focuser.relative = radioButtonRelative.Checked;

            // enable absolute position 
            labelPosition.ForeColor = SystemColors.WindowText;
            labelPositionNote.ForeColor = SystemColors.WindowText;
            numericPosition.ForeColor = SystemColors.WindowText;
            numericPosition.Enabled = true;
        }

        private void numericPosition_ValueChanged(object sender, EventArgs e)
        {
            Focuser.positionProfile = (int)numericPosition.Value;
        }

        private void numericMotorSpeed_ValueChanged(object sender, EventArgs e)
        {
            Focuser.speed = (int)numericMotorSpeed.Value;
        }

        private void radioButtonPWM16x_CheckedChanged(object sender, EventArgs e)
        {
            // The three PWM buttons store codes 3, 2 and 1; initSetupDialog maps those codes back
            // to 16x, 4x and 1x.
            Focuser.pwmFreq = 3;
        }

        private void radioButtonPWM4x_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.pwmFreq = 2;
        }

        private void radioButtonPWM1x_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.pwmFreq = 1;
        }

        private void radioButtonFCUSB_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.interfaceType = Focuser.interfaceTypeDefault;
            // Reload first, so that initSetupDialog shows the settings stored for the newly chosen
            // interface rather than the old ones.
            readSubProfile();
            initSetupDialog();
        }

        private void radioButtonFCUSB2_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.interfaceType = Focuser.interfaceType2;
            readSubProfile();   // read sub-profile and populate copy of all profile values
            initSetupDialog();  // change the radio buttons to reflect the new sub-profile values
        }

        /// <summary>
        /// Each setting is read from the sub-key named by the current Focuser.interfaceType, with
        /// the matching default used when it is missing. int.Parse, double.Parse and
        /// Convert.ToBoolean throw a FormatException if the stored text is malformed.
        /// </summary>
        private void readSubProfile()
        {
            // open Profile store
            using (ASCOM.Utilities.Profile profile = new ASCOM.Utilities.Profile())
            {
                profile.DeviceType = "Focuser";
                // read all profile values and store in local copy
                Focuser.traceState = Convert.ToBoolean(profile.GetValue(Focuser.driverID, Focuser.traceStateProfileName, Focuser.interfaceType, Focuser.traceStateDefault));
                Focuser.pwmFreq = int.Parse(profile.GetValue(Focuser.driverID, Focuser.pwmFreqProfileName, Focuser.interfaceType, Focuser.pwmFreqDefault));
                Focuser.ledEnabled = Convert.ToBoolean(profile.GetValue(Focuser.driverID, Focuser.ledEnabledProfileName, Focuser.interfaceType, Focuser.ledEnabledDefault));
                Focuser.reversed = Convert.ToBoolean(profile.GetValue(Focuser.driverID, Focuser.reversedProfileName, Focuser.interfaceType, Focuser.reversedDefault));
                Focuser.relative = Convert.ToBoolean(profile.GetValue(Focuser.driverID, Focuser.relativeProfileName, Focuser.interfaceType, Focuser.relativeDefault));
                Focuser.speed = int.Parse(profile.GetValue(Focuser.driverID, Focuser.speedProfileName, Focuser.interfaceType, Focuser.speedDefault));
                Focuser.maxStepProfile = int.Parse(profile.GetValue(Focuser.driverID, Focuser.maxStepProfileName, Focuser.interfaceType, Focuser.maxStepDefault));
                Focuser.maxIncrementProfile = int.Parse(profile.GetValue(Focuser.driverID, Focuser.maxIncrementProfileName, Focuser.interfaceType, Focuser.maxIncrementDefault));
                Focuser.positionProfile = int.Parse(profile.GetValue(Focuser.driverID, Focuser.positionProfileName, Focuser.interfaceType, Focuser.positionDefault));
                Focuser.stepSizeEnabled = Convert.ToBoolean(profile.GetValue(Focuser.driverID, Focuser.stepSizeEnabledProfileName, Focuser.interfaceType, Focuser.stepSizeEnabledDefault));
                Focuser.stepSizeProfile = double.Parse(profile.GetValue(Focuser.driverID, Focuser.stepSizeProfileName, Focuser.interfaceType, Focuser.stepSizeDefault));
            }
        }

        /// <summary>
        /// The designer sets these limits: Position and MaxIncrement run 0–100000, StepSize 1–1000
        /// and MotorSpeed 1–255. Assigning a stored value outside its limit throws an
        /// ArgumentOutOfRangeException.
        /// </summary>
        private void initSetupDialog()
        {
            // Setup dialog defaults from stored profile values or defaults
            if (Focuser.relative == true)
            {
                radioButtonRelative.Checked = true;
                labelPosition.ForeColor = SystemColors.InactiveCaption;
                labelPositionNote.ForeColor = SystemColors.InactiveCaption;
                numericPosition.ForeColor = SystemColors.InactiveCaption;
                numericPosition.Enabled = false;

            }
            else
            {
                radioButtonAbsolute.Checked = true;
                labelPosition.ForeColor = SystemColors.WindowText;
                labelPositionNote.ForeColor = SystemColors.WindowText;
                numericPosition.ForeColor = SystemColors.WindowText;
                numericPosition.Enabled = true;
            }
            // MaxIncrement is assigned before MaxStep, so its handler clamps against
            // Focuser.maxStepProfile as it already stands. Because the handler writes back through
            // Focuser, the stored values end up unchanged.
            numericMaxIncrement.Value = (decimal)Focuser.maxIncrementProfile;
            numericMaxStep.Value = (decimal)Focuser.maxStepProfile;
            numericPosition.Value = (decimal)Focuser.positionProfile;
            numericStepSize.Value = (decimal)Focuser.stepSizeProfile;
            checkBoxReverse.Checked = Focuser.reversed;
            checkBoxLEDEnabled.Checked = Focuser.ledEnabled;
            // The designer leaves this box unchecked and numericStepSize disabled. If the stored
            // value is false, nothing changes and no handler runs, so the designer's greyed-out
            // state stays.
            checkBoxStepSizeEnabled.Checked = Focuser.stepSizeEnabled;
            chkTrace.Checked = Focuser.traceState;
            numericMotorSpeed.Value = (decimal)Focuser.speed;

            // Set radio button group defaults
            switch (Focuser.pwmFreq)
            {
                case 3:
                    radioButtonPWM16x.Checked = true;
                    break;
                case 2:
                    radioButtonPWM4x.Checked = true;
                    break;
                case 1:
                    radioButtonPWM1x.Checked = true;
                    break;
                // Any code other than 1, 2 or 3 shows 16x. If 16x is already checked, no event
                // fires and Focuser.pwmFreq keeps the code it read.
                default:
                    radioButtonPWM16x.Checked = true;
                    break;
            }
        }

        /// <summary>
        /// Enables and greys the step size input together with the flag, just as the Relative and
        /// Absolute handlers do for the position input.
        /// </summary>
        private void checkBoxStepSizeEnabled_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.stepSizeEnabled = checkBoxStepSizeEnabled.Checked;
            if (Focuser.stepSizeEnabled)
            {
                labelStepSize.ForeColor = SystemColors.WindowText;
                numericStepSize.ForeColor = SystemColors.WindowText;
                numericStepSize.Enabled = true;
            }
            else
            {
                labelStepSize.ForeColor = SystemColors.InactiveCaption;
                numericStepSize.ForeColor = SystemColors.InactiveCaption;
                numericStepSize.Enabled = false;
            }
        }

        private void numericMaxStep_ValueChanged(object sender, EventArgs e)
        {
            Focuser.maxStepProfile = (int)numericMaxStep.Value;
        }

        /// <summary>
        /// Example: with maxStepProfile at 50000, an entry of 60000 stores 50000. Writing 50000
        /// back raises this handler once more, and since that value passes the test, it settles.
        /// </summary>
        private void numericMaxIncrement_ValueChanged(object sender, EventArgs e)
        {
            // limit max increment to max step
            if ((int)numericMaxIncrement.Value <= Focuser.maxStepProfile)
                Focuser.maxIncrementProfile = (int)numericMaxIncrement.Value;
            else
                Focuser.maxIncrementProfile = Focuser.maxStepProfile;
            // Writing the stored value back makes the control show the clamped figure. When
            // nothing was clamped, the value is the same, so no event is raised again.
            numericMaxIncrement.Value = (decimal)Focuser.maxIncrementProfile;
        }

        private void numericStepSize_ValueChanged(object sender, EventArgs e)
        {
            // The control has two decimal places, so this value carries at most two decimals, for
            // example 10.25.
            Focuser.stepSizeProfile = (double)numericStepSize.Value;
        }
    }
}
