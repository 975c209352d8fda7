''' <summary>
''' Shows the active focuser's position in a hand-box window and lets the user connect, zero the
''' displayed reading, and move to a target picked on a scroll bar. ChangePosition refreshes the
''' readouts and travel-zone colours, then calls EnabledForm, which sets button states and rescales
''' the scroll bar. Connecting, loading the form and re-enabling the scroll bar all go through
''' ChangePosition. lngZeroOffset is shared by the zero button and ChangePosition, so both show the
''' same relative reading. Moves and halts are passed to modFocuserFunction.
''' </summary>
Public Class frmFocuserHandBox
  Private bolAbsolute As Boolean

  Private intPositionZero As Integer
  Private lngZeroOffset As Long

  Private Sub btnConnect_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnConnect.Click
    ' Toggles the connection through the module property, then redraws everything, including the
    ' Connect/Disconnect caption.
    modFocuserFunction.Link = Not (Link)
    Call ChangePosition()
  End Sub

  Private Sub btnSetup_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnSetup.Click
    Call modUtil.SetupDialog(DriverType.Focuser)
  End Sub

  Private Sub btnZero_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnZero.Click
    ' Stores the raw position as the offset, so the relative label reads 0 until the focuser
    ' moves. For example, raw 1200 gives offset 1200, and a later raw 1250 shows 50.
    lngZeroOffset = ctrActiveFocuser.Position
    labPosition.Text = NormalizeLong(ctrActiveFocuser.Position - lngZeroOffset)
  End Sub

  Public Sub ChangeAbsolute()
    ' A true setting takes the Focuser branch; otherwise the RoboFocuser branch is used. In
    ' relative mode, each branch records ctrFocuser's current position in intPositionZero.
    If SetupSelectFocuserType Then
      ' Focuser 
      Me.Text = "Focuser: "
      If FocuserAbsolute Then
        Me.Text &= "Absolute"
        bolAbsolute = True
      Else
        intPositionZero = ctrFocuser.Position
        Me.Text &= "Relative"
        bolAbsolute = False
      End If
    Else
      ' RoboFocuser
      Me.Text = "RoboFocuser: "
      If RoboFocuserAbsolute Then
        Me.Text &= "Absolute"
        bolAbsolute = True
      Else
        intPositionZero = ctrFocuser.Position
        Me.Text &= "Relative"
        bolAbsolute = False
      End If
    End If
  End Sub

  Public Sub ChangePosition()
    labCurrentPosition.Text = NormalizeLong(ctrActiveFocuser.Position)
    labPosition.Text = NormalizeLong(ctrActiveFocuser.Position - lngZeroOffset)

    ' Splits travel into thirds of MaxStep. With MaxStep 3000, a position below 1000 turns the
    ' in-zone red and a position above 2000 turns the out-zone red.
    If ctrActiveFocuser.Position < (ctrActiveFocuser.MaxStep / 3) Then
      labInArea.BackColor = Color.Red
    Else
      labInArea.BackColor = Color.LightGreen
    End If
    If ctrActiveFocuser.Position > (ctrActiveFocuser.MaxStep / 3) * 2 Then
      labOutArea.BackColor = Color.Red
    Else
      labOutArea.BackColor = Color.LightGreen
    End If

    Call EnabledForm()
  End Sub

  Public Sub ChangeTarget(ByVal Value As Integer)
    labTargetPosition.Text = CStr(Value)
  End Sub

  Public Sub EnabledForm()
    If Link Then
      btnConnect.Text = "Disconnect"

      btnSetup.Enabled = False
      btnMoveTarget.Enabled = True

      hsbTargetPosition.Enabled = Not (ctrActiveFocuser.IsMove)
      ' Zeroing is offered only for a relative focuser that is idle.
      btnZero.Enabled = Not (ctrActiveFocuser.Absolute Or ctrActiveFocuser.IsMove)
      btnConnect.Enabled = Not (ctrActiveFocuser.IsMove)
      ' The range and value are reset only while no move is running.
      If Not ctrActiveFocuser.IsMove Then
        If ctrActiveFocuser.Absolute Then
          If Link Then
            hsbTargetPosition.Minimum = 1
            ' User scrolling reaches at most Maximum − LargeChange + 1. With the WinForms default
            ' LargeChange of 10, adding 9 makes MaxStep reachable.
            hsbTargetPosition.Maximum = ctrActiveFocuser.MaxStep + 9
            hsbTargetPosition.Value = ctrActiveFocuser.Position
            labTargetPosition.Text = NormalizeLong(ctrActiveFocuser.Position)
          End If
        Else
          If Link Then
            ' The bar holds a step offset from the current position. For example, position 400
            ' with MaxStep 3000 gives a range of −399 to 2609, starting at 0 for no movement.
            hsbTargetPosition.Minimum = 1 - ctrActiveFocuser.Position
            hsbTargetPosition.Maximum = ctrActiveFocuser.MaxStep - ctrActiveFocuser.Position + 9
            hsbTargetPosition.Value = 0
            labTargetPosition.Text = NormalizeLong(0)
          End If
        End If
      End If
    Else
      btnConnect.Text = "Connect"
      btnSetup.Enabled = True
      btnMoveTarget.Enabled = False

      hsbTargetPosition.Enabled = False
      btnZero.Enabled = False
    End If

    If Not ctrActiveFocuser.IsMove Then
      btnMoveTarget.Text = "Move to Target"
    Else
      btnMoveTarget.Text = "Stop Move to Target"
    End If
  End Sub

  Private Sub btnMoveTarget_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnMoveTarget.Click
    If ctrActiveFocuser.IsMove Then
      modFocuserFunction.Halt()
    Else
      ' The value is an absolute step in absolute mode and an offset in relative mode, as scaled
      ' by EnabledForm.
      modFocuserFunction.Move(hsbTargetPosition.Value)
    End If
  End Sub

  Private Sub frmFocuserHandBox_Load(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles MyBase.Load
    Call ChangePosition()
  End Sub

  Private Sub hsbTargetPosition_EnabledChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles hsbTargetPosition.EnabledChanged
    ' Refreshes only when the bar becomes enabled, which EnabledForm does once a move has ended.
    If hsbTargetPosition.Enabled Then
      Call ChangePosition()
    End If
  End Sub

  Private Sub hsbTargetPosition_Scroll(ByVal Sender As System.Object, ByVal SystemEventArgs As System.Windows.Forms.ScrollEventArgs) Handles hsbTargetPosition.Scroll
    labTargetPosition.Text = NormalizeLong(hsbTargetPosition.Value)
  End Sub

  Private Sub btnClose_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs)
  End Sub

End Class
