/*
 * Lets the user pick a slot count from a fixed list, then edit a name and a focus offset for each
 * slot, reading and writing them through IInternalFilterWheel. The constructor fills the combo box
 * and selects the current slot count. Changing the selection fires OnCombox1Changed, which sizes
 * and numbers the grid before the constructor copies in the stored names and offsets. Repos then
 * fits the grid and the form to the rows. On OK, the slot count is written back first, and the
 * names and offsets are then rebuilt at that length.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace ASCOM
{
    internal class DefineFilterWheelDialog : Form
    {
        i18n i18n_ = new i18n(string.Format("ASCOM.{0}.", "Renbemex"));
        private IInternalFilterWheel iface_;
        /// <summary>
        /// Allowed slot counts; a combo box index maps straight to an entry here.
        /// </summary>
        public static readonly int[] arr_ = new int[] { 5, 7, 8 };

        private IContainer components = null;
        private Button cmdOK;
        private Button cmdCancel;
        private Label label1;
        private ComboBox comboBox1;
        private DataGridView dataGridView1;
        private DataGridViewTextBoxColumn indexcol;
        private DataGridViewTextBoxColumn namecol;
        private DataGridViewTextBoxColumn offsetcol;

        public DefineFilterWheelDialog(IInternalFilterWheel iface)
        {
            iface_ = iface;
            InitializeComponent();
            if(i18n_.local)
            {
                Text = i18n_.fromid("define");
                cmdOK.Text = i18n_.fromid("ok");
                cmdCancel.Text = i18n_.fromid("cancel");
                label1.Text = i18n_.fromid("slotnum");
                indexcol.HeaderText = i18n_.fromid("index");
                namecol.HeaderText = i18n_.fromid("name");
                offsetcol.HeaderText = i18n_.fromid("foffset");
            }
            dataGridView1.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing;
            dataGridView1.AllowUserToResizeRows = false;
            dataGridView1.BackgroundColor = System.Drawing.SystemColors.ButtonFace;
            dataGridView1.DefaultCellStyle.ForeColor = System.Drawing.SystemColors.WindowText;
            dataGridView1.DefaultCellStyle.BackColor = System.Drawing.SystemColors.ButtonFace;
            // Splits the grid width 1/5, 2/5 and the remainder less 3 pixels; a client width of
            // 395 gives 79, 158 and 155.
            indexcol.Width = dataGridView1.ClientSize.Width / 5;
            namecol.Width = dataGridView1.ClientSize.Width * 2 / 5;
            offsetcol.Width = dataGridView1.ClientSize.Width - indexcol.Width - namecol.Width - 3;
            for (int i = 0; i < arr_.Length; ++i)
            {
                comboBox1.Items.Add(arr_[i].ToString());
                if (iface_.getSlot() == arr_[i])
                    comboBox1.SelectedIndex = i;
            }
            if (comboBox1.SelectedIndex < 0)
                comboBox1.SelectedIndex = 0;
            for (int i = 0; i < iface_.getSlot(); ++i)
            {
                // Zero offsets leave the cell blank, and cmdOK_Click reads a blank cell back as 0.
                if (iface_.getOffset()[i] != 0)
                    dataGridView1[2, i].Value = iface_.getOffset()[i].ToString();
                dataGridView1[1, i].Value = iface_.getName()[i];
            }
            Repos();
        }

        /// <summary>
        /// Leaves a listed count unchanged and replaces any other value, such as 0 or 6, with 7.
        /// </summary>
        public static void ValidateSlot(ref int slot)
        {
            for (int i = 0; i < arr_.Length; ++i)
            {
                if (arr_[i] == slot)
                    return;
            }
            slot = 7;
        }

        /// <summary>
        /// Makes the grid exactly header plus rows tall, so no scrollbar is needed, and grows or
        /// shrinks the form by the same amount; 7 rows of 23 give header plus 161.
        /// </summary>
        private void Repos()
        {
            int h = dataGridView1.Height;
            dataGridView1.Height = dataGridView1.ColumnHeadersHeight + dataGridView1.RowTemplate.Height * dataGridView1.RowCount;
            dataGridView1.ScrollBars = ScrollBars.None;
            Height += dataGridView1.Height - h;
        }

        /// <summary>
        /// Row count follows the chosen entry, and every row's read-only index column is renumbered
        /// from 1.
        /// </summary>
        private void OnCombox1Changed(object sender, EventArgs e)
        {
            dataGridView1.RowCount = arr_[comboBox1.SelectedIndex];
            for (int i = 0; i < dataGridView1.RowCount; ++i)
                dataGridView1[0, i].Value = (i + 1).ToString();
            Repos();
        }

        private void cmdOK_Click(object sender, EventArgs e) // OK button event handler
        {
            // The slot count is set before the arrays are sized from getSlot(), so both arrays
            // match the new row count.
            iface_.setSlot(arr_[comboBox1.SelectedIndex]);
            int[] offsets = new int[iface_.getSlot()];
            string[] names = new string[iface_.getSlot()];
            for (int i = 0; i < iface_.getSlot(); ++i)
            {
                if (dataGridView1[2, i].Value != null)
                    int.TryParse((string)dataGridView1[2, i].Value, out offsets[i]);
                if (dataGridView1[1, i].Value != null)
                    names[i] = (string)dataGridView1[1, i].Value;
                else
                    names[i] = "";
            }
            iface_.setName(names);
            iface_.setOffset(offsets);
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing && components != null)
                components.Dispose();
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.cmdCancel = new Button();
            this.label1 = new Label();
            this.comboBox1 = new ComboBox();
            this.dataGridView1 = new DataGridView();
            this.indexcol = new DataGridViewTextBoxColumn();
            this.namecol = new DataGridViewTextBoxColumn();
            this.offsetcol = new DataGridViewTextBoxColumn();
            this.cmdOK = new Button();
            ((ISupportInitialize)this.dataGridView1).BeginInit();
            this.SuspendLayout();
            //
            // cmdCancel
            //
            this.cmdCancel.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.cmdCancel.DialogResult = DialogResult.Cancel;
            this.cmdCancel.Location = new Point(242, 281);
            this.cmdCancel.Name = "cmdCancel";
            this.cmdCancel.Size = new Size(101, 23);
            this.cmdCancel.TabIndex = 5;
            this.cmdCancel.Text = "Cancel";
            this.cmdCancel.UseVisualStyleBackColor = true;
            //
            // label1
            //
            this.label1.AutoSize = true;
            this.label1.Location = new Point(13, 17);
            this.label1.Name = "label1";
            this.label1.Size = new Size(77, 12);
            this.label1.TabIndex = 2;
            this.label1.Text = "Slot Number:";
            //
            // comboBox1
            //
            this.comboBox1.DropDownStyle = ComboBoxStyle.DropDownList;
            this.comboBox1.FormattingEnabled = true;
            this.comboBox1.Location = new Point(124, 13);
            this.comboBox1.Name = "comboBox1";
            this.comboBox1.Size = new Size(115, 20);
            this.comboBox1.TabIndex = 3;
            this.comboBox1.SelectedIndexChanged += new EventHandler(this.OnCombox1Changed);
            //
            // dataGridView1
            //
            this.dataGridView1.AllowUserToAddRows = false;
            this.dataGridView1.AllowUserToDeleteRows = false;
            this.dataGridView1.Columns.AddRange(new DataGridViewColumn[] { this.indexcol, this.namecol, this.offsetcol });
            this.dataGridView1.Location = new Point(15, 48);
            this.dataGridView1.MultiSelect = false;
            this.dataGridView1.Name = "dataGridView1";
            this.dataGridView1.RowHeadersVisible = false;
            this.dataGridView1.RowTemplate.Height = 23;
            this.dataGridView1.Size = new Size(398, 224);
            this.dataGridView1.TabIndex = 4;
            //
            // indexcol
            //
            this.indexcol.HeaderText = "Index";
            this.indexcol.Name = "indexcol";
            this.indexcol.ReadOnly = true;
            //
            // namecol
            //
            this.namecol.HeaderText = "Name";
            this.namecol.Name = "namecol";
            //
            // offsetcol
            //
            this.offsetcol.HeaderText = "Focus Offset";
            this.offsetcol.Name = "offsetcol";
            //
            // cmdOK
            //
            this.cmdOK.Anchor = AnchorStyles.Bottom | AnchorStyles.Right;
            this.cmdOK.DialogResult = DialogResult.OK;
            this.cmdOK.Location = new Point(106, 281);
            this.cmdOK.Name = "cmdOK";
            this.cmdOK.Size = new Size(101, 23);
            this.cmdOK.TabIndex = 1;
            this.cmdOK.Text = "OK";
            this.cmdOK.UseVisualStyleBackColor = true;
            this.cmdOK.Click += new EventHandler(this.cmdOK_Click);
            //
            // DefineFilterWheelDialog
            //
            this.AutoScaleDimensions = new SizeF(6F, 12F);
            this.AutoScaleMode = AutoScaleMode.Font;
            this.ClientSize = new Size(425, 316);
            this.Controls.Add(this.cmdOK);
            this.Controls.Add(this.dataGridView1);
            this.Controls.Add(this.comboBox1);
            this.Controls.Add(this.label1);
            this.Controls.Add(this.cmdCancel);
            this.FormBorderStyle = FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "DefineFilterWheelDialog";
            this.SizeGripStyle = SizeGripStyle.Hide;
            this.StartPosition = FormStartPosition.CenterScreen;
            this.Text = "Define";
            ((ISupportInitialize)this.dataGridView1).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }
    }
}
