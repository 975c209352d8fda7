/*
 * Holds a constant that serial-number keys built from wheel bytes are compared against.
 */
namespace ASCOM.EFW2 {
    static class EFW {
        public const string EMPTY_SN = "0000000000000000";
    }
}
