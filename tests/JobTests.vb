' One test for each job of the program, through MainForm and APIControl as the program joins them, on a
' stand-in printer folder that each test makes; then the rules that the jobs rest on.
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test gets its own random
    ''' folder under the temp path and no files are shared.
    ''' </summary>
    Private ReadOnly m_strDir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The printer folder sits inside m_strDir, so one recursive delete removes both. The program's
    ''' output files, such as Micr.txt and MSR.txt, go into m_strDir itself because it becomes the
    ''' current directory.
    ''' </summary>
    Private ReadOnly m_strPrinter As String = Path.Combine(m_strDir, "printer")
    Private m_objForm As MainForm = Nothing

    Public Sub New()
        Directory.CreateDirectory(m_strPrinter)
        Environment.SetEnvironmentVariable("PRINTER_STANDIN_DIR", m_strPrinter)
        Environment.CurrentDirectory = m_strDir
    End Sub

    ''' <summary>
    ''' Closes the form first, so its FormClosing handler still finds the folder. It then moves the
    ''' current directory out of m_strDir before deleting it.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If m_objForm IsNot Nothing AndAlso Not m_objForm.IsDisposed Then m_objForm.Close()
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(m_strDir, True)
    End Sub

    ' Lets the test reach the start that the program's own Main takes.
    Private Class TestApplication
        Inherits SampleProgram.My.MyApplication
        ''' <summary>
        ''' OnCreateMainForm is protected, so this subclass calls it to build the form the way the
        ''' program's start does. Here MainForm is the application's property that OnCreateMainForm
        ''' sets, not the class of that name.
        ''' </summary>
        Public Function CreateMainForm() As Form
            OnCreateMainForm()
            Return MainForm
        End Function
    End Class

    Private Sub StartForm()
        m_objForm = New MainForm()
        m_objForm.Show()
    End Sub

    Private Sub PutInSlot(ByVal strName As String, ByVal strContent As String)
        File.WriteAllText(Path.Combine(m_strPrinter, strName), strContent)
    End Sub

    ' Answers the message boxes that come up, one answer each, and gives back "caption|text" for each.
    Private Function AnswerBoxes(ByVal ParamArray strAnswers() As String) As List(Of String)
        ' Call this before the action that opens the boxes. The timer ticks only while a message
        ' loop runs, which the modal box supplies, and the caller reads the list after the action
        ' returns.
        Dim lstSeen As New List(Of String)
        Dim tmr As New Timer() With {.Interval = 100}
        AddHandler tmr.Tick,
            Sub()
                ' Any open form other than MainForm is taken to be the message box.
                Dim box As Form = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) Not TypeOf f Is MainForm)
                If box Is Nothing Then Return
                lstSeen.Add(box.Text & "|" & box.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(box).ToString())
                ' The timer stops once the last expected box has been recorded, so any box after
                ' it stays unanswered. With "OK", "Cancel", the first box gets OK and the second
                ' gets Cancel.
                If lstSeen.Count = strAnswers.Length Then tmr.Stop()
                ' Buttons are matched by their caption, so each answer must equal one exactly.
                ' lstSeen.Count - 1 is the index of the box just recorded.
                box.Controls.OfType(Of Button)().First(Function(b) b.Text = strAnswers(lstSeen.Count - 1)).PerformClick()
            End Sub
        tmr.Start()
        Return lstSeen
    End Function

    <Fact>
    Public Sub StartOpensMainWindowAndConnects()
        ' With no cheque or passbook in the folder, only the printer entry differs from the
        ' offline, empty starting state, so that is the change the label shows.
        m_objForm = CType(New TestApplication().CreateMainForm(), MainForm)
        m_objForm.Show()
        Assert.True(m_objForm.Visible)
        Assert.Equal("ASB_PRINTER : ASB_ONLINE", m_objForm.lblDeviceStatus.Text)
    End Sub

    <Fact>
    Public Sub ConnectFailureRetriesOnOkAndEndsOnCancel()
        ' With the folder gone, the open fails with ERR_NO_PRINTER. The test expects OK to retry
        ' and fail again, then Cancel to close the form.
        Directory.Delete(m_strPrinter)
        Dim lstBoxes As List(Of String) = AnswerBoxes("OK", "Cancel")
        StartForm()
        Assert.Equal(2, lstBoxes.Count)
        Assert.All(lstBoxes, Sub(s) Assert.StartsWith("ERR_NO_PRINTER|Unable to connect to printer", s))
        Assert.True(m_objForm.IsDisposed)
    End Sub

    <Fact>
    Public Sub ReadMicrShowsTextInPickedFont()
        ' Only the first line of cheque.txt is read. With CMC7, A to E are readable, so E and D
        ' come through unchanged.
        PutInSlot("cheque.txt", "E12 3D" & vbLf & "second line")
        StartForm()
        m_objForm.cmbMicrType.SelectedItem = MfMicrType.OCR
        m_objForm.cmbMicrFont.SelectedItem = MfMicrFont.CMC7
        m_objForm.btnReadMICR.PerformClick()
        Assert.Equal("E12 3D", m_objForm.txtResult.Text)
        ' Micr.txt is written only when the save box is checked.
        Assert.False(File.Exists("Micr.txt"))
    End Sub

    <Fact>
    Public Sub SaveMicrWritesMicrTxt()
        PutInSlot("cheque.txt", "A123B")
        StartForm()
        m_objForm.chkMicrSave.Checked = True
        m_objForm.btnReadMICR.PerformClick()
        Assert.Equal("# MICR Data Output" & vbCrLf & vbCrLf & "# Magnetic Character Results" & vbCrLf &
            "Result = SUCCESS" & vbCrLf & "Status = ASB_CHEQUE_INSERTED" & vbCrLf & "Detail = 0" & vbCrLf & vbCrLf &
            "MicrResult = SUCCESS" & vbCrLf & "MicrString = A123B" & vbCrLf, File.ReadAllText("Micr.txt"))
    End Sub

    <Fact>
    Public Sub ReadStripeShowsText()
        PutInSlot("passbook.txt", "ACCT 1234")
        StartForm()
        m_objForm.btnReadStripe.PerformClick()
        Assert.Equal("ACCT 1234", m_objForm.txtResult.Text)
        Assert.False(File.Exists("MSR.txt"))
    End Sub

    <Fact>
    Public Sub SaveStripeWritesMsrTxt()
        PutInSlot("passbook.txt", "ACCT 1234")
        StartForm()
        m_objForm.cmbFormat.SelectedItem = MsrwFormat.ISO7811
        ' The saved file shows IBM_3C as 3C, so the written name differs from the enum name.
        m_objForm.cmbIBMDataType.SelectedItem = MsrwIBMDataType.IBM_3C
        m_objForm.chkMsrSave.Checked = True
        m_objForm.btnReadStripe.PerformClick()
        Assert.Equal("# MSR Data Output" & vbCrLf & vbCrLf & "# Magnetic Stripe Results" & vbCrLf &
            "RecordFormat = ISO7811" & vbCrLf & "IBMDataType = 3C" & vbCrLf & "Detail = 0" & vbCrLf & vbCrLf &
            "MSRResult = SUCCESS" & vbCrLf & "MSRData = ACCT 1234" & vbCrLf, File.ReadAllText("MSR.txt"))
    End Sub

    <Fact>
    Public Sub WriteStripeWritesTypedText()
        ' An empty passbook.txt still counts as an inserted passbook, so the write succeeds.
        PutInSlot("passbook.txt", "")
        StartForm()
        m_objForm.txtStripeData.Text = "NEW 42"
        m_objForm.btnWriteStripe.PerformClick()
        Assert.Equal("NEW 42", File.ReadAllText(Path.Combine(m_strPrinter, "passbook.txt")))
    End Sub

    <Fact>
    Public Sub ClearStripeEmptiesIt()
        PutInSlot("passbook.txt", "OLD")
        StartForm()
        m_objForm.btnClearStripe.PerformClick()
        ' Clearing writes an empty byte array. This leaves a zero-length file rather than removing
        ' it, so the passbook still counts as inserted.
        Assert.Equal(0, New FileInfo(Path.Combine(m_strPrinter, "passbook.txt")).Length)
    End Sub

    <Fact>
    Public Sub GetStatusListsEntries()
        PutInSlot("cheque.txt", "1")
        StartForm()
        m_objForm.btnStatus.PerformClick()
        ' The lines follow the entry order: printer, then cheque, then passbook.
        Assert.Equal({"ASB_ONLINE", "ASB_CHEQUE_INSERTED", "ASB_NO_PASSBOOK"}, m_objForm.txtResult.Lines)
    End Sub

    <Fact>
    Public Sub StatusCallbackShowsInWindow()
        StartForm()
        ' The passbook is added after the form starts, so the status check at the end of the next
        ' call sees the change and the callback updates the label.
        PutInSlot("passbook.txt", "")
        m_objForm.btnReadStripe.PerformClick()
        Assert.Equal("ASB_PASSBOOK : ASB_PASSBOOK_INSERTED", m_objForm.lblDeviceStatus.Text)
    End Sub

    <Fact>
    Public Sub CloseCancelsCallbacksAndClosesPrinter()
        StartForm()
        Dim objAPIControl As Object = GetType(MainForm).GetField("m_objAPIControl", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(m_objForm)
        ' m_objMfDevice is a non-public property, read by reflection so the device can be checked
        ' after the form is gone.
        Dim objDevice As MFDevice = CType(GetType(APIControl).GetProperty("m_objMfDevice", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(objAPIControl), MFDevice)
        m_objForm.Close()
        Assert.False(objDevice.IsValid)
        ' Callbacks were cancelled first, so closing the printer reported no ASB_OFFLINE.
        Assert.Equal("ASB_PRINTER : ASB_ONLINE", m_objForm.lblDeviceStatus.Text)
    End Sub

    <Fact>
    Public Sub FailedCallShowsCallAndCode()
        StartForm()
        ' The boxes are armed after StartForm because the connect succeeds and shows none. With no
        ' passbook.txt the write fails, and the box caption is the code while its text is the
        ' failing call.
        Dim lstBoxes As List(Of String) = AnswerBoxes("OK")
        m_objForm.txtStripeData.Text = "X"
        m_objForm.btnWriteStripe.PerformClick()
        Assert.Equal({"ERR_PAPER_NOT_INSERTED|MSRWWriteStripeData(PASSBOOK_INSERT_TIMEOUT, System.Text.Encoding.ASCII.GetBytes(strWrite))"}, lstBoxes)
    End Sub

    <Fact>
    Public Sub MicrMarksCharactersTheFontCannotRead()
        ' The default font is E13B, which reads digits, space and A to D. Both E and x become ?,
        ' giving Detail 2 and the appended code.
        PutInSlot("cheque.txt", "E12x3D")
        StartForm()
        m_objForm.btnReadMICR.PerformClick()
        Assert.Equal("?12?3D ( ERR_MICR_UNREADABLE ) ", m_objForm.txtResult.Text)
    End Sub

    <Fact>
    Public Sub ReadsWithNoDocumentInTheSlotAppendTheCode()
        ' Nothing is put in the folder, so both the cheque and the passbook read as not inserted.
        StartForm()
        m_objForm.chkMicrSave.Checked = True
        m_objForm.btnReadMICR.PerformClick()
        Assert.Equal(" ( ERR_PAPER_NOT_INSERTED ) ", m_objForm.txtResult.Text)
        Assert.Contains("MicrResult = ERR_PAPER_NOT_INSERTED" & vbCrLf & "MicrString = " & vbCrLf, File.ReadAllText("Micr.txt"))
        m_objForm.btnReadStripe.PerformClick()
        Assert.Equal(" ( ERR_PAPER_NOT_INSERTED ) ", m_objForm.txtResult.Text)
    End Sub

    <Fact>
    Public Sub EmptyStripeReadsAsNoData()
        PutInSlot("passbook.txt", "")
        StartForm()
        m_objForm.btnReadStripe.PerformClick()
        Assert.Equal(" < No Data > ", m_objForm.txtResult.Text)
    End Sub
End Class
