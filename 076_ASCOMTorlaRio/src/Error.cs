using System;
using System.Drawing;
using System.Windows.Forms;

namespace ASCOM.TorlaRio
{
    /// <summary>
    /// Shown when the Bluetooth connection to the chosen device failed (frmMain.ConnectToMount): it names the device
    /// and offers a new search, which the main window runs through Search.
    /// </summary>
    public class Error : Form
    {
        public event Action Search;

        private Label lbInfo;

        public Error()
        {
            bool bIsChinese = TelescopeHardware.m_bIsChinese;
            Text = bIsChinese ? "错误" : "Error";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterScreen;
            MaximizeBox = false;
            MinimizeBox = false;
            TopMost = true;
            ClientSize = new Size(360, 130);
            lbInfo = new Label { Location = new Point(15, 15), Size = new Size(330, 60) };
            Button btnSearch = new Button { Text = bIsChinese ? "重新搜索" : "Search again", Location = new Point(150, 88), Size = new Size(100, 28) };
            Button btnClose = new Button { Text = bIsChinese ? "关闭" : "Close", Location = new Point(260, 88), Size = new Size(85, 28), DialogResult = DialogResult.Cancel };
            btnSearch.Click += (sender, e) => { Close(); Search?.Invoke(); };
            Controls.AddRange(new Control[] { lbInfo, btnSearch, btnClose });
            CancelButton = btnClose;
        }

        /// <summary>Names the device (its type: the start of its Bluetooth name) that could not be connected.</summary>
        public void changeType(string type)
        {
            lbInfo.Text = TelescopeHardware.m_bIsChinese
                ? "无法通过蓝牙连接 " + type + "。\n请确认赤道仪已开机并在附近，然后重新搜索。"
                : "Could not connect to " + type + " over Bluetooth.\nMake sure the mount is on and near, then search again.";
        }
    }
}
