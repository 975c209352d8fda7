Option Strict On
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Globalization

''' <summary>
''' Initially, single handle parsing. So structurally speaking, it can't tell
''' whether the Json is really Json. It'll just break down the string into the
''' right bits. So the test is really "well formed according to our parsing, which
''' doesn't properly discriminate valid Json from other things. So there is some
''' work to be done.
''' </summary>
<DebuggerStepThrough()> _
Friend Class ParseItem
    ''' <summary>
    ''' In an empty item, IsDictionary is False and Value is Nothing.
    ''' </summary>
    Public Sub New()
    End Sub
    ''' <summary>
    ''' This is the nested-object form; Value stays Nothing.
    ''' </summary>
    Public Sub New(ByVal value As Dictionary(Of String, ParseItem))
        Me._isDictionary = True
        Me._dictionary = value
    End Sub
    ''' <summary>
    ''' This is the leaf form holding the raw text; ValueDictionary stays Nothing.
    ''' </summary>
    Public Sub New(ByVal value As String)
        Me._value = value
    End Sub
    Private _dictionary As Dictionary(Of String, ParseItem)
    Private _value As String
    Private _isDictionary As Boolean = False
    Public ReadOnly Property IsDictionary() As Boolean
        Get
            Return Me._isDictionary
        End Get
    End Property
    Public ReadOnly Property Value() As String
        Get
            Return Me._value
        End Get
    End Property
    Public ReadOnly Property ValueDictionary() As Dictionary(Of String, ParseItem)
        Get
            Return Me._dictionary
        End Get
    End Property
    ''' <summary>
    ''' Gives debugger text such as "dictionary count=3" or "value=12.5".
    ''' </summary>
    Public Overrides Function ToString() As String
        If Me._isDictionary Then
            Return "dictionary count=" & Me._dictionary.Count.ToString(CultureInfo.InvariantCulture)
        Else
            Return "value=" & Me._value
        End If
    End Function
End Class
