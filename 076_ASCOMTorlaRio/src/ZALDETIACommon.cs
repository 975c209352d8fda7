/*
 * Converts numbers to text with a fixed count of decimals and back, and splits signed decimal
 * degrees into whole degree, minute and second parts plus a sign flag, or joins them again. The
 * text parsers report bad input through an error code instead of throwing, and the float variants
 * pass through the double ones. Splitting removes the sign first, so the parts come out
 * non-negative; joining ignores any sign on the parts and applies only the flag.
 */
using System;
using System.Linq;
using ASCOM;
using ASCOM.Astrometry;

namespace ASCOM.TorlaRio
{
    public static class ZALDETIACommon
    {
        /// <summary>
        /// Result of the text parsers; only a fully parsed string gives NO_ERROR.
        /// </summary>
        public enum TextFormatErrorCode
        {
		    NO_ERROR = 0,
		    INVALID_FORMAT = 1,
        };

        //
        // Print float with fixed decimals
        //
        public static string ConvertFloatToText(float fValue, int nPrec = 2)
        {
            return ConvertDoubleToText(fValue, nPrec);
        }
 
        public static string ConvertDoubleToText(double fValue, int nPrec = 2)
        {
            // A negative precision gives an empty string rather than an error.
            if (nPrec < 0)
               return "";
            // Math.Round defaults to rounding halves to even, so 2.5 at precision 0 gives "2".
            if (nPrec == 0)
                return ((int)(Math.Round(fValue))).ToString();
            if (fValue >= 0)
            {
                int nInteger = (int)fValue;
                // The scaled, rounded fraction can reach the scale: 1.996 at precision 2 gives
                // 99.6, rounded to 100, which is carried below so the text reads 2.00, not 1.100.
                int nDecimal = (int)(Math.Round((fValue - nInteger) * Math.Pow(10, nPrec)));
                int nScale = (int)Math.Pow(10, nPrec);
                if (nDecimal >= nScale)
                {
                    nInteger++;
                    nDecimal -= nScale;
                }
                // The D format pads the fraction with leading zeros, so 3.05 prints as "3.05" and
                // not "3.5".
                return string.Format("{0}.{1:D" + nPrec + "}", nInteger, nDecimal);
            }
            // Negative values recurse on their magnitude with a "-" prefix, keeping both parts
            // non-negative above.
            fValue = -fValue;
            return "-" + ConvertDoubleToText(fValue, nPrec);
        }

        //
        // Convert string like -xx.xxxx to float decimal value
        //
        public static TextFormatErrorCode ConvertTextToFloat(string strText, out float fValue)
        {
			double dValue = 0.0;
			TextFormatErrorCode rc = ConvertTextToDouble(strText, out dValue);
			// The error code passes through unchanged while the value is narrowed to float.
			fValue = (float)dValue;
			return rc;
        }

		public static TextFormatErrorCode ConvertTextToDouble(string strText, out double fValue)
        {
            // Every failure path returns with the value left at zero.
            fValue = 0;
            if (strText.Contains('.'))
            {
                string[] strValues = strText.Split('.');
                if(strValues.Length > 2)
                {
                    return TextFormatErrorCode.INVALID_FORMAT;
                }

                int nInteger = 0;
                if(!int.TryParse(strValues[0], out nInteger))
                {
                    return TextFormatErrorCode.INVALID_FORMAT;
                }

                int nDecimal = 0;
                // An empty fraction, as in "5.", fails to parse and is reported as invalid.
                if (!int.TryParse(strValues[1], out nDecimal))
                {
                    return TextFormatErrorCode.INVALID_FORMAT;
                }

                int nDecimalDigits = strValues[1].Length;
                // The fraction is scaled by its digit count, so "12.05" gives 12 + 5/100 = 12.05.
                double fDecimal = nDecimal / Math.Pow(10, nDecimalDigits);
                // The sign is read from the text because "-0.5" parses its integer part as 0,
                // which carries no sign; "-3.25" gives -3 - 0.25 = -3.25.
                if (nInteger >= 0 && !strValues[0].Trim().StartsWith("-"))
                {
                    fValue = nInteger + fDecimal;
                }
                else
                {
                    fValue = nInteger - fDecimal;
                }
            }
            else
            {
                int nInteger = 0;
                if (!int.TryParse(strText, out nInteger))
                {
                    return TextFormatErrorCode.INVALID_FORMAT;
                }
                fValue = (double)nInteger;
            }
            return TextFormatErrorCode.NO_ERROR;
        }

        //
        // DM description format: nDDD°nn.n'
        //
        // Spilt DM or DMS (decimal) to integer degree and other parts
        //
        public static void ConvertDMFromDoubleToInt(double fDMS, out int nD, out int nM, out bool bNegative)
        {
            bNegative = false;
            if (fDMS < 0)
            {
                bNegative = true;
                fDMS = -fDMS;
            }

            nD = (int)(fDMS);
            // Minutes are truncated, not rounded, and seconds are dropped: 10.76 gives 10 degrees
            // and 45 minutes.
            nM = (int)((fDMS - nD) * 60);
        }
        //
        // (int)nD/nM -> (double)
        //
        public static double ConvertDMFromIntToDouble(int nD, int nM, bool bNegative)
        {
            // Signs on the parts are discarded, so (-10, 30, false) gives 10.5.
            if (nD < 0)
                nD = -nD;
            if (nM < 0)
                nM = -nM;

            double fValue = nD + nM / 60.0;
            if (bNegative)
                fValue = -fValue;

            return fValue;
        }

        //
        // DMS description format: DDD°MM'SS"
        //
        // Spilt DM or DMS (decimal) to integer degree and other parts
        //
        public static void ConvertDMSFromDoubleToInt(double fDMS, out int nD, out int nM, out int nS, out bool bNegative)
        {
            bNegative = false;
            if (fDMS < 0)
            {
                bNegative = true;
                fDMS = -fDMS;
            }

            nD = (int)(fDMS);
            // Minutes and seconds come from the fraction rounded to whole seconds, a full degree
            // being carried; 10.5 gives 10 degrees, 1800 seconds, so 30 minutes and 0 seconds.
            int nTotalSeconds = (int)Math.Round((fDMS - nD) * 3600);
            // Rounding can reach a full degree: 10.99999 gives 3599.964 seconds, rounded to 3600,
            // and the result is carried to 11 degrees, 0 minutes, 0 seconds.
            if (nTotalSeconds >= 3600)
            {
                nD++;
                nTotalSeconds -= 3600;
            }
            nM = nTotalSeconds / 60;
            nS = nTotalSeconds - nM * 60;
        }
        //
        // (int)nD/nM/nS -> (double)
        //
        public static double ConvertDMSFromIntToDouble(int nD, int nM, int nS, bool bNegative)
        {
            if (nD < 0)
                nD = -nD;
            if (nM < 0)
                nM = -nM;
            if (nS < 0)
                nS = -nS;

            // For example, 10, 30 and 36 give 10 + 0.5 + 0.01 = 10.51.
            double fValue = nD + nM / 60.0 + nS / 3600.0;
            if (bNegative)
                fValue = -fValue;

            return fValue;
        }
    }
}
