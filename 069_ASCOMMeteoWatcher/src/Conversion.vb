' Turns text into numbers, booleans and dates without ever throwing, and formats dates as text
' with a UTC offset. Each numeric parser gives zero on null, empty or unparsable input, and most
' clamp out-of-range values to the target type's limits. In SerializationConverter these parsers
' serve as the per-type string-to-value delegates, FromDate writes date values, and ToDate reads
' them back. FromDate's output matches the first pattern in ParseFormats, so a written date parses
' back.
Option Strict On
Option Explicit On
Option Infer Off
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Globalization

Friend NotInheritable Class Conversion
    ''' <summary>
    ''' This is the date format for IEC-8601, essentially universal, and no time zone
    ''' shenanigans. While the maximum resolution is nanoseconds, there is no reason
    ''' in the foreseeable future to extend beyond milliseconds.
    ''' </summary>
    <System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
    Public Const IEC8601DateFormat As String = "{0:yyyy-MM-ddTHH:mm:ss.fff}{1:+00;-00}:{2:00}"

    ''' <summary>
    ''' ToDate returns this fixed UTC value whenever no pattern in ParseFormats matches, including
    ''' for null input.
    ''' </summary>
    Private Shared DefaultDate As New DateTime(2000, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
    ''' <summary>
    ''' TryParseExact tries these patterns in order; "zzz" takes an offset such as "+05:30", and the
    ''' space-separated forms accept a blank instead of the "T".
    ''' </summary>
    Private Shared ParseFormats As String() = {
                                                  "yyyy-MM-ddTHH:mm:ss.fffzzz",
                                                  "yyyy-MM-ddTHH:mm:sszzz",
                                                  "yyyy-MM-ddTHH:mm:ss.fff",
                                                  "yyyy-MM-ddTHH:mm:ss",
                                                  "yyyy-MM-dd HH:mm:ss.fff zzz",
                                                  "yyyy-MM-dd HH:mm:ss zzz",
                                                  "yyyy-MM-dd HH:mm:ss.fff",
                                                  "yyyy-MM-dd HH:mm:ss"
                                              }

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated, since every member is
    ''' Shared.
    ''' </summary>
    Private Sub New()

    End Sub

    <DebuggerStepThrough()> _
    Public Shared Function ToBoolean(value As [String]) As Boolean
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return False
        End If
        Dim newValue As Double
        ' No culture is passed here, so numeric text is read with the current culture; any nonzero
        ' number is true, e.g. "2" gives True and "0" gives False.
        If Not Double.TryParse(value, newValue) Then
            'check for clue
            If [String].Equals(value, [Boolean].TrueString, StringComparison.OrdinalIgnoreCase) Then
                Return True
            Else
                Return False
            End If
        End If
        Return newValue <> 0
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToByte(value As [String]) As Byte
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return 0
        End If
        Dim newValue As Long
        ' The text is read as a Long so that out-of-range values can be clamped below instead of
        ' failing, e.g. "300" gives 255 and "-5" gives 0; text beyond the Long range still gives
        ' 0.
        If Not Long.TryParse(value, newValue) Then
            Return 0
        End If
        If newValue < 0 Then
            Return 0
        End If
        If newValue > Byte.MaxValue Then
            Return Byte.MaxValue
        End If
        Return CByte(newValue)
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToUInt16(value As [String]) As UInt16
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return 0
        End If
        Dim newValue As Long
        If Not Long.TryParse(value, newValue) Then
            Return 0
        End If
        If newValue < 0 Then
            Return 0
        End If
        If newValue > UInt16.MaxValue Then
            Return UInt16.MaxValue
        End If
        Return CUShort(newValue)
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToUInt32(value As [String]) As UInt32
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return 0
        End If
        Dim newValue As Long
        If Not Long.TryParse(value, newValue) Then
            Return 0
        End If
        If newValue < 0 Then
            Return 0
        End If
        If newValue > UInt32.MaxValue Then
            Return UInt32.MaxValue
        End If
        Return CUInt(newValue)
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToUInt64(value As [String]) As UInt64
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return 0
        End If
        Dim newValue As UInt64
        ' Parsed directly rather than through Long, so negative or too-large text gives 0 instead
        ' of clamping.
        If Not UInt64.TryParse(value, newValue) Then
            Return 0
        End If
        Return newValue
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToShort(value As [String]) As Int16
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return 0
        End If
        Dim newValue As Long
        If Not Long.TryParse(value, newValue) Then
            Return 0
        End If
        ' Signed types clamp at both ends, e.g. "40000" gives 32767 and "-40000" gives -32768.
        If newValue < Int16.MinValue Then
            Return Int16.MinValue
        End If
        If newValue > Int16.MaxValue Then
            Return Int16.MaxValue
        End If
        Return CShort(newValue)
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToInteger(value As [String]) As Int32
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return 0
        End If
        Dim newValue As Long
        If Not Long.TryParse(value, newValue) Then
            Return 0
        End If
        If newValue < Int32.MinValue Then
            Return Int32.MinValue
        End If
        If newValue > Int32.MaxValue Then
            Return Int32.MaxValue
        End If
        Return CInt(newValue)
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToLong(value As [String]) As Int64
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return 0
        End If
        Dim newValue As Int64
        If Not Long.TryParse(value, newValue) Then
            Return 0
        End If
        Return newValue
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToSingle(value As [String]) As [Single]
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return 0
        End If
        Dim newValue As Double
        ' Read with the invariant culture and thousands separators allowed, so "1,234.5" gives
        ' 1234.5; "1e40" then clamps to Single.MaxValue.
        If Not Double.TryParse(value, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, newValue) Then
            Return 0
        End If
        If newValue < [Single].MinValue Then
            Return [Single].MinValue
        End If
        If newValue > [Single].MaxValue Then
            Return [Single].MaxValue
        End If
        Return CSng(newValue)
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToDouble(value As [String]) As Double
        If value Is Nothing OrElse [String].IsNullOrEmpty(value) Then
            Return 0
        End If
        Dim newValue As Double
        ' Read with the invariant culture, as the numbers are written: "." is the decimal mark.
        If Not Double.TryParse(value, NumberStyles.Float Or NumberStyles.AllowThousands, CultureInfo.InvariantCulture, newValue) Then
            Return 0
        End If
        Return newValue
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function FromDate(value As Date) As [String]
        ' this puts DateTime in the right format for systems that have no timezone-offset specification
        Dim offsetMinutes As Integer = CInt(value.Subtract(value.ToUniversalTime()).TotalMinutes)
        ' Integer division keeps the sign of the offset, e.g. 330 minutes gives 5 hours and -330
        ' gives -5.
        Dim offsetHours As Integer = offsetMinutes \ 60
        ' The remainder becomes the unsigned minutes, e.g. 330 or -330 both give 30, so the text
        ' reads "+05:30" or "-05:30"; a Utc-kind value has offset 0 and gets "+00:00".
        offsetMinutes = Math.Abs(offsetMinutes Mod 60)
        ' remainder is minutes...
        Return [String].Format(CultureInfo.InvariantCulture, IEC8601DateFormat, value, offsetHours, offsetMinutes)
    End Function
    <DebuggerStepThrough()> _
    Public Shared Function ToDate(value As [String]) As Date
        Dim newValue As DateTime
        ' With DateTimeStyles.None, text that carries an offset is converted to local time, while
        ' text without one yields an Unspecified-kind value as written.
        If Not DateTime.TryParseExact(value, ParseFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, newValue) Then
            Return DefaultDate
        End If
        Return newValue
    End Function
End Class
