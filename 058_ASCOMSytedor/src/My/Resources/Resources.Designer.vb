Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>
    '''  The project's pictures (My.Resources): the logos on the control pad.
    '''</summary>
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ASCOM.Sytedor.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = Value
            End Set
        End Property

        Friend ReadOnly Property ASCOM() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("ASCOM", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property

        Friend ReadOnly Property WO_icon_65_35() As System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("WO_icon_65_35", resourceCulture), System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
