' Declares the native functions the driver calls: Windows timing and window-ordering routines from
' kernel32, winmm and user32, and the camera library's exports for opening and closing the USB
' link, configuring the sensor, taking exposures, reading frames and sending guide pulses. It also
' holds the setup dialog reference shared across the project.
Option Strict Off
Option Explicit On


Module MELRODOR5IIDLL
    ''' <summary>
    ''' Module-level, so every part of the project sees the same single dialog reference.
    ''' </summary>
    Public m_frmSetup As SetupDialogForm
    Declare Function GetTickCount Lib "kernel32" () As UInteger
    Declare Function SleepEx Lib "kernel32" (ByVal dwMilliseconds As Integer, ByVal bAlertable As Integer) As Integer

    Declare Function timeGetTime Lib "winmm.dll" () As UInteger
    ''' <summary>
    ''' Raises the system timer resolution to the given milliseconds, which affects timeGetTime and
    ''' sleep granularity.
    ''' </summary>
    Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer

    Public Const SWP_NOMOVE As Long = &H2
    Public Const SWP_NOSIZE As Long = &H1
    ''' <summary>
    ''' SWP_NOMOVE (2) Or SWP_NOSIZE (1) gives 3, so SetWindowPos keeps position and size and
    ''' changes only the z-order.
    ''' </summary>
    Public Const FLAGS As Long = SWP_NOMOVE Or SWP_NOSIZE
    Public Const HWND_TOPMOST As Long = -1
    Public Const HWND_NOTOPMOST As Long = -2
    ''' <summary>
    ''' With Option Strict Off, the Long constants above narrow implicitly to these Integer
    ''' parameters.
    ''' </summary>
    Declare Function SetWindowPos Lib "user32" (ByVal h As Integer, ByVal hb As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal f As Integer) As Integer

    ' Primary DLL functions
    Declare Sub CancelExposure Lib "MELRODOR5IIDLL.DLL" ()
    Declare Sub closeUSB Lib "MELRODOR5IIDLL.DLL" ()

    Declare Function openUSB Lib "MELRODOR5IIDLL.DLL" (ByVal Device As Integer) As Integer

    Declare Sub GuideCommand Lib "MELRODOR5IIDLL.DLL" (ByVal GC As Integer, ByVal PulseTimeX As Integer, ByVal PulseTimeY As Integer)

    Declare Sub CancelGuide Lib "MELRODOR5IIDLL.DLL" (ByVal Axis As Integer)

    ''' <summary>
    ''' Buf is ByRef Byte, so passing an array's first element lets the library fill the array; it
    ''' must hold at least Size bytes.
    ''' </summary>
    Declare Sub ReadFrameData Lib "MELRODOR5IIDLL.DLL" (ByRef Buf As Byte, ByVal Size As Integer, ByVal TMO As Integer, ByVal Clear As Integer)

    Declare Sub getFrameData Lib "MELRODOR5IIDLL.DLL" (ByRef Buf As Byte, ByVal Size As Integer)


    Declare Sub SetLineremoval Lib "MELRODOR5IIDLL.DLL" (ByVal Mode As Integer)

    Declare Sub SetSpeed Lib "MELRODOR5IIDLL.DLL" (ByVal Mode As Integer)

    Declare Sub SetGain Lib "MELRODOR5IIDLL.DLL" (ByVal Mode As Integer)

    Declare Sub SetFrame Lib "MELRODOR5IIDLL.DLL" (ByVal X As Integer, ByVal Y As Integer, ByVal w As Integer, ByVal h As Integer)

    Declare Sub SetResolution Lib "MELRODOR5IIDLL.DLL" (ByVal X As Integer, ByVal Y As Integer)

    Declare Sub SetExposureTime Lib "MELRODOR5IIDLL.DLL" (ByVal Mode As Integer)

    Declare Sub SetBlackLevel Lib "MELRODOR5IIDLL.DLL" (ByVal Mode As Integer)

    Declare Sub SetHBlank Lib "MELRODOR5IIDLL.DLL" (ByVal Mode As Integer)

    Declare Sub SetHMirror Lib "MELRODOR5IIDLL.DLL" (ByVal Mode As Integer)

    Declare Sub SetVMirror Lib "MELRODOR5IIDLL.DLL" (ByVal Mode As Integer)

    Declare Function isExposing Lib "MELRODOR5IIDLL.DLL" () As Integer

    Declare Sub SingleExposure Lib "MELRODOR5IIDLL.DLL" ()

End Module
