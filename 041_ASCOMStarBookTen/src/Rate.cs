/*
 * Holds a minimum and maximum rate pair that is exposed to COM clients as an IRate. The internal
 * constructor sets both bounds, the properties keep both writable afterwards, and Dispose has
 * nothing to release.
 */
using ASCOM.DeviceInterface;
using System;
using System.Runtime.InteropServices;

namespace ASCOM.StarBookTen
{
    [Guid("533f1cff-fdd8-4e99-87d5-23cd96401eac")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class Rate : IRate
    {

        private double _maximum;
        private double _minimum;

        #region Constructor, Destructor

        /// <summary>
        /// Stores both values exactly as given and does not compare them with each other.
        /// </summary>
        internal Rate(double minimum, double maximum)
        {
            _maximum = maximum;
            _minimum = minimum;
        }

        #endregion

        #region IRate Members

        public void Dispose()
        {
        }

        public double Maximum
        {
            get { return _maximum; }
            set { _maximum = value; }
        }

        public double Minimum
        {
            get { return _minimum; }
            set { _minimum = value; }
        }

        #endregion

    }
}
