using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using ASCOM.DeviceInterface;


namespace ASCOM.GarriRia.Telescope
{
    /// <summary>
    /// This class holds the collection of tracking rates supported by the device.
    /// </summary>
    [Guid("3a3826d2-ccfc-4614-9e01-22a3de0ebaa3")]
    [ClassInterface(ClassInterfaceType.None)]
    [ComVisible(true)]
    public class TrackingRates : ITrackingRates, IEnumerator
    {
        private readonly DriveRates[] trackingRates;
        /// <summary>
        /// Static, so one lock serializes Current and MoveNext across every instance.
        /// </summary>
        private static readonly object lockObj = new object();
        /// <summary>
        /// The cursor is per thread, so threads enumerating the same object don't move each other's
        /// position. -1 means before the first element.
        /// </summary>
        private readonly ThreadLocal<int> pos = new ThreadLocal<int>(() => -1);
        internal TrackingRates()
        {
            // A single entry holding the DriveRates zero value, so Count is always 1 and only
            // index 1 is valid.
            trackingRates = new DriveRates[1];
        }
        #region ITrackingRates Members

        // provide the number of supported tracking rates
        public int Count
        {
            get { return this.trackingRates.Length; }
        }

        public IEnumerator GetEnumerator()
        {
            // The collection is its own enumerator, so calling GetEnumerator again on the same
            // thread restarts any loop already running there.
            pos.Value = -1;
            return (IEnumerator) this;
        }

        public void Dispose()
        {
            
        }

        // return a specific tracking rate
        public DriveRates this[int index]
        {
            // This method assumes that its parameter is one-based i.e. it expects the
            // first element of the collection to be requested with an index value of 1.
            get { return trackingRates[index - 1]; } // C# arrays are zero-based, hence the -1
        }

        #endregion

        #region IEnumerator Members

        // return the current element in the enumerator
        public object Current
        {
            get
            {
                lock (lockObj)
                {
                    if (pos.Value < 0 || pos.Value >= trackingRates.Length)
                    {
                        throw new System.InvalidOperationException();
                    }
                    return trackingRates[pos.Value];
                }

            }
        }

        // set the enumerator to its next position
        public bool MoveNext()
        {
            lock (lockObj)
            {
                // Past the end, the cursor keeps growing on each call, so Current keeps throwing
                // until Reset or GetEnumerator.
                if (++pos.Value >= trackingRates.Length) { return false; }
                return true;
            }
        }

        // reset the enumerator
        public void Reset()
        {
            pos.Value = -1;
        }

        #endregion
    }
}
