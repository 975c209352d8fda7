' The dialog copies the SafetyMonitor settings into its controls on load, lets the user edit them,
' and writes them back only when OK is pressed, so Cancel leaves the monitor unchanged. A newly
' picked data file is held in the form until OK and is never committed by picking it. The check
' button briefly points the monitor at that pending file, runs its file check, reports safe,
' unsafe or a read problem, and then restores the previous file name.
Imports System.ComponentModel

Public Class SetupDialogForm
    ''' <summary>
    ''' Pending data file path: filled from the monitor on load, replaced by the file picker, and
    ''' copied back to the monitor only in the OK handler.
    ''' </summary>
    Dim tempFName As String
    Private Sub OK_Button_Click(sender As Object, e As EventArgs) Handles OK_Button.Click ' OK button event handler
        ' Store the new values of the user settings when the OK button is clicked
        SafetyMonitor.traceState = chkTrace.Checked
        ' An empty box, or a value that does not fit an Integer, falls back to the default.
        Dim parsedSecs As Integer
        If txtMaxDiffSecs.TextLength > 0 AndAlso Integer.TryParse(txtMaxDiffSecs.Text, parsedSecs) Then
            SafetyMonitor.diffSecsMax = parsedSecs
        Else
            SafetyMonitor.diffSecsMax = CInt(SafetyMonitor.diffSecsMaxDefault)
        End If
        SafetyMonitor.sldFname = tempFName

        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub Cancel_Button_Click(sender As Object, e As EventArgs) Handles Cancel_Button.Click ' Cancel button event handler
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ShowAscomWebPage(sender As Object, e As EventArgs) Handles PictureBox1.Click, PictureBox1.DoubleClick
        ' Click on ASCOM logo image event handler
        Try
            System.Diagnostics.Process.Start("http://ascom-standards.org/")
        Catch noBrowser As System.ComponentModel.Win32Exception
            ' Only a Win32Exception with this exact error code shows a message; any other
            ' Win32Exception is caught and ignored silently.
            If (noBrowser.ErrorCode = -2147467259) Then
                MessageBox.Show(noBrowser.Message)
            End If
        Catch other As System.Exception
            MessageBox.Show(other.Message)
        End Try
    End Sub

    Private Sub SetupDialogForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' This event is raised when the setup dialogue is loaded
        chkTrace.Checked = SafetyMonitor.traceState
        txtMaxDiffSecs.Text = SafetyMonitor.diffSecsMax.ToString
        tempFName = SafetyMonitor.sldFname
        ' A name of zero or one character is treated as no file chosen, so the label reads "None
        ' yet".
        If tempFName.Length > 1 Then
            lblSldFile.Text = tempFName
        Else
            lblSldFile.Text = "None yet"
        End If

    End Sub

    Private Sub cmdSelectFile_Click(sender As Object, e As EventArgs) Handles cmdSelectFile.Click
        If OpenFileDialog1.ShowDialog = System.Windows.Forms.DialogResult.OK Then
            tempFName = OpenFileDialog1.FileName
            lblSldFile.Text = tempFName
        End If
    End Sub

    Private Sub cmdCheckFile_Click(sender As Object, e As EventArgs) Handles cmdCheckFile.Click
        ' The committed name is kept here so that checking a pending file does not commit it; it
        ' is put back after the check.
        Dim oldFname As String = SafetyMonitor.sldFname
        Dim isSafe As Boolean

        SafetyMonitor.sldFname = tempFName
        SafetyMonitor.ResetCheckTime()
        Dim fCloudCover, fSkyTemperature, fSkybrightness, fSkyQuality, fWetFlag As Integer

        ' CheckFile reports through its return value whether the file could be read, and fills
        ' isSafe by reference; the other values it fills are not used here.
        If SafetyMonitor.CheckFile(isSafe, fCloudCover, fSkyTemperature, fSkybrightness, fSkyQuality, fWetFlag) Then
            If (isSafe) Then
                MsgBox("File seems ok, weather reported as SAFE now", MsgBoxStyle.Information, "Safety monitor file checking")
            Else
                MsgBox("File seems ok, weather reported as UNSAFE now", MsgBoxStyle.Information, "Safety monitor file checking")
            End If
        Else
            If SafetyMonitor.traceState Then
                MsgBox("Problem reading the file." & vbLf & "Please check the log file generated.", MsgBoxStyle.Information, "Safety monitor file checking")
            Else
                MsgBox("Problem reading the file." & vbLf & "Please enable Trace, check again, and look at the log.", MsgBoxStyle.Information, "Safety monitor file checking")
            End If

        End If

        SafetyMonitor.sldFname = oldFname

    End Sub

    Private Sub txtOnlyNumbers(sender As Object, e As KeyPressEventArgs) Handles txtMaxDiffSecs.KeyPress
        ' Handle only allowing numeric digits to be entered
        If (Asc(e.KeyChar) <> 8) Then
            If (Asc(e.KeyChar) < 48) Or (Asc(e.KeyChar) > 57) Then
                e.Handled = True
            End If
        End If

    End Sub

    Private Sub txtMaxDiffSecs_validation(sender As Object, e As CancelEventArgs) Handles txtMaxDiffSecs.Validating
        ' Leaving the box empty refills it with the default, so the user sees the value OK will
        ' store.
        If txtMaxDiffSecs.TextLength = 0 Then
            txtMaxDiffSecs.Text = SafetyMonitor.diffSecsMaxDefault.ToString
        End If
    End Sub
End Class
