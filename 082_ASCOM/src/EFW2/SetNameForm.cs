/*
 * Dialog with one grid row per filter slot showing its position, name and focus offset, where
 * every edit is saved. The constructor fills the rows from the two arrays. CellBeginEdit remembers
 * the cell's text so that CellEndEdit can put it back when the input is empty, contains a
 * semicolon, or is not a signed whole number in the offset column. saveConfig writes each row to
 * IniFile under the serial's section and also stores semicolon-joined lists in the application
 * settings, which is why semicolons are refused. Headers and warnings switch to Chinese when the
 * current culture is zh-cn.
 */
using System;
using System.Windows.Forms;
using System.Globalization;

namespace ASCOM.EFW2
{
    public partial class SetNameForm : Form
    {
        /// <summary>
        /// The culture name is lower-cased so it can be compared exactly with "zh-cn".
        /// </summary>
        string Lang = CultureInfo.CurrentCulture.Name.ToLower();
        /// <summary>
        /// Holds the cell's text from when editing started, and is set only when the cell had a
        /// value.
        /// </summary>
        private String valBeforeEdit;
        private string m_SN;
        IniFile ini = new IniFile();
        public SetNameForm(string[] slotName, string[] FocusOffset,string SN)
        {
            InitializeComponent();
            if (Lang == "zh-cn")
            {
                slot.HeaderText = "位置";
                name.HeaderText = "滤镜名称";
                FocusOffsets.HeaderText = "偏焦";


            }

            // Row i shows position i+1. FocusOffset needs at least as many entries as slotName, or
            // the indexer throws.
            dataGridView_slotName.Rows.Add(slotName.GetLength(0));

            for (int i = 0; i < slotName.GetLength(0); i++)
            {
                dataGridView_slotName.Rows[i].Cells["slot"].Value = (i + 1).ToString();
                dataGridView_slotName.Rows[i].Cells["name"].Value = slotName[i];
                dataGridView_slotName.Rows[i].Cells["FocusOffsets"].Value = FocusOffset[i];
            }
            m_SN = SN;
        }

        /// <summary>
        /// Both lists are rebuilt from scratch each time, so names Red and Green give "Red;Green;",
        /// with a trailing separator. Each row is also written as Slot{n} and FocusOffset{n} in the
        /// INI section for m_SN. The settings are assigned here but not saved.
        /// </summary>
        private void saveConfig()
        {
            string strName = "";
            string strFocusOffset = ""; 
            for (int i = 0; i < this.dataGridView_slotName.Rows.Count; i++)
            {
                strName += this.dataGridView_slotName.Rows[i].Cells["name"].Value.ToString();
                strName += ";";

                strFocusOffset += this.dataGridView_slotName.Rows[i].Cells["FocusOffsets"].Value.ToString();
                strFocusOffset += ";";

                ini.writeValue(m_SN, "Slot"+(i+1).ToString(), this.dataGridView_slotName.Rows[i].Cells["name"].Value.ToString());
                ini.writeValue(m_SN, "FocusOffset" + (i + 1).ToString(), this.dataGridView_slotName.Rows[i].Cells["FocusOffsets"].Value.ToString());
            }
            Properties.Settings.Default.SlotName = strName;
            Properties.Settings.Default.FocusOffsets = strFocusOffset;
        }

        /// <summary>
        /// The button's DialogResult closes the dialog after this handler has run.
        /// </summary>
        private void button_OK_Click(object sender, EventArgs e)
        {
            saveConfig();
        }

        /// <summary>
        /// Checks the finished cell, puts back valBeforeEdit on bad input, and then saves all rows
        /// whatever the outcome.
        /// </summary>
        private void dataGridView_slotName_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {
            // A cell the user cleared has a null value.
            if (dataGridView_slotName.CurrentCell.Value == null)
            {
              
                if (Lang == "zh-cn")
                {
                    MessageBox.Show("不能为空", "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                   
                }
                else
                {
                    MessageBox.Show("Input cant be empty", "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
                dataGridView_slotName.CurrentCell.Value = valBeforeEdit;
            }
            else
            {
                string str = dataGridView_slotName.CurrentCell.Value.ToString();
                
                if (str.IndexOf(";") > -1)
                {
                    
                    if (Lang == "zh-cn")
                    {
                        MessageBox.Show("不能含有\";\"", "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);

                    }
                    else
                    {
                        MessageBox.Show("Input cant contain \";\"", "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    }
                    dataGridView_slotName.CurrentCell.Value = valBeforeEdit;
                }
                // In the offset column only digits are accepted, with an optional leading + or -
                // that has more text after it.
                if (dataGridView_slotName.Columns[dataGridView_slotName.CurrentCell.ColumnIndex].Name.ToString() == "FocusOffsets")
                {
                    byte ascArd;
                    bool bParseError = false;
                    for (int x = 0; x < str.Length; x++)
                    {
                        // Characters above 255 become 0 so Convert.ToByte cannot throw, and 0 then
                        // counts as a non-digit. The codes 48 to 57 are '0' to '9'.
                        ascArd = str[x] > 255 ? (byte)0 : Convert.ToByte(str[x]);
                        if (ascArd < 48 || ascArd> 57)
                        {
                            // A sign in the first place is skipped when another character follows
                            // it, so "-12" passes. A lone "-" falls through to the error.
                            if ((ascArd == 45 || ascArd == 43) && x == 0)
                            {
                                if (str.Length > x + 1)
                                {
                                    byte c = str[x + 1] > 255 ? (byte)0 : Convert.ToByte(str[x + 1]);
                                    if (ascArd < 48 || ascArd > 57)
                                    {
                                        continue;
                                    }
                                }

                            }
                            if (Lang == "zh-cn")
                            {
                                MessageBox.Show("输入必须是数字", "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);

                            }
                            else
                            {
                                MessageBox.Show("Input must be numeric", "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                            }
                            dataGridView_slotName.CurrentCell.Value = valBeforeEdit;
                            bParseError = true;
                            break;
                        }
                    }
                    if (!bParseError)
                    {
                        // The parsed number replaces the typed text, so "+7" becomes the int 7 in
                        // the cell.
                        dataGridView_slotName.CurrentCell.Value = int.Parse(str);
                    }
                }
            }
            saveConfig();
        }

        private void dataGridView_slotName_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            // An empty cell leaves the earlier valBeforeEdit unchanged, and that value is what
            // CellEndEdit restores.
            if (dataGridView_slotName.CurrentCell.Value != null)
            {
                valBeforeEdit = dataGridView_slotName.CurrentCell.Value.ToString();
            }
        }


    }
}
