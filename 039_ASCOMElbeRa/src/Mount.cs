/*
 * Defines the byte device numbers for the two axes and the scope protocol versions, with zero
 * meaning unknown.
 */
using Conditions = System.Diagnostics.ConditionalAttribute;
using CategoryAttribute = System.ComponentModel.CategoryAttribute;

namespace ASCOM.ElbeRa
{
    internal enum DeviceId : byte
    {
        azm = 16, alt = 17
    };

    internal enum ScopeProtocol
    {
        unknown = 0,
        Version2 = 2,
        Version3 = 3,
        Version4 = 4,
    }

}
