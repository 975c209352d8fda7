using System;
using System.Globalization;
using System.Windows.Forms;

namespace ASCOM.PELSAVEL
{
    /// <summary>
    /// The spin box that a gain cell edits in. The grid hosts it in the current cell and reads its value
    /// back when the edit ends.
    /// </summary>
    public class NumericUpDownEditingControlGain : NumericUpDown, IDataGridViewEditingControl
    {
        public DataGridView EditingControlDataGridView { get; set; }

        public object EditingControlFormattedValue
        {
            get { return Value.ToString(CultureInfo.CurrentCulture); }
            set { Value = Convert.ToDecimal(value, CultureInfo.CurrentCulture); }
        }

        public int EditingControlRowIndex { get; set; }

        public bool EditingControlValueChanged { get; set; }

        public Cursor EditingPanelCursor => Cursor;

        public bool RepositionEditingControlOnValueChange => false;

        public void ApplyCellStyleToEditingControl(DataGridViewCellStyle style)
        {
            Font = style.Font;
        }

        /// <summary>The spin box keeps the arrow, Home and End keys; the grid gets the others it wants.</summary>
        public bool EditingControlWantsInputKey(Keys key, bool dataGridViewWantsInputKey)
        {
            switch (key & Keys.KeyCode)
            {
                case Keys.Up:
                case Keys.Down:
                case Keys.Left:
                case Keys.Right:
                case Keys.Home:
                case Keys.End:
                    return true;
                default:
                    return !dataGridViewWantsInputKey;
            }
        }

        public object GetEditingControlFormattedValue(DataGridViewDataErrorContexts context) => EditingControlFormattedValue;

        public void PrepareEditingControlForEdit(bool selectAll)
        {
        }

        protected override void OnValueChanged(EventArgs e)
        {
            // Tell the grid that the cell has changed, so it takes the new value when the edit ends.
            EditingControlValueChanged = true;
            EditingControlDataGridView?.NotifyCurrentCellDirty(true);
            base.OnValueChanged(e);
        }
    }

    /// <summary>
    /// The spin box that an offset cell edits in: the same as the gain cell's.
    /// </summary>
    public class NumericUpDownEditingControlOffset : NumericUpDownEditingControlGain
    {
    }
}
