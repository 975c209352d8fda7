/*
 * Shows the Bluetooth LE devices passed in by callers and lets the user pick one to connect. The
 * Search button starts or stops a scan through TelescopeHardware, and the current mode is read
 * from the button's own text in English or Chinese; search() does the same thing when called from
 * code. addListBox keeps only devices whose name contains AM3 or AM5 and skips names already in
 * the list. Double-clicking an entry raises closeWandConnect with that device, and closing through
 * the window button hides the form and raises CloseForm.
 */
namespace ASCOM.TorlaRio
{
    using System;
    using System.Collections.Generic;
    using System.Globalization;
    using System.Reflection;
    using System.Timers;
    using System.Windows.Forms;
    using ASCOM;
    using ASCOM.Astrometry;
    using ASCOM.Astrometry.AstroUtils;
    using ASCOM.DeviceInterface;
    using ASCOM.Utilities;

    public partial class SearchBle : System.Windows.Forms.Form
    {
        /// <summary>
        /// Signature of closeWandConnect, which hands the double-clicked device to its subscriber.
        /// </summary>
        public delegate void closewindow(BleDeviceInfo dev);
        /// <summary>
        /// Replaced with a new empty list each time a search starts.
        /// </summary>
        private static List<BleDeviceInfo> DeviceInfos = new List<BleDeviceInfo>();

        public BluetoothLECode bluetooth = null;
        public static bool isbleconnect = false;
        public static bool sendIsBleConnect = false;
        private  Windows.Storage.Streams.IBuffer ble_result;
        public BleDeviceInfo Dev = null;
        public event SearchBle.closewindow closeWandConnect = null;
        public static bool isTimerDown = true;
        public delegate void Close();
        public event Close CloseForm = null;

        /// <summary>
        /// Matches the System.Timers ElapsedEventHandler signature and clears the shared
        /// isTimerDown flag when a timer fires.
        /// </summary>
        private static void stoptimer(object source, ElapsedEventArgs e)
        {
            SearchBle.isTimerDown = false;
        }

        public bool isbleconnected = false;
        public string bleValuel = null;

        private static String m_strLang = CultureInfo.CurrentCulture.Name;

        public SearchBle(frmMain frmMain)
        {
            this.InitializeComponent();
            this.FormClosing += SearchBle_FormClosing;
           
            // Only the exact culture name "zh-CN" gets Chinese text; "zh-TW" or "en-US" get
            // English. The button captions set here must match the strings search and
            // btnSearch_Click compare against.
            if (m_strLang == "zh-CN")
            {
                lb_search.Text = "正在搜索蓝牙设备";
                btnSearch.Text = "搜索";
                lbTip.Text = "请从上面的列表中双击您的设备";
                lbnext.Text = "以进行连接";
                this.Text = "搜索...";
            }
            else
            {
                lb_search.Text = "Search in Bluetooth";
                btnSearch.Text = "Search";
                lbTip.Text = "Please double click your device\nfrom the list above to connect";
                // The English tip fits in lbTip by using a line break, so the second label is left
                // empty.
                lbnext.Text = "";
                this.Text = "Search...";
            }
        }

        public void clearListBox()
        {
            listBox.Items.Clear();
            return;
        }

        public void addListBox(BleDeviceInfo dev)
        {
            // DisplayMember must name a real BleDeviceInfo property because the duplicate check
            // reads it by reflection.
            listBox.DisplayMember = "DeviceName";
            listBox.ValueMember = "Mac";
            bool tag = false;
            // Contains is case-sensitive, so "AM5-01" is kept while "am5-01" or "X1" are dropped
            // without being added.
            bool ck_am3 = dev.DeviceName.Contains("AM3");
            bool ck_am5 = dev.DeviceName.Contains("AM5");
            if (ck_am3 || ck_am5)
            {
                // Duplicates are matched by display name only, so two devices with the same name
                // but different Mac show once.
                foreach (object item in listBox.Items)
                {
                    // Reads each listed item's DeviceName through the property named by
                    // DisplayMember; a null value is skipped by the check below.
                    string name = item.GetType().GetProperty(listBox.DisplayMember).GetValue(item, null)?.ToString();
                    Console.WriteLine("DisplayMember:---" + name);
                    if (name != null)
                    {
                        if (name == dev.DeviceName)
                        {
                            tag = true;
                            break;
                        }
                    }
                }

                if (!tag)
                {
                    listBox.Items.Add(dev);
                }
            }
        }

        /// <summary>
        /// Mirrors btnSearch_Click so a caller can start or stop scanning without a click.
        /// </summary>
        public void search()
        {
            try
            {
                // Any other caption, such as one changed elsewhere, makes the call do nothing. Any
                // exception is discarded by the empty catch.
                if ((btnSearch.Text == "Search" || btnSearch.Text == "搜索"))
                {
                    listBox.Items.Clear();
                    DeviceInfos = new List<BleDeviceInfo>();
                    TelescopeHardware.searchBle();
                    if (btnSearch.Text == "Search")
                    {
                        btnSearch.Text = "Stop";
                        lb_search.Text = "Search in Bluetooth";
                    }
                    else
                    {
                        btnSearch.Text = "停止";
                        lb_search.Text = "正在搜索蓝牙设备";
                    }
                }
                else if ((btnSearch.Text == "Stop" || btnSearch.Text == "停止"))
                {
                    TelescopeHardware.stopSearch();
                    if (btnSearch.Text == "Stop")
                    {
                        btnSearch.Text = "Search";
                        // After stopping, the label reports the stop rather than returning to its
                        // initial text.
                        lb_search.Text = "Stop search";
                    }
                    else
                    {
                        btnSearch.Text = "搜索";
                        lb_search.Text = "停止搜索";
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// With no item selected the cast yields null and null is passed on. If no handler is
        /// attached, the event call throws and the catch discards it.
        /// </summary>
        private void listBox_DoubleClick(object sender, System.EventArgs e)
        {
            try
            {
                Dev = (BleDeviceInfo)listBox.SelectedItem;
                closeWandConnect(Dev);
            }
            catch { }
        }

        private void btnSearch_Click(object sender, EventArgs e)
        {
            try
            {
                if ((btnSearch.Text == "Search" || btnSearch.Text == "搜索"))
                {
                    listBox.Items.Clear();
                    DeviceInfos = new List<BleDeviceInfo>();
                    TelescopeHardware.searchBle();
                    if (btnSearch.Text == "Search")
                    {
                        btnSearch.Text = "Stop";
                        lb_search.Text = "Search in Bluetooth";
                    }
                    else
                    {
                        btnSearch.Text = "停止";
                        lb_search.Text = "正在搜索蓝牙设备";
                    }
                }
                else if ((btnSearch.Text == "Stop" || btnSearch.Text == "停止"))
                {
                    TelescopeHardware.stopSearch();
                    if (btnSearch.Text == "Stop")
                    {
                        btnSearch.Text = "Search";
                        lb_search.Text = "Stop search";
                    }
                    else
                    {
                        btnSearch.Text = "搜索";
                        lb_search.Text = "停止搜索";
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// A user close is cancelled and the form is only hidden, so the same instance can be shown
        /// again; other close reasons let it close normally.
        /// </summary>
        private void SearchBle_FormClosing(object sender, FormClosingEventArgs e)
        {
            //only close form call from winows close button，if not return;
            if (e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                this.Hide();
                CloseForm();
            }
        }

        /// <summary>
        /// Raises CloseForm again when the form is really closed, as opposed to hidden.
        /// </summary>
        private void SearchBle_FormClosed(object sender, FormClosedEventArgs e)
         {
             CloseForm();
         }
    }

}
