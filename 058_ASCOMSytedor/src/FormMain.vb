''' <summary>
''' Runs a Windows Forms control panel for a focuser board reached over a serial port, where every
''' command is text framed as ":&lt;letter&gt;&lt;value&gt;#" and written through DataSend. Three
''' timers drive the data path: tmrSerial sends the ":I#" status request, tmrProcessSerial pulls the
''' reply into recvBuff and parses it into the shared Focuser values and the two limit fields, and
''' tmrMain copies those values into the labels and shows or hides the controls by port state. The
''' port is opened once at load from Focuser.comPort, and each button or box handler sends one
''' command, most of them only after a Yes/No confirmation.
''' </summary>
Public Class FormMain
    Dim objFocuser As ASCOM.DriverAccess.Focuser ' object variable to hold driver object
    Dim utl As ASCOM.Utilities.Util
    Dim version As String = "20190706"
    Dim strReadSerial As String
    Dim strStartChar As String = ":"
    Private strStopChar As String = "#"
    Dim oLockObject As New Object
    Dim sResponse As String
    Public chkInt As Integer
    Public mMsg As String
    ''' <summary>
    ''' Holds received text across timer ticks until a complete ':'…'#' frame has arrived, so a
    ''' reply split over two reads is still parsed once both halves are in.
    ''' </summary>
    Private recvBuff As String = ""
    Private lockTrackBar As Boolean = False
    Private portName As String = "COM7"

    Private findingHome As Boolean = False


    ''' <summary>
    ''' Board-reported limits, refreshed from each "I" status reply and also set locally by the
    ''' limit buttons.
    ''' </summary>
    Private posLimitP As Long
    Private posLimitN As Long

    ' this is where key communication to the board happens
    Public Sub DataSend(ByVal ot As String)
        ' When the port is closed the command is dropped without error, so handlers can call this
        ' regardless of connection state.
        If SerialPort1.IsOpen Then
            SerialPort1.Write(ot)
        End If
    End Sub

    Public Sub mMoveTo(ByVal target As ULong)
        ' Uses the same ":L<position>#" move framing as the Move, Jog and user-position buttons;
        ' for example, target 5000 sends ":L5000#".
        DataSend(":L" & target & "#")
    End Sub
    'looks in recvBuff for messages to interpret
    Public Sub processSerial()
        ' Called from tmrProcessSerial; does nothing until bytes are waiting, and an incomplete
        ' frame simply stays in recvBuff for a later tick.
        If SerialPort1.IsOpen Then
            If SerialPort1.BytesToRead > 0 Then
                Try
                    recvBuff &= SerialPort1.ReadExisting
                    Dim substr As String = ""
                    ' The last ':' and the last '#' are used, so when several frames come in one
                    ' read only the newest is parsed and everything up to that '#' is removed.
                    Dim firstInd As Integer = InStrRev(recvBuff, ":")
                    Dim lastInd As Integer = InStrRev(recvBuff, "#")
                    If (InStr(recvBuff, "#") <> 0) Then
                        If (InStr(recvBuff, ":") <> 0) Then
                            Dim firstIndTt As Integer = InStrRev(recvBuff, ":")
                            Dim lastTT As Integer = InStrRev(recvBuff, "#")
                            ' InStrRev is 1-based while Substring is 0-based, so this takes the
                            ' text between the markers; for ":G1234#", ':' is at 1 and '#' at 7,
                            ' giving Substring(1, 5) = "G1234".
                            substr = (recvBuff.Substring(firstIndTt, lastTT - firstIndTt - 1))
                            ' The buffer is trimmed before parsing, so a frame that later throws
                            ' in the Select is still discarded rather than retried.
                            recvBuff = recvBuff.Remove(0, lastTT)
                        End If
                    End If

                    ' The first character picks the reply type; with no complete frame substr
                    ' stays empty and matches no case.
                    Select Case (Mid(substr, 1, 1))
                        Case "t"                 'returning temp
                            ' Mid from position 2 drops the type letter, so "t21.5" stores "21.5".
                            Focuser.readTemp = Mid(substr, 2, substr.Length - 1)
                        Case "h"                 'returning humidity
                            Focuser.readHum = Mid(substr, 2, substr.Length - 1)
                        Case "V"                  'returning firmware
                        Case "G"
                            Focuser.mCurrPos = Mid(substr, 2, substr.Length - 1)
                        Case "I"
                            ' The status reply holds six comma-separated fields: position,
                            ' temperature, humidity, running flag, positive limit, negative limit;
                            ' each step reads up to the next comma, then removes through it.
                            Dim newStrCheck = substr
                            ' For "I100,21.5,40,0,5000,0" the first comma is at 5, so Mid(…, 2, 3)
                            ' gives "100" and the Remove leaves "21.5,40,0,5000,0".
                            Focuser.mCurrPos = Mid(newStrCheck, 2, InStr(newStrCheck, ",") - 2)
                            newStrCheck = newStrCheck.Remove(0, InStr(newStrCheck, ","))
                            Focuser.readTemp = Mid(newStrCheck, 1, InStr(newStrCheck, ",") - 1)
                            newStrCheck = newStrCheck.Remove(0, InStr(newStrCheck, ","))
                            Focuser.readHum = Mid(newStrCheck, 1, InStr(newStrCheck, ",") - 1)
                            newStrCheck = newStrCheck.Remove(0, InStr(newStrCheck, ","))
                            Focuser.mIsRunning = Mid(newStrCheck, 1, InStr(newStrCheck, ",") - 1)
                            newStrCheck = newStrCheck.Remove(0, InStr(newStrCheck, ","))
                            posLimitP = Mid(newStrCheck, 1, InStr(newStrCheck, ",") - 1)
                            newStrCheck = newStrCheck.Remove(0, InStr(newStrCheck, ","))
                            ' After five removals only the last field remains, so it is taken
                            ' whole with no comma search; in the example it is "0".
                            posLimitN = newStrCheck

                    End Select

                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' This purges out the first line break from IN stream
        Dim findStuff As Integer
        ' InStr returns the 1-based index of the carriage return, so Remove(0, index) cuts through
        ' that character; with no line break it returns 0 and nothing is removed.
        findStuff = InStr(recvBuff, vbCrLf)
        recvBuff = recvBuff.Remove(0, findStuff)
    End Sub

    Private Sub FormMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Starts in the narrow layout; CheckBox1 widens the form later.
        Me.Width = frmWidth()
        utl = New ASCOM.Utilities.Util() 'Initialise util object
        ' The baud rate has to match what the board uses or no frames will be recognised.
        SerialPort1.BaudRate = 2000000
        SerialPort1.PortName = Focuser.comPort.ToString
        'connect at form load
        Try
            ' A failed open is swallowed here; the port stays closed, and tmrMain then shows the
            ' not-connected panel.
            FocuserConnect()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub FormMain_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        ' Cancelling every Closing event keeps the form open when the user tries to close it.
        e.Cancel = True
    End Sub

    Sub FocuserConnect() ' Connect to the device
        SerialPort1.Open()
    End Sub

    ' status request
    Private Sub tmrSerial_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrSerial.Tick
        Try
            If SerialPort1.IsOpen Then
                ' Only sends the request; the "I" reply is read and parsed separately by
                ' processSerial on tmrProcessSerial ticks.
                DataSend(":I#")
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnHome_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHome.Click
        Dim message As String = "Start Find Home?" + vbCrLf + vbCrLf + "## Make sure you have setup your home sensor normally ##"
        Dim caption As String = "Message"
        Dim buttons As Integer = vbYesNo + vbInformation
        Dim result As VbMsgBoxResult
        result = MsgBox(message, buttons, caption)
        If result = vbYes Then
            ' User chose Yes.
            DataSend(":H#")
        End If
    End Sub

    Private Sub btnAbort_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAbort.Click
        DataSend(":a#")
    End Sub

    'timer to run everything else...always running
    Private Sub tmrMain_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrMain.Tick
        ' While the port is closed the controls are hidden and lbNC shows the connection message
        ' in their place.
        If SerialPort1.IsOpen = False Then
            lbcmd.Visible = False
            lbConnect.Visible = False
            lbHum.Visible = False
            lbMoving.Visible = False
            lbPosition.Visible = False
            lbTemp.Visible = False

            btnAbort.Visible = False
            btnHome.Visible = False
            btnF_Plus.Visible = False
            btnFNeg.Visible = False
            ckSleep.Visible = False
            lbNC.Text = "Sytedor Focuser Drive" & vbCrLf & "is Not Connected." & vbCrLf & vbCrLf & "Check your settings" & vbCrLf & "and try again..."
            lbNC.Visible = True
            Label1.Visible = False
            Label2.Visible = False
            tbMoveToPos.Visible = False
            tbJog.Visible = False
            btnMove.Visible = False
            btnJogP.Visible = False
            btnJogN.Visible = False
            btnSetPos.Visible = False
            tbSetPos.Visible = False

            PictureBox2.Visible = False
            btnShowUserDefPos.Visible = False

            btnLimitN.Visible = False
            btnLimitP.Visible = False
            CheckBox1.Visible = False

        Else
            lbNC.Visible = False
            lbHum.Visible = True
            lbPosition.Visible = True
            lbTemp.Visible = True

            btnAbort.Visible = True
            btnHome.Visible = True
            btnF_Plus.Visible = True
            btnFNeg.Visible = True

            Label1.Visible = True
            Label2.Visible = True
            tbMoveToPos.Visible = True
            tbJog.Visible = True
            btnMove.Visible = True
            btnJogP.Visible = True
            btnJogN.Visible = True
            btnSetPos.Visible = True
            tbSetPos.Visible = True

            PictureBox2.Visible = True
            btnShowUserDefPos.Visible = True


            btnLimitN.Visible = True
            btnLimitP.Visible = True
            CheckBox1.Visible = True

        End If

        ' The readouts are refreshed on every tick whether or not the port is open, from the last
        ' values processSerial stored.
        lbPosition.Text = "Pos  " & Focuser.mCurrPos.ToString
        ' The "F2" format shows two decimals, for example 21.5 appears as "21.50".
        lbTemp.Text = "Temp " & Focuser.readTemp.ToString("F2")
        lbHum.Text = "Hum  " & Focuser.readHum.ToString("F2")
        lbMoving.Text = "Mov  " & Focuser.mIsRunning.ToString
        lbConnect.Text = "Connect: " & SerialPort1.IsOpen.ToString
        lbLimitP.Text = posLimitP.ToString
        lbLimitN.Text = posLimitN.ToString
    End Sub

    Private Sub tmrProcessSerial_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrProcessSerial.Tick
        processSerial()
    End Sub

    Private Sub lbPosition_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbPosition.Click
    End Sub

    Private Sub lbTemp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbTemp.Click
    End Sub

    Private Sub lbHum_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbHum.Click
    End Sub

    Private Sub ckSleep_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ckSleep.CheckedChanged
        ' Checked sends ":D0#" and unchecked sends ":D1#".
        If ckSleep.Checked = True Then
            DataSend(":D0#")
        ElseIf ckSleep.Checked = False Then
            DataSend(":D1#")
        End If
    End Sub

    Private Sub btnF_Plus_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnF_Plus.MouseDown
        ' Press sends ":P#" and the matching MouseUp sends ":B#", so each press on this button is
        ' paired with a ":B#" on release.
        DataSend(":P#")
    End Sub

    Private Sub btnF_Plus_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnF_Plus.MouseUp
        DataSend(":B#")
    End Sub

    Private Sub btnFNeg_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnFNeg.MouseDown
        ' Mirrors btnF_Plus: ":N#" on press, ":B#" on release.
        DataSend(":N#")
    End Sub

    Private Sub btnFNeg_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles btnFNeg.MouseUp
        DataSend(":B#")
    End Sub

    Private Sub Label1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label1.Click
    End Sub

    Private Sub tbMoveToPos_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles tbMoveToPos.KeyDown
        ' Enter sends the box text as typed after a numeric check and confirmation, as the Move
        ' button does.
        If e.KeyCode = Keys.Enter Then
            If Not IsNumeric(tbMoveToPos.Text) Then
                MsgBox("Move setting must be numeric.", , "Error")
                Exit Sub
            End If
            ' Show messages
            Dim message As String = "Move to " & tbMoveToPos.Text & " ?"
            Dim caption As String = "Message"
            Dim buttons As Integer = vbYesNo + vbQuestion
            Dim result As VbMsgBoxResult
            result = MsgBox(message, buttons, caption)
            If result = vbYes Then
                ' User chose Yes.
                DataSend(":L" & tbMoveToPos.Text & "#")
            Else
                ' User chose No.
            End If
        End If
    End Sub

    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSetPos.Click
        ' Show messages
        Dim message As String = "Set current position as " & tbSetPos.Text & " ?"
        Dim caption As String = "Message"
        Dim buttons As Integer = vbYesNo + vbQuestion
        Dim result As VbMsgBoxResult
        result = MsgBox(message, buttons, caption)
        If result = vbYes Then
            ' User chose Yes.
            DataSend(":Y" & tbSetPos.Text & "#")
        Else
            ' User chose No.
        End If
    End Sub

    Private Sub btnMove_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMove.Click
        If Not IsNumeric(tbMoveToPos.Text) Then
            ' Show messages
            Dim message As String = "Move setting must be numeric."
            Dim caption As String = "Error"
            MsgBox(message, , caption)
            Exit Sub
        End If
        ' Show messages
        Dim message2 As String = "Move to " & tbMoveToPos.Text & " ?"
        Dim caption2 As String = "Message"
        Dim buttons2 As Integer = vbYesNo + vbQuestion
        Dim result2 As VbMsgBoxResult
        result2 = MsgBox(message2, buttons2, caption2)
        If result2 = vbYes Then
            ' User chose Yes.
            DataSend(":L" & tbMoveToPos.Text & "#")
        Else
            ' User chose No.
        End If
    End Sub

    Private Sub btnJogP_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnJogP.Click
        If Not IsNumeric(tbJog.Text) Then
            ' Show messages
            Dim message As String = "Jog setting must be numeric."
            Dim caption As String = "Error"
            MsgBox(message, , caption)
            Exit Sub
        End If
        Dim message2 As String = "Jog + " & tbJog.Text & " steps?"

        ' The target is computed from the last reported position, for example position 1200 and
        ' jog "50" gives ":L1250#"; no confirmation is asked.
        DataSend(":L" & (CDbl(Focuser.mCurrPos) + Val(tbJog.Text)).ToString & "#")
    End Sub

    Private Sub btnJogN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnJogN.Click
        If Not IsNumeric(tbJog.Text) Then
            ' Show messages
            Dim message As String = "Jog setting must be numeric."
            Dim caption As String = "Error"
            MsgBox(message, , caption)
            Exit Sub
        End If
        Dim message2 As String = "Jog - " & tbJog.Text & " steps?"
        ' Subtracts the jog from the last reported position, for example 1200 and "50" gives
        ' ":L1150#".
        DataSend(":L" & (CDbl(Focuser.mCurrPos) - Val(tbJog.Text)).ToString & "#")
    End Sub

    Private Sub btnShowUserDefPos_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowUserDefPos.Click
        ' Show messages
        Dim message As String = "Move to " & btnShowUserDefPos.Text & " ?"
        Dim caption As String = "Message"
        Dim buttons As Integer = vbYesNo + vbQuestion
        Dim result As VbMsgBoxResult
        result = MsgBox(message, buttons, caption)
        If result = vbYes Then
            ' User chose Yes.
            DataSend(":L" & btnShowUserDefPos.Text & "#")
        End If
    End Sub

    Private Sub btnLimitP_Click_2(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLimitP.Click

        ' Show messages
        Dim message As String = "Set current position as " & Chr(34) & "Positive Limit" & Chr(34) & "?"
        Dim caption As String = "Message"
        Dim buttons As Integer = vbYesNo + vbQuestion
        Dim result As VbMsgBoxResult
        result = MsgBox(message, buttons, caption)
        If result = vbYes Then
            ' User chose Yes.
            DataSend(":W#")

            posLimitP = Val(Focuser.mCurrPos)
            Dim msg2 As String = "System Limits are: " & posLimitP.ToString & ", and " & posLimitN.ToString
            Dim result2 As VbMsgBoxResult
            result2 = MsgBox(msg2, vbInformation, "Message")

        Else
            ' User chose No.
        End If

    End Sub

    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        ' Checked switches to the wider layout from frmOpenWidth, and unchecked switches back to
        ' frmWidth.
        If CheckBox1.Checked = True Then Me.Width = frmOpenWidth() Else Me.Width = frmWidth()

    End Sub

    Private Sub btnLimitReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLimitResetP.Click
        ' Show messages
        Dim message As String = "Clear Positive Limit Position?"
        Dim caption As String = "Message"
        Dim buttons As Integer = vbYesNo + vbQuestion
        Dim result As VbMsgBoxResult
        result = MsgBox(message, buttons, caption)
        If result = vbYes Then
            ' User chose Yes.
            DataSend(":U#")
        Else
            ' User chose No.
        End If
    End Sub

    Private Sub btnLimitResetN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLimitResetN.Click
        ' Show messages
        Dim message As String = "Clear Negative Limit Position?"
        Dim caption As String = "Message"
        Dim buttons As Integer = vbYesNo + vbQuestion
        Dim result As VbMsgBoxResult
        result = MsgBox(message, buttons, caption)
        If result = vbYes Then
            ' User chose Yes.
            DataSend(":J#")
        Else
            ' User chose No.
        End If
    End Sub

    Private Sub btnLimitN_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLimitN.Click
        ' Show messages
        Dim message As String = "Set current position as " & Chr(34) & "Negative Limit" & Chr(34) & "?"
        Dim caption As String = "Message"
        Dim buttons As Integer = vbYesNo + vbQuestion
        Dim result As VbMsgBoxResult
        result = MsgBox(message, buttons, caption)
        If result = vbYes Then
            ' User chose Yes.
            DataSend(":Z#")
            posLimitN = Val(Focuser.mCurrPos)
            Dim msg2 As String = "System Limits are: " & posLimitP.ToString & ", and " & posLimitN.ToString
            Dim result2 As VbMsgBoxResult
            result2 = MsgBox(msg2, vbInformation, "Message")

        Else
            ' User chose No.
        End If
    End Sub

    Function frmWidth()
        ' PictureBox2's left margin counted three times around its width; for Left 10 and Width
        ' 300 this gives 330.
        Return PictureBox2.Width + (PictureBox2.Left * 3)
    End Function

    Function frmOpenWidth()
        ' Adds btnLimitN's width and two more margins to the narrow width; with the numbers above
        ' and a button 80 wide, 330 + 80 + 20 = 430.
        Return (frmWidth() + btnLimitN.Width + (PictureBox2.Left * 2))
    End Function

End Class
