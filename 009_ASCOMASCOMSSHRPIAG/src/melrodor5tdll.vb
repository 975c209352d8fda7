' Declares the native entry points of a USB camera driver DLL and two kernel32 timing calls, plus
' a shared setup form reference and window-placement constants. Only declarations live here; the
' camera settings and state sit inside the DLL between calls.
Option Strict Off
Option Explicit On
Module melrodor5tdll

    Public m_frmSetup As SetupDialogForm

    ''' <summary>
    ''' Returns milliseconds since system start as an unsigned 32-bit count that wraps after about
    ''' 49.7 days, so elapsed times should be taken as unsigned differences.
    ''' </summary>
    Public Declare Function GetTickCount Lib "kernel32" () As UInteger

    Public Declare Function SleepEx Lib "kernel32" (ByVal dwMilliseconds As Integer, ByVal bAlertable As Integer) As Integer

    Public Const SWP_NOMOVE As Long = 2
    Public Const SWP_NOSIZE As Long = 1
    ''' <summary>
    ''' Combines the two flags to 3 (2 Or 1), keeping a window's position and size while its z-order
    ''' changes.
    ''' </summary>
    Public Const FLAGS As Long = SWP_NOMOVE Or SWP_NOSIZE
    Public Const HWND_TOPMOST As Long = -1
    Public Const HWND_NOTOPMOST As Long = -2

#Region "melrodor5tdll interface"
    ' sshrpiag.dll function declarations

    Public Declare Sub CancelExposure Lib "sshrpiag.DLL" ()
    Public Declare Sub closeUSB Lib "sshrpiag.DLL" ()
    Public Declare Sub ProgramCamera Lib "sshrpiag.DLL" (ByVal Force As Integer)
    Public Declare Function openUSB Lib "sshrpiag.DLL" (ByVal Device As Integer) As Integer
    Public Declare Sub GuideCommandXY Lib "sshrpiag.DLL" (ByVal GC As Integer, ByVal PulseTimeX As Integer, ByVal PulseTimeY As Integer)
    Public Declare Sub CancelGuide Lib "sshrpiag.DLL" (ByVal x As Integer, ByVal y As Integer)
    'Win32 DLL
    Public Declare Sub ThreadedExposure Lib "sshrpiag.DLL" (ByRef buffer As Byte)
    Public Declare Function isExposing Lib "sshrpiag.DLL" () As Integer
    ''' <summary>
    ''' Because Buf is ByRef to one Short, callers pass the first array element, giving the DLL that
    ''' element's address.
    ''' </summary>
    Public Declare Sub GETBUFFER Lib "sshrpiag.DLL" (ByRef Buf As Short, ByVal size As Integer)
    Public Declare Sub SETBUFFERMODE Lib "sshrpiag.DLL" (ByVal Mode As Integer) ' 0 for low res 1 for high res
    Public Declare Sub SetBinning Lib "sshrpiag.DLL" (ByVal Mode As Integer) ' 1-bin 0,1 , 2-2x2 binning 0,1,2,3 , 3-3x3 binning 0,1,2 , 4-4x4 binning 0,1
    Public Declare Sub SetFrame Lib "sshrpiag.DLL" (ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
    Public Declare Sub SetExpoTime Lib "sshrpiag.DLL" (ByVal TimeInMS As Integer)
    Public Declare Sub SetGainPCT Lib "sshrpiag.DLL" (ByVal R As Integer, ByVal G As Integer, ByVal B As Integer)
    Public Declare Sub BinImage Lib "sshrpiag.DLL" (ByRef Buf As Byte, ByVal W As Integer, ByVal H As Integer)
    Public Declare Sub HighVolumeUSB Lib "sshrpiag.DLL" (ByVal O As Integer)
    ' 1= high volume data transfer, 0=low volume transfer, default = 0
#End Region

End Module
