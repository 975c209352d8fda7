/*
 * Supplies the ASCOM IAxisRates list for one telescope axis, chosen once in the constructor: the
 * primary and secondary axes get the same nine rates, and the tertiary axis gets none.
 */
using System;
using System.Collections;
using ASCOM.DeviceInterface;
using System.Runtime.InteropServices;

namespace ASCOM.GarriRia
{
	[Guid("875e9e38-afef-4265-a491-7def36c0d206")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	public class AxisRates : IAxisRates, IEnumerable
	{
		private readonly Rate[] _rates;
		private TelescopeAxes _axis;

		/// <summary>
		/// Each Rate has equal minimum and maximum, so every entry is a single fixed speed rather
		/// than a range.
		/// </summary>
		internal AxisRates(TelescopeAxes axis)
		{
			_axis = axis;
			switch (axis) {
			case TelescopeAxes.axisPrimary:
				_rates = new Rate[]{
					new Rate(0.002083333, 0.002083333),
					new Rate(0.004166667, 0.004166667),
					new Rate(0.008333333, 0.008333333),
					new Rate(0.020833333, 0.020833333),
					new Rate(0.041666667, 0.041666667),
					new Rate(0.125, 0.125),
					new Rate(0.416666667, 0.416666667),
					new Rate(1.25, 1.25),
					new Rate(2.083333333, 2.083333333),
				};
				break;
			case TelescopeAxes.axisSecondary:
				_rates = new Rate[]{
					new Rate(0.002083333, 0.002083333),
					new Rate(0.004166667, 0.004166667),
					new Rate(0.008333333, 0.008333333),
					new Rate(0.020833333, 0.020833333),
					new Rate(0.041666667, 0.041666667),
					new Rate(0.125, 0.125),
					new Rate(0.416666667, 0.416666667),
					new Rate(1.25, 1.25),
					new Rate(2.083333333, 2.083333333),
				};
				break;
			case TelescopeAxes.axisTertiary:
					// no tertiary axis
				_rates = new Rate[] { };
				break;
			}
		}

		public int Count
		{
			get
			{
				return _rates.Length;
			}
		}

		public void Dispose()
		{
		}

		public IEnumerator GetEnumerator()
		{
			return _rates.GetEnumerator();
		}

		public IRate this[int index]
		{
			get
			{
				// 1-based: item 1 is _rates[0], and an index of 0 or Count+1 falls outside the
				// array and throws.
				return _rates[index - 1];
			}
		}
	}
}
