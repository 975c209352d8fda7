' Implements the ASCOM ITelescope interface over a serial link to a mount controller. Every
' exchange goes through CommandString, CommandBool or CommandBlind, which wrap short commands as
' "#:cmd#". CommandString and CommandBool first wait on the shared m_bActive flag, which
' CommandString holds while it talks to the port. Position and status reads (RA, Dec, Alt, Az,
' sidereal time, slewing, parking) are throttled against the sTimer stopwatch. They return cached
' g_ values until their next-read time passes, or while a command or SetTracking is in progress.
' Targets are written to the controller with Sr/Sd before slews and syncs, Slewing adds a settle
' time after motion stops, and Park and Unpark drive the controller through progress forms while
' polling its state.
Option Strict On
Option Explicit On

Imports ASCOM
Imports ASCOM.Helper
Imports ASCOM.Utilities
Imports ASCOM.Interface
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

<Guid("8d2003f7-e63a-4d35-95d8-2a7946d48082")> <ClassInterface(ClassInterfaceType.None)> Partial Public Class Telescope

    Implements ITelescope        ' Note ITelescope not ITelescopeV2 - I want to remain compatible with V1 for the time being

#Region "Variables"
    '
    ' Driver ID and descriptive string that shows in the Chooser
    '
    Private Shared s_csDriverDescription As String = "Pulsar Telescope"

    ''' <summary>
    ''' One rate object per axis; New AxisRates(2) {} gives indices 0 to 2. The constructor fills
    ''' them in primary, secondary, tertiary order, and AxisRates relies on that order when it maps
    ''' an axis to an index.
    ''' </summary>
    Private m_AxisRates As AxisRates() = New AxisRates(2) {}
    ''' <summary>
    ''' Handed out unchanged by the TrackingRates property; TrackingRate itself only accepts
    ''' sidereal.
    ''' </summary>
    Private m_TrackingRates As TrackingRates

    Private m_dPrevRA As Double
    Private m_dPrevDec As Double
    Private m_dRARes As Double
    Private m_dDecRes As Double
    Private m_dAlt As Double
    Private m_dAz As Double

    ''' <summary>
    ''' Slewing returns False at once, without asking the controller, while this is False. Inside
    ''' the getter it stays True while the mount moves or the settle time runs, and is cleared when
    ''' the settle time expires or a slew is aborted.
    ''' </summary>
    Private m_bSlewing As Boolean
    ''' <summary>
    ''' When True, Slewing reports the controller's IsSlewing answer directly and skips the
    ''' settle-time bookkeeping.
    ''' </summary>
    Private m_bStartingSlew As Boolean
    ''' <summary>
    ''' Tick count at which the settle time ends. Slewing pushes it forward on every poll that still
    ''' sees motion, so it counts from the last moving poll, not from the start of the slew.
    ''' </summary>
    Private m_lAsyncEndTix As Integer

    ''' <summary>
    ''' Selects the target string format: False sends hours/degrees and minutes with one decimal,
    ''' True sends full hours/degrees, minutes and seconds.
    ''' </summary>
    Private m_bLongFormat As Boolean
    ''' <summary>
    ''' Settle time in seconds added after motion stops; SlewSettleTime only accepts 0 to 100.
    ''' </summary>
    Private m_iSettleTime As Short = 10

    Private m_dTargetRA As Double
    ''' <summary>
    ''' The target getters throw until the matching setter has had the value accepted by the
    ''' controller.
    ''' </summary>
    Private m_bTargetRAValid As Boolean

    Private m_dTargetDec As Double
    Private m_bTargetDecValid As Boolean

    ''' <summary>
    ''' Delimiters passed to the Util formatting calls when target RA and Dec strings are built for
    ''' the Sr and Sd commands.
    ''' </summary>
    Private m_sRADelimHrs As String
    Private m_sRADelimMin As String
    Private m_sRADelimSec As String

    Private m_sDecDelimDeg As String
    Private m_sDecDelimMin As String
    Private m_sDecDelimSec As String

    ''' <summary>
    ''' Updated each time SiteLatitude is read from the controller.
    ''' </summary>
    Private m_dLat As Double

    Private m_sAzDelimDeg As String
    Private m_sAzDelimMin As String
    Private m_sAzDelimSec As String

    ''' <summary>
    ''' Returned by the TrackingRate getter; the setter validates but never changes it.
    ''' </summary>
    Private m_eTrackingRate As DriveRates
    Private m_iMinimumPulseGuideDuration As Integer
    ''' <summary>
    ''' Seconds added to the time sent with the SL command by the UTCDate setter.
    ''' </summary>
    Private m_iSecOffSet As Integer
    ''' <summary>
    ''' When False, the UTCDate getter returns Nothing (the minimum Date) and the setter sends
    ''' nothing.
    ''' </summary>
    Private m_bUpdateTime As Boolean

    ''' <summary>
    ''' Chooses which YSSn,1 command SetTracking sends to start tracking; only the values 1 to 6
    ''' send anything.
    ''' </summary>
    Private m_iTrackingRate As Integer

    ''' <summary>
    ''' PulseGuide sends RG once while this is False and then sets it. Slewing clears it when a slew
    ''' ends or is aborted, so the next pulse sends RG again.
    ''' </summary>
    Private m_bGuideRateSet As Boolean
    Private m_bAutomatedTracking As Boolean

    ''' <summary>
    ''' Every access to frmStatus and frmPEC is guarded by these flags, so the forms can be absent
    ''' whenever the flags are False.
    ''' </summary>
    Private blnFrmStatusOpen As Boolean
    Private blnFrmPECOpen As Boolean

    Private frmStatus As FormStatus = Nothing
    Private frmPEC As FormPEC = Nothing
    Private frmTheSky As FormTheSky = Nothing

    Private blnErrorBoardShowing As Boolean
    ''' <summary>
    ''' Retry counter for GetVersion, reset to zero at the start of each call.
    ''' </summary>
    Private intRetry As Integer = 0
#End Region

    ''' <summary>
    ''' Creates the helper objects that every command needs, so a Telescope must be constructed
    ''' before any property or method talks to the port. Both targets start invalid, so
    ''' TargetRightAscension and TargetDeclination throw until they are first set.
    ''' </summary>
    Public Sub New()
        m_AxisRates(0) = New AxisRates(TelescopeAxes.axisPrimary)
        m_AxisRates(1) = New AxisRates(TelescopeAxes.axisSecondary)
        m_AxisRates(2) = New AxisRates(TelescopeAxes.axisTertiary)
        m_TrackingRates = New TrackingRates
        m_Serial = New ASCOM.Helper.Serial
        m_Util = New ASCOM.Helper.Util
        m_Profile = New ASCOM.Utilities.Profile
        m_bTargetRAValid = False
        m_bTargetDecValid = False
    End Sub

#Region "COM Registration"
    ''' <summary>
    ''' Registers or removes the driver in the ASCOM profile store so that the Chooser can list it
    ''' under its ID with s_csDriverDescription.
    ''' </summary>
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
        ' === Mar 2005 ASCOM Registration assistance ======================================================
        '
        ' PURPOSE:      To automate the Platform3 registration process for .NET and Helper components
        '
        ' ==================================================================================================
        Dim P As ASCOM.Helper.Profile
        P = New ASCOM.Helper.Profile()
        ' The device type must be set before Register or Unregister so that the entry is filed
        ' under telescope drivers.
        P.DeviceTypeV = "Telescope"
        If bRegister Then
            P.Register(s_csDriverID, s_csDriverDescription)
        Else
            P.Unregister(s_csDriverID)
        End If
        ' A failure while releasing the COM object is swallowed, so registration succeeds even if
        ' the release throws.
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(P)
        Catch ex As Exception
        End Try
        P = Nothing

    End Sub

    ''' <summary>
    ''' Called by COM registration of the assembly; the Type argument is not used.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub
