' Stand-in for the passbook printer's driver API (EpsonPLQDriver): the parameter objects.

Public Class MFBase
    Public Property Timeout As Integer
End Class

Public Class MFMicr
    Public Property Font As MfMicrFont
    Public Property MicrOcrSelect As MfMicrType
    Public Property MicrStr As String = ""
    Public Property Ret As ErrorCode
    Public Property Status As EscMcASB
    Public Property Detail As Integer
End Class

Public Class MFMsrw
    Public Property RecordFormat As MsrwFormat
    Public Property IBMDataType As MsrwIBMDataType
    Public Property ReadRetry As Integer
    Public Property WriteAndClearRetry As Integer
    Public Property BlockCount As Integer
    Public Property VerticalAdjust As Integer
End Class
