using System.Runtime.InteropServices;
using ASCOM.DeviceInterface;

namespace ASCOM.TorlaRio
{
    /// <summary>
    /// One range of an axis's rates, in degrees per second, as AxisRates lists them for MoveAxis.
    /// </summary>
    [ComVisible(true)]
    [ClassInterface(ClassInterfaceType.None)]
    public class Rate : IRate
    {
        internal Rate(double minimum, double maximum)
        {
            Minimum = minimum;
            Maximum = maximum;
        }

        public double Maximum { get; set; }

        public double Minimum { get; set; }

        public void Dispose()
        {
        }
    }
}
