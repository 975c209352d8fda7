''' <summary>
''' Declares the native entry points that the camera driver class calls, and holds the setup form
''' that the class shares. The Windows timing calls give millisecond tick counts, which the class
''' uses to time guide pulses and exposures. SetWindowPos, with FLAGS (SWP_NOMOVE Or SWP_NOSIZE, 2
''' Or 1 = 3) and HWND_TOPMOST, raises the setup form above other windows without moving or resizing
''' it. The remaining declarations bind to the camera driver DLL for these jobs: opening the USB
''' device, programming exposure, gain, binning and noise reduction, running or cancelling a
''' threaded exposure, reading the frame buffer, and guiding. The camera constructor creates
''' m_frmSetup on first use, and every later instance reuses it.
''' </summary>
Module CMOSDLL
    Declare Function GetTickCount Lib "kernel32" () As UInteger

    Declare Function timeGetTime Lib "winmm.dll" () As UInteger
    Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
    Public Declare Function SetWindowPos Lib "user32" (ByVal h As Integer, ByVal hb As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal f As Integer) As Integer

    Public Const SWP_NOMOVE As Long = 2
    Public Const SWP_NOSIZE As Long = 1
    Public Const FLAGS As Long = 3

    Public Const HWND_TOPMOST As Long = -1
    Public Const HWND_NOTOPMOST As Long = -2

    Public m_frmSetup As SetupDialogForm
    Declare Function SleepEx Lib "kernel32" Alias "SleepEx" (ByVal dwMilliseconds As Integer, ByVal bAlertable As Integer) As Integer

    Declare Sub ThreadedExposure Lib "SSAG_DRV.DLL" (ByRef B As Byte)
    Declare Sub CancelExposure Lib "SSAG_DRV.DLL" ()
    Declare Function isExposing Lib "SSAG_DRV.DLL" () As Integer

    Declare Function openUSB Lib "SSAG_DRV.DLL" (ByVal Device As Integer) As Integer
    Declare Sub closeUSB Lib "SSAG_DRV.DLL" ()

    Declare Sub GETBUFFER Lib "SSAG_DRV.DLL" (ByRef Buf As Byte, ByVal size As Integer)
    Declare Sub SETBUFFERMODE Lib "SSAG_DRV.DLL" (ByVal Mode As Integer)

    Declare Sub GuideCommandXY Lib "SSAG_DRV.DLL" (ByVal GC As Integer, ByVal PulseTimeX As Integer, ByVal PulseTimeY As Integer)
    Public Declare Sub CancelGuide Lib "SSAG_DRV.DLL" (ByVal x As Integer, ByVal y As Integer)

    Declare Function ProgramCamera Lib "SSAG_DRV.DLL" (ByVal expolen As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal w As Integer, ByVal h As Integer, ByVal gain As Integer, ByVal p6 As Integer, ByVal p7 As Integer, ByVal p8 As Integer) As Integer
    Declare Sub SetBinning Lib "SSAG_DRV.DLL" (ByVal Mode As Integer)
    Declare Sub SetNoiseReduction Lib "SSAG_DRV.DLL" (ByVal Mode As Integer)

End Module
