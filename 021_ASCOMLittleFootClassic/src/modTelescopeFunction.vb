Option Strict On
Option Explicit On

Imports ASCOM.Interface

''' <summary>
''' The cached ctrStatus values answer most queries. Only GetControllerStatus refreshes them from
''' the controller.
''' </summary>
Module modTelescopeFunction

    Public Sub AbortSlew()

        '#:Q# - Halt all motions
        TelescopeCommandBlind("#:Q#")
        ' Stops FindHome's wait loop from marking the mount as at home.
        ctrStatus.AbortSlewTelescope = True

    End Sub

    Public ReadOnly Property Altitude() As Double
        Get
            ' Without the enhanced firmware no altitude is available and 0 is reported.
            If ASCOMFirmware Then
                ' Command mode enhanced
                Altitude = DMSToDegrees(TelescopeCommandString("#:GA#"))
            Else
                Altitude = 0
            End If
        End Get
    End Property

    Public ReadOnly Property Azimuth() As Double
        Get
            If ASCOMFirmware Then
                ' Command mode enhanced
                Azimuth = DMSToDegrees(TelescopeCommandString("#:GZ#"))
            Else
                Azimuth = 0
            End If
        End Get
    End Property

    Public ReadOnly Property Declination() As Double
        Get
            ' Declination is read only in German polar mode; every other mode returns 0.
            If TelescopeAlignmentMode = AlignmentModes.algGermanPolar Then
                Declination = DMSToDegrees(TelescopeCommandString("#:GD#"))
            Else
                Declination = 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Does nothing unless the mount is synced. It blocks, polling once a second, until Slewing
    ''' turns false. The abort flag is cleared first, so only an abort during this call prevents
    ''' AtHome.
    ''' </summary>
    Public Sub FindHome()

        ctrStatus.AbortSlewTelescope = False

        If ctrStatus.Sync = False Then Exit Sub

        If ASCOMFirmware Then
            ' Command mode enhanced
            ' #:hP# - Slew telescope to park position
            ctrStatus.Slewing = True
            TelescopeCommandBlind("#:hP#")
        Else
            ' Command mode basic
            TargetDeclination(TelescopeParkPositionDeclination)
            ' Basic mode sends the stored park coordinates as the target, then starts a goto.
            TargetRightAscension(TelescopeParkPositionRightAscension)
            SlewToTargetAsync()
        End If

        Do While Slewing
            WaitForMilliseconds(1000)
        Loop

        If ctrStatus.AbortSlewTelescope Then Exit Sub

        ctrStatus.AtHome = True

    End Sub


    ''' <summary>
    ''' Skipped while a focuser move is running, because the port is then in character reading mode.
    ''' The status byte sits one position later with the enhanced firmware, and the tracking rate
    ''' follows it.
    ''' </summary>
    Public Sub GetControllerStatus()

        If Connected(DriverType.Telescope) = False Or ctrActiveFocuser.IsMove <> 0 Then Exit Sub

        Dim StringStatus As String, ByteStatus As Integer

        StringStatus = TelescopeCommandString("#0:VX#")
        If ASCOMFirmware Then
            ' Command mode enhanced
            ByteStatus = Asc(Mid(StringStatus, 12, 1))
        Else
            ' Command mode basic
            ByteStatus = Asc(Mid(StringStatus, 11, 1))
        End If

        ' Status Sync
        If (ByteStatus And 10) = 0 Then
            ' Mask 10 tests the values 2 and 8. Status 5 gives Sync true and Slewing false, while
            ' status 0 gives Sync true and Slewing true.
            ctrStatus.Sync = True
        Else
            ctrStatus.Sync = False
        End If

        ' Status Slewing
        If (ByteStatus And 5) = 5 Then
            ctrStatus.Slewing = False
        Else
            ctrStatus.Slewing = ctrStatus.Sync
        End If

        ' Status TrackingRate
        If ASCOMFirmware Then
            ' Command mode enhanced
            ctrStatus.TrackingRate = CByte(Asc(Mid(StringStatus, 13, 1)))
        Else
            ' Command mode basic
            ctrStatus.TrackingRate = CByte(Asc(Mid(StringStatus, 12, 1)))
        End If

        ' Status Tracking
        If ctrStatus.TrackingRate <= 2 Then
            ' The controller's rates 0 to 2 (sidereal, solar, lunar) mean tracking, any other is off.
            ' Tracking is reported only while not slewing.
            If ctrStatus.Slewing = False Then
                ctrStatus.Tracking = True
            Else
                ctrStatus.Tracking = False
            End If
        Else
            ctrStatus.Tracking = False
        End If

        ' Status pierOfSide
        If (ByteStatus And 32) = 0 Then
            ' The value 32 in the status byte selects the west side.
            ctrStatus.PierOfSide = PierSide.pierEast
        Else
            ctrStatus.PierOfSide = PierSide.pierWest
        End If

        ' Status AtPark
        If ctrStatus.SetAtPark = False Then
            If ctrStatus.Slewing Or ctrStatus.Tracking Then
                ctrStatus.AtPark = False
            ElseIf ctrStatus.Sync = False Then
                ctrStatus.AtPark = True
            End If
            ctrStatus.SetAtPark = True
        End If

    End Sub

    ''' <summary>
    ''' Flags are set without reading the controller back.
    ''' </summary>
    Public Sub Park()

        ' #S# - Stop tracking and move to Park Position
        TelescopeCommandBlind("#S#")
        ctrStatus.AtPark = True
        ctrStatus.Slewing = False
        ctrStatus.Tracking = False

    End Sub

    Public ReadOnly Property RightAscension() As Double
        Get
            If TelescopeAlignmentMode() = AlignmentModes.algGermanPolar Then
                RightAscension = HMSToHours(TelescopeCommandString("#:GR#"))
            Else
                RightAscension = 0
            End If
        End Get
    End Property

    ''' <summary>
    ''' Requires Sync. Basic mode stores the coordinates that FindHome and Unpark later reuse.
    ''' </summary>
    Public Sub SetPark()

        If ctrStatus.Sync = False Then Exit Sub

        If ASCOMFirmware Then
            ' Command mode enhanced
            ' #:hS#, Set current telescope position to park position 
            TelescopeCommandBlind("#:hS#")
        Else
            ' Command mode basic
            TelescopeParkPositionDeclination = Declination() ' setpark to declination
            TelescopeParkPositionRightAscension = RightAscension() ' setpark to RA
        End If

    End Sub

    Property SideOfPier() As PierSide

        Get
            SideOfPier = ctrStatus.PierOfSide
        End Get

        Set(ByVal Value As PierSide)
            ' The requested side is cached whatever the controller does, and the getter returns
            ' the cached value.
            If ASCOMFirmware Then
                ' Command mode enhanced
                ' #<D#, pier to East
                ' #>D#, pier to West
                If Value = PierSide.pierEast Then
                    TelescopeCommandBlind("#<D#")
                Else
                    TelescopeCommandBlind("#>D#")
                End If
            Else
                ' Written to telescope but not confirmed on telescope
                ' #<X#, pier to East
                ' #>X#, pier to West
                If Value = PierSide.pierEast Then
                    TelescopeCommandBlind("#<X#")
                Else
                    TelescopeCommandBlind("#>X#")
                End If
            End If
            ctrStatus.PierOfSide = Value
        End Set
    End Property

    Public ReadOnly Property SiderealTimeHardware() As Double
        Get
            CheckConnect(DriverType.Telescope, "Property Get SiderealTime()")

            Dim strResponse As String = TelescopeCommandString("#:GS#")
            SiderealTimeHardware = HMSToHours(strResponse)
        End Get
    End Property

    ''' <summary>
    ''' Works in degrees, then converts to hours at 15 degrees per hour. With a day offset of 0, 0h
    ''' UT and longitude 0, the sum is 818.9874 degrees. Wrapped to 98.9874 degrees, that gives
    ''' about 6.599 hours.
    ''' </summary>
    Public Function SiderealTimeSoftware() As Double

        Dim dtmDate As Date, dblDate As Double, dblReturn As Double
        dtmDate = TelescopeUTCDateSoftware()
        dblDate = DateLocalToJulian(dtmDate) - 2451543.5#
        dblReturn = 356.047 + 0.9856002585 * dblDate
        ' Int rounds down, so this wraps negative values into 0 to 360 as well.
        dblReturn = dblReturn - Int(dblReturn / 360.0#) * 360.0#
        dblReturn = dblReturn + 282.9404 + 0.0000470935 * dblDate + 180.0#
        dblReturn = (dblReturn - Int(dblReturn / 360.0#) * 360.0#) / 15.0#
        dblReturn = dblReturn + Hour(dtmDate) + Minute(dtmDate) / 60 + Second(dtmDate) / 3600
        dblReturn = dblReturn + TelescopeLongitudeSoftware / 15
        dblReturn = dblReturn - Int(dblReturn / 24.0#) * 24.0#
        SiderealTimeSoftware = dblReturn

    End Function

    ReadOnly Property Slewing() As Boolean
        Get
            ' The controller is polled only while the cached flag is true. Once it reads false it
            ' stays false until something sets it true again.
            If ctrStatus.Slewing Then GetControllerStatus()
            Slewing = ctrStatus.Slewing
        End Get
    End Property


    ''' <summary>
    ''' Requires Sync, and the target must already be sent. The flags change without any
    ''' confirmation from the controller.
    ''' </summary>
    Public Sub SlewToTargetAsync()

        If ctrStatus.Sync = False Then Exit Sub

        ' #:MS# Goto target
        TelescopeCommandBlind("#:MS#")
        ctrStatus.Slewing = True
        ctrStatus.Tracking = False
        ctrStatus.AtHome = False
        ctrStatus.AtPark = False

    End Sub

    ''' <summary>
    ''' The reply string is not read, and Sync is set unconditionally.
    ''' </summary>
    Public Sub SyncToTarget()

        TelescopeCommandBlind("#:CM#")

        ' #:CM#, Synchronizes the telescope's position with the currently selected database object's coordinates.  A string is returned:
        '"M31 EX GAL MAG 8 SZ 178.0x10.0 NGC 224 Synced#"
        ctrStatus.Sync = True
        ctrStatus.AtPark = False
        ctrStatus.AtHome = False

    End Sub

    Property Tracking() As Boolean
        Get
            Tracking = ctrStatus.Tracking
        End Get

        Set(ByVal Value As Boolean)
            ' True always selects the sidereal rate command.
            If Value Then
                TelescopeCommandBlind("#0T#")
                ctrStatus.TrackingRate = 0
            Else
                TelescopeCommandBlind("#-1T#")
            End If
            ctrStatus.Tracking = Value
            ctrStatus.AtHome = False
        End Set
    End Property

    Property TrackingRate() As DriveRates

        Get
            TrackingRate = CType(SwapSolarLunar(ctrStatus.TrackingRate), DriveRates)
        End Get

        Set(ByVal Value As DriveRates)
            ' Rates other than the three below send no command, but the cached rate still changes.
            If ctrStatus.TrackingRate = SwapSolarLunar(Value) Then Exit Property

            Select Case Value

                Case DriveRates.driveSidereal
                    ' #0T# - Sets tracking rate to sidereal
                    TelescopeCommandBlind("#0T#")
                Case DriveRates.driveSolar
                    TelescopeCommandBlind("#1T#")
                Case DriveRates.driveLunar
                    TelescopeCommandBlind("#2T#")
            End Select

            ctrStatus.TrackingRate = CByte(SwapSolarLunar(Value))
            ctrStatus.AtHome = False
        End Set
    End Property

    ''' <summary>
    ''' The controller counts 0 sidereal, 1 solar and 2 lunar, as the commands above; DriveRates counts
    ''' lunar 1 and solar 2. The same swap turns either count into the other.
    ''' </summary>
    Private Function SwapSolarLunar(ByVal Value As Integer) As Integer
        If Value = 1 Or Value = 2 Then Return 3 - Value
        Return Value
    End Function

    Public Sub TargetDeclination(ByVal Value As Double)

        TelescopeCommandBlind("#:Sd " & DegreesToDMS(Value) & "#")

    End Sub

    Public Sub TargetRightAscension(ByVal Value As Double)

        TelescopeCommandBlind("#:Sr " & HoursToHMS(Value) & "#")

    End Sub

    ''' <summary>
    ''' AtPark is cleared first. If the mount is already synced, no command is sent. Basic mode
    ''' syncs on the stored park coordinates, which sets Sync.
    ''' </summary>
    Public Sub Unpark()

        If ctrStatus.AtPark = False Then Exit Sub

        ctrStatus.AtPark = False

        If ctrStatus.Sync Then Exit Sub

        If ASCOMFirmware Then
            ' Command mode enhanced
            ' #:hF#, Reset telescope position to Factory defaults
            TelescopeCommandBlind("#:hF#")
            ' #->S#, Start tracking
            TelescopeCommandBlind("#->S#")
        Else
            ' Command mode basic
            TargetDeclination(TelescopeParkPositionDeclination)
            TargetRightAscension(TelescopeParkPositionRightAscension)
            SyncToTarget()
        End If

    End Sub

End Module
