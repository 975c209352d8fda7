Option Explicit On

Imports ASCOM
Imports ASCOM.Astrometry
Imports ASCOM.Astrometry.Transform
Imports ASCOM.Astrometry.AstroUtils
Imports System.Runtime.InteropServices
Imports System.Collections
Imports ASCOM.DeviceInterface
Imports ASCOM.Utilities


''' <summary>
''' ASCOM Telescope Driver for Cynotix USB Guider
''' </summary>
<Guid("2c87b73e-bb0c-41f1-9cbe-5288140e098f"), _
ClassInterface(ClassInterfaceType.None)> _
Public Class Telescope
    Implements ITelescopeV3
    ''' <summary>
    ''' These are the vendor and product IDs passed to AHid_Register for both the OUT pipe and
    ''' the IN pipe.
    ''' </summary>
    Private Const VendorID As Long = 1240
    Private Const ProductID As Long = 64455
    ''' <summary>
    ''' ASCOM DeviceID (COM ProgID) for this driver.
    ''' The DeviceID is used by ASCOM applications to load the driver at runtime.
    ''' </summary>
    Friend Shared driverID As String = "ASCOM.USBGuider.Telescope"
    ''' <summary>
    ''' Driver description that displays in the ASCOM Chooser.
    ''' </summary>
    Private Shared driverDescription As String = "USBGuider Telescope"

    Friend Shared comPortProfileName As String = "COM Port" 'Constants used for Profile persistence
    Friend Shared traceStateProfileName As String = "Trace Level"
    Friend Shared comPortDefault As String = "COM1"
    Friend Shared traceStateDefault As String = "False"

    Friend Shared comPort As String ' Variables to hold the currrent device configuration
    Friend Shared traceState As Boolean
    Dim sresult As Boolean
    Dim written As UInt32
    Private connectedState As Boolean 'Private variable to hold the connected state 
    Private utilities As Util ' Private variable to hold an ASCOM Utilities object
    Private astroUtilities As AstroUtils ' Private variable to hold an AstroUtils object to provide the Range method
    Private TL As TraceLogger ' Private variable to hold the trace logger object (creates a diagnostic log file with information that you specify)
    Private m_AxisRates(2) As AxisRates
    Private m_TrackingRates As TrackingRates

    ''' <summary>
    ''' This has the same text as driverID. PulseGuide and registration use it to reach the same
    ''' profile entry.
    ''' </summary>
    Const ID As String = "ASCOM.USBGuider.Telescope"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Telescope"/> class.
    ''' Must be public for COM registration.
    ''' </summary>
    Public Sub New()
        ' The profile must be read before the trace logger is created, because TL.Enabled
        ' takes its value from traceState.
        ReadProfile() ' Read device configuration from the ASCOM Profile store
        TL = New TraceLogger("", "USBGuider") ' Initialise the trace logger to the USBGuider directory
        TL.Enabled = traceState
        TL.LogMessage("Telescope", "Starting initialisation")
        'Set up the supported rates and tracking rates
        m_AxisRates(0) = New AxisRates(TelescopeAxes.axisPrimary)
        ' Axis rate collections are indexed 0 to 2 to match the primary, secondary and
        ' tertiary axes returned by AxisRates.
        m_AxisRates(1) = New AxisRates(TelescopeAxes.axisSecondary)
        m_AxisRates(2) = New AxisRates(TelescopeAxes.axisTertiary)
        m_TrackingRates = New TrackingRates
        connectedState = False ' Initialise connected to false
        utilities = New Util() ' Initialise util object
        astroUtilities = New AstroUtils 'Initialise new astro utilities object
        TL.LogMessage("Telescope", "Completed initialisation")
        ' The 100 ms interval bounds how long after a reply arrives the wait loops can see it.
        tm_msg.Interval = 100
    End Sub

    ' Polls the device for responses
    Private WithEvents tm_msg As New Timers.Timer

    Private Declare Function LoadLibrary Lib "kernel32" _
    Alias "LoadLibraryA" _
    (ByVal lpLibFileName As String) As Long

    ''' <summary>
    ''' This always returns True. Only the first eight buffer bytes are set, and the optional
    ''' bytes default to 0.
    ''' </summary>
    Private Function fillbuffer(ByVal b1 As Byte, ByVal b2 As Byte, ByVal b3 As Byte, ByVal b4 As Byte, ByVal b5 As Byte, Optional ByVal b6 As Byte = 0, _
    Optional ByVal b7 As Byte = 0, Optional ByVal b8 As Byte = 0) _
        As Boolean
        'Sends the supplied bytes to the HID
        BufferOut(0) = b1
        BufferOut(1) = b2
        BufferOut(2) = b3
        BufferOut(3) = b4
        BufferOut(4) = b5
        BufferOut(5) = b6
        BufferOut(6) = b7
        BufferOut(7) = b8
        fillbuffer = True
    End Function

    ' Empty bytes in the buffer
    Private Sub emptybuffer()
        BufferOut(0) = 0
        BufferOut(1) = 0
        BufferOut(2) = 0
        BufferOut(3) = 0
        BufferOut(4) = 0
        BufferOut(5) = 0
        BufferOut(6) = 0
        BufferOut(7) = 0
    End Sub

    'Device points
    Dim _OBS_OUT_PIPE As IntPtr
    ''' <summary>
    ''' Fields ending in 1 describe the command pipe held in _OBS_OUT_PIPE. Fields ending in 2
    ''' describe the response pipe held in _OBS_IN_PIPE.
    ''' </summary>
    Dim _vid1 As UInt32
    Dim _pid1 As UInt32
    Dim _repSize1 As Byte
    Dim _repID1 As Byte
    Dim _register1 As Integer
    Dim _deregister1 As Integer
    Dim _write1 As Integer
    Dim _connected1 As Boolean
    Dim _attached1 As Boolean
    Dim _outputCount1 As Integer

    Dim _vid2 As UInt32
    Dim _pid2 As UInt32
    Dim _repSize2 As Byte
    Dim _repID2 As Byte
    Dim _register2 As Integer
    Dim _deregister2 As Integer
    Dim _read2 As Integer
    Dim _connected2 As Boolean
    Dim _attached2 As Boolean
    Dim _inputCount2 As Integer
    Dim _OBS_IN_PIPE As IntPtr

    ''' <summary>
    ''' Written by the timer callback and read by the wait loops. RespCode keeps its last
    ''' recognised value until another recognised code arrives.
    ''' </summary>
    Dim RespCode As Byte

    ''' <summary>
    ''' Both buffers hold ten bytes, but reads and writes use the eight-byte report size set at
    ''' connect.
    ''' </summary>
    Dim BufferIn(9) As Byte
    Dim BufferOut(9) As Byte
    ''' <summary>
    ''' These calls are Cdecl and bind to the AHid.dll copy that load_ahid preloads.
    ''' </summary>
    <DllImport("AHid.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AHid_Init(Wnd As IntPtr, Parm1 As Byte()) As Integer
    End Function
    <DllImport("AHid.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AHid_Register(ByRef Intf As IntPtr, Vid As UInt32, Pid As UInt32, Mi As Int32, ReportID As Byte, ReportSize As Byte, ReportType As Byte) As Integer
    End Function
    <DllImport("AHid.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AHid_Deregister(Intf As IntPtr) As Integer
    End Function
    <DllImport("AHid.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AHid_Write(Intf As IntPtr, Buffer As Byte(), BytesToWrite As UInt32, ByRef BytesWritten As UInt32) As Integer
    End Function
    <DllImport("AHid.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AHid_Read(Intf As IntPtr, Buffer As Byte(), BytesToRead As UInt32, ByRef BytesRead As UInt32) As Integer
    End Function
    <DllImport("AHid.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AHid_Request(Intf As IntPtr) As Integer
    End Function
    <DllImport("AHid.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AHid_Attached(Intf As IntPtr, Wparam As UInt32, Lparam As UInt32) As Integer
    End Function
    <DllImport("AHid.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AHid_Find(Intf As IntPtr) As Integer
    End Function
    <DllImport("AHid.dll", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function AHid_Info() As Integer
    End Function

    Const WM_CREATE = 1
    Const WM_DEVICECHANGE = 537
    Const AHID_DATARECEIVED = 1125
    ' Constant Values to handle a request
    Const AHID_REP_TYPE_INT_IN = 0
    Const AHID_REP_TYPE_INT_OUT = 1
    Const AHID_REP_TYPE_FEATURE = 2
    ''' <summary>
    ''' Status codes returned by AHid calls. The connect code compares AHid_Find only against 0.
    ''' </summary>
    Const AHID_OK = 0
    Const AHID_DEVICE_ATTACHED = 1
    Const AHID_DEVICE_REMOVED = 2
    Const AHID_NOT_LISTED = 3
    Const AHID_IO_ERROR = 4
    Const AHID_NOT_INITIALIZED = 5
    Const AHID_LICENSE_ERROR = 6
    Const AHID_OTHER_ERROR = 7
    Const AHID_WRONG_PARAMETER = 8

