/*
 * Serves as the control window of a serial focuser driver, and shares the device state it reads
 * with the ASCOM Focuser class through static fields. Commands go out as text frames of the form
 * ":<letter><value>#" through one static SerialPort. Replies are read line by line on a background
 * thread, parsed into position, temperature, humidity, moving state, limits, version and serial
 * number, and copied into Focuser. A 50 ms timer running on the form's thread polls the device,
 * repaints only after a new status reply, turns held-button flags into move and stop commands, and
 * keeps asking for the version until one arrives. The Load handler must run first, because it
 * opens the port, starts the timer and reader thread and sends the first queries.
 */
using ASCOM.SytedorFocuser_v1;
using ASCOM.SytedorFocuser_v1.Focuser;
using ASCOM.LocalServer;
using System;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.IO;
using System.IO.Ports;
using System.Threading;
using System.Threading.Tasks;
using System.Timers;
using System.Windows.Forms;

namespace ASCOM.SytedorFD_v2
{
    /// <summary>
    /// A borderless window whose static members can be called without an instance; the instance
    /// members drive the controls, the timer and the reader thread.
    /// </summary>
    public class CtrlPad : Form
    {
        /// <summary>
        /// The key name for the serial port setting in the driver profile.
        /// </summary>
        internal const string comPortProfileName = "COM Port";

        /// <summary>
        /// The port name opened in CtrlPad_Load; it must be set before the form loads, or Open
        /// fails and the serial error path runs.
        /// </summary>
        public static string COM_name;
        /// <summary>
        /// Every outgoing command goes through this port. The timer sets it to null after repeated
        /// silence, and from then on SendMessage drops commands and the reader loop ends.
        /// </summary>
        private static SerialPort sharedSerial = new SerialPort();
        public static SerialPort SharedSerial
        {
            get { return sharedSerial; }
            set { sharedSerial = value; }
        }
        /// <summary>
        /// The target the user last confirmed in btn_target_go_Click.
        /// </summary>
        private long GotoPos;
        public static double FD_MvSpeed = 100000;
        public static SerialPort mySerial = new SerialPort();
        public static string Tele_Serial = "";
        public static string version = "";
        public static string Device_ID = "";
        public static string Device_Return;
        private static bool version_update = false;
        private static bool subFm_Open = false;
        private static bool dir_invert = false;
        public static string Product_Type = "";
        /// <summary>
        /// The latest reported position, filled by both the 'I' and the 'G' replies.
        /// </summary>
        public static long FD_pos = 0;
        public static long rece_num = 0;
        /// <summary>
        /// The default limits of ±999999 stay in place until a status reply with six fields reports
        /// real ones.
        /// </summary>
        public static long Limit_pos = 999999;
        public static long Limit_neg = -999999;
        /// <summary>
        /// preIsMoving holds the value from the previous status reply, so update_info can see the
        /// step from moving to stopped.
        /// </summary>
        public static bool IsMoving = false;
        public static bool preIsMoving = false;
        /// <summary>
        /// The reader flips infoStat on every full status reply; the timer repaints only when it
        /// differs from preinfoStat, then copies it over.
        /// </summary>
        public static bool infoStat = true;
        public static bool preinfoStat = false;
        /// <summary>
        /// The position the form shows, copied from FD_pos on each repaint; the limit buttons check
        /// against this copy, which starts at 666 until the first repaint.
        /// </summary>
        private long FD_position = 666;
        /// <summary>
        /// These start values are shown until the first status reply replaces them.
        /// </summary>
        private double temperature = 27.3;
        private double humidity = 30;

        /// <summary>
        /// Set once the missing-version or incompatible-version warning has fired, so it fires only
        /// once.
        /// </summary>
        private bool version_warning;
        /// <summary>
        /// Set when any serial error has been shown; it also makes the reader thread stop on its
        /// next pass.
        /// </summary>
        private bool error_warning;
        /// <summary>
        /// The number of timer ticks since the last full status reply, counted only while the
        /// version is still unknown.
        /// </summary>
        private int no_Return_count;
        /// <summary>
        /// mouseDown and lastLocation let the user drag the borderless window by any panel.
        /// </summary>
        private bool mouseDown;
        private Point lastLocation;

        /// <summary>
        /// The window shown after a serial or version failure; the closing handler closes it.
        /// </summary>
        private ErrorDialog error_dialog = new ErrorDialog();

        /// <summary>
        /// It ticks every 50 ms, and its SynchronizingObject is the form, so Elapsed runs on the
        /// form's thread.
        /// </summary>
        private System.Timers.Timer _TimersTimer;
        /// <summary>
        /// Runs ThreadReadloop, which reads and parses replies away from the form's thread.
        /// </summary>
        private Thread threadSerial;
        /// <summary>
        /// Holds the last line read from the port.
        /// </summary>
        private string recvBuff;

        public static long msg_num;

        public CtrlPad()
        {
            InitializeComponent();

            // The window opens at a fixed screen position of 70,70.
            Location = new Point(70, 70);
        }

        /// <summary>
        /// Writes the raw text to the port. It does nothing when the port is null or closed, so a
        /// command sent without a connection is lost without any error.
        /// </summary>
        public static void SendMessage(string message)
        {
            if (sharedSerial != null)
            {
                if (SharedSerial.IsOpen)
                {
                    SharedSerial.Write(message);
                }
            }
        }

        /// <summary>
        /// SendMessage runs before the first await, so the write has already happened when a caller
        /// discards the returned task. The delay adds a short pause after each write.
        /// </summary>
        public static async Task FD_Command(string Command)
        {
            SendMessage(Command);

            await Task.Delay(1);
        }

