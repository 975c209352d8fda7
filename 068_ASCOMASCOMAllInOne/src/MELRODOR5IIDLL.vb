' Declares the native entry points the program calls: Windows timing, sleep and window-ordering
' routines, and the camera routines exported by AllInOneDLL.DLL. It also holds one shared
' setup-dialog reference, and every member is reachable without qualification from anywhere in the
' project.
Option Strict Off
Option Explicit On
Module MELRODOR5IIDLL
    ''' <summary>
    ''' Module-level, so a single setup dialog instance is shared by all code that reads or assigns
    ''' it.
    ''' </summary>
    Public m_frmSetup As SetupDialogForm
    ' Win API Functions for operating system timing
    Public Declare Function GetTickCount Lib "kernel32" () As UInteger
    ''' <summary>
    ''' Both counters return milliseconds since system start as UInteger and wrap to zero after
    ''' about 49.7 days.
    ''' </summary>
    Public Declare Function timeGetTime Lib "winmm.dll" () As UInteger
    ''' <summary>
    ''' Raises the system timer resolution to uPeriod milliseconds, which affects the granularity of
    ''' timeGetTime and sleeps.
    ''' </summary>
    Public Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
    Public Declare Function SetWindowPos Lib "user32" (ByVal h As Integer, ByVal hb As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal f As Integer) As Integer
    Public Const SWP_NOMOVE As Long = &H2
    Public Const SWP_NOSIZE As Long = &H1
    ''' <summary>
    ''' Evaluates to 3, so SetWindowPos ignores X, Y, cx and cy and changes only the z-order. Option
    ''' Strict Off lets these Long constants narrow to the Integer parameters.
    ''' </summary>
    Public Const FLAGS As Long = SWP_NOMOVE Or SWP_NOSIZE
    Public Const HWND_TOPMOST As Long = -1
    Public Const HWND_NOTOPMOST As Long = -2

    ' Supplied Timer Declaration
    Declare Function SleepEx Lib "kernel32" (ByVal dwMilliseconds As Integer, ByVal bAlertable As Integer) As Integer

    ' CameraControlDLL Function Declarations
    Declare Sub CancelExposure Lib "AllInOneDLL.DLL" ()
    Declare Sub closeUSB Lib "AllInOneDLL.DLL" ()
    Declare Function openUSB Lib "AllInOneDLL.DLL" (ByVal Device As Integer) As Integer
    Declare Sub GuideCommand Lib "AllInOneDLL.DLL" (ByVal GC As Integer, ByVal PulseTimeX As Integer, ByVal PulseTimeY As Integer)
    Declare Sub CancelGuide Lib "AllInOneDLL.DLL" (ByVal Axis As Integer)
    ''' <summary>
    ''' Buf is passed ByRef as the first byte of an array, giving the native code its start address.
    ''' The array must hold at least Size bytes.
    ''' </summary>
    Declare Sub ReadFrameData Lib "AllInOneDLL.DLL" (ByRef Buf As Byte, ByVal Size As Integer, ByVal TMO As Integer, ByVal Clear As Integer)
    Declare Sub getFrameData Lib "AllInOneDLL.DLL" (ByRef Buf As Byte, ByVal Size As Integer)
    Declare Sub SetLineremoval Lib "AllInOneDLL.DLL" (ByVal Mode As Integer)
    Declare Sub SetSpeed Lib "AllInOneDLL.DLL" (ByVal Mode As Integer)
    Declare Sub SetGain Lib "AllInOneDLL.DLL" (ByVal Mode As Integer)
    Declare Sub SetFrame Lib "AllInOneDLL.DLL" (ByVal X As Integer, ByVal Y As Integer, ByVal w As Integer, ByVal h As Integer)
    Declare Sub SetResolution Lib "AllInOneDLL.DLL" (ByVal X As Integer, ByVal Y As Integer)
    Declare Sub SetExposureTime Lib "AllInOneDLL.DLL" (ByVal Mode As Integer)
    Declare Sub SetBlackLevel Lib "AllInOneDLL.DLL" (ByVal Mode As Integer)
    Declare Sub SetHBlank Lib "AllInOneDLL.DLL" (ByVal Mode As Integer)
    Declare Sub SetHMirror Lib "AllInOneDLL.DLL" (ByVal Mode As Integer)
    Declare Sub SetVMirror Lib "AllInOneDLL.DLL" (ByVal Mode As Integer)
    Declare Function isExposing Lib "AllInOneDLL.DLL" () As Integer
    Declare Sub SingleExposure Lib "AllInOneDLL.DLL" ()
    Declare Sub SetBit Lib "AllInOneDLL.DLL" (ByVal i As Integer)
    ''' <summary>
    ''' Processes the buffer in place, so ImgData must be the first element of an array covering the
    ''' w by h frame.
    ''' </summary>
    Declare Sub Bin2x2 Lib "AllInOneDLL.DLL" (ByRef ImgData As Byte, ByVal transferBit As Integer, ByVal w As Integer, ByVal h As Integer)
    Declare Function IsColor Lib "AllInOneDLL.DLL" () As Boolean

End Module
