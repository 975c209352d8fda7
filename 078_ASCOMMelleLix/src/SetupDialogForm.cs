/*
 * Setup dialog for a serial focuser driver. It finds or opens a serial port, queries the device
 * with fixed 9-character commands, copies each reply into static fields on Focuser, and saves them
 * to the ASCOM profile. On construction it builds the controls, loads the saved port and trace
 * flag, and applies the stored language. It then scans the ports in turn for one that answers the
 * position query, and get_init reads out the first match in full. Btnopen_Click repeats the same
 * query sequence on the chosen port, Btnclose_Click drops the link, and buttonzero_Click sends a
 * new position; all of them share the one static Serial object.
 */
using System;
using System.Diagnostics;
using System.IO.Ports;
using System.Windows.Forms;
using System.Threading;
using ASCOM.Utilities;
using System.Runtime.InteropServices; 
namespace ASCOM.MelleLix
{
    [ComVisible(false)]					// Form not registered for COM!
    public class SetupDialogForm : Form
    {
        /// <summary>
        /// Every handler here shares this object, and other classes can reach it through the type.
        /// Each time the form is constructed a new instance replaces the previous one.
        /// </summary>
        public static Serial serialPort1;
        public static string mode;
        public static string paulse;
        public static string microstep;
        public static string ctempcomp;
        /// <summary>
        /// Second trace logger. The constructor creates it enabled, and after that it follows the
        /// trace checkbox.
        /// </summary>
        internal static TraceLogger t2;

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;
        private System.Windows.Forms.PictureBox picASCOM;
        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.CheckBox chkTrace;
        private System.Windows.Forms.ComboBox comboBoxComPort;
        private System.Windows.Forms.Button Btnopen;
        private System.Windows.Forms.Button Btnclose;
        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.TextBox currposition;
        private System.Windows.Forms.Label lcurrtemp;
        private System.Windows.Forms.TextBox currtemp;
        private System.Windows.Forms.Label lVersion;
        private System.Windows.Forms.TextBox Version;
        private System.Windows.Forms.MenuStrip menuStrip1;
        private System.Windows.Forms.ToolStripMenuItem advancedToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem helpToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem aboutToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem exitToolStripMenuItem;
        private System.Windows.Forms.Button buttonzero;
        /// <summary>
        /// Free text for the position that buttonzero_Click sends; it is only parsed and
        /// range-checked when the button is pressed.
        /// </summary>
        private System.Windows.Forms.ComboBox zeroposition;
        /// <summary>
        /// Status light: red from the designer and after Btnclose_Click, green after a completed
        /// read-out.
        /// </summary>
        private System.Windows.Forms.PictureBox pictureBox1;
        /// <summary>
        /// Checked means Chinese labels, unchecked means English.
        /// </summary>
        private System.Windows.Forms.CheckBox checklang;

