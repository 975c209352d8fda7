Imports ASCOM.DeviceInterface

''' <summary>
''' The rates MoveAxis takes on one axis: none, as the guider moves no axis (CanMoveAxis is False for each).
''' </summary>
Public Class AxisRates
    Implements IAxisRates

    Private ReadOnly m_Rates As IRate() = New IRate() {}

    Public Sub New(ByVal Axis As TelescopeAxes)
    End Sub

    Public ReadOnly Property Count() As Integer Implements IAxisRates.Count
        Get
            Return m_Rates.Length
        End Get
    End Property

    ''' <summary>
    ''' One-based, as ASCOM collections are.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As IRate Implements IAxisRates.Item
        Get
            Return m_Rates(index - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements IAxisRates.GetEnumerator
        Return m_Rates.GetEnumerator()
    End Function

    Public Sub Dispose() Implements IAxisRates.Dispose
    End Sub
End Class

''' <summary>
''' The tracking rates: sidereal alone, the rate of the mount that Tracking (always on) reports.
''' </summary>
Public Class TrackingRates
    Implements ITrackingRates

    Private ReadOnly m_Rates As DriveRates() = {DriveRates.driveSidereal}

    Public ReadOnly Property Count() As Integer Implements ITrackingRates.Count
        Get
            Return m_Rates.Length
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As DriveRates Implements ITrackingRates.Item
        Get
            Return m_Rates(index - 1)
        End Get
    End Property

    Public Function GetEnumerator() As IEnumerator Implements ITrackingRates.GetEnumerator
        Return m_Rates.GetEnumerator()
    End Function

    Public Sub Dispose() Implements ITrackingRates.Dispose
    End Sub
End Class
