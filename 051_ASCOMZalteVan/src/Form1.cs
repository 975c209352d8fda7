using System;
using System.Globalization;
using System.Threading;
using System.Windows.Forms;
using ASCOM.Utilities;

namespace ASCOM.ZalteVan
{
    /// <summary>
    /// The live values of the V4 cover, shown while the driver is connected: firmware, closed and open positions,
    /// the cover's position and its supply voltage. The cover sends its status line unasked, again and again
    /// (model, firmware, close, open, position, voltage, each field ending in 'A'); a thread reads it from the
    /// driver's port into the driver's statics, which CoverState reads. A cover command sets coverstatus to 10
    /// (Moving); once two lines read after it give the same position, the cover is at rest and the thread sets
    /// coverstatus to 1 in the open band, else 0.
    /// </summary>
    public partial class Form1 : Form
    {
        volatile bool closed;

        public Form1()
        {
            InitializeComponent();
        }

        private void Form1_Load(object sender, EventArgs e)
        {
            Serial port = CoverCalibrator.objSerial;
            new Thread(() => Read(port)) { IsBackground = true, Name = "Form1 status" }.Start();
            timer1_Tick(sender, e);
            timer1.Start();
        }

        private void Form1_FormClosed(object sender, FormClosedEventArgs e)
        {
            closed = true;
            timer1.Stop();
        }

        private void timer1_Tick(object sender, EventArgs e)
        {
            labelFirmware.Text = "Firmware: " + CoverCalibrator.firmware;
            labelClose.Text = "Closed at: " + CoverCalibrator.close.ToString("0.0");
            labelOpen.Text = "Open at: " + CoverCalibrator.open.ToString("0.0");
            labelPosition.Text = "Position: " + CoverCalibrator.position.ToString("0.0");
            labelVoltage.Text = "Voltage: " + CoverCalibrator.voltage.ToString("0.00") + " V";
        }

        // Reads status lines until the form is closed. A line cut by the driver clearing the buffers is passed over
        // up to the next model field.
        void Read(Serial port)
        {
            NumberFormatInfo en = CultureInfo.GetCultureInfo("en-US").NumberFormat;
            double last = double.NaN;
            while (!closed)
            {
                double[] values = new double[4];
                try
                {
                    while (port.ReceiveTerminated("A") != "ZalteVanA") { }
                    port.ReceiveTerminated("A");
                    for (int i = 0; i < 4; i++)
                        values[i] = Convert.ToDouble(port.ReceiveTerminated("A").Split('A')[0], en);
                }
                catch (Exception)
                {
                    // Nothing came within the timeout, a field was cut, or the port is closed.
                    Thread.Sleep(100);
                    continue;
                }
                CoverCalibrator.close = values[0];
                CoverCalibrator.open = values[1];
                CoverCalibrator.position = values[2];
                CoverCalibrator.voltage = values[3];
                if (CoverCalibrator.coverstatus != 10)
                    last = double.NaN;
                else if (values[2] != last)
                    last = values[2];
                else
                    CoverCalibrator.coverstatus = values[2] + 3 >= values[1] ? 1 : 0;
                // A read holds the port until its field comes: this pause between lines lets the driver's commands
                // through.
                Thread.Sleep(200);
            }
        }
    }
}
