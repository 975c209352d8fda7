' Implements an ASCOM camera as a COM-visible class that passes each request to the native
' routines declared in CMOSDLL. Connected must be set True before StartExposure or PulseGuide,
' because both call CheckConnected. A capture starts with StartExposure, which checks the
' subframe, applies settings from the shared setup form and starts a threaded exposure. ImageReady
' becomes true once the driver stops exposing, and ImageArray or ImageArrayVariant then copies the
' NumX by NumY subframe out of the driver buffer. Failures go through GenEx, which records the
' message for LastError and throws.
Option Strict On
Option Explicit On

Imports ASCOM
Imports ASCOM.Helper
Imports ASCOM.Interface
Imports System.Runtime.InteropServices

<ClassInterface(ClassInterfaceType.None), Guid("dcf01ac2-8f59-4a0a-a858-36467e7ba582")> Public Class Camera
    Implements ICamera

    ' The Guid attribute sets the CLSID for ASCOM.ASCOM_SSAG.Camera
    ' The ClassInterface/None addribute prevents an empty interface called
    ' _Camera from being created and used as the [default] interface

    '
    ' Driver ID and descriptive string that shows in the Chooser
    '
    Private Shared s_csDriverID As String = "ASCOM.ASCOM_SSAG.Camera"
    Private Shared s_csDriverDescription As String = "Orion SSAG Camera"

    ''' <summary>
    ''' Buffer passed by reference to ThreadedExposure. VB array bounds are inclusive, so it holds
    ''' 1,310,721 bytes, one more than 1280 × 1024.
    ''' </summary>
    Private bImage(1024 * 1280) As Byte

    Public Sub New()
        Dim strVal As String
        Dim ass As System.Reflection.Assembly

        ass = System.Reflection.Assembly.GetExecutingAssembly
        strVal = ass.FullName
        ' FullName has the form "Name, Version=..., Culture=...". Mid drops everything up to the
        ' first comma, and Left keeps the text up to the next comma, so the setup form label shows
        ' "Driver Version=...".
        strVal = Mid(strVal, InStr(strVal, ",") + 1)
        strVal = "Driver " & Trim(Left(strVal, InStr(strVal, ",") - 1))


        m_iBinX = 1
        m_iBinY = 1
        m_LastExposure = ""
        m_LastError = ""
        ' -1 marks that no exposure has been started yet; LastExposureDuration checks for this
        ' value.
        m_dLastExposureDuration = -1

        m_iMaxBinX = 2
        m_iMaxBinY = 2

        m_iCameraXSize = 1280
        m_iCameraYSize = 1024
        m_dPixelSizeX = 5.2
        m_dPixelSizeY = 5.2

        m_iStartX = 0
        m_iStartY = 0
        ' The subframe starts as the full unbinned sensor. Changing the binning does not shrink
        ' it, so after BinX = 2 a NumX of 1280 fails the frame check in StartExposure until it is
        ' reduced to 640 or less.
        m_iNumX = m_iCameraXSize
        m_iNumY = m_iCameraYSize

        m_IendGuideX = 0
        m_IendGuideY = 0

        m_iCameraXSizeBinned = m_iCameraXSize
        m_iCameraYSizeBinned = m_iCameraYSize

        m_bConnected = False
        m_bCoolerOn = False

        ' The form lives in a module field, so all Camera instances share one dialog, including
        ' its gain and noise reduction settings.
        If IsNothing(m_frmSetup) Then
            m_frmSetup = New SetupDialogForm
        End If

        m_frmSetup.Label2.Text = strVal

        m_dSetCCDTemperature = 0.0
        m_StartDump = 0
    End Sub

#Region "ASCOM Registration"
    ''' <summary>
    ''' Registers the driver ID and description under the Camera device type in the ASCOM profile,
    ''' or removes the ID. The COM registration hooks below use this method.
    ''' </summary>
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)

        Dim P As New ASCOM.Helper.Profile

        P.DeviceTypeV = "Camera"
        If bRegister Then
            P.Register(s_csDriverID, s_csDriverDescription)
        Else
            P.Unregister(s_csDriverID)
        End If
        ' Any exception from releasing the profile object is ignored, so registration itself still
        ' succeeds.
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(P)
        Catch ex As Exception

        End Try
        P = Nothing
    End Sub

    <ComRegisterFunction()> _
    Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub

