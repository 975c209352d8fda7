/*
 * Provides a gain column and an offset column for a DataGridView, whose cells hold decimals and
 * are edited through a spin-box control. Each column's Maximum and Minimum write straight through
 * to static fields on its cell class, so one range is shared by every column and cell of that kind
 * and should be set before editing starts. When a cell begins editing, the grid builds the control
 * named by EditType, and InitializeEditingControl copies the range and the cell's value, clamped
 * into it, onto that control.
 */
using System;
using System.Windows.Forms;


namespace ASCOM.PELSAVEL
{
    /// <summary>
    /// The gain cell passed to the base constructor becomes the template from which the grid makes
    /// this column's cells.
    /// </summary>
    public class NumericUpDownColumnGain : DataGridViewColumn
    {
        public NumericUpDownColumnGain()
            : base(new NumericUpDownCellGain())
        {
        }

        /// <summary>
        /// Reads and writes the static range of NumericUpDownCellGain, so setting it on one gain
        /// column changes it for all gain columns and cells.
        /// </summary>
        public decimal Maximum
        {
            get
            {
                return NumericUpDownCellGain.CellMaxValue;
            }
            set
            {
                NumericUpDownCellGain.CellMaxValue = value;
            }
        }
        public decimal Minimum
        {
            get
            {
                return NumericUpDownCellGain.CellMinValue;
            }
            set
            {
                NumericUpDownCellGain.CellMinValue = value;
            }
        }

        /// <summary>
        /// A template whose type cannot be assigned a NumericUpDownCellGain is refused with
        /// InvalidCastException, while null is passed through to the base.
        /// </summary>
        public override DataGridViewCell CellTemplate
        {
            get
            {
                return base.CellTemplate;
            }
            set
            {
                if (value != null &&
                    !value.GetType().IsAssignableFrom(typeof(NumericUpDownCellGain)))
                {
                    throw new InvalidCastException("Must be a GainCell");
                }
                base.CellTemplate = value;
            }
        }
    }

    public class NumericUpDownCellGain : DataGridViewTextBoxCell
    {
        /// <summary>
        /// Both bounds start at zero, so until they are set every edited value is clamped to 0.
        /// </summary>
        static private decimal maxValue = new decimal();
        static private decimal minValue = new decimal();
        decimal defaultNewRowValue = new decimal(0);
        public NumericUpDownCellGain()
            : base()
        {
            // Cells with no value show 0, the starting default, even if DefaultNewRowValue later
            // moves it into the range.
            this.Style.NullValue = defaultNewRowValue;
        }

        static public decimal CellMaxValue
        {
            get { return maxValue; }
            set { maxValue = value; }
        }
        static public decimal CellMinValue
        {
            get { return minValue; }
            set { minValue = value; }
        }
        public override void InitializeEditingControl(int rowIndex, object initialFormattedValue, DataGridViewCellStyle dataGridViewCellStyle)
        {
            maxValue = CellMaxValue;
            minValue = CellMinValue;

            // The text box cell's own set-up is left out: under Mono it puts a text box of its own in the
            // place of the grid's editing control. The grid builds its editing control from EditType, so this
            // is the gain spin box.
            NumericUpDownEditingControlGain ctl = DataGridView.EditingControl as NumericUpDownEditingControlGain;

            ctl.Maximum = maxValue;
            ctl.Minimum = minValue;
            // A null value opens the editor at the default. Any other value is read through its
            // text, so text that is not a number makes Convert.ToDecimal throw.
            if (this.Value == null)
            {
                ctl.Value = Convert.ToDecimal(DefaultNewRowValue.ToString());
                ctl.EditingControlFormattedValue = DefaultNewRowValue;
            }
            else
            {
                decimal temp = Convert.ToDecimal(this.Value.ToString());
                // Clamping keeps the control inside the cell range: with a range of -10 to 10, a
                // stored 15 opens as 10.
                if (temp < minValue)
                {
                    temp = minValue;
                }
                if (temp > maxValue)
                {
                    temp = maxValue;
                }
                ctl.Value = temp;
                ctl.EditingControlFormattedValue = temp;
            }
        }

