/*
 * Holds a fixed, COM-visible list of four rates built once in the constructor, and serves them by
 * count, by enumeration over the array, or through a one-based indexer.
 */
namespace ASCOM.Pulsar2 {
    using ASCOM.DeviceInterface;
    using System;
    using System.Collections;
    using System.Runtime.InteropServices;
    
    
    [GuidAttribute("d0cc1ce8-9479-480a-915e-8f8f7ceb0ea4")]
    [ComVisibleAttribute(true)]
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    public class AxisRates : IAxisRates, IEnumerable {
        
        private TelescopeAxes axis;
        
        private readonly Rate[] rates;
        
        internal AxisRates(TelescopeAxes axis) {
            this.axis = axis;
            // Each Rate is built from two equal arguments, with values running 1 through 4.
            Rate[] tempRates = new Rate[4];
            tempRates[0] = new Rate(1D, 1D);
            tempRates[1] = new Rate(2D, 2D);
            tempRates[2] = new Rate(3D, 3D);
            tempRates[3] = new Rate(4D, 4D);
            rates = tempRates;
        }
        
        public int Count {
            get {
                return this.rates.Length;
            }
        }
        
        public void Dispose() {
            throw new NotImplementedException();
        }
        
        public IEnumerator GetEnumerator() {
            return rates.GetEnumerator();
        }
        
        public IRate this[int index] {
            get {
                // One-based: this[1] returns rates[0], built from 1 and 1, and this[4] returns the
                // last entry; 0 or 5 throws IndexOutOfRangeException.
                return rates[(index - 1)];
            }
        }
    }
}
