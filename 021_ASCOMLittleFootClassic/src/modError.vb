''' <summary>
''' Holds the error source name and COM-style HRESULT codes for scope and focuser failures. Each
''' SCODE_ constant is paired with a MSG_ suffix text. The low three hex digits of each code match
''' the number quoted in its message, so the text and the code identify the same condition.
''' </summary>
Module modError
  Public Const ERR_SOURCE As String = "LittleFootExpress"

#Region "Scope Error"
  Public Const SCODE_IS_PARKED As Integer = &H80040406
  Public Const MSG_IS_PARKED As String = " ...scope is parked! ErrorCode: 406"

  Public Const SCODE_VALUE_NOT_SET As Integer = &H80040403
  Public Const MSG_VALUE_NOT_SET As String = " ...value not set. ErrorCode: 403"

  Public Const SCODE_NOT_SYNC As Integer = &H80040407
  Public Const MSG_NOT_SYNC As String = " ...scope is not sync. ErrorCode: 407"

  Public Const SCODE_VALUE_OUT_OF_RANGE As Integer = &H80040403
  Public Const MSG_VALUE_OUT_OF_RANGE As String = " ...value out of range. ErrorCode: 403"

  Public Const SCODE_IS_SLEWING As Integer = &H80040409
  Public Const MSG_IS_SLEWING As String = " ...scope is slewing. ErrorCode: 409"

  Public Const SCODE_NOT_TRACKING As Integer = &H80040411
  Public Const MSG_NOT_TRACKING As String = " ...scode not tracking ErrorCode: 411"

  Public Const SCODE_NOT_CONNECTED As Integer = &H80040412
  Public Const MSG_NOT_CONNECTED As String = " ...not connected ErrorCode: 412"

  Public Const SCODE_SCOPE_NOT_CONNECTED As Integer = &H80040413
  Public Const MSG_SCOPE_NOT_CONNECTED As String = " ...scope not connected ErrorCode: 413"

  Public Const SCODE_FOCUSER_NOT_CONNECTED As Integer = &H80040414
  Public Const MSG_FOCUSER_NOT_CONNECTED As String = " ...focuser not connected ErrorCode: 414"
#End Region

End Module
