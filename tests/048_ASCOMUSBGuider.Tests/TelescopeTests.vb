Imports System.Diagnostics
Imports System.IO
Imports System.Windows.Forms
Imports ASCOM
Imports ASCOM.DeviceInterface
Imports ASCOM.USBGuider
Imports Xunit

' The driver as a client creates it, on the stand-in AHid library (bin/libAHid.so, loaded through the kernel32
' stand-in's LoadLibraryA). The stand-in holds no licence for the key the driver hands it, so no guider is found.
Public Class TelescopeTests
    Implements IDisposable

    Private Const ID As String = "ASCOM.USBGuider.Telescope"
    ''' <summary>
    ''' Per-process temp folder, so test processes running at the same time keep separate Profile
    ''' and log folders; the constructor empties it before each test.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "usbguider048tests" & Process.GetCurrentProcess().Id)
    Private ReadOnly profile As New ASCOM.Utilities.Profile With {.DeviceType = "Telescope"}
    Private ReadOnly scope As Telescope

    ''' <summary>
    ''' xUnit builds a new instance for every test, so each test starts from an emptied Folder, a
    ''' fresh registration and a new Telescope; the two variables are set before RegisterASCOM and
    ''' the driver are created.
    ''' </summary>
    Public Sub New()
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Folder, "profile"))
        Environment.SetEnvironmentVariable("ASCOM_LOGS", Path.Combine(Folder, "logs"))
        Telescope.RegisterASCOM(GetType(Telescope))
        scope = New Telescope()
    End Sub

    ''' <summary>
    ''' xUnit calls this after every test, so each test's driver is disposed before the next one is
    ''' built.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        scope.Dispose()
    End Sub

    ' Runs the call while a timer acts on the first open form that the test picks, inside that form's modal loop.
    Private Sub WithForm(Of T As Form)(pick As Func(Of Form, Boolean), act As Action(Of T), [call] As Action)
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim f = Application.OpenForms.Cast(Of Form)().FirstOrDefault(pick)
                                   ' The form is not open yet, so the timer keeps running and
                                   ' tries again on the next tick.
                                   If f Is Nothing Then Return
                                   ' Stopping before act means act runs once, even if the form
                                   ' stays open over several ticks.
                                   timer.Stop()
                                   act(CType(f, T))
                               End Sub
        timer.Start()
        [call]()
        ' Stops the timer when no form was ever matched, so it cannot fire during a later test.
        timer.Stop()
    End Sub

    <Fact>
    Public Sub RegistersTheGuidingDefaultsEachTime()
        ' An empty value name reads the key's default value, the description written at
        ' registration.
        Assert.Equal("USBGuider Telescope", profile.GetValue(ID, ""))
        profile.WriteValue(ID, "RAAgg", "15")
        ' Registering again turns the edited 15 back into 10, so the guiding defaults are written
        ' on every registration, not only when absent.
        Telescope.RegisterASCOM(GetType(Telescope))
        Assert.Equal("10", profile.GetValue(ID, "RAAgg"))
        Assert.Equal("0", profile.GetValue(ID, "DECRev"))
        Telescope.UnregisterASCOM(GetType(Telescope))
        Assert.False(profile.IsRegistered(ID))
    End Sub

    <Fact>
    Public Sub ConnectFindsNoGuiderWithoutALicence()
        Dim shown As String = Nothing
        ' The form is closed from inside the connect call's modal loop; while it stays open,
        ' Connected = True does not return.
        WithForm(Of Form)(Function(f) f.Text = "USBGuider Telescope", Sub(f)
                                                                         shown = f.Text
                                                                         f.Close()
                                                                     End Sub, Sub() scope.Connected = True)
        Assert.Equal("USBGuider Telescope", shown)
        ' The failed connect raises nothing to the caller: Connected stays False and commands
        ' throw NotConnectedException.
        Assert.False(scope.Connected)
        Assert.Throws(Of NotConnectedException)(Function() scope.CommandString("X"))
    End Sub

    <Fact>
    Public Sub SetupDialogStoresTraceAndGuidingSettingsOnOK()
        ' The dialog shows aggressiveness as the Profile value divided by 10 (stored "10" shows 1)
        ' and saves it times 10 (1.5 is stored as "15"); a checked box is stored as "1".
        WithForm(Of SetupDialogForm)(Function(f) TypeOf f Is SetupDialogForm, Sub(f)
                                                                                  Assert.Equal(1D, f.RAAgg.Value)
                                                                                  f.Trace.Checked = True
                                                                                  f.RARev.Checked = True
                                                                                  f.DECAgg.Value = 1.5D
                                                                                  f.OK_Button.PerformClick()
                                                                              End Sub, AddressOf scope.SetupDialog)
        Assert.Equal("True", profile.GetValue(ID, "Trace Level"))
        Assert.Equal("1", profile.GetValue(ID, "RARev"))
        Assert.Equal("15", profile.GetValue(ID, "DECAgg"))
        ' Cancel discards the unchecked RARev, so the "1" saved by OK remains.
        WithForm(Of SetupDialogForm)(Function(f) TypeOf f Is SetupDialogForm, Sub(f)
                                                                                  f.RARev.Checked = False
                                                                                  f.Cancel_Button.PerformClick()
                                                                              End Sub, AddressOf scope.SetupDialog)
        Assert.Equal("1", profile.GetValue(ID, "RARev"))
    End Sub

    <Fact>
    Public Sub RejectsAnAxisOutsideTheThreeAndSiderealTimeWithoutALongitude()
        ' The primary axis is a valid axis yet cannot be moved; 7 lies outside the three axis
        ' values and is rejected rather than answered False.
        Assert.False(scope.CanMoveAxis(TelescopeAxes.axisPrimary))
        Assert.Throws(Of InvalidValueException)(Function() scope.CanMoveAxis(CType(7, TelescopeAxes)))
        Assert.Throws(Of PropertyNotImplementedException)(Function() scope.SiderealTime)
    End Sub
End Class