#Region "Public properties and methods"
    '---------------------------------------------------------------------
    '
    '                  CLASS PROPERTIES AND METHODS
    '
    ' Optional except for Name and Version (SetupDialog is essential for 
    ' Windows, but not for Linux)
    '---------------------------------------------------------------------

    ''' <summary>
    ''' Displays the Setup Dialog form.
    ''' If the user clicks the OK button to dismiss the form, then
    ''' the new settings are saved, otherwise the old values are reloaded.
    ''' THIS IS THE ONLY PLACE WHERE SHOWING USER INTERFACE IS ALLOWED!
    ''' </summary>
    Public Sub SetupDialog() Implements ITelescopeV3.SetupDialog
        ' Don't permit the setup dialogue if already connected
        If IsConnected Then MessageBox.Show("Already connected, just press OK")

        ' The dialog still opens when connected, after the notice above. Settings are saved
        ' only when it closes with OK, and nothing else reloads them here.
        Using F As SetupDialogForm = New SetupDialogForm()
            Dim result As System.Windows.Forms.DialogResult = F.ShowDialog()
            If result = Windows.Forms.DialogResult.OK Then
                WriteProfile() ' Persist device configuration values to the ASCOM Profile store
            End If
        End Using
    End Sub

    ''' <summary>Returns the list of custom action names supported by this driver.</summary>
    Public ReadOnly Property SupportedActions() As ArrayList Implements ITelescopeV3.SupportedActions
        Get
            TL.LogMessage("SupportedActions Get", "Returning empty arraylist")
            ' A new empty list is returned on each call, so callers cannot add to a shared
            ' list.
            Return New ArrayList()
        End Get
    End Property

    ''' <summary>Invokes the specified device-specific custom action.</summary>
    ''' <param name="ActionName">A well known name about which all parties have agreed.</param>
    ''' <param name="ActionParameters">List of required parameters or an <see cref="String.Empty">Empty String</see> if none are required.</param>
    ''' <returns>A string response. The meaning of returned strings is set by the driver author.</returns>
    Public Function Action(ByVal ActionName As String, ByVal ActionParameters As String) As String Implements ITelescopeV3.Action
        ' Every action name is rejected, which is consistent with the empty SupportedActions
        ' list.
        Throw New ActionNotImplementedException("Action " & ActionName & " is not supported by this driver")
    End Function

    ''' <summary>Transmits an arbitrary string to the device and does not wait for a response.
    ''' Optionally, protocol framing characters may be added to the string before transmission.</summary>
    ''' <param name="Command">The literal command string to be transmitted.</param>
    ''' <param name="Raw">
    ''' if set to <c>true</c> the string is transmitted 'as-is'.
    ''' If set to <c>false</c> then protocol framing characters may be added prior to transmission.
    ''' </param>
    Public Sub CommandBlind(ByVal Command As String, Optional ByVal Raw As Boolean = False) Implements ITelescopeV3.CommandBlind
        ' CheckConnected runs first, so a disconnected caller gets NotConnectedException
        ' before any other exception.
        CheckConnected("CommandBlind")
        ' Call CommandString and return as soon as it finishes
        CommandString(Command, Raw)
        Throw New MethodNotImplementedException("CommandBlind")
    End Sub

    ''' <summary>Transmits an arbitrary string to the device and waits for a boolean response.
    ''' Optionally, protocol framing characters may be added to the string before transmission.</summary>
    ''' <param name="Command">The literal command string to be transmitted.</param>
    ''' <param name="Raw">
    ''' if set to <c>true</c> the string is transmitted 'as-is'.
    ''' If set to <c>false</c> then protocol framing characters may be added prior to transmission.
    ''' </param>
    ''' <returns>
    ''' Returns the interpreted boolean response received from the device.
    ''' </returns>
    Public Function CommandBool(ByVal Command As String, Optional ByVal Raw As Boolean = False) As Boolean Implements ITelescopeV3.CommandBool
        CheckConnected("CommandBool")
        ' Call CommandString and return as soon as it finishes
        CommandString(Command, Raw)
        Throw New MethodNotImplementedException("CommandBool")
    End Function

    ''' <summary>Transmits an arbitrary string to the device and waits for a string response.
    ''' Optionally, protocol framing characters may be added to the string before transmission.</summary>
    ''' <param name="Command">The literal command string to be transmitted.</param>
    ''' <param name="Raw">
    ''' if set to <c>true</c> the string is transmitted 'as-is'.
    ''' If set to <c>false</c> then protocol framing characters may be added prior to transmission.
    ''' </param>
    ''' <returns>
    ''' Returns the string response received from the device.
    ''' </returns>
    Public Function CommandString(ByVal Command As String, Optional ByVal Raw As Boolean = False) As String Implements ITelescopeV3.CommandString
        ' CommandString is unsupported when connected. CommandBlind and CommandBool reach it,
        ' so they end with the same exception.
        CheckConnected("CommandString")
        Throw New MethodNotImplementedException("CommandString")
    End Function

    ''' <summary>Deterimines whether a task is in progress.</summary>
    Dim pg As Boolean = False
    ''' <summary>
    ''' Set True to connect to the device hardware. Set False to disconnect from the device hardware.
    ''' You can also read the property to check whether it is connected. This reports the current hardware state.
    ''' </summary>
    ''' <value><c>true</c> if connected to the hardware; otherwise, <c>false</c>.</value>
    Public Property Connected() As Boolean Implements ITelescopeV3.Connected
        Get
            TL.LogMessage("Connected Get", IsConnected.ToString())
            Return IsConnected
        End Get
        Set(ByVal value As Boolean)
            TL.LogMessage("Connected Set", value.ToString())
            ' Setting the current state again does nothing, so a repeated True does not
            ' re-register the pipes or resend the handshake.
            If value = IsConnected Then Exit Property
            If value Then
                ' The AHid library is loaded and initialised on every connect attempt, before
                ' any AHid call is made.
                load_ahid()
                ' Establish a connection with the device

                Dim myBufferOut As Byte() = New Byte(8) {}
                _outputCount1 = 0

                _vid1 = VendorID
                _pid1 = ProductID
                _repID1 = 0
                _repSize1 = 8

                ' AHid_Register fills _OBS_OUT_PIPE by reference. The pipe counts as present
                ' only when AHid_Find returns 0, the value of AHID_OK. On failure the handle
                ' is deregistered and cleared.
                _register1 = AHid_Register(_OBS_OUT_PIPE, _vid1, _pid1, -1, _repID1, _repSize1, AHID_REP_TYPE_INT_OUT)

                Dim _find1 As Int32 = AHid_Find(_OBS_OUT_PIPE)

                If _find1 = AHID_OK Then
                    _connected1 = True
                    _attached1 = True


                Else
                    _connected1 = False
                    _attached1 = False
                    AHid_Deregister(_OBS_OUT_PIPE)
                    _OBS_OUT_PIPE = Nothing
                End If

                _inputCount2 = 0

                _vid2 = VendorID
                _pid2 = ProductID
                _repID2 = 0
                _repSize2 = 8

                ' The IN pipe is registered with the same IDs and report size as the OUT pipe,
                ' but as an interrupt-in report. The timer reads this pipe for responses.
                _register2 = AHid_Register(_OBS_IN_PIPE, _vid2, _pid2, -1, _repID2, _repSize2, AHID_REP_TYPE_INT_IN)

                Dim _find2 As Int32 = AHid_Find(_OBS_IN_PIPE)

                If _find2 = AHID_OK Then
                    _connected2 = True
                    _attached2 = True


                Else
                    _connected2 = False
                    _attached2 = False
                    AHid_Deregister(_OBS_IN_PIPE)
                    _OBS_IN_PIPE = Nothing
                End If


                ' Both pipes must be found. If either is missing, the user sees a message,
                ' connectedState stays False, and the exit skips the timer start and the
                ' handshake.
                If (Not _connected1 Or Not _connected2) Then

                    MessageBox.Show("No USB Guider Detected.", driverDescription, MessageBoxButtons.OK)


                    connectedState = False
                    Exit Property
                End If

                connectedState = True
                tm_msg.Start()
                TL.LogMessage("Connected Set", "Connecting to port " + comPort)

            Else
                ' Disconnecting only stops polling and clears the flag. Because connectedState
                ' is now False, the handshake block below is skipped.
                connectedState = False
                tm_msg.Stop()
                TL.LogMessage("Connected Set", "Disconnecting from port " + comPort)
            End If
            If connectedState Then
                ' After a successful connect, a handshake report goes out on the OUT pipe. The
                ' setter then waits until the timer has seen 189 on the IN pipe. The timer is
                ' started above so that this reply can be read at all.
                sresult = fillbuffer(190, 0, 0, 0, 0, 0, 0, 0)
                ' Only _repSize1 bytes, which is 8, of the ten-byte BufferOut are written.
                ' Only indices 0 to 7 are set by fillbuffer and cleared by emptybuffer.
                _write1 = AHid_Write(_OBS_OUT_PIPE, BufferOut, _repSize1, written)
                ' The buffer is cleared after each write so that the next command starts from
                ' all-zero bytes.
                emptybuffer()
                ' DoEvents keeps the calling application's message loop running while this
                ' loop waits. Other calls into this driver can therefore arrive before the
                ' Connected setter returns.
                While RespCode <> 189
                    System.Windows.Forms.Application.DoEvents()
                End While
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns a description of the device, such as manufacturer and model number. Any ASCII characters may be used.
    ''' </summary>
    ''' <value>The description.</value>
    Public ReadOnly Property Description() As String Implements ITelescopeV3.Description
        Get
            ' this pattern seems to be needed to allow a public property to return a private field
            Dim d As String = driverDescription
            TL.LogMessage("Description Get", d)
            Return d
        End Get
    End Property

    ''' <summary>
    ''' Descriptive and version information about this ASCOM driver.
    ''' </summary>
    ''' <value>The driver info.</value>
    Public ReadOnly Property DriverInfo() As String Implements ITelescopeV3.DriverInfo
        Get
            Dim m_version As Version = System.Reflection.Assembly.GetExecutingAssembly().GetName().Version
            Dim s_driverInfo As String = "Cynotix USB Guider. Version: " + m_version.Major.ToString() + "." + m_version.Minor.ToString()
            TL.LogMessage("DriverInfo Get", s_driverInfo)
            Return s_driverInfo
        End Get
    End Property

    ''' <summary>
    ''' A string containing only the major and minor version of the driver.
    ''' </summary>
    ''' <value>The driver version.</value>
    Public ReadOnly Property DriverVersion() As String Implements ITelescopeV3.DriverVersion
        Get
            TL.LogMessage("DriverVersion Get", Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(2))
            Return Reflection.Assembly.GetExecutingAssembly.GetName.Version.ToString(2)
        End Get
    End Property

    ''' <summary>
    ''' The interface version number that this device supports. 
    ''' Should return 3 for this interface version.
    ''' </summary>
    ''' <value>The interface version.</value>
    Public ReadOnly Property InterfaceVersion() As Short Implements ITelescopeV3.InterfaceVersion
        Get
            TL.LogMessage("InterfaceVersion Get", "3")
            Return 3
        End Get
    End Property

    ''' <summary>
    ''' The short name of the driver, for display purposes.
    ''' </summary>
    ''' <value>The driver name.</value>
    Public ReadOnly Property Name() As String Implements ITelescopeV3.Name
        Get

            Dim s_name As String = "Cynotix USB Guider"
            TL.LogMessage("Name Get", s_name)
            Return s_name
        End Get
    End Property

#End Region

#Region "ITelescope Implementation"

    ''' <summary>
    ''' Dispose the late-bound interface, if needed. Will release it via COM
    ''' if it is a COM object, else if native .NET will just dereference it
    ''' for GC.
    ''' </summary>
    Public Sub Dispose() Implements ITelescopeV3.Dispose
        ' Clean up the tracelogger and util objects
        TL.Enabled = False
        ' Each object is disposed and then set to Nothing. Any later call that logs through TL
        ' will fail.
        TL.Dispose()
        TL = Nothing
        utilities.Dispose()
        utilities = Nothing
        astroUtilities.Dispose()
        astroUtilities = Nothing
    End Sub

    Public Sub AbortSlew() Implements ITelescopeV3.AbortSlew
        TL.LogMessage("AbortSlew", "Not implemented")
        Throw New MethodNotImplementedException("AbortSlew")
    End Sub

    Public ReadOnly Property AlignmentMode() As AlignmentModes Implements ITelescopeV3.AlignmentMode
        Get
            TL.LogMessage("AlignmentMode Get", "Not implemented")
            Throw New PropertyNotImplementedException("AlignmentMode", False)
        End Get
    End Property

    Public ReadOnly Property Altitude() As Double Implements ITelescopeV3.Altitude
        Get
            TL.LogMessage("Altitude", "0")
            Return 0
        End Get
    End Property

    Public ReadOnly Property ApertureArea() As Double Implements ITelescopeV3.ApertureArea
        Get
            TL.LogMessage("ApertureArea Get", "0")
            Return 0
        End Get
    End Property

    Public ReadOnly Property ApertureDiameter() As Double Implements ITelescopeV3.ApertureDiameter
        Get
            TL.LogMessage("ApertureDiameter Get", "0")
            Return 0
        End Get
    End Property

    Public ReadOnly Property AtHome() As Boolean Implements ITelescopeV3.AtHome
        Get
            TL.LogMessage("AtHome", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property AtPark() As Boolean Implements ITelescopeV3.AtPark
        Get
            TL.LogMessage("AtPark", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    ''' <summary>
    ''' An axis outside the three values returns Nothing instead of throwing, whereas
    ''' CanMoveAxis throws for the same input.
    ''' </summary>
    Public Function AxisRates(ByVal Axis As TelescopeAxes) As IAxisRates Implements ITelescopeV3.AxisRates
        TL.LogMessage("AxisRates", "Get - " + Axis.ToString())
        Select Case Axis
            Case TelescopeAxes.axisPrimary
                Return m_AxisRates(0)
            Case TelescopeAxes.axisSecondary
                Return m_AxisRates(1)
            Case TelescopeAxes.axisTertiary
                Return m_AxisRates(2)
            Case Else
                Return Nothing
        End Select
    End Function

    Public ReadOnly Property Azimuth() As Double Implements ITelescopeV3.Azimuth
        Get
            TL.LogMessage("Azimuth Get", "0")
            Return 0
        End Get
    End Property

    Public ReadOnly Property CanFindHome() As Boolean Implements ITelescopeV3.CanFindHome
        Get
            TL.LogMessage("CanFindHome", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public Function CanMoveAxis(ByVal Axis As TelescopeAxes) As Boolean Implements ITelescopeV3.CanMoveAxis
        TL.LogMessage("CanMoveAxis", "Get - " + Axis.ToString())
        Select Case Axis
            Case TelescopeAxes.axisPrimary : Return False
            Case TelescopeAxes.axisSecondary : Return False
            Case TelescopeAxes.axisTertiary : Return False
            ' The message names the valid range as the enumeration values 0 to 2.
            Case Else : Throw New InvalidValueException("CanMoveAxis", Axis.ToString, "0 to 2")
        End Select
    End Function

    Public ReadOnly Property CanPark() As Boolean Implements ITelescopeV3.CanPark
        Get
            TL.LogMessage("CanPark", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanPulseGuide() As Boolean Implements ITelescopeV3.CanPulseGuide
        Get
            TL.LogMessage("CanPulseGuide", "Get - " + False.ToString())
            ' Pulse guiding is the one motion capability this driver reports as supported.
            Return True
        End Get
    End Property

    Public ReadOnly Property CanSetDeclinationRate() As Boolean Implements ITelescopeV3.CanSetDeclinationRate
        Get
            TL.LogMessage("CanSetDeclinationRate", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetGuideRates() As Boolean Implements ITelescopeV3.CanSetGuideRates
        Get
            TL.LogMessage("CanSetGuideRates", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetPark() As Boolean Implements ITelescopeV3.CanSetPark
        Get
            TL.LogMessage("CanSetPark", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetPierSide() As Boolean Implements ITelescopeV3.CanSetPierSide
        Get
            TL.LogMessage("CanSetPierSide", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetRightAscensionRate() As Boolean Implements ITelescopeV3.CanSetRightAscensionRate
        Get
            TL.LogMessage("CanSetRightAscensionRate", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSetTracking() As Boolean Implements ITelescopeV3.CanSetTracking
        Get
            TL.LogMessage("CanSetTracking", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSlew() As Boolean Implements ITelescopeV3.CanSlew
        Get
            TL.LogMessage("CanSlew", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSlewAltAz() As Boolean Implements ITelescopeV3.CanSlewAltAz
        Get
            TL.LogMessage("CanSlewAltAz", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSlewAltAzAsync() As Boolean Implements ITelescopeV3.CanSlewAltAzAsync
        Get
            TL.LogMessage("CanSlewAltAzAsync", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSlewAsync() As Boolean Implements ITelescopeV3.CanSlewAsync
        Get
            TL.LogMessage("CanSlewAsync", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSync() As Boolean Implements ITelescopeV3.CanSync
        Get
            TL.LogMessage("CanSync", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanSyncAltAz() As Boolean Implements ITelescopeV3.CanSyncAltAz
        Get
            TL.LogMessage("CanSyncAltAz", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property CanUnpark() As Boolean Implements ITelescopeV3.CanUnpark
        Get
            TL.LogMessage("CanUnpark", "Get - " + False.ToString())
            Return False
        End Get
    End Property

    Public ReadOnly Property Declination() As Double Implements ITelescopeV3.Declination
        Get
            TL.LogMessage("Declination", "Not implemented")
            Throw New PropertyNotImplementedException("Declination", False)
        End Get
    End Property

    Public Property DeclinationRate() As Double Implements ITelescopeV3.DeclinationRate
        Get
            Throw New PropertyNotImplementedException("DeclinationRate", False)
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("DeclinationRate Set", "Not implemented")
            Throw New PropertyNotImplementedException("DeclinationRate", True)
        End Set
    End Property

    Public Function DestinationSideOfPier(ByVal RightAscension As Double, ByVal Declination As Double) As PierSide Implements ITelescopeV3.DestinationSideOfPier
        TL.LogMessage("DestinationSideOfPier Get", "Not implemented")
        Throw New MethodNotImplementedException("DestinationSideOfPier")
    End Function

    Public Property DoesRefraction() As Boolean Implements ITelescopeV3.DoesRefraction
        Get
            TL.LogMessage("DoesRefraction Get", "Not implemented")
            Throw New PropertyNotImplementedException("DoesRefraction", False)
        End Get
        Set(ByVal value As Boolean)
            TL.LogMessage("DoesRefraction Set", "Not implemented")
            Throw New PropertyNotImplementedException("DoesRefraction", True)
        End Set
    End Property

    Public ReadOnly Property EquatorialSystem() As EquatorialCoordinateType Implements ITelescopeV3.EquatorialSystem
        Get
            Throw New PropertyNotImplementedException("EquatorialCoordinateType", False)
        End Get
    End Property

    Public Sub FindHome() Implements ITelescopeV3.FindHome
        TL.LogMessage("FindHome", "Not implemented")
        Throw New MethodNotImplementedException("FindHome")
    End Sub

    Public ReadOnly Property FocalLength() As Double Implements ITelescopeV3.FocalLength
        Get
            TL.LogMessage("FocalLength Get", "Not implemented")
            Throw New PropertyNotImplementedException("FocalLength", False)
        End Get
    End Property

    Public Property GuideRateDeclination() As Double Implements ITelescopeV3.GuideRateDeclination
        Get
            TL.LogMessage("GuideRateDeclination Get", "1")
            Return 1.0
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("GuideRateDeclination Set", "Not implemented")
            Throw New PropertyNotImplementedException("GuideRateDeclination", True)
        End Set
    End Property

    Public Property GuideRateRightAscension() As Double Implements ITelescopeV3.GuideRateRightAscension
        Get
            TL.LogMessage("GuideRateRightAscension Get", "1")
            GuideRateRightAscension = 1
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("GuideRateRightAscension Set", "Not implemented")
            Throw New PropertyNotImplementedException("GuideRateRightAscension", True)
        End Set
    End Property

    ''' <summary>
    ''' This reflects pg, which PulseGuide holds True while it waits for the guider's response.
    ''' </summary>
    Public ReadOnly Property IsPulseGuiding() As Boolean Implements ITelescopeV3.IsPulseGuiding
        Get
            If pg Then
                IsPulseGuiding = True
            Else
                IsPulseGuiding = False
            End If
        End Get
    End Property

    Public Sub MoveAxis(ByVal Axis As TelescopeAxes, ByVal Rate As Double) Implements ITelescopeV3.MoveAxis
        TL.LogMessage("MoveAxis", "Not implemented")
        Throw New MethodNotImplementedException("MoveAxis")
    End Sub

    Public Sub Park() Implements ITelescopeV3.Park
        TL.LogMessage("Park", "Not implemented")
        Throw New MethodNotImplementedException("Park")
    End Sub

    ''' <summary>
    ''' Move the scope in the given direction for the given interval or time
    ''' </summary>
    Public Sub PulseGuide(ByVal Direction As GuideDirections, ByVal Duration As Integer) Implements ITelescopeV3.PulseGuide
        ' Pulse Guide timing based on RA and DEC rates set in setup dialog

        Dim driverProfile As Helper.Profile
        Dim raFactor As Single
        Dim decFactor As Single
        Dim raAggText As String = ""
        Dim RARev As Int32
        Dim DecRev As Int32

        ' The reversal and aggressiveness settings are read from the profile on every pulse,
        ' so changes saved in the setup dialog apply to the next pulse without reconnecting.
        driverProfile = New Helper.Profile
        raFactor = 1
        decFactor = 1
        ' pg is set before any work and cleared only after the response arrives.
        ' IsPulseGuiding, read from another call, reports True for the full duration of this
        ' method.
        pg = True

        'Guiding Manager Variables...
        If (driverProfile.GetValue(ID, "RARev") = 1) Then RARev = 1 Else RARev = 0
        If (driverProfile.GetValue(ID, "DECRev") = 1) Then DecRev = 1 Else DecRev = 0

        raAggText = driverProfile.GetValue(ID, "RAAgg")
        Dim decAggText As String
        decAggText = driverProfile.GetValue(ID, "DECAgg")
        ' The stored aggressiveness values are tenths. The registration default "10" gives a
        ' factor of 1.0 and "15" gives 1.5. Val reads the leading number of the string, so an
        ' empty or non-numeric value gives 0 and the pulse duration becomes 0.
        raFactor = Val(raAggText) / 10
        decFactor = Val(decAggText) / 10

        If Direction = GuideDirections.guideSouth Or Direction = GuideDirections.guideNorth Then
            ' Declination directions are scaled by the DECAgg factor and right ascension
            ' directions by the RAAgg factor. CInt rounds to the nearest integer and sends
            ' halves to the even neighbour. For example, 500 * 1.5 gives 750, and 5 * 0.5
            ' gives 2.5, which becomes 2.
            Duration = CInt(Duration * decFactor)
            Format(decFactor, "0.0")
        Else
            Duration = CInt(Duration * raFactor)
            Format(raFactor, "0.0")
        End If
        Dim dh As Byte
        Dim dl As Byte
        Dim cmd As Byte
        ' The scaled duration is split into high and low bytes for the command report. For
        ' example, 750 gives dh = Int(750 / 256) = 2 and dl = 750 - 512 = 238. A scaled
        ' duration of 65536 or more, or a negative one, puts dh outside 0 to 255, and the
        ' assignment to Byte throws OverflowException before anything is sent.
        dh = Int(Duration / 256)
        dl = Duration - (dh * 256)
        Select Case Direction
            Case GuideDirections.guideNorth
                ' Each axis has one pair of command bytes. The reverse setting swaps which
                ' member of the pair a direction uses, so north and south trade places when
                ' DecRev is 1, and east and west trade places when RARev is 1.
                If DecRev = 1 Then cmd = 210 Else cmd = 200
            Case GuideDirections.guideSouth
                If DecRev = 1 Then cmd = 200 Else cmd = 210
            Case GuideDirections.guideEast
                If RARev = 1 Then cmd = 230 Else cmd = 220
            Case GuideDirections.guideWest
                If RARev = 1 Then cmd = 220 Else cmd = 230
        End Select
        ' The report is the command byte followed by the duration's high and low bytes, with
        ' the other five bytes zero. A direction outside the four listed cases leaves cmd at
        ' 0, and that 0 is what gets sent.
        sresult = fillbuffer(cmd, dh, dl, 0, 0, 0, 0, 0)
        _write1 = AHid_Write(_OBS_OUT_PIPE, BufferOut, _repSize1, written)
        emptybuffer()
        ' PulseGuide blocks here until the timer callback has stored 199 in RespCode. The call
        ' therefore returns only after the guider has answered, and pg stays True for the
        ' whole wait.
        While RespCode <> 199
            System.Windows.Forms.Application.DoEvents()
        End While
        pg = False
        ' The logged duration is the scaled value that was sent, not the value the caller
        ' passed in.
        TL.LogMessage("PulseGuide", Format(Direction, "d") & ":" & Format(Duration, "f"))
    End Sub

    Public ReadOnly Property RightAscension() As Double Implements ITelescopeV3.RightAscension
        Get
            Dim Ra As Double = 0
            TL.LogMessage("RightAscension", "Get - " & utilities.HoursToHMS(Ra))
            Return Ra
        End Get
    End Property

    Public Property RightAscensionRate() As Double Implements ITelescopeV3.RightAscensionRate
        Get
            Dim RaRate As Double = 0
            TL.LogMessage("RightAscensionRate", "Get - " & RaRate.ToString())
            Return RaRate
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("RightAscensionRate Set", "Not implemented")
            Throw New PropertyNotImplementedException("RightAscensionRate", True)
        End Set
    End Property

    Public Sub SetPark() Implements ITelescopeV3.SetPark
        TL.LogMessage("SetPark", "Not implemented")
        Throw New MethodNotImplementedException("SetPark")
    End Sub

    Public Property SideOfPier() As PierSide Implements ITelescopeV3.SideOfPier
        Get
            TL.LogMessage("SideOfPier Get", "Not implemented")
            Throw New PropertyNotImplementedException("SideOfPier", False)
        End Get
        Set(ByVal value As PierSide)
            TL.LogMessage("SideOfPier Set", "Not implemented")
            Throw New PropertyNotImplementedException("SideOfPier", True)
        End Set
    End Property

    Public ReadOnly Property SiderealTime() As Double Implements ITelescopeV3.SiderealTime
        Get
            ' Now use the inbuilt sidereal time calculation to get the Greenwich Mean Sidereal Time
            Dim siderealTimeHours As Double = 0.0
            ' The NOVAS31 object is disposed as soon as the Greenwich mean sidereal time has
            ' been computed.
            Using novas As New ASCOM.Astrometry.NOVAS.NOVAS31
                Dim jd As Double = utilities.DateUTCToJulian(DateTime.UtcNow)
                novas.SiderealTime(jd, 0.0, novas.DeltaT(jd), GstType.GreenwichMeanSiderealTime, Method.EquinoxBased, Accuracy.Reduced, siderealTimeHours)
            End Using

            ' Now correct for the telescope's longitude
            siderealTimeHours += SiteLongitude / 360.0 * 24.0

            ' Finally, reduce the result to the range 0 to 24 hours.
            siderealTimeHours = astroUtilities.ConditionRA(siderealTimeHours)

            TL.LogMessage("SiderealTime", "Get - " & siderealTimeHours.ToString())
            Return siderealTimeHours
        End Get
    End Property

    Public Property SiteElevation() As Double Implements ITelescopeV3.SiteElevation
        Get
            TL.LogMessage("SiteElevation Get", "Not implemented")
            Throw New PropertyNotImplementedException("SiteElevation", False)
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("SiteElevation Set", "Not implemented")
            Throw New PropertyNotImplementedException("SiteElevation", True)
        End Set
    End Property

    Public Property SiteLatitude() As Double Implements ITelescopeV3.SiteLatitude
        Get
            TL.LogMessage("SiteLatitude Get", "Not implemented")
            Throw New PropertyNotImplementedException("SiteLatitude", False)
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("SiteLatitude Set", "Not implemented")
            Throw New PropertyNotImplementedException("SiteLatitude", True)
        End Set
    End Property

    Public Property SiteLongitude() As Double Implements ITelescopeV3.SiteLongitude
        Get
            TL.LogMessage("SiteLongitude Get", "Not implemented")
            Throw New PropertyNotImplementedException("SiteLongitude", False)
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("SiteLongitude Set", "Not implemented")
            Throw New PropertyNotImplementedException("SiteLongitude", True)
        End Set
    End Property

    Public Property SlewSettleTime() As Short Implements ITelescopeV3.SlewSettleTime
        Get
            TL.LogMessage("SlewSettleTime Get", "Not implemented")
            Throw New PropertyNotImplementedException("SlewSettleTime", False)
        End Get
        Set(ByVal value As Short)
            TL.LogMessage("SlewSettleTime Set", "Not implemented")
            Throw New PropertyNotImplementedException("SlewSettleTime", True)
        End Set
    End Property

    Public Sub SlewToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescopeV3.SlewToAltAz
        TL.LogMessage("SlewToAltAz", "Not implemented")
        Throw New MethodNotImplementedException("SlewToAltAz")
    End Sub

    Public Sub SlewToAltAzAsync(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescopeV3.SlewToAltAzAsync
        TL.LogMessage("SlewToAltAzAsync", "Not implemented")
        Throw New MethodNotImplementedException("SlewToAltAzAsync")
    End Sub

    Public Sub SlewToCoordinates(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescopeV3.SlewToCoordinates
        TL.LogMessage("SlewToCoordinates", "Not implemented")
        Throw New MethodNotImplementedException("SlewToCoordinates")
    End Sub

    Public Sub SlewToCoordinatesAsync(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescopeV3.SlewToCoordinatesAsync
        TL.LogMessage("SlewToCoordinatesAsync", "Not implemented")
        Throw New MethodNotImplementedException("SlewToCoordinatesAsync")
    End Sub

    Public Sub SlewToTarget() Implements ITelescopeV3.SlewToTarget
        TL.LogMessage("SlewToTarget", "Not implemented")
        Throw New MethodNotImplementedException("SlewToTarget")
    End Sub

    Public Sub SlewToTargetAsync() Implements ITelescopeV3.SlewToTargetAsync
        TL.LogMessage("    Public Sub SlewToTargetAsync() Implements ITelescopeV3.SlewToTargetAsync", "Not implemented")
        Throw New MethodNotImplementedException("SlewToTargetAsync")
    End Sub

    Public ReadOnly Property Slewing() As Boolean Implements ITelescopeV3.Slewing
        Get
            Return False
        End Get
    End Property

    Public Sub SyncToAltAz(ByVal Azimuth As Double, ByVal Altitude As Double) Implements ITelescopeV3.SyncToAltAz
        TL.LogMessage("SyncToAltAz", "Not implemented")
        Throw New MethodNotImplementedException("SyncToAltAz")
    End Sub

    Public Sub SyncToCoordinates(ByVal RightAscension As Double, ByVal Declination As Double) Implements ITelescopeV3.SyncToCoordinates
        TL.LogMessage("SyncToCoordinates", "Not implemented")
        Throw New MethodNotImplementedException("SyncToCoordinates")
    End Sub

    Public Sub SyncToTarget() Implements ITelescopeV3.SyncToTarget
        TL.LogMessage("SyncToTarget", "Not implemented")
        Throw New MethodNotImplementedException("SyncToTarget")
    End Sub

    Public Property TargetDeclination() As Double Implements ITelescopeV3.TargetDeclination
        Get
            TL.LogMessage("TargetDeclination Get", "Not implemented")
            Throw New PropertyNotImplementedException("TargetDeclination", False)
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("TargetDeclination Set", "Not implemented")
            Throw New PropertyNotImplementedException("TargetDeclination", True)
        End Set
    End Property

    Public Property TargetRightAscension() As Double Implements ITelescopeV3.TargetRightAscension
        Get
            TL.LogMessage("TargetRightAscension Get", "Not implemented")
            Throw New PropertyNotImplementedException("TargetRightAscension", False)
        End Get
        Set(ByVal value As Double)
            TL.LogMessage("TargetRightAscension Set", "Not implemented")
            Throw New PropertyNotImplementedException("TargetRightAscension", True)
        End Set
    End Property

    Public Property Tracking() As Boolean Implements ITelescopeV3.Tracking
        Get
            ' Tracking is always reported as on. The setter rejects any change.
            Tracking = True
            TL.LogMessage("Tracking", "Get - " + Tracking.ToString)
            Return Tracking
        End Get
        Set(ByVal value As Boolean)
            TL.LogMessage("Tracking Set", "Not implemented")
            Throw New PropertyNotImplementedException("Tracking", True)
        End Set
    End Property

    Public Property TrackingRate() As DriveRates Implements ITelescopeV3.TrackingRate
        Get
            TL.LogMessage("TrackingRate Get", "Not implemented")
            Throw New PropertyNotImplementedException("TrackingRate", False)
        End Get
        Set(ByVal value As DriveRates)
            TL.LogMessage("TrackingRate Set", "Not implemented")
            Throw New PropertyNotImplementedException("TrackingRate", True)
        End Set
    End Property

    Public ReadOnly Property TrackingRates() As ITrackingRates Implements ITelescopeV3.TrackingRates
        Get
            ' A new collection is built on every call and logged entry by entry.
            Dim rates As ITrackingRates = New TrackingRates
            TL.LogMessage("TrackingRates", "Get - ")
            For Each TrackingRate As DriveRates In rates
                TL.LogMessage("TrackingRates", "Get - " & TrackingRate.ToString)
            Next
            Return rates
        End Get
    End Property

    Public Property UTCDate() As Date Implements ITelescopeV3.UTCDate
        Get
            Dim currentUtcDate As DateTime = DateTime.UtcNow
            TL.LogMessage("UTCDate", String.Format("Get - {0}", currentUtcDate))
            Return currentUtcDate
        End Get
        Set(ByVal value As Date)
            Throw New PropertyNotImplementedException("UTCDate", True)
        End Set
    End Property

    Public Sub Unpark() Implements ITelescopeV3.Unpark
        TL.LogMessage("Unpark", "Not implemented")
        Throw New MethodNotImplementedException("Unpark")
    End Sub

#End Region

#Region "Support code"

    ''' <summary>
    ''' Register or unregister the driver with the ASCOM Platform.
    ''' This is harmless if the driver is already registered/unregistered.
    ''' </summary>
    ''' <param name="bRegister">If <c>true</c>, registers the driver, otherwise unregisters it.</param>
    Private Shared Sub RegUnregASCOM(ByVal bRegister As Boolean)

        ' Registration writes the guiding defaults every time it runs. This resets any saved
        ' reversal or aggressiveness to no reversal and a factor of 1.0, since "10" / 10 gives
        ' 1.0.
        Using P As New ASCOM.Utilities.Profile() With {.DeviceType = "Telescope"}
            If bRegister Then
                P.Register(driverID, driverDescription)
                P.WriteValue(ID, "DiagMode", "False")
                P.WriteValue(ID, "RARev", "0")
                P.WriteValue(ID, "DECRev", "0")
                P.WriteValue(ID, "RAAgg", "10")
                P.WriteValue(ID, "DECAgg", "10")
            Else
                ' Unregistering removes the driver's profile entry.
                P.Unregister(driverID)
            End If
        End Using

    End Sub

    ''' <summary>
    ''' This function registers the driver with the ASCOM Chooser and
    ''' is called automatically whenever this class is registered for COM Interop.
    ''' </summary>
    ''' <param name="T">Type of the class being registered, not used.</param>
    ''' <remarks>
    ''' This method typically runs in two distinct situations:
    ''' <list type="numbered">
    ''' <item>
    ''' In Visual Studio, when the project is successfully built.
    ''' For this to work correctly, the option <c>Register for COM Interop</c>
    ''' must be enabled in the project settings.
    ''' </item>
    ''' <item>During setup, when the installer registers the assembly for COM Interop.</item>
    ''' </list>
    ''' This technique should mean that it is never necessary to manually register a driver with ASCOM.
    ''' </remarks>
    <ComRegisterFunction> _
    Public Shared Sub RegisterASCOM(ByVal T As Type)
        RegUnregASCOM(True)
    End Sub

    ''' <summary>
    ''' This function unregisters the driver from the ASCOM Chooser and
    ''' is called automatically whenever this class is unregistered from COM Interop.
    ''' </summary>
    ''' <param name="T">Type of the class being registered, not used.</param>
    ''' <remarks>
    ''' This method typically runs in two distinct situations:
    ''' <list type="numbered">
    ''' <item>
    ''' In Visual Studio, when the project is cleaned or prior to rebuilding.
    ''' For this to work correctly, the option <c>Register for COM Interop</c>
    ''' must be enabled in the project settings.
    ''' </item>
    ''' <item>During uninstall from the Control Panel, when the installer calls UnregisterAscom for COM Interop.</item>
    ''' </list>
    ''' This technique should mean that it is never necessary to manually unregister a driver with ASCOM.
    ''' </remarks>
    <ComUnregisterFunction> _
    Public Shared Sub UnregisterASCOM(ByVal T As Type)
        RegUnregASCOM(False)
    End Sub

    ''' <summary>
    ''' Returns true if there is a valid connection to the driver hardware
    ''' </summary>
    Private ReadOnly Property IsConnected() As Boolean
        Get
            ' This flag is set only by the Connected setter. It becomes True only after both
            ' pipes have been found.
            Return connectedState
        End Get
    End Property


    ''' <summary>
    ''' Use this function to throw an exception if we aren't connected to the hardware
    ''' </summary>
    ''' <param name="message"></param>
    Private Sub CheckConnected(ByVal message As String)
        ' Every command method calls this first, so disconnected use fails before any device
        ' access.
        If Not IsConnected Then
            Throw New NotConnectedException(message)
        End If
    End Sub

    ''' <summary>
    ''' Read the device configuration from the ASCOM Profile store
    ''' </summary>
    Friend Sub ReadProfile()
        Using driverProfile As New Utilities.Profile()
            driverProfile.DeviceType = "Telescope"
            ' Convert.ToBoolean accepts "True" or "False" in any letter case. Any other stored
            ' text throws FormatException, which propagates out of the constructor.
            traceState = Convert.ToBoolean(driverProfile.GetValue(driverID, traceStateProfileName, String.Empty, traceStateDefault))
            ' Within this class comPort appears only in log text. The guider itself is located
            ' by its USB vendor and product IDs.
            comPort = driverProfile.GetValue(driverID, comPortProfileName, String.Empty, comPortDefault)
        End Using
    End Sub

    ''' <summary>
    ''' Write the device configuration to the  ASCOM  Profile store
    ''' </summary>
    Friend Sub WriteProfile()
        Using driverProfile As New Utilities.Profile()
            driverProfile.DeviceType = "Telescope"
            ' Only the trace flag and COM port are stored here. The guiding values read in
            ' PulseGuide are written by registration under the same ID string.
            driverProfile.WriteValue(driverID, traceStateProfileName, traceState.ToString())
            driverProfile.WriteValue(driverID, comPortProfileName, comPort.ToString())
        End Using

    End Sub

    ''' <summary>
    ''' Tasks callback.
    ''' </summary>
    Private Sub tm_msg_elapsed() Handles tm_msg.Elapsed

        '  Open the input report (IN report) for READ request

        If AHid_Read(_OBS_IN_PIPE, BufferIn, _repSize1, written) = AHID_OK Then

            ' These responses are the only source of RespCode. The wait loops in Connected and
            ' PulseGuide depend on it.
            If BufferIn(0) = 189 Then RespCode = 189
            If BufferIn(0) = 179 Then RespCode = 179
            If BufferIn(0) = 178 Then RespCode = 178
            If BufferIn(0) = 199 Then RespCode = 199
        End If

    End Sub

    Private Sub load_ahid()
        Dim myParm1 As Byte() = System.Text.Encoding.ASCII.GetBytes("AHID_LICENSE_KEY_PLACEHOLDER")
        ' The DLL is taken from the ASCOM Telescope folder under Common Program Files. The x64
        ' or x86 subfolder is chosen to match the bitness of the hosting process, because a
        ' DLL of the other bitness cannot load.
        Dim ahid As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonProgramFiles) + "\ASCOM\Telescope\" + If(Environment.Is64BitProcess, "x64\", "x86\") + "AHid.dll"

        ' Once this copy is loaded, Windows resolves the DllImport declarations for "AHid.dll"
        ' to the already-loaded module instead of searching the usual paths.
        If LoadLibrary(ahid) = 0 Then

            ' Declare statements set the last Win32 error, so this exception carries the
            ' reason the load failed.
            Throw New System.ComponentModel.Win32Exception()
        End If

        Try

            ' Any exception from initialisation shows two messages and then calls
            ' Application.Exit. Application.Exit closes the host's Windows Forms message loops
            ' instead of returning an error to the caller.
            Dim _rescode As Byte = AHid_Init(1, myParm1)

        Catch ex As System.Exception

            MessageBox.Show("An important application component could not be found!", "Error!", MessageBoxButtons.OK)
            MessageBox.Show(ex.Message)
            Application.Exit()

        End Try
    End Sub
#End Region

End Class