#End Region

    ''' <summary>
    ''' Sends the stop command first and then raises m_bAbortSlew, which Park's wait loop and the
    ''' Slewing getter check. The parked test comes after the stop is sent, so a parked mount still
    ''' receives Q before the exception.
    ''' </summary>
    Public Sub AbortSlew() Implements ITelescope.AbortSlew
        CheckConnected()

        '--Replace AbortSlew with a proper abort slew command sent to the controller
        CommandBlind("Q")

        m_bAbortSlew = True

        ' VB's Or evaluates both sides, so IsMountParked queries the controller with YGk here even
        ' when m_bParked is already True.
        If m_bParked Or IsMountParked() Then
            Throw New ASCOM.DriverException("The scope is parked.", &H80040415)
        End If
    End Sub

    ''' <summary>
    ''' The mount type comes from YGM on every read. Only the reply "1" maps to German polar; any
    ''' other reply, including an empty string after a timeout, maps to polar.
    ''' </summary>
    Public ReadOnly Property AlignmentMode() As AlignmentModes Implements ITelescope.AlignmentMode
        Get
            CheckConnected()

            Dim strMountType As String
            Dim eMountType As AlignmentModes

            strMountType = CommandString("YGM")

            If strMountType = "1" Then
                eMountType = AlignmentModes.algGermanPolar
            Else
                eMountType = AlignmentModes.algPolar
            End If

            If blnFrmStatusOpen Then
                frmStatus.lblAlignmentMode.Text = "AlignmentMode " & CInt(eMountType)
                frmStatus.lblAlignmentMode.Refresh()
                Debug.Print("AlignmentMode " & CInt(eMountType))
            End If

            AlignmentMode = eMountType

        End Get
    End Property

    ''' <summary>
    ''' Throttled read. Below the next-read time, or while CommandString holds m_bActive or
    ''' SetTracking runs, the cached g_dAlt is returned with no serial traffic. Otherwise GA is
    ''' queried and the next-read time is set. For example, a fresh read at 5000 ms elapsed blocks
    ''' new reads until 5000 plus m_Coord_Upd_Interval.
    ''' </summary>
    Public ReadOnly Property Altitude() As Double Implements ITelescope.Altitude

        Get

            ' sTimer is one stopwatch shared by all throttled reads; it is started lazily by
            ' whichever read comes first.
            If Not (sTimer.IsRunning) Then
                sTimer.Start()
            End If

            Dim sTimeX As Long
            sTimeX = sTimer.ElapsedMilliseconds

            If sTimeX < m_lNextAlt Or m_bActive = True Or m_bSettingTracking = True Then
                If blnFrmStatusOpen Then
                    frmStatus.lblAltThrottle.Text = "Throttle ON "
                    frmStatus.lblAltThrottle.Refresh()
                    Debug.Print("Throttle ...")
                End If
                ' The cached path skips CheckConnected, so a cached altitude is returned even
                ' after the port has closed.
                Altitude = g_dAlt
            Else

                CheckConnected()

                Dim strTemp As String

                strTemp = CommandString("GA")
                Altitude = m_Util.DMSToDegrees(strTemp)

                ' A value outside plus or minus 90 degrees triggers one re-read. The second result
                ' is stored as it comes, whatever its range. The error counter only advances when
                ' the status form is open.
                If Altitude < -90 Or Altitude > 90 Then
                    If blnFrmStatusOpen Then
                        m_iSecondChanceErrors = m_iSecondChanceErrors + 1
                        frmStatus.lblErrorMessage.Text = "Error in Altitude : " & CStr(Altitude) & " Run Again .." & m_iSecondChanceErrors.ToString
                        frmStatus.lblErrorMessage.Refresh()
                    End If
                    Altitude = m_Util.DMSToDegrees(CommandString("GA"))
                End If

                g_dAlt = Altitude
                ' Setting the next-read time here, after a successful query, means a failed
                ' CommandString leaves the old deadline in place, and the next call tries again.
                m_lNextAlt = sTimeX + m_Coord_Upd_Interval

                If blnFrmStatusOpen Then
                    frmStatus.lblAltThrottle.Text = "Throttle Off "
                    frmStatus.lblAltThrottle.Refresh()
                    Debug.Print("Throttle Updated ..")
                End If

            End If

        End Get
    End Property

    Public ReadOnly Property ApertureArea() As Double Implements ITelescope.ApertureArea
        Get
            Throw New ASCOM.PropertyNotImplementedException("ApertureArea", False)
        End Get
    End Property

    Public ReadOnly Property ApertureDiameter() As Double Implements ITelescope.ApertureDiameter
        Get
            Throw New ASCOM.PropertyNotImplementedException("ApertureDiameter", False)
        End Get
    End Property

    ''' <summary>
    ''' Homing is not supported (see CanFindHome and FindHome), so this is always False.
    ''' </summary>
    Public ReadOnly Property AtHome() As Boolean Implements ITelescope.AtHome
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Reports the cached park flag without asking the controller. Park, Unpark, IsMountParked and
    ''' SetTracking keep this flag up to date.
    ''' </summary>
    Public ReadOnly Property AtPark() As Boolean Implements ITelescope.AtPark
        Get
            CheckConnected()

            Return m_bParked

        End Get
    End Property

    ''' <summary>
    ''' Maps the axis to the array built in the constructor. An axis value outside the three enum
    ''' members returns Nothing.
    ''' </summary>
    Public Function AxisRates(ByVal Axis As TelescopeAxes) As IAxisRates Implements ITelescope.AxisRates

        CheckConnected()

        Select Case Axis
            Case TelescopeAxes.axisPrimary
                Return m_AxisRates(0)

            Case TelescopeAxes.axisSecondary
                Return m_AxisRates(1)

            Case TelescopeAxes.axisTertiary
                Return m_AxisRates(2)

        End Select

        ' Not really need but keeps the compiler happy
        Return Nothing

    End Function

    ''' <summary>
    ''' Same throttling scheme as Altitude, using m_lNextAz and g_dAz, but the GZ reply has no range
    ''' check and no re-read.
    ''' </summary>
    Public ReadOnly Property Azimuth() As Double Implements ITelescope.Azimuth

        Get

            If Not (sTimer.IsRunning) Then
                sTimer.Start()
            End If

            Dim sTimeX As Long
            sTimeX = sTimer.ElapsedMilliseconds

            If sTimeX < m_lNextAz Or m_bActive = True Or m_bSettingTracking = True Then

                If blnFrmStatusOpen Then
                    frmStatus.lblAzThrottle.Text = "Throttle ON "
                    frmStatus.lblAzThrottle.Refresh()
                    Debug.Print("Throttle ...")
                End If
                Azimuth = g_dAz
            Else
                CheckConnected()
                Debug.Print("A")
                Azimuth = m_Util.DMSToDegrees(CommandString("GZ"))

                g_dAz = Azimuth
                m_lNextAz = sTimeX + m_Coord_Upd_Interval

                If blnFrmStatusOpen Then
                    frmStatus.lblAzThrottle.Text = "Throttle Off "
                    frmStatus.lblAzThrottle.Refresh()
                    Debug.Print("Throttle Updated ..")
                End If

            End If

        End Get
    End Property

    Public ReadOnly Property CanFindHome() As Boolean Implements ITelescope.CanFindHome
        Get
            Return False
        End Get
    End Property

    Public Function CanMoveAxis(ByVal Axis As TelescopeAxes) As Boolean Implements ITelescope.CanMoveAxis
        Return False
    End Function

    ''' <summary>
    ''' Asks the controller with YGh on every read, with no CheckConnected. Park calls this at the
    ''' top of each attempt, so a False here makes Park throw before anything moves.
    ''' </summary>
    Public ReadOnly Property CanPark() As Boolean Implements ITelescope.CanPark
        Get
            Dim strCanpark As String = ""

            strCanpark = CommandString("YGh")
            ' A reply longer than one character is treated as noise, and the command is sent once
            ' more. The second answer is used whatever it is.
            If strCanpark.Length > 1 Then
                strCanpark = CommandString("YGh")
                Debug.Print("Yes - 2")
            End If

            ' Only "1" means parking is supported; "0", an empty reply and anything else all give
            ' False.
            If strCanpark = "1" Then
                CanPark = True
            Else
                If strCanpark = "0" Then
                    CanPark = False
                Else
                    CanPark = False
                End If
            End If

            If blnFrmStatusOpen Then
                frmStatus.lblParkStatus.Text = "CanPark : " & strCanpark & " " & CStr(CanPark)
                frmStatus.lblParkStatus.Refresh()
            End If

        End Get

    End Property

    ''' <summary>
    ''' PulseGuide is implemented with timed move and stop commands, so guiding is advertised even
    ''' though the guide rates cannot be set.
    ''' </summary>
    Public ReadOnly Property CanPulseGuide() As Boolean Implements ITelescope.CanPulseGuide
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSetDeclinationRate() As Boolean Implements ITelescope.CanSetDeclinationRate
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetGuideRates() As Boolean Implements ITelescope.CanSetGuideRates
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetPark() As Boolean Implements ITelescope.CanSetPark
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetPierSide() As Boolean Implements ITelescope.CanSetPierSide
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetRightAscensionRate() As Boolean Implements ITelescope.CanSetRightAscensionRate
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Tracking can be switched through SetTracking, which sends the YSS commands.
    ''' </summary>
    Public ReadOnly Property CanSetTracking() As Boolean Implements ITelescope.CanSetTracking
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSlew() As Boolean Implements ITelescope.CanSlew
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSlewAltAz() As Boolean Implements ITelescope.CanSlewAltAz
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSlewAltAzAsync() As Boolean Implements ITelescope.CanSlewAltAzAsync
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSlewAsync() As Boolean Implements ITelescope.CanSlewAsync
        Get
            ' SlewToCoordinatesAsync and SlewToTargetAsync exist; the synchronous SlewToTarget is
            ' built on top of SlewToTargetAsync.
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSync() As Boolean Implements ITelescope.CanSync
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSyncAltAz() As Boolean Implements ITelescope.CanSyncAltAz
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property CanUnpark() As Boolean Implements ITelescope.CanUnpark
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Sends a command without reading any reply. In non-raw mode the command is wrapped as
    ''' "#:cmd#". In raw mode it is sent verbatim, followed by a 300 ms pause. It neither calls Wait
    ''' nor sets m_bActive, so it can be sent while a CommandString exchange is waiting for its
    ''' reply.
    ''' </summary>
    Public Sub CommandBlind(ByVal strCommand As String, Optional ByVal Raw As Boolean = False) Implements ITelescope.CommandBlind

        Try
            ' An empty command returns without touching the port; the Finally block still runs and
            ' clears m_bBlindActive.
            If strCommand = "" Then Exit Sub

            If Raw = True Then
                m_Serial.ClearBuffers()
                m_Serial.Transmit(strCommand)
                m_Util.WaitForMilliseconds(300)
            Else
                ' While this is True, PulseGuide refuses to start a new pulse; the Finally block
                ' clears it on every exit path.
                m_bBlindActive = True

                m_Serial.ClearBuffers()

                m_Serial.Transmit("#:" & strCommand & "#")
            End If

            If blnFrmStatusOpen Then
                frmStatus.lblCommandBlind.Text = "Blind : Successful - " & strCommand & "  (" & Now.TimeOfDay.ToString() & ")"

                frmStatus.lblCommandBlind.Refresh()
            End If

        Catch ex As Exception

            If blnFrmStatusOpen = True And blnKeepStatusOpen = True Then
                frmStatus.lstError.Items.Add("Error " & ex.Message & " CommandBlind = " & strCommand)
            End If

            ' Exceptions whose message starts with "Timed" are swallowed, so a blind send that
            ' times out looks successful to the caller. Any other exception propagates.
            If ex.Message.StartsWith("Timed") = True Then
                ' Time-outs are ignored
            Else
                Throw ex
            End If

        Finally
            m_bBlindActive = False
        End Try

    End Sub

    ''' <summary>
    ''' Sends a command and reads exactly one character. Only "1" counts as True. It waits for
    ''' m_bActive to clear but does not set that flag itself. A timeout is swallowed, so the
    ''' function returns its default of False, and the target setters then report it as a rejection.
    ''' </summary>
    Public Function CommandBool(ByVal strCommand As String, Optional ByVal Raw As Boolean = False) As Boolean Implements ITelescope.CommandBool

        Dim strTemp As String

        Try

            Wait("CommandBool : " & strCommand)

            If blnFrmStatusOpen Then
                frmStatus.lblCommandBool.Text = "CmdBool " & strCommand
                frmStatus.lblCommandBool.Refresh()
            End If

            ' Pauses for m_WaitMilli before each command, to space out traffic. Park sets this to
            ' 0 for its polling and restores it to 180 afterwards.
            m_Util.WaitForMilliseconds(m_WaitMilli)

            ' Discarding stale bytes first ensures that the single character read back belongs to
            ' this command and not to an earlier late reply.
            m_Serial.ClearBuffers()

            If Raw Then
                m_Serial.Transmit(strCommand)
            Else
                m_Serial.Transmit("#:" & strCommand & "#")
            End If

            'Use the Receive Counted routine and wait for a single character in response
            strTemp = m_Serial.ReceiveCounted(1)

            ' Assess whether the returned characters indicate a true or false success : '1' = success
            If strTemp = "1" Then
                ' The retry below is limited to target-setting commands (Sr, Sd). It sends the
                ' command once more in wrapped form, even if the first attempt was raw.
                CommandBool = True
            Else
                CommandBool = False

                ' RA/DEC Testing hack
                If Left(strCommand, 2) = "Sr" Or Left(strCommand, 2) = "Sd" Then
                    m_Serial.ClearBuffers()
                    m_Serial.Transmit("#:" & strCommand & "#")
                    strTemp = m_Serial.ReceiveCounted(1)
                    If strTemp = "1" Then
                        CommandBool = True
                    Else
                        CommandBool = False
                    End If

                End If

            End If

            If blnFrmStatusOpen Then
                frmStatus.lblCommandBool.Text = "CmdBool : Returned " & CommandBool & "  (" & Now.TimeOfDay.ToString() & ")"
                frmStatus.lblCommandBool.Refresh()
            End If

        Catch ex As Exception

            If blnFrmStatusOpen = True And blnKeepStatusOpen = True Then
                frmStatus.lstError.Items.Add("Error " & ex.Message & " CommandBool = " & strCommand)
            End If

            If ex.Message.StartsWith("Timed") = True Then
                ' Time-outs are ignored
            Else
                Throw ex
            End If

        End Try


    End Function

    ''' <summary>
    ''' Returns the controller's reply as a string, in one of two modes. Raw mode sends the command
    ''' verbatim and has special handling for a few exact commands. Normal mode waits for m_bActive,
    ''' holds it, sends "#:cmd#", reads up to the '#' terminator and strips the last character.
    ''' Timeouts produce an empty string, a second read, or a cached RA for GR, depending on the
    ''' status form settings.
    ''' </summary>
    Public Function CommandString(ByVal strCommand As String, Optional ByVal Raw As Boolean = False) As String Implements ITelescope.CommandString

        Dim strTemp As String = ""

        Dim strUnFormatted As String = ""

        Dim i As Integer = 0

        Try

            ' An empty command returns an empty string without any serial traffic.
            If strCommand = "" Then
                CommandString = ""
                Exit Function
            End If

            ' Please Note This is the start of the new RAW command
            If Raw = True Then

                ' For these three raw commands the buffers are cleared, and then whatever has
                ' arrived after a fixed pause is read: 1000 ms for YPL and 200 ms for the others.
                ' A leading "1" on a YPD reply is dropped; for example, "1abc" becomes "abc"
                ' before formatting.
                If strCommand = "#:YPD#" Or strCommand = "o" Or strCommand = "#:YPL#" Then

                    m_Serial.ClearBuffers()
                    m_Serial.Transmit(strCommand)

                    If strCommand = "#:YPL#" Then
                        m_Util.WaitForMilliseconds(1000)
                    Else
                        m_Util.WaitForMilliseconds(200)
                    End If

                    strTemp = m_Serial.Receive()

                    If strCommand = "#:YPD#" AndAlso strTemp.StartsWith("1") Then
                        strTemp = strTemp.Substring(1, strTemp.Length - 1)
                    End If

                    strTemp = FormatbufString(strTemp)

                    CommandString = strTemp
                    Exit Function
                End If

                ' This raw command is sent without clearing the buffers or pausing, and the reply
                ' is read immediately.
                If strCommand = ":YPU#" Then

                    m_Serial.Transmit(strCommand)

                    strTemp = m_Serial.Receive()

                    strTemp = FormatbufString(strTemp)

                    CommandString = strTemp

                    Exit Function
                End If

                ' If the version reply starts with "1" ahead of the expected banner, the command
                ' is sent once more. The second reply is returned without passing through
                ' FormatbufString.
                If strCommand = "#:YV#" Then

                    m_Serial.ClearBuffers()
                    m_Serial.Transmit(strCommand)
                    m_Util.WaitForMilliseconds(200)

                    strTemp = m_Serial.Receive()
                    strTemp = FormatbufString(strTemp)

                    If strTemp.ToUpper.StartsWith("1PULSAR") = True Then
                        m_Serial.Transmit(strCommand)
                        m_Util.WaitForMilliseconds(200)
                        strTemp = m_Serial.Receive()
                    End If

                    CommandString = strTemp
                    Exit Function

                End If

                ' Every other raw command is sent with no buffer clear beforehand; the buffers are
                ' only cleared after the reply, at the end of this path.
                m_Serial.Transmit(strCommand)
                m_Util.WaitForMilliseconds(200)

                strTemp = m_Serial.Receive()

                strUnFormatted = strTemp

                ' For YGP only the exact replies "0,0#" and "1,0#" are accepted. Otherwise the
                ' command is re-sent up to four more times (i = 0 to 3), 200 ms apart, and if none
                ' matches, the reply is forced to "0,0#".
                If strCommand = "#:YGP#" Then

                    If strTemp = "0,0#" Or strTemp = "1,0#" Then
                        GoTo the_end
                    End If

                    If blnFrmStatusOpen Then
                        If frmStatus.chkBoxViewCommandString.Checked = True Then
                            If strUnFormatted.Contains("motor") Then
                                frmStatus.ListBox1.Items.Add("strCommand : " & strCommand & ", Answer RAW contained kamu : was " & strUnFormatted & " now " & strTemp)
                                frmStatus.ListBox1.TopIndex = frmStatus.ListBox1.Items.Count - 1
                            Else
                                frmStatus.ListBox1.Items.Add("strCommand : " & strCommand & ", Answer RAW : " & strTemp)
                                frmStatus.ListBox1.TopIndex = frmStatus.ListBox1.Items.Count - 1
                            End If
                        End If
                    End If

                    For i = 0 To 3
                        m_Serial.Transmit(strCommand)
                        m_Util.WaitForMilliseconds(200)
                        strTemp = m_Serial.Receive()
                        If strTemp = "0,0#" Or strTemp = "1,0#" Then
                            GoTo the_end
                        End If
                    Next
                    strTemp = "0,0#"

the_end:
                End If

                ' The raw path returns the formatted reply without removing a final character,
                ' unlike the normal path below.
                strUnFormatted = strTemp

                strTemp = FormatbufString(strTemp)


                If blnFrmStatusOpen Then
                    If frmStatus.chkBoxViewCommandString.Checked = True Then
                        If strUnFormatted.Contains("motor") Then
                            frmStatus.ListBox1.Items.Add("strCommand : " & strCommand & ", Answer RAW contained kamu : was " & strUnFormatted & " now " & strTemp)
                            frmStatus.ListBox1.TopIndex = frmStatus.ListBox1.Items.Count - 1
                        Else
                            frmStatus.ListBox1.Items.Add("strCommand : " & strCommand & ", Answer RAW : " & strTemp)
                            frmStatus.ListBox1.TopIndex = frmStatus.ListBox1.Items.Count - 1
                        End If
                    End If
                End If
                CommandString = strTemp
                m_Serial.ClearBuffers()
                Exit Function
            End If
            ' Please Note This is the start of the new Wait
            If sTimer.IsRunning = False Then
                sTimer.Start()
            End If

            ' Blocks while another CommandString holds m_bActive; Wait forcibly clears the flag if
            ' its counter passes 20.
            Wait("CommandString : " & strCommand)


            If blnFrmStatusOpen Then

                ' Shows the time between consecutive commands in the status form's group title;
                ' the first command after startup has no earlier time to compare with, so it is
                ' skipped.
                Dim lElapsed As Long = sTimer.ElapsedMilliseconds
                If g_lLastCommandTime > 0 Then
                    Dim lSinceLast As Long = lElapsed - g_lLastCommandTime
                    frmStatus.gbCommand.Text = "Command Data ( Read Speed " & lSinceLast.ToString & " ms)"
                    frmStatus.gbCommand.Refresh()
                End If

                g_lLastCommandTime = sTimer.ElapsedMilliseconds
            End If

            If blnFrmStatusOpen Then
                If frmStatus.chkBoxViewCommandString.Checked = True Then
                    frmStatus.ListBox1.Items.Add("strCommand : " & strCommand & ", m_bActive : " & m_bActive)
                    frmStatus.ListBox1.TopIndex = frmStatus.ListBox1.Items.Count - 1
                End If
            End If

            ' From here until the Finally block, every throttled property returns its cached
            ' value, and other CommandString and CommandBool calls wait in Wait.
            m_bActive = True


            m_Util.WaitForMilliseconds(m_WaitMilli)

            m_Serial.ClearBuffers()

            m_Serial.Transmit("#:" & strCommand & "#")

            ' A one-shot 6-second delay before the reply to the first GR is read after the flag is
            ' set. The flag is cleared so that later GR reads are not delayed.
            If blnCreateDummyTimeOut = True Then

                If strCommand = "GR" Then
                    m_Util.WaitForMilliseconds(6000)
                    blnCreateDummyTimeOut = False
                End If

            End If

            ' Reads up to and including the '#' terminator.
            strTemp = m_Serial.ReceiveTerminated("#")

            strUnFormatted = strTemp

            strTemp = FormatbufString(strTemp)


            If blnFrmStatusOpen Then

                If frmStatus.chkBoxViewCommandString.Checked = True Then
                    If strUnFormatted.Contains("motor") Then
                        frmStatus.ListBox1.Items.Add("strCommand : " & strCommand & ", Answer contained kamu : was " & strUnFormatted & " now " & strTemp)
                        frmStatus.ListBox1.TopIndex = frmStatus.ListBox1.Items.Count - 1
                    Else
                        frmStatus.ListBox1.Items.Add("strCommand : " & strCommand & ", Answer : " & strTemp)
                        frmStatus.ListBox1.TopIndex = frmStatus.ListBox1.Items.Count - 1
                    End If
                End If
            End If

            ' Drops the final character of the formatted reply. For example, "12:34:56#" comes
            ' back as "12:34:56", and an empty reply stays empty.
            If strTemp <> "" Then
                CommandString = Left(strTemp, Len(strTemp) - 1)
            Else
                CommandString = ""
            End If


            If blnFrmStatusOpen Then
                ' Replies to the five position queries update their own status labels and then
                ' jump past the general last-request label. YGd replies also skip that label, so
                ' display reads never overwrite it.
                If strCommand = "GZ" Or strCommand = "GS" Or strCommand = "GA" Or strCommand = "GR" Or strCommand = "GD" Then

                    Select Case strCommand

                        Case "GZ"
                            frmStatus.lblAZCommand.Refresh()

                        Case "GS"
                            frmStatus.lblLStCommand.Text = "LST : " & CommandString & " (" & Now.TimeOfDay.ToString() & ")"
                            frmStatus.lblLStCommand.Refresh()

                        Case "GA"
                            frmStatus.lblALTCommand.Refresh()

                        Case "GR"
                            frmStatus.lblRACommand.Text = "RA : " & CommandString & "  (" & Now.TimeOfDay.ToString() & ")"
                            frmStatus.lblRACommand.Refresh()


                        Case "GD"
                            frmStatus.lblDECCommand.Text = "DEC : " & CommandString & "  (" & Now.TimeOfDay.ToString() & ")"
                            frmStatus.lblDECCommand.Refresh()

                    End Select

                    GoTo GetOut

                End If


                If strCommand = "YGd" Then
                    GoTo next_area
                End If

                frmStatus.lblLastRequest.Text = strCommand & " - Returned " & CommandString & "  (" & Now.TimeOfDay.ToString() & ")"
                frmStatus.lblLastRequest.Refresh()

next_area:


            End If

GetOut:


            ' Clearing after the read drops any trailing bytes, so they cannot be taken as the
            ' reply to the next command.
            m_Serial.ClearBuffers()

            m_bActive = False
            ' Catch all to be used by RA/DEC errors not sure if it works though
        Catch ex As Exception

            If blnFrmStatusOpen Then
                frmStatus.lstError.Items.Add("Error " & ex.Message & " CommandString = " & strCommand & " Timed at : " & Now.ToLongTimeString)
                frmStatus.Refresh()
            End If

            ' Timeout path, where the result starts as an empty string. With the status form open
            ' and its throw option ticked, the exception propagates. With the form open otherwise,
            ' a second terminated read is tried. If that fails, or if the form is closed, a GR
            ' query falls back to the cached g_dRA formatted as H:M:S, and any other command
            ' returns empty.
            If ex.Message.StartsWith("Timed") = True Then

                CommandString = ""

                If blnFrmStatusOpen Then

                    If frmStatus.chkBoxThrowError.Checked = True Then
                        Throw ex
                    Else

                        Try
                            strTemp = m_Serial.ReceiveTerminated("#")

                            If strTemp <> "" Then
                                CommandString = Left(strTemp, Len(strTemp) - 1)
                            Else
                                CommandString = ""
                            End If
                            If blnFrmStatusOpen Then
                                frmStatus.lblErrorMessage.Text = "Trying Terminated Again : Returned " & CommandString
                                frmStatus.lblErrorMessage.Refresh()
                            End If

                            If blnFrmStatusOpen Then
                                frmStatus.lstError.Items.Add("Trying Terminated Again : Return " & CommandString)
                                frmStatus.Refresh()
                            End If

                        Catch ex1 As Exception
                            If blnFrmStatusOpen Then
                                frmStatus.lstError.Items.Add("Terminated Failed ex1: " & ex1.Message)
                                frmStatus.Refresh()
                            End If

                            ' This is not ideal but an uncatchable exception will be thrown if several Raw commands are rceived quickly
                            If strCommand = "GR" Then
                                CommandString = m_Util.HoursToHMS(g_dRA, ":", ":")
                            End If

                        End Try

                        If blnFrmStatusOpen Then
                            frmStatus.lblErrorMessage.Text = "Error " & ex.Message & " CommandString = " & strCommand & " Timed at : " & Now.ToLongTimeString
                            frmStatus.lblErrorMessage.Refresh()
                        End If

                    End If

                Else

                    ' This is not ideal but an uncatchable exception will be thrown if several Raw commands are rceived quickly
                    If strCommand = "GR" Then
                        CommandString = m_Util.HoursToHMS(g_dRA, ":", ":")
                    End If

                End If

            Else
                ' Exceptions other than timeouts return nothing and propagate to the caller.
                CommandString = ""
                Throw ex
            End If

        Finally
            ' Runs on every exit, including the early returns of the raw path, so m_bActive can
            ' never stay set after a CommandString call.
            m_bActive = False
        End Try
    End Function

    ''' <summary>
    ''' The getter reports the serial helper's state directly; the setter hands all connection work
    ''' to SetConnected.
    ''' </summary>
    Public Property Connected() As Boolean Implements ITelescope.Connected
        Get
            Return m_Serial.Connected
        End Get
        Set(ByVal Value As Boolean)
            SetConnected(Value)
        End Set
    End Property

    ''' <summary>
    ''' Same throttling scheme as Altitude, using m_lNextdec and g_dDec. A GD value outside plus or
    ''' minus 90 degrees is re-read once, and the second value is kept as it comes.
    ''' </summary>
    Public ReadOnly Property Declination() As Double Implements ITelescope.Declination

        Get

            If Not (sTimer.IsRunning) Then
                sTimer.Start()
            End If

            Dim sTimeX As Long
            sTimeX = sTimer.ElapsedMilliseconds

            If sTimeX < m_lNextdec Or m_bActive = True Or m_bSettingTracking = True Then
                If blnFrmStatusOpen Then
                    frmStatus.lblDECThrottle.Text = "Throttle ON "
                    frmStatus.lblDECThrottle.Refresh()
                    Debug.Print("Throttle DEC ...")
                End If
                Declination = g_dDec
            Else

                CheckConnected()

                Dim strTemp As String

                strTemp = CommandString("GD")
                Declination = m_Util.DMSToDegrees(strTemp)

                If Declination < -90 Or Declination > 90 Then
                    If blnFrmStatusOpen Then
                        m_iSecondChanceErrors = m_iSecondChanceErrors + 1
                        frmStatus.lblErrorMessage.Text = "Error Message : DEC Error - " & CStr(Declination) & " run again.. " & m_iSecondChanceErrors.ToString
                        frmStatus.lblErrorMessage.Refresh()
                    End If
                    Declination = m_Util.DMSToDegrees(CommandString("GD"))
                End If

                g_dDec = Declination

                If blnFrmStatusOpen Then
                    frmStatus.lblDECThrottle.Text = "Throttle Off "
                    frmStatus.lblDECThrottle.Refresh()
                    Debug.Print("Throttle DEC Updated ..")
                End If

                m_lNextdec = sTimeX + m_Coord_Upd_Interval

            End If

        End Get

    End Property

    ''' <summary>
    ''' Reported as zero because rate offsets are not supported (CanSetDeclinationRate is False);
    ''' writing it throws.
    ''' </summary>
    Public Property DeclinationRate() As Double Implements ITelescope.DeclinationRate
        Get
            Return 0.0
        End Get
        Set(ByVal Value As Double)
            Throw New ASCOM.PropertyNotImplementedException("DeclinationRate", True)
        End Set
    End Property

    Public ReadOnly Property Description() As String Implements ITelescope.Description
        Get
            Return s_csDriverDescription
        End Get
    End Property

    Public Function DestinationSideOfPier(ByVal RightAscension As Double, ByVal Declination As Double) As PierSide Implements ITelescope.DestinationSideOfPier
        Throw New ASCOM.MethodNotImplementedException("DestinationSideOfPier")
    End Function

    Public Property DoesRefraction() As Boolean Implements ITelescope.DoesRefraction
        Get
            Throw New ASCOM.PropertyNotImplementedException("DoesRefraction", False)
        End Get
        Set(ByVal Value As Boolean)
            Throw New ASCOM.PropertyNotImplementedException("DoesRefraction", True)
        End Set
    End Property

    Public ReadOnly Property DriverInfo() As String Implements ITelescope.DriverInfo
        Get
            DriverInfo = My.Application.Info.Title & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision
            If My.Application.Info.CompanyName <> "" Then DriverInfo = DriverInfo & vbNewLine & My.Application.Info.CompanyName
            If My.Application.Info.Copyright <> "" Then DriverInfo = DriverInfo & vbNewLine & My.Application.Info.Copyright
            If My.Application.Info.Description <> "" Then DriverInfo = DriverInfo & vbNewLine & My.Application.Info.Description

        End Get
    End Property

    Public ReadOnly Property DriverVersion() As String Implements ITelescope.DriverVersion
        Get
            ' Get our own assembly and report its version number
            DriverVersion = My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor
        End Get
    End Property

    ''' <summary>
    ''' Coordinates are exchanged with the controller as local topocentric values.
    ''' </summary>
    Public ReadOnly Property EquatorialSystem() As EquatorialCoordinateType Implements ITelescope.EquatorialSystem
        Get
            Return EquatorialCoordinateType.equLocalTopocentric
        End Get
    End Property

    Public Sub FindHome() Implements ITelescope.FindHome
        Throw New ASCOM.MethodNotImplementedException("FindHome")
    End Sub

    Public ReadOnly Property FocalLength() As Double Implements ITelescope.FocalLength
        Get
            Throw New ASCOM.PropertyNotImplementedException("FocalLength", False)
        End Get
    End Property

    Public Property GuideRateDeclination() As Double Implements ITelescope.GuideRateDeclination
        Get
            Throw New ASCOM.PropertyNotImplementedException("GuideRateDeclination", False)
        End Get
        Set(ByVal Value As Double)
            Throw New ASCOM.PropertyNotImplementedException("GuideRateDeclination", True)
        End Set
    End Property

    Public Property GuideRateRightAscension() As Double Implements ITelescope.GuideRateRightAscension
        Get
            Throw New ASCOM.PropertyNotImplementedException("GuideRateRightAscension", False)
        End Get
        Set(ByVal Value As Double)
            Throw New ASCOM.PropertyNotImplementedException("GuideRateRightAscension", True)
        End Set
    End Property

    ''' <summary>
    ''' Reports version 2 while implementing the original ITelescope contract, not ITelescopeV2.
    ''' </summary>
    Public ReadOnly Property InterfaceVersion() As Short Implements ITelescope.InterfaceVersion
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' PulseGuide blocks for the whole pulse and sends the stop before it returns, so no pulse is
    ''' ever in progress when this is read from the same caller.
    ''' </summary>
    Public ReadOnly Property IsPulseGuiding() As Boolean Implements ITelescope.IsPulseGuiding
        Get
            Return False
        End Get
    End Property

    Public Sub MoveAxis(ByVal Axis As TelescopeAxes, ByVal Rate As Double) Implements ITelescope.MoveAxis
        Throw New ASCOM.MethodNotImplementedException("MoveAxis")
    End Sub

    Public ReadOnly Property Name() As String Implements ITelescope.Name
        Get
            Return "Pulsar"
        End Get
    End Property

    ''' <summary>
    ''' Returns the controller's YGd reply. Park tests characters 0 and 16 of it to decide whether
    ''' the controller is showing RA/Dec.
    ''' </summary>
    Public ReadOnly Property Display() As String
        Get
            Return CommandString("YGd")

        End Get
    End Property

    ''' <summary>
    ''' Parks the mount. Each attempt checks CanPark and the current park state, then confirms that
    ''' the display shows RA/Dec, asking the user to Abort, Retry or Ignore if it does not. It then
    ''' sends YH, polls until slewing stops, and checks for the parked state, stopping tracking once
    ''' the mount is parked. The park state is written to the profile, and command pacing is
    ''' restored, on every exit.
    ''' </summary>
    Public Sub Park() Implements ITelescope.Park

        Dim i As Integer = 0
        Dim Response As DialogResult

        Try

            Do

                ' Clearing the abort flag at the start of each attempt means only an AbortSlew
                ' issued during this Park call interrupts the slewing loop below.
                m_bAbortSlew = False

                If CanPark = False Then
                    Throw New ASCOM.MethodNotImplementedException("Park")
                End If

                ' Returning here still runs the Finally block, so an already-parked mount also has
                ' IsParked written to the profile.
                If m_bParked Or IsMountParked() Then
                    Return
                End If


                CheckConnected()

                Dim strParkState As String
                strParkState = Display

                ' The length test guards the Substring calls. The display must start with R and
                ' have D at index 16, case-insensitive, for parking to go ahead without a prompt.
                If strParkState.Length > 16 AndAlso strParkState.Substring(0, 1).ToUpper = "R" AndAlso strParkState.Substring(16, 1).ToUpper = "D" Then
                    GoTo RADEC
                End If

                Response = System.Windows.Forms.MessageBox.Show("The Pulsar is not displaying the required data to allow Park. Please check and confirm that the Pulsar is showing the RA/DEC co-ordinates and that it is not on a menu level." & vbNewLine & vbNewLine & "Pulsar Displaying : " & strParkState, "Pulsar Park Manager", MessageBoxButtons.AbortRetryIgnore, MessageBoxIcon.Warning)
                System.Windows.Forms.Application.DoEvents()

                ' This exception's message does not start with "Timed", so the Catch below
                ' rethrows it to the caller.
                If Response = System.Windows.Forms.DialogResult.Abort Then
                    Throw New ASCOM.MethodNotImplementedException("Park")
                End If

            Loop While Response = System.Windows.Forms.DialogResult.Retry

            ' Ignore goes ahead with the park regardless of what the display shows, after an
            ' information box.
            If Response = System.Windows.Forms.DialogResult.Ignore Then
                System.Windows.Forms.MessageBox.Show("The Pulsar will now attempt to Park, if the Park fails then please check the Pulsar condition.", "Pulsar Park Manager", MessageBoxButtons.OK, MessageBoxIcon.Information)
                System.Windows.Forms.Application.DoEvents()
            End If

