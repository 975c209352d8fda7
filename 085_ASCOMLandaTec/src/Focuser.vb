' Exposes a USB HID stepper focuser to ASCOM clients through IFocuserV2, and keeps its settings
' and last known state in the ASCOM profile under one driver ID. COM registration seeds default
' profile values. Setting Connected finds the first HID device that matches the vendor and product
' IDs, opens it and fills in any defaults that are missing. Move, TempComp and Temperature each
' lay out a short command in the shared BufferOut array and write it to that device; Move and
' Temperature also read one reply, and they re-enumerate and reopen the device when a write
' throws. TempComp's setter has no reopen path, so it relies on the HidDevice field that Connected
' assigns. Position is never read from the hardware; it comes from the LastPos profile value that
' Move maintains.
Imports ASCOM
Imports ASCOM.Helper
Imports ASCOM.Utilities
Imports ASCOM.DeviceInterface
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO
Imports HIDLibrary


''' <summary>
''' The class is COM-visible with a fixed GUID and has no generated class interface, so COM clients
''' reach it only through IFocuserV2.
''' </summary>
<ComVisible(True)> _
<Guid("a20ca889-5957-48ba-b3ce-2e26a3ec36ef")> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class Focuser
    Implements IFocuserV2

    ''' <summary>
    ''' These IDs filter HidDevices.Enumerate, and every open path takes the first matching device
    ''' from the returned list.
    ''' </summary>
    Private Const VendorID As Long = 1240
    Private Const ProductID As Long = 63862

    ''' <summary>
    ''' Holds the result of the latest enumeration; only element 0 is ever used.
    ''' </summary>
    Private HidDeviceList As HidDevice()
    ''' <summary>
    ''' Open handle shared by Move, TempComp and Temperature. It is replaced whenever Move or
    ''' Temperature catches a failed write and enumerates again.
    ''' </summary>
    Private HidDevice As HidDevice
    Private debugflag As Boolean = False
    ''' <summary>
    ''' Outgoing report of ten bytes, indices 0 to 9. fillbuffer and emptybuffer touch only bytes 0
    ''' to 6, so bytes 7 to 9 stay zero for the life of the object.
    ''' </summary>
    Private BufferOut(9) As Byte
    Private BufferIn(9) As Byte
    Private lasttemp As Double

    '
    ' Driver ID and descriptive string that shows in the Chooser
    '
    Private Const myErr_COULD_NOT_LINK As Integer = 1
    Private Const myErr_COULD_NOT_OPEN As Integer = 2
    Private Const myErr_COULD_NOT_MOVE As Integer = 3
    Private Const myErr_COULD_NOT_BACKLASH As Integer = 4
    Private Const myErr_NO_TEMP As Integer = 5
    ''' <summary>
    ''' Profile key under which every setting and state value in this class is read and written. It
    ''' is also the ID passed when the driver registers.
    ''' </summary>
    Private Shared s_csDriverID As String = "ASCOM.LandaTec.Focuser"
    Private Shared s_csDriverDescription As String = "LandaTec Focuser"

    'Constructor - Must be public for COM registration!
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Lays out one command in BufferOut. Byte 0 is kept at zero, byte 1 takes the command byte,
    ''' and bytes 2 to 6 take up to five arguments, with unused ones zeroed so nothing from a
    ''' previous command survives. Callers pass Integer values that are converted implicitly to
    ''' Byte, so any argument outside 0 to 255 throws OverflowException at the call, before the
    ''' buffer changes. The return value is always True and no caller checks it.
    ''' </summary>
    Private Function fillbuffer(ByVal b1 As Byte, Optional ByVal b2 As Byte = 0, Optional ByVal b3 As Byte = 0, Optional ByVal b4 As Byte = 0, Optional ByVal b5 As Byte = 0, Optional ByVal b6 As Byte = 0) As Boolean
        BufferOut(0) = &H0
        BufferOut(1) = b1
        BufferOut(2) = b2
        BufferOut(3) = b3
        BufferOut(4) = b4
        BufferOut(5) = b5
        BufferOut(6) = b6

        Return True
    End Function

    ''' <summary>
    ''' Zeroes the same seven bytes that fillbuffer writes. Move and TempComp call it after their
    ''' writes so the shared buffer is clear before the next command.
    ''' </summary>
    Private Sub emptybuffer()
        BufferOut(0) = &H0
        BufferOut(1) = &H0
        BufferOut(2) = &H0
        BufferOut(3) = &H0
        BufferOut(4) = &H0
        BufferOut(5) = &H0
        BufferOut(6) = &H0
    End Sub

    '
    ' Register or unregister driver for ASCOM
    '
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
        ' Each default is written only when GetValue finds nothing, so registering again keeps
        ' values the user has already changed. In VB an empty string also compares equal to
        ' Nothing, so an empty entry is reset to its default too. Unregistering removes the whole
        ' driver ID from the profile.
        Using P As New ASCOM.Utilities.Profile()
            P.DeviceType = "Focuser"
            If bRegister Then
                P.Register(s_csDriverID, s_csDriverDescription)

                If (P.GetValue(s_csDriverID, "IsMoving") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "IsMoving")
                    P.WriteValue(s_csDriverID, "IsMoving", "0")
                End If
                If (P.GetValue(s_csDriverID, "FSpeed") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "FSpeed")
                    P.WriteValue(s_csDriverID, "FSpeed", "5")
                End If
                If (P.GetValue(s_csDriverID, "RevDirs") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "RevDirs")
                    P.WriteValue(s_csDriverID, "RevDirs", "0")
                End If
                If (P.GetValue(s_csDriverID, "Preset1") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "Preset1")
                    P.WriteValue(s_csDriverID, "Preset1", "1000")
                End If
                If (P.GetValue(s_csDriverID, "Preset2") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "Preset2")
                    P.WriteValue(s_csDriverID, "Preset2", "2000")
                End If
                If (P.GetValue(s_csDriverID, "Preset3") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "Preset3")
                    P.WriteValue(s_csDriverID, "Preset3", "3000")
                End If
                If (P.GetValue(s_csDriverID, "Preset4") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "Preset4")
                    P.WriteValue(s_csDriverID, "Preset4", "4000")
                End If
                ' The seeded LastPos of 5000 is the point Move measures its first relative step
                ' from, and it is what Position reports before any move.
                If (P.GetValue(s_csDriverID, "LastPos") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "LastPos")
                    P.WriteValue(s_csDriverID, "LastPos", "5000")
                End If
                If (P.GetValue(s_csDriverID, "Slewmode") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "Slewmode")
                    P.WriteValue(s_csDriverID, "Slewmode", "0")
                End If
                If (P.GetValue(s_csDriverID, "Steps") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "Steps")
                    P.WriteValue(s_csDriverID, "Steps", "10")
                End If
                If (P.GetValue(s_csDriverID, "Slope") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "Slope")
                    P.WriteValue(s_csDriverID, "Slope", "0")
                End If
                If (P.GetValue(s_csDriverID, "CorF") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "CorF")
                    P.WriteValue(s_csDriverID, "CorF", "C")
                End If
                If (P.GetValue(s_csDriverID, "StepMode") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "StepMode")
                    P.WriteValue(s_csDriverID, "StepMode", "0")
                End If
                If (P.GetValue(s_csDriverID, "IsTracking") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "IsTracking")
                    P.WriteValue(s_csDriverID, "IsTracking", "0")
                End If
                If (P.GetValue(s_csDriverID, "Ignore") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "Ignore")
                    P.WriteValue(s_csDriverID, "Ignore", "0")
                End If
                If (P.GetValue(s_csDriverID, "Disable") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "Disable")
                    P.WriteValue(s_csDriverID, "Disable", "0")
                End If
                If (P.GetValue(s_csDriverID, "StepSize") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "StepSize")
                    P.WriteValue(s_csDriverID, "StepSize", "4")
                End If

                ' IsTemp and ASCOMLinked are seeded here. The Connected setter seeds IsTemp as
                ' well, sets ASCOMLinked, and adds USBLock, which registration never writes.
                If (P.GetValue(s_csDriverID, "IsTemp") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "IsTemp")
                    P.WriteValue(s_csDriverID, "IsTemp", "0")
                End If
                If (P.GetValue(s_csDriverID, "ASCOMLinked") = Nothing) Then
                    P.CreateSubKey(s_csDriverID, "ASCOMLinked")
                    P.WriteValue(s_csDriverID, "ASCOMLinked", "0")
                End If

            Else
                P.Unregister(s_csDriverID)
            End If

        End Using
    End Sub

    ''' <summary>
    ''' COM registration calls this to seed the profile, and the unregister function below removes
    ''' it; the Type argument is not used.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub

#Region "IFocuser Implementation"

    ''' <summary>
    ''' Shows the setup form modally; the Using block disposes it once the form closes.
    ''' </summary>
    Public Sub SetupDialog() Implements IFocuserV2.SetupDialog
        Using F As New SetupDialogForm()
            F.ShowDialog()
        End Using
    End Sub

    ''' <summary>
    ''' Returns an empty string for every action name. The Command methods below likewise ignore
    ''' their input.
    ''' </summary>
    Public Function Action(ByVal ActionName As String, ByVal ActionParameters As String) As String Implements IFocuserV2.Action
        Return ""
    End Function

    Public Sub CommandBlind(ByVal Command As String, Optional ByVal Raw As Boolean = False) Implements IFocuserV2.CommandBlind
    End Sub

    Public Function CommandBool(ByVal Command As String, Optional ByVal Raw As Boolean = False) As Boolean Implements IFocuserV2.CommandBool
        Return True
    End Function

    Public Function CommandString(ByVal Command As String, Optional ByVal Raw As Boolean = False) As String Implements IFocuserV2.CommandString
        Return ""
    End Function

    Public Sub Dispose() Implements IFocuserV2.Dispose
    End Sub

    Public Sub Halt() Implements IFocuserV2.Halt

    End Sub

    ''' <summary>
    ''' Turns the absolute target into a relative step count from LastPos, then sends a direction
    ''' byte, a two-byte count and the FSpeed value. Example: LastPos 5000, target 5600 and StepMode
    ''' 0 give diff 600, halved to 300, sent as msb 1 and lsb 44 with direction &amp;H66, or
    ''' &amp;H68 when RevDirs is "1". A target equal to LastPos sends nothing and changes no profile
    ''' value.
    ''' </summary>
    Public Sub Move(ByVal Value As Integer) Implements IFocuserV2.Move
        Dim diff As Integer
        Dim msb As Integer
        Dim lsb As Integer
        Dim dir As Integer
        Dim speed As Integer
        Dim lastpos As Integer
        Dim revdirs As String


        Dim ascomProfile As New ASCOM.Helper.Profile
        ascomProfile.DeviceTypeV = "Focuser"
        ' LastPos is read as a string and converted implicitly to Integer, so a non-numeric stored
        ' value makes this line throw.
        lastpos = ascomProfile.GetValue(s_csDriverID, "LastPos")
        speed = Val(ascomProfile.GetValue(s_csDriverID, "FSpeed"))
        Dim stepmode As Integer = Val(ascomProfile.GetValue(s_csDriverID, "StepMode"))

        revdirs = ascomProfile.GetValue(s_csDriverID, "RevDirs")

        ' diff is positive when the target is above LastPos and negative when it is below.
        diff = -1 * (lastpos - Value)


        Dim newdiff As Integer = Math.Abs(diff)

        ' StepMode 0 halves the count. Assigning the Double result to an Integer rounds half to
        ' even, so 301 becomes 150 and 303 becomes 152.
        If (stepmode = 0) Then
            newdiff = newdiff / 2
        End If

        ' Splits the count into high and low bytes, so 300 gives msb 1 and lsb 44, and counts
        ' below 256 give msb 0. Both parts must fit in a byte, so a count of 65536 or more
        ' overflows when passed to fillbuffer.
        msb = newdiff \ 256
        lsb = Math.Abs(newdiff - (256 * msb))
        If (newdiff < 256) Then
            msb = 0
            lsb = newdiff
        End If


        ' Direction depends only on the sign of diff. RevDirs "1" swaps the two direction bytes
        ' for the same target.
        If (diff <> 0) Then
            If (diff < 0) Then
                If (revdirs = "1") Then
                    dir = &H66
                Else
                    dir = &H68
                End If
            End If
            If (diff > 0) Then
                If (revdirs = "1") Then
                    dir = &H68
                Else
                    dir = &H66
                End If
            End If

            ' IsMoving stays set in the profile across the write and the read, and the IsMoving
            ' property reports it from there.
            ascomProfile.WriteValue(s_csDriverID, "IsMoving", "1")

            fillbuffer(dir, msb, lsb, speed)
            ' A failed write is treated as a lost handle. The device is enumerated and opened
            ' again and the write is retried once. If the unit is gone, the link is marked
            ' down and Move raises an error without moving.
            Try
                HidDevice.Write(BufferOut)
            Catch ex As Exception
                'open hid
                HidDeviceList = HidDevices.Enumerate(VendorID, ProductID)
                If HidDeviceList.Length = 0 Then
                    consts.LinkStatus = False
                    ascomProfile.WriteValue(s_csDriverID, "IsMoving", "0")
                    Err.Raise(vbObjectError + myErr_COULD_NOT_MOVE, consts.ERR_SOURCE, "No LandaTec Unit Detected.")
                    Return
                End If
                ' Only the first matching device is used. The DoEvents loop keeps the message
                ' queue running and returns only once the device reports IsConnected.
                HidDevice = HidDeviceList(0)
                HidDevice.Open()
                Do
                    Application.DoEvents()
                Loop While Not HidDevice.IsConnected

                HidDevice.Write(BufferOut)
            End Try


            emptybuffer()

            ' LastPos is set to the target before the reply is read, and it is put back to the old
            ' value if the reply rejects the move.
            ascomProfile.WriteValue(s_csDriverID, "LastPos", Value)

            ' When byte 1 of the reply is &H66, the unit has refused the move while temperature
            ' compensation is on. IsMoving is cleared and LastPos is rolled back, so Position
            ' keeps its previous value, and then the exception is thrown.
            If (HidDevice.Read.Data(1) = &H66) Then
                ascomProfile.WriteValue(s_csDriverID, "IsMoving", "0")
                ascomProfile.WriteValue(s_csDriverID, "LastPos", lastpos.ToString())
                Throw New InvalidOperationException("Cannot Move Focuser While Temp Comp Enabled.")
            End If

            ' On success IsMoving is cleared and the target becomes the new Position.
            ascomProfile.WriteValue(s_csDriverID, "IsMoving", "0")
            ascomProfile.WriteValue(s_csDriverID, "LastPos", Value.ToString())
        Else

        End If

    End Sub


    ''' <summary>
    ''' The getter only reports the shared LinkStatus flag; it does not probe the device.
    ''' </summary>
    Public Property Connected() As Boolean Implements IFocuserV2.Connected
        Get
            Return consts.LinkStatus
        End Get
        Set(value As Boolean)
            Dim ascomProfile As New ASCOM.Helper.Profile
            ascomProfile.DeviceTypeV = "Focuser"
            ' Disconnecting clears the flag and ASCOMLinked but does not close HidDevice. The next
            ' connect replaces it with a fresh handle.
            If (value = False) Then
                consts.LinkStatus = False
                ascomProfile.WriteValue(s_csDriverID, "ASCOMLinked", "0")
                Return
            End If


            'open hid
            HidDeviceList = HidDevices.Enumerate(VendorID, ProductID)
            ' When enumeration finds nothing, Err.Raise throws a COM error with the no-unit
            ' message, and no device is opened.
            If HidDeviceList.Length = 0 Then
                Err.Raise(vbObjectError + myErr_COULD_NOT_LINK, consts.ERR_SOURCE, "No LandaTec Unit Detected.")
                consts.LinkStatus = False
                Return
            End If
            ' The same first-device choice and DoEvents wait as in Move; the setter does not
            ' return until the device reports IsConnected.
            HidDevice = HidDeviceList(0)
            HidDevice.Open()
            Do
                Application.DoEvents()
            Loop While Not HidDevice.IsConnected


            ' IsMoving is forced to "0" on every connect, which clears a flag left set by a Move
            ' that threw before its reset. The other values are seeded only when they are missing,
            ' as at registration.
            If (ascomProfile.GetValue(s_csDriverID, "IsMoving") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "IsMoving")
                ascomProfile.WriteValue(s_csDriverID, "IsMoving", "0")
            Else
                ascomProfile.WriteValue(s_csDriverID, "IsMoving", "0")
            End If

            If (ascomProfile.GetValue(s_csDriverID, "FSpeed") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "FSpeed")
                ascomProfile.WriteValue(s_csDriverID, "FSpeed", "5")
            End If

            If (ascomProfile.GetValue(s_csDriverID, "RevDirs") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "RevDirs")
                ascomProfile.WriteValue(s_csDriverID, "RevDirs", "0")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "Preset1") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "Preset1")
                ascomProfile.WriteValue(s_csDriverID, "Preset1", "1000")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "Preset2") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "Preset2")
                ascomProfile.WriteValue(s_csDriverID, "Preset2", "2000")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "Preset3") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "Preset3")
                ascomProfile.WriteValue(s_csDriverID, "Preset3", "3000")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "Preset4") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "Preset4")
                ascomProfile.WriteValue(s_csDriverID, "Preset4", "4000")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "LastPos") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "LastPos")
                ascomProfile.WriteValue(s_csDriverID, "LastPos", "5000")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "Slewmode") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "Slewmode")
                ascomProfile.WriteValue(s_csDriverID, "Slewmode", "0")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "Steps") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "Steps")
                ascomProfile.WriteValue(s_csDriverID, "Steps", "10")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "Slope") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "Slope")
                ascomProfile.WriteValue(s_csDriverID, "Slope", "0")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "CorF") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "CorF")
                ascomProfile.WriteValue(s_csDriverID, "CorF", "C")
            End If

            If (ascomProfile.GetValue(s_csDriverID, "StepMode") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "StepMode")
                ascomProfile.WriteValue(s_csDriverID, "StepMode", "0")
            End If

            If (ascomProfile.GetValue(s_csDriverID, "Ignore") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "Ignore")
                ascomProfile.WriteValue(s_csDriverID, "Ignore", "0")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "Disable") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "Disable")
                ascomProfile.WriteValue(s_csDriverID, "Disable", "0")
            End If
            If (ascomProfile.GetValue(s_csDriverID, "StepSize") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "StepSize")
                ascomProfile.WriteValue(s_csDriverID, "StepSize", "4")
            End If

            ' USBLock is seeded only here, never at registration.
            If (ascomProfile.GetValue(s_csDriverID, "USBLock") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "USBLock")
                ascomProfile.WriteValue(s_csDriverID, "USBLock", "0")
            End If

            If (ascomProfile.GetValue(s_csDriverID, "IsTemp") = Nothing) Then
                ascomProfile.CreateSubKey(s_csDriverID, "IsTemp")
                ascomProfile.WriteValue(s_csDriverID, "IsTemp", "0")
            End If

            ' LinkStatus and ASCOMLinked are set last, so if any earlier step throws, both keep
            ' their previous values.
            consts.LinkStatus = True

            ascomProfile.WriteValue(s_csDriverID, "ASCOMLinked", "1")
        End Set
    End Property

    Public ReadOnly Property Description() As String Implements IFocuserV2.Description
        Get
            Return "LandaTec v2.1 ASCOM Driver (c)2018 Cynotix.  This driver supports third party software interfacing with the LandaTec stepper controller unit"
        End Get
    End Property
    Public ReadOnly Property DriverInfo() As String Implements IFocuserV2.DriverInfo
        Get
            Return "LandaTec v2.1 ASCOM Driver (c)2018 Cynotix"
        End Get
    End Property
    ''' <summary>
    ''' Built from the executing assembly's major and minor numbers, so assembly version 2.1.x.x
    ''' reports "2.1".
    ''' </summary>
    Public ReadOnly Property DriverVersion() As String Implements IFocuserV2.DriverVersion
        Get
            Dim assembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
            Return assembly.GetName().Version.Major.ToString() + "." + assembly.GetName().Version.Minor.ToString()
        End Get
    End Property
    Public ReadOnly Property InterfaceVersion() As Short Implements IFocuserV2.InterfaceVersion
        Get
            Return 2
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements IFocuserV2.Name
        Get
            Return "LandaTec"
        End Get
    End Property
    Public ReadOnly Property SupportedActions() As System.Collections.ArrayList Implements IFocuserV2.SupportedActions
        Get
            Return New ArrayList From {"Move", "TempComp Get/Set", "Connected Get/Set", "Link Get/Set", "Interface Version Get", "Name Get", "Absolute Get", "IsMoving Get", "MaxIncrement Get", "MaxStep Get", "Position Get"}

        End Get

    End Property

    Public ReadOnly Property Absolute() As Boolean Implements IFocuserV2.Absolute
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Reads the flag that Move writes. Any stored value other than "0", including a missing or
    ''' empty one, counts as moving.
    ''' </summary>
    Public ReadOnly Property IsMoving() As Boolean Implements IFocuserV2.IsMoving
        Get
            Dim ascomProfile As New ASCOM.Helper.ProfileClass
            ascomProfile.DeviceTypeV = "Focuser"
            Dim result As Boolean

            If (ascomProfile.GetValue(s_csDriverID, "IsMoving") = "0") Then
                result = False
            Else
                result = True
            End If

            Return result
        End Get
    End Property

    Public Property Link() As Boolean Implements IFocuserV2.Link
        Get
            Return Me.Connected
        End Get
        Set(value As Boolean)
            Me.Connected = value
        End Set
    End Property
    Public ReadOnly Property MaxIncrement() As Integer Implements IFocuserV2.MaxIncrement
        Get
            Return 5000
        End Get
    End Property
    Public ReadOnly Property MaxStep() As Integer Implements IFocuserV2.MaxStep
        Get
            Return 65535
        End Get
    End Property

    ''' <summary>
    ''' Position comes from the profile, not from the device: it is the last target Move completed,
    ''' or 0 when LastPos is missing or not numeric.
    ''' </summary>
    Public ReadOnly Property Position() As Integer Implements IFocuserV2.Position
        Get
            Dim result As Integer
            Dim ascomProfile As New ASCOM.Helper.Profile
            ascomProfile.DeviceTypeV = "Focuser"
            If (IsNumeric(ascomProfile.GetValue(s_csDriverID, "LastPos"))) Then
                result = CInt(ascomProfile.GetValue(s_csDriverID, "LastPos"))
            Else
                result = 0
            End If

            Return result
        End Get
    End Property

    ''' <summary>
    ''' The stored string, "4" by default, is converted implicitly to Double on return.
    ''' </summary>
    Public ReadOnly Property StepSize() As Double Implements IFocuserV2.StepSize
        Get
            Dim ascomProfile As New ASCOM.Helper.ProfileClass
            ascomProfile.DeviceTypeV = "Focuser"
            Return ascomProfile.GetValue(s_csDriverID, "StepSize")
        End Get
    End Property
    ''' <summary>
    ''' The getter reads IsTracking from the profile only; a missing or non-numeric value reads as
    ''' off.
    ''' </summary>
    Public Property TempComp() As Boolean Implements IFocuserV2.TempComp
        Get
            Dim sTracking As String
            Dim result As Boolean
            Dim ascomProfile As New ASCOM.Helper.Profile
            ascomProfile.DeviceTypeV = "Focuser"

            If (IsNumeric(ascomProfile.GetValue(s_csDriverID, "IsTracking"))) Then
                sTracking = ascomProfile.GetValue(s_csDriverID, "IsTracking")
            Else
                sTracking = "0"
            End If
            If (sTracking = "0") Then
                result = False
            Else
                result = True
            End If

            Return result
        End Get
        Set(value As Boolean)
            Dim ascomProfile As New ASCOM.Helper.Profile
            ascomProfile.DeviceTypeV = "Focuser"

            ' The profile is updated before the device write, so if the write throws, the stored
            ' flag already shows the new state. The command is &H3A, with argument 1 to enable and
            ' 0 to disable.
            If (value = True) Then
                ascomProfile.WriteValue(s_csDriverID, "IsTracking", "1")

                LockUSB()
                fillbuffer(&H3A, 1)
                HidDevice.Write(BufferOut)
                emptybuffer()
                UnlockUSB()
            Else
                ascomProfile.WriteValue(s_csDriverID, "IsTracking", "0")

                LockUSB()
                fillbuffer(&H3A, 0)
                HidDevice.Write(BufferOut)
                emptybuffer()
                UnlockUSB()
            End If
        End Set
    End Property
    Public ReadOnly Property TempCompAvailable() As Boolean Implements IFocuserV2.TempCompAvailable
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Sends command &amp;H64, reads one reply, and decodes bytes 2 and 3 as a little-endian 16-bit
    ''' two's-complement value in sixteenths. The reply is used only when byte 5 is &amp;H22;
    ''' otherwise the result stays 0, and lasttemp is set to 0 as well.
    ''' </summary>
    Public ReadOnly Property Temperature() As Double Implements IFocuserV2.Temperature
        Get
            Dim data As HidDeviceData
            Dim result As Double
            Dim tempval As Single
            Dim positive As Boolean
            Dim whole As Integer
            Dim fraction As Single

            LockUSB()
            fillbuffer(&H64)

            Try
                HidDevice.Write(BufferOut)
            Catch ex As Exception
                'open hid
                HidDeviceList = HidDevices.Enumerate(VendorID, ProductID)
                If HidDeviceList.Length = 0 Then
                    consts.LinkStatus = False
                    ' No unit found: the link is marked down and an error is raised.
                    Err.Raise(vbObjectError + myErr_NO_TEMP, consts.ERR_SOURCE, "No LandaTec Unit Detected.")
                    Exit Property
                End If
                HidDevice = HidDeviceList(0)
                HidDevice.Open()
                Do
                    Application.DoEvents()
                Loop While Not HidDevice.IsConnected

                HidDevice.Write(BufferOut)
            End Try


            data = HidDevice.Read
            If (data.Data(5) = &H22) Then
                ' Example: bytes 2 and 3 of &H90 and &H01 give 400, which is 25 whole and 0/16, so
                ' the reading is 25.0.
                tempval = data.Data(2) + (data.Data(3) * 256)
                ' The top bit marks a negative reading, and 65536 minus the value gives its
                ' magnitude. For example, &HF8 and &HFF give 65528, a magnitude of 8, which ends
                ' as -0.5.
                If ((tempval And &H8000) <> 0) Then
                    positive = False
                    tempval = 65536 - tempval
                Else
                    positive = True
                End If
                ' The upper twelve bits hold the whole part and the low four bits the fraction in
                ' sixteenths, so the reading changes in steps of 0.0625.
                whole = tempval >> 4
                fraction = (tempval And &HF)
                fraction = fraction / 16
                If (positive = False) Then
                    tempval = (whole + fraction) * -1
                Else
                    tempval = (whole + fraction)
                End If
                result = tempval
            End If


            UnlockUSB()

            ' lasttemp keeps the value just returned, including the 0 from an unrecognized reply.
            lasttemp = result
            Return result

        End Get
    End Property

    Private Sub LockUSB()
    End Sub

    Private Sub UnlockUSB()
    End Sub

#End Region

End Class
