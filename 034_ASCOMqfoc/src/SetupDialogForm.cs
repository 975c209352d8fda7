/*
 * Shows the setup window for a serial focuser and keeps its options in the public driver_* fields.
 * The constructor fills the port list and calls setUI, which copies the fields into the controls.
 * From then on, each control's change handler writes its value back to the matching field. While
 * disconnected, picking a port probes it over serial with a JSON init command. While connected,
 * the in/out buttons, the zero button and a one-second timer act on the Focuser in driver_entity,
 * so driver_entity must be set whenever driver_connected is true. Label text comes from the static
 * languageMap. The borderless window is dragged through two user32 calls.
 */
using ASCOM;
using ASCOM.Astrometry.AstroUtils;
using ASCOM.Astrometry.NOVAS;
using ASCOM.DeviceInterface;
using ASCOM.Utilities;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Drawing;
using System.IO.Ports;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows.Forms;
using Newtonsoft.Json;
using ASCOM.qfoc.Properties;

namespace ASCOM.qfoc
{
    /// <summary>
    /// ASCOM Setup dialog.
    /// </summary>
    /// <remarks>
    ///   <para>Sometimes it is easier to explain usage of a class by showing some code that uses it. 
    ///         Below is the example for this class.</para>
    ///   <para>To use the SetupDialogForm class, first create an instance of it. Here's a Visual Basic (VB) example.</para>
    ///   <code>
    ///       Dim SetupDialog As New SetupDialogForm
    ///   </code>
    ///   <para>Then display the setup window:</para>
    ///   <code>SetupDialog.ShowDialog()</code> 
    ///   <para>Now carry on coding  as normal for your driver.</para>
    /// </remarks>
    /// 
    [ComVisible(false)]					// Form not registered for COM!
    public partial class SetupDialogForm : Form
    {

        #region 拖动窗口所需变量

        /// <summary>
        /// Releases the mouse capture taken on mouse-down, so the system move started by
        /// SendMessage can track the pointer.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool ReleaseCapture();
        /// <summary>
        /// Sends a window message to this form's handle; SetupDialogForm_MouseDown uses it to start
        /// a system move.
        /// </summary>
        [DllImport("user32.dll")]
        public static extern bool SendMessage(IntPtr hwnd, Int32 wMsg, Int32 wParam, Int32 lParam);
        /// <summary>
        /// WM_SYSCOMMAND, SC_MOVE and HTCAPTION are only used together in
        /// SetupDialogForm_MouseDown, where the wParam sent is SC_MOVE + HTCAPTION = 0xF010 + 0x2 =
        /// 0xF012.
        /// </summary>
        public const Int32 WM_SYSCOMMAND = 0x112;
        public const Int32 SC_MOVE = 0xF010;
        public const Int32 HTCAPTION = 0x0002;

        #endregion

        #region 成员变量

        /// <summary>
        /// Logger passed in by the constructor; InitUI reads its Enabled flag into chkTrace, and
        /// cmdOK_Click writes the checkbox back to it.
        /// </summary>
        private TraceLogger tl;
        /// <summary>
        /// Maps a language name to key→text pairs. It is static, so every dialog instance shares
        /// it, and InitLanguageBox replaces it with a fresh copy on each call.
        /// </summary>
        static Dictionary<String, Dictionary<String, String>> languageMap;  //多语言支持列表

        /// <summary>
        /// Decides which controls setUI enables. When true, setUI and the move handlers read
        /// driver_entity, so it must not be true while driver_entity is null.
        /// </summary>
        public bool driver_connected = false;
        public bool driver_keep_force = false;
        public bool driver_init_position = false;
        /// <summary>
        /// Must stay within -10000..10000, the range of numericUpDown_init_position; setUI assigns
        /// it straight to that control.
        /// </summary>
        public int driver_init_position_value = 2000;
        public bool driver_revert_dir = false;
        public bool driver_speed_high = false;
        public bool driver_out_ntc = false;
        /// <summary>
        /// Looked up with ComboBox.FindString in setUI, which matches by prefix, so it should begin
        /// with one of the languageMap keys.
        /// </summary>
        public string driver_lang_name = "中文";
        /// <summary>
        /// Must stay within 0..100000, the range of numericUpDown_max_step, because setUI assigns
        /// it to that control.
        /// </summary>
        public int driver_step_limit = 100000;
        public Focuser driver_entity = null;

