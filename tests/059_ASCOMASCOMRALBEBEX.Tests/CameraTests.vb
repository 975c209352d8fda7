Imports System.IO
Imports System.Threading
Imports ASCOM
Imports ASCOM.ASCOM_RALBEBEX
Imports ASCOM.Interface
Imports Xunit

' The driver as a client creates it, registered in a Profile of its own, on the stand-in camera library
' (bin/libMELRODOR5IIDLL.so), whose 12-bit sensor value at (x, y) is ((x + 2y) mod 1024) + ms * gain / 10, plus 32
' on odd rows; 8-bit frames hold it divided by 16, 16-bit frames times 16, high byte first.
Public Class CameraTests
    Implements IDisposable

    Private Const Id As String = "ASCOM.ASCOM_RALBEBEX.Camera"
    ''' <summary>
    ''' The camera's Profile, read back to check what registration and the setup dialog wrote under
    ''' Id.
    ''' </summary>
    Private ReadOnly profile As New ASCOM.Helper.Profile With {.DeviceTypeV = "Camera"}
    Private ReadOnly cam As Camera

    ''' <summary>
    ''' Each test registers again and builds a new Camera; the Profile folder has a fixed name and
    ''' is not deleted between tests.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "profile059tests"))
        Camera.RegisterASCOM(GetType(Camera))
        cam = New Camera()
    End Sub

    ''' <summary>
    ''' Disconnects only: the registration and the Profile folder are kept.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        cam.Connected = False
    End Sub

    ''' <summary>
    ''' Example for (1279, 959) at 300 ms, gain 12: 3197 And 1023 = 125, plus 300 * 12 \ 10 = 360,
    ''' plus 32 on the odd row = 517, which an 8-bit frame holds as 517 \ 16 = 32.
    ''' </summary>
    Private Shared Function Level(x As Integer, y As Integer, ms As Integer, Optional gain As Integer = 12) As Integer
        Return ((x + 2 * y) And 1023) + ms * gain \ 10 + If(y Mod 2 = 1, 32, 0)
    End Function

    ''' <summary>
    ''' Starts a light frame and polls ImageReady every 50 ms for up to 5 s; if the image is still
    ''' not ready, ImageArray is read anyway.
    ''' </summary>
    Private Function Expose(seconds As Double) As Integer(,)
        cam.StartExposure(seconds, True)
        For i = 1 To 100
            If cam.ImageReady Then Exit For
            Thread.Sleep(50)
        Next
        Return CType(cam.ImageArray, Integer(,))
    End Function

    <Fact>
    Public Sub RegistersWithItsDefaults()
        Assert.Equal("CMOS RALBEBEX Camera", profile.GetValue(Id, ""))
        Assert.Equal("false", profile.GetValue(Id, "12BitMode"))
        Assert.Equal("12", profile.GetValue(Id, "Gain"))
        Camera.UnregisterASCOM(GetType(Camera))
        Assert.False(profile.IsRegistered(Id))
    End Sub

    <Fact>
    Public Sub ExposesAndReadsOutTheFrameAndSubframe()
        cam.Connected = True
        cam.StartExposure(0.3, True)
        ' Right after StartExposure the camera reports exposing and no image, before Expose starts
        ' the next frame.
        Assert.Equal(CameraStates.cameraExposing, cam.CameraState)
        Assert.False(cam.ImageReady)
        Dim img = Expose(0.3)
        Assert.Equal(0.3, cam.LastExposureDuration)
        ' The first index runs over x (1280 columns), the second over y (960 rows).
        Assert.Equal(1280, img.GetLength(0))
        Assert.Equal(960, img.GetLength(1))
        For Each xy In {({0, 0}), ({1, 0}), ({0, 1}), ({1279, 959})}
            Assert.Equal(Level(xy(0), xy(1), 300) \ 16, img(xy(0), xy(1)))
        Next
        cam.NumX = 64
        Assert.Equal(Level(0, 1, 200) \ 16, Expose(0.2)(0, 1))
        ' For the 200 × 100 frame at (100, 11), img(0, 0) is sensor (100, 11), (122 + 240 + 32) \
        ' 16 = 24, and img(199, 99) is sensor (299, 110).
        cam.StartX = 100
        cam.StartY = 11
        cam.NumX = 200
        cam.NumY = 100
        img = Expose(0.2)
        Assert.Equal(Level(100, 11, 200) \ 16, img(0, 0))
        Assert.Equal(Level(299, 110, 200) \ 16, img(199, 99))
        ' ImageArrayVariant holds the same values as ImageArray, boxed as objects.
        Dim pixels = CType(cam.ImageArrayVariant, Object(,))
        Assert.Equal(img(0, 0), CInt(pixels(0, 0)))
        Assert.Equal(img(199, 99), CInt(pixels(199, 99)))
    End Sub

    <Fact>
    Public Sub TwelveBitModeFromTheProfileReadsSixteenBitPixels()
        ' These Profile values are written before connecting, which is when the camera reads them.
        profile.WriteValue(Id, "12BitMode", "true", "")
        profile.WriteValue(Id, "Gain", "20", "")
        cam.Connected = True
        Assert.True(m_frmSetup.CheckBox1.Checked)
        ' In 12-bit mode pixels are 16-bit values, so the full scale is 65535.
        Assert.Equal(65535, cam.MaxADU)
        cam.StartX = 10
        cam.StartY = 5
        cam.NumX = 100
        cam.NumY = 50
        Dim img = Expose(0.2)
        ' ImageArray keeps only the high byte: Level(10, 5, 200, 20) = 15 + 400 + 32 = 447, times
        ' 16 = 7152, high byte 27, so 6912, while the variant array holds the full 7152.
        Assert.Equal((Level(10, 5, 200, 20) * 16 \ 256) * 256, img(0, 0))
        Dim pairs = CType(cam.ImageArrayVariant, Object(,))
        Assert.Equal(Level(10, 5, 200, 20) * 16, CInt(pairs(0, 0)))
        Assert.Equal(Level(109, 54, 200, 20) * 16, CInt(pairs(99, 49)))
        ' Moving the start back to the origin keeps the 100 × 50 size.
        cam.StartX = 0
        cam.StartY = 0
        Assert.Equal((Level(0, 1, 200, 20) * 16 \ 256) * 256, Expose(0.2)(0, 1))
    End Sub

    <Fact>
    Public Sub BinnedModeFromTheProfileHalvesTheSensor()
        profile.WriteValue(Id, "Bin2x2", "true", "")
        cam.Connected = True
        Assert.Equal(640, cam.CameraXSize)
        Assert.Equal(480, cam.CameraYSize)
        cam.NumX = 640
        cam.NumY = 480
        Dim img = Expose(0.2)
        ' Each binned pixel is the mean of four 8-bit sensor pixels, each divided by 16 before
        ' averaging; pixel (1, 1) covers sensor x and y 2 to 3.
        Assert.Equal((Level(2, 2, 200) \ 16 + Level(3, 2, 200) \ 16 + Level(2, 3, 200) \ 16 + Level(3, 3, 200) \ 16) \ 4, img(1, 1))
        Assert.Equal(img(1, 1), CInt(CType(cam.ImageArrayVariant, Object(,))(1, 1)))
        ' Binning is read from the Profile on connect, so the change needs a disconnect and a
        ' reconnect.
        cam.Connected = False
        profile.WriteValue(Id, "Bin2x2", "false", "")
        cam.Connected = True
        Assert.Equal(1280, cam.CameraXSize)
        Assert.Equal(960, cam.CameraYSize)
    End Sub

    <Fact>
    Public Sub RejectsBadSettingsAndReportsThem()
        Assert.Equal("Camera Not Connected", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(1, True)).Message)
        Assert.Equal("No Data Available", Assert.Throws(Of DriverException)(Function() cam.ImageArray).Message)
        Assert.Throws(Of DriverException)(Function() cam.LastExposureDuration)
        cam.Connected = True
        ' Binning 2 is refused when the camera is not binned; LastError returns the message once,
        ' and reading it a second time throws.
        Assert.Throws(Of DriverException)(Sub() cam.BinX = 2)
        Assert.Equal("Invalid Binning mode", cam.LastError)
        Assert.Throws(Of DriverException)(Function() cam.LastError)
        Assert.Equal("Invalid Duration", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(-1, True)).Message)
        cam.StartX = 1
        ' The frame is still full width, so a start of 1 runs past the 1280 columns.
        Assert.Equal("Invalid X Frame", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(1, True)).Message)
        cam.StartX = 0
        cam.StartY = 1
        Assert.Equal("Invalid Y Frame", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(1, True)).Message)
        ' ThrowsAny also accepts exceptions derived from PropertyNotImplementedException.
        Assert.ThrowsAny(Of PropertyNotImplementedException)(Sub() cam.StopExposure())
    End Sub

    <Fact>
    Public Sub AbortEndsTheExposureWithWhatWasExposed()
        cam.Connected = True
        cam.StartExposure(10, True)
        Thread.Sleep(400)
        ' Aborting after 0.4 s of a 10 s exposure makes the image ready at once, at a level
        ' between 400 ms and 1000 ms of exposure.
        cam.AbortExposure()
        Assert.True(cam.ImageReady)
        Assert.InRange(CType(cam.ImageArray, Integer(,))(0, 0), Level(0, 0, 400) \ 16, Level(0, 0, 1000) \ 16)
    End Sub

    <Fact>
    Public Sub DisconnectingClosesTheCamera()
        cam.Connected = True
        cam.StartExposure(10, True)
        ' Disconnecting during an exposure leaves the camera idle rather than exposing.
        cam.Connected = False
        Assert.Equal(CameraStates.cameraIdle, cam.CameraState)
    End Sub

    <Fact>
    Public Sub PulseGuidesForTheGivenTimeOrCancels()
        cam.Connected = True
        ' A 300 ms pulse is running right after the call and over by 400 ms.
        cam.PulseGuide(GuideDirections.guideEast, 300)
        Assert.True(cam.IsPulseGuiding)
        Thread.Sleep(400)
        Assert.False(cam.IsPulseGuiding)
        cam.PulseGuide(GuideDirections.guideNorth, 5000)
        ' A 0 ms pulse ends the 5 s pulse still running in the same direction.
        cam.PulseGuide(GuideDirections.guideNorth, 0)
        Assert.False(cam.IsPulseGuiding)
        Assert.Equal("Invalid GuidePulse Duration", Assert.Throws(Of DriverException)(Sub() cam.PulseGuide(GuideDirections.guideWest, -1)).Message)
    End Sub

    <Fact>
    Public Sub SetupDialogSavesItsOptionsOnOk()
        ' The timer fires inside SetupDialog's modal loop, fills in the form and presses OK, which
        ' lets SetupDialog return.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        Dim enabled As Boolean
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   enabled = m_frmSetup.CheckBox2.Enabled
                                   m_frmSetup.CheckBox2.Checked = True
                                   m_frmSetup.gain.Value = 40
                                   m_frmSetup.OK_Button.PerformClick()
                               End Sub
        timer.Start()
        cam.SetupDialog()
        Assert.True(enabled)
        Assert.Equal("true", profile.GetValue(Id, "Bin2x2"))
        Assert.Equal("40", profile.GetValue(Id, "Gain"))
        Assert.Equal("false", profile.GetValue(Id, "12BitMode"))
        ' Connecting afterwards applies the saved Bin2x2, halving the width to 640.
        cam.Connected = True
        Assert.Equal(640, cam.CameraXSize)
    End Sub
End Class
