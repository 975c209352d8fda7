' Exposes a CMOS camera to ASCOM clients as a COM-registered ICamera driver, and passes
' connection, exposure, readout and guide calls to the MELRODOR5IIDLL module. Settings travel from
' the ASCOM profile, which gets default values at COM registration, into the setup form shared as
' MELRODOR5IIDLL.m_frmSetup. Connected, StartExposure and the image properties then read that
' form's bit-mode and bin checkboxes and its gain control. A client connects, sets StartX, StartY,
' NumX and NumY, calls StartExposure, polls ImageReady, then reads ImageArray or
' ImageArrayVariant. Those two pull the whole frame from the device and crop it to the subframe.
' Failures go through GenEx, which stores the message for LastError before it throws a
' DriverException.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Runtime.InteropServices
Imports ASCOM
Imports ASCOM.Interface
Imports ASCOM.Helper

''' <summary>
''' With ClassInterfaceType.None no class interface is generated, so COM clients reach this object
''' through ICamera only.
''' </summary>
<Guid("D14C935E-4027-4FDF-A60E-4E487417BA22")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class Camera
    Implements ICamera

    ' Driver ID and descriptive string that shows in the Chooser
    ' with this one you can define the type of device you want to implement:
    '    ie: Camera, Telescope, Focuser ...
    Private Shared s_csDriverID As String = "ASCOM.ASCOM_RALBEBEX.Camera"
    Private Shared s_csDriverDescription As String = "CMOS RALBEBEX Camera"

#Region "Class Variables"
    Dim bImage(2457600) As Byte

    ''' <summary>
    ''' Binning starts at 1, and the setters accept only values from 1 up to m_iMaxBinX and
    ''' m_iMaxBinY.
    ''' </summary>
    Dim m_iBinX, m_iBinY As Short

    Dim m_iCameraXSize, m_iCameraYSize As Integer
    ''' <summary>
    ''' The binned sizes serve as the row stride when the image readers crop a subframe, and as the
    ''' limits StartExposure checks NumX+StartX and NumY+StartY against.
    ''' </summary>
    Dim m_iCameraXSizeBinned, m_iCameraYSizeBinned As Integer

    Dim m_dPixelSizeX, m_dPixelSizeY As Double
    ''' <summary>
    ''' Subframe origin and size in binned pixels; the client sets them without checks, and they are
    ''' validated only when StartExposure runs.
    ''' </summary>
    Dim m_iStartX, m_iStartY As Integer
    Dim m_iNumX, m_iNumY As Integer

    ''' <summary>
    ''' With both maximums at 1, the BinX and BinY setters raise an error for every value except 1.
    ''' </summary>
    Dim m_iMaxBinX, m_iMaxBinY As Short

    ''' <summary>
    ''' Holds the start time text of the last exposure; it stays empty until StartExposure runs, and
    ''' ImageReady and LastExposureStartTime use the empty value to mean no exposure yet.
    ''' </summary>
    Dim m_LastExposure As String

    ''' <summary>
    ''' Set by GenEx and cleared by LastError and at the start of most actions, so it holds the most
    ''' recent failure only.
    ''' </summary>
    Dim m_LastError As String

    Dim m_bConnected As Boolean
    Dim m_bCoolerOn As Boolean

    Private m_StartDump As Long

    Private m_IendGuideX As Long
    Private m_IendGuideY As Long
    ''' <summary>
    ''' Caches the gain last sent to the device; the constructor's -99 makes the first StartExposure
    ''' send the form's gain value.
    ''' </summary>
    Private m_gain As Int64
    Private m_resset As Boolean
    Private m_dSetCCDTemperature As Double

    ''' <summary>
    ''' The constructor's -1 marks "no exposure yet", which LastExposureDuration checks.
    ''' </summary>
    Private m_dLastExposureDuration As Double

    Private _width As Integer
    Private _widthCorrect As Integer
    Private m_ob As Boolean
    Private m_hline As Boolean
    Private m_hflip As Boolean
    Private m_vflip As Boolean


#End Region

