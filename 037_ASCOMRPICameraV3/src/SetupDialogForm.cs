using ASCOM.Astrometry;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.Utilities;
using ASCOM.DeviceInterface;
using System;
using System.Drawing;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Runtime.InteropServices;
using System.Windows.Forms;


namespace ASCOM.RPI_Camera_V3
{
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {

        //=========
        // SOFTWARE
        //=========
        // Program .......: ASCOM Driver for RPI_Camera_V3
        // Version .......: See labelVersion.Text in SetupDialogForm

        #region "Local variables"
        string appData;                             // current user application data  
        string appDir;                              // program directory
        string fileName;                            // setup location file name
        #endregion

        #region "Dialogue operations"
        public SetupDialogForm()
        {
            // The controls must exist before InitUI fills them.
            InitializeComponent();
            // Initialise current values of user settings from the ASCOM Profile
            InitUI();
        }

        protected override void OnLoad(EventArgs e)
        {

            // ********************************************************************************
            //
            //  The setup dialogue starts always from on the center of the screen. However the
            //  user might want to move it to another location, moving in this way far away 
            //  from the center. Therefore its location will be saved and the dialogue will
            //  re-start from that location.
            //
            // ********************************************************************************

            appData = Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData); // get user application data
            appDir = appData + "\\RPiCameraV3"; // application directory
            // check if application directory exists, if not create it
            if (!Directory.Exists(appDir))
            {
                // The folder must exist before OnClosing opens the file with FileMode.Create.
                Directory.CreateDirectory(appDir);
            }
            fileName = appDir + "\\RPiCameraSetupForm.ini"; // form configuration file

            // check if form configuration file exists, if exists read it
            // Wrapping this in a try catch so it loads with default location if there is an error

            try
            {
                int idx;
                // The four lines must be read in the order OnClosing writes them: x, y, width,
                // height.
                using (System.IO.FileStream fs = new System.IO.FileStream(fileName, System.IO.FileMode.Open, System.IO.FileAccess.Read))
                {
                    using (System.IO.StreamReader tr = new System.IO.StreamReader(fs))
                    {
                        string line = tr.ReadLine();
                        // A line with no colon gives idx 0, so the whole label is parsed and
                        // fails. Past the end of the file ReadLine returns null. Both cases throw
                        // into the catch below.
                        idx = line.IndexOf(":") + 1;
                        // Convert.ToInt32 accepts the leading space that OnClosing writes after
                        // each colon, for example "...location x: 120" gives 120.
                        int x = Convert.ToInt32(line.Substring(idx));

                        line = tr.ReadLine();
                        idx = line.IndexOf(":") + 1;
                        int y = Convert.ToInt32(line.Substring(idx));

                        line = tr.ReadLine();
                        idx = line.IndexOf(":") + 1;
                        int width = Convert.ToInt32(line.Substring(idx));

                        line = tr.ReadLine();
                        idx = line.IndexOf(":") + 1;
                        int height = Convert.ToInt32(line.Substring(idx));

                        // Location and size are applied only after all four lines parse. Any
                        // failure keeps the designer's start position and size.
                        this.Location = new System.Drawing.Point(x, y);
                        this.Size = new System.Drawing.Size(width, height);
                    }
                }
            }
            catch
            {
                // Something bad happened while loading the Location/size form data
            }

        }

        /// <summary>
        /// This runs on every close, through OK, Cancel or the title bar, so the position is saved
        /// even when the settings are not.
        /// </summary>
        protected override void OnClosing(System.ComponentModel.CancelEventArgs e)
        {
            // create or overwrite the setup location file
            try
            {
                using (System.IO.FileStream fs = new System.IO.FileStream(fileName, System.IO.FileMode.Create, System.IO.FileAccess.Write))
                {
                    using (System.IO.StreamWriter tw = new System.IO.StreamWriter(fs))
                    {
                        // The reader in OnLoad takes these lines by position, so keep this order
                        // and keep one colon per line.
                        tw.WriteLine("Setup frame location x: " + this.Location.X.ToString());
                        tw.WriteLine("Setup frame location y: " + this.Location.Y.ToString());
                        tw.WriteLine("Setup frame size width: " + this.Size.Width.ToString());
                        tw.WriteLine("Setup frame size height: " + this.Size.Height.ToString());
                        tw.Flush();
                    }
                }
            }
            catch
            {
                MessageBox.Show("Error writing coordinates debug console...");
            }
        }

        private void InitUI()
        {
            CultureInfo MyCultureInfo = CultureInfo.CreateSpecificCulture("eu-NL");

            String Dec = "G";

            // fil in the setup dialogue box controls with the saved values
            textboxIPAddress.Text = Camera.cameraIP.ToString();
            textboxPort.Text = Camera.cameraPort.ToString();
            // Binning is stored 1-based and the list is 0-based, so binning 1..4 maps to index
            // 0..3. Any other value throws.
            comboboxBinning.SelectedIndex = (Camera.cameraBinning) - 1;
            // Stored values are lowercase, as cmdOK_Click writes them. FindString matches a prefix
            // and returns the first hit, and -1 clears the selection. An empty stored string
            // throws on [0].
            String PCS = Char.ToUpper(Camera.cameraExposure[0]) + Camera.cameraExposure.Substring(1);
            comboboxExposure.SelectedIndex = comboboxExposure.FindString(PCS);
            // "G" writes the shortest form in the current culture, for example 2.5 becomes "2.5",
            // so float.Parse in cmdOK_Click reads it back.
            textboxAnalogGain.Text = (Camera.cameraAnalogGain).ToString(Dec);
            String PCS2 = Char.ToUpper(Camera.cameraAWB[0]) + Camera.cameraAWB.Substring(1);
            comboboxWhiteBalance.SelectedIndex = comboboxWhiteBalance.FindString(PCS2);
            comboboxImageFormat.SelectedIndex = Camera.cameraType;
            String PCS3 = Char.ToUpper(Camera.cameraApp[0]) + Camera.cameraApp.Substring(1);
            // A stored "sgp (newer versions)" maps back to the matching list entry through this
            // prefix search.
            comboboxApplication.SelectedIndex = comboboxApplication.FindString(PCS3);
            checkboxConvertToFits.Checked = Camera.cameraConvertFits;
            checkboxTracing.Checked = Camera.tl.Enabled;
            checkBoxDebugConsole.Checked = Camera.cameraDebug;

        }
        #endregion