RADEC:


            ' Using disposes the progress form on every exit from this block, including the throws
            ' and the jump to Park_Exit.
            Using frmParkDisplay As New FormParking


                ' Removes the pre-send pause from the many queries made while parking; the Finally
                ' block sets it back to 180.
                m_WaitMilli = 0


                frmParkDisplay.TopMost = True
                frmParkDisplay.Show()

                ' RightAscension and Declination are throttled reads, so these labels may show
                ' cached values.
                frmParkDisplay.lblRightAscension.Text = "RA : " & m_Util.HoursToHMS(RightAscension, ":", ":")
                frmParkDisplay.lblDeclination.Text = "DEC : " & m_Util.DegreesToDMS(Declination, "° ", "' ")
                frmParkDisplay.lblDisplay.Text = Display

                frmParkDisplay.lblSiteDetails.Text = "Lat : " & FormatNumber(SiteLatitude, 4) & " Long : " & FormatNumber(SiteLongitude, 4)

                frmParkDisplay.lblStatus.Text = "Waiting for mount to move ...."
                System.Windows.Forms.Application.DoEvents()


                Dim strTemp As String

                ' Only a reply of "1" counts as accepted. Any other reply throws, and Finally
                ' still stores the unchanged park flag.
                strTemp = CommandString("YH")

                If strTemp <> "1" Then
                    Throw New ASCOM.DriverException("Controller rejected the park : " & strTemp, &H80040418)
                End If

                ' Gives the controller time to start moving before the first IsSlewing poll.
                m_Util.WaitForMilliseconds(2000)

