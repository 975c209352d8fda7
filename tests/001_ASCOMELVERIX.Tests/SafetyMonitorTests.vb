Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports ASCOM.ELVERIX
Imports Xunit

' The driver as a client creates it, its setup dialog run through its own buttons. Its "device" is the single
' line data file: copies of the samples in stubs/Devices/ELVERIX, dated now unless a test makes them stale.
Public Class SafetyMonitorTests
    Implements IDisposable

    ''' <summary>
    ''' Each test object gets its own temporary folder with a fresh GUID in its name, so runs never
    ''' share sample copies or Profile files; Dispose deletes the whole folder.
    ''' </summary>
    Private ReadOnly dir As String = Path.Combine(Path.GetTempPath(), "elverix-test-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' These names must match the sample files, because the constructor copies each one by its file
    ''' name from the samples folder.
    ''' </summary>
    Private ReadOnly clear As String = Path.Combine(dir, "clear.dat")
    Private ReadOnly rain As String = Path.Combine(dir, "rain.dat")
    Private ReadOnly monitor As SafetyMonitor

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries one folder at a time until the solution file is found.
        ' The trailing slash is trimmed first: GetDirectoryName of "a/b/" is "a/b", so without the
        ' trim the first step would not move up. If the solution file is never found, the walk
        ' ends in an exception rather than looping forever.
        While Not File.Exists(Path.Combine(root, "Robotics.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        Directory.CreateDirectory(dir)
        For Each f As String In {clear, rain}
            File.Copy(Path.Combine(root, "stubs/Devices/ELVERIX", Path.GetFileName(f)), f)
            ' The copy is re-dated to now so the driver's age check, 60 s by default, sees a fresh
            ' file. Tests that need a stale file move this time 61 s back.
            File.SetLastWriteTime(f, DateTime.Now)
        Next
        ' Both variables are set before the driver is created. Logs go under the test output
        ' folder, where RefusesMissingStaleAndBrokenFiles searches them. The Profile goes under
        ' the temporary folder, so each test starts from an empty one.
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs"))
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(dir, "profile"))
        monitor = New SafetyMonitor()    ' an empty Profile: no file, 60 s, trace off
        ' CheckFile keeps its last result until the check time is reset, as
        ' ReadsAgainOnlyAfterTheCheckTimeIsReset shows. Resetting here means a test's first check
        ' reads its own file, not one cached by an earlier test.
        SafetyMonitor.ResetCheckTime()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(dir, True)
    End Sub

    ' Runs act once on the first shown form that fits, from the message loop of the modal window opened next.
    Private Shared Sub WhenShown(fits As Func(Of Form, Boolean), act As Action(Of Form))
        ' The handler is declared before it is assigned so that the lambda can remove itself.
        Dim h As EventHandler = Nothing
        h = Sub(s, e)
                ' Application.Idle fires whenever the UI thread's message queue empties, so this
                ' runs inside the modal window's own loop. Until a visible form that fits exists,
                ' the handler simply returns and waits for the next idle.
                Dim f As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso fits(x))
                If f Is Nothing Then Return
                ' The handler is removed before act runs. act may open another modal window, whose
                ' idle events would otherwise run this handler again.
                RemoveHandler Application.Idle, h
                act(f)
            End Sub
        AddHandler Application.Idle, h
    End Sub

    ' Opens the setup dialog as a client does, and runs act on it.
    Private Sub Setup(act As Action(Of SetupDialogForm))
        ' The watcher must be registered first: SetupDialog shows the form modally and returns
        ' only when it closes. act must therefore close it with OK or Cancel, or the test hangs.
        WhenShown(Function(f) TypeOf f Is SetupDialogForm, Sub(f) act(CType(f, SetupDialogForm)))
        monitor.SetupDialog()
    End Sub

    ' Clicks the button and gives back the text of the message box that it shows.
    Private Shared Function MessageOf(click As Action) As String
        Dim text As String = Nothing
        ' The message box window is matched by its type name. Its text is read from a non-public
        ' field; if that field is absent, GetField returns Nothing and GetValue throws.
        WhenShown(Function(f) f.GetType().Name = "MessageBoxForm",
                  Sub(f)
                      text = CStr(f.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f))
                      f.Close()
                  End Sub)
        ' The message box is modal, so click returns only after the watcher has closed it, and
        ' text is set by then.
        click()
        Return text
    End Function

    ''' <summary>
    ''' The reset makes every Check read the file anew. v needs at least five elements; the
    ''' assertions show the line's fields written back into them.
    ''' </summary>
    Private Shared Function Check(ByRef isSafe As Boolean, v As Integer()) As Boolean
        SafetyMonitor.ResetCheckTime()
        Return SafetyMonitor.CheckFile(isSafe, v(0), v(1), v(2), v(3), v(4))
    End Function

    <Fact>
    Public Sub SetupShowsTheSettingsAndOkStoresThem()
        ' These shared fields are what the dialog shows when it opens.
        SafetyMonitor.sldFname = clear
        SafetyMonitor.diffSecsMax = 90
        Setup(Sub(d)
                  Assert.Equal(clear, d.lblSldFile.Text)
                  Assert.Equal("90", d.txtMaxDiffSecs.Text)
                  Assert.False(d.chkTrace.Checked)
                  d.txtMaxDiffSecs.Text = "45"
                  d.chkTrace.Checked = True
                  ' OK has DialogResult.OK, so this both stores the values and closes the dialog,
                  ' letting SetupDialog return.
                  d.OK_Button.PerformClick()
              End Sub)
        ' A new driver, as in the next program that creates one, reads them back from the Profile.
        SafetyMonitor.diffSecsMax = 0
        ' The shared fields are cleared, so the assertions below pass only if the new driver reads
        ' the values back from the Profile.
        SafetyMonitor.traceState = False
        SafetyMonitor.sldFname = ""
        Dim again As New SafetyMonitor()
        Assert.Equal(45, SafetyMonitor.diffSecsMax)
        Assert.True(SafetyMonitor.traceState)
        Assert.Equal(clear, SafetyMonitor.sldFname)
    End Sub

    <Fact>
    Public Sub AClientReadsIsSafeFromTheChosenFileWhileConnected()
        SafetyMonitor.sldFname = clear
        ' The driver created below is a separate object made through DriverAccess, so the chosen
        ' file must reach it through the Profile.
        SafetyMonitor.WriteProfile()
        Using m As New ASCOM.DriverAccess.SafetyMonitor("ASCOM.ELVERIX.SafetyMonitor")
            ' Before Connected is set, IsSafe is False even with a clear sample.
            Assert.False(m.IsSafe)
            m.Connected = True
            Assert.True(m.IsSafe)
            ' 61 s is past the 60 s default. The reset drops the cached clear reading, so the next
            ' IsSafe reads the stale file.
            File.SetLastWriteTime(clear, DateTime.Now.AddSeconds(-61))
            SafetyMonitor.ResetCheckTime()
            Assert.False(m.IsSafe)
        End Using
    End Sub

    <Fact>
    Public Sub CancelKeepsTheSettingsAndAnEmptyOrOverlongBoxTakesTheDefault()
        SafetyMonitor.diffSecsMax = 90
        Setup(Sub(d)
                  Assert.Equal("None yet", d.lblSldFile.Text)
                  d.txtMaxDiffSecs.Text = "5"
                  d.chkTrace.Checked = True
                  d.Cancel_Button.PerformClick()
              End Sub)
        Assert.Equal(90, SafetyMonitor.diffSecsMax)
        ' The Profile is empty and trace is off at the start, so False here means Cancel stored
        ' nothing.
        Assert.False(SafetyMonitor.traceState)
        Setup(Sub(d)
                  d.txtMaxDiffSecs.Text = ""
                  d.OK_Button.PerformClick()
              End Sub)
        ' An empty box stores the 60 s default, not the earlier 90.
        Assert.Equal(60, SafetyMonitor.diffSecsMax)
        SafetyMonitor.diffSecsMax = 90
        Setup(Sub(d)
                  d.txtMaxDiffSecs.Text = "99999999999"
                  d.OK_Button.PerformClick()
              End Sub)
        ' A number too long for the box also gives 60, even though 90 was set just before.
        Assert.Equal(60, SafetyMonitor.diffSecsMax)
    End Sub

    <Fact>
    Public Sub PicksTheFileThroughTheFileDialog()
        Setup(Sub(d)
                  ' The file dialog is found by its title. This watcher is set up inside the setup
                  ' dialog's loop and runs in the file dialog's own modal loop.
                  WhenShown(Function(f) f.Text = d.OpenFileDialog1.Title,
                            Sub(f)
                                Dim all = AllControls(f)
                                Dim nameLabel As Control = all.First(Function(c) c.Text = "File name:")
                                ' The file name box is taken as the combo box on the same row as
                                ' the "File name:" label, so this depends on the dialog's layout
                                ' and its English captions.
                                all.OfType(Of ComboBox)().First(Function(c) c.Top = nameLabel.Top).Text = rain
                                all.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick()
                            End Sub)
                  d.OpenFileDialog1.InitialDirectory = dir    ' Mono's dialog opens on ~/Desktop, which a new machine lacks
                  ' The click opens the file dialog modally and returns after the watcher presses
                  ' Open.
                  d.cmdSelectFile.PerformClick()
                  Assert.Equal(rain, d.lblSldFile.Text)
                  ' Picking a file only changes the label; the shared field is set when OK is
                  ' pressed.
                  Assert.Equal("", SafetyMonitor.sldFname)
                  d.OK_Button.PerformClick()
              End Sub)
        Assert.Equal(rain, SafetyMonitor.sldFname)
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    <Fact>
    Public Sub CheckFileButtonReportsSafeUnsafeOrAProblem()
        ' Each pair holds a file and the text its check should report; the missing file must give
        ' the problem message.
        For Each pair In {({clear, "SAFE now"}), ({rain, "UNSAFE now"}), ({Path.Combine(dir, "none.dat"), "Problem reading the file."})}
            SafetyMonitor.sldFname = pair(0)
            Setup(Sub(d)
                      Assert.Contains(pair(1), MessageOf(Sub() d.cmdCheckFile.PerformClick()))
                      d.Cancel_Button.PerformClick()
                  End Sub)
            ' The dialogs were cancelled, so the file set before them stays.
            Assert.Equal(pair(0), SafetyMonitor.sldFname)
        Next
    End Sub

    <Fact>
    Public Sub LogoClickReportsThatNoBrowserOpened()
        ' No browser on this machine: Process.Start fails and the dialog shows why.
        Setup(Sub(d)
                  ' OnClick is protected, so it is invoked through reflection to raise the picture
                  ' box's Click just as a mouse click would.
                  Dim onClick As MethodInfo = GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance)
                  Assert.False(String.IsNullOrEmpty(MessageOf(Sub() onClick.Invoke(d.PictureBox1, {EventArgs.Empty}))))
                  d.Cancel_Button.PerformClick()
              End Sub)
    End Sub

    <Fact>
    Public Sub ReadsTheFieldsOfTheLine()
        ' v(4) declares five elements, indices 0 to 4, one for each field CheckFile returns.
        Dim isSafe As Boolean, v(4) As Integer
        SafetyMonitor.sldFname = clear
        Assert.True(Check(isSafe, v))
        Assert.True(isSafe)
        Assert.Equal({1, -31, 1, 44, 0}, v)
        SafetyMonitor.sldFname = rain
        Assert.True(Check(isSafe, v))
        Assert.False(isSafe)
        Assert.Equal({3, -4, 1, 16, 2}, v)
    End Sub

    <Fact>
    Public Sub RefusesMissingStaleAndBrokenFiles()
        Dim isSafe As Boolean, v(4) As Integer
        ' Trace is turned on so that the stale-file refusal is written to the log read below.
        SafetyMonitor.traceState = True
        SafetyMonitor.sldFname = Path.Combine(dir, "none.dat")
        Assert.False(Check(isSafe, v))
        SafetyMonitor.sldFname = clear
        File.SetLastWriteTime(clear, DateTime.Now.AddSeconds(-61))
        Assert.False(Check(isSafe, v))
        Assert.False(isSafe)
        ' The newest matching text is the log of the run that checked this file.
        Dim log As String = Directory.GetFiles(Environment.GetEnvironmentVariable("ASCOM_LOGS"), "*.txt", SearchOption.AllDirectories) _
            .Select(Function(f) File.ReadAllText(f)).Last(Function(t) t.Contains(clear))
        Assert.Contains("older than 60 s", log)
        ' A line without the fields that the reader expects is refused.
        File.WriteAllText(clear, "2024-05-14 23:41:07.00 C K  -31.4   12.6")
        Assert.False(Check(isSafe, v))
        ' The rain sample with one numeric field replaced by a letter must also be refused.
        File.WriteAllText(clear, File.ReadAllText(rain).Replace(" 3 2 3 1 1 1", " 3 2 3 1 x 1"))
        Assert.False(Check(isSafe, v))
    End Sub

    <Fact>
    Public Sub ReadsAgainOnlyAfterTheCheckTimeIsReset()
        Dim isSafe As Boolean, v(4) As Integer
        SafetyMonitor.sldFname = clear
        Assert.True(Check(isSafe, v))
        ' The file now holds the rain line, but the check time is not reset. The direct CheckFile
        ' call below therefore still returns the cached clear result, and only Check, which resets
        ' first, sees rain.
        File.Copy(rain, clear, True)
        Assert.True(SafetyMonitor.CheckFile(isSafe, v(0), v(1), v(2), v(3), v(4)))
        Assert.True(isSafe)
        Assert.True(Check(isSafe, v))
        Assert.False(isSafe)
    End Sub
End Class
