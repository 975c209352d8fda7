/*
 * Holds a minimum and maximum rate pair that COM clients read and write through the ASCOM IRate
 * interface. Values are set at construction and can be replaced later through the public setters.
 */
using System;
using System.Runtime.InteropServices;
using ASCOM.DeviceInterface;

namespace ASCOM.GarriRia
{
    [Guid("533f1cff-fdd8-4e99-87d5-23cd96401eac")]
    [ClassInterface(ClassInterfaceType.None), ComVisible(true)]
    public class Rate : IRate
    {
        private double _maximum;
        private double _minimum;

        /// <summary>
        /// Internal, so only code in this assembly creates instances; both bounds are stored as
        /// given, without range or order checks.
        /// </summary>
        internal Rate(double minimum, double maximum)
        {
            _maximum = maximum;
            _minimum = minimum;
        }

        #region IRate Members

        public void Dispose()
        {
        }

        public double Maximum
        {
            get
            {
                return _maximum;
            }
            set
            {
                _maximum = value;
            }
        }
        public double Minimum
        {
            get
            {
                return _minimum;
            }
            set
            {
                _minimum = value;
            }
        }

        #endregion
    }
}
