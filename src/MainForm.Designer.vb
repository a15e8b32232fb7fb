<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.grpMICR = New System.Windows.Forms.GroupBox()
        Me.cmbMicrType = New System.Windows.Forms.ComboBox()
        Me.cmbMicrFont = New System.Windows.Forms.ComboBox()
        Me.chkMicrSave = New System.Windows.Forms.CheckBox()
        Me.btnReadMICR = New System.Windows.Forms.Button()
        Me.grpStripe = New System.Windows.Forms.GroupBox()
        Me.cmbFormat = New System.Windows.Forms.ComboBox()
        Me.cmbIBMDataType = New System.Windows.Forms.ComboBox()
        Me.chkMsrSave = New System.Windows.Forms.CheckBox()
        Me.txtStripeData = New System.Windows.Forms.TextBox()
        Me.btnReadStripe = New System.Windows.Forms.Button()
        Me.btnWriteStripe = New System.Windows.Forms.Button()
        Me.btnClearStripe = New System.Windows.Forms.Button()
        Me.btnStatus = New System.Windows.Forms.Button()
        Me.lblDeviceStatus = New System.Windows.Forms.Label()
        Me.txtResult = New System.Windows.Forms.TextBox()
        Me.grpMICR.SuspendLayout()
        Me.grpStripe.SuspendLayout()
        Me.SuspendLayout()
        '
        'grpMICR
        '
        Me.grpMICR.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmbMicrType, Me.cmbMicrFont, Me.chkMicrSave, Me.btnReadMICR})
        Me.grpMICR.Location = New System.Drawing.Point(12, 12)
        Me.grpMICR.Size = New System.Drawing.Size(416, 55)
        Me.grpMICR.Text = "MICR"
        Me.cmbMicrType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMicrType.Location = New System.Drawing.Point(10, 20)
        Me.cmbMicrType.Size = New System.Drawing.Size(90, 21)
        Me.cmbMicrFont.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbMicrFont.Location = New System.Drawing.Point(110, 20)
        Me.cmbMicrFont.Size = New System.Drawing.Size(90, 21)
        Me.chkMicrSave.Location = New System.Drawing.Point(210, 20)
        Me.chkMicrSave.Size = New System.Drawing.Size(80, 21)
        Me.chkMicrSave.Text = "Save"
        Me.btnReadMICR.Location = New System.Drawing.Point(300, 18)
        Me.btnReadMICR.Size = New System.Drawing.Size(105, 25)
        Me.btnReadMICR.Text = "Read MICR"
        '
        'grpStripe
        '
        Me.grpStripe.Controls.AddRange(New System.Windows.Forms.Control() {Me.cmbFormat, Me.cmbIBMDataType, Me.chkMsrSave, Me.txtStripeData, Me.btnReadStripe, Me.btnWriteStripe, Me.btnClearStripe})
        Me.grpStripe.Location = New System.Drawing.Point(12, 75)
        Me.grpStripe.Size = New System.Drawing.Size(416, 85)
        Me.grpStripe.Text = "Passbook stripe"
        Me.cmbFormat.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFormat.Location = New System.Drawing.Point(10, 20)
        Me.cmbFormat.Size = New System.Drawing.Size(90, 21)
        Me.cmbIBMDataType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbIBMDataType.Location = New System.Drawing.Point(110, 20)
        Me.cmbIBMDataType.Size = New System.Drawing.Size(90, 21)
        Me.chkMsrSave.Location = New System.Drawing.Point(210, 20)
        Me.chkMsrSave.Size = New System.Drawing.Size(80, 21)
        Me.chkMsrSave.Text = "Save"
        Me.txtStripeData.Location = New System.Drawing.Point(10, 52)
        Me.txtStripeData.Size = New System.Drawing.Size(180, 21)
        Me.btnReadStripe.Location = New System.Drawing.Point(200, 50)
        Me.btnReadStripe.Size = New System.Drawing.Size(65, 25)
        Me.btnReadStripe.Text = "Read"
        Me.btnWriteStripe.Location = New System.Drawing.Point(270, 50)
        Me.btnWriteStripe.Size = New System.Drawing.Size(65, 25)
        Me.btnWriteStripe.Text = "Write"
        Me.btnClearStripe.Location = New System.Drawing.Point(340, 50)
        Me.btnClearStripe.Size = New System.Drawing.Size(65, 25)
        Me.btnClearStripe.Text = "Clear"
        '
        'btnStatus, lblDeviceStatus, txtResult
        '
        Me.btnStatus.Location = New System.Drawing.Point(12, 168)
        Me.btnStatus.Size = New System.Drawing.Size(100, 25)
        Me.btnStatus.Text = "Status"
        Me.lblDeviceStatus.Size = New System.Drawing.Size(300, 20)
        Me.lblDeviceStatus.Location = New System.Drawing.Point(122, 172)
        Me.txtResult.Location = New System.Drawing.Point(12, 200)
        Me.txtResult.Multiline = True
        Me.txtResult.ReadOnly = True
        Me.txtResult.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtResult.Size = New System.Drawing.Size(416, 120)
        '
        'MainForm
        '
        Me.ClientSize = New System.Drawing.Size(440, 332)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.grpMICR, Me.grpStripe, Me.btnStatus, Me.lblDeviceStatus, Me.txtResult})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Text = "SampleProgram"
        Me.grpMICR.ResumeLayout(False)
        Me.grpStripe.ResumeLayout(False)
        Me.grpStripe.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()
    End Sub

    Friend WithEvents grpMICR As System.Windows.Forms.GroupBox
    Friend WithEvents cmbMicrType As System.Windows.Forms.ComboBox
    Friend WithEvents cmbMicrFont As System.Windows.Forms.ComboBox
    Friend WithEvents chkMicrSave As System.Windows.Forms.CheckBox
    Friend WithEvents btnReadMICR As System.Windows.Forms.Button
    Friend WithEvents grpStripe As System.Windows.Forms.GroupBox
    Friend WithEvents cmbFormat As System.Windows.Forms.ComboBox
    Friend WithEvents cmbIBMDataType As System.Windows.Forms.ComboBox
    Friend WithEvents chkMsrSave As System.Windows.Forms.CheckBox
    Friend WithEvents txtStripeData As System.Windows.Forms.TextBox
    Friend WithEvents btnReadStripe As System.Windows.Forms.Button
    Friend WithEvents btnWriteStripe As System.Windows.Forms.Button
    Friend WithEvents btnClearStripe As System.Windows.Forms.Button
    Friend WithEvents btnStatus As System.Windows.Forms.Button
    Friend WithEvents lblDeviceStatus As System.Windows.Forms.Label
    Friend WithEvents txtResult As System.Windows.Forms.TextBox
End Class
