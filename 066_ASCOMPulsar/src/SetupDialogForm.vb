' Edits the Pulsar driver's stored settings in a setup dialog. Load reads each setting from
' m_Profile under s_csDriverID, filling in a default when the value is empty. OK writes every
' control back through sbSaveOK, and Cancel closes without writing. The Advanced button may save a
' changed port, then creates a Telescope in clsD, connects it and shows FormAdvanced modally,
' disconnecting once that closes.
Imports Microsoft.Win32
Imports System.Diagnostics
Imports System.ComponentModel

<System.Runtime.InteropServices.ComVisible(False)> Public Class SetupDialogForm
    ''' <summary>
    ''' Holds the port text selected at load time, so btnAdvanced_Click can tell whether the user
    ''' has picked a different port since then.
    ''' </summary>
    Dim strStoredPort As String = ""

    Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        sbSaveOK()
        ' Settings are saved before the dialog closes, so the profile already holds the new values
        ' when the OK result reaches the caller.
        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub sbSaveOK()
        ' The port is stored as a one-based list position: selecting the third entry (index 2)
        ' writes "3", which Load turns back into index 2.
        m_Profile.WriteValue(s_csDriverID, "COM Port", CStr(lbPort.SelectedIndex + 1))
        m_Profile.WriteValue(s_csDriverID, "PulseGuideDuration", cmbPulseGuide.Text)
        m_Profile.WriteValue(s_csDriverID, "SecOffset", cmbSecOffset.Text)
        ' Checkbox states are written as Boolean text, which Load converts back with CBool.
        m_Profile.WriteValue(s_csDriverID, "UpdateTime", CStr(chUpdateTime.Checked))
        m_Profile.WriteValue(s_csDriverID, "TrackingRate", (cmbTrackingRate.Text))
        m_Profile.WriteValue(s_csDriverID, "PollingRate", cmbPollingRate.Text)
        m_Profile.WriteValue(s_csDriverID, "SettleTime", cmbSettleTime.Text)
        m_Profile.WriteValue(s_csDriverID, "AutoUnPark", CStr(chkAutoUnPark.Checked))
        m_Profile.WriteValue(s_csDriverID, "AutomatedTracking", cmbAutomatedTracking.Text)


    End Sub

    Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Nothing is written here, so the profile keeps its earlier values.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub ShowAscomWebPage(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox1.Click, PictureBox1.DoubleClick
        ' Click on ASCOM logo to show the ASCOM web page in the default browser
        Try
            System.Diagnostics.Process.Start("http://ascom-standards.org/")
        Catch noBrowser As System.ComponentModel.Win32Exception
            ' Only this one ErrorCode produces a message; any other Win32Exception is silently
            ' ignored.
            If (noBrowser.ErrorCode = -2147467259) Then
                MessageBox.Show(noBrowser.Message)
            End If
        Catch other As System.Exception
            MessageBox.Show(other.Message)
        End Try
    End Sub

    Private Sub SetupDialogForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strPort, strSecOffset, strPulseGuide, strUpdateTime, strTrackingRate, strPollingRate, strSettleTime, strAutoUnPark, strAutomatedTracking As String
        Dim iPort As Integer

        Application.EnableVisualStyles()
        strPort = m_Profile.GetValue(s_csDriverID, "COM Port")
        ' An empty value means nothing is stored yet, and each setting below falls back to its own
        ' default in the same way.
        If strPort = "" Then strPort = "1" ' COM1 is the default
        iPort = CShort(strPort)
        lbPort.SelectedIndex = iPort - 1
        ' This is read after SelectedIndex is set, so it captures the text of the stored port
        ' rather than its index.
        strStoredPort = lbPort.Text
        Me.Text = My.Application.Info.Title & " Setup"
        lblDriverInfo.Text = "Version " & My.Application.Info.Version.ToString()
        strUpdateTime = m_Profile.GetValue(s_csDriverID, "UpdateTime")
        If strUpdateTime = "" Then strUpdateTime = "True"
        chUpdateTime.Checked = CBool(strUpdateTime)
        strPulseGuide = m_Profile.GetValue(s_csDriverID, "PulseGuideDuration")
        If strPulseGuide = "" Then strPulseGuide = "250"
        cmbPulseGuide.Text = strPulseGuide
        strSecOffset = m_Profile.GetValue(s_csDriverID, "SecOffset")
        If strSecOffset = "" Then strSecOffset = "0"
        cmbSecOffset.Text = strSecOffset

        strTrackingRate = m_Profile.GetValue(s_csDriverID, "TrackingRate")
        If strTrackingRate = "" Then strTrackingRate = "Sidereal Rate"
        cmbTrackingRate.Text = strTrackingRate
        strPollingRate = m_Profile.GetValue(s_csDriverID, "PollingRate")
        If strPollingRate = "" Then strPollingRate = "Normal"
        cmbPollingRate.Text = strPollingRate
        strSettleTime = m_Profile.GetValue(s_csDriverID, "SettleTime")
        If strSettleTime = "" Then strSettleTime = "10"
        cmbSettleTime.Text = strSettleTime

        strAutoUnPark = m_Profile.GetValue(s_csDriverID, "AutoUnPark")
        If strAutoUnPark = "" Then strAutoUnPark = "True"
        chkAutoUnPark.Checked = CBool(strAutoUnPark)
        strAutomatedTracking = m_Profile.GetValue(s_csDriverID, "AutomatedTracking")
        If strAutomatedTracking = "" Then strAutomatedTracking = "Do Nothing"
        cmbAutomatedTracking.Text = strAutomatedTracking

    End Sub

    Private Sub btnAdvanced_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnAdvanced.Click
        Dim dc As DialogResult
        Try
            ' If the port is unchanged, the user only confirms. Otherwise the new selection must
            ' be written to the profile before any connection is made.
            If lbPort.Text = strStoredPort Then
                dc = MessageBox.Show("Make sure that the Pulsar Controller is Switched On and Connected to the Computer. Continue Yes/No ?" & vbNewLine & vbNewLine & "It will take a few seconds to connect so please be patient...", "Pulsar Advanced Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            Else
                dc = MessageBox.Show("I'm currently using COM Port " & strStoredPort & ". Pulsar has detected that you have selected a new Com Port. Save the new settings first." & vbNewLine & vbNewLine & "Yes/No ?" & vbNewLine & vbNewLine & "It will take a few seconds to connect so please be patient...", "Pulsar Advanced Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                If dc = System.Windows.Forms.DialogResult.No Then
                    Exit Sub
                Else
                    ' Lets the dismissed message box repaint before the profile is written.
                    Application.DoEvents()
                    sbSaveOK()
                    dc = MessageBox.Show("Make sure that the Pulsar Controller is Switched On and Connected to the Computer. Continue Yes/No ?" & vbNewLine & vbNewLine & "It will take a few seconds to connect so please be patient...", "Pulsar Advanced Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
                End If

            End If
            ' A No at any prompt leaves before a Telescope is created. The Finally block still
            ' runs, but because dc is not Yes it does not touch clsD.
            If dc = System.Windows.Forms.DialogResult.No Then Exit Sub
            Application.DoEvents()
            ' The setup form stays disabled while connecting and while FormAdvanced is open.
            ' Finally re-enables it on every path.
            Me.Enabled = False
            clsD = New Telescope()
            Using formObj As New FormAdvanced()
                Cursor.Current = Cursors.AppStarting
                Application.DoEvents()
                ' The connection is opened before FormAdvanced is shown, and the busy cursor
                ' covers the wait.
                clsD.Connected = True
                formObj.ShowDialog()
                Application.DoEvents()
            End Using

        Catch ex As Exception
            ' After the error message, Finally still runs and disconnects clsD when the user had
            ' answered Yes.
            Cursor.Current = Cursors.Arrow
            MessageBox.Show("Unexpected Error : " & ex.Message)
            Exit Sub
        Finally
            Me.Enabled = True
            Cursor.Current = Cursors.Arrow
            ' The Telescope is created only after a Yes, so only that path disconnects it and
            ' clears the reference.
            If dc = Windows.Forms.DialogResult.Yes Then
                clsD.Connected = False
                clsD = Nothing
            End If
        End Try

    End Sub

End Class
