using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using ASCOM.DeviceInterface;

namespace ASCOM.CALRANOR
{
  /// <summary>
  /// The camera driver that the setup dialog belongs to, over the TUCAM SDK: the camera list and
  /// trigger settings that it shares with the dialog, connect, binning through the camera's
  /// resolutions, a region, and one exposure at a time.
  /// </summary>
  [Guid("09e27dd3-7c3b-4989-8e18-dab0af88b086")]
  [ProgId("ASCOM.CALRANOR.Camera")]
  [ClassInterface(ClassInterfaceType.None)]
  public class Camera
  {
    /// <summary>
    /// Every camera the SDK found, opened while the driver is connected or its setup dialog is
    /// shown; m_nCamIndex is the one in use, chosen in the dialog.
    /// </summary>
    public static List<TUCAM_OPEN> m_opCamList = new List<TUCAM_OPEN>();
    public static int m_nCamIndex = 0;

    /// <summary>
    /// Set while a capture runs: the dialog then leaves the resolution alone.
    /// </summary>
    public static bool m_bRunning = false;

    /// <summary>
    /// The trigger settings last read or sent by the dialog. Captures start in attrTgr's mode.
    /// </summary>
    public static bool m_bSetTgr = false;
    public static bool m_bTgrFlag = false;
    public static bool m_bSetTgrOut = false;
    public static TUCAM_TRIGGER_ATTR attrTgr;
    public static TUCAM_TRGOUT_ATTR attrTgrOut;
    public static TUCAM_TRGOUTPUT tgrOutAttr;

    private bool connected = false;
    private int[] bins = new int[0];   // the binning of each resolution, from its "width x height" text
    private int width, height;         // of resolution 0
    private int[,] image;

    public string Name => "CALRANOR Camera";
    public string Description => "ASCOM Camera Driver for CALRANOR cameras";
    public string DriverInfo => Description;
    public string DriverVersion => "1.0";
    public short InterfaceVersion => 3;

    public void SetupDialog()
    {
      bool open = !connected;
      if (open)
      {
        OpenCameras();
      }
      try
      {
        using (SetupDialogForm F = new SetupDialogForm())
        {
          F.ShowDialog();
        }
        if (connected)
        {
          ReadResolutions();
        }
      }
      finally
      {
        if (open)
        {
          CloseCameras();
        }
      }
    }

    public bool Connected
    {
      get { return connected; }
      set
      {
        if (value == connected)
        {
          return;
        }
        if (value)
        {
          OpenCameras();
          connected = true;
          ReadResolutions();
        }
        else
        {
          AbortExposure();
          connected = false;
          CloseCameras();
        }
      }
    }

    public void Dispose()
    {
      Connected = false;
    }

    private static void OpenCameras()
    {
      int nCount = 0;
      TUCAMERA.TUCamera.TUCAM_Api_Init(ref nCount);
      for (uint i = 0; i < nCount; i++)
      {
        TUCAM_OPEN opCam = new TUCAM_OPEN { uiIdxOpen = i };
        TUCAMERA.TUCamera.TUCAM_Dev_Open(ref opCam);
        m_opCamList.Add(opCam);
      }
      if (m_nCamIndex >= m_opCamList.Count)
      {
        m_nCamIndex = 0;
      }
      if (m_opCamList.Count == 0 || m_opCamList[m_nCamIndex].hIdxTUCam == IntPtr.Zero)
      {
        CloseCameras();
        throw new NotConnectedException("No camera found");
      }
    }

    private static void CloseCameras()
    {
      foreach (TUCAM_OPEN opCam in m_opCamList.Where(c => c.hIdxTUCam != IntPtr.Zero))
      {
        TUCAMERA.TUCamera.TUCAM_Dev_Close(opCam.hIdxTUCam);
      }
      m_opCamList.Clear();
      TUCAMERA.TUCamera.TUCAM_Api_Uninit();
    }

    private IntPtr Handle
    {
      get
      {
        if (!connected)
        {
          throw new NotConnectedException();
        }
        return m_opCamList[m_nCamIndex].hIdxTUCam;
      }
    }

    /// <summary>
    /// The resolutions are the whole sensor binned: resolution 0 gives the sensor size, and each
    /// other one its binning. The region becomes the whole image at the current one.
    /// </summary>
    private void ReadResolutions()
    {
      TUCAM_CAPA_ATTR attrCapa = new TUCAM_CAPA_ATTR { idCapa = (int)TUIDC.TUIDC_RESOLUTION };
      TUCAMERA.TUCamera.TUCAM_Capa_GetAttr(Handle, ref attrCapa);
      TUCAM_VALUE_TEXT valText = new TUCAM_VALUE_TEXT { nID = (int)TUIDC.TUIDC_RESOLUTION, nTextSize = 64 };
      valText.pText = Marshal.AllocHGlobal(valText.nTextSize);
      bins = new int[attrCapa.nValMax - attrCapa.nValMin + 1];
      for (int i = 0; i < bins.Length; i++)
      {
        valText.dbValue = i;
        TUCAMERA.TUCamera.TUCAM_Capa_GetValueText(Handle, ref valText);
        int[] size = Marshal.PtrToStringAnsi(valText.pText).Split('x').Select(int.Parse).ToArray();
        if (i == 0)
        {
          width = size[0];
          height = size[1];
        }
        bins[i] = width / size[0];
      }
      Marshal.FreeHGlobal(valText.pText);
      NumX = width / BinX;
      NumY = height / BinY;
      StartX = StartY = 0;
    }

