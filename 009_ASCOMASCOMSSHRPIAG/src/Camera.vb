Option Strict Off
Option Explicit On
Imports ASCOM
Imports ASCOM.Interface
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms

'
' CameraDevice implements IDevice interface
'
' Your driver's DeviceID is ASCOM.ASCOM_SSHRPIAG.Camera
'
' The Guid attribute sets the CLSID for ASCOM.Camera
' The ClassInterface/None attribute prevents an empty interface called
' _Camera from being created and used as the [default] interface
'
<Guid("5B98B231-11D4-4a1f-9A81-2939EAAA343A"), ClassInterface(ClassInterfaceType.None)> _
Public Class Camera
    Implements ICamera

    Private m_iBinX As Short
    Private m_iBinY As Short
    Private m_iCameraXSize As Integer
    Private m_iCameraYSize As Integer
    Private m_iCameraXSizeBinned As Integer
    Private m_iCameraYSizeBinned As Integer
    Private m_dPixelSizeX As Double
    Private m_dPixelSizeY As Double
    Private m_iStartX As Integer
    Private m_iStartY As Integer
    Private m_iNumX As Integer
    Private m_iNumY As Integer
    Private m_iMaxBinX As Short
    Private m_iMaxBinY As Short
    Private m_LastExposure As String
    Private m_LastError As String
    Private m_bConnected As Boolean
    Private m_bCoolerOn As Boolean
    Private m_StartDump As Long
    Private m_IendGuideX As Long
    Private m_IendGuideY As Long
    Private m_dSetCCDTemperature As Double
    Private m_dLastExposureDuration As Double
    Private bImage() As Byte
    '
    ' Driver ID and descriptive string that shows in the ovservatory configuration/choser
    '
    Private Shared s_csDriverID As String = "ASCOM.ASCOM_SSHRPIAG.Camera"
    Private Shared s_csDriverDescription As String = "Orion StarShoot High Resolution PIAG Camera" & ControlChars.Quote
    '
    ' Constructor - Must be public for COM registration!
    '
    Public Sub New()
        ' Holds 6,291,457 bytes, twice the 2048 x 1536 = 3,145,728 full-frame pixels.
        ' ThreadedExposure is handed bImage(0), and ImageArray bins and crops in place inside
        ' a copy of this buffer, so it must cover at least one unbinned frame.
        ReDim bImage(6291456)

        ' FullName has the form "Name, Version=..., Culture=..., PublicKeyToken=...". The text
        ' between the first and second commas is kept, so the label reads "Driver Version="
        ' followed by the assembly version.
        Dim Rev = System.Reflection.Assembly.GetExecutingAssembly.FullName
        Dim I As Integer
        I = InStr(Rev, ",")
        Rev = Mid(Rev, I + 1)
        I = InStr(Rev, ",")
        Rev = "Driver " & Trim(Left(Rev, I - 1))
        '
        ' Configure the initial settings 
        ' 
        m_iBinX = 1
        m_iBinY = 1
        m_LastExposure = ""
        m_LastError = ""
        m_dLastExposureDuration = -1

        ' Sensor Characteristics
        m_iMaxBinX = 2
        m_iMaxBinY = 2

        m_iCameraXSize = 2048
        m_iCameraYSize = 1536

        m_dPixelSizeX = 3.2
        m_dPixelSizeY = 3.2

        m_iStartX = 0
        m_iStartY = 0
        m_iNumX = m_iCameraXSize
        m_iNumY = m_iCameraYSize
        m_IendGuideX = 0
        m_IendGuideY = 0

        m_iCameraXSizeBinned = m_iCameraXSize
        m_iCameraYSizeBinned = m_iCameraYSize

        m_bConnected = False
        m_bCoolerOn = False

        '
        ' Striaght from the chooser version
        '
        If IsNothing(m_frmSetup) Then
            m_frmSetup = New SetupDialogForm
        End If
        m_frmSetup.Label2.Text = Rev
        m_dSetCCDTemperature = 0
        m_StartDump = 0
    End Sub
    '
    ' Register this driver with the ASCOM Chooser
    ' This (un)registration code will only run when this assembly is regasm'ed or
    ' regsvr32'ed directly. It will not run if regsvr32 runs DllRegisterServer 
    ' as DllRegisterServer does the registration itself.
    '
    ' Put separate registrations under each Profile key in this method.
    '
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
        Dim P As New ASCOM.Helper.Profile
        P.DeviceTypeV = "Camera"
        If bRegister Then
            P.Register(s_csDriverID, s_csDriverDescription)
        Else
            P.Unregister(s_csDriverID)
        End If
        ' Failures from releasing the profile object are ignored so they cannot undo the
        ' registration just made.
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(P)
        Catch Ex As Exception
        End Try
        P = Nothing
    End Sub
    ' This function registers the driver with the ASCOM Chooser and
    ' is called automatically whenever this class is registered using regasm.exe
    ' with the /regfile switch.
    ' Note carefully: Do not create an instance of this class here - you will cause regasm to hang!
    <ComRegisterFunction()> _
    Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub
    ' This function unregisters the driver from the ASCOM Chooser and
    ' is called automatically whenever this class is unregistered using regasm.exe
    '  with the /unregfile switch.
    ' Note carefully: Do not create an instance of this class here - you will cause regasm to hang!
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub
    '
    ' A sub to throw an exception with a string
    '
    Private Sub GenEx(ByVal s As String, ByVal code As Integer)
        ' The message is stored before throwing so LastError can report it. Most public
        ' methods clear it on entry.
        m_LastError = s
        Throw New DriverException(s, code)
    End Sub
    '
    ' Check for Initialization
    '
    Private Sub CheckConnected()
        If Not m_bConnected Then
            GenEx("Camera Not Connected", -2147220479)
        End If
    End Sub

    Public Property BinX() As Short Implements ICamera.BinX
        ' Returns the X binning mode setting in pixels.
        Get
            BinX = m_iBinX
        End Get
        ' Sets the CameraDevice X binning mode.
        ' This determines the X pixel width of the image
        Set(ByVal value As Short)
            ' GenEx always throws, so an out-of-range value leaves the binning unchanged.
            If value > m_iMaxBinX Or value < 1 Then
                GenEx("Invalid Binning mode", -2147220475)
            End If
            m_iBinX = value
            m_iBinY = value
            ' Binning is symmetric only, so setting either axis sets both. Example: bin 2
            ' gives 2048 / 2 = 1024 by 1536 / 2 = 768, the limits StartExposure checks the
            ' frame against.
            m_iCameraXSizeBinned = m_iCameraXSize / BinX
            m_iCameraYSizeBinned = m_iCameraYSize / BinY

        End Set
    End Property
    ' Returns the Y binning mode setting in pixels.
    Public Property BinY() As Short Implements ICamera.BinY
        Get
            BinY = m_iBinY
        End Get
        ' Sets the CameraDevice Y binning mode. 
        ' This determines the Y pixel height of the image
        ' 
        Set(ByVal value As Short)
            If value > m_iMaxBinY Or value < 1 Then
                GenEx("Invalid Binning mode", -2147220475)
            End If
            m_iBinX = value
            m_iBinY = value
            m_iCameraXSizeBinned = m_iCameraXSize / BinX
            m_iCameraYSizeBinned = m_iCameraYSize / BinY

        End Set
    End Property
    ' Returns the current CCD temperature in degrees Celsius.
    ' This is only a valid call if CanGetTemperature is True.
    Public ReadOnly Property CCDTemperature() As Double Implements ICamera.CCDTemperature
        Get
            Throw New PropertyNotImplementedException("CCDTemperature", False)
        End Get
    End Property
    '
    ' State machine
    '
    '  - Assume we can abort at any time
    '  - And that the CameraDevice will maintain state internally that 
    '    will allow us to leave the exposure if an abort is pending.
    '
    Public ReadOnly Property CameraState() As CameraStates Implements ICamera.CameraState
        Get
            Dim CS As CameraStates
            Dim x As Integer
            ' Any nonzero result from isExposing counts as exposing. Only exposing and idle
            ' are ever reported.
            x = isExposing()
            If x Then
                CS = CameraStates.cameraExposing
            Else
                CS = CameraStates.cameraIdle

            End If
            CameraState = CS
        End Get
    End Property
    ' CameraX and Y size report the physical (unbinned) size
    ' of the CCD.  
    Public ReadOnly Property CameraXSize() As Integer Implements ICamera.CameraXSize
        ' Return the X size of the ccd chip
        Get
            CameraXSize = m_iCameraXSize
        End Get
    End Property
    Public ReadOnly Property CameraYSize() As Integer Implements ICamera.CameraYSize
        ' Return the Y size of the ccd chip
        Get
            CameraYSize = m_iCameraYSize
        End Get
    End Property
    ' The camera can abort an exposure.
    Public ReadOnly Property CanAbortExposure() As Boolean Implements ICamera.CanAbortExposure
        Get
            CanAbortExposure = True
        End Get
    End Property
    ' The camera only supports symmetric binning
    Public ReadOnly Property CanAsymmetricBin() As Boolean Implements ICamera.CanAsymmetricBin
        Get
            CanAsymmetricBin = False
        End Get
    End Property

    ' Cooler power for cooled CameraDevice chips
    Public ReadOnly Property CanGetCoolerPower() As Boolean Implements ICamera.CanGetCoolerPower
        Get
            CanGetCoolerPower = False
        End Get
    End Property
    Public ReadOnly Property CanPulseGuide() As Boolean Implements ICamera.CanPulseGuide
        Get
            CanPulseGuide = True
        End Get
    End Property
    Public ReadOnly Property CanSetCCDTemperature() As Boolean Implements ICamera.CanSetCCDTemperature
        Get
            CanSetCCDTemperature = False
        End Get
    End Property
    ' The camera can stop an exposure that is in progress.
    Public ReadOnly Property CanStopExposure() As Boolean Implements ICamera.CanStopExposure
        Get
            CanStopExposure = True
        End Get
    End Property

    Public Property Connected() As Boolean Implements ICamera.Connected
        Get
            Connected = m_bConnected
        End Get
        '
        ' Connect or diconnect from the camera
        '
        Set(ByVal value As Boolean)
            Dim t As Integer
            If value = False Then
                ' Disconnecting never throws, and it also hides the setup form.
                closeUSB()
                m_frmSetup.Hide()
                m_bConnected = False
            Else
                ' openUSB returns 1 on success. Any other value counts as a failed connect.
                t = openUSB(0)
                m_bConnected = (t = 1)
                If Not m_bConnected Then
                    GenEx("Could not Connect", -2147220477)
                Else
                    ' Every connect puts the camera back to the full 2048 x 1536 frame at bin
                    ' 1.
                    SetFrame(0, 0, m_iCameraXSize, m_iCameraYSize)
                    SetBinning(1)
                    HighVolumeUSB(0)
                End If
            End If
        End Set
    End Property
    Public Property CoolerOn() As Boolean Implements ICamera.CoolerOn
        Get
            Throw New PropertyNotImplementedException("CoolerOn", False)
        End Get
        Set(ByVal value As Boolean)
            Throw New PropertyNotImplementedException("CoolerOn", True)
        End Set
    End Property
    Public ReadOnly Property CoolerPower() As Double Implements ICamera.CoolerPower
        Get
            Throw New PropertyNotImplementedException("CoolerPower", False)
        End Get
    End Property
    Public ReadOnly Property Description() As String Implements ICamera.Description
        Get
            Description = "Orion(R) HR PIAG Camera"
        End Get
    End Property
    Public ReadOnly Property ElectronsPerADU() As Double Implements ICamera.ElectronsPerADU
        'for now some value
        Get
            ElectronsPerADU = 1.0
        End Get
    End Property
    Public ReadOnly Property FullWellCapacity() As Double Implements ICamera.FullWellCapacity
        Get
            FullWellCapacity = 65535.0
        End Get
    End Property
    Public ReadOnly Property HasShutter() As Boolean Implements ICamera.HasShutter
        Get
            HasShutter = False
        End Get
    End Property
    Public ReadOnly Property HeatSinkTemperature() As Double Implements ICamera.HeatSinkTemperature
        Get
            Throw New PropertyNotImplementedException("HeatSinkTemperature", False)
        End Get
    End Property
    Public ReadOnly Property ImageArray() As Object Implements ICamera.ImageArray
        Get
            If Not ImageReady Then
                GenEx("No Data Available", -2147220477)
            End If
            Dim i, ndx, j, b As Integer
            Dim ImageHalf(,) As Integer
            ReDim ImageHalf(m_iNumX - 1, m_iNumY - 1)
            Dim bImage() As Byte = CType(Me.bImage.Clone(), Byte())

            ndx = 0
            ' Only 2x2 binning calls BinImage. At bin 1 the buffer is cropped as it stands.
            If (m_iBinX = 2) Then
                BinImage(bImage(0), m_iCameraXSize, m_iCameraYSize)
            End If

            For j = 0 To m_iNumY - 1
                ' This is the offset of sub-frame row j in a buffer whose rows are
                ' m_iCameraXSizeBinned wide. Example: binned width 1024, StartY 5 and StartX
                ' 10 put row 0 at 5 * 1024 + 10 = 5130.
                b = (j + m_iStartY) * m_iCameraXSizeBinned + m_iStartX

                ' This copies the sub-frame to the front of the buffer in place. A destination
                ' index is never past its source index because NumX plus StartX stays within
                ' the binned row width, which StartExposure checks, so no unread byte is
                ' overwritten.
                For i = b To b + m_iNumX - 1
                    bImage(ndx) = bImage(i)
                    ndx = ndx + 1
                Next
            Next j
            ndx = 0
            ' Each element gets one buffer byte, so values run from 0 to 255. The array is
            ' indexed (X, Y) as dimensioned above.
            For j = 0 To m_iNumY - 1
                For i = 0 To m_iNumX - 1
                    ImageHalf(i, j) = bImage(ndx)
                    ndx = ndx + 1
                Next
            Next
            ImageArray = ImageHalf
        End Get
    End Property

    Public ReadOnly Property ImageArrayVariant() As Object Implements ICamera.ImageArrayVariant
        Get
            If Not ImageReady Then
                GenEx("No Data Available", -2147220477)
            End If
            Dim i, ndx, j, b As Integer
            Dim ImageHalfVariant(,) As Integer
            ReDim ImageHalfVariant(m_iNumX - 1, m_iNumY - 1)
            Dim bImage() As Byte = CType(Me.bImage.Clone(), Byte())
            ndx = 0
            If (m_iBinX = 2) Then
                BinImage(bImage(0), m_iCameraXSize, m_iCameraYSize)
            End If
            '
            ' The optimization has been moved here and the array changed
            ' to 1 dim for efficiency.

            For j = 0 To m_iNumY - 1
                ' This uses the same row offset as ImageArray: (j + StartY) * binned width +
                ' StartX.
                b = (j + m_iStartY) * m_iCameraXSizeBinned + m_iStartX

                For i = b To b + m_iNumX - 1
                    bImage(ndx) = bImage(i)
                    ndx = ndx + 1
                Next
            Next j
            ndx = 0
            For j = 0 To m_iNumY - 1
                For i = 0 To m_iNumX - 1
                    ImageHalfVariant(i, j) = bImage(ndx)
                    ndx = ndx + 1
                Next
            Next
            ImageArrayVariant = ImageHalfVariant
        End Get
    End Property
    ' Return the ImageReady flag
    Public ReadOnly Property ImageReady() As Boolean Implements ICamera.ImageReady
        '
        'when Camera is exposing then
        'Ready state goes to true when hard ware tells us its done or it times out
        'However we dont want to do anything in  
        '   the driver that may interfere with the read out.

        Get
            If m_LastExposure = "" Then    ' There has not been a camera exposure recorded yet so we dont have an image ready
                ImageReady = False
            Else
                ' This stays True after a finished exposure until the next StartExposure
                ' begins.
                ImageReady = (isExposing() = 0)
            End If
        End Get
    End Property
    Public ReadOnly Property IsPulseGuiding() As Boolean Implements ICamera.IsPulseGuiding
        Get
            IsPulseGuiding = False
            If m_IendGuideX > GetTickCount() Then
                IsPulseGuiding = True
            End If
            If m_IendGuideY > GetTickCount() Then
                IsPulseGuiding = True
            End If
        End Get
    End Property
    ' The last error that may have occured
    ' This is NOT standardised but ASCOM documentation explains why
    Public ReadOnly Property LastError() As String Implements ICamera.LastError
        ' return the last error and then set to "" 
        '
        Get

            ' Reading clears the stored error, so each message is returned once and a second
            ' read throws.
            If m_LastError = "" Then
                GenEx("No error occured yet", -2147220477)
            End If
            Dim lastErrorGenerated As String = m_LastError
            m_LastError = ""
            LastError = lastErrorGenerated
        End Get

    End Property
    ' The duration of the last exposure
    Public ReadOnly Property LastExposureDuration() As Double Implements ICamera.LastExposureDuration
        Get

            ' -1 is the constructor's marker for no exposure yet. Any StartExposure, even one
            ' of zero seconds, replaces it.
            If m_dLastExposureDuration = -1 Then
                GenEx("No exposure made yet", -2147220477)
            End If
            LastExposureDuration = m_dLastExposureDuration
        End Get
    End Property
    ' The time at which the last exposure took place
    Public ReadOnly Property LastExposureStartTime() As String Implements ICamera.LastExposureStartTime
        Get

            If m_LastExposure = "" Then
                GenEx("No exposure made yet", -2147220477)
            End If
            ' Return time in the ISO 8601 Combined Date/Time.
            ' Format: YYYY-MM-DDTHH:MM:SS (where the T is a literal character).
            LastExposureStartTime = m_LastExposure

        End Get
    End Property

    ' this is the ADC under sampling value (max) 
    Public ReadOnly Property MaxADU() As Integer Implements ICamera.MaxADU
        Get
            MaxADU = 1024

        End Get
    End Property

    ' this is maximum binning permitted 
    Public ReadOnly Property MaxBinY() As Short Implements ICamera.MaxBinY
        Get
            MaxBinY = m_iMaxBinY
        End Get
    End Property
    ' this is maximum binning permitted 
    Public ReadOnly Property MaxBinX() As Short Implements ICamera.MaxBinX
        Get
            MaxBinX = m_iMaxBinX
        End Get
    End Property

    ' Image size selection
    Public Property NumX() As Integer Implements ICamera.NumX
        Get
            NumX = m_iNumX
        End Get
        Set(ByVal value As Integer)
            ' The value is not checked here. StartExposure checks NumX and StartX against the
            ' binned width.
            m_iNumX = value
        End Set
    End Property
    Public Property NumY() As Integer Implements ICamera.NumY
        Get
            NumY = m_iNumY
        End Get
        Set(ByVal value As Integer)
            m_iNumY = value
        End Set
    End Property
    ' This is the pixel size of the sensor (unmasked and unbinned)
    Public ReadOnly Property PixelSizeX() As Double Implements ICamera.PixelSizeX
        Get
            PixelSizeX = m_dPixelSizeX
        End Get
    End Property
    Public ReadOnly Property PixelSizeY() As Double Implements ICamera.PixelSizeY
        Get
            PixelSizeY = m_dPixelSizeY
        End Get
    End Property
    Public Property SetCCDTemperature() As Double Implements ICamera.SetCCDTemperature
        Get
            Throw New PropertyNotImplementedException("SetCCDTemperature", False)
        End Get
        Set(ByVal value As Double)
            Throw New PropertyNotImplementedException("SetCCDTemperature", True)
        End Set
    End Property
    ' Sub frame effected by StartX and StartY
    Public Property StartX() As Integer Implements ICamera.StartX
        Get
            StartX = m_iStartX
        End Get
        Set(ByVal value As Integer)
            ' The value is not checked here. StartExposure checks it together with NumX.
            m_iStartX = value
        End Set
    End Property
    Public Property StartY() As Integer Implements ICamera.StartY
        Get
            StartY = m_iStartY
        End Get
        Set(ByVal value As Integer)
            m_iStartY = value
        End Set
    End Property
    '
    ' Public Methods. Must be present in the interface.
    '
    '
    ' Abort the current exposure
    '
    '
    Public Sub AbortExposure() Implements ICamera.AbortExposure
        m_LastError = ""
        m_StartDump = 0
        CancelExposure()
    End Sub
    ' PulseGuide(Direction,Duration) cause the telescope to move in a particular direction
    Public Sub PulseGuide(ByVal Direction As GuideDirections, ByVal Duration As Integer) Implements ICamera.PulseGuide
        Dim iPulseDirection As Integer
        ' set the last error to nothing 
        '
        m_LastError = ""
        CheckConnected()
        If Duration < 0 Then
            GenEx("Invalid GuidePulse Duration", -2147220477)
        End If

        ' These are the direction bits. North 32 and south 64 form the Y mask 96, and east 16
        ' and west 128 form the X mask 144. Any other direction leaves 0, so no axis command
        ' is sent and no error is raised.
        If Direction = GuideDirections.guideNorth Then iPulseDirection = 32
        If Direction = GuideDirections.guideSouth Then iPulseDirection = 64
        If Direction = GuideDirections.guideEast Then iPulseDirection = 16
        If Direction = GuideDirections.guideWest Then iPulseDirection = 128
        ' A zero duration cancels guiding on both axes instead of sending a pulse.
        If Duration = 0 Then
            Call CancelGuide(1, 1)
        Else
            If Not ((iPulseDirection And 96) = 0) Then
                ' The pulse is passed in tens of milliseconds, e.g. 250 ms becomes 25. The
                ' axis not being driven gets -1.
                Call GuideCommandXY(iPulseDirection And 96, -1, Duration / 10)
                ' The end time is in GetTickCount milliseconds, and IsPulseGuiding compares
                ' against it.
                m_IendGuideY = GetTickCount() + Duration
            End If
            If Not ((iPulseDirection And 144) = 0) Then
                Call GuideCommandXY(iPulseDirection And 144, Duration / 10, -1)
                m_IendGuideX = GetTickCount() + Duration
            End If
        End If
    End Sub
    ' This displays the setup dialog
    '
    Public Sub SetupDialog() Implements ICamera.SetupDialog
        Dim i As Integer
        m_LastError = ""
        m_frmSetup.ShowDialog()
        ' The gain is read after the modal dialog closes and goes into all three SetGainPCT
        ' arguments, however the dialog was closed.
        i = m_frmSetup.gain.Value
        Call SetGainPCT(i, i, i)
        Return
    End Sub
    ' Start an exposure of the Duration seconds
    Public Sub StartExposure(ByVal Duration As Double, ByVal Light As Boolean) Implements ICamera.StartExposure
        m_LastError = ""
        '
        ' Ensure the exposure is within the specified limits
        '
        If Duration < 0 Then
            GenEx("Invalid Duration", -2147220475)
        End If
        ' The frame is checked against the binned size, so StartX and NumX count binned
        ' pixels. Example: at bin 2 the width is 1024, so StartX 100 with NumX 1000 ends at
        ' 1100 and is rejected. These checks run before CheckConnected, so a bad frame is
        ' reported even while disconnected.
        If m_iNumX + m_iStartX > m_iCameraXSizeBinned Then
            GenEx("Invalid X Frame", -2147220475)
        End If
        If m_iNumY + m_iStartY > m_iCameraYSizeBinned Then
            GenEx("Invalid Y Frame", -2147220475)
        End If
        CheckConnected()
        m_dLastExposureDuration = Duration
        ' The exposure time goes to the camera in milliseconds, e.g. 2.5 s becomes 2500.
        SetExpoTime(Duration * 1000)

        ProgramCamera(1)
        CancelExposure()
        ' This is an alertable 150 ms wait between cancelling any running exposure and
        ' starting the new one.
        SleepEx(150, 1)
        ' The time is recorded just before the exposure starts, in local time from Now. A
        ' non-empty value is also what makes ImageReady ask the hardware.
        m_LastExposure = Format(Now, "yyyy-MM-ddTHH:mm:ss")
        ThreadedExposure(bImage(0))

    End Sub
    ' The StopExposure will "read out" the current image and make it available. The 
    ' image may be of poor quality depending on exposure time. 
    ' 
    Public Sub StopExposure() Implements ICamera.StopExposure
        m_LastError = ""
        CancelExposure()
        m_StartDump = 0
        ' Abort whatever we are doing right now. Once the exposure
        '  is aborted the ImageReady flag should equal true and then
        '  the ImageArray[V] call should work.
        '
    End Sub

End Class
