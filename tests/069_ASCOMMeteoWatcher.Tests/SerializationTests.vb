Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing
Imports System.Globalization
Imports System.Linq
Imports System.Text
Imports System.Threading
Imports ASCOM.MeteoWatcher
Imports Xunit

''' <summary>
''' Enum values are written as quoted "number (name)" text, and ReadsValuesBackFromText reads that
''' same form back to the number.
''' </summary>
Public Enum SkyState
    Unknown = 0
    Clear = 1
    Cloudy = 2
End Enum

''' <summary>
''' Byte-backed enum: Strong is written as "200 (Strong)", so the number is the underlying value
''' whatever the base type.
''' </summary>
Public Enum Gust As Byte
    Calm = 0
    Strong = 200
End Enum

' A reading as a driver would write it: its public properties, less the hidden ones.
<Serializable, JsonSerialization(JsonSerializationTypes.PublicProperties)>
Public Class Reading
    Public Property Temperature As Double
    Public Property Sky As SkyState
    ''' <summary>
    ''' JsonHide drops Raw from Properties, and the name indexer then returns Nothing for "Raw".
    ''' </summary>
    <JsonHide>
    Public Property Raw As String
    ''' <summary>
    ''' A None mark on one property removes it even though the class asks for public properties.
    ''' </summary>
    <JsonSerialization(JsonSerializationTypes.None)>
    Public Property Serial As Integer
    ''' <summary>
    ''' Private, so the PublicProperties mode leaves it out; the test expects exactly Temperature
    ''' then Sky, in declaration order.
    ''' </summary>
    Private Property Secret As Integer
End Class

''' <summary>
''' Under PrivateProperties the test expects only Kept, so the public Shown is not written.
''' </summary>
<Serializable, JsonSerialization(JsonSerializationTypes.PrivateProperties)>
Public Class Internals
    Public Property Shown As Integer
    Private Property Kept As Integer
End Class

''' <summary>
''' JsonHide on the class makes IsSerializable false even with Serializable present.
''' </summary>
<JsonHide, Serializable>
Public Class Hidden
End Class

