' Exposes a USB HID stepper focuser as an ASCOM IFocuserV2 COM driver, keeping its settings and
' run-time state in the ASCOM profile rather than in fields. Connected finds the first HID device
' with the fixed vendor and product IDs, opens it and writes any missing profile values. Move,
' TempComp and Temperature then build a command in BufferOut with fillbuffer and write it while
' holding the profile-based USBLock flag; Move and Temperature also read a reply. Position,
' IsMoving, StepSize and the TempComp getter answer from the profile alone and never touch the
' device. The hardware calls need Connected set True first, because that is where HidDevice is
' assigned and where USBLock gets its default.
Imports ASCOM
Imports ASCOM.Utilities
Imports ASCOM.DeviceInterface
Imports System.Collections
Imports System.Runtime.InteropServices
Imports HidLibrary

<Guid("a20ca889-5957-48ba-b3ce-2e26a3ec36ef"), ClassInterface(ClassInterfaceType.None), ComVisible(True)> Public Class Focuser
    Implements IFocuserV2

    ''' <summary>
    ''' USB IDs passed to HidDevices.Enumerate in Connected; when several devices match, the first
    ''' one is used.
    ''' </summary>
    Const VendorID As Long = &H4D8
    Const ProductID As Long = &HF976
    ''' <summary>
    ''' Every matching device found by the last connect; only element 0 is opened.
    ''' </summary>
    Private HidDeviceList() As HidDevice
    ''' <summary>
    ''' The opened device that every write and read in this class goes through.
    ''' </summary>
    Private HidDevice As HidDevice
    Dim debugflag As Boolean = False
    ''' <summary>
    ''' Outgoing report: byte 0 stays zero and bytes 1 to 6 hold the command and its arguments.
    ''' Bytes 7 to 9 are never set by this class, so they stay zero.
    ''' </summary>
    Dim BufferOut(9) As Byte
    Dim BufferIn(9) As Byte
    ''' <summary>
    ''' Last temperature decoded from a valid reply, returned again when a reply fails the check in
    ''' Temperature; it starts at 0.
    ''' </summary>
    Dim lasttemp As Double
    ''' <summary>
    ''' Offset added to vbObjectError when no device is found on connect.
    ''' </summary>
    Private Const myErr_COULD_NOT_LINK As Integer = 1
    Private Const myErr_COULD_NOT_OPEN As Integer = 2
    Private Const myErr_COULD_NOT_MOVE As Integer = 3
    Private Const myErr_COULD_NOT_BACKLASH As Integer = 4
    Private Const myErr_NO_TEMP As Integer = 5

    ''' <summary>
    ''' Writes the command byte and up to five argument bytes into BufferOut, zeroing any argument
    ''' left out. Callers pass Integers, and any value above 255 cannot narrow to Byte, so it raises
    ''' an overflow before the buffer changes. It always returns True, so checking the result tells
    ''' a caller nothing.
    ''' </summary>
    Private Function fillbuffer(ByVal b1 As Byte, Optional ByVal b2 As Byte = &H0, Optional ByVal b3 As Byte = &H0, Optional ByVal b4 As Byte = &H0, Optional ByVal b5 As Byte = &H0, Optional ByVal b6 As Byte = &H0) As Boolean
        BufferOut(0) = 0
        BufferOut(1) = b1
        BufferOut(2) = b2
        BufferOut(3) = b3
        BufferOut(4) = b4
        BufferOut(5) = b5
        BufferOut(6) = b6
        fillbuffer = True
    End Function

    ''' <summary>
    ''' Zeroes the bytes fillbuffer sets. It runs right after a write so BufferOut holds no command
    ''' between calls.
    ''' </summary>
    Private Sub emptybuffer()
        BufferOut(0) = 0
        BufferOut(1) = 0
        BufferOut(2) = 0
        BufferOut(3) = 0
        BufferOut(4) = 0
        BufferOut(5) = 0
        BufferOut(6) = 0

    End Sub


    ''' <summary>
    ''' Profile key under which every setting and shared flag of this driver is stored; also the
    ''' ASCOM registration ID.
    ''' </summary>
    Private Shared s_csDriverID As String = "ASCOM.QuavaRen.Focuser"

    Private Shared s_csDriverDescription As String = "QuavaRen Focuser"

    ''' <summary>
    ''' Called from the COM register and unregister hooks. Registering adds the driver to the ASCOM
    ''' profile and writes a default for each setting only when that value is absent, so
    ''' re-registering keeps values the user has changed. Unregistering removes the driver's profile
    ''' entry. USBLock is not seeded here, only in Connected.
    ''' </summary>
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)
        Using p As New Profile
            p.DeviceType = "Focuser" : If (bRegister) Then
                p.Register(s_csDriverID, s_csDriverDescription)

                ' VB treats Nothing and an empty string alike in string comparison, so an absent
                ' or empty value both count as missing and get the default.
                If (p.GetValue(s_csDriverID, "IsMoving") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "IsMoving")
                    p.WriteValue(s_csDriverID, "IsMoving", "0")
                End If

                If (p.GetValue(s_csDriverID, "FSpeed") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "FSpeed")
                    p.WriteValue(s_csDriverID, "FSpeed", "5")
                End If

                If (p.GetValue(s_csDriverID, "RevDirs") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "RevDirs")
                    p.WriteValue(s_csDriverID, "RevDirs", "0")
                End If

                If (p.GetValue(s_csDriverID, "Preset1") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "Preset1")
                    p.WriteValue(s_csDriverID, "Preset1", "1000")
                End If

                If (p.GetValue(s_csDriverID, "Preset2") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "Preset2")
                    p.WriteValue(s_csDriverID, "Preset2", "2000")
                End If

                If (p.GetValue(s_csDriverID, "Preset3") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "Preset3")
                    p.WriteValue(s_csDriverID, "Preset3", "3000")
                End If

                If (p.GetValue(s_csDriverID, "Preset4") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "Preset4")
                    p.WriteValue(s_csDriverID, "Preset4", "4000")
                End If

                If (p.GetValue(s_csDriverID, "LastPos") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "LastPos")
                    p.WriteValue(s_csDriverID, "LastPos", "5000")
                End If

                If (p.GetValue(s_csDriverID, "Slewmode") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "Slewmode")
                    p.WriteValue(s_csDriverID, "Slewmode", "0")
                End If

                If (p.GetValue(s_csDriverID, "Steps") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "Steps")
                    p.WriteValue(s_csDriverID, "Steps", "10")
                End If

                If (p.GetValue(s_csDriverID, "Slope") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "Slope")
                    p.WriteValue(s_csDriverID, "Slope", "0")
                End If

                If (p.GetValue(s_csDriverID, "CorF") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "CorF")
                    p.WriteValue(s_csDriverID, "CorF", "C")
                End If

                If (p.GetValue(s_csDriverID, "StepMode") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "StepMode")
                    p.WriteValue(s_csDriverID, "StepMode", "0")
                End If

                If (p.GetValue(s_csDriverID, "IsTracking") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "IsTracking")
                    p.WriteValue(s_csDriverID, "IsTracking", "0")
                End If

                If (p.GetValue(s_csDriverID, "Ignore") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "Ignore")
                    p.WriteValue(s_csDriverID, "Ignore", "0")
                End If

                If (p.GetValue(s_csDriverID, "Disable") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "Disable")
                    p.WriteValue(s_csDriverID, "Disable", "0")
                End If

                If (p.GetValue(s_csDriverID, "StepSize") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "StepSize")
                    p.WriteValue(s_csDriverID, "StepSize", "4")
                End If

                If (p.GetValue(s_csDriverID, "IsTemp") = Nothing) Then
                    p.CreateSubKey(s_csDriverID, "IsTemp")
                    p.WriteValue(s_csDriverID, "IsTemp", "0")
                End If
            Else : p.Unregister(s_csDriverID)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Run by COM registration; the Type argument is not used.
    ''' </summary>
    <ComRegisterFunction()> Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub

    <ComUnregisterFunction()> Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub

    ''' <summary>
    ''' Shows the setup form modally; the OK branch is empty, so the dialog result changes nothing
    ''' here.
    ''' </summary>
    Public Sub SetupDialog() Implements IFocuserV2.SetupDialog
        '' Consider only doing this if the current driver is not already connected
        Using F As SetupDialogForm = New SetupDialogForm()
            If (F.ShowDialog() = Windows.Forms.DialogResult.OK) Then
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Builds a fresh list of action names on each read; Action returns an empty string whatever
    ''' name is passed.
    ''' </summary>
    Public ReadOnly Property SupportedActions() As ArrayList Implements IFocuserV2.SupportedActions
        Get
            Dim actions As New ArrayList
            actions.Add("Move")
            actions.Add("TempComp Get/Set")
            actions.Add("Connected Get/Set")
            actions.Add("Link Get/Set")
            actions.Add("Interface Version Get")
            actions.Add("Name Get")
            actions.Add("Absolute Get")
            actions.Add("IsMoving Get")
            actions.Add("MaxIncrement Get")
            actions.Add("MaxStep Get")
            actions.Add("Position Get")
            Return actions
        End Get
    End Property


    Public Function Action(ByVal ActionName As String, ByVal ActionParameters As String) As String Implements IFocuserV2.Action
        '' Returns a String response.  
        Return ""
    End Function

    Public Sub CommandBlind(ByVal Command As String, Optional ByVal Raw As Boolean = False) Implements IFocuserV2.CommandBlind

    End Sub

    ''' <summary>
    ''' Returns True for any command string; nothing is sent to the device.
    ''' </summary>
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
    ''' Moves to the absolute position Value by sending the device a direction and a relative step
    ''' count measured from LastPos. The count is halved when StepMode is 0, and the direction
    ''' command depends on the sign of the difference and on RevDirs. FSpeed goes along as the
    ''' fourth byte. IsMoving is "1" in the profile while this runs, and a reply whose Data(1) is
    ''' &amp;H66 restores LastPos and throws.
    ''' </summary>
    Public Sub Move(ByVal Value As Integer) Implements IFocuserV2.Move
        Dim command As Integer
        Dim replybytes As HidDeviceData
        Dim diff, ht, lt As Integer
        Dim curr As Integer
        Dim speed As Integer
        Dim rev As String
        Dim tmode As Integer
        Dim mystep As Integer
        Dim p As New Helper.Profile
        p.DeviceTypeV = "Focuser"
        curr = CInt(p.GetValue(s_csDriverID, "LastPos"))
        speed = Val(p.GetValue(s_csDriverID, "FSpeed"))
        tmode = Val(p.GetValue(s_csDriverID, "StepMode"))
        rev = p.GetValue(s_csDriverID, "RevDirs")
        ' diff is target minus current: going from 5000 to 5600 gives 600, and from 5000 to 4400
        ' gives -600.
        diff = -1 * (curr - Value)
        mystep = Math.Abs(diff)
        If tmode = 0 Then
            ' Assigning the Double quotient to an Integer rounds halves to even, so 600 becomes
            ' 300, but 301 becomes 150 and 303 becomes 152.
            mystep = mystep / 2
        End If
        ' Splits the step count into a high byte and a low byte. For example, mystep 600 gives
        ' ht 2 and lt 600 - 512 = 88.
        ht = mystep \ 256
        lt = Math.Abs(mystep - (256 * ht))
        ' Below 256 the whole count goes in the low byte and ht is 0.
        If mystep < 256 Then
            ht = 0
            lt = mystep
        End If
        ' Checked after the byte split but before anything is written, so a move to the current
        ' position sends nothing and leaves IsMoving untouched.
        If diff = 0 Then Exit Sub
        If diff < 0 Then
            If rev = "1" Then
                command = &H66
            Else
                command = &H68
            End If
        End If

        ' A higher target sends &H66 with RevDirs "0" and &H68 with RevDirs "1"; a lower target
        ' does the opposite.
        If diff > 0 Then
            If rev = "1" Then
                command = &H68
            Else
                command = &H66
            End If
        End If

        ' IsMoving is raised before the lock is taken, so it reads True while this call waits for
        ' another USBLock holder.
        p.WriteValue(s_csDriverID, "IsMoving", "1", "")
        LockUSB()

        ' Polls every 2 s while already holding USBLock, until IsTemp is no longer "1"; this class
        ' only ever writes the default "0" to IsTemp.
        Do While p.GetValue(s_csDriverID, "IsTemp") = "1"
            Threading.Thread.Sleep(2000)
        Loop
        ' Worked case: with StepMode 0, a move from 5000 to 5600 gives mystep 300, so ht is 1 and
        ' lt is 44. The device receives the command, 1, 44 and FSpeed.
        fillbuffer(command, ht, lt, speed)
        HidDevice.Write(BufferOut)
        emptybuffer()
        ' LastPos is stored as the target before the reply is read; a refused move below puts
        ' the old position back.
        p.WriteValue(s_csDriverID, "LastPos", Value)
        ' The result of the move is judged only from Data(1) of this reply.
        replybytes = HidDevice.Read()
        If replybytes.Data(1) = &H66 Then
            UnlockUSB()
            p.WriteValue(s_csDriverID, "IsMoving", "0", "")
            ' Puts back the position read at the start, since the reply reports that the move was
            ' refused.
            p.WriteValue(s_csDriverID, "LastPos", curr.ToString)
            Throw New InvalidOperationException("Cannot Move Focuser While Temp Comp Enabled.")
        End If
        UnlockUSB()
        p.WriteValue(s_csDriverID, "IsMoving", "0", "")
        ' Position reads this value back, so the reported position is whatever the last successful
        ' Move stored, not a value read from the device.
        p.WriteValue(s_csDriverID, "LastPos", Value.ToString)

    End Sub

    ''' <summary>
    ''' Get reports only the LinkStatus flag. Setting True opens the first matching HID device,
    ''' waits until it reports connected, resets IsMoving to "0" and writes defaults for any missing
    ''' setting. Those defaults include USBLock, which Move, TempComp and Temperature depend on.
    ''' </summary>
    Public Property Connected() As Boolean Implements IFocuserV2.Connected
        'True if successful, False if not
        Get
            Return LinkStatus
        End Get
        Set(ByVal value As Boolean)
            Dim p As New Helper.Profile
            p.DeviceTypeV = "Focuser"
            If value = False Then
                LinkStatus = False
            Else
                ' Enumerate returns every device with both IDs; an empty result raises the link
                ' error.
                HidDeviceList = HidDevices.Enumerate(VendorID, ProductID)
                If HidDeviceList.Length = 0 Then
                    Err.Raise(vbObjectError + myErr_COULD_NOT_LINK, ERR_SOURCE, "No LandaTec Unit Detected.")
                    LinkStatus = False
                    Exit Property
                End If
                HidDevice = HidDeviceList(0)
                HidDevice.Open()
                ' Pumps Windows messages while polling IsConnected, with no timeout.
                Do
                    Application.DoEvents()
                Loop Until HidDevice.IsConnected
                ' Unlike the other values, IsMoving is overwritten even when present, so a "1"
                ' left in the profile is cleared on each connect.
                If p.GetValue(s_csDriverID, "IsMoving") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "IsMoving")
                    p.WriteValue(s_csDriverID, "IsMoving", "0")
                Else
                    p.WriteValue(s_csDriverID, "IsMoving", "0")
                End If
                If p.GetValue(s_csDriverID, "FSpeed") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "FSpeed")
                    p.WriteValue(s_csDriverID, "FSpeed", "5")
                End If
                If p.GetValue(s_csDriverID, "RevDirs") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "RevDirs")
                    p.WriteValue(s_csDriverID, "RevDirs", "0")
                End If

                If p.GetValue(s_csDriverID, "Preset1") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "Preset1")
                    p.WriteValue(s_csDriverID, "Preset1", "1000")
                End If

                If p.GetValue(s_csDriverID, "Preset2") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "Preset2")
                    p.WriteValue(s_csDriverID, "Preset2", "2000")
                End If

                If p.GetValue(s_csDriverID, "Preset3") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "Preset3")
                    p.WriteValue(s_csDriverID, "Preset3", "3000")
                End If

                If p.GetValue(s_csDriverID, "Preset4") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "Preset4")
                    p.WriteValue(s_csDriverID, "Preset4", "4000")
                End If

                If p.GetValue(s_csDriverID, "LastPos") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "LastPos")
                    p.WriteValue(s_csDriverID, "LastPos", "5000")
                End If

                If p.GetValue(s_csDriverID, "Slewmode") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "Slewmode")
                    p.WriteValue(s_csDriverID, "Slewmode", "0")
                End If

                If p.GetValue(s_csDriverID, "Steps") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "Steps")
                    p.WriteValue(s_csDriverID, "Steps", "10")
                End If

                If p.GetValue(s_csDriverID, "Slope") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "Slope")
                    p.WriteValue(s_csDriverID, "Slope", "0")
                End If

                If p.GetValue(s_csDriverID, "CorF") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "CorF")
                    p.WriteValue(s_csDriverID, "CorF", "C")
                End If

                If p.GetValue(s_csDriverID, "StepMode") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "StepMode")
                    p.WriteValue(s_csDriverID, "StepMode", "0")
                End If
                If p.GetValue(s_csDriverID, "Ignore") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "Ignore")
                    p.WriteValue(s_csDriverID, "Ignore", "0")
                End If

                If p.GetValue(s_csDriverID, "Disable") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "Disable")
                    p.WriteValue(s_csDriverID, "Disable", "0")
                End If

                If p.GetValue(s_csDriverID, "StepSize") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "StepSize")
                    p.WriteValue(s_csDriverID, "StepSize", "4")
                End If

                ' USBLock has to exist as "0" before LockUSB runs, because LockUSB waits until it
                ' reads "0".
                If p.GetValue(s_csDriverID, "USBLock") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "USBLock")
                    p.WriteValue(s_csDriverID, "USBLock", "0")
                End If

                If p.GetValue(s_csDriverID, "IsTemp") = Nothing Then
                    p.CreateSubKey(s_csDriverID, "IsTemp")
                    p.WriteValue(s_csDriverID, "IsTemp", "0")
                End If
                LinkStatus = True
            End If
        End Set
    End Property
    Public ReadOnly Property Description() As String Implements IFocuserV2.Description
        ' This should return a "friendly name" for this driver, probably 
        ' the same as Name for this implementation.
        Get
            Description = "LandaTec v1.1 ASCOM Driver (c)2011 Hitecastro.  This driver supports third party software interfacing with the LandaTec stepper controller unit"
        End Get
    End Property

    Public ReadOnly Property DriverInfo() As String Implements IFocuserV2.DriverInfo
        ' Descriptive and version information about this ASCOM driver.
        Get
            DriverInfo = "LandaTec v1.1 ASCOM Driver (c)2011 Hitecastro"
        End Get
    End Property

    ''' <summary>
    ''' Only the major and minor parts of the assembly version are returned, joined with a dot;
    ''' build and revision are dropped.
    ''' </summary>
    Public ReadOnly Property DriverVersion() As String Implements IFocuserV2.DriverVersion
        Get
            Dim a As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()

            Return a.GetName().Version.Major.ToString & "." & a.GetName().Version.Minor.ToString
        End Get
    End Property

    Public ReadOnly Property InterfaceVersion() As Short Implements IFocuserV2.InterfaceVersion
        Get
            InterfaceVersion = CShort(2)
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements IFocuserV2.Name
        Get
            ' This should return a "friendly name" for this device (that would be recognizable to the user)
            Name = "LandaTec"
        End Get
    End Property

    ' Handled by driver programmatically
    Public ReadOnly Property Absolute() As Boolean Implements IFocuserV2.Absolute
        'True if focuser can measure position, False if focuser is relative (only motor steps can be counted)
        Get
            ' Reported as absolute because Move takes a target position and converts it against
            ' LastPos.
            Return True
        End Get

    End Property

    ' Handled by driver programmatically
    Public ReadOnly Property IsMoving() As Boolean Implements IFocuserV2.IsMoving
        ' Indicates whether the Focuser is currently moving
        Get
            ' Any stored value other than "0", including a missing one, reads as moving.
            Dim p As New Helper.Profile
            p.DeviceTypeV = "Focuser"
            Dim res As String = p.GetValue(s_csDriverID, "IsMoving")

            If res = "0" Then
                IsMoving = False
            Else
                IsMoving = True
            End If
        End Get
    End Property


    Public Property Link() As Boolean Implements IFocuserV2.Link
        ' Connect this device as Link to the hardware device.  Set False to disconnect cleanly. 
        Get
            ' Link forwards to Connected in both directions.
            Link = Connected ' Ensure a Literal True/False result
        End Get
        Set(ByVal value As Boolean)
            Connected = value ' connect or disconnect hardware
        End Set
    End Property

    Public ReadOnly Property MaxIncrement() As Integer Implements IFocuserV2.MaxIncrement
        'Maximum increment size permitted 
        Get
            ' Fixed value, not read from the device or the profile.
            MaxIncrement = 5000
        End Get
    End Property

    Public ReadOnly Property MaxStep() As Integer Implements IFocuserV2.MaxStep
        'Maximum step position permitted 
        Get
            ' 65535 equals 255 × 256 + 255, the largest count that the high and low bytes sent by
            ' Move can hold.
            MaxStep = 65535  'all valdania focusers should be able to hold 65535 steps
        End Get

    End Property
    Public ReadOnly Property Position() As Integer Implements IFocuserV2.Position
        ' Returns the focuser's position, only valid for Absolute focusers
        Get
            Dim p As New Helper.Profile
            Dim res As Integer
            p.DeviceTypeV = "Focuser"
            ' A missing or non-numeric LastPos gives 0 rather than an error.
            If IsNumeric(p.GetValue(s_csDriverID, "LastPos")) Then
                res = p.GetValue(s_csDriverID, "LastPos")
            Else
                res = 0
            End If

            Return res
        End Get
    End Property

    Public ReadOnly Property StepSize() As Double Implements IFocuserV2.StepSize
        ' Step size (microns) for the focuser
        Get
            Dim p As New Helper.Profile
            p.DeviceTypeV = "Focuser"
            ' The stored string, "4" by default, is converted to Double on return; a non-numeric
            ' value makes that conversion throw.
            Return p.GetValue(s_csDriverID, "StepSize")
        End Get
    End Property

    Public Property TempComp() As Boolean Implements IFocuserV2.TempComp
        ' Get or Set the current Temperature Compensation mode
        Get
            Dim p As New Helper.Profile
            p.DeviceTypeV = "Focuser"
            Dim res As String
            ' IsTracking records the last value set through TempComp; a missing or non-numeric
            ' entry reads as False, and the device is not asked.
            If IsNumeric(p.GetValue(s_csDriverID, "IsTracking")) Then
                res = p.GetValue(s_csDriverID, "IsTracking")
            Else
                res = "0"
            End If
            If res = "0" Then
                Return False
            Else
                Return True
            End If
        End Get

        Set(ByVal value As Boolean)
            Dim p As New Helper.Profile
            Dim commfill As Boolean
            p.DeviceTypeV = "Focuser"
            ' The profile is updated before the command is written, so a later Get returns the new
            ' state even if the write then fails. Command &H3A carries 1 to enable and 0 to
            ' disable.
            If value Then
                p.WriteValue(s_csDriverID, "IsTracking", "1")
                LockUSB()
                commfill = fillbuffer(&H3A, &H1)
                HidDevice.Write(BufferOut)
                emptybuffer()
                UnlockUSB()

            Else
                p.WriteValue(s_csDriverID, "IsTracking", "0")
                LockUSB()
                commfill = fillbuffer(&H3A, &H0)
                HidDevice.Write(BufferOut)
                emptybuffer()
                UnlockUSB()
            End If

        End Set

    End Property
    Public ReadOnly Property TempCompAvailable() As Boolean Implements IFocuserV2.TempCompAvailable
        ' True if focuser has temperature compensation available.
        Get
            TempCompAvailable = True
        End Get

    End Property

    ''' <summary>
    ''' Sends &amp;H64 and decodes the reply. Data(5) must be &amp;H22 for the reply to count as
    ''' valid. Data(2) and Data(3) hold a high-byte-first magnitude in hundredths, and only Data(4)
    ''' equal to 1 keeps the value positive. For example, Data(2)=9, Data(3)=196 and Data(4)=0 give
    ''' (9×256+196)/100 = 25.0, negated to -25.0. An invalid reply returns lasttemp.
    ''' </summary>
    Public ReadOnly Property Temperature() As Double Implements IFocuserV2.Temperature
        Get
            LockUSB()
            Dim reply As HidDeviceData
            Dim res As Double
            Dim commandfill As Boolean

            commandfill = fillbuffer(&H64)
            HidDevice.Write(BufferOut)
            reply = HidDevice.Read()

            If reply.Data(5) <> &H22 Then
                res = lasttemp
            Else
                res = ((reply.Data(2) * 256) + reply.Data(3)) / 100
                If reply.Data(4) <> 1 Then
                    res = res * -1
                End If

            End If
            UnlockUSB()
            ' Stored even when it came from lasttemp, so a run of bad replies keeps repeating the
            ' last good value.
            lasttemp = res
            Return res

        End Get

    End Property

    ''' <summary>
    ''' Cross-process lock kept in the profile: polls USBLock every 200 ms until it reads "0", then
    ''' writes "1". Every device write in this class happens between LockUSB and UnlockUSB.
    ''' </summary>
    Private Sub LockUSB()
        Dim p As New Helper.Profile
        p.DeviceTypeV = "Focuser"
        Dim res As String = p.GetValue(s_csDriverID, "USBLock")

        Do Until res = "0"
            Threading.Thread.Sleep(200)
            res = p.GetValue(s_csDriverID, "USBLock")
        Loop
        p.WriteValue(s_csDriverID, "USBLock", "1")
    End Sub

    ''' <summary>
    ''' Writes "0" so that the next caller waiting in LockUSB can proceed.
    ''' </summary>
    Private Sub UnlockUSB()
        Dim p As New Helper.Profile
        p.DeviceTypeV = "Focuser"
        p.WriteValue(s_csDriverID, "USBLock", "0")
    End Sub


End Class
