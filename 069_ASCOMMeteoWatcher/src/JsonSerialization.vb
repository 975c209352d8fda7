Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Which properties of a class are written: none, the public ones, the private ones, or both. Public, as are
''' the attributes below, so that classes outside this assembly can carry them.
''' </summary>
<Flags()>
Public Enum JsonSerializationTypes
    None = 0
    PublicProperties = 1
    PrivateProperties = 2
End Enum

''' <summary>
''' How SerializationConverter treats a type.
''' </summary>
Friend Enum SerializeAsType
    BaseValue
    [String]
    [Date]
    [Enum]
    Dictionary
    List
    [Class]
    [Structure]
    [Interface]
End Enum

''' <summary>
''' Marks a class or property with the properties it lets be written; None keeps it out.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Interface Or AttributeTargets.Property)>
Public NotInheritable Class JsonSerializationAttribute
    Inherits Attribute

    Public Sub New(types As JsonSerializationTypes)
        Me._jsonSerializationTypes = types
    End Sub

    Private _jsonSerializationTypes As JsonSerializationTypes
    Public ReadOnly Property JsonSerializationTypes() As JsonSerializationTypes
        Get
            Return Me._jsonSerializationTypes
        End Get
    End Property
End Class

''' <summary>
''' Keeps a class or property out of the JSON text.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct Or AttributeTargets.Interface Or AttributeTargets.Property)>
Public NotInheritable Class JsonHideAttribute
    Inherits Attribute
End Class