StartCheck:

                ' Drives the "Parking" animation. i runs 0 to 4, is set to -1 at 4, and the
                ' increment at the bottom brings it back to 0, so the label cycles through five
                ' states, about one per second.
                i = 0
                While IsSlewing() = True
                    If i = 0 Then
                        frmParkDisplay.lblStatus.Text = "Mount is Parking"
                    ElseIf i = 1 Then
                        frmParkDisplay.lblStatus.Text = "Mount is Parking."
                    ElseIf i = 2 Then
                        frmParkDisplay.lblStatus.Text = "Mount is Parking.."
                    ElseIf i = 3 Then
                        frmParkDisplay.lblStatus.Text = "Mount is Parking..."
                    ElseIf i = 4 Then
                        frmParkDisplay.lblStatus.Text = "Mount is Parking...."
                        i = -1
                    Else
                        i = -1
                    End If

                    System.Windows.Forms.Application.DoEvents()

                    m_Util.WaitForMilliseconds(1000)
                    ' This is for the Parking
                    frmParkDisplay.lblDisplay.Text = Display

                    frmParkDisplay.lblRightAscension.Text = "RA : " & m_Util.HoursToHMS(RightAscension, ":", ":")
                    frmParkDisplay.lblDeclination.Text = "DEC : " & m_Util.DegreesToDMS(Declination, "° ", "' ")

                    ' m_bAbortSlew can be set by an AbortSlew call handled during DoEvents.
                    ' Calling AbortSlew here sends Q again and throws if the mount now reads as
                    ' parked.
                    If m_bAbortSlew = True Then
                        AbortSlew()
                    End If

                    i = i + 1

                End While


