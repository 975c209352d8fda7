Imports System.IO
Imports System.Threading
Imports ASCOM
Imports ASCOM.ASCOM_SSHRPIAG
Imports ASCOM.Interface
Imports Xunit

' The driver as a client creates it, on the stand-in camera library (bin/libsshrpiag.so), whose sensor pixel
' (x, y) is ((x + 2y) mod 64) + exposure ms * gain% / 1000, the gain 50% until the setup dialog changes it.
Public Class CameraTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates this class anew for each test, so each test has its own driver; Dispose
    ''' disconnects it.
    ''' </summary>
    Private ReadOnly cam As New Camera()

    Public Sub Dispose() Implements IDisposable.Dispose
        cam.Connected = False
    End Sub

    Private Shared Function Level(x As Integer, y As Integer, ms As Integer, Optional gain As Integer = 50) As Integer
        ' And 63 equals mod 64 for non-negative sums, and \ truncates. For example, pixel (5, 0)
        ' at 500 ms and gain 80 gives 5 + 40000 \ 1000 = 45; at the default gain 50 it gives 5 +
        ' 25 = 30.
        Return ((x + 2 * y) And 63) + ms * gain \ 1000
    End Function

    Private Shared Function Binned(x As Integer, y As Integer, ms As Integer) As Integer
        ' The integer mean of the 2×2 block at twice the coordinates. For example, Binned(100, 50,
        ' 200) averages Level at (200,100), (201,100), (200,101) and (201,101): 26 + 27 + 28 + 29
        ' = 110, and 110 \ 4 = 27.
        Return (Level(2 * x, 2 * y, ms) + Level(2 * x + 1, 2 * y, ms) + Level(2 * x, 2 * y + 1, ms) + Level(2 * x + 1, 2 * y + 1, ms)) \ 4
    End Function

    Private Function Expose(seconds As Double) As Integer(,)
        cam.StartExposure(seconds, True)
        ' Polls up to 100 × 50 ms, about 5 s. If the image is still not ready, ImageArray is read
        ' anyway and its error ends the test.
        For i = 1 To 100
            If cam.ImageReady Then Exit For
            Thread.Sleep(50)
        Next
        Return CType(cam.ImageArray, Integer(,))
    End Function

    ' Closes the modal setup dialog from inside its own message loop, with the given gain.
    Private Sub SetupWithGain(gain As Integer, close As Action)
        ' A Forms timer ticks on the UI thread's message loop, so the tick runs while the modal
        ' dialog is open. Stopping it first makes the tick fire only once.
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   m_frmSetup.gain.Value = gain
                                   close()
                               End Sub
        timer.Start()
        ' Blocks in the dialog's modal loop until close, run by the tick, shuts the dialog.
        cam.SetupDialog()
    End Sub

    <Fact>
    Public Sub RegistersWithTheProfile()
        ' Points the Profile at a temporary folder so registration does not touch the machine's
        ' own Profile.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "profile009tests"))
        Dim p As New ASCOM.Helper.Profile With {.DeviceTypeV = "Camera"}
        Camera.RegisterASCOM(GetType(Camera))
        Assert.Equal("Orion StarShoot High Resolution PIAG Camera""", p.GetValue("ASCOM.ASCOM_SSHRPIAG.Camera", ""))
        Camera.UnregisterASCOM(GetType(Camera))
        Assert.False(p.IsRegistered("ASCOM.ASCOM_SSHRPIAG.Camera"))
    End Sub

    <Fact>
    Public Sub ConnectsAndDisconnects()
        ' Exposing before Connected fails with this message.
        Assert.Equal("Camera Not Connected", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(1, True)).Message)
        cam.Connected = True
        Assert.True(cam.Connected)
        cam.Connected = False
        Assert.False(cam.Connected)
        Assert.Throws(Of DriverException)(Sub() cam.PulseGuide(GuideDirections.guideNorth, 100))
    End Sub

    <Fact>
    Public Sub ExposesAndReadsOutTheFullFrame()
        cam.Connected = True
        cam.StartExposure(0.4, True)
        Assert.Equal(CameraStates.cameraExposing, cam.CameraState)
        Assert.False(cam.ImageReady)
        Thread.Sleep(600)
        Assert.True(cam.ImageReady)
        ' LastExposureDuration reports the requested duration, not a measured one.
        Assert.Equal(0.4, cam.LastExposureDuration)
        Dim img = CType(cam.ImageArray, Integer(,))
        ' At binning 1 the image is the whole 2048 × 1536 sensor, indexed (x, y).
        Assert.Equal(2048, img.GetLength(0))
        Assert.Equal(1536, img.GetLength(1))
        Dim img2 = CType(cam.ImageArrayVariant, Integer(,))
        ' Corner and interior pixels are checked in both arrays. For example, (37, 900) at 400 ms
        ' gives (37 + 1800) And 63 = 45, plus 20, for 65.
        For Each xy In {({0, 0}), ({1, 0}), ({0, 1}), ({37, 900}), ({2047, 1535})}
            Assert.Equal(Level(xy(0), xy(1), 400), img(xy(0), xy(1)))
            Assert.Equal(Level(xy(0), xy(1), 400), img2(xy(0), xy(1)))
        Next
    End Sub

    <Fact>
    Public Sub BinsAndCropsTheSubframe()
        cam.Connected = True
        ' Only BinY is set, yet BinX reads 2, so the two bin factors move together.
        cam.BinY = 2
        Assert.Equal(2S, cam.BinX)
        ' Start and size count binned pixels: image (0, 0) is binned pixel (100, 50), the 2×2
        ' block at sensor (200, 100), and image (299, 199) is binned pixel (399, 249).
        cam.StartX = 100
        cam.StartY = 50
        cam.NumX = 300
        cam.NumY = 200
        Dim img = Expose(0.2)
        Assert.Equal(300, img.GetLength(0))
        Assert.Equal(200, img.GetLength(1))
        Assert.Equal(Binned(100, 50, 200), img(0, 0))
        Assert.Equal(Binned(101, 50, 200), img(1, 0))
        Assert.Equal(Binned(399, 249, 200), img(299, 199))
        Assert.Equal(Binned(107, 53, 200), CType(cam.ImageArrayVariant, Integer(,))(7, 3))
    End Sub

    <Fact>
    Public Sub RejectsBadSettingsAndReportsThem()
        Assert.Equal("No Data Available", Assert.Throws(Of DriverException)(Function() cam.ImageArray).Message)
        Assert.Throws(Of DriverException)(Function() cam.LastExposureDuration)
        cam.Connected = True
        ' An invalid bin is rejected and leaves binning at 1. The error is kept in LastError,
        ' which can be read once; the second read throws.
        Assert.Throws(Of DriverException)(Sub() cam.BinX = 3)
        Assert.Equal(1S, cam.BinY)
        Assert.Equal("Invalid Binning mode", cam.LastError)
        Assert.Throws(Of DriverException)(Function() cam.LastError)
        cam.BinX = 2
        ' At bin 2, 1024 binned columns fill the 2048-pixel width, so StartX 1 runs past the edge.
        cam.NumX = 1024
        cam.StartX = 1
        Assert.Equal("Invalid X Frame", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(1, True)).Message)
        cam.StartX = 0
        ' At bin 2, 769 rows would need 1538 sensor rows, two more than the 1536 there are.
        cam.NumY = 769
        Assert.Equal("Invalid Y Frame", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(1, True)).Message)
        Assert.Equal("Invalid Duration", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(-1, True)).Message)
        Assert.ThrowsAny(Of PropertyNotImplementedException)(Function() cam.CCDTemperature)
    End Sub

    <Fact>
    Public Sub AbortAndStopEndTheExposureWithWhatWasExposed()
        cam.Connected = True
        cam.StartExposure(10, True)
        Thread.Sleep(400)
        cam.AbortExposure()
        Assert.True(cam.ImageReady)
        Assert.Equal(CameraStates.cameraIdle, cam.CameraState)
        ' After about 400 ms of the 10 s exposure, pixel (0, 0) is near 400 × 50 \ 1000 = 20; the
        ' range allows for timing.
        Assert.InRange(CType(cam.ImageArray, Integer(,))(0, 0), 15, 100)
        cam.StartExposure(10, True)
        cam.StopExposure()
        Assert.True(cam.ImageReady)
    End Sub

    <Fact>
    Public Sub PulseGuidesForTheGivenTime()
        cam.Connected = True
        cam.PulseGuide(GuideDirections.guideEast, 300)
        ' IsPulseGuiding is True as soon as the call returns and False once the 300 ms have
        ' passed.
        Assert.True(cam.IsPulseGuiding)
        Thread.Sleep(400)
        Assert.False(cam.IsPulseGuiding)
        cam.PulseGuide(GuideDirections.guideSouth, 300)
        Assert.True(cam.IsPulseGuiding)
        Assert.Equal("Invalid GuidePulse Duration", Assert.Throws(Of DriverException)(Sub() cam.PulseGuide(GuideDirections.guideWest, -1)).Message)
    End Sub

    <Fact>
    Public Sub SetupDialogSetsTheGainHoweverItCloses()
        cam.Connected = True
        SetupWithGain(80, Sub() m_frmSetup.OK_Button.PerformClick())
        ' OK with gain 80: pixel (5, 0) at 500 ms is 45.
        Assert.Equal(Level(5, 0, 500, 80), Expose(0.5)(5, 0))
        SetupWithGain(50, Sub() m_frmSetup.Close())
        ' The dialog was closed without OK, yet the gain 50 still applies, so a reading of 30
        ' rather than 45 shows that any way of closing applies the gain.
        Assert.Equal(Level(5, 0, 500), Expose(0.5)(5, 0))
        Assert.Equal("Driver Version=1.0.0.0", m_frmSetup.Label2.Text)
    End Sub
End Class
