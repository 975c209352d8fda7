Imports System.Diagnostics
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports ASCOM
Imports ASCOM.LANDANO
Imports LandanoMy = ASCOM.LANDANO.My
Imports ASCOM.Utilities
Imports Xunit

' The test window as its start shows it, driven by its buttons, on the focuser it finds by its ProgId: the LANDANO
' stand-in (MaxStep 1500, StepSize 50, a SOLROREL box, 2000 steps/s), or 081's focuser, which lacks the LANDANO actions.
' The Profile is a folder of the test's own.
Public Class TestWindowTests
    Implements IDisposable

    Private Const Landano As String = "ASCOM.LANDANO.Focuser"
    ''' <summary>
    ''' A new GUID per test instance, without hyphens, so no two tests share a Profile; Dispose
    ''' deletes the folder with all its contents.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "landano060-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' MySettings.Default is one object for the whole process, so the constructor clears DriverId
    ''' and each test sets the driver before the window reads it.
    ''' </summary>
    Private ReadOnly Settings As LandanoMy.MySettings = LandanoMy.MySettings.Default
    ''' <summary>
    ''' Set by ShowWindow, or by the idle action in the start test. Find, Click and Text all search
    ''' it, so it must be set before they are used.
    ''' </summary>
    Private form As Form1
    ''' <summary>
    ''' Only the first exception raised inside an idle action is kept; tests assert it is Nothing
    ''' once the loop has run.
    ''' </summary>
    Private failure As Exception
    Private message As String

    Public Sub New()
        ' The Profile reads ASCOM_PROFILE, so it is set before New Profile and all registrations
        ' land in this test's folder. EAF_COUNT is cleared so the other focuser connects;
        ' ConnectShowsTheDriversErrors sets it to "0" to get the "No EAF Connection" refusal.
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", folder)
        Environment.SetEnvironmentVariable("EAF_COUNT", Nothing)
        Dim p As New Profile()
        p.DeviceType = "Focuser"
        ' Both drivers are registered so the Chooser lists them; only the LANDANO entry gets
        ' values, which later appear on the window's labels.
        p.Register(Landano, "LANDANO Focuser")
        p.WriteValue(Landano, "MaxStep", "1500")
        p.WriteValue(Landano, "StepSize", "50")
        p.WriteValue(Landano, "ComPort", "COM7")
        p.Register("ASCOM.EAF.Focuser", "EAF")
        ' Cleared so a window opened by a test has no driver unless the test sets one.
        Settings.DriverId = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A window a test left open is closed before the folder it registered in is deleted.
        If form IsNot Nothing Then form.Close()
        Environment.SetEnvironmentVariable("EAF_COUNT", Nothing)
        Directory.Delete(folder, True)
    End Sub

    ' Acts once on the first shown form that matches, from the message loop.
    Private Sub WhenShown(match As Func(Of Form, Boolean), act As Action(Of Form))
        ' Declared Nothing first so the lambda can name itself in RemoveHandler.
        Dim idle As EventHandler = Nothing
        idle = Sub(s, e)
                   ' Idle fires each time the message loop runs out of messages. Visible skips
                   ' forms that are created but not yet shown. Returning without removing the
                   ' handler keeps it waiting for a later idle.
                   Dim f As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso match(x))
                   If f Is Nothing Then Return
                   ' Removed before acting, so act runs only once even if it pumps messages and
                   ' Idle fires again inside it.
                   RemoveHandler Application.Idle, idle
                   Try
                       act(f)
                   Catch ex As Exception
                       ' Closing the form ends its modal loop, or the Run loop, so the test does
                       ' not hang; the later Assert.Null(failure) reports the exception.
                       If failure Is Nothing Then failure = ex
                       f.Close()
                   End Try
               End Sub
        AddHandler Application.Idle, idle
    End Sub

    ' Picks the driver in the Chooser.
    Private Sub InChooser(driverId As String)
        WhenShown(Function(f) f.Text.EndsWith("Chooser"),
                  Sub(f)
                      Dim list As ListBox = f.Controls.OfType(Of ListBox)().Single()
                      ' Chooser rows end in "[ProgId]", so FindIndex finds the driver's row. If no
                      ' row matches, FindIndex gives -1, which leaves nothing selected.
                      list.SelectedIndex = list.Items.Cast(Of String)().ToList().FindIndex(Function(s) s.EndsWith("[" & driverId & "]"))
                      ' The AcceptButton closes the Chooser as if OK were pressed, which returns
                      ' the selection to the caller.
                      f.AcceptButton.PerformClick()
                  End Sub)
    End Sub

    ' Keeps the text of the next message box and closes it.
    Private Sub OnMessageBox()
        WhenShown(Function(f) f.GetType().Name = "MessageBoxForm",
                  Sub(f)
                      ' The message box form is found by its type name, and its text is read from
                      ' its private msgbox_text field through reflection.
                      message = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                      f.Close()
                  End Sub)
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
        ' Searches all nested controls. If no control has the name, indexing (0) throws, so a
        ' renamed control fails the test here.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Private Sub Click(name As String)
        Find(Of Button)(name).PerformClick()
    End Sub

    Private Function Text(name As String) As String
        Return form.Controls.Find(name, True)(0).Text
    End Function

    Private Sub ShowWindow(driverId As String)
        ' Set before New Form1 because the window reads the driver when it loads; Label1 is
        ' checked before any connect.
        Settings.DriverId = driverId
        form = New Form1()
        form.Show()
    End Sub

    ' Runs the message loop until the 200 ms IsMoving poll has seen the move end, then gives the position shown.
    Private Function WhenStopped() As String
        Dim watch As Stopwatch = Stopwatch.StartNew()
        ' Waits up to 5 s, pumping messages so the poll timer's Tick can run; the sleep keeps the
        ' loop from spinning. The assertion fails if the move has not ended by then.
        While form.TimerIsMoving.Enabled AndAlso watch.ElapsedMilliseconds < 5000
            Application.DoEvents()
            Thread.Sleep(20)
        End While
        Assert.False(form.TimerIsMoving.Enabled)
        Return Text("TextBoxPos")
    End Function

    <Fact>
    Public Sub StartShowsTheWindowAndKeepsTheChosenDriverOnExit()
        ' The title, driver label and two Enabled flags are joined with "|" so a single assertion
        ' checks them all.
        Dim shown As String = Nothing
        ' Both handlers are queued before Run. The second one acts on the window and clicks
        ' Choose. The Chooser then opens modally, Idle fires inside its loop, and the first
        ' handler picks the driver.
        InChooser(Landano)
        WhenShown(Function(f) TypeOf f Is Form1,
                  Sub(f)
                      form = CType(f, Form1)
                      Click("buttonChoose")
                      shown = f.Text & "|" & Text("labelDriverId") & "|" & Find(Of Button)("buttonConnect").Enabled & "|" & Find(Of Button)("ButtonProp").Enabled
                      f.Close()
                  End Sub)
        ' Runs the application's own startup with no arguments; it returns when the window closes.
        LandanoMy.MyProject.Application.Run(New String() {})
        ' The window is already closed, so Dispose must not close it again.
        form = Nothing
        Assert.Null(failure)
        Assert.Equal("ASCOM - LANDANO foucser driver test v1.3|" & Landano & "|True|True", shown)
        ' Clearing DriverId and then calling Reload reads the stored value back, which shows the
        ' driver was saved on exit and not only held in memory.
        Settings.DriverId = ""
        Settings.Reload()
        Assert.Equal(Landano, Settings.DriverId)
    End Sub

    <Fact>
    Public Sub ConnectShowsTheDriverAndItsActionsAndInitSendsI()
        ShowWindow(Landano)
        Assert.Equal("LANDANO absolute focuser (stand-in)", Text("Label1"))   ' read on load, before connecting
        Assert.False(Find(Of Button)("ButtonFocusIn").Enabled)
        Click("buttonConnect")
        Assert.Equal("Disconnect", Text("buttonConnect"))
        Assert.Equal("MaxStep = 1500", Text("LabelMaxStep"))
        Assert.Equal("StepSize = 50", Text("LabelStepSize"))
        Assert.Equal("MaxIncrement = 1500", Text("LabelMaxInc"))
        ' The move size starts at StepSize, 50.
        Assert.Equal(50D, form.NumericUpDownMoveSize.Value)
        Assert.Equal("Com Port = COM7", Text("LabelComPort"))
        Assert.Equal("SOLROREL Box = True", Text("LabelAGFbox"))
        Assert.Equal("Focus Motor = Stepper", Text("LabelFocusMotor"))
        Assert.Equal("0", Text("TextBoxPos"))
        Assert.False(Find(Of Button)("buttonChoose").Enabled)
        Assert.False(Find(Of Button)("ButtonProp").Enabled)
        Click("ButtonInitSOLROREL")
        Assert.Equal("Last Command =:I#", Text("LabelLastCmd"))
        ' Queued before the label's click so the handler can catch the box. The click shows the
        ' box modally, and Idle fires inside that box's loop.
        OnMessageBox()
        ' OnClick is protected and Label has no PerformClick, so the click is raised through
        ' reflection.
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form.LabelInfo, {EventArgs.Empty})
        Assert.Equal("LANDANO focuser stand-in: motor in-process, 2000 steps/s", message)
        Click("buttonConnect")
        Assert.Equal("Connect", Text("buttonConnect"))
        Assert.False(Find(Of Button)("ButtonFocusOut").Enabled)
        Assert.False(Find(Of Button)("ButtonInitSOLROREL").Enabled)
        Assert.True(Find(Of Button)("ButtonProp").Enabled)
    End Sub

    <Fact>
    Public Sub FocusInAndOutMoveByTheMultiplierWithinZeroAndMaxStep()
        ShowWindow(Landano)
        Click("buttonConnect")
        ' Each Out or In click moves 1000 steps.
        form.NumericUpDownMoveSize.Value = 1000
        Click("ButtonFocusOut")
        Assert.Equal("1000", WhenStopped())
        ' 1000 steps at 2000 steps/s take 0.5 s, shown as 500.
        Assert.Equal("500", Text("LabelMoveTime"))
        Assert.Equal("Last Move =+1000", Text("LabelLastMove"))
        Click("ButtonFocusOut")                       ' 2000 is past MaxStep: 1500
        Assert.Equal("1500", WhenStopped())
        ' The clicks do not wait for each other: 1500 - 1000 = 500, then 500 - 1000 = -500, which
        ' is held at 0. The last command shows "Move 0".
        Click("ButtonFocusIn")
        Click("ButtonFocusIn")                        ' -500 is below 0
        Assert.Equal("0", WhenStopped())
        Assert.Equal("Last Command =Move 0", Text("LabelLastCmd"))
    End Sub

    <Fact>
    Public Sub SetPositionMovesThereAndStopHaltsOnTheWay()
        ShowWindow(Landano)
        Click("buttonConnect")
        form.TextBoxPos.Text = "1200"
        Click("ButtonFocusSet")
        Assert.Equal("1200", WhenStopped())
        form.TextBoxPos.Text = "0"
        Click("ButtonFocusSet")
        ' Lets the move from 1200 toward 0 run part of the way. At 2000 steps/s, 200 ms covers
        ' about 400 steps, so the stop lands strictly between the two ends.
        Thread.Sleep(200)
        Click("ButtonFocusStop")
        Assert.False(form.TimerIsMoving.Enabled)
        ' The position is read again after the stop, because the poll that would show it has
        ' already been stopped.
        Click("ButtonFocusPos")
        Assert.InRange(CInt(Text("TextBoxPos")), 1, 1199)
        Assert.False(form.LabelMoving.Visible)
    End Sub

    ' A typo leaves the focuser where it is; a position past MaxStep goes to MaxStep.
    <Fact>
    Public Sub SetPositionTakesANumberWithinZeroAndMaxStep()
        ShowWindow(Landano)
        Click("buttonConnect")
        ' Letter O in place of zeros: the text is not a number, so no move starts.
        form.TextBoxPos.Text = "12OO"
        Click("ButtonFocusSet")
        Assert.False(form.TimerIsMoving.Enabled)
        ' 2000 is past MaxStep, so the focuser goes to 1500.
        form.TextBoxPos.Text = "2000"
        Click("ButtonFocusSet")
        Assert.Equal("1500", WhenStopped())
    End Sub

    ' The poll waits while disconnected and, connected again, shows where the move ended.
    <Fact>
    Public Sub DisconnectDuringAMoveAndConnectAgainShowsWhereItEnded()
        ShowWindow(Landano)
        Click("buttonConnect")
        form.TextBoxPos.Text = "1200"
        Click("ButtonFocusSet")
        ' Disconnects while the move to 1200 is still running.
        Click("buttonConnect")
        ' 250 ms covers at least one 200 ms poll tick while disconnected; DoEvents lets that tick
        ' run.
        Thread.Sleep(250)
        Application.DoEvents()
        Click("buttonConnect")
        Assert.Equal("1200", WhenStopped())
    End Sub

    <Fact>
    Public Sub PropertiesOpensTheDriversSetupWhileDisconnected()
        ShowWindow(Landano)
        ' The setup dialog is found by its title. Unticking AGFbox and pressing OK saves the
        ' change, so the next connect shows the box off and leaves Init disabled.
        WhenShown(Function(f) f.Text = "LANDANO Focuser Setup",
                  Sub(f)
                      CType(f.Controls.Find("AGFbox", False)(0), CheckBox).Checked = False
                      f.AcceptButton.PerformClick()
                  End Sub)
        ' ButtonProp opens the setup dialog modally, so the idle action runs inside it before the
        ' click returns.
        Click("ButtonProp")
        Assert.Null(failure)
        Click("buttonConnect")
        Assert.Equal("SOLROREL Box = False", Text("LabelAGFbox"))
        Assert.False(Find(Of Button)("ButtonInitSOLROREL").Enabled)
    End Sub

    ' A driver that refuses to connect: the error is shown and the window stays disconnected. One that connects but
    ' has none of the LANDANO members answers with its own not-implemented errors: the first is shown, the one of
    ' the SOLROREL button's state is left unhandled.
    <Fact>
    Public Sub ConnectShowsTheDriversErrors()
        Environment.SetEnvironmentVariable("EAF_COUNT", "0")
        ' Starts with no driver and picks one in the Chooser through Choose, unlike the other
        ' tests, which set DriverId directly.
        ShowWindow("")
        InChooser("ASCOM.EAF.Focuser")
        Click("buttonChoose")
        ' Queued before Connect so the error box the click shows is read and closed.
        OnMessageBox()
        Click("buttonConnect")
        Assert.Equal("Error connection to driver." & vbCrLf & "No EAF Connection", message)
        Assert.Equal("Connect", Text("buttonConnect"))
        Assert.False(Find(Of Button)("ButtonFocusIn").Enabled)

        ' With EAF_COUNT cleared again, the second Connect succeeds.
        Environment.SetEnvironmentVariable("EAF_COUNT", Nothing)
        OnMessageBox()
        ' PerformClick runs the handler synchronously, so the error the window leaves unhandled
        ' reaches the test as MethodNotImplementedException. The first error still went to the
        ' box.
        Assert.Throws(Of MethodNotImplementedException)(Sub() Click("buttonConnect"))
        Assert.Equal("Error connection to driver." & vbCrLf & "Property read StepSize is not implemented in this driver.", message)
        Assert.Equal("Disconnect", Text("buttonConnect"))
        Assert.True(Find(Of Button)("ButtonFocusIn").Enabled)
    End Sub

    ' Saved, 081's focuser still opens the window, which shows what it answers before connecting.
    <Fact>
    Public Sub ASavedDriverThatAnswersOnlyWhenConnectedOpensTheWindow()
        ShowWindow("ASCOM.EAF.Focuser")
        Assert.True(form.Visible)
        ' Label1 is filled from the driver on load, before any connect.
        Assert.Equal("GARRINIX Focuser (1)", Text("Label1"))
    End Sub
End Class
