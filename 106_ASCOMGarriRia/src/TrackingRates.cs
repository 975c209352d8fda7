/*
 * Exposes, through ASCOM ITrackingRates, the one tracking rate the driver offers: sidereal.
 */
using System;
using System.Collections;

using ASCOM.DeviceInterface;
using System.Runtime.InteropServices;

namespace ASCOM.GarriRia
{
	[Guid("c75eb827-8a8b-4c8d-9ae2-20bed27af9b9")]
	[ClassInterface(ClassInterfaceType.None)]
	[ComVisible(true)]
	public class TrackingRates : ITrackingRates, IEnumerable
	{
		private readonly DriveRates[] _trackingRates;

		internal TrackingRates()
		{
			_trackingRates = new DriveRates[]{
				DriveRates.driveSidereal,
			};
		}

		public int Count
		{
			get
			{
				return _trackingRates.Length;
			}
		}

		public IEnumerator GetEnumerator()
		{
			return _trackingRates.GetEnumerator();
		}

		public void Dispose()
		{
		}

		public DriveRates this[int index]
		{
			get
			{
				// 1-based: index 1 returns sidereal, and any other index is outside the
				// one-element array and throws.
				return _trackingRates[index - 1];
			}
		}
	}
}
