Option Strict On
Option Explicit On

Imports System.Collections
Imports ASCOM.Interface

''' <summary>
''' The rates MoveAxis takes on one axis. The driver has no MoveAxis (CanMoveAxis is False), so each
''' axis holds none.
''' </summary>
Public Class AxisRates
    Implements IAxisRates, IEnumerable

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

    Public Function GetEnumerator() As IEnumerator Implements IAxisRates.GetEnumerator, IEnumerable.GetEnumerator
        Return m_Rates.GetEnumerator()
    End Function
End Class

''' <summary>
''' The rates that TrackingRate sends to the controller: sidereal ("#0T#"), solar ("#1T#") and
''' lunar ("#2T#").
''' </summary>
Public Class TrackingRates
    Implements ITrackingRates, IEnumerable

    Private ReadOnly m_Rates As DriveRates() = {DriveRates.driveSidereal, DriveRates.driveSolar, DriveRates.driveLunar}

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

    Public Function GetEnumerator() As IEnumerator Implements ITrackingRates.GetEnumerator, IEnumerable.GetEnumerator
        Return m_Rates.GetEnumerator()
    End Function
End Class
