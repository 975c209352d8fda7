' Keeps the driver's settings and runtime state in one module that the rest of the program shares.
' Most properties read and write named values under the single DriverID key through one ASCOM
' Helper Profile object. Each get parses the stored text and falls back to a fixed default when
' nothing is stored. The hardware latitude, longitude, time zone and UTC date properties, and the
' RoboFocuser backlash, position, limit, motor and FP properties, build command strings for the
' TelescopeCommand* and FocuserCommand* helpers instead, so every access is a round trip to the
' device. The ctr* structures and private flags hold in-memory state that is never saved, and
' ASCOMFirmware, ASCOMHardware and ASCOMLX200Format combine several stored settings into one
' value.
Option Explicit On 
Module modProfile
#Region "Win32"
    ''' <summary>
    ''' Milliseconds since Windows started, as an unsigned 32-bit count. The count wraps to zero
    ''' after about 49.7 days, so elapsed times should be taken as differences.
    ''' </summary>
    Public Declare Function GetTickCount Lib "kernel32" () As UInteger
#End Region

#Region "Declarations"
    Public Structure ControllerFocus
        Dim Absolute As Boolean
        Dim Backlash As Integer
        Dim MaxStep As Integer
        Dim Position As Integer
        Dim StepSpeed As Byte
    End Structure
    Public Structure ControllerLocation
        Dim Latitude As Double
        Dim Longitude As Double
    End Structure
    Public Structure ControllerRates
        Dim Rate16x As Byte
        Dim Rate2x As Byte
        Dim Rate8x As Byte
        Dim RateBacklash As Byte
        Dim RateGoto As Byte
    End Structure
    Public Structure ControllerSetup
        Dim ComPort As Short
        Dim FocuserHandBox As Boolean
        Dim SelectControllerType As Byte
        Dim SelectFocuserType As Boolean
        Dim UserFirmware As Boolean
        Dim UserHardware As Boolean
        Dim UserLxFormat As Boolean
    End Structure
    ''' <summary>
    ''' NoDriver is 0, the value an unset field holds, so drvSetupDriverActive reads as NoDriver
    ''' until something assigns it.
    ''' </summary>
    Public Enum DriverType
        NoDriver = 0
        Focuser = 1
        Telescope = 2
    End Enum
    Public Structure ControllerFocuserActive
        Dim AbortMove As Boolean
        Dim Absolute As Boolean
        Dim Backlash As Integer
        Dim IsMove As Integer
        Dim MaxStep As Integer
        Dim Position As Integer
        Dim StepSize As Integer
    End Structure
    Public Structure ControllerRoboFocuser
        Dim Absolute As Boolean
        Dim Backlash As Integer
        Dim MaxStep As Integer
        Dim MotorSettings As String
        Dim Position As Integer
        Dim StepDegrees As Double
    End Structure
    Public Structure ControllerStatus
        Dim AbortSlewTelescope As Boolean
        Dim AtHome As Boolean
        Dim AtPark As Boolean
        Dim ConnectPortInUse As Boolean
        Dim IsPulseGuiding As Boolean
        ''' <summary>
        ''' Holds a value of the ASCOM PierSide enumeration rather than a raw number.
        ''' </summary>
        Dim PierOfSide As ASCOM.Interface.PierSide
        Dim SetAtPark As Boolean
        Dim Slewing As Boolean
        Dim Sync As Boolean
        Dim Tracking As Boolean
        Dim TrackingRate As Byte
    End Structure
    ''' <summary>
    ''' The process has one shared instance of each structure. Any code in the program can change
    ''' these, and nothing in this module loads them from the profile or saves them back.
    ''' </summary>
    Public ctrFocuser As ControllerFocus
    Public ctrActiveFocuser As ControllerFocuserActive
    Public ctrLocation As ControllerLocation
    Public ctrRates As ControllerRates
    Public ctrSetup As ControllerSetup
    Public ctrStatus As ControllerStatus
    Public ctrRoboFocuser As ControllerRoboFocuser
#End Region

#Region "Members"
    ''' <summary>
    ''' These backing fields exist only in memory and start as False, NoDriver or 0 in each process.
    ''' Their properties below pass values straight through with no checks.
    ''' </summary>
    Private bolASCOMFocuserHandBoxActive As Boolean
    Private bolASCOMSetupFormActive As Boolean
    Private drvSetupDriverActive As DriverType
    Private intASCOMFocuserON As Integer
    ''' <summary>
    ''' Every profile read and write in this module uses this one key, so the focuser and setup
    ''' values are stored under the Telescope ID as well.
    ''' </summary>
    Public Const DriverID As String = "ASCOM.LittleFootClassic.Telescope"
    ''' <summary>
    ''' Created once with the module. Each property get does a fresh GetValue with no caching, so a
    ''' value written elsewhere is seen on the next read.
    ''' </summary>
    Dim HelperProfile As New ASCOM.Helper.Profile
#End Region

#Region "Properties"
    Public Property ASCOMFocuserON() As Integer
        Get
            Return intASCOMFocuserON
        End Get
        Set(ByVal value As Integer)
            intASCOMFocuserON = value
        End Set
    End Property
    Public Property ASCOMFocuserHandBoxActive() As Boolean
        Get
            Return bolASCOMFocuserHandBoxActive
        End Get
        Set(ByVal value As Boolean)
            bolASCOMFocuserHandBoxActive = value
        End Set
    End Property

    ''' <summary>
    ''' Stored-setting pattern: an empty GetValue result counts as "not stored" and is replaced by
    ''' the default before conversion. Stored text that CBool cannot parse throws. The Boolean
    ''' passed to WriteValue becomes "True" or "False", which CBool reads back unchanged.
    ''' </summary>
    Public Property FocuserAbsolute() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "FocuserAbsolute")
            If s = "" Then s = "False"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "FocuserAbsolute", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is 20. CInt rounds numeric text, so a stored "20.6" would come back as 21.
    ''' </summary>
    Public Property FocuserBacklash() As Integer
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "FocuserBacklash")
            If s = "" Then s = "20"
            Return CInt(s)
        End Get
        Set(ByVal value As Integer)
            HelperProfile.WriteValue(DriverID, "FocuserBacklash", value)
        End Set
    End Property

    Public Property FocuserMaxStep() As Integer
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "FocuserMaxStep")
            If s = "" Then s = "3600"
            Return CInt(s)
        End Get
        Set(ByVal value As Integer)
            HelperProfile.WriteValue(DriverID, "FocuserMaxStep", value)
        End Set
    End Property

    Public Property FocuserPosition() As Integer
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "FocuserPosition")
            If s = "" Then s = "1800"
            Return CInt(s)
        End Get
        Set(ByVal value As Integer)
            HelperProfile.WriteValue(DriverID, "FocuserPosition", value)
        End Set
    End Property

    Public Property FocuserStepSpeed() As Integer
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "FocuserStepSpeed")
            If s = "" Then s = "1"
            Return CInt(s)
        End Get
        Set(ByVal value As Integer)
            HelperProfile.WriteValue(DriverID, "FocuserStepSpeed", value)
        End Set
    End Property

    Public Property RoboFocuserAbsolute() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "RoboFocuserAbsolute")
            If s = "" Then s = "False"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "RoboFocuserAbsolute", value)
        End Set
    End Property

    ''' <summary>
    ''' Sends the FB query and keeps six characters from position 3 of the reply. The first of these
    ''' is a sign flag, where "2" means negative and anything else positive, and the next five are
    ''' the magnitude. For example, the reply "FB200150" gives -150, and "FB100150" gives 150.
    ''' </summary>
    Public Property RoboFocuserBacklash() As Integer
        Get
            CheckConnect(DriverType.Focuser, "Property Get RoboFocuserBacklash()")
            Dim s As String = Mid(FocuserCommandString("FB000000"), 3, 6)
            If Mid(s, 1, 1) = "2" Then
                Return -CInt(Mid(s, 2, 5))
            Else
                Return CInt(Mid(s, 2, 5))
            End If
        End Get
        Set(ByVal value As Integer)
            CheckConnect(DriverType.Focuser, "Property Set RoboFocuserBacklash()")
            ' Mirrors the getter: -150 is sent as "FB200150" and 150 as "FB100150". Right keeps
            ' only five digits, so a magnitude above 99999 loses its leading digits.
            If value < 0 Then
                value = -value
                FocuserCommandBlind("FB2" & Right("00000" & CStr(value), 5))
            Else
                FocuserCommandBlind("FB1" & Right("000000" & CStr(value), 5))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The position is the six characters from position 3 of the FS reply. CInt throws if they are
    ''' not numeric.
    ''' </summary>
    Public Property RoboFocuserCurrentPosition() As Integer
        Get
            CheckConnect(DriverType.Focuser, "Property Get RoboFocuserCurrentPosition()")
            Dim s As String = Mid(FocuserCommandString("FS000000"), 3, 6)
            Return CInt(s)
        End Get
        Set(ByVal value As Integer)
            CheckConnect(DriverType.Focuser, "Property Set RoboFocuserPosition()")
            ' Pads to six digits, so 1234 is sent as "FS001234". Values over 999999 keep only
            ' their last six digits.
            FocuserCommandBlind("FS" & Right("000000" & CStr(value), 6))
        End Set
    End Property

    ''' <summary>
    ''' Same six-digit layout as the position, but with the FL command. For example, 3600 is sent as
    ''' "FL003600".
    ''' </summary>
    Public Property RoboFocuserMaxStep() As Integer
        Get
            CheckConnect(DriverType.Focuser, "Property Get RoboFocuserMaxStep()")
            Dim s As String = Mid(FocuserCommandString("FL000000"), 3, 6)
            Return CInt(s)
        End Get
        Set(ByVal value As Integer)
            CheckConnect(DriverType.Focuser, "Property Set RoboFocuserMaxStep()")
            FocuserCommandBlind("FL" & Right("000000" & CStr(value), 6))
        End Set
    End Property

    Public Property RoboFocuserMotorSettings() As String
        Get
            CheckConnect(DriverType.Focuser, "Property Get RoboFocuserMaxStep()")
            ' Only three characters of the reply, starting at position 3, are returned.
            Return Mid(FocuserCommandString("FC000000"), 3, 3)
        End Get
        Set(ByVal value As String)
            CheckConnect(DriverType.Focuser, "Property Set RoboFocuserMaxStep()")
            ' The value is appended without padding, so the caller must supply the exact
            ' characters the controller expects.
            FocuserCommandBlind("FC" & value)
        End Set
    End Property

    Public Property RoboFocuserRelaise() As String
        Get
            ' Returns the four characters at positions 5 to 8 of the FP reply as text, without
            ' converting them to a number.
            Return Mid(FocuserCommandString("FP000000"), 5, 4)
        End Get
        Set(ByVal value As String)
            ' Left-pads the text with zeros to six characters, so "12" is sent as "FP000012".
            ' Longer text keeps only its last six characters.
            FocuserCommandBlind("FP" & Right("000000" & value, 6))
        End Set
    End Property

    Public Property RoboFocuserStepDegrees() As Double
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "RoboFocuserStepDegrees")
            ' Doubles are stored with CStr and read back with CDbl. Both use the current culture,
            ' and so does this default.
            If s = "" Then s = CStr(0.1)
            Return CDbl(s)
        End Get
        Set(ByVal value As Double)
            HelperProfile.WriteValue(DriverID, "RoboFocuserStepDegrees", value)
        End Set
    End Property

    Public Property SetupComPort() As Short
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupComPort")
            If s = "" Then s = "1"
            ' CShort throws if the stored text is outside -32768 to 32767. The setter stores CStr
            ' of the Short, so values written here always parse.
            Return CShort(s)
        End Get
        Set(ByVal value As Short)
            HelperProfile.WriteValue(DriverID, "SetupComPort", CStr(value))
        End Set
    End Property

    Public Property SetupDayLightONHardware() As Boolean
        Get

        End Get
        Set(ByVal value As Boolean)

        End Set
    End Property
    ''' <summary>
    ''' Stored under the key "SetupDayLightON", which differs from the property name.
    ''' </summary>
    Public Property SetupDayLightONSoftware() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupDayLightON")
            If s = "" Then s = "False"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "SetupDayLightON", value)
        End Set
    End Property
    Public Property SetupFocuserHandBox() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupFocuserHandBox")
            If s = "" Then s = "False"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "SetupFocuserHandBox", value)
        End Set
    End Property

    Public Property SetupIntellyTracking() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupIntellyTracking")
            If s = "" Then s = "False"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "SetupIntellyTracking", value)
        End Set
    End Property

    Public Property SetupLFFormat() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupLFFormat")
            If s = "" Then s = "False"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "SetupLFFormat", value)
        End Set
    End Property

    ''' <summary>
    ''' The default is 1, and CByte limits the value to 0 to 255. ASCOMFirmware, ASCOMHardware and
    ''' ASCOMLX200Format branch on this number.
    ''' </summary>
    Public Property SetupSelectControllerType() As Byte
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupSelectControllerType")
            If s = "" Then s = "1"
            Return CByte(s)
        End Get
        Set(ByVal value As Byte)
            HelperProfile.WriteValue(DriverID, "SetupSelectControllerType", CStr(value))
        End Set
    End Property
    Public Property SetupSelectFocuserType() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupSelectFocuserType")
            If s = "" Then s = "True"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "SetupSelectFocuserType", value)
        End Set
    End Property

    Public Property SetupTimeZoneHardware() As Integer
        Get
            Dim s As String
            ' The whole GG reply goes to CInt, so it must be plain signed-integer text with no
            ' delimiters.
            s = TelescopeCommandString("#:GG#")
            Return CInt(s)
        End Get
        Set(ByVal value As Integer)
            Dim s As String
            ' Builds a sign followed by two digits: -5 becomes "#:SG-05#" and 3 becomes
            ' "#:SG+03#". Magnitudes above 99 keep only their last two digits.
            If value < 0 Then
                s = "-"
                value = -value
            Else
                s = "+"
            End If
            s = s & Right("00" & CStr(value), 2)
            TelescopeCommandBlind("#:SG" & s & "#")
        End Set
    End Property
    Public Property SetupTimeZoneSoftware() As Integer
        Get
            ' Stored under the key "SetupTimeZone", with a default of 1 hour.
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupTimeZone")
            If s = "" Then s = "1"
            Return CInt(s)
        End Get
        Set(ByVal value As Integer)
            HelperProfile.WriteValue(DriverID, "SetupTimeZone", CStr(value))
        End Set
    End Property

    Public Property SetupTrackingRate() As Byte
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupTrackingRate")
            If s = "" Then s = "1"
            Return CByte(s)
        End Get
        Set(ByVal value As Byte)
            HelperProfile.WriteValue(DriverID, "SetupTrackingRate", CStr(value))
        End Set
    End Property

    Public Property SetupUserFirmware() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupUserFirmware")
            If s = "" Then s = "False"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "SetupUserFirmware", value)
        End Set
    End Property
    Public Property SetupUserHardware() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupUserHardware")
            If s = "" Then s = "False"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "SetupUserHardware", value)
        End Set
    End Property
    Public Property SetupUserLXFormat() As Boolean
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "SetupUserLXFormat")
            If s = "" Then s = "False"
            Return CBool(s)
        End Get
        Set(ByVal value As Boolean)
            HelperProfile.WriteValue(DriverID, "SetupUserLXFormat", value)
        End Set
    End Property
    Public Property ASCOMSetupDriverActive() As DriverType
        Get
            Return drvSetupDriverActive
        End Get
        Set(ByVal value As DriverType)
            drvSetupDriverActive = value
        End Set
    End Property

    Public Property ASCOMSetupFormActive() As Boolean
        Get
            Return bolASCOMSetupFormActive
        End Get
        Set(ByVal value As Boolean)
            bolASCOMSetupFormActive = value
        End Set
    End Property

    Public ReadOnly Property ASCOMFirmware() As Boolean
        Get
            ' And binds tighter than Or, so this is true for controller type 2 whatever
            ' SetupUserFirmware holds, or for type 3 when SetupUserFirmware is False. Or and And
            ' do not short-circuit, so the profile is read for every operand.
            Return SetupSelectControllerType = 2 Or SetupSelectControllerType = 3 And Not modProfile.SetupUserFirmware
        End Get
    End Property

    Public ReadOnly Property ASCOMHardware() As Boolean
        Get
            ' True for controller type 2, or for type 3 when SetupUserHardware is True. As above,
            ' every operand reads the profile.
            Return SetupSelectControllerType = 2 Or SetupSelectControllerType = 3 And modProfile.SetupUserHardware
        End Get
    End Property

    Public ReadOnly Property ASCOMLX200Format() As Byte
        Get
            Dim b As Byte
            ' Controller type 1 gives 2, type 2 gives 3, and type 3 gives 3 or 2 depending on
            ' SetupUserLXFormat. Any other type leaves b at 0.
            Select Case SetupSelectControllerType
                Case 1
                    b = 2
                Case 2
                    b = 3
                Case 3
                    If SetupUserLXFormat Then
                        b = 3
                    Else
                        b = 2
                    End If
            End Select
            ' SetupLFFormat overrides the result for every controller type. For example, type 2
            ' with SetupLFFormat set returns 1, not 3.
            If SetupLFFormat Then b = 1
            Return b
        End Get
    End Property

    Public Property TelescopeAlignmentMode() As ASCOM.Interface.AlignmentModes
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "TelescopeAlignmentMode")
            If s = "" Then s = "2"
            ' The mode is stored as the integer text of the enumeration value, and CType turns the
            ' parsed integer back into an AlignmentModes value.
            Return CType(CInt(s), ASCOM.Interface.AlignmentModes)
        End Get
        Set(ByVal value As ASCOM.Interface.AlignmentModes)
            HelperProfile.WriteValue(DriverID, "TelescopeAlignmentMode", CStr(value))
        End Set
    End Property

    Public Property TelescopeApertureArea() As Double
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "TelescopeApertureArea")
            If s = "" Then s = "1"
            ' Like every Double setting here, this one defaults to "1" when nothing is stored.
            Return CDbl(s)
        End Get
        Set(ByVal value As Double)
            HelperProfile.WriteValue(DriverID, "TelescopeApertureArea", CStr(value))
        End Set
    End Property

    Public Property TelescopeApertureDiameter() As Double
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "TelescopeApertureDiameter")
            If s = "" Then s = "1"
            Return CDbl(s)
        End Get
        Set(ByVal value As Double)
            HelperProfile.WriteValue(DriverID, "TelescopeApertureDiameter", CStr(value))
        End Set
    End Property

    Public Property TelescopeElevation() As Double
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "TelescopeElevation")
            If s = "" Then s = "1"
            Return CDbl(s)
        End Get
        Set(ByVal value As Double)
            HelperProfile.WriteValue(DriverID, "TelescopeElevation", CStr(value))
        End Set
    End Property

    Public Property TelescopeFocalLength() As Double
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "TelescopeFocalLength")
            If s = "" Then s = "3"
            Return CDbl(s)
        End Get
        Set(ByVal value As Double)
            HelperProfile.WriteValue(DriverID, "TelescopeFocalLength", CStr(value))
        End Set
    End Property
    Public Property TelescopeLatitudeHardware() As Double
        Get
            Dim s As String
            s = TelescopeCommandString("#:Gt#")
            ' The Gt reply text is converted to decimal degrees by DMSToDegrees.
            Return DMSToDegrees(s)
        End Get
        Set(ByVal Value As Double)
            Dim s As String = DegreesToDMS(Value)
            ' When ASCOMLX200Format is 3, the last three characters of the DegreesToDMS text are
            ' removed before sending. Other formats send the full text.
            If ASCOMLX200Format = 3 Then s = Mid(s, 1, Len(s) - 3)
            TelescopeCommandBlind("#:St" & s & "#")
        End Set
    End Property
    Public Property TelescopeLatitudeSoftware() As Double
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "TelescopeLatitude")
            ' The default is written and parsed under the current culture, like the stored value.
            If s = "" Then s = CStr(16.12345)
            Return CDbl(s)
        End Get
        Set(ByVal value As Double)
            HelperProfile.WriteValue(DriverID, "TelescopeLatitude", CStr(value))
        End Set
    End Property
    Public Property TelescopeLongitudeHardware() As Double
        Get
            Dim s As String
            s = TelescopeCommandString("#:Gg#")
            Return DMSToDegrees(s)
        End Get
        Set(ByVal Value As Double)
            Dim s As String = DegreesToDMS(Value)

            ' Applies the same format-3 trim as the latitude setter.
            If ASCOMLX200Format = 3 Then s = Mid(s, 1, Len(s) - 3)
            ' Keeps the first character, then left-pads everything after it with zeros and keeps
            ' the last six characters. For example, a remainder "ABCD" becomes "00ABCD", and a
            ' longer remainder keeps only its last six characters.
            s = Mid(s, 1, 1) & Right("00" & Mid(s, 2, Len(s) - 1), 6)
            TelescopeCommandBlind("#:Sg" & s & "#")
        End Set
    End Property
    Public Property TelescopeLongitudeSoftware() As Double
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "TelescopeLongitude")
            ' The default is built with CStr, so like the latitude default it is parsed under the
            ' current culture.
            If s = "" Then s = CStr(48.98765)
            Return CDbl(s)
        End Get
        Set(ByVal value As Double)
            HelperProfile.WriteValue(DriverID, "TelescopeLongitude", CStr(value))
        End Set
    End Property

    Public Property TelescopeParkPositionDeclination() As Double
        Get
            ' The park coordinates live only in the profile, and each defaults to 1 when nothing
            ' is stored.
            Dim s As String = HelperProfile.GetValue(DriverID, "TelescopeParkPositionDeclination")
            If s = "" Then s = "1"
            Return CDbl(s)
        End Get
        Set(ByVal value As Double)
            HelperProfile.WriteValue(DriverID, "TelescopeParkPositionDeclination", CStr(value))
        End Set
    End Property

    Public Property TelescopeParkPositionRightAscension() As Double
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "TelescopeParkPositionRightAscension")
            If s = "" Then s = "1"
            Return CDbl(s)
        End Get
        Set(ByVal value As Double)
            HelperProfile.WriteValue(DriverID, "TelescopeParkPositionRightAscension", CStr(value))
        End Set
    End Property

    Public Property TelescopeUTCDateHardware() As Date
        Get
            Dim d As Date
            Dim s As String

            s = TelescopeCommandString("#>:GC#")
            ' The GC reply is read as month in characters 1-2, day in 4-5 and a four-digit year in
            ' 7-10.
            d = DateSerial(CInt(Mid(s, 7, 4)), CInt(Mid(s, 1, 2)), CInt(Mid(s, 4, 2)))
            ' The date is turned back into text and joined with the GL time, so this conversion
            ' depends on the current culture's date format.
            d = CDate(CStr(d) & " " & TelescopeCommandString("#:GL#"))
            ' Subtracts the GG hour offset to get UTC. With a reply of "-05", CInt gives -5, so 5
            ' hours are added.
            d = DateAdd(DateInterval.Hour, -CInt(TelescopeCommandString("#:GG#")), d)
            Return d
        End Get
        Set(ByVal Value As Date)
            Dim s As String
            ' Reverses the getter's shift: the mount's GG offset is added before sending. With an
            ' offset of -5, the time goes back 5 hours. GG is queried first, and then SC and SL
            ' are sent in that order.
            Value = DateAdd(DateInterval.Hour, CInt(TelescopeCommandString("#:GG#")), Value)
            ' Builds month/day/year text with two-digit month and day fields. A four-digit year
            ' passes through Right unchanged.
            s = Right("00" & CStr(Month(Value)), 2) & "/" & Right("00" & CStr(Day(Value)), 2) & "/" & Right("2000" & CStr(Year(Value)), 4)
            TelescopeCommandBlind("#>:SC" & s & "#")
            ' Sends the time as zero-padded hh:mm:ss on a 24-hour clock, using the shifted Value.
            s = Right("00" & CStr(Value.Hour), 2) & ":" & Right("00" & CStr(Value.Minute), 2) & ":" & Right("00" & CStr(Value.Second), 2)
            TelescopeCommandBlind("#:SL" & s & "#")
        End Set
    End Property

    Public Property TelescopeUTCDateSoftware() As Date
        Get
            Dim s As String = HelperProfile.GetValue(DriverID, "UTCDateDiff")
            If s = "" Then s = "0"
            ' Only a number is stored. On every read it is combined with the current GMT clock
            ' through DifferenzToTime, and a missing value counts as 0.
            Return DifferenzToTime(My.Computer.Clock.GmtTime, CDbl(s))
        End Get
        Set(ByVal value As Date)
            ' Stores the number TimeToDifferenz derives from the current GMT time and the given
            ' date, not the date itself.
            HelperProfile.WriteValue(DriverID, "UTCDateDiff", CStr(TimeToDifferenz(My.Computer.Clock.GmtTime, value)))
        End Set
    End Property

#End Region


End Module