' i is not reset on entry and carries over from the animation loop. For example, entering with i =
' 0 while the mount is neither parking nor parked takes the exit_retry_loop path. That path
' retries at 1 s intervals until i reaches 6, so there are six checks before the exception.
Check_Park_Retry:
                Do

                    ' While the controller reports parking in progress, up to three 500 ms waits
                    ' are made. This inner loop leaves i at 3, so if the mount is still not
                    ' parked, the increment below ends the Do loop and the exception after it is
                    ' thrown.
                    If IsMountParking() = True Then
                        i = 0
                        Do While i < 3
                            m_Util.WaitForMilliseconds(500)
                            Application.DoEvents()
                            i = i + 1
                            If IsMountParking() = False Then
                                m_Util.WaitForMilliseconds(500)
                            End If
                        Loop

                    End If

                    If IsMountParked() = True Then
                        frmParkDisplay.lblDisplay.Text = Display
                        frmParkDisplay.lblRightAscension.Text = "RA : " & m_Util.HoursToHMS(RightAscension, ":", ":")
                        frmParkDisplay.lblDeclination.Text = "DEC : " & m_Util.DegreesToDMS(Declination, "° ", "' ")
                        System.Windows.Forms.Application.DoEvents()
                        m_Util.WaitForMilliseconds(2000)
                        ' Once the mount reads as parked, tracking is turned off through
                        ' SetTracking, which sends YSS0,0, verifies it with YGS and saves Tracking
                        ' to the profile, before the flags are set.
                        blnParkingWait = False
                        SetTracking(False, "Park")

                        m_bTracking = False
                        m_bParked = True
                        GoTo Park_Exit
                    End If
                    If IsMountParking() = False Then
                        GoTo exit_retry_loop
                    End If

                    i = i + 1
                Loop While i < 3

                frmParkDisplay.lblDisplay.Text = Display
                frmParkDisplay.lblRightAscension.Text = "RA : " & m_Util.HoursToHMS(RightAscension, ":", ":")
                frmParkDisplay.lblDeclination.Text = "DEC : " & m_Util.DegreesToDMS(Declination, "° ", "' ")
                Throw New ASCOM.DriverException("The mount did not successfully Park.", &H8004040E)


' Reached when the controller reports neither parking nor parked; each pass adds one to the shared
' counter i.
exit_retry_loop:
                i = i + 1
                If i < 6 Then
                    m_Util.WaitForMilliseconds(1000)
                    GoTo Check_Park_Retry
                End If

                frmParkDisplay.lblDisplay.Text = Display
                frmParkDisplay.lblRightAscension.Text = "RA : " & m_Util.HoursToHMS(RightAscension, ":", ":")
                frmParkDisplay.lblDeclination.Text = "DEC : " & m_Util.DegreesToDMS(Declination, "° ", "' ")

                m_bParked = False
                Throw New ASCOM.DriverException("The mount did not successfully Park for some unknown reason.", &H80040410)

