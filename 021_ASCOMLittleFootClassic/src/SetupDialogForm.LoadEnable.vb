Option Strict On
Option Explicit On

Imports System.Math
Imports ASCOM.LittleFootClassic.modGlobal
Imports ASCOM.LittleFootClassic.modProfile
Imports ASCOM.LittleFootClassic.modTelescopeFunction
Imports ASCOM.LittleFootClassic.modFocuserFunction
Imports ASCOM.LittleFootClassic.modSerial
Imports ASCOM.Interface

Partial Public Class SetupDialogForm
    Inherits System.Windows.Forms.Form

#Region "Form"

#Region "Form - Load Function"

    ''' <summary>
    ''' Refreshes every page except the communication page from the shared driver state. This lets
    ''' btnConnect_Click call it after a connect or disconnect without resetting the port and
    ''' controller choices the user has made.
    ''' </summary>
    Private Sub LoadForms()

        Call LoadFormFocuser()
        Call LoadFormLocation()
        Call LoadFormRates()
        Call LoadFormRoboRelaise()
        Call LoadFormRoboFocuser()

        'Call Form Status
        Call LoadFormStatus()

        Call LoadFormTelescope()
        Call LoadFormTime()

    End Sub

    'Load Function to Form COM
    Private Sub LoadFormCom()

        ' The saved Setup values are copied into ctrSetup first, and the controls are then filled
        ' from ctrSetup. btnCancel_Click copies ctrSetup back into the Setup values, so Cancel
        ' keeps what was loaded here.
        ctrSetup.ComPort = SetupComPort
        ctrSetup.FocuserHandBox = SetupFocuserHandBox
        ctrSetup.SelectFocuserType = SetupSelectFocuserType
        ctrSetup.SelectControllerType = SetupSelectControllerType
        ctrSetup.UserFirmware = SetupUserFirmware
        ctrSetup.UserHardware = SetupUserHardware
        ctrSetup.UserLXFormat = SetupUserLXFormat

        ' Port numbers start at 1 and list indexes at 0, so port 3 selects the third entry. A port
        ' of 0 gives index -1, which clears the selection, and a number past the list end raises
        ' ArgumentOutOfRangeException.
        cbxComPort.SelectedIndex = ctrSetup.ComPort - 1
        ' Setting Checked to a new value raises cbxFocuserHandBox_CheckedChanged. That handler can
        ' switch the handbox focuser link, and it reloads the focuser pages.
        cbxFocuserHandBox.Checked = ctrSetup.FocuserHandBox

        ' One Boolean chooses between the two focuser kinds: True checks the plain focuser type
        ' and False the Robo type. bolOldRoboType is set before cbxUserFirmware is loaded below,
        ' because that box's handler either restores rtnRoboType from it or stores the current
        ' choice into it.
        rtnFocuserType.Checked = ctrSetup.SelectFocuserType
        rtnRoboType.Checked = Not ctrSetup.SelectFocuserType
        bolOldRoboType = rtnRoboType.Checked

        ' Controller types 1, 2 and 3 pick Universal, Photo and User, and any other value leaves
        ' the buttons as they were. rtnUser must be set before cbxUserFirmware, since the firmware
        ' handler checks rtnUser to decide whether the Robo type stays available.
        Select Case ctrSetup.SelectControllerType
            Case 1 : rtnUniversal.Checked = True
            Case 2 : rtnPhoto.Checked = True
            Case 3 : rtnUser.Checked = True
        End Select
        cbxUserHardware.Checked = ctrSetup.UserHardware
        ' When this changes the Checked value, cbxUserFirmware_CheckedChanged runs and may force
        ' the plain focuser type and disable the Robo type.
        cbxUserFirmware.Checked = ctrSetup.UserFirmware
        cbxUserLXFormat.Checked = ctrSetup.UserLXFormat

    End Sub

    'Load Function to Form Focuser
    Private Sub LoadFormFocuser()

        ' Live focuser values are shown only when the focuser link was opened inside this dialog
        ' and the plain focuser type is chosen. With no link, or a link that existed before the
        ' dialog opened, placeholder values of 1 are shown.
        If bolFocuserConnect And Not bolFocuserPrefixConnect And rtnFocuserType.Checked Then
            ctrFocuser.Absolute = FocuserAbsolute
            ctrFocuser.Backlash = FocuserBacklash
            ctrFocuser.MaxStep = FocuserMaxStep
            ctrFocuser.Position = FocuserPosition
            ' CByte raises OverflowException for a step speed outside 0 to 255.
            ctrFocuser.StepSpeed = CByte(FocuserStepSpeed)
        Else
            ctrFocuser.Absolute = True
            ctrFocuser.Backlash = 1
            ctrFocuser.MaxStep = 1
            ctrFocuser.Position = 1
            ctrFocuser.StepSpeed = 1
        End If

        ' Setting Value on a NumericUpDown outside its Minimum and Maximum raises
        ' ArgumentOutOfRangeException, so the ranges of these boxes must cover the values loaded
        ' above.
        rtnFocuserAbsolute.Checked = ctrFocuser.Absolute
        rtnFocuserRelative.Checked = Not ctrFocuser.Absolute
        nudFocuserPosition.Value = CDec(ctrFocuser.Position)
        nudFocuserMaxStep.Value = CDec(ctrFocuser.MaxStep)
        nudFocuserStepSpeed.Value = CDec(ctrFocuser.StepSpeed)

        ' The sign of the backlash carries its direction. A backlash of -20 shows 20 with In
        ' checked, while 20 or 0 shows the value with Out checked.
        If ctrFocuser.Backlash < 0 Then
            nudFocuserBacklash.Value = CDec(-ctrFocuser.Backlash)
            rtnFocuserBacklashIn.Checked = True
        Else
            nudFocuserBacklash.Value = CDec(ctrFocuser.Backlash)
            rtnFocuserBacklashOut.Checked = True
        End If

    End Sub

    'Load Function to Form Location
    Private Sub LoadFormLocation()

        ' As with the focuser, real coordinates appear only for a telescope link opened in this
        ' dialog. ASCOMFirmware chooses between the coordinates kept by the hardware and those
        ' kept by the software.
        If bolTelescopeConnect And Not bolTelescopePrefixConnect Then
            If ASCOMFirmware Then
                ctrLocation.Latitude = TelescopeLatitudeHardware
                ctrLocation.Longitude = TelescopeLongitudeHardware
            Else
                ctrLocation.Latitude = TelescopeLatitudeSoftware
                ctrLocation.Longitude = TelescopeLongitudeSoftware
            End If

            'Latitude
            Dim dblValue As Double = ctrLocation.Latitude
            ' A negative value selects hemisphere entry 1 and is then used as a magnitude, so
            ' -33.5 shows as 33 degrees 30 minutes with entry 1.
            If dblValue < 0 Then
                cbxLatitude.SelectedIndex = 1
                dblValue = -dblValue
            Else
                cbxLatitude.SelectedIndex = 0
            End If
            ' Degrees, minutes and seconds are each truncated, and the seconds only round the
            ' minute up when above 30. For 48.51, 0.51 degree is 30.6 minutes, so the minutes
            ' truncate to 30 and the remaining 0.6 minute, about 36 seconds, raises them to 31.
            ' Exactly 30 seconds does not round up.
            Dim intDeg As Integer = CInt(Int(dblValue))
            Dim intMin As Integer = CInt(Int((dblValue - intDeg) * 60))
            Dim intSec As Integer = CInt(Int(((dblValue - intDeg) * 60 - intMin) * 60))
            If intSec > 30 Then
                intMin = intMin + 1
            End If
            ' Rounding can reach 60 minutes. For 10.9999 the steps give 10 degrees, 59 minutes and
            ' 59 seconds, so the minute becomes 60 and is carried into 11 degrees 0 minutes.
            If intMin > 59 Then
                intMin = 0
                intDeg = intDeg + 1
            End If
            ' Only degrees and minutes are written, with the seconds folded into the minute; the
            ' seconds boxes are not filled in this branch.
            nudDegLatitude.Value = intDeg
            nudMinLatitude.Value = intMin

            'Longitude
            dblValue = ctrLocation.Longitude
            If dblValue < 0 Then
                cbxLongitude.SelectedIndex = 1
                dblValue = -dblValue
            Else
                cbxLongitude.SelectedIndex = 0
            End If
            intDeg = CInt(Int(dblValue))
            intMin = CInt(Int((dblValue - intDeg) * 60))
            intSec = CInt(Int(((dblValue - intDeg) * 60 - intMin) * 60))
            If intSec > 30 Then
                intMin = intMin + 1
            End If
            If intMin > 59 Then
                intMin = 0
                intDeg = intDeg + 1
            End If
            nudDegLongitude.Value = intDeg
            nudMinLongitude.Value = intMin

            nudElevation.Value = CDec(TelescopeElevation)
        Else
            ' Without a link opened here, both coordinates and their hemispheres are zeroed, while
            ' the elevation keeps its last value.
            cbxLatitude.SelectedIndex = 0
            nudDegLatitude.Value = 0
            nudMinLatitude.Value = 0
            nudSecLatitude.Value = 0

            cbxLongitude.SelectedIndex = 0
            nudDegLongitude.Value = 0
            nudMinLongitude.Value = 0
            nudSecLongitude.Value = 0
        End If

    End Sub

    'Load Function to Form Rates
    Private Sub LoadFormRates()

        ' The rate lists are rebuilt only for a telescope link opened in this dialog; otherwise
        ' they keep their previous items. GetControllerRates is called first because ctrRates is
        ' read at the end of this block.
        If bolTelescopeConnect And Not bolTelescopePrefixConnect Then
            Call GetControllerRates()

            ' Clearing first keeps repeated loads, such as a second Connect, from adding the items
            ' twice.
            cbxRate2x.Items.Clear()
            cbxRate8x.Items.Clear()
            cbxRate16x.Items.Clear()
            cbxRateGoto.Items.Clear()
            cbxRateBacklash.Items.Clear()

            ' Each item's text is what the SelectedIndexChanged handlers hand to CalcArcSec for
            ' the label beside the list.
            cbxRate2x.Items.Add("0,3 x")
            cbxRate2x.Items.Add("0,67 x")
            cbxRate2x.Items.Add("1 x")

            Dim intIndex As Integer
            ' With ASCOMFirmware the 8x list has 17 speeds, from 4 x to 640 x; without it the list
            ' has 11, from 4 x to 100 x.
            If ASCOMFirmware Then
                cbxRate8x.Items.Add("4 x")
                cbxRate8x.Items.Add("8 x")
                cbxRate8x.Items.Add("16 x")
                cbxRate8x.Items.Add("25 x")
                cbxRate8x.Items.Add("32 x")
                cbxRate8x.Items.Add("40 x")
                cbxRate8x.Items.Add("50 x")
                cbxRate8x.Items.Add("65 x")
                cbxRate8x.Items.Add("80 x")
                cbxRate8x.Items.Add("100 x")
                cbxRate8x.Items.Add("130 x")
                cbxRate8x.Items.Add("160 x")
                cbxRate8x.Items.Add("200 x")
                cbxRate8x.Items.Add("250 x")
                cbxRate8x.Items.Add("320 x")
                cbxRate8x.Items.Add("420 x")
                cbxRate8x.Items.Add("640 x")
                ' Each 8x item is selected in turn and copied into the 16x and Goto lists, so
                ' those lists get the same speeds. The first six, 4 x to 50 x, also go to the
                ' Backlash list. Each selection raises cbxRate8x_SelectedIndexChanged, and the
                ' real 8x choice is set after the loop.
                For intIndex = 0 To 16
                    cbxRate8x.SelectedIndex = intIndex
                    cbxRate16x.Items.Add(cbxRate8x.SelectedItem)
                    cbxRateGoto.Items.Add(cbxRate8x.SelectedItem)
                    If intIndex < 6 Then
                        cbxRateBacklash.Items.Add(cbxRate8x.SelectedItem)
                    End If
                Next
                ' The Backlash list is filled only with ASCOMFirmware, so only then is its stored
                ' index applied. EnabledFormRates keeps the list disabled otherwise.
                cbxRateBacklash.SelectedIndex = CInt(ctrRates.RateBacklash)
            Else
                cbxRate8x.Items.Add("4 x")
                cbxRate8x.Items.Add("8 x")
                cbxRate8x.Items.Add("16 x")
                cbxRate8x.Items.Add("20 x")
                cbxRate8x.Items.Add("25 x")
                cbxRate8x.Items.Add("28 x")
                cbxRate8x.Items.Add("33 x")
                cbxRate8x.Items.Add("40 x")
                cbxRate8x.Items.Add("50 x")
                cbxRate8x.Items.Add("66 x")
                cbxRate8x.Items.Add("100 x")
                For intIndex = 0 To 10
                    cbxRate8x.SelectedIndex = intIndex
                    cbxRate16x.Items.Add(cbxRate8x.SelectedItem)
                    cbxRateGoto.Items.Add(cbxRate8x.SelectedItem)
                Next
            End If

            ' The stored rates are list positions, not speeds, so a Rate2x of 2 selects "1 x".
            ' Each assignment updates the label beside its list through the list's handler, and an
            ' index past the list end raises ArgumentOutOfRangeException.
            cbxRate2x.SelectedIndex = CInt(ctrRates.Rate2x)
            cbxRate8x.SelectedIndex = CInt(ctrRates.Rate8x)
            cbxRate16x.SelectedIndex = CInt(ctrRates.Rate16x)
            cbxRateGoto.SelectedIndex = CInt(ctrRates.RateGoto)

            ' Rates 1, 2 and 3 check Sidereal, Solar and Lunar, and any other value leaves the
            ' buttons as they were.
            Select Case SetupTrackingRate
                Case 1 : rtnSidereal.Checked = True
                Case 2 : rtnSolar.Checked = True
                Case 3 : rtnLunar.Checked = True
            End Select
        End If

    End Sub

    'Load Function to Form Robo Relaise
    Private Sub LoadFormRoboRelaise()

        ' A relay state is four characters, one per relay. A "2" shows as ON and any other
        ' character as OFF, which matches the flipping done by the btnRelaise handlers. Without
        ' ASCOMFirmware or without a link, "1111" shows all four relays as OFF.
        Dim strRelaise As String = "1111"
        If ASCOMFirmware And bolAllDriverConnect Then
            strRelaise = RoboFocuserRelaise
        End If

        ' Mid past the string's end returns an empty string, so a shorter state shows the missing
        ' relays as OFF.
        If Mid(strRelaise, 1, 1) = "2" Then btnRelaise1.Text = "Rel 1 ON" Else btnRelaise1.Text = "Rel 1 OFF"
        If Mid(strRelaise, 2, 1) = "2" Then btnRelaise2.Text = "Rel 2 ON" Else btnRelaise2.Text = "Rel 2 OFF"
        If Mid(strRelaise, 3, 1) = "2" Then btnRelaise3.Text = "Rel 3 ON" Else btnRelaise3.Text = "Rel 3 OFF"
        If Mid(strRelaise, 4, 1) = "2" Then btnRelaise4.Text = "Rel 4 ON" Else btnRelaise4.Text = "Rel 4 OFF"

    End Sub

    'Load Function to Form Robo Focuser
    Private Sub LoadFormRoboFocuser()

        ' Same rule as LoadFormFocuser, but with the Robo type chosen.
        If bolFocuserConnect And Not bolFocuserPrefixConnect And rtnRoboType.Checked Then
            ctrRoboFocuser.Absolute = RoboFocuserAbsolute
            ctrRoboFocuser.Backlash = RoboFocuserBacklash
            ctrRoboFocuser.MaxStep = RoboFocuserMaxStep
            ctrRoboFocuser.MotorSettings = RoboFocuserMotorSettings
            ctrRoboFocuser.Position = RoboFocuserCurrentPosition
            ctrRoboFocuser.StepDegrees = RoboFocuserStepDegrees
        Else
            ctrRoboFocuser.Absolute = True
            ctrRoboFocuser.Backlash = 1
            ctrRoboFocuser.MaxStep = 1
            ' Motor settings are three characters whose character codes are the duty cycle, step
            ' delay and step size shown below. The placeholder gives 1 for each.
            ctrRoboFocuser.MotorSettings = Chr(1) & Chr(1) & Chr(1)
            ctrRoboFocuser.Position = 1
            ctrRoboFocuser.StepDegrees = 0.1
        End If

        rtnRoboAbsolute.Checked = ctrRoboFocuser.Absolute
        rtnRoboRelative.Checked = Not ctrRoboFocuser.Absolute
        nudRoboMaxStep.Value = CDec(ctrRoboFocuser.MaxStep)
        ' Asc raises an error on an empty string, so MotorSettings needs at least three characters
        ' before these lines run.
        nudRoboDutyCycle.Value = Asc(Mid(ctrRoboFocuser.MotorSettings, 1, 1))
        nudRoboStepDelay.Value = Asc(Mid(ctrRoboFocuser.MotorSettings, 2, 1))
        nudRoboStepSize.Value = Asc(Mid(ctrRoboFocuser.MotorSettings, 3, 1))
        nudRoboPosition.Value = CDec(ctrRoboFocuser.Position)
        nudRoboStepDegrees.Value = CDec(ctrRoboFocuser.StepDegrees)

        ' Backlash direction is taken from the sign, as in LoadFormFocuser.
        If ctrRoboFocuser.Backlash < 0 Then
            nudRoboBacklash.Value = CDec(-ctrRoboFocuser.Backlash)
            rtnRoboBacklashIn.Checked = True
        Else
            nudRoboBacklash.Value = CDec(ctrRoboFocuser.Backlash)
            rtnRoboBacklashOut.Checked = True
        End If

    End Sub

    'Load Function to Form Status
    Private Sub LoadFormStatus()

        ' With any link up, the status comes from the controller. Otherwise ctrStatus and
        ' ctrActiveFocuser are set to idle values, which the AtHome, AtPark, Slewing, Sync and
        ' IsMoving box handlers copy back when the user clicks them. ShowFormStatus runs in both
        ' cases.
        If bolAllDriverConnect Then
            Call GetControllerStatus()
        Else
            ctrStatus.AbortSlewTelescope = False
            ctrStatus.AtHome = False
            ctrStatus.AtPark = False
            ctrActiveFocuser.IsMove = 0
            ctrStatus.PierOfSide = PierSide.pierUnknown
            ctrStatus.SetAtPark = False
            ctrStatus.Slewing = False
            ctrStatus.Sync = False
            ctrStatus.Tracking = False
            ctrStatus.TrackingRate = 255
        End If

        Call ShowFormStatus()

    End Sub

    'Load Function to Form Telescope
    Private Sub LoadFormTelescope()

        ' The alignment mode is shown with or without a link; a mode outside these three leaves
        ' the buttons unchanged.
        Select Case TelescopeAlignmentMode
            Case AlignmentModes.algAltAz : rtnAltAz.Checked = True
            Case AlignmentModes.algPolar : rtnPolar.Checked = True
            Case AlignmentModes.algGermanPolar : rtnGermanPolar.Checked = True
        End Select

        If bolTelescopeConnect And Not bolTelescopePrefixConnect Then
            ' Any side other than east, pierUnknown included, checks West.
            If SideOfPier = PierSide.pierEast Then rtnEast.Checked = True Else rtnWest.Checked = True

            nudArea.Value = CDec(TelescopeApertureArea)
            nudFocalLength.Value = CDec(TelescopeFocalLength)
            nudDiameter.Value = CDec(TelescopeApertureDiameter)
            cbxUseLFFormat.Checked = SetupLFFormat
        End If

    End Sub

#End Region

#Region "Form - Driver Form Disable Function"

    'Disable Form Focuser
    Private Sub EnabledFormFocuser()

        ' Focuser fields are editable only for a link opened in this dialog with the plain focuser
        ' type chosen, and not while time editing is open, the mount is slewing or the focuser is
        ' moving. The Slewing and IsMoving boxes are read here, so they must be loaded before this
        ' runs.
        If Not bolFocuserPrefixConnect And bolFocuserConnect Then
            nudFocuserPosition.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnFocuserType.Checked
            nudFocuserStepSpeed.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnFocuserType.Checked
            nudFocuserBacklash.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnFocuserType.Checked
            nudFocuserMaxStep.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnFocuserType.Checked
            rtnFocuserAbsolute.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnFocuserType.Checked
            rtnFocuserRelative.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnFocuserType.Checked
            rtnFocuserBacklashIn.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnFocuserType.Checked
            rtnFocuserBacklashOut.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnFocuserType.Checked
        Else
            nudFocuserPosition.Enabled = False
            nudFocuserStepSpeed.Enabled = False
            nudFocuserBacklash.Enabled = False
            nudFocuserMaxStep.Enabled = False
            rtnFocuserAbsolute.Enabled = False
            rtnFocuserRelative.Enabled = False
            rtnFocuserBacklashIn.Enabled = False
            rtnFocuserBacklashOut.Enabled = False
        End If

    End Sub

    'Disable Form Location and Time
    Private Sub EnabledFormLocation()

        ' Location fields and time fields are locked in opposite ways. Location is editable only
        ' while time editing is closed, and the date, time, time zone and PC time button only
        ' while it is open. Slewing or a moving focuser locks both.
        If Not bolTelescopePrefixConnect And bolTelescopeConnect Then
            cbxLatitude.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudDegLatitude.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudMinLatitude.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)

            cbxLongitude.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudDegLongitude.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudMinLongitude.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)

            nudElevation.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)

            nudHourTime.Enabled = bolTimeSet And Not (cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudMinTime.Enabled = bolTimeSet And Not (cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudSecTime.Enabled = bolTimeSet And Not (cbxSlewing.Checked Or cbxIsMoving.Checked)

            nudDayDate.Enabled = bolTimeSet And Not (cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudMonthDate.Enabled = bolTimeSet And Not (cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudYearDate.Enabled = bolTimeSet And Not (cbxSlewing.Checked Or cbxIsMoving.Checked)

            nudTimeZone.Enabled = bolTimeSet And Not (cbxSlewing.Checked Or cbxIsMoving.Checked)
            cbxDayLightON.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)

            ' btnTimeSet stays usable in both edit states, because the same button opens and
            ' closes time editing.
            btnTimeSet.Enabled = Not (cbxSlewing.Checked Or cbxIsMoving.Checked)
            btnPCTimeSet.Enabled = bolTimeSet And Not (cbxSlewing.Checked Or cbxIsMoving.Checked)
        Else
            cbxLatitude.Enabled = False
            nudDegLatitude.Enabled = False
            nudMinLatitude.Enabled = False
            nudSecLatitude.Enabled = False

            cbxLongitude.Enabled = False
            nudDegLongitude.Enabled = False
            nudMinLongitude.Enabled = False
            nudSecLongitude.Enabled = False

            nudElevation.Enabled = False

            nudHourTime.Enabled = False
            nudMinTime.Enabled = False
            nudSecTime.Enabled = False

            nudDayDate.Enabled = False
            nudMonthDate.Enabled = False
            nudYearDate.Enabled = False

            nudTimeZone.Enabled = False
            cbxDayLightON.Enabled = False

            btnTimeSet.Enabled = False
            btnPCTimeSet.Enabled = False
        End If

        ' The button names the next action: "Set Time" while editing is open, "Edit Time" while it
        ' is closed.
        If bolTimeSet Then btnTimeSet.Text = "Set Time" Else btnTimeSet.Text = "Edit Time"

    End Sub

    'Disable Form Mount Gear
    Private Sub EnabledFormMountGear()

        ' Both branches disable the same fields, so the gear values are always read-only, whatever
        ' the connection.
        If Not bolTelescopePrefixConnect And bolTelescopeConnect Then
            nudDecWorm.Enabled = False
            nudDecGear.Enabled = False
            nudDecMotorAngle.Enabled = False
            nudRaWorm.Enabled = False
            nudRaGear.Enabled = False
            nudRaMotorAngle.Enabled = False
        Else
            nudDecWorm.Enabled = False
            nudDecGear.Enabled = False
            nudDecMotorAngle.Enabled = False
            nudRaWorm.Enabled = False
            nudRaGear.Enabled = False
            nudRaMotorAngle.Enabled = False
        End If

    End Sub

    'Disable Form Rates
    Private Sub EnabledFormRates()

        If Not bolTelescopePrefixConnect And bolTelescopeConnect Then
            cbxRate2x.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            cbxRate8x.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            cbxRate16x.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            cbxRateGoto.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            ' The backlash rate is editable only with ASCOMFirmware, the only case in which
            ' LoadFormRates fills its list.
            cbxRateBacklash.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And ASCOMFirmware

            rtnSidereal.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            rtnSolar.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            rtnLunar.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
        Else
            cbxRate2x.Enabled = False
            cbxRate8x.Enabled = False
            cbxRate16x.Enabled = False
            cbxRateGoto.Enabled = False
            cbxRateBacklash.Enabled = False

            rtnSidereal.Enabled = False
            rtnSolar.Enabled = False
            rtnLunar.Enabled = False
        End If

    End Sub

    'Driver Form Disable Robo Focuser
    Private Sub EnabledFormRoboFocuser()

        ' Same rule as EnabledFormFocuser, with the Robo type chosen instead.
        If Not bolFocuserPrefixConnect And bolFocuserConnect Then
            nudRoboPosition.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            nudRoboDutyCycle.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            nudRoboStepDelay.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            nudRoboStepDegrees.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            nudRoboStepSize.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            nudRoboBacklash.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            nudRoboMaxStep.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            rtnRoboAbsolute.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            rtnRoboRelative.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            rtnRoboBacklashIn.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
            rtnRoboBacklashOut.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And rtnRoboType.Checked
        Else
            nudRoboPosition.Enabled = False
            nudRoboDutyCycle.Enabled = False
            nudRoboStepDelay.Enabled = False
            nudRoboStepDegrees.Enabled = False
            nudRoboStepSize.Enabled = False
            nudRoboBacklash.Enabled = False
            nudRoboMaxStep.Enabled = False
            rtnRoboAbsolute.Enabled = False
            rtnRoboRelative.Enabled = False
            rtnRoboBacklashIn.Enabled = False
            rtnRoboBacklashOut.Enabled = False
        End If
    End Sub

    'Driver Form Disable Robo Relaise
    Private Sub EnabledFormRoboRelaise()
        ' The relays follow the controller rule that allows the Robo type in EnabledFormCom: the
        ' Photo controller, or the User controller without user firmware. They are also usable
        ' only while a link is up.
        If (rtnPhoto.Checked Or (rtnUser.Checked And Not cbxUserFirmware.Checked)) Then
            btnRelaise1.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And bolAllDriverConnect
            btnRelaise2.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And bolAllDriverConnect
            btnRelaise3.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And bolAllDriverConnect
            btnRelaise4.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked) And bolAllDriverConnect
        Else
            btnRelaise1.Enabled = False
            btnRelaise2.Enabled = False
            btnRelaise3.Enabled = False
            btnRelaise4.Enabled = False
        End If
    End Sub

    'Form ASCOM disable status
    Private Sub EnabledFormStatus()
        ' The status boxes are enabled only while a link is up. Their CheckedChanged handlers undo
        ' any click either way.
        cbxConnected.Enabled = bolAllDriverConnect
        cbxAtHome.Enabled = bolAllDriverConnect
        cbxAtPark.Enabled = bolAllDriverConnect
        cbxSync.Enabled = bolAllDriverConnect
        cbxTracking.Enabled = bolAllDriverConnect

        cbxSlewing.Enabled = bolAllDriverConnect

        cbxIsMoving.Enabled = bolAllDriverConnect

        labTracking.Enabled = bolAllDriverConnect
    End Sub

    'Form ASCOM lock telescope field
    Private Sub EnabledFormTelescope()

        ' For a link opened here, the mount type is locked, and the pier side may change only on a
        ' German polar mount that is not parked.
        If Not bolTelescopePrefixConnect And bolTelescopeConnect Then
            rtnAltAz.Enabled = False
            rtnPolar.Enabled = False
            rtnGermanPolar.Enabled = False
            rtnEast.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked Or cbxAtPark.Checked) And rtnGermanPolar.Checked
            rtnWest.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked Or cbxAtPark.Checked) And rtnGermanPolar.Checked

            nudArea.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudFocalLength.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            nudDiameter.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
            cbxUseLFFormat.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked)
        Else
            rtnAltAz.Enabled = False
            rtnPolar.Enabled = False
            ' This branch covers either no link or a link that existed before the dialog opened.
            ' German polar is enabled only in the second case, since only then is
            ' bolTelescopeConnect true.
            rtnGermanPolar.Enabled = Not (bolTimeSet Or cbxSlewing.Checked Or cbxIsMoving.Checked Or cbxAtPark.Checked) And bolTelescopeConnect
            rtnEast.Enabled = False
            rtnWest.Enabled = False

            nudArea.Enabled = False
            nudFocalLength.Enabled = False
            nudDiameter.Enabled = False
            cbxUseLFFormat.Enabled = False
        End If

    End Sub

    'Form ASCOM lock function buttons
    Private Sub EnabledFunctionButton()
        If bolAllDriverConnect Then
            ' Set and Cancel are blocked while time editing is open, or while a link opened in
            ' this dialog is slewing or moving. Motion on a link that existed before the dialog
            ' does not block them, and Cancel always follows Set.
            btnSet.Enabled = Not (bolTimeSet Or (cbxSlewing.Checked And Not bolTelescopePrefixConnect) Or (cbxIsMoving.Checked And Not bolFocuserPrefixConnect))
            btnCancel.Enabled = btnSet.Enabled
            ' Connect is locked whenever a link existed before the dialog opened. With no link,
            ' this line is skipped and the button keeps its previous state.
            btnConnect.Enabled = Not (cbxSlewing.Checked Or cbxIsMoving.Checked Or bolTimeSet Or bolFocuserPrefixConnect Or bolTelescopePrefixConnect)

            ' The mount buttons work only when this dialog belongs to the telescope driver.
            ' Tracking can still be toggled while slewing, unlike Park.
            btnTracking.Enabled = Not (bolTimeSet Or cbxIsMoving.Checked Or cbxAtPark.Checked) And (ASCOMSetupDriverActive = DriverType.Telescope)
            btnPark.Enabled = Not (cbxSlewing.Checked Or cbxIsMoving.Checked Or bolTimeSet) And (ASCOMSetupDriverActive = DriverType.Telescope)
            btnSetPark.Enabled = Not (cbxSlewing.Checked Or cbxIsMoving.Checked Or bolTimeSet Or cbxAtPark.Checked Or cbxAtHome.Checked) And (ASCOMSetupDriverActive = DriverType.Telescope)
            btnFindHome.Enabled = Not (cbxSlewing.Checked Or cbxIsMoving.Checked Or bolTimeSet Or cbxAtPark.Checked Or cbxAtHome.Checked) And (ASCOMSetupDriverActive = DriverType.Telescope)
        Else
            ' Without a link, Set is locked but Cancel stays usable, so the dialog can still be
            ' closed.
            btnSet.Enabled = False
            btnCancel.Enabled = True
            btnTracking.Enabled = False
            btnPark.Enabled = False
            btnSetPark.Enabled = False
            btnFindHome.Enabled = False
        End If

        ' The button texts name the opposite of the current state: a parked mount shows "Unpark",
        ' and with tracking on the button shows "Track OFF".
        If cbxAtPark.Checked Then btnPark.Text = "Unpark" Else btnPark.Text = "Park"

        If cbxTracking.Checked Then btnTracking.Text = "Track OFF" Else btnTracking.Text = "Track ON"

    End Sub

#End Region

#End Region

End Class
