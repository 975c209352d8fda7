/*
 * Saves and restores the debug window's screen position and size in a small text file under the
 * user's roaming application data folder. OnLoad reads four "label: number" lines (x, y, width,
 * height) and applies them. Any read or parse failure leaves the designer defaults in place.
 * OnClosing rewrites the file from the current bounds in that same order.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.IO;
using System.Drawing;

namespace ASCOM.RPI_Camera_V3
{
    public partial class debugForm : Form
    {
        /// <summary>
        /// OnClosed reads IsDisposed on this property, so it needs to be assigned before the form
        /// closes.
        /// </summary>
        public debugForm DebugFormProperty { get; set; }

        public debugForm()
        {
            InitializeComponent();
        }

        string appData;
        string appDir;
        /// <summary>
        /// Set in OnLoad and reused by OnClosing, so saving depends on the form having loaded
        /// first.
        /// </summary>
        string fileName;
        protected override void OnLoad(EventArgs e)
        {
            appData = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);

            appDir = appData + "\\RPiCameraV3";
            if (!Directory.Exists(appDir))
            {
                Directory.CreateDirectory(appDir);
            }
            fileName = appDir + "\\RPiDebugConsoleForm.ini";
            
            int indexDataStart = 0;

            try
            {
                FileStream fs = new FileStream(fileName, FileMode.Open, FileAccess.Read);
                using (StreamReader sr = new StreamReader(fs))
                {
                    // line0 is x
                    string dataLine = sr.ReadLine();
                    // The value begins after the first colon, so "Setup frame location x: 120"
                    // yields " 120", which Convert.ToInt32 parses as 120 despite the leading
                    // space.
                    indexDataStart = dataLine.IndexOf(":") + 1;
                    int x = Convert.ToInt32(dataLine.Substring(indexDataStart));
                    // line1 is y
                    dataLine = sr.ReadLine();
                    indexDataStart = dataLine.IndexOf(":") + 1;
                    int y = Convert.ToInt32(dataLine.Substring(indexDataStart));
                    // line2 is width
                    dataLine = sr.ReadLine();
                    indexDataStart = dataLine.IndexOf(":") + 1;
                    int width = Convert.ToInt32(dataLine.Substring(indexDataStart));
                    // line3 is height
                    dataLine = sr.ReadLine();
                    indexDataStart = dataLine.IndexOf(":") + 1;
                    int height = Convert.ToInt32(dataLine.Substring(indexDataStart));

                    // Location and size are applied only after all four lines parse, so a missing
                    // file, a short file (ReadLine returns null) or a bad number changes nothing.
                    this.Location = new Point(x, y);
                    this.Size = new Size(width, height);
                }
                fs.Close();
            }
            catch {/* Do not throw an exception. Just use defaults from Visual Studio Designer. */}
        }

        protected override void OnClosing(CancelEventArgs e)
        {
            try
            {
                // FileMode.Create replaces any previous contents.
                FileStream fs = new FileStream(fileName, FileMode.Create, FileAccess.Write);
                using (StreamWriter sw = new StreamWriter(fs))
                {
                    // This line order has to match the order OnLoad reads.
                    sw.WriteLine("Setup frame location x: " + Location.X.ToString());
                    sw.WriteLine("Setup frame location y: " + Location.Y.ToString());
                    sw.WriteLine("Setup frame size width: " + Size.Width.ToString());
                    sw.WriteLine("Setup frame size height: " + Size.Height.ToString());
                    sw.Flush();
                }
                fs.Close();
            }
            catch { MessageBox.Show("Error writing coordinates debug console...");}
            
        }

        protected override void OnClosed(EventArgs e)
        {
            if (DebugFormProperty.IsDisposed)
            {
                Application.Exit();
            }
        }
    }
}