        /// <summary>
        /// Like the other wrappers below, this blocks the caller with Task.Run(...).Wait() until
        /// the command is written, then returns an already completed task, so callers may ignore
        /// the result.
        /// </summary>
        public static Task Get_Info()
        {
            Task.Run(async () =>
            {
                await FD_Command(":I#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends the serial-number query ":q#" two times, once blocking and once not awaited.
        /// </summary>
        public static Task Get_Device_ID()
        {
            Task.Run(async () =>
            {
                await FD_Command(":q#");
            }).Wait();

            FD_Command(":q#");

            return Task.CompletedTask;
        }

        public static Task getGeneralInfo()
        {
            Task.Run(async () =>
            {
                await FD_Command(":I#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends ":e#". Emer_Stop below sends the same frame.
        /// </summary>
        public static Task FD_Stop()
        {
            Task.Run(async () =>
            {
                await FD_Command(":e#");
            }).Wait();

            return Task.CompletedTask;
        }

        public static Task Emer_Stop()
        {
            Task.Run(async () =>
            {
                await FD_Command(":e#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends ":N#" to start moving in the inward direction.
        /// </summary>
        public static Task FD_MvIn()
        {
            Task.Run(async () =>
            {
                await FD_Command(":N#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends ":P#". The local copy of FD_MvSpeed is not part of the frame.
        /// </summary>
        public static Task FD_MvOut()
        {
            double velo = FD_MvSpeed;

            Task.Run(async () =>
            {
                await FD_Command(":P#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends two frames in a row: ":L&lt;target&gt;#" and then ":G#". For example, a target of
        /// 1500 gives ":L1500#" followed by ":G#".
        /// </summary>
        public static Task FD_Goto(long target)
        {
            double velo = FD_MvSpeed;

            Task.Run(async () =>
            {
                await FD_Command(":L" + Convert.ToString(target) + "#");
                await FD_Command(":G#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends ":H#". The form asks the user to confirm before calling this.
        /// </summary>
        public static Task Home()
        {

            Task.Run(async () =>
            {
                await FD_Command(":H#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// dir 1 sends ":W&lt;limit&gt;#" for the positive limit and dir 0 sends ":Z&lt;limit&gt;#"
        /// for the negative one; any other dir sends nothing. For example, SetLimit(0, -2000) sends
        /// ":Z-2000#".
        /// </summary>
        public static Task SetLimit(int dir, long limit)
        {
            Task.Run(async () =>
            {
                if (dir == 1)
                {
                    await FD_Command(":W" + Convert.ToString(limit) + "#");
                }

                else if (dir == 0)    //0: negative, 1: positive
                {
                    await FD_Command(":Z" + Convert.ToString(limit) + "#");
                }
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends ":Y&lt;pos&gt;#". The form uses it for user input and to restore the saved
        /// position in Chk_Version.
        /// </summary>
        public static Task SetCurrentPos(long pos)
        {
            Task.Run(async () =>
            {
                await FD_Command(":Y" + pos.ToString() + "#");
            }
            ).Wait();

            return Task.CompletedTask;
        }


        /// <summary>
        /// Sends nothing and returns at once.
        /// </summary>
        public static Task SetCurrent()
        {
            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends the same ":G#" frame that FD_Goto sends after setting the target.
        /// </summary>
        public static Task GetCurrentPos()
        {
            Task.Run(async () =>
            {
                await FD_Command(":G#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends ":T#"; the reader has no case for a 'T' reply, so any answer is dropped.
        /// </summary>
        public static Task GetTargetPos()
        {
            Task.Run(async () =>
            {
                await FD_Command(":T#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends ":V#"; the 'V' reply sets version and runs Chk_Version.
        /// </summary>
        public static Task GetVersion()
        {
            Task.Run(async () =>
            {
                await FD_Command(":V#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Each of these three setters builds ":&lt;letter&gt;&lt;value&gt;#" from a long, for
        /// example setMaxSpeed(800) gives ":S800#".
        /// </summary>
        public static Task setMaxSpeed(long velo)
        {
            Task.Run(async () =>
            {
                await FD_Command(":S" + velo.ToString() + "#");
            }).Wait();

            return Task.CompletedTask;
        }

        public static Task setHoldCurrent(long current)
        {
            Task.Run(async () =>
            {
                await FD_Command(":C" + current.ToString() + "#");
            }).Wait();

            return Task.CompletedTask;
        }

        public static Task setAcceleration(long acceleration)
        {
            Task.Run(async () =>
            {
                await FD_Command(":A" + acceleration.ToString() + "#");
            }).Wait();

            return Task.CompletedTask;        
        }

        public static Task GetTemp()
        {
            Task.Run(async () =>
            {
                await FD_Command(":t#");
            }).Wait();

            return Task.CompletedTask;
        }

        public static Task GetHumidity()
        {
            Task.Run(async () =>
            {
                await FD_Command(":h#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// The invariant culture keeps '.' as the decimal point whatever the system locale, so 12.5
        /// gives ":s12.5#".
        /// </summary>
        public static Task ToSpeedMode(double velo)
        {
            Task.Run(async () =>
            {
                await FD_Command(":s" + velo.ToString(CultureInfo.InvariantCulture) + "#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Sends ":U#" and then ":J#" in that order within one blocking call.
        /// </summary>
        public static Task ClearLimit()
        {
            Task.Run(async () =>
            {
                await FD_Command(":U#");
                await FD_Command(":J#");
            }).Wait();

            return Task.CompletedTask;
        }

        /// <summary>
        /// Runs every 50 ms on the form's thread. It sends a status request, repaints when a new
        /// reply has arrived, handles the held buttons, and keeps asking for the version and serial
        /// number until they are known.
        /// </summary>
        private void _TimersTimer_Elapsed(object sender, ElapsedEventArgs e)
        {
            lbTime.Text = Convert.ToString(DateTime.Now);
            // Shows the connection count reported by Focuser.Connections.
            lbUserNum.Text = "Users: " + Convert.ToString(Focuser.Connections);
            // Not awaited; the ":I#" frame is written at once, and the reader thread fills the
            // fields from the reply.
            FD_Command(":I#"); //request general information from the device

            // A change in infoStat means at least one new status reply has arrived since the last
            // repaint, so labels are rewritten only then.
            if (preinfoStat != infoStat)
            {
                FD_position = FD_pos;
                LabelPositionNum.Text = Convert.ToString(FD_position);
                LabelTempNum.Text = temperature.ToString("f2");
                labelHumidityNum.Text = humidity.ToString("f2");
                // Keeps the clock label right-aligned with a 5-pixel margin, because its width
                // changes with the text.
                lbTime.Left = panelbottom.Width - lbTime.Width - 5;
                // The limit labels belong to the advanced panel, so they are updated only while it
                // is open.
                if (subFm_Open)
                {
                    NumLimitPos.Text = Convert.ToString(Limit_pos);
                    NumLimitNeg.Text = Convert.ToString(Limit_neg);
                }
                preinfoStat = infoStat;
            }

            ChkButton();

            // Until a version reply sets version_update, each tick asks again and counts one more
            // tick without a status reply. A status reply resets the count to 0, so the warning
            // needs more than 10 ticks in a row, about 550 ms, with no reply at all.
            if (!version_update)
            {
                GetVersion();
                if (no_Return_count > 10 && !version_warning)
                {
                    version_warning = true;

                    if (!error_warning)
                    {
                        // Setting the port to null ends the reader loop and makes SendMessage drop
                        // every later command; version_warning keeps this block from running
                        // twice.
                        SharedSerial.Close();
                        SharedSerial = null;
                        error_warning = true;
                        if (MessageBox.Show("Device Error\nPlease disconnect and check your divice.", "Warning", MessageBoxButtons.OK) == DialogResult.OK)
                        {
                            error_dialog.Show();
                        }
                    }
                }
                no_Return_count++;
            }
            // An empty Device_ID means no 'q' reply has been parsed yet, so each tick asks again
            // and hides the label.
            if (Device_ID == "")
            {
                FD_Command(":q#");
                lbID.Visible = false;
            }
            else
            {
                lbID.Text = "Serial No: " + Device_ID;
                lbID.Visible = true;
            }
        }

        private bool __focus_in;
        private bool __focus_out;
        private bool __need_stop;
        /// <summary>
        /// Turns the flags set by the button handlers into commands on the next tick. A pending
        /// stop takes priority over either move, and it clears only its own flag.
        /// </summary>
        private void ChkButton()
        {
            if (__need_stop)
            {
                FD_Stop();
                __need_stop = false;
            }
            else if (__focus_in)
            {
                // The move command is sent two times, with the flag cleared in between.
                FD_MvIn();
                __focus_in = false;
                FD_MvIn();
            }

            else if (__focus_out)
            {
                FD_MvOut();
                __focus_out = false;
                FD_MvOut();
            }
        }

        /// <summary>
        /// Runs when a version reply arrives. The exact v1.3 string enables the limit controls; any
        /// other string starting with the 21-character "Sytedor Focuser Drive" disables them and
        /// restores the saved position; anything else disables the whole form. The form is built
        /// with Opacity 0, so it only becomes visible in the first two branches.
        /// </summary>
        private void Chk_Version()
        {
            // head stays empty for strings shorter than 21 characters, so those fall into the
            // incompatible branch.
            string head = "";
            if (version.Length >= 21)
            {
                head = version.Substring(0, 21);
            }

            if (version == "Sytedor Focuser Drive v1.3")
            {
                // Moves the version label left by its own width.
                LabelVersion.Location = new Point(LabelVersion.Location.X - LabelVersion.Width, LabelVersion.Location.Y);
                numericUpDownLimitPos.Enabled = true;
                numericUpDownLimitNeg.Enabled = true;
                btnSetLimitPos.Enabled = true;
                btnSetLimitNeg.Enabled = true;
                Opacity = 100;

            }

            else if (head == "Sytedor Focuser Drive")
            {
                LabelVersion.Location = new Point(LabelVersion.Location.X - LabelVersion.Width, LabelVersion.Location.Y);
                // For firmware that matches the prefix but is not v1.3, the position saved by
                // update_info after the last move is written back to the device.
                SetCurrentPos(LocalServer.Servers.Properties.Settings.Default.LastPos);     //set last position
                numericUpDownLimitPos.Enabled = false;
                numericUpDownLimitNeg.Enabled = false;
                btnSetLimitPos.Enabled = false;
                btnSetLimitNeg.Enabled = false;
                Opacity = 100;
            }

            else
            {
                version_warning = true;
                if (MessageBox.Show("Driver version incompatible,\n please check your driver version", "Warning", MessageBoxButtons.OK) == DialogResult.OK)
                {
                    SharedSerial.Close();
                    // Ends the reader thread, which waits for this to return; the error window is
                    // shown on the form's thread once this returns, and its timer keeps running.
                    error_warning = true;
                    BeginInvoke((Action)error_dialog.Show);
                    System.Threading.Thread.Sleep(100);
                }
                numericUpDownLimitPos.Enabled = false;
                numericUpDownLimitNeg.Enabled = false;
                btnSetLimitPos.Enabled = false;
                btnSetLimitNeg.Enabled = false;
                Enabled = false;
            }

            // Stops the timer from polling for the version, whichever branch ran.
            version_update = true;
        }

        /// <summary>
        /// Environment.Exit ends the whole process, so nothing after it runs; any exception before
        /// that is shown in a message box.
        /// </summary>
        private void CtrlPad_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                error_dialog.Close();
                error_dialog = null;
                this.Dispose();
                Environment.Exit(0);
            }

            catch (Exception err)
            {
                System.Windows.Forms.MessageBox.Show(err.Message);
            }
        }

        /// <summary>
        /// Order matters here: the port must be open before the timer and reader thread start, and
        /// GetVersion and Get_Device_ID send the first queries once both are running.
        /// </summary>
        private void CtrlPad_Load(object sender, EventArgs e)
        {
            // The window is still at Opacity 0 at this point; Chk_Version raises it once a
            // matching version is read.
            Show();

            //open serial port
            try
            {
                // Switching TopMost off, on and off again brings the window to the front without
                // leaving it pinned above others.
                TopMost = false;
                TopMost = true;
                Thread.Sleep(100);
                TopMost = false;
                // The port name comes from COM_name and the speed is 2,000,000 baud; both must
                // match the device.
                SharedSerial.PortName = COM_name;
                SharedSerial.BaudRate = 2000000;
                SharedSerial.Open();
            }
            catch (Exception)
            {
                // error_warning makes sure the user sees only one serial error, even though a
                // failed Open reaches both this catch and the IsOpen check below.
                if (!error_warning)
                {
                    error_warning = true;
                    if (MessageBox.Show("Serial Error", "Exception", MessageBoxButtons.OK) == DialogResult.OK)
                    {                        
                        SharedSerial.Close(); //close serial port
                        
                        error_dialog.Show();
                    }
                }
            }
            // This also covers the case where Open returned but the port did not open.
            if (!SharedSerial.IsOpen)
            {
                if (!error_warning)
                {
                    error_warning = true;
                    if (MessageBox.Show("Serial Error", "Exception", MessageBoxButtons.OK) == DialogResult.OK)
                    {
                        SharedSerial.Close(); //close serial port
                       
                        error_dialog.Show();
                    }
                }
            }

            // Narrows the window to a fixed fraction of its designed width, keeping the height.
            Size = new Size((int)(0.5133689839572193 * Size.Width), Size.Height);

            _TimersTimer = new System.Timers.Timer();
            this._TimersTimer.Interval = 50;
            this._TimersTimer.Elapsed += new System.Timers.ElapsedEventHandler(this._TimersTimer_Elapsed);
            _TimersTimer.Start();
            // With the form as SynchronizingObject, each Elapsed call is marshalled to the form's
            // thread, which is what allows the handler to touch the labels.
            _TimersTimer.SynchronizingObject = this;

            // The reader runs on its own thread, so a blocking ReadLine does not freeze the
            // window.
            threadSerial = new Thread(ThreadReadloop);
            threadSerial.Start();

            GetVersion();
            Get_Device_ID();

            TopMost = false;
            TopMost = true;
            Thread.Sleep(100);
            TopMost = false;

            pictureBoxASCOM.SizeMode = PictureBoxSizeMode.StretchImage;
            // Both logos are loaded from image files next to the executable; Image.FromFile throws
            // if a file is missing.
            pictureBoxASCOM.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) + "/ASCOM.png");
            pictureBoxSytedor.SizeMode = PictureBoxSizeMode.StretchImage;
            pictureBoxSytedor.Image = Image.FromFile(Path.GetDirectoryName(Application.ExecutablePath) + "/SytedorLogo.png");
        }

        /// <summary>
        /// Polls the port about once a millisecond while at least one Focuser connection exists and
        /// the port is not null, and aborts the thread when a serial error is flagged or the loop
        /// condition fails.
        /// </summary>
        private void ThreadReadloop()
        {
            while (Focuser.Connections >= 1 && SharedSerial != null)
            {
                if (error_warning)
                {
                    Thread.CurrentThread.Abort();
                }
                threadReadSerial();
                System.Threading.Thread.Sleep(1);
            }
            Thread.CurrentThread.Abort();
        }

        /// <summary>
        /// Reads one line and parses the last ":...#" frame in it. The field after ':' chooses the
        /// handler: 'I' status, 'G' position, 'V' version, 'q' serial number. Any parse error is
        /// swallowed, and the line is dropped.
        /// </summary>
        private void threadReadSerial()
        {
            int FD_Num_Head;
            int FD_Num_Tail;
            int count = 0;
            string FD_Num = "";
            if (SharedSerial.IsOpen)
            {
                // Nothing is read unless bytes are already waiting, so an idle port costs only the
                // loop's sleep.
                if (SharedSerial.BytesToRead > 0)
                {
                    try
                    {
                        // ReadLine blocks until a full line arrives and strips the line ending;
                        // any text before the last ':' or after the last '#' is ignored.
                        recvBuff = SharedSerial.ReadLine();
                        // Taking the last ':' and the last '#' means that if two frames share a
                        // line, only the final one is parsed.
                        FD_Num_Head = recvBuff.LastIndexOf(":");
                        FD_Num_Tail = recvBuff.LastIndexOf("#");
                        if (FD_Num_Tail != -1 && FD_Num_Head != -1 && FD_Num_Head < FD_Num_Tail)
                        {
                            if (FD_Num_Tail < FD_Num_Head)
                            {
                                return;
                            }
                            // The frame keeps its ':' and loses its '#'. For example,
                            // "x:I1200,21.50,40.00,1#" gives ":I1200,21.50,40.00,1".
                            FD_Num = recvBuff.Substring(FD_Num_Head, FD_Num_Tail - FD_Num_Head);
                            recvBuff = recvBuff.Remove(0, FD_Num_Tail + 1); //remove all previous caracters
                        }
                        // Splits on commas and moves the non-empty fields to the front, in the
                        // same order.
                        string[] tokens = FD_Num.Split(',');
                        int j = -1;
                        for (int i = 0, l = tokens.Length; i < l; i++)
                        {
                            if (!string.IsNullOrEmpty(tokens[i]))
                            {
                                j++;
                                tokens[j] = tokens[i];
                            }
                        }
                        Device_Return = FD_Num;
                        // count is the length of the raw split, so empty fields still count toward
                        // the 4 and 6 thresholds below.
                        count = tokens.Length;
                        if (count >= 1)
                        {
                            // FD_Num[1] is the letter after ':'. With no valid frame, FD_Num is
                            // empty, the index throws, and the empty catch drops the line.
                            switch (FD_Num[1])
                            {
                                case ('I'):
                                    if (count >= 4)
                                    {
                                        // The first field starts with ":I", so removing two
                                        // characters leaves the number. Tracing
                                        // ":I1200,21.50,40.00,1" gives position 1200, 21.5
                                        // degrees, 40 percent humidity and IsMoving true.
                                        FD_pos = Int64.Parse(tokens[0].Remove(0, 2));
                                        temperature = double.Parse(tokens[1], CultureInfo.InvariantCulture);
                                        humidity = double.Parse(tokens[2], CultureInfo.InvariantCulture);
                                        if (tokens[3] == "0")
                                        {
                                            IsMoving = false;
                                        }

                                        else if (tokens[3] == "1")
                                        {
                                            IsMoving = true;
                                        }

                                        // A status reply with exactly six fields also carries the
                                        // positive and negative limits, in that order.
                                        if (count == 6)
                                        {
                                            Limit_pos = Int64.Parse(tokens[4]);
                                            Limit_neg = Int64.Parse(tokens[5]);
                                        }

                                        // Fields are copied into Focuser before infoStat flips, so
                                        // the timer repaints from values already published.
                                        update_info();
                                        infoStat = !infoStat;
                                        // A full status reply proves the device is answering, so
                                        // the timer's silence count starts over.
                                        no_Return_count = 0;
                                    }
                                    break;
                                case ('G'):
                                    FD_pos = Int64.Parse(tokens[0].Remove(0, 2));
                                    break;
                                case ('V'):
                                    version = tokens[0].Remove(0, 2);
                                    // The controls belong to the form's thread: Invoke runs the
                                    // changes there and waits for them.
                                    Invoke((Action)(() => LabelVersion.Text = version));

                                    if (version != "")
                                    {
                                        version_update = true;
                                        Invoke((Action)Chk_Version);
                                    }
                                    break;
                                case ('q'):
                                    // The serial number is the third and fourth fields joined. The
                                    // second field is the product type, and "FDR51" disables the
                                    // Home button.
                                    Device_ID = tokens[2] + tokens[3];
                                    Invoke((Action)(() => lbID.Text = "Serial No: " + Device_ID));

                                    if (tokens[1] == "FDR51")
                                    {
                                        Product_Type = "FDR51";
                                        Invoke((Action)(() => btnHome.Enabled = false));
                                    }
                                    break;
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            else
            {
                // Reached when the port is closed but not null; the message is shown on this
                // background thread, and only while no error has been flagged yet.
                if (!error_warning)
                    MessageBox.Show("Serial Error :(");
            }
        }

        /// <summary>
        /// Publishes the parsed values into Focuser's static fields, then saves the position to the
        /// settings when a move has just ended.
        /// </summary>
        private void update_info()
        {
            Focuser.FD_pos = FD_pos;
            Focuser.temperature = temperature;
            Focuser.humidity = humidity;
            Focuser._IsMoving = IsMoving;
            Focuser.Limit_pos = Limit_pos;
            Focuser.Limit_neg = Limit_neg;

            // Saving only on the step from moving to stopped writes the setting once per move. For
            // example, IsMoving readings of 1, 1, 0 save the position only on the third reply.
            if (!IsMoving && preIsMoving)     //update lastpos after moving to profile
            {
                LocalServer.Servers.Properties.Settings.Default.LastPos = FD_pos;
                LocalServer.Servers.Properties.Settings.Default.Save();
            }

            preIsMoving = IsMoving;
        }

        /// <summary>
        /// Pressing only sets a flag; the next timer tick sends the move. With the invert box
        /// checked, the in button drives outward and the out button drives inward.
        /// </summary>
        private void btn_focus_in_MouseDown(object sender, MouseEventArgs e)
        {

            if (dir_invert == false)
            {
                __focus_in = true;
            }

            else if ((dir_invert == true))
            {
                __focus_out = true;

            }
        }

        /// <summary>
        /// Releasing clears the matching flag and asks for a stop, which the next tick sends before
        /// anything else.
        /// </summary>
        private void btn_focus_in_MouseUp(object sender, MouseEventArgs e)
        {
            if (dir_invert == false)
            {
                __focus_in = false;
            }

            else if ((dir_invert == true))
            {
                __focus_out = false;
            }

            __need_stop = true;
        }

        private void btn_focus_out_MouseDown(object sender, MouseEventArgs e)
        {
            if (dir_invert == false)
            {
                __focus_out = true;

            }

            else if ((dir_invert == true))
            {
                __focus_in = true;
            }
        }

        private void btn_focus_out_MouseUp(object sender, MouseEventArgs e)
        {
            if (dir_invert == false)
            {
                __focus_out = false;
            }

            else if ((dir_invert == true))
            {
                __focus_in = false;
            }

            __need_stop = true;
        }

        private void btnStop_Click(object sender, EventArgs e)
        {
            FD_Stop();
        }

        private void btnStop2_Click(object sender, EventArgs e)
        {
            FD_Stop();
        }

        private void btnHome_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure to go home?", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                Home();
            }
        }

        /// <summary>
        /// The goto is sent only after the user confirms and the target lies inside the limits
        /// known to Focuser. With the default ±999999, 1000000 is rejected, but the box already
        /// caps input at 999999.
        /// </summary>
        private void btn_target_go_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Move to " + Convert.ToString(numericUpDown_Position.Value) + " ?", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                GotoPos = (long)numericUpDown_Position.Value;
                if ((GotoPos > Focuser.Limit_pos) || (GotoPos < Focuser.Limit_neg))
                {
                    MessageBox.Show("Over Limit :0");
                }

                else
                {
                    FD_Goto(GotoPos);
                }
            }
            else
            {
                return;
            }
        }

        /// <summary>
        /// Accepts any value inside the current limits, ends included, then sends
        /// ":Y&lt;value&gt;#".
        /// </summary>
        private void btnSetCurrentPos_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Set current position as " + Convert.ToString(numericUpDownSetCurrentPos.Value) + " ?", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                long new_pos = (long)numericUpDownSetCurrentPos.Value;
                if ((new_pos > Focuser.Limit_pos) || (new_pos < Focuser.Limit_neg))
                {
                    MessageBox.Show("Invalid Input");
                }

                else
                {
                    SetCurrentPos(new_pos);
                }
            }
            else
            {
                return;
            }
        }

        private void btnClearLimit_Click(object sender, EventArgs e)
        {
            ClearLimit();
        }

        /// <summary>
        /// The one of the two clear-limit handlers that the designer wires to a button, with a
        /// confirmation step first.
        /// </summary>
        private void btnClearLimit_Click_1(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure to reset the limit?", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                ClearLimit();
            }
        }

        /// <summary>
        /// Accepts a positive limit only above the negative limit and at or above the shown
        /// position. For example, with a negative limit of -1000 and a shown position of 500, 400
        /// is rejected and 600 sends ":W600#".
        /// </summary>
        private void btnSetLimitPos_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure to set positive limit?", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                long Lim_pos = (long)numericUpDownLimitPos.Value;
                if (Lim_pos <= Focuser.Limit_neg || Lim_pos < FD_position)
                {
                    MessageBox.Show("Invalid Setting :(\nPositive limit is smaller than current position or negative limit.");
                }
                else
                {
                    SetLimit(1, Lim_pos);
                }
            }
            else
            {
                return;
            }
        }

        /// <summary>
        /// Only changes which flag the move buttons set; commands already queued are not affected.
        /// </summary>
        private void chkBoxInvert_CheckedChanged(object sender, EventArgs e)
        {
            if (chkBoxInvert.Checked == true)
            {
                dir_invert = true;
            }
            else if (chkBoxInvert.Checked == false)
            {
                dir_invert = false;
            }
        }

        /// <summary>
        /// Collapses the advanced panel by reversing the widening done in the menu handler, and
        /// does nothing if the panel is already closed.
        /// </summary>
        private void btnFormClose_Click(object sender, EventArgs e)
        {
            if (subFm_Open == true)
            {
                Size = new Size((this.Size.Width - panelAdvanced.Width) - 5, this.Size.Height);
                subFm_Open = false;
                this.lbTime.Location = new Point((this.lbTime.Location.X - panelAdvanced.Width) - 5, this.lbTime.Location.Y);
                LabelVersion.Location = new Point(LabelVersion.Location.X - panelAdvanced.Width, LabelVersion.Location.Y);
                lbClose.Location = new Point(lbClose.Location.X - panelAdvanced.Width, lbClose.Location.Y);
                lbMinimize.Location = new Point(lbMinimize.Location.X - panelAdvanced.Width, lbMinimize.Location.Y);
            }
        }

        /// <summary>
        /// Toggles the advanced panel. Opening widens the window by the panel width plus 5 pixels,
        /// moves the corner labels right by the same amount, and loads the current limits into the
        /// two limit boxes.
        /// </summary>
        private void advencedToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (subFm_Open != true)
            {
                subFm_Open = true;
                Size = new Size((this.Size.Width + panelAdvanced.Width) + 5, this.Size.Height);
                lbTime.Location = new Point((this.lbTime.Location.X + panelAdvanced.Width) + 5, this.lbTime.Location.Y);
                LabelVersion.Location = new Point(LabelVersion.Location.X + panelAdvanced.Width, LabelVersion.Location.Y);
                // The cast to int and the boxes' range of ±100,000,000 both limit which values can
                // be shown here.
                numericUpDownLimitPos.Value = (int)Focuser.Limit_pos;
                numericUpDownLimitNeg.Value = (int)Focuser.Limit_neg;
                lbClose.Location = new Point(lbClose.Location.X + panelAdvanced.Width, lbClose.Location.Y);
                lbMinimize.Location = new Point(lbMinimize.Location.X + panelAdvanced.Width, lbMinimize.Location.Y);
            }
            else if (subFm_Open == true)
            {
                subFm_Open = false;
                Size = new Size((this.Size.Width - panelAdvanced.Width) - 5, this.Size.Height);
                this.lbTime.Location = new Point((this.lbTime.Location.X - panelAdvanced.Width) - 5, this.lbTime.Location.Y);
                LabelVersion.Location = new Point(LabelVersion.Location.X - panelAdvanced.Width, LabelVersion.Location.Y);
                lbClose.Location = new Point(lbClose.Location.X - panelAdvanced.Width, lbClose.Location.Y);
                lbMinimize.Location = new Point(lbMinimize.Location.X - panelAdvanced.Width, lbMinimize.Location.Y);
            }
        }

        /// <summary>
        /// Stores where the press happened inside the control so MouseMove can move the window by
        /// the same offset.
        /// </summary>
        private void CtrlPad_MouseDown(object sender, MouseEventArgs e)
        {
            mouseDown = true;
            lastLocation = e.Location;

        }

        private void CtrlPad_MouseMove(object sender, MouseEventArgs e)
        {
            if (mouseDown)
            {
                // The window moves by how far the pointer has moved since the press. For example,
                // a press at (10,10) and a move to (15,12) shift the window 5 right and 2 down.
                this.Location = new Point((this.Location.X - lastLocation.X) + e.X, (this.Location.Y - lastLocation.Y) + e.Y);
                this.Update();
            }
        }
        /// <summary>
        /// Closes and disposes the port before ending the process, which drops every ASCOM client
        /// of this server.
        /// </summary>
        private void lbClose_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure to close SytedorFD focuser?\nASCOM devices would lose connection.", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                lbState.Text = "Closing ...";
                lbState.ForeColor = Color.Red;
                if (SharedSerial != null)
                {
                    SharedSerial.Close();
                    SharedSerial.Dispose();
                }
                this.Dispose();
                System.Environment.Exit(0);
            }
        }

        private void lbMinimize_Click(object sender, EventArgs e)
        {
            this.WindowState = FormWindowState.Minimized;
        }

        /// <summary>
        /// Uses the shown position itself as the new positive limit; it is refused if that position
        /// is at or below the negative limit.
        /// </summary>
        private void btnBoxSetPosLim_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure to set positive limit?", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                if (FD_position <= Focuser.Limit_neg)
                {
                    MessageBox.Show("Invaild Setting :(\nCannot set positive limit as the same value as negative limit.");
                }
                else
                {
                    SetLimit(1, FD_position);
                }
            }
            else
            {
                return;
            }

        }

        /// <summary>
        /// The mirror of the positive case: the shown position becomes the negative limit unless it
        /// is at or above the positive limit.
        /// </summary>
        private void btnBoxSetNegLim_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure to set negative limit?", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                if (FD_position >= Focuser.Limit_pos)
                {
                    MessageBox.Show("Invaild Setting :(\nCannot set negative limit as the same value as positive limit.");
                }
                else
                {
                    SetLimit(0, FD_position);
                }
            }
            else
            {
                return;
            }
        }

        private void CtrlPad_MouseUp(object sender, MouseEventArgs e)
        {
            mouseDown = false;
        }

        private void CtrlPad_MouseLeave(object sender, EventArgs e)
        {
            mouseDown = false;
        }

        private void exitToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure to close SytedorFD focuser?\nASCOM devices would lose connection.", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                lbState.Text = "Closing ...";
                lbState.ForeColor = Color.Red;
                if (SharedSerial != null)
                {
                    SharedSerial.Close();
                    SharedSerial.Dispose();
                }
                this.Dispose();
                Environment.Exit(0);
            }
        }

        private void homeToolStripMenuItem_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure to go home?", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                Home();
            }
        }

        private void stopToolStripMenuItem_Click(object sender, EventArgs e)
        {
            FD_Stop();
        }

        /// <summary>
        /// Accepts a negative limit only below the positive limit and at or below the shown
        /// position, then sends ":Z&lt;value&gt;#".
        /// </summary>
        private void btnSetLimitNeg_Click(object sender, EventArgs e)
        {
            if (MessageBox.Show("Are you sure to set negative limit?", "Remider", MessageBoxButtons.OKCancel) == DialogResult.OK)
            {
                long Lim_neg = (long)numericUpDownLimitNeg.Value;
                if (Lim_neg >= Focuser.Limit_pos || Lim_neg > FD_position)
                {
                    MessageBox.Show("Invalid Setting :(\nNegative limit is larger than current position or postitive limit.");
                }
                else
                {
                    SetLimit(0, Lim_neg);
                }
            }
            else
            {
                return;
            }
        }

        /// <summary>
        /// Sends the text as typed, with no framing added, so the user must include ':' and '#'.
        /// The box is cleared after sending.
        /// </summary>
        private void BtnSendCommand_Click(object sender, EventArgs e)
        {
            if (TextBoxCommand.Text != "")
            {
                FD_Command(TextBoxCommand.Text);
                TextBoxCommand.Text = "";
            }
        }

        /// <summary>
        /// Enter in the target box runs the same confirm-and-goto path as the Go button.
        /// </summary>
        private void numericUpDown_Position_KeyDown(object sender, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Return)
            {
                btn_target_go_Click(null, new EventArgs());
            }
        }

        /// <summary>
        /// Disposes the designer components container before the base form.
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
        /// Builds and wires the controls. The form starts with Opacity 0 and TopMost, and most
        /// panels share the drag handlers, so the borderless window can be moved from almost
        /// anywhere.
        /// </summary>
        public void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            ComponentResourceManager resources = new ComponentResourceManager(typeof(CtrlPad));
            this.btn_focus_out = new System.Windows.Forms.Button();
            this.btn_target_go = new System.Windows.Forms.Button();
            this.LabelTemp = new System.Windows.Forms.Label();
            this.LabelPosition = new System.Windows.Forms.Label();
            this.LabelTarget = new System.Windows.Forms.Label();
            this.LabelTempNum = new System.Windows.Forms.Label();
            this.LabelProductName = new System.Windows.Forms.Label();
            this.LabelPositionNum = new System.Windows.Forms.Label();
            this.panelbottom = new System.Windows.Forms.Panel();
            this.lbTime = new System.Windows.Forms.Label();
            this.LabelVersion = new System.Windows.Forms.Label();
            this.lbUserNum = new System.Windows.Forms.Label();
            this.TextBox_SerialRead = new System.Windows.Forms.TextBox();
            this.LabelCommand = new System.Windows.Forms.Label();
            this.TextBoxCommand = new System.Windows.Forms.TextBox();
            this.BtnSendCommand = new System.Windows.Forms.Button();
            this.lbHumidity = new System.Windows.Forms.Label();
            this.labelHumidityNum = new System.Windows.Forms.Label();
            this.btnHome = new System.Windows.Forms.Button();
            this.lbSetCurrentPos = new System.Windows.Forms.Label();
            this.btnSetCurrentPos = new System.Windows.Forms.Button();
            this.btnStop = new System.Windows.Forms.Button();
            this.btn_focus_in = new System.Windows.Forms.Button();
            this.panelLeft = new System.Windows.Forms.Panel();
            this.chkBoxInvert = new System.Windows.Forms.CheckBox();
            this.lbState = new System.Windows.Forms.Label();
            this.panelTemp = new System.Windows.Forms.Panel();
            this.panelHumi = new System.Windows.Forms.Panel();
            this.panelSet = new System.Windows.Forms.Panel();
            this.lbID = new System.Windows.Forms.Label();
            this.numericUpDownSetCurrentPos = new System.Windows.Forms.NumericUpDown();
            this.numericUpDown_Position = new System.Windows.Forms.NumericUpDown();
            this.btnStop2 = new System.Windows.Forms.Button();
            this.panelPos = new System.Windows.Forms.Panel();
            this.panelLimit = new System.Windows.Forms.Panel();
            this.btnBoxSetNegLim = new System.Windows.Forms.Button();
            this.btnBoxSetPosLim = new System.Windows.Forms.Button();
            this.NumLimitPos = new System.Windows.Forms.Label();
            this.NumLimitNeg = new System.Windows.Forms.Label();
            this.lbLimit = new System.Windows.Forms.Label();
            this.lbSetLimitNeg = new System.Windows.Forms.Label();
            this.lbSetLimitPos = new System.Windows.Forms.Label();
            this.btnFormClose = new System.Windows.Forms.Button();
            this.panelCenter = new System.Windows.Forms.Panel();
            this.numericUpDownLimitNeg = new System.Windows.Forms.NumericUpDown();
            this.numericUpDownLimitPos = new System.Windows.Forms.NumericUpDown();
            this.btnSetLimitNeg = new System.Windows.Forms.Button();
            this.btnSetLimitPos = new System.Windows.Forms.Button();
            this.btnClearLimit = new System.Windows.Forms.Button();
            this.lbSetLimit = new System.Windows.Forms.Label();
            this.panelAdvanced = new System.Windows.Forms.Panel();
            this.menuStripMain = new System.Windows.Forms.MenuStrip();
            this.generalToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.homeToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.stopToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.exitToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.advencedToolStripMenuItem = new System.Windows.Forms.ToolStripMenuItem();
            this.lbClose = new System.Windows.Forms.Label();
            this.lbMinimize = new System.Windows.Forms.Label();
            this.pictureBoxASCOM = new System.Windows.Forms.PictureBox();
            this.pictureBoxSytedor = new System.Windows.Forms.PictureBox();
            this.toolTip1 = new System.Windows.Forms.ToolTip(this.components);
            this.panelbottom.SuspendLayout();
            this.panelLeft.SuspendLayout();
            this.panelTemp.SuspendLayout();
            this.panelHumi.SuspendLayout();
            this.panelSet.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownSetCurrentPos)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_Position)).BeginInit();
            this.panelPos.SuspendLayout();
            this.panelLimit.SuspendLayout();
            this.panelCenter.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownLimitNeg)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownLimitPos)).BeginInit();
            this.panelAdvanced.SuspendLayout();
            this.menuStripMain.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxASCOM)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxSytedor)).BeginInit();
            this.SuspendLayout();

            // 
            // btn_focus_out
            // 
            this.btn_focus_out.BackColor = System.Drawing.Color.DarkSlateGray;
            resources.ApplyResources(this.btn_focus_out, "btn_focus_out");
            this.btn_focus_out.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.btn_focus_out.Name = "btn_focus_out";
            this.btn_focus_out.UseVisualStyleBackColor = false;
            this.btn_focus_out.MouseDown += new MouseEventHandler(this.btn_focus_out_MouseDown);
            this.btn_focus_out.MouseUp += new MouseEventHandler(this.btn_focus_out_MouseUp);
            // 
            // btn_target_go
            // 
            this.btn_target_go.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            resources.ApplyResources(this.btn_target_go, "btn_target_go");
            this.btn_target_go.ForeColor = System.Drawing.Color.CadetBlue;
            this.btn_target_go.Name = "btn_target_go";
            this.btn_target_go.UseVisualStyleBackColor = false;
            this.btn_target_go.Click += new EventHandler(this.btn_target_go_Click);
            // 
            // LabelTemp
            // 
            resources.ApplyResources(this.LabelTemp, "LabelTemp");
            this.LabelTemp.ForeColor = System.Drawing.Color.Gainsboro;
            this.LabelTemp.Name = "LabelTemp";
            // 
            // LabelPosition
            // 
            this.LabelPosition.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.LabelPosition, "LabelPosition");
            this.LabelPosition.ForeColor = System.Drawing.Color.Gainsboro;
            this.LabelPosition.Name = "LabelPosition";
            // 
            // LabelTarget
            // 
            resources.ApplyResources(this.LabelTarget, "LabelTarget");
            this.LabelTarget.ForeColor = System.Drawing.Color.Gainsboro;
            this.LabelTarget.Name = "LabelTarget";
            // 
            // LabelTempNum
            // 
            resources.ApplyResources(this.LabelTempNum, "LabelTempNum");
            this.LabelTempNum.ForeColor = System.Drawing.Color.CadetBlue;
            this.LabelTempNum.Name = "LabelTempNum";
            // 
            // LabelProductName
            // 
            this.LabelProductName.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.LabelProductName, "LabelProductName");
            this.LabelProductName.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.LabelProductName.Name = "LabelProductName";
            // 
            // LabelPositionNum
            // 
            resources.ApplyResources(this.LabelPositionNum, "LabelPositionNum");
            this.LabelPositionNum.ForeColor = System.Drawing.Color.CadetBlue;
            this.LabelPositionNum.Name = "LabelPositionNum";
            // 
            // panelbottom
            // 
            this.panelbottom.BackColor = System.Drawing.Color.FromArgb(36, 36, 36);
            this.panelbottom.Controls.Add((System.Windows.Forms.Control)this.lbTime);
            this.panelbottom.Controls.Add((System.Windows.Forms.Control)this.LabelProductName);
            resources.ApplyResources(this.panelbottom, "panelbottom");
            this.panelbottom.ForeColor = System.Drawing.SystemColors.ActiveCaption;
            this.panelbottom.Name = "panelbottom";
            this.panelbottom.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.panelbottom.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.panelbottom.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.panelbottom.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // lbTime
            // 
            resources.ApplyResources(this.lbTime, "lbTime");
            this.lbTime.ForeColor = System.Drawing.SystemColors.ButtonFace;
            this.lbTime.Name = "lbTime";
            // 
            // LabelVersion
            // 
            resources.ApplyResources(this.LabelVersion, "LabelVersion");
            this.LabelVersion.BackColor = System.Drawing.Color.FromArgb(35, 35, 35);
            this.LabelVersion.ForeColor = System.Drawing.Color.CadetBlue;
            this.LabelVersion.Name = "LabelVersion";
            // 
            // lbUserNum
            // 
            resources.ApplyResources(this.lbUserNum, "lbUserNum");
            this.lbUserNum.BackColor = System.Drawing.Color.Transparent;
            this.lbUserNum.ForeColor = System.Drawing.SystemColors.Menu;
            this.lbUserNum.Name = "lbUserNum";
            // 
            // TextBox_SerialRead
            // 
            resources.ApplyResources(this.TextBox_SerialRead, "TextBox_SerialRead");
            this.TextBox_SerialRead.Name = "TextBox_SerialRead";
            // 
            // LabelCommand
            // 
            resources.ApplyResources(this.LabelCommand, "LabelCommand");
            this.LabelCommand.ForeColor = System.Drawing.Color.Gainsboro;
            this.LabelCommand.Name = "LabelCommand";
            // 
            // TextBoxCommand
            // 
            this.TextBoxCommand.BackColor = System.Drawing.Color.FromArgb(250, 250, 250);
            resources.ApplyResources(this.TextBoxCommand, "TextBoxCommand");
            this.TextBoxCommand.ForeColor = System.Drawing.Color.FromArgb(10, 10, 10);
            this.TextBoxCommand.Name = "TextBoxCommand";
            // 
            // BtnSendCommand
            // 
            this.BtnSendCommand.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            resources.ApplyResources(this.BtnSendCommand, "BtnSendCommand");
            this.BtnSendCommand.ForeColor = System.Drawing.SystemColors.ActiveCaption;
            this.BtnSendCommand.Name = "BtnSendCommand";
            this.BtnSendCommand.UseVisualStyleBackColor = false;
            this.BtnSendCommand.Click += new EventHandler(this.BtnSendCommand_Click);
            // 
            // lbHumidity
            // 
            this.lbHumidity.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbHumidity, "lbHumidity");
            this.lbHumidity.ForeColor = System.Drawing.Color.Gainsboro;
            this.lbHumidity.Name = "lbHumidity";
            // 
            // labelHumidityNum
            // 
            resources.ApplyResources(this.labelHumidityNum, "labelHumidityNum");
            this.labelHumidityNum.ForeColor = System.Drawing.Color.CadetBlue;
            this.labelHumidityNum.Name = "labelHumidityNum";
            // 
            // btnHome
            // 
            this.btnHome.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            resources.ApplyResources(this.btnHome, "btnHome");
            this.btnHome.ForeColor = System.Drawing.Color.CadetBlue;
            this.btnHome.Name = "btnHome";
            this.btnHome.UseVisualStyleBackColor = false;
            this.btnHome.Click += new EventHandler(this.btnHome_Click);
            // 
            // lbSetCurrentPos
            // 
            resources.ApplyResources(this.lbSetCurrentPos, "lbSetCurrentPos");
            this.lbSetCurrentPos.ForeColor = System.Drawing.Color.Gainsboro;
            this.lbSetCurrentPos.Name = "lbSetCurrentPos";
            // 
            // btnSetCurrentPos
            // 
            this.btnSetCurrentPos.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            resources.ApplyResources(this.btnSetCurrentPos, "btnSetCurrentPos");
            this.btnSetCurrentPos.ForeColor = System.Drawing.Color.CadetBlue;
            this.btnSetCurrentPos.Name = "btnSetCurrentPos";
            this.btnSetCurrentPos.UseVisualStyleBackColor = false;
            this.btnSetCurrentPos.Click += new EventHandler(this.btnSetCurrentPos_Click);
            // 
            // btnStop
            // 
            this.btnStop.BackColor = System.Drawing.Color.FromArgb(150, 40, 40);
            resources.ApplyResources(this.btnStop, "btnStop");
            this.btnStop.ForeColor = System.Drawing.SystemColors.ControlLight;
            this.btnStop.Name = "btnStop";
            this.btnStop.UseVisualStyleBackColor = false;
            this.btnStop.Click += new EventHandler(this.btnStop_Click);
            // 
            // btn_focus_in
            // 
            this.btn_focus_in.BackColor = System.Drawing.Color.DarkSlateGray;
            resources.ApplyResources(this.btn_focus_in, "btn_focus_in");
            this.btn_focus_in.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.btn_focus_in.Name = "btn_focus_in";
            this.btn_focus_in.UseVisualStyleBackColor = false;
            this.btn_focus_in.MouseDown += new MouseEventHandler(this.btn_focus_in_MouseDown);
            this.btn_focus_in.MouseUp += new MouseEventHandler(this.btn_focus_in_MouseUp);
            // 
            // panelLeft
            // 
            this.panelLeft.BackColor = System.Drawing.Color.FromArgb(40, 40, 40);
            this.panelLeft.Controls.Add((System.Windows.Forms.Control)this.chkBoxInvert);
            this.panelLeft.Controls.Add((System.Windows.Forms.Control)this.lbState);
            this.panelLeft.Controls.Add((System.Windows.Forms.Control)this.btn_focus_in);
            this.panelLeft.Controls.Add((System.Windows.Forms.Control)this.btnStop);
            this.panelLeft.Controls.Add((System.Windows.Forms.Control)this.lbUserNum);
            this.panelLeft.Controls.Add((System.Windows.Forms.Control)this.btn_focus_out);
            this.panelLeft.Controls.Add((System.Windows.Forms.Control)this.btnHome);
            resources.ApplyResources(this.panelLeft, "panelLeft");
            this.panelLeft.Name = "panelLeft";
            this.panelLeft.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.panelLeft.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.panelLeft.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.panelLeft.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // chkBoxInvert
            // 
            resources.ApplyResources(this.chkBoxInvert, "chkBoxInvert");
            this.chkBoxInvert.ForeColor = System.Drawing.SystemColors.ButtonHighlight;
            this.chkBoxInvert.Name = "chkBoxInvert";
            this.chkBoxInvert.UseVisualStyleBackColor = true;
            this.chkBoxInvert.CheckedChanged += new EventHandler(this.chkBoxInvert_CheckedChanged);
            // 
            // lbState
            // 
            this.lbState.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbState, "lbState");
            this.lbState.ForeColor = System.Drawing.Color.CadetBlue;
            this.lbState.Name = "lbState";
            // 
            // panelTemp
            // 
            this.panelTemp.BackColor = System.Drawing.Color.FromArgb(30, 30, 30);
            this.panelTemp.Controls.Add((System.Windows.Forms.Control)this.LabelTempNum);
            this.panelTemp.Controls.Add((System.Windows.Forms.Control)this.LabelTemp);
            resources.ApplyResources(this.panelTemp, "panelTemp");
            this.panelTemp.Name = "panelTemp";
            this.panelTemp.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.panelTemp.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.panelTemp.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.panelTemp.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // panelHumi
            // 
            this.panelHumi.BackColor = System.Drawing.Color.FromArgb(30, 30, 30);
            this.panelHumi.Controls.Add((System.Windows.Forms.Control)this.labelHumidityNum);
            this.panelHumi.Controls.Add((System.Windows.Forms.Control)this.lbHumidity);
            resources.ApplyResources(this.panelHumi, "panelHumi");
            this.panelHumi.Name = "panelHumi";
            this.panelHumi.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.panelHumi.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.panelHumi.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.panelHumi.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // panelSet
            // 
            this.panelSet.BackColor = System.Drawing.Color.FromArgb(30, 30, 30);
            this.panelSet.Controls.Add((System.Windows.Forms.Control)this.lbID);
            this.panelSet.Controls.Add((System.Windows.Forms.Control)this.numericUpDownSetCurrentPos);
            this.panelSet.Controls.Add((System.Windows.Forms.Control)this.numericUpDown_Position);
            this.panelSet.Controls.Add((System.Windows.Forms.Control)this.btnStop2);
            this.panelSet.Controls.Add((System.Windows.Forms.Control)this.LabelTarget);
            this.panelSet.Controls.Add((System.Windows.Forms.Control)this.lbSetCurrentPos);
            this.panelSet.Controls.Add((System.Windows.Forms.Control)this.btn_target_go);
            this.panelSet.Controls.Add((System.Windows.Forms.Control)this.btnSetCurrentPos);
            resources.ApplyResources(this.panelSet, "panelSet");
            this.panelSet.Name = "panelSet";
            this.panelSet.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.panelSet.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.panelSet.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.panelSet.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // lbID
            // 
            this.lbID.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbID, "lbID");
            this.lbID.ForeColor = System.Drawing.Color.CadetBlue;
            this.lbID.Name = "lbID";
            // 
            // numericUpDownSetCurrentPos
            // 
            this.numericUpDownSetCurrentPos.BackColor = System.Drawing.SystemColors.InfoText;
            resources.ApplyResources(this.numericUpDownSetCurrentPos, "numericUpDownSetCurrentPos");
            this.numericUpDownSetCurrentPos.ForeColor = System.Drawing.SystemColors.Menu;
            this.numericUpDownSetCurrentPos.Maximum = new decimal(new int[] {
            999999,
            0,
            0,
            0});
            this.numericUpDownSetCurrentPos.Minimum = new decimal(new int[] {
            999999,
            0,
            0,
            -2147483648});
            this.numericUpDownSetCurrentPos.Name = "numericUpDownSetCurrentPos";
            // 
            // numericUpDown_Position
            // 
            this.numericUpDown_Position.BackColor = System.Drawing.SystemColors.InfoText;
            resources.ApplyResources(this.numericUpDown_Position, "numericUpDown_Position");
            this.numericUpDown_Position.ForeColor = System.Drawing.SystemColors.Menu;
            this.numericUpDown_Position.Maximum = new decimal(new int[] {
            999999,
            0,
            0,
            0});
            this.numericUpDown_Position.Minimum = new decimal(new int[] {
            999999,
            0,
            0,
            -2147483648});
            this.numericUpDown_Position.Name = "numericUpDown_Position";
            this.numericUpDown_Position.KeyDown += new KeyEventHandler(this.numericUpDown_Position_KeyDown);
            // 
            // btnStop2
            // 
            this.btnStop2.BackColor = System.Drawing.Color.FromArgb(150, 40, 40);
            resources.ApplyResources(this.btnStop2, "btnStop2");
            this.btnStop2.ForeColor = System.Drawing.Color.WhiteSmoke;
            this.btnStop2.Name = "btnStop2";
            this.btnStop2.UseVisualStyleBackColor = false;
            this.btnStop2.Click += new EventHandler(this.btnStop2_Click);
            // 
            // panelPos
            // 
            this.panelPos.BackColor = System.Drawing.Color.FromArgb(30, 30, 30);
            this.panelPos.Controls.Add((System.Windows.Forms.Control)this.LabelPosition);
            this.panelPos.Controls.Add((System.Windows.Forms.Control)this.LabelPositionNum);
            resources.ApplyResources(this.panelPos, "panelPos");
            this.panelPos.Name = "panelPos";
            this.panelPos.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.panelPos.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.panelPos.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.panelPos.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // panelLimit
            // 
            this.panelLimit.BackColor = System.Drawing.Color.FromArgb(30, 30, 30);
            this.panelLimit.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panelLimit.Controls.Add((System.Windows.Forms.Control)this.btnBoxSetNegLim);
            this.panelLimit.Controls.Add((System.Windows.Forms.Control)this.btnBoxSetPosLim);
            resources.ApplyResources(this.panelLimit, "panelLimit");
            this.panelLimit.Name = "panelLimit";
            this.panelLimit.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.panelLimit.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.panelLimit.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.panelLimit.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // btnBoxSetNegLim
            // 
            this.btnBoxSetNegLim.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            resources.ApplyResources(this.btnBoxSetNegLim, "btnBoxSetNegLim");
            this.btnBoxSetNegLim.ForeColor = System.Drawing.Color.CadetBlue;
            this.btnBoxSetNegLim.Name = "btnBoxSetNegLim";
            this.btnBoxSetNegLim.UseVisualStyleBackColor = false;
            this.btnBoxSetNegLim.Click += new EventHandler(this.btnBoxSetNegLim_Click);
            // 
            // btnBoxSetPosLim
            // 
            this.btnBoxSetPosLim.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            resources.ApplyResources(this.btnBoxSetPosLim, "btnBoxSetPosLim");
            this.btnBoxSetPosLim.ForeColor = System.Drawing.Color.CadetBlue;
            this.btnBoxSetPosLim.Name = "btnBoxSetPosLim";
            this.btnBoxSetPosLim.UseVisualStyleBackColor = false;
            this.btnBoxSetPosLim.Click += new EventHandler(this.btnBoxSetPosLim_Click);
            // 
            // NumLimitPos
            // 
            this.NumLimitPos.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.NumLimitPos, "NumLimitPos");
            this.NumLimitPos.ForeColor = System.Drawing.Color.CadetBlue;
            this.NumLimitPos.Name = "NumLimitPos";
            this.NumLimitPos.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.NumLimitPos.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.NumLimitPos.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.NumLimitPos.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // NumLimitNeg
            // 
            this.NumLimitNeg.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.NumLimitNeg, "NumLimitNeg");
            this.NumLimitNeg.ForeColor = System.Drawing.Color.CadetBlue;
            this.NumLimitNeg.Name = "NumLimitNeg";
            // 
            // lbLimit
            // 
            this.lbLimit.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbLimit, "lbLimit");
            this.lbLimit.ForeColor = System.Drawing.Color.Gainsboro;
            this.lbLimit.Name = "lbLimit";
            // 
            // lbSetLimitNeg
            // 
            this.lbSetLimitNeg.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbSetLimitNeg, "lbSetLimitNeg");
            this.lbSetLimitNeg.ForeColor = System.Drawing.Color.Gainsboro;
            this.lbSetLimitNeg.Name = "lbSetLimitNeg";
            // 
            // lbSetLimitPos
            // 
            this.lbSetLimitPos.BackColor = System.Drawing.Color.Transparent;
            resources.ApplyResources(this.lbSetLimitPos, "lbSetLimitPos");
            this.lbSetLimitPos.ForeColor = System.Drawing.Color.Gainsboro;
            this.lbSetLimitPos.Name = "lbSetLimitPos";
            // 
            // btnFormClose
            // 
            this.btnFormClose.BackColor = System.Drawing.Color.CadetBlue;
            resources.ApplyResources(this.btnFormClose, "btnFormClose");
            this.btnFormClose.Name = "btnFormClose";
            this.btnFormClose.UseVisualStyleBackColor = false;
            this.btnFormClose.Click += new EventHandler(this.btnFormClose_Click);
            // 
            // panelCenter
            // 
            this.panelCenter.BackColor = System.Drawing.Color.FromArgb(30, 30, 30);
            this.panelCenter.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.panelCenter.Controls.Add((System.Windows.Forms.Control)this.numericUpDownLimitNeg);
            this.panelCenter.Controls.Add((System.Windows.Forms.Control)this.numericUpDownLimitPos);
            this.panelCenter.Controls.Add((System.Windows.Forms.Control)this.NumLimitNeg);
            this.panelCenter.Controls.Add((System.Windows.Forms.Control)this.NumLimitPos);
            this.panelCenter.Controls.Add((System.Windows.Forms.Control)this.btnSetLimitNeg);
            this.panelCenter.Controls.Add((System.Windows.Forms.Control)this.lbSetLimitNeg);
            this.panelCenter.Controls.Add((System.Windows.Forms.Control)this.lbLimit);
            this.panelCenter.Controls.Add((System.Windows.Forms.Control)this.lbSetLimitPos);
            this.panelCenter.Controls.Add((System.Windows.Forms.Control)this.btnSetLimitPos);
            resources.ApplyResources(this.panelCenter, "panelCenter");
            this.panelCenter.Name = "panelCenter";
            this.panelCenter.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.panelCenter.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.panelCenter.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.panelCenter.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // numericUpDownLimitNeg
            // 
            this.numericUpDownLimitNeg.BackColor = System.Drawing.SystemColors.InfoText;
            resources.ApplyResources(this.numericUpDownLimitNeg, "numericUpDownLimitNeg");
            this.numericUpDownLimitNeg.ForeColor = System.Drawing.SystemColors.Menu;
            this.numericUpDownLimitNeg.Maximum = new decimal(new int[] {
            100000000,
            0,
            0,
            0});
            this.numericUpDownLimitNeg.Minimum = new decimal(new int[] {
            100000000,
            0,
            0,
            -2147483648});
            this.numericUpDownLimitNeg.Name = "numericUpDownLimitNeg";
            this.numericUpDownLimitNeg.Value = new decimal(new int[] {
            999999,
            0,
            0,
            -2147483648});
            // 
            // numericUpDownLimitPos
            // 
            this.numericUpDownLimitPos.BackColor = System.Drawing.SystemColors.InfoText;
            resources.ApplyResources(this.numericUpDownLimitPos, "numericUpDownLimitPos");
            this.numericUpDownLimitPos.ForeColor = System.Drawing.SystemColors.Menu;
            this.numericUpDownLimitPos.Maximum = new decimal(new int[] {
            100000000,
            0,
            0,
            0});
            this.numericUpDownLimitPos.Minimum = new decimal(new int[] {
            100000000,
            0,
            0,
            -2147483648});
            this.numericUpDownLimitPos.Name = "numericUpDownLimitPos";
            this.numericUpDownLimitPos.Value = new decimal(new int[] {
            999999,
            0,
            0,
            0});
            // 
            // btnSetLimitNeg
            // 
            this.btnSetLimitNeg.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            resources.ApplyResources(this.btnSetLimitNeg, "btnSetLimitNeg");
            this.btnSetLimitNeg.ForeColor = System.Drawing.Color.CadetBlue;
            this.btnSetLimitNeg.Name = "btnSetLimitNeg";
            this.btnSetLimitNeg.UseVisualStyleBackColor = false;
            this.btnSetLimitNeg.Click += new EventHandler(this.btnSetLimitNeg_Click);
            // 
            // btnSetLimitPos
            // 
            this.btnSetLimitPos.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            resources.ApplyResources(this.btnSetLimitPos, "btnSetLimitPos");
            this.btnSetLimitPos.ForeColor = System.Drawing.Color.CadetBlue;
            this.btnSetLimitPos.Name = "btnSetLimitPos";
            this.btnSetLimitPos.UseVisualStyleBackColor = false;
            this.btnSetLimitPos.Click += new EventHandler(this.btnSetLimitPos_Click);
            // 
            // btnClearLimit
            // 
            this.btnClearLimit.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            resources.ApplyResources(this.btnClearLimit, "btnClearLimit");
            this.btnClearLimit.ForeColor = System.Drawing.Color.CadetBlue;
            this.btnClearLimit.Name = "btnClearLimit";
            this.btnClearLimit.UseVisualStyleBackColor = false;
            this.btnClearLimit.Click += new EventHandler(this.btnClearLimit_Click_1);
            // 
            // lbSetLimit
            // 
            this.lbSetLimit.BackColor = System.Drawing.Color.Transparent;
            this.lbSetLimit.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.lbSetLimit, "lbSetLimit");
            this.lbSetLimit.ForeColor = System.Drawing.Color.Gainsboro;
            this.lbSetLimit.Name = "lbSetLimit";
            // 
            // panelAdvanced
            // 
            this.panelAdvanced.BackColor = System.Drawing.Color.FromArgb(25, 25, 25);
            this.panelAdvanced.Controls.Add((System.Windows.Forms.Control)this.lbSetLimit);
            this.panelAdvanced.Controls.Add((System.Windows.Forms.Control)this.btnClearLimit);
            this.panelAdvanced.Controls.Add((System.Windows.Forms.Control)this.btnFormClose);
            this.panelAdvanced.Controls.Add((System.Windows.Forms.Control)this.panelCenter);
            this.panelAdvanced.Controls.Add((System.Windows.Forms.Control)this.panelLimit);
            resources.ApplyResources(this.panelAdvanced, "panelAdvanced");
            this.panelAdvanced.Name = "panelAdvanced";
            this.panelAdvanced.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.panelAdvanced.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.panelAdvanced.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.panelAdvanced.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // menuStripMain
            // 
            this.menuStripMain.BackColor = System.Drawing.Color.FromArgb(35, 35, 35);
            this.menuStripMain.GripMargin = new System.Windows.Forms.Padding(2, 2, 0, 2);
            this.menuStripMain.ImageScalingSize = new System.Drawing.Size(20, 20);
            this.menuStripMain.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.generalToolStripMenuItem,
            this.advencedToolStripMenuItem});
            resources.ApplyResources(this.menuStripMain, "menuStripMain");
            this.menuStripMain.Name = "menuStripMain";
            this.menuStripMain.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.menuStripMain.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.menuStripMain.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.menuStripMain.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            // 
            // generalToolStripMenuItem
            // 
            this.generalToolStripMenuItem.DropDownItems.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.homeToolStripMenuItem,
            this.stopToolStripMenuItem,
            this.exitToolStripMenuItem});
            resources.ApplyResources(this.generalToolStripMenuItem, "generalToolStripMenuItem");
            this.generalToolStripMenuItem.ForeColor = System.Drawing.SystemColors.ButtonFace;
            this.generalToolStripMenuItem.Name = "generalToolStripMenuItem";
            // 
            // homeToolStripMenuItem
            // 
            this.homeToolStripMenuItem.Name = "homeToolStripMenuItem";
            resources.ApplyResources(this.homeToolStripMenuItem, "homeToolStripMenuItem");
            this.homeToolStripMenuItem.Click += new EventHandler(this.homeToolStripMenuItem_Click);
            // 
            // stopToolStripMenuItem
            // 
            this.stopToolStripMenuItem.Name = "stopToolStripMenuItem";
            resources.ApplyResources(this.stopToolStripMenuItem, "stopToolStripMenuItem");
            this.stopToolStripMenuItem.Click += new EventHandler(this.stopToolStripMenuItem_Click);
            // 
            // exitToolStripMenuItem
            // 
            this.exitToolStripMenuItem.Name = "exitToolStripMenuItem";
            resources.ApplyResources(this.exitToolStripMenuItem, "exitToolStripMenuItem");
            this.exitToolStripMenuItem.Click += new EventHandler(this.exitToolStripMenuItem_Click);
            // 
            // advencedToolStripMenuItem
            // 
            this.advencedToolStripMenuItem.ForeColor = System.Drawing.SystemColors.ButtonFace;
            this.advencedToolStripMenuItem.Name = "advencedToolStripMenuItem";
            resources.ApplyResources(this.advencedToolStripMenuItem, "advencedToolStripMenuItem");
            this.advencedToolStripMenuItem.Click += new EventHandler(this.advencedToolStripMenuItem_Click);
            // 
            // lbClose
            // 
            resources.ApplyResources(this.lbClose, "lbClose");
            this.lbClose.BackColor = System.Drawing.Color.FromArgb(64, 64, 64);
            this.lbClose.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbClose.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.lbClose.ForeColor = System.Drawing.Color.Red;
            this.lbClose.Name = "lbClose";
            this.lbClose.Click += new EventHandler(this.lbClose_Click);
            // 
            // lbMinimize
            // 
            resources.ApplyResources(this.lbMinimize, "lbMinimize");
            this.lbMinimize.BackColor = System.Drawing.Color.FromArgb(64, 64, 64);
            this.lbMinimize.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.lbMinimize.FlatStyle = System.Windows.Forms.FlatStyle.Popup;
            this.lbMinimize.ForeColor = System.Drawing.Color.White;
            this.lbMinimize.Name = "lbMinimize";
            this.lbMinimize.Click += new EventHandler(this.lbMinimize_Click);
            // 
            // pictureBoxASCOM
            // 
            resources.ApplyResources(this.pictureBoxASCOM, "pictureBoxASCOM");
            this.pictureBoxASCOM.Name = "pictureBoxASCOM";
            this.pictureBoxASCOM.TabStop = false;
            // 
            // pictureBoxSytedor
            // 
            resources.ApplyResources(this.pictureBoxSytedor, "pictureBoxSytedor");
            this.pictureBoxSytedor.Name = "pictureBoxSytedor";
            this.pictureBoxSytedor.TabStop = false;
            // 
            // toolTip1
            // 
            this.toolTip1.ShowAlways = true;
            // 
            // CtrlPad
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.FromArgb(50, 50, 50);
            this.Controls.Add((System.Windows.Forms.Control)this.pictureBoxASCOM);
            this.Controls.Add((System.Windows.Forms.Control)this.pictureBoxSytedor);
            this.Controls.Add((System.Windows.Forms.Control)this.lbMinimize);
            this.Controls.Add((System.Windows.Forms.Control)this.lbClose);
            this.Controls.Add((System.Windows.Forms.Control)this.panelAdvanced);
            this.Controls.Add((System.Windows.Forms.Control)this.LabelVersion);
            this.Controls.Add((System.Windows.Forms.Control)this.panelPos);
            this.Controls.Add((System.Windows.Forms.Control)this.panelHumi);
            this.Controls.Add((System.Windows.Forms.Control)this.panelTemp);
            this.Controls.Add((System.Windows.Forms.Control)this.BtnSendCommand);
            this.Controls.Add((System.Windows.Forms.Control)this.TextBoxCommand);
            this.Controls.Add((System.Windows.Forms.Control)this.LabelCommand);
            this.Controls.Add((System.Windows.Forms.Control)this.TextBox_SerialRead);
            this.Controls.Add((System.Windows.Forms.Control)this.panelbottom);
            this.Controls.Add((System.Windows.Forms.Control)this.panelLeft);
            this.Controls.Add((System.Windows.Forms.Control)this.panelSet);
            this.Controls.Add((System.Windows.Forms.Control)this.menuStripMain);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.None;
            this.MainMenuStrip = this.menuStripMain;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "CtrlPad";
            this.Opacity = 0.0D;
            this.TopMost = true;
            this.FormClosing += new FormClosingEventHandler(this.CtrlPad_FormClosing);
            this.Load += new EventHandler(this.CtrlPad_Load);
            this.MouseDown += new MouseEventHandler(this.CtrlPad_MouseDown);
            this.MouseLeave += new EventHandler(this.CtrlPad_MouseLeave);
            this.MouseMove += new MouseEventHandler(this.CtrlPad_MouseMove);
            this.MouseUp += new MouseEventHandler(this.CtrlPad_MouseUp);
            this.panelbottom.ResumeLayout(false);
            this.panelbottom.PerformLayout();
            this.panelLeft.ResumeLayout(false);
            this.panelLeft.PerformLayout();
            this.panelTemp.ResumeLayout(false);
            this.panelHumi.ResumeLayout(false);
            this.panelSet.ResumeLayout(false);
            this.panelSet.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownSetCurrentPos)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDown_Position)).EndInit();
            this.panelPos.ResumeLayout(false);
            this.panelLimit.ResumeLayout(false);
            this.panelCenter.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownLimitNeg)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.numericUpDownLimitPos)).EndInit();
            this.panelAdvanced.ResumeLayout(false);
            this.menuStripMain.ResumeLayout(false);
            this.menuStripMain.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxASCOM)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBoxSytedor)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        /// <summary>
        /// Holds components such as the tooltip, which Dispose releases.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Button btn_focus_out;
        private System.Windows.Forms.Button btn_target_go;
        private System.Windows.Forms.Button BtnSendCommand;
        private System.Windows.Forms.Button btnStop;
        private System.Windows.Forms.Button btnSetCurrentPos;
        private System.Windows.Forms.Button btn_focus_in;
        private System.Windows.Forms.Button btnHome;
        private System.Windows.Forms.Button btnFormClose;
        private System.Windows.Forms.Button btnSetLimitNeg;
        private System.Windows.Forms.Button btnStop2;
        private System.Windows.Forms.Button btnClearLimit;
        private System.Windows.Forms.Button btnSetLimitPos;
        private System.Windows.Forms.Label LabelTemp;
        private System.Windows.Forms.Label LabelPosition;
        private System.Windows.Forms.Label LabelTarget;
        private System.Windows.Forms.Label LabelTempNum;
        private System.Windows.Forms.Label LabelPositionNum;
        private System.Windows.Forms.Label LabelProductName;
        private System.Windows.Forms.Label LabelVersion;
        private System.Windows.Forms.Label LabelCommand;
        private System.Windows.Forms.Label lbHumidity;
        private System.Windows.Forms.Label labelHumidityNum;
        private System.Windows.Forms.Label lbTime;
        private System.Windows.Forms.Label lbSetCurrentPos;
        private System.Windows.Forms.Label lbUserNum;
        private System.Windows.Forms.Label lbSetLimit;
        private System.Windows.Forms.Label NumLimitPos;
        private System.Windows.Forms.Label NumLimitNeg;
        private System.Windows.Forms.Label lbSetLimitNeg;
        private System.Windows.Forms.Label lbSetLimitPos;
        private System.Windows.Forms.Label lbLimit;
        private System.Windows.Forms.Label lbState;
        private System.Windows.Forms.Panel panelLeft;
        private System.Windows.Forms.Panel panelTemp;
        private System.Windows.Forms.Panel panelHumi;
        private System.Windows.Forms.Panel panelSet;
        private System.Windows.Forms.Panel panelPos;
        private System.Windows.Forms.Panel panelAdvanced;
        private System.Windows.Forms.Panel panelLimit;
        private System.Windows.Forms.Panel panelCenter;
        private System.Windows.Forms.TextBox TextBox_SerialRead;
        private System.Windows.Forms.TextBox TextBoxCommand;
        private System.Windows.Forms.Panel panelbottom;
        private System.Windows.Forms.CheckBox chkBoxInvert;
        private System.Windows.Forms.MenuStrip menuStripMain;
        private System.Windows.Forms.ToolStripMenuItem generalToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem advencedToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem homeToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem stopToolStripMenuItem;
        private System.Windows.Forms.ToolStripMenuItem exitToolStripMenuItem;
        private System.Windows.Forms.NumericUpDown numericUpDownSetCurrentPos;
        private System.Windows.Forms.NumericUpDown numericUpDown_Position;
        private System.Windows.Forms.NumericUpDown numericUpDownLimitNeg;
        private System.Windows.Forms.NumericUpDown numericUpDownLimitPos;
        private System.Windows.Forms.Label lbClose;
        private System.Windows.Forms.Label lbMinimize;
        private System.Windows.Forms.Button btnBoxSetPosLim;
        private System.Windows.Forms.Button btnBoxSetNegLim;
        private System.Windows.Forms.Label lbID;
        private System.Windows.Forms.PictureBox pictureBoxASCOM;
        private System.Windows.Forms.PictureBox pictureBoxSytedor;
        private System.Windows.Forms.ToolTip toolTip1;

    }
}
