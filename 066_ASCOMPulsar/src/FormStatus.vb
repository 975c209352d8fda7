' Shows a status window for a Pulsar telescope controller and drives it through the Telescope
' object handed to the constructor. While the shared flag m_bParked is false, a timer polls the
' driver for PEC position, sidereal time, display text and Az/Alt; while it is true, those
' controls are disabled. Buttons send park, unpark, tracking and menu commands straight to the
' driver, switch between three form layouts, or set shared values. Polling errors collect in
' lstError, which can be cleared or copied to the clipboard.
Imports System
Imports System.Runtime.InteropServices
Imports ASCOM.Utilities
Imports ASCOM.Helper
Imports System.Threading
Imports System.Text
Imports System.Linq

Public Class FormStatus

    'private form-level objects
    Private cTelescope As Telescope

    Private Sub FormStatus_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'size the listview columns so they all show with the form sized as required
        Application.EnableVisualStyles()
        Me.lstError.View = View.Details
        Me.lstError.HideSelection = False
        Me.lstError.FullRowSelect = True
        With lstError
            ' The list has a single 400-pixel column, so each error row shows as one text line.
            .Columns.Add("Error", 400, HorizontalAlignment.Left)
        End With

        ' The title only reports the shared blnKeepStatusOpen flag as it stands when the form
        ' loads; a later change to it is not shown.
        If (blnKeepStatusOpen = True) Then
            Me.Text = "Pulsar Controller - Keep Open"
        Else
            Me.Text = "Pulsar Controller"
        End If
    End Sub


    ''' <summary>
    ''' The three layout buttons differ only in size and in which of pnlSlewing and gbDetails are
    ''' visible; pnlCommands stays visible in every layout.
    ''' </summary>
    Private Sub btnShowAll_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowAll.Click
        'Show all sections and make the screen as large as required
        Me.Width = 926
        Me.Height = 703
        pnlCommands.Visible = True
        pnlSlewing.Visible = True
        gbDetails.Visible = True
    End Sub

    Private Sub btnShowCommandDataOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnShowCommandDataOnly.Click
        'Show Command Data only and shrink screen as far as possible
        Me.Width = 445
        Me.Height = 354
        pnlCommands.Visible = True
        pnlSlewing.Visible = False
        gbDetails.Visible = False

    End Sub

    Private Sub btnSlewingDataOnly_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSlewingDataOnly.Click
        'Show Command and slewing data with as little screen as possible
        Me.Width = 445
        Me.Height = 483
        pnlCommands.Visible = True
        pnlSlewing.Visible = True
        gbDetails.Visible = False

    End Sub
    ''' <summary>
    ''' Every handler calls the driver stored here, so the form must be built with a live Telescope
    ''' instance.
    ''' </summary>
    Public Sub New(ByVal cdriver As Telescope)
        MyBase.New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.cTelescope = cdriver

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Try
            ' Setting the checkbox state on every tick fires chkStartTimer_CheckedChanged only
            ' when the state actually changes.
            If m_bParked = False Then
                chkStartTimer.Checked = True
                chkStartTimer.Enabled = True
                chkShowAzAlt.Enabled = True
                chkPECPos.Enabled = True

                ' Enabled was set True just above, so in practice only Checked decides whether the
                ' driver is queried with "YPG".
                If chkPECPos.Checked And chkPECPos.Enabled = True Then
                    lblPECPos.Text = "PEC Pos : " & cTelescope.CommandString("YPG", False)
                Else
                    lblPECPos.Text = "PEC Pos : 0"
                End If

                If m_bPECRecording = True Then
                    lblLST.Text = "LST : PEC Recording .."
                    lblPulsarDisplay.Text = "PEC Recording .."
                Else
                    ' HoursToHMS with ":" separators and zero decimals turns, for example, 5.5
                    ' hours into "05:30:00".
                    lblLST.Text = "LST : " & m_Util.HoursToHMS(cTelescope.SiderealTime, ":", ":", "", 0)

                    strPulsarDisplay = cTelescope.Display
                    lblPulsarDisplay.Text = "Pulsar Display : " & strPulsarDisplay
                    If chkShowAzAlt.Enabled = True And chkShowAzAlt.Checked = True Then
                        ' FormatNumber keeps two decimals, so an azimuth of 123.456 is shown as
                        ' "123.46".
                        lblAZCommand.Text = "Az : " & FormatNumber(cTelescope.Azimuth, 2)
                        lblALTCommand.Text = "Alt : " & FormatNumber(cTelescope.Altitude, 2)
                    Else
                        lblAZCommand.Text = "Az : "
                        lblALTCommand.Text = "Alt : "
                    End If
                End If

            Else
                ' Unchecking here raises CheckedChanged, but its parked branch only clears Checked
                ' again and leaves Timer1 running, so later ticks can re-enable the controls once
                ' m_bParked turns false.
                chkStartTimer.Checked = False
                chkStartTimer.Enabled = False
                chkShowAzAlt.Enabled = False
                chkPECPos.Checked = False
                chkPECPos.Enabled = False

            End If
        Catch ex As Exception
            ' The catch covers the whole tick, so one failing driver call skips the rest of that
            ' update and logs a row instead of stopping the timer.
            lstError.Items.Add("Error : " & ex.Message & " Timer1_Tick")
        End Try

    End Sub


    ''' <summary>
    ''' When not parked, this handler alone starts or stops polling; when parked, it refuses a check
    ''' by clearing it again.
    ''' </summary>
    Private Sub chkStartTimer_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkStartTimer.CheckedChanged
        'toggle the timer on or off
        If m_bParked = False Then
            If chkStartTimer.Checked = True Then
                Timer1.Enabled = True
                chkShowAzAlt.Enabled = True

            Else
                Timer1.Enabled = False
                chkShowAzAlt.Enabled = False
                lblPulsarDisplay.Text = ""
            End If
        Else
            chkStartTimer.Checked = False
        End If

    End Sub

    Private Sub btnMoveUpOneLevel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnMoveUpOneLevel.Click
        'Send the scope back up a menu level
        cTelescope.CommandBlind("YSd" & Chr(27), False)

    End Sub

    ''' <summary>
    ''' Despite the button's name, it toggles tracking in both directions, reading the current state
    ''' from the driver first.
    ''' </summary>
    Private Sub btnTrackingOff_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTrackingOff.Click
        'Send the tracking state to the oposite state
        If cTelescope.Tracking = True Then
            cTelescope.SetTracking(False, "btnTrackingOff")
        Else
            cTelescope.SetTracking(True, "btnTrackingOff")
        End If

    End Sub

    Private Sub btnPark_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPark.Click
        'send the telescope the to be parked
        If m_bParked = False Then
            cTelescope.Park()
        Else
            MessageBox.Show("Status Already Parked ..", "Pulsar", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub btnUnPark_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUnPark.Click
        'Send telescope to unpark
        MessageBox.Show("Parked = " & m_bParked & " IsMountParked = " & cTelescope.IsMountParked)

        ' Either the shared flag or the mount's own report is enough to send Unpark, so the two
        ' need not agree.
        If (m_bParked = True) Or (cTelescope.IsMountParked = True) Then
            cTelescope.Unpark()
        Else
            MessageBox.Show("Status Not Parked ..", "Pulsar", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDummyTimeOut.Click
        blnCreateDummyTimeOut = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        lstError.Items.Clear()
    End Sub

    Private Sub Button2_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' The NumericUpDown value is converted implicitly when stored in the shared m_WaitMilli.
        m_WaitMilli = NumericUpDown1.Value

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ListBox1.Items.Clear()

    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Dim cString As StringBuilder = New StringBuilder
        Dim i As Integer

        Try
            ' Each row's text is followed by CRLF, so three errors give three lines with a
            ' trailing line break.
            For i = 0 To lstError.Items.Count - 1
                cString.Append(lstError.Items(i).Text)
                cString.Append(vbCrLf)
            Next

            ' An empty error list gives a zero-length builder, so the clipboard is left untouched
            ' and a warning is shown instead.
            If cString.Length > 0 Then
                'Clear clipboard
                System.Windows.Forms.Clipboard.Clear()
                System.Windows.Forms.Clipboard.SetText(cString.ToString)
                MessageBox.Show("Data copied to your clipboard. Please paste this data in NotePad", "Pulsar", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show("There is no data to copy ..", "Pulsar", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If

        Catch ex As Exception
            MessageBox.Show("Unexpected Error " & ex.Message, "Pulsar", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

End Class