        public SetupDialogForm()
        {
            // This logger starts enabled whatever the trace checkbox shows; only
            // chkTrace_CheckedChanged changes it later.
            t2 = new TraceLogger("", "MelleLix Focuser Test");
            t2.Enabled = true;
            // The controls must exist before InitUI and the language step touch them.
            InitializeComponent();

            // Initialise current values of user settings from the ASCOM Profile
            InitUI();
            // Created before autoport, the first code in the constructor that uses the port.
            serialPort1 = new Serial();

            // The designer leaves checklang checked. If the saved language is English, this
            // assignment fires checklang_CheckedChanged, which switches the labels at once. If the
            // value does not change, no event fires, so the explicit branch below applies the
            // labels itself.
            checklang.Checked = Focuser.languagechn;
            if (checklang.Checked)
            {
                checklang.Text = "中文";
                enablechn();
            }
            else
            {
                checklang.Text = "EN";
                enableen();
            }
            // The scan runs inside the constructor, so the port probing and any not-found message
            // happen before the dialog appears.
            autoport();
        }
        /// <summary>
        /// Relabels the controls in Chinese and records the choice in Focuser.languagechn, which
        /// the constructor reads to pick the starting language.
        /// </summary>
        private void enablechn()
        {
            label2.Text = "通信端口";
            label1.Text = "当前位置";
            lcurrtemp.Text = "当前温度";
            lVersion.Text = "固件版本";
            Btnopen.Text = "端口打开";
            Btnclose.Text = "端口关闭";
            buttonzero.Text = "零位设置";
            chkTrace.Text = "日志记录";
            cmdOK.Text = "确认";
            cmdCancel.Text = "取消";
            this.Text = "Hercules 电调设置程序";
            Focuser.languagechn = true;
        }
        /// <summary>
        /// English counterpart of enablechn. Both must relabel the same controls, or switching
        /// languages back and forth leaves mixed text.
        /// </summary>
        private void enableen()
        {
            label2.Text = "Comm Port";
            label1.Text = "Curr Posi";
            lcurrtemp.Text = "Curr Temp";
            lVersion.Text = "Version";
            Btnopen.Text = "Open Port";
            Btnclose.Text = "Close Port";
            buttonzero.Text = "Sync";
            chkTrace.Text = "chkTrace";
            cmdOK.Text = "OK";
            cmdCancel.Text = "Cancel";
            this.Text = "Hercules Focuser Setup";
            Focuser.languagechn = false;
        }
        /// <summary>
        /// Tries each name from GetPortNames in order at 9600 baud, 8 data bits, no parity and one
        /// stop bit, then sends the position query and waits before reading. The first port whose
        /// reply passes the frame check is shown in the combo box and read out by get_init, and the
        /// loop stops there. A port that throws or gives a badly formed reply is disconnected and
        /// skipped. If no port matches, a message in the current language appears and Btnopen stays
        /// enabled for a manual try.
        /// </summary>
        private void autoport()
        {
            bool getport = false;
            string[] portnames = System.IO.Ports.SerialPort.GetPortNames();
            foreach (string s in portnames)
            {
                serialPort1.PortName = s;
                if (serialPort1.Connected == false)
                    {
                        try
                        {
                            serialPort1.PortName = s;
                            serialPort1.Speed = SerialSpeed.ps9600;
                            serialPort1.Parity = SerialParity.None;
                            serialPort1.DataBits = 8;
                            serialPort1.StopBits = SerialStopBits.One;
                            // Allows more time than the 400 ms used by Btnopen_Click, because
                            // during the scan the device on this port is still unknown.
                            serialPort1.ReceiveTimeoutMs = 800;
                            serialPort1.Connected = true;

                            serialPort1.ClearBuffers();
                            serialPort1.ClearBuffers();
                            string receivedData;
                            string Command;
                             Command = ":S000000#";	// get the position.
                            serialPort1.Transmit(Command);
                            // Receive runs only after this pause, so the device's whole answer has
                            // this long to arrive before the length test.
                            Thread.Sleep(1800);
                            receivedData = serialPort1.Receive();
                            // A usable reply is exactly 9 characters, starting with ':' and ending
                            // with '#'. Any other length closes the link and the loop goes on
                            // to the next port.
                            if (receivedData.Length == 9)
                            {
                                if (receivedData.Substring(0, 1) != ":")
                                {
                                    getport = false;
                                    serialPort1.Connected = false;
                                }
                                if (receivedData.Substring(8, 1) != "#")
                                {
                                    getport = false;
                                    serialPort1.Connected = false;
                                }
                                // Only a frame with both delimiters is accepted.
                                if (receivedData.Substring(0, 1) == ":" && receivedData.Substring(8, 1) == "#")
                                {
                                    getport = true;
                                    comboBoxComPort.Text = s;

                                    Btnopen.Enabled = false;
                                    // get_init runs on the still-open link before the break, so
                                    // the dialog opens with the position, version and temperature
                                    // already filled in.
                                    get_init();
                                    getport = true;
                                    break;
                                }
                            }
                            else
                            {
                                serialPort1.Connected = false;
                            }
                        }
                        catch (Exception)
                        {
                            serialPort1.Connected = false;
                            Btnopen.Enabled = true;
                        }
                    }
            }
            // Reached after the loop ends without a match, whether the port list was empty or no
            // reply qualified.
            if (getport==false )
            {
                if (checklang.Checked)
                {
                    System.Windows.Forms.MessageBox.Show(" 未找到合适端口 ");
                    serialPort1.Connected = false;
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show(" Comm Port doesn't Find ");
                    serialPort1.Connected = false;
                }
                Btnopen.Enabled = true;
            }
        }
        /// <summary>
        /// Runs a fixed series of queries on the already-open port: position, version, temperature,
        /// maximum step, two state flags, motor speed and the two back settings. Each step clears
        /// the buffers, sends one command, waits 400 ms and reads. A reply of the wrong length is
        /// ignored and leaves that Focuser field as it was. A non-numeric field in an accepted
        /// reply makes Convert.ToInt32 throw, which ends the sequence early and passes the
        /// exception to the caller.
        /// </summary>
        private void get_init()
        {
            string receivedData;
            string Command;
            int len;
            serialPort1.ClearBuffers();
                            Command = ":S000000#";
                            serialPort1.ClearBuffers();
                            serialPort1.Transmit(Command);
                            Thread.Sleep(400);
                            receivedData = serialPort1.Receive();
                            if (receivedData.Length == 9)
                            {
                                // Indices 3 to 7 are the five characters before the closing '#'.
                                // For example, a reply ":xx01234#" gives 1234, and the box shows
                                // 1234 without the leading zero.
                                Focuser.absolutePos = System.Convert.ToInt32(receivedData.Substring(3, 5));
                                currposition.Text = Focuser.absolutePos.ToString();
                            }
                           //get version
                            serialPort1.ClearBuffers();
                            Command = ":V000000#";
                            serialPort1.Transmit(Command);
                            Thread.Sleep(400);
                            receivedData = serialPort1.Receive();
                            if (receivedData.Length == 9)
                            {
                                len = receivedData.Length;
                                // Substring(2, 6) takes indices 2 to 7, so the version text is
                                // everything after the first two characters and before the '#'.
                                Focuser.firmwareVer = receivedData.Substring(2, len - 3);
                                Version.Text = Focuser.firmwareVer;
                            }
                           //get Temp
                            serialPort1.ClearBuffers();
                            Command = ":T000000#";
                            serialPort1.Transmit(Command);
                            Thread.Sleep(400);
                            receivedData = serialPort1.Receive();
                            string str = "";
                            if (receivedData.Length == 9)
                            {
                                len = receivedData.Length;
                                // str stays empty unless the reply had 9 characters, in which case
                                // it always has 6, so the test below passes only for a well-sized
                                // reply.
                                str = receivedData.Substring(2, len - 3);
                            }
                            if (str.Length == 6)
                            {
                                // The value is read in hundredths. For example, "002350" becomes
                                // 2350 / 100.0 = 23.5.
                                Focuser.currTemp = System.Convert.ToInt32(str) / 100.0;
                                currtemp.Text = System.Convert.ToString(Focuser.currTemp);
                            }
                            //get Maxstep
                            serialPort1.ClearBuffers();
                            Command = ":L000000#";
                            serialPort1.Transmit(Command);
                            Thread.Sleep(400);
                            receivedData = serialPort1.Receive();
                            if (receivedData.Length == 9)
                            {
                                len = receivedData.Length;
                                // len - 4 is 5, so this reads the same five digit positions as the
                                // position reply.
                                Focuser.maxStep = System.Convert.ToInt32(receivedData.Substring(3, len - 4));
                            }
                            //get hung state
                            serialPort1.ClearBuffers();
                            Command = ":F000002#";
                            serialPort1.Transmit(Command);
                            Thread.Sleep(400);
                            receivedData = serialPort1.Receive();
                            if (receivedData.Length == 9)
                            {
                                len = receivedData.Length;
                                int ss = System.Convert.ToInt32(receivedData.Substring(3, len - 4));
                                // Here 0 maps to true and 1 to false, the opposite of the reverse
                                // flag below. Any other value leaves motorhangupState unchanged.
                                if (ss == 0)
                                {
                                    Focuser.motorhangupState = true;
                                }
                                if (ss == 1)
                                {
                                    Focuser.motorhangupState = false;
                                }
                            }
                            //get reverse state
                            serialPort1.ClearBuffers(); 
                            Command = ":R000002#";
                            serialPort1.Transmit(Command);
                            Thread.Sleep(400);
                            receivedData = serialPort1.Receive();
                            if (receivedData.Length == 9)
                            {
                                len = receivedData.Length;
                                int ss = System.Convert.ToInt32(receivedData.Substring(3,  len - 4));
                                // 0 clears motorreverseState and 1 sets it; any other value leaves
                                // it unchanged.
                                if (ss == 0)
                                {
                                    Focuser.motorreverseState = false;
                                }
                                if (ss == 1)
                                {
                                    Focuser.motorreverseState = true;
                                }
                            }
                            //get motorspeed
                            serialPort1.ClearBuffers();
                            Command = ":Z000000#";
                            serialPort1.Transmit(Command);
                            Thread.Sleep(400);
                            receivedData = serialPort1.Receive();
                            if (receivedData.Length == 9)
                            {
                                len = receivedData.Length;
                                Focuser.mymotorspeed = System.Convert.ToInt32(receivedData.Substring(3, len - 4));
                            }
                            serialPort1.ClearBuffers();
                            Command = ":B000000#";
                            serialPort1.Transmit(Command);
                            Thread.Sleep(400);
                            receivedData = serialPort1.Receive();
                            // This reply is twice the usual frame: an 18-character string with a
                            // first half read from indices 3 to 7 and a second half from indices
                            // 12 to 16.
                            if (receivedData.Length == 18)
                            {
                                len = receivedData.Length;
                                // The first half is used only if index 3 is the digit 1. Index 4
                                // is its on/off flag and indices 5 to 7 hold a three-digit amount.
                                // For example, characters "11025" at indices 3 to 7 give
                                // backinState true and mybackin 25.
                                if (System.Convert.ToInt32(receivedData.Substring(3, 1)) == 1)
                                {
                                    if (System.Convert.ToInt32(receivedData.Substring(4, 1)) == 1)
                                    {
                                        Focuser.backinState = true;
                                    }
                                    else
                                    {
                                        Focuser.backinState = false;
                                    }
                                    Focuser.mybackin = System.Convert.ToInt32(receivedData.Substring(5, 3));
                                }
                                // The second half is used only when index 12 is the digit 2. Index
                                // 13 and indices 14 to 16 feed backoutState and mybackout in the
                                // same way.
                                if (System.Convert.ToInt32(receivedData.Substring(12, 1)) == 2)
                                {
                                    if (System.Convert.ToInt32(receivedData.Substring(13, 1)) == 1)
                                    {
                                        Focuser.backoutState = true;
                                    }
                                    else
                                    {
                                        Focuser.backoutState = false;
                                    }
                                    Focuser.mybackout = System.Convert.ToInt32(receivedData.Substring(14, 3));
                                }
                            }
            Thread.Sleep(400);
            // The green image and the disabled Btnopen mark the link as open; Btnclose_Click
            // reverses both.
            pictureBox1.Image = Properties.Resources.green;
            Btnopen.Enabled = false;
        }
        /// <summary>
        /// Runs whenever the form closes, whether through OK, Cancel, Exit or the window frame, so
        /// the port is released and the profile written on every path.
        /// </summary>
        private void Setupfrm_FormClosing(object sender, FormClosingEventArgs e)
        {
            serialPort1.Connected = false;
            Focuser.WriteProfile(); // Persist device configuration values to the ASCOM Profile store

        }

