''' <summary>
''' Moves a focuser and reports its state through the shared ctrActiveFocuser object, taking one of
''' two paths chosen by SetupSelectFocuserType: a RoboFocuser path, or one that steps the motor with
''' telescope commands. Setting Link to True loads limits, backlash, position and step size into
''' that object. Move works out the target and step delta, adds backlash, checks the range, then
''' either hands the target to RoboFocuserMove or steps one unit at a time through MoveToPosition.
''' Halt only sets AbortMove, which the stepping loop reads after each step. Every path refreshes
''' FocuserHandBox.
''' </summary>
Module modFocuserFunction

#Region "Declarations"
    Private bolTempComp As Boolean
    Private lonTimeWait As Long
#End Region

#Region "Focuser Members"

    ''' <summary>
    ''' Returns at once without waiting; the stepping loop stops after the step it is on.
    ''' </summary>
    Public Sub Halt()
        CheckConnect(DriverType.Focuser, "Methode Halt")

        ' Jobs canceln
        ctrActiveFocuser.AbortMove = True

    End Sub

    '****************************************
    Public ReadOnly Property IsMoving As Boolean
        Get
            CheckConnect(DriverType.Focuser, "Property Get IsMoving")

            ' Move sets IsMove to -1 while stepping and to 0 when done, so any nonzero value
            ' counts as moving.
            Return ctrActiveFocuser.IsMove <> 0
        End Get
    End Property

    '****************************************
    Public Property Link() As Boolean
        Get
            ' Gibt an ob die Verbindung zur HardwareSteuerung steht
            Return Connected(DriverType.Focuser)
        End Get
        Set(ByVal value As Boolean)

            ' The connection state is stored first, values are loaded only when connecting, and
            ' the display refresh runs in both cases.
            Connected(DriverType.Focuser) = value

            If value Then
                If Not SetupSelectFocuserType Then

                    ' Focuserwerte setzen oder eingabewerte setzen
                    ctrActiveFocuser.AbortMove = False
                    ctrActiveFocuser.Absolute = RoboFocuserAbsolute
                    ctrActiveFocuser.Backlash = RoboFocuserBacklash
                    ctrActiveFocuser.IsMove = 0
                    ctrActiveFocuser.MaxStep = RoboFocuserMaxStep
                    ctrActiveFocuser.Position = RoboFocuserCurrentPosition
                    ' The step size is the character code of the third character of
                    ' RoboFocuserMotorSettings.
                    ctrActiveFocuser.StepSize = Asc(Mid(RoboFocuserMotorSettings, 3, 1))

                Else
                    ' Focuserwerte setzen oder eingabewerte setzen
                    ctrActiveFocuser.AbortMove = False
                    ctrActiveFocuser.Absolute = FocuserAbsolute
                    ctrActiveFocuser.Backlash = FocuserBacklash
                    ctrActiveFocuser.IsMove = 0
                    ctrActiveFocuser.MaxStep = FocuserMaxStep
                    ctrActiveFocuser.Position = FocuserPosition
                    ctrActiveFocuser.StepSize = FocuserStepSpeed
                End If

            End If

            ' Focuser anzeige aktualisieren
            Call FocuserHandBox.ChangePosition()
        End Set
    End Property

    Public Sub Move(ByVal Value As Long)
        Dim lonTargetPosition As Long
        Dim lonBacklashValue As Long
        Dim lonStepDelta As Long

        CheckConnect(DriverType.Focuser, "Methode Move")

        ' With position 100, absolute Value 150 gives target 150 and delta 50, while relative
        ' Value 150 gives target 250 and delta 150.
        If ctrActiveFocuser.Absolute Then
            lonTargetPosition = Value
            lonStepDelta = Value - ctrActiveFocuser.Position
        Else
            lonTargetPosition = Value + ctrActiveFocuser.Position
            lonStepDelta = Value
        End If

        ' Backlash applies only when its sign matches the direction of travel; otherwise
        ' lonBacklashValue stays 0.
        If lonTargetPosition < ctrActiveFocuser.Position And ctrActiveFocuser.Backlash < 0 Then
            lonBacklashValue = ctrActiveFocuser.Backlash
        End If
        If lonTargetPosition > ctrActiveFocuser.Position And ctrActiveFocuser.Backlash > 0 Then
            lonBacklashValue = ctrActiveFocuser.Backlash
        End If

        ' The check covers the backlash overshoot too: with MaxStep 1000, target 990 and backlash
        ' 20, 1010 is out of range and raises the error.
        If lonTargetPosition + lonBacklashValue < 1 Or lonTargetPosition + lonBacklashValue > ctrActiveFocuser.MaxStep Then
            Err.Raise(SCODE_VALUE_OUT_OF_RANGE, "LittleFootExpress", "Methode Move  ...value out of range. ErrorCode: 403")
        End If

        ' A zero delta sends no command at all, not even a motor stop.
        If lonStepDelta <> 0 Then
            If Not SetupSelectFocuserType Then
                Call RoboFocuserMove(lonTargetPosition)
            Else
                ' Focuser Bewegung erkennen
                ctrActiveFocuser.AbortMove = False
                ctrActiveFocuser.IsMove = -1
                Call FocuserHandBox.ChangePosition()

                ' move focuser
                Call MoveToPosition(lonStepDelta + lonBacklashValue)
                Call MoveToPosition(-lonBacklashValue)
                ' Focuserbewegung zuende
                ctrActiveFocuser.AbortMove = False
                ctrActiveFocuser.IsMove = 0

                ' Focuser Anzeige aktuallisieren
                Call FocuserHandBox.ChangePosition()

                ' Focuserpostion speichern
                FocuserPosition = ctrActiveFocuser.Position

            End If
        End If

    End Sub

    ''' <summary>
    ''' Sends one command per unit step, adds or subtracts one from Position, and waits 25 ms times
    ''' FocuserStepSpeed. The stop command "#:FQ#" goes out even when the move is skipped.
    ''' </summary>
    Private Sub MoveToPosition(ByVal Value As Long)
        Dim i As Long

        ' bewegung der Focus
        If Not ctrActiveFocuser.AbortMove And Value <> 0 Then
            If Value > 0 Then
                For i = 1 To Value
                    ' Bewegung
                    Call TelescopeCommandBlind("#:F-#")
                    ' Position +1
                    ctrActiveFocuser.Position = ctrActiveFocuser.Position + 1
                    ' Focuser Anzeige aktuallisieren
                    Call FocuserHandBox.ChangePosition()
                    ' Warten
                    WaitForMilliseconds(25 * FocuserStepSpeed)
                    ' Abort is checked after each step, so at least one step is taken once the
                    ' loop starts.
                    If ctrActiveFocuser.AbortMove Then
                        Exit For
                    End If
                Next
            Else
                For i = 1 To -Value
                    ' Bewegung
                    Call TelescopeCommandBlind("#:F+#")
                    ' Position -1
                    ctrActiveFocuser.Position = ctrActiveFocuser.Position - 1
                    ' Focuser Anzeige aktuallisieren
                    Call FocuserHandBox.ChangePosition()

                    ' Warten
                    WaitForMilliseconds(25 * FocuserStepSpeed)

                    ' Abfrage Abbruch
                    If ctrActiveFocuser.AbortMove Then
                        Exit For
                    End If
                Next
            End If
        End If

        ' stop focus motor
        Call TelescopeCommandBlind("#:FQ#")

    End Sub

#End Region

End Module
