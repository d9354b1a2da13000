<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmSettings
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblAmp = New System.Windows.Forms.Label()
        Me.txtAmpL = New System.Windows.Forms.TextBox()
        Me.txtAmpR = New System.Windows.Forms.TextBox()
        Me.lblSPLOffset = New System.Windows.Forms.Label()
        Me.txtSPLOffsetL = New System.Windows.Forms.TextBox()
        Me.txtSPLOffsetR = New System.Windows.Forms.TextBox()
        Me.lblCenterFreq = New System.Windows.Forms.Label()
        Me.txtCenterFreqL = New System.Windows.Forms.TextBox()
        Me.txtCenterFreqR = New System.Windows.Forms.TextBox()
        Me.lblBandwidth = New System.Windows.Forms.Label()
        Me.txtBandwidthL = New System.Windows.Forms.TextBox()
        Me.txtBandwidthR = New System.Windows.Forms.TextBox()
        Me.lblTHR = New System.Windows.Forms.Label()
        Me.txtTHRL = New System.Windows.Forms.TextBox()
        Me.txtTHRR = New System.Windows.Forms.TextBox()
        Me.lblMCL = New System.Windows.Forms.Label()
        Me.txtMCLL = New System.Windows.Forms.TextBox()
        Me.txtMCLR = New System.Windows.Forms.TextBox()
        Me.lblPhDur = New System.Windows.Forms.Label()
        Me.txtPhDurL = New System.Windows.Forms.TextBox()
        Me.txtPhDurR = New System.Windows.Forms.TextBox()
        Me.lblPhDurL = New System.Windows.Forms.Label()
        Me.lblPhDurR = New System.Windows.Forms.Label()
        Me.lblPhDurQuantized = New System.Windows.Forms.Label()
        Me.lblLeft = New System.Windows.Forms.Label()
        Me.lblRight = New System.Windows.Forms.Label()
        Me.tabSettings = New System.Windows.Forms.TabControl()
        Me.tabGeneral = New System.Windows.Forms.TabPage()
        Me.tabConstants = New System.Windows.Forms.TabPage()
        Me.tabVariables = New System.Windows.Forms.TabPage()
        Me.tabSignal = New System.Windows.Forms.TabPage()
        Me.lblExpType = New System.Windows.Forms.Label()
        Me.lblOutput = New System.Windows.Forms.Label()
        Me.lblDataDir = New System.Windows.Forms.Label()
        Me.cmbExpType = New System.Windows.Forms.ComboBox()
        Me.cmbOutput = New System.Windows.Forms.ComboBox()
        Me.txtDataDir = New System.Windows.Forms.TextBox()
        Me.btnDataDir = New System.Windows.Forms.Button()
        Me.dgvConstants = New System.Windows.Forms.DataGridView()
        Me.dgvVariables = New System.Windows.Forms.DataGridView()
        Me.btnOK = New System.Windows.Forms.Button()
        Me.btnCancel = New System.Windows.Forms.Button()
        Me.components = New System.ComponentModel.Container()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        '
        'tabGeneral
        '
        Me.tabGeneral.Text = "General"
        Me.lblExpType.Text = "Experiment type"
        Me.lblExpType.Location = New System.Drawing.Point(10, 23)
        Me.lblExpType.AutoSize = True
        Me.cmbExpType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbExpType.Location = New System.Drawing.Point(180, 20)
        Me.cmbExpType.Width = 300
        Me.lblOutput.Text = "Output device"
        Me.lblOutput.Location = New System.Drawing.Point(10, 63)
        Me.lblOutput.AutoSize = True
        Me.cmbOutput.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOutput.Location = New System.Drawing.Point(180, 60)
        Me.cmbOutput.Width = 300
        Me.lblDataDir.Text = "Data directory"
        Me.lblDataDir.Location = New System.Drawing.Point(10, 103)
        Me.lblDataDir.AutoSize = True
        Me.txtDataDir.Location = New System.Drawing.Point(180, 100)
        Me.txtDataDir.Width = 300
        Me.btnDataDir.Text = "..."
        Me.btnDataDir.Location = New System.Drawing.Point(490, 99)
        Me.btnDataDir.Width = 40
        Me.tabGeneral.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblExpType, Me.cmbExpType, Me.lblOutput, Me.cmbOutput, Me.lblDataDir, Me.txtDataDir, Me.btnDataDir})
        '
        'tabConstants, tabVariables: Name, Value, Unit, Description
        '
        Me.tabConstants.Text = "Constants"
        Me.dgvConstants.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabConstants.Controls.Add(Me.dgvConstants)
        Me.tabVariables.Text = "Variables"
        Me.dgvVariables.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabVariables.Controls.Add(Me.dgvVariables)
        '
        'tabSignal
        '
        Me.tabSignal.Text = "Signal"
        '
        'lblAmp, txtAmpL, txtAmpR
        '
        Me.lblAmp.Text = "Amplitude [dB FS]"
        Me.lblAmp.Location = New System.Drawing.Point(10, 43)
        Me.lblAmp.AutoSize = True
        Me.txtAmpL.Name = "txtAmpL"
        Me.txtAmpL.Location = New System.Drawing.Point(180, 40)
        Me.txtAmpR.Name = "txtAmpR"
        Me.txtAmpR.Location = New System.Drawing.Point(300, 40)
        '
        'lblSPLOffset, txtSPLOffsetL, txtSPLOffsetR
        '
        Me.lblSPLOffset.Text = "SPL Offset [dB]"
        Me.lblSPLOffset.Location = New System.Drawing.Point(10, 73)
        Me.lblSPLOffset.AutoSize = True
        Me.txtSPLOffsetL.Name = "txtSPLOffsetL"
        Me.txtSPLOffsetL.Location = New System.Drawing.Point(180, 70)
        Me.txtSPLOffsetR.Name = "txtSPLOffsetR"
        Me.txtSPLOffsetR.Location = New System.Drawing.Point(300, 70)
        '
        'lblCenterFreq, txtCenterFreqL, txtCenterFreqR
        '
        Me.lblCenterFreq.Text = "Center Frequency [Hz]"
        Me.lblCenterFreq.Location = New System.Drawing.Point(10, 103)
        Me.lblCenterFreq.AutoSize = True
        Me.txtCenterFreqL.Name = "txtCenterFreqL"
        Me.txtCenterFreqL.Location = New System.Drawing.Point(180, 100)
        Me.txtCenterFreqR.Name = "txtCenterFreqR"
        Me.txtCenterFreqR.Location = New System.Drawing.Point(300, 100)
        '
        'lblBandwidth, txtBandwidthL, txtBandwidthR
        '
        Me.lblBandwidth.Text = "Bandwidth [Hz]"
        Me.lblBandwidth.Location = New System.Drawing.Point(10, 133)
        Me.lblBandwidth.AutoSize = True
        Me.txtBandwidthL.Name = "txtBandwidthL"
        Me.txtBandwidthL.Location = New System.Drawing.Point(180, 130)
        Me.txtBandwidthR.Name = "txtBandwidthR"
        Me.txtBandwidthR.Location = New System.Drawing.Point(300, 130)
        '
        'lblTHR, txtTHRL, txtTHRR
        '
        Me.lblTHR.Text = "THR"
        Me.lblTHR.Location = New System.Drawing.Point(10, 163)
        Me.lblTHR.AutoSize = True
        Me.txtTHRL.Name = "txtTHRL"
        Me.txtTHRL.Location = New System.Drawing.Point(180, 160)
        Me.txtTHRR.Name = "txtTHRR"
        Me.txtTHRR.Location = New System.Drawing.Point(300, 160)
        '
        'lblMCL, txtMCLL, txtMCLR
        '
        Me.lblMCL.Text = "MCL"
        Me.lblMCL.Location = New System.Drawing.Point(10, 193)
        Me.lblMCL.AutoSize = True
        Me.txtMCLL.Name = "txtMCLL"
        Me.txtMCLL.Location = New System.Drawing.Point(180, 190)
        Me.txtMCLR.Name = "txtMCLR"
        Me.txtMCLR.Location = New System.Drawing.Point(300, 190)
        '
        'lblPhDur, txtPhDurL, txtPhDurR
        '
        Me.lblPhDur.Text = "Phase Duration [us]"
        Me.lblPhDur.Location = New System.Drawing.Point(10, 223)
        Me.lblPhDur.AutoSize = True
        Me.txtPhDurL.Name = "txtPhDurL"
        Me.txtPhDurL.Location = New System.Drawing.Point(180, 220)
        Me.txtPhDurR.Name = "txtPhDurR"
        Me.txtPhDurR.Location = New System.Drawing.Point(300, 220)
        Me.lblLeft.Text = "Left"
        Me.lblLeft.Location = New System.Drawing.Point(180, 15)
        Me.lblRight.Text = "Right"
        Me.lblRight.Location = New System.Drawing.Point(300, 15)
        Me.lblPhDurL.Location = New System.Drawing.Point(180, 250)
        Me.lblPhDurR.Location = New System.Drawing.Point(300, 250)
        Me.lblPhDurQuantized.Text = "Quantized"
        Me.lblPhDurQuantized.Location = New System.Drawing.Point(10, 250)
        Me.tabSignal.Controls.AddRange(New System.Windows.Forms.Control() {Me.lblAmp, Me.txtAmpL, Me.txtAmpR, Me.lblSPLOffset, Me.txtSPLOffsetL, Me.txtSPLOffsetR, Me.lblCenterFreq, Me.txtCenterFreqL, Me.txtCenterFreqR, Me.lblBandwidth, Me.txtBandwidthL, Me.txtBandwidthR, Me.lblTHR, Me.txtTHRL, Me.txtTHRR, Me.lblMCL, Me.txtMCLL, Me.txtMCLR, Me.lblPhDur, Me.txtPhDurL, Me.txtPhDurR, Me.lblLeft, Me.lblRight, Me.lblPhDurL, Me.lblPhDurR, Me.lblPhDurQuantized})
        '
        'tabSettings
        '
        Me.tabSettings.Controls.AddRange(New System.Windows.Forms.Control() {Me.tabGeneral, Me.tabConstants, Me.tabVariables, Me.tabSignal})
        Me.tabSettings.Location = New System.Drawing.Point(5, 5)
        Me.tabSettings.Size = New System.Drawing.Size(690, 400)
        Me.tabSettings.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left Or System.Windows.Forms.AnchorStyles.Right
        '
        'btnOK, btnCancel
        '
        Me.btnOK.Text = "OK"
        Me.btnOK.Location = New System.Drawing.Point(500, 415)
        Me.btnOK.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.Text = "Cancel"
        Me.btnCancel.Location = New System.Drawing.Point(600, 415)
        Me.btnCancel.Anchor = System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        '
        'frmSettings
        '
        Me.AcceptButton = Me.btnOK
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(700, 450)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.tabSettings, Me.btnOK, Me.btnCancel})
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Settings"
    End Sub

    Friend WithEvents lblAmp As System.Windows.Forms.Label
    Friend WithEvents txtAmpL As System.Windows.Forms.TextBox
    Friend WithEvents txtAmpR As System.Windows.Forms.TextBox
    Friend WithEvents lblSPLOffset As System.Windows.Forms.Label
    Friend WithEvents txtSPLOffsetL As System.Windows.Forms.TextBox
    Friend WithEvents txtSPLOffsetR As System.Windows.Forms.TextBox
    Friend WithEvents lblCenterFreq As System.Windows.Forms.Label
    Friend WithEvents txtCenterFreqL As System.Windows.Forms.TextBox
    Friend WithEvents txtCenterFreqR As System.Windows.Forms.TextBox
    Friend WithEvents lblBandwidth As System.Windows.Forms.Label
    Friend WithEvents txtBandwidthL As System.Windows.Forms.TextBox
    Friend WithEvents txtBandwidthR As System.Windows.Forms.TextBox
    Friend WithEvents lblTHR As System.Windows.Forms.Label
    Friend WithEvents txtTHRL As System.Windows.Forms.TextBox
    Friend WithEvents txtTHRR As System.Windows.Forms.TextBox
    Friend WithEvents lblMCL As System.Windows.Forms.Label
    Friend WithEvents txtMCLL As System.Windows.Forms.TextBox
    Friend WithEvents txtMCLR As System.Windows.Forms.TextBox
    Friend WithEvents lblPhDur As System.Windows.Forms.Label
    Friend WithEvents txtPhDurL As System.Windows.Forms.TextBox
    Friend WithEvents txtPhDurR As System.Windows.Forms.TextBox
    Friend WithEvents lblPhDurL As System.Windows.Forms.Label
    Friend WithEvents lblPhDurR As System.Windows.Forms.Label
    Friend WithEvents lblPhDurQuantized As System.Windows.Forms.Label
    Friend WithEvents lblLeft As System.Windows.Forms.Label
    Friend WithEvents lblRight As System.Windows.Forms.Label
    Friend WithEvents tabSettings As System.Windows.Forms.TabControl
    Friend WithEvents tabGeneral As System.Windows.Forms.TabPage
    Friend WithEvents tabConstants As System.Windows.Forms.TabPage
    Friend WithEvents tabVariables As System.Windows.Forms.TabPage
    Friend WithEvents tabSignal As System.Windows.Forms.TabPage
    Friend WithEvents lblExpType As System.Windows.Forms.Label
    Friend WithEvents lblOutput As System.Windows.Forms.Label
    Friend WithEvents lblDataDir As System.Windows.Forms.Label
    Friend WithEvents cmbExpType As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOutput As System.Windows.Forms.ComboBox
    Friend WithEvents txtDataDir As System.Windows.Forms.TextBox
    Friend WithEvents btnDataDir As System.Windows.Forms.Button
    Friend WithEvents dgvConstants As System.Windows.Forms.DataGridView
    Friend WithEvents dgvVariables As System.Windows.Forms.DataGridView
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
End Class
