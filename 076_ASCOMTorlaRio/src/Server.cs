using System.Threading;
using System.Windows.Forms;

namespace ASCOM.TorlaRio
{
    /// <summary>
    /// The TorlaRio server's own part of the local server (039's LocalServer, which registers, runs the class
    /// factories and counts the objects and locks): its main window, which TelescopeHardware creates and drives.
    /// The objects are counted, and the server ended, on the LocalServer's Server.
    /// </summary>
    public static class Server
    {
        public static frmMain s_MainForm = null;

        /// <summary>
        /// Counts a new object of a served class. Where the server's Main has not run (a client that creates the
        /// class itself, with no COM between them), the first object starts the main window as Main runs it, on a
        /// thread of its own, for the worker threads to hand their updates to.
        /// </summary>
        public static int CountObject()
        {
            lock (typeof(Server))
            {
                if (s_MainForm == null)
                {
                    ManualResetEvent shown = new ManualResetEvent(false);
                    Thread mainThread = new Thread(() =>
                    {
                        // The hardware layer creates the main window (s_MainForm) when it starts.
                        TelescopeHardware.WriteToLog("Server", "Started in the client's process");
                        s_MainForm.Shown += (sender, e) => shown.Set();
                        Application.Run(s_MainForm);
                    });
                    mainThread.Name = "Main Thread";
                    mainThread.IsBackground = true;
                    mainThread.SetApartmentState(ApartmentState.STA);
                    mainThread.Start();
                    shown.WaitOne();
                }
            }
            return ASCOM.ElbeRa.Server.CountObject();
        }

        public static int UncountObject() { return ASCOM.ElbeRa.Server.UncountObject(); }

        public static void ExitIf() { ASCOM.ElbeRa.Server.ExitIf(); }
    }
}