        /// <summary>
        /// Setting these fields after construction only reaches the controls once setUI is called
        /// again; InitUI runs here with the default field values.
        /// </summary>
        public SetupDialogForm(TraceLogger tlDriver)
        {
            // Creates the controls and wires their events, so the handlers below can fire during
            // InitUI.
            InitializeComponent();
            // Save the provided trace logger for use within the setup dialogue
            tl = tlDriver;
            // Runs while driver_connected is still false, so setUI does not touch driver_entity
            // here.
            InitUI();
        }




        #endregion

        #region 事件响应
        //点击确认后执行的动作
        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // Update the state variables with results from the dialogue

            Focuser.comPort = (string)comboBoxComPort.SelectedItem;
            // cmdOK has DialogResult.OK, so the dialog closes after this handler. setUI disables
            // it while connected, which keeps the port from being changed under an open link.
            tl.Enabled = chkTrace.Checked;
        }

        /// <summary>
        /// Also wired to the red X button_close, because the form has no title bar to close it
        /// from.
        /// </summary>
        private void cmdCancel_Click(object sender, EventArgs e) // Cancel button event handler
        {
            this.Close();
        }

        /// <summary>
        /// Wired to both Click and DoubleClick on the logo.
        /// </summary>
        private void BrowseToAscom(object sender, EventArgs e) // Click on ASCOM logo event handler
        {
            try
            {
                // Opens the address with the shell's default handler.
                System.Diagnostics.Process.Start("https://ascom-standards.org/");
            }
            catch (System.ComponentModel.Win32Exception noBrowser)
            {
                // Shows the message only for this one Win32 error code; other Win32Exception codes
                // are caught and dropped without a message.
                if (noBrowser.ErrorCode == -2147467259)
                    MessageBox.Show(noBrowser.Message);
            }
            catch (System.Exception other)
            {
                // Any other failure is shown to the user rather than thrown out of the click
                // handler.
                MessageBox.Show(other.Message);
            }
        }
        #endregion




        /// <summary>
        /// Fills the port list with every name SerialPort.GetPortNames returns, then applies the
        /// driver_* fields through setUI.
        /// </summary>
        private void InitUI()
        {
            // 初始化 日志
            chkTrace.Checked = tl.Enabled;
            //初始化 COM 口
            comboBoxComPort.Items.Clear();

            // Add list of COM ports and select profile port if it exists
            comboBoxComPort.Items.AddRange(SerialPort.GetPortNames());

            // Selecting the saved port fires comboBoxComPort_SelectedIndexChanged, which probes
            // that port at once while disconnected.
            if (comboBoxComPort.Items.Contains(Focuser.comPort))
            {
                comboBoxComPort.SelectedItem = Focuser.comPort;
            }

            // setUI also rebuilds the language list and selects a language, which sets the
            // translated label text.
            setUI();
        }





