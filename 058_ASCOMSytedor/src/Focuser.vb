' The Sytedor focuser driver, as far as its control pad (FormMain) uses it and a client calls it (the class is not
' among the part's files): the port name that the pad opens and the readings that it copies in, and the focuser
' members on them. The first connection takes the port name from the Profile ("COM Port") and opens the pad on a
' thread of its own; the pad owns the port from then on and stays open while the program runs (it cancels every
' close). Moves and stops go to the device through the pad.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports ASCOM.Utilities

<ProgId("ASCOM.Sytedor.Focuser")>
<ClassInterface(ClassInterfaceType.None)>
Public Class Focuser

    Friend Shared driverID As String = "ASCOM.Sytedor.Focuser"
    Friend Shared comPortProfileName As String = "COM Port"

    ' Read and written by the control pad.
    Public Shared comPort As String
    Public Shared mCurrPos As Integer
    Public Shared readTemp As Double
    Public Shared readHum As Double
    Public Shared mIsRunning As Boolean

    Private Shared pad As FormMain
    Private Shared padThread As Thread
    Private connectedState As Boolean

    Public Property Connected() As Boolean
        Get
            Return connectedState
        End Get
        Set(ByVal value As Boolean)
            If value And padThread Is Nothing Then
                Using profile As New Profile With {.DeviceType = "Focuser"}
                    comPort = profile.GetValue(driverID, comPortProfileName)
                End Using
                ' The pad opens the port as it loads: commands sent before then would be dropped.
                Dim loaded As New ManualResetEvent(False)
                padThread = New Thread(Sub()
                                           pad = New FormMain()
                                           AddHandler pad.Load, Sub() loaded.Set()
                                           Application.Run(pad)
                                       End Sub)
                padThread.IsBackground = True
                padThread.SetApartmentState(ApartmentState.STA)
                padThread.Start()
                loaded.WaitOne(5000)
            End If
            connectedState = value
        End Set
    End Property

    Public ReadOnly Property Absolute() As Boolean
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property Position() As Integer
        Get
            Return mCurrPos
        End Get
    End Property

    Public ReadOnly Property IsMoving() As Boolean
        Get
            Return mIsRunning
        End Get
    End Property

    Public ReadOnly Property Temperature() As Double
        Get
            Return readTemp
        End Get
    End Property

    Public Sub Move(ByVal Position As Integer)
        CheckConnected("Move")
        pad.Invoke(Sub() pad.mMoveTo(Position))
    End Sub

    Public Sub Halt()
        CheckConnected("Halt")
        pad.Invoke(Sub() pad.DataSend(":a#"))
    End Sub

    Private Sub CheckConnected(ByVal message As String)
        If Not connectedState Then
            Throw New ASCOM.NotConnectedException(message)
        End If
    End Sub
End Class
