' Holds the driver's shared global state: the serial, utility and profile objects, mount status
' flags, cached coordinates paired with Long companion fields, and update interval constants. The
' TheSky form's timer reads m_Profile, m_bParked, m_bTracking, m_bSettingTracking and
' blnParkingWait from here. FormatbufString cleans a reply buffer by removing a few fixed prefixes
' and motor status phrases.
Option Strict On
Option Explicit On
Imports ASCOM.Utilities

Imports ASCOM.Helper

Module modPulsar

    Public m_Serial As ASCOM.Helper.Serial ' Our serial port Object
    Public m_Util As ASCOM.Helper.Util
    Public m_Profile As ASCOM.Utilities.Profile

    ''' <summary>
    ''' m_bParked picks the branch the TheSky timer runs: unpark handling when true, park and
    ''' tracking handling when false. It only calls SetTracking while m_bSettingTracking is False.
    ''' </summary>
    Public m_bAbortSlew, m_bTracking, m_bParked, m_bSettingTracking As Boolean

    Public g_bTelescopeConnected As Boolean
    Public blnCreateDummyTimeOut As Boolean

    Public blnKeepStatusOpen As Boolean
    Public m_StatusErrorCounter As Integer
    Public blnTheSkyOpen As Boolean
    Declare Function GetTickCount Lib "kernel32" () As Integer

    Public m_bActive, m_bPECRecording As Boolean
    Public m_bBlindActive As Boolean

    Public m_Coord_Upd_Interval As Integer

    ''' <summary>
    ''' Candidate values for m_Coord_Upd_Interval.
    ''' </summary>
    Public Const COORD_UPD_INTERVAL_SLOW As Integer = 3000
    Public Const COORD_UPD_INTERVAL_NORMAL As Integer = 1000
    Public Const COORD_UPD_INTERVAL_FAST As Integer = 500

    Public m_iSecondChanceErrors As Integer

    Public strPulsarDisplay As String
    Public intPulsesSent As Integer = 0

    Public sTimer As New Stopwatch()

    Public m_WaitMilli As Integer = 180

    Public s_csDriverID As String = "ASCOM.Pulsar.Telescope"

    Public m_lNextRA As Long
    Public g_dRA As Double
    Public m_lNextdec As Long
    Public g_dDec As Double
    Public m_lNextAlt As Long
    Public g_dAlt As Double
    Public m_lNextAz As Long
    Public g_dAz As Double
    Public m_lNextLST As Long
    Public g_dLST As Double
    Public m_lNextIsSlewing As Long
    Public g_bIsSlewing As Boolean
    Public m_lNextIsMountParking As Long
    Public g_bIsMountParking As Boolean

    ''' <summary>
    ''' Once the TheSky timer sets this on a park request, each later tick just shows the parking
    ''' message and returns.
    ''' </summary>
    Public blnParkingWait As Boolean

    Public g_lLastCommandTime As Long
    Public g_iPulseGuideOffSet As Integer

    Public clsD As Telescope = Nothing

    Public Function FormatbufString(ByVal strbuf As String) As String

        If strbuf.Length > 0 Then

            ' The whole buffer is uppercased before the replace, so "1pulsar v1" becomes "Pulsar
            ' V1". The later checks are case-sensitive and then see uppercase text.
            If strbuf.ToUpper.StartsWith("1PULSAR") Then
                strbuf = strbuf.ToUpper.Replace("1PULSAR", "Pulsar")
            End If

            If strbuf.StartsWith("it-off") Then
                strbuf = strbuf.Replace("it-off", "")
            End If

            If strbuf.StartsWith("it-on") Then
                strbuf = strbuf.Replace("it-on", "")
            End If

            If strbuf.Contains("motor") Then
                If strbuf.StartsWith("1kamu") Then
                    ' The longer phrase is removed first so that "motor onit-off" is not cut to
                    ' "motor on" with "it-off" left behind.
                    strbuf = strbuf.Replace("1kamu motor onit-off", "")
                    strbuf = strbuf.Replace("1kamu motor on", "")
                    strbuf = strbuf.Replace("1kamu motor off", "")

                Else
                    strbuf = strbuf.Replace("kamu motor onit-off", "")
                    strbuf = strbuf.Replace("kamu motor on", "")
                    strbuf = strbuf.Replace("kamu motor off", "")
                End If
            End If
            Return strbuf

        Else
            ' An empty buffer is returned as an empty string without any replacements.
            Return ""

        End If
    End Function

End Module
