' Partial class for the setup dialog holding its button and control handlers, which keep
' module-level settings and serial connection flags in step with the form. Connect toggles each
' driver link through modSerial.Connected, then reads the real state back into bolFocuserConnect,
' bolTelescopeConnect and bolAllDriverConnect. Cancel and Set both return the links to
' bolFocuserPrefixConnect and bolTelescopePrefixConnect before closing; Cancel first reloads the
' Setup values from ctrSetup, while Set saves the form. Most handlers end by calling EnabledForms,
' which recomputes which controls are usable from those shared flags.
Partial Public Class SetupDialogForm
    Inherits System.Windows.Forms.Form

    Private Sub btnCancel_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnCancel.Click
        ' Overwrites every Setup value with the one held in ctrSetup, so edits made in the dialog
        ' are dropped.
        SetupComPort = ctrSetup.ComPort
        SetupFocuserHandBox = ctrSetup.FocuserHandBox
        SetupSelectFocuserType = ctrSetup.SelectFocuserType
        SetupSelectControllerType = ctrSetup.SelectControllerType
        SetupUserFirmware = ctrSetup.UserFirmware
        SetupUserHardware = ctrSetup.UserHardware
        SetupUserLXFormat = ctrSetup.UserLXFormat
        ' Connected old ?
        modSerial.Connected(DriverType.Focuser) = bolFocuserPrefixConnect
        modSerial.Connected(DriverType.Telescope) = bolTelescopePrefixConnect
        DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

    Private Sub btnConnect_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnConnect.Click
        ' Settings are saved before connecting, so the flags below see the current
        ' SetupFocuserHandBox.
        SaveFormCom()
        ' Connect sequential
        modSerial.Connected(DriverType.Focuser) = ((bolFocuserConnect = False) And (ASCOMSetupDriverActive = DriverType.Focuser Or SetupFocuserHandBox))
        modSerial.Connected(DriverType.Telescope) = ((bolTelescopeConnect = False) And (ASCOMSetupDriverActive = DriverType.Telescope))
        ' The flags are read back from modSerial rather than taken from the request, so a failed
        ' connect leaves them False.
        bolFocuserConnect = modSerial.Connected(DriverType.Focuser)
        bolTelescopeConnect = modSerial.Connected(DriverType.Telescope)
        bolAllDriverConnect = (bolFocuserConnect Or bolTelescopeConnect)
        If bolAllDriverConnect Then
            btnConnect.Text = "Disconnect"
            ' The reply to this command is shown in Label1 as a check that the link answers.
            Label1.Text = TelescopeCommandString("#:GD#")
        Else
            btnConnect.Text = "Connect"
        End If
        LoadForms()
        EnabledForms()
    End Sub

    Private Sub btnRelaise1_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnRelaise1.Click
        Dim strRelaisenBelegung As String
        ' RoboFocuserRelaise holds one character per relay, "1" or "2". Each relay button flips
        ' its own position and keeps the others. For example, "1212" becomes "2212" here.
        strRelaisenBelegung = RoboFocuserRelaise
        If Mid(strRelaisenBelegung, 1, 1) = "2" Then
            strRelaisenBelegung = "1" & Mid(strRelaisenBelegung, 2, 3)
        Else
            strRelaisenBelegung = "2" & Mid(strRelaisenBelegung, 2, 3)
        End If
        RoboFocuserRelaise = strRelaisenBelegung
        LoadFormRoboRelaise()
    End Sub

    Private Sub btnRelaise2_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnRelaise2.Click
        Dim strRelaisenBelegung As String
        strRelaisenBelegung = RoboFocuserRelaise
        ' Same toggle for the second character: "1212" becomes "1112".
        If Mid(strRelaisenBelegung, 2, 1) = "2" Then
            strRelaisenBelegung = Mid(strRelaisenBelegung, 1, 1) & "1" & Mid(strRelaisenBelegung, 3, 2)
        Else
            strRelaisenBelegung = Mid(strRelaisenBelegung, 1, 1) & "2" & Mid(strRelaisenBelegung, 3, 2)
        End If
        RoboFocuserRelaise = strRelaisenBelegung
        LoadFormRoboRelaise()
    End Sub

    Private Sub btnRelaise3_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnRelaise3.Click
        Dim strRelaisenBelegung As String
        strRelaisenBelegung = RoboFocuserRelaise
        ' Same toggle for the third character: "1212" becomes "1222".
        If Mid(strRelaisenBelegung, 3, 1) = "2" Then
            strRelaisenBelegung = Mid(strRelaisenBelegung, 1, 2) & "1" & Mid(strRelaisenBelegung, 4, 1)
        Else
            strRelaisenBelegung = Mid(strRelaisenBelegung, 1, 2) & "2" & Mid(strRelaisenBelegung, 4, 1)
        End If
        RoboFocuserRelaise = strRelaisenBelegung
        LoadFormRoboRelaise()
    End Sub

    Private Sub btnRelaise4_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnRelaise4.Click
        Dim strRelaisenBelegung As String
        strRelaisenBelegung = RoboFocuserRelaise
        ' Same toggle for the fourth character: "1212" becomes "1211".
        If Mid(strRelaisenBelegung, 4, 1) = "2" Then
            strRelaisenBelegung = Mid(strRelaisenBelegung, 1, 3) & "1"
        Else
            strRelaisenBelegung = Mid(strRelaisenBelegung, 1, 3) & "2"
        End If
        RoboFocuserRelaise = strRelaisenBelegung
        LoadFormRoboRelaise()
    End Sub

    Private Sub btnSet_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSet.Click
        SaveForms()
        ' Sent without waiting for a reply, after the settings are saved.
        TelescopeCommandBlind("#>-9595Y")
        ' The links go back to the same states Cancel restores, so only the saved settings differ
        ' between the two buttons.
        modSerial.Connected(DriverType.Focuser) = bolFocuserPrefixConnect
        modSerial.Connected(DriverType.Telescope) = bolTelescopePrefixConnect
        DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub btnTimeSet_Click(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles btnTimeSet.Click
        Dim dtmDate As Date
        ' The first click starts editing the date and time; the second click applies them. While
        ' bolTimeSet is True, EnabledFormCom locks the type radios.
        bolTimeSet = Not bolTimeSet
        If bolTimeSet = False Then
            ' Date and time are joined as text and parsed back with CDate, so the round trip
            ' relies on the current culture's date format.
            dtmDate = CDate(CStr(DateSerial(nudYearDate.Value, nudMonthDate.Value, nudDayDate.Value)) & " " & CStr(TimeSerial(nudHourTime.Value, nudMinTime.Value, nudSecTime.Value)))
            ' Only the offset from the PC clock is stored, not the entered time itself.
            dblDateLocalSetup = TimeToDifferenz(My.Computer.Clock.LocalTime, dtmDate)
        End If
        EnabledForms()
    End Sub

    Private Sub cbxAtHome_CheckedChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxAtHome.CheckedChanged
        ' Status check boxes are display-only. A user click is undone by writing the real value
        ' back. The second CheckedChanged then finds no change, so it does not loop.
        cbxAtHome.Checked = ctrStatus.AtHome
    End Sub

    Private Sub cbxAtPark_CheckedChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxAtPark.CheckedChanged
        cbxAtPark.Checked = ctrStatus.AtPark
    End Sub

    Private Sub cbxConnected_CheckedChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxConnected.CheckedChanged
        ' Shows whether either driver is connected, from the flag set in btnConnect_Click.
        cbxConnected.Checked = bolAllDriverConnect
    End Sub

    Private Sub cbxFocuserHandBox_CheckedChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxFocuserHandBox.CheckedChanged
        ' When only the telescope driver is in use and ASCOMFocuserON is 0, the focuser is linked
        ' through the telescope connection. It links only while the telescope is connected and the
        ' box is checked, then the real focuser state is read back.
        If ASCOMSetupDriverActive = DriverType.Telescope And ASCOMFocuserON = 0 Then
            modFocuserFunction.Link = (bolTelescopeConnect And cbxFocuserHandBox.Checked)
            bolFocuserConnect = modSerial.Connected(DriverType.Focuser)
        End If
        SetupFocuserHandBox = cbxFocuserHandBox.Checked
        EnabledForms()
        LoadFormFocuser()
        LoadFormRoboFocuser()
        ShowFocuserHandbox(SetupFocuserHandBox)
    End Sub

    Private Sub cbxIsMoving_CheckedChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxIsMoving.CheckedChanged
        cbxIsMoving.Checked = ctrActiveFocuser.IsMove
    End Sub

    Private Sub cbxRate16x_SelectedIndexChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxRate16x.SelectedIndexChanged
        ' CalcArcSec turns the chosen rate text into the label's display. The other rate lists
        ' below do the same.
        labRate16x.Text = CalcArcSec(CStr(cbxRate16x.SelectedItem))
    End Sub

    Private Sub cbxRate2x_SelectedIndexChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxRate2x.SelectedIndexChanged
        labRate2x.Text = CalcArcSec(CStr(cbxRate2x.SelectedItem))
    End Sub

    Private Sub cbxRate8x_SelectedIndexChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxRate8x.SelectedIndexChanged
        labRate8x.Text = CalcArcSec(CStr(cbxRate8x.SelectedItem))
    End Sub

    Private Sub cbxRateGoto_SelectedIndexChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxRateGoto.SelectedIndexChanged
        labRateGoto.Text = CalcArcSec(CStr(cbxRateGoto.SelectedItem))
    End Sub

    Private Sub cbxRateBacklash_SelectedIndexChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxRateBacklash.SelectedIndexChanged
        labRateBacklash.Text = CalcArcSec(CStr(cbxRateBacklash.SelectedItem))
    End Sub

    Private Sub cbxSlewing_CheckedChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxSlewing.CheckedChanged
        cbxSlewing.Checked = ctrStatus.Slewing
    End Sub

    Private Sub cbxSync_CheckedChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxSync.CheckedChanged
        cbxSync.Checked = ctrStatus.Sync
    End Sub

    Private Sub cbxTracking_CheckedChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxTracking.CheckedChanged
        cbxTracking.Checked = bolTracking
    End Sub

    Private Sub cbxUserFirmware_CheckedChanged(ByVal Sender As System.Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxUserFirmware.CheckedChanged
        ' In user mode without user firmware, both types are allowed again and the previous robo
        ' choice is restored from bolOldRoboType.
        If cbxUserFirmware.Checked = False And rtnUser.Checked = True Then
            rtnRoboType.Checked = bolOldRoboType
            rtnFocuserType.Enabled = True
            rtnRoboType.Enabled = True
        Else
            ' The choice is remembered only while the radio is enabled, so a forced state is never
            ' saved as the user's choice. Otherwise the focuser type is forced and the robo type
            ' disabled.
            If rtnRoboType.Enabled = True Then bolOldRoboType = rtnRoboType.Checked
            rtnFocuserType.Enabled = True
            rtnFocuserType.Checked = True
            rtnRoboType.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' The order matters only in that EnabledFormCom reads cbxSlewing and cbxIsMoving, whose values
    ''' come from the status handlers.
    ''' </summary>
    Private Sub EnabledForms()
        EnabledFormCom()
        EnabledFormFocuser()
        EnabledFormLocation()
        EnabledFormMountGear()
        EnabledFormRates()
        EnabledFormRoboRelaise()
        EnabledFormRoboFocuser()
        EnabledFormStatus()
        EnabledFormTelescope()
        EnabledFunctionButton()
    End Sub

    Private Sub EnabledFormCom()
        cbxFocuserHandBox.Enabled = True
        ' While any driver is connected, the connection type, user options and port are locked so
        ' they cannot change under an open link.
        If bolAllDriverConnect Then
            rtnUniversal.Enabled = False
            rtnPhoto.Enabled = False
            rtnUser.Enabled = False
            cbxUserHardware.Enabled = False
            cbxUserFirmware.Enabled = False
            cbxUserLXFormat.Enabled = False
            cbxComPort.Enabled = False
        Else
            rtnUniversal.Enabled = True
            rtnPhoto.Enabled = True
            rtnUser.Enabled = True
            cbxUserHardware.Enabled = rtnUser.Checked
            cbxUserFirmware.Enabled = rtnUser.Checked
            cbxUserLXFormat.Enabled = rtnUser.Checked
            ' The port stays locked while either prefix-connect flag is set, since those links are
            ' restored on close.
            cbxComPort.Enabled = (bolFocuserPrefixConnect = False And bolTelescopePrefixConnect = False)
        End If
        If bolFocuserConnect = True Then
            rtnFocuserType.Enabled = False
            rtnRoboType.Enabled = False
        Else
            ' The focuser radio is usable only when no time edit is pending and neither the mount
            ' nor the focuser is moving. The robo radio also needs photo mode, or user mode
            ' without user firmware, which matches cbxUserFirmware_CheckedChanged.
            rtnFocuserType.Enabled = (bolTimeSet = False And cbxSlewing.Checked = False And cbxIsMoving.Checked = False)
            rtnRoboType.Enabled = (rtnPhoto.Checked = True Or (rtnUser.Checked = True And cbxUserFirmware.Checked = False)) And (bolTimeSet = False And cbxSlewing.Checked = False And cbxIsMoving.Checked = False)
        End If
    End Sub

End Class
