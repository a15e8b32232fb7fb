' Stand-in for the passbook printer's driver API (EpsonPLQDriver): no printer can be had here.
' The printer is the folder named by the environment variable PRINTER_STANDIN_DIR: its cheque.txt
' is the cheque in the slot (first line: the magnetic characters) and its passbook.txt the passbook
' (content: the stripe).

Public Class MFDevice
    Public Event MultiStatusCallback(ByVal eType As EscMcASBType, ByVal eStatus As EscMcASB, ByVal str As String)

    Private m_strDir As String = Nothing
    Private m_objMicr As MFMicr = Nothing
    Private m_objMsrw As MFMsrw = Nothing
    Private m_bytStripe() As Byte = Nothing
    Private m_bStatusBack As Boolean = False
    Private m_eStatus() As EscMcASB = Nothing
    Private m_eLastError As ErrorCode = ErrorCode.SUCCESS

    Public ReadOnly Property IsValid As Boolean
        Get
            Return m_strDir IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property LastError As ErrorCode
        Get
            Return m_eLastError
        End Get
    End Property

    Public ReadOnly Property MultiStatus As EscMcASB()
        Get
            Done(Opened())
            Return CurrentStatus()
        End Get
    End Property

    Public Function OpenMonPrinter(ByVal eType As OpenType, ByVal strName As String) As ErrorCode
        Dim strDir As String = Environment.GetEnvironmentVariable("PRINTER_STANDIN_DIR")
        If Not Directory.Exists(strDir) Then Return Done(ErrorCode.ERR_NO_PRINTER)
        m_strDir = strDir
        Return Done(ErrorCode.SUCCESS)
    End Function

    Public Function CloseMonPrinter() As ErrorCode
        If Not IsValid Then Return Done(ErrorCode.ERR_NOT_OPENED)
        m_strDir = Nothing
        Return Done(ErrorCode.SUCCESS)
    End Function

    Public Function SetMultiStatusBack() As ErrorCode
        If Not IsValid Then Return Done(ErrorCode.ERR_NOT_OPENED)
        ' Compared with a printer that is offline and empty, so the first check reports the status now.
        m_eStatus = New EscMcASB() {EscMcASB.ASB_OFFLINE, EscMcASB.ASB_NO_CHEQUE, EscMcASB.ASB_NO_PASSBOOK}
        m_bStatusBack = True
        Return Done(ErrorCode.SUCCESS)
    End Function

    Public Function CancelStatusBack() As ErrorCode
        If Not IsValid Then Return Done(ErrorCode.ERR_NOT_OPENED)
        m_bStatusBack = False
        Return Done(ErrorCode.SUCCESS)
    End Function

    Public Function LockPort(ByVal iTimeout As Integer) As ErrorCode
        Return Done(Opened())
    End Function

    Public Function UnlockPort() As ErrorCode
        Return Done(Opened())
    End Function

    ''' <summary>
    ''' In this stub EjectPaper ignores both arguments and moves no paper, while the real driver
    ''' ejects the medium from the printer; here it only returns ERR_NOT_OPENED or SUCCESS,
    ''' depending on whether the device is open.
    ''' </summary>
    Public Function EjectPaper(ByVal eType As MfEjectType, ByVal iTimeout As Integer) As ErrorCode
        Return Done(Opened())
    End Function

    Public Function SCNMICRFunction(ByVal objBase As MFBase, ByVal eType As FunctionType) As ErrorCode
        If Not IsValid Then Return Done(ErrorCode.ERR_NOT_OPENED)
        If eType = FunctionType.FT_MICR_BASE_DEF Then objBase.Timeout = 0
        Return Done(ErrorCode.SUCCESS)
    End Function

    Public Function SCNMICRFunction(ByVal objMicr As MFMicr, ByVal eType As FunctionType) As ErrorCode
        If Not IsValid Then Return Done(ErrorCode.ERR_NOT_OPENED)
        If eType = FunctionType.FT_MICR_DEF Then
            objMicr.Font = MfMicrFont.E13B
            objMicr.MicrOcrSelect = MfMicrType.MICR
        ElseIf eType = FunctionType.FT_SET_MICR_PARAM Then
            m_objMicr = objMicr
        End If
        Return Done(ErrorCode.SUCCESS)
    End Function

    ' FT_MICR reads the cheque into the MFMicr object set last with FT_SET_MICR_PARAM.
    Public Function SCNMICRFunction(ByVal eType As FunctionType) As ErrorCode
        If Not IsValid Then Return Done(ErrorCode.ERR_NOT_OPENED)
        Dim strFile As String = Path.Combine(m_strDir, "cheque.txt")
        Dim strLine As String = Nothing
        If File.Exists(strFile) Then strLine = If(File.ReadAllLines(strFile).FirstOrDefault(), "")

        ' E13B has four symbols and CMC7 five, written in the file as letters.
        Dim strReadable As String = "0123456789 " & If(m_objMicr.Font = MfMicrFont.CMC7, "ABCDE", "ABCD")
        Dim sb As New StringBuilder()
        Dim iUnread As Integer = 0
        For Each c As Char In If(strLine, "")
            If strReadable.IndexOf(c) < 0 Then c = "?"c : iUnread += 1
            sb.Append(c)
        Next
        m_objMicr.MicrStr = sb.ToString()
        m_objMicr.Detail = iUnread
        m_objMicr.Status = CurrentStatus()(EscMcASBType.ASB_CHEQUE)
        m_objMicr.Ret = If(strLine Is Nothing, ErrorCode.ERR_PAPER_NOT_INSERTED, If(iUnread > 0, ErrorCode.ERR_MICR_UNREADABLE, ErrorCode.SUCCESS))
        Return Done(If(strLine Is Nothing, ErrorCode.ERR_PAPER_NOT_INSERTED, ErrorCode.SUCCESS))
    End Function

    Public Function MSRWSetting(ByVal objMsrw As MFMsrw) As ErrorCode
        If Not IsValid Then Return Done(ErrorCode.ERR_NOT_OPENED)
        m_objMsrw = objMsrw
        Return Done(ErrorCode.SUCCESS)
    End Function

    Public Function MSRWReadStripeData(ByVal iTimeout As Integer) As ErrorCode
        Dim eCode As ErrorCode = Passbook()
        If eCode = ErrorCode.SUCCESS Then m_bytStripe = File.ReadAllBytes(Path.Combine(m_strDir, "passbook.txt"))
        Return Done(eCode)
    End Function

    ' With bytData Nothing only iLen is reported: the stripe's bytes and a terminating zero byte.
    Public Function MSRWGetStripeData(ByVal iTrack As Integer, ByVal bytData() As Byte, ByRef iLen As UInt32, ByRef iDetail As UInt32) As ErrorCode
        If Not IsValid Then Return Done(ErrorCode.ERR_NOT_OPENED)
        iLen = 0
        iDetail = 0
        If m_bytStripe IsNot Nothing AndAlso m_bytStripe.Length > 0 Then
            iLen = CUInt(m_bytStripe.Length + 1)
            If bytData IsNot Nothing Then
                Array.Copy(m_bytStripe, bytData, Math.Min(m_bytStripe.Length, bytData.Length))
                If bytData.Length > m_bytStripe.Length Then bytData(m_bytStripe.Length) = 0
            End If
        End If
        Return Done(ErrorCode.SUCCESS)
    End Function

    Public Function MSRWWriteStripeData(ByVal iTimeout As Integer, ByVal bytData() As Byte) As ErrorCode
        Dim eCode As ErrorCode = Passbook()
        If eCode = ErrorCode.SUCCESS Then File.WriteAllBytes(Path.Combine(m_strDir, "passbook.txt"), bytData)
        Return Done(eCode)
    End Function

    Public Function MSRWClearStripeData(ByVal iTimeout As Integer) As ErrorCode
        Return MSRWWriteStripeData(iTimeout, New Byte() {})
    End Function

    Private Function Opened() As ErrorCode
        Return If(IsValid, ErrorCode.SUCCESS, ErrorCode.ERR_NOT_OPENED)
    End Function

    Private Function Passbook() As ErrorCode
        If Not IsValid Then Return ErrorCode.ERR_NOT_OPENED
        Return If(File.Exists(Path.Combine(m_strDir, "passbook.txt")), ErrorCode.SUCCESS, ErrorCode.ERR_PAPER_NOT_INSERTED)
    End Function

    Private Function CurrentStatus() As EscMcASB()
        Return New EscMcASB() {If(IsValid, EscMcASB.ASB_ONLINE, EscMcASB.ASB_OFFLINE),
            If(IsValid AndAlso File.Exists(Path.Combine(m_strDir, "cheque.txt")), EscMcASB.ASB_CHEQUE_INSERTED, EscMcASB.ASB_NO_CHEQUE),
            If(IsValid AndAlso File.Exists(Path.Combine(m_strDir, "passbook.txt")), EscMcASB.ASB_PASSBOOK_INSERTED, EscMcASB.ASB_NO_PASSBOOK)}
    End Function

    ' Every call ends here: it keeps the code for LastError and, while status callbacks are on,
    ' raises MultiStatusCallback for each entry of the status that has changed.
    Private Function Done(ByVal eCode As ErrorCode) As ErrorCode
        m_eLastError = eCode
        If m_bStatusBack Then
            Dim eNow() As EscMcASB = CurrentStatus()
            For i As Integer = 0 To eNow.Length - 1
                If eNow(i) <> m_eStatus(i) Then RaiseEvent MultiStatusCallback(CType(i, EscMcASBType), eNow(i), eNow(i).ToString())
            Next
            m_eStatus = eNow
        End If
        Return eCode
    End Function
End Class
