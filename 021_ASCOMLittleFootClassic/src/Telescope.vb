' Exposes a serial-connected mount to ASCOM clients as a COM telescope driver by implementing
' ITelescope, and registers both itself and the companion focuser with the ASCOM profile when the
' assembly is COM-registered. Nearly every member first calls CheckConnect with the telescope
' driver type and a label naming itself. It then either forwards to modTelescopeFunction,
' modSerial and the Telescope* helpers, or answers from fields held here. Shared mount state comes
' from ctrStatus, whose AtPark, Tracking and Sync flags gate slewing, syncing, guiding and
' tracking changes. Refusals use Err.Raise with vbObjectError plus 403 for a missing or
' out-of-range value, 406 when parked, 407 when not synced and 411 when not tracking, while
' unsupported members throw the ASCOM not-implemented exceptions.
Option Strict Off
Option Explicit On

Imports ASCOM
Imports ASCOM.Helper
Imports ASCOM.Interface
Imports System.Runtime.InteropServices
Imports System.Math
Imports System.IO.Ports

''' <summary>
''' The fixed Guid is the COM class identity that registration records and clients bind to, so
''' changing it leaves earlier registrations pointing at a class id that no longer exists.
''' </summary>
<ClassInterface(ClassInterfaceType.None), Guid("25f2b32d-e41f-4026-a429-9c55078b5881")> Public Class Telescope
  Implements ITelescope

#Region "COM Registration and Profile Access"
  ' Register or unregister driver for ASCOM
  Private Shared s_csDriverID As String = "ASCOM.LittleFootClassic.Telescope"
  ''' <summary>
  ''' Written to the profile at registration and also returned by Description, so the chooser and a
  ''' connected client see the same text.
  ''' </summary>
  Private Shared s_csDriverDescription As String = "LittleFootClassic"

#Region "ASCOM Registration"
  ''' <summary>
  ''' Registers the driver under its ProgID when bRegister is True, or removes it when False, then
  ''' does the same for the focuser driver so both always move together.
  ''' </summary>
  Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
    Dim P As New Helper.Profile
    ' The device type is set before Register or Unregister so the entry is written to, or removed
    ' from, the telescope section of the profile.
    P.DeviceTypeV = "Telescope"

    If bRegister Then
      P.Register(s_csDriverID, s_csDriverDescription)
    Else
      P.Unregister(s_csDriverID)
    End If

    ' ReleaseComObject throws when its argument is not a COM wrapper; the empty Catch lets
    ' registration carry on to the focuser step either way.
    Try
      Marshal.ReleaseComObject(P)
    Catch ex As Exception
    End Try
    P = Nothing

    ' Focuser registration follows in the same direction, so registering or unregistering this
    ' assembly handles both drivers in one pass.
    Focuser.RegUnregASCOM(bRegister)

  End Sub

  ''' <summary>
  ''' Called during COM registration of the assembly; the Type argument is not needed because the
  ''' IDs used are fixed in the shared fields above.
  ''' </summary>
  <ComRegisterFunction()> _
  Public Shared Sub RegisterASCOM(ByVal T As Type)
    RegUnregASCOM(True)
  End Sub

  ''' <summary>
  ''' Called during COM unregistration; mirrors RegisterASCOM and removes both the telescope and
  ''' focuser entries.
  ''' </summary>
  <ComUnregisterFunction()> _
  Public Shared Sub UnregisterASCOM(ByVal T As Type)
    RegUnregASCOM(False)

   End Sub

#End Region
#End Region

