/*
 * Rate holds a minimum/maximum speed pair for one axis. AxisRates builds the list of such ranges
 * for a chosen axis, and TrackingRates lists the supported DriveRates values. Both lists index
 * from 1 and can be enumerated through their own Current/MoveNext/Reset. AxisRates keeps its
 * cursor in a static field shared by every instance. TrackingRates keeps a per-thread cursor
 * guarded by one static lock.
 */
using System;
using System.Collections;
using System.Threading;
using System.Runtime.InteropServices;
using ASCOM.DeviceInterface;

namespace ASCOM.ElbeRa
{
	/// <summary>
	/// Defines the IRate Interface
	/// </summary>
	[ComVisible(true), Guid("1de1589e-8d06-4903-ab02-293f46fef0c3"), ClassInterface(ClassInterfaceType.None)]
	public class Rate : IRate
	{
		private double maximum;
		private double minimum;

		internal Rate(double minimum, double maximum)
		{
			this.maximum = maximum;
			this.minimum = minimum;
		}

		public void Dispose()
		{
		}
		/// <summary>
		/// The maximum rate (degrees per second) This must always be a positive number.
		/// It indicates the maximum rate in either direction about the axis.
		/// </summary>
		public double Maximum
		{
			get
			{
				return maximum;
			}
			set
			{
				maximum = value;
			}
		}
		/// <summary>
		/// The minimum rate (degrees per second) This must always be a positive number.
		/// It indicates the minimum rate in either direction about the axis.
		/// </summary>
		public double Minimum
		{
			get
			{
				return minimum;
			}
			set
			{
				minimum = value;
			}
		}
	}


	[ComVisible(true), Guid("498f210e-94a0-4d33-9768-9314667a850f"), ClassInterface(ClassInterfaceType.None)]
	public class AxisRates : IAxisRates, IEnumerable, IEnumerator
	{
		private TelescopeAxes axis;
		/// <summary>
		/// Starts at -1 so that Current throws until MoveNext has been called once.
		/// </summary>
		static int pos = -1;
		private readonly Rate[] rates;

		internal AxisRates(TelescopeAxes axis)
		{
			this.axis = axis;
			// The primary and secondary axes each get one range from 0 to 4. The tertiary axis
			// gets an empty list, so Count is 0.
			switch (axis) {
				case TelescopeAxes.axisPrimary:
					rates = new Rate[]{ new Rate(0, 4) };
					break;
				case TelescopeAxes.axisSecondary:
					rates = new Rate[]{ new Rate(0, 4) };
					break;
				case TelescopeAxes.axisTertiary:
					rates = new Rate[]{ };
					break;
			}
		}

		public int Count
		{
			get
			{
				return rates.Length;
			}
		}

		public void Dispose()
		{
		}

		public System.Collections.IEnumerator GetEnumerator()
		{
			// Returns the array's own enumerator, so foreach never moves pos.
			return rates.GetEnumerator();
		}

		public IRate this[int index]
		{
			get {
				// Indexing is 1-based: index 1 returns rates[0], and index 0 throws
				// IndexOutOfRangeException.
				return rates[index-1];
			}
		}

		#region IEnumerator implementation
		public object Current
		{
			get
			{
				if (pos < 0 || pos >= rates.Length)
					throw new InvalidOperationException();
				return rates[pos];
			}
		}

		public bool MoveNext()
		{
			// With one rate, the first call moves pos from -1 to 0 and returns true. The second
			// call moves it to 1 and returns false.
			if (++pos >= rates.Length)
				return false;
			return true;
		}

		public void Reset()
		{
			pos = -1;
		}
		#endregion
	}

	[ClassInterface(ClassInterfaceType.None), Guid("ac808bca-13ad-4b14-85e0-0033db020738"), ComVisible(true)]
	public class TrackingRates : ITrackingRates, IEnumerable, IEnumerator
	{
		readonly DriveRates[] trackingRates;

		private static readonly object lockObj = new object();

		/// <summary>
		/// Each thread gets its own cursor, starting at -1.
		/// </summary>
		private readonly ThreadLocal<int> pos = new ThreadLocal<int>(() => -1);

		internal TrackingRates()
		{
			// The single element keeps the enum default 0, which is driveSidereal.
			trackingRates = new DriveRates[1];
		}

		internal TrackingRates(bool full)
		{
			if (full) {
				// Element 0 stays driveSidereal, so the full list is sidereal, lunar and solar.
				trackingRates = new DriveRates[3];
				trackingRates[1] = DriveRates.driveLunar;
				trackingRates[2] = DriveRates.driveSolar;
			} else {
				trackingRates = new DriveRates[1];
			}
		}

		#region ITrackingRates Members

		public int Count
		{
			get
			{
				return trackingRates.Length;
			}
		}

		public System.Collections.IEnumerator GetEnumerator()
		{
			lock (lockObj)
			{
				// Resets only the calling thread's cursor, then returns this object as the
				// enumerator.
				pos.Value = -1;
				return this;
			}
		}

		public void Dispose()
		{
		}

		public DriveRates this[int index]
		{
			get {
				// Index 1 maps to element 0.
				return trackingRates[index-1];
			}
		}

		public object Current
		{
			get {
				lock (lockObj)
				{
					if (pos.Value < 0 || pos.Value >= trackingRates.Length)
					{
						throw new InvalidOperationException();
					}
					return trackingRates[pos.Value];
				}
			}
		}

		public bool MoveNext()
		{
			lock (lockObj)
			{
				if (++pos.Value >= trackingRates.Length)
				{
					return false;
				}
				return true;
			}
		}

		public void Reset()
		{
			lock (lockObj)
			{
				pos.Value = -1;
			}
		}

		#endregion
	}
}
