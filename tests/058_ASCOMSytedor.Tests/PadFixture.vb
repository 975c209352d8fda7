Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports ASCOM.Sytedor
Imports Xunit

' The driver as a client creates it: connecting opens the control pad (FormMain) on the stand-in drive
' (bin/Devices.exe sytedor, which starts at 0 and moves 2000 steps a second) through a pseudo-terminal that the
' Profile names. The pad stays open while the program runs, so one pad serves every test. Each message box it
' opens is answered with the button named by Answer (else its first), its text kept in Boxes.
Public Class PadFixture
    Implements IDisposable

    Public ReadOnly Driver As New Focuser()
    Public ReadOnly Port As String = "/tmp/ttySytedor058-" & Process.GetCurrentProcess().Id
    Public Answer As String = "Yes"
    Private ReadOnly m_Boxes As New List(Of String)
    Private ReadOnly m_Log As New StringBuilder
    Private ReadOnly m_Device As Process
    Private ReadOnly m_Profile As String = Path.Combine(Path.GetTempPath(), "Sytedor058-" & Guid.NewGuid().ToString())

    Public Sub New()
        Dim root As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(root, "Robotics.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        End While
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", m_Profile)
        File.Delete(Port)
        Dim info As New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Port & " EXEC:""mono " & Path.Combine(root, "bin/Devices.exe") & " sytedor""")
        info.UseShellExecute = False
        info.RedirectStandardError = True
        m_Device = Process.Start(info)
        AddHandler m_Device.ErrorDataReceived, Sub(s, e)
                                                   SyncLock m_Log
                                                       m_Log.AppendLine(e.Data)
                                                   End SyncLock
                                               End Sub
        m_Device.BeginErrorReadLine()
        For i As Integer = 1 To 100
            If File.Exists(Port) Then Exit For
            Thread.Sleep(50)
        Next
        Using profile As New ASCOM.Utilities.Profile With {.DeviceType = "Focuser"}
            profile.WriteValue("ASCOM.Sytedor.Focuser", "COM Port", Port)
        End Using
        Call New Thread(AddressOf AnswerBoxes) With {.IsBackground = True}.Start()
        Driver.Connected = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Driver.Connected = False
        OnPad(Sub() Pad.Dispose())
        m_Device.Kill()
        m_Device.WaitForExit()
        File.Delete(Port)
        If Directory.Exists(m_Profile) Then Directory.Delete(m_Profile, True)
    End Sub

    Private Sub AnswerBoxes()
        Dim answered As New HashSet(Of Form)
        While True
            Thread.Sleep(100)
            Try
                For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible AndAlso answered.Add(f)).ToList()
                    SyncLock m_Boxes
                        m_Boxes.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                    End SyncLock
                    Dim button As Button = If(box.Controls.OfType(Of Button)().FirstOrDefault(Function(b) b.Text = Answer), box.Controls.OfType(Of Button)().First())
                    box.BeginInvoke(New Action(AddressOf button.PerformClick))
                Next
            Catch ex As InvalidOperationException       ' the forms changed meanwhile
            End Try
        End While
    End Sub

    ' The pad that the driver opened.
    Public ReadOnly Property Pad() As FormMain
        Get
            Return CType(GetType(Focuser).GetField("pad", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), FormMain)
        End Get
    End Property

    ' Runs on the pad's thread, as its user's actions do; returns once done, with the message boxes answered.
    Public Sub OnPad(ByVal action As Action)
        Pad.Invoke(action)
    End Sub

    Public Function Read(Of T)(ByVal value As Func(Of T)) As T
        Return CType(Pad.Invoke(value), T)
    End Function

    Public Sub Click(ByVal button As Button)
        OnPad(Sub() button.PerformClick())
    End Sub

    ' Raises an event of a control (On<event>), as its user does.
    Public Sub Raise(ByVal control As Control, ByVal name As String, ByVal e As EventArgs)
        Dim handler As MethodInfo = GetType(Control).GetMethod("On" & name, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing)
        OnPad(Sub() handler.Invoke(control, {e}))
    End Sub

    Public ReadOnly Property LastBox() As String
        Get
            SyncLock m_Boxes
                Return m_Boxes.LastOrDefault()
            End SyncLock
        End Get
    End Property

    ' How often the drive has taken this command.
    Public Function Sent(ByVal command As String) As Integer
        SyncLock m_Log
            Return Regex.Matches(m_Log.ToString(), "<- " & Regex.Escape(command)).Count
        End SyncLock
    End Function

    Public Sub WaitFor(ByVal done As Func(Of Boolean), ByVal what As String)
        For i As Integer = 1 To 100
            If done() Then Exit For
            Thread.Sleep(100)
        Next
        Assert.True(done(), what)
    End Sub

    ' The position that the pad last read once the drive stands still.
    Public Function Settled() As Integer
        Dim was As Integer
        For i As Integer = 1 To 50
            was = Focuser.mCurrPos
            Thread.Sleep(300)
            If was = Focuser.mCurrPos AndAlso Not Focuser.mIsRunning Then Exit For
        Next
        Return was
    End Function

    ' Makes the drive take this as its position (as Set Position does), so that a test starts from it.
    Public Sub StartAt(ByVal position As Integer)
        OnPad(Sub() Pad.DataSend(":Y" & position & "#"))
        WaitFor(Function() Settled() = position, "started at " & position)
    End Sub
End Class