#Region "Declaraions"
  ''' <summary>
  ''' One AxisRates object per axis, in the order primary, secondary, tertiary; the bound (2) gives
  ''' the three slots 0 to 2 that AxisRates() maps onto.
  ''' </summary>
  Private arsAxisRates(2) As AxisRates
  Private trsTrackingRates As TrackingRates
  ''' <summary>
  ''' The site flags start True so the site getters answer before any client has written a value; a
  ''' rejected write clears the flag and makes the getter raise 403 until a valid write.
  ''' </summary>
  Private bolSetSiteElevation As Boolean = True
  Private bolSetSiteLatitude As Boolean = True
  Private bolSetSiteLongitude As Boolean = True
  ''' <summary>
  ''' Settle time and both targets start unset, so their getters raise 403, and SlewToTargetAsync
  ''' refuses, until a valid value has been written.
  ''' </summary>
  Private bolSetSlewSettleTime As Boolean = False
  Private bolSetTargetDeclination As Boolean = False
  Private bolSetTargetRightAscension As Boolean = False
  Private dblTargetDeclination As Double
  Private dblTargetRightAscension As Double
  ''' <summary>
  ''' GetTickCount value at which the last pulse ends; PulseGuide sets it and IsPulseGuiding
  ''' compares against it.
  ''' </summary>
  Private lonPulseGuideEnd As Long
  ''' <summary>
  ''' Held only in this object after a range check in SlewSettleTime; nothing is sent to the mount.
  ''' </summary>
  Private shtSlewSettleTime As Short
#End Region

#Region "Sub New"
  ''' <summary>
  ''' Builds the per-axis rate objects and the tracking-rate list that AxisRates() and TrackingRates
  ''' hand back, so those return the same instances for the whole life of the driver.
  ''' </summary>
  Sub New()
    arsAxisRates(0) = New AxisRates(TelescopeAxes.axisPrimary)
    arsAxisRates(1) = New AxisRates(TelescopeAxes.axisSecondary)
    arsAxisRates(2) = New AxisRates(TelescopeAxes.axisTertiary)
    trsTrackingRates = New TrackingRates

    ' Runs on every construction of the driver object, before any client has set Connected.
    ShowFocuserHandbox(SetupFocuserHandBox)
  End Sub
#End Region

#Region "Class Methods"
  ''' <summary>
  ''' Refuses with 406 while parked; otherwise hands the abort straight to the telescope function
  ''' module.
  ''' </summary>
  Public Sub AbortSlew() Implements ITelescope.AbortSlew
    CheckConnect(DriverType.Telescope, "Methode AbortSlew()")

    If ctrStatus.AtPark Then
      Err.Raise(vbObjectError + &H406, "LittleFootExpress", "Methode AbortSlew() ...scope is parked! ErrorCode: 406")
    End If

    modTelescopeFunction.AbortSlew()
  End Sub

  ''' <summary>
  ''' Raw is ignored and the text is passed unchanged; PulseGuide sends its guide strings through
  ''' this method, so they pass CheckConnect a second time.
  ''' </summary>
  Public Sub CommandBlind(ByVal Command As String, Optional ByVal Raw As Boolean = False) Implements ITelescope.CommandBlind
    CheckConnect(DriverType.Telescope, "Methode CommandBlind()")

    TelescopeCommandBlind(Command)

  End Sub

  ''' <summary>
  ''' Raw is ignored; the reply is interpreted by TelescopeCommandBool and returned as is.
  ''' </summary>
  Public Function CommandBool(ByVal Command As String, Optional ByVal Raw As Boolean = False) As Boolean Implements ITelescope.CommandBool
    CheckConnect(DriverType.Telescope, "Function CommandBool()")

    Return (TelescopeCommandBool(Command))

  End Function

  ''' <summary>
  ''' Raw is ignored; the string reply from TelescopeCommandString is returned unchanged.
  ''' </summary>
  Public Function CommandString(ByVal Command As String, Optional ByVal Raw As Boolean = False) As String Implements ITelescope.CommandString
    CheckConnect(DriverType.Telescope, "Function CommandString()")

    Return (TelescopeCommandString(Command))

  End Function

  ''' <summary>
  ''' Homing is refused with 406 while parked, matching CanFindHome, which always reports True.
  ''' </summary>
  Public Sub FindHome() Implements ITelescope.FindHome
    CheckConnect(DriverType.Telescope, "Methode FindHome()")

    If ctrStatus.AtPark Then
      Err.Raise(vbObjectError + &H406, "LittleFootExpress", "Methode FindHome() ...scope is parked! ErrorCode: 406")
    Else
      modTelescopeFunction.FindHome()
    End If
  End Sub

  ''' <summary>
  ''' Maps the axis enum to its slot in arsAxisRates; any value outside the three known axes returns
  ''' Nothing rather than raising.
  ''' </summary>
  Public Function AxisRates(ByVal Axis As TelescopeAxes) As IAxisRates Implements ITelescope.AxisRates
    CheckConnect(DriverType.Telescope, "Methode AxisRates()")

    Select Case Axis
      Case TelescopeAxes.axisPrimary
        Return arsAxisRates(0)
      Case TelescopeAxes.axisSecondary
        Return arsAxisRates(1)
      Case TelescopeAxes.axisTertiary
        Return arsAxisRates(2)
      Case Else
        Return Nothing
    End Select
  End Function

  ''' <summary>
  ''' Always False, in step with MoveAxis, which throws for every axis.
  ''' </summary>
  Public Function CanMoveAxis(ByVal Axis As TelescopeAxes) As Boolean Implements ITelescope.CanMoveAxis
    CheckConnect(DriverType.Telescope, "Function CanMoveAxis()")

    Return (False)
  End Function

  Public Sub MoveAxis(ByVal Axis As TelescopeAxes, ByVal Rate As Double) Implements ITelescope.MoveAxis
    CheckConnect(DriverType.Telescope, "Methode MoveAxis()")

    Throw New MethodNotImplementedException("Methode MoveAxis()")
  End Sub

  ''' <summary>
  ''' Forwards only when not already parked, so a repeated Park is a silent no-op rather than an
  ''' error.
  ''' </summary>
  Public Sub Park() Implements ITelescope.Park
    CheckConnect(DriverType.Telescope, "Methode Park()")

    If Not ctrStatus.AtPark Then
      modTelescopeFunction.Park()
    End If
  End Sub

  ''' <summary>
  ''' Sends a timed guide pulse as a four-digit millisecond field and records when it should end so
  ''' IsPulseGuiding can report it without asking the mount.
  ''' </summary>
  Public Sub PulseGuide(ByVal Direction As GuideDirections, ByVal Duration As Integer) Implements ITelescope.PulseGuide
    CheckConnect(DriverType.Telescope, "Methode Pulse Guide()")

    ' Accepts 1 to 9999, the values that fit the four-digit field; 0 or 10000 raise 403. The range
    ' is checked before the park state, so an out-of-range duration reports 403 even while parked.
    If Duration > 0 And Duration < 10000 Then
      If Not ctrStatus.AtPark Then
        ' Pads to four digits, e.g. Duration 250 gives "0250", and guideNorth then sends
        ' "#:Mgn0250#".
        Dim strDuration As String = Format(Duration, "0000")

        Select Case Direction
          Case GuideDirections.guideNorth
            CommandBlind("#:Mgn" & strDuration & "#")
          Case GuideDirections.guideEast
            CommandBlind("#:Mge" & strDuration & "#")
          Case GuideDirections.guideSouth
            CommandBlind("#:Mgs" & strDuration & "#")
          Case GuideDirections.guideWest
            CommandBlind("#:Mgw" & strDuration & "#")
        End Select

        ' Example: with GetTickCount at 100000 and Duration 250 this stores 100250, and
        ' IsPulseGuiding reads True until the tick count reaches 100250. A direction outside the
        ' four cases sends nothing but still sets the end time.
        lonPulseGuideEnd = GetTickCount() + Duration

      Else
        Err.Raise(vbObjectError + &H406, "LittleFootExpress", "Methode PulseGuide() ...scope is parked! ErrorCode: 406")
      End If

    Else
      Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Methode PulseGuide() ...value out of range. ErrorCode: 403")
    End If
  End Sub

  ''' <summary>
  ''' Unlike Park and Unpark, there is no park-state check here; the current position is handed to
  ''' the function module as is.
  ''' </summary>
  Public Sub SetPark() Implements ITelescope.SetPark
    CheckConnect(DriverType.Telescope, "Methode SetPark()")

    modTelescopeFunction.SetPark()
  End Sub

  ''' <summary>
  ''' No CheckConnect here, so the setup dialog can be opened while disconnected, e.g. to choose a
  ''' port first.
  ''' </summary>
  Public Sub SetupDialog() Implements ITelescope.SetupDialog
    modUtil.SetupDialog(DriverType.Telescope)
  End Sub

  Public Sub SlewToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescope.SlewToAltAz
    CheckConnect(DriverType.Telescope, "Methode SlewToAltAz()")

    Throw New MethodNotImplementedException("Methode SlewToAltAz()")
  End Sub

  Public Sub SlewToAltAzAsync(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescope.SlewToAltAzAsync
    CheckConnect(DriverType.Telescope, "Methode SlewToAltAsync()")

    Throw New MethodNotImplementedException("Methode SlewToAltAzAsync()")
  End Sub

  ''' <summary>
  ''' Declination is written before right ascension; an out-of-range value raises from its setter
  ''' and stops the call before any slew starts, and that target is left marked unset.
  ''' </summary>
  Public Sub SlewToCoordinates(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescope.SlewToCoordinates
    CheckConnect(DriverType.Telescope, "Methode SlewToCoordinates()")

    TargetDeclination = Declination
    TargetRightAscension = RightAscension
    SlewToTarget()
  End Sub

  ''' <summary>
  ''' Same target handling as SlewToCoordinates but returns once the slew has been started rather
  ''' than when it ends.
  ''' </summary>
  Public Sub SlewToCoordinatesAsync(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescope.SlewToCoordinatesAsync
    CheckConnect(DriverType.Telescope, "Methode SlewToCoordinatesAsync()")

    TargetDeclination = Declination
    TargetRightAscension = RightAscension
    Call SlewToTargetAsync()
  End Sub

  ''' <summary>
  ''' Starts the slew through SlewToTargetAsync, so any refusal raised there propagates before the
  ''' loop; it then polls Slewing once a second and returns when Slewing reads False.
  ''' </summary>
  Public Sub SlewToTarget() Implements ITelescope.SlewToTarget
    CheckConnect(DriverType.Telescope, "Methode SlewToTarget()")

    SlewToTargetAsync()

    Do While Slewing = True
      WaitForMilliseconds(1000)
    Loop
  End Sub

  ''' <summary>
  ''' Checks run in a fixed order: parked (406), then not tracking (411), then not synced (407),
  ''' then either target unset (403). Only when all pass is the slew started.
  ''' </summary>
  Public Sub SlewToTargetAsync() Implements ITelescope.SlewToTargetAsync
    CheckConnect(DriverType.Telescope, "Method SlewToTargetAsync()")

    If Not ctrStatus.AtPark Then
      If ctrStatus.Tracking Then
        If ctrStatus.Sync Then
          If bolSetTargetDeclination And bolSetTargetRightAscension Then
            ' The shared status is marked as slewing before the command is issued.
            ctrStatus.Slewing = True
            Call modTelescopeFunction.SlewToTargetAsync()
          Else
            Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Method SlewToTargetAsync() ...value not set. ErrorCode: 403")
          End If

        Else
          Err.Raise(vbObjectError + &H407, "LittleFootExpress", "Method SlewToTargetAsync() ...scope is not sync. ErrorCode: 407")
        End If
      Else
        Err.Raise(vbObjectError + &H411, "LittleFootExpress", "Method SlewToTargetAsync() ...scode not tracking ErrorCode: 411")
      End If

    Else
      Err.Raise(vbObjectError + &H406, "LittleFootExpress", "Method SlewToTargetAsync() ...scope is parked! ErrorCode: 406")
    End If
  End Sub

  Public Sub SyncToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescope.SyncToAltAz
    CheckConnect(DriverType.Telescope, "Method SyncToAltAz()")

    Throw New MethodNotImplementedException("Method SyncToAltAz()")
  End Sub

  ''' <summary>
  ''' Right ascension is written before declination here; each setter validates and stores its value
  ''' and passes it to the function module before the sync is requested.
  ''' </summary>
  Public Sub SyncToCoordinates(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescope.SyncToCoordinates
    CheckConnect(DriverType.Telescope, "Method SyncToCoordinates()")

    TargetRightAscension = RightAscension
    TargetDeclination = Declination
    Call SyncToTarget()

  End Sub

  ''' <summary>
  ''' Requires only that the mount is unparked (406) and tracking (411); unlike SlewToTargetAsync,
  ''' it checks neither the Sync flag nor whether both targets are set.
  ''' </summary>
  Public Sub SyncToTarget() Implements ITelescope.SyncToTarget
    CheckConnect(DriverType.Telescope, "Methode SyncToTarget()")

    If Not ctrStatus.AtPark Then
      If ctrStatus.Tracking Then
        Call modTelescopeFunction.SyncToTarget()
      Else
        Err.Raise(vbObjectError + &H411, "LittleFootExpress", "Methode SyncToTarget() ...scode not tracking ErrorCode: 411")
      End If

    Else
      Err.Raise(vbObjectError + &H406, "LittleFootExpress", "Methode SyncToTarget() ...scope is parked! ErrorCode: 406")
    End If
  End Sub

  ''' <summary>
  ''' Forwards only when parked, so Unpark on an unparked mount does nothing and raises nothing.
  ''' </summary>
  Public Sub Unpark() Implements ITelescope.Unpark
    CheckConnect(DriverType.Telescope, "Method Unpark()")

    If ctrStatus.AtPark Then
      Call modTelescopeFunction.Unpark()
    End If
  End Sub

