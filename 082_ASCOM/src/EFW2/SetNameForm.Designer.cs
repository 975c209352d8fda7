namespace ASCOM.EFW2
{
    partial class SetNameForm
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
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
            this.dataGridView_slotName = new System.Windows.Forms.DataGridView();
            this.slot = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.name = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.FocusOffsets = new System.Windows.Forms.DataGridViewTextBoxColumn();
            this.button_OK = new System.Windows.Forms.Button();
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView_slotName)).BeginInit();
            this.SuspendLayout();
            // 
            // dataGridView_slotName
            // 
            this.dataGridView_slotName.AllowUserToAddRows = false;
            this.dataGridView_slotName.AllowUserToDeleteRows = false;
            this.dataGridView_slotName.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize;
            this.dataGridView_slotName.Columns.AddRange(new System.Windows.Forms.DataGridViewColumn[] {
            this.slot,
            this.name,
            this.FocusOffsets});
            this.dataGridView_slotName.Location = new System.Drawing.Point(3, 5);
            this.dataGridView_slotName.Name = "dataGridView_slotName";
            this.dataGridView_slotName.RowTemplate.Height = 23;
            this.dataGridView_slotName.Size = new System.Drawing.Size(360, 150);
            this.dataGridView_slotName.TabIndex = 1;
            this.dataGridView_slotName.CellBeginEdit += new System.Windows.Forms.DataGridViewCellCancelEventHandler(this.dataGridView_slotName_CellBeginEdit);
            this.dataGridView_slotName.CellEndEdit += new System.Windows.Forms.DataGridViewCellEventHandler(this.dataGridView_slotName_CellEndEdit);
            // 
            // slot
            // 
            this.slot.HeaderText = "Pos";
            this.slot.Name = "slot";
            this.slot.ReadOnly = true;
            // 
            // name
            // 
            this.name.HeaderText = "Filter Name";
            this.name.Name = "name";
            // 
            // FocusOffsets
            // 
            this.FocusOffsets.HeaderText = "Focus Offset";
            this.FocusOffsets.Name = "FocusOffsets";
            // 
            // button_OK
            // 
            this.button_OK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.button_OK.Location = new System.Drawing.Point(306, 161);
            this.button_OK.Name = "button_OK";
            this.button_OK.Size = new System.Drawing.Size(57, 23);
            this.button_OK.TabIndex = 2;
            this.button_OK.Text = "OK";
            this.button_OK.UseVisualStyleBackColor = true;
            this.button_OK.Click += new System.EventHandler(this.button_OK_Click);
            // 
            // SetNameForm
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 12F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(375, 188);
            this.Controls.Add(this.button_OK);
            this.Controls.Add(this.dataGridView_slotName);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "SetNameForm";
            this.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide;
            this.Text = "Edit filter";
            ((System.ComponentModel.ISupportInitialize)(this.dataGridView_slotName)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.DataGridView dataGridView_slotName;
        private System.Windows.Forms.Button button_OK;
        private System.Windows.Forms.DataGridViewTextBoxColumn slot;
        private System.Windows.Forms.DataGridViewTextBoxColumn name;
        private System.Windows.Forms.DataGridViewTextBoxColumn FocusOffsets;
    }
}
