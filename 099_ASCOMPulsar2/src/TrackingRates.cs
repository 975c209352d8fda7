/*
 * Lists the drive rates offered through a COM-visible, one-based collection of three entries
 * filled in the constructor.
 */
namespace ASCOM.Pulsar2 {
    using ASCOM.DeviceInterface;
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    
    
    [GuidAttribute("a5d16eda-e7a5-4a2a-bc45-14d267c8d4c1")]
    [ComVisibleAttribute(true)]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    public class TrackingRates : ITrackingRates, IEnumerable {
        
        private readonly DriveRates[] trackingRates;
        
        internal TrackingRates() {
            // Only elements 1 and 2 are assigned, so element 0 keeps the default DriveRates value,
            // the member equal to 0, and Count is 3, not 2.
            DriveRates[] tempRates = new DriveRates[3];
            tempRates[1] = DriveRates.driveLunar;
            tempRates[2] = DriveRates.driveSolar;
            trackingRates = tempRates;
        }
        
        public int Count {
            get {
                return this.trackingRates.Length;
            }
        }
        
        public IEnumerator GetEnumerator() {
            return trackingRates.GetEnumerator();
        }
        
        public void Dispose() {
            throw new NotImplementedException();
        }
        
        public DriveRates this[int index] {
            get {
                // One-based: this[1] returns element 0 and this[3] returns driveSolar; 0 or 4
                // throws IndexOutOfRangeException.
                return trackingRates[(index - 1)];
            }
        }
    }
}
