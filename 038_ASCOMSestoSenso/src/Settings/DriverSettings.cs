/*
 * Builds the default driver configuration. ReadSettings also uses it as the per-key fallback when
 * a stored value is missing or cannot be read. The defaults are: stepper range set to the full
 * focuser range, locked, with no backlash; temperature compensation available with 0.5 hysteresis,
 * factor 1 and a 5-second check interval; and COM1 at 9600 baud, no parity, one stop bit.
 */
using ASCOM.Utilities;

namespace ASCOM.SestoSenso.Settings
{
    class DriverSettings
    {
        public DriverSettings()
        {
            // MaxPosition defaults to Constants.MaxFocuserRange, which the modulo in
            // ReadStepperSettings leaves unchanged.
            StepperSettings = new StepperSettings()
            {
                Backlash = 0,
                MaxPosition = Constants.MaxFocuserRange,
                Reverse = false,
                Lock = true
            };

            TemperatureCompensationSettings = new TemperatureCompensationSettings()
            {
                Available = true,
                Hysteresis = 0.5M,
                Parameter = 1,
                Reverse = false,
                CheckInterval = 5
            };

            CommunicationSettings = new CommunicationSettings()
            {
                PortName = "COM1",
                Speed = SerialSpeed.ps9600,
                Parity = SerialParity.None,
                StopBits = SerialStopBits.One,
                Timeout = 5
            };

            TracingEnabled = false;
        }

        public StepperSettings StepperSettings { get; set; }

        public TemperatureCompensationSettings TemperatureCompensationSettings { get; set; }

        public CommunicationSettings CommunicationSettings { get; set; }

        public bool TracingEnabled { get; set; }
    }
}
