/*
 * Declares enums and structs for the v1.8+ and v2 device protocols, and Mg3DevInfo sets fixed
 * array lengths so it can be marshalled as one inline block.
 */
using System.Runtime.InteropServices;

namespace ASCOM.LORMELOR.APP.Classes
{
    #region : LORMELOR v1.8+

    #region mg_AgState

    public enum mg2_AgState
    {
        Active,
        Inactive
    }

    #endregion

    #region mg2_ditheringstate

    /// <summary>
    /// The values are numbered Disabled 0, Enabled 1 and Active 2, unlike Interfaces.Ditheringstate
    /// where Enabled is 0, so a cast between the two enums does not keep the member name.
    /// </summary>
    public enum mg2_ditheringstate
    {
        Disabled,
        Enabled,
        Active
    }

    #endregion

    #region mg2_dithermodes

    public enum mg2_dithermodes
    {
        UniformSquare,
        SquareSnake,
        Settling,
        Moving
    }

    #endregion
    #region mg_AgCalibrationStatus

    /// <summary>
    /// The values run from 0 for NotYetStarted to 11 for OrientationError, so inserting or
    /// reordering members shifts every later number.
    /// </summary>
    public enum mg2_AgCalibrationStatus
    {
        NotYetStarted,
        MeasuringStartPosition,
        MovingDecEliminatingBacklash,
        MovingDec,
        MovingRa,
        AlmostDone,
        Ended,
        Success,
        Canceled,
        StarLost,
        FatalPositionError,
        OrientationError
    }

    #endregion


    #region Dithparams

    public struct mg2_dithparams
    {
        public mg2_ditheringstate enable;
        public mg2_dithermodes mode;
        public byte[] size;
    }

    #endregion


    #endregion

    #region : LORMELOR v2
        
    #region Agparams

    public struct mg3_agparams
    {
        public int mode;
        public float Prop;
        public float Integr;
        public int I_enable;
        public float Tol;
    }

    #endregion

    #region Dithparams

    public struct mg3_dithparams
    {
        /// <summary>
        /// Unlike mg2_dithparams, enable here is a plain int rather than an enum.
        /// </summary>
        public int enable;
        public float diameter;
        public int period;
    }

    public struct mg_dithparams
    {
        public int enable;
        public int period;
    }

    #endregion

    #region Mg3DevInfo 

    public struct Mg3DevInfo
    {
        /// <summary>
        /// Each ByValArray field is stored inline with exactly SizeConst elements, so the struct's
        /// marshalled size depends on these counts and on the field order.
        /// </summary>
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 9)]
        public char[] ft_serial;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 65)]
        public char[] ft_descr;
        public int is_boot;
        public ushort prot_ver;
        public ushort extra_ver;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 2)]
        public uint[] ChipID;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 17)]
        public char[] UID;
        public byte PCB_pins;
        [MarshalAs(UnmanagedType.ByValArray, SizeConst = 33)]
        public char[] distr_name;
    }

    #endregion
    
    #region Calib

    public struct mg3_calib
    {
        public float rax;
        public float ray;
        public float decx;
        public float decy;
    }

    #endregion

    #region Framedata

    /// <summary>
    /// The last guide frame's data; need_basic_data asks the library for its basic values.
    /// </summary>
    public struct mg3_framedata
    {
        public int need_basic_data;
    }

    #endregion
    #endregion




}
