/*
 * Reads the camera's alias when the dialog opens, holds the text box to eight characters, and on
 * Apply packs the text as ASCII into an eight-byte field and writes it to the camera. The Apply
 * button carries DialogResult.OK, so the form closes with OK unless the write fails and the click
 * handler replaces the result with Cancel.
 */
using System;
using System.Text;
using System.Windows.Forms;
using AlvaRa.ASISDK;

namespace ASCOM.ZALDETIACamera
{
    /// <summary>
    /// Edits the alias kept in the camera (eight characters at most), shown in the camera list in place of "IDn".
    /// Apply writes it to the camera and closes the form with OK.
    /// </summary>
    public class RWIDForm : Form
    {
        private int iCamID;
        private string oldText = "";
        /// <summary>
        /// The culture name is lowercased, so "zh-CN" becomes "zh-cn", which selects the Chinese
        /// captions and the Chinese failure message.
        /// </summary>
        private string Lang = System.Globalization.CultureInfo.CurrentCulture.Name.ToLower();

        public RWIDForm(int camID)
        {
            InitializeComponent();
            if (Lang == "zh-cn")
            {
                this.Text = "编辑名称(最长8个字符)";
                this.button_ok.Text = "应用";
            }
            iCamID = camID;
            ZALDETIACameraDll2.ZALDETIA_ID id;
            // If the read fails, the box stays empty.
            if (ZALDETIACameraDll2.ZALDETIAGetID(iCamID, out id) == ZALDETIACameraDll2.ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
            {
                this.textBox_ID.Text = id.ID;
            }
        }

        public string getTextBoxStr()
        {
            return this.textBox_ID.Text;
        }

        private void textBox_ID_TextChanged(object sender, EventArgs e)
        {
            // Text over eight characters reverts to the last accepted value.
            if (textBox_ID.Text.Length > 8)
                textBox_ID.Text = oldText;
            else
                oldText = textBox_ID.Text;
        }

        private void button_ok_Click(object sender, EventArgs e)
        {
            ZALDETIACameraDll2.ZALDETIA_ID newID;
            newID.id = new byte[8];
            // ASCII encoding turns any non-ASCII character into '?'. Bytes past the text stay
            // zero, and Math.Min keeps the copy within eight bytes.
            byte[] NameByte = Encoding.ASCII.GetBytes(textBox_ID.Text);
            Array.Copy(NameByte, newID.id, Math.Min(NameByte.Length, newID.id.Length));
            if (ZALDETIACameraDll2.ZALDETIASetID(iCamID, newID) != ZALDETIACameraDll2.ZALDETIA_ERROR_CODE.ZALDETIA_SUCCESS)
            {
                MessageBox.Show(Lang == "zh-cn" ? "修改失败" : "Change fail");
                // This replaces the button's OK, so a caller of ShowDialog sees Cancel after a
                // failed write.
                this.DialogResult = DialogResult.Cancel;
            }
        }

        private void InitializeComponent()
        {
            this.textBox_ID = new System.Windows.Forms.TextBox();
            this.button_ok = new System.Windows.Forms.Button();
            this.SuspendLayout();
            this.textBox_ID.Location = new System.Drawing.Point(12, 14);
            this.textBox_ID.Name = "textBox_ID";
            this.textBox_ID.Size = new System.Drawing.Size(150, 21);
            this.textBox_ID.TabIndex = 0;
            this.textBox_ID.TextChanged += new System.EventHandler(this.textBox_ID_TextChanged);
            this.button_ok.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.button_ok.Location = new System.Drawing.Point(172, 13);
            this.button_ok.Name = "button_ok";
            this.button_ok.Size = new System.Drawing.Size(70, 23);
            this.button_ok.TabIndex = 1;
            this.button_ok.Text = "Apply";
            this.button_ok.Click += new System.EventHandler(this.button_ok_Click);
            this.AcceptButton = this.button_ok;
            this.ClientSize = new System.Drawing.Size(254, 50);
            this.Controls.Add(this.textBox_ID);
            this.Controls.Add(this.button_ok);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "RWIDForm";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.Text = "Edit Name(8 characters maximum)";
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.TextBox textBox_ID;
        private System.Windows.Forms.Button button_ok;
    }
}
