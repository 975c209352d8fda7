using System;
using System.Runtime.InteropServices;

// The camera SDK's types, in the global namespace where the setup dialog finds them, and its functions
// (TUCAMERA.TUCamera) as the dialog and the camera driver call them. Text goes through buffers that the
// caller allocates, and nTextSize / nBufSize tell the SDK how much it may write.

public enum TUCAMRET
{
  TUCAMRET_SUCCESS = 0,
  TUCAMRET_FAILURE = -1,
  TUCAMRET_NOT_SUPPORT = -2,
  TUCAMRET_INVALID_PARAM = -3,
  TUCAMRET_BUSY = -4,
  TUCAMRET_TIMEOUT = -5,
}

/// <summary>Device information ids (TUCAM_Dev_GetInfo).</summary>
public enum TUIDEVINFO { TUIDI_BUS, TUIDI_CAMER, TUIDI_CAMERA_MODEL, TUIDI_CAMERA_ID1, TUIDI_FIRMWARE_VERSION }

public enum TUBUSTYPE { BT_USB2 = 2, BT_CAMERALINK_PCIE = 4, BT_CAMERALINK_EURESYS = 5 }

/// <summary>Product ids (TUIDI_CAMER).</summary>
public enum PID { TUPDCID_PSEUDOColor = 0x0A02 }

/// <summary>Capability ids: whole-number settings (TUCAM_Capa_*).</summary>
public enum TUIDC { TUIDC_RESOLUTION, TUIDC_FANGEAR, TUIDC_ONSENSORTECT, TUIDC_ENABLELED, TUIDC_HDGAIN_CAP }

/// <summary>Property ids: settings with a value range (TUCAM_Prop_*); the exposure time is in ms.</summary>
public enum TUIDP { TUIDP_GLOBALGAIN, TUIDP_EXPOSURETM, TUIDP_BLACKLEVEL, TUIDP_TEMPERATURE, TUIDP_DPC }

public enum TUREGRWTYPE { TUREGRW_CHIP }

/// <summary>Capture and input trigger modes.</summary>
public enum TUTRIGGERMODE { TUCCM_STANDARD, TUCCM_SEQUENCE, TUCCM_PIPELINE, TUCCM_GLOBALRESET }

public enum TUTRIGEXPMODE { TUEM_TIMED, TUEM_WIDTH }

public enum TUTRIGTGREDmode { TUTRGEDGEM_RISING, TUTRGEDGEM_FALLING }

/// <summary>What an output trigger port signals.</summary>
public enum TUTRIGTGROUTMO { TUTRGOUTM_LOW, TUTRGOUTM_HIGH, TUTRGOUTM_EXPSTART, TUTRGOUTM_GLOBALEXP, TUTRGOUTM_READOUTEND }

public enum TUTRIGTGROUTED { TUTRGOUTED_RISING, TUTRGOUTED_FALLING }

public enum TUTRGPORT { TUTGPORT_ONE }

/// <summary>Gain modes, where the gain property selects a mode.</summary>
public enum TUGAIIODE { TUGAINORMAL, TUGAIN_HG, TUGAIN_LG }

public enum TUENENABLE { TUE_DISABLE, TUE_ENABLE }

public enum TUDPCMODE { TUDPCMODE_DISABLE, TUDPCMODE_LOW, TUDPCMODE_MIDDLE, TUDPCMODE_HIGH }