#End Region

    ''' <summary>
    ''' Always throws. Because the throw ends the caller, a validation check needs no Else branch.
    ''' The message is stored first so that a later LastError read returns it.
    ''' </summary>
    Private Sub GenEx(ByVal s As String, ByVal code As Integer)
        m_LastError = s

        Throw New DriverException(s, code)
    End Sub

    Private Sub CheckConnected()

        If Not m_bConnected Then
            GenEx("Camera Not Connected", &H80040400 Or 1)
        End If
    End Sub

    ' PROPERTY GETS
    ' ICamera methods
    ' PROPERTY BinX
    Private m_iBinX As Short
    Public Property BinX() As Short Implements ICamera.BinX
        Get
            Return m_iBinX
        End Get
        Set(ByVal Value As Short)
            ' GenEx throws, so an out-of-range value (below 1 or above 2) leaves the binning
            ' unchanged.
            If Value > m_iMaxBinX Or Value < 1 Then
                GenEx("Invalid Binning mode", &H80040400 Or 5)
            End If
            ' CanAsymmetricBin is False, so setting either axis sets both.
            m_iBinX = Value
            m_iBinY = Value
            ' Size of image is 1280 x 1024
            m_iCameraXSizeBinned = m_iCameraXSize \ BinX
            m_iCameraYSizeBinned = m_iCameraYSize \ BinY

        End Set

    End Property
    ' PROPERTY BinY
    Private m_iBinY As Short
    Public Property BinY() As Short Implements ICamera.BinY
        Get
            Return m_iBinY
        End Get
        Set(ByVal Value As Short)
            ' Same as BinX: validates against MaxBinY and then sets both axes and both binned
            ' sizes.
            If Value > m_iMaxBinY Or Value < 1 Then
                GenEx("Invalid Binning mode", &H80040400 Or 5)
            End If
            m_iBinX = Value
            m_iBinY = Value
            ' Size of image is 1280 x 1024
            m_iCameraXSizeBinned = m_iCameraXSize \ BinX
            m_iCameraYSizeBinned = m_iCameraYSize \ BinY

        End Set
    End Property
    ' PROPERTY CCDTemperature
    Public ReadOnly Property CCDTemperature() As Double Implements ICamera.CCDTemperature
        Get
            Throw New PropertyNotImplementedException("CCDTemperature", False)
        End Get

    End Property
    ' PROPERTY CameraState
    Public ReadOnly Property CameraState() As CameraStates Implements ICamera.CameraState
        Get
            Dim AnswerInt As Integer
            ' The driver reports a nonzero value while an exposure is running. No other states,
            ' such as downloading or error, are reported.
            AnswerInt = isExposing()
            If AnswerInt <> 0 Then
                Return CameraStates.cameraExposing
            Else
                Return CameraStates.cameraIdle
            End If
        End Get
    End Property
    ' PROPERTY CameraXSize
    Private m_iCameraXSize As Integer
    ''' <summary>
    ''' Set only by the binning setters; it is the row width that StartExposure checks against and
    ''' that ImageArray uses to walk the buffer.
    ''' </summary>
    Private m_iCameraXSizeBinned As Integer
    Public ReadOnly Property CameraXSize() As Integer Implements ICamera.CameraXSize
        Get
            Return m_iCameraXSize
        End Get
    End Property

    ' PROPERTY CameraYSize
    Private m_iCameraYSize As Integer
    Private m_iCameraYSizeBinned As Integer
    Public ReadOnly Property CameraYSize() As Integer Implements ICamera.CameraYSize
        Get
            Return m_iCameraYSize
        End Get
    End Property

    ' PROPERTY CanAbortExposure
    Public ReadOnly Property CanAbortExposure() As Boolean Implements ICamera.CanAbortExposure
        Get
            Return True
        End Get
    End Property

    ' PROPERTY CanAsymmetricBin
    Public ReadOnly Property CanAsymmetricBin() As Boolean Implements ICamera.CanAsymmetricBin
        Get
            Return False
        End Get
    End Property
    '  PROPERTY CanGetCoolerPower
    Public ReadOnly Property CanGetCoolerPower() As Boolean Implements ICamera.CanGetCoolerPower
        Get
            Return False
        End Get
    End Property
    '  PROPERTY CanPulseGuide
    Public ReadOnly Property CanPulseGuide() As Boolean Implements ICamera.CanPulseGuide
        Get
            Return True
        End Get
    End Property
    '  PROPERTY CanSetCCDTemperature
    Public ReadOnly Property CanSetCCDTemperature() As Boolean Implements ICamera.CanSetCCDTemperature
        Get
            Return False
        End Get
    End Property
    '  PROPERTY CanStopExposure
    Public ReadOnly Property CanStopExposure() As Boolean Implements ICamera.CanStopExposure
        Get
            Return True
        End Get
    End Property
    '  PROPERTY Connected 
    Private m_bConnected As Boolean
    Public Property Connected() As Boolean Implements ICamera.Connected
        Get
            Return m_bConnected
        End Get
        Set(ByVal Value As Boolean)
            ' Disconnecting closes the device and hides the shared setup form, but leaves the
            ' exposure and guide state as it was.
            If Not (Value) Then
                closeUSB()
                m_frmSetup.Hide()
                m_bConnected = False
            Else

                ' The driver returns 1 on success. Any other result leaves m_bConnected False and
                ' throws, so SetWindowPos runs only after a successful open.
                m_bConnected = (openUSB(Device:=0) = 1)
                If Not (m_bConnected) Then 'Might not need this
                    GenEx("Could not Connect", &H80040400 Or 3)
                End If
                SetWindowPos(CInt(m_frmSetup.Handle), HWND_TOPMOST, 0, 0, 0, 0, FLAGS)

            End If
        End Set
    End Property
    '   PROPERTY CoolerOn
    Private m_bCoolerOn As Boolean
    Public Property CoolerOn() As Boolean Implements ICamera.CoolerOn
        Get
            Throw New PropertyNotImplementedException("CoolerOn", False)
        End Get
        Set(ByVal Value As Boolean)
            Throw New PropertyNotImplementedException("CoolerOn", True)
        End Set
    End Property
    '   PROPERTY CoolerPower
    Public ReadOnly Property CoolerPower() As Double Implements ICamera.CoolerPower
        Get
            Throw New PropertyNotImplementedException("CoolerPower", False)
        End Get
    End Property
    '   PROPERTY Description
    Public ReadOnly Property Description() As String Implements ICamera.Description
        Get
            Return "Orion SSAG Camera"
        End Get
    End Property
    '   PROPERTY ElectronsPerADU
    Public ReadOnly Property ElectronsPerADU() As Double Implements ICamera.ElectronsPerADU
        Get
            Return (1)
        End Get
    End Property
    ' PROPERTY FullWellCapacity
    Public ReadOnly Property FullWellCapacity() As Double Implements ICamera.FullWellCapacity
        Get
            Return (65535.0)
        End Get
    End Property
    ' PROPERTY HasShutter
    Public ReadOnly Property HasShutter() As Boolean Implements ICamera.HasShutter
        Get
            Return False
        End Get
    End Property
    ' PROPERTY HeatSinkTemperature
    Public ReadOnly Property HeatSinkTemperature() As Double Implements ICamera.HeatSinkTemperature
        Get
            Throw New PropertyNotImplementedException("HeatSinkTemperature", False)
        End Get
    End Property
    ' PROPERTY ImageArray
    Public ReadOnly Property ImageArray() As Object Implements ICamera.ImageArray

        Get


            ' The check requires a started exposure that the driver no longer reports as running.
            If Not (ImageReady) Then
                GenEx("No Data Available", &H80040400 Or 3)
            End If

            Dim k As Int32
            Dim locP As Int32
            Dim locI As Int32
            Dim locJ As Int32
            Dim locImage(m_iNumX - 1, m_iNumY - 1) As Int32
            ' This local buffer shadows the class field, so the copy below reads what GETBUFFER
            ' just wrote into this array, not the buffer handed to ThreadedExposure.
            Dim bImage(1024 * 1280) As Byte

            ' The buffer mode is set before the read each time, and the full sensor size is always
            ' requested, whatever the subframe or binning.
            SETBUFFERMODE(Mode:=1)

            GETBUFFER(bImage(0), 1024 * 1280)
            k = 0
            For locJ = 0 To m_iNumY - 1
                ' The row offset uses the binned width as stride; for example, StartY = 2, StartX
                ' = 10 and BinX = 2 give 2 × 640 + 10 = 1290. The second plus sign is a unary plus
                ' and does not change the value.
                locP = (locJ + m_iStartY) * m_iCameraXSizeBinned + +m_iStartX

                For locI = 0 To m_iNumX - 1
                    ' Each byte widens to Int32, so pixel values run from 0 to 255, matching
                    ' MaxADU. The array is indexed as (x, y).
                    locImage(locI, locJ) = bImage(locP + locI)
                    k += 1
                Next
            Next

            Return locImage
        End Get
    End Property

    ' PROPERTY ImageArrayVariant
    Public ReadOnly Property ImageArrayVariant() As Object Implements ICamera.ImageArrayVariant
        Get
            If Not (ImageReady) Then
                GenEx("No Data Available", &H80040400 Or 3)
            End If
            Dim k As Int32
            Dim locP As Int32
            Dim locI As Int32
            Dim locJ As Int32
            ' Same subframe copy as ImageArray, but each pixel is boxed in an Object element for
            ' callers that need Variant arrays.
            Dim locImage(m_iNumX - 1, m_iNumY - 1) As Object
            Dim bImage(1024 * 1280) As Byte

            SETBUFFERMODE(Mode:=1)
            GETBUFFER(bImage(0), 1024 * 1280)
            k = 0
            For locJ = 0 To m_iNumY - 1
                locP = (locJ + m_iStartY) * m_iCameraXSizeBinned + +m_iStartX

                For locI = 0 To m_iNumX - 1
                    locImage(locI, locJ) = bImage(locP + locI)
                    k += 1
                Next
            Next
            Return locImage
        End Get

    End Property
    ' PROPERTY ImageReady
    Private m_LastExposure As String
    Public ReadOnly Property ImageReady() As Boolean Implements ICamera.ImageReady
        Get
            ' m_LastExposure is set only by StartExposure, so before the first exposure this
            ' returns False without asking the driver.
            If m_LastExposure = "" Then Return False
            Return (isExposing() = 0)
        End Get
    End Property
    '  PROPERTY IsPulseGuiding
    Private m_IendGuideX As Long
    Private m_IendGuideY As Long
    Public ReadOnly Property IsPulseGuiding() As Boolean Implements ICamera.IsPulseGuiding
        Get
            Dim Time As Long
            IsPulseGuiding = False
            ' The end times are absolute timeGetTime values in milliseconds. A positive difference
            ' on either axis means that a pulse is still running. After a cancel, both end times
            ' are 0, so the differences are never positive.
            Time = m_IendGuideX - timeGetTime()
            If Time > 0 Then
                IsPulseGuiding = True
            End If
            Time = m_IendGuideY - timeGetTime()
            If Time > 0 Then
                IsPulseGuiding = True
            End If

        End Get
    End Property
    '  PROPERTY LastError
    Private m_LastError As String
    Public ReadOnly Property LastError() As String Implements ICamera.LastError
        Get
            ' Reading returns the message once and then clears it. With nothing recorded, the read
            ' throws, and GenEx stores "No error occured yet" as the next message.
            If (m_LastError = "") Then
                GenEx("No error occured yet", &H80040400 Or 3)
            End If
            LastError = m_LastError
            m_LastError = ""
        End Get
    End Property
    '  PROPERTY LastExposureDuration
    Private m_dLastExposureDuration As Double
    Public ReadOnly Property LastExposureDuration() As Double Implements ICamera.LastExposureDuration
        Get
            If (m_dLastExposureDuration = -1) Then
                GenEx("No exposure made yet", &H80040400 Or 3)
            End If
            Return (m_dLastExposureDuration)
        End Get
    End Property
    '  PROPERTY LastExposureStartTime
    Public ReadOnly Property LastExposureStartTime() As String Implements ICamera.LastExposureStartTime
        Get
            ' The start time is local time formatted as yyyy-MM-ddTHH:mm:ss with no fractional
            ' seconds, and it remains set after an abort.
            If (m_LastExposure = "") Then
                GenEx("No exposure made yet", &H80040400 Or 3)
            End If

            Return m_LastExposure


        End Get
    End Property
    '  PROPERTY MaxADU
    Public ReadOnly Property MaxADU() As Int32 Implements ICamera.MaxADU
        Get
            Return (255)
        End Get
    End Property
    '  PROPERTY MaxBinX
    Private m_iMaxBinX As Short
    Public ReadOnly Property MaxBinX() As Short Implements ICamera.MaxBinX
        Get
            Return m_iMaxBinX
        End Get
    End Property
    ' PROPERTY MaxBinY
    Private m_iMaxBinY As Short
    Public ReadOnly Property MaxBinY() As Short Implements ICamera.MaxBinY
        Get
            Return m_iMaxBinY
        End Get
    End Property
    ' PROPERTY NumX
    Private m_iNumX As Int32
    Public Property NumX() As Int32 Implements ICamera.NumX
        Get

            Return m_iNumX
        End Get
        Set(ByVal Value As Int32)

            ' No range check is made here. StartX, StartY, NumX and NumY are checked together
            ' against the binned size only when StartExposure runs.
            m_iNumX = Value
        End Set
    End Property
    ' PROPERTY NumY
    Private m_iNumY As Int32
    Public Property NumY() As Int32 Implements ICamera.NumY
        Get
            Return m_iNumY
        End Get
        Set(ByVal Value As Int32)

            m_iNumY = Value
        End Set
    End Property
    ' PROPERTY PixelSizeX
    Private m_dPixelSizeX As Double
    Public ReadOnly Property PixelSizeX() As Double Implements ICamera.PixelSizeX
        Get
            Return m_dPixelSizeX
        End Get
    End Property
    ' PROPERTY PixelSizeY
    Private m_dPixelSizeY As Double
    Public ReadOnly Property PixelSizeY() As Double Implements ICamera.PixelSizeY
        Get
            Return m_dPixelSizeY
        End Get
    End Property
    ' PROPERTY SetCCDTemperature
    Private m_dSetCCDTemperature As Double
    Public Property SetCCDTemperature() As Double Implements ICamera.SetCCDTemperature
        Get
            Throw New PropertyNotImplementedException("SetCCDTemperature", False)
        End Get
        Set(ByVal Value As Double)
            Throw New PropertyNotImplementedException("SetCCDTemperature", True)
        End Set
    End Property
    ' PROPERTY StartX
    Private m_iStartX As Int32
    Public Property StartX() As Int32 Implements ICamera.StartX
        Get
            Return m_iStartX
        End Get
        Set(ByVal Value As Int32)

            m_iStartX = Value
        End Set
    End Property
    '  PROPERTY StartY
    Private m_iStartY As Int32
    Public Property StartY() As Int32 Implements ICamera.StartY
        Get
            Return m_iStartY
        End Get
        Set(ByVal Value As Int32)
            m_iStartY = Value

        End Set
    End Property
    'Method AbortExposure
    Public Sub AbortExposure() Implements ICamera.AbortExposure

        ' Has the same effect as StopExposure. The image state is not reset, so ImageReady can
        ' turn true again once the driver stops.
        m_LastError = ""
        m_StartDump = 0
        CancelExposure()

    End Sub
    ''' <summary>
    ''' Expected end of the running exposure in timeGetTime milliseconds; StartExposure sets it and
    ''' the abort and stop methods clear it to 0.
    ''' </summary>
    Dim m_StartDump As Long
    '  Method Pulse Guide
    Public Sub PulseGuide(ByVal Direction As [Interface].GuideDirections, ByVal Duration As Integer) Implements ICamera.PulseGuide
        Dim gc As Integer


        m_LastError = ""
        CheckConnected()
        If (Duration < 0) Then
            GenEx("Invalid GuidePulse Duration", &H80040400 Or 3)
        End If
        ' North and south use bits 32 and 64 (mask 96); west and east use bits 128 and 16 (mask
        ' 144). A direction that matches none of these leaves gc at 0, so no pulse is sent.
        If (Direction = [Interface].GuideDirections.guideNorth) Then gc = 32
        If (Direction = [Interface].GuideDirections.guideSouth) Then gc = 64
        If (Direction = [Interface].GuideDirections.guideWest) Then gc = 128
        If (Direction = [Interface].GuideDirections.guideEast) Then gc = 16

        ' A zero duration cancels both axes whatever the direction and clears both end times, so
        ' IsPulseGuiding becomes False at once.
        If (Duration = 0) Then
            'It is a Cancel Guide
            CancelGuide(1, 1)
            m_IendGuideY = 0
            m_IendGuideX = 0
            Exit Sub
        End If

        ' The Y-axis pulse passes -1 for X and Duration / 10 rounded by CInt for Y. For example,
        ' north for 250 gives GuideCommandXY(32, -1, 25) and an end time of now + 250 ms. CInt
        ' rounds halves to even, so 25 becomes 2.
        If Not (gc And 96) = 0 Then
            GuideCommandXY(gc And 96, -1, CInt(Duration / 10))
            m_IendGuideY = timeGetTime() + (Duration)
        End If
        ' East and west mirror the Y branch with the axes swapped. Only one branch runs for any
        ' single direction.
        If Not (gc And 144) = 0 Then
            GuideCommandXY(gc And 144, CInt(Duration / 10), -1)
            m_IendGuideX = timeGetTime() + Duration
        End If
    End Sub
    '  Method SetupDialog
    Public Sub SetupDialog() Implements ICamera.SetupDialog

        m_LastError = ""
        ' The dialog is modal. Its gain and noise reduction values take effect only at the next
        ' StartExposure.
        m_frmSetup.ShowDialog()
    End Sub
    '  Method StartExposure
    Dim _width As Integer
    ''' <summary>
    ''' Padded row width and the padding added to reach it, both recomputed by each StartExposure.
    ''' </summary>
    Dim _widthCorrect As Integer
    Public Sub StartExposure(ByVal Duration As Double, ByVal Light As Boolean) Implements ICamera.StartExposure

        m_LastError = ""
        Dim iGain As Integer
        Dim iBinX As Integer
        iBinX = m_iBinX
        ' Duration and frame are checked before CheckConnected, so a bad frame is reported even
        ' while disconnected.
        If Duration < 0.0 Then
            GenEx("Invalid Duration", &H80040400 Or 5)
        End If
        If ((m_iNumX + m_iStartX > m_iCameraXSizeBinned)) Then
            GenEx("Invalid X Frame", &H80040400 Or 5)
        End If
        If ((m_iNumY + m_iStartY > m_iCameraYSizeBinned)) Then
            GenEx("Invalid Y Frame", &H80040400 Or 5)
        End If
        CheckConnected()

        If m_frmSetup.CheckBox1.Checked Then
            SetNoiseReduction(Mode:=1)
        Else
            SetNoiseReduction(Mode:=0)
        End If

        iGain = m_frmSetup.gain.Value

        ' The driver binning mode is zero-based: 0 for 1×1 and 1 for 2×2.
        SetBinning(Mode:=m_iBinX - 1)


        ' Rounds the unbinned row width up to a multiple of 4. For example, NumX = 1279 with BinX
        ' = 1 gives 1279 Mod 4 = 3, so _width = 1280 and _widthCorrect = 1.
        _width = m_iNumX * m_iBinX
        'Width should be multiple of 4 Long
        If _width Mod 4 > 0 Then
            _width = _width + 4 - (_width Mod 4)
        End If
        _widthCorrect = (_width - m_iNumX * m_iBinX)
        ' The exposure is sent in milliseconds (1.5 s gives 1500) and always covers the full
        ' sensor from (0, 0). The gain is passed in all four gain slots, and the subframe is cut
        ' out later in ImageArray.
        ProgramCamera(CInt(Duration * 1000), 0, 0, m_iCameraXSize, m_iCameraYSize, iGain, iGain, iGain, iGain)

        ' The start time and duration are recorded before the exposure starts, so ImageReady and
        ' LastExposureStartTime reflect this exposure as soon as ThreadedExposure returns.
        m_LastExposure = Format(Now, "yyyy-MM-ddTHH:mm:ss")
        m_dLastExposureDuration = Duration

        ' Passing the first element ByRef gives the driver the start of the class-level buffer.
        ThreadedExposure(bImage(0))

        ' Same millisecond duration as was sent to ProgramCamera, offset from the current tick
        ' count.
        m_StartDump = CInt(Duration * 1000) + timeGetTime()
    End Sub
    '  Method StopExposure
    Public Sub StopExposure() Implements ICamera.StopExposure
        m_LastError = ""
        ' Cancels in the driver before clearing m_StartDump. Like AbortExposure, it leaves
        ' m_LastExposure set.
        CancelExposure()
        m_StartDump = 0
    End Sub

End Class