        /// <summary>
        /// Public so that other code can change the driver_* fields and push them into the controls
        /// again. Setting Checked or Value fires the matching change handlers, which write the same
        /// values back to the fields.
        /// </summary>
        public void setUI()
        {
            checkBox_reset_pos.Checked = driver_init_position;
            // NumericUpDown throws ArgumentOutOfRangeException if the value is outside
            // -10000..10000.
            numericUpDown_init_position.Value = driver_init_position_value;

            checkBox_keep_force.Checked = driver_keep_force;
            checkBox_revret_dir.Checked = driver_revert_dir;

            // If driver_connected is true and this changes the box,
            // checkBox_high_speed_CheckedChanged sends the new speed to the device.
            checkBox_high_speed.Checked = driver_speed_high;

            checkBox_out_sensor_temp.Checked = driver_out_ntc;
            // Clears the language items, which also clears the selection, so the assignment below
            // changes the index and fires comboBox1_SelectedIndexChanged to translate the labels.
            InitLanguageBox();
            // With the default driver_lang_name, FindString finds the second key added, so the
            // index becomes 1.
            comboBox_language.SelectedIndex = comboBox_language.FindString(driver_lang_name);

            numericUpDown_max_step.Value = driver_step_limit;

            // The colour swatch shows link state: GreenYellow when connected, OrangeRed when not.
            // checkComPort later changes it to reflect probe results.
            radioButton_connected.BackColor = driver_connected ? Color.GreenYellow : Color.OrangeRed;
            // Controls that change port or device settings are enabled only while disconnected;
            // the move and zero controls are enabled only while connected.
            cmdOK.Enabled = !driver_connected;
            button_test_con.Enabled = !driver_connected;
            comboBoxComPort.Enabled = !driver_connected;
            checkBox_keep_force.Enabled = !driver_connected;
            checkBox_out_sensor_temp.Enabled = !driver_connected;
            checkBox_revret_dir.Enabled = !driver_connected;

            button_in.Enabled = driver_connected;
            button_out.Enabled = driver_connected;
            button_reset_to_zero.Enabled = driver_connected;

            // Shows a fixed placeholder when not connected, because driver_entity may be null
            // then.
            label_pos.Text = driver_connected ? driver_entity.Position.ToString() : "  --  ";
            // The temperature is read only when connected and the external sensor box is ticked.
            label_out_sensor_value.Text = (driver_connected && checkBox_out_sensor_temp.Checked) ? this.driver_entity.Temperature.ToString() : "  --  ";
        }

        /// <summary>
        /// Starts the one-second polling timer as soon as the form loads; each tick returns early
        /// unless driver_entity reports Connected.
        /// </summary>
        private void SetupDialogForm_Load(object sender, EventArgs e)
        {
            this.label_version.Text = "Version: " + this.ProductVersion;
            this.timer_check_moving.Start();
        }


        /// <summary>
        /// Builds the English and 中文 tables with the same fourteen keys.
        /// comboBox1_SelectedIndexChanged indexes both tables by those keys, so a key missing from
        /// either table would throw there.
        /// </summary>
        private void InitLanguageBox()
        {


            languageMap = new Dictionary<string, Dictionary<string, string>>();
            {
                var dict_en = new Dictionary<string, string>();
                dict_en.Add("cancel", "Cancel");
                dict_en.Add("auto", "Auto");
                dict_en.Add("com_port", "COM Port");
                dict_en.Add("revert", "Revert");
                dict_en.Add("reset_position", "Set Pos. as");
                dict_en.Add("out_ntc", "Out Sensor");
                dict_en.Add("max_limit", "Limit");
                dict_en.Add("keep_force", "Keep Force");
                dict_en.Add("high_speed", "High Speed");
                dict_en.Add("current_position", "Current Pos.");
                dict_en.Add("label_note_set_pos_as", "Define current position. If it's near the edge, it is recommended to input 0. If it's near the focus position, it is recommended to input a larger number, like 2000.");
                dict_en.Add("label_note_set_limit", "Front and rear boundaries centered around the defined position. Can be used to limit the movement of the focuser");
                dict_en.Add("label_note_set_keep_force", "Allows the motor to actively maintain its position and generate heat. Used when there's a heavy load or cold weather.");
                dict_en.Add("label_note_set_out_sensor", "*External temperature sensor required.");

                var dict_zh_CN = new Dictionary<string, string>();
                dict_zh_CN.Add("cancel", "取消");
                dict_zh_CN.Add("auto", "检测");
                dict_zh_CN.Add("com_port", "串口号");
                dict_zh_CN.Add("revert", "反向");
                dict_zh_CN.Add("reset_position", "自定义位置:");
                dict_zh_CN.Add("out_ntc", "外部温度");
                dict_zh_CN.Add("max_limit", "限位");
                dict_zh_CN.Add("keep_force", "力矩保持");
                dict_zh_CN.Add("high_speed", "高速模式");
                dict_zh_CN.Add("current_position", "当前位置:");
                dict_zh_CN.Add("label_note_set_pos_as", "自定义当前位置的坐标。如果当前位置在边缘，建议输入0；如果在合焦点位置，建议输入一个较大的数字，如2000");
                dict_zh_CN.Add("label_note_set_limit", "以自定义位置为中心的前后边界。可用于限制电调移动防止过转");
                dict_zh_CN.Add("label_note_set_keep_force", "勾选此选项，可以使电机维持在当前位置并发热。 用于设备负载较大或者天气寒冷的情况");
                dict_zh_CN.Add("label_note_set_out_sensor", "*需要连接外部温度传感器");


                languageMap.Add("English", dict_en);
                languageMap.Add("中文", dict_zh_CN);

            }
            // Items follow the order in which the keys were added: English at index 0, then 中文 at
            // index 1.
            comboBox_language.Items.Clear();
            foreach (var key in languageMap.Keys)
            {
                comboBox_language.Items.Add(key);
            }
        }

