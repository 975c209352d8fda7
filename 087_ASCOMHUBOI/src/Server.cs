using System.Threading;
using System.Windows.Forms;

namespace ASCOM.HUBOI
{
    /// <summary>
    /// The server's main window as the driver reaches it: the local server's own (HUBOIServer.exe makes a frmMain its
    /// main form); where a client hosts the driver itself, one that the first use starts as Main runs it, on a thread
    /// of its own.
    /// </summary>
    static class Server
    {
        static frmMain own;

        internal static frmMain s_MainForm
        {
            get
            {
                lock (typeof(Server))
                {
                    if (ASCOM.ElbeRa.Server.MainForm is frmMain main)
                        return main;
                    if (own == null)
                    {
                        ManualResetEvent shown = new ManualResetEvent(false);
                        Thread mainThread = new Thread(() =>
                        {
                            own = new frmMain();
                            own.Shown += (sender, e) => shown.Set();
                            Application.Run(own);
                        });
                        mainThread.Name = "Main Thread";
                        mainThread.IsBackground = true;
                        mainThread.SetApartmentState(ApartmentState.STA);
                        mainThread.Start();
                        shown.WaitOne();
                    }
                    return own;
                }
            }
        }
    }
}
