' Provides a window for driving a telescope mount through an ASCOM Telescope driver: it nudges the
' mount, records and saves periodic error correction (PEC) data, and sends raw commands. Direction
' buttons hold a move from mouse-down to mouse-up, while in pulse-guide mode the arrow keys send
' timed pulses instead. Three timers cooperate: Timer1 polls the hand-controller display, Timer2
' polls the PEC counter and drives the auto-start and stall checks, and Timer3 only advances the
' countdown that Timer2 shows. The recording flag m_bPECRecording is shared with code outside this
' class and is cleared on every stop, cancel or save path.
Imports ASCOM.Helper
Imports ASCOM.[Interface]

Public Class FormPEC
    ''' <summary>
    ''' Driver supplied by the constructor; every handler sends its commands through it, so the form
    ''' is unusable until New has run.
    ''' </summary>
    Dim cTelescope As Telescope

    ''' <summary>
    ''' Tick count taken at mouse-down; the matching mouse-up subtracts it to report how long the
    ''' move lasted.
    ''' </summary>
    Dim tclickTime As Integer
    Dim strLastPulseGuide As String
    ''' <summary>
    ''' Zero means no timed run is in progress; otherwise it holds the sTimer reading taken when
    ''' auto-start began recording.
    ''' </summary>
    Dim lngStartTheClock As Int64 ' Used to track time as no timer control available.
    ''' <summary>
    ''' Counts consecutive Timer2 ticks on which the PEC counter did not change while recording.
    ''' </summary>
    Dim intPECSameFor As Integer ' Used to track when the PEC reader display stops changing.
    ''' <summary>
    ''' Counter text from the previous Timer2 tick, compared against the new reading to detect a
    ''' stall.
    ''' </summary>
    Dim strLastPECReading As String
    Dim blnAutoStartMenu As Boolean

    Dim intAutoStartAT As Integer

    ''' <summary>
    ''' Seconds already counted down by Timer3; Timer2 subtracts this from cmbStartIN to show the
    ''' time left.
    ''' </summary>
    Dim intStartIN As Int64
    Dim lngCountDown As Int64

    Dim blnFirstTimeHere As Boolean


    ''' <summary>
    ''' In pulse-guide mode one timed pulse of cmbDuration milliseconds is sent. Otherwise a move
    ''' command starts a motion that lasts until the matching MouseUp sends the halt. The other
    ''' three direction buttons follow the same pattern.
    ''' </summary>
    Private Sub btnWest_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnWest.MouseDown
        'Send Ms,0# or Mw,0#   till release button send Qs,0#  or Qw,0#

        lblMovement.Text = "Moving : West"
        btnWest.BackColor = Color.Blue

        ' CInt throws if cmbDuration holds text that is not a whole number.
        If chkPulseGuide.Checked = True Then
            cTelescope.PulseGuide(GuideDirections.guideWest, CInt(cmbDuration.Text))

        Else

            cTelescope.CommandBlind("Mw", False)

            tclickTime = GetTickCount

            Application.DoEvents()
        End If

    End Sub

    Public Sub New(ByVal cDriver As Telescope)
        InitializeComponent()
        cTelescope = cDriver
    End Sub

    ''' <summary>
    ''' The halt is sent only when not in pulse-guide mode, because a pulse ends by itself.
    ''' </summary>
    Private Sub btnWest_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnWest.MouseUp
        lblMovement.Text = "Movement : None"
        btnWest.BackColor = Color.LightGray

        If chkPulseGuide.Checked = False Then
            cTelescope.CommandBlind("Qw", False)

            ' Example: mouse-down at tick 50000 and mouse-up at 50750 gives "West Movement 750ms".
            lblMessage.Text = "Message : West Movement " & GetTickCount() - tclickTime & "ms"
            Application.DoEvents()
        End If

    End Sub

    Private Sub btnEast_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnEast.MouseDown
        'Send Ms,0# or Mw,0#   till release button send Qs,0#  or Qw,0#

        lblMovement.Text = "Moving : East"
        btnEast.BackColor = Color.Blue

        If chkPulseGuide.Checked = True Then
            cTelescope.PulseGuide(GuideDirections.guideEast, CInt(cmbDuration.Text))

        Else


            cTelescope.CommandBlind("Me", False)

            tclickTime = GetTickCount

            Application.DoEvents()

        End If
    End Sub

    Private Sub btnEast_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnEast.MouseUp
        lblMovement.Text = "Movement : None"
        btnEast.BackColor = Color.LightGray

        If chkPulseGuide.Checked = False Then

            cTelescope.CommandBlind("Qe", False)

            lblMessage.Text = "Message : East Movement " & GetTickCount() - tclickTime & "ms"
            Application.DoEvents()

        End If
    End Sub

    Private Sub btnNorth_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnNorth.MouseDown
        'Send Ms,0# or Mw,0#   till release button send Qs,0#  or Qw,0#

        lblMovement.Text = "Moving : North"
        btnNorth.BackColor = Color.Blue

        If chkPulseGuide.Checked = True Then
            cTelescope.PulseGuide(GuideDirections.guideNorth, CInt(cmbDuration.Text))
        Else


            cTelescope.CommandBlind("Mn", False)

            tclickTime = GetTickCount

            Application.DoEvents()
        End If

    End Sub

    Private Sub btnNorth_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnNorth.MouseUp
        lblMovement.Text = "Movement : None"
        btnNorth.BackColor = Color.LightGray

        ' Here the elapsed time is captured before the halt is sent, unlike the other three
        ' directions, so the send time is not included.
        If chkPulseGuide.Checked = False Then
            lblMessage.Text = "Message : North Movement " & GetTickCount() - tclickTime & "ms"

            cTelescope.CommandBlind("Qn", False)

            Application.DoEvents()
        End If

    End Sub

    Private Sub btnSouth_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnSouth.MouseDown
        'Send Ms,0# or Mw,0#   till release button send Qs,0#  or Qw,0#

        lblMovement.Text = "Moving : South"
        btnSouth.BackColor = Color.Blue

        If chkPulseGuide.Checked = True Then
            cTelescope.PulseGuide(GuideDirections.guideSouth, CInt(cmbDuration.Text))
        Else

            cTelescope.CommandBlind("Ms", False)

            tclickTime = GetTickCount

            Application.DoEvents()
        End If



    End Sub

    Private Sub btnSouth_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnSouth.MouseUp
        lblMovement.Text = "Movement : None"
        btnSouth.BackColor = Color.LightGray

        If chkPulseGuide.Checked = False Then

            cTelescope.CommandBlind("Qs", False)

            lblMessage.Text = "Message : South Movement " & GetTickCount() - tclickTime & "ms"
            Application.DoEvents()
        End If
    End Sub

    ''' <summary>
    ''' Pulse-guide mode gets the single command "Q"; otherwise each of the four direction halts is
    ''' sent in turn, so whichever direction is moving gets stopped.
    ''' </summary>
    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        'If everything goes haywire, hit the ABORT button.

        If chkPulseGuide.Checked = True Then
            cTelescope.CommandBlind("Q", False)

        Else

            cTelescope.CommandBlind("Qn", False)

            cTelescope.CommandBlind("Qs", False)
            cTelescope.CommandBlind("Qe", False)
            cTelescope.CommandBlind("Qw", False)

        End If

    End Sub

    ''' <summary>
    ''' Both PEC switch buttons send the same command with a different first digit: 0 turns PEC off
    ''' and 1 turns it on. SaveNewPECData reuses them.
    ''' </summary>
    Private Sub btnTurnPECOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTurnPECOff.Click
        cTelescope.CommandBool("YSP0,0", False)

    End Sub

    Private Sub btnTurnPECON_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTurnPECON.Click
        cTelescope.CommandBool("YSP1,0", False)

    End Sub

    ''' <summary>
    ''' Keeps the chosen pulse duration so that the next Load can restore it.
    ''' </summary>
    Private Sub FormPEC_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Write the pulse duration value from the cmbDuration combobox to the Profile as PulseDuration
        m_Profile.WriteValue(s_csDriverID, "PulseDuration", cmbDuration.Text)

    End Sub

    Private Sub FormPEC_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Application.EnableVisualStyles()

        ' Look in the Profile to get the value of PulseDuration.
        ' If it has no value in the Profile, set the default to 100ms.
        Dim strDuration As String
        strDuration = m_Profile.GetValue(s_csDriverID, "PulseDuration")
        ' An empty profile value means no duration has been saved yet; the default of 100 is
        ' written back at once so later reads find it.
        If strDuration = "" Then
            cmbDuration.Text = "100"
            m_Profile.WriteValue(s_csDriverID, "PulseDuration", cmbDuration.Text)
        Else
            cmbDuration.Text = strDuration
        End If

        ' Default auto-start delay, which Timer2 counts down in Timer3 ticks.
        cmbStartIN.Text = "5"

    End Sub

    ''' <summary>
    ''' Resets every piece of recording state at once: the run clock, both checkboxes, the display,
    ''' the start-counter marker, the display-polling timer and the shared recording flag.
    ''' </summary>
    Private Sub btnCancelRequested_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnCancelRequested.Click
        lngStartTheClock = 0 ' reset the clock

        chkStartPulseGuiding.Checked = False
        chkStartPECTimer.Checked = False
        lblPulsarDisplay.Text = "Pulsar Display : PEC not running .."
        lblPECStartedAt.Text = "0"
        Timer1.Enabled = False
        cTelescope.CommandBlind("YSd" & Chr(27), False)
        m_bPECRecording = False

    End Sub

    ''' <summary>
    ''' The arrow keys are intercepted only in pulse-guide mode, and each press sends one pulse of
    ''' cmbDuration milliseconds. Left maps to East and Right to West. Each case returns False
    ''' without calling the base method, so the base arrow-key handling is skipped for those keys.
    ''' In any other mode or for any other key, the base method runs.
    ''' </summary>
    Protected Overrides Function ProcessDialogKey(ByVal keyData As System.Windows.Forms.Keys) As Boolean
        ' This code is designed to trap all arrow keys pressed.
        ' To use the arrow keys at fast speed, set the Pulse Duration to the lowest possible value,
        ' usually 100 or lower.

        Try

            If chkPulseGuide.Checked = True Then

                Select Case keyData

                    Case Keys.Left

                        lblMovement.Text = "Moving : East"
                        ' Refresh repaints the label before the PulseGuide call, which may block.
                        lblMovement.Refresh()

                        cTelescope.PulseGuide(GuideDirections.guideEast, CInt(cmbDuration.Text))

                        Return False

                    Case Keys.Right

                        lblMovement.Text = "Moving : West"
                        lblMovement.Refresh()

                        cTelescope.PulseGuide(GuideDirections.guideWest, CInt(cmbDuration.Text))


                        Return False

                    Case Keys.Up

                        lblMovement.Text = "Moving : North"
                        lblMovement.Refresh()

                        cTelescope.PulseGuide(GuideDirections.guideNorth, CInt(cmbDuration.Text))

                        Return False

                    Case Keys.Down

                        lblMovement.Text = "Moving : South"
                        lblMovement.Refresh()

                        cTelescope.PulseGuide(GuideDirections.guideSouth, CInt(cmbDuration.Text))

                        Return False

                End Select

            End If

            Return MyBase.ProcessDialogKey(keyData)

        Catch Ex As Exception
            MessageBox.Show("Unexpected Error : " & Ex.Message())
        End Try

    End Function

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        RecordData()

    End Sub

    ''' <summary>
    ''' Called on every Timer1 tick to copy the hand-controller display into the form and to notice
    ''' when recording has finished.
    ''' </summary>
    Private Sub RecordData()

        strPulsarDisplay = cTelescope.Display()

        ' While the display asks to wait, nothing changes; the first other text turns on the
        ' pulse-guiding indicator.
        If strPulsarDisplay.Contains("Wait for beep") Then
            ' Do nothing until we get some useful data.
            Exit Sub
        Else
            If chkStartPulseGuiding.Checked = False Then chkStartPulseGuiding.Checked = True
            lblPulsarDisplay.Text = "PEC : " & strPulsarDisplay
            lblPulsarDisplay.Refresh()
        End If

        ' A display starting with this prompt marks the end of recording, so polling stops and the
        ' shared flag is cleared.
        If strPulsarDisplay.StartsWith("Save PEC data?") Then
            Beep()

            chkStartPulseGuiding.Checked = False
            Timer1.Enabled = False
            lblPulsarDisplay.Text = "Pulsar Display : PEC not running ..."
            m_bPECRecording = False

        End If

    End Sub

    Private Sub btnStartManualPECRecording_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        StartPECRecording()
    End Sub

    ''' <summary>
    ''' Shared by the manual and auto-start paths. The stall counter is reset and Timer2 is enabled
    ''' before the record commands go out, so stall detection begins from a clean state.
    ''' </summary>
    Private Sub StartPECRecording()

        m_bPECRecording = True
        Timer2.Enabled = True
        intPECSameFor = 0

        chkStartPulseGuiding.Checked = True
        Application.DoEvents()

        ' SEND GO RECORD COMMANDS
        cTelescope.CommandBlind("YPL", False)

        cTelescope.CommandBlind("YPR", False)

        ' The starting counter is stored only while the marker is "0", so a repeated start keeps
        ' the first value until stop, cancel or save resets it.
        If lblPECStartedAt.Text = "0" Then lblPECStartedAt.Text = lblPECCounter.Text
        btnStopPECRecording.Enabled = True

    End Sub


    ''' <summary>
    ''' Each tick reads the PEC counter and decides whether recording has stopped. It also starts
    ''' recording when the auto-start countdown has reached zero, and then refreshes that countdown.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        ' This tick event is to track when the PEC counter stops
        ' or when the PEC Duration time has occured.

        lblPECCounter.Text = cTelescope.CommandString("YPG", False)

        ' Manual movement stays disabled while this timer runs and is re-enabled only when a stall
        ' ends recording.
        pnlMovement.Enabled = False

        If lblPECCounter.Text = strLastPECReading And m_bPECRecording = True Then
            intPECSameFor = intPECSameFor + 1
            ' A stall needs the same reading three ticks in a row. Example: readings 120, 120, 120
            ' raise the count to 1 and then 2, and the third tick ends recording.
            If intPECSameFor >= 2 Then

                ' PEC will have stopped recording ...
                Timer2.Enabled = False

                pnlMovement.Enabled = True

                chkStartPulseGuiding.Checked = False

                ' Because the flag is cleared here, the following If is always true on this path,
                ' so the save prompt always appears.
                blnAutoStartMenu = False
                m_bPECRecording = False
                lngStartTheClock = 0
                Application.DoEvents()

                intPECSameFor = 0

                ' Reset the Start IN clock
                lblStartIN.Text = cmbStartIN.Text
                lngCountDown = 0

                ' Lets see if this menu has been autostarted from the Pulsar Main Menu ..
                ' Idea is to simulate what buttons that Pulsar does do.. 
                If blnAutoStartMenu = False Then ' Fire up another message and display a Yes/No option ..
                    lblPulsarDisplay.Text = "Don't forget to save the new PEC ..."
                    Dim rsp As DialogResult


                    rsp = MessageBox.Show("Save new PEC?", "PEC Manager", MessageBoxButtons.YesNo, _
                                    MessageBoxIcon.Question)

                    If rsp = Windows.Forms.DialogResult.Yes Then

                        SaveNewPECData()
                        ' Return skips the rest of the tick, leaving strLastPECReading and the
                        ' countdown label unchanged.
                        Return

                    End If

                End If

            End If

        Else
            intPECSameFor = 0

        End If

        If lngStartTheClock > 0 And intPECSameFor < 2 Then
            ' Milliseconds are converted to seconds. Example: a start reading of 2000 and a
            ' current reading of 14500 give "12.5s".
            lblPECRunningFor.Text = ((sTimer.ElapsedMilliseconds() - lngStartTheClock) / 1000) & "s"
            lblPECRunningFor.Refresh()

        End If

        ' Recorded after the stall check so that the next tick compares against this reading.
        strLastPECReading = lblPECCounter.Text

        If chkAutoStartPEC.Checked = True Then
            ' This tests the label value written on the previous tick, because the countdown label
            ' is only updated further down.
            If lblStartIN.Text = "0" Then ' Its time to Start reading PEC
                chkStartPulseGuiding.Checked = True
                blnAutoStartMenu = False

                StartPECRecording()

                ' Sets the run clock after recording starts, which turns on the running-time
                ' display above.
                lngStartTheClock = sTimer.ElapsedMilliseconds()
                lblPulsarDisplay.Text = "Manual PEC Recorder has started ..."

                chkAutoStartPEC.Checked = False

                Application.DoEvents()

            End If

        End If

        ' Example: cmbStartIN "5" and lngCountDown 5 give 0, and the label shows "0". At 6 the
        ' value is negative, so the countdown resets and Timer3 stops with the label still at "0".
        If CInt(cmbStartIN.Text) - lngCountDown < 0 Then
            lngCountDown = 0
            Timer3.Enabled = False
            lblStartIN.Text = "0"

        Else
            lblStartIN.Text = CInt(cmbStartIN.Text) - lngCountDown

        End If


    End Sub

    ''' <summary>
    ''' Stops recording without saving: the stop command is sent and the form state is reset to not
    ''' running.
    ''' </summary>
    Private Sub btnStopPECRecording_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStopPECRecording.Click
        ' SEND COMMANDS TO STOP PEC RECORDING and pass NO to Clear the Display Message ..
        chkStartPECTimer.Checked = False
        chkStartPulseGuiding.Checked = False
        m_bPECRecording = False
        cTelescope.CommandBlind("YPT", False)

        btnStopPECRecording.Enabled = False
        lblPECStartedAt.Text = "0"

        lblPulsarDisplay.Text = "Pulsar Display : PEC not running .."

    End Sub

    Private Sub btnSaveManualPECRecording_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

        ' SEND COMMANDS TO SAVE NEW PEC RECORDING and pass NO to Clear the Display Message ..
        SaveNewPECData()

    End Sub

    ''' <summary>
    ''' Stops recording, waits one second, then sends the save command. Afterwards it asks whether
    ''' PEC should be switched on and sends the matching on or off command either way.
    ''' </summary>
    Private Sub SaveNewPECData()
        chkStartPECTimer.Checked = False
        chkStartPulseGuiding.Checked = False
        m_bPECRecording = False
        cTelescope.CommandBlind("YPT", False)

        ' The pause separates the stop command from the save command.
        m_Util.WaitForMilliseconds(1000)

        cTelescope.CommandBlind("YPS", False)


        MessageBox.Show("PEC Saved")
        lblPulsarDisplay.Text = "Pulsar Display : New PEC data saved .."
        btnStopPECRecording.Enabled = False

        lblPECStartedAt.Text = "0"

        Dim rsp As DialogResult

        ' The following is an assumption based on history of Pulsar.. After the save operation, Pulsar does this ..
        rsp = MessageBox.Show("Switch PEC On?", "PEC Manager", MessageBoxButtons.YesNo, _
                        MessageBoxIcon.Question)

        If rsp = Windows.Forms.DialogResult.Yes Then
            cTelescope.CommandBool("YSP1,0", False)

        Else
            cTelescope.CommandBool("YSP0,0", False)

        End If

    End Sub

    ''' <summary>
    ''' The checkbox directly controls whether Timer2 polls the counter.
    ''' </summary>
    Private Sub chkStartPECTimer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStartPECTimer.CheckedChanged
        If chkStartPECTimer.Checked Then
            Timer2.Enabled = True
        Else
            Timer2.Enabled = False

        End If

    End Sub

    ''' <summary>
    ''' Checking the box starts the countdown from cmbStartIN and locks the manual controls until
    ''' the box is cleared. Timer2 clears it once auto-start fires. Both branches reset the
    ''' countdown, so re-checking starts again from the full delay.
    ''' </summary>
    Private Sub chkAutoStartMenu_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkAutoStartPEC.CheckedChanged

        If chkAutoStartPEC.Checked = True Then
            chkStartPECTimer.Checked = True ' turn on the PEC Timer to show some activity.
            lblStartIN.Text = cmbStartIN.Text
            lngCountDown = 0
            Timer3.Enabled = True

            gbManualControls.Enabled = False

        Else
            lblStartIN.Text = cmbStartIN.Text
            lngCountDown = 0
            Timer3.Enabled = False

            gbManualControls.Enabled = True

        End If

    End Sub

    ''' <summary>
    ''' Only advances the counter; Timer2 turns it into the displayed time left and stops this timer
    ''' at the end.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick

        lngCountDown = lngCountDown + 1


    End Sub

    ''' <summary>
    ''' Sends the command text as typed and shows the string reply.
    ''' </summary>
    Private Sub btnCommandString_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCommandString.Click
        txtViewPEC.Text = ""

        Dim strReply As String
        strReply = cTelescope.CommandString(txtCommand.Text, False)

        txtViewPEC.Text = strReply

    End Sub

    Private Sub btnCommandBool_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCommandBool.Click
        txtViewPEC.Text = ""
        Dim strReply As String
        ' The Boolean result is converted to text for display.
        strReply = cTelescope.CommandBool(txtCommand.Text, False)

        txtViewPEC.Text = strReply

    End Sub

    ''' <summary>
    ''' Despite its name, this handler reads PEC data over the serial port. It sends an opening
    ''' command and shows the reply, then makes 62 requests (0 to 61), each sending "o" and reading
    ''' 40 bytes. With the 200 ms wait per request, the loop takes at least about 12.4 seconds.
    ''' </summary>
    Private Sub btnCommandBlind_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCommandBlind.Click

        Dim strstring As String = ""
        Dim strStringBuffer As New System.Text.StringBuilder(1000)

        Dim abytebuffer As Byte()
        Dim intRead As Integer
        Dim intI As Integer
        Dim strReply As String
        Dim StrHexCode As String = ""
        Dim MyAsciiEncoding As New System.Text.ASCIIEncoding()

        Try

            txtViewPEC.Text = ""

            ' INITIAL Start Sequence to kick of PEC to start transferring PEC data
            m_Serial.Transmit("#:YPD#")
            txtViewPEC.Text = "Sent Transmit #:YPD#" & vbCrLf
            strReply = m_Serial.Receive()
            txtViewPEC.Text = txtViewPEC.Text & "Receive : " & strReply & vbCrLf 'test Logger
            ' End Start Sequence

            m_Util.WaitForMilliseconds(200)
            For intI = 0 To 61
                Application.DoEvents()
                ' Buffers are cleared before each request so that leftover bytes are not read as
                ' part of the next block.
                m_Serial.ClearBuffers()
                m_Serial.Transmit("o")
                txtViewPEC.Text = txtViewPEC.Text & "Transmit o : " & intI & vbCrLf
                m_Util.WaitForMilliseconds(200)

                abytebuffer = m_Serial.ReceiveCountedBinary(40)

                ' GetUpperBound reports the last index, which is one less than the number of bytes
                ' received.
                txtViewPEC.Text = txtViewPEC.Text & "Received " & abytebuffer.GetUpperBound(0) & vbCrLf

                StrHexCode = ""

                ' The list is cleared on each pass, so only the last block stays visible: first
                ' its upper bound, then each byte as a number and a character.
                lstBuffer.Items.Clear()

                lstBuffer.Items.Add(UBound(abytebuffer))

                For intRead = 0 To UBound(abytebuffer)

                    lstBuffer.Items.Add(abytebuffer(intRead).ToString() & " - " & ChrW(abytebuffer(intRead)))


                Next
                strstring = strstring & strStringBuffer.ToString() & " - " & strStringBuffer.ToString() & vbCrLf

            Next

            ' strStringBuffer is never appended to, so each pass adds only separators and line
            ' breaks to strstring.
            If strstring = "" Then strstring = "Data is Empty ???? ..."

            txtViewPEC.Text = txtViewPEC.Text & vbCrLf & "StrString = " & strstring

            MessageBox.Show("Completed PEC Read")

        Catch ex As Exception
            MessageBox.Show("Unexpected Error : " & ex.Message())
        End Try
    End Sub

    ''' <summary>
    ''' Pulse-guide mode disables the mouse direction buttons because the arrow keys drive movement
    ''' through ProcessDialogKey. It also locks the duration box, which every pulse reads. Selecting
    ''' Abort moves focus onto that button.
    ''' </summary>
    Private Sub chkPulseGuide_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPulseGuide.CheckedChanged
        If chkPulseGuide.Checked = True Then
            btnNorth.Enabled = False
            btnEast.Enabled = False
            btnWest.Enabled = False
            btnSouth.Enabled = False
            chkStartPulseGuiding.Checked = True
            btnAbort.Select()
            cmbDuration.Enabled = False


        Else
            btnNorth.Enabled = True
            btnEast.Enabled = True
            btnWest.Enabled = True
            btnSouth.Enabled = True
            cmbDuration.Enabled = True

        End If
    End Sub
End Class
