/*
 * Stepper options. MaxPosition sets the upper limit for compensation moves and the mirror point
 * for reversal.
 */
namespace ASCOM.SestoSenso.Settings
{
    class StepperSettings
    {
        public int MaxPosition { get; set; }

        public int Backlash { get; set; }

        public bool Reverse { get; set; }

        public bool Lock { get; set; }
    }
}
