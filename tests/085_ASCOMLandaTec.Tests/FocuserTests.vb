Imports System.Diagnostics
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports ASCOM
Imports ASCOM.LandaTec
Imports Xunit

' The driver as a client creates it, on the stand-in controller (bin/Devices.exe landatec 2: firmware 2, -10.125 C)
' that socat links as the hidraw-like device file where the HidLibrary stand-in looks ($HID_DEVICES).
Public Class FocuserTests
    Implements IDisposable

    ''' <summary>
    ''' The profile key for this driver, used by the profile checks below.
    ''' </summary>
    Private Const ID As String = "ASCOM.LandaTec.Focuser"
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "hid085tests" & Process.GetCurrentProcess().Id)
    Private Shared ReadOnly Link As String = Path.Combine(Folder, "04d8_f976")
    Private ReadOnly log As New List(Of String)
    ''' <summary>
    ''' Not ReadOnly, because StartDevice replaces the process when the replaced-unit test restarts
    ''' the device.
    ''' </summary>
    Private device As Process
    Private ReadOnly drv As Focuser
    Private ReadOnly profile As New Helper.Profile With {.DeviceTypeV = "Focuser"}

    Public Sub New()
        If Directory.Exists(Folder) Then Directory.Delete(Folder, True)
        Directory.CreateDirectory(Folder)
        Environment.SetEnvironmentVariable("HID_DEVICES", Folder)
        Environment.SetEnvironmentVariable("ASCOM_PROFILE", Path.Combine(Folder, "profile"))
        Focuser.RegisterASCOM(GetType(Focuser))
        StartDevice()
        drv = New Focuser()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        drv.Connected = False
        StopDevice()
    End Sub

    Private Sub StartDevice()
        Dim root = AppDomain.CurrentDomain.BaseDirectory
        ' Walks up from the test binaries until it finds the solution file. TrimEnd lets
        ' GetDirectoryName step up one folder instead of only dropping the trailing slash.
        Do Until File.Exists(Path.Combine(root, "Robotics.slnx"))
            root = Path.GetDirectoryName(root.TrimEnd("/"c))
        Loop
        ' Clearing the log restarts line numbering at 1 for a new device process, so Line(1) means
        ' that process's first report.
        SyncLock log
            log.Clear()
        End SyncLock
        ' socat links a raw pty at Link and runs the device program on its other end under mono.
        ' Its stderr becomes the log.
        device = New Process With {.StartInfo = New ProcessStartInfo("socat", "pty,raw,echo=0,link=" & Link & " EXEC:""mono " & Path.Combine(root, "bin/Devices.exe") & " landatec 2 -10.125""") With {.UseShellExecute = False, .RedirectStandardError = True}}
        AddHandler device.ErrorDataReceived, Sub(s, e)
                                                 SyncLock log
                                                     If e.Data IsNot Nothing Then log.Add(e.Data)
                                                 End SyncLock
                                             End Sub
        device.Start()
        device.BeginErrorReadLine()
        ' Waits up to 5 s for the link. If it is still missing, setup continues and the test fails
        ' when the driver connects.
        For i = 1 To 100
            If File.Exists(Link) Then Exit For
            Thread.Sleep(50)
        Next
    End Sub

    Private Sub StopDevice()
        ' Kill is only called on a running process, because this test class may stop the device
        ' before Dispose calls StopDevice again.
        If Not device.HasExited Then device.Kill()
        device.WaitForExit()
        File.Delete(Link)
    End Sub

    ' The device's n-th log line: "<- report  -> reply  position p".
    Private Function Line(n As Integer) As String
        For i = 1 To 40
            SyncLock log
                If log.Count >= n Then Return log(n - 1)
            End SyncLock
            Thread.Sleep(50)
        Next
        Return ""
    End Function

    <Fact>
    Public Sub RegistersDefaults()
        Assert.Equal("LandaTec Focuser", profile.GetValue(ID, ""))
        ' ASCOMLinked starts at "0" after registration. The next test sees it set to "1" on
        ' connect and back to "0" on disconnect.
        Assert.Equal("0", profile.GetValue(ID, "ASCOMLinked"))
        Assert.Equal("5000", profile.GetValue(ID, "LastPos"))
        Focuser.UnregisterASCOM(GetType(Focuser))
        Assert.False(profile.IsRegistered(ID))
    End Sub

    <Fact>
    Public Sub ConnectsMovesAndReadsTheTemperature()
        drv.Connected = True
        Assert.True(drv.Connected)
        Assert.Equal("1", profile.GetValue(ID, "ASCOMLinked"))
        drv.Move(5400)                                   ' out 400, halved in step mode 0
        Assert.Equal(5400, drv.Position)
        Assert.False(drv.IsMoving)
        ' Moving 400 outward is sent as 66 with &H00C8 = 200 steps. The last byte is the default
        ' speed, 5.
        Assert.StartsWith("<- 00-66-00-C8-05", Line(1))
        drv.Move(4000)                                   ' in 1400: 700 steps, 2 * 256 + 188
        Assert.StartsWith("<- 00-68-02-BC-05", Line(2))
        Assert.Equal(-10.125, drv.Temperature)           ' two's complement sixteenths, &HFF5E
        drv.Connected = False
        Assert.False(drv.Connected)
        Assert.Equal("0", profile.GetValue(ID, "ASCOMLinked"))
    End Sub

    <Fact>
    Public Sub RefusesToMoveWhileCompensatingAndKeepsThePosition()
        drv.Connected = True
        drv.TempComp = True
        Assert.True(drv.TempComp)
        ' Only the exception type is checked here. The position and the moving flag must stay
        ' unchanged.
        Assert.Throws(Of InvalidOperationException)(Sub() drv.Move(6000))
        Assert.Equal(5000, drv.Position)
        Assert.False(drv.IsMoving)
        drv.TempComp = False
        drv.Move(6000)
        ' The fourth log line carries the 1000-unit move, halved to 500 steps.
        Assert.EndsWith("position 500", Line(4))
    End Sub

    <Fact>
    Public Sub ReopensAReplacedUnitAndDropsTheLinkToAGoneOne()
        drv.Connected = True
        StopDevice()
        StartDevice()
        ' The driver stays connected across the swap. The new device starts from its own zero, so
        ' the 400-unit move, halved, logs position 200.
        drv.Move(5400)
        Assert.EndsWith("position 200", Line(1))
        Assert.Equal(-10.125, drv.Temperature)
        StopDevice()
        ' Once the unit is gone, a move fails and also drops the connection. The driver keeps its
        ' last known position, 5400, and neither temperature reads nor reconnects get through.
        Assert.Equal("No LandaTec Unit Detected.", Assert.ThrowsAny(Of Exception)(Sub() drv.Move(6000)).Message)
        Assert.False(drv.Connected)
        Assert.False(drv.IsMoving)
        Assert.Equal(5400, drv.Position)
        Assert.Equal("No LandaTec Unit Detected.", Assert.ThrowsAny(Of Exception)(Function() drv.Temperature).Message)
        Assert.Equal("No LandaTec Unit Detected.", Assert.ThrowsAny(Of Exception)(Sub() drv.Connected = True).Message)
    End Sub

    <Fact>
    Public Sub SetupDialogEditsThisDriversSettings()
        Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   timer.Stop()
                                   ' This driver shows the dialog form from the ASCOM.QuavaRen
                                   ' namespace, but the speed it saves lands under this driver's
                                   ' ID.
                                   Dim f = Application.OpenForms.OfType(Of ASCOM.QuavaRen.SetupDialogForm)().First()
                                   f.Speed.Value = 7
                                   f.OK_Button.PerformClick()
                               End Sub
        timer.Start()
        drv.SetupDialog()
        Assert.Equal("7", profile.GetValue(ID, "FSpeed"))
        drv.Connected = True
        drv.Move(5300)
        ' An outward 300, halved, gives &H0096 = 150 steps, and the last byte is the speed of 7
        ' saved by the dialog.
        Assert.StartsWith("<- 00-66-00-96-07", Line(1))
    End Sub
End Class
