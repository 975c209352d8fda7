' Holds shared helpers: conversion between calendar dates and Julian day numbers, formatting and
' checksumming of focuser commands, the single focuser hand-box form with its setup-dialog guard,
' and a wait that keeps the UI responsive. TimeToDifferenz and DifferenzToTime are inverses built
' on the two Julian conversions and measure differences in days. The serial code calls
' WaitForMilliseconds between transfers, so window events can run during a port exchange.
Option Strict On
Option Explicit On
Imports System.Threading
Imports ASCOM
Imports ASCOM.Helper
Imports ASCOM.Interface

Module modUtil

    Public FocuserHandBox As New frmFocuserHandBox

    Private HelperUtil As New Util

    Public Function CalcArcSec(ByVal Value As String) As String

        ' Drops the last two characters before converting. Example: '12ab' gives 12 × 15.0410844 =
        ' 180.49, truncated to '180 ArcSec'.
        CalcArcSec = Int(CDbl(Mid(Value, 1, Len(Value) - 2)) * 15.0410844) & " ArcSec"

    End Function

    Public Function DateLocalToJulian(ByVal Value As DateTime) As Double
        Dim intTag As Integer, intMonat As Integer, intJahr As Integer, intC As Integer

        intTag = Day(Value)
        intMonat = Month(Value)
        intJahr = Year(Value)
        ' The century is taken from the year before the January/February shift below.
        intC = CInt(Int(intJahr / 100))

        ' January and February count as months 13 and 14 of the previous year. Example: 2000-01-01
        ' 12:00 gives 2452653 + 428 + 1 + 0.5 - 13 - 1524.5 = 2451545.0.
        If intMonat < 3 Then
            intMonat = intMonat + 12
            intJahr = intJahr - 1
        End If

        DateLocalToJulian = Int(365.25 * (intJahr + 4716)) + Int(30.6001 * (intMonat + 1)) + intTag _
         + (Hour(Value) + Minute(Value) / 60.0# + Second(Value) / 3600.0#) / 24.0# + (2 - intC + Int(intC / 4.0#)) - 1524.5

    End Function

    Public Function DifferenzToTime(ByVal BaseDate As Date, ByVal Differenz As Double) As Date

        Return JulianToDateLocal(DateLocalToJulian(BaseDate) - Differenz)

    End Function

    Public Function JulianToDateLocal(ByVal Value As Double) As Date
        Dim dblStunden As Double, intStunden As Integer, intMinuten As Integer, intSekunden As Integer
        Dim lngJD As Long, intTag As Integer, intMonat As Integer, intJahr As Integer
        Dim lngA As Long, lngB As Long, lngC As Long, lngD As Long, lngE As Long

        ' Adding 0.5 moves the day boundary from noon to midnight. Example: 2451545.0 gives day
        ' 2451545 and 12 hours.
        lngJD = CLng(Int(Value + 0.5))
        lngA = CLng(Int((lngJD - 1867216.25) / 36524.25))
        lngB = CLng(lngJD + 1 + lngA - Int(lngA * 0.25) + 1524.0#)
        lngC = CLng(Int((lngB - 122.1) / 365.25))
        lngD = CLng(Int(365.25 * lngC))
        lngE = CLng(Int((lngB - lngD) / 30.6001))
        intTag = CInt(lngB - lngD - Int(30.6001 * lngE))
        If lngE < 14 Then
            intMonat = CInt(lngE - 1)
        Else
            intMonat = CInt(lngE - 13)
        End If
        If intMonat > 2 Then
            intJahr = CInt(lngC - 4716)
        Else
            intJahr = CInt(lngC - 4715)
        End If

        dblStunden = (Value + 0.5 - lngJD) * 24.0#
        intStunden = CInt(Int(dblStunden))
        dblStunden = dblStunden - intStunden
        intMinuten = CInt(Int(dblStunden * 60.0#))
        ' Fractions are truncated, so a time can come back up to a second early.
        intSekunden = CInt(Int((dblStunden * 60.0# - intMinuten) * 60.0#))

        ' The date and time are joined as text and parsed by CDate, so the result follows the
        ' current culture's date format.
        Return CDate(DateSerial(intJahr, intMonat, intTag) & " " & TimeSerial(intStunden, intMinuten, intSekunden))

    End Function

    Public Function NormalizeFocuserCommand(ByVal Command As String) As String

        Dim intValue As Integer, intLoop As Integer

        For intLoop = 1 To 8
            ' The command needs at least eight characters, because past its end Mid returns an
            ' empty string and Asc raises an error. Example: 'FG000000' sums to 429, and 429 Mod
            ' 256 = 173 is appended. Characters after the eighth are sent but not summed.
            intValue += Asc(Mid(Command, intLoop, 1))
        Next
        NormalizeFocuserCommand = Command & Chr(intValue Mod 256)

    End Function

    Public Function NormalizeLong(ByVal Value As Long) As String

        If Value >= 0 Then
            ' Pads to five digits; a longer number keeps only its last five digits.
            NormalizeLong = Right("00000" & CStr(Value), 5)
        Else
            NormalizeLong = "- " & Right("00000" & CStr(-Value), 5)
        End If

    End Function

    Public Sub SetupDialog(ByVal drvDriverID As DriverType)
        ' Launch the ASCOM Setup Dialog
        ' Only one instance of the setup dialog form is permitted because in practice it
        ' is likely that the application developer would not anticipate multi-threading and
        ' could easily cause problems with the code (which is not written with multi-thread
        ' use in mind!)
        Dim frmSetup As New SetupDialogForm
        ' The active-driver flag allows only one dialog at a time. The hand box is told on open
        ' and on close so it can follow the flag.
        If ASCOMSetupDriverActive = DriverType.NoDriver Then
            ASCOMSetupDriverActive = drvDriverID
            ASCOMSetupFormActive = True
            FocuserHandBox.EnabledForm()
            frmSetup.ShowDialog()
            ASCOMSetupDriverActive = DriverType.NoDriver
            ASCOMSetupFormActive = False
            FocuserHandBox.EnabledForm()
        Else
            ' The setup dialog form is already in use
            Debugger.Break()
        End If
    End Sub

    Public Sub ShowFocuserHandbox(ByVal Value As Boolean)

        If Value Then
            ' The flag keeps repeated calls from showing or hiding the form again.
            If ASCOMFocuserHandBoxActive = False Then
                ASCOMFocuserHandBoxActive = True
                FocuserHandBox.Show()
            End If
        Else
            If ASCOMFocuserHandBoxActive Then
                ASCOMFocuserHandBoxActive = False
                FocuserHandBox.Hide()
            End If
        End If
        FocuserHandBox.TopMost = True

    End Sub


    Public Function TimeToDifferenz(ByVal BaseDate As Date, ByVal Value As Date) As Double

        Return DateLocalToJulian(BaseDate) - DateLocalToJulian(Value)

    End Function

    Public Sub WaitForMilliseconds(ByVal Value As Integer)

        Dim intLoop As Integer

        ' Pumps window messages between 1 ms waits, so the total is at least Value milliseconds; a
        ' zero or negative Value returns at once.
        For intLoop = 1 To Value
            Application.DoEvents()
            HelperUtil.WaitForMilliseconds(1)
        Next

    End Sub

End Module