Park_Exit:

            End Using

        Catch ex As Exception

            ' Timeouts are swallowed, so Park then returns normally with m_bParked as it stands.
            ' Every other exception, including the rejection and failed-park errors above,
            ' propagates after being logged.
            If blnFrmStatusOpen = True And blnKeepStatusOpen = True Then
                frmStatus.lstError.Items.Add("Error " & ex.Message & " Park ")
            End If

            If ex.Message.StartsWith("Timed") = True Then
                ' Time-outs are ignored
            Else
                Throw ex
            End If


        Finally

            ' Persisted on every exit, so the stored value always matches m_bParked at the moment
            ' Park returns or throws.
            m_Profile.WriteValue(s_csDriverID, "IsParked", m_bParked.ToString)

            blnParkingWait = False
            m_WaitMilli = 180

        End Try
    End Sub

    ''' <summary>
    ''' Throttled like the position reads, using m_lNextIsMountParking and g_bIsMountParking. Unlike
    ''' those reads, it still queries while SetTracking is running, and it does not call
    ''' CheckConnected. Only the YGj reply "1" means parking is in progress.
    ''' </summary>
    Private Function IsMountParking() As Boolean


        If Not (sTimer.IsRunning) Then
            sTimer.Start()
        End If

        Dim sTimeX As Long
        sTimeX = sTimer.ElapsedMilliseconds

        If sTimeX < m_lNextIsMountParking Or m_bActive = True Then
            If blnFrmStatusOpen Then
                frmStatus.lblIsMountParkingThrottle.Text = "Throttle Mount Parking - ON "
                frmStatus.lblIsMountParkingThrottle.Refresh()
                Debug.Print("Throttle Mount Parking ...")
            End If
            IsMountParking = g_bIsMountParking
        Else


            Dim strTemp As String

            strTemp = CommandString("YGj")

            If strTemp = "1" Then
                IsMountParking = True

            Else

                IsMountParking = False

            End If

            g_bIsMountParking = IsMountParking
            m_lNextIsMountParking = sTimeX + m_Coord_Upd_Interval

            If blnFrmStatusOpen Then
                frmStatus.lblIsMountParkingThrottle.Text = "Throttle Mount Parking - Off "
                frmStatus.lblIsMountParkingThrottle.Refresh()
                Debug.Print("Throttle Mount Parking Updated ..")
            End If

        End If

    End Function

    ''' <summary>
    ''' Not throttled: sends YGk on every call. "1" sets m_bParked and returns True; any other
    ''' non-empty reply clears it and returns False. Empty replies are retried, four attempts in
    ''' all, and if every attempt is empty the result is False with m_bParked left unchanged.
    ''' </summary>
    Public Function IsMountParked() As Boolean

        Dim i As Integer
        i = 0
        Dim strReply As String = ""
        Do
            strReply = CommandString("YGk")
            If strReply = "1" Then
                m_bParked = True
                Return True
            End If
            If strReply = "" Then
                i = i + 1
            Else
                m_bParked = False
                Return False
            End If
        Loop Until i > 3
        Return False

    End Function

    ''' <summary>
    ''' Synchronous pulse: sends a move in the chosen direction, blocks for Duration milliseconds,
    ''' then sends the stop for that direction. If the PEC form is open with its start box unticked,
    ''' the call returns without moving. Nothing is sent while a blind send is in progress, whether
    ''' or not the status form is open.
    ''' </summary>
    Public Sub PulseGuide(ByVal Direction As GuideDirections, ByVal Duration As Integer) Implements ITelescope.PulseGuide

        Dim strCode As String = ""


        If Not (sTimer.IsRunning) Then
            sTimer.Start()
        End If

        Dim sTimeMoveDone As Long
        Dim sTimeMoveSent As Long
        Dim sTimeStart As Long

        If blnFrmPECOpen = True Then
            If frmPEC.chkStartPulseGuiding.Checked = False Then
                frmPEC.lblMessage.Text = "Message : Pulse Guiding not Started ..."
                frmPEC.lblMessage.Refresh()
                Exit Sub
            End If

            sTimeStart = sTimer.ElapsedMilliseconds
        End If


        If m_bBlindActive = True Then
            If blnFrmStatusOpen Then
                frmStatus.lblPulseguide.Text = "Not completed the last PG yet : (" & Now.TimeOfDay.ToString() & ")"
                frmStatus.lblPulseguide.Refresh()
                Exit Sub
            End If
        Else

            ' Only the cached park flag is checked here; the controller is not queried.
            If m_bParked Then Throw New ASCOM.DriverException("The scope is parked.", &H80040415)

            ' Negative durations are rejected; zero is allowed and sends the move immediately
            ' followed by the stop.
            If Duration < 0 Then Throw New ASCOM.DriverException("Bad duration.", &H80040419)

            If m_bGuideRateSet = False Then
                CommandBlind("RG")
                m_bGuideRateSet = True
            End If

            ' A value outside the four directions leaves strCode empty, so the move and stop are
            ' sent as bare "M" and "Q".
            Select Case Direction
                Case (GuideDirections.guideNorth)
                    strCode = "n"
                    If blnFrmStatusOpen Then
                        frmStatus.lblPulseguide.Text = "Pulse Guiding North @ " & CStr(Duration) & " Now " & Now.TimeOfDay.ToString
                        frmStatus.lblPulseguide.Refresh()
                    End If

                Case (GuideDirections.guideSouth)
                    strCode = "s"
                    If blnFrmStatusOpen Then
                        frmStatus.lblPulseguide.Text = "Pulse Guiding South @ " & CStr(Duration) & " Now " & Now.TimeOfDay.ToString
                        frmStatus.lblPulseguide.Refresh()
                    End If

                Case (GuideDirections.guideEast)
                    strCode = "e"
                    If blnFrmStatusOpen Then
                        frmStatus.lblPulseguide.Text = "Pulse Guiding East @ " & CStr(Duration) & " Now " & Now.TimeOfDay.ToString
                        frmStatus.lblPulseguide.Refresh()
                    End If
                Case (GuideDirections.guideWest)
                    strCode = "w"

                    If blnFrmStatusOpen Then
                        frmStatus.lblPulseguide.Text = "Pulse Guiding West @ " & CStr(Duration) & " Now " & Now.TimeOfDay.ToString
                        frmStatus.lblPulseguide.Refresh()
                    End If
            End Select

            g_iPulseGuideOffSet = 0

            ' These timestamps feed the PEC form message. For example, a move sent at 1000 ms and
            ' finished at 1510 ms is reported as "Last movement took 510ms".
            sTimeMoveSent = sTimer.ElapsedMilliseconds()

            CommandBlind("M" & strCode)


            ' The pulse length is set entirely by this wait; the controller receives no duration.
            m_Util.WaitForMilliseconds(Duration)

            sTimeMoveDone = sTimer.ElapsedMilliseconds()

            If m_bBlindActive Then
                If blnFrmStatusOpen Then
                    frmStatus.lblPulseGuideStatus.Text = "Not Cancelled Pulse Guide : " & Now.TimeOfDay.ToString()
                    frmStatus.lblPulseGuideStatus.Refresh()
                End If
            Else
                If blnFrmStatusOpen Then
                    frmStatus.lblPulseGuideStatus.Text = "Cancelled Pulse Guide : " & Now.TimeOfDay.ToString()
                    frmStatus.lblPulseGuideStatus.Refresh()
                End If
            End If


            ' Guiding on DEC and RA at the same time: only the movement in this direction is stopped
            CommandBlind("Q" & strCode) ' It is strCode for the Pulsar and that is what I am after


            If blnFrmPECOpen = True Then
                frmPEC.lblMessage.Text = "Last movement took " & (sTimeMoveDone - sTimeMoveSent) & "ms. Total " & (sTimer.ElapsedMilliseconds() - sTimeStart) & "ms"
                frmPEC.lblMovement.Text = "Movement : None"
                Application.DoEvents()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Same throttling scheme as Declination, using m_lNextRA and g_dRA. The valid range is 0 up to
    ''' but not including 24 hours, with one re-read of GR when the value is outside it.
    ''' </summary>
    Public ReadOnly Property RightAscension() As Double Implements ITelescope.RightAscension

        Get
            ' Any exception, including CheckConnected failing, is swallowed. The getter then
            ' returns whatever value was assigned before the failure, or 0 if none was.
            Try

                If Not (sTimer.IsRunning) Then
                    sTimer.Start()
                End If

                Dim sTimeX As Long
                sTimeX = sTimer.ElapsedMilliseconds

                If sTimeX < m_lNextRA Or m_bActive = True Or m_bSettingTracking = True Then

                    If blnFrmStatusOpen Then
                        frmStatus.lblRAThrottle.Text = "Throttle ON "
                        frmStatus.lblRAThrottle.Refresh()
                        Debug.Print("Throttle RA...")
                    End If
                    RightAscension = g_dRA
                Else

                    CheckConnected()

                    Dim strTemp As String

                    strTemp = CommandString("GR")



                    RightAscension = m_Util.HMSToHours(strTemp)

                    If RightAscension < 0 Or RightAscension >= 24 Then
                        If blnFrmStatusOpen Then
                            m_iSecondChanceErrors = m_iSecondChanceErrors + 1
                            frmStatus.lblErrorMessage.Text = "Error Message : RA Error - " & CStr(RightAscension) & " run again.. " & m_iSecondChanceErrors.ToString
                            frmStatus.lblErrorMessage.Refresh()
                        End If

                        RightAscension = m_Util.HMSToHours(CommandString("GR"))
                    End If

                    g_dRA = RightAscension

                    m_lNextRA = sTimeX + m_Coord_Upd_Interval

                    If blnFrmStatusOpen Then
                        frmStatus.lblRAThrottle.Text = "Throttle Off "
                        frmStatus.lblRAThrottle.Refresh()
                        Debug.Print("Throttle RA Update ...")
                    End If

                End If
                ' Please note this try catch is to fix start up but in a general way
            Catch ex As Exception
            End Try

        End Get
    End Property

    Public Property RightAscensionRate() As Double Implements ITelescope.RightAscensionRate
        Get
            Return 0.0
        End Get
        Set(ByVal value As Double)
            Throw New ASCOM.PropertyNotImplementedException("RightAscensionRate", True)
        End Set
    End Property

    ''' <summary>
    ''' The park position cannot be changed from the driver; CanSetPark reports False to match.
    ''' </summary>
    Public Sub SetPark() Implements ITelescope.SetPark
        Throw New ASCOM.MethodNotImplementedException("SetPark")
    End Sub

    ''' <summary>
    ''' Opens the setup form modally; any settings it changes are handled by that form.
    ''' </summary>
    Public Sub SetupDialog() Implements ITelescope.SetupDialog
        ' show the setup dialog
        Dim f As SetupDialogForm

        f = New SetupDialogForm()
        f.ShowDialog()

    End Sub

    Public Property SideOfPier() As PierSide Implements ITelescope.SideOfPier
        Get
            Throw New ASCOM.PropertyNotImplementedException("SideOfPier", False)
        End Get
        Set(ByVal Value As PierSide)
            Throw New ASCOM.PropertyNotImplementedException("SideOfPier", True)
        End Set
    End Property

    ''' <summary>
    ''' Same throttling scheme, using m_lNextLST and g_dLST, but without CheckConnected. The range
    ''' test allows exactly 24 hours, whereas RightAscension re-reads at 24.
    ''' </summary>
    Public ReadOnly Property SiderealTime() As Double Implements ITelescope.SiderealTime

        Get


            If Not (sTimer.IsRunning) Then
                sTimer.Start()
            End If

            Dim sTimeX As Long
            sTimeX = sTimer.ElapsedMilliseconds

            If sTimeX < m_lNextLST Or m_bActive = True Or m_bSettingTracking = True Then


                If blnFrmStatusOpen Then
                    frmStatus.lblLSTThrottle.Text = "Throttle ON "
                    frmStatus.lblLSTThrottle.Refresh()
                    Debug.Print("Throttle LST...")
                End If
                SiderealTime = g_dLST
            Else

                Dim strTemp As String

                strTemp = CommandString("GS")


                SiderealTime = m_Util.HMSToHours(strTemp)


                If SiderealTime < 0 Or SiderealTime > 24 Then
                    If blnFrmStatusOpen Then
                        m_iSecondChanceErrors = m_iSecondChanceErrors + 1
                        frmStatus.lblErrorMessage.Text = "Error Message : LST Error in Time  - " & CStr(SiderealTime) & " run again.. " & m_iSecondChanceErrors.ToString
                        frmStatus.lblErrorMessage.Refresh()
                    End If

                    SiderealTime = m_Util.HMSToHours(CommandString("GS"))

                End If

                g_dLST = SiderealTime
                m_lNextLST = sTimeX + m_Coord_Upd_Interval


                If blnFrmStatusOpen Then
                    frmStatus.lblLSTThrottle.Text = "Throttle Off "
                    frmStatus.lblLSTThrottle.Refresh()
                    Debug.Print("Throttle LST Updated ...")
                End If
            End If

        End Get
    End Property

    Public Property SiteElevation() As Double Implements ITelescope.SiteElevation
        Get
            Throw New ASCOM.PropertyNotImplementedException("SiteElevation", False)
        End Get
        Set(ByVal Value As Double)
            Throw New ASCOM.PropertyNotImplementedException("SiteElevation", True)
        End Set
    End Property

    ''' <summary>
    ''' Asks the controller with Gt on every read, converts from D:M:S, and keeps the result in
    ''' m_dLat. Writing the property throws.
    ''' </summary>
    Public Property SiteLatitude() As Double Implements ITelescope.SiteLatitude

        Get
            Dim strLatitude As String

            strLatitude = CommandString("Gt")

            Dim x = m_Util.DMSToDegrees(strLatitude)

            SiteLatitude = x

            m_dLat = x

        End Get


        Set(ByVal Value As Double)
            Throw New ASCOM.PropertyNotImplementedException("SiteLatitude", True)
        End Set
    End Property

    ''' <summary>
    ''' Reads Gg on every call and flips its sign, then adds 360 degrees if the result falls below
    ''' -180. For example, a reply of 190 becomes -190 and then 170, while a reply of 75 becomes
    ''' -75.
    ''' </summary>
    Public Property SiteLongitude() As Double Implements ITelescope.SiteLongitude
        Get
            Dim strLongitude As String

            strLongitude = CommandString("Gg")
            Dim x = m_Util.DMSToDegrees(strLongitude)
            x = -x ' negate it
            If x < -180 Then x += 360 ' shift to WEST
            SiteLongitude = x

        End Get
        Set(ByVal Value As Double)
            Throw New ASCOM.PropertyNotImplementedException("SiteLongitude", True)
        End Set
    End Property

    ''' <summary>
    ''' Settle time in whole seconds; values outside 0 to 100 throw and leave the old value in
    ''' place.
    ''' </summary>
    Public Property SlewSettleTime() As Short Implements ITelescope.SlewSettleTime

        Get
            SlewSettleTime = m_iSettleTime
        End Get
        Set(ByVal Value As Short)

            If Value < 0 Or Value > 100 Then
                Throw New ASCOM.PropertyNotImplementedException("SlewSettleTime", True)
            Else
                m_iSettleTime = Value
            End If

        End Set
    End Property

    Public Sub SlewToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescope.SlewToAltAz
        Throw New ASCOM.MethodNotImplementedException("SlewToAltAz")
    End Sub

    Public Sub SlewToAltAzAsync(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescope.SlewToAltAzAsync
        Throw New ASCOM.MethodNotImplementedException("SlewToAltAzAsync")
    End Sub

    ''' <summary>
    ''' Each target setter sends Sr or Sd and throws if the controller rejects it, so the slew only
    ''' starts once both targets are accepted.
    ''' </summary>
    Public Sub SlewToCoordinates(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescope.SlewToCoordinates

        TargetRightAscension = RightAscension
        TargetDeclination = Declination

        SlewToTarget()

    End Sub

    ''' <summary>
    ''' Same target handling as SlewToCoordinates; it returns as soon as the asynchronous slew has
    ''' been started.
    ''' </summary>
    Public Sub SlewToCoordinatesAsync(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescope.SlewToCoordinatesAsync
        TargetRightAscension = RightAscension
        TargetDeclination = Declination

        SlewToTargetAsync()
    End Sub

    ''' <summary>
    ''' Starts the slew and then polls Slewing every 500 ms. Slewing stays True through the settle
    ''' time, so this returns only after the mount has stopped and the settle time has run out.
    ''' </summary>
    Public Sub SlewToTarget() Implements ITelescope.SlewToTarget

        CheckConnected()
        SlewToTargetAsync()
        While Slewing
            m_Util.WaitForMilliseconds(500)
        End While


    End Sub

    ''' <summary>
    ''' Decides whether a slew is still in progress. It returns False at once unless m_bSlewing is
    ''' set. While starting, it reports the controller's state directly. Otherwise, motion extends
    ''' the settle deadline, an abort stops the mount and clears the flags, and passing the deadline
    ''' with no motion also stops and clears. Between the last motion and the deadline it keeps
    ''' reporting True.
    ''' </summary>
    Public ReadOnly Property Slewing() As Boolean Implements ITelescope.Slewing
        Get

            Dim bIsSlewing As Boolean

            If m_bSlewing = False Then
                ' Return Nothing from a Boolean property yields False.
                Return Nothing
            End If

            If m_bStartingSlew = True Then
                If IsSlewing() = True Then
                    Slewing = True
                Else
                    Slewing = False
                End If

                If blnFrmStatusOpen Then
                    frmStatus.lblSlewing.Text = "Slewing (2) : " & CStr(Slewing) & "  (" & Now.TimeOfDay.ToString() & ")"
                    frmStatus.lblSlewing.Refresh()
                End If
            Else

                ' We have to poll the controller every time.
                If IsSlewing() = True Then
                    bIsSlewing = True

                Else
                    bIsSlewing = False
                End If

                If m_bAbortSlew = False And bIsSlewing = True Then
                    ' With a 10-second settle time, a moving poll at tick 50000 sets the deadline
                    ' to 60000. Polls up to 60000 then report True, and the first poll after it
                    ' with no motion reports False.
                    m_lAsyncEndTix = GetTickCount() + (m_iSettleTime * 1000)
                    m_bSlewing = True

                    If blnFrmStatusOpen Then
                        frmStatus.lblSlewing.Text = "Scope Slewing . (" & Now.TimeOfDay.ToString & ") (Settle Time : " & CStr(m_iSettleTime) & "secs )"
                        frmStatus.lblSlewing.Refresh()
                    End If

                ElseIf m_bAbortSlew Then

                    CommandBlind("Q")
                    m_bSlewing = False
                    m_bAbortSlew = False
                    ' Clearing the guide-rate flag makes the next PulseGuide send RG again.
                    m_bGuideRateSet = False

                    If blnFrmStatusOpen Then

                        frmStatus.lblSlewing.Text = "Forced Stop. (" & Now.TimeOfDay.ToString & ")"
                        frmStatus.lblSlewing.Refresh()
                    End If

                ElseIf GetTickCount() > m_lAsyncEndTix Then
                    m_bSlewing = False
                    m_bAbortSlew = False
                    m_bGuideRateSet = False

                    ' Place in here the condition that stops the slew movement
                    CommandBlind("Q")

                    If blnFrmStatusOpen Then
                        frmStatus.lblSlewing.Text = "Slew Stopped. (" & Now.TimeOfDay.ToString & ") " & CStr(m_lAsyncEndTix)
                        frmStatus.lblSlewing.Refresh()
                    End If

                Else
                    m_bSlewing = True
                    If blnFrmStatusOpen Then
                        frmStatus.lblSlewing.Text = "Still moving waiting for Settle Time .. (" & Now.TimeOfDay.ToString & ") (Settle Time : " & CStr(m_iSettleTime) & " )"
                        frmStatus.lblSlewing.Refresh()
                    End If

                End If

                Slewing = m_bSlewing
            End If
        End Get
    End Property

    Public Sub SyncToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescope.SyncToAltAz
        Throw New ASCOM.MethodNotImplementedException("SyncToAltAz")
    End Sub

    ''' <summary>
    ''' Refuses to sync a parked mount. It writes the given coordinates as the controller's target
    ''' through the target setters, which send Sr and Sd, and then sends CM. The reply to CM is
    ''' ignored. The pauses before and after CM space out the controller traffic.
    ''' </summary>
    Public Sub SyncToCoordinates(ByVal dbRightAscension As Double, ByVal dbDeclination As Double) Implements ITelescope.SyncToCoordinates

        If m_bParked Or IsMountParked() Then
            Throw New ASCOM.DriverException("The scope is parked.", &H80040415)
        End If

        If blnFrmStatusOpen Then
            frmStatus.lblSyncToCoOrdinates.Text = "SyncToCoordinates : RA : " & m_Util.HoursToHMS(dbRightAscension, ":", ":") & " DEC : " & m_Util.HoursToHMS(dbDeclination, ":", ":")
        End If

        TargetRightAscension = dbRightAscension
        TargetDeclination = dbDeclination

        ' The target is maintained in the driver or the firmware so there is an option of
        ' querying the target and checking it back or letting the set fail
        ' sending CM command will also set the target to be the current position so probably safer
        ' to remove the following line and let the set of the target position update the
        ' firmware target and so it will remain where it was...

        m_Util.WaitForMilliseconds(200)
        CommandString("CM")
        m_Util.WaitForMilliseconds(1000)
    End Sub

    ''' <summary>
    ''' Syncs to whatever target the controller already holds from the last accepted Sr and Sd. The
    ''' target getters are only read here for the status form, so they throw only when that form is
    ''' open and no target has been set.
    ''' </summary>
    Public Sub SyncToTarget() Implements ITelescope.SyncToTarget

        If m_bParked Or IsMountParked() Then
            Throw New ASCOM.DriverException("The scope is parked.", &H80040415)
        End If

        If blnFrmStatusOpen Then
            frmStatus.lblSyncToCoTarget.Text = "Target SyncToTarget : Target RA : " & m_Util.HoursToHMS(TargetRightAscension, ":", ":") & " Target DEC : " & m_Util.HoursToHMS(TargetDeclination, ":", ":")
        End If

        m_Util.WaitForMilliseconds(200)

        CommandString("CM")

        ' to many commands are too quick for the backplane in the Pulsar - we all know now that we have to wait
        ' while we wait 0.1 sec here may well be enough I felt happier with 1 - I can change I hope it solves a problem
        m_Util.WaitForMilliseconds(1000)
    End Sub

    ''' <summary>
    ''' The getter throws until a value has been accepted by the controller.
    ''' </summary>
    Public Property TargetDeclination() As Double Implements ITelescope.TargetDeclination

        Get
            If m_bTargetDecValid = False Then
                Throw New ASCOM.PropertyNotImplementedException("TargetDeclination", False)
            Else
                Return m_dTargetDec
            End If

        End Get

        Set(ByVal Value As Double)
            Dim strDec As String = ""

            ' BEWARE yes this checks the link - it is inducing latency but it protects us in an
            ' asynchronous environment.
            CheckConnected()

            ' Declinations outside plus or minus 90 degrees are rejected before anything is sent.
            If Value < -90 Or Value > +90 Then
                Throw New ASCOM.PropertyNotImplementedException("TargetDeclination", False)
            End If

            If m_bLongFormat = False Then
                strDec = m_Util.DegreesToDM(Value, m_sDecDelimDeg, m_sDecDelimMin, 1)
            Else
                strDec = m_Util.DegreesToDMS(Value, m_sDecDelimDeg, m_sDecDelimMin, m_sDecDelimSec)
            End If

            ' The controller receives an explicit sign: for example, 45.5 degrees is formatted as
            ' 45 degrees 30.0 minutes with the configured delimiters and then given a leading "+".
            ' Negative values already carry "-".
            If Left$(strDec, 1) <> "-" Then strDec = "+" & strDec
            If blnFrmStatusOpen Then
                frmStatus.lblSexa.Text = "TargetDEC : " & strDec & " "
            End If

            If CommandBool("Sd " & strDec) = False Then
                Throw New ASCOM.DriverException("Controller rejected set TargetDeclination = " & strDec, &H80040418)
            End If
            ' the target has been updated in the controller so we know it is good
            m_bTargetDecValid = True
            ' The value and the valid flag are stored only after the controller answers "1"; on
            ' rejection the previous target stays in force.
            m_dTargetDec = Value

            If blnFrmStatusOpen Then
                frmStatus.lblTargetDECValue.Text = "TargetDEC Value : " & m_Util.HoursToHMS(Value, ":", ":")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Works like TargetDeclination, with no sign. Valid values run from 0 up to but not including
    ''' 24 hours. For example, 5.5 hours is sent as 5 hours 30.0 minutes in the short format.
    ''' </summary>
    Public Property TargetRightAscension() As Double Implements ITelescope.TargetRightAscension

        Get
            If m_bTargetRAValid = False Then
                Throw New ASCOM.PropertyNotImplementedException("TargetRightAscension", False)
            Else
                Return m_dTargetRA
            End If
        End Get

        Set(ByVal Value As Double)
            CheckConnected()

            Dim strRA As String

            If Value < 0 Or Value >= 24 Then
                Throw New ASCOM.PropertyNotImplementedException("TargetRightAscension", False)
            End If

            If m_bLongFormat = False Then
                strRA = m_Util.HoursToHM(Value, m_sRADelimHrs, m_sRADelimMin, 1)
            Else
                strRA = m_Util.HoursToHMS(Value, m_sRADelimHrs, m_sRADelimMin, m_sRADelimSec)
            End If

            If blnFrmStatusOpen Then
                frmStatus.lblTargetRA.Text = "TargetRA : " & strRA
            End If

            If CommandBool("Sr " & strRA) = False Then
                Throw New ASCOM.DriverException("Controller rejected set TargetRightAscension = " & strRA, &H80040418)
            End If
            ' the target has been updated in the controller so we know it is good
            m_bTargetRAValid = True
            m_dTargetRA = Value

            If blnFrmStatusOpen Then
                frmStatus.lblTargetRAValue.Text = "TargetRA Value : " & m_Util.HoursToHMS(Value, ":", ":")
            End If

        End Set
    End Property

    ''' <summary>
    ''' Computed from the cached flags with no controller query: always False while parked,
    ''' otherwise the last state set through SetTracking. Writing the property delegates to
    ''' SetTracking.
    ''' </summary>
    Public Property Tracking() As Boolean Implements ITelescope.Tracking
        Get
            Tracking = Not (m_bParked) And (m_bTracking)
            ' A read of tracking is 10 fold more important than the anomolies that we still see here and there with this output so we will leave this on all the time.

            If blnFrmStatusOpen Then
                frmStatus.lblTrackingRead.Text = "Tracking Read : " & Tracking & " (" & Now.TimeOfDay.ToString() & ")"
                frmStatus.lblTrackingRead.Refresh()
            End If

        End Get
        Set(ByVal Value As Boolean)

            SetTracking(Value, "Set Tracking")

        End Set
    End Property

    ''' <summary>
    ''' Only sidereal is accepted; it is accepted without being stored, and any other rate throws.
    ''' </summary>
    Public Property TrackingRate() As DriveRates Implements ITelescope.TrackingRate
        Get
            CheckConnected()

            TrackingRate = m_eTrackingRate

        End Get
        Set(ByVal Value As DriveRates)
            CheckConnected()

            If Not Value = DriveRates.driveSidereal Then
                Throw New PropertyNotImplementedException("Property TrackingRate Not Valid", False)

            End If

        End Set
    End Property

    Public ReadOnly Property TrackingRates() As ITrackingRates Implements ITelescope.TrackingRates
        Get

            TrackingRates = m_TrackingRates

        End Get
    End Property

    ''' <summary>
    ''' Reads the controller date with GC and the time with GL. Any failure, such as a malformed
    ''' reply, a bad date or not being connected, returns the PC's current UTC time instead.
    ''' </summary>
    Public Property UTCDate() As Date Implements ITelescope.UTCDate

        Get
            Dim dtTempDate As Date
            Dim strTempDate As String
            Dim intMonth, intDay, intYear As Integer

            If m_bUpdateTime = False Then
                Return Nothing
            End If

            strTempDate = ""

            Try
                ' The return from the controller depends on the regional settings in Windows
                CheckConnected()

                ' The date reply is expected as month/day/year separated by '/'; fewer than three
                ' parts throws and falls through to the PC time.
                Dim arrDateArray As String() = CommandString("GC").Split("/"c)

                intMonth = CInt(arrDateArray(0))
                intDay = CInt(arrDateArray(1))

                ' A two-digit year is placed in the current century: the last two digits of the
                ' current year are removed and the reply's value is added. A year field of any
                ' other length leaves intYear at 0, so New Date throws and the PC time is used.
                If arrDateArray(2).Length = 2 Then
                    intYear = Now.Year - Now.Year Mod 100 + CInt(arrDateArray(2))
                ElseIf arrDateArray(2).Length = 4 Then
                    intYear = CInt(arrDateArray(2))
                End If


                dtTempDate = New Date(intYear, intMonth, intDay)

                ' The rebuilt date and the GL time are joined as text and parsed with the current
                ' culture.
                strTempDate = CStr(Date.Parse(CStr(dtTempDate))) & " " & CommandString("GL")

                UTCDate = CDate(strTempDate)

            Catch ex As Exception

                ' This is to avoid problem when the clock has not been set
                UTCDate = Date.UtcNow

            End Try

        End Get
        Set(ByVal Value As Date)

            ' Only the time of day, shifted by m_iSecOffSet seconds, is sent with SL; the date
            ' part of Value is not sent. The CommandBool result is ignored, and errors are shown
            ' in a message box instead of being thrown.
            Try

                If m_bUpdateTime = False Then
                    Exit Property
                End If

                CommandBool("SL " & Format(Value.AddSeconds(m_iSecOffSet), "HH:mm:ss"))


            Catch ex As Exception
                MessageBox.Show("Error Sending Date/Time : " & ex.Message)
            End Try

        End Set
    End Property

    ''' <summary>
    ''' Unparks only when both the cached flag and a fresh YGk query say the mount is parked;
    ''' otherwise it returns quietly. YL is sent, and sent again once if the reply is empty. Only
    ''' "1" clears m_bParked. Any other reply restores the earlier flag and does not throw, and the
    ''' new state is not written to the profile here.
    ''' </summary>
    Public Sub Unpark() Implements ITelescope.Unpark


        Dim blnOldState As Boolean

        blnOldState = m_bParked

        If CanUnpark = False Then Exit Sub

        If m_bParked = False Or IsMountParked() = False Then

            Exit Sub
        End If


        Using frmUnPark As New FormUnPark

            frmUnPark.Show()
            System.Windows.Forms.Application.DoEvents()


            Dim strTemp As String
            strTemp = CommandString("YL")

            If strTemp = "" Then
                strTemp = CommandString("YL")
            End If

            If strTemp = "1" Then
                m_bParked = False
                frmUnPark.Label1.Text = "Status : Mount has been UnParked ..."
                frmUnPark.Label1.Refresh()
            Else
                frmUnPark.Label1.Text = "Status : Mount failed to UnPark ... (" & strTemp & ")"
                frmUnPark.Label1.Refresh()
                m_bParked = blnOldState
            End If

            ' Keeps the unpark form on screen long enough to read the result before Using disposes
            ' it.
            m_Util.WaitForMilliseconds(3000)

        End Using
    End Sub

    ''' <summary>
    ''' Busy-waits in 100 ms steps while m_bActive is set, processing messages on each pass.
    ''' iWaitCount is Static and is only reset when it passes 20, so it builds up across calls. For
    ''' example, after one wait of 15 steps, the next wait is forced to end after 6 more steps by
    ''' clearing m_bActive.
    ''' </summary>
    Public Sub Wait(ByVal strProcess As String)

        Static iWaitCount As Integer

        Dim blnPrint As Boolean

        blnPrint = False

        While m_bActive = True
            blnPrint = True
            Threading.Thread.Sleep(100)
            If blnFrmStatusOpen Then
                frmStatus.lblErrorMessage.Text = "Message : Having to wait ..(" & strProcess & ") " & iWaitCount

            End If
            System.Windows.Forms.Application.DoEvents()
            iWaitCount = iWaitCount + 1

            If iWaitCount > 20 Then
                m_bActive = False
                iWaitCount = 0
            End If
        End While

        If blnPrint = True Then
            If blnFrmStatusOpen Then
                frmStatus.lblErrorMessage.Text = "Message : Finished Waiting ..(" & strProcess & ") 0 "
            End If

        End If

    End Sub
#Region "Support Code"
    ''' <summary>
    ''' Every guarded property and method raises this DriverException when the serial helper reports
    ''' no connection.
    ''' </summary>
    Private Sub CheckConnected()
        If m_Serial.Connected = False Then
            Throw New DriverException("There doesn't appear to be anything connected to the COM port.", &H80040407)
        End If
    End Sub

    ''' <summary>
    ''' Trims a delimiter and turns an empty result into a single space; for example, "  " becomes "
    ''' ".
    ''' </summary>
    Private Function DelimTrim(ByRef s As String) As String
        Dim str As String
        str = Trim(s)
        If str = "" Then str = " "
        Return str
    End Function

    ''' <summary>
    ''' Reads RA once to find the current format and sends U to toggle it only when it differs from
    ''' the one requested. It then reads RA again and returns the format actually in effect. A reply
    ''' of 7 characters or fewer counts as short: for example, "12:34.5" is short and "12:34:56" is
    ''' long.
    ''' </summary>
    Private Function SetLongFormat(ByRef b As Boolean) As Boolean

        ' get the current format, then toggle if needed.
        Dim strTemp As String

        strTemp = CommandString("GR")

        If (b = True And Len(strTemp) <= 7) Or (b = False And Len(strTemp) > 7) Then
            CommandBlind("U")
        End If

        strTemp = CommandString("GR")

        If Len(strTemp) <= 7 Then
            SetLongFormat = False
        Else
            SetLongFormat = True
        End If

        Return SetLongFormat
    End Function

    ''' <summary>
    ''' Switches tracking on or off with YSS commands. While it runs, m_bSettingTracking makes the
    ''' throttled reads return cached values. Every exit, including the early return for a parked
    ''' mount, writes Tracking to the profile and clears that flag. Timeouts are swallowed, and
    ''' other errors propagate.
    ''' </summary>
    Public Sub SetTracking(ByRef newVal As Boolean, ByVal strWhereFrom As String)

        Dim strTracking As String

        Try


            CheckConnected()

            m_bSettingTracking = True

            If blnFrmStatusOpen Then
                frmStatus.lblTrackingRequested.Text = "Set Tracking : " & CStr(newVal) & " - " & CStr(Now)
                frmStatus.lblTrackingRequested.Refresh()
            End If


            If newVal Then
                ' Both sides are evaluated, so YGk is always sent. A parked mount gets tracking
                ' forced off instead of on, and m_bParked is set.
                If m_bParked Or IsMountParked() Then
                    CommandBlind("YSS0,0")

                    m_bTracking = False
                    m_bParked = True

                    If blnFrmStatusOpen Then
                        frmStatus.lblTrackingRequested.Text = "Set Tracking : Not Allowed Mount Currently Parked .."
                        frmStatus.lblTrackingRequested.Refresh()
                    End If

                    Exit Sub
                End If

                ' Do not wait for the result
                ' Select Case based on m_iTrackingRate

                Select Case m_iTrackingRate

                    ' Rates 1 to 6 each send YSSn,1. Any other m_iTrackingRate sends nothing and
                    ' leaves m_bTracking as it was, although the status form still reports the
                    ' request as completed.
                    Case 1
                        CommandBlind("YSS1,1")
                        m_bTracking = True
                        Exit Select

                    Case 2
                        CommandBlind("YSS2,1")
                        m_bTracking = True
                        Exit Select

                    Case 3
                        CommandBlind("YSS3,1")
                        m_bTracking = True
                        Exit Select

                    Case 4
                        CommandBlind("YSS4,1")
                        m_bTracking = True
                        Exit Select

                    Case 5
                        CommandBlind("YSS5,1")
                        m_bTracking = True
                        Exit Select

                    Case 6
                        CommandBlind("YSS6,1")
                        m_bTracking = True
                        Exit Select

                End Select

                If blnFrmStatusOpen Then
                    frmStatus.lblTracking.Text = "Tracking : " & m_bTracking & " (" & CStr(Now) & ")"
                    frmStatus.lblTrackingRequested.Text = "Set Tracking : Request Completed  - " & CStr(Now)
                    frmStatus.lblTracking.Refresh()
                    frmStatus.lblTrackingRequested.Refresh()
                End If

            Else

                CommandBlind("YSS0,0")

                m_bTracking = False

                ' Optional just to be sure
                strTracking = CommandString("YGS")

                ' YGS should read "0,0" once tracking is off; any other reply, including an empty
                ' one, causes YSS0,0 to be sent a second time.
                If strTracking = "0,0" Then
                    m_bTracking = False

                Else
                    CommandBlind("YSS0,0")
                    m_bTracking = False
                End If

                If blnFrmStatusOpen Then
                    frmStatus.lblTracking.Text = "Tracking : " & m_bTracking & " (" & CStr(Now) & ")"
                    frmStatus.lblTrackingRequested.Text = "Set Tracking : Request Completed  - " & CStr(Now)
                End If

            End If

            ' Pause after every change, before the Finally block releases the throttled reads.
            m_Util.WaitForMilliseconds(1000)


        Catch ex As Exception

            If blnFrmStatusOpen = True And blnKeepStatusOpen = True Then
                frmStatus.lstError.Items.Add("Error " & ex.Message & " SetTracking ")
            End If

            If ex.Message.StartsWith("Timed") = True Then
                ' Time-outs are ignored
            Else
                Throw ex
            End If

        Finally
            ' Persisted on every exit, so the profile always matches m_bTracking as SetTracking
            ' leaves it.
            m_Profile.WriteValue(s_csDriverID, "Tracking", m_bTracking.ToString)
            m_bSettingTracking = False

        End Try

    End Sub

    ''' <summary>
    ''' Throttled like the other status reads, using m_lNextIsSlewing and g_bIsSlewing. The YGi
    ''' reply means slewing when it is exactly "1" or contains "Goto corr"; anything else, including
    ''' an empty reply, means stopped.
    ''' </summary>
    Public Function IsSlewing() As Boolean

        If Not (sTimer.IsRunning) Then
            sTimer.Start()
        End If

        Dim sTimeX As Long
        sTimeX = sTimer.ElapsedMilliseconds

        If sTimeX < m_lNextIsSlewing Or m_bActive = True Or m_bSettingTracking = True Then
            If blnFrmStatusOpen Then
                frmStatus.lblIsSlewingThrottle.Text = "Throttle ON "
                frmStatus.lblIsSlewingThrottle.Refresh()
            End If
            IsSlewing = g_bIsSlewing
        Else

            Dim strTemp As String

            strTemp = CommandString("YGi")

            If strTemp.Contains("Goto corr") Then
                IsSlewing = True
            Else
                If strTemp = "1" Then ' Slewing
                    IsSlewing = True
                Else
                    IsSlewing = False
                End If
            End If
            g_bIsSlewing = IsSlewing
            m_lNextIsSlewing = sTimeX + m_Coord_Upd_Interval

            If blnFrmStatusOpen Then
                frmStatus.lblIsSlewingThrottle.Text = "Throttle Off "
                frmStatus.lblIsSlewingThrottle.Refresh()
                frmStatus.lblIsSlewing.Text = "Flag : " & strTemp & " (" & CStr(Now) & ")"
                frmStatus.lblIsSlewing.Refresh()
            End If

        End If

    End Function

    ''' <summary>
    ''' Returns the RA difference in hours, brought into the range -12 to 12, when that difference
    ''' in degrees (hours times 15) exceeds raRes; otherwise it returns 0. For example, ra1 = 23.5
    ''' and ra2 = 0.5 give -23, which becomes 1 hour, or 15 degrees; that is above a raRes of 1, so
    ''' the result is 1. The Dec arguments are not used.
    ''' </summary>
    Private Function TestSlewRA(ByRef ra1 As Double, ByRef dec1 As Double, ByRef ra2 As Double, ByRef dec2 As Double, _
            ByRef raRes As Double, ByRef decRes As Double) As Double

        Try
            Dim RADiff As Double = ra2 - ra1
            If RADiff > 12 Then RADiff = 24 - RADiff
            If RADiff < -12 Then RADiff += 24
            If Math.Abs(RADiff) * 15 > raRes Then
                TestSlewRA = RADiff
            Else
                TestSlewRA = 0.0
            End If
        Catch ex As Exception
        End Try

        Return TestSlewRA

    End Function

    ''' <summary>
    ''' Returns the absolute Dec difference when it exceeds decRes, and 0 otherwise. For example, 10
    ''' and 10.2 with decRes 0.5 give 0. The RA arguments are not used.
    ''' </summary>
    Private Function TestSlewDEC(ByRef ra1 As Double, ByRef dec1 As Double, ByRef ra2 As Double, ByRef dec2 As Double, _
        ByRef raRes As Double, ByRef decRes As Double) As Double

        Try
            Dim decDiff As Double = Math.Abs(dec2 - dec1)
            decDiff = Math.Abs(dec2 - dec1)

            If decDiff > decRes Then
                TestSlewDEC = decDiff
            Else
                TestSlewDEC = 0.0
            End If
        Catch ex As Exception
        End Try

        Return TestSlewDEC

    End Function

    ''' <summary>
    ''' Reads the controller's tracking state with YGS, reading once more if the reply is "10,0".
    ''' Any of the paired replies 1,1 to 6,6 turns tracking on through SetTracking, which uses
    ''' m_iTrackingRate, not the number in the reply. "0,0" and every other reply turn tracking off.
    ''' </summary>
    Private Sub GetTrackingRate()

        Dim strTemp As String

        strTemp = CommandString("YGS")

        If strTemp = "10,0" Then
            strTemp = CommandString("YGS")
        End If

        Select Case strTemp

            Case "0,0"
                SetTracking(False, "GetTrackingRate")

            Case "1,1", "2,2", "3,3", "4,4", "5,5", "6,6"
                SetTracking(True, "GetTrackingRate")

            Case Else
                SetTracking(False, "GetTrackingRate")


        End Select

    End Sub

    ''' <summary>
    ''' Checks the controller firmware version with YV. A reply starting with "1" ahead of the
    ''' banner is retried, and three of them give False. For a normal banner, the four characters
    ''' from index 8 are read as a number, and 2.66 or higher gives True. A non-numeric field asks
    ''' the user, who can accept it as valid. Any exception is reported in a message box, and the
    ''' result is False.
    ''' </summary>
    Private Function GetVersion() As Boolean
        '      Get the pulsar version via the serial interface. Faults will result in exceptions
        '      being thrown which are reported here.

        Dim strInBuffer As String

        strInBuffer = "" ' clean at start

        Try

            intRetry = 0

            Do
