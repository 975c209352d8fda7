' Exposes a USB camera to COM clients through the ASCOM ICamera interface, with registration hooks
' that write its default profile values. Setting Connected to True opens the device and picks
' 8-bit or 16-bit readout from the setup form's checkbox, which SetupDialog fills from the
' profile. StartExposure checks the subframe, records the start time and duration, sends gain and
' exposure time, and starts one exposure. ImageReady polls the device, and ImageArray then reads
' the full frame, bins it 2x2 if needed, crops it to StartX/StartY/NumX/NumY and returns an
' Integer array indexed (x, y). PulseGuide stores per-axis end ticks, which IsPulseGuiding
' compares against timeGetTime.
Option Strict On
Option Explicit On
Imports System
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Timers
Imports ASCOM
Imports ASCOM.[Interface]


<Guid("1AD81D96-8FF2-E992-D7B5-75E1D7DB2F3C")> <ClassInterface(ClassInterfaceType.None)> Public Class Camera
    Implements ASCOM.[Interface].ICamera

    ''' <summary>
    ''' The two binning fields are kept equal, because both the BinX and BinY setters write both of
    ''' them, so binning is always symmetric.
    ''' </summary>
    Dim m_iBinX As Short
    Dim m_iBinY As Short
    Dim m_iCameraXSize As Integer
    Dim m_iCameraYSize As Integer
    ''' <summary>
    ''' Sensor size divided by the bin factor. For example, bin 2 gives 640x480. StartExposure
    ''' checks the subframe against these values, and ImageArray uses the X value as the row stride
    ''' when cropping.
    ''' </summary>
    Dim m_iCameraXSizeBinned As Integer
    Dim m_iCameraYSizeBinned As Integer
    Dim m_dPixelSizeX As Double
    Dim m_dPixelSizeY As Double
    ''' <summary>
    ''' The subframe is in binned pixels. The setters accept any value, and the range check happens
    ''' only in StartExposure.
    ''' </summary>
    Dim m_iStartX As Integer
    Dim m_iStartY As Integer
    Dim m_iNumX As Integer
    Dim m_iNumY As Integer
    Dim m_iMaxBinX As Short
    Dim m_iMaxBinY As Short
    ''' <summary>
    ''' Exposure start timestamp. An empty value means no exposure has started, which ImageReady and
    ''' LastExposureStartTime both test.
    ''' </summary>
    Dim m_LastExposure As String = ""
    ''' <summary>
    ''' Set by GenEx just before it throws. Reading LastError clears it, and most public methods
    ''' also clear it on entry.
    ''' </summary>
    Dim m_LastError As String = ""
    Dim m_bConnected As Boolean
    Dim m_bCoolerOn As Boolean
    ''' <summary>
    ''' Tick count at which the current exposure is due to end, in milliseconds. AbortExposure
    ''' zeroes it.
    ''' </summary>
    Dim m_StartDump As Long
    ''' <summary>
    ''' timeGetTime tick at which the pulse on that axis ends. Zero means no pulse.
    ''' </summary>
    Dim m_IendGuideX As Long
    Dim m_IendGuideY As Long
    ''' <summary>
    ''' Last gain sent to the camera. It starts at -99 so that StartExposure sends the form's gain
    ''' on the first exposure, since SetGain runs only when the value differs.
    ''' </summary>
    Dim m_gain As Long
    Dim m_resset As Boolean
    Dim m_dSetCCDTemperature As Double
    ''' <summary>
    ''' The value -1 means no exposure has been made yet, and LastExposureDuration raises an error
    ''' while it holds.
    ''' </summary>
    Dim m_dLastExposureDuration As Double = -1.0
    Dim bImage(2457600) As Byte
    ''' <summary>
    ''' Requested width times the bin factor, rounded up to a multiple of 4 by StartExposure.
    ''' _widthCorrect holds the number of padding pixels added.
    ''' </summary>
    Dim _width As Integer
    Dim _widthCorrect As Integer
    Dim m_ob As Boolean
    Dim m_hline As Boolean
    Dim m_hflip As Boolean
    Dim m_vflip As Boolean

    '
    ' Driver ID and descriptive string that shows in the Chooser
    '
    Private Shared s_csDriverID As String = "ASCOM.ASCOM_SSAGPro.Camera"
    Private Shared s_csDriverDescription As String = "CMOS SSAGPro Camera"

    '
    ' Constructor - Must be public for COM registration!
    '
    Public Sub New()

        ' Takes the text between the first and second commas of the assembly's full name, which is
        ' the "Version=..." field, and trims it to build the caption shown on the setup form.
        Dim v As Assembly = System.Reflection.Assembly.GetExecutingAssembly
        Dim s As String = v.FullName
        s = Mid(s, InStr(s, ",") + 1)
        Dim caption As String = "Driver " + Trim(Left(s, InStr(s, ",") - 1))
        m_iBinX = 1
        m_iBinY = 1
        ' Bin factors above 2 are rejected by the binning setters.
        m_iMaxBinX = 2
        m_iMaxBinY = 2
        m_iCameraXSize = 1280
        m_iCameraYSize = 960
        m_dPixelSizeX = 3.75
        m_dPixelSizeY = 3.75
        m_iStartX = 0
        m_iStartY = 0
        ' The subframe starts as the whole unbinned sensor, 1280x960 pixels of 3.75 microns.
        m_iNumX = m_iCameraXSize
        m_iNumY = m_iCameraYSize
        m_IendGuideX = 0
        m_IendGuideY = 0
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
        ' An existing setup form is reused rather than replaced. The exposure, binning and connect
        ' code reads its checkbox and gain control.
        If IsNothing(m_frmSetup) Then
            m_frmSetup = New SetupDialogForm
        End If
        m_frmSetup.Label2.Text = caption
        m_dSetCCDTemperature = 0.0
        m_StartDump = 0

    End Sub

    ''' <summary>
    ''' On registration, writes the profile defaults 12BitMode=false and Gain=12, which SetupDialog
    ''' later reads back. ReleaseComObject is wrapped in Try because it throws when the Profile
    ''' object is not a COM object.
    ''' </summary>
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)

        Dim P As New Helper.Profile
        P.DeviceTypeV = "Camera"
        If bRegister Then
            P.Register(s_csDriverID, s_csDriverDescription)
            P.WriteValue(s_csDriverID, "12BitMode", "false", "")
            P.WriteValue(s_csDriverID, "Gain", "12", "")
        Else
            P.Unregister(s_csDriverID)
        End If
        Try
            Marshal.ReleaseComObject(P)
        Catch ex As Exception
        End Try
        P = Nothing

    End Sub

    ''' <summary>
    ''' Called during COM registration of the assembly, so the ASCOM profile entry is created and
    ''' removed together with the COM class.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub

    <ComUnregisterFunction()> Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub

    ''' <summary>
    ''' Records the message in m_LastError and then always throws, so callers treat a call to it as
    ''' the end of the method.
    ''' </summary>
    Private Sub GenEx(ByVal s As String, ByVal code As Integer)

        m_LastError = s
        Throw New ASCOM.DriverException(s, code)
    End Sub
