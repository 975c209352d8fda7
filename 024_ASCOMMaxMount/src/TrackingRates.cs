using System;
using System.Collections;
using System.Runtime.InteropServices;
using ASCOM.Interface;

namespace ASCOM.MaxMount
{
    // The mount tracks at the sidereal rate only
    [ClassInterface(ClassInterfaceType.None)]
    public class TrackingRates : ITrackingRates, IEnumerable
    {
        private DriveRates[] m_TrackingRates;

        public TrackingRates()
        {
            m_TrackingRates = new DriveRates[] { DriveRates.driveSidereal };
        }

        public int Count
        {
            get { return m_TrackingRates.Length; }
        }

        public IEnumerator GetEnumerator()
        {
            return m_TrackingRates.GetEnumerator();
        }

        public DriveRates this[int Index]
        {
            get { return m_TrackingRates[Index - 1]; }   // 1-based
        }
    }
}