retry:
                strInBuffer = CommandString("YV")

                If strInBuffer.ToUpper.StartsWith("1PULSAR") = True Then
                    intRetry = intRetry + 1
                    If intRetry >= 3 Then Return False
                    GoTo retry
                End If

                If strInBuffer.ToUpper.StartsWith("PULSAR") = True Then

                    Dim strtemp As String
                    Dim strDecimalSeparator As String = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator


                    ' Reading four characters from index 8 throws for replies shorter than 12
                    ' characters; the Catch then reports the error and returns False.
                    strtemp = strInBuffer.Substring(8, 4)
                    ' The dot is replaced with the culture's decimal separator so that IsNumeric
                    ' and CDbl parse it. For example, "2.70" becomes "2,70" under a comma culture
                    ' and reads as 2.7, which passes the 2.66 test.
                    strtemp = strtemp.Replace(".", strDecimalSeparator)

                    If IsNumeric(strtemp) Then

                        If CDbl(strtemp) >= 2.66 Then
                            Return True
                        End If

                    Else
                        Dim Response As DialogResult

                        Response = System.Windows.Forms.MessageBox.Show("Unexpected error in GetVersion : " & strtemp & vbNewLine & vbNewLine & "Unable to found correct version number. If you are using Pulsar 2 then press 'Yes' to continue else 'No' to retry.", "Pulsar Controller", MessageBoxButtons.YesNo)

                        If Response = System.Windows.Forms.DialogResult.Yes Then
                            Return True
                        End If

                    End If

                    ' A numeric version below 2.66, or a No answer, is retried once by jumping
                    ' back to retry; a second failure returns False.
                    intRetry = intRetry + 1
                    If intRetry = 1 Then
                        GoTo retry
                    Else
                        Return False
                    End If
                End If

                ' Replies that match neither banner form count toward the same limit of three
                ' tries as the other failures.
                intRetry = intRetry + 1

            Loop While intRetry < 3

            Return False


        Catch ex As Exception

            System.Windows.Forms.MessageBox.Show("Unexpected Error : " & ex.Message & vbNewLine & "Try regional setting English(United Kingdom)")
            GetVersion = False
        End Try


    End Function



#End Region
End Class