''' <summary>
''' Without Serializable or any JSON mark, IsSerializable is false.
''' </summary>
Public Class Unmarked
    Public Property Value As Integer
End Class

' A class written through its type converter alone, as "name/port".
<TypeConverter(GetType(EndpointConverter))>
Public Class Endpoint
    ''' <summary>
    ''' Fields, not properties: the converter reports Properties as Nothing and writes the whole
    ''' object through EndpointConverter.
    ''' </summary>
    Public Name As String
    Public Port As Integer
End Class

Public Class EndpointConverter
    Inherits TypeConverter

    Public Overrides Function ConvertTo(context As ITypeDescriptorContext, culture As CultureInfo, value As Object, destinationType As Type) As Object
        Dim e As Endpoint = CType(value, Endpoint)
        ' Culture and destinationType are ignored; Name "roof" and Port 7 give "roof/7".
        Return e.Name & "/" & e.Port
    End Function

    Public Overrides Function ConvertFrom(context As ITypeDescriptorContext, culture As CultureInfo, value As Object) As Object
        ' Expects text holding a slash: "mast/9" splits into "mast" and "9", and CInt turns the
        ' second part into the port.
        Dim parts As String() = CStr(value).Split("/"c)
        Return New Endpoint With {.Name = parts(0), .Port = CInt(parts(1))}
    End Function
End Class

' The serializer's helper half: text written for values, values read back from text, and the rules that decide
' what a type is and what of it gets written.
Public Class SerializationTests

    ''' <summary>
    ''' Picks the converter by t when it is given, else by the value's runtime type, so a Nothing
    ''' value needs t. The assert requires SerializeToBuilder to report success before the built
    ''' text is returned.
    ''' </summary>
    Private Shared Function Write(value As Object, Optional t As Type = Nothing) As String
        Dim b As New StringBuilder()
        Assert.True(SerializationConverter.GetSerializationConverter(If(t, value.GetType())).SerializeToBuilder(value, b))
        Return b.ToString()
    End Function

    ''' <summary>
    ''' Reading takes bare text with no surrounding quotes, so callers strip the quotes that Write
    ''' puts around strings, enums and structures.
    ''' </summary>
    Private Shared Function Read(t As Type, text As String) As Object
        Return SerializationConverter.GetSerializationConverter(t).ConvertFrom(text)
    End Function

    <Fact>
    Public Sub WritesValuesAsJsonText()
        Assert.Equal("true", Write(True))
        Assert.Equal("-12.25", Write(-12.25))
        Assert.Equal("1234567", Write(1234567L))
        ' Enums are written as JSON strings, so the quotes are part of the expected text.
        Assert.Equal("""2 (Cloudy)""", Write(SkyState.Cloudy))
        Assert.Equal("""0 (Unknown)""", Write(SkyState.Unknown))
        Assert.Equal("""200 (Strong)""", Write(Gust.Strong))
        Assert.Equal("""N""", Write("N"c))
        ' A UTC date is written with milliseconds and an explicit +00:00 offset.
        Assert.Equal("""2024-03-05T22:10:07.250+00:00""", Write(New Date(2024, 3, 5, 22, 10, 7, 250, DateTimeKind.Utc)))
        ' The converter's "roof/7" comes out with the slash escaped as \/.
        Assert.Equal("""roof\/7""", Write(New Endpoint With {.Name = "roof", .Port = 7}))
        Assert.Equal("null", Write(Nothing, GetType(Reading)))
        Dim b As New StringBuilder()
        SerializationConverter.BuildString("a""b\c" & vbCrLf & vbTab & ChrW(27), b)
        Assert.Equal("""a\""b\\c\r\n\t\u001b""", b.ToString())
    End Sub

    <Fact>
    Public Sub ReadsValuesBackFromText()
        Assert.Equal(42, Read(GetType(Integer), "42"))
        ' Out-of-range numbers clamp rather than fail: 300 becomes Byte 255 and -40000 becomes
        ' Short.MinValue.
        Assert.Equal(CByte(255), Read(GetType(Byte), "300"))
        Assert.Equal(Short.MinValue, Read(GetType(Short), "-40000"))
        ' Text that does not parse reads as 0 instead of throwing, and a Nothing text does the
        ' same.
        Assert.Equal(0, Read(GetType(Integer), "forty"))
        ' "TRUE" matches without regard to case, but any other word, "yes" included, reads as
        ' False.
        Assert.Equal(True, Read(GetType(Boolean), "TRUE"))
        Assert.Equal(False, Read(GetType(Boolean), "yes"))
        Assert.Equal("text", Read(GetType(String), "text"))
        Assert.Equal(2, Read(GetType(SkyState), "2 (Cloudy)"))
        Assert.Equal("N"c, Read(GetType(Char), "N"))
        Dim e As Endpoint = CType(Read(GetType(Endpoint), "mast/9"), Endpoint)
        Assert.Equal("mast", e.Name)
        Assert.Equal(9, e.Port)
        Dim d As New Date(2023, 11, 30, 3, 4, 5, 678, DateTimeKind.Local)
        ' A date written by Conversion.FromDate reads back equal, Local kind and milliseconds
        ' included.
        Assert.Equal(d, Read(GetType(Date), Conversion.FromDate(d)))
        ' Day-first text is not accepted and falls back to the fixed default date the test gives.
        Assert.Equal(New Date(2000, 1, 1), Read(GetType(Date), "30/11/2023"))
        Assert.Equal(0, Read(GetType(Integer), Nothing))
    End Sub

    <Fact>
    Public Sub ReadsBackWhatItWroteUnderACommaCulture()
        ' The culture is saved and restored in Finally, so later code on this thread keeps its own
        ' culture.
        Dim before As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("de-DE")
        Try
            ' Under a comma-decimal culture the round trip still gives -12.25, so writing and
            ' reading use the same culture-independent format.
            Assert.Equal(-12.25, Read(GetType(Double), Write(-12.25)))
            Assert.Equal(New Point(3, -4), Read(GetType(Point), Write(New Point(3, -4)).Trim(""""c)))
        Finally
            Thread.CurrentThread.CurrentCulture = before
        End Try
    End Sub

    <Fact>
    Public Sub TheMarksDecideWhatIsWritten()
        Dim reading As SerializationConverter = SerializationConverter.GetSerializationConverter(GetType(Reading))
        Assert.True(reading.IsSerializable)
        Assert.Equal(SerializeAsType.Class, reading.SerializeAsType)
        Assert.Equal({"Temperature", "Sky"}, reading.Properties.Select(Function(p) p.Name).ToArray())
        ' The indexer finds a property without regard to case.
        Assert.Equal("Temperature", reading("temperature").Name)
        Assert.Null(reading("Raw"))
        Assert.Equal({"Kept"}, SerializationConverter.GetSerializationConverter(GetType(Internals)).Properties.Select(Function(p) p.Name).ToArray())
        Assert.False(SerializationConverter.GetSerializationConverter(GetType(Hidden)).IsSerializable)
        Assert.False(SerializationConverter.GetSerializationConverter(GetType(Unmarked)).IsSerializable)
        Dim endpoint As SerializationConverter = SerializationConverter.GetSerializationConverter(GetType(Endpoint))
        Assert.True(endpoint.IsSerializable)
        Assert.Null(endpoint.Properties)
    End Sub

    <Fact>
    Public Sub TypesAreSortedIntoTheirKinds()
        Assert.Equal(SerializeAsType.String, SerializationConverter.GetSerializationConverter(GetType(String)).SerializeAsType)
        Assert.Equal(SerializeAsType.Dictionary, SerializationConverter.GetSerializationConverter(GetType(Hashtable)).SerializeAsType)
        Dim list As SerializationConverter = SerializationConverter.GetSerializationConverter(GetType(List(Of Double)))
        Assert.Equal(SerializeAsType.List, list.SerializeAsType)
        ' GetGenericType returns the type argument at an index, and Nothing past the last one.
        Assert.Equal(GetType(Double), list.GetGenericType(0))
        Assert.Null(list.GetGenericType(1))
        Assert.Equal(SerializeAsType.Date, SerializationConverter.GetSerializationConverter(GetType(Date)).SerializeAsType)
        ' Decimal sorts as a structure, not as a number kind.
        Assert.Equal(SerializeAsType.Structure, SerializationConverter.GetSerializationConverter(GetType(Decimal)).SerializeAsType)
        Dim comparable As SerializationConverter = SerializationConverter.GetSerializationConverter(GetType(IComparable))
        Assert.Equal(SerializeAsType.Interface, comparable.SerializeAsType)
        Assert.Null(comparable.GetGenericType(0))
        ' CreateDefault gives the zero value for a value type and a new instance for a class.
        Assert.Equal(0.0, SerializationConverter.GetSerializationConverter(GetType(Double)).CreateDefault())
        Assert.IsType(Of Reading)(SerializationConverter.GetSerializationConverter(GetType(Reading)).CreateDefault())
    End Sub
End Class