    public int CameraXSize => width;
    public int CameraYSize => height;
    public bool CanAsymmetricBin => false;
    public bool CanAbortExposure => true;
    public short MaxBinX => (short)bins.Max();
    public short MaxBinY => MaxBinX;

    /// <summary>
    /// The binning of the camera's resolution, which the setup dialog also sets.
    /// </summary>
    public short BinX
    {
      get
      {
        int nVal = 0;
        TUCAMERA.TUCamera.TUCAM_Capa_GetValue(Handle, (int)TUIDC.TUIDC_RESOLUTION, ref nVal);
        return (short)bins[nVal];
      }
      set
      {
        int nVal = Array.IndexOf(bins, (int)value);
        if (nVal < 0)
        {
          throw new InvalidValueException("BinX", value.ToString(), string.Join(", ", bins));
        }
        if (TUCAMERA.TUCamera.TUCAM_Capa_SetValue(Handle, (int)TUIDC.TUIDC_RESOLUTION, nVal) != TUCAMRET.TUCAMRET_SUCCESS)
        {
          throw new InvalidOperationException("The binning can't change during an exposure");
        }
      }
    }

    public short BinY
    {
      get { return BinX; }
      set { BinX = value; }
    }

    public int StartX { get; set; }
    public int StartY { get; set; }
    public int NumX { get; set; }
    public int NumY { get; set; }

    public CameraStates CameraState => m_bRunning ? CameraStates.cameraExposing : CameraStates.cameraIdle;
    public double LastExposureDuration { get; private set; }

    /// <summary>
    /// The region is in binned pixels; the camera refuses one that leaves its binned image, and an
    /// exposure time out of its range. Light or dark, the camera has no shutter.
    /// </summary>
    public void StartExposure(double Duration, bool Light)
    {
      IntPtr h = Handle;
      if (m_bRunning)
      {
        throw new InvalidOperationException("An exposure is already running");
      }
      TUCAM_ROI_ATTR roi = new TUCAM_ROI_ATTR { bEnable = 1, nHOffset = StartX, nVOffset = StartY, nWidth = NumX, nHeight = NumY };
      if (TUCAMERA.TUCamera.TUCAM_Cap_SetROI(h, roi) != TUCAMRET.TUCAMRET_SUCCESS)
      {
        throw new InvalidValueException("StartExposure", StartX + "," + StartY + " " + NumX + "x" + NumY,
          "inside " + width / BinX + "x" + height / BinY);
      }
      if (TUCAMERA.TUCamera.TUCAM_Prop_SetValue(h, (int)TUIDP.TUIDP_EXPOSURETM, Duration * 1000, 0) != TUCAMRET.TUCAMRET_SUCCESS)
      {
        throw new InvalidValueException("StartExposure", Duration.ToString(), "the camera's exposure range");
      }
      image = null;
      TUCAMERA.TUCamera.TUCAM_Cap_Start(h, (uint)attrTgr.nTgrMode);
      m_bRunning = true;
      LastExposureDuration = Duration;
    }

    /// <summary>
    /// Takes the frame once the camera has it, and stops the capture.
    /// </summary>
    public bool ImageReady
    {
      get
      {
        IntPtr h = Handle;
        TUCAM_FRAME frame = new TUCAM_FRAME();
        if (image == null && m_bRunning && TUCAMERA.TUCamera.TUCAM_Buf_WaitForFrame(h, ref frame, 0) == TUCAMRET.TUCAMRET_SUCCESS)
        {
          short[] buf = new short[frame.nWidth * frame.nHeight];
          Marshal.Copy(frame.pBuffer, buf, 0, buf.Length);
          image = new int[frame.nWidth, frame.nHeight];
          for (int y = 0; y < frame.nHeight; y++)
          {
            for (int x = 0; x < frame.nWidth; x++)
            {
              image[x, y] = (ushort)buf[y * frame.nWidth + x];
            }
          }
          AbortExposure();
        }
        return image != null;
      }
    }

    public object ImageArray
    {
      get
      {
        if (!ImageReady)
        {
          throw new InvalidOperationException("No image is ready");
        }
        return image;
      }
    }

    public void AbortExposure()
    {
      if (m_bRunning)
      {
        TUCAMERA.TUCamera.TUCAM_Cap_Stop(Handle);
        m_bRunning = false;
      }
    }
  }
}
