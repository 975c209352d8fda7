Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Threading
Imports System.Windows.Forms
Imports ASCOM
Imports ASCOM.Interface
Imports ASCOM.Pulsar
Imports Xunit

' The driver as a client creates it, talking over a pseudo-terminal (COM 28 = /dev/ttyUSB27) to the stand-in
' controller (bin/Devices.exe pulsar), with the settings that the setup dialog keeps in the profile.
' Connecting opens the driver's status and TheSky windows: run under a display (xvfb-run).
Public Class TelescopeTests
    Implements IDisposable

    Const Id As String = "ASCOM.Pulsar.Telescope"
    ''' <summary>
    ''' The path the driver opens as COM 28; StartDevice links it to the controller process.
    ''' </summary>
    Const PortLink As String = "/dev/ttyUSB27"
    ''' <summary>
    ''' Found by walking up from the test binaries to the folder holding Robotics.slnx; used to
    ''' locate bin/Devices.exe.
    ''' </summary>
    Private ReadOnly m_Root As String
    Private ReadOnly m_Settings As New ASCOM.Utilities.Profile
    Private m_Device As Process
    Private ReadOnly m_Scope As Telescope

    Public Sub New()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "profile066tests")
        ' Deleted first, so each test starts with an empty Profile.
        If Directory.Exists(folder) Then Directory.Delete(folder, True)
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", folder)
        m_Root = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(m_Root, "Robotics.slnx"))
            ' BaseDirectory ends with "/", and GetDirectoryName of such a path returns that same
            ' directory, so the slash is trimmed to move up a level.
            m_Root = Path.GetDirectoryName(m_Root.TrimEnd("/"c))
        End While
        ' The controller must run and the settings must be saved before the Telescope is created
        ' and connected.
        StartDevice("")
        Save("COM Port", "28", "PollingRate", "Fast", "SettleTime", "0", "AutoUnPark", "False")
        m_Scope = New Telescope()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The driver is disconnected while the controller still answers; only then is the process
        ' killed and its link removed.
        m_Scope.Connected = False
        m_Device.Kill()
        m_Device.WaitForExit()
        File.Delete(PortLink)
    End Sub

    ' clockDate: the date the controller's clock starts at (" MM/DD/YY"), "" for today.
    Private Sub StartDevice(ByVal clockDate As String)
        ' A stale link is removed so the wait below sees only the new one.
        File.Delete(PortLink)
        ' clockDate is appended right after "pulsar" with no separator, so a date must begin with
        ' a space, as " 12/31/19" does.
        Dim info As New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & PortLink & " EXEC:""mono " & Path.Combine(m_Root, "bin/Devices.exe") & " pulsar" & clockDate & """")
        info.UseShellExecute = False
        info.RedirectStandardError = True
        m_Device = Process.Start(info)
        ' Standard error is redirected and drained asynchronously so that a full pipe cannot block
        ' the controller.
        m_Device.BeginErrorReadLine()
        ' Waits up to 100 × 50 ms = 5 s for the link to appear.
        For i As Integer = 1 To 100
            If File.Exists(PortLink) Then Exit For
            Thread.Sleep(50)
        Next
    End Sub

    Private Sub Save(ByVal ParamArray keysAndValues As String())
        ' Takes key and value pairs; an odd count makes the last index run past the array.
        For i As Integer = 0 To keysAndValues.Length - 1 Step 2
            m_Settings.WriteValue(Id, keysAndValues(i), keysAndValues(i + 1))
        Next
    End Sub

    Private Function Setting(ByVal key As String) As String
        Return m_Settings.GetValue(Id, key)
    End Function

    Private Shared Function Find(Of T As Form)() As T
        ' Nothing when no form of that type is open.
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
    End Function

    ' Lets the driver's windows run (their timers) until the condition holds or the time is up.
    Private Shared Function PumpUntil(ByVal condition As Func(Of Boolean), ByVal ms As Integer) As Boolean
        Dim sw As Stopwatch = Stopwatch.StartNew()
        ' The condition is checked after each DoEvents, and once more after the timeout, so a
        ' state reached at the last moment still counts.
        While sw.ElapsedMilliseconds < ms
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(50)
        End While
        Return condition()
    End Function

    ' Plays the user in modal windows: each tick answers an open message box with its first button (Yes/OK),
    ' else runs the next step, which returns False while its window is not there yet. Past a minute every
    ' window is closed, so that a test fails instead of hanging.
    Private Shared Function Script(ByVal ParamArray steps As Func(Of Boolean)()) As Windows.Forms.Timer
        ' With no answers queued, every message box gets Yes.
        Return Script(New DialogResult() {}, steps)
    End Function

    ' As above, but the message boxes get the given answers in turn (Yes once they are used up).
    Private Shared Function Script(ByVal answers As DialogResult(), ByVal ParamArray steps As Func(Of Boolean)()) As Windows.Forms.Timer
        ' Steps run in order; a step is removed only when it returns True, so it is tried again on
        ' each 300 ms tick until its window is up.
        Dim queue As New Queue(Of Func(Of Boolean))(steps)
        Dim replies As New Queue(Of DialogResult)(answers)
        ' Remembers the box already answered, so a box that is still closing on the next tick does
        ' not take a second reply from the queue.
        Dim answered As Form = Nothing
        Dim sw As Stopwatch = Stopwatch.StartNew()
        Dim timer As New Windows.Forms.Timer With {.Interval = 300}
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    ' After 60 s, every open form is closed through BeginInvoke, which ends the
                    ' nested modal loops.
                    If sw.ElapsedMilliseconds > 60000 Then f.BeginInvoke(Sub() f.Close())
                    If f.GetType().Name = "MessageBoxForm" Then
                        If f IsNot answered Then
                            answered = f
                            Dim reply As DialogResult = If(replies.Count > 0, replies.Dequeue(), DialogResult.Yes)
                            ' Setting DialogResult on the modal box closes it; BeginInvoke makes
                            ' that happen after the tick returns.
                            f.BeginInvoke(Sub() f.DialogResult = reply)
                        End If
                        ' While a box is open, no step runs on that tick.
                        Return
                    End If
                Next
                If queue.Count > 0 AndAlso queue.Peek()() Then queue.Dequeue()
            End Sub
        timer.Start()
        ' The caller disposes the timer with Using, which stops it.
        Return timer
    End Function

    Private Shared Sub Click(ByVal button As Button)
        ' Posted, so the click runs after the tick handler returns; a click that opens a modal
        ' window would otherwise block the tick inside it.
        button.FindForm().BeginInvoke(Sub() button.PerformClick())
    End Sub

    <Fact>
    Public Sub RegistersAndUnregistersInTheProfile()
        Telescope.RegisterASCOM(GetType(Telescope))
        ' The value under the empty key holds the description.
        Assert.Equal("Pulsar Telescope", Setting(""))
        Telescope.UnregisterASCOM(GetType(Telescope))
        Assert.False(m_Settings.IsRegistered(Id))
    End Sub

    <Fact>
    Public Sub SetupDialogSavesTheSettings()
        ' The Script starts before SetupDialog, whose modal loop then runs the timer's ticks.
        Using Script(Function()
                         Dim f As SetupDialogForm = Find(Of SetupDialogForm)()
                         If f Is Nothing OrElse Not f.Visible Then Return False
                         ' List index 4 is saved as COM Port "5".
                         f.lbPort.SelectedIndex = 4
                         f.cmbTrackingRate.Text = "Lunar Rate"
                         f.cmbPollingRate.Text = "Slow"
                         f.chUpdateTime.Checked = False
                         Click(f.cmdOK)
                         Return True
                     End Function)
            m_Scope.SetupDialog()
        End Using
        Assert.Equal("5", Setting("COM Port"))
        Assert.Equal("Lunar Rate", Setting("TrackingRate"))
        Assert.Equal("Slow", Setting("PollingRate"))
        Assert.Equal("False", Setting("UpdateTime"))
        Assert.Equal("0", Setting("SettleTime"))          ' loaded and saved back as it was
        Assert.Equal("Do Nothing", Setting("AutomatedTracking"))
    End Sub

    <Fact>
    Public Sub AdvancedSetupReadsAndWritesTheController()
        Dim adv As FormAdvanced = Nothing
        Dim read As String = "", written As String = "", site As Double
        ' Six steps run in turn: open Advanced, read the controller, change the tracking current,
        ' change the site, then cancel both windows.
        Using Script(Function()
                         Dim f As SetupDialogForm = Find(Of SetupDialogForm)()
                         If f Is Nothing OrElse Not f.Visible Then Return False
                         Click(f.btnAdvanced)
                         Return True
                     End Function,
                     Function()
                         adv = Find(Of FormAdvanced)()
                         If adv Is Nothing OrElse Not adv.Visible Then Return False
                         Click(adv.btnControllersCurrentSettings)
                         Return True
                     End Function,
                     Function()
                         ' Waits until the reduction field shows "0720", the sign that the
                         ' controller's settings have arrived.
                         If adv.txtReduction.Text <> "0720" Then Return False
                         read = adv.cmbMountType.Text & " " & adv.cmbGotoCurrent.Text & " " & adv.cmbBacklashMin.Text & ":" & adv.cmbBackLashSeconds.Text & " " & adv.lblNS.Text & adv.lblEastWest.Text
                         adv.cmbTrackingCurrent.Text = "0900"
                         Click(adv.btnUpdateController)
                         Return True
                     End Function,
                     Function()
                         ' Waits until the Profile holds the new value, then takes what the
                         ' controller now reports for YGt through clsD.
                         If Setting("TrackingCurrent") <> "0900" Then Return False
                         written = clsD.CommandString("YGt")
                         adv.cmbLat1.Text = "-33"
                         adv.txtLat2.Text = "50"
                         Click(adv.btnUpdateSiteInformation)
                         Return True
                     End Function,
                     Function()
                         ' The latitude is read back from clsD after the site update and compared
                         ' with -33.5 below.
                         site = clsD.SiteLatitude
                         Click(adv.btnCancel)
                         Return True
                     End Function,
                     Function()
                         Dim f As SetupDialogForm = Find(Of SetupDialogForm)()
                         ' Waits until FormAdvanced is gone and the setup dialog is enabled again
                         ' before cancelling it.
                         If Find(Of FormAdvanced)() IsNot Nothing OrElse Not f.Enabled Then Return False
                         Click(f.cmdCancel)
                         Return True
                     End Function)
            m_Scope.SetupDialog()
        End Using
        ' The read string joins mount type, goto rate, backlash minutes:seconds and the two
        ' hemisphere labels.
        Assert.Equal("GEM 1200 2:30 NW", read)
        Assert.Equal("0900,0900", written)
        Assert.Equal(-33.5, site, 6)
        Assert.Equal("S", adv.lblNS.Text)
        Assert.Null(clsD)                                 ' disconnected when the form closed
    End Sub

    <Fact>
    Public Sub ConnectsReadsTheMountAndDisconnects()
        m_Scope.Connected = True
        Assert.True(m_Scope.Connected)
        ' RA 2 h and Dec 30° are the controller's starting position, which later tests rely on.
        Assert.Equal(2.0, m_Scope.RightAscension)
        Assert.Equal(30.0, m_Scope.Declination)
        Assert.Equal(8, m_Scope.CommandString("GR").Length)  ' switched to the long format
        Assert.Equal(51.4667, m_Scope.SiteLatitude, 4)
        Assert.Equal(-0.1167, m_Scope.SiteLongitude, 4)      ' the controller counts west positive
        Assert.InRange(m_Scope.Altitude, -90.0, 90.0)
        Assert.InRange(m_Scope.Azimuth, 0.0, 360.0)
        Assert.InRange(m_Scope.SiderealTime, 0.0, 24.0)
        Assert.Equal(AlignmentModes.algGermanPolar, m_Scope.AlignmentMode)
        Assert.False(m_Scope.AtPark)
        Assert.False(m_Scope.Slewing)
        Assert.True(m_Scope.Tracking)
        ' The site latitude is refused as a setting.
        Assert.Throws(Of PropertyNotImplementedException)(Sub() m_Scope.SiteLatitude = 10)
        m_Scope.Connected = False
        Assert.False(m_Scope.Connected)
        ' After a disconnect, AlignmentMode throws.
        Assert.Throws(Of DriverException)(Function() m_Scope.AlignmentMode)
    End Sub

    <Fact>
    Public Sub RefusesAPortWithNoController()
        ' No controller is linked at COM 30.
        Save("COM Port", "30")
        Assert.ThrowsAny(Of Exception)(Sub() m_Scope.Connected = True)
        Assert.False(m_Scope.Connected)
        ' A failed connect leaves no status window open.
        Assert.Null(Find(Of FormStatus)())
    End Sub

    <Fact>
    Public Sub ThrottlesPositionReadsByThePollingRate()
        ' At the Slow polling rate, RightAscension returns the value read within the last 3 s.
        Save("PollingRate", "Slow")
        m_Scope.Connected = True
        Assert.Equal(2.0, m_Scope.RightAscension)
        m_Scope.SyncToCoordinates(4, 50)
        Assert.Equal(2.0, m_Scope.RightAscension)            ' within 3 s: the value read before
        Thread.Sleep(3000)
        Assert.Equal(4.0, m_Scope.RightAscension)
    End Sub

    <Fact>
    Public Sub SlewsToTargetSyncsAndAborts()
        m_Scope.Connected = True
        m_Scope.SlewToCoordinates(3, 45)
        ' 600 ms is enough for this slew to finish, and SlewToCoordinates waits for it.
        Thread.Sleep(600)
        Assert.Equal(3.0, m_Scope.RightAscension, 4)
        Assert.Equal(45.0, m_Scope.Declination, 4)
        Assert.Equal(3.0, m_Scope.TargetRightAscension)
        m_Scope.SyncToCoordinates(3.25, 46)
        Thread.Sleep(600)
        Assert.Equal(3.25, m_Scope.RightAscension, 4)
        ' Starts at Dec 46 after the sync and heads for 70; the abort after 800 ms stops it part
        ' way.
        m_Scope.SlewToCoordinatesAsync(5, 70)
        Assert.True(m_Scope.Slewing)
        Thread.Sleep(800)
        m_Scope.AbortSlew()
        Thread.Sleep(600)
        Assert.False(m_Scope.Slewing)
        Assert.InRange(m_Scope.Declination, 46.5, 69.5)      ' stopped on the way
    End Sub

    <Fact>
    Public Sub RefusesBadTargets()
        m_Scope.Connected = True
        Assert.Throws(Of PropertyNotImplementedException)(Sub() m_Scope.TargetRightAscension = 24)
        Assert.Throws(Of PropertyNotImplementedException)(Sub() m_Scope.TargetDeclination = -91)
        Assert.Throws(Of PropertyNotImplementedException)(Function() m_Scope.TargetRightAscension)
        ' Twelve hours from the meridian and far south: below the horizon, so the controller refuses the goto.
        Dim ex As DriverException = Assert.Throws(Of DriverException)(Sub() m_Scope.SlewToCoordinatesAsync((m_Scope.SiderealTime + 12) Mod 24, -60))
        Assert.Contains("below horizon", ex.Message)
        Assert.False(m_Scope.Slewing)
    End Sub

    <Fact>
    Public Sub ParksAndUnparks()
        m_Scope.Connected = True
        ' Park writes IsParked to the Profile and stops tracking.
        m_Scope.Park()
        Assert.True(m_Scope.AtPark)
        Assert.False(m_Scope.Tracking)
        Assert.Equal("0,0", m_Scope.CommandString("YGS"))
        Assert.Equal("True", Setting("IsParked"))
        ' A slew is refused while parked.
        Assert.Throws(Of DriverException)(Sub() m_Scope.SlewToCoordinatesAsync(3, 40))
        Assert.Throws(Of MethodNotImplementedException)(Sub() m_Scope.SetPark())
        m_Scope.Unpark()
        Assert.False(m_Scope.AtPark)
        Assert.Equal("0", m_Scope.CommandString("YGk"))
    End Sub

    <Fact>
    Public Sub ParkFailsWhenTheControllerRefusesIt()
        m_Scope.Connected = True
        m_Scope.CommandBlind("YPR")                           ' a PEC recording: the handset is on its menu
        ' Not showing RA/DEC: Ignore (park anyway), then OK to the notice.
        Using Script(New DialogResult() {DialogResult.Ignore, DialogResult.OK})
            ' Park still throws even after Ignore was answered.
            Assert.Throws(Of DriverException)(Sub() m_Scope.Park())
        End Using
        Assert.False(m_Scope.AtPark)
        Assert.Equal("False", Setting("IsParked"))
        Assert.Equal(30.0, m_Scope.Declination)               ' the mount did not move
    End Sub

    <Fact>
    Public Sub ParkOffersTheRetryWhenTheDisplayIsNotRead()
        ' A controller that can park and is not parked, but gives no answer to the display read: the
        ' driver's port is one end of a pseudo-terminal pair, and the test answers at the other.
        File.Delete("/tmp/ttyPulsar066") : File.Delete("/tmp/ttyPulsar066ctl")
        ' A second pseudo-terminal pair, so the test plays the controller at one end while
        ' m_Serial is pointed at the other.
        Dim pair As Process = Process.Start("socat", "pty,raw,echo=0,link=/tmp/ttyPulsar066 pty,raw,echo=0,link=/tmp/ttyPulsar066ctl")
        Dim controller As New ASCOM.Utilities.Serial With {.PortName = "/tmp/ttyPulsar066ctl"}
        Dim displayReads As Integer = 0, done As Boolean = False
        Try
            For i As Integer = 1 To 100
                ' Waits up to 5 s for both links.
                If File.Exists("/tmp/ttyPulsar066") AndAlso File.Exists("/tmp/ttyPulsar066ctl") Then Exit For
                Thread.Sleep(50)
            Next
            controller.Connected = True
            m_Serial.PortName = "/tmp/ttyPulsar066"
            m_Serial.Connected = True
            Dim answering As New Thread(
                Sub()
                    Try
                        ' Answers two queries and counts the third. A TimeoutException only
                        ' repeats the read; any other exception ends the thread.
                        Do Until done
                            Try
                                Select Case controller.ReceiveTerminated("#")
                                    Case ":YGh#" : controller.Transmit("1#")
                                    Case ":YGk#" : controller.Transmit("0#")
                                    Case ":YGd#" : displayReads += 1
                                End Select
                            Catch ex As TimeoutException
                            End Try
                        Loop
                    Catch ex As Exception
                    End Try
                End Sub)
            ' A background thread, so it cannot keep the test process alive.
            answering.IsBackground = True
            answering.Start()
            ' The display check fails: Retry reads it once more, then Abort.
            Using Script(New DialogResult() {DialogResult.Retry, DialogResult.Abort})
                Assert.Throws(Of MethodNotImplementedException)(Sub() m_Scope.Park())
            End Using
            ' Two display reads: the first one, plus one for Retry.
            Assert.Equal(2, displayReads)
            Assert.False(m_Scope.AtPark)
        Finally
            ' done is set first so the thread stops looping before both ports close under it.
            done = True
            m_Serial.Connected = False
            controller.Connected = False
            pair.Kill()
            pair.WaitForExit()
            File.Delete("/tmp/ttyPulsar066") : File.Delete("/tmp/ttyPulsar066ctl")
        End Try
    End Sub

    <Fact>
    Public Sub UnparksOnConnectOnlyWhenSetTo()
        m_Scope.Connected = True
        m_Scope.CommandString("YH")
        ' Waits up to 10 s for the controller's YGk reply to become "1"; reconnecting with
        ' AutoUnPark off must then report AtPark.
        PumpUntil(Function() m_Scope.CommandString("YGk") = "1", 10000)
        m_Scope.Connected = False
        m_Scope.Connected = True
        Assert.True(m_Scope.AtPark)                           ' AutoUnPark off: read from the controller
        m_Scope.Connected = False
        ' With AutoUnPark on, connecting unparks the mount, and YGk reads "0" again.
        Save("AutoUnPark", "True")
        m_Scope.Connected = True
        Assert.False(m_Scope.AtPark)
        Assert.Equal("0", m_Scope.CommandString("YGk"))
    End Sub

    <Fact>
    Public Sub TracksAtTheSetRate()
        Save("TrackingRate", "Solar Rate", "AutomatedTracking", "Stop Tracking on Disconnect")
        m_Scope.Connected = True
        Assert.Equal(DriveRates.driveSolar, m_Scope.TrackingRate)
        ' Three tracking rates, and no axis rates for the primary axis.
        Assert.Equal(3, m_Scope.TrackingRates.Count)
        Assert.Equal(0, m_Scope.AxisRates(TelescopeAxes.axisPrimary).Count)
        m_Scope.Tracking = False
        ' YGS reads "0,0" with tracking off and "3,3" with it on at the solar rate.
        Assert.Equal("0,0", m_Scope.CommandString("YGS"))
        m_Scope.Tracking = True
        Assert.Equal("3,3", m_Scope.CommandString("YGS"))
        Assert.Throws(Of PropertyNotImplementedException)(Sub() m_Scope.TrackingRate = DriveRates.driveLunar)
        m_Scope.Connected = False                             ' stops tracking first
        m_Scope.Connected = True
        Assert.False(m_Scope.Tracking)
    End Sub

    <Fact>
    Public Sub PulseGuidesAtTheGuideRate()
        m_Scope.Connected = True
        m_Scope.PulseGuide(GuideDirections.guideNorth, 2000)
        ' 2000 ms at 7.5"/s is 15", that is 15 / 3600 degrees.
        Thread.Sleep(600)
        Assert.Equal(30 + 15 / 3600.0, m_Scope.Declination, 3)   ' half the sidereal rate: 7.5" a second
        m_Scope.PulseGuide(GuideDirections.guideSouth, 2000)
        Thread.Sleep(600)
        Assert.Equal(30.0, m_Scope.Declination, 3)
        ' A negative duration is refused.
        Assert.Throws(Of DriverException)(Sub() m_Scope.PulseGuide(GuideDirections.guideEast, -1))
    End Sub

    <Fact>
    Public Sub ReadsAndSetsTheControllersClock()
        m_Device.Kill()
        m_Device.WaitForExit()
        ' Restarts the controller with its clock set to that date.
        StartDevice(" 12/31/19")
        Save("SecOffset", "2")
        m_Scope.Connected = True
        Assert.Equal(New Date(2019, 12, 31), m_Scope.UTCDate.Date)   ' the controller's year, not the computer's
        m_Scope.UTCDate = New Date(2020, 6, 1, 21, 59, 59)
        ' The lower bound, 22:00:01, is the set time plus the 2 s of SecOffset; the upper bound
        ' allows for the time taken by the calls.
        Assert.InRange(m_Scope.UTCDate.TimeOfDay, New TimeSpan(22, 0, 1), New TimeSpan(22, 0, 4))
        m_Scope.Connected = False
        Save("UpdateTime", "False")
        m_Scope.Connected = True
        ' With UpdateTime off, UTCDate gives Date.MinValue.
        Assert.Equal(Date.MinValue, m_Scope.UTCDate)
    End Sub

    <Fact>
    Public Sub WindowsShowTheDriverAndActOnProfileRequests()
        m_Scope.Connected = True
        Dim status As FormStatus = Find(Of FormStatus)()
        Assert.Equal("Version : PULSAR V2.70", status.lblVersion.Text)
        m_Scope.SlewToCoordinatesAsync(2.5, 45)
        ' The status window shows the slew request at once.
        Assert.StartsWith("SlewToTarget : 0", status.lblMSRequeted.Text)
        Assert.True(PumpUntil(Function() Not m_Scope.Slewing, 10000))
        Assert.NotNull(Find(Of FormTheSky)())
        Save("ParkRequested", "True")                         ' as another program asks for it
        Assert.True(PumpUntil(Function() m_Scope.AtPark, 30000))
        ' The driver clears ParkRequested once it has acted on it.
        Assert.Equal("False", Setting("ParkRequested"))
        Save("UnParkRequested", "True")
        Assert.True(PumpUntil(Function() Not m_Scope.AtPark, 15000))
        m_Scope.Connected = False
        Assert.Null(Find(Of FormStatus)())
        Assert.Null(Find(Of FormTheSky)())
    End Sub

    <Fact>
    Public Sub AnswersFramedAndRawCommands()
        m_Scope.Connected = True
        ' With raw True, the framed command goes out as given, and the reply keeps its trailing
        ' "#".
        Assert.Equal("PULSAR V2.70#", m_Scope.CommandString("#:YV#", True))
        Assert.Equal("0,0#", m_Scope.CommandString("#:YGP#", True))
        Assert.True(m_Scope.CommandBool("YSP1,0"))
        Assert.Equal("1,0#", m_Scope.CommandString("#:YGP#", True))
        Assert.False(m_Scope.CommandBool("Sr 25:00:00"))     ' refused twice
        Assert.Equal("", m_Scope.CommandString(""))
        Assert.Equal("", m_Scope.CommandString("#:YPD#", True))    ' the PEC download starts: its "1" is dropped
        ' The raw "o" command answers with 40 characters.
        Assert.Equal(40, m_Scope.CommandString("o", True).Length)
    End Sub

    <Fact>
    Public Sub PecStaysOffWhenTheUserSaysNoAfterSaving()
        m_Scope.Connected = True
        Dim pec As New FormPEC(m_Scope)
        pec.Show()
        ' Save new PEC? Yes; PEC Saved: OK; Switch PEC On? No.
        Using Script(New DialogResult() {DialogResult.Yes, DialogResult.OK, DialogResult.No})
            ' Starting in 3 with AutoStartPEC ticked runs the PEC recording; the Script answers
            ' its three questions in order.
            pec.cmbStartIN.Text = "3"
            pec.chkAutoStartPEC.Checked = True
            ' Allows up to 40 s for the recording to be saved.
            Assert.True(PumpUntil(Function() pec.lblPulsarDisplay.Text.Contains("New PEC data saved"), 40000))
        End Using
        pec.Close()
        ' Answering No leaves PEC off, so YGP reads "0,0".
        Assert.Equal("0,0", m_Scope.CommandString("YGP"))
    End Sub

    <Fact>
    Public Sub StripsTheControllersNoiseFromReplies()
        ' Each example drops text in front of the reply; the last one also turns "PULSAR" into
        ' "Pulsar".
        Assert.Equal("1#", FormatbufString("1kamu motor onit-off1#"))
        Assert.Equal("0,0#", FormatbufString("it-off0,0#"))
        Assert.Equal("Pulsar V2.70#", FormatbufString("1PULSAR V2.70#"))
    End Sub
End Class
