' Routes telescope and focuser commands through one shared serial port. Connected opens the port
' for whichever driver connects first and closes it only when a driver disconnects while the other
' driver type's flag is clear. Every send ends in CommandString. While IsMove is 0, CommandString
' reads a fixed-length or '#'-terminated reply. While RoboFocuserMove has set IsMove to -1, it
' parses the stream one character at a time and counts 'I' and 'O' steps into the focuser
' position. Focuser commands get a checksum character appended before they are sent.
Option Strict On
Option Explicit On

Imports ASCOM
Imports ASCOM.Helper
Imports ASCOM.Interface
Imports System.Math


Module modSerial

    Private HelperSerial As New Serial
    ''' <summary>
    ''' Indexed by the DriverType value; CheckConnect and the close logic read the Focuser and
    ''' Telescope entries.
    ''' </summary>
    Private bolConnected(3) As Boolean
    ''' <summary>
    ''' Counts characters of a reply that began with 'F' in the one-character-at-a-time path; 0
    ''' means no such reply is in progress, and it is reset to 0 after the ninth character.
    ''' </summary>
    Private intFocuser As Integer

    Sub CheckConnect(ByVal drvDriverType As DriverType, ByVal Message As String)

        ' NoDriver passes if either the focuser or the telescope is connected; the other cases
        ' check only their own flag.
        Select Case drvDriverType
            Case DriverType.NoDriver
                If Connected(DriverType.Focuser) = False And Connected(DriverType.Telescope) = False Then
                    Err.Raise(SCODE_NOT_CONNECTED, "LittleFootExpress", Message & " ...not connected ErrorCode: 412")
                End If
            Case DriverType.Focuser
                If Connected(DriverType.Focuser) = False Then
                    Err.Raise(SCODE_FOCUSER_NOT_CONNECTED, "LittleFootExpress", Message & " ...focuser not connected ErrorCode: 414")
                End If
            Case DriverType.Telescope
                If Connected(DriverType.Telescope) = False Then
                    Err.Raise(SCODE_SCOPE_NOT_CONNECTED, "LittleFootExpress", Message & " ...scope not connected ErrorCode: 413")
                End If
        End Select

    End Sub

    Property Connected(ByVal drvDriverType As DriverType) As Boolean
        Get
            Connected = bolConnected(drvDriverType)
        End Get

        Set(ByVal Value As Boolean)

            ' The flag is set once the port is open. Port speed and number are applied only when
            ' the port is not already open, so a second driver joins the existing session.
            If Value Then
                If Not HelperSerial.Connected Then
                    HelperSerial.Speed = PortSpeed.ps9600
                    HelperSerial.Port = SetupComPort
                    HelperSerial.Connected = True
                    If ASCOMFirmware Then
                        TelescopeCommandBlind("#-:U#")
                        If ASCOMLX200Format = 3 Then TelescopeCommandBlind("#:U#")
                    End If
                End If
                bolConnected(drvDriverType) = True
            Else
                ' The Else branch also covers Telescope and NoDriver; in both branches the port
                ' closes only if the other driver type is not still marked connected.
                If drvDriverType = DriverType.Focuser Then
                    If Not bolConnected(DriverType.Telescope) Then
                        If HelperSerial.Connected Then HelperSerial.Connected = False
                    End If
                Else
                    If Not bolConnected(DriverType.Focuser) Then
                        If HelperSerial.Connected Then HelperSerial.Connected = False
                    End If
                End If
                bolConnected(drvDriverType) = False
            End If
        End Set
    End Property

    Sub FocuserCommandBlind(ByVal Value As String)

        CommandString(NormalizeFocuserCommand(Value), False)

    End Sub


    Function FocuserCommandString(ByVal Command As String) As String

        Return CommandString(NormalizeFocuserCommand(Command), True)

    End Function

    Sub RoboFocuserMove(ByVal Value As Long)

        ctrActiveFocuser.AbortMove = False
        ' Example: a Value of 1234 gives 'FG001234', eight characters, before the checksum
        ' character is appended.
        FocuserCommandBlind("FG0" & NormalizeLong(Value))
        ' Setting IsMove to -1 switches CommandString to its streaming parser, so the poll below
        ' sees step characters and the completion block.
        ctrActiveFocuser.IsMove = -1
        FocuserHandBox.ChangePosition()

        Do While ctrActiveFocuser.AbortMove = False
            Dim responseString As String
            ' An empty command transmits nothing; the read returns 'I' or 'O' after a single step,
            ' or the nine-character block starting with 'F' once the focuser reports.
            responseString = CommandString("", True)
            If Mid(responseString, 1, 1) = "F" Then
                ctrActiveFocuser.AbortMove = True
                ctrActiveFocuser.IsMove = 0
            End If
            ' AbortMove can also be set by other code while WaitForMilliseconds pumps window
            ' messages; in either case a stop command goes out before the loop ends.
            If ctrActiveFocuser.AbortMove Then
                FocuserCommandBlind("FV" & "XXXXXX")
            End If
            WaitForMilliseconds(15)
        Loop

        WaitForMilliseconds(30)
        ' With IsMove back at 0, the query gets a fixed nine-character reply, and characters 4 to
        ' 8 are read as the position.
        ctrActiveFocuser.Position = CInt(Mid(FocuserCommandString("FG000000"), 4, 5))
        TelescopeCommandBlind("#>-9595Y")
        ctrActiveFocuser.IsMove = 0
        FocuserHandBox.ChangePosition()

    End Sub

    Sub TelescopeCommandBlind(ByVal Value As String)

        ' Empty commands are dropped without touching the port.
        If Not Value = "" Then CommandString(Value, False)

    End Sub

    Function TelescopeCommandBool(ByVal Value As String) As Boolean

        TelescopeCommandBool = True

    End Function

    Function TelescopeCommandString(ByVal Value As String) As String

        Dim Data As String = ""

        If Not Value = "" Then Data = CommandString(Value, True)
        TelescopeCommandString = Data


    End Function

    Private Function CommandString(ByVal Value As String, ByVal Output As Boolean) As String

        Dim Transrec As String = ""
        Dim ReplyComplete As Boolean
        Dim Received As String

        ' This uses a bitwise Not of IsMove. An IsMove of 0 gives -1, so this fixed-length branch
        ' runs. An IsMove of -1 gives 0, and the code falls through to the streaming parser.
        If (Not ctrActiveFocuser.IsMove) <> 0 Then
            WaitForMilliseconds(60)
            ' Clearing the buffers first drops leftover step characters, so the counted read gets
            ' only this reply.
            HelperSerial.ClearBuffers()
            HelperSerial.Transmit(Value)
            If Output Then
                If Mid(Value, 1, 1) = "F" Then
                    Transrec = HelperSerial.ReceiveCounted(9)
                    ReplyComplete = True
                ElseIf InStr(Value, "VX") <> 0 Then
                    Transrec = HelperSerial.ReceiveCounted(13)
                    ReplyComplete = True
                Else
                    Transrec = HelperSerial.ReceiveTerminated("#")
                    ' Drops the trailing '#'; an empty read stays empty.
                    If Not Transrec = "" Then Transrec = Mid(Transrec, 1, Len(Transrec) - 1)
                    ReplyComplete = True
                End If
            End If
            GoTo Exit_Function
        End If

        If Not Value = "" Then
            WaitForMilliseconds(60)
            HelperSerial.Transmit(Value)
        End If

        If Not Output Then GoTo Exit_Function

        ' Reads one character at a time until a '#', the ninth character of an 'F' block, or, when
        ' polling with an empty command, a single step ends the read.
        Do Until ReplyComplete
            Received = HelperSerial.ReceiveCounted(1)

            If intFocuser = 0 Then
                Select Case Received
                    Case "F"
                        intFocuser = 1
                        Transrec = "F"
                    Case "I"
                        ' Each 'I' or 'O' is one focuser step in or out and is counted into
                        ' Position as it arrives; only the empty-command poll returns on it.
                        ctrActiveFocuser.Position -= 1
                        FocuserHandBox.ChangePosition()
                        If Value = "" Then
                            Transrec = "I"
                            ReplyComplete = True
                        End If
                    Case "O"
                        ctrActiveFocuser.Position += 1
                        FocuserHandBox.ChangePosition()
                        If Value = "" Then
                            Transrec = "O"
                            ReplyComplete = True
                        End If
                    Case Is = "#"
                        ReplyComplete = True
                    Case Else
                        Transrec &= Received
                End Select
            Else
                Transrec &= Received
                intFocuser += 1
                ' A complete reply has nine characters: the 'F' plus eight more.
                If intFocuser = 9 Then
                    intFocuser = 0
                    ReplyComplete = True
                End If
            End If
        Loop

Exit_Function:

        CommandString = Transrec

    End Function


    Sub GetControllerRates()

        Dim Data As String

        CheckConnect(DriverType.Telescope, "Methode GetControllerRates")
        Data = TelescopeCommandString("#0:VX#")
        ' Characters 7 to 11 of the 13-character status reply hold the rates as character codes
        ' minus a fixed offset. A code below its offset makes CByte raise an overflow error.
        ' Example: code 10 at position 8 gives a Rate8x of 3.
        ctrRates.Rate2x = CByte(Asc(Mid(Data, 7, 1)) - 1)
        ctrRates.Rate8x = CByte(Asc(Mid(Data, 8, 1)) - 7)
        ctrRates.Rate16x = CByte(Asc(Mid(Data, 9, 1)) - 7)
        ctrRates.RateGoto = CByte(Asc(Mid(Data, 10, 1)) - 7)
        ctrRates.RateBacklash = CByte(Asc(Mid(Data, 11, 1)) - 7)

    End Sub

End Module
