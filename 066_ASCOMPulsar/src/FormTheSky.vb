Imports System.Windows.Forms




''' <summary>
''' Polls the profile every timer tick (2000 ms) and carries out park, unpark and tracking requests.
''' </summary>
Public Class FormTheSky


    Dim cTelescope As Telescope

    Public Sub New(ByVal cDriver As Telescope)

        'The code will monitor for oportunities to command the mount with a park or unpark information
        'supplied by back end programs

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        cTelescope = cDriver


    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        ' While a park is pending, a tick only updates the label and reads no request.
        If blnParkingWait = True Then

            lblStatus.Text = "Parking in Progress :  (" & Now.TimeOfDay.ToString & ")"

            Exit Sub

        End If

        lblStatus.Text = "Reading TheSky :  (" & Now.TimeOfDay.ToString & ")"

        Dim strSlewing, strParkRequest As String

        Dim strTheSkyTrackingStatus As String

        Dim strUnParkRequest As String

        ' Park and tracking requests act only when unparked, and unpark requests only when parked.
        If Not m_bParked Then

            strSlewing = m_Profile.GetValue(modPulsar.s_csDriverID, "SkySlewing")

            lblSlewingStatus.Text = "Slewing Status : " & strSlewing

            If chkParkRequest.Checked And (blnParkingWait = False) Then

                strParkRequest = m_Profile.GetValue(modPulsar.s_csDriverID, "ParkRequested")

                ' Only the exact text "True" counts as a request. Any other value, or none, is
                ' ignored.
                If strParkRequest = "True" Then

                    ' The flag and the reset value are written before Park, so a later tick does
                    ' not act on the same request again.
                    blnParkingWait = True

                    m_Profile.WriteValue(modPulsar.s_csDriverID, "ParkRequested", "False")
                    lblParkRequest.Text = "Status : Park Requested .. (" & Now.TimeOfDay.ToString & ")"

                    cTelescope.Park()

                Else

                    lblParkRequest.Text = "Status : No Park Requested .. (" & Now.TimeOfDay.ToString & ")"

                End If

            End If

            If chkTracking.Checked Then
                'Get a registry output for the general telescope 

                strTheSkyTrackingStatus = m_Profile.GetValue(modPulsar.s_csDriverID, "Tracking")

                lblTrackingStatus.Text = "Status : " & strTheSkyTrackingStatus

                ' Any value other than "True" stops tracking if the mount is tracking.
                If strTheSkyTrackingStatus = "True" Then

                    'if we are not tracking command to start tracking
                    If m_bTracking = False Then

                        ' Skipped while a tracking change is already in progress.
                        If m_bSettingTracking = False Then

                            cTelescope.SetTracking(True, "Timer1Tick")

                        End If


                    End If

                Else

                    'Not tracking yet we are tracking
                    If m_bTracking = True Then

                        If m_bSettingTracking = False Then

                            cTelescope.SetTracking(False, "Timer1Tick")

                        End If

                    End If


                End If


            End If

        Else

            'manage unparking

            If chkUnParkRequest.Checked Then

                strUnParkRequest = m_Profile.GetValue(modPulsar.s_csDriverID, "UnParkRequested")

                If strUnParkRequest = "True" Then

                    ' Cleared before Unpark so the request is used only once.
                    m_Profile.WriteValue(modPulsar.s_csDriverID, "UnParkRequested", "False")

                    cTelescope.Unpark()

                    m_Profile.WriteValue(modPulsar.s_csDriverID, "IsParked", "False")

                End If

            End If

        End If


    End Sub
End Class
