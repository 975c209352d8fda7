using System;
using System.Drawing;
using System.Windows.Forms;

namespace ASCOM.TorlaRio
{
    /// <summary>
    /// The modal tip shown while the Bluetooth handshake runs (DataProc.JYBle): one thread shows it, the handshake
    /// thread closes it when the mount has answered or the time is up.
    /// </summary>
    public class ToolTip : Form
    {
        public ToolTip()
        {
            Text = "ZALDETIA Mount";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            ControlBox = false;
            TopMost = true;
            ClientSize = new Size(320, 80);
            Controls.Add(new Label
            {
                Dock = DockStyle.Fill,
                TextAlign = ContentAlignment.MiddleCenter,
                Text = TelescopeHardware.m_bIsChinese ? "正在连接蓝牙设备，请稍候..." : "Connecting to the Bluetooth device, please wait...",
            });
        }

        /// <summary>Closes the tip from any thread: the close runs on the thread that shows it.</summary>
        public new void Close()
        {
            if (InvokeRequired)
                BeginInvoke(new Action(base.Close));
            else
                base.Close();
        }
    }
}
