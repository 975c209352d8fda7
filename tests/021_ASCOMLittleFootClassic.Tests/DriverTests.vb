Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports ASCOM.Interface
Imports ASCOM.LittleFootClassic
Imports Xunit

' The telescope and focuser drivers as a client creates them, sharing one port (COM21 = /dev/ttyUSB20) to the
' stand-in controller (bin/Devices.exe littlefoot), with the settings that the setup dialog keeps in the
' profile. The drivers keep their state in modules, one per process: each test starts from a fresh one.
' The hand box and the setup dialog are windows: run under a display (xvfb-run).
Public Class DriverTests
    Implements IDisposable

    ''' <summary>
    ''' The Profile entry of the telescope driver, under which these tests read and write every
    ''' setting.
    ''' </summary>
    Const Id As String = "ASCOM.LittleFootClassic.Telescope"
    ''' <summary>
    ''' The pty link that socat creates; the drivers reach it as COM21.
    ''' </summary>
    Const PortLink As String = "/dev/ttyUSB20"
    Private ReadOnly m_Root As String
    Private ReadOnly m_Settings As New ASCOM.Utilities.Profile
    ''' <summary>
    ''' Filled from the controller's error output on another thread, so every access takes SyncLock
    ''' on the list.
    ''' </summary>
    Private ReadOnly m_Log As New List(Of String)
    Private m_Device As Process

    Public Sub New()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "profile021tests")
        ' Deleting the folder makes each test start from an empty Profile.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", folder)
        ' Invariant culture makes decimal numbers written to and read from the Profile use a point
        ' in any locale.
        Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        m_Root = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries to the folder holding the solution file, the same way as
        ' the ELVERIX tests; the trim makes the first step move up.
        While Not File.Exists(Path.Combine(m_Root, "Robotics.slnx"))
            m_Root = Path.GetDirectoryName(m_Root.TrimEnd("/"c))
        End While
        ' The drivers' module state lives for the whole process, so each test replaces it and
        ' hides the hand box.
        ctrStatus = New ControllerStatus()
        ctrActiveFocuser = New ControllerFocuserActive()
        ctrFocuser = New ControllerFocus()
        ASCOMFocuserON = 0
        ShowFocuserHandbox(False)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        modSerial.Connected(DriverType.Focuser) = False
        modSerial.Connected(DriverType.Telescope) = False
        ShowFocuserHandbox(False)
        If m_Device IsNot Nothing Then
            ' WaitForExit ensures socat has ended before its link is deleted.
            m_Device.Kill()
            m_Device.WaitForExit()
        End If
        File.Delete(PortLink)
    End Sub

    ' controller: universal (basic firmware, port focuser) or photo (enhanced firmware, RoboFocuser).
    Private Sub StartDevice(ByVal controller As String)
        ' The settings are stored before the controller starts: port 21, and type "2" for photo or
        ' "1" for any other controller.
        Save("SetupComPort", "21", "SetupSelectControllerType", If(controller = "photo", "2", "1"))
        ' The old link is removed so the wait below sees only the link this socat creates.
        File.Delete(PortLink)
        ' socat makes a raw pty without echo, links it at PortLink and runs the controller program
        ' under mono on its other end.
        Dim info As New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & PortLink & " EXEC:""mono " & Path.Combine(m_Root, "bin/Devices.exe") & " littlefoot " & controller & """")
        info.UseShellExecute = False
        info.RedirectStandardError = True
        m_Device = Process.Start(info)
        ' e.Data is Nothing when the stream ends, so only real lines are logged.
        AddHandler m_Device.ErrorDataReceived, Sub(s, e)
                                                   SyncLock m_Log
                                                       If e.Data IsNot Nothing Then m_Log.Add(e.Data)
                                                   End SyncLock
                                               End Sub
        m_Device.BeginErrorReadLine()
        ' Waits up to 5 s for the link; if it never appears, the test goes on and its first
        ' connection fails.
        For i As Integer = 1 To 100
            If File.Exists(PortLink) Then Exit For
            Thread.Sleep(50)
        Next
    End Sub

    Private Sub Save(ByVal ParamArray keysAndValues As String())
        ' Takes the arguments as key/value pairs; an odd count fails with an index out of range on
        ' the last key.
        For i As Integer = 0 To keysAndValues.Length - 1 Step 2
            m_Settings.WriteValue(Id, keysAndValues(i), keysAndValues(i + 1))
        Next
    End Sub

    Private Function Setting(ByVal key As String) As String
        Return m_Settings.GetValue(Id, key)
    End Function

    ' The lines the controller logged for what it received ("<- :St+52*30"), once they are there.
    Private Function Received(ByVal text As String) As Boolean
        ' Polls for up to 40 × 50 ms, 2 s, because the controller logs a line only after it has
        ' read it.
        For i As Integer = 1 To 40
            SyncLock m_Log
                If m_Log.Any(Function(l) l.Contains(text)) Then Return True
            End SyncLock
            Thread.Sleep(50)
        Next
        Return False
    End Function

    Private Shared Sub Fails(ByVal code As String, ByVal action As Action)
        ' The driver errors this test expects carry their code at the end of the message.
        Assert.EndsWith("ErrorCode: " & code, Assert.ThrowsAny(Of Exception)(action).Message)
    End Sub

    Private Shared Function PumpUntil(ByVal condition As Func(Of Boolean), ByVal ms As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < ms
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(50)
        End While
        Return condition()
    End Function

    ' Plays the user in the setup dialog: each tick runs the next step, which returns False while its window
    ' is not there yet. Past a minute every window is closed, so that a test fails instead of hanging.
    Private Shared Function Script(ByVal ParamArray steps As Func(Of Boolean)()) As Windows.Forms.Timer
        ' The step at the head of the queue runs on each tick until it returns True, and only then
        ' does the next step get its turn.
        Dim queue As New Queue(Of Func(Of Boolean))(steps)
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                If sw.ElapsedMilliseconds > 60000 Then
                    ' The list is copied because closing forms changes OpenForms. BeginInvoke lets
                    ' each Close run after this tick returns.
                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                        If f.Modal Then f.BeginInvoke(Sub() f.Close())
                    Next
                End If
                ' Peek()() calls the head step itself; once all steps are done, later ticks only
                ' check the time limit.
                If queue.Count > 0 AndAlso queue.Peek()() Then queue.Dequeue()
            End Sub
        timer.Start()
        ' The caller disposes the timer with Using after the dialog returns, which stops further
        ' ticks.
        Return timer
    End Function

    Private Shared Function Dialog() As SetupDialogForm
        Dim f As SetupDialogForm = Application.OpenForms.OfType(Of SetupDialogForm)().FirstOrDefault()
        ' Returns Nothing until the dialog has been shown, so that steps simply retry on the next
        ' tick.
        Return If(f IsNot Nothing AndAlso f.Visible, f, Nothing)
    End Function

    ' A script's first step: Connect in the setup dialog once it shows.
    Private Shared Function ConnectsOnceShown() As Boolean
        Dim f As SetupDialogForm = Dialog()
        If f Is Nothing Then Return False
        ' Returns True at once, so this step leaves the queue; the connect runs afterwards through
        ' Click's BeginInvoke.
        Click(f.btnConnect)
        Return True
    End Function

    Private Shared Sub Click(ByVal button As Button)
        ' The click is queued on the form's thread, so its handler runs after the tick returns
        ' instead of inside it. The button must already be on a form, or FindForm gives Nothing.
        button.FindForm().BeginInvoke(Sub() button.PerformClick())
    End Sub

    <Fact>
    Public Sub RegistersBothDriversInTheProfile()
        Dim focusers As New ASCOM.Utilities.Profile With {.DeviceType = "Focuser"}
        ' Registering the telescope also registers the focuser, and unregistering it removes both.
        Telescope.RegisterASCOM(GetType(Telescope))
        ' The entry's default value, under the empty key, holds the description.
        Assert.Equal("LittleFootClassic", Setting(""))
        Assert.True(focusers.IsRegistered("ASCOM.LittleFootClassic.Focuser"))
        Telescope.UnregisterASCOM(GetType(Telescope))
        Assert.False(m_Settings.IsRegistered(Id))
        Assert.False(focusers.IsRegistered("ASCOM.LittleFootClassic.Focuser"))
    End Sub

    <Fact>
    Public Sub TelescopeAndFocuserShareOnePort()
        StartDevice("universal")
        Save("FocuserBacklash", "5")
        Dim scope As New Telescope()
        Dim focuser As New Focuser()
        Fails("414", Function() focuser.Position)
        scope.Connected = True
        Assert.True(scope.AtPark)                             ' the controller is not synced after power-up
        ' The focuser links while the telescope holds the port. After the telescope disconnects,
        ' the focuser still moves, so the port stays open while either driver uses it.
        focuser.Link = True
        scope.Connected = False
        focuser.Move(10)                                      ' relative, out: 15 steps, then 5 back
        ' The focuser starts at 1800. Moving out by 10 with backlash 5 first goes 15 steps, then 5
        ' back, so the position is 1800 + 10 = 1810.
        Assert.Equal(1810, focuser.Position)
        Assert.True(Received("port focuser at step 15"))
        Assert.True(Received("port focuser at step 10"))
        ' The position is also kept in the Profile.
        Assert.Equal("1810", Setting("FocuserPosition"))
        Fails("403", Sub() focuser.Move(1800))                ' past MaxStep with the backlash
        focuser.Link = False
        ' With both drivers released, the telescope reports not connected (413) and the focuser
        ' not linked (414).
        Fails("413", Function() scope.AtPark)
        Fails("414", Function() focuser.Position)
    End Sub

    <Fact>
    Public Sub StaysDisconnectedWhenThePortDoesNotOpen()
        ' Port 21 is stored, but no controller is started, so no link exists.
        Save("SetupComPort", "21")                            ' no controller there
        Dim scope As New Telescope()
        Dim focuser As New Focuser()
        ' The IOException from the port reaches the client, and Connected stays False.
        Assert.ThrowsAny(Of IOException)(Sub() scope.Connected = True)
        Assert.False(scope.Connected)
        Fails("413", Function() scope.AtPark)
        Assert.ThrowsAny(Of IOException)(Sub() focuser.Link = True)
        Fails("414", Function() focuser.Position)
    End Sub

    <Fact>
    Public Sub SlewsOnlyUnparkedTrackingAndSynced()
        StartDevice("photo")
        Dim scope As New Telescope()
        scope.Connected = True
        ' The slew is checked against each condition in turn: while parked it fails with 406,
        ' unparked but not tracking with 411, tracking but not synced with 407.
        Fails("406", Sub() scope.SlewToCoordinatesAsync(5, 20))
        scope.Unpark()
        Assert.False(scope.AtPark)
        Fails("411", Sub() scope.SlewToCoordinatesAsync(5, 20))
        scope.Tracking = True
        Fails("407", Sub() scope.SlewToCoordinatesAsync(5, 20))
        ' The sync sets the position exactly, so the values are compared to four decimals.
        scope.SyncToCoordinates(5, 20)
        Assert.Equal(5.0, scope.RightAscension, 4)
        Assert.Equal(20.0, scope.Declination, 4)
        scope.SlewToCoordinates(5.2, 22)
        Assert.Equal(5.2, scope.RightAscension, 3)
        Assert.Equal(22.0, scope.Declination, 4)
        Assert.InRange(scope.Altitude, -90.0, 90.0)
        Assert.InRange(scope.Azimuth, 0.0, 360.0)
        ' The asynchronous slew returns at once with Slewing True.
        scope.SlewToCoordinatesAsync(6, 40)
        Assert.True(scope.Slewing)
        Thread.Sleep(1500)
        scope.AbortSlew()
        Assert.False(scope.Slewing)
        ' Stopped after 1.5 s, the declination lies between the start at 22 and the target at 40.
        Assert.InRange(scope.Declination, 23.0, 39.0)        ' stopped on the way
        ' A right ascension of 25 hours is out of range (403).
        Fails("403", Sub() scope.SlewToCoordinatesAsync(25, 40))
        scope.Park()
        Assert.True(scope.AtPark)
        ' Pulse guiding while parked fails like a slew (406).
        Fails("406", Sub() scope.PulseGuide(GuideDirections.guideNorth, 100))
    End Sub

    <Fact>
    Public Sub FindsHomeAtTheParkPositionItSet()
        StartDevice("universal")
        Save("TelescopeParkPositionRightAscension", "3.5", "TelescopeParkPositionDeclination", "60.25")
        Dim scope As New Telescope()
        scope.Connected = True
        scope.Unpark()                                        ' syncs on the stored park position
        Assert.Equal(3.5, scope.RightAscension, 3)
        Assert.Equal(60.25, scope.Declination, 3)
        scope.Tracking = True
        scope.SlewToCoordinates(3.6, 61)
        ' SetPark stores the current position, 3.6 / 61, as the park position; FindHome later
        ' returns there and reports AtHome.
        scope.SetPark()
        scope.SlewToCoordinates(3.5, 60.5)
        scope.FindHome()
        Assert.True(scope.AtHome)
        Assert.Equal(3.6, scope.RightAscension, 2)
        Assert.Equal(61.0, scope.Declination, 3)
    End Sub

    <Fact>
    Public Sub KeepsSiteAndClockInTheController()
        StartDevice("photo")
        Dim scope As New Telescope()
        scope.Connected = True
        scope.SiteLatitude = 52.5
        scope.SiteLongitude = -13.4
        ' The latitude change must reach the photo controller, not stay in the driver.
        Assert.True(Received("<- :St+52*30"))
        Assert.Equal(52.5, scope.SiteLatitude)
        Assert.Equal(-13.4, scope.SiteLongitude, 6)
        scope.UTCDate = New Date(2026, 6, 1, 21, 30, 0)
        Assert.True(Received("<- >:SC06/01/2026"))
        ' Reading the clock back through the controller lands within 5 s of the time set.
        Assert.InRange(scope.UTCDate, New Date(2026, 6, 1, 21, 30, 0), New Date(2026, 6, 1, 21, 30, 5))
        Assert.InRange(scope.SiderealTime, 0.0, 24.0)
        Fails("403", Sub() scope.SiteLatitude = 91)
        Fails("403", Function() scope.SiteLatitude)
    End Sub

    <Fact>
    Public Sub KeepsSiteAndClockInTheProfile()
        StartDevice("universal")
        Dim scope As New Telescope()
        scope.Connected = True
        ' Without a photo controller, the site comes from the Profile, and here those are the
        ' defaults.
        Assert.Equal(16.12345, scope.SiteLatitude)            ' the defaults, in any culture
        Assert.Equal(48.98765, scope.SiteLongitude)
        scope.SiteLongitude = -70.5
        ' Written with the invariant culture set in the constructor.
        Assert.Equal("-70.5", Setting("TelescopeLongitude"))
        Dim clock As Date = Date.UtcNow.AddHours(-3)
        scope.UTCDate = clock
        ' The driver keeps the clock offset itself, so the value read back is within 2 s of the
        ' one set.
        Assert.InRange((scope.UTCDate - clock).TotalSeconds, -2.0, 2.0)
        Assert.InRange(scope.SiderealTime, 0.0, 24.0)
    End Sub

    <Fact>
    Public Sub TracksAtTheChosenRateAndSide()
        StartDevice("photo")
        Dim scope As New Telescope()
        scope.Connected = True
        scope.Unpark()
        ' One character of the controller's status reply, read as a number, changes with the rate:
        ' here tracking on reads 0, solar 1, lunar 2 and tracking off 255.
        Dim status As Func(Of String) = Function() scope.CommandString("#0:VX#")
        scope.Tracking = True
        Assert.Equal(0, Asc(status()(12)))
        scope.TrackingRate = DriveRates.driveSolar
        Assert.Equal(1, Asc(status()(12)))
        scope.Connected = False
        ' After reconnecting, the rate and tracking state are read back from the controller, not
        ' from the driver.
        scope.Connected = True                                ' read back from the controller
        Assert.Equal(DriveRates.driveSolar, scope.TrackingRate)
        Assert.True(scope.Tracking)
        scope.TrackingRate = DriveRates.driveLunar
        Assert.Equal(2, Asc(status()(12)))
        scope.Tracking = False
        Assert.Equal(255, Asc(status()(12)))
        ' Turning tracking back on resets the rate to sidereal, which is why lunar must be set
        ' again.
        scope.Tracking = True                                 ' sidereal again
        scope.TrackingRate = DriveRates.driveLunar
        Assert.Equal(2, Asc(status()(12)))
        scope.SideOfPier = PierSide.pierWest
        ' Bit 32 of another status character follows the side of pier: set for west, clear for
        ' east.
        Assert.Equal(32, Asc(status()(11)) And 32)
        scope.SideOfPier = PierSide.pierEast
        Assert.Equal(0, Asc(status()(11)) And 32)
        ' Three tracking rates are offered, and no axis rates.
        Assert.Equal(3, scope.TrackingRates.Count)
        Assert.Equal(0, scope.AxisRates(TelescopeAxes.axisPrimary).Count)
        scope.CommandBlind("#:Q#")
        Assert.True(Received("<- :Q"))
    End Sub

    <Fact>
    Public Sub PulseGuidesForTheGivenTime()
        StartDevice("photo")
        Dim scope As New Telescope()
        scope.Connected = True
        scope.Unpark()
        scope.Tracking = True
        scope.SyncToCoordinates(5, 20)
        scope.PulseGuide(GuideDirections.guideNorth, 2000)
        Assert.True(scope.IsPulseGuiding)
        ' A north pulse of 2 s at 7.5" a second gives 15", which is 15 / 3600 degrees; this shows
        ' right after the call starts.
        Assert.Equal(20 + 15 / 3600.0, scope.Declination, 5)   ' half the sidereal rate: 7.5" a second
        ' Waiting 2.1 s, just past the 2 s pulse, lets IsPulseGuiding turn False.
        Thread.Sleep(2100)
        Assert.False(scope.IsPulseGuiding)
        ' A zero or a 10 s duration is out of range (403).
        Fails("403", Sub() scope.PulseGuide(GuideDirections.guideEast, 0))
        Fails("403", Sub() scope.PulseGuide(GuideDirections.guideEast, 10000))
    End Sub

    <Fact>
    Public Sub RoboFocuserGoesToItsTargets()
        StartDevice("photo")
        ' Focuser type "False" selects the RoboFocuser, here in absolute mode.
        Save("SetupSelectFocuserType", "False", "RoboFocuserAbsolute", "True")
        Dim focuser As New Focuser()
        focuser.Link = True
        Assert.True(focuser.Absolute)
        Assert.Equal(3600, focuser.MaxStep)
        Assert.Equal(4.0, focuser.StepSize)
        Assert.Equal(1800, focuser.Position)
        ' In absolute mode, Move goes to the target position itself rather than by an offset.
        focuser.Move(1830)
        Assert.Equal(1830, focuser.Position)
        Assert.False(focuser.IsMoving)
        focuser.Move(1810)
        Assert.Equal(1810, focuser.Position)
        ' The controller received the last target, 1810.
        Assert.True(Received("FD001810"))
    End Sub

    <Fact>
    Public Sub SetupDialogConnectsAndSetsTheController()
        StartDevice("photo")
        Dim scope As New Telescope()
        Dim label As String = ""
        ' Script's timer runs the two steps while SetupDialog blocks in its modal loop; Using
        ' stops the timer after the dialog closes.
        Using Script(Function()
                         Dim f As SetupDialogForm = Dialog()
                         If f Is Nothing Then Return False
                         ' Index 20 is the 21st port in the list, which is stored below as "21".
                         f.cbxComPort.SelectedIndex = 20
                         f.rtnPhoto.Checked = True
                         Click(f.btnConnect)
                         Return True
                     End Function,
                     Function()
                         Dim f As SetupDialogForm = Dialog()
                         ' Set turns on only after the dialog has connected and loaded the
                         ' controller's values.
                         If Not f.btnSet.Enabled Then Return False             ' connected and loaded
                         ' Read while the dialog is open, since this text comes from the
                         ' controller.
                         label = f.Label1.Text
                         f.nudDegLatitude.Value = 52
                         f.nudMinLatitude.Value = 30
                         f.cbxRate8x.SelectedIndex = 6
                         f.btnRelaise2.PerformClick()
                         ' Set sends the changed settings and closes the dialog, which ends
                         ' SetupDialog.
                         Click(f.btnSet)
                         Return True
                     End Function)
            scope.SetupDialog()
        End Using
        Assert.Equal("+90*00:00", label)
        Assert.Equal("21", Setting("SetupComPort"))
        Assert.Equal("2", Setting("SetupSelectControllerType"))
        Assert.True(Received("<- :St+52*30"))
        Assert.True(Received("<- 6:Ss0"))
        Assert.True(Received("<- FP001211"))
        ' The dialog connected by itself and released the port when it closed.
        Assert.False(scope.Connected)                         ' as it was before the dialog
    End Sub

    <Fact>
    Public Sub SetupDialogKeepsAnUnchangedRoboFocuserMotor()
        StartDevice("photo")
        Save("SetupSelectFocuserType", "False")
        Dim duty As Decimal
        Using Script(AddressOf ConnectsOnceShown,
                     Function()
                         Dim f As SetupDialogForm = Dialog()
                         If Not f.btnSet.Enabled Then Return False             ' connected and loaded
                         ' The duty cycle the dialog shows was read from the controller.
                         duty = f.nudRoboDutyCycle.Value
                         Click(f.btnSet)
                         Return True
                     End Function)
            Call New Focuser().SetupDialog()
        End Using
        Assert.Equal(100D, duty)                              ' read from the controller
        Assert.True(Received("<- >-9595Y"))                   ' sent after the settings
        SyncLock m_Log
            ' Exactly one line starting with "<- FC" was logged, compared on its first 11
            ' characters, so the unchanged motor settings are not sent a second time.
            Assert.Equal({"<- FC000000"}, m_Log.Where(Function(l) l.StartsWith("<- FC")).Select(Function(l) l.Substring(0, 11)))
        End SyncLock
    End Sub

    <Fact>
    Public Sub SetupDialogCancelPutsTheSettingsBack()
        StartDevice("universal")
        ' These are the settings that Cancel must bring back.
        Save("SetupSelectControllerType", "3", "SetupUserHardware", "True", "SetupUserLXFormat", "False")
        Using Script(Function()
                         Dim f As SetupDialogForm = Dialog()
                         If f Is Nothing Then Return False
                         f.cbxComPort.SelectedIndex = 20
                         f.cbxUserFirmware.Checked = True
                         Click(f.btnConnect)
                         Return True
                     End Function,
                     Function()
                         Dim f As SetupDialogForm = Dialog()
                         If Not f.btnSet.Enabled Then Return False             ' connected and loaded
                         Click(f.btnCancel)
                         Return True
                     End Function)
            Call New Telescope().SetupDialog()
        End Using
        ' While the dialog was open, it connected with the changed settings.
        Assert.True(Received("<- 0:VX"))                      ' connected with the settings as changed
        ' After Cancel, the Profile again holds the stored values, not the ones changed in the
        ' dialog.
        Assert.Equal("False", Setting("SetupUserFirmware"))
        Assert.Equal("True", Setting("SetupUserHardware"))
        Assert.Equal("False", Setting("SetupUserLXFormat"))
    End Sub

    <Fact>
    Public Sub SetupDialogHandBoxLinksTheFocuser()
        StartDevice("universal")
        Dim position As String = "", linked As Boolean
        Using Script(AddressOf ConnectsOnceShown,
                     Function()
                         Dim f As SetupDialogForm = Dialog()
                         If Not f.btnSet.Enabled Then Return False             ' connected and loaded
                         ' Ticking the box shows the hand box and links the focuser while the
                         ' dialog is open.
                         f.cbxFocuserHandBox.Checked = True
                         position = FocuserHandBox.labCurrentPosition.Text
                         linked = FocuserHandBox.Visible And modFocuserFunction.Link
                         Click(f.btnSet)
                         Return True
                     End Function)
            Call New Telescope().SetupDialog()
        End Using
        Assert.True(linked)
        ' The hand box shows the position with five digits, so 1800 reads "01800".
        Assert.Equal("01800", position)
        Assert.Equal("True", Setting("SetupFocuserHandBox"))
        ' The focuser link is released once the dialog closes.
        Assert.False(modFocuserFunction.Link)
    End Sub

    <Fact>
    Public Sub HandBoxMovesZeroesAndStops()
        StartDevice("universal")
        ' With this setting stored, creating the Telescope shows the hand box at once.
        Save("SetupFocuserHandBox", "True")
        Dim scope As New Telescope()
        Assert.True(FocuserHandBox.Visible)
        scope.Connected = True
        FocuserHandBox.btnConnect.PerformClick()
        Assert.Equal("Disconnect", FocuserHandBox.btnConnect.Text)
        FocuserHandBox.hsbTargetPosition.Value = 5            ' relative: steps from here
        FocuserHandBox.btnMoveTarget.PerformClick()
        Assert.Equal("01805", FocuserHandBox.labCurrentPosition.Text)
        ' Zero resets only the displayed position; the controller's position stays where it was.
        FocuserHandBox.btnZero.PerformClick()
        Assert.Equal("00000", FocuserHandBox.labPosition.Text)
        FocuserHandBox.hsbTargetPosition.Value = 40
        Using Script(Function()
                         ' This step waits until the focuser has passed 1810; clicking again then
                         ' stops the move.
                         If ctrActiveFocuser.Position < 1810 Then Return False
                         FocuserHandBox.btnMoveTarget.PerformClick()   ' now "Stop Move to Target"
                         Return True
                     End Function)
            ' This click starts the move. The script can run only because this click's handler
            ' keeps the message loop running while the focuser moves.
            FocuserHandBox.btnMoveTarget.PerformClick()
        End Using
        Assert.InRange(ctrActiveFocuser.Position, 1810, 1830)
        Assert.Equal("Move to Target", FocuserHandBox.btnMoveTarget.Text)
        ' The telescope still reads through the port it shares with the focuser.
        Assert.Equal(90.0, scope.Declination)                ' the telescope still reads on the shared port
    End Sub
End Class
