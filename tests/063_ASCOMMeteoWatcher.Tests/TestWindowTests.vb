Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports ASCOM.MeteoWatcher
Imports WatcherMy = ASCOM.MeteoWatcher.My
Imports ASCOM.Utilities
Imports Xunit

' The safety monitor of these tests, found by its class name as a client finds a driver.
Public Class MeteoWatcherMonitor
    ''' <summary>
    ''' Shared fields, so the test and the instance the window creates by class name see the same
    ''' values. They outlive each test, so the constructor resets them.
    ''' </summary>
    Public Shared Safe As Boolean
    Public Shared Linked As Boolean

    ''' <summary>
    ''' Reads and writes Linked, so tests can see what the window's Connect and Disconnect did.
    ''' </summary>
    Public Property Connected As Boolean
        Get
            Return Linked
        End Get
        Set(value As Boolean)
            Linked = value
        End Set
    End Property

    ''' <summary>
    ''' Answers Safe whether or not it is connected; the window alone decides what to show when
    ''' disconnected.
    ''' </summary>
    Public ReadOnly Property IsSafe As Boolean
        Get
            Return Safe
        End Get
    End Property
End Class

' The test window as its start shows it, driven by its buttons; the Chooser lists the monitor above from a
' Profile folder of the test's own.
Public Class TestWindowTests
    Implements IDisposable

    ''' <summary>
    ''' A new folder name per test instance; Dispose deletes it with its contents.
    ''' </summary>
    Private ReadOnly folder As String = Path.Combine(Path.GetTempPath(), "meteowatcher063-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly Settings As WatcherMy.MySettings = WatcherMy.MySettings.Default
    Private form As Form
    Private failure As Exception

    Public Sub New()
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", folder)
        Dim p As New Profile()
        p.DeviceType = "SafetyMonitor"
        ' Registered under the class name as its ProgId, so the Chooser row ends in
        ' "[MeteoWatcherMonitor]".
        p.Register("MeteoWatcherMonitor", "Test monitor")
        MeteoWatcherMonitor.Safe = True
        MeteoWatcherMonitor.Linked = False
        ' MySettings.Default is shared by the process, so each test starts with no driver chosen.
        Settings.DriverId = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If form IsNot Nothing Then form.Close()
        Directory.Delete(folder, True)
    End Sub

    ' Acts once on the first shown form that matches, from the message loop.
    Private Sub WhenShown(match As Func(Of Form, Boolean), act As Action(Of Form))
        Dim idle As EventHandler = Nothing
        idle = Sub(s, e)
                   Dim f As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(x) x.Visible AndAlso match(x))
                   If f Is Nothing Then Return
                   RemoveHandler Application.Idle, idle
                   Try
                       act(f)
                   Catch ex As Exception
                       If failure Is Nothing Then failure = ex
                       f.Close()
                   End Try
               End Sub
        AddHandler Application.Idle, idle
    End Sub

    ' Picks the test monitor in the Chooser, or cancels it.
    Private Sub InChooser(pick As Boolean)
        WhenShown(Function(f) f.Text.EndsWith("Chooser"),
                  Sub(f)
                      ' Cancel closes the Chooser with no pick;
                      ' ChooseShowsTheDriverAndCancelKeepsIt checks that the earlier driver is
                      ' kept.
                      If Not pick Then
                          f.CancelButton.PerformClick()
                          Return
                      End If
                      Dim list As ListBox = f.Controls.OfType(Of ListBox)().Single()
                      ' If no row matches, FindIndex gives -1 and nothing is selected.
                      list.SelectedIndex = list.Items.Cast(Of String)().ToList().FindIndex(Function(s) s.EndsWith("[MeteoWatcherMonitor]"))
                      f.AcceptButton.PerformClick()
                  End Sub)
    End Sub

    Private Function Find(Of T As Control)(name As String) As T
        ' Throws on indexing if no nested control has the name.
        Return CType(form.Controls.Find(name, True)(0), T)
    End Function

    Private Sub Click(name As String)
        Find(Of Button)(name).PerformClick()
    End Sub

    Private Function Estado() As String
        ' Clicks the state button and reads the box it fills. The tests see "Unknown" before any
        ' connect, "Safe" or "Not safe" while connected, and "Not Connected" after a disconnect.
        Click("Estado")
        Return Find(Of TextBox)("bxEstado").Text
    End Function

    Private Sub ShowWindow()
        form = New Form1()
        form.Show()
    End Sub

    <Fact>
    Public Sub StartShowsTheWindowAndKeepsTheChosenDriverOnExit()
        Dim shown As Form = Nothing
        ' Both handlers are queued before Run. The window's handler clicks Choose, which opens the
        ' Chooser modally, and Idle inside that loop runs the pick.
        InChooser(True)
        WhenShown(Function(f) TypeOf f Is Form1,
                  Sub(f)
                      shown = f
                      CType(f.Controls.Find("buttonChoose", True)(0), Button).PerformClick()
                      f.Close()
                  End Sub)
        ' Returns when the idle action closes the window.
        WatcherMy.MyProject.Application.Run(New String() {})
        Assert.Null(failure)
        Assert.Equal("Meteo Watcher 6 Safety Monitor Test", shown.Text)
        ' Clearing DriverId and then calling Reload reads the stored value back, which shows it
        ' was saved on exit.
        Settings.DriverId = ""
        Settings.Reload()
        Assert.Equal("MeteoWatcherMonitor", Settings.DriverId)
    End Sub

    <Fact>
    Public Sub ChooseShowsTheDriverAndCancelKeepsIt()
        ShowWindow()
        InChooser(True)
        Click("buttonChoose")
        Assert.Null(failure)
        Assert.Equal("MeteoWatcherMonitor", Settings.DriverId)
        Assert.Equal("MeteoWatcherMonitor", Find(Of Label)("labelDriverId").Text)
        Assert.True(Find(Of Button)("buttonConnect").Enabled)
        ' Cancel must leave both the setting and the label's driver as they were.
        InChooser(False)
        Click("buttonChoose")
        Assert.Equal("MeteoWatcherMonitor", Settings.DriverId)
    End Sub

    <Fact>
    Public Sub ConnectTogglesAndClosingDisconnects()
        Settings.DriverId = "MeteoWatcherMonitor"
        ShowWindow()
        Click("buttonConnect")
        Assert.True(MeteoWatcherMonitor.Linked)
        Assert.Equal("Disconnect", Find(Of Button)("buttonConnect").Text)
        Assert.False(Find(Of Button)("buttonChoose").Enabled)
        Click("buttonConnect")
        Assert.False(MeteoWatcherMonitor.Linked)
        Assert.Equal("Connect", Find(Of Button)("buttonConnect").Text)
        Assert.True(Find(Of Button)("buttonChoose").Enabled)
        ' Connects again so that closing the window, not the button, has to clear Linked.
        Click("buttonConnect")
        form.Close()
        ' The window is closed already, so Dispose must not close it again.
        form = Nothing
        Assert.False(MeteoWatcherMonitor.Linked)
    End Sub

    <Fact>
    Public Sub IsSafeShowsTheStateOnlyWhileConnected()
        Settings.DriverId = "MeteoWatcherMonitor"
        ShowWindow()
        ' "Unknown" before the first connect and "Not Connected" after a disconnect show the
        ' window tells the two cases apart.
        Assert.Equal("Unknown", Estado())
        Click("buttonConnect")
        Assert.Equal("Safe", Estado())
        ' IsSafe reads the shared field on each call, so the change shows on the next click.
        MeteoWatcherMonitor.Safe = False
        Assert.Equal("Not safe", Estado())
        Click("buttonConnect")
        Assert.Equal("Not Connected", Estado())
    End Sub
End Class
