// The SytedorFD focuser driver, as far as its control pad and error window use it and a client calls it (the class
// is not among the part's files): the readings that CtrlPad copies in, the connection count and state that they
// read, and the focuser members on them. The first connection takes the port name from the Profile ("COM Port")
// and opens the control pad on a thread of its own, which owns the port from then on; moves and stops go through
// the pad's commands.
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using ASCOM.SytedorFD_v2;
using ASCOM.Utilities;

namespace ASCOM.SytedorFocuser_v1.Focuser
{
    [ProgId("ASCOM.SytedorFocuser_v1.Focuser")]
    public class Focuser
    {
        internal const string driverID = "ASCOM.SytedorFocuser_v1.Focuser";

        public static bool connectedState;
        public static int Connections;
        public static long FD_pos;
        public static double temperature;
        public static double humidity;
        public static bool _IsMoving;
        public static long Limit_pos;
        public static long Limit_neg;

        private static Thread padThread;
        private bool connected;

        public bool Connected
        {
            get { return connected; }
            set
            {
                if (value == connected) return;
                connected = value;
                Connections += value ? 1 : -1;
                connectedState = Connections > 0;
                if (value && padThread == null)
                {
                    using (Profile profile = new Profile { DeviceType = "Focuser" })
                        CtrlPad.COM_name = profile.GetValue(driverID, CtrlPad.comPortProfileName);
                    // The pad opens the port as it loads: commands sent before then would be dropped.
                    ManualResetEvent loaded = new ManualResetEvent(false);
                    padThread = new Thread(() =>
                    {
                        CtrlPad pad = new CtrlPad();
                        pad.Load += (s, e) => loaded.Set();
                        Application.Run(pad);
                    }) { IsBackground = true };
                    padThread.SetApartmentState(ApartmentState.STA);
                    padThread.Start();
                    loaded.WaitOne(5000);
                }
            }
        }

        public bool Absolute
        {
            get { return true; }
        }

        public int Position
        {
            get { return (int)FD_pos; }
        }

        public bool IsMoving
        {
            get { return _IsMoving; }
        }

        public double Temperature
        {
            get { return temperature; }
        }

        public void Move(int Position)
        {
            CtrlPad.FD_Goto(Position);
        }

        public void Halt()
        {
            CtrlPad.FD_Stop();
        }
    }
}
