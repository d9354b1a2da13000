<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmResult
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.dgvResults = New System.Windows.Forms.DataGridView()
        Me.lblPostFix = New System.Windows.Forms.Label()
        '
        'dgvResults
        '
        Me.dgvResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvResults.ReadOnly = True
        '
        'lblPostFix
        '
        Me.lblPostFix.Dock = System.Windows.Forms.DockStyle.Bottom
        '
        'frmResult
        '
        Me.ClientSize = New System.Drawing.Size(600, 400)
        Me.Controls.Add(Me.dgvResults)
        Me.Controls.Add(Me.lblPostFix)
        Me.Text = "Results"
    End Sub

    Friend WithEvents dgvResults As System.Windows.Forms.DataGridView
    Friend WithEvents lblPostFix As System.Windows.Forms.Label
End Class
