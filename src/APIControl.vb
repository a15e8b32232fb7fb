' Wraps a passbook printer's MICR reader and magnetic stripe reader/writer behind a few calls for
' a Windows Forms main form. InitInstance opens the USB device and turns on multi-status
' callbacks, which MultiStatus forwards to the main form; Close cancels the callbacks and closes
' the device. Each read, write or clear operation locks the port, fills the shared MFMicr or
' MFMsrw parameter object, runs the device call, ejects the paper where the operation uses it, and
' then unlocks. Most device results pass through CheckResponse, which shows an error box and sets
' the shared m_ErrFlag, so callers test the flag right after each check. Reads can also write a
' text report to Micr.txt or MSR.txt.
Imports System.Text
Imports System.IO
Imports EpsonPLQDriver

Public Class APIControl
#Region "Member Variables"

    ''' <summary>
    ''' Set through MainFormItem; MultiStatus dereferences it, so it has to be set before
    ''' InitInstance enables status callbacks.
    ''' </summary>
    Protected m_objMainForm As MainForm = Nothing

    ''' <summary>
    ''' Declared WithEvents so that MultiStatus can handle its MultiStatusCallback event.
    ''' </summary>
    Protected WithEvents m_objMfDevice As MFDevice = Nothing
    ''' <summary>
    ''' These parameter objects are shared by all operations: the Configure methods overwrite them
    ''' on each call, and the Save methods read whatever the last operation left in them.
    ''' </summary>
    Protected m_objMfBase As MFBase = Nothing
    Protected m_objMfMicr As MFMicr = Nothing
    Protected m_objMfMsrw As MFMsrw = Nothing

    ''' <summary>
    ''' CheckResponse resets this on every call, so it reflects only the most recent check.
    ''' </summary>
    Protected m_ErrFlag As Boolean = False

    ''' <summary>
    ''' Assigned to m_objMfBase.Timeout in ConfigureMICR. The other two are passed as the timeout
    ''' arguments of the stripe calls and of EjectPaper.
    ''' </summary>
    Protected Const PAPER_INSERT_TIMEOUT As Integer = 10
    Protected Const PASSBOOK_INSERT_TIMEOUT As Integer = 10000
    Protected Const PAPER_EJECT_TIMEOUT As Integer = 5000

