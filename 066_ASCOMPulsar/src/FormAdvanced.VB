Option Strict On
Option Explicit On

Imports System.IO
Imports ASCOM
Imports ASCOM.Utilities


Partial Public Class FormAdvanced

    Inherits System.Windows.Forms.Form

    ' Custom Form with local settings
    ' Users can set : Motor Speeds/ Mount Type ( GEM or Fork)/ Reduction Ratios/ Current information
    ' The receive default values when first started.
    ' Users can view factory defaults
    ' Users can view controllers current settings

    Public Sub New()
        InitializeComponent()
        AddHandler txtLat2.KeyPress, AddressOf txtLat2_KeyPress
        AddHandler cmbLat1.SelectedIndexChanged, AddressOf cmbLat1_SelectedIndexChanged
        AddHandler cmbLong1.SelectedIndexChanged, AddressOf cmbLong1_SelectedIndexChanged
        AddHandler txtLong2.KeyPress, AddressOf txtLat2_KeyPress
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub FormAdvanced_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim i As Integer

        Try
            Cursor.Current = Cursors.AppStarting

            For i = -180 To 180
                If i < 0 Then
                    cmbLong1.Items.Add(Format(i, "000"))
                Else
                    cmbLong1.Items.Add(Format(i, "+000"))
                End If
            Next
            For i = -90 To 90
                If i < 0 Then
                    cmbLat1.Items.Add(Format(i, "00"))
                Else
                    cmbLat1.Items.Add(Format(i, "+00"))
                End If
            Next

            lblCurrentVersion.Text = "Firmware : " & clsD.CommandString("YV", False)

            GetInformation()
        Catch ex As Exception
            MessageBox.Show("Unexpected Error Loading Advanced " & ex.Message)
        Finally
            Cursor.Current = Cursors.Arrow
        End Try
    End Sub
    Private Function GetInformation() As Boolean
        Dim changeForm As Boolean = False
        Dim strTag As String

        ' Get pre saved settings from settings file.

        ' ************************************************************************
        ' General Section - Reduction Ratios and Mount Type 
        ' ************************************************************************
        strTag = m_Profile.GetValue(s_csDriverID, "Reduction")
        If strTag = "" Then
            strTag = txtReduction.Tag.ToString
            lblStatus.Text = "Status : No Saved Settings Found.." & Chr(13) & Chr(10) & "Showing Controller Defaults" & Chr(13) & Chr(10) & _
                             "Click on 'Get Controllers Current Settings'"
        Else
            changeForm = True
            lblStatus.Text = "Status : Saved Settings Found.." & Chr(13) & Chr(10) & "Showing Saved Settings"
        End If
        If changeForm = True Then
            txtReduction.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "MainGear")
            If strTag = "" Then strTag = txtMainGear.Tag.ToString
            txtMainGear.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "MotorRes")
            If strTag = "" Then strTag = txtMotorRes.Tag.ToString
            txtMotorRes.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "Mount")
            If strTag = "" Then strTag = cmbMountType.Tag.ToString
            cmbMountType.Text = strTag

            ' ************************************************************************
            ' Motor section
            ' ************************************************************************
            strTag = m_Profile.GetValue(s_csDriverID, "TrackingCurrent")
            If strTag = "" Then strTag = cmbTrackingCurrent.Tag.ToString
            cmbTrackingCurrent.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "GotoCurrent")
            If strTag = "" Then strTag = cmbGotoCurrent.Tag.ToString
            cmbGotoCurrent.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "StopCurrent")
            If strTag = "" Then strTag = cmbStopCurrent.Tag.ToString
            cmbStopCurrent.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "MotorFreq")
            If strTag = "" Then strTag = cmbMotorFreq.Tag.ToString
            cmbMotorFreq.Text = strTag

            ' ************************************************************************
            ' Axis Rates and Slew speed settings
            ' ************************************************************************
            strTag = m_Profile.GetValue(s_csDriverID, "GuidingSpeed")
            If strTag = "" Then strTag = cmbGuiding.Tag.ToString
            cmbGuiding.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "CenterSpeed")
            If strTag = "" Then strTag = cmbCenter.Tag.ToString
            cmbCenter.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "FindSpeed")
            If strTag = "" Then strTag = cmbFind.Tag.ToString
            cmbFind.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "SlewSpeed")
            If strTag = "" Then strTag = cmbSlew.Tag.ToString
            cmbSlew.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "RampSpeed")
            If strTag = "" Then strTag = cmbRamp.Tag.ToString
            cmbRamp.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "GotoRASpeed")
            If strTag = "" Then strTag = cmbGotoRA.Tag.ToString
            cmbGotoRA.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "GotoDECSpeed")
            If strTag = "" Then strTag = cmbGotoDEC.Tag.ToString
            cmbGotoDEC.Text = strTag

            ' ************************************************************************
            ' Main Section
            ' ************************************************************************
            strTag = m_Profile.GetValue(s_csDriverID, "BacklashMins")
            If strTag = "" Then strTag = cmbBacklashMin.Tag.ToString
            cmbBacklashMin.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "BacklashSeconds")
            If strTag = "" Then strTag = cmbBackLashSeconds.Tag.ToString
            cmbBackLashSeconds.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "SwapTubeDelay")
            If strTag = "" Then strTag = cmbSwapTubeDelay.Tag.ToString
            cmbSwapTubeDelay.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "EnablePEC")
            If strTag = "" Then strTag = chkEnablePEC.Tag.ToString
            chkEnablePEC.Checked = CBool(strTag)
            strTag = m_Profile.GetValue(s_csDriverID, "EnableASLocal")
            If strTag = "" Then strTag = chkAutoStopLocal.Tag.ToString
            chkAutoStopLocal.Checked = CBool(strTag)
            strTag = m_Profile.GetValue(s_csDriverID, "EnableASGlobal")
            If strTag = "" Then strTag = chkAutoStopGlobal.Tag.ToString
            chkAutoStopGlobal.Checked = CBool(strTag)
            strTag = m_Profile.GetValue(s_csDriverID, "EnablePoleCrossing")
            If strTag = "" Then strTag = chkPoleCrossing.Tag.ToString
            chkPoleCrossing.Checked = CBool(strTag)
            strTag = m_Profile.GetValue(s_csDriverID, "EnableRefraction")
            If strTag = "" Then strTag = chkEnableRefraction.Tag.ToString
            chkEnableRefraction.Checked = CBool(strTag)

            ' ************************************************************************
            ' Site Information 
            ' ************************************************************************
            strTag = m_Profile.GetValue(s_csDriverID, "SiteLat1")
            If strTag = "" Then strTag = cmbLat1.Tag.ToString
            cmbLat1.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "SiteLat2")
            If strTag = "" Then strTag = txtLat2.Tag.ToString
            txtLat2.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "SiteLong")
            If strTag = "" Then strTag = cmbLong1.Tag.ToString
            cmbLong1.Text = strTag
            strTag = m_Profile.GetValue(s_csDriverID, "SiteLong2")
            If strTag = "" Then strTag = txtLong2.Tag.ToString
            txtLong2.Text = strTag

            ' ************************************************************************
            ' Home position
            ' ************************************************************************
            strTag = m_Profile.GetValue(s_csDriverID, "HomePos")
            If strTag = "" Then strTag = txtHomePos.Tag.ToString
            txtHomePos.Text = strTag
        Else
            SetDefaults()
        End If
    End Function


    Private Function SetDefaults() As Boolean
        Try
            Cursor.Current = Cursors.WaitCursor

            ' SETS ALL SETTINGS TO DEFAULT CONTROLLER SETTINGS

            ' ************************************************************************
            ' Set general settings
            ' ************************************************************************
            txtReduction.Text = txtReduction.Tag.ToString
            txtMainGear.Text = txtMainGear.Tag.ToString
            txtMotorRes.Text = txtMotorRes.Tag.ToString
            cmbMountType.SelectedIndex = 0
            ' ************************************************************************
            ' Motor settings 
            ' ************************************************************************
            cmbTrackingCurrent.SelectedIndex = 2
            cmbGotoCurrent.SelectedIndex = 0
            cmbStopCurrent.SelectedIndex = 3
            cmbMotorFreq.SelectedIndex = 7
            ' ************************************************************************
            ' Guide speed settings 
            ' ************************************************************************
            cmbGuiding.SelectedIndex = 2
            cmbCenter.SelectedIndex = 9
            cmbFind.SelectedIndex = 1
            cmbSlew.SelectedIndex = 4
            cmbGotoRA.SelectedIndex = 4
            cmbGotoDEC.SelectedIndex = 4
            cmbRamp.SelectedIndex = 2

            ' ************************************************************************
            ' Main settings
            ' ************************************************************************
            cmbSwapTubeDelay.SelectedIndex = 0
            chkEnablePEC.Checked = False
            chkAutoStopLocal.Checked = False
            chkAutoStopGlobal.Checked = True
            chkPoleCrossing.Checked = True
            chkEnableRefraction.Checked = False
            cmbBackLashSeconds.Text = "0"
            cmbBacklashMin.Text = "0"

            ' ************************************************************************
            ' Get current site information
            ' ************************************************************************
            GetSiteInformation()
            txtHomePos.Text = "*00:00:00*"

            Application.DoEvents()
            Cursor.Current = Cursors.Arrow
            ' Allow Saving now

            btnSaveSettings.Enabled = True
        Catch ex As Exception
            MessageBox.Show("Unexpected Error : SetDefaults - " & ex.Message)
        Finally
            Cursor.Current = Cursors.Arrow
        End Try
    End Function


    Private Sub btnFactoryDefaults_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFactoryDefaults.Click
        SetDefaults()
        ' Allow Controller values to be gotten
        btnControllersCurrentSettings.Enabled = True
        lblStatus.Text = "Status : Viewing Controller Default Settings"
    End Sub


    Private Sub btnControllersCurrentSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnControllersCurrentSettings.Click
        Dim strAnswer As String
        Dim saParameter() As String
        Dim strParameter As String
        Dim strHomePosition As String


        Try
            btnControllersCurrentSettings.Enabled = False
            Cursor.Current = Cursors.WaitCursor

            ' GET ALL SETTINGS FROM CONTROLLER AND DISPLAY THEM

            ' ************************************************************************
            ' Get general settings first
            ' ************************************************************************
            lblStatus.Text = "Status : Getting Reduction setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGr", False)
            saParameter = strParameter.Split(","c)
            txtReduction.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Main Gear setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGm", False)
            saParameter = strParameter.Split(","c)
            txtMainGear.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Motor Res setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGe", False)
            saParameter = strParameter.Split(","c)
            txtMotorRes.Text = saParameter(0)


            lblStatus.Text = "Status : Getting Mount Type setting.."
            lblStatus.Refresh()
            strAnswer = clsD.CommandString("YGM", False)
            If strAnswer = "1" Then
                cmbMountType.Text = "GEM"
            Else
                cmbMountType.Text = "Fork"
            End If

            ' ************************************************************************
            ' Motor Settings
            ' ************************************************************************
            lblStatus.Text = "Status : Getting Tracking Current setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGt", False)
            saParameter = strParameter.Split(","c)
            cmbTrackingCurrent.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Goto Current setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGg", False)
            saParameter = strParameter.Split(","c)
            cmbGotoCurrent.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Stop Current setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGs", False)
            saParameter = strParameter.Split(","c)
            cmbStopCurrent.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Motor Freq setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGH", False)
            saParameter = strParameter.Split(","c)
            cmbMotorFreq.Text = saParameter(0)

            ' ************************************************************************
            ' Axis Rates 
            ' ************************************************************************
            lblStatus.Text = "Status : Getting Guiding Speed setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGA", False)
            saParameter = strParameter.Split(","c)
            cmbGuiding.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Center Speed setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGB", False)
            saParameter = strParameter.Split(","c)
            cmbCenter.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Find Speed setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGC", False)
            saParameter = strParameter.Split(","c)
            cmbFind.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Slew Speed setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGD", False)
            saParameter = strParameter.Split(","c)
            cmbSlew.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Ramp Speed setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGp", False)
            saParameter = strParameter.Split(","c)
            cmbRamp.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Goto Speed setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGE", False)
            saParameter = strParameter.Split(","c)
            cmbGotoRA.Text = saParameter(0)
            cmbGotoDEC.Text = saParameter(1)

            ' ************************************************************************
            ' Main Section
            ' ************************************************************************
            lblStatus.Text = "Status : Getting Swap Tube Delay setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGW", False)
            saParameter = strParameter.Split(","c)
            cmbSwapTubeDelay.Text = saParameter(0)

            lblStatus.Text = "Status : Getting Enable PEC setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGP", False)
            saParameter = strParameter.Split(","c)
            If saParameter(0) = "1" Then
                chkEnablePEC.Checked = True
            Else
                chkEnablePEC.Checked = False
            End If

            lblStatus.Text = "Status : Getting AutoStop setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGa", False)
            saParameter = strParameter.Split(","c)
            If saParameter(0) = "1" Then
                chkAutoStopLocal.Checked = True
            Else
                chkAutoStopLocal.Checked = False
            End If
            If saParameter(1) = "1" Then
                chkAutoStopGlobal.Checked = True
            Else
                chkAutoStopGlobal.Checked = False
            End If

            lblStatus.Text = "Status : Getting Enable Pole Crossing setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGQ", False)
            saParameter = strParameter.Split(","c)
            If saParameter(0) = "1" Then
                chkPoleCrossing.Checked = True
            Else
                chkPoleCrossing.Checked = False
            End If
            lblStatus.Text = "Status : Getting Enable Refraction setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGR", False)
            saParameter = strParameter.Split(","c)
            If saParameter(0) = "1" Then
                chkEnableRefraction.Checked = True
            Else
                chkEnableRefraction.Checked = False
            End If

            lblStatus.Text = "Status : Getting Backlash DEC setting.."
            lblStatus.Refresh()
            strParameter = clsD.CommandString("YGb", False)
            saParameter = strParameter.Split(":"c)
            cmbBacklashMin.Text = saParameter(0)
            cmbBackLashSeconds.Text = saParameter(1)

            lblStatus.Text = "Status : Getting Site Information setting.."
            lblStatus.Refresh()
            GetSiteInformation()

            lblStatus.Text = "Status : Getting Home Position.."
            lblStatus.Refresh()
            strHomePosition = clsD.CommandString("YGX", False)
            txtHomePos.Text = strHomePosition

            Application.DoEvents()
            Cursor.Current = Cursors.Arrow

            btnSaveSettings.Enabled = True

            lblStatus.Text = "Status : Viewing Controller Actual Settings"
            lblStatus.Refresh()
            MessageBox.Show("Controller settings returned successfully", "Pulsar Advanced Settings", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            MessageBox.Show("Unexpected Error : Current Settings - " & ex.Message)
        Finally
            Cursor.Current = Cursors.Arrow

        End Try

    End Sub
    Private Sub GetSiteInformation()
        Dim strParameter As String
        Dim saParameter() As String
        Dim strLat As String
        Dim saLat() As String
        Dim strLong As String
        Dim saLong() As String

        strParameter = clsD.CommandString("YGl", False)
        saParameter = strParameter.Split(","c)
        strLat = saParameter(0)
        saLat = strLat.Split("."c)
        cmbLat1.Text = saLat(0)
        txtLat2.Text = saLat(1)

        If saParameter(1).Substring(0, 1) = "+" Then
            lblEastWest.Text = "W"
        Else
            lblEastWest.Text = "E"
        End If
        strLong = saParameter(1)
        saLong = strLong.Split("."c)
        cmbLong1.Text = saLong(0)
        txtLong2.Text = saLong(1)

    End Sub


    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        lblLST.Text = m_Util.HoursToHMS(clsD.SiderealTime, ":", ":", "", 0)
    End Sub

    Private Sub chkShowLST_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkShowLST.CheckedChanged
        If chkShowLST.Checked = True Then
            Timer1.Enabled = True
        Else
            Timer1.Enabled = False
        End If
    End Sub

    Private Sub btnUpdateSiteInformation_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateSiteInformation.Click
        Dim strLat As String
        Dim strLong As String
        Dim bStatus As Boolean
        Dim strCommand As String

        Try
            strLat = cmbLat1.Text & "." & txtLat2.Text
            strLong = cmbLong1.Text & "." & txtLong2.Text
            strCommand = "YSl" & strLat & "," & strLong
            bStatus = clsD.CommandBool(strCommand, False)
            If bStatus Then
            Else
                MessageBox.Show("Controller Failed to Updated")
            End If

            clsD.UTCDate = Date.UtcNow
        Catch ex As Exception
            MessageBox.Show("Unexpected Error : Update Site " & ex.Message)
        End Try
    End Sub

    Private Sub btnUpdateController_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdateController.Click
        ' Update Controller with new values
        Dim bStatus As Boolean = False

        Try
            ' ************************************************************************
            ' Mount Type
            ' ************************************************************************
            lblStatus.Text = "Status : Updating Mount Type"
            lblStatus.Refresh()
            If cmbMountType.Text = "GEM" Then
                bStatus = clsD.CommandBool("YSM1,1", False)
            Else
                bStatus = clsD.CommandBool("YSM0,0", False)
            End If

            ' ************************************************************************ 
            ' Motor Current and Speed
            ' ************************************************************************
            lblStatus.Text = "Status : Updating Tracking Current"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSt" & cmbTrackingCurrent.Text & "," & cmbTrackingCurrent.Text, False)
            lblStatus.Text = "Status : Updating Goto Current"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSg" & cmbGotoCurrent.Text & "," & cmbGotoCurrent.Text, False)
            lblStatus.Text = "Status : Updating Stop Current"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSs" & cmbStopCurrent.Text & "," & cmbStopCurrent.Text, False)
            lblStatus.Text = "Status : Updating Motor Freq"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSH" & cmbMotorFreq.Text & "," & cmbMotorFreq.Text, False)
            lblStatus.Text = "Status : Updating Guiding Speed"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSA" & cmbGuiding.Text & "," & cmbGuiding.Text, False)
            lblStatus.Text = "Status : Updating Center Speed"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSB" & cmbCenter.Text & "," & cmbCenter.Text, False)
            lblStatus.Text = "Status : Updating Find Speed"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSC" & cmbFind.Text & "," & cmbFind.Text, False)
            lblStatus.Text = "Status : Updating Slew Speed"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSD" & cmbSlew.Text & "," & cmbSlew.Text, False)
            lblStatus.Text = "Status : Updating Guiding Speed"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSp" & cmbRamp.Text & "," & cmbRamp.Text, False)
            lblStatus.Text = "Status : Updating GOTO Speed"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSE" & cmbGotoRA.Text & "," & cmbGotoDEC.Text, False)

            lblStatus.Text = "Status : Updating Backlash DEC"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSb" & cmbBacklashMin.Text & "," & cmbBackLashSeconds.Text, False)
            lblStatus.Text = "Status : Updating Swap Tube Delay"
            lblStatus.Refresh()
            bStatus = clsD.CommandBool("YSW" & cmbSwapTubeDelay.Text & "," & cmbSwapTubeDelay.Text, False)
            lblStatus.Text = "Status : Updating Enable PEC"
            lblStatus.Refresh()
            If chkEnablePEC.Checked = True Then
                bStatus = clsD.CommandBool("YSP1,0", False)
            Else
                bStatus = clsD.CommandBool("YSP0,0", False)
            End If
            lblStatus.Text = "Status : Updating AutoStops "
            lblStatus.Refresh()
            Dim Response As DialogResult
            Dim strGlobal As String = "0"
            Dim strLocal As String = "0"
            If chkAutoStopGlobal.Checked Then strGlobal = "1"
            If chkAutoStopLocal.Checked Then strLocal = "1"
            bStatus = clsD.CommandBool("YSa" & strLocal & "," & strGlobal, False)
            lblStatus.Text = "Status : Updating Pole Crossing"
            lblStatus.Refresh()
            If chkPoleCrossing.Checked = True Then
                bStatus = clsD.CommandBool("YSQ1,1", False)
            Else
                bStatus = clsD.CommandBool("YSQ0,0", False)
            End If

            lblStatus.Text = "Status : Updating Enable Refraction"
            lblStatus.Refresh()
            If chkEnableRefraction.Checked Then
                bStatus = clsD.CommandBool("YSR1,1", False)
            Else
                bStatus = clsD.CommandBool("YSR0,0", False)
            End If

            ' Home position
            If txtHomePos.Text = "*00:00:00*" Then

            Else
                lblStatus.Text = "Status : Updating Home Pos"
                lblStatus.Refresh()
                bStatus = clsD.CommandBool("YSX" & txtHomePos.Text, False)
            End If

            lblStatus.Text = "Status : Finished Updating Controller"
            lblStatus.Refresh()
            Response = MessageBox.Show("Do you wish to save these settings for future use Y/N?", "Pulsar Advanced Settings", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
            If Response = DialogResult.No Then
                btnSaveSettings.Enabled = False
            Else
                ' Save to settings file for future use
                SaveData()
            End If

        Catch ex As Exception
            MessageBox.Show("Unexpected Error : Updating Controller " & ex.Message)
        Finally
            ' Allow Controller values to be gotten
            btnControllersCurrentSettings.Enabled = True

        End Try

    End Sub


    Private Function SaveData() As Boolean
        ' ************************************************************************
        ' Save settings to settings file
        ' ************************************************************************
        Try
            Cursor.Current = Cursors.WaitCursor

            m_Profile.WriteValue(s_csDriverID, "Reduction", txtReduction.Text)
            m_Profile.WriteValue(s_csDriverID, "MainGear", txtMainGear.Text)
            m_Profile.WriteValue(s_csDriverID, "MotorRes", txtMotorRes.Text)
            m_Profile.WriteValue(s_csDriverID, "Mount", cmbMountType.Text)

            m_Profile.WriteValue(s_csDriverID, "TrackingCurrent", cmbTrackingCurrent.Text)
            m_Profile.WriteValue(s_csDriverID, "GotoCurrent", cmbGotoCurrent.Text)
            m_Profile.WriteValue(s_csDriverID, "StopCurrent", cmbStopCurrent.Text)
            m_Profile.WriteValue(s_csDriverID, "MotorFreq", cmbMotorFreq.Text)

            m_Profile.WriteValue(s_csDriverID, "GuidingSpeed", cmbGuiding.Text)
            m_Profile.WriteValue(s_csDriverID, "CenterSpeed", cmbCenter.Text)
            m_Profile.WriteValue(s_csDriverID, "FindSpeed", cmbFind.Text)
            m_Profile.WriteValue(s_csDriverID, "SlewSpeed", cmbSlew.Text)
            m_Profile.WriteValue(s_csDriverID, "RampSpeed", cmbRamp.Text)
            m_Profile.WriteValue(s_csDriverID, "GotoRASpeed", cmbGotoRA.Text)
            m_Profile.WriteValue(s_csDriverID, "GotoDECSpeed", cmbGotoDEC.Text)

            m_Profile.WriteValue(s_csDriverID, "BacklashMins", cmbBacklashMin.Text)
            m_Profile.WriteValue(s_csDriverID, "BacklashSeconds", cmbBackLashSeconds.Text)
            m_Profile.WriteValue(s_csDriverID, "SwapTubeDelay", cmbSwapTubeDelay.Text)
            m_Profile.WriteValue(s_csDriverID, "EnablePEC", CStr(chkEnablePEC.Checked))
            m_Profile.WriteValue(s_csDriverID, "EnableASLocal", CStr(chkAutoStopLocal.Checked))
            m_Profile.WriteValue(s_csDriverID, "EnableASGlobal", CStr(chkAutoStopGlobal.Checked))
            m_Profile.WriteValue(s_csDriverID, "EnablePoleCrossing", CStr(chkPoleCrossing.Checked))
            m_Profile.WriteValue(s_csDriverID, "EnableRefraction", CStr(chkEnableRefraction.Checked))
            m_Profile.WriteValue(s_csDriverID, "SiteLat1", cmbLat1.Text)
            m_Profile.WriteValue(s_csDriverID, "SiteLat2", txtLat2.Text)
            m_Profile.WriteValue(s_csDriverID, "SiteLong", cmbLong1.Text)
            m_Profile.WriteValue(s_csDriverID, "SiteLong2", txtLong2.Text)

            m_Profile.WriteValue(s_csDriverID, "HomePos", txtHomePos.Text)

            Cursor.Current = Cursors.Arrow
            MessageBox.Show("Settings saved for future use...", "Pulsar Advanced Settings", MessageBoxButtons.OK, MessageBoxIcon.Information)

        Catch ex As Exception
            MessageBox.Show("Unexpected Error : Saving Data - " & ex.Message)
        Finally
            Cursor.Current = Cursors.Arrow

        End Try
    End Function

    Private Sub btnSaveSettings_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveSettings.Click
        SaveData()
    End Sub

End Class