#Region "Camera Constructor"
    '
    ' Constructor - Must be public for COM registration!
    '
    Public Sub New()

        Dim MyAsm As System.Reflection.Assembly
        Dim MyAsmName As String

        ' Get our own assembly and report its name
        MyAsm = System.Reflection.Assembly.GetExecutingAssembly

        MyAsmName = MyAsm.FullName

        ' Now strip off the "Version ..." part of the assembly name to get just *our* name
        MyAsmName = Mid(MyAsmName, InStr(MyAsmName, ",") + 1)
        ' Takes the text between the first and second commas of the full name, which is its
        ' Version= field, so the label reads "Driver Version=" followed by the assembly version.
        MyAsmName = "Driver " & Trim(Left(MyAsmName, InStr(MyAsmName, ",") - 1))


        '
        ' initialise variables    
        '
        m_iBinX = 1
        m_iBinY = 1

        m_LastExposure = ""

        m_LastError = ""


        m_dLastExposureDuration = -1

        m_iMaxBinX = 1
        m_iMaxBinY = 1

        ' Defaults to the full 1280x960 frame; Connected later sets 640x480 instead when the bin
        ' checkbox is on.
        m_iCameraXSize = 1280
        m_iCameraYSize = 960

        m_dPixelSizeX = 3.75
        m_dPixelSizeY = 3.75

        m_iStartX = 0
        m_iStartY = 0

        ' The subframe starts as the whole sensor, so an image read with no subframe set needs no
        ' cropping.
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
        '
        ' Initialise the hardware if required
        '

        If IsNothing(MELRODOR5IIDLL.m_frmSetup) Then
            MELRODOR5IIDLL.m_frmSetup = New SetupDialogForm
        End If
        MELRODOR5IIDLL.m_frmSetup.Label2.Text = MyAsmName

        m_dSetCCDTemperature = 0.0

        m_StartDump = 0

    End Sub

#End Region

