' Declares the native functions the rest of the program calls directly. These are the kernel32 and
' winmm timing calls, user32 SetWindowPos with its topmost flags, and the exposure, guiding,
' frame-readout and sensor-setting routines exported by RALBEBEXDLL.DLL. The only state kept is
' the shared setup dialog reference. Declarations without an Alias bind by their VB name, so
' export names must match those spellings exactly.
Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices.Marshal

Module MELRODOR5IIDLL

    ''' <summary>
    ''' Both counters are unsigned milliseconds that wrap after 2^32 ms (about 49.7 days), so
    ''' elapsed time should come from unsigned subtraction, not direct comparison.
    ''' </summary>
    Public Declare Function GetTickCount Lib "kernel32" Alias "GetTickCount" () As UInteger
    Public Declare Function timeGetTime Lib "winmm.dll" Alias "timeGetTime" () As UInteger
    ''' <summary>
    ''' uPeriod is in milliseconds and sets the system timer resolution that timeGetTime and SleepEx
    ''' granularity depend on.
    ''' </summary>
    Public Declare Function timeBeginPeriod Lib "winmm.dll" (ByVal uPeriod As Integer) As Integer

    '  True timing
    Public Declare Function SetWindowPos Lib "user32" (ByVal h As Integer, ByVal hb As Integer, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal f As Integer) As Integer

    ''' <summary>
    ''' A nonzero bAlertable lets queued APCs or I/O completions end the sleep early; zero is
    ''' returned when the full time elapsed.
    ''' </summary>
    Public Declare Function SleepEx Lib "kernel32" Alias "SleepEx" (ByVal dwMilliseconds As Integer, ByVal bAlertable As Integer) As Integer
    Public m_frmSetup As SetupDialogForm
    ''' <summary>
    ''' The S suffix makes these Short literals widened to Long; FLAGS is 2 Or 1 = 3, telling
    ''' SetWindowPos to ignore X, Y, cx and cy.
    ''' </summary>
    Public Const SWP_NOMOVE As Long = &H2S
    Public Const SWP_NOSIZE As Long = &H1S
    Public Const FLAGS As Long = SWP_NOMOVE Or SWP_NOSIZE
    ''' <summary>
    ''' These go in SetWindowPos's Integer hb argument; Option Strict Off lets the Long values
    ''' narrow implicitly.
    ''' </summary>
    Public Const HWND_TOPMOST As Long = -1
    Public Const HWND_NOTOPMOST As Long = -2

    ''' <summary>
    ''' The DLL is loaded on the first call to any of these, so a missing RALBEBEXDLL.DLL shows up
    ''' then as DllNotFoundException, not at startup.
    ''' </summary>
    Public Declare Sub CancelExposure Lib "RALBEBEXDLL.DLL" Alias "CancelExposure" ()
    Public Declare Sub closeUSB Lib "RALBEBEXDLL.DLL" Alias "closeUSB" ()
    Public Declare Function openUSB Lib "RALBEBEXDLL.DLL" Alias "openUSB" (ByVal Device As Integer) As Integer

    '20060907 added routine calls
    Public Declare Sub GuideCommand Lib "RALBEBEXDLL.DLL" Alias "GuideCommand" (ByVal GC As Integer, ByVal PulseTimeX As Integer, ByVal PulseTimeY As Integer)
    Public Declare Sub CancelGuide Lib "RALBEBEXDLL.DLL" Alias "CancelGuide" (ByVal Axis As Integer)
    ''' <summary>
    ''' ByRef As Byte passes one byte's address, so callers pass an array's first element, and Size
    ''' must not exceed the array length.
    ''' </summary>
    Public Declare Sub ReadFrameData Lib "RALBEBEXDLL.DLL" (ByRef Buf As Byte, ByVal Size As Integer, ByVal TMO As Integer, ByVal Clear As Integer)
    Public Declare Sub getFrameData Lib "RALBEBEXDLL.DLL" (ByRef Buf As Byte, ByVal Size As Integer)

    Public Declare Sub SetLineremoval Lib "RALBEBEXDLL.DLL" Alias "SetLineremoval" (ByVal Mode As Integer)
    Public Declare Sub SetSpeed Lib "RALBEBEXDLL.DLL" Alias "SetSpeed" (ByVal Mode As Integer)
    Public Declare Sub SetGain Lib "RALBEBEXDLL.DLL" Alias "SetGain" (ByVal Mode As Integer)
    Public Declare Sub SetFrame Lib "RALBEBEXDLL.DLL" Alias "SetFrame" (ByVal X As Integer, ByVal Y As Integer, ByVal w As Integer, ByVal h As Integer)
    Public Declare Sub SetResolution Lib "RALBEBEXDLL.DLL" Alias "SetResolution" (ByVal X As Integer, ByVal Y As Integer)

    Public Declare Sub SetExposureTime Lib "RALBEBEXDLL.DLL" Alias "SetExposureTime" (ByVal Mode As Integer)
    Public Declare Sub SetBlackLevel Lib "RALBEBEXDLL.DLL" Alias "SetBlackLevel" (ByVal Mode As Integer)
    Public Declare Sub SetHBlank Lib "RALBEBEXDLL.DLL" Alias "SetHBlank" (ByVal Mode As Integer)
    Public Declare Sub SetHMirror Lib "RALBEBEXDLL.DLL" Alias "SetHMirror" (ByVal Mode As Integer)
    Public Declare Sub SetVMirror Lib "RALBEBEXDLL.DLL" Alias "SetVMirror" (ByVal Mode As Integer)
    Public Declare Function isExposing Lib "RALBEBEXDLL.DLL" Alias "isExposing" () As Integer
    Public Declare Sub SingleExposure Lib "RALBEBEXDLL.DLL" Alias "SingleExposure" ()
    Public Declare Sub SetBit Lib "RALBEBEXDLL.DLL" Alias "SetBit" (ByVal i As Integer)
    ''' <summary>
    ''' ImgData follows the same first-element ByRef convention as the frame readers.
    ''' </summary>
    Public Declare Sub Bin2x2 Lib "RALBEBEXDLL.DLL" Alias "Bin2x2" (ByRef ImgData As Byte, ByVal transferBit As Integer, ByVal w As Integer, ByVal h As Integer)

    '20060907 end
End Module
