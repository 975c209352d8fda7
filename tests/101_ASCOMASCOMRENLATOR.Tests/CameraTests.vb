Imports System.IO
Imports System.Threading
Imports ASCOM
Imports ASCOM.ASCOM_RENLATOR
Imports ASCOM.Interface
Imports Xunit

' The driver as a client creates it, on the stand-in camera library (bin/libMELRODOR5IIDLL.so), whose 12-bit sensor
' value at (x, y) is ((x + 2y) mod 1024) + ms * gain / 10 + 16 * black level (the driver sets 1), plus 32 on odd rows
' unless line removal is on; the driver's 8-bit frames hold it divided by 16.
Public Class CameraTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new class instance for each test, so each test gets its own Camera, which
    ''' Dispose disconnects.
    ''' </summary>
    Private ReadOnly cam As New Camera()

    Public Sub New()
        ' The dialog is one for the process: each test starts from its defaults.
        m_frmSetup.gain.Value = 50
        ' These settings live on the shared form and persist between tests, so each one is reset
        ' here.
        m_frmSetup.HFlip.Checked = False
        m_frmSetup.VFlip.Checked = False
        m_frmSetup.LineRemoval.Checked = False
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        cam.Connected = False
    End Sub

    Private Shared Function Level(x As Integer, y As Integer, ms As Integer, Optional gain As Integer = 50, Optional lines As Boolean = True) As Integer
        ' And 1023 is mod 1024 for these non-negative coordinates. The 16 is black level 1, and
        ' integer division by 16 gives the 8-bit value. For example, Level(0, 1, 300) = (2 + 1500
        ' + 16 + 32) \ 16 = 1550 \ 16 = 96.
        Return (((x + 2 * y) And 1023) + ms * gain \ 10 + 16 + If(lines And y Mod 2 = 1, 32, 0)) \ 16
    End Function

    Private Function Expose(seconds As Double) As Integer(,)
        ' Polls ImageReady for up to 5 s, then reads the image whether or not it became ready. The
        ' array is indexed (x, y).
        cam.StartExposure(seconds, True)
        For i = 1 To 100
            If cam.ImageReady Then Exit For
            Thread.Sleep(50)
        Next
        Return CType(cam.ImageArray, Integer(,))
    End Function

    <Fact>
    Public Sub RegistersWithTheProfile()
        ' The constructor does not set the profile location, so this test points it at a temp file
        ' before registering.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Path.GetTempPath(), "profile101tests"))
        Dim p As New ASCOM.Helper.Profile With {.DeviceTypeV = "Camera"}
        Camera.RegisterASCOM(GetType(Camera))
        Assert.Equal("CMOS RENLATOR Camera", p.GetValue("ASCOM.ASCOM_RENLATOR.Camera", ""))
        Camera.UnregisterASCOM(GetType(Camera))
        Assert.False(p.IsRegistered("ASCOM.ASCOM_RENLATOR.Camera"))
    End Sub

    <Fact>
    Public Sub ExposesAndReadsOutTheFrameAndSubframe()
        cam.Connected = True
        cam.StartExposure(0.3, True)
        ' Right after StartExposure the camera reports exposing and no image is ready.
        Assert.Equal(CameraStates.cameraExposing, cam.CameraState)
        Assert.False(cam.ImageReady)
        Dim img = Expose(0.3)
        Assert.Equal(0.3, cam.LastExposureDuration)
        ' The full frame is 1280 × 1024, with dimension 0 as x.
        Assert.Equal(1280, img.GetLength(0))
        Assert.Equal(1024, img.GetLength(1))
        For Each xy In {({0, 0}), ({1, 0}), ({0, 1}), ({1279, 1023})}
            Assert.Equal(Level(xy(0), xy(1), 300), img(xy(0), xy(1)))
        Next
        ' With StartX still 0, a 64-wide frame keeps pixel (0, 1) at the same sensor spot.
        cam.NumX = 64
        Assert.Equal(Level(0, 1, 200), Expose(0.2)(0, 1))
        Assert.Equal(Level(0, 1, 200), CInt(CType(cam.ImageArrayVariant, Object(,))(0, 1)))
        ' A 100 × 24 subframe at (1000, 1000) ends exactly at sensor column 1099 and row 1023.
        ' Array indices count from the subframe's corner.
        cam.StartX = 1000
        cam.StartY = 1000
        cam.NumX = 100
        cam.NumY = 24
        img = Expose(0.2)
        Assert.Equal(Level(1000, 1000, 200), img(0, 0))
        Assert.Equal(Level(1099, 1023, 200), img(99, 23))
        Assert.Equal(Level(1007, 1003, 200), CInt(CType(cam.ImageArrayVariant, Object(,))(7, 3)))
    End Sub

    <Fact>
    Public Sub DialogOptionsHoldForEachExposure()
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   m_frmSetup.HFlip.Checked = True
                                   m_frmSetup.LineRemoval.Checked = True
                                   m_frmSetup.gain.Value = 20
                                   m_frmSetup.OK_Button.PerformClick()
                               End Sub
        timer.Start()
        cam.SetupDialog()
        cam.Connected = True
        ' Two exposures in a row show that the dialog's settings apply to each frame, not just the
        ' first.
        For i = 1 To 2
            Dim img = Expose(0.2)
            ' With HFlip on, array column 0 holds sensor column 1279. With line removal on, odd
            ' rows get no extra 32.
            Assert.Equal(Level(1279, 1, 200, 20, False), img(0, 1))
            Assert.Equal(Level(0, 0, 200, 20, False), img(1279, 0))
        Next
        ' Changing the shared form directly, without reopening the dialog, still affects the next
        ' exposure. VFlip puts sensor row 1023 in array row 0.
        m_frmSetup.HFlip.Checked = False
        m_frmSetup.VFlip.Checked = True
        Assert.Equal(Level(3, 1023, 200, 20, False), Expose(0.2)(3, 0))
    End Sub

    <Fact>
    Public Sub RejectsBadSettingsAndReportsThem()
        ' Before connecting, guiding is refused and there is no image to read.
        Assert.Equal("Camera Not Connected", Assert.Throws(Of DriverException)(Sub() cam.PulseGuide(GuideDirections.guideNorth, 100)).Message)
        Assert.Equal("No Data Available", Assert.Throws(Of DriverException)(Function() cam.ImageArrayVariant).Message)
        Assert.Throws(Of DriverException)(Function() cam.LastExposureDuration)
        cam.Connected = True
        Assert.Throws(Of DriverException)(Sub() cam.BinX = 2)
        Assert.Equal("Invalid Binning mode", cam.LastError)
        ' Reading LastError returns the last message once. Reading it again throws, because
        ' nothing is stored any more.
        Assert.Throws(Of DriverException)(Function() cam.LastError)
        Assert.Equal("Invalid Duration", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(-1, True)).Message)
        ' An oversized frame is accepted when set and only rejected when the exposure starts. 1281
        ' exceeds the 1280-pixel width.
        cam.NumX = 1281
        Assert.Equal("Invalid X Frame", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(1, True)).Message)
        cam.NumX = 1280
        ' A full-height frame starting at row 1 would reach row 1024, past the sensor's last row.
        cam.StartY = 1
        Assert.Equal("Invalid Y Frame", Assert.Throws(Of DriverException)(Sub() cam.StartExposure(1, True)).Message)
        Assert.ThrowsAny(Of PropertyNotImplementedException)(Sub() cam.StopExposure())
    End Sub

    <Fact>
    Public Sub AbortEndsTheExposureWithWhatWasExposed()
        cam.Connected = True
        ' A 10 s exposure is aborted after about 400 ms. Allowing up to the 1000 ms level leaves
        ' slack for timing.
        cam.StartExposure(10, True)
        Thread.Sleep(400)
        cam.AbortExposure()
        Assert.True(cam.ImageReady)
        Assert.InRange(CType(cam.ImageArray, Integer(,))(0, 0), Level(0, 0, 400), Level(0, 0, 1000))
    End Sub

    <Fact>
    Public Sub PulseGuidesForTheGivenTimeOrCancels()
        cam.Connected = True
        ' A 300 ms pulse is still running at once and has finished after 400 ms.
        cam.PulseGuide(GuideDirections.guideSouth, 300)
        Assert.True(cam.IsPulseGuiding)
        Thread.Sleep(400)
        Assert.False(cam.IsPulseGuiding)
        cam.PulseGuide(GuideDirections.guideEast, 5000)
        ' A zero-length pulse in the same direction cancels the 5000 ms pulse in progress.
        cam.PulseGuide(GuideDirections.guideEast, 0)
        Assert.False(cam.IsPulseGuiding)
        Assert.Equal("Invalid GuidePulse Duration", Assert.Throws(Of DriverException)(Sub() cam.PulseGuide(GuideDirections.guideWest, -1)).Message)
    End Sub
End Class
