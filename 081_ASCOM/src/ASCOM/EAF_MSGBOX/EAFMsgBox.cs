/*
 * Two WinForms dialogs that act on the device through the EAF SDK or report a choice back to the
 * driver, each choosing Chinese or English text from the current culture name. RWIDForm shows the
 * text between the first '(' and the final ')' of the device name and, on Apply, writes it as an
 * 8-byte ID through SetID. TipsMsgBox is the firmware prompt that CheckFirmwareVer shows modally;
 * it returns the user's choice in its DonotAskAgain field and can open the upgrade download with
 * the shell.
 */
using AlvaRa.EAFSDK;
using System;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Windows.Forms;

namespace ASCOM.EAF_MSGBOX
{
    public class RWIDForm : System.Windows.Forms.Form
    {
        private System.ComponentModel.IContainer components;
        private TextBox textBox_ID;
        private Button button_ok;
        /// <summary>
        /// Device ID given to GetProperty and SetID; fixed at construction.
        /// </summary>
        private int iCamID;
        /// <summary>
        /// Last accepted text of at most 8 characters, restored when an edit goes over the limit;
        /// null until the first edit.
        /// </summary>
        private string oldText;

        protected override void Dispose(bool disposing)
        {
            if (disposing && this.components != null)
                this.components.Dispose();
            base.Dispose(disposing);
        }

        /// <summary>
        /// The Apply button carries DialogResult.OK, and TextChanged is wired to the length check.
        /// </summary>
        private void InitializeComponent()
        {
            this.textBox_ID = new System.Windows.Forms.TextBox();
            this.button_ok = new System.Windows.Forms.Button();
            this.SuspendLayout();
            this.textBox_ID.Location = new System.Drawing.Point(31, 12);
            this.textBox_ID.Name = "textBox_ID";
            this.textBox_ID.Size = new System.Drawing.Size(195, 21);
            this.textBox_ID.TabIndex = 1;
            this.textBox_ID.TextChanged += new System.EventHandler(this.textBox_ID_TextChanged);
            this.button_ok.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.button_ok.Location = new System.Drawing.Point(88, 44);
            this.button_ok.Name = "button_ok";
            this.button_ok.Size = new System.Drawing.Size(72, 23);
            this.button_ok.TabIndex = 2;
            this.button_ok.Text = "Apply";
            this.button_ok.UseVisualStyleBackColor = true;
            this.button_ok.Click += new System.EventHandler(this.button_ok_Click);
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(260, 79);
            this.Controls.Add((System.Windows.Forms.Control)this.button_ok);
            this.Controls.Add((System.Windows.Forms.Control)this.textBox_ID);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RWIDForm";
            this.Text = "RWIDForm";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        /// <summary>
        /// Lowercased culture name; only "zh-cn" selects Chinese text, and every other culture gets
        /// English.
        /// </summary>
        string Lang = CultureInfo.CurrentCulture.Name.ToLower();

        public RWIDForm(int ID)
        {
            this.InitializeComponent();
            if (Lang == "zh-cn")
            {
                this.Text = "编辑名称(最长8个字符)";
                this.button_ok.Text = "应用";
            }
            else
            {
                this.Text = "Edit Name(8 characters maximum)";
                this.button_ok.Text = "Apply";
            }
            this.iCamID = ID;
            EAFdll.EAF_INFO EAFInfo;
            EAFdll.EAF_ERROR_CODE ret = EAFdll.GetProperty(this.iCamID, out EAFInfo);
            // Only a name that ends in ')' and holds a '(' is parsed; otherwise, or if GetProperty
            // fails, the box starts empty.
            if ((ret == EAFdll.EAF_ERROR_CODE.EAF_ERROR_SUCCESS) &&
        EAFInfo.Name.Contains('(') &&
        EAFInfo.Name.Contains(')') &&
        EAFInfo.Name.EndsWith(")"))
            {
                int position1 = EAFInfo.Name.IndexOf('(');
                int position2 = EAFInfo.Name.LastIndexOf(')');
                // For "EAF(ab12)", position1 is 3 and position2 is 8, so length is 5 and
                // Substring(4, 4) gives "ab12".
                int length = position2 - position1;
                string strID = EAFInfo.Name.Substring(position1 + 1, length - 1);
                this.textBox_ID.Text = strID;
            }
        }

        /// <summary>
        /// Returns the box text as it stands, whether or not Apply succeeded.
        /// </summary>
        public string getTextBoxStr()
        {
            return this.textBox_ID.Text;
        }

        /// <summary>
        /// Undoes any edit past 8 characters: pasting 10 characters into a box holding "abc"
        /// restores "abc". Restoring the text raises this handler again, which then only records
        /// the restored value.
        /// </summary>
        private void textBox_ID_TextChanged(object sender, EventArgs e)
        {
            if (this.textBox_ID.Text.Length > 8)
                this.textBox_ID.Text = this.oldText;
            else
                this.oldText = this.textBox_ID.Text;
        }

        private void button_ok_Click(object sender, EventArgs e)
        {
            EAFdll.EAF_ID id;
            // The ID is a fixed 8-byte buffer: text is encoded in the system ANSI code page,
            // copied from index 0 and cut at 8 bytes, with unused bytes left zero. Eight ASCII
            // characters fill it exactly; in a double-byte code page, only 4 two-byte characters
            // fit whole.
            id.id = new byte[8];
            byte[] bytes = Encoding.Default.GetBytes(this.textBox_ID.Text);
            // copy the bytes into the fixed-size id array starting from index 0
            Array.Copy(bytes, id.id, Math.Min(bytes.Length, id.id.Length));
            EAFdll.EAF_ERROR_CODE ret = EAFdll.SetID(this.iCamID, id);
            // A failed SetID only shows a message; the button's DialogResult still closes the
            // dialog with OK.
            if (ret != EAFdll.EAF_ERROR_CODE.EAF_ERROR_SUCCESS)
            {
                if (Lang == "zh-cn")
                {
                    MessageBox.Show("修改失败");
                    //修改失败
                }
                else
                {
                    MessageBox.Show("Change fail");
                    //修改失败
                }
            }

        }
    }

