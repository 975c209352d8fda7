' Presents one USB camera to ASCOM clients as an ICamera COM driver by turning interface calls
' into native camera routines such as openUSB, SetGain, SingleExposure and getFrameData. Setting
' Connected opens the device. StartExposure checks the subframe against the binned sensor size,
' sends only the settings that changed (gain, mirroring, line removal, exposure time, read from
' the setup form), and starts a single exposure. ImageReady polls isExposing, and ImageArray or
' ImageArrayVariant then cut the 8-bit frame down to StartX/StartY/NumX/NumY. Pulse guiding stores
' end times in timeGetTime milliseconds, and IsPulseGuiding compares against them. Errors go
' through GenEx, which keeps the message for LastError and then throws.
Imports ASCOM
Imports ASCOM.[Interface]
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
' This class holds the properties and methods that the camera offers.
' The Camera class implements the ICamera interface, the contract that
' lists all of the properties and methods that an ASCOM camera driver must
' implement. Optional properties and methods that the camera does not
' support throw a PropertyNotImplementedException.
'''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
<Guid("75B578FD-D02E-4EF8-9A2F-ADC985EAD1DF"), _
ClassInterface(ClassInterfaceType.None)> _
Public Class Camera
    Implements ICamera

    ' The Guid attribute sets the CLSID for this camera driver
    ' The ClassInterface/None attribute prevents an empty class interface
    ' from being created and used as the [default] interface


    ' Driver ID and descriptive string that shows in the Chooser
    ' DriverId is the ProgId
    Private Shared s_csDriverID As String = "ASCOM.ASCOM_RENLATOR.Camera"
    ''' <summary>
    ''' RegUnregASCOM registers this text as the Chooser name; Description returns a separate
    ''' literal with the same text.
    ''' </summary>
    Private Shared s_csDriverDescription As String = "CMOS RENLATOR Camera"

    ''' <summary>
    ''' The BinX and BinY setters always write both fields, so m_iBinX and m_iBinY stay equal, which
    ''' matches CanAsymmetricBin returning False.
    ''' </summary>
    Private m_iBinX As Int16 ' if binX > 1, then it is binned
    Private m_iBinY As Int16
    Private m_iCameraXSize As Int32
    Private m_iCameraYSize As Int32
    ''' <summary>
    ''' Full sensor size divided by the current bin, recomputed by each Bin setter (e.g. 1280 / 2 =
    ''' 640). StartExposure requires StartX + NumX to fit inside it, and ImageArray uses it as the
    ''' row stride.
    ''' </summary>
    Private m_iCameraXSizeBinned As Int32
    Private m_iCameraYSizeBinned As Int32
    Private m_dPixelSizeX As Double
    Private m_dPixelSizeY As Double
    ''' <summary>
    ''' Subframe origin and extent are in binned pixels; neither setter validates them, so
    ''' StartExposure does the checking.
    ''' </summary>
    Private m_iStartX As Int32	' for subframe
    Private m_iStartY As Int32	' for subframe
    Private m_iNumX As Int32	' for subframe
    Private m_iNumY As Int32	' for subframe
    Private m_iMaxBinX As Int16 ' max allowed binning, variable because some cameras offer different modes
    Private m_iMaxBinY As Int16 ' max allowed binning, variable because some cameras offer different modes
    ''' <summary>
    ''' Start-time text set by StartExposure. An empty string means no exposure yet, and ImageReady
    ''' and LastExposureStartTime test for that.
    ''' </summary>
    Private m_LastExposure As String
    ''' <summary>
    ''' Filled by GenEx; reading LastError clears it, and AbortExposure, PulseGuide, SetupDialog and
    ''' StartExposure clear it on entry.
    ''' </summary>
    Private m_LastError As String
    Private m_bConnected As Boolean
    Private m_bCoolerOn As Boolean
    ''' <summary>
    ''' Expected end of the current exposure in timeGetTime milliseconds; AbortExposure resets it to
    ''' 0.
    ''' </summary>
    Private m_StartDump As Int64
    ''' <summary>
    ''' End times of the current guide pulse per axis in timeGetTime milliseconds; 0 means no pulse
    ''' is running.
    ''' </summary>
    Private m_IendGuideX As Int64
    Private m_IendGuideY As Int64
    ''' <summary>
    ''' Last gain sent to the camera. It starts at -99, so the first StartExposure sends the form's
    ''' gain unless that value is also -99.
    ''' </summary>
    Private m_gain As Int64
    ''' <summary>
    ''' Stays False until the first StartExposure has sent default speed, mirror, line-removal,
    ''' black-level and full-frame settings.
    ''' </summary>
    Private m_resset As Boolean

    Private m_dSetCCDTemperature As Double

    ' Imaging variables
    Private m_dLastExposureDuration As Double
    Private bImage(1310720) As Byte
    ''' <summary>
    ''' Row width in unbinned pixels, rounded up to a multiple of 4 by StartExposure; _widthCorrect
    ''' holds the padding that was added.
    ''' </summary>
    Private _width As Integer
    Private _widthCorrect As Integer
    Private m_ob As Boolean

    ''' <summary>
    ''' Mirror and line-removal states last sent to the camera. StartExposure compares them with the
    ''' form's checkboxes and sends only the changes.
    ''' </summary>
    Private m_hline, m_hflip, m_vflip As Boolean

    '
    ' Constructor - Must be public for COM registration!
    '
    Public Sub New()
        'build the driver version text for the setup dialog
        Dim Assy As System.Reflection.Assembly
        Assy = System.Reflection.Assembly.GetExecutingAssembly
        Dim fullName As String = Assy.FullName
        ' The assembly full name has the form "Name, Version=..., Culture=...". This cuts away
        ' everything up to the first comma, and the next line keeps the text before the following
        ' comma, so the caption reads "Driver Version=x.y.z.w".
        fullName = Mid(fullName, InStr(fullName, ",") + 1)
        Dim caption As String = "Driver " & Trim(Left(fullName, InStr(fullName, ",") - 1))
        m_iBinX = 1
        m_iBinY = 1
        m_LastExposure = ""
        m_LastError = ""
        ' -1 is the marker LastExposureDuration tests for "no exposure yet". It also makes the
        ' first StartExposure always send an exposure time.
        m_dLastExposureDuration = -1
        ' With both maxima at 1, the Bin setters reject every value except 1.
        m_iMaxBinX = 1
        m_iMaxBinY = 1

        'setup other camera settings this only needs to be done one time because the camera size doesn't change
        m_iCameraXSize = 1280
        m_iCameraYSize = 1024
        m_dPixelSizeX = 5.2
        m_dPixelSizeY = 5.2
        m_iStartX = 0
        m_iStartY = 0
        m_iNumX = m_iCameraXSize
        m_iNumY = m_iCameraYSize
        m_IendGuideX = 0
        m_IendGuideY = 0
        ' Starts unbinned, so the binned size equals the sensor size until a Bin setter runs.
        m_iCameraXSizeBinned = m_iCameraXSize
        m_iCameraYSizeBinned = m_iCameraYSize

        m_bConnected = False
        m_bCoolerOn = False
        m_gain = -99
        m_resset = False

        m_hflip = False
        m_vflip = False
        m_hline = False
        m_ob = True

        ' The form is created here only if it does not already exist; Connected, SetupDialog and
        ' StartExposure all use it.
        If IsNothing(m_frmSetup) Then
            m_frmSetup = New SetupDialogForm()
        End If
        m_frmSetup.Label2.Text = caption


        m_dSetCCDTemperature = 0
        m_StartDump = 0

    End Sub

    '
    ' PUBLIC COM INTERFACE ICamera IMPLEMENTATION
    '

