/*
 * Copies the focuser's static settings into the controls, clamping each value into its control's
 * range so that setting Value cannot throw. OK writes the controls back into those statics, then
 * sends five frames in a fixed order over the setup dialog's shared port, pausing after each one.
 * Cancel changes nothing, since only the OK handler touches Focuser or the port.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using System.Runtime.InteropServices;
namespace ASCOM.MelleLix
{
    /// <summary>
    /// The advanced settings, opened from the setup dialog's "Advanced" menu while its link (SetupDialogForm.serialPort1)
    /// is open: motor speed, reverse, hang-up and the backlash in and out. It starts from the values that the setup
    /// dialog last read from the focuser; OK sends each of them in the focuser's frames, whose query forms the setup
    /// dialog uses (":Z000000#", ":R000002#", ":F000002#", ":B000000#"), and the setup dialog keeps them in the
    /// Profile when it closes.
    /// </summary>
    [ComVisible(false)]					// Form not registered for COM!
    public class advancedsetup : Form
    {
        private System.Windows.Forms.Label lspeed;
        private System.Windows.Forms.NumericUpDown motorspeed;
        private System.Windows.Forms.CheckBox chkReverse;
        private System.Windows.Forms.CheckBox chkHangup;
        private System.Windows.Forms.CheckBox chkBackin;
        private System.Windows.Forms.NumericUpDown backin;
        private System.Windows.Forms.CheckBox chkBackout;
        private System.Windows.Forms.NumericUpDown backout;
        private System.Windows.Forms.Button cmdOK;
        private System.Windows.Forms.Button cmdCancel;

        public advancedsetup()
        {
            InitializeComponent();
            // For example, a stored speed of 0 shows as 1, and 150000 shows as 99999. The clamp
            // matches the Minimum and Maximum that InitializeComponent sets, so that call must run
            // first; otherwise the default maximum of 100 would reject larger speeds.
            motorspeed.Value = Math.Max(1, Math.Min(99999, Focuser.mymotorspeed));
            chkReverse.Checked = Focuser.motorreverseState;
            chkHangup.Checked = Focuser.motorhangupState;
            chkBackin.Checked = Focuser.backinState;
            // Backlash fits 0 to 999 because the B frame carries three digits of steps.
            backin.Value = Math.Max(0, Math.Min(999, Focuser.mybackin));
            chkBackout.Checked = Focuser.backoutState;
            backout.Value = Math.Max(0, Math.Min(999, Focuser.mybackout));
            if (Focuser.languagechn)
            {
                lspeed.Text = "电机速度";
                chkReverse.Text = "电机反向";
                chkHangup.Text = "电机挂起";
                chkBackin.Text = "向内回差";
                chkBackout.Text = "向外回差";
                cmdOK.Text = "确认";
                cmdCancel.Text = "取消";
                this.Text = "高级设置";
            }
        }

        // One frame: the letter and six digits, e.g. ('Z', 6) gives ":Z000006#". No reply is read.
        private void send(char letter, int value)
        {
            string command = ":" + letter + string.Format("{0:000000}", value) + "#";
            SetupDialogForm.t2.LogMessage("advancedsetup", command);
            // Input left over from earlier exchanges is discarded before this frame goes out.
            SetupDialogForm.serialPort1.ClearBuffers();
            SetupDialogForm.serialPort1.Transmit(command);
            // Five frames at 200 ms each keep the UI thread busy for about a second after OK.
            Thread.Sleep(200);
        }

        private void cmdOK_Click(object sender, EventArgs e)
        {
            // The statics change before any frame is sent, so they hold the new values even if a
            // send throws.
            Focuser.mymotorspeed = (int)motorspeed.Value;
            Focuser.motorreverseState = chkReverse.Checked;
            Focuser.motorhangupState = chkHangup.Checked;
            Focuser.backinState = chkBackin.Checked;
            Focuser.mybackin = (int)backin.Value;
            Focuser.backoutState = chkBackout.Checked;
            Focuser.mybackout = (int)backout.Value;
            send('Z', Focuser.mymotorspeed);
            send('R', Focuser.motorreverseState ? 1 : 0);
            send('F', Focuser.motorhangupState ? 0 : 1);        // as read: 0 hung, 1 not
            // Backlash: tag 1 (in) or 2 (out), the on/off flag, three digits of steps: ":B011050#".
            send('B', 10000 + (Focuser.backinState ? 1000 : 0) + Focuser.mybackin);
            // For example, backlash out enabled with 50 steps gives 20000 + 1000 + 50 = 21050,
            // sent as ":B021050#". Disabled with 0 steps gives ":B020000#".
            send('B', 20000 + (Focuser.backoutState ? 1000 : 0) + Focuser.mybackout);
        }

        private void InitializeComponent()
        {
            this.lspeed = new System.Windows.Forms.Label();
            this.motorspeed = new System.Windows.Forms.NumericUpDown();
            this.chkReverse = new System.Windows.Forms.CheckBox();
            this.chkHangup = new System.Windows.Forms.CheckBox();
            this.chkBackin = new System.Windows.Forms.CheckBox();
            this.backin = new System.Windows.Forms.NumericUpDown();
            this.chkBackout = new System.Windows.Forms.CheckBox();
            this.backout = new System.Windows.Forms.NumericUpDown();
            this.cmdOK = new System.Windows.Forms.Button();
            this.cmdCancel = new System.Windows.Forms.Button();
            this.lspeed.Location = new System.Drawing.Point(10, 14);
            this.lspeed.Size = new System.Drawing.Size(110, 20);
            this.lspeed.Text = "Motor Speed";
            this.motorspeed.Location = new System.Drawing.Point(130, 12);
            this.motorspeed.Size = new System.Drawing.Size(80, 25);
            this.motorspeed.Minimum = 1;
            this.motorspeed.Maximum = 99999;
            this.motorspeed.Name = "motorspeed";
            this.chkReverse.Location = new System.Drawing.Point(10, 44);
            this.chkReverse.Size = new System.Drawing.Size(200, 24);
            this.chkReverse.Text = "Reverse";
            this.chkReverse.Name = "chkReverse";
            this.chkHangup.Location = new System.Drawing.Point(10, 72);
            this.chkHangup.Size = new System.Drawing.Size(200, 24);
            this.chkHangup.Text = "Motor Hangup";
            this.chkHangup.Name = "chkHangup";
            this.chkBackin.Location = new System.Drawing.Point(10, 102);
            this.chkBackin.Size = new System.Drawing.Size(115, 24);
            this.chkBackin.Text = "Backlash In";
            this.chkBackin.Name = "chkBackin";
            this.backin.Location = new System.Drawing.Point(130, 102);
            this.backin.Size = new System.Drawing.Size(80, 25);
            this.backin.Maximum = 999;
            this.backin.Name = "backin";
            this.chkBackout.Location = new System.Drawing.Point(10, 132);
            this.chkBackout.Size = new System.Drawing.Size(115, 24);
            this.chkBackout.Text = "Backlash Out";
            this.chkBackout.Name = "chkBackout";
            this.backout.Location = new System.Drawing.Point(130, 132);
            this.backout.Size = new System.Drawing.Size(80, 25);
            this.backout.Maximum = 999;
            this.backout.Name = "backout";
            this.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.cmdOK.Location = new System.Drawing.Point(40, 170);
            this.cmdOK.Size = new System.Drawing.Size(79, 28);
            this.cmdOK.Text = "OK";
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Click += new System.EventHandler(this.cmdOK_Click);
            this.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.cmdCancel.Location = new System.Drawing.Point(131, 170);
            this.cmdCancel.Size = new System.Drawing.Size(79, 28);
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.Name = "cmdCancel";
            this.AcceptButton = this.cmdOK;
            this.CancelButton = this.cmdCancel;
            this.BackColor = System.Drawing.Color.Maroon;
            this.ClientSize = new System.Drawing.Size(224, 210);
            this.Controls.AddRange(new System.Windows.Forms.Control[] { this.lspeed, this.motorspeed, this.chkReverse,
                this.chkHangup, this.chkBackin, this.backin, this.chkBackout, this.backout, this.cmdOK, this.cmdCancel });
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "advancedsetup";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Advanced Setup";
        }
    }
}
