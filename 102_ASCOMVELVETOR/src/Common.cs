/*
 * Holds the camera driver's shared state as static fields, and provides a DataGridView column
 * whose cells edit decimal values through a numeric up-down editing control. The Common fields
 * store capability flags, value ranges, current settings, the connection handle and preset tables,
 * which any code in the namespace can read or change. NumericUpDownColumn forwards its Minimum and
 * Maximum to static fields on NumericUpDownCell. All cells therefore share one range, and setting
 * it on one column changes it for every other column. Set the range before editing starts, because
 * InitializeEditingControl reads it to set the editor's limits and to clamp the starting value.
 */
using System;
using System.Text;

using Microsoft.Win32;
using ASCOM;
using ASCOM.DeviceInterface;
using System.Windows.Forms;
namespace ASCOM.VELVETOR
{
    /// <summary>
    /// Process-wide settings live in static fields with no locking, so each reader sees the last
    /// value written by any caller.
    /// </summary>
    class Common
    {
        public static uint maxBinX = 4;
        public static uint maxBinY = 4;
        public static bool canSetBin11 = false;
        public static bool canSetBin22 = false;
        public static bool canSetBin33 = false;
        public static bool canSetBin44 = false;
        /// <summary>
        /// The shipped defaults allow binning up to 4 on each axis, but all four per-mode flags
        /// start false.
        /// </summary>
        public static uint curbinmode = 1;
        public static bool hasMechanicalShutter = false;

        public static uint bayerOffsetX = 0;
        public static uint bayerOffsetY = 0;

        public static string lastCamId = "";
        public static string curCamId = "";
        public static bool removeOverscan = false;

        public static bool camIsCalibrateFrame = false;
        public static bool hasCooler = false;
        public static bool canSetCcdTemperature = false;
        public static bool canGetCoolerPower = false;

        public static bool canSetGain = false;
        public static uint gainmin = 0;
        public static uint gainmax = 100;
        public static uint gainstep = 1;
        public static uint curgain = 0;

        public static bool canSetOffset = false;
        /// <summary>
        /// The starting offset of 135 lies inside the default range of 0 to 255.
        /// </summary>
        public static uint curoffset = 135;
        public static uint offsetmax = 255;
        public static uint offsetmin = 0;
        public static uint offsetstep = 1;

        public static bool canSetSpeed = false;
        public static uint curspeed = 0;

        public static bool hasGuiderPort = false;
        public static bool canSetTransferBits = false;
        public static uint curbits = 16;

        public static bool canSetRENLATORGuidePortOnOff = false;

        public static uint renlatorGuidePortOnOff = 1;
        public static bool canSetCFW = false;

        /// <summary>
        /// Exposure limits default to a range from 0.000001 to 3600, with a step of 1.
        /// </summary>
        public static double expmax = 3600;
        public static double expmin = 0.000001;
        public static double expstep = 1;

        public static bool connectedState = false;
        /// <summary>
        /// The builder starts with capacity 127 and grows if more characters are appended.
        /// </summary>
        public static System.Text.StringBuilder camid = new System.Text.StringBuilder(127);
        /// <summary>
        /// Stays IntPtr.Zero until a handle is assigned.
        /// </summary>
        public static IntPtr camhandle = IntPtr.Zero;

        /// <summary>
        /// A ten-byte buffer, with verStr holding a default text until something replaces it.
        /// </summary>
        public static byte[] verbuf = new byte[10];
        public static string verStr = "FW=unknown";

        public static System.Text.StringBuilder curCFWPos = new System.Text.StringBuilder(2);
        public static bool canCalibrateFPN = false;

        public static bool canUsbTraffic = false;
        public static uint curUsbtraffic = 0;
        public static uint usbtrafficMax = 30;
        public static uint usbtrafficMin = 0;
        public static uint usbtrafficStep = 1;

        /// <summary>
        /// The three preset arrays each have ten slots; only the first two keywords are named, and
        /// the others are placeholders.
        /// </summary>
        public static string[] presetKeywordList = { "DSO", "Planetary", "-Undefined-", "-Undefined-", "-Undefined-", "-Undefined-", "-Undefined-", "-Undefined-", "-Undefined-", "-Undefined-" };
        public static uint[] presetsGainList = { 30, 30, 0, 0, 0, 0, 0, 0, 0, 0 };
        public static uint[] presetOffsetList = { 30, 0, 0, 0, 0, 0, 0, 0, 0, 0 };

        public static bool canDelRowNoise = false;
        public static uint delRowNoise = 0;

