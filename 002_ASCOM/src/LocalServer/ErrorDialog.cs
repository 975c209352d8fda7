/*
 * A borderless topmost error form that, once loaded, checks the focuser's static connectedState
 * flag every 300 ms and, when it reads false, disposes itself and ends the process with exit code
 * 0.
 */
using System;

using System.Threading;
using System.Windows.Forms;
using ASCOM.SytedorFocuser_v1.Focuser;

namespace ASCOM.LocalServer {
    public partial class ErrorDialog : Form {
        private System.Timers.Timer _TimersTimer;

        public ErrorDialog() {
            InitializeComponent();
            ShowInTaskbar = false;
            Visible = false;
        }

        private void ErrorDialog_Load(object sender, EventArgs e) {
            _TimersTimer = new System.Timers.Timer();
            _TimersTimer.Interval = 300;
            _TimersTimer.Elapsed += _TimersTimer_Elapsed;
            _TimersTimer.Start();
            // Marshals each Elapsed call onto the form's thread, so Dispose runs there.
            _TimersTimer.SynchronizingObject = this;
        }

        private void _TimersTimer_Elapsed(object sender, System.Timers.ElapsedEventArgs e) {
            if (! ASCOM.SytedorFocuser_v1.Focuser.Focuser.connectedState) {
                Dispose();
                // Exits the whole process, not just this dialog.
                Environment.Exit(0);
            }
        }
    }
}