        /// <summary>
        /// With an empty port box nothing is stored here. The designer gives cmdOK a DialogResult
        /// of OK, so a modal dialog still closes, and the closing handler then writes the profile.
        /// </summary>
        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // Update the state variables with results from the dialogue
            if (comboBoxComPort.Text.Trim() != "")
            {
                Focuser.comPort = (string)comboBoxComPort.SelectedItem;
                Focuser.tl.Enabled = chkTrace.Checked;
                Focuser.traceState = chkTrace.Checked;
                serialPort1.Connected = false;
                Focuser.WriteProfile(); // Persist device configuration values to the ASCOM Profile store
            }

        }



        /// <summary>
        /// Disconnects first; Close then triggers the closing handler, which writes the profile
        /// even on Cancel.
        /// </summary>
        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            serialPort1.Connected = false;
            Close();
        }

        /// <summary>
        /// Opens the standards site in the default browser. A Win32Exception is reported only for
        /// the one error code tested, and other Win32 failures pass without a message.
        /// </summary>
        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            try
            {
                System.Diagnostics.Process.Start("http://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                MessageBox.Show(other.Message);
            }
        }

        /// <summary>
        /// Setting chkTrace.Checked fires chkTrace_CheckedChanged only when the value changes from
        /// the designer's unchecked state. So a saved true is copied to t2 and traceState, while a
        /// saved false leaves t2 enabled as the constructor set it.
        /// </summary>
        private void InitUI()
        {
            chkTrace.Checked = Focuser.tl.Enabled;
            // set the list of com ports to those that are currently available
            comboBoxComPort.Items.Clear();
            comboBoxComPort.Items.AddRange(System.IO.Ports.SerialPort.GetPortNames());      // use System.IO because it's static
            // select the current port if possible
            if (comboBoxComPort.Items.Contains(Focuser.comPort))
            {
                comboBoxComPort.SelectedItem = Focuser.comPort;
            }
            // Index 0 is "30000", the first item the designer adds. Selecting it fires
            // zeroposition_SelectedIndexChanged.
            zeroposition.SelectedIndex = 0;
        }

        /// <summary>
        /// Opens the port stored in Focuser.comPort, which changes whenever a combo box entry is
        /// selected, and repeats the get_init query sequence with a 400 ms receive timeout. Any
        /// exception, including a parse failure partway through, disconnects and shows the message.
        /// Fields read before the failure keep their new values.
        /// </summary>
        private void Btnopen_Click(object sender, EventArgs e)
        {
            // An open link is refused with a message rather than reopened.
            if (serialPort1.Connected)
            {
                if (checklang.Checked)
                {
                    System.Windows.Forms.MessageBox.Show(" ͨ通信端口已经打开");
                    return;
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show(" Comm Port has Connected");
                    return;
                }
            }
            try
            {
                serialPort1.PortName = Focuser.comPort;
                serialPort1.Speed = SerialSpeed.ps9600;
                serialPort1.Parity = SerialParity.None;
                serialPort1.DataBits = 8;
                serialPort1.StopBits = SerialStopBits.One;
                serialPort1.ReceiveTimeoutMs = 400;
                serialPort1.Connected = true;

                serialPort1.ClearBuffers();
                string receivedData;
                string Command;
                int len;

                Command = ":S000000#";	// first open focuser and get the position.
                serialPort1.ClearBuffers();
                serialPort1.Transmit(Command);
                Thread.Sleep(400);
                receivedData = serialPort1.Receive();
                if (receivedData.Length == 9)
                {
                    Focuser.absolutePos = System.Convert.ToInt32(receivedData.Substring(3, 5));
                    // Unlike get_init, this shows the raw five characters, so leading zeros stay:
                    // "01234" displays as 01234, not 1234.
                    currposition.Text = receivedData.Substring(3, 5);
                }
                //get version
                serialPort1.ClearBuffers();
                Command = ":V000000#";
                serialPort1.Transmit(Command);
                Thread.Sleep(400);
                receivedData = serialPort1.Receive();
                if (receivedData.Length == 9)
                {
                    len = receivedData.Length;
                    Focuser.firmwareVer = receivedData.Substring(2, len - 3);
                    Version.Text = Focuser.firmwareVer;
                }
                //get Temp
                serialPort1.ClearBuffers();
                Command = ":T000000#";
                serialPort1.Transmit(Command);
                Thread.Sleep(400);
                receivedData = serialPort1.Receive();
                string str ="";
                if (receivedData.Length == 9)
                {
                    len = receivedData.Length;
                    str = receivedData.Substring(2, len - 3);
                }
                if (str.Length == 6)
                {
                    Focuser.currTemp = System.Convert.ToInt32(str) / 100.0;
                    currtemp.Text = System.Convert.ToString(Focuser.currTemp);
                }
                //get Maxstep
                serialPort1.ClearBuffers();
                Command = ":L000000#";
                serialPort1.Transmit(Command);
                Thread.Sleep(400);
                receivedData = serialPort1.Receive();
                if (receivedData.Length == 9)
                {
                    len = receivedData.Length;
                    Focuser.maxStep = System.Convert.ToInt32(receivedData.Substring(3, len- 4));
                }
                //get hung state
                serialPort1.ClearBuffers();
                Command = ":F000002#";
                serialPort1.Transmit(Command);
                Thread.Sleep(400);
                receivedData = serialPort1.Receive();
                if (receivedData.Length == 9)
                {
                    len = receivedData.Length;
                    int ss = System.Convert.ToInt32(receivedData.Substring(3, len - 4));
                    if (ss == 0)
                    {
                        Focuser.motorhangupState = true;
                    }
                    if (ss == 1)
                    {
                        Focuser.motorhangupState = false;
                    }
                }
                //get reverse state
                serialPort1.ClearBuffers();
                Command = ":R000002#";
                serialPort1.Transmit(Command);
                Thread.Sleep(400);
                receivedData = serialPort1.Receive();
                if (receivedData.Length == 9)
                {
                    len = receivedData.Length;
                    int ss = System.Convert.ToInt32(receivedData.Substring(3, len - 4));
                    if (ss == 0)
                    {
                        Focuser.motorreverseState = false;
                    }
                    if (ss == 1)
                    {
                        Focuser.motorreverseState = true;
                    }
                }
                //get motorspeed
                serialPort1.ClearBuffers();
                Command = ":Z000000#";
                serialPort1.Transmit(Command);
                Thread.Sleep(400);
                receivedData = serialPort1.Receive();
                if (receivedData.Length == 9)
                {
                    len = receivedData.Length;
                    Focuser.mymotorspeed = System.Convert.ToInt32(receivedData.Substring(3, len - 4));
                }
                serialPort1.ClearBuffers();
                Command = ":B000000#";
                serialPort1.Transmit(Command);
                Thread.Sleep(400);
                receivedData = serialPort1.Receive();
                if (receivedData.Length == 18)
                {
                    len = receivedData.Length;
                    if (System.Convert.ToInt32(receivedData.Substring(3, 1)) == 1)
                    {
                        if (System.Convert.ToInt32(receivedData.Substring(4, 1)) == 1)
                        {
                            Focuser.backinState = true;
                        }
                        else
                        {
                            Focuser.backinState = false;
                        }
                        Focuser.mybackin = System.Convert.ToInt32(receivedData.Substring(5, 3));
                    }
                    if (System.Convert.ToInt32(receivedData.Substring(12, 1)) == 2)
                    {
                        if (System.Convert.ToInt32(receivedData.Substring(13, 1)) == 1)
                        {
                            Focuser.backoutState = true;
                        }
                        else
                        {
                            Focuser.backoutState = false;
                        }
                        Focuser.mybackout = System.Convert.ToInt32(receivedData.Substring(14, 3));
                    }
                }

                // Reached only when every query either succeeded or was skipped for length; a
                // thrown parse error jumps past this and leaves the red image.
                Btnopen.Enabled = false;
                pictureBox1.Image = Properties.Resources.green;
            }
            catch (Exception Ex)
            {
                serialPort1.Connected = false;
                if (checklang.Checked)
                {
                    System.Windows.Forms.MessageBox.Show(" ͨ端口打开异常，请选择正确端口然后再打开" + Ex.Message);
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show(Ex.Message);
                }
            }
        }

        /// <summary>
        /// The second assignment replaces the first, so Focuser.comPort ends up as the box's text.
        /// </summary>
        private void comboBoxComPort_SelectedIndexChanged(object sender, EventArgs e)
        {
            Focuser.comPort = (string)comboBoxComPort.SelectedItem;
            Focuser.comPort = comboBoxComPort.Text;
        }

        /// <summary>
        /// Shows a fixed notice in whichever language checklang currently selects.
        /// </summary>
        private void aboutToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (checklang.Checked)
            {
                System.Windows.Forms.MessageBox.Show(" ͨTELVETRO Hercules 电调ASCOM驱动,欢迎使用，By Alex Morgan.  Copyrights 2019 " + Environment.NewLine +
                                                                Environment.NewLine +
                                                                "修改参数后，建议点击保存EPROM.");
            }
            else
            {
                System.Windows.Forms.MessageBox.Show(" ͨTELVETRO Hercules Focuser ASCOM Driver,Written By Alex Morgan.  Copyrights 2019 " + Environment.NewLine +
                                                                Environment.NewLine +
                                                                "After Setup，please click button save EPROM.");
            }

        }

        private void exitToolStripMenuItem_Click(object sender, EventArgs e)
        {
            serialPort1.Connected = false;
            Close();
        }

        /// <summary>
        /// Does not write the profile; only the OK and closing handlers do.
        /// </summary>
        private void Btnclose_Click(object sender, EventArgs e)
        {
                serialPort1.Connected = false;
                pictureBox1.Image = Properties.Resources.red;
                Btnopen.Enabled = true;
        }

        /// <summary>
        /// Sends the entered number as the new position. The number is padded to five digits to
        /// fill the 9-character frame. 1 gives ":S000001#" and 30000 gives ":S030000#". Text that
        /// is not a number, or a value outside 0 to 99999, is not sent.
        /// </summary>
        private void buttonzero_Click(object sender, EventArgs e)
        {
            if (!serialPort1.Connected)
            {
                if (checklang.Checked)
                {
                    System.Windows.Forms.MessageBox.Show(" ͨ通信端口没有打开 ");
                    return;
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Please Connect Comm Port First");
                    return;
                }
            }
            // The buffers are cleared even when the input below is then rejected without a
            // message.
            serialPort1.ClearBuffers();
            string positionText = zeroposition.Text.Trim();
            int steps;
            if (!int.TryParse(positionText, out steps) || steps < 0 || steps > 99999)
                return;
            string paddedSteps = string.Format("{0:00000}", steps);
            string command = ":S0" + paddedSteps + "#";
            serialPort1.Transmit(command);
            // The box shows the trimmed text as typed, while the field gets the parsed number, so
            // "00001" displays 00001 but stores 1. No reply is read, and the 200 ms pause only
            // delays the return.
            currposition.Text = positionText;
            Focuser.absolutePos = steps;
            System.Threading.Thread.Sleep(200);
        }

        /// <summary>
        /// The advanced form opens modally and only while the link is open. The buffers are cleared
        /// first, so it does not start with a leftover reply.
        /// </summary>
        private void advancedToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (serialPort1.Connected)
            {
                serialPort1.ClearBuffers();
                advancedsetup frmad = new advancedsetup();
                frmad.ShowDialog();
            }
            else
            {
                if (checklang.Checked)
                {
                    System.Windows.Forms.MessageBox.Show(" ͨ通信端口没有打开 ");
                    return;
                }
                else
                {
                    System.Windows.Forms.MessageBox.Show("Please Connect Comm Port First");
                    return;
                }
            }
        }

        /// <summary>
        /// Keeps the driver logger, its saved trace flag and this form's own logger in step.
        /// </summary>
        private void chkTrace_CheckedChanged(object sender, EventArgs e)
        {
            Focuser.tl.Enabled = chkTrace.Checked;
            Focuser.traceState = chkTrace.Checked;
            t2.Enabled = chkTrace.Checked;
        }

        private void zeroposition_SelectedIndexChanged(object sender, EventArgs e)
        {

        }

        private void helpToolStripMenuItem_Click(object sender, EventArgs e)
        {

        }
        /// <summary>
        /// Relabels the controls at once. The constructor also relies on this handler when it loads
        /// the saved language into the box.
        /// </summary>
        private void checklang_CheckedChanged(object sender, EventArgs e)
        {
            if (checklang.Checked)
            {
                checklang.Text = "中文";
                enablechn();
                Focuser.languagechn = true;
            }
            else
            {
                checklang.Text = "EN";
                enableen();
                Focuser.languagechn = false;
            }
        }

        /// <summary>
        /// Releases the designer components. The static serial object is not touched here, so the
        /// close handlers are what disconnect it.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Designer layout. The default texts are Chinese and checklang starts checked, which is
        /// why the constructor's language step must run after this method. zeroposition offers
        /// "30000" and "1", and About sits under the Help menu. cmdOK and cmdCancel carry
        /// DialogResult values that close a modal dialog.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(SetupDialogForm));
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.picASCOM = new System.Windows.Forms.PictureBox();
            this.label2 = new System.Windows.Forms.Label();
            this.chkTrace = new System.Windows.Forms.CheckBox();
            this.comboBoxComPort = new System.Windows.Forms.ComboBox();
            this.Btnopen = new System.Windows.Forms.Button();
            this.Btnclose = new System.Windows.Forms.Button();
            this.label1 = new System.Windows.Forms.Label();
            this.currposition = new System.Windows.Forms.TextBox();
            this.lcurrtemp = new System.Windows.Forms.Label();
            this.currtemp = new System.Windows.Forms.TextBox();
            this.lVersion = new System.Windows.Forms.Label();
            this.Version = new System.Windows.Forms.TextBox();
            this.menuStrip1 = new System.Windows.Forms.MenuStrip();
            this.advancedToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.helpToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.aboutToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.exitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.buttonzero = new System.Windows.Forms.Button();
            this.zeroposition = new System.Windows.Forms.ComboBox();
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.checklang = new System.Windows.Forms.CheckBox();
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).BeginInit();
            this.menuStrip1.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // cmdOK
            // 
            this.cmdOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(189, 155);
            this.cmdOK.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new System.Drawing.Size(79, 28);
            this.cmdOK.TabIndex = 0;
            this.cmdOK.Text = "确定";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            // 
            // cmdCancel
            // 
            this.cmdCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(189, 213);
            this.cmdCancel.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new System.Drawing.Size(79, 29);
            this.cmdCancel.TabIndex = 1;
            this.cmdCancel.Text = "取消";
            this.cmdCancel.UseVisualStyleBackColor = true;
            this.cmdCancel.Click += new System.EventHandler(this.cmdCancel_Click);
            // 
            // picASCOM
            // 
            this.picASCOM.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.picASCOM.Cursor = System.Windows.Forms.Cursors.Hand;
            this.picASCOM.Image = Properties.Resources.ASCOM;
            this.picASCOM.Location = new System.Drawing.Point(204, 86);
            this.picASCOM.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.picASCOM.Name = "picASCOM";
            this.picASCOM.Size = new System.Drawing.Size(48, 46);
            this.picASCOM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.picASCOM.TabIndex = 3;
            this.picASCOM.TabStop = false;
            this.picASCOM.Click += new System.EventHandler(this.BrowseToAscom);
            this.picASCOM.DoubleClick += new System.EventHandler(this.BrowseToAscom);
            // 
            // label2
            // 
            this.label2.AutoSize = true;
            this.label2.Location = new System.Drawing.Point(8, 84);
            this.label2.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(67, 15);
            this.label2.TabIndex = 5;
            this.label2.Text = "通信端口";
            // 
            // chkTrace
            // 
            this.chkTrace.AutoSize = true;
            this.chkTrace.Location = new System.Drawing.Point(11, 258);
            this.chkTrace.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.chkTrace.Name = "chkTrace";
            this.chkTrace.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.chkTrace.Size = new System.Drawing.Size(89, 19);
            this.chkTrace.TabIndex = 6;
            this.chkTrace.Text = "记录日志";
            this.chkTrace.UseVisualStyleBackColor = true;
            this.chkTrace.CheckedChanged += new System.EventHandler(this.chkTrace_CheckedChanged);
            // 
            // comboBoxComPort
            // 
            this.comboBoxComPort.FormattingEnabled = true;
            this.comboBoxComPort.Location = new System.Drawing.Point(97, 80);
            this.comboBoxComPort.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.comboBoxComPort.Name = "comboBoxComPort";
            this.comboBoxComPort.Size = new System.Drawing.Size(74, 23);
            this.comboBoxComPort.TabIndex = 7;
            this.comboBoxComPort.SelectedIndexChanged += new System.EventHandler(this.comboBoxComPort_SelectedIndexChanged);
            // 
            // Btnopen
            // 
            this.Btnopen.Location = new System.Drawing.Point(10, 45);
            this.Btnopen.Name = "Btnopen";
            this.Btnopen.Size = new System.Drawing.Size(109, 23);
            this.Btnopen.TabIndex = 8;
            this.Btnopen.Text = "打开端口";
            this.Btnopen.UseVisualStyleBackColor = true;
            this.Btnopen.Click += new System.EventHandler(this.Btnopen_Click);
            // 
            // Btnclose
            // 
            this.Btnclose.Location = new System.Drawing.Point(160, 44);
            this.Btnclose.Name = "Btnclose";
            this.Btnclose.Size = new System.Drawing.Size(110, 23);
            this.Btnclose.TabIndex = 9;
            this.Btnclose.Text = "关闭端口";
            this.Btnclose.UseVisualStyleBackColor = true;
            this.Btnclose.Click += new System.EventHandler(this.Btnclose_Click);
            // 
            // label1
            // 
            this.label1.AutoSize = true;
            this.label1.Location = new System.Drawing.Point(8, 117);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(67, 15);
            this.label1.TabIndex = 10;
            this.label1.Text = "当前位置";
            // 
            // currposition
            // 
            this.currposition.Location = new System.Drawing.Point(97, 113);
            this.currposition.Name = "currposition";
            this.currposition.Size = new System.Drawing.Size(74, 25);
            this.currposition.TabIndex = 11;
            this.currposition.Text = "0";
            this.currposition.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // lcurrtemp
            // 
            this.lcurrtemp.AutoSize = true;
            this.lcurrtemp.Location = new System.Drawing.Point(8, 155);
            this.lcurrtemp.Name = "lcurrtemp";
            this.lcurrtemp.Size = new System.Drawing.Size(67, 15);
            this.lcurrtemp.TabIndex = 12;
            this.lcurrtemp.Text = "当前温度";
            // 
            // currtemp
            // 
            this.currtemp.Location = new System.Drawing.Point(97, 149);
            this.currtemp.Name = "currtemp";
            this.currtemp.Size = new System.Drawing.Size(74, 25);
            this.currtemp.TabIndex = 13;
            this.currtemp.Text = "0";
            this.currtemp.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // lVersion
            // 
            this.lVersion.AutoSize = true;
            this.lVersion.Location = new System.Drawing.Point(8, 190);
            this.lVersion.Name = "lVersion";
            this.lVersion.Size = new System.Drawing.Size(67, 15);
            this.lVersion.TabIndex = 14;
            this.lVersion.Text = "固件版本";
            // 
            // Version
            // 
            this.Version.Location = new System.Drawing.Point(97, 184);
            this.Version.Name = "Version";
            this.Version.Size = new System.Drawing.Size(74, 25);
            this.Version.TabIndex = 15;
            this.Version.Text = "0";
            this.Version.TextAlign = System.Windows.Forms.HorizontalAlignment.Center;
            // 
            // menuStrip1
            // 
            this.menuStrip1.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.menuStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.advancedToolStripMenuItem,
            this.helpToolStripMenuItem,
            this.exitToolStripMenuItem});
            this.menuStrip1.Location = new System.Drawing.Point(0, 0);
            this.menuStrip1.Name = "menuStrip1";
            this.menuStrip1.Padding = new System.Windows.Forms.Padding(8, 2, 0, 2);
            this.menuStrip1.Size = new System.Drawing.Size(276, 28);
            this.menuStrip1.TabIndex = 41;
            this.menuStrip1.Text = "menuStrip1";
            // 
            // advancedToolStripMenuItem
            // 
            this.advancedToolStripMenuItem.Name = "advancedToolStripMenuItem";
            this.advancedToolStripMenuItem.Size = new System.Drawing.Size(94, 24);
            this.advancedToolStripMenuItem.Text = "Advanced";
            this.advancedToolStripMenuItem.Click += new System.EventHandler(this.advancedToolStripMenuItem_Click);
            // 
            // helpToolStripMenuItem
            // 
            this.helpToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.aboutToolStripMenuItem});
            this.helpToolStripMenuItem.Name = "helpToolStripMenuItem";
            this.helpToolStripMenuItem.Size = new System.Drawing.Size(56, 24);
            this.helpToolStripMenuItem.Text = "Help";
            this.helpToolStripMenuItem.Click += new System.EventHandler(this.helpToolStripMenuItem_Click);
            // 
            // aboutToolStripMenuItem
            // 
            this.aboutToolStripMenuItem.Name = "aboutToolStripMenuItem";
            this.aboutToolStripMenuItem.Size = new System.Drawing.Size(130, 26);
            this.aboutToolStripMenuItem.Text = "About";
            this.aboutToolStripMenuItem.Click += new System.EventHandler(this.aboutToolStripMenuItem_Click);
            // 
            // exitToolStripMenuItem
            // 
            this.exitToolStripMenuItem.Name = "exitToolStripMenuItem";
            this.exitToolStripMenuItem.Size = new System.Drawing.Size(47, 24);
            this.exitToolStripMenuItem.Text = "Exit";
            this.exitToolStripMenuItem.Click += new System.EventHandler(this.exitToolStripMenuItem_Click);
            // 
            // buttonzero
            // 
            this.buttonzero.ForeColor = System.Drawing.Color.Black;
            this.buttonzero.Location = new System.Drawing.Point(3, 217);
            this.buttonzero.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.buttonzero.Name = "buttonzero";
            this.buttonzero.Size = new System.Drawing.Size(88, 29);
            this.buttonzero.TabIndex = 43;
            this.buttonzero.Text = "零位设置";
            this.buttonzero.UseVisualStyleBackColor = true;
            this.buttonzero.Click += new System.EventHandler(this.buttonzero_Click);
            // 
            // zeroposition
            // 
            this.zeroposition.FormattingEnabled = true;
            this.zeroposition.Items.AddRange(new object[] {
            "30000",
            "1"});
            this.zeroposition.Location = new System.Drawing.Point(97, 220);
            this.zeroposition.Margin = new System.Windows.Forms.Padding(3, 2, 3, 2);
            this.zeroposition.Name = "zeroposition";
            this.zeroposition.Size = new System.Drawing.Size(74, 23);
            this.zeroposition.TabIndex = 42;
            this.zeroposition.SelectedIndexChanged += new System.EventHandler(this.zeroposition_SelectedIndexChanged);
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = Properties.Resources.red;
            this.pictureBox1.Location = new System.Drawing.Point(127, 44);
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.Size = new System.Drawing.Size(25, 24);
            this.pictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.pictureBox1.TabIndex = 44;
            this.pictureBox1.TabStop = false;
            // 
            // checklang
            // 
            this.checklang.AutoSize = true;
            this.checklang.Checked = true;
            this.checklang.CheckState = System.Windows.Forms.CheckState.Checked;
            this.checklang.Location = new System.Drawing.Point(189, 258);
            this.checklang.Name = "checklang";
            this.checklang.RightToLeft = System.Windows.Forms.RightToLeft.Yes;
            this.checklang.Size = new System.Drawing.Size(59, 19);
            this.checklang.TabIndex = 45;
            this.checklang.Text = "中文";
            this.checklang.TextImageRelation = System.Windows.Forms.TextImageRelation.TextAboveImage;
            this.checklang.UseVisualStyleBackColor = true;
            this.checklang.CheckedChanged += new System.EventHandler(this.checklang_CheckedChanged);
            // 
            // SetupDialogForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 15F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.Maroon;
            this.ClientSize = new System.Drawing.Size(276, 295);
            this.Controls.Add(this.checklang);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.buttonzero);
            this.Controls.Add(this.zeroposition);
            this.Controls.Add(this.menuStrip1);
            this.Controls.Add(this.Version);
            this.Controls.Add(this.lVersion);
            this.Controls.Add(this.currtemp);
            this.Controls.Add(this.lcurrtemp);
            this.Controls.Add(this.currposition);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.Btnclose);
            this.Controls.Add(this.Btnopen);
            this.Controls.Add(this.comboBoxComPort);
            this.Controls.Add(this.chkTrace);
            this.Controls.Add(this.label2);
            this.Controls.Add(this.picASCOM);
            this.Controls.Add(this.cmdCancel);
            this.Controls.Add(this.cmdOK);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.Margin = new System.Windows.Forms.Padding(4, 3, 4, 3);
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetupDialogForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Hercules 电调设置程序";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.Setupfrm_FormClosing);
            ((System.ComponentModel.ISupportInitialize)(this.picASCOM)).EndInit();
            this.menuStrip1.ResumeLayout(false);
            this.menuStrip1.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
