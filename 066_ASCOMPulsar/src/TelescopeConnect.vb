Option Strict On
Option Explicit On

Imports ASCOM.Helper
Imports ASCOM.Interface

''' <summary>
''' The connect half of the driver: reads the settings that the setup dialog keeps in the profile,
''' opens the controller's port and brings driver and controller into step; also the slew start.
''' </summary>
Partial Public Class Telescope

    ''' <summary>
    ''' Connecting opens the status window first, so it can show the firmware check and every
    ''' command after it; the TheSky window is opened once for all drivers in the program.
    ''' Disconnecting may stop tracking first ("Stop Tracking on Disconnect").
    ''' </summary>
    Private Sub SetConnected(ByVal bConnect As Boolean)
        If bConnect = m_Serial.Connected Then Exit Sub

        If Not bConnect Then
            If m_bAutomatedTracking Then SetTracking(False, "Disconnect")
            CloseConnection()
            Exit Sub
        End If

        m_iMinimumPulseGuideDuration = CInt(ProfileValue("PulseGuideDuration", "250"))
        m_iSecOffSet = CInt(ProfileValue("SecOffset", "0"))
        m_bUpdateTime = CBool(ProfileValue("UpdateTime", "True"))
        m_iSettleTime = CShort(ProfileValue("SettleTime", "10"))
        m_bAutomatedTracking = ProfileValue("AutomatedTracking", "Do Nothing") = "Stop Tracking on Disconnect"

        ' The setup dialog's list in order: the controller numbers these rates 1 to 6, and the
        ' first three are the sidereal, lunar and solar drive rates.
        m_iTrackingRate = Array.IndexOf(New String() {"Sidereal Rate", "Lunar Rate", "Solar Rate", "User Rate 1", "User Rate 2", "User Rate 3"}, ProfileValue("TrackingRate", "Sidereal Rate")) + 1
        If m_iTrackingRate < 1 Then m_iTrackingRate = 1
        m_eTrackingRate = CType(If(m_iTrackingRate <= 3, m_iTrackingRate - 1, 0), DriveRates)

        Select Case ProfileValue("PollingRate", "Normal")
            Case "Slow" : m_Coord_Upd_Interval = COORD_UPD_INTERVAL_SLOW
            Case "Fast" : m_Coord_Upd_Interval = COORD_UPD_INTERVAL_FAST
            Case Else : m_Coord_Upd_Interval = COORD_UPD_INTERVAL_NORMAL
        End Select

        m_Serial.Port = CInt(ProfileValue("COM Port", "1"))
        m_Serial.Speed = PortSpeed.ps9600
        m_Serial.Connected = True

        Try
            frmStatus = New FormStatus(Me)
            frmStatus.Show()
            blnFrmStatusOpen = True

            If Not GetVersion() Then
                Throw New ASCOM.DriverException("The controller on COM" & m_Serial.Port & " did not answer as a Pulsar.", &H80040407)
            End If
            frmStatus.lblVersion.Text = "Version : " & CommandString("YV")

            ' Long format is asked for; the delimiters follow the format the controller took.
            m_bLongFormat = SetLongFormat(True)
            m_sRADelimHrs = ":"
            m_sRADelimMin = If(m_bLongFormat, ":", "")
            m_sRADelimSec = ""
            m_sDecDelimDeg = "*"
            m_sDecDelimMin = If(m_bLongFormat, ":", "")
            m_sDecDelimSec = ""

            ' IsMountParked also brings the park flag into step with the controller.
            If IsMountParked() And CBool(ProfileValue("AutoUnPark", "True")) Then Unpark()
            GetTrackingRate()
            UTCDate = Date.UtcNow

            If Not blnTheSkyOpen Then
                frmTheSky = New FormTheSky(Me)
                frmTheSky.Show()
                blnTheSkyOpen = True
            End If
            g_bTelescopeConnected = True
        Catch
            CloseConnection()
            Throw
        End Try
    End Sub

    Private Sub CloseConnection()
        If blnFrmStatusOpen Then frmStatus.Close() : blnFrmStatusOpen = False
        If frmTheSky IsNot Nothing Then frmTheSky.Close() : frmTheSky = Nothing : blnTheSkyOpen = False
        m_Serial.Connected = False
        g_bTelescopeConnected = False
    End Sub

    ''' <summary>
    ''' A setting as the setup dialog saved it, or the dialog's own default when none is saved.
    ''' </summary>
    Private Function ProfileValue(ByVal strKey As String, ByVal strDefault As String) As String
        Dim strValue As String = m_Profile.GetValue(s_csDriverID, strKey)
        If strValue = "" Then strValue = strDefault
        Return strValue
    End Function

    ''' <summary>
    ''' Sends the goto to the target last set. The controller answers "0" when it starts, else the
    ''' reason it will not. Slewing then stays True until the mount has stopped for the settle time.
    ''' </summary>
    Public Sub SlewToTargetAsync() Implements ITelescope.SlewToTargetAsync
        Dim strReply As String

        CheckConnected()

        If m_bParked Or IsMountParked() Then
            Throw New ASCOM.DriverException("The scope is parked.", &H80040415)
        End If

        m_bAbortSlew = False
        m_bSlewing = True
        ' While the goto is on its way, Slewing asks the controller without the settle time.
        m_bStartingSlew = True
        Try
            strReply = CommandString("MS")

            If blnFrmStatusOpen Then
                frmStatus.lblMSRequeted.Text = "SlewToTarget : " & strReply & "  (" & Now.TimeOfDay.ToString() & ")"
                frmStatus.lblMSRequeted.Refresh()
            End If

            If strReply <> "0" Then
                m_bSlewing = False
                Throw New ASCOM.DriverException("Controller rejected the slew : " & strReply, &H80040418)
            End If
            m_lAsyncEndTix = GetTickCount() + (m_iSettleTime * 1000)
        Finally
            m_bStartingSlew = False
        End Try
    End Sub

End Class
