/*
 * Holds one driver-wide integer limit that other code reads by class name.
 */
namespace ASCOM.SestoSenso
{
    internal static class Constants
    {
        /// <summary>
        /// Equals 2^21 − 1.
        /// </summary>
        public static int MaxFocuserRange = 2097151;
    }
}