/// <summary>Camera uiIdxOpen (0 up to the count from TUCAM_Api_Init) is opened into hIdxTUCam.</summary>
[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_OPEN
{
  public uint uiIdxOpen;
  public IntPtr hIdxTUCam;
}

[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_VALUE_INFO
{
  public int nID;
  public int nValue;
  public IntPtr pText;
  public int nTextSize;
}

/// <summary>The text of capability nID's value dbValue.</summary>
[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_VALUE_TEXT
{
  public int nID;
  public double dbValue;
  public IntPtr pText;
  public int nTextSize;
}

[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_REG_RW
{
  public int nRegType;
  public IntPtr pBuf;
  public int nBufSize;
}

[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_CAPA_ATTR
{
  public int idCapa;
  public int nValMin;
  public int nValMax;
}

[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_PROP_ATTR
{
  public int idProp;
  public int nIdxChn;
  public double dbValMin;
  public double dbValMax;
}

/// <summary>Delays and widths are in μs.</summary>
[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_TRIGGER_ATTR
{
  public int nTgrMode;
  public int nExpMode;
  public int nEdgeMode;
  public int nDelayTm;
  public int nFrames;
}

[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_TRGOUT_ATTR
{
  public int nTgrOutPort;
  public int nTgrOutMode;
  public int nEdgeMode;
  public int nDelayTm;
  public int nWidth;
}

/// <summary>The settings of the three output trigger ports (kept by the caller, not passed to the SDK).</summary>
public struct TUCAM_TRGOUTPUT
{
  public int nTgrOutPort;
  public TUCAM_TRGOUT_ATTR TgrPort1;
  public TUCAM_TRGOUT_ATTR TgrPort2;
  public TUCAM_TRGOUT_ATTR TgrPort3;
}

/// <summary>A region of the image at the current resolution; bEnable 0 is the whole image.</summary>
[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_ROI_ATTR
{
  public int bEnable;
  public int nHOffset;
  public int nVOffset;
  public int nWidth;
  public int nHeight;
}

/// <summary>A captured frame: nWidth x nHeight 16-bit pixels, row by row, in the SDK's buffer.</summary>
[StructLayout(LayoutKind.Sequential)]
public struct TUCAM_FRAME
{
  public IntPtr pBuffer;
  public int nWidth;
  public int nHeight;
}

namespace TUCAMERA
{
  public static class TUCamera
  {
    const string Dll = "TUCam.dll";

    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Api_Init(ref int nCamCount);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Api_Uninit();
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Dev_Open(ref TUCAM_OPEN opCam);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Dev_Close(IntPtr hTUCam);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Dev_GetInfo(IntPtr hTUCam, ref TUCAM_VALUE_INFO valInfo);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Reg_Read(IntPtr hTUCam, TUCAM_REG_RW regRW);

    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Capa_GetAttr(IntPtr hTUCam, ref TUCAM_CAPA_ATTR attrCapa);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Capa_GetValue(IntPtr hTUCam, int nCapa, ref int nVal);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Capa_SetValue(IntPtr hTUCam, int nCapa, int nVal);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Capa_GetValueText(IntPtr hTUCam, ref TUCAM_VALUE_TEXT valText);

    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Prop_GetAttr(IntPtr hTUCam, ref TUCAM_PROP_ATTR attrProp);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Prop_GetValue(IntPtr hTUCam, int nProp, ref double dbVal, int nChn);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Prop_SetValue(IntPtr hTUCam, int nProp, double dbVal, int nChn);

    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Cap_GetTrigger(IntPtr hTUCam, ref TUCAM_TRIGGER_ATTR attrTgr);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Cap_SetTrigger(IntPtr hTUCam, TUCAM_TRIGGER_ATTR attrTgr);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Cap_GetTriggerOut(IntPtr hTUCam, ref TUCAM_TRGOUT_ATTR attrTgrOut);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Cap_SetTriggerOut(IntPtr hTUCam, TUCAM_TRGOUT_ATTR attrTgrOut);

    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Cap_SetROI(IntPtr hTUCam, TUCAM_ROI_ATTR roiAttr);
    /// <summary>Starts capturing in a TUTRIGGERMODE; frames follow one exposure time apart.</summary>
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Cap_Start(IntPtr hTUCam, uint uiMode);
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Cap_Stop(IntPtr hTUCam);
    /// <summary>Waits up to nTimeOut ms for the next frame; TUCAMRET_TIMEOUT if none has come.</summary>
    [DllImport(Dll)] public static extern TUCAMRET TUCAM_Buf_WaitForFrame(IntPtr hTUCam, ref TUCAM_FRAME frame, int nTimeOut);

    [DllImport("kernel32.dll")] public static extern void OutputDebugString(string message);
  }
}
