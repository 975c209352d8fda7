/*
 * Device-identification record for the v1.8+ protocol; sequential layout keeps the fields in
 * declaration order, and the array fields carry no fixed marshalled length.
 */
using System.Runtime.InteropServices;

namespace ASCOM.LORMELOR.APP.Classes
{
    #region Mg2DevInfo 
    
    [StructLayout(LayoutKind.Sequential)]
    public struct Mg2DevInfo
    {
        public char[] ft_serial;

        public char[] ft_descr;

        public int is_boot;

        public ushort prot_ver;

        public uint[] ChipID;

        public char[] UID;

        public byte PCB_pins;
        
        public char[] distr_name;
    }

    #endregion
}
