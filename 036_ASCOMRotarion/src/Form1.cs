/*
 * Test form for an ASCOM filter wheel driver: it creates a FilterWheel through ASCOM.DriverAccess,
 * connects or disconnects it, moves it to positions 0 to 4, and shows the position it reads back.
 * After each change of driver or connection state, SetUIState recomputes which controls are
 * enabled from IsConnected and the saved DriverId. On closing, the form disconnects the driver and
 * saves the settings.
 */
using ASCOM.DriverAccess;
using System;
using System.Windows.Forms;

namespace ASCOM.Rotarion
{
    public partial class Form1 : Form
    {
        /// <summary>
        /// Null until the setup or connect button is clicked, and replaced with a new instance on
        /// every connect.
        /// </summary>
        FilterWheel driver;

        public Form1()
        {
            InitializeComponent();
            SetUIState();
        }

        private void Form1_FormClosing(object sender, FormClosingEventArgs e)
        {
            if (IsConnected)
            {
                driver.Connected = false;
            }
            Properties.Settings.Default.Save();
        }
        private void btnSetupRotarion_Click(object sender, System.EventArgs e)
        {
            // Storing the id enables Connect in SetUIState, and because the settings are saved on
            // close, it stays enabled on later runs.
            Properties.Settings.Default.DriverId = "ASCOM.Rotarion.FilterWheel";
            driver = new FilterWheel(Properties.Settings.Default.DriverId);
            driver.SetupDialog();
            
            SetUIState();
        }

        private void buttonConnect_Click(object sender, EventArgs e)
        {
            if (IsConnected)
            {
                driver.Connected = false;
            }
            else
            {
                // Connect uses this literal id, not the DriverId setting.
                string Id = "ASCOM.Rotarion.FilterWheel";
                driver = new FilterWheel(Id);
                driver.Connected = true;
            }
            SetUIState();
        }
        private void SetUIState()
        {
            buttonConnect.Enabled = !string.IsNullOrEmpty(Properties.Settings.Default.DriverId);
            btnSetupRotarion.Enabled = !IsConnected;
            cmdGoto1.Enabled = IsConnected;
            cmdGoto2.Enabled = IsConnected;
            cmdGoto3.Enabled = IsConnected;
            cmdGoto4.Enabled = IsConnected;
            cmdGoto5.Enabled = IsConnected;
            cmdGetPos.Enabled = IsConnected;
            lblPos.Enabled = IsConnected; 

            buttonConnect.Text = IsConnected ? "Disconnect" : "Connect";
        }
        /// <summary>
        /// The null check comes first, so the property returns false before any driver exists
        /// instead of throwing.
        /// </summary>
        private bool IsConnected
        {
            get
            {
                return driver != null && driver.Connected;
            }
        }

        private void cmdGoto1_Click(object sender, EventArgs e)
        {
            // These buttons are enabled only while connected, so driver is already set when this
            // runs.
            if (driver.Connected == true)
            {
                //Test 1. Goto Position 0
                driver.Position = 0;
            }

        }

        private void cmdGoto2_Click(object sender, EventArgs e)
        {
            if (driver.Connected == true)
            {
                // Positions are zero-based, so "Goto Pos 2" sends 1.
                driver.Position = 1;
            }
        }

        private void cmdGoto3_Click(object sender, EventArgs e)
        {
            if (driver.Connected == true)
            {
                driver.Position = 2;
            }
        }

        private void cmdGoto4_Click(object sender, EventArgs e)
        {
            if (driver.Connected == true)
            {
                driver.Position = 3;
            }
        }

        private void cmdGoto5_Click(object sender, EventArgs e)
        {
            if (driver.Connected == true)
            {
                driver.Position = 4; //Will fail if no filter wheel connected
            }
        }

        private void cmdGetPos_Click(object sender, EventArgs e)
        {
            int pos = driver.Position;
            // -1 is shown as "---"; any other value gets one added, so position 0 shows "1",
            // matching the button labels.
            if (pos == -1)
            {
                lblPos.Text = "---";
            }
            else
            {
                lblPos.Text = (pos + 1).ToString();
            }
        }

    }
}
