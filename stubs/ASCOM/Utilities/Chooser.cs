// Stand-in for ASCOM.Utilities.Chooser (ASCOM Platform): a plain Windows Forms dialog that lists the
// drivers the Profile has registered for DeviceType and returns the ProgId picked.
using System;
using System.Linq;
using System.Windows.Forms;

namespace ASCOM.Utilities
{
    public class Chooser : IDisposable
    {
        public string DeviceType { get; set; } = "Telescope";

        /// <summary>The ProgId chosen; the one passed in when the dialog is cancelled.</summary>
        public string Choose(string DriverProgID)
        {
            var drivers = Profile.Drivers(DeviceType);
            using (var form = new Form { Text = "ASCOM " + DeviceType + " Chooser", Width = 420, Height = 300, StartPosition = FormStartPosition.CenterScreen, FormBorderStyle = FormBorderStyle.FixedDialog, MinimizeBox = false, MaximizeBox = false })
            {
                var list = new ListBox { Dock = DockStyle.Fill, IntegralHeight = false };
                foreach (var d in drivers) list.Items.Add((d.Value != "" ? d.Value : d.Key) + "   [" + d.Key + "]");
                list.SelectedIndex = drivers.FindIndex(d => d.Key == DriverProgID);
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Right, Width = 90 };
                var cancel = new Button { Text = "Cancel", DialogResult = DialogResult.Cancel, Dock = DockStyle.Right, Width = 90 };
                var buttons = new Panel { Dock = DockStyle.Bottom, Height = 32, Padding = new Padding(4) };
                buttons.Controls.Add(ok);
                buttons.Controls.Add(cancel);
                form.Controls.Add(list);
                form.Controls.Add(buttons);
                form.AcceptButton = ok;
                form.CancelButton = cancel;
                list.DoubleClick += (s, e) => { if (list.SelectedIndex >= 0) form.DialogResult = DialogResult.OK; };
                if (form.ShowDialog() == DialogResult.OK && list.SelectedIndex >= 0) return drivers[list.SelectedIndex].Key;
                return DriverProgID;
            }
        }

        public void Dispose() { }
    }
}
