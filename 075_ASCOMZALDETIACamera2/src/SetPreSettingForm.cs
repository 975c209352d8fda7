/*
 * Edits a list of presets (comment, gain, offset) in a grid and writes each edit straight into the
 * child elements of a caller-supplied XML node. The constructor fills one grid row per entry of a
 * two-dimensional string array. Grid row i is matched to the i-th child of itemsNode by position
 * only. CellBeginEdit stores the old cell text; CellEndEdit then creates any missing item elements
 * and passes the edited cell through CheckAndSetXml to xmlSetVal. Deleting a row removes the child
 * at the same position, so rows and children stay aligned.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using System.Globalization;


namespace ASCOM.ZALDETIACamera2
{
    public class SetPreSettingForm : Form
    {
        /// <summary>
        /// The culture name is lowercased, so "zh-CN" becomes "zh-cn" and selects the Chinese
        /// headers and messages; any other culture gets English.
        /// </summary>
        String Lang = CultureInfo.CurrentCulture.Name.ToLower();
        
        /// <summary>
        /// The second dimension of settingArrag must be at least 3 long, or reading [idx, j] for j
        /// up to 2 throws; extra columns are ignored.
        /// </summary>
        public SetPreSettingForm(string[,] settingArrag,System.Xml.XmlDocument docObj,System.Xml.XmlNode itemsObj,bool bOffsetVisual)
        {

            InitializeComponent();

            doc = docObj;
            itemsNode = itemsObj;

            if(Lang == "zh-cn") {
                xmlComment.HeaderText = "备注";
                xmlGain.HeaderText = "增益";
                xmlOffset.HeaderText = "偏移";
            }
            else
            {
                xmlComment.HeaderText = "Comment";
                xmlGain.HeaderText = "Gain";
                xmlOffset.HeaderText = "Offset";
            }



            xmlOffset.Visible = bOffsetVisual;

            int nCount = settingArrag.GetLength(0);
            string[] strArray = new string[3];

            for (int idx = 0; idx < nCount; idx++)
            {
 
                for (int j = 0; j < 3; j++)
                {
             
                    strArray[j] = settingArrag[idx, j];

                }
                dataGridView1.Rows.Add(strArray);
            }

        }

        private void button_deleteLine_Click(object sender, EventArgs e)
        {

            int currentRow = dataGridView1.CurrentRow.Index;

            // Rows.Count includes the trailing new-row placeholder, so with 3 data rows Count is 4
            // and only indexes 0 to 2 can be deleted.
            if (currentRow < 0 || currentRow >= dataGridView1.Rows.Count - 1)
            {
                return;
            }

            dataGridView1.Rows.RemoveAt(currentRow);


            int xmlrow = 0;

            // Children are counted in order until the deleted row's index is reached; the break is
            // needed because the collection changes inside the loop. If itemsNode has fewer
            // children than that index, nothing is removed.
            foreach (System.Xml.XmlNode item in itemsNode)
            {

                if (xmlrow == currentRow)
                {
                    itemsNode.RemoveChild(item);
                    break;
                }
                xmlrow++;

            }

        }

        /// <summary>
        /// Every child named Name gets Val as its text, or is removed when Val is empty; a new
        /// element is appended only if none matched and Val is not empty.
        /// </summary>
        void xmlSetVal(System.Xml.XmlNode item, string Name, string Val)
        {
            bool bNodeExist = false;
            foreach (System.Xml.XmlNode asidata in item)
            {

                if (asidata.Name == Name)
                {

                    if (Val.Length > 0)
                    {
                        asidata.InnerText = Val;
                    }
                    else 
                    {
                        item.RemoveChild(asidata);
                    }
                    bNodeExist = true;

                }

            }

            if (bNodeExist == false && Val.Length > 0)
            {
                System.Xml.XmlElement gainNode = doc.CreateElement(Name);
                gainNode.InnerText = Val;
                item.AppendChild(gainNode);
            }
        }

        /// <summary>
        /// Returns false only when all three cells of the row are null; otherwise the edited
        /// column's cell is written, with a null cell read as "".
        /// </summary>
        private bool CheckAndSetXml(System.Xml.XmlNode item,string currentHeader,int currentRow)
        {

            if (dataGridView1.Rows[currentRow].Cells["xmlComment"].Value == null &&
                dataGridView1.Rows[currentRow].Cells["xmlGain"].Value == null &&
                dataGridView1.Rows[currentRow].Cells["xmlOffset"].Value == null
                )
            {
                return false;
            }

            string strVal;
            if (dataGridView1.Rows[currentRow].Cells[currentHeader].Value == null)
            {
                strVal = "";
            }
            else
            {
                strVal = dataGridView1.Rows[currentRow].Cells[currentHeader].Value.ToString();
            }

            if (currentHeader == xmlGain.Name || currentHeader == xmlOffset.Name)
            {
        
                // Gain and Offset accept only the characters '0' to '9', so "12a", "-5" and "1.5"
                // are all rejected, while an empty value passes and later deletes the element.
                foreach (char c in strVal)
                {
                    if (c < '0' || c > '9')
                    {
                        if(Lang == "zh-cn")
                        {
                            MessageBox.Show("输入必须是数字", "错误", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                        else
                        {
                            MessageBox.Show("Input must be numeric", "error", MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        }
                        // The cell is restored to its text from CellBeginEdit, and that same text
                        // goes to the XML; if the cell was empty before, "" is written and the
                        // element is removed.
                        dataGridView1.CurrentCell.Value = valBeforeEdit;
                        strVal = valBeforeEdit ?? "";
                        break;
                    }
                }

            }

            if (currentHeader == xmlComment.Name)
            {
                xmlSetVal(item, "Comment", strVal);
            }else if(currentHeader == xmlGain.Name)
            {
                xmlSetVal(item, "Gain", strVal);
            }
            else if (currentHeader == xmlOffset.Name)
            {
                xmlSetVal(item, "Offset", strVal);
            }

            return true;
        }
            
        private void dataGridView1_CellEndEdit(object sender, DataGridViewCellEventArgs e)
        {

            int currentRow = dataGridView1.CurrentRow.Index;

            if (currentRow < 0 || currentRow >= dataGridView1.Rows.Count)
            {
                return;
            }


            // Pads itemsNode with empty item elements so a child exists at the edited row's
            // position; for example, with 2 children and row 4 edited, nAdd is 3 and children 0 to
            // 4 then exist.
            if (currentRow + 1 > itemsNode.ChildNodes.Count)
            {
                int nAdd = currentRow + 1 - itemsNode.ChildNodes.Count;
                for (int num = 0; num < nAdd; num++)
                {
                    System.Xml.XmlElement itemNode = doc.CreateElement("item");
                    itemsNode.AppendChild(itemNode);
                }
            }


            int xmlrow = 0;
            string currentHeader;
            
            foreach (System.Xml.XmlNode item in itemsNode)
            {

                if (xmlrow == currentRow)
                {

                    // The column's Name ("xmlComment", "xmlGain" or "xmlOffset") both selects the
                    // cell and decides which element CheckAndSetXml writes.
                    currentHeader = dataGridView1.Columns[dataGridView1.CurrentCell.ColumnIndex].Name.ToString();

                    // A false result means every cell in the row is null, so the item element
                    // is emptied but kept, staying aligned with its grid row.
                    if( CheckAndSetXml(item, currentHeader,xmlrow) ){
                        break;
                    }
                    else
                    {
                        item.RemoveAll();
                        break;
                    }
              
             
                }
                xmlrow++;

            }

        }

        /// <summary>
        /// Set by CellBeginEdit and read by CheckAndSetXml to undo a non-numeric entry; null means
        /// the cell was empty.
        /// </summary>
        private string valBeforeEdit;


        private void dataGridView1_CellBeginEdit(object sender, DataGridViewCellCancelEventArgs e)
        {
            if(dataGridView1.CurrentCell.Value != null)
            {
                valBeforeEdit = dataGridView1.CurrentCell.Value.ToString();
            }
            else
            {
                valBeforeEdit = null;
            }

        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.dataGridView1 = new System.Windows.Forms.DataGridView();
            this.xmlComment = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.xmlGain = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.xmlOffset = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.button_deleteLine = new System.Windows.Forms.Button();
            this.button_OK = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).BeginInit();
            this.SuspendLayout();
            // 
            // dataGridView1
            // 
            this.dataGridView1.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridView1.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.xmlComment,
            this.xmlGain,
            this.xmlOffset});
            this.dataGridView1.Location = new System.Drawing.Point(12, 12);
            this.dataGridView1.Name = "dataGridView1";
            this.dataGridView1.RowTemplate.Height = 23;
            this.dataGridView1.Size = new System.Drawing.Size(355, 156);
            this.dataGridView1.TabIndex = 0;
            this.dataGridView1.CellBeginEdit += new System.Windows.Forms.DataGridViewCellCancelEventHandler(this.dataGridView1_CellBeginEdit);
            this.dataGridView1.CellEndEdit += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGridView1_CellEndEdit);
            // 
            // xmlComment
            // 
            this.xmlComment.HeaderText = "Comment";
            this.xmlComment.Name = "xmlComment";
            // 
            // xmlGain
            // 
            this.xmlGain.HeaderText = "Gain";
            this.xmlGain.Name = "xmlGain";
            // 
            // xmlOffset
            // 
            this.xmlOffset.HeaderText = "Offset";
            this.xmlOffset.Name = "xmlOffset";

            // 
            // button_deleteLine
            // 
            this.button_deleteLine.Location = new System.Drawing.Point(15, 184);
            this.button_deleteLine.Name = "button_deleteLine";
            this.button_deleteLine.Size = new System.Drawing.Size(29, 23);
            this.button_deleteLine.TabIndex = 2;
            this.button_deleteLine.Text = "-";
            this.button_deleteLine.UseVisualStyleBackColor = true;
            this.button_deleteLine.Click += new System.EventHandler(this.button_deleteLine_Click);
            // 
            // button_OK
            // 
            this.button_OK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.button_OK.Location = new System.Drawing.Point(292, 184);
            this.button_OK.Name = "button_OK";
            this.button_OK.Size = new System.Drawing.Size(75, 23);
            this.button_OK.TabIndex = 3;
            this.button_OK.Text = "OK";
            this.button_OK.UseVisualStyleBackColor = true;

            // 
            // SetPreSettingForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(378, 218);
            this.Controls.Add(this.button_OK);
            this.Controls.Add(this.button_deleteLine);
            this.Controls.Add(this.dataGridView1);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetPreSettingForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Text = "Edit settings";
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView1)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.ComponentModel.IContainer components;

        private System.Windows.Forms.DataGridView dataGridView1;
        private System.Windows.Forms.DataGridViewTextBoxColumn xmlComment;
        private System.Windows.Forms.DataGridViewTextBoxColumn xmlGain;
        private System.Windows.Forms.DataGridViewTextBoxColumn xmlOffset;

        private System.Windows.Forms.Button button_deleteLine;
        /// <summary>
        /// OK has no handler and only closes the dialog with DialogResult.OK; every change is
        /// already in doc by then.
        /// </summary>
        private System.Windows.Forms.Button button_OK;

        /// <summary>
        /// Used only to create new elements, so it must be the document that owns itemsNode.
        /// </summary>
        private System.Xml.XmlDocument doc;
        /// <summary>
        /// Its children, in document order, mirror the grid rows one for one.
        /// </summary>
        private System.Xml.XmlNode itemsNode;

    }

}
