Option Strict On
Option Explicit On

Imports System.Text.RegularExpressions

''' <summary>
''' Conversions between numbers and the sexagesimal text of the controller's LX200 commands and
''' replies: degrees as "sDD*MM:SS", hours as "HH:MM:SS".
''' </summary>
Module modGlobal

    ''' <summary>
    ''' Reads "sDD*MM:SS", "sDD*MM" or "DDD*MM:SS" with any separators; a leading "-" is negative.
    ''' </summary>
    Public Function DMSToDegrees(ByVal Value As String) As Double
        Return SexagesimalToDouble(Value)
    End Function

    ''' <summary>
    ''' Reads "HH:MM:SS" or "HH:MM.T".
    ''' </summary>
    Public Function HMSToHours(ByVal Value As String) As Double
        Return SexagesimalToDouble(Value)
    End Function

    ''' <summary>
    ''' Always signed, so -5.5 gives "-05*30:00" and 48.98765 gives "+48*59:16".
    ''' </summary>
    Public Function DegreesToDMS(ByVal Value As Double) As String
        If Value < 0 Then Return "-" & DoubleToSexagesimal(-Value, "*")
        Return "+" & DoubleToSexagesimal(Value, "*")
    End Function

    ''' <summary>
    ''' 24 hours come round to "00:00:00".
    ''' </summary>
    Public Function HoursToHMS(ByVal Value As Double) As String
        Return DoubleToSexagesimal(Value - Int(Value / 24.0#) * 24.0#, ":")
    End Function

    Private Function SexagesimalToDouble(ByVal Value As String) As Double
        Dim dblValue As Double, dblScale As Double = 1
        For Each Part As Match In Regex.Matches(Value, "\d+(\.\d+)?")
            dblValue += Val(Part.Value) / dblScale
            dblScale *= 60
            If dblScale > 3600 Then Exit For
        Next
        If Value.TrimStart().StartsWith("-") Then Return -dblValue
        Return dblValue
    End Function

    Private Function DoubleToSexagesimal(ByVal Value As Double, ByVal Delimiter As String) As String
        Dim lngSeconds As Long = CLng(Math.Round(Value * 3600.0#))
        If Delimiter = ":" Then lngSeconds = lngSeconds Mod 86400
        Return Format(lngSeconds \ 3600, "00") & Delimiter & Format(lngSeconds \ 60 Mod 60, "00") & ":" & Format(lngSeconds Mod 60, "00")
    End Function

End Module
