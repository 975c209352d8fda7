''' <summary>
''' A Windows Forms panel that drives an ASCOM focuser through DriverAccess.Focuser, with the chosen
''' driver id kept in My.Settings. Choosing a driver creates the Focuser object, connecting loads
''' its properties into labels, and the in, out and set buttons send absolute Move targets built
''' from FocusPos, the step size control and MaxStep. After each move a timer polls IsMoving, then
''' re-reads the position and shows the driver's Action reports. SetUIState must run after every
''' connection change so that the buttons match IsConnected.
''' </summary>
Public Class Form1
    ''' <summary>
    ''' This is the last target sent or the last position read. The in and out buttons add to it
    ''' instead of asking the driver, and once motion stops the timer re-reads the real position
    ''' into it.
    ''' </summary>
    Dim FocusPos As Integer = 0
    Dim StepSize As Integer
    Dim MaxStep As Integer
    ''' <summary>
    ''' This is set only by the step size control's change handler. SetProps seeds it by putting the
    ''' driver's StepSize into that control.
    ''' </summary>
    Dim MoveMultiplyer As Integer
    Dim LComPort, LFocusMotor, LAGFbox, LLastCmd, LMoveTime, LLastMove As String
    Private driver As DriverAccess.Focuser

    Private Sub buttonChoose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonChoose.Click
        ' Choose returns the selected id. A zero-length result is treated as no driver.
        My.Settings.DriverId = DriverAccess.Focuser.Choose(My.Settings.DriverId)
        If My.Settings.DriverId.Length > 0 Then
            driver = New DriverAccess.Focuser(My.Settings.DriverId)
            SetUIState()
        Else
            driver = Nothing
            SetUIState()
            ButtonProp.Enabled = False
        End If
    End Sub

    Private Sub buttonConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles buttonConnect.Click
        If Me.IsConnected Then
            driver.Connected = False
        Else
            Try 'used to notice connection errors
                driver.Connected = True
                ' Any failure here falls into the catch. SetUIState still runs afterwards, so the
                ' buttons follow whatever state the driver reached.
                SetProps()
                FocusPos = driver.Position
                TextBoxPos.Text = FocusPos
            Catch ex As Exception
                MsgBox("Error connection to driver." & vbNewLine & ex.Message)
            End Try

        End If
        SetUIState()
    End Sub

    Private Sub SetProps()
        Label1.Text = driver.Description
        LabelDriverVersion.Text = driver.DriverVersion
        MaxStep = driver.MaxStep
        StepSize = driver.StepSize
        LabelMaxStep.Text = "MaxStep = " & driver.MaxStep
        LabelStepSize.Text = "StepSize = " & StepSize
        NumericUpDownMoveSize.Value = StepSize
        LabelMaxInc.Text = "MaxIncrement = " & driver.MaxIncrement
        ' Each Action reply is appended to the caption that Form1_Load saved for that label.
        LabelAGFbox.Text = LAGFbox & driver.Action("AGFbox", "")
        LabelComPort.Text = LComPort & driver.Action("ComPort", "")
        LabelFocusMotor.Text = LFocusMotor & driver.Action("FocusMotor", "")
        ' Visual Basic converts the reply string to Boolean. A reply that will not convert throws,
        ' and on connect that exception reaches the message box.
        ButtonInitSOLROREL.Enabled = driver.Action("AGFbox", "")
    End Sub

    Private Sub ButtonProp_Click(sender As Object, e As EventArgs) Handles ButtonProp.Click
        driver.SetupDialog()
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' The designer captions are saved as prefixes, so refreshing a label replaces the old
        ' driver value instead of stacking values.
        LComPort = LabelComPort.Text : LAGFbox = LabelAGFbox.Text : LMoveTime = LabelMoveTime.Text : LLastCmd = LabelLastCmd.Text : LFocusMotor = LabelFocusMotor.Text : LLastMove = LabelLastMove.Text
        If My.Settings.DriverId <> "" Then
            driver = New DriverAccess.Focuser(My.Settings.DriverId)
            Try 'a driver may answer these only once connected
                ' If the driver refuses before connecting, the labels keep their designer text.
                SetProps()
            Catch ex As Exception
            End Try
        Else
            buttonConnect.Enabled = False
            ButtonProp.Enabled = False
        End If
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        If IsConnected Then driver.Connected = False
    End Sub

    Private Sub SetUIState()
        ' This depends only on a saved id, because the same button also disconnects.
        buttonConnect.Enabled = Not String.IsNullOrEmpty(My.Settings.DriverId)
        buttonChoose.Enabled = Not IsConnected
        buttonConnect.Text = IIf(IsConnected, "Disconnect", "Connect")
        ButtonProp.Enabled = Not IsConnected
        ButtonFocusIn.Enabled = IsConnected
        ButtonFocusOut.Enabled = IsConnected
        ButtonFocusStop.Enabled = IsConnected
        ButtonFocusSet.Enabled = IsConnected
        ButtonFocusPos.Enabled = IsConnected
        If IsConnected Then
            ButtonInitSOLROREL.Enabled = driver.Action("AGFbox", "")
        Else : ButtonInitSOLROREL.Enabled = False
        End If
    End Sub

    Private ReadOnly Property IsConnected() As Boolean
        Get
            If driver Is Nothing Then Return False
            Return driver.Connected
        End Get
    End Property

    ''' <summary>
    ''' For example, FocusPos 100 with MoveMultiplyer 250 gives -150, which is clamped to 0, and the
    ''' focuser moves to 0.
    ''' </summary>
    Private Sub ButtonFocusIn_Click(sender As Object, e As EventArgs) Handles ButtonFocusIn.Click
        If IsConnected Then
            FocusPos -= MoveMultiplyer
            If FocusPos < 0 Then FocusPos = 0
            driver.Move(FocusPos)
            TimerIsMoving.Enabled = True
        End If
    End Sub

    Private Sub ButtonFocusOut_Click(sender As Object, e As EventArgs) Handles ButtonFocusOut.Click
        If IsConnected Then
            FocusPos += MoveMultiplyer
            ' The limit comes from the MaxStep value read at connect time.
            If FocusPos > MaxStep Then FocusPos = driver.MaxStep
            driver.Move(FocusPos)
            TimerIsMoving.Enabled = True
        End If
    End Sub

    Private Sub ButtonFocusStop_Click(sender As Object, e As EventArgs) Handles ButtonFocusStop.Click
        If IsConnected Then
            ' With the timer off, nothing re-reads the position automatically after a halt. The
            ' position button does that.
            TimerIsMoving.Enabled = False
            driver.Halt()
        End If
    End Sub

    Private Sub ButtonFocusPos_Click(sender As Object, e As EventArgs) Handles ButtonFocusPos.Click
        LabelMoving.Visible = False
        FocusPos = driver.Position
        TextBoxPos.Text = FocusPos
    End Sub

    Private Sub ButtonFocusSet_Click(sender As Object, e As EventArgs) Handles ButtonFocusSet.Click
        Dim newPos As Integer
        ' Text that is not a number is ignored. For example, "-20" becomes 0, and 99999 with a
        ' MaxStep of 50000 becomes 50000.
        If Not Integer.TryParse(TextBoxPos.Text, newPos) Then Return
        If newPos < 0 Then newPos = 0
        If newPos > MaxStep Then newPos = MaxStep
        FocusPos = newPos
        driver.Move(FocusPos)
        TimerIsMoving.Enabled = True
    End Sub

    Private Sub TimerIsMoving_Tick(sender As Object, e As EventArgs) Handles TimerIsMoving.Tick
        If Not IsConnected Then Return
        ' The indicator stays visible on every tick until the driver reports that it has stopped.
        LabelMoving.Visible = True
        If Not driver.IsMoving Then
            LabelMoving.Visible = False
            TimerIsMoving.Enabled = False
            ' This reuses the position handler to hide the indicator and resync FocusPos.
            ButtonFocusPos.PerformClick()
            LabelMoveTime.Text = driver.Action("MoveTime", "")
            LabelLastCmd.Text = LLastCmd & driver.Action("LastCommand", "")
            LabelLastMove.Text = LLastMove & driver.Action("LastMove", "")
        End If
    End Sub

    Private Sub ButtonInitSOLROREL_Click(sender As Object, e As EventArgs) Handles ButtonInitSOLROREL.Click
        ' This sends a fixed command without waiting for a reply, then shows the driver's record
        ' of the last command.
        driver.CommandBlind(":I#", False)
        LabelLastCmd.Text = LLastCmd & driver.Action("LastCommand", "")
    End Sub

    Private Sub LabelInfo_Click(sender As Object, e As EventArgs) Handles LabelInfo.Click
        ' Without this check, clicking before any driver is chosen would fail.
        If driver Is Nothing Then Return
        MsgBox(driver.DriverInfo)
    End Sub

    Private Sub NumericUpDownMoveSize_ValueChanged(sender As Object, e As EventArgs) Handles NumericUpDownMoveSize.ValueChanged
        ' The control's Decimal value is converted to Integer here.
        MoveMultiplyer = NumericUpDownMoveSize.Value
    End Sub

End Class