#End Region


    ''' <summary>
    ''' Creates the device and parameter objects only; the printer is not opened until InitInstance
    ''' runs.
    ''' </summary>
    Public Sub New()
        m_objMfDevice = New MFDevice()
        m_objMfBase = New MFBase()
        m_objMfMicr = New MFMicr()
        m_objMfMsrw = New MFMsrw()
        m_ErrFlag = False

    End Sub

    Public Sub MainFormItem(ByVal Item As MainForm)
        m_objMainForm = Item
    End Sub

    ''' <summary>
    ''' Returns True once the device is open and status callbacks are enabled. Returns False if the
    ''' user cancels the retry prompt or if SetMultiStatusBack fails.
    ''' </summary>
    Public Function InitInstance() As Boolean
        Dim errCode As ErrorCode = CType(0, ErrorCode)

        Do
            errCode = m_objMfDevice.OpenMonPrinter(OpenType.OT_USB, "PLQ-22U")
            If errCode <> CType(0, ErrorCode) Then
                Dim res As DialogResult = MessageBox.Show("Unable to connect to printer" & Environment.NewLine _
                        & "Ensure Driver installed correctly" & Environment.NewLine _
                        & "and Printer is powered on", errCode.ToString, MessageBoxButtons.OKCancel, MessageBoxIcon.Error)
                ' OK keeps the loop going, so the open is retried until it succeeds or the user
                ' cancels.
                If res = DialogResult.Cancel Then Return False
                System.Threading.Thread.Sleep(1000)
            End If
        Loop While errCode <> CType(0, ErrorCode)

        ' After this call succeeds, status changes arrive through MultiStatus.
        CheckResponse(m_objMfDevice.SetMultiStatusBack(), "SetMultiStatusBack()") : If m_ErrFlag = True Then Return False

        Return True
    End Function

    ''' <summary>
    ''' Does nothing unless the device exists and reports IsValid. Callbacks are cancelled before
    ''' the port is closed.
    ''' </summary>
    Public Sub Close()
        If m_objMfDevice IsNot Nothing AndAlso m_objMfDevice.IsValid Then
            CheckResponse(m_objMfDevice.CancelStatusBack(), "CancelStatusBack()")
            CheckResponse(m_objMfDevice.CloseMonPrinter(), "CloseMonPrinter()")
        End If
    End Sub

    ''' <summary>
    ''' Returns MicrStr with a code appended in parentheses. The code is the device call's error if
    ''' that call failed; otherwise it is m_objMfMicr.Ret when Ret is nonzero. Example: if the call
    ''' fails, the result is MicrStr followed by " ( ", the code name and " ) ". If LockPort fails,
    ''' an empty string is returned.
    ''' </summary>
    Public Function ReadMICR(ByVal eMfMicrType As MfMicrType, ByVal eMfMicrFont As MfMicrFont, ByVal bSave As Boolean) As String
        Dim strMicr As String = ""
        Dim errCode As ErrorCode = CType(0, ErrorCode)

        CheckResponse(m_objMfDevice.LockPort(0), "LockPort(0)")
        If m_ErrFlag = True Then Return strMicr

        ' When configuration fails, the port is unlocked before returning so that later operations
        ' can lock it again.
        ConfigureMICR(eMfMicrType, eMfMicrFont)
        If m_ErrFlag = True Then
            CheckResponse(m_objMfDevice.UnlockPort(), "UnlockPort()")
            Return strMicr
        End If

        ' The read result is taken from m_objMfMicr afterwards, both MicrStr and Ret.
        errCode = m_objMfDevice.SCNMICRFunction(FunctionType.FT_MICR)
        strMicr = m_objMfMicr.MicrStr

        If errCode <> CType(0, ErrorCode) Then
            strMicr = strMicr & " ( "
            strMicr = strMicr & errCode.ToString
            strMicr = strMicr & " ) "
        ElseIf m_objMfMicr.Ret <> CType(0, ErrorCode) Then
            strMicr = strMicr & " ( "
            strMicr = strMicr & m_objMfMicr.Ret.ToString
            strMicr = strMicr & " ) "
        End If

        CheckResponse(m_objMfDevice.UnlockPort(), "UnlockPort()")

        ' SaveMICR receives the device call's code; it reads Ret separately from m_objMfMicr.
        If bSave Then SaveMICR(errCode)

        Return strMicr
    End Function

    ''' <summary>
    ''' Reads only track 1. The return value carries an appended error code, while the saved data
    ''' does not.
    ''' </summary>
    Public Function ReadStripe(ByVal eMsrwFormat As MsrwFormat, ByVal eMsrwIBMDataType As MsrwIBMDataType, ByVal bSave As Boolean) As String
        Dim readdata() As Byte = Nothing
        Dim strStripeData As String = ""
        Dim strSaveData As String = ""

        Dim errCode As ErrorCode = CType(0, ErrorCode)
        Dim iLen As UInt32 = 0
        Dim iDetail As UInt32 = 0

        CheckResponse(m_objMfDevice.LockPort(0), "LockPort(0)")
        If (m_ErrFlag) Then Return strStripeData

        ConfigureMSRW(eMsrwFormat, eMsrwIBMDataType)

        ' This result does not go through CheckResponse. A nonzero code skips the read and the
        ' eject, and the code is appended to the output further down.
        errCode = m_objMfDevice.MSRWSetting(m_objMfMsrw)

        If errCode = CType(0, ErrorCode) Then

            errCode = m_objMfDevice.MSRWReadStripeData(PASSBOOK_INSERT_TIMEOUT)

            If errCode = CType(0, ErrorCode) Then
                'use MSRWGetStripeData(1, nothing,iLen,iDetail) to get iLen, and then set the
                'data array readdata of iLen

                errCode = m_objMfDevice.MSRWGetStripeData(1, Nothing, iLen, iDetail)
                ' The first call, made with Nothing, only reports the length in iLen. The array is
                ' sized to that length so the second call can fill it. If iLen is 0, readdata
                ' stays Nothing.
                If iLen <> 0 Then ReDim readdata(iLen - 1)

                'Call MSRWGetStripeData(1, readdata,iLen, iDetail) to get MSR data on Track 1
                'Call MSRWGetStripeData(2, readdata,iLen, iDetail) to get MSR data on Track 2
                'Call MSRWGetStripeData(3, readdata,iLen, iDetail) to get MSR data on Track 3
                errCode = m_objMfDevice.MSRWGetStripeData(1, readdata, iLen, iDetail)

                ' Here iLen comes from the second call. The decode leaves out the last byte; for
                ' example, iLen 5 gives a 5-byte array and 4 decoded characters.
                If iLen <> 0 Then
                    strStripeData = System.Text.ASCIIEncoding.ASCII.GetString(readdata, 0, (readdata.Length - 1))
                    strSaveData = System.Text.ASCIIEncoding.ASCII.GetString(readdata, 0, (readdata.Length - 1))
                ElseIf errCode = CType(0, ErrorCode) Then
                    strStripeData = " < No Data > "
                End If
            End If
            ' The eject runs after any read attempt, including a failed one, as long as
            ' MSRWSetting succeeded.
            CheckResponse(m_objMfDevice.EjectPaper(MfEjectType.MF_EJECT_FRONT, PAPER_EJECT_TIMEOUT), "EjectPaper(MfEjectType.MF_EJECT_FRONT, PAPER_EJECT_TIMEOUT)")
        End If
        CheckResponse(m_objMfDevice.UnlockPort(), "UnlockPort()")

        ' errCode holds the last stripe call's code: MSRWSetting, MSRWReadStripeData or the second
        ' MSRWGetStripeData. EjectPaper and UnlockPort results are reported only through message
        ' boxes.
        If errCode <> CType(0, ErrorCode) Then
            strStripeData = strStripeData & " ( "
            strStripeData = strStripeData & errCode.ToString
            strStripeData = strStripeData & " ) "
        End If

        ' Saves the undecorated data, so the error suffix and the No Data marker never reach
        ' MSR.txt.
        If bSave Then SaveMSR(errCode, iDetail, strSaveData)

        Return strStripeData
    End Function

    ''' <summary>
    ''' The text is encoded as ASCII, so characters outside ASCII are written as '?'.
    ''' </summary>
    Public Sub WriteStripe(ByVal eMsrwFormat As MsrwFormat, ByVal eMsrwIBMDataType As MsrwIBMDataType, ByVal strWrite As String)

        CheckResponse(m_objMfDevice.LockPort(0), "LockPort(0)")
        If m_ErrFlag = True Then Return

        ConfigureMSRW(eMsrwFormat, eMsrwIBMDataType)
        CheckResponse(m_objMfDevice.MSRWSetting(m_objMfMsrw), "MSRWSetting(m_objMfMsrw)")
        If m_ErrFlag = True Then
            CheckResponse(m_objMfDevice.UnlockPort(), "UnlockPort()")
            Return
        End If

        ' Write, eject and unlock run in sequence without testing m_ErrFlag in between. The paper
        ' is therefore ejected and the port unlocked even when the write fails, and each failing
        ' step shows its own box.
        CheckResponse(m_objMfDevice.MSRWWriteStripeData(PASSBOOK_INSERT_TIMEOUT, ASCIIEncoding.ASCII.GetBytes(strWrite)), "MSRWWriteStripeData(PASSBOOK_INSERT_TIMEOUT, System.Text.Encoding.ASCII.GetBytes(strWrite))")
        CheckResponse(m_objMfDevice.EjectPaper(MfEjectType.MF_EJECT_FRONT, PAPER_EJECT_TIMEOUT), "EjectPaper(MfEjectType.MF_EJECT_FRONT, PAPER_EJECT_TIMEOUT)")
        CheckResponse(m_objMfDevice.UnlockPort(), "UnlockPort()")
    End Sub

    ''' <summary>
    ''' Follows the same lock, set, act, eject and unlock sequence as WriteStripe.
    ''' </summary>
    Public Sub ClearStripe(ByVal eMsrwFormat As MsrwFormat, ByVal eMsrwIBMDataType As MsrwIBMDataType)

        CheckResponse(m_objMfDevice.LockPort(0), "LockPort(0)")
        If m_ErrFlag = True Then Return

        ConfigureMSRW(eMsrwFormat, eMsrwIBMDataType)
        CheckResponse(m_objMfDevice.MSRWSetting(m_objMfMsrw), "MSRWSetting(m_objMfMsrw)")
        If m_ErrFlag = True Then
            CheckResponse(m_objMfDevice.UnlockPort(), "UnlockPort()")
            Return
        End If

        CheckResponse(m_objMfDevice.MSRWClearStripeData(PASSBOOK_INSERT_TIMEOUT), "MSRWClearStripeData(PASSBOOK_INSERT_TIMEOUT)")
        CheckResponse(m_objMfDevice.EjectPaper(MfEjectType.MF_EJECT_FRONT, PAPER_EJECT_TIMEOUT), "EjectPaper(MfEjectType.MF_EJECT_FRONT, PAPER_EJECT_TIMEOUT)")
        CheckResponse(m_objMfDevice.UnlockPort(), "UnlockPort()")
    End Sub

    ''' <summary>
    ''' For the base parameters and then for the MICR parameters, this loads the device defaults,
    ''' overrides a few fields and sends them back. It stops at the first failure, leaving m_ErrFlag
    ''' True for ReadMICR to test.
    ''' </summary>
    Private Sub ConfigureMICR(ByVal eMfMicrType As MfMicrType, ByVal eMfMicrFont As MfMicrFont)
        CheckResponse(m_objMfDevice.SCNMICRFunction(m_objMfBase, FunctionType.FT_MICR_BASE_DEF), "SCNMICRFunction(m_objMfBase, FunctionType.MF_GET_BASE_DEFAULT)")
        If m_ErrFlag = True Then Return

        ' The timeout is the only base field changed from the defaults.
        m_objMfBase.Timeout = PAPER_INSERT_TIMEOUT
        CheckResponse(m_objMfDevice.SCNMICRFunction(m_objMfBase, FunctionType.FT_SET_BASE_PARAM), "SCNMICRFunction(m_objMfBase, FunctionType.MF_SET_BASE_PARAM)")
        If m_ErrFlag = True Then Return

        CheckResponse(m_objMfDevice.SCNMICRFunction(m_objMfMicr, FunctionType.FT_MICR_DEF), "SCNMICRFunction(m_objMfMicr, FunctionType.MF_GET_MICR_DEFAULT)")
        If m_ErrFlag = True Then Return

        m_objMfMicr.Font = eMfMicrFont
        m_objMfMicr.MicrOcrSelect = eMfMicrType
        CheckResponse(m_objMfDevice.SCNMICRFunction(m_objMfMicr, FunctionType.FT_SET_MICR_PARAM), "SCNMICRFunction(m_objMfMicr, FunctionType.MF_SET_MICR_PARAM)")
        If m_ErrFlag = True Then Return
    End Sub

    ''' <summary>
    ''' This only fills the shared object; nothing reaches the device until MSRWSetting is called
    ''' with it. Zero is written to both retry counts.
    ''' </summary>
    Private Sub ConfigureMSRW(ByVal eMsrwFormat As MsrwFormat, ByVal eMsrwIBMDataType As MsrwIBMDataType)
        m_objMfMsrw.RecordFormat = eMsrwFormat
        m_objMfMsrw.IBMDataType = eMsrwIBMDataType
        m_objMfMsrw.ReadRetry = 0
        m_objMfMsrw.WriteAndClearRetry = 0
        m_objMfMsrw.BlockCount = 1
        m_objMfMsrw.VerticalAdjust = 0
    End Sub

    ''' <summary>
    ''' Overwrites Micr.txt in the current working directory on every call.
    ''' </summary>
    Private Sub SaveMICR(ByVal errCode As ErrorCode)
        Dim strFilePath As String = "Micr.txt"
        Dim strOutputData As String = ""

        strOutputData = strOutputData & "# MICR Data Output" & ControlChars.CrLf & ControlChars.CrLf
        strOutputData = strOutputData & "# Magnetic Character Results" & ControlChars.CrLf
        strOutputData = strOutputData & "Result = "
        strOutputData = strOutputData & m_objMfMicr.Ret.ToString
        strOutputData = strOutputData & ControlChars.CrLf
        strOutputData = strOutputData & "Status = "
        strOutputData = strOutputData & m_objMfMicr.Status.ToString
        strOutputData = strOutputData & ControlChars.CrLf
        strOutputData = strOutputData & "Detail = "
        strOutputData = strOutputData & m_objMfMicr.Detail.ToString
        strOutputData = strOutputData & ControlChars.CrLf & ControlChars.CrLf
        strOutputData = strOutputData & "MicrResult = "
        strOutputData = strOutputData & errCode.ToString
        strOutputData = strOutputData & ControlChars.CrLf
        strOutputData = strOutputData & "MicrString = "
        strOutputData = strOutputData & m_objMfMicr.MicrStr
        strOutputData = strOutputData & ControlChars.CrLf

        Dim sw As New StreamWriter(strFilePath)
        sw.Write(strOutputData)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Takes RecordFormat and IBMDataType from m_objMfMsrw as the last ConfigureMSRW left them, and
    ''' overwrites MSR.txt in the current working directory.
    ''' </summary>
    Private Sub SaveMSR(ByVal errCode As ErrorCode, ByVal iDetail As UInt32, ByVal strStripeData As String)
        Dim strFilePath As String = "MSR.txt"
        Dim strOutputData As String = ""

        strOutputData = strOutputData & "# MSR Data Output" & ControlChars.CrLf & ControlChars.CrLf
        strOutputData = strOutputData & "# Magnetic Stripe Results" & ControlChars.CrLf
        strOutputData = strOutputData & "RecordFormat = "
        strOutputData = strOutputData & GetRecordFormatString(m_objMfMsrw.RecordFormat)
        strOutputData = strOutputData & ControlChars.CrLf
        strOutputData = strOutputData & "IBMDataType = "
        strOutputData = strOutputData & GetIBMDataTypeString(m_objMfMsrw.IBMDataType)
        strOutputData = strOutputData & ControlChars.CrLf
        strOutputData = strOutputData & "Detail = "
        strOutputData = strOutputData & iDetail.ToString
        strOutputData = strOutputData & ControlChars.CrLf & ControlChars.CrLf
        strOutputData = strOutputData & "MSRResult = "
        strOutputData = strOutputData & errCode.ToString
        strOutputData = strOutputData & ControlChars.CrLf
        strOutputData = strOutputData & "MSRData = "
        strOutputData = strOutputData & strStripeData
        strOutputData = strOutputData & ControlChars.CrLf

        Dim sw As New StreamWriter(strFilePath)
        sw.Write(strOutputData)
        sw.Close()
    End Sub

    ''' <summary>
    ''' Reads the MultiStatus property and then checks LastError. The array is returned even when an
    ''' error box was shown.
    ''' </summary>
    Public Function GetStatus() As EscMcASB()
        Dim eStatus As EscMcASB() = Nothing

        eStatus = m_objMfDevice.MultiStatus

        CheckResponse(m_objMfDevice.LastError, "MultiStatus")
        Return eStatus
    End Function
    ''' <summary>
    ''' Runs for each MultiStatusCallback and passes the type and status to the main form.
    ''' </summary>
    Private Sub MultiStatus(ByVal eEscMcASBType As EscMcASBType, ByVal eEscMcASB As EscMcASB, ByVal str As String) Handles m_objMfDevice.MultiStatusCallback
        m_objMainForm.SetDeviceStatusCallback(eEscMcASBType, eEscMcASB)
    End Sub

    ''' <summary>
    ''' Clearing the flag first stops an earlier failure from carrying over. Each caller has to test
    ''' m_ErrFlag before its next CheckResponse, because that call overwrites it.
    ''' </summary>
    Private Sub CheckResponse(ByVal errCode As ErrorCode, ByVal strmessage As String)
        m_ErrFlag = False

        If errCode <> CType(0, ErrorCode) Then
            MessageBox.Show(strmessage, errCode.ToString, MessageBoxButtons.OK, MessageBoxIcon.Error)
            m_ErrFlag = True
        End If
    End Sub

    ''' <summary>
    ''' Values not listed fall back to their integer text, so the report always shows something for
    ''' the format.
    ''' </summary>
    Private Function GetRecordFormatString(ByVal eMsrwFormat As MsrwFormat) As String
        Dim strFormat As String = ""

        Select Case eMsrwFormat
            Case MsrwFormat.IBM3604
                strFormat = "IBM3604"
            Case MsrwFormat.DINISO
                strFormat = "DINISO"
            Case MsrwFormat.ANSI
                strFormat = "ANSI"
            Case MsrwFormat.IBM4746
                strFormat = "IBM4746"
            Case MsrwFormat.ISO7811
                strFormat = "ISO7811"
            Case MsrwFormat.HT2751CIZ
                strFormat = "HT2751CIZ"
            Case MsrwFormat.ISO8484
                strFormat = "ISO8484"
            Case Else
                strFormat = CInt(eMsrwFormat).ToString
        End Select

        Return strFormat
    End Function

    ''' <summary>
    ''' Values not listed fall back to their integer text, the same way as GetRecordFormatString.
    ''' </summary>
    Private Function GetIBMDataTypeString(ByVal eMsrwIBMDataType As MsrwIBMDataType) As String
        Dim strType As String = ""

        Select Case eMsrwIBMDataType
            Case MsrwIBMDataType.NONE
                strType = "NONE"
            Case MsrwIBMDataType.IBM_3C
                strType = "3C"
            Case MsrwIBMDataType.IBM_3F
                strType = "3F"
            Case Else
                strType = CInt(eMsrwIBMDataType).ToString
        End Select

        Return strType
    End Function
End Class