#Region "ASCOM Registration"

    ''' <summary>
    ''' Register creates the profile entry, and the three WriteValue calls store the defaults that
    ''' InitRegFromSystem reads back as text; unregistering removes the entry.
    ''' </summary>
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)

        Dim P As New ASCOM.Helper.Profile
        P.DeviceTypeV = "Camera"
        If (bRegister) Then
            P.Register(s_csDriverID, s_csDriverDescription)
            P.WriteValue(s_csDriverID, "12BitMode", "false", "")
            P.WriteValue(s_csDriverID, "Gain", "12", "")
            P.WriteValue(s_csDriverID, "Bin2x2", "false", "")
        Else
            P.Unregister(s_csDriverID)
        End If

        ' Any failure while releasing the profile object is ignored, so it cannot abort
        ' registration.
        Try
            Marshal.ReleaseComObject(P)
        Catch Ex As Exception

        End Try
        P = Nothing

    End Sub

    ''' <summary>
    ''' The .NET COM registration step calls these two shared methods when the assembly is
    ''' registered or unregistered, which keeps the ASCOM profile in step with COM registration.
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

#Region "Service Subs"
    ' Generate Exceptions with correct error codes
    '
    Private Sub GenEx(ByVal s As String, ByVal code As Integer)

        ' Saving the message before throwing lets a client read it afterwards through LastError.
        m_LastError = s
        Throw New DriverException(s, code)

    End Sub

    '
    Private Sub CheckConnected()

        Dim strTmp As String

        ' Callers rely on the exception here to stop the rest of the action when no device is
        ' open.
        If Not m_bConnected Then
            strTmp = "Camera Not Connected"
            GenEx(strTmp, -2147220479)
        End If

    End Sub

#End Region

    Public Property BinX() As Short Implements ASCOM.Interface.ICamera.BinX
        Get
            BinX = m_iBinX
        End Get
        Set(ByVal Value As Short)
            If (Value > m_iMaxBinX) Or (Value < 1) Then
                GenEx("Invalid Binning mode", -2147220475)
            End If
            ' Binning by 2 is refused while the 12-bit checkbox is set.
            If Value = 2 And MELRODOR5IIDLL.m_frmSetup.CheckBox1.Checked = True Then
                GenEx("Not Support 12Bit Bin", -2147220477)
            End If

        End Set
    End Property

    Public Property BinY() As Short Implements ASCOM.Interface.ICamera.BinY
        Get
            BinY = m_iBinY
        End Get
        Set(ByVal Value As Short)
            If (Value > m_iMaxBinY) Or (Value < 1) Then
                GenEx("Invalid Binning mode", -2147220475)
            End If
        End Set
    End Property

    Public ReadOnly Property CCDTemperature() As Double Implements ASCOM.Interface.ICamera.CCDTemperature
        Get
            ' The second argument tells the exception whether the get accessor (False) or the set
            ' accessor (True) was called.
            Throw New ASCOM.PropertyNotImplementedException("CCDTemperature", False)

        End Get
    End Property


    Public ReadOnly Property CameraState() As ASCOM.Interface.CameraStates Implements ASCOM.Interface.ICamera.CameraState
        Get
            Dim statusTmp As Integer

            ' Any nonzero value from isExposing counts as exposing; no other camera state is ever
            ' reported.
            statusTmp = MELRODOR5IIDLL.isExposing()

            If (statusTmp <> 0) Then
                CameraState = CameraStates.cameraExposing
            Else
                CameraState = CameraStates.cameraIdle
            End If

        End Get
    End Property

    Public ReadOnly Property CameraXSize() As Integer Implements ASCOM.Interface.ICamera.CameraXSize
        Get
            CameraXSize = m_iCameraXSize
        End Get
    End Property

    Public ReadOnly Property CameraYSize() As Integer Implements ASCOM.Interface.ICamera.CameraYSize
        Get
            CameraYSize = m_iCameraYSize
        End Get
    End Property

    ''' <summary>
    ''' AbortExposure is the only way to end an exposure early; StopExposure always throws, which
    ''' matches CanStopExposure.
    ''' </summary>
    Public ReadOnly Property CanAbortExposure() As Boolean Implements ASCOM.Interface.ICamera.CanAbortExposure
        Get
            CanAbortExposure = True
        End Get
    End Property

    Public ReadOnly Property CanAsymmetricBin() As Boolean Implements ASCOM.Interface.ICamera.CanAsymmetricBin
        Get
            CanAsymmetricBin = False
        End Get
    End Property

    Public ReadOnly Property CanGetCoolerPower() As Boolean Implements ASCOM.Interface.ICamera.CanGetCoolerPower
        Get

            CanGetCoolerPower = False

        End Get
    End Property

    Public ReadOnly Property CanPulseGuide() As Boolean Implements ASCOM.Interface.ICamera.CanPulseGuide
        Get
            CanPulseGuide = True
        End Get
    End Property

    Public ReadOnly Property CanSetCCDTemperature() As Boolean Implements ASCOM.Interface.ICamera.CanSetCCDTemperature
        Get
            CanSetCCDTemperature = False

        End Get
    End Property

    Public ReadOnly Property CanStopExposure() As Boolean Implements ASCOM.Interface.ICamera.CanStopExposure
        Get
            CanStopExposure = False
        End Get
    End Property

    Public Property Connected() As Boolean Implements ASCOM.Interface.ICamera.Connected
        Get
            Connected = m_bConnected
        End Get
        Set(ByVal Value As Boolean)
            If Not Value Then
                ' Disconnecting puts the device back to 8 bits, speed 0 and the full 1280x960
                ' frame and closes it before marking it disconnected.
                MELRODOR5IIDLL.SetBit(8)
                MELRODOR5IIDLL.SetSpeed(0)
                MELRODOR5IIDLL.SetFrame(1280, 960, 0, 0)
                MELRODOR5IIDLL.closeUSB()

                MELRODOR5IIDLL.m_frmSetup.Hide()
                m_bConnected = False
            Else

                ' Loads the stored profile into the shared form first, because the bit depth and
                ' frame size chosen below come from its checkboxes.
                InitRegFromSystem()
                If MELRODOR5IIDLL.m_frmSetup.CheckBox1.Checked Then
                    MELRODOR5IIDLL.SetBit(16)

                Else
                    MELRODOR5IIDLL.SetBit(8)
                End If

                ' In bin 2x2 mode the device still reads 1280x960, and the image readers halve it
                ' in software with Bin2x2, so the size clients see is 640x480.
                If MELRODOR5IIDLL.m_frmSetup.CheckBox2.Checked Then
                    m_iCameraXSize = 640
                    m_iCameraYSize = 480
                Else
                    m_iCameraXSize = 1280
                    m_iCameraYSize = 960
                End If
                m_iCameraXSizeBinned = m_iCameraXSize
                m_iCameraYSizeBinned = m_iCameraYSize

                Dim i As Integer
                ' openUSB must return 1; any other value closes the device again and throws, so
                ' Connected stays False.
                i = MELRODOR5IIDLL.openUSB(0)

                If i = 1 Then
                    m_bConnected = True
                Else
                    m_bConnected = False
                    MELRODOR5IIDLL.closeUSB()
                    GenEx("Could not Connect", -2147220477)
                End If
                ' After opening, the device is always set to speed 0 and the full 1280x960 frame
                ' at 0,0; any cropping is done later in software.
                MELRODOR5IIDLL.SetWindowPos(CInt(MELRODOR5IIDLL.m_frmSetup.Handle), MELRODOR5IIDLL.HWND_TOPMOST, 0, 0, 0, 0, MELRODOR5IIDLL.FLAGS)
                MELRODOR5IIDLL.SetSpeed(0)
                MELRODOR5IIDLL.SetFrame(1280, 960, 0, 0)

            End If
        End Set
    End Property

    Public Property CoolerOn() As Boolean Implements ASCOM.Interface.ICamera.CoolerOn
        Get
            Throw New ASCOM.PropertyNotImplementedException("CoolerOn", False)

        End Get
        Set(ByVal value As Boolean)
            Throw New ASCOM.PropertyNotImplementedException("CoolerOn", True)

        End Set
    End Property

    Public ReadOnly Property CoolerPower() As Double Implements ASCOM.Interface.ICamera.CoolerPower
        Get
            Throw New ASCOM.PropertyNotImplementedException("CoolerPower", False)

        End Get
    End Property

    Public ReadOnly Property Description() As String Implements ASCOM.Interface.ICamera.Description
        Get
            Description = "CMOS MELRODOR5L-II Camera"
        End Get
    End Property

    Public ReadOnly Property ElectronsPerADU() As Double Implements ASCOM.Interface.ICamera.ElectronsPerADU
        Get

            ElectronsPerADU = 1.0
        End Get
    End Property

    Public ReadOnly Property FullWellCapacity() As Double Implements ASCOM.Interface.ICamera.FullWellCapacity
        Get

            FullWellCapacity = 65535.0
        End Get
    End Property

    Public ReadOnly Property HasShutter() As Boolean Implements ASCOM.Interface.ICamera.HasShutter
        Get
            HasShutter = False
        End Get
    End Property

    Public ReadOnly Property HeatSinkTemperature() As Double Implements ASCOM.Interface.ICamera.HeatSinkTemperature
        Get

            Throw New ASCOM.PropertyNotImplementedException("HeatSinkTemperature", False)

        End Get
    End Property

    Public ReadOnly Property ImageArray() As Object Implements ASCOM.Interface.ICamera.ImageArray
        Get

            If Not (ImageReady) Then
                GenEx("No Data Available", -2147220477)
            End If
            ' The array is indexed as x then y, with NumX by NumY elements.
            Dim ii(m_iNumX - 1, m_iNumY - 1) As Int32

            ' The buffer holds one full 12-bit frame of 1280x960 pixels at two bytes each (2457600
            ' bytes); 8-bit frames use the first 1228800 bytes.
            Dim bb(2457600) As Byte
            If (MELRODOR5IIDLL.m_frmSetup.CheckBox1.Checked = True) Then
                MELRODOR5IIDLL.getFrameData(bb(0), 2457600)
                Dim j As Integer = 0
                Dim m As Integer

                ' When only NumY is reduced, the needed rows already sit together at the start of
                ' the buffer, so cropping runs only for a nonzero origin or a narrower width.
                If (StartX > 0 Or StartY > 0 Or m_iNumX < m_iCameraXSizeBinned) Then
                    For m = 0 To m_iNumY - 1
                        Dim n As Integer
                        ' Each row begins at ((row + StartY) * row width + StartX) * 2 bytes;
                        ' StartX=10, StartY=5 and width 1280 give 12820 for row 0.
                        n = (m + m_iStartY) * m_iCameraXSizeBinned * 2 + m_iStartX * 2
                        Dim p As Integer
                        For p = n To n + m_iNumX * 2 - 1
                            ' Copying down inside the same buffer works because the write index
                            ' never passes the read index, since every earlier output row came
                            ' from earlier input.
                            bb(j) = bb(p)
                            j = j + 1
                        Next
                    Next
                End If

                j = 0
                Dim k As Integer
                Dim l As Integer
                For l = 0 To m_iNumY - 1
                    For k = 0 To m_iNumX - 1
                        ' Each value is the first byte of its pair times 256, so values run from 0
                        ' to 65280 in steps of 256, and the second byte of each pair is skipped.
                        ii(k, l) = bb(j) * 256
                        j = j + 2
                    Next
                Next
            Else
                Dim i, j As Integer
                ' An 8-bit frame is 1280x960 bytes, one per pixel; with bin 2x2 on, Bin2x2 reduces
                ' it in the buffer to the 640x480 that m_iCameraXSizeBinned now gives as the row
                ' width.
                MELRODOR5IIDLL.getFrameData(bb(0), 1228800)
                If (MELRODOR5IIDLL.m_frmSetup.CheckBox2.Checked = True) Then
                    MELRODOR5IIDLL.Bin2x2(bb(0), 8, 1280, 960)
                End If

                j = 0
                ' Cropping here uses one byte per pixel, so row i begins at (i + StartY) * row
                ' width + StartX.
                If (StartX > 0 Or StartY > 0 Or m_iNumX < m_iCameraXSizeBinned) Then
                    For i = 0 To m_iNumY - 1
                        Dim start As Integer
                        start = (i + m_iStartY) * m_iCameraXSizeBinned + m_iStartX
                        Dim p As Integer
                        For p = start To start + m_iNumX - 1
                            bb(j) = bb(p)
                            j = j + 1
                        Next
                    Next
                End If
                j = 0
                Dim k As Integer
                For i = 0 To m_iNumY - 1
                    For k = 0 To m_iNumX - 1
                        ii(k, i) = CInt(bb(j))
                        j = j + 1
                    Next
                Next
            End If

            ImageArray = ii

        End Get

    End Property

    Public ReadOnly Property ImageArrayVariant() As Object Implements ASCOM.Interface.ICamera.ImageArrayVariant
        Get
            If Not (ImageReady) Then
                GenEx("No Data Available", -2147220477)
            End If
            Dim iarr(m_iNumX - 1, m_iNumY - 1) As Object
            ' A 12-bit frame holds two bytes a pixel and an 8-bit one a byte, binned here as in
            ' ImageArray.
            Dim bpp As Integer = If(MELRODOR5IIDLL.m_frmSetup.CheckBox1.Checked, 2, 1)
            ' The same buffer size fits both modes; bpp alone decides how many bytes are read and
            ' how they are walked.
            Dim bb(2457600) As Byte
            MELRODOR5IIDLL.getFrameData(bb(0), 1228800 * bpp)
            If bpp = 1 And MELRODOR5IIDLL.m_frmSetup.CheckBox2.Checked Then
                MELRODOR5IIDLL.Bin2x2(bb(0), 8, 1280, 960)
            End If


            Dim i, j, k As Integer

            'go along first line
            j = 0
            ' Unlike ImageArray, this copy always runs; with no subframe set, every byte is copied
            ' onto itself.
            For i = 0 To m_iNumY - 1
                Dim start As Integer
                ' With bpp 2, StartX=10, StartY=5 and width 1280, row 0 begins at (5*1280+10)*2 =
                ' 12820.
                start = ((i + m_iStartY) * m_iCameraXSizeBinned + m_iStartX) * bpp
                For k = start To start + m_iNumX * bpp - 1
                    bb(j) = bb(k)
                    j = j + 1
                Next
            Next


            j = 0
            For i = 0 To m_iNumY - 1
                For k = 0 To m_iNumX - 1
                    ' In 12-bit mode two bytes make one value with the first byte high: 0x01
                    ' then 0x02 gives 258.
                    iarr(k, i) = If(bpp = 2, bb(j) * 256 + bb(j + 1), CInt(bb(j)))
                    j = j + bpp
                Next
            Next

            ImageArrayVariant = iarr
        End Get
    End Property


    Public ReadOnly Property ImageReady() As Boolean Implements ASCOM.Interface.ICamera.ImageReady
        Get
            Dim statusTmp As Integer

            statusTmp = MELRODOR5IIDLL.isExposing()

            ImageReady = False

            ' Both conditions must hold: an exposure has been started since construction, and the
            ' device reports it is not exposing.
            If (m_LastExposure <> "" And statusTmp = 0) Then
                ImageReady = True
            End If

        End Get
    End Property

    Public ReadOnly Property IsPulseGuiding() As Boolean Implements ASCOM.Interface.ICamera.IsPulseGuiding
        Get
            IsPulseGuiding = False

            ' Each axis keeps its own end time in timeGetTime milliseconds, so guiding counts as
            ' active until the later of the two has passed.
            If (m_IendGuideX > MELRODOR5IIDLL.timeGetTime) Then
                IsPulseGuiding = True
            End If

            If (m_IendGuideY > MELRODOR5IIDLL.timeGetTime) Then
                IsPulseGuiding = True
            End If

        End Get
    End Property

    Public ReadOnly Property LastError() As String Implements ASCOM.Interface.ICamera.LastError
        Get
            ' A read with no stored error throws instead; a successful read returns the message
            ' once and then clears it.
            If (m_LastError = "") Then
                GenEx("No error occured yet", -2147220477)
            End If
            LastError = m_LastError
            m_LastError = ""

        End Get
    End Property

    Public ReadOnly Property LastExposureDuration() As Double Implements ASCOM.Interface.ICamera.LastExposureDuration
        Get
            If (m_dLastExposureDuration = -1) Then
                GenEx("No exposure made yet", -2147220477)
            End If

            LastExposureDuration = m_dLastExposureDuration

        End Get
    End Property

    Public ReadOnly Property LastExposureStartTime() As String Implements ASCOM.Interface.ICamera.LastExposureStartTime
        Get
            If (m_LastExposure = "") Then
                GenEx("No exposure made yet", -2147220477)
            End If

            LastExposureStartTime = m_LastExposure
        End Get
    End Property

    Public ReadOnly Property MaxADU() As Integer Implements ASCOM.Interface.ICamera.MaxADU
        Get
            ' In 12-bit mode the device sends 16-bit pixels (see ImageArray), else bytes.
            MaxADU = If(MELRODOR5IIDLL.m_frmSetup.CheckBox1.Checked, 65535, 255)
        End Get
    End Property

    Public ReadOnly Property MaxBinX() As Short Implements ASCOM.Interface.ICamera.MaxBinX
        Get
            MaxBinX = m_iMaxBinX
        End Get
    End Property

    Public ReadOnly Property MaxBinY() As Short Implements ASCOM.Interface.ICamera.MaxBinY
        Get
            MaxBinY = m_iMaxBinY
        End Get
    End Property

    ''' <summary>
    ''' NumX and NumY are stored unchecked; StartExposure rejects a frame that runs past the binned
    ''' camera size.
    ''' </summary>
    Public Property NumX() As Integer Implements ASCOM.Interface.ICamera.NumX
        Get
            NumX = m_iNumX
        End Get
        Set(ByVal Value As Integer)
            m_iNumX = Value
        End Set
    End Property

    Public Property NumY() As Integer Implements ASCOM.Interface.ICamera.NumY
        Get
            NumY = m_iNumY
        End Get
        Set(ByVal Value As Integer)
            m_iNumY = Value
        End Set
    End Property

    Public ReadOnly Property PixelSizeX() As Double Implements ASCOM.Interface.ICamera.PixelSizeX
        Get
            PixelSizeX = m_dPixelSizeX
        End Get
    End Property

    Public ReadOnly Property PixelSizeY() As Double Implements ASCOM.Interface.ICamera.PixelSizeY
        Get
            PixelSizeY = m_dPixelSizeY
        End Get
    End Property

    Public Property SetCCDTemperature() As Double Implements ASCOM.Interface.ICamera.SetCCDTemperature
        Get
            Throw New ASCOM.PropertyNotImplementedException("SetCCDTemperature", False)

        End Get
        Set(ByVal value As Double)
            Throw New ASCOM.PropertyNotImplementedException("SetCCDTemperature", True)

        End Set
    End Property

    Public Property StartX() As Integer Implements ASCOM.Interface.ICamera.StartX
        Get
            StartX = m_iStartX
        End Get
        Set(ByVal Value As Integer)
            m_iStartX = Value
        End Set
    End Property

    Public Property StartY() As Integer Implements ASCOM.Interface.ICamera.StartY
        Get
            StartY = m_iStartY
        End Get
        Set(ByVal Value As Integer)
            m_iStartY = Value
        End Set
    End Property

    ''' <summary>
    ''' Clears the pending-readout time and asks the device to cancel the exposure; it does not
    ''' check the connection.
    ''' </summary>
    Public Sub AbortExposure() Implements ASCOM.Interface.ICamera.AbortExposure
        m_LastError = ""
        m_StartDump = 0

        MELRODOR5IIDLL.CancelExposure()

    End Sub

    Public Sub PulseGuide(ByVal Direction As ASCOM.Interface.GuideDirections, ByVal Duration As Integer) Implements ASCOM.Interface.ICamera.PulseGuide
        m_LastError = ""
        CheckConnected()

        ' A zero duration is allowed and cancels guiding on both axes below.
        If (Duration < 0) Then
            GenEx("Invalid GuidePulse Duration", -2147220477)
        End If

        'fix direction codes
        Dim dirTmp As Integer

        ' North and south map to 32 and 64, east and west to 16 and 128; a direction that matches
        ' none leaves dirTmp at 0, so no pulse is issued.
        If Direction = GuideDirections.guideNorth Then
            dirTmp = 32
        End If
        If Direction = GuideDirections.guideSouth Then
            dirTmp = 64
        End If

        If Direction = GuideDirections.guideEast Then
            dirTmp = 16
        End If
        If Direction = GuideDirections.guideWest Then
            dirTmp = 128
        End If

        ' CancelGuide(3) stops both axes, and clearing both end times makes IsPulseGuiding False
        ' right away.
        If (Duration = 0) Then
            MELRODOR5IIDLL.CancelGuide(3)
            m_IendGuideY = 0
            m_IendGuideX = 0
        Else 'Issue and record
            ' Mask 96 (32+64) selects the north and south bits, which drive the Y end time; mask
            ' 144 (16+128) selects east and west for X.
            If (dirTmp And 96) <> 0 Then
                ' The device duration is in tens of milliseconds: 500 ms becomes 50, and CInt
                ' rounds a half to even, so 25 ms becomes 2.
                MELRODOR5IIDLL.GuideCommand(dirTmp And 96, -1, CInt(Duration / 10))
                m_IendGuideY = MELRODOR5IIDLL.timeGetTime + Duration
            End If
            If (dirTmp And 144) <> 0 Then
                MELRODOR5IIDLL.GuideCommand(dirTmp And 144, CInt(Duration / 10), -1)
                m_IendGuideX = MELRODOR5IIDLL.timeGetTime + Duration
            End If
        End If
    End Sub


    ''' <summary>
    ''' Only the exact text "true" sets a checkbox; any other stored value clears it. A non-numeric
    ''' Gain value makes CInt throw.
    ''' </summary>
    Public Sub InitRegFromSystem()

        Dim P As ASCOM.Helper.Profile = New ASCOM.Helper.Profile()
        P.DeviceTypeV = "Camera"
        Dim bitMode As String

        bitMode = P.GetValue(s_csDriverID, "12BitMode", "")
        If (bitMode = "true") Then
            MELRODOR5IIDLL.m_frmSetup.CheckBox1.Checked = True
        Else
            MELRODOR5IIDLL.m_frmSetup.CheckBox1.Checked = False
        End If


        Dim binMode As String

        binMode = P.GetValue(s_csDriverID, "Bin2x2", "")
        If (binMode = "true") Then
            MELRODOR5IIDLL.m_frmSetup.CheckBox2.Checked = True
        Else
            MELRODOR5IIDLL.m_frmSetup.CheckBox2.Checked = False
        End If


        Dim gainTmp As String
        gainTmp = P.GetValue(s_csDriverID, "Gain", "")
        MELRODOR5IIDLL.m_frmSetup.gain.Value = CInt(gainTmp)
    End Sub

    Public Sub SetupDialog() Implements ASCOM.Interface.ICamera.SetupDialog
        m_LastError = ""

        ' Keeps the setup form above other windows before it is shown.
        MELRODOR5IIDLL.SetWindowPos(CInt(MELRODOR5IIDLL.m_frmSetup.Handle), MELRODOR5IIDLL.HWND_TOPMOST, 0, 0, 0, 0, MELRODOR5IIDLL.FLAGS)

        ' The bit and bin modes are locked while connected, because Connected sets the device bit
        ' depth and frame size from them only when it connects.
        If (m_bConnected = True) Then
            MELRODOR5IIDLL.m_frmSetup.CheckBox1.Enabled = False
            MELRODOR5IIDLL.m_frmSetup.CheckBox2.Enabled = False
        Else
            MELRODOR5IIDLL.m_frmSetup.CheckBox1.Enabled = True
            MELRODOR5IIDLL.m_frmSetup.CheckBox2.Enabled = True
        End If

        ' Reloads the profile each time, so the form shows the stored values rather than edits
        ' left from an earlier showing.
        InitRegFromSystem()
        MELRODOR5IIDLL.m_frmSetup.ShowDialog()


        MELRODOR5IIDLL.m_frmSetup.CheckBox1.Enabled = False
        MELRODOR5IIDLL.m_frmSetup.CheckBox1.Enabled = False

    End Sub

    Public Sub StartExposure(ByVal Duration As Double, ByVal Light As Boolean) Implements ASCOM.Interface.ICamera.StartExposure
        Dim gainTmp As Integer

        Dim todoBX As Integer

        m_LastError = ""
        todoBX = m_iBinX

        'ensure there's no changes before changing anything
        If (Duration < 0) Then
            ' All parameter checks run before CheckConnected, so an invalid request is reported as
            ' such even when no device is open.
            GenEx("Invalid Duration", -2147220475)
        End If

        ' For example, a width of 1280 with StartX 1 fails, since 1281 exceeds the 1280 binned
        ' width.
        If (m_iNumX + m_iStartX > m_iCameraXSizeBinned) Then
            GenEx("Invalid X Frame", -2147220475)
        End If
        If (m_iNumY + m_iStartY > m_iCameraYSizeBinned) Then
            GenEx("Invalid Y Frame", -2147220475)

        End If

        CheckConnected()


        ' Recording the start time also makes ImageReady possible once the device goes idle.
        m_LastExposure = Format(Now, "yyyy-MM-ddTHH:mm:ss")
        m_dLastExposureDuration = Duration

        gainTmp = MELRODOR5IIDLL.m_frmSetup.gain.Value

        '
        ' set the width to be divisable by 4. With a bit offset
        '
        _width = m_iNumX * m_iBinX
        If (_width Mod 4) > 0 Then
            _width = _width + 4 - (_width Mod 4)
        End If
        _widthCorrect = _width - (m_iNumX * m_iBinX)

        ' Gain is sent only when the form value differs from the cached m_gain, which saves a
        ' device call on repeated exposures.
        If (m_gain <> gainTmp) Then
            MELRODOR5IIDLL.SetGain(gainTmp)
            m_gain = gainTmp
        End If

        ' Duration is in seconds and the device takes milliseconds: 2.5 s becomes 2500.
        MELRODOR5IIDLL.SetExposureTime(CInt(Duration * 1000))
        MELRODOR5IIDLL.SingleExposure()

        m_StartDump = CInt(Duration * 1000) + MELRODOR5IIDLL.timeGetTime

    End Sub

    ''' <summary>
    ''' This always throws, in line with CanStopExposure returning False; AbortExposure is the way
    ''' to end an exposure early.
    ''' </summary>
    Public Sub StopExposure() Implements ASCOM.Interface.ICamera.StopExposure
        Throw New ASCOM.PropertyNotImplementedException("StopExposure", True)

    End Sub


End Class