    public class TipsMsgBox : System.Windows.Forms.Form
    {
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.Label lbShowInfo;
        private System.Windows.Forms.Button btnUpdate;
        private System.Windows.Forms.Button btnIgnore;
        private System.Windows.Forms.Button btnDonotAsk;
        private System.Windows.Forms.Label lbAttention;
        private System.Windows.Forms.Label lbAttention2;

        string Lang = CultureInfo.CurrentCulture.Name.ToLower();
        /// <summary>
        /// Read by CheckFirmwareVer after the dialog closes; stays "false" unless the don't-remind
        /// button is pressed.
        /// </summary>
        public string DonotAskAgain="false";
        public TipsMsgBox()
        {

            this.InitializeComponent();
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            // Positions and sizes set here replace the layout from InitializeComponent; the
            // Chinese layout uses a narrower window and narrower buttons.
            this.lbShowInfo.Location = new System.Drawing.Point(30, 30);
            if (this.Lang == "zh-cn")
            {
                this.Size = new System.Drawing.Size(750, 250);
                this.lbAttention.Location = new System.Drawing.Point(30, 80);
                this.lbAttention2.Location = new System.Drawing.Point(30, 95);
                this.btnUpdate.Location = new System.Drawing.Point(30, 124);
                this.btnIgnore.Location = new System.Drawing.Point(250, 124);
                this.btnDonotAsk.Location = new System.Drawing.Point(480, 124);
                this.btnUpdate.Size = this.btnIgnore.Size = this.btnDonotAsk.Size = new System.Drawing.Size(180, 42);
            }
            else
            {
                this.Size = new System.Drawing.Size(800, 250);
                this.lbAttention.Location = new System.Drawing.Point(30, 65);
                this.lbAttention2.Location = new System.Drawing.Point(30, 85);
                this.btnUpdate.Location = new System.Drawing.Point(30, 124);
                this.btnIgnore.Location = new System.Drawing.Point(277, 124);
                this.btnDonotAsk.Location = new System.Drawing.Point(524, 124);
                this.btnUpdate.Size = this.btnIgnore.Size = this.btnDonotAsk.Size = new System.Drawing.Size(220, 42);
            }

            if (this.Lang == "zh-cn")
            {
                this.Text = "EAF固件升级";
                this.lbShowInfo.Text = "当前EAF固件版本过低，为正常使用EAF，请下载更新工具并升级EAF固件。";
                this.lbAttention.Text = "此版本固件在零度以下使用可能会有异常，严重时可能会导致后续不能升级，我们强烈建议您下载更新工具进行更新。";
                // The Chinese notice fits in the first label, so the second one is blanked.
                this.lbAttention2.Text = "";
                this.btnUpdate.Text = "下载更新工具";
                this.btnIgnore.Text = "继续使用";
                this.btnDonotAsk.Text = "不要再提醒我";
            }
            else
            {
                this.Text = "EAF Firmware Update";
                this.lbShowInfo.Text = "Current EAF firmware version is too old，please download the tool and upgrade the firmware.";
                this.lbAttention.Text = "Current firmware may work abnormal when using in temperature below 0°C and cause failure of upgrading. ";
                this.lbAttention2.Text = "We strongly recommend that you download the tool to upgrade.";
                this.btnUpdate.Text = "Download the upgrade tool";
                this.btnIgnore.Text = "Continue to use";
                this.btnDonotAsk.Text = "Don't remind me again";
            }

        }

