Imports EpsonPLQDriver

''' <summary>
''' Main window: each button passes the values in its combo boxes, check boxes and text box to the
''' one APIControl object, and the read and status buttons show the text that comes back in
''' txtResult.
''' </summary>
Public Class MainForm
    ''' <summary>
    ''' Created in Load and used by every handler after that, including FormClosing.
    ''' </summary>
    Private m_objAPIControl As APIControl = Nothing

    Private Sub MainForm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Each combo box lists the values of one enum, so its SelectedItem is an enum value that
        ' the click handlers cast back with CType.
        cmbMicrType.DataSource = [Enum].GetValues(GetType(MfMicrType))
        cmbMicrFont.DataSource = [Enum].GetValues(GetType(MfMicrFont))
        cmbFormat.DataSource = [Enum].GetValues(GetType(MsrwFormat))
        cmbIBMDataType.DataSource = [Enum].GetValues(GetType(MsrwIBMDataType))

        m_objAPIControl = New APIControl()
        m_objAPIControl.MainFormItem(Me)
        ' False when the user cancels the connect dialog: the program ends with this window.
        If Not m_objAPIControl.InitInstance() Then Close()
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles MyBase.FormClosing
        m_objAPIControl.Close()
    End Sub

    Private Sub btnReadMICR_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReadMICR.Click
        txtResult.Text = m_objAPIControl.ReadMICR(CType(cmbMicrType.SelectedItem, MfMicrType), CType(cmbMicrFont.SelectedItem, MfMicrFont), chkMicrSave.Checked)
    End Sub

    Private Sub btnReadStripe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnReadStripe.Click
        txtResult.Text = m_objAPIControl.ReadStripe(CType(cmbFormat.SelectedItem, MsrwFormat), CType(cmbIBMDataType.SelectedItem, MsrwIBMDataType), chkMsrSave.Checked)
    End Sub

    Private Sub btnWriteStripe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnWriteStripe.Click
        ' Write and clear put nothing in txtResult, so the text from the last read or status check
        ' stays there.
        m_objAPIControl.WriteStripe(CType(cmbFormat.SelectedItem, MsrwFormat), CType(cmbIBMDataType.SelectedItem, MsrwIBMDataType), txtStripeData.Text)
    End Sub

    Private Sub btnClearStripe_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnClearStripe.Click
        m_objAPIControl.ClearStripe(CType(cmbFormat.SelectedItem, MsrwFormat), CType(cmbIBMDataType.SelectedItem, MsrwIBMDataType))
    End Sub

    Private Sub btnStatus_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnStatus.Click
        ' GetStatus gives one string per entry, so each entry gets its own line, e.g. ASB_ONLINE,
        ' ASB_CHEQUE_INSERTED and ASB_NO_PASSBOOK on three lines.
        txtResult.Text = String.Join(Environment.NewLine, m_objAPIControl.GetStatus())
    End Sub

    ''' <summary>
    ''' Public so that code outside the form can report a status change. Each call overwrites the
    ''' label, so only the latest changed entry and its value show, e.g. ASB_PASSBOOK :
    ''' ASB_PASSBOOK_INSERTED.
    ''' </summary>
    Public Sub SetDeviceStatusCallback(ByVal eEscMcASBType As EscMcASBType, ByVal eEscMcASB As EscMcASB)
        lblDeviceStatus.Text = eEscMcASBType.ToString & " : " & eEscMcASB.ToString
    End Sub
End Class
