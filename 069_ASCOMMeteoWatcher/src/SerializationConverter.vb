Option Strict On
Option Explicit On
Option Infer Off
Imports System.ComponentModel
Imports System.Reflection
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Diagnostics
Imports System.Globalization

''' <summary>
''' Classifies a type once into a SerializeAsType kind, records whether it can be written, and
''' caches its type converter, parse delegate and property list. Instances are shared through
''' GetSerializationConverter, so their fields are set only during construction.
''' </summary>
<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Advanced)>
Friend NotInheritable Class SerializationConverter

    ' holds the converters created so far, by type name
    Private Shared SerializationConvertersDictionary As New Dictionary(Of String, SerializationConverter)(StringComparer.OrdinalIgnoreCase)

    ' these are the types we're going to try to get the optimal handler for
    Private NotInheritable Class Types
        ''' <summary>
        ''' SetTypeProperties compares these fields with Is. That works because the runtime
        ''' keeps a single Type object per type.
        ''' </summary>
        Public Shared [String] As Type = GetType([String])
        Public Shared [Byte] As Type = GetType([Byte])
        Public Shared [Char] As Type = GetType([Char])
        Public Shared [Boolean] As Type = GetType([Boolean])
        Public Shared [UInt16] As Type = GetType([UInt16])
        Public Shared [UInt32] As Type = GetType([UInt32])
        Public Shared [UInt64] As Type = GetType([UInt64])
        Public Shared [Int16] As Type = GetType([Int16])
        Public Shared [Int32] As Type = GetType([Int32])
        Public Shared [Int64] As Type = GetType([Int64])
        Public Shared [Single] As Type = GetType([Single])
        Public Shared [Double] As Type = GetType([Double])
        Public Shared [Date] As Type = GetType(Date)
        Public Shared [Dictionary] As Type = GetType(System.Collections.IDictionary)
        Public Shared [Enumerable] As Type = GetType(System.Collections.IEnumerable)
        Private Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' One converter is kept per type full name, and names match without regard to case. A
    ''' Nothing type yields Nothing rather than a converter.
    ''' </summary>
    Friend Shared Function GetSerializationConverter(sourceType As Type) As SerializationConverter
        If sourceType Is Nothing Then
            Return Nothing
        End If

        Dim [converter] As SerializationConverter = Nothing
        If Not SerializationConvertersDictionary.TryGetValue(sourceType.FullName, [converter]) OrElse [converter] Is Nothing Then
            [converter] = New SerializationConverter(sourceType)
            SerializationConvertersDictionary.Add(sourceType.FullName, [converter])
        End If

        Return [converter]
    End Function

    ''' <summary>
    ''' Writes value as a quoted string with JSON escapes, so a"b/c becomes "a\"b\/c".
    ''' Characters not listed are copied unchanged. value must not be Nothing, because the loop
    ''' enumerates it.
    ''' </summary>
    Friend Shared Sub BuildString(value As [String], builder As System.Text.StringBuilder)
        builder.Append(""""c)
        For Each c As Char In value
            If c = vbCr Then
                builder.Append("\r")
            ElseIf c = vbLf Then
                builder.Append("\n")
            ElseIf c = vbTab Then
                builder.Append("\t")
            ElseIf c = """"c Then
                builder.Append("\""")
            ElseIf c = vbBack Then
                builder.Append("\b")
            ElseIf c = vbFormFeed Then
                builder.Append("\f")
            ElseIf c = "\" Then
                builder.Append("\\")
            ElseIf c = "/" Then
                ' JSON allows "/" to be escaped, and a JSON reader turns "\/" back into "/".
                builder.Append("\/")
            ElseIf AscW(c) < 32 Then
                builder.Append("\u").Append(AscW(c).ToString("x4", CultureInfo.InvariantCulture))
            Else
                builder.Append(c)
            End If
        Next
        builder.Append(""""c)
    End Sub

    ' get whether a property is likely serializable
    <DebuggerStepThrough()> _
    Friend Shared Function SerializableProperty(p As PropertyInfo) As Boolean
        ' Opt-out rule: a property counts unless it carries NonSerialized, JsonHide, or a
        ' JsonSerializationAttribute set to None. A property with no attributes at all counts.
        If p Is Nothing Then Return False
        Dim attrs As [Object]() = p.GetCustomAttributes(False)
        If attrs Is Nothing OrElse attrs.Length = 0 Then Return True

        Dim serializationAttributes As JsonSerializationAttribute = Nothing
        For Each oAttribute As [Object] In attrs
            If TypeOf (oAttribute) Is NonSerializedAttribute Then
                Return False
            End If
            If TypeOf (oAttribute) Is JsonHideAttribute Then
                Return False
            End If
            ' Only a JsonSerializationAttribute gives a non-Nothing result, so any other
            ' attribute falls through to the next iteration.
            serializationAttributes = TryCast(oAttribute, JsonSerializationAttribute)
            If serializationAttributes IsNot Nothing AndAlso serializationAttributes.JsonSerializationTypes = JsonSerializationTypes.None Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Opt-in rule, stricter than SerializableProperty: the type needs a Serializable mark. Any
    ''' deny returns False at once, whichever attribute comes first. outSerializationTypes is
    ''' written only when a JsonSerializationAttribute is present; otherwise the caller's value
    ''' stays.
    ''' </summary>
    Private Shared Function IsSerializableType(t As Type, ByRef outSerializationTypes As JsonSerializationTypes) As Boolean
        If t Is Nothing Then Return False
        ' get all accepted attributes
        Dim attrs As [Object]() = t.GetCustomAttributes(False)
        ' If no attributes are supplied, we will not try to convert. If anyone needed this, they could add it specifically to their codebase.
        If attrs Is Nothing OrElse attrs.Length = 0 Then Return False

        Dim jsonSerializationAttribute As JsonSerializationAttribute = Nothing
        Dim hasSerializableAttribute As Boolean = False
        For Each oAttribute As [Object] In attrs
            ' the presence of each of these explicitly denies
            If TypeOf (oAttribute) Is NonSerializedAttribute Then
                Return False
            End If
            If TypeOf (oAttribute) Is JsonHideAttribute Then
                Return False
            End If

            ' these are interesting if present
            If TypeOf (oAttribute) Is SerializableAttribute Then
                hasSerializableAttribute = True
            End If
            If TypeOf (oAttribute) Is TypeConverterAttribute Then
                hasSerializableAttribute = True
            End If

            ' this one, as well
            jsonSerializationAttribute = TryCast(oAttribute, JsonSerializationAttribute)
            If jsonSerializationAttribute IsNot Nothing Then
                ' With several such attributes, the last one read wins unless an earlier one
                ' was None.
                outSerializationTypes = jsonSerializationAttribute.JsonSerializationTypes
                If outSerializationTypes = JsonSerializationTypes.None Then Return False
            End If
        Next

        ' If no attributes as explicit denies, we will not try to convert without specific implications.
        Return hasSerializableAttribute
    End Function

    ''' <summary>
    ''' Order matters here. IsSerializableType sets _serializable and _jsonSerializationTypes
    ''' first. SetTypeProperties then may override _serializable, and it reads
    ''' _jsonSerializationTypes when picking properties. A Nothing type leaves every field at
    ''' its default.
    ''' </summary>
    Private Sub New(t As Type)
        If t Is Nothing Then Return
        ' set the type
        Me._type = t
        ' get whether or not we're likely to be able to serialize it (may or may not be, depending)
        Me._serializable = IsSerializableType(t, Me._jsonSerializationTypes)
        ' get the properties for the type, if class or structure
        SetTypeProperties(t)
    End Sub

    '/// <summary>
    '/// gets ruleset classification for this type
    '/// </summary>
    Private _serializeAsType As SerializeAsType
    Public ReadOnly Property SerializeAsType() As SerializeAsType
        Get
            Return Me._serializeAsType
        End Get
    End Property

    '/// <summary>
    '/// gets whether or not there is enough information to be able to serialize this type
    '/// </summary>
    Private _serializable As Boolean
    Public ReadOnly Property IsSerializable() As Boolean
        Get
            Return Me._serializable
        End Get
    End Property

    '/// <summary>
    '/// gets created object type this converter handles
    '/// </summary>
    Private _type As Type

    Private _jsonSerializationTypes As JsonSerializationTypes

    '/// <summary>
    '/// gets a <code>System.Text.StringBuilder</code> class which is to be populated with the serialized value
    '/// </summary>
    Public Function SerializeToBuilder(value As [Object], builder As System.Text.StringBuilder) As Boolean
        ' Nothing is written as the literal null whatever the type, and it counts as success.
        If value Is Nothing Then
            builder.Append("null")
            Return True
        End If

        ' String, Dictionary and List kinds have no case here, so nothing is appended and True
        ' is returned.
        Select Case Me._serializeAsType
            Case SerializeAsType.BaseValue
                If TypeOf (value) Is [String] Then
                    '/// Degenerate case for base values, but in the interest of being complete
                    builder.Append(CStr(value))
                ElseIf TypeOf (value) Is [Boolean] Then
                    ' Lowercase as JSON requires; Boolean.ToString would give "True".
                    If CBool(value) = True Then
                        builder.Append("true")
                    Else
                        builder.Append("false")
                    End If
                ElseIf TypeOf (value) Is [Single] OrElse TypeOf (value) Is [Double] OrElse TypeOf (value) Is [Decimal] Then
                    ' The "r" format round-trips the exact value. The invariant culture always
                    ' uses "." as the decimal mark, so 1.5 never comes out as "1,5".
                    builder.Append(String.Format(CultureInfo.InvariantCulture, "{0:r}", value))
                ElseIf TypeOf (value) Is [Char] Then
                    BuildString(DirectCast(value, [Char]).ToString(), builder)
                Else
                    ' Integers are written with the invariant culture and no group separators.
                    builder.Append(String.Format(CultureInfo.InvariantCulture, "{0}", value))
                End If
                Exit Select

            ' Unlike Class and Interface, a failed conversion here writes null and still
            ' returns True.
            Case SerializeAsType.Structure
                ' pack this thing into a string regardless of the contents
                If Me._typeConverter Is Nothing Then
                    builder.Append("null")
                Else
                    Dim o As [Object] = Me._typeConverter.ConvertTo(Nothing, CultureInfo.InvariantCulture, value, GetType([String]))
                    If o Is Nothing Then
                        builder.Append("null")
                        Return True
                    End If
                    Dim s As [String] = TryCast(o, [String])
                    If s Is Nothing Then
                        builder.Append("null")
                        Return True
                    End If
                    BuildString(s, builder)
                End If
                Exit Select

            ' The output is quoted, in the form "yyyy-MM-ddTHH:mm:ss.fff+02:00" for a local
            ' value at a two-hour offset.
            Case SerializeAsType.Date
                '/ handle as a date
                builder.Append(""""c)
                If value IsNot Nothing Then
                    builder.Append(Conversion.FromDate(CDate(value)))
                Else
                    ' We should never get here, but for completeness
                    builder.Append(Conversion.FromDate(New Date(2000, 1, 1)))
                End If
                builder.Append(""""c)
                Exit Select

            Case SerializeAsType.[Enum]
                ' we have no problem with this one
                builder.Append(""""c)
                ' The numeric value is taken in the enum's own underlying type, whatever
                ' that type is.
                Dim intValue As [Object] = Convert.ChangeType(value, [Enum].GetUnderlyingType(value.GetType()), CultureInfo.InvariantCulture)
                Dim stringValue As [String] = DirectCast(value, [Enum]).ToString()
                '/// Enum to string
                If [String].IsNullOrEmpty(stringValue) OrElse stringValue = "0" Then
                    builder.Append(String.Format(CultureInfo.InvariantCulture, "{0} (NotSet)", intValue))
                Else
                    builder.Append(String.Format(CultureInfo.InvariantCulture, "{0} ({1})", intValue, stringValue))
                End If
                builder.Append(""""c)
                Exit Select

            ' False means nothing was appended, because no converter produced a string.
            Case SerializeAsType.Class, SerializeAsType.Interface
                ' we kick back on how to do this -- has to receive a type converter if typed
                If Me._typeConverter Is Nothing Then
                    Return False
                Else
                    Dim o As [Object] = Me._typeConverter.ConvertTo(Nothing, CultureInfo.InvariantCulture, value, GetType([String]))
                    If o Is Nothing Then
                        Return False
                    End If
                    Dim s As [String] = TryCast(o, [String])
                    If s Is Nothing Then
                        Return False
                    End If
                    BuildString(s, builder)
                End If
                Exit Select
        End Select
        Return True
    End Function

    '/// <summary>
    '/// This value, if available, contains the properties which are deemed serializable. Iterating through this collection shows you all the
    '/// members which can be exported, so you can simply check out whether they're in this collection or not.
    '/// </summary>
    Private _properties As Dictionary(Of String, PropertyInfo)
    ''' <summary>
    ''' Both stay Nothing unless GetPropertyInfo ran, which happens only for plain classes
    ''' without a type converter.
    ''' </summary>
    Private _propertiesRO As ReadOnlyCollection(Of PropertyInfo)

    Public ReadOnly Property Properties() As ReadOnlyCollection(Of PropertyInfo)
        Get
            Return Me._propertiesRO
        End Get
    End Property

    ''' <summary>
    ''' Other .NET languages see this indexer as "Property". Lookup ignores case, and a missing,
    ''' empty or unknown name gives Nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.IndexerName("Property")> _
    Default Public ReadOnly Property Item(name As String) As PropertyInfo
        Get
            If [String].IsNullOrEmpty(name) Then
                Return Nothing
            End If
            If Me._properties Is Nothing OrElse Me._properties.Count = 0 Then
                Return Nothing
            End If
            Dim pi As PropertyInfo = Nothing
            If Not Me._properties.TryGetValue(name, pi) Then
                Return Nothing
            End If
            Return pi
        End Get
    End Property

    Private _generics As Type()
    ''' <summary>
    ''' An index outside the argument list gives Nothing. A non-generic class has an empty list,
    ''' so every index does. _generics is set only for classes.
    ''' </summary>
    Public Function GetGenericType(index As Integer) As Type
        If Me._generics Is Nothing OrElse index < 0 OrElse index >= Me._generics.Length Then
            Return Nothing
        Else
            Return Me._generics(index)
        End If
    End Function

    ''' <summary>
    ''' For BaseValue, the same cached boxed default is returned on every call. Every other kind
    ''' except String goes through Activator.CreateInstance, which needs a public parameterless
    ''' constructor for reference types.
    ''' </summary>
    Public Function CreateDefault() As [Object]
        Select Case Me._serializeAsType
            Case SerializeAsType.BaseValue
                Return Me._defaultObject

            Case SerializeAsType.[String]
                Return Nothing

            Case Else
                Return Activator.CreateInstance(Me._type)
        End Select
    End Function

    '/// <summary>
    '/// this gets set when this type is a value type
    '/// </summary>
    Private _defaultObject As Object

    '/// <summary>
    '/// this gets set when this type is a string
    '/// </summary>
    Private _stringToTypeDelegate As StringToTypeDelegate

    Private Delegate Function StringToTypeDelegate(value As [String]) As [Object]

    '/// <summary>
    '/// this gets set when a type converter is available
    '/// </summary>
    Private _typeConverter As TypeConverter

    ' creates default object, convenience
    ' populates properties if possible for class or structure
    ' caches type converter if found
    ' caches property info if found
    ' caches string to type delegate if found
    Private Sub SetTypeProperties(t As Type)
        ' Primitives are Boolean, Byte, SByte, Char, the sized integers, IntPtr, UIntPtr,
        ' Single and Double. SByte, IntPtr and UIntPtr get no parse delegate, so
        ' ConvertFrom returns their default for any text. Decimal and Date are not primitive
        ' and land in the structure branch.
        If t.IsValueType And t.IsPrimitive And Not t.IsEnum Then
            ' simple value type
            Me._serializeAsType = SerializeAsType.BaseValue
            Me._defaultObject = Activator.CreateInstance(t)
            If t Is Types.[Boolean] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToBoolean(value)
            ElseIf t Is Types.[Byte] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToByte(value)
            ElseIf t Is Types.[Char] Then
                ' A Char is written as a one-character string; other text gives the default.
                Me._stringToTypeDelegate = Function(value) If(value.Length = 1, value(0), ChrW(0))
            ElseIf t Is Types.[UInt16] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToUInt16(value)
            ElseIf t Is Types.[UInt32] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToUInt32(value)
            ElseIf t Is Types.[UInt64] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToUInt64(value)
            ElseIf t Is Types.[Int16] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToShort(value)
            ElseIf t Is Types.[Int32] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToInteger(value)
            ElseIf t Is Types.[Int64] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToLong(value)
            ElseIf t Is Types.[Single] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToSingle(value)
            ElseIf t Is Types.[Double] Then
                Me._stringToTypeDelegate = Function(value) Conversion.ToDouble(value)
            End If
        ElseIf t.IsValueType And Not t.IsPrimitive And Not t.IsEnum Then
            ' structure
            If t Is Types.[Date] Then
                ' Date is always writable, whatever its attributes said.
                Me._serializeAsType = SerializeAsType.[Date]
                Me._serializable = True
            Else
                Me._serializeAsType = SerializeAsType.Structure
                ' A structure without a TypeConverterAttribute is marked unwritable even if
                ' its attributes allowed it.
                If Not GetTypeConverter(t) Then
                    Me._serializable = False
                End If
            End If
        ElseIf t.IsValueType And t.IsEnum Then
            Me._serializeAsType = SerializeAsType.[Enum]
            ' Enums are always writable; SerializeToBuilder writes them as "number (name)".
            Me._serializable = True
        ElseIf t.IsClass Then
            Dim hasInterfaces As Boolean = False
            Dim interfaces As Type() = t.GetInterfaces()
            ' String implements IEnumerable, so it is checked first to keep it from being
            ' classed as a List.
            If t Is Types.[String] Then
                Me._serializeAsType = SerializeAsType.[String]
                hasInterfaces = True
            Else
                If interfaces IsNot Nothing AndAlso interfaces.Length > 0 Then
                    For Each i As Type In interfaces
                        ' could do this elsewhere, but after short deliberation, figured the coupling of both to this unit would not be acceptable
                        If i Is Types.[Dictionary] Then
                            ' IDictionary wins over IEnumerable whatever order GetInterfaces
                            ' returns them in, because this branch ignores hasInterfaces and
                            ' may overwrite List. A Hashtable, which has both, ends up as
                            ' Dictionary.
                            Me._serializeAsType = SerializeAsType.Dictionary
                            hasInterfaces = True
                        ElseIf i Is Types.[Enumerable] AndAlso Not hasInterfaces Then
                            ' any IDictionary should trump any other IEnumerable
                            If Not hasInterfaces Then
                                Me._serializeAsType = SerializeAsType.List
                                hasInterfaces = True
                            End If
                        End If
                    Next
                End If
            End If
            ' Dictionary, List and String kinds skip both the converter lookup and the
            ' property scan.
            If Not hasInterfaces Then
                ' class, but not dictionary, string, or array type
                Me._serializeAsType = SerializeAsType.Class
                ' get propertyinfo only if there is no type converter supplied, otherwise this is going to be a place where we serialize using that converter
                If Not GetTypeConverter(t) Then
                    ' When a converter is present, properties are not read, so Properties
                    ' stays Nothing and the converter does all the writing.
                    GetPropertyInfo(t)
                End If
            End If
            ' For List(Of Double) this holds {Double}; a non-generic class gets an empty
            ' array.
            Me._generics = Me._type.GetGenericArguments()
        ElseIf t.IsInterface Then
            ' Unless a type converter is supplied, interface types can only be deserialized
            Me._serializeAsType = SerializeAsType.Interface
            'so we check for a type converter
            If GetTypeConverter(t) Then
                ' Without a converter, an interface keeps whatever IsSerializableType decided.
                Me._serializable = True
            End If
        Else
            ' Nothing specialized can be done here
            Me._serializable = True
        End If
    End Sub

    '// get the type converter for a type, if it's present
    Private Function GetTypeConverter(t As Type) As Boolean
        ' Only a TypeConverterAttribute declared on the type itself counts, because inherit is
        ' False. When True is returned, _typeConverter has been set as a side effect.
        Dim attrs As [Object]() = t.GetCustomAttributes(GetType(TypeConverterAttribute), False)
        If attrs Is Nothing OrElse attrs.Length = 0 Then
            Return False
        End If

        Me._typeConverter = TypeDescriptor.GetConverter(t)
        If Me._typeConverter Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    '// gets all the serializable property info that it can find
    '// a more refined solution could weed out what class it's reading from, but that's
    '// likely to be pretty obscure stuff. If they're going to write custom attributes
    '// for base classes, then they're going to want to have those attributes queryable
    '// for in the descendent classes, too. It just makes sense.
    Private Function GetPropertyInfo(t As Type) As Boolean
        ' Without a JsonSerializationAttribute both flags stay clear. GetProperties with only
        ' Instance then returns nothing, so the class gets an empty property list.
        Dim flags As BindingFlags = BindingFlags.Instance
        If (Me._jsonSerializationTypes And JsonSerializationTypes.PrivateProperties) <> 0 Then
            flags = flags Or BindingFlags.NonPublic
        End If
        If (Me._jsonSerializationTypes And JsonSerializationTypes.PublicProperties) <> 0 Then
            flags = flags Or BindingFlags.Public
        End If

        Dim props As PropertyInfo() = t.GetProperties(flags)
        Me._properties = New Dictionary(Of String, PropertyInfo)(StringComparer.OrdinalIgnoreCase)
        Dim propertyList As New List(Of PropertyInfo)()
        For Each pi As PropertyInfo In props
            '// this gets the public or private properties if they are serializable
            '// Still, that's not enough, as some public properties may not be suitable,
            '// so we go through and toss out ones that are marked NonSerialized, JsonHide,
            '// or carry a serialization attribute that allows nothing.
            If SerializableProperty(pi) Then
                ' Names match without regard to case. A second property that differs only in
                ' case, or a shadowing one, replaces the first in the dictionary while the
                ' list keeps both.
                Me._properties(pi.Name) = pi
                propertyList.Add(pi)
            End If
        Next
        Me._propertiesRO = New ReadOnlyCollection(Of PropertyInfo)(propertyList)
        Return True
    End Function

    ''' <summary>
    ''' The order tried is Nothing, type converter, parse delegate, string, date, enum, then the
    ''' default. A converter therefore wins even for kinds that have their own handling.
    ''' </summary>
    Public Function ConvertFrom(value As [String]) As [Object]
        ' any specialized cases, i.e. text, integer, double/float, datetime, etc.

        ' best option first, pick it up with a type converter
        ' if no common handler for this option.
        If value Is Nothing Then
            ' _defaultObject is set only for BaseValue kinds, so every other kind gives
            ' Nothing here.
            Return _defaultObject
        End If
        If Me._typeConverter IsNot Nothing Then
            Return Me._typeConverter.ConvertFrom(Nothing, CultureInfo.InvariantCulture, value)
        End If

        If Not (Me._stringToTypeDelegate Is Nothing) Then
            Return Me._stringToTypeDelegate(value)
        End If

        If Me._serializeAsType = SerializeAsType.[String] Then
            Return value
        End If

        If Me._serializeAsType = SerializeAsType.[Date] Then
            Return Conversion.ToDate(value)
        End If

        If Me._serializeAsType = SerializeAsType.[Enum] Then
            Dim i As Integer
            ' Only the text before the first "(" is parsed. "2 (Safe)" yields 2, since
            ' Integer.TryParse allows the trailing space. A bare name such as "Safe", or any
            ' other unparseable text, yields 0. The result is a boxed Integer, not a value of
            ' the enum type.
            If Not Integer.TryParse(value.Split(New [Char]() {"("c}, 2)(0), i) Then
                Return 0
            End If
            Return i
        End If

        ' Dictionary, List, and Class or Structure kinds without a converter all end here with
        ' Nothing.
        Return Me._defaultObject
    End Function
End Class