#Region "Private properties and methods"
    ' here are some useful properties and methods that can be used as required
    ' to help with driver development

#Region "ASCOM Registration"
    ' Register or unregister driver for ASCOM. This is harmless if already
    ' done or omitted in case of template test rig.
    '
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
        ' Sets the device type to Camera before Register or Unregister, so the entry is filed
        ' under cameras by ProgId.
        Dim P As ASCOM.Helper.Profile = New ASCOM.Helper.Profile()
        P.DeviceTypeV = "Camera"
        If (bRegister) Then
            P.Register(s_csDriverID, s_csDriverDescription)
        Else
            P.Unregister(s_csDriverID)
        End If
        Try
            ' Releases the COM profile object; any failure while releasing is ignored, so
            ' registration still completes.
            Marshal.ReleaseComObject(P)
        Catch ex As Exception
        End Try
        P = Nothing
    End Sub

    ''' <summary>
    ''' COM calls these hooks during registration and unregistration, so the ASCOM profile entry
    ''' follows the COM entry.
    ''' </summary>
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
    ''' Always throws after storing the message, so no statement after a failed check in a caller
    ''' ever runs.
    ''' </summary>
    Private Sub GenEx(ByVal s As String, ByVal code As Integer)
        m_LastError = s
        Throw New ASCOM.DriverException(s, code)
    End Sub

    Private Sub CheckConnected()
        If (Not (m_bConnected)) Then
            ' Every member that needs the device calls this first; it throws while Connected is
            ' False.
            GenEx("Camera Not Connected", &H80040401)
        End If
    End Sub

#End Region


    Public Property BinX() As Short Implements ICamera.BinX
        Get
            Return m_iBinX
        End Get
        Set(ByVal value As Short)
            ' Setting either axis sets both, because binning is symmetric. CInt rounds the
            ' division, so 1024 / 3 would give 341.
            If ((value > m_iMaxBinX) Or (value < 1)) Then
                GenEx("Invalid Binning mode", &H80040405)
            End If
            m_iBinX = value
            m_iBinY = value
            m_iCameraXSizeBinned = CInt(m_iCameraXSize / BinX)
            m_iCameraYSizeBinned = CInt(m_iCameraYSize / BinY)
        End Set
    End Property

    Public Property BinY() As Short Implements ICamera.BinY
        Get
            Return m_iBinY
        End Get
        Set(ByVal value As Short)
            If ((value > m_iMaxBinY) Or (value < 1)) Then
                GenEx("Invalid Binning mode", &H80040405)
            End If
            m_iBinX = value
            m_iBinY = value
            m_iCameraXSizeBinned = CInt(m_iCameraXSize / BinX)
            m_iCameraYSizeBinned = CInt(m_iCameraYSize / BinY)
        End Set
    End Property

    Public ReadOnly Property CCDTemperature() As Double Implements ICamera.CCDTemperature
        Get
            Throw New ASCOM.PropertyNotImplementedException("CCDTemperature", False)
        End Get
    End Property

    Public ReadOnly Property CameraState() As CameraStates Implements ICamera.CameraState
        Get
            ' Any nonzero result from isExposing is reported as exposing; this property reports no
            ' other states besides idle.
            Dim res As Integer = isExposing()
            If res <> 0 Then
                Return CameraStates.cameraExposing
            End If
            Return CameraStates.cameraIdle
        End Get
    End Property

    Public ReadOnly Property CameraXSize() As Integer Implements ICamera.CameraXSize
        Get
            Return m_iCameraXSize
        End Get
    End Property

    Public ReadOnly Property CameraYSize() As Integer Implements ICamera.CameraYSize
        Get
            Return m_iCameraYSize
        End Get
    End Property

    Public ReadOnly Property CanAbortExposure() As Boolean Implements ICamera.CanAbortExposure
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanAsymmetricBin() As Boolean Implements ICamera.CanAsymmetricBin
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanGetCoolerPower() As Boolean Implements ICamera.CanGetCoolerPower
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanPulseGuide() As Boolean Implements ICamera.CanPulseGuide
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSetCCDTemperature() As Boolean Implements ICamera.CanSetCCDTemperature
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanStopExposure() As Boolean Implements ICamera.CanStopExposure
        Get
            Return False
        End Get
    End Property

    Public Property Connected() As Boolean Implements ICamera.Connected
        Get
            Return m_bConnected
        End Get
        Set(ByVal Value As Boolean)
            If (Value = False) Then
                ' On disconnect the device is closed and the setup form hidden before the flag is
                ' cleared.
                closeUSB()
                m_frmSetup.Hide()
                m_bConnected = False
            Else
                ' The device counts as connected only when openUSB(0) returns exactly 1.
                m_bConnected = (openUSB(0) = 1)
                If Not (m_bConnected) Then
                    GenEx("Could not Connect", &H80040403)
                End If

                ' This is reached only after a successful open because GenEx throws.
                ' HWND_TOPMOST makes the dialog topmost, and FLAGS keep its position and size.
                SetWindowPos(m_frmSetup.Handle, HWND_TOPMOST, 0, 0, 0, 0, FLAGS)
            End If
        End Set
    End Property

    Public Property CoolerOn() As Boolean Implements ICamera.CoolerOn
        Get
            Throw New ASCOM.PropertyNotImplementedException("CoolerOn", False)
        End Get
        Set(ByVal value As Boolean)
            Throw New ASCOM.PropertyNotImplementedException("CoolerOn", True)
        End Set
    End Property

    Public ReadOnly Property CoolerPower() As Double Implements ICamera.CoolerPower
        Get
            Throw New ASCOM.PropertyNotImplementedException("CoolerPower", False)
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements ICamera.Description
        'short description to display on the camera setup form
        Get
            Return "CMOS RENLATOR Camera"
        End Get
    End Property

    Public ReadOnly Property ElectronsPerADU() As Double Implements ICamera.ElectronsPerADU
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property FullWellCapacity() As Double Implements ICamera.FullWellCapacity
        'estimate of full well capacity from datasheet
        Get
            Return 65535
        End Get
    End Property

    Public ReadOnly Property HasShutter() As Boolean Implements ICamera.HasShutter
        Get
            Return False
        End Get
    End Property
    Public ReadOnly Property HeatSinkTemperature() As Double Implements ICamera.HeatSinkTemperature
        Get
            Throw New ASCOM.PropertyNotImplementedException("HeatSinkTemperature", False)
        End Get
    End Property
    Public ReadOnly Property ImageArray() As Object Implements ICamera.ImageArray
        Get
            If (Not ImageReady) Then
                GenEx("No Data Available", &H80040403)
            End If
            ' The array is indexed (column, row), the order ICamera expects; every value is
            ' 0..255, in line with MaxADU.
            Dim ret(m_iNumX - 1, m_iNumY - 1) As Int32
            Dim cbuf(1310720) As Byte
            ' Reads a buffer sized for the full 1280x1024 frame at one byte per pixel.
            getFrameData(cbuf(0), 1310720)

            Dim ind As Integer
            Dim row As Integer  'row# we are working on wrt the incoming array
            Dim col As Integer  'col# in the output array
            ind = 0
            'skip the top rows
            If ((StartX > 0) Or (StartY > 0) Or (m_iNumX < m_iCameraXSizeBinned)) Then
                For row = 0 To NumY - 1
                    Dim start As Integer = (row + m_iStartY) * m_iCameraXSizeBinned + m_iStartX
                    For col = start To start + m_iNumX - 1
                        cbuf(ind) = cbuf(col)
                        ind += 1
                    Next
                Next
            End If
            'get the pixels
            ind = 0
            ' Copies the packed buffer row by row, widening each byte to Int32.
            For row = 0 To m_iNumY - 1
                For col = 0 To m_iNumX - 1
                    ret(col, row) = cbuf(ind)
                    ind += 1
                Next
            Next

            'Return the result
            Return ret

        End Get
    End Property

    Public ReadOnly Property ImageArrayVariant() As Object Implements ICamera.ImageArrayVariant
        Get
            If (Not ImageReady) Then
                GenEx("No Data Available", &H80040403)
            End If
            ' Same cropping as ImageArray, but every pixel is boxed into an Object for clients
            ' that need a variant array.
            Dim ret(m_iNumX - 1, m_iNumY - 1) As Object
            Dim cbuf(1310720) As Byte
            getFrameData(cbuf(0), 1310720)

            Dim ind As Integer
            Dim row As Integer  'row# we are working on wrt the incoming array
            Dim col As Integer  'col# in the output array
            ind = 0
            'skip the top rows
            If ((StartX > 0) Or (StartY > 0) Or (m_iNumX < m_iCameraXSizeBinned)) Then
                For row = 0 To NumY - 1
                    Dim start As Integer = (row + m_iStartY) * m_iCameraXSizeBinned + m_iStartX
                    For col = start To start + m_iNumX - 1
                        cbuf(ind) = cbuf(col)
                        ind += 1
                    Next
                Next
            End If
            'get the pixels
            ind = 0
            For row = 0 To m_iNumY - 1
                For col = 0 To m_iNumX - 1
                    ret(col, row) = cbuf(ind)
                    ind += 1
                Next
            Next
            'Return the result
            Return ret
        End Get
    End Property

    Public ReadOnly Property ImageReady() As Boolean Implements ICamera.ImageReady
        'check if the image is ready to be downloaded
        Get
            Dim res As Integer = isExposing()
            ' True only after an exposure has been started and isExposing returns 0.
            ImageReady = (m_LastExposure <> "") And (res = 0)
        End Get
    End Property

    Public ReadOnly Property IsPulseGuiding() As Boolean Implements ICamera.IsPulseGuiding
        Get
            Dim ret As Boolean = False
            ' Guiding continues while either axis end time is still in the future; an end time of
            ' 0 is always in the past.
            If m_IendGuideX > timeGetTime() Then ret = True
            If m_IendGuideY > timeGetTime() Then ret = True
            Return ret
        End Get
    End Property

    Public ReadOnly Property LastError() As String Implements ICamera.LastError
        Get
            ' Throws when no message is stored. Reading clears the message, so a second read in a
            ' row throws.
            If m_LastError = "" Then
                GenEx("No error occured yet", &H80040403)
            End If
            Dim ret As String = m_LastError
            m_LastError = ""
            Return ret
        End Get
    End Property

    Public ReadOnly Property LastExposureDuration() As Double Implements ICamera.LastExposureDuration
        Get
            ' Throws until StartExposure has set a real duration in place of the -1 marker.
            If (m_dLastExposureDuration = -1) Then
                GenEx("No exposure made yet", &H80040403)
            End If
            Return m_dLastExposureDuration
        End Get
    End Property

    Public ReadOnly Property LastExposureStartTime() As String Implements ICamera.LastExposureStartTime
        Get
            If (m_LastExposure = "") Then
                GenEx("No exposure made yet", &H80040403)
            End If
            Return m_LastExposure
        End Get
    End Property

    Public ReadOnly Property MaxADU() As Integer Implements ICamera.MaxADU
        Get
            Return 255
        End Get
    End Property

    Public ReadOnly Property MaxBinX() As Short Implements ICamera.MaxBinX
        Get
            Return m_iMaxBinX
        End Get
    End Property

    Public ReadOnly Property MaxBinY() As Short Implements ICamera.MaxBinY
        Get
            Return m_iMaxBinY
        End Get
    End Property

    ''' <summary>
    ''' No validation here; StartExposure rejects sizes that overflow the binned frame.
    ''' </summary>
    Public Property NumX() As Integer Implements ICamera.NumX
        Get
            Return m_iNumX
        End Get
        Set(ByVal Value As Integer)
            m_iNumX = Value
        End Set
    End Property

    Public Property NumY() As Integer Implements ICamera.NumY
        Get
            Return m_iNumY
        End Get
        Set(ByVal Value As Integer)
            m_iNumY = Value
        End Set
    End Property

    Public ReadOnly Property PixelSizeX() As Double Implements ICamera.PixelSizeX
        Get
            Return m_dPixelSizeX
        End Get
    End Property

    Public ReadOnly Property PixelSizeY() As Double Implements ICamera.PixelSizeY
        Get
            Return m_dPixelSizeY
        End Get
    End Property

    Public Property SetCCDTemperature() As Double Implements ICamera.SetCCDTemperature
        Get
            Throw New ASCOM.PropertyNotImplementedException("SetCCDTemperature", False)
        End Get
        Set(ByVal value As Double)
            Throw New ASCOM.PropertyNotImplementedException("SetCCDTemperature", True)
        End Set
    End Property

    Public Property StartX() As Integer Implements ICamera.StartX
        Get
            Return m_iStartX
        End Get
        Set(ByVal value As Integer)
            m_iStartX = value
        End Set
    End Property

    Public Property StartY() As Integer Implements ICamera.StartY
        Get
            Return m_iStartY
        End Get
        Set(ByVal value As Integer)
            m_iStartY = value
        End Set
    End Property

    ''' <summary>
    ''' Clearing m_StartDump drops the pending end time before CancelExposure stops the camera.
    ''' </summary>
    Public Sub AbortExposure() Implements ICamera.AbortExposure
        ' cancel the running exposure
        m_LastError = ""
        m_StartDump = 0
        CancelExposure()
    End Sub

    Public Sub PulseGuide(ByVal Direction As ASCOM.[Interface].GuideDirections, ByVal Duration As Integer) Implements ICamera.PulseGuide
        m_LastError = ""
        CheckConnected()
        If Duration < 0 Then GenEx("Invalid GuidePulse Duration", &H80040403)

        Dim qdir As Integer

        ' North 32 and South 64 make up the vertical mask 96; East 16 and West 128 make up the
        ' horizontal mask 144. Any other direction leaves qdir at 0 and sends nothing.
        If Direction = ASCOM.[Interface].GuideDirections.guideNorth Then qdir = 32
        If Direction = ASCOM.[Interface].GuideDirections.guideSouth Then qdir = 64
        If Direction = ASCOM.[Interface].GuideDirections.guideEast Then qdir = 16
        If Direction = ASCOM.[Interface].GuideDirections.guideWest Then qdir = 128

        ' A zero duration cancels guiding, passes 3 to CancelGuide, and clears both end times so
        ' IsPulseGuiding returns False.
        If Duration = 0 Then
            CancelGuide(3)
            m_IendGuideY = 0
            m_IendGuideX = 0
        Else
            'Vertical
            If (qdir And 96) <> 0 Then
                ' The millisecond duration is divided by 10, with -1 for the unused axis; 254 ms
                ' becomes CInt(25.4) = 25.
                GuideCommand(qdir And 96, -1, CInt(Duration / 10))
                m_IendGuideY = timeGetTime() + Duration
            End If
            'horizontal
            If (qdir And 144) <> 0 Then
                GuideCommand(qdir And 144, CInt(Duration / 10), -1)
                m_IendGuideX = timeGetTime() + Duration
            End If
        End If
    End Sub

    Public Sub SetupDialog() Implements ICamera.SetupDialog
        m_LastError = ""
        'keep the dialog on top
        SetWindowPos(m_frmSetup.Handle, HWND_TOPMOST, 0, 0, 0, 0, FLAGS)
        m_frmSetup.ShowDialog()
    End Sub

    Public Sub StartExposure(ByVal Duration As Double, ByVal Light As Boolean) Implements ICamera.StartExposure
        m_LastError = ""
        Dim gain As Integer
        Dim so As Integer
        so = m_iBinX

        ' These range checks run before CheckConnected, so frame errors are reported even while
        ' disconnected.
        If (Duration < 0.0) Then GenEx("Invalid Duration", &H80040405)
        If ((m_iNumX + m_iStartX) > m_iCameraXSizeBinned) Then GenEx("Invalid X Frame", &H80040405)
        If ((m_iNumY + m_iStartY) > m_iCameraYSizeBinned) Then GenEx("Invalid Y Frame", &H80040405)

        CheckConnected()

        ' Local start time in ISO-style format; once set, ImageReady and LastExposureStartTime can
        ' succeed.
        m_LastExposure = Format(Now(), "yyyy-MM-ddTHH:mm:ss")

        gain = m_frmSetup.gain.Value

        ' Pads the unbinned row width up to a multiple of 4. For example, NumX=1278 at bin 1 gives
        ' 1278 Mod 4 = 2, so the width becomes 1280 and _widthCorrect is 2.
        _width = m_iNumX * m_iBinX
        If _width Mod 4 > 0 Then
            _width = _width + (4 - (_width Mod 4))
        End If
        _widthCorrect = (_width - (m_iNumX * m_iBinX))

        'set gain
        If m_gain <> gain Then
            SetGain(gain)
            m_gain = gain
        End If

        ' Done once per instance: sets defaults and the full unbinned frame, so the later flip and
        ' line-removal checks start from known states.
        If m_resset = False Then
            SetSpeed(0)
            SetHMirror(0)
            SetVMirror(0)
            SetLineremoval(0)
            SetBlackLevel(1)
            SetFrame(m_iCameraXSize, m_iCameraYSize, 0, 0)
            m_resset = True
        End If
        'flip
        If m_frmSetup.HFlip.Checked <> m_hflip Then
            m_hflip = m_frmSetup.HFlip.Checked
            If m_hflip Then
                SetHMirror(1)
            Else
                SetHMirror(0)
            End If
        End If
        'vFLip
        If m_frmSetup.VFlip.Checked <> m_vflip Then
            m_vflip = m_frmSetup.VFlip.Checked
            If m_vflip Then
                SetVMirror(1)
            Else
                SetVMirror(0)
            End If
        End If
        'remove line
        If m_frmSetup.LineRemoval.Checked <> m_hline Then
            m_hline = m_frmSetup.LineRemoval.Checked
            If m_hline Then
                SetLineremoval(1)
            Else
                SetLineremoval(0)
            End If
        End If

        'set duration
        If m_dLastExposureDuration <> Duration Then
            SetExposureTime(CInt(Duration * 1000))
            m_dLastExposureDuration = Duration
        End If

        SingleExposure()

        ' Records the expected end time in timeGetTime milliseconds.
        m_StartDump = CInt(Duration * 1000) + timeGetTime()
    End Sub

    Public Sub StopExposure() Implements ICamera.StopExposure
        ' Always throws; CanStopExposure reports False to match, and AbortExposure is the way to
        ' end an exposure.
        Throw New ASCOM.PropertyNotImplementedException("StopExposure", True)
    End Sub
End Class