#Region "ICamera Implementation"

    Private Sub CheckConnected()
        If Not m_bConnected Then
            GenEx("Camera Not Connected", &H80040401)
        End If
    End Sub
    Public Property BinX() As Short Implements ICamera.BinX
        Get
            Return m_iBinX
        End Get
        Set(ByVal value As Short)
            ' Accepts 1 up to MaxBinX and refuses bin 2 while the 12-bit checkbox is ticked. CInt
            ' of the Double quotient gives the binned size, for example 1280 / 2 = 640.
            If (value > m_iMaxBinX) Or (value < 1) Then GenEx("Invalid Binning mode", &H80040405)
            If (value = 2) And (m_frmSetup.CheckBox1.Checked) Then
                GenEx("Not Support 12Bit Bin", &H80040403)
            End If

            m_iBinX = value
            m_iBinY = value
            m_iCameraXSizeBinned = CInt((m_iCameraXSize) / BinX)
            m_iCameraYSizeBinned = CInt((m_iCameraYSize) / BinY)
        End Set
    End Property

    ''' <summary>
    ''' Sets both axes and recomputes the binned sizes in the same way as BinX.
    ''' </summary>
    Public Property BinY() As Short Implements ICamera.BinY
        Get
            Return m_iBinY
        End Get
        Set(ByVal value As Short)
            If (value > m_iMaxBinY) Or (value < 1) Then GenEx("Invalid Binning mode", &H80040405)

            m_iBinX = value
            m_iBinY = value
            m_iCameraXSizeBinned = CInt((m_iCameraXSize) / BinX)
            m_iCameraYSizeBinned = CInt((m_iCameraYSize) / BinY)
        End Set
    End Property

    ''' <summary>
    ''' The cooling and temperature members throw PropertyNotImplementedException, which matches
    ''' their Can* flags returning False.
    ''' </summary>
    Public ReadOnly Property CCDTemperature() As Double Implements ICamera.CCDTemperature
        Get
            Throw New PropertyNotImplementedException("CCDTemperature", False)
        End Get
    End Property

    Public ReadOnly Property CameraState() As CameraStates Implements ICamera.CameraState
        Get
            ' Only two states are reported: any nonzero value from isExposing means exposing, and
            ' anything else means idle.
            Dim s As Integer = isExposing()
            If (s <> 0) Then
                CameraState = CameraStates.cameraExposing
            Else
                CameraState = CameraStates.cameraIdle
            End If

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
            If Value = False Then

                ' Before closing USB, puts the device back to 8-bit, speed 0 and full frame, then
                ' hides the setup form.
                SetBit(8)
                SetSpeed(0)
                SetFrame(m_iCameraXSize, m_iCameraYSize, 0, 0)
                closeUSB()
                m_frmSetup.Hide()
                m_bConnected = False
            Else
                ' openUSB must return exactly 1. On any other result USB is closed and GenEx
                ' throws, so the setup below runs only on success.
                m_bConnected = (openUSB(0) = 1)
                If Not m_bConnected Then
                    closeUSB()
                    GenEx("Could not Connect,Please make sure it's SSAGPro camera and the usb connected normally", &H80040403)

                End If

                ' The bit depth follows the checkbox. SetupDialog disables that checkbox while
                ' connected, so the depth cannot change during a session.
                If m_frmSetup.CheckBox1.Checked = True Then
                    SetBit(16)
                Else
                    SetBit(8)
                End If

                ' With the Win32 meaning of these arguments, HWND_TOPMOST keeps the form topmost
                ' and FLAGS leaves its size and position unchanged.
                SetWindowPos(CInt(m_frmSetup.Handle), HWND_TOPMOST, 0, 0, 0, 0, FLAGS)

                SetSpeed(0)
                ' The device always reads the full sensor. Subframes are cut out in ImageArray.
                SetFrame(m_iCameraXSize, m_iCameraYSize, 0, 0)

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
            Throw New ASCOM.PropertyNotImplementedException("CoolerPower", False)
        End Get
    End Property

    Public ReadOnly Property Description() As String Implements ICamera.Description
        Get
            Return "CMOS MELRODOR5L-II Camera"
        End Get
    End Property

    Public ReadOnly Property ElectronsPerADU() As Double Implements ICamera.ElectronsPerADU
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property FullWellCapacity() As Double Implements ICamera.FullWellCapacity
        Get
            Return 65535 'FULL_WELL_CAPACITY
        End Get
    End Property

    Public ReadOnly Property HasShutter() As Boolean Implements ICamera.HasShutter
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property HeatSinkTemperature() As Double Implements ICamera.HeatSinkTemperature
        Get
            Throw New PropertyNotImplementedException("HeatSinkTemperature", False)
        End Get
    End Property

    Public ReadOnly Property ImageArray() As Object Implements ICamera.ImageArray
        Get
            ' Throws unless an exposure has been started and the device is idle.
            If Not (ImageReady) Then

                GenEx("No Data Available", &H80040403)

            End If
            ' ASCOM layout: the first index is X (column) and the second is Y (row).
            Dim returnArray(m_iNumX - 1, m_iNumY - 1) As Integer
            Dim imgArray(2457601 - 1) As Byte
            If (m_frmSetup.CheckBox1.Checked) Then
                Dim si As Integer = 0
                ' 16-bit readout gives 2 bytes per pixel, 1280*960*2 = 2457600 bytes.
                getFrameData(imgArray(0), 2457600)

                Dim siof As Integer = 0
                Dim i As Integer
                Dim j As Integer
                ' Crops only when the frame does not start at the origin or is narrower than a
                ' full row. A full-width frame at the origin is already contiguous, even when NumY
                ' is smaller. The copy moves bytes toward the start of the same buffer, and the
                ' destination index never passes the source.
                If StartX > 0 Or StartY > 0 Or m_iNumX < m_iCameraXSizeBinned Then
                    For j = 0 To m_iNumY - 1
                        ' Byte offset of the subframe row. For example, StartY=2, StartX=10 and
                        ' width 1280 give row 0 at (2*1280+10)*2 = 5140.
                        i = (j + m_iStartY) * (m_iCameraXSizeBinned) * 2 + (m_iStartX) * 2
                        For k As Integer = i To i + (m_iNumX) * 2 - 1
                            imgArray(siof) = imgArray(k)
                            siof = siof + 1
                        Next
                    Next
                End If
                si = 0

                For j = 0 To m_iNumY - 1
                    For k As Integer = 0 To m_iNumX - 1
                        ' Only the first byte of each pixel pair is used, scaled by 256. For
                        ' example, a byte of 200 becomes 51200. MaxADU still reports 255.
                        returnArray(k, j) = imgArray(si) * 256
                        si += 2

                    Next

                Next
            Else
                ' 8-bit readout gives one byte per pixel, 1280*960 = 1228800 bytes.
                getFrameData(imgArray(0), 1228800)
                If (m_iBinX = 2) Then
                    ' After binning, the crop below indexes the buffer using the binned width as
                    ' the row stride.
                    Bin2x2(imgArray(0), 8, m_iCameraXSize, m_iCameraYSize)
                End If

                Dim siof As Integer = 0
                Dim i As Integer
                Dim j As Integer
                If StartX > 0 Or StartY > 0 Or m_iNumX < m_iCameraXSizeBinned Then
                    For j = 0 To m_iNumY - 1
                        ' Pixel offset of the subframe row. For example, with bin 2 the width is
                        ' 640, so StartY=1 and StartX=5 start at 645.
                        i = (j + m_iStartY) * m_iCameraXSizeBinned + (m_iStartX)

                        For k As Integer = i To i + m_iNumX - 1
                            imgArray(siof) = imgArray(k)
                            siof = siof + 1
                        Next
                    Next
                End If
                Dim si As Integer = 0

                For j = 0 To m_iNumY - 1

                    For k As Integer = 0 To m_iNumX - 1

                        returnArray(k, j) = imgArray(si)
                        si = si + 1


                    Next

                Next
            End If
            ImageArray = returnArray
        End Get
    End Property

    Public ReadOnly Property ImageArrayVariant() As Object Implements ICamera.ImageArrayVariant
        Get
            If Not (ImageReady) Then

                GenEx("No Data Available", &H80040403)

            End If
            Dim asImageArray(m_iNumX - 1, m_iNumY - 1) As Object
            Dim imgArray(2457601 - 1) As Byte
            ' Always reads 2-byte pixels, whatever the checkbox setting is.
            getFrameData(imgArray(0), 1228800 * 2)
            Dim si As Integer = 0
            Dim i As Integer
            Dim j As Integer
            If StartX > 0 Or StartY > 0 Or m_iNumX < m_iCameraXSizeBinned Then
                For j = 0 To m_iNumY - 1
                    ' The crop offset is the same as in the 16-bit path of ImageArray: the row
                    ' start times 2 bytes.
                    i = ((j + m_iStartY) * m_iCameraXSizeBinned + (m_iStartX)) * 2
                    For k As Integer = i To i + m_iNumX * 2 - 1
                        imgArray(si) = imgArray(k)
                        si = si + 1
                    Next
                Next
            End If
            si = 0


            For j = 0 To m_iNumY - 1
                For k As Integer = 0 To m_iNumX - 1

                    ' Each pixel is built big-endian from its byte pair. For example, bytes 3 and
                    ' 232 give 3*256+232 = 1000.
                    asImageArray(k, j) = (imgArray(si) * 256 + imgArray(si + 1))
                    si += 2
                Next

            Next
            ImageArrayVariant = asImageArray
        End Get
    End Property

    Public ReadOnly Property ImageReady() As Boolean Implements ICamera.ImageReady
        Get
            Dim s As Integer = isExposing()
            ImageReady = False
            ' Once any exposure has started, this stays True whenever the device is idle. Reading
            ' the image does not reset it.
            If m_LastExposure <> "" And s = 0 Then
                ImageReady = True
            End If
        End Get
    End Property

    Public ReadOnly Property IsPulseGuiding() As Boolean Implements ICamera.IsPulseGuiding
        Get
            Dim bTemp As Boolean = False

            ' Each axis counts as guiding until the millisecond tick passes its stored end time.
            If (m_IendGuideX > timeGetTime) Then bTemp = True
            If (m_IendGuideY > timeGetTime) Then bTemp = True
            IsPulseGuiding = bTemp
        End Get
    End Property

    Public ReadOnly Property LastError() As String Implements ICamera.LastError
        Get
            ' Reading clears the message, so a second read finds it empty. GenEx then stores "No
            ' error occured yet" before it throws, and a third read returns that text.
            If (m_LastError = "") Then

                GenEx("No error occured yet", &H80040403)

            End If
            LastError = m_LastError
            m_LastError = ""
        End Get
    End Property

    Public ReadOnly Property LastExposureDuration() As Double Implements ICamera.LastExposureDuration
        Get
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

    Public Property NumX() As Integer Implements ICamera.NumX
        Get
            Return m_iNumX
        End Get
        Set(ByVal Value As Integer)
            ' No check is done here. StartExposure rejects NumX + StartX greater than the binned
            ' width.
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
            Throw New PropertyNotImplementedException("SetCCDTemperature", False)
        End Get
        Set(ByVal value As Double)
            Throw New PropertyNotImplementedException("SetCCDTemperature", True)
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


    Public Sub AbortExposure() Implements ICamera.AbortExposure
        ' Only the device exposure is cancelled. m_LastExposure is kept, so ImageReady can turn
        ' True once the device reports idle.
        m_LastError = ""
        m_StartDump = 0
        CancelExposure()
    End Sub

    Public Sub PulseGuide(ByVal Direction As GuideDirections, ByVal Duration As Integer) Implements ICamera.PulseGuide
        m_LastError = ""
        CheckConnected()
        ' Negative durations are rejected only after CheckConnected has passed.
        If Duration < 0 Then
            GenEx("Invalid GuidePulse Duration", &H80040403)
        End If

        Dim relays As Integer
        ' Each direction maps to one relay bit: North 32, South 64, East 16, West 128. Any other
        ' direction leaves relays at 0, so nothing is sent.
        If Direction = GuideDirections.guideNorth Then
            relays = 1 << (5)
        End If
        If Direction = GuideDirections.guideSouth Then
            relays = 1 << (6)
        End If
        If Direction = GuideDirections.guideEast Then
            relays = 1 << (4)
        End If
        If Direction = GuideDirections.guideWest Then
            relays = 1 << (7)
        End If
        If Duration = 0 Then
            ' A zero duration cancels guiding and clears both axis end times, whatever the
            ' direction.
            CancelGuide(3)
            m_IendGuideY = 0
            m_IendGuideX = 0
        Else
            If (relays And ((1 << (5)) Or (1 << (6)))) <> 0 Then
                ' North/South drive the Y axis, and -1 is passed for the other axis. The duration
                ' goes in 10 ms units with CInt rounding, for example 250 ms gives 25 and 125 ms
                ' gives 12.
                GuideCommand(relays And ((1 << (5)) Or (1 << (6))), -1, CInt(Duration / 10))
                ' The end tick is the current tick plus the duration. For example, 100000 + 250
                ' gives 100250, which IsPulseGuiding compares against.
                m_IendGuideY = timeGetTime() + Duration
            End If
            If (relays And ((1 << (4)) Or (1 << (7)))) <> 0 Then
                GuideCommand(relays And ((1 << (4)) Or (1 << (7))), CInt(Duration / 10), -1)
                m_IendGuideX = timeGetTime() + Duration
            End If
        End If

    End Sub

    Public Sub SetupDialog() Implements ICamera.SetupDialog
        m_LastError = ""
        ' The existing SetWindowPos comment applies here too.
        SetWindowPos(CInt(m_frmSetup.Handle), HWND_TOPMOST, 0, 0, 0, 0, FLAGS)
        ' The bit-depth checkbox can be edited only while disconnected, because Connected reads it
        ' to choose 8-bit or 16-bit.
        If m_bConnected Then
            m_frmSetup.CheckBox1.Enabled = False
        Else
            m_frmSetup.CheckBox1.Enabled = True
        End If


        Dim P As New Helper.Profile
        P.DeviceTypeV = "Camera"

        Dim sTemp As String

        ' The checkbox is ticked only by the exact text "true". Any other stored text unticks it.
        sTemp = P.GetValue(s_csDriverID, "12BitMode", "")
        If sTemp = "true" Then
            m_frmSetup.CheckBox1.Checked = True
        Else
            m_frmSetup.CheckBox1.Checked = False
        End If

        sTemp = P.GetValue(s_csDriverID, "Gain", "")
        m_frmSetup.gain.Value = CInt(sTemp)

        m_frmSetup.ShowDialog()
        ' Disabled again after the dialog closes. The next SetupDialog re-enables it if the camera
        ' is disconnected.
        m_frmSetup.CheckBox1.Enabled = False

    End Sub

    Public Sub StartExposure(ByVal Duration As Double, ByVal Light As Boolean) Implements ICamera.StartExposure
        Dim gain As Integer
        Dim binX As Integer
        m_LastError = ""
        binX = m_iBinX
        ' Duration and frame size are checked before the connection, so a bad frame reports an
        ' error even when disconnected.
        If Duration < 0.0 Then GenEx("Invalid Duration", &H80040405)

        If (m_iNumX + m_iStartX > m_iCameraXSizeBinned) Then GenEx("Invalid X Frame", &H80040405)
        If (m_iNumY + m_iStartY > m_iCameraYSizeBinned) Then GenEx("Invalid Y Frame", &H80040405)
        CheckConnected()

        ' Local time without a zone, in the form yyyy-MM-ddTHH:mm:ss. ImageReady and
        ' LastExposureStartTime both test this field.
        m_LastExposure = Format(Now, "yyyy-MM-ddTHH:mm:ss")
        m_dLastExposureDuration = Duration

        gain = m_frmSetup.gain.Value

        ' Rounds up to a multiple of 4. For example, NumX=637 at bin 1 gives 640, with
        ' _widthCorrect = 3.
        _width = m_iNumX * m_iBinX
        If (_width Mod 4 > 0) Then
            _width = _width + 4 - (_width Mod 4)
        End If


        _widthCorrect = (_width - m_iNumX * m_iBinX)
        If m_gain <> gain Then
            SetGain(gain)
            m_gain = gain
        End If

        ' Seconds are converted to whole milliseconds. For example, 1.25 s gives 1250, and the
        ' same value sets the expected end tick below.
        SetExposureTime(CInt(Duration * 1000))
        SingleExposure()

        m_StartDump = CInt(Duration * 1000) + timeGetTime()


    End Sub

    Public Sub StopExposure() Implements ICamera.StopExposure
        ' CanStopExposure returns False, which matches this call always throwing.
        Throw New PropertyNotImplementedException("StopExposure", True)
    End Sub


#End Region

End Class