        public static bool canDDRStatusLogger = false;
        public static bool ddrStatusLoggerEnabled = false;
    }
    public class NumericUpDownColumn : DataGridViewColumn
    {
        /// <summary>
        /// Passing a new NumericUpDownCell to the base constructor makes it the template that the
        /// grid copies for new cells in this column.
        /// </summary>
        public NumericUpDownColumn() :
            base(new NumericUpDownCell())
        { }
        /// <summary>
        /// restrict inputrange between Minimum and Maximum
        /// </summary>
        public decimal Maximum
        {
            // Reads and writes the static limit on NumericUpDownCell, so the value is shared by
            // every column of this type.
            get
            {
                return NumericUpDownCell.CellMaxValue;
            }
            set
            {
                NumericUpDownCell.CellMaxValue = value;
            }
        }
        /// <summary>
        /// restrict inputrange between Minimum and Maximum
        /// </summary>
        public decimal Minimum
        {
            get
            {
                return NumericUpDownCell.CellMinValue;
            }
            set
            {
                NumericUpDownCell.CellMinValue = value;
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
                // Ensure that the cell used for the template is a NumericUpDownCell.
                if (value != null &&
                    !value.GetType().IsAssignableFrom(typeof(NumericUpDownCell)))
                {
                    throw new InvalidCastException("Must be a GainCell");
                }
                // A null value is allowed past the check and passed to the base setter.
                base.CellTemplate = value;
            }
        }

    }
    public class NumericUpDownCell : DataGridViewTextBoxCell
    {
        /// <summary>
        /// Both limits start at 0, so until a range is set every edited value is clamped to 0.
        /// </summary>
        static decimal maxValue;
        static decimal minValue;
        /// <summary>
        /// restrict inputrange between Minimum and Maximum
        /// </summary>
        public static decimal CellMaxValue
        {
            get
            {
                return maxValue;
            }
            set
            {
                maxValue = value;
            }
        }
        /// <summary>
        /// restrict inputrange between Minimum and Maximum
        /// </summary>
        public static decimal CellMinValue
        {
            get
            {
                return minValue;
            }
            set
            {
                minValue = value;
            }
        }
        /// <summary>
        /// The field is never assigned, so it starts at decimal 0 and only changes inside the
        /// DefaultNewRowValue getter.
        /// </summary>
        decimal defaultNewRowValue;    //stored here because the property does not readback a common value


        public NumericUpDownCell()
            : base()
        {
            // N0 displays the value with group separators and no decimal places.
            this.Style.Format = "N0";
            // The field is still 0 when the constructor runs, so an empty cell displays 0.
            this.Style.NullValue = defaultNewRowValue;
        }
        public override void InitializeEditingControl(int rowIndex, object initialFormattedValue, DataGridViewCellStyle dataGridViewCellStyle)
        {
            base.InitializeEditingControl(rowIndex, initialFormattedValue, dataGridViewCellStyle);
            NumericUpDownEditingControl ed = DataGridView.EditingControl as NumericUpDownEditingControl;
            // Limits come from the shared statics, which were set through the column's Minimum and
            // Maximum.
            ed.Maximum = maxValue;
            ed.Minimum = minValue;
            if (Value == null)
            {
                // An empty cell takes the default new-row value, which the getter has already
                // moved into range.
                ed.Value = Convert.ToDecimal(DefaultNewRowValue.ToString());
                ed.EditingControlFormattedValue = DefaultNewRowValue;
                return;
            }
            else
            {
                // The value is converted through its string form, then clamped; for example, with
                // a range of 0 to 100, a stored 150 becomes 100 and -5 becomes 0.
                decimal gv = Convert.ToDecimal(Value.ToString());
                if (gv < minValue) gv = minValue;
                if (gv > maxValue) gv = maxValue;

                ed.Value = gv;
                ed.EditingControlFormattedValue = gv;
                return;
            }
        }
        public override Type EditType
        {
            get
            {
                return typeof(NumericUpDownEditingControl);
            }
        }
        public override Type ValueType
        {
            get
            {
                return typeof(decimal);
            }
        }
        public override object DefaultNewRowValue
        {
            get
            {
                // With a minimum of 10, the stored 0 is raised to 10 and kept, so later reads also
                // return 10.
                if (defaultNewRowValue < minValue) defaultNewRowValue = minValue;
                if (defaultNewRowValue > maxValue) defaultNewRowValue = minValue;
                return defaultNewRowValue;
            }
        }
    }


}