        private void SetupDialogForm_Load(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelIntro_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void picASCOM_Click(object sender, EventArgs e)
        {
            try { Process.Start("https://ascom-standards.org/"); }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // Only this error code shows its message. Other Win32Exceptions are dropped
                // without notice.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        private void labelIPAddress_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void textBoxIPAddress_TextChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void label11_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelPort_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void label12_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void textBoxPort_TextChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelBinning_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void comboBoxBinning_SelectedIndexChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelExposure_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void comboBoxExposure_SelectedIndexChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelAnalogGain_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void textBoxAnalogGain_TextChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelWhiteBalance_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void comboBoxWhiteBalance_SelectedIndexChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelImageFormat_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void comboBoxImageFormat_SelectedIndexChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelApplication_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void comboBoxApplication_SelectedIndexChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelConvertToFits_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void checkboxConvertToFits_CheckedChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelTracing_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void checkBoxTrace_CheckedChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelDebugConsole_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void checkBoxDebugConsole_CheckedChanged(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        private void labelVersion_Click(object sender, EventArgs e)
        {
            // bit of code here in case you need it!
        }

        /// <summary>
        /// cmdOK has DialogResult OK, so the dialog closes after this handler and OnClosing then
        /// saves the window position.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // Place any validation constraint checks here
            // Update the state variables with results from the dialogue
            Camera.cameraIP = textboxIPAddress.Text;

            // Validate the ipv4 address, if not correct replace it with 0.0.0.0
            // First split up the ip address in its fields
            char delimiter = '.';
            String[] substrings = Camera.cameraIP.Split(delimiter);

            if (substrings.Length != 4)
            {
                Camera.cameraIP = "";
            }                

            short minVal = 0; // must be 0 - 255 in that case
            short maxVal = 255;

            foreach (var item in substrings)
            {
                // A field such as "0001" is rejected even though it parses as 1.
                if (item.Length > 3)
                {
                    Camera.cameraIP = "0.0.0.0";
                }
                int value;
                // When TryParse fails, value is 0, so the range checks below do not trigger as
                // well.
                if (!Int32.TryParse(item, out value))
                {
                    Camera.cameraIP = "0.0.0.0";
                }
                // This catches negative fields such as "-1", which TryParse accepts.
                if (value < minVal)
                {
                    Camera.cameraIP = "0.0.0.0";
                }
                if (value > maxVal)
                { 
                    Camera.cameraIP = "0.0.0.0";
                }
            }

            // A non-numeric entry throws here. The number is held to 0..65535 before the cast, so
            // 70000 becomes 65535 and 0 or less is raised to 1 below.
            Camera.cameraPort = (UInt16)Math.Max(0, Math.Min(Convert.ToInt32(textboxPort.Text), 65535));
            if (Camera.cameraPort < 1)        // port number must be between 1 and 65535
            {
                Camera.cameraPort = 1;        // setting equals minimum port number available
            }
            if (Camera.cameraPort > 65535)
            {
                Camera.cameraPort = 65535;    // setting equals maximum port number available
            }
            // ********************************************************************************************
            Camera.cameraBinning = comboboxBinning.SelectedIndex + 1; // selected index start at zero, so add 1

            // The lowercased list text is stored, and InitUI upper-cases the first letter again to
            // find it.
            Camera.cameraAWB = comboboxWhiteBalance.Text.ToLower();

            Camera.cameraExposure = comboboxExposure.Text.ToLower();

            // float.Parse uses the current culture, which matches the "G" formatting in InitUI.
            // Text that doesn't parse throws.
            Camera.cameraAnalogGain = float.Parse(textboxAnalogGain.Text); // convert string to float
            // The gain is clamped to 1..16, so 0.5 is stored as 1 and 20 as 16.
            if (Camera.cameraAnalogGain < 1f)       // analog gain must be between 1 and 16!
            {
                Camera.cameraAnalogGain = 1f;       // setting equals minimum analog gain
            }
            if (Camera.cameraAnalogGain > 16f)
            {
                Camera.cameraAnalogGain = 16f;      // setting equals maximum analog gain   
            }
            // The index is stored directly: 0 bmp, 1 png, 2 jpg. InitUI restores it by the same
            // index.
            Camera.cameraType = (UInt16)comboboxImageFormat.SelectedIndex;

            Camera.cameraApp = comboboxApplication.Text.ToLower();

            Camera.cameraConvertFits = checkboxConvertToFits.Checked;

            Camera.tl.Enabled = checkboxTracing.Checked;

            Camera.cameraDebug = checkBoxDebugConsole.Checked;
        }

        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            // cmdCancel already has DialogResult Cancel. Closing here leaves the Camera settings
            // as they were.
            Close();
        }
    }
}
