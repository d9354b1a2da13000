<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmExp
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblRequest = New System.Windows.Forms.Label()
        Me.pnlIntervals = New System.Windows.Forms.FlowLayoutPanel()
        Me.pnlButtons = New System.Windows.Forms.FlowLayoutPanel()
        Me.btnNext = New System.Windows.Forms.Button()
        Me.prgProgress = New System.Windows.Forms.ProgressBar()
        Me.lblProgress = New System.Windows.Forms.Label()
        '
        'lblRequest
        '
        Me.lblRequest.Dock = System.Windows.Forms.DockStyle.Top
        Me.lblRequest.Height = 120
        Me.lblRequest.Font = New System.Drawing.Font("Sans", 20.0!)
        Me.lblRequest.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'pnlIntervals
        '
        Me.pnlIntervals.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnlIntervals.Height = 60
        Me.pnlIntervals.Padding = New System.Windows.Forms.Padding(20, 5, 20, 5)
        '
        'pnlButtons
        '
        Me.pnlButtons.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pnlButtons.Padding = New System.Windows.Forms.Padding(20)
        '
        'btnNext
        '
        Me.btnNext.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnNext.Height = 50
        Me.btnNext.Font = New System.Drawing.Font("Sans", 14.0!)
        '
        'prgProgress
        '
        Me.prgProgress.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.prgProgress.Maximum = 100
        '
        'lblProgress
        '
        Me.lblProgress.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.lblProgress.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        '
        'frmExp
        '
        Me.ClientSize = New System.Drawing.Size(800, 600)
        Me.Controls.Add(Me.pnlButtons)
        Me.Controls.Add(Me.pnlIntervals)
        Me.Controls.Add(Me.lblRequest)
        Me.Controls.Add(Me.btnNext)
        Me.Controls.Add(Me.lblProgress)
        Me.Controls.Add(Me.prgProgress)
        Me.KeyPreview = True
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Experiment"
    End Sub

    Friend WithEvents lblRequest As System.Windows.Forms.Label
    Friend WithEvents pnlIntervals As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents pnlButtons As System.Windows.Forms.FlowLayoutPanel
    Friend WithEvents btnNext As System.Windows.Forms.Button
    Friend WithEvents prgProgress As System.Windows.Forms.ProgressBar
    Friend WithEvents lblProgress As System.Windows.Forms.Label
End Class
