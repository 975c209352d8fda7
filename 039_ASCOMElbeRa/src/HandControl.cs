using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using ASCOM.DeviceInterface;

namespace ASCOM.ElbeRa
{
    /// <summary>
    /// The small HC movement control window ("Show HC" in the setup dialog): while a button is held
    /// the mount moves that axis through ElbeRaMount.MoveAxis at the rate set (0 to 4 deg/s). It is
    /// shown when a recent hand controller connects and closed when the last client disconnects;
    /// it runs its own message loop, so it works whatever thread connects.
    /// </summary>
    static class HandControl
    {
        static Form form;

        internal static void ShowHCStart()
        {
            if (!ElbeRaMount.showHc || form != null) return;
            var ready = new ManualResetEvent(false);
            var thread = new Thread(() =>
            {
                Form f = Create();
                IntPtr handle = f.Handle;   // so that HideHc can close it from any thread
                form = f;
                ready.Set();
                Application.Run(f);
            }) { IsBackground = true, Name = "HandControl" };
            thread.SetApartmentState(ApartmentState.STA);
            thread.Start();
            ready.WaitOne();
        }

        internal static void HideHc()
        {
            Form f = form;
            form = null;
            if (f != null) f.BeginInvoke((Action)f.Close);
        }

        static Form Create()
        {
            var f = new Form { Text = "ElbeRa HC", FormBorderStyle = FormBorderStyle.FixedToolWindow, ClientSize = new Size(150, 140), TopMost = true };
            var rate = new NumericUpDown { Minimum = 0, Maximum = 4, DecimalPlaces = 1, Increment = 0.5m, Value = 1, Location = new Point(40, 110), Width = 70 };
            f.Controls.Add(rate);
            Button(f, rate, "Dec/Alt +", 40, 5, TelescopeAxes.axisSecondary, 1);
            Button(f, rate, "Dec/Alt -", 40, 75, TelescopeAxes.axisSecondary, -1);
            Button(f, rate, "Ra/Az -", 0, 40, TelescopeAxes.axisPrimary, -1);
            Button(f, rate, "Ra/Az +", 75, 40, TelescopeAxes.axisPrimary, 1);
            return f;
        }

        static void Button(Form f, NumericUpDown rate, string text, int x, int y, TelescopeAxes axis, int sign)
        {
            var b = new Button { Text = text, Location = new Point(x, y), Size = new Size(75, 30) };
            b.MouseDown += (s, e) => Move(axis, sign * (double)rate.Value);
            b.MouseUp += (s, e) => Move(axis, 0.0);
            f.Controls.Add(b);
        }

        static void Move(TelescopeAxes axis, double rate)
        {
            try { ElbeRaMount.MoveAxis(axis, rate); }
            catch (Exception ex) { MessageBox.Show(ex.Message, "ElbeRa HC"); }
        }
    }
}
