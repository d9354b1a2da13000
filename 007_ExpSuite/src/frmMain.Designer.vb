<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mnuMain = New System.Windows.Forms.MenuStrip()
        Me.mnuFile = New System.Windows.Forms.ToolStripMenuItem("&File")
        Me.mnuOpen = New System.Windows.Forms.ToolStripMenuItem("&Open Item List...")
        Me.mnuSave = New System.Windows.Forms.ToolStripMenuItem("&Save Item List...")
        Me.mnuExit = New System.Windows.Forms.ToolStripMenuItem("E&xit")
        Me.mnuSettings = New System.Windows.Forms.ToolStripMenuItem("S&ettings...")
        Me.mnuExperiment = New System.Windows.Forms.ToolStripMenuItem("E&xperiment")
        Me.mnuCreateItemList = New System.Windows.Forms.ToolStripMenuItem("Create &Item List")
        Me.mnuCreateAllStimuli = New System.Windows.Forms.ToolStripMenuItem("Create &All Stimuli")
        Me.mnuStimulateSelected = New System.Windows.Forms.ToolStripMenuItem("Stimulate &Selected")
        Me.mnuStimulateAll = New System.Windows.Forms.ToolStripMenuItem("Stimulate A&ll")
        Me.mnuStartExperiment = New System.Windows.Forms.ToolStripMenuItem("Start &Experiment")
        Me.mnuStop = New System.Windows.Forms.ToolStripMenuItem("S&top")
        Me.mnuOutput = New System.Windows.Forms.ToolStripMenuItem("&Output")
        Me.mnuConnect = New System.Windows.Forms.ToolStripMenuItem("&Connect")
        Me.mnuDisconnect = New System.Windows.Forms.ToolStripMenuItem("&Disconnect")
        Me.splMain = New System.Windows.Forms.SplitContainer()
        Me.dgvItemList = New System.Windows.Forms.DataGridView()
        Me.lstResults = New System.Windows.Forms.ListBox()
        Me.btnResult = New System.Windows.Forms.Button()
        Me.stsMain = New System.Windows.Forms.StatusStrip()
        Me.lblStatus = New System.Windows.Forms.ToolStripStatusLabel()
        Me.prgProgress = New System.Windows.Forms.ToolStripProgressBar()
        Me.lblOutput = New System.Windows.Forms.ToolStripStatusLabel()
        Me.lblConnection = New System.Windows.Forms.ToolStripStatusLabel()
        '
        'mnuMain
        '
        Me.mnuFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuOpen, Me.mnuSave, Me.mnuExit})
        Me.mnuExperiment.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuCreateItemList, Me.mnuCreateAllStimuli, Me.mnuStimulateSelected, Me.mnuStimulateAll, Me.mnuStartExperiment, Me.mnuStop})
        Me.mnuOutput.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuConnect, Me.mnuDisconnect})
        Me.mnuMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuFile, Me.mnuSettings, Me.mnuExperiment, Me.mnuOutput})
        Me.mnuStop.ShortcutKeys = System.Windows.Forms.Keys.Control Or System.Windows.Forms.Keys.T
        '
        'splMain
        '
        Me.splMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splMain.SplitterDistance = 700
        Me.splMain.Panel1.Controls.Add(Me.dgvItemList)
        Me.splMain.Panel2.Controls.Add(Me.lstResults)
        Me.splMain.Panel2.Controls.Add(Me.btnResult)
        '
        'dgvItemList
        '
        Me.dgvItemList.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgvItemList.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.dgvItemList.RowHeadersWidth = 60
        '
        'lstResults
        '
        Me.lstResults.Dock = System.Windows.Forms.DockStyle.Fill
        Me.lstResults.IntegralHeight = False
        '
        'btnResult
        '
        Me.btnResult.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.btnResult.Text = "&Run Result"
        '
        'stsMain
        '
        Me.lblStatus.Spring = True
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.prgProgress.Maximum = 100
        Me.stsMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.lblStatus, Me.prgProgress, Me.lblOutput, Me.lblConnection})
        '
        'frmMain
        '
        Me.ClientSize = New System.Drawing.Size(1000, 600)
        Me.Controls.Add(Me.splMain)
        Me.Controls.Add(Me.stsMain)
        Me.Controls.Add(Me.mnuMain)
        Me.MainMenuStrip = Me.mnuMain
        Me.KeyPreview = True
        Me.Text = "ExpSuite"
    End Sub

    Friend WithEvents mnuMain As System.Windows.Forms.MenuStrip
    Friend WithEvents mnuFile As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOpen As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSave As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExit As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuSettings As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuExperiment As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCreateItemList As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuCreateAllStimuli As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStimulateSelected As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStimulateAll As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStartExperiment As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuStop As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuOutput As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuConnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents mnuDisconnect As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents splMain As System.Windows.Forms.SplitContainer
    Friend WithEvents dgvItemList As System.Windows.Forms.DataGridView
    Friend WithEvents lstResults As System.Windows.Forms.ListBox
    Friend WithEvents btnResult As System.Windows.Forms.Button
    Friend WithEvents stsMain As System.Windows.Forms.StatusStrip
    Friend WithEvents lblStatus As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents prgProgress As System.Windows.Forms.ToolStripProgressBar
    Friend WithEvents lblOutput As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents lblConnection As System.Windows.Forms.ToolStripStatusLabel
End Class
