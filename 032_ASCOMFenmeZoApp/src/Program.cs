using System;
using System.Windows.Forms;
using ASCOM.DriverAccess;

namespace ASCOM.FenmeZo.App
{
    static class Program
    {
        /// <summary>
        /// Opens the lens control window; "/connect" opens it connected at once, following another client of the driver,
        /// and it closes once that client has gone. "/setup" is the driver's setup dialog as a process of its own, which
        /// the driver starts from this program; the exit code is 0 when it was applied.
        /// </summary>
        [STAThread]
        static void Main(string[] args)
        {
            string mode = args.Length > 0 ? args[0] : "";
            if (mode == "/setup")
            {
                using (var driver = new Focuser("ASCOM.FenmeZo.Focuser")) driver.SetupDialog();
                return;
            }
            Application.EnableVisualStyles();
            Application.Run(new LensControlForm(mode == "/connect"));
        }
    }
}
