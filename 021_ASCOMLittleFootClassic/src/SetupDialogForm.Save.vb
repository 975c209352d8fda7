' Moves setup values between the dialog controls and the driver's shared setup and telescope
' variables, and runs a few telescope actions from buttons. On load it fills the port and
' hemisphere lists. If either driver was already connected, it connects both, records the
' connection flags, and then calls the load and enable routines. LoadFormTime starts a one-second
' ticker that redraws the date fields from an offset against the PC clock. SaveForms writes each
' tab back in a fixed order. Apart from the port and controller settings, the save routines act
' only when their driver is connected and was not already connected when the dialog opened.
Imports System.Windows.Forms

Partial Public Class SetupDialogForm
    Inherits System.Windows.Forms.Form

    '
    ' Variable used for some processes
    '

    '
    ' Load setup values into dialog
    '
    Private Sub LoadFormTime()
        '
        ' Check, connection, else stop driver
        '
        If bolAllDriverConnect Then
            '
            ' Local date
            '
            Dim dtmLocalDate As Date
            ' Local time is the stored UTC date plus the time-zone hours, taken from the hardware
            ' or the software set according to ASCOMHardware. DateAdd rolls the date as well, so
            ' UTC 23:00 with zone +2 gives 01:00 on the next day.
            If ASCOMHardware Then
                dtmLocalDate = DateAdd(DateInterval.Hour, SetupTimeZoneHardware, TelescopeUTCDateHardware)
            Else
                dtmLocalDate = DateAdd(DateInterval.Hour, SetupTimeZoneSoftware, TelescopeUTCDateSoftware)
            End If
            '
            ' Calculate differnz local time and driver time
            '
            dblDateLocalSetup = TimeToDifferenz(My.Computer.Clock.LocalTime, dtmLocalDate)
            '
            ' Load form
            '
            If ASCOMHardware Then
                ' dblDateLocalSetup, computed just above, is the offset between the PC clock and
                ' the driver's local time. timTicker_Tick passes it with the current PC time to
                ' DifferenzToTime, so the displayed date and time advance with the PC clock.
                nudTimeZone.Value = SetupTimeZoneHardware
            Else
                nudTimeZone.Value = SetupTimeZoneSoftware
            End If
            ' The daylight flag is always read from the software setting, whichever source
            ' ASCOMHardware selects; SaveFormTime writes the same variable.
            cbxDayLightON.Checked = SetupDayLightONSoftware
            '
            ' Start Ticker
            '
            timTicker.Interval = 1000
            ' The ticker fires once per second. When no driver is connected it is stopped instead,
            ' so the date fields keep whatever values they already hold.
            timTicker.Start()
        Else
            '
            ' Stop Ticker
            '
            timTicker.Stop()
        End If
    End Sub

    '
    ' Save setup values to var
    '
    Private Sub SaveForms()
        ' SaveFormCom runs without any connection check. Each of the other routines tests its own
        ' driver flags, so with no driver connected only the port and controller settings are
        ' stored.
        SaveFormCom()
        SaveFormFocuser()
        SaveFormLocation()
        SaveFormRates()
        SaveFormRoboFocuser()
        SaveFormTelescope()
        SaveFormTime()
    End Sub

    '
    ' Save Com setup variables
    '
    Private Sub SaveFormCom()
        ' The list holds COM1 to COM32 at indexes 0 to 31, so index 0 becomes port 1. With nothing
        ' selected, SelectedIndex is -1 and the stored port is 0.
        SetupComPort = cbxComPort.SelectedIndex + 1
        SetupFocuserHandBox = cbxFocuserHandBox.Checked
        SetupSelectFocuserType = rtnFocuserType.Checked
        ' ChangeAbsolute is called on every save, right after the hand-box and focuser-type
        ' choices are stored, whether or not they changed.
        FocuserHandBox.ChangeAbsolute()
        '
        ' Save type of controller
        '
        If rtnUniversal.Checked = True Then SetupSelectControllerType = 1
        ' These are three independent tests. If none of the radio buttons is checked,
        ' SetupSelectControllerType keeps its previous value.
        If rtnPhoto.Checked = True Then SetupSelectControllerType = 2
        If rtnUser.Checked = True Then SetupSelectControllerType = 3
        SetupUserFirmware = cbxUserFirmware.Checked
        SetupUserHardware = cbxUserHardware.Checked
        SetupUserLXFormat = cbxUserLXFormat.Checked
    End Sub

    '
    ' Save Focuser setup to variables
    '
    Private Sub SaveFormFocuser()
        '
        ' Check, connection, else stop driver
        '
        If (bolFocuserConnect = True) And (bolFocuserPrefixConnect = False) Then
            '
            ' Read type focuser absolute
            '
            If ctrFocuser.Absolute <> rtnFocuserAbsolute.Checked Then
                ' Each focuser setting is written only when the dialog value differs from the copy
                ' cached in ctrFocuser, so unchanged settings never reach their property setters.
                FocuserAbsolute = rtnFocuserAbsolute.Checked
                FocuserHandBox.ChangeAbsolute()
            End If
            '
            ' Read type focuser backlash in
            '
            If rtnFocuserBacklashIn.Checked = True Then
                ' The backlash direction is carried by the sign: with "in" checked, a field value
                ' of 25 is stored as -25, otherwise as 25.
                If ctrFocuser.Backlash <> -nudFocuserBacklash.Value Then
                    FocuserBacklash = -nudFocuserBacklash.Value
                End If
            Else
                If ctrFocuser.Backlash <> nudFocuserBacklash.Value Then
                    FocuserBacklash = nudFocuserBacklash.Value
                End If
            End If
            '
            ' Read max step
            '
            If ctrFocuser.MaxStep <> nudFocuserMaxStep.Value Then
                FocuserMaxStep = nudFocuserMaxStep.Value
            End If
            '
            ' Read position
            '
            If ctrFocuser.Position <> nudFocuserPosition.Value Then
                FocuserPosition = nudFocuserPosition.Value
            End If
            '
            ' Speed of 'soft' Move
            '
            If ctrFocuser.StepSpeed <> nudFocuserStepSpeed.Value Then
                FocuserStepSpeed = nudFocuserStepSpeed.Value
            End If
        End If
    End Sub

    '
    ' Save Location setup variables
    '
    Private Sub SaveFormLocation()
        '
        ' Check, connection, else stop driver
        '
        If (bolTelescopeConnect = True) And (bolTelescopePrefixConnect = False) Then
            '
            ' Calculate Latitude als double
            '
            ' The degrees stop at 90, and minutes past 90 degrees are dropped.
            Dim dblLatitude As Double = Math.Min(CInt(nudDegLatitude.Value) + CInt(nudMinLatitude.Value) / 60, 90)
            ' Index 1 of the list is "S", so 48 degrees 30 minutes south becomes -48.5.
            If cbxLatitude.SelectedIndex = 1 Then dblLatitude = -dblLatitude
            '
            ' Calculate Longitude als double
            '
            Dim dblLongitude As Double = CInt(nudDegLongitude.Value) + CInt(nudMinLongitude.Value) / 60
            ' Index 1 is "W", so 10 degrees 15 minutes west becomes -10.25. Unlike latitude,
            ' longitude has no upper limit here.
            If cbxLongitude.SelectedIndex = 1 Then dblLongitude = -dblLongitude
            '
            ' Save Location
            '
            If (ctrLocation.Latitude <> dblLatitude) Or (ctrLocation.Longitude <> dblLongitude) Then
                ' Latitude and longitude are written as a pair whenever either one differs from
                ' ctrLocation. The store is chosen by ASCOMFirmware, while the time routines
                ' choose theirs by ASCOMHardware. Elevation below is written on every save,
                ' without a comparison.
                If ASCOMFirmware Then
                    TelescopeLatitudeHardware = dblLatitude
                    TelescopeLongitudeHardware = dblLongitude
                Else
                    TelescopeLatitudeSoftware = dblLatitude
                    TelescopeLongitudeSoftware = dblLongitude
                End If
            End If
            '
            ' Save elevation
            '
            TelescopeElevation = nudElevation.Value
        End If
    End Sub

    ''' <summary>
    ''' Sends a telescope command only for the rate lists whose selection differs from the index
    ''' cached in ctrRates. The 8x, 16x and goto rates build the command from the selected index,
    ''' and their strings differ only in the digit after "Ss".
    ''' </summary>
    Private Sub SaveFormRates()
        If (bolTelescopeConnect = True) And (bolTelescopePrefixConnect = False) Then
            '
            ' Save rate 2x
            '
            If cbxRate2x.SelectedIndex <> ctrRates.Rate2x Then
                ' Each of the three 2x indexes maps to a fixed command string; any other index
                ' sends nothing.
                Select Case cbxRate2x.SelectedIndex
                    Case 0
                        TelescopeCommandBlind(">G")
                    Case 1
                        TelescopeCommandBlind("<-G")
                    Case 2
                        TelescopeCommandBlind("<G")
                End Select
            End If
            '
            ' Save rate 8x
            '
            If cbxRate8x.SelectedIndex <> ctrRates.Rate8x Then
                ' For example, index 3 builds the command "#3:Ss0#".
                TelescopeCommandBlind("#" & cbxRate8x.SelectedIndex & ":Ss0#")
            End If
            '
            ' Save rate 16x
            '
            If cbxRate16x.SelectedIndex <> ctrRates.Rate16x Then
                TelescopeCommandBlind("#" & cbxRate16x.SelectedIndex & ":Ss1#")
            End If
            '
            ' Save rate goto
            '
            If cbxRateGoto.SelectedIndex <> ctrRates.RateGoto Then
                TelescopeCommandBlind("#" & cbxRateGoto.SelectedIndex & ":Ss2#")
            End If
            '
            ' Save backlash Rate
            '
            If ASCOMFirmware AndAlso cbxRateBacklash.SelectedIndex <> ctrRates.RateBacklash Then
                ' The backlash rate is sent only when ASCOMFirmware is set; otherwise its list is
                ' ignored.
                TelescopeCommandBlind("#" & cbxRateBacklash.SelectedIndex & ":Ss3#")
            End If
        End If
    End Sub

    '
    ' Save RoboFocuser setup variables
    '
    Private Sub SaveFormRoboFocuser()
        '
        ' Check, connection, else stop driver
        '
        If (bolFocuserConnect = True) And (bolFocuserPrefixConnect = False) Then
            '
            ' Read type focuser absolute
            '
            If ctrRoboFocuser.Absolute <> rtnRoboAbsolute.Checked Then
                ' Same compare-then-write pattern as the standard focuser, applied to the values
                ' cached in ctrRoboFocuser.
                RoboFocuserAbsolute = rtnRoboAbsolute.Checked
                FocuserHandBox.ChangeAbsolute()
            End If
            '
            ' Read type focuser backlash in
            '
            If rtnRoboBacklashIn.Checked = True Then
                If ctrRoboFocuser.Backlash <> -nudRoboBacklash.Value Then
                    RoboFocuserBacklash = -nudRoboBacklash.Value
                End If
            Else
                If ctrRoboFocuser.Backlash <> nudRoboBacklash.Value Then
                    RoboFocuserBacklash = nudRoboBacklash.Value
                End If
            End If
            '
            ' Read max step
            '
            If ctrRoboFocuser.MaxStep <> nudRoboMaxStep.Value Then
                ' The current position below is assigned on every save, unlike the other fields,
                ' which are compared first.
                RoboFocuserMaxStep = nudRoboMaxStep.Value
            End If
            '
            ' Read position
            '
            RoboFocuserCurrentPosition = nudRoboPosition.Value
            '
            ' Read speed
            '
            If ctrRoboFocuser.MotorSettings <> Chr(nudRoboDutyCycle.Value) & Chr(nudRoboStepDelay.Value) & Chr(nudRoboStepSize.Value) Then
                ' Each of the three motor numbers becomes one character through Chr. For example,
                ' duty 10, delay 2 and size 1 give Chr(10)&Chr(2)&Chr(1). The stored string has
                ' "000" appended, making six characters.
                RoboFocuserMotorSettings = Chr(nudRoboDutyCycle.Value) & Chr(nudRoboStepDelay.Value) & Chr(nudRoboStepSize.Value) & "000"
            End If
            '
            ' Read Steps in degree
            '
            If ctrRoboFocuser.StepDegrees <> nudRoboStepDegrees.Value Then
                RoboFocuserStepDegrees = nudRoboStepDegrees.Value
            End If
        End If
    End Sub

    '
    ' Save Telescope setup variables
    '
    Private Sub SaveFormTelescope()
        '
        ' Check, connection, else stop driver
        '
        If (bolTelescopeConnect = True) And (bolTelescopePrefixConnect = False) Then
            '
            ' Aligment
            '
            If rtnAltAz.Checked = True Then
                ' The radio buttons are mutually exclusive, so at most one of these three
                ' assignments applies. If none is checked, the mode is left unchanged.
                TelescopeAlignmentMode = ASCOM.Interface.AlignmentModes.algAltAz
            End If
            If rtnPolar.Checked = True Then
                TelescopeAlignmentMode = ASCOM.Interface.AlignmentModes.algPolar
            End If
            If rtnGermanPolar.Checked = True Then
                TelescopeAlignmentMode = ASCOM.Interface.AlignmentModes.algGermanPolar
                If rtnEast.Checked = True Then
                    ' The pier side is set here only for German polar mounts. The rtnEast and
                    ' rtnWest handlers also set it as soon as the selection changes.
                    SideOfPier = ASCOM.Interface.PierSide.pierEast
                Else
                    SideOfPier = ASCOM.Interface.PierSide.pierWest
                End If
            End If
            '
            ' ASCOM Variable
            '
            TelescopeApertureArea = nudArea.Value
            ' Aperture area, focal length and diameter are copied from the numeric fields on every
            ' save, without comparison.
            TelescopeFocalLength = nudFocalLength.Value
            TelescopeApertureDiameter = nudDiameter.Value

        End If
    End Sub

    '
    ' Save Time setup variables
    '
    Private Sub SaveFormTime()
        '
        ' Check, connection, else stop driver
        '
        If (bolTelescopeConnect = True) And (bolTelescopePrefixConnect = False) Then
            '
            ' Read date and time to local date
            '
            Dim dtmTime As Date = DateSerial(nudYearDate.Value, nudMonthDate.Value, nudDayDate.Value) _
                                  & " " _
                                  & TimeSerial(nudHourTime.Value, nudMinTime.Value, nudSecTime.Value)
            '
            ' Convert to UTC
            '
            dtmTime = DateAdd(DateInterval.Hour, -nudTimeZone.Value, dtmTime)
            '
            ' Save
            '
            If ASCOMHardware Then
                ' The stored date is UTC: the date and time fields are taken as local time, and
                ' the time-zone hours are subtracted. For example, 01:30 on the 5th with zone +2
                ' becomes 23:30 on the 4th. The zone is saved with it in the same store.
                TelescopeUTCDateHardware = dtmTime
                SetupTimeZoneHardware = nudTimeZone.Value
            Else
                TelescopeUTCDateSoftware = dtmTime
                SetupTimeZoneSoftware = nudTimeZone.Value
            End If
            ' The daylight flag is written to the software setting regardless of ASCOMHardware.
            SetupDayLightONSoftware = cbxDayLightON.Checked
        End If
    End Sub

    '
    ' Form set visible, load values and update
    '
    Private Sub SetupDialogForm_Load(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles MyBase.Load
        Dim Counter As Integer

        '
        ' Fill com list
        '
        cbxComPort.Items.Clear()
        ' 32 entries, matching SaveFormCom, which turns index+1 into the port number.
        For Counter = 1 To 32
            cbxComPort.Items.Add("COM" & Counter)
        Next
        '
        ' Generate list Latitude and Longitude
        '
        cbxLatitude.Items.Clear()
        ' Index 0 is north or east and index 1 is south or west; SaveFormLocation negates the
        ' value only for index 1.
        cbxLatitude.Items.Add("N")
        cbxLatitude.Items.Add("S")
        cbxLongitude.Items.Clear()
        cbxLongitude.Items.Add("E")
        cbxLongitude.Items.Add("W")
        '
        ' Test state, Stop all driver
        '
        bolFocuserPrefixConnect = Connected(DriverType.Focuser)
        ' The prefix flags record the state before the dialog touches the drivers. If either
        ' driver was connected, both are forced on. The save routines then skip any driver whose
        ' prefix flag is set.
        bolTelescopePrefixConnect = Connected(DriverType.Telescope)
        If bolFocuserPrefixConnect Or bolTelescopePrefixConnect Then
            Connected(DriverType.Focuser) = True
            Connected(DriverType.Telescope) = True
        End If
        bolFocuserConnect = Connected(DriverType.Focuser)
        bolTelescopeConnect = Connected(DriverType.Telescope)
        ' bolAllDriverConnect is true when either driver is connected; LoadFormTime uses it to
        ' start or stop the ticker.
        bolAllDriverConnect = bolFocuserConnect Or bolTelescopeConnect
        '
        ' Load to form
        '
        LoadFormCom()
        ' These load and enable routines run only after every connection flag above has been set.
        LoadForms()
        EnabledForms()
    End Sub

    ''' <summary>
    ''' Opens the web page through the shell. A Win32Exception is shown only when its ErrorCode
    ''' equals the listed value; other Win32Exception codes are ignored silently. Any other
    ''' exception has its message shown.
    ''' </summary>
    Private Sub ShowAscomWebPage(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles PictureBox1.Click, PictureBox1.DoubleClick
        Try
            System.Diagnostics.Process.Start("http://ascom-standards.org/")
        Catch noBrowser As System.ComponentModel.Win32Exception
            If noBrowser.ErrorCode = -2147467259 Then
                MessageBox.Show(noBrowser.Message)
            End If
        Catch other As Exception
            MessageBox.Show(other.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the cached ctrStatus flags into the status check boxes. Tracking rates 0, 1 and 2 get
    ''' a label and set bolTracking; any other value shows "(Disabled)" and clears it.
    ''' </summary>
    Private Sub ShowFormStatus()
        cbxConnected.Checked = bolAllDriverConnect
        cbxSync.Checked = ctrStatus.Sync
        cbxAtHome.Checked = ctrStatus.AtHome
        cbxAtPark.Checked = ctrStatus.AtPark
        cbxSlewing.Checked = ctrStatus.Slewing
        '
        ' Set Tracking
        '
        Select Case ctrStatus.TrackingRate
            Case 0
                labTracking.Text = "(Sidereal)"
                bolTracking = True
            Case 1
                labTracking.Text = "(Solar)"
                bolTracking = True
            Case 2
                labTracking.Text = "(Lunar)"
                bolTracking = True
            Case Else
                labTracking.Text = "(Disabled)"
                bolTracking = False
        End Select
        cbxTracking.Checked = bolTracking
    End Sub

    Private Sub rtnAltAz_CheckedChanged(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles rtnAltAz.CheckedChanged
    End Sub

    Private Sub rtnGermanPolar_CheckedChanged(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles rtnGermanPolar.CheckedChanged
    End Sub

    ''' <summary>
    ''' All three controller handlers set the user check boxes from rtnUser, so whichever radio
    ''' event fires leaves them consistent. Choosing photo restores the remembered robo choice and
    ''' enables both focuser types.
    ''' </summary>
    Private Sub rtnPhoto_CheckedChanged(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles rtnPhoto.CheckedChanged
        cbxUserHardware.Enabled = rtnUser.Checked
        cbxUserFirmware.Enabled = rtnUser.Checked
        cbxUserLXFormat.Enabled = rtnUser.Checked
        If rtnPhoto.Checked = True Then
            rtnRoboType.Checked = bolOldRoboType
            rtnFocuserType.Enabled = True
            rtnRoboType.Enabled = True
        End If
    End Sub

    Private Sub rtnPolar_CheckedChanged(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles rtnPolar.CheckedChanged
    End Sub

    Private Sub rtnUniversal_CheckedChanged(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles rtnUniversal.CheckedChanged
        cbxUserHardware.Enabled = rtnUser.Checked
        cbxUserFirmware.Enabled = rtnUser.Checked
        cbxUserLXFormat.Enabled = rtnUser.Checked
        ' The current robo choice is remembered only while that button is enabled. This keeps the
        ' forced value from a disabled state from overwriting the memory. Then the standard type
        ' is forced and robo is disabled.
        If rtnUniversal.Checked = True Then
            If rtnRoboType.Enabled = True Then
                bolOldRoboType = rtnRoboType.Checked
            End If
            rtnFocuserType.Enabled = True
            rtnFocuserType.Checked = True
            rtnRoboType.Enabled = False
        End If
    End Sub

    Private Sub rtnUser_CheckedChanged(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles rtnUser.CheckedChanged
        cbxUserHardware.Enabled = rtnUser.Checked
        cbxUserFirmware.Enabled = rtnUser.Checked
        cbxUserLXFormat.Enabled = rtnUser.Checked
        If rtnUser.Checked = True Then
            ' A user controller without user firmware behaves like photo; with user firmware it
            ' behaves like universal.
            If cbxUserFirmware.Checked = False Then
                rtnRoboType.Checked = bolOldRoboType
                rtnFocuserType.Enabled = True
                rtnRoboType.Enabled = True
            Else
                If rtnRoboType.Enabled = True Then
                    bolOldRoboType = rtnRoboType.Checked
                End If
                rtnFocuserType.Enabled = True
                rtnFocuserType.Checked = True
                rtnRoboType.Enabled = False
            End If
        End If
    End Sub

    Private Sub timTicker_Tick(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles timTicker.Tick
        ' While bolTimeSet is false, the date and time fields are overwritten every second;
        ' btnPCTimeSet_Click clears the flag.
        If Not bolTimeSet Then
            '
            ' Local date
            '
            Dim dtmLocal As Date
            dtmLocal = DifferenzToTime(My.Computer.Clock.LocalTime, dblDateLocalSetup)
            '
            ' Show Date and Time from driver
            '
            nudHourTime.Value = dtmLocal.Hour
            nudMinTime.Value = dtmLocal.Minute
            nudSecTime.Value = dtmLocal.Second
            nudDayDate.Value = dtmLocal.Day
            nudMonthDate.Value = dtmLocal.Month
            nudYearDate.Value = dtmLocal.Year
        End If
    End Sub

    Private Sub btnPark_Click(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles btnPark.Click
        ' Toggles the parking state based on the cached AtPark flag, then redraws the status boxes
        ' and the buttons.
        If ctrStatus.AtPark = True Then
            Unpark()
        Else
            Park()
        End If
        ShowFormStatus()
        EnabledFunctionButton()
    End Sub

    Private Sub btnSetPark_Click(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles btnSetPark.Click
        SetPark()
    End Sub

    Private Sub btnFindHome_Click(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles btnFindHome.Click
        ' Slewing is marked before the blocking FindHome call so that the status and buttons show
        ' the slew. LoadFormStatus refreshes both once the call returns.
        ctrStatus.Slewing = True
        ShowFormStatus()
        EnabledFunctionButton()
        FindHome()
        LoadFormStatus()
        EnabledFunctionButton()
    End Sub

    Private Sub btnTracking_Click(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles btnTracking.Click
        ' Any slew is flagged for abort first. If tracking is shown as on, it is switched off;
        ' otherwise the rate of the checked radio button is set. If no radio button is checked,
        ' nothing further is done.
        ctrStatus.AbortSlewTelescope = True
        If cbxTracking.Checked = True Then
            Tracking = False
        Else
            If rtnSidereal.Checked = True Then
                TrackingRate = ASCOM.Interface.DriveRates.driveSidereal
            End If
            If rtnSolar.Checked = True Then
                TrackingRate = ASCOM.Interface.DriveRates.driveSolar
            End If
            If rtnLunar.Checked = True Then
                TrackingRate = ASCOM.Interface.DriveRates.driveLunar
            End If
        End If
        LoadFormStatus()
        EnabledFunctionButton()
    End Sub

    Private Sub btnPCTimeSet_Click(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles btnPCTimeSet.Click
        '
        ' Reset time difference
        '
        dblDateLocalSetup = 0
        ' The zone is the whole-hour difference from GMT to local time. For example, GMT 12:00 and
        ' local 14:00 give 2. With the offset set to zero, the ticker shows time based on the PC
        ' clock.
        nudTimeZone.Value = DateDiff(DateInterval.Hour, My.Computer.Clock.GmtTime, My.Computer.Clock.LocalTime)
        bolTimeSet = False
        EnabledForms()
    End Sub

    Private Sub cbxUseLFFormat_CheckedChanged(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxUseLFFormat.CheckedChanged
        ' Stored as soon as the box changes, not through SaveForms.
        SetupLFFormat = cbxUseLFFormat.Checked
    End Sub

    Private Sub rtnEast_CheckedChanged(ByVal Sender As Object, ByVal EventArgs As System.EventArgs) Handles rtnEast.CheckedChanged
        ' Applied as soon as the selection changes, independent of SaveFormTelescope.
        SideOfPier = ASCOM.Interface.PierSide.pierEast
    End Sub

    Private Sub rtnWest_CheckedChanged(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles rtnWest.CheckedChanged
        SideOfPier = ASCOM.Interface.PierSide.pierWest
    End Sub

    Private Sub cbxDayLightON_CheckedChanged(ByVal Sender As Object, ByVal SystemEventArgs As System.EventArgs) Handles cbxDayLightON.CheckedChanged

    End Sub

End Class
