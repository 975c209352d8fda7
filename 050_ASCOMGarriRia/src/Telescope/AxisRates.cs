/*
 * Builds, per telescope axis, the list of slew rates reported to clients through the IAxisRates
 * COM interface. The constructor reads the mount's maximum goto speed from
 * TelescopeHardware.device and converts it to degrees per second. That value decides which fixed
 * rates are offered and where the final continuous range ends. Count, the enumerator and the
 * one-based indexer all read the rate array fixed at construction.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using ASCOM.GarriRia.TelescopeDriver;
using ASCOM.Utilities;
using ASCOM.DeviceInterface;


namespace ASCOM.GarriRia.Telescope
{
    /// <summary>
    /// This class holds the collection of axis rates supported by the device.
    /// </summary>
    [Guid("e79b2eaa-540f-49c5-87a2-e1d4f6693e61")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class AxisRates : IAxisRates
    {
        private TelescopeAxes axis;
        /// <summary>
        /// Filled once in the constructor and read by every member below; for axisTertiary it is
        /// empty, so Count is 0.
        /// </summary>
        private readonly Rate[] rates;
        
        internal AxisRates(TelescopeAxes axis)
        {
            this.axis = axis;
            switch (axis)
            {
                case TelescopeAxes.axisPrimary:
                    List<Rate> axes = new List<Rate>();
                    // TelescopeHardware.device must be set before an AxisRates is created, because
                    // its max goto speed is read here; the converted value caps the list below.
                    var maxGCRate = TelescopeUtil.ConvertSiderealRateToDegreePerSecond(TelescopeHardware.device.maxGotoSpeed);
                    axes.Add(new Rate(0.002083333, 0.002083333));
                    axes.Add(new Rate(0.004166667, 0.004166667));
                    axes.Add(new Rate(0.008333333, 0.008333333));
                    axes.Add(new Rate(0.020833333, 0.020833333));
                    axes.Add(new Rate(0.041666667, 0.041666667));
                    axes.Add(new Rate(0.125, 0.125));
                    axes.Add(new Rate(0.416666667, 0.416666667));
                    // CompareTo greater than 0 means strictly greater: with maxGCRate 1.5, 1.25 is
                    // added but 2.083333333 is not, giving nine rates; a value exactly equal to
                    // 1.25 leaves it out.
                    if(maxGCRate.CompareTo(1.25)>0)
                    {
                        axes.Add(new Rate(1.25, 1.25));
                    }
                    if (maxGCRate.CompareTo(2.083333333) > 0)
                    {
                        axes.Add(new Rate(2.083333333, 2.083333333));
                    }
                    // The last entry is a range rather than a single rate and ends at the
                    // converted max goto speed, so the list holds eight to ten entries.
                    axes.Add(new Rate(0.0020890372997726, maxGCRate));
                    rates = axes.ToArray();
                    break;

                case TelescopeAxes.axisSecondary:
                    List<Rate> axis2 = new List<Rate>();
                    // Same rule set as the primary axis, so both axes report identical rates.
                    var maxGCRateA2 = TelescopeUtil.ConvertSiderealRateToDegreePerSecond(TelescopeHardware.device.maxGotoSpeed);
                    axis2.Add(new Rate(0.002083333, 0.002083333));
                    axis2.Add(new Rate(0.004166667, 0.004166667));
                    axis2.Add(new Rate(0.008333333, 0.008333333));
                    axis2.Add(new Rate(0.020833333, 0.020833333));
                    axis2.Add(new Rate(0.041666667, 0.041666667));
                    axis2.Add(new Rate(0.125, 0.125));
                    axis2.Add(new Rate(0.416666667, 0.416666667));
                    if (maxGCRateA2.CompareTo(1.25) > 0)
                    {
                        axis2.Add(new Rate(1.25, 1.25));
                    }
                    if (maxGCRateA2.CompareTo(2.083333333) > 0)
                    {
                        axis2.Add(new Rate(2.083333333, 2.083333333));
                    }
                    axis2.Add(new Rate(0.0020890372997726, maxGCRateA2));
                    rates = axis2.ToArray();
                    break;

                case TelescopeAxes.axisTertiary:
                    rates = new Rate[0];
                    break;
            }
        }
        
#region IAxisRates Members

        public int Count
        {
            get { return rates.Length; }
        }

        public void Dispose()
        {

        }

        public IEnumerator GetEnumerator()
        {
            // Yields the Rate objects in the order they were added: fixed rates first, the range
            // last.
            return rates.GetEnumerator();
        }

        /// <summary>
        /// An index of 0 or above Count falls outside the array and throws
        /// IndexOutOfRangeException.
        /// </summary>
        public IRate this[int index]
        {
            // This method assumes that its parameter is one-based i.e. it expects the
            // first element of the collection to be requested with an index value of 1.
            get { return rates[index - 1]; } // C# arrays are zero-based, hence the -1
        }

        #endregion
    }
}
