/*
 * Converts positions between driver and device numbering. With Reverse set, position p maps to
 * MaxPosition − p; otherwise p is unchanged.
 */
using ASCOM.SestoSenso.Settings;

namespace ASCOM.SestoSenso.Utilities
{
    static class StepsConverter
    {
        /// <summary>
        /// Example: with MaxPosition 1000 and Reverse set, 300 maps to −300 + 1000 = 700. Applying
        /// the same formula to 700 gives 300, so the two methods are inverses.
        /// </summary>
        public static int DriverStepsToDeviceSteps(StepperSettings settings, int driverSteps)
        {
            return driverSteps * (settings.Reverse ? -1 : 1) + settings.MaxPosition * (settings.Reverse ? 1 : 0);
        }

        public static int DeviceStepsToDriverSteps(StepperSettings settings, int deviceSteps)
        {
            return deviceSteps * (settings.Reverse ? -1 : 1) + settings.MaxPosition * (settings.Reverse ? 1 : 0);
        }
    }
}
