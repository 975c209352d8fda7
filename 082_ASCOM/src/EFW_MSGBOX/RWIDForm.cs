/*
 * Lets the user edit the name stored on a filter wheel. The constructor fills the text box with
 * the text inside the wheel name's trailing parentheses. The text-changed handler holds input to
 * eight characters. Apply encodes the text into an eight-byte ID, writes it with SetID and shows a
 * localized message on failure.
 */
using System;
using System.Linq;
using System.Windows.Forms;
using AlvaRa.EFWSDK;
using System.Text;
using ASCOM.EFW2.Properties;
using System.Reflection;

namespace ASCOM.EFW_MSGBOX
{
    public partial class RWIDForm : Form
    {
        private int iCamID;
        private string oldText;
        private string Lang = System.Globalization.CultureInfo.CurrentCulture.Name.ToLower();
        public RWIDForm(int ID)
        {
            InitializeComponent();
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

            iCamID = ID;
            EFWdll.EFW_INFO info;
            // If the properties cannot be read, the text box is left empty.
            EFWdll.EFW_ERROR_CODE err = EFWdll.GetProperty(iCamID, out info);
            if (err == EFWdll.EFW_ERROR_CODE.EFW_SUCCESS)
            {
                if (info.Name.Contains('(') && info.Name.Contains(')'))
                {
                    if (info.Name.EndsWith(")"))
                    {
                        int p1 = info.Name.IndexOf('(');
                        int p2 = info.Name.LastIndexOf(')');
                        int len = p2 - p1;
                        // Example: the name "EFW (ab12)" gives p1 4, p2 9 and len 5, so
                        // Substring(5, 4) yields "ab12".
                        string strName = info.Name.Substring(p1 + 1, len - 1);
                        this.textBox_ID.Text = strName;
                    }
                }
            }
        }

        public string getTextBoxStr()
        {
            return this.textBox_ID.Text;
        }

        private void textBox_ID_TextChanged(object sender, EventArgs e)
        {
            // Input longer than eight characters is undone by restoring the last accepted text.
            if (textBox_ID.Text.Length > 8)
                textBox_ID.Text = oldText;
            else
                oldText = textBox_ID.Text;
        }

        private void button_ok_Click(object sender, EventArgs e)
        {
            EFWdll.EFW_ID newID;
            newID.id = new Byte[8];
            Byte[] NameByte = Encoding.Default.GetBytes(textBox_ID.Text);
            // Bytes past the eighth are dropped, and unused bytes stay zero. Encoding.Default can
            // use several bytes per character, so even eight characters may be cut.
            Array.Copy(NameByte, newID.id, Math.Min(NameByte.Length, newID.id.Length));
            if (EFWdll.EFW_ERROR_CODE.EFW_SUCCESS != EFWdll.SetID(iCamID, newID))
            {
                if (Lang == "zh-cn")
                    MessageBox.Show("修改失败");
                else
                    MessageBox.Show("Change fail");
            }
        }
    }
}
