/*
 * Temperature compensation options: the steps per unit of temperature change, the minimum change
 * that triggers a move, and the seconds between readings.
 */
namespace ASCOM.SestoSenso.Settings
{
    class TemperatureCompensationSettings
    {
        public bool Available { get; set; }

        public int Parameter { get; set; }

        public decimal Hysteresis { get; set; }

        public bool Reverse { get; set; }

        public int CheckInterval { get; set; }
    }
}