#End Region

#Region "Class Properties"
  ''' <summary>
  ''' Reads and writes go through GuideRateRightAscension, so reads return 0.0 and writes raise that
  ''' setter's not-implemented exception.
  ''' </summary>
  Public Property GuideRateDeclination() As Double Implements ITelescope.GuideRateDeclination
    Get
      CheckConnect(DriverType.Telescope, "Property Get GuideRateDeclination()")

      Return GuideRateRightAscension
    End Get
    Set(ByVal value As Double)
	    CheckConnect(DriverType.Telescope, "Property Set GuideRateDeclination()")

	    GuideRateRightAscension = value
    End Set
  End Property

  ''' <summary>
  ''' Reads return a fixed 0.0; writes throw, in line with CanSetGuideRates, which always reports
  ''' False.
  ''' </summary>
  Public Property GuideRateRightAscension() As Double Implements ITelescope.GuideRateRightAscension
    Get
      CheckConnect(DriverType.Telescope, "Property Get GuideRateRightAscension()")

      Return (0.0)
    End Get
    Set(ByVal value As Double)
      CheckConnect(DriverType.Telescope, "Property Set GuideRateDeclination()")

      Throw New PropertyNotImplementedException("Property Set GuideRateRightAscension", True)
    End Set
  End Property

	''' <summary>
	''' Elevation is read from and written to TelescopeElevation; the flag only decides whether the
	''' getter answers or raises 403.
	''' </summary>
	Public Property SiteElevation() As Double Implements ITelescope.SiteElevation
    Get
      CheckConnect(DriverType.Telescope, "Property Get SiteElevation()")

      If bolSetSiteElevation Then
        Return TelescopeElevation
      Else
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Get SiteElevation ...value not set. ErrorCode: 403")
        Return (Nothing)
      End If
    End Get
    Set(ByVal value As Double)
        CheckConnect(DriverType.Telescope, "Property Set SiteElevation()")

        ' Valid range is 0 to 10000 inclusive; a value outside it clears the flag, so later reads
        ' raise 403 until a valid value is written.
        If value < 0.0 Or value > 10000.0 Then
        bolSetSiteElevation = False
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Set SiteElevation() ...value out of range. ErrorCode: 403")
      Else
        TelescopeElevation = value
        bolSetSiteElevation = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' ASCOMFirmware decides whether latitude is read from and written to the mount or to the
  ''' software store; getter and setter use the same switch so a written value reads back from the
  ''' same place.
  ''' </summary>
  Public Property SiteLatitude() As Double Implements ITelescope.SiteLatitude
    Get
      CheckConnect(DriverType.Telescope, "Property Get SiteLatitude()")

      If bolSetSiteLatitude Then
        If ASCOMFirmware Then
          Return TelescopeLatitudeHardware()
        Else
          Return TelescopeLatitudeSoftware()
        End If
      Else
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Get SiteLatitude ...value not set. ErrorCode: 403")
        Return (Nothing)
      End If
    End Get
    Set(ByVal value As Double)
        CheckConnect(DriverType.Telescope, "Property Set SiteLatitude()")

        ' Accepts -90 to 90 inclusive; a rejected value clears the flag without changing the
        ' stored latitude.
        If value < -90.0 Or value > 90.0 Then
        bolSetSiteLatitude = False
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Set SiteLatitude() ...value out of range. ErrorCode: 403")
      Else
        If ASCOMFirmware Then
          TelescopeLatitudeHardware = value
        Else
          TelescopeLatitudeSoftware = value
        End If

        bolSetSiteLatitude = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Same pattern as SiteLatitude with a range of -180 to 180 inclusive, again switching between
  ''' mount and software storage on ASCOMFirmware.
  ''' </summary>
  Public Property SiteLongitude() As Double Implements ITelescope.SiteLongitude
    Get
      CheckConnect(DriverType.Telescope, "Property Get SiteLongitude()")

      If bolSetSiteLongitude Then
        If ASCOMFirmware Then
          Return TelescopeLongitudeHardware()
        Else
          Return TelescopeLongitudeSoftware()
        End If
      Else
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Get SiteLongitude ...value not set. ErrorCode: 403")
        Return (Nothing)
      End If
    End Get
    Set(ByVal value As Double)
        CheckConnect(DriverType.Telescope, "Property Set SiteLongitude()")

        If value < -180.0 Or value > 180.0 Then
        bolSetSiteLongitude = False
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Set SiteLongitude() ...value out of range. ErrorCode: 403")
      Else
        If ASCOMFirmware Then
          TelescopeLongitudeHardware = value
        Else
          TelescopeLongitudeSoftware = value
        End If

        bolSetSiteLongitude = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reads raise 403 until a value from 0 to 1000 has been written; an out-of-range write clears
  ''' the flag again, even if a valid value was set before.
  ''' </summary>
  Public Property SlewSettleTime() As Short Implements ITelescope.SlewSettleTime
    Get
      CheckConnect(DriverType.Telescope, "Property Get SlewSettleTime()")

      If bolSetSlewSettleTime Then
        Return shtSlewSettleTime
      Else
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Get SlewSettleTime ...value not set. ErrorCode: 403")
        Return (Nothing)
      End If
    End Get
    Set(ByVal value As Short)
        CheckConnect(DriverType.Telescope, "Property Set SlewSettleTime()")

        If value < 0 Or value > 1000 Then
        bolSetSlewSettleTime = False
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Set SlewSettleTime() ...value out of range. ErrorCode: 403")
      Else
        shtSlewSettleTime = value
        bolSetSlewSettleTime = True
      End If
    End Set
  End Property

  ''' <summary>
  ''' Chooses between the mount's sidereal time and a software value on the ASCOMHardware switch,
  ''' which is also the switch UTCDate uses.
  ''' </summary>
  Public ReadOnly Property SiderealTime() As Double Implements ITelescope.SiderealTime
    Get
      Dim dblSiderealTime As Double

      CheckConnect(DriverType.Telescope, "Property Get SiderealTime")

      If ASCOMHardware Then
        dblSiderealTime = modTelescopeFunction.SiderealTimeHardware
      Else
        dblSiderealTime = modTelescopeFunction.SiderealTimeSoftware()
      End If

      Return dblSiderealTime

    End Get
  End Property

  ''' <summary>
  ''' The local copy serves reads; the function module receives the same value on every valid write,
  ''' and that value is what later slews and syncs use.
  ''' </summary>
  Public Property TargetDeclination() As Double Implements ITelescope.TargetDeclination
    Get
      CheckConnect(DriverType.Telescope, "Property Get TargetDeclination()")

      If bolSetTargetDeclination Then
        Return dblTargetDeclination
      Else
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Get TargetDeclination() ...value not set. ErrorCode: 403")
        Return (Nothing)
      End If
    End Get
    Set(ByVal value As Double)
        CheckConnect(DriverType.Telescope, "Property Set TargetDeclination()")

        ' Accepts -90 to 90 inclusive; a rejected value clears the flag, so SlewToTargetAsync
        ' raises 403 until declination is written again.
        If value < -90.0 Or value > 90.0 Then
        bolSetTargetDeclination = False
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Set TargetDeclination() ...value out of range. ErrorCode: 403")
      Else
        bolSetTargetDeclination = True
        dblTargetDeclination = value
        modTelescopeFunction.TargetDeclination(value)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Right ascension is taken in hours, accepted from 0 to 24 inclusive; otherwise it follows the
  ''' same store-and-forward pattern as TargetDeclination.
  ''' </summary>
  Public Property TargetRightAscension() As Double Implements ITelescope.TargetRightAscension
    Get
      CheckConnect(DriverType.Telescope, "Property Get TargetRightAscension()")

      If bolSetTargetRightAscension Then
        Return dblTargetRightAscension
      Else
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Get TargetRightAscension() ...value not set. ErrorCode: 403")
        Return (Nothing)
      End If
    End Get
    Set(ByVal value As Double)
        CheckConnect(DriverType.Telescope, "Property Set TargetRightAscension()")

        If value < 0.0 Or value > 24.0 Then
        bolSetTargetRightAscension = False
        Err.Raise(vbObjectError + &H403, "LittleFootExpress", "Property Set TargetRightAscension() ...value out of range. ErrorCode: 403")
      Else
        bolSetTargetRightAscension = True
        dblTargetRightAscension = value
        modTelescopeFunction.TargetRightAscension(value)
      End If
    End Set
  End Property

  ''' <summary>
  ''' Reads come from the function module; writes are refused with 406 while parked, since tracking
  ''' cannot be changed on a parked mount.
  ''' </summary>
  Public Property Tracking() As Boolean Implements ITelescope.Tracking
    Get
      CheckConnect(DriverType.Telescope, "Property Get Tracking()")

      Return modTelescopeFunction.Tracking
    End Get
    Set(ByVal value As Boolean)
      CheckConnect(DriverType.Telescope, "Property Let Tracking()")

      If Not ctrStatus.AtPark Then
        modTelescopeFunction.Tracking = value
      Else
        Err.Raise(vbObjectError + &H406, "LittleFootExpress", "Property Set Tracking() ...scope is parked! ErrorCode: 406")
      End If

    End Set
  End Property

  Public ReadOnly Property Altitude() As Double Implements ITelescope.Altitude
    Get
      CheckConnect(DriverType.Telescope, "Property Get Alititude()")

      Return modTelescopeFunction.Altitude
    End Get
  End Property

  ''' <summary>
  ''' Aperture area, aperture diameter and focal length are each returned from their own helper,
  ''' with no caching here.
  ''' </summary>
  Public ReadOnly Property ApertureArea() As Double Implements ITelescope.ApertureArea
    Get
      CheckConnect(DriverType.Telescope, "Property Get ApertureArea()")

      Return TelescopeApertureArea()
    End Get
  End Property

  Public ReadOnly Property ApertureDiameter() As Double Implements ITelescope.ApertureDiameter
    Get
      CheckConnect(DriverType.Telescope, "Property Get ApertureDiameter()")

      Return TelescopeApertureDiameter()
    End Get
  End Property

  ''' <summary>
  ''' AtHome and AtPark report the shared status flags directly, without querying the mount on each
  ''' read.
  ''' </summary>
  Public ReadOnly Property AtHome() As Boolean Implements ITelescope.AtHome
    Get
      CheckConnect(DriverType.Telescope, "Property Get AtHome()")

      Return (ctrStatus.AtHome)
    End Get
  End Property

  Public ReadOnly Property AtPark() As Boolean Implements ITelescope.AtPark
    Get
      CheckConnect(DriverType.Telescope, "Property Get AtPark()")

      Return (ctrStatus.AtPark)
    End Get
  End Property

  Public ReadOnly Property Declination() As Double Implements ITelescope.Declination
    Get
      CheckConnect(DriverType.Telescope, "Property Get Declination()")

      Return modTelescopeFunction.Declination
    End Get
  End Property

  ''' <summary>
  ''' Reads give 0.0 and writes throw, matching CanSetDeclinationRate, which always reports False.
  ''' </summary>
  Public Property DeclinationRate() As Double Implements ITelescope.DeclinationRate
    Get
      CheckConnect(DriverType.Telescope, "Property Get DeclinationRate()")

      Return (0.0)
    End Get
    Set(ByVal value As Double)
		CheckConnect(DriverType.Telescope, "Property Let DeclinationRate()")

		Throw New PropertyNotImplementedException("Declination()", True)
    End Set
  End Property

  ''' <summary>
  ''' Always False, and setting it throws, so clients must apply refraction themselves.
  ''' </summary>
  Public Property DoesRefraction() As Boolean Implements ITelescope.DoesRefraction
    Get
      CheckConnect(DriverType.Telescope, "Property Get DoesRefraction()")

      Return (False)
    End Get
    Set(ByVal value As Boolean)
        CheckConnect(DriverType.Telescope, "Property Set DoesRefraction()")

        Throw New PropertyNotImplementedException("Property Set DoesRefraction()", True)
    End Set
  End Property

  ''' <summary>
  ''' Coordinates are always reported as local topocentric.
  ''' </summary>
  Public ReadOnly Property EquatorialSystem() As EquatorialCoordinateType Implements ITelescope.EquatorialSystem
    Get
      CheckConnect(DriverType.Telescope, "Property Get EquatorialSystem()")

      Return (EquatorialCoordinateType.equLocalTopocentric)
    End Get
  End Property

  Public ReadOnly Property FocalLength() As Double Implements ITelescope.FocalLength
    Get
      CheckConnect(DriverType.Telescope, "Property Get FocalLength()")

      Return TelescopeFocalLength()
    End Get
  End Property

  ''' <summary>
  ''' True while the stored end time is still ahead of the current tick count; before any pulse the
  ''' field is 0, so this reads False.
  ''' </summary>
  Public ReadOnly Property IsPulseGuiding() As Boolean Implements ITelescope.IsPulseGuiding
    Get
      CheckConnect(DriverType.Telescope, "Property Get IsPulseGuiding()")

      If lonPulseGuideEnd > GetTickCount() Then
        Return (True)
      Else
        Return (False)
      End If
    End Get
  End Property

	Public ReadOnly Property RightAscension() As Double Implements ITelescope.RightAscension
    Get
      CheckConnect(DriverType.Telescope, "Property Get RightAscension()")

      Return modTelescopeFunction.RightAscension
    End Get

  End Property

  ''' <summary>
  ''' Both directions throw without calling CheckConnect first, so the not-implemented exception is
  ''' raised even while disconnected.
  ''' </summary>
  Public Property RightAscensionRate() As Double Implements ITelescope.RightAscensionRate
    Get
      Throw New PropertyNotImplementedException("Property Get RightAscensionRate()", False)
    End Get
    Set(ByVal value As Double)
        Throw New PropertyNotImplementedException("Property Set RightAscensionRate()", True)
    End Set
  End Property

  ''' <summary>
  ''' Reads come from the shared status while writes go to the function module; whether a write is
  ''' allowed is reported by CanSetPierSide.
  ''' </summary>
  Public Property SideOfPier() As PierSide Implements ITelescope.SideOfPier
    Get
      CheckConnect(DriverType.Telescope, "Property Get SideOfPier()")

      Return ctrStatus.PierOfSide
    End Get
    Set(ByVal value As PierSide)
      CheckConnect(DriverType.Telescope, "Property Set SideOfPier()")

      modTelescopeFunction.SideOfPier = value
    End Set
  End Property

  Public ReadOnly Property Slewing() As Boolean Implements ITelescope.Slewing
    Get
	  CheckConnect(DriverType.Telescope, "Property Get Slewing()")

	  Return modTelescopeFunction.Slewing
    End Get
  End Property

  ''' <summary>
  ''' Writes are refused with 406 while parked; valid choices are those in the TrackingRates list
  ''' built in New.
  ''' </summary>
  Public Property TrackingRate() As DriveRates Implements ITelescope.TrackingRate
    Get
      CheckConnect(DriverType.Telescope, "Property Get TrackingRate()")

      Return modTelescopeFunction.TrackingRate
    End Get
    Set(ByVal value As DriveRates)
        CheckConnect(DriverType.Telescope, "Property Let TrackingRate()")

        If Not ctrStatus.AtPark Then
        modTelescopeFunction.TrackingRate = value
      Else
        Err.Raise(vbObjectError + &H406, "LittleFootExpress", "Property Let TrackingRate() ...scope is parked! ErrorCode: 406")
      End If
    End Set
  End Property

  Public ReadOnly Property TrackingRates() As ITrackingRates Implements ITelescope.TrackingRates
    Get
      CheckConnect(DriverType.Telescope, "Property Get TrackingRates()")

      Return trsTrackingRates
    End Get
  End Property

  ''' <summary>
  ''' ASCOMHardware decides whether the date is read from and written to the mount clock or to the
  ''' software source; getter and setter share the switch.
  ''' </summary>
  Public Property UTCDate() As Date Implements ITelescope.UTCDate
    Get
      Dim datDate As Date

      CheckConnect(DriverType.Telescope, "Property Get UTCDate()")

      If ASCOMHardware Then
        datDate = TelescopeUTCDateHardware()
      Else
        datDate = TelescopeUTCDateSoftware()
      End If

      Return datDate

    End Get
    Set(ByVal value As Date)
        CheckConnect(DriverType.Telescope, "Property Set UTCDate()")

        If ASCOMHardware Then
        TelescopeUTCDateHardware = value
      Else
        TelescopeUTCDateSoftware = value
      End If
    End Set
  End Property

  Public ReadOnly Property Azimuth() As Double Implements ITelescope.Azimuth
    Get
      CheckConnect(DriverType.Telescope, "Property Get Azimuth()")

      Return modTelescopeFunction.Azimuth
    End Get
  End Property

  Public ReadOnly Property CanFindHome() As Boolean Implements ITelescope.CanFindHome
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanFindHome()")

      Return True
    End Get
  End Property

  Public ReadOnly Property CanPark() As Boolean Implements ITelescope.CanPark
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanPark()")

      Return True
    End Get
  End Property

  Public ReadOnly Property CanPulseGuide() As Boolean Implements ITelescope.CanPulseGuide
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanPulseGuide()")

      Return True
    End Get
  End Property

  Public ReadOnly Property CanSetDeclinationRate() As Boolean Implements ITelescope.CanSetDeclinationRate
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSetDeclinationRate()")

      Return False
    End Get
  End Property

  Public ReadOnly Property CanSetGuideRates() As Boolean Implements ITelescope.CanSetGuideRates
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSetGuideRate()")

      Return False
    End Get
  End Property

  Public ReadOnly Property CanSetPark() As Boolean Implements ITelescope.CanSetPark
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSetPark()")

      Return True
    End Get
  End Property

  ''' <summary>
  ''' True only when the mount reports German polar alignment; because it reads AlignmentMode, it
  ''' depends on the mount's reported mode.
  ''' </summary>
  Public ReadOnly Property CanSetPierSide() As Boolean Implements ITelescope.CanSetPierSide
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSetPierSide()")

      If AlignmentMode = ASCOM.Interface.AlignmentModes.algGermanPolar Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property CanSetRightAscensionRate() As Boolean Implements ITelescope.CanSetRightAscensionRate
    Get
      CheckConnect(DriverType.Telescope, "Property CanSetRightAscensionRate()")

      Return False
    End Get
  End Property

  Public ReadOnly Property CanSetTracking() As Boolean Implements ITelescope.CanSetTracking
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSetTracking()")

      Return True
    End Get
  End Property

  Public ReadOnly Property CanSlew() As Boolean Implements ITelescope.CanSlew
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSlew()")

      Return True
    End Get
  End Property

  ''' <summary>
  ''' True only for alt-azimuth alignment; CanSlewAltAzAsync below uses the same test.
  ''' </summary>
  Public ReadOnly Property CanSlewAltAz() As Boolean Implements ITelescope.CanSlewAltAz
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSlewAltAz()")

      If AlignmentMode = ASCOM.Interface.AlignmentModes.algAltAz Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property CanSlewAltAzAsync() As Boolean Implements ITelescope.CanSlewAltAzAsync
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSlewAltAzAsync()")

      If AlignmentMode = ASCOM.Interface.AlignmentModes.algAltAz Then
        Return True
      Else
        Return False
      End If
    End Get
  End Property

  Public ReadOnly Property CanSlewAsync() As Boolean Implements ITelescope.CanSlewAsync
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSlewAsync()")

      Return True

    End Get
  End Property

  Public ReadOnly Property CanSync() As Boolean Implements ITelescope.CanSync
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSync()")

      Return True
    End Get
  End Property

  Public ReadOnly Property CanSyncAltAz() As Boolean Implements ITelescope.CanSyncAltAz
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanSyncAltAz()")

      Return False
    End Get
  End Property

  Public ReadOnly Property CanUnpark() As Boolean Implements ITelescope.CanUnpark
    Get
      CheckConnect(DriverType.Telescope, "Property Get CanUnpark()")

      Return True
    End Get
  End Property

  ''' <summary>
  ''' Always throws the not-implemented exception after the connection check.
  ''' </summary>
  Public Function DestinationSideOfPier(ByVal RightAscension As Double, ByVal Declination As Double) As PierSide Implements ITelescope.DestinationSideOfPier
    CheckConnect(DriverType.Telescope, "Function DestinationSideOfPier()")

    Throw New ASCOM.MethodNotImplementedException("Function DestinationSideOfPier()")
  End Function

  ''' <summary>
  ''' Reports ITelescope version 2 and answers without a connection check, as Name does below.
  ''' </summary>
  Public ReadOnly Property InterfaceVersion() As Short Implements ITelescope.InterfaceVersion
    Get
      Return (2)
    End Get
  End Property

  Public ReadOnly Property Name() As String Implements ITelescope.Name
    Get
      Return ("LittleFootDriver")
    End Get
  End Property

  ''' <summary>
  ''' The getter reads the live serial state for the telescope driver type rather than a cached
  ''' flag.
  ''' </summary>
  Public Property Connected() As Boolean Implements ITelescope.Connected
    Get
      Return (modSerial.Connected(DriverType.Telescope))

    End Get
    Set(ByVal value As Boolean)
      ' The value goes to the serial module first; the state is then read back instead of trusting
      ' value, so a failed open does not trigger the status read.
      modSerial.Connected(DriverType.Telescope) = value

      If modSerial.Connected(DriverType.Telescope) Then

        ' Controller status is fetched right after a successful connect, before any other member
        ' is called.
        modTelescopeFunction.GetControllerStatus()

      End If
    End Set
  End Property


  Public ReadOnly Property DriverInfo() As String Implements ITelescope.DriverInfo
    Get
      Dim strDriverInfo As String

      strDriverInfo = My.Application.Info.Title & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision

      If My.Application.Info.CompanyName <> "" Then
        strDriverInfo = strDriverInfo & vbCrLf & (My.Application.Info.CompanyName)
      End If
      If My.Application.Info.Description <> "" Then
        ' The description is appended right after the previous text, with no space or line break
        ' between them.
        strDriverInfo = strDriverInfo & My.Application.Info.Description
      End If
      Return strDriverInfo
    End Get
  End Property

  Public ReadOnly Property DriverVersion() As String Implements ITelescope.DriverVersion
    Get
      ' Get our own assembly and report its version number
      Return My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor
    End Get
  End Property

  ''' <summary>
  ''' Returns the same description string that RegUnregASCOM writes to the profile.
  ''' </summary>
  Public ReadOnly Property Description() As String Implements ITelescope.Description
    Get
      Return s_csDriverDescription
    End Get
  End Property

  ''' <summary>
  ''' Read from the mount helper on every call; CanSetPierSide, CanSlewAltAz and CanSlewAltAzAsync
  ''' all call it, so they follow the reported alignment.
  ''' </summary>
  Public ReadOnly Property AlignmentMode() As AlignmentModes Implements ITelescope.AlignmentMode

    Get
      CheckConnect(DriverType.Telescope, "Property Get AlignmentMode()")

      Return TelescopeAlignmentMode()
    End Get
  End Property

#End Region

End Class
