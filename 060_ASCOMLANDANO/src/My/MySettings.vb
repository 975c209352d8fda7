Namespace My

    Partial Friend NotInheritable Class MySettings

        ' Windows Forms on Mono refreshes a bound control (labelDriverId) on a <Name>Changed event only, not on
        ' PropertyChanged; this raises one for DriverId.
        Public Event DriverIdChanged As EventHandler

        Protected Overrides Sub OnPropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            MyBase.OnPropertyChanged(sender, e)
            If e.PropertyName = "DriverId" Then RaiseEvent DriverIdChanged(Me, EventArgs.Empty)
        End Sub

    End Class

End Namespace
