''' <summary>
''' Gathers native entry points for timing, window placement and an SSAGProDLL library behind
''' Declare statements, plus window-position flags and one shared setup-form reference, so any code
''' in the project can call them as plain module functions.
''' </summary>
Module MELRODOR5IIDLL
    ''' <summary>
    ''' Module-wide field that stays Nothing until some caller assigns a form.
    ''' </summary>
    Public m_frmSetup As SetupDialogForm

    ''' <summary>
    ''' Both counters return milliseconds as UInteger and wrap to zero after 2^32 ms, about 49.7
    ''' days.
    ''' </summary>
    Public Declare Function GetTickCount Lib "kernel32" () As UInteger
    Public Declare Function timeGetTime Lib "winmm.dll" () As UInteger
    ''' <summary>
    ''' uPeriod is the requested timer resolution in milliseconds for the winmm timer services.
    ''' </summary>
    Public Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer
    Public Declare Function SetWindowPos Lib "user32" (ByVal h As Integer, ByVal hb As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal f As Integer) As Integer
    ''' <summary>
    ''' A nonzero bAlertable lets queued APCs or I/O completions end the sleep early.
    ''' </summary>
    Public Declare Function SleepEx Lib "kernel32" (ByVal dwMilliseconds As Integer, ByVal bAlertable As Integer) As Integer

    Public Declare Sub CancelExposure Lib "SSAGProDLL.DLL" ()

    Public Declare Sub closeUSB Lib "SSAGProDLL.DLL" ()
    Public Declare Function openUSB Lib "SSAGProDLL.DLL" (ByVal Device As Integer) As Integer

    Public Declare Sub GuideCommand Lib "SSAGProDLL.DLL" (ByVal GC As Integer, ByVal PulseTimeX As Integer, ByVal PulseTimeY As Integer)
    Public Declare Sub CancelGuide Lib "SSAGProDLL.DLL" (ByVal Axis As Integer)

    ''' <summary>
    ''' Passing the first element of a byte array ByRef gives the native code the buffer's address,
    ''' so Size must not exceed the bytes from that element on.
    ''' </summary>
    Public Declare Sub ReadFrameData Lib "SSAGProDLL.DLL" (ByRef Buf As Byte, ByVal Size As Integer, ByVal TMO As Integer, ByVal Clear As Integer)
    Public Declare Sub getFrameData Lib "SSAGProDLL.DLL" (ByRef Buf As Byte, ByVal Size As Integer)
    Public Declare Sub SetLineremoval Lib "SSAGProDLL.DLL" (ByVal Mode As Integer)
    Public Declare Sub SetSpeed Lib "SSAGProDLL.DLL" (ByVal Mode As Integer)
    Public Declare Sub SetGain Lib "SSAGProDLL.DLL" (ByVal Mode As Integer)
    Public Declare Sub SetFrame Lib "SSAGProDLL.DLL" (ByVal X As Integer, ByVal Y As Integer, ByVal w As Integer, ByVal h As Integer)
    Public Declare Sub SetResolution Lib "SSAGProDLL.DLL" (ByVal X As Integer, ByVal Y As Integer)
    Public Declare Sub SetExposureTime Lib "SSAGProDLL.DLL" (ByVal Mode As Integer)
    Public Declare Sub SetBlackLevel Lib "SSAGProDLL.DLL" (ByVal Mode As Integer)
    Public Declare Sub SetHBlank Lib "SSAGProDLL.DLL" (ByVal Mode As Integer)
    Public Declare Sub SetHMirror Lib "SSAGProDLL.DLL" (ByVal Mode As Integer)
    Public Declare Sub SetVMirror Lib "SSAGProDLL.DLL" (ByVal Mode As Integer)
    Public Declare Function isExposing Lib "SSAGProDLL.DLL" () As Integer

    Public Declare Sub SingleExposure Lib "SSAGProDLL.DLL" ()
    Public Declare Sub SetBit Lib "SSAGProDLL.DLL" (ByVal i As Integer)
    Public Declare Sub Bin2x2 Lib "SSAGProDLL.DLL" (ByRef ImgData As Byte, ByVal transferBit As Integer, ByVal w As Integer, ByVal h As Integer)
    Public Declare Function IsColor Lib "SSAGProDLL.DLL" () As Boolean

    Public Const SWP_NOMOVE As Long = &H2
    Public Const SWP_NOSIZE As Long = &H1
    ''' <summary>
    ''' FLAGS is 2 Or 1 = 3, so SetWindowPos keeps the window's position and size and changes only
    ''' its Z-order.
    ''' </summary>
    Public Const FLAGS As Long = SWP_NOMOVE Or SWP_NOSIZE
    ''' <summary>
    ''' Passed as hb to SetWindowPos: -1 puts the window above non-topmost windows, and -2 takes it
    ''' out of that group.
    ''' </summary>
    Public Const HWND_TOPMOST As Long = -1
    Public Const HWND_NOTOPMOST As Long = -2
End Module