        /// <summary>
        /// Opens the download address for the current language, then closes; DonotAskAgain stays
        /// "false", so the prompt returns on the next connect.
        /// </summary>
        private void btnUpdate_Click(object sender, EventArgs e)
        {
            if (this.Lang == "zh-cn")
            {
                System.Diagnostics.Process.Start("http://cn.firmware.example/softwares/EAF_EFW_FWUpdate.zip");
            }
            else
            {
                System.Diagnostics.Process.Start("https://firmware.example/software/EAF_EFW_FWUpdate.zip");
            }

            this.Close();
        }

        /// <summary>
        /// Closes without touching DonotAskAgain, so the prompt appears again next time.
        /// </summary>
        private void btnIgnore_Click(object sender, EventArgs e)
        {
            this.Close();
        }

        private void btnDonotAsk_Click(object sender, EventArgs e)
        {
            // "true" is the value CheckFirmwareVer compares against before prompting.
            this.DonotAskAgain = "true";
            this.Close();
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (this.components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }


        /// <summary>
        /// AcceptButton and CancelButton below map Enter to the download button and Esc to
        /// continue.
        /// </summary>
        private void InitializeComponent()
        {
            this.lbShowInfo = new System.Windows.Forms.Label();
            this.btnUpdate = new System.Windows.Forms.Button();
            this.btnIgnore = new System.Windows.Forms.Button();
            this.btnDonotAsk = new System.Windows.Forms.Button();
            this.lbAttention = new System.Windows.Forms.Label();
            this.lbAttention2 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lbShowInfo
            // 
            this.lbShowInfo.AutoSize = true;
            this.lbShowInfo.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.lbShowInfo.Location = new System.Drawing.Point(60, 52);
            this.lbShowInfo.Name = "lbShowInfo";
            this.lbShowInfo.Size = new System.Drawing.Size(72, 16);
            this.lbShowInfo.TabIndex = 0;
            this.lbShowInfo.Text = "ShowInfo";
            // 
            // btnUpdate
            // 
            this.btnUpdate.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnUpdate.Location = new System.Drawing.Point(12, 144);
            this.btnUpdate.Name = "btnUpdate";
            this.btnUpdate.Size = new System.Drawing.Size(155, 23);
            this.btnUpdate.TabIndex = 1;
            this.btnUpdate.Text = "Go to Update";
            this.btnUpdate.UseVisualStyleBackColor = true;
            this.btnUpdate.Click += new System.EventHandler(this.btnUpdate_Click);
            // 
            // btnIgnore
            // 
            this.btnIgnore.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnIgnore.Location = new System.Drawing.Point(33, 188);
            this.btnIgnore.Name = "btnIgnore";
            this.btnIgnore.Size = new System.Drawing.Size(164, 23);
            this.btnIgnore.TabIndex = 2;
            this.btnIgnore.Text = "Continue to use";
            this.btnIgnore.UseVisualStyleBackColor = true;
            this.btnIgnore.Click += new System.EventHandler(this.btnIgnore_Click);
            // 
            // btnDonotAsk
            // 
            this.btnDonotAsk.Font = new System.Drawing.Font("宋体", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(134)));
            this.btnDonotAsk.Location = new System.Drawing.Point(63, 227);
            this.btnDonotAsk.Name = "btnDonotAsk";
            this.btnDonotAsk.Size = new System.Drawing.Size(184, 23);
            this.btnDonotAsk.TabIndex = 3;
            this.btnDonotAsk.Text = "Don\'t remind me again";
            this.btnDonotAsk.UseVisualStyleBackColor = true;
            this.btnDonotAsk.Click += new System.EventHandler(this.btnDonotAsk_Click);

            this.lbAttention.AutoSize = true;
            this.lbAttention.ForeColor = System.Drawing.SystemColors.ControlDark;
            this.lbAttention.Location = new System.Drawing.Point(63, 92);
            this.lbAttention.Name = "lbAttention";
            this.lbAttention.Size = new System.Drawing.Size(59, 12);
            this.lbAttention.TabIndex = 4;
            this.lbAttention.Text = "Attention";

            this.lbAttention2.AutoSize = true;
            this.lbAttention2.ForeColor = System.Drawing.SystemColors.ControlDark;
            this.lbAttention2.Location = new System.Drawing.Point(65, 108);
            this.lbAttention2.Name = "lbAttention2";
            this.lbAttention2.Size = new System.Drawing.Size(65, 12);
            this.lbAttention2.TabIndex = 5;
            this.lbAttention2.Text = "Attention2";
            // 
            // TipsMsgBox
            // 
            this.AcceptButton = this.btnUpdate;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnIgnore;
            this.ClientSize = new System.Drawing.Size(284, 262);

            this.Controls.Add(this.lbAttention2);
            this.Controls.Add(this.lbAttention);
            this.Controls.Add(this.btnDonotAsk);
            this.Controls.Add(this.btnIgnore);
            this.Controls.Add(this.btnUpdate);
            this.Controls.Add(this.lbShowInfo);
            this.Name = "TipsMsgBox";
            this.Text = "TipsMsgBox";
            this.ResumeLayout(false);
            this.PerformLayout();

        }
    }
}
