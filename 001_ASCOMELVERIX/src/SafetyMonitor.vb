Imports System.Globalization
Imports System.IO
Imports ASCOM.Utilities

''' <summary>
''' Safety monitor that judges the weather from the "single line data" file that the cloud sensor's
''' software rewrites at each reading. The settings are shared by every instance and the setup form; a new
''' driver reads them from the Profile and the setup dialog's OK writes them there.
''' The line holds these fields, separated by blanks:
'''   date time T V SkyT AmbT SenT Wind Hum DewPt Heater R W Since Now() c w r d C A
''' (T, V: temperature and wind units; R, W: rain and wet flags; c, w, r, d: cloud, wind, rain and daylight
''' conditions, 0 unknown, 1 clear/calm/dry/dark up to 3; C: 1 when the software asks to close the roof;
''' A: alert flag).
''' </summary>
Public Class SafetyMonitor

    Friend Shared traceState As Boolean = False
    Friend Shared diffSecsMaxDefault As String = "60"
    Friend Shared diffSecsMax As Integer = CInt(diffSecsMaxDefault)
    Friend Shared sldFname As String = ""

    ' Where the settings are kept in the Profile; the class name serves as the ProgId.
    Private Const driverID As String = "ASCOM.ELVERIX.SafetyMonitor"
    Private Const driverDescription As String = "ELVERIX safety monitor"
    Private Const traceStateProfileName As String = "Trace Level"
    Private Const diffSecsMaxProfileName As String = "Max Diff Secs"
    Private Const sldFnameProfileName As String = "SLD File"

    Private connectedState As Boolean

    ''' <summary>
    ''' A check within this many seconds of the last one gives the last result without reading the file again.
    ''' </summary>
    Private Const checkEverySecs As Integer = 5
    Private Shared lastCheck As DateTime = DateTime.MinValue
    Private Shared lastResult As Boolean
    Private Shared lastSafe As Boolean
    Private Shared lastValues(4) As Integer
    Private Shared tl As New TraceLogger("", "ELVERIX")

    Public Sub New()
        ReadProfile()
    End Sub

    Public Sub SetupDialog()
        Using F As New SetupDialogForm()
            If F.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                WriteProfile()
            End If
        End Using
    End Sub

    Public Property Connected As Boolean
        Get
            Return connectedState
        End Get
        Set(value As Boolean)
            tl.LogMessage("Connected Set", value.ToString())
            connectedState = value
        End Set
    End Property

    ''' <summary>
    ''' Safe while connected and the file passes CheckFile and reports safe; unsafe otherwise.
    ''' </summary>
    Public ReadOnly Property IsSafe As Boolean
        Get
            Dim safe As Boolean, v(4) As Integer
            Return connectedState AndAlso CheckFile(safe, v(0), v(1), v(2), v(3), v(4)) AndAlso safe
        End Get
    End Property

    Public ReadOnly Property Description As String
        Get
            Return driverDescription
        End Get
    End Property

    Public ReadOnly Property DriverInfo As String
        Get
            Return driverDescription & " from a single line data file. Version: " & DriverVersion
        End Get
    End Property

    Public ReadOnly Property DriverVersion As String
        Get
            Dim v As Version = Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Return v.Major & "." & v.Minor
        End Get
    End Property

    Public ReadOnly Property InterfaceVersion As Short
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return "ELVERIX"
        End Get
    End Property

    Public ReadOnly Property SupportedActions As ArrayList
        Get
            Return New ArrayList()
        End Get
    End Property

    Friend Shared Sub ReadProfile()
        Using driverProfile As New Profile()
            driverProfile.DeviceType = "SafetyMonitor"
            traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, String.Empty, "False"))
            diffSecsMax = Convert.ToInt32(driverProfile.GetValue(driverID, diffSecsMaxProfileName, String.Empty, diffSecsMaxDefault))
            sldFname = driverProfile.GetValue(driverID, sldFnameProfileName, String.Empty, "")
        End Using
        tl.Enabled = traceState
    End Sub

    Friend Shared Sub WriteProfile()
        Using driverProfile As New Profile()
            driverProfile.DeviceType = "SafetyMonitor"
            driverProfile.WriteValue(driverID, traceStateProfileName, traceState.ToString())
            driverProfile.WriteValue(driverID, diffSecsMaxProfileName, diffSecsMax.ToString())
            driverProfile.WriteValue(driverID, sldFnameProfileName, sldFname)
        End Using
    End Sub

    ''' <summary>
    ''' Forgets when the file was last checked, so that the next CheckFile reads it.
    ''' </summary>
    Friend Shared Sub ResetCheckTime()
        lastCheck = DateTime.MinValue
    End Sub

    ''' <summary>
    ''' Reads sldFname: False when it can't be read, is older than diffSecsMax seconds or holds no whole line.
    ''' Safe while the software asks for no roof close (C = 0). Cloud cover is c, sky brightness d, wet flag W;
    ''' sky temperature is SkyT in the file's units; sky quality is how much colder the sky is than the air.
    ''' </summary>
    Friend Shared Function CheckFile(ByRef isSafe As Boolean, ByRef cloudCover As Integer, ByRef skyTemperature As Integer, ByRef skyBrightness As Integer, ByRef skyQuality As Integer, ByRef wetFlag As Integer) As Boolean
        If (DateTime.Now - lastCheck).TotalSeconds >= checkEverySecs Then
            lastCheck = DateTime.Now
            lastResult = ReadFile()
        End If
        isSafe = lastSafe
        cloudCover = lastValues(0)
        skyTemperature = lastValues(1)
        skyBrightness = lastValues(2)
        skyQuality = lastValues(3)
        wetFlag = lastValues(4)
        Return lastResult
    End Function

    Private Shared Function ReadFile() As Boolean
        tl.Enabled = traceState
        lastSafe = False
        Try
            Dim line As String = File.ReadAllText(sldFname)
            Dim age As Double = (DateTime.Now - File.GetLastWriteTime(sldFname)).TotalSeconds
            tl.LogMessage("CheckFile", sldFname & " (" & CInt(age) & " s old): " & line)
            If age > diffSecsMax Then
                tl.LogMessage("CheckFile", "The file is older than " & diffSecsMax & " s")
                Return False
            End If
            Dim f As String() = line.Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            If f.Length < 21 Then
                tl.LogMessage("CheckFile", "The line holds " & f.Length & " fields, not 21")
                Return False
            End If
            Dim skyT As Double = Double.Parse(f(4), CultureInfo.InvariantCulture)
            Dim ambT As Double = Double.Parse(f(5), CultureInfo.InvariantCulture)
            lastValues(0) = Integer.Parse(f(15))
            lastValues(1) = CInt(Math.Round(skyT))
            lastValues(2) = Integer.Parse(f(18))
            lastValues(3) = CInt(Math.Round(ambT - skyT))
            lastValues(4) = Integer.Parse(f(12))
            lastSafe = Integer.Parse(f(19)) = 0
            tl.LogMessage("CheckFile", If(lastSafe, "SAFE", "UNSAFE"))
            Return True
        Catch ex As Exception
            tl.LogMessage("CheckFile", "Can't read " & sldFname & ": " & ex.Message)
            Return False
        End Try
    End Function

End Class