        /// <summary>
        /// The grid builds its editing control from this type, which is why
        /// InitializeEditingControl can cast EditingControl to it.
        /// </summary>
        public override Type EditType
        {
            get
            {
                return typeof(NumericUpDownEditingControlGain);
            }
        }

        public override Type ValueType
        {
            get
            {
                return typeof(decimal);
            }
        }

        /// <summary>
        /// A default below the minimum is raised to it and kept for later calls: with a range of 1
        /// to 5, the default 0 becomes 1.
        /// </summary>
        public override object DefaultNewRowValue
        {
            get
            {
                if (defaultNewRowValue < minValue) defaultNewRowValue = minValue;
                if (defaultNewRowValue > maxValue) defaultNewRowValue = minValue;
                return defaultNewRowValue;
            }

        }

    }

    /// <summary>
    /// Set up like the gain column, but backed by the offset cell's own static range.
    /// </summary>
    public class NumericUpDownColumnOffset : DataGridViewColumn
    {
        public NumericUpDownColumnOffset()
            : base(new NumericUpDownCellOffset())
        {
        }

        /// <summary>
        /// As in the gain column, this writes the range shared by all offset cells.
        /// </summary>
        public decimal Maximum
        {
            get
            {
                return NumericUpDownCellOffset.CellMaxValue;
            }
            set
            {
                NumericUpDownCellOffset.CellMaxValue = value;
            }
        }
        public decimal Minimum
        {
            get
            {
                return NumericUpDownCellOffset.CellMinValue;
            }
            set
            {
                NumericUpDownCellOffset.CellMinValue = value;
            }
        }

        public override DataGridViewCell CellTemplate
        {
            get
            {
                return base.CellTemplate;
            }
            set
            {
                if (value != null &&
                    !value.GetType().IsAssignableFrom(typeof(NumericUpDownCellOffset)))
                {
                    throw new InvalidCastException("Must be a OffsetCell");
                }
                base.CellTemplate = value;
            }
        }
    }

    public class NumericUpDownCellOffset : DataGridViewTextBoxCell
    {
        /// <summary>
        /// The range is zero until set, and it is separate from the gain range.
        /// </summary>
        static private decimal maxValue = new decimal();
        static private decimal minValue = new decimal();
        decimal defaultNewRowValue = new decimal();
        public NumericUpDownCellOffset()
            : base()
        {
            this.Style.NullValue = defaultNewRowValue;
        }

        static public decimal CellMaxValue
        {
            get { return maxValue; }
            set { maxValue = value; }
        }
        static public decimal CellMinValue
        {
            get { return minValue; }
            set { minValue = value; }
        }
        /// <summary>
        /// The static bounds are used directly here, and the value handling below matches the gain
        /// cell.
        /// </summary>
        public override void InitializeEditingControl(int rowIndex, object initialFormattedValue, DataGridViewCellStyle dataGridViewCellStyle)
        {
            // As in the gain cell, the text box cell's own set-up is left out.
            NumericUpDownEditingControlOffset ctl = DataGridView.EditingControl as NumericUpDownEditingControlOffset;

            ctl.Maximum = maxValue;
            ctl.Minimum = minValue;
            if (this.Value == null)
            {
                ctl.Value = Convert.ToDecimal(DefaultNewRowValue.ToString());
                ctl.EditingControlFormattedValue = DefaultNewRowValue;
            }
            else
            {
                // With a range of 0 to 100, a stored -5 opens the editor at 0.
                decimal temp = Convert.ToDecimal(this.Value.ToString());
                if (temp < minValue)
                {
                    temp = minValue;
                }
                if (temp > maxValue)
                {
                    temp = maxValue;
                }
                ctl.Value = temp;
                ctl.EditingControlFormattedValue = temp;
            }
        }

        public override Type EditType
        {
            get
            {
                return typeof(NumericUpDownEditingControlOffset);
            }
        }

        public override Type ValueType
        {
            get
            {
                return typeof(decimal);
            }
        }

        /// <summary>
        /// The default follows the same rule as the gain cell, applied to the offset range.
        /// </summary>
        public override object DefaultNewRowValue
        {
            get
            {
                if (defaultNewRowValue < minValue) defaultNewRowValue = minValue;
                if (defaultNewRowValue > maxValue) defaultNewRowValue = minValue;
                return defaultNewRowValue;
            }

        }

    }
}
