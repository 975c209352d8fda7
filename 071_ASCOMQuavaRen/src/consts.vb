''' <summary>
''' Module members are shared program-wide; these fields start False or 0 until assigned.
''' </summary>
Module consts
    ' error or warning message source
    Public Const ERR_SOURCE As String = "ASCOM LandaTec Focus Driver"
    ' QuavaRen Driver description that displays in the ASCOM Chooser.
    Public Const DESC As String = "LandaTecer"
    ' driver is programmatically identified by this DriverId.
    Public Const ID As String = "ASCOM.QuavaRen.Focuser"


    Public LinkStatus As Boolean
    Public IsRegistered As Boolean

    ''' <summary>
    ''' As a Byte, this holds only 0 to 255.
    ''' </summary>
    Public ConnectOption As Byte
    Public backlash As Boolean
    Public backlashval As Integer

End Module
