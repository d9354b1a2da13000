''' <summary>
''' The main window: the item list, the result list, the commands that run the experiment's hooks
''' (Events, Result) and the status bar.
''' </summary>
Friend Class frmMain

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The grid is attached before the experiment's OnLoad hook runs, so items the hook puts in the
    ''' list are shown. ShowConnection then reflects gblnOutputStable as these calls left it.
    ''' </summary>
    Private Sub frmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.Icon = My.Resources.Icon
        ItemList.Grid = dgvItemList
        ExpSuite.Events.OnLoad()
        INISettings.SetDefaults()
        ShowConnection()
        SetStatus("Ready")
    End Sub

    ''' <summary>
    ''' Refresh repaints the status strip at once, so the text shows even while a long command keeps
    ''' the message loop busy.
    ''' </summary>
    Public Sub SetStatus(ByVal szText As String)
        lblStatus.Text = szText
        stsMain.Refresh()
    End Sub

    ''' <summary>
    ''' The value is clamped before the cast: 130 gives 100 and -5 gives 0. CInt rounds half to
    ''' even, so 42.5 gives 42.
    ''' </summary>
    Public Sub SetProgressbar(ByVal sngValue As Single)
        prgProgress.Value = CInt(Math.Max(0, Math.Min(100, sngValue)))
        stsMain.Refresh()
    End Sub

    ''' <summary>The entries of the result list, separated by ";"; entry i runs Result.Execute(i).</summary>
    Public Sub SetResultList(ByVal szList As String)
        ' Each entry's position in the list is the index that btnResult_Click passes to
        ' Result.Execute, so entry order matters. Split of "" gives one empty entry.
        lstResults.Items.Clear()
        lstResults.Items.AddRange(Split(szList, ";"))
    End Sub

    ''' <summary>
    ''' All three indicators depend only on gblnOutputStable.
    ''' </summary>
    Private Sub ShowConnection()
        lblConnection.Image = If(gblnOutputStable, My.Resources.connected, My.Resources.disconnected)
        lblConnection.Text = If(gblnOutputStable, "Connected", "Disconnected")
        lblOutput.Image = If(gblnOutputStable, My.Resources.network_idle, My.Resources.network_offline)
    End Sub

    ''' <summary>Starts a command: clears Stop and the progress bar.</summary>
    Private Sub BeginCommand()
        ' A Stop or Escape left over from an earlier command would otherwise end this command at
        ' once.
        gblnCancel = False
        prgProgress.Value = 0
    End Sub

    Private ReadOnly Property SelectedRow As Integer
        Get
            ' With no current cell, for example when the list is empty, row 0 is returned.
            If dgvItemList.CurrentCell Is Nothing Then Return 0
            Return dgvItemList.CurrentCell.RowIndex
        End Get
    End Property

    Private Sub frmMain_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        ' Only the flag is set here; the running command must check gblnCancel to stop.
        If e.KeyCode = Keys.Escape Then gblnCancel = True
    End Sub

    Private Sub mnuStop_Click(sender As Object, e As EventArgs) Handles mnuStop.Click
        gblnCancel = True
    End Sub

    Private Sub mnuExit_Click(sender As Object, e As EventArgs) Handles mnuExit.Click
        Me.Close()
    End Sub

    Private Sub mnuOpen_Click(sender As Object, e As EventArgs) Handles mnuOpen.Click
        Dim szError As String
        Using dlg As New OpenFileDialog With {.Filter = "Item list (*." & ItemListExtension & ")|*." & ItemListExtension & "|All files|*.*", .InitialDirectory = gszCurrentDir}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            ' ReadItemListFile returns "" or an error text. A non-empty text counts as True here
            ' and ends the command before the current directory changes.
            szError = INISettings.ReadItemListFile(dlg.FileName)
            If Len(szError) Then
                MsgBox(szError, MsgBoxStyle.Critical, "Open Item List")
                Exit Sub
            End If
            gszCurrentDir = IO.Path.GetDirectoryName(dlg.FileName)
            ItemList.SetOptimalColWidth()
            SetStatus("Item list opened: " & dlg.FileName)
        End Using
    End Sub

    Private Sub mnuSave_Click(sender As Object, e As EventArgs) Handles mnuSave.Click
        Dim szError As String
        ' DefaultExt adds the extension when the typed name has none.
        Using dlg As New SaveFileDialog With {.Filter = "Item list (*." & ItemListExtension & ")|*." & ItemListExtension, .DefaultExt = ItemListExtension, .InitialDirectory = gszCurrentDir}
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            szError = INISettings.WriteItemListFile(dlg.FileName)
            If Len(szError) Then
                MsgBox(szError, MsgBoxStyle.Critical, "Save Item List")
                Exit Sub
            End If
            gszCurrentDir = IO.Path.GetDirectoryName(dlg.FileName)
            SetStatus("Item list saved: " & dlg.FileName)
        End Using
    End Sub

    Private Sub mnuSettings_Click(sender As Object, e As EventArgs) Handles mnuSettings.Click
        frmSettings.ShowDialog(Me)
    End Sub

    Private Sub mnuCreateItemList_Click(sender As Object, e As EventArgs) Handles mnuCreateItemList.Click
        BeginCommand()
        ' The status is updated only when the hook returns 0.
        If ExpSuite.Events.OnCreateItemList() = 0 Then SetStatus("Item list created: " & TStr(ItemList.ItemCount) & " items")
    End Sub

    Private Sub mnuCreateAllStimuli_Click(sender As Object, e As EventArgs) Handles mnuCreateAllStimuli.Click
        BeginCommand()
        ExpSuite.Events.OnCreateAllStimuli()
    End Sub

    Private Sub mnuStimulateSelected_Click(sender As Object, e As EventArgs) Handles mnuStimulateSelected.Click
        ' lTO, szLeft and szRight are handed to the hook and not read again here.
        Dim lTO As Integer, szLeft As String = "", szRight As String = "", szError As String
        BeginCommand()
        ' The transmit image shows while the hook runs; ShowConnection puts back the image that
        ' matches the connection state.
        lblOutput.Image = My.Resources.network_transmit_receive
        szError = ExpSuite.Events.OnStimulateSelected(SelectedRow, lTO, szLeft, szRight)
        ShowConnection()
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical, "Stimulate Selected")
        ElseIf Not gblnCancel Then
            ' SelectedRow is read again after the hook and is 0-based, so row 0 shows as "Item 1".
            SetStatus("Item " & TStr(SelectedRow + 1) & " stimulated")
        End If
    End Sub

    Private Sub mnuStimulateAll_Click(sender As Object, e As EventArgs) Handles mnuStimulateAll.Click
        BeginCommand()
        lblOutput.Image = My.Resources.network_transmit_receive
        ExpSuite.Events.OnStimulateAll()
        ShowConnection()
    End Sub

    Private Sub mnuStartExperiment_Click(sender As Object, e As EventArgs) Handles mnuStartExperiment.Click
        ' The row is taken before the hook runs, so the experiment starts at the row selected when
        ' the command began.
        Dim szError As String, lRow As Integer = SelectedRow
        BeginCommand()
        ExpSuite.Events.OnExpShow(glExpType, grectExp, CType(glExpFlags, frmExp.EXPFLAGS))
        ' If the hook did not show the experiment window, the command ends here.
        If Not frmExp.Visible Then Exit Sub
        ItemList.ItemIndex = lRow
        szError = ExpSuite.Events.OnStartExperiment(lRow)
        ' The end screen and the hide happen whether or not an error came back, before any message
        ' box.
        frmExp.ShowEndScreen()
        frmExp.Hide()
        If Len(szError) Then MsgBox(szError, MsgBoxStyle.Critical, "Experiment")
    End Sub

    Private Sub mnuConnect_Click(sender As Object, e As EventArgs) Handles mnuConnect.Click
        Dim szError As String
        BeginCommand()
        SetStatus("Connecting...")
        ' Each device opens only when the one before returned "", so the first error stops the
        ' chain. gblnOutputStable becomes True only when all four open.
        szError = Output.Open()
        If szError = "" Then szError = STIM.OpenMatlab()
        If szError = "" Then szError = Tracker.Open()
        If szError = "" Then szError = ViWo.Open()
        gblnOutputStable = (szError = "")
        ShowConnection()
        If Len(szError) Then
            SetStatus("Not connected")
            MsgBox(szError, MsgBoxStyle.Critical, "Connect")
            Exit Sub
        End If
        ' The experiment's OnConnect hook runs only after every device opened.
        ExpSuite.Events.OnConnect()
        SetStatus("Connected")
    End Sub

    Private Sub mnuDisconnect_Click(sender As Object, e As EventArgs) Handles mnuDisconnect.Click
        ' The hook runs before the devices close. The connection flag is cleared unconditionally.
        ExpSuite.Events.OnDisconnect()
        Output.Close()
        STIM.CloseMatlab()
        ViWo.Close()
        gblnOutputStable = False
        ShowConnection()
        SetStatus("Disconnected")
    End Sub

    Private Sub btnResult_Click(sender As Object, e As EventArgs) Handles btnResult.Click, lstResults.DoubleClick
        ' This handler serves both the button and a double-click; SelectedIndex is -1 when nothing
        ' is selected.
        If lstResults.SelectedIndex < 0 Then Exit Sub
        BeginCommand()
        Result.Execute(lstResults.SelectedIndex)
        ' The window is hidden in case the result run showed the experiment window.
        If frmExp.Visible Then frmExp.Hide()
    End Sub

End Class
