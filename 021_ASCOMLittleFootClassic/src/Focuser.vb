' Implements an ASCOM focuser as a COM class that hands each IFocuser call to shared module state,
' reading values from ctrActiveFocuser and delegating actions to modFocuserFunction. Every member
' except Link and SetupDialog first calls CheckConnect with a label naming that member. Creating
' an instance increments the shared ASCOMFocuserON counter and shows the focuser hand box. The COM
' register and unregister hooks add or remove the driver in the ASCOM profile. Temperature
' compensation lives only in this instance's two flags.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices


'
' COM Class with interface IFocuser
'
<Guid("271d8048-7aee-4a1c-bab1-860dce15def9")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class Focuser
    Implements ASCOM.Interface.IFocuser

    '
    ' Driver ID and descriptive string that show in the Chooser
    '
    Private Shared s_csDriverID As String = "ASCOM.LittleFootClassic.Focuser"
    Private Shared s_csDriverDescription As String = "LittleFootClassic"


    ''' <summary>
    ''' Built along with each Focuser, so Telescope's constructor runs whenever a Focuser is
    ''' created.
    ''' </summary>
    Private FocuserTelescope As New Telescope
    ''' <summary>
    ''' Holds the requested compensation state, which the client sets through TempComp.
    ''' </summary>
    Private bolTempComp As Boolean
    ''' <summary>
    ''' Gates TempComp and is not assigned in this class, so it keeps its default of False.
    ''' </summary>
    Private bolTempCompAvailable As Boolean

    ' ----------------------------------------------------------------------------------------- '


    '
    ' Constructor - Must be public for COM registration!
    '
    Public Sub New()
        ASCOMFocuserON += 1
        modUtil.ShowFocuserHandbox(SetupFocuserHandBox)
    End Sub


    '
    ' Register or unregister the driver with the ASCOM Platform
    '
    Friend Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
        Dim P As ASCOM.Helper.Profile
        P = New ASCOM.Helper.Profile()
        ' The device type must be set before Register or Unregister so that the entries go under
        ' the Focuser device type.
        P.DeviceTypeV = "Focuser"

        If bRegister Then
            P.Register(s_csDriverID, s_csDriverDescription)
        Else
            P.Unregister(s_csDriverID)
        End If
        ' Releases the COM Profile explicitly and ignores any failure, so registration never fails
        ' at this step.
        Try : System.Runtime.InteropServices.Marshal.ReleaseComObject(P) : Catch : End Try
        P = Nothing

    End Sub

    ''' <summary>
    ''' COM registration calls this, and the Type argument is not used.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterASCOM(ByVal T As System.Type)
        RegUnregASCOM(True)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterASCOM(ByVal T As System.Type)
        RegUnregASCOM(False)
    End Sub


#Region "IFocuser Implementation"
    '
    ' PROPERTIES
    '


    ReadOnly Property Absolute() As Boolean Implements ASCOM.Interface.IFocuser.Absolute
        Get
            CheckConnect(DriverType.Focuser, "Property Get Absolute")
            Return ctrActiveFocuser.Absolute
        End Get
    End Property

    Sub Halt() Implements ASCOM.Interface.IFocuser.Halt
        CheckConnect(DriverType.Focuser, "Methode Halt")
        modFocuserFunction.Halt()
    End Sub

    ReadOnly Property IsMoving() As Boolean Implements ASCOM.Interface.IFocuser.IsMoving
        Get
            CheckConnect(DriverType.Focuser, "Property Get IsMoving")
            ' IsMove is numeric, and any nonzero value counts as moving.
            Return ctrActiveFocuser.IsMove <> 0
        End Get
    End Property

    Property Link() As Boolean Implements ASCOM.Interface.IFocuser.Link
        Get
            ' Link skips CheckConnect, so a client can connect or disconnect before the connection
            ' exists.
            Link = modFocuserFunction.Link
        End Get
        Set(ByVal Value As Boolean)
            modFocuserFunction.Link = Value
        End Set
    End Property

    ReadOnly Property MaxIncrement() As Integer Implements ASCOM.Interface.IFocuser.MaxIncrement
        Get
            CheckConnect(DriverType.Focuser, "Property Get MaxIncrement")
            ' Reports the same value as MaxStep, so one move may cover the whole travel.
            Return ctrActiveFocuser.MaxStep
        End Get
    End Property

    ReadOnly Property MaxStep() As Integer Implements ASCOM.Interface.IFocuser.MaxStep
        Get
            CheckConnect(DriverType.Focuser, "Property Get MaxStep")
            Return ctrActiveFocuser.MaxStep
        End Get
    End Property

    Sub Move(ByVal Value As Integer) Implements ASCOM.Interface.IFocuser.Move
        CheckConnect(DriverType.Focuser, "Methode Move")
        modFocuserFunction.Move(Value)
    End Sub

    ReadOnly Property Position() As Integer Implements ASCOM.Interface.IFocuser.Position
        Get
            CheckConnect(DriverType.Focuser, "Property Get Position")
            Return ctrActiveFocuser.Position
        End Get
    End Property

    Sub SetupDialog() Implements ASCOM.Interface.IFocuser.SetupDialog
        modUtil.SetupDialog(DriverType.Focuser)
    End Sub

    ReadOnly Property StepSize() As Double Implements ASCOM.Interface.IFocuser.StepSize
        Get
            CheckConnect(DriverType.Focuser, "Property Get StepSize")
            Return ctrActiveFocuser.StepSize
        End Get
    End Property

    Property TempComp() As Boolean Implements ASCOM.Interface.IFocuser.TempComp
        Get
            CheckConnect(DriverType.Focuser, "Property Get TempComp")
            ' Returns True only when both flags are True; setting True while availability is False
            ' still reads back False.
            Return (bolTempComp) And (bolTempCompAvailable)
        End Get
        Set(ByVal Value As Boolean)
            CheckConnect(DriverType.Focuser, "Property Set TempComp")
            ' Stores the request whatever TempCompAvailable is, so the stored request takes effect
            ' once availability turns True.
            bolTempComp = Value
        End Set
    End Property


    ReadOnly Property TempCompAvailable() As Boolean Implements ASCOM.Interface.IFocuser.TempCompAvailable
        Get
            CheckConnect(DriverType.Focuser, "Property Get TempCompAvailable")
            Return bolTempCompAvailable
        End Get
    End Property

    ReadOnly Property Temperature() As Double Implements ASCOM.Interface.IFocuser.Temperature
        Get
            CheckConnect(DriverType.Focuser, "Property Get Temperature")
            ' Always throws after the connection check, and False marks the get accessor as the
            ' one not implemented.
            Throw New ASCOM.PropertyNotImplementedException("Temperature", False)
        End Get
    End Property

#End Region

End Class
