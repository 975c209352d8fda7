/*
 * Reports a slew refused because of the tracking state, as a DriverException carrying code
 * DriverBase.
 */
using System;

namespace ASCOM.ElbeRa
{
    [Serializable]
    class TrackingException : DriverException
    {
        internal TrackingException(string message, bool altAzSlew, bool tracking)
            : this(message, altAzSlew, tracking, null) { }

        /// <summary>
        /// For example, message "Slew" with altAzSlew true and tracking false gives "Slew: AltAz
        /// slew is not allowed while scope is not Tracking."
        /// </summary>
        internal TrackingException(string message, bool altAzSlew, bool tracking, Exception inner)
            : base(string.Format("{0}: {1} slew is not allowed while scope is {2}Tracking.", message, altAzSlew ? "AltAz" : "RaDec", tracking ? "" : "not "), ErrorCodes.DriverBase, inner)
        { }
    }
}