        #region  UI 事件





        private void checkBox_keep_force_CheckedChanged(object sender, EventArgs e)
        {
            // This and the other single-line handlers only copy the control state into its field.
            driver_keep_force = checkBox_keep_force.Checked;
        }

        private void checkBosx_reset_pos_CheckedChanged(object sender, EventArgs e)
        {
            driver_init_position = checkBox_reset_pos.Checked;
        }

        private void radioButton_connected_CheckedChanged(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Probes every listed port in turn. Setting SelectedItem fires
        /// comboBoxComPort_SelectedIndexChanged, which calls checkComPort for each port while
        /// disconnected.
        /// </summary>
        private void button_test_con_Click(object sender, EventArgs e)
        {
            // Clears the log area; checkComPort appends one line per port to it.
            label_auto.Text = "...";
            // Clears the selection first, so even the port that is already selected fires the
            // change event again. The handler skips this -1 step because the text is empty.
            comboBoxComPort.SelectedIndex = -1;
            foreach (var com_name in comboBoxComPort.Items)
            {
                comboBoxComPort.SelectedItem = com_name;

                // Everything runs on the UI thread. Each port takes at least about 1 s (three 300
                // ms waits, one 200 ms wait, plus this one), so with 4 ports the window stops
                // responding for around 4 s. The last port stays selected afterwards.
                Thread.Sleep(200);
            }

        }

        /// <summary>
        /// Opens the port at 9600 baud, throws away any input already waiting, then sends the init
        /// request. It counts the port as a match only if the reply read 300 ms later contains
        /// "version".
        /// </summary>
        private void checkComPort(string comName_test)
        {
            SerialPort sp = new SerialPort();
            Console.WriteLine(string.Format("QFocuser test connect : com: {0}", comName_test));
            Trace.WriteLine(string.Format("QFocuser test connect : com: {0}", comName_test));

            try
            {
                sp.PortName = comName_test;
                sp.BaudRate = 9600;
                // Throws if the port is missing or busy; the catch below logs the error and adds a
                // failed line.
                sp.Open();
                // Reads twice, 300 ms apart, to discard anything the device sent on open so that
                // it does not mix into the version reply.
                string error_str = sp.ReadExisting();
                Console.WriteLine(string.Format("QFocuser connect : skip error String {0}", error_str));
                Trace.WriteLine(string.Format("QFocuser connect : skip error String {0}", error_str));
                Thread.Sleep(300);
                error_str = sp.ReadExisting();
                Console.WriteLine(string.Format("QFocuser connect : skip error String {0}", error_str));
                Trace.WriteLine(string.Format("QFocuser connect : skip error String {0}", error_str));

                // Serialized in insertion order as {"cmd_id":1,"cmd_name":"init"}, with no line
                // terminator.
                var cmd_map_get_version = new Dictionary<string, object>();
                cmd_map_get_version.Add("cmd_id", 1);
                cmd_map_get_version.Add("cmd_name", "init");
                String str_cmd_get_version = JsonConvert.SerializeObject(cmd_map_get_version);
                Console.WriteLine(str_cmd_get_version);
                sp.Write(str_cmd_get_version);
                Thread.Sleep(300);
                Console.WriteLine("timeout = " + sp.ReadTimeout);
                // ReadExisting does not wait: it returns only what arrived during the 300 ms
                // sleep, so a slower reply counts as a failure.
                string version_str = sp.ReadExisting();
                Trace.WriteLine(string.Format("QFocuser connect : version check {0}", version_str));

                if (version_str.Contains("version"))
                {
                    // Changes only the swatch colour and the log text; driver_connected is not
                    // changed by the probe.
                    radioButton_connected.BackColor = Color.GreenYellow;
                    label_auto.Text = label_auto.Text + "\r\n[" + comName_test + "]  ok :" + version_str;
                }
                else
                {

                    radioButton_connected.BackColor = Color.Gray;
                    Trace.WriteLine(string.Format("QFocuser connect : version check error {0}", version_str));
                    label_auto.Text = label_auto.Text + "\r\n[" + comName_test + "]  failed :" + version_str;
                }
                Thread.Sleep(200);

                sp.Close();

            }
            catch (Exception ex)
            {
                Trace.WriteLine(string.Format("QFocuser connect :  error {0} port{1}", ex.Message, comName_test));
                // Closing a SerialPort that never opened does not throw, so this is also fine when
                // Open itself failed.
                sp.Close();
                label_auto.Text = label_auto.Text + "\r\n [" + comName_test + "]  failed :" + ex.Message;
            }
        }

        /// <summary>
        /// Uses the combo's Text rather than SelectedItem, so the -1 reset in button_test_con_Click
        /// arrives as an empty string and is skipped.
        /// </summary>
        private void comboBoxComPort_SelectedIndexChanged(object sender, EventArgs e)
        {
            String com_name = comboBoxComPort.Text;

            // No probe while connected, because the port may already be open by the live driver.
            if (!driver_connected && (com_name.Length > 0))
            {
                checkComPort(com_name);
            }
            else
            {
            }
        }

        private void chkTrace_CheckedChanged(object sender, EventArgs e)
        {

        }






        private void checkBox_revret_dir_CheckedChanged(object sender, EventArgs e)
        {
            driver_revert_dir = checkBox_revret_dir.Checked;
        }


        private void checkBox_out_sensor_temp_CheckedChanged(object sender, EventArgs e)
        {
            driver_out_ntc = checkBox_out_sensor_temp.Checked;
        }



        private void numericUpDown_max_step_ValueChanged(object sender, EventArgs e)
        {
            // The decimal value is whole because the control shows no decimal places, so the int
            // cast loses nothing.
            driver_step_limit = (int)numericUpDown_max_step.Value;
        }

        /// <summary>
        /// Looks up every label in the chosen table. An empty or unknown combo text throws
        /// KeyNotFoundException. "reset_position" fills both the hidden checkbox and the zero
        /// button.
        /// </summary>
        private void comboBox1_SelectedIndexChanged(object sender, EventArgs e)
        {
            driver_lang_name = comboBox_language.Text;
            cmdCancel.Text = languageMap[driver_lang_name]["cancel"];
            button_test_con.Text = languageMap[driver_lang_name]["auto"];
            label_com_port.Text = languageMap[driver_lang_name]["com_port"];
            checkBox_revret_dir.Text = languageMap[driver_lang_name]["revert"];
            checkBox_reset_pos.Text = languageMap[driver_lang_name]["reset_position"];
            button_reset_to_zero.Text = languageMap[driver_lang_name]["reset_position"];
            checkBox_out_sensor_temp.Text = languageMap[driver_lang_name]["out_ntc"];
            label_max_step.Text = languageMap[driver_lang_name]["max_limit"];
            checkBox_keep_force.Text = languageMap[driver_lang_name]["keep_force"];
            checkBox_high_speed.Text = languageMap[driver_lang_name]["high_speed"];
            label_current_pos.Text = languageMap[driver_lang_name]["current_position"];
            label_note_keep_force.Text = languageMap[driver_lang_name]["label_note_set_keep_force"];
            label_note_set_pos.Text= languageMap[driver_lang_name]["label_note_set_pos_as"];
            label_note_out_sensor.Text= languageMap[driver_lang_name]["label_note_set_out_sensor"];
            label_note_set_limit.Text = languageMap[driver_lang_name]["label_note_set_limit"];
        }

        private void numericUpDown_init_position_ValueChanged(object sender, EventArgs e)
        {
            driver_init_position_value = (int)numericUpDown_init_position.Value;
        }

        /// <summary>
        /// Relative move inward. With Position 5000 and a step of 300 it calls Move(4700). Both
        /// move buttons are disabled first, and the timer enables them again once the focuser
        /// stops.
        /// </summary>
        private void button_in_Click(object sender, EventArgs e)
        {
            this.button_in.Enabled = false;
            this.button_out.Enabled = false;

            // The step box allows 100..10000 in steps of 100, so the step is always positive.
            int move_step = (int)numericUpDown_move.Value;
            if (this.driver_entity.Connected)
            {
                Trace.WriteLine(string.Format("QFocuser test move- :    {0} ", move_step));
                // The target is computed from Position as read at click time, not from any earlier
                // target.
                this.driver_entity.Move(this.driver_entity.Position - move_step);
                // Start does nothing more if the timer is already running from Load.
                this.timer_check_moving.Start();
            }
            else
            {
                Trace.WriteLine(string.Format("QFocuser test move- :  error  {0} ", move_step));
            }

        }

        /// <summary>
        /// Same as button_in_Click but adds the step; for example, 5000 + 300 moves to 5300.
        /// </summary>
        private void button_out_Click(object sender, EventArgs e)
        {
            this.button_in.Enabled = false;
            this.button_out.Enabled = false;
            int move_step = (int)numericUpDown_move.Value;

            if (this.driver_entity.Connected)
            {
                Trace.WriteLine(string.Format("QFocuser test move+ :   {0} ", move_step));
                this.driver_entity.Move(this.driver_entity.Position + move_step);
                this.timer_check_moving.Start();
            }
            else
            {
                Trace.WriteLine(string.Format("QFocuser test move+ :  error {0} ", move_step));
            }
        }

        /// <summary>
        /// Runs every 1000 ms. Each control state is tied to IsMoving. Position is shown only once
        /// the focuser has stopped, and the temperature only when the sensor box is ticked.
        /// </summary>
        private void timer_check_moving_Tick(object sender, EventArgs e)
        {
            if (driver_entity.Connected)
            {
                this.button_in.Enabled = !this.driver_entity.IsMoving;
                this.button_out.Enabled = !this.driver_entity.IsMoving;
                this.button_reset_to_zero.Enabled = !this.driver_entity.IsMoving;
                if (!this.driver_entity.IsMoving)
                {
                    this.label_pos.Text = this.driver_entity.Position.ToString();
                }
                if (checkBox_out_sensor_temp.Checked)
                { 
                    this.label_out_sensor_value.Text = this.driver_entity.Temperature.ToString();
                }    
            }

        }

        /// <summary>
        /// Passes the value from the set-position box, not zero, so the device takes the current
        /// spot as that coordinate (for example 2000).
        /// </summary>
        private void button_reset_to_zero_Click(object sender, EventArgs e)
        {
            if (driver_entity.Connected)
            {
                Trace.WriteLine(string.Format("QFocuser set zero :  "));
                this.driver_entity.ResetCurrentPosToZero((int)numericUpDown_init_position.Value);

            }
            else
            {
                Trace.WriteLine(string.Format("QFocuser set zero :  not connected "));

            }
        }

        /// <summary>
        /// Shared Paint handler for all the flat checkboxes. It draws an OrangeRed Wingdings glyph
        /// in a 22×22 box, 4 px left and 4 px down from the clip rectangle's corner, only when the
        /// box is checked.
        /// </summary>
        private void checkBox_revret_dir_Paint(object sender, PaintEventArgs e)
        {
            CheckBox chk = (CheckBox)sender;

            //创建画对号需要用的东西
            Point locNew = new Point(
                e.ClipRectangle.Left - 4,
                e.ClipRectangle.Top + 4);
            Rectangle rectNew = new Rectangle(locNew, new Size(22, 22));

            //检测CheckBox是否被选中
            if (chk.Checked == true)
            {
                //如果被选则画上对号
                using (Font font = new Font("Wingdings", 14, FontStyle.Bold))
                {
                    e.Graphics.DrawString("ü", font, Brushes.OrangeRed, rectNew);
                }
            }
        }

        /// <summary>
        /// The form has no border, so pressing anywhere on its background starts a system window
        /// move.
        /// </summary>
        private void SetupDialogForm_MouseDown(object sender, MouseEventArgs e)
        {
            ReleaseCapture();
            SendMessage(this.Handle, WM_SYSCOMMAND, SC_MOVE + HTCAPTION, 0);
        }




        #endregion


        private void label_auto_Click(object sender, EventArgs e)
        {

        }

        /// <summary>
        /// Always stores the choice. The device is told only while connected; otherwise the stored
        /// value is used elsewhere.
        /// </summary>
        private void checkBox_high_speed_CheckedChanged(object sender, EventArgs e)
        {
            driver_speed_high = checkBox_high_speed.Checked;
            if (driver_connected)
            {
                driver_entity.SetMotorSpeed(checkBox_high_speed.Checked?true:false);
            }    
        }

        private void button_in_MouseDown(object sender, MouseEventArgs e)
        {

        }

        /// <summary>
        /// Wired to both MouseEnter and MouseHover. Shows the orange arrow when connected and the
        /// gray one when not.
        /// </summary>
        private void button_in_MouseHover(object sender, EventArgs e)
        {
            button_in.BackgroundImage = driver_connected ? Resources.bg_l_orange : Resources.bg_l_gray;

        }

        private void button_out_MouseHover(object sender, EventArgs e)
        {
            button_out.BackgroundImage = driver_connected ? Resources.bg_r_orange : Resources.bg_r_gray;
        }

        /// <summary>
        /// Shared MouseLeave handler for both arrows; it puts back both normal images.
        /// </summary>
        private void button_out_MouseLeave(object sender, EventArgs e)
        {
            button_out.BackgroundImage = Resources.bg_r;
            button_in.BackgroundImage = Resources.bg_l;

        }

        /// <summary>
        /// Picks the image by driver_connected, not by the button's own Enabled state, so disabling
        /// it during a move keeps the normal image.
        /// </summary>
        private void button_in_EnabledChanged(object sender, EventArgs e)
        {
            button_in.BackgroundImage = driver_connected ? Resources.bg_l : Resources.bg_l_gray; ;
        }

        private void button_out_EnabledChanged(object sender, EventArgs e)
        {
            button_out.BackgroundImage = driver_connected ? Resources.bg_r : Resources.bg_r_gray;
        }
    }
}
