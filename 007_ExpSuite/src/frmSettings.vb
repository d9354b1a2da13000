''' <summary>
''' The settings dialog: experiment type, output device, data directory, constants, variables and
''' the signal channels. The experiment's hooks (set by Events.OnLoad) are called as the person
''' works: OnLoad when it opens, OnExpTypeChange and OnOutputDeviceChange on a change of type or
''' output, OnChange when a value changes, OnSet on OK. Cancel leaves the settings as they were.
''' </summary>
Friend Class frmSettings

    Public Delegate Sub OnEventCallback()
    Public Delegate Sub OnChangeCallback(ByVal lExpType As Integer)
    Public Delegate Sub OnExpTypeCallback(ByVal lOld As Integer, ByVal lNew As Integer)
    Public Delegate Sub OnOutputDeviceChangeCallback(ByVal lOld As STIM.GENMODE, ByVal lNew As STIM.GENMODE)

    ''' <summary>
    ''' Each hook stays Nothing until its setter is called, and every call site checks for Nothing.
    ''' </summary>
    Private mcbOnLoad As OnEventCallback
    Private mcbOnSet As OnEventCallback
    Private mcbOnChange As OnChangeCallback
    Private mcbOnExpType As OnExpTypeCallback
    Private mcbOnOutputDeviceChange As OnOutputDeviceChangeCallback

    ''' <summary>
    ''' These are copies of the definitions, taken each time the dialog opens. While mconstBackup is
    ''' not Nothing, the session has not been confirmed with OK, and FormClosing restores from these
    ''' copies.
    ''' </summary>
    Private mconstBackup() As EXPCONSTANT
    Private mvarBackup() As EXPVARIABLE
    ''' <summary>
    ''' These hold the type and output the grids currently show. They serve as the "old" value
    ''' passed to the hooks and can differ from glExpType and gStimOutput until OK.
    ''' </summary>
    Private mlExpTypeShown As Integer
    Private mOutputShown As STIM.GENMODE
    ''' <summary>
    ''' While True, the change handlers return without calling any hook, so filling controls from
    ''' code is not taken as the person's change.
    ''' </summary>
    Private mblnFilling As Boolean

    Public Sub New()
        InitializeComponent()
        ' Both grids get the same four columns; only column 1, the value, can be edited.
        For Each dgv As DataGridView In {dgvConstants, dgvVariables}
            dgv.AllowUserToAddRows = False
            dgv.RowHeadersVisible = False
            dgv.ColumnCount = 4
            dgv.Columns(0).HeaderText = "Name"
            dgv.Columns(1).HeaderText = If(dgv Is dgvVariables, "Values (separated by ;)", "Value")
            dgv.Columns(2).HeaderText = "Unit"
            dgv.Columns(3).HeaderText = "Description"
            dgv.Columns(0).ReadOnly = True
            dgv.Columns(2).ReadOnly = True
            dgv.Columns(3).ReadOnly = True
            dgv.Columns(1).Width = 200
            dgv.Columns(3).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        Next
        ' SelectedIndex is cast to STIM.GENMODE, so the order of these entries must follow the
        ' enum's values.
        cmbOutput.Items.AddRange({"Acoustical", "Acoustical (Unity)", "Electrical (RIB2)"})
    End Sub

    Public Sub SetOnLoadCallback(ByVal cb As OnEventCallback)
        mcbOnLoad = cb
    End Sub

    Public Sub SetOnSetCallback(ByVal cb As OnEventCallback)
        mcbOnSet = cb
    End Sub

    Public Sub SetOnChangeCallback(ByVal cb As OnChangeCallback)
        mcbOnChange = cb
    End Sub

    Public Sub SetOnExpTypeCallback(ByVal cb As OnExpTypeCallback)
        mcbOnExpType = cb
    End Sub

    Public Sub SetOnOutputDeviceChangeCallback(ByVal cb As OnOutputDeviceChangeCallback)
        mcbOnOutputDeviceChange = cb
    End Sub

    Private Sub frmSettings_VisibleChanged(sender As Object, e As EventArgs) Handles MyBase.VisibleChanged
        ' VisibleChanged also fires on hiding, so this work runs only when the dialog appears.
        If Not Me.Visible Then Exit Sub
        mconstBackup = CType(gconstExp.Clone(), EXPCONSTANT())
        mvarBackup = CType(gvarExp.Clone(), EXPVARIABLE())
        mblnFilling = True
        cmbExpType.Items.Clear()
        cmbExpType.Items.AddRange(gszExpTypeNames)
        ' These assignments raise SelectedIndexChanged, which returns early because mblnFilling is
        ' True.
        cmbExpType.SelectedIndex = glExpType
        cmbOutput.SelectedIndex = gStimOutput
        txtDataDir.Text = DataDirectory.Path(0)
        ' Constants show their value as stored; each variable's list of values is joined into one
        ' text.
        FillGrids(gconstExp.Select(Function(c) c.varValue).ToArray(), gvarExp.Select(Function(v) JoinList(v.varValue)).ToArray())
        For Each ear As String In {"L", "R"}
            ' Only element 0 of each ear's FREQPAR array is shown and edited.
            Dim fp As FREQPAR = If(ear = "L", gfreqParL, gfreqParR)(0)
            SignalBox("Amp", ear).Text = TStr(fp.sAmp)
            SignalBox("SPLOffset", ear).Text = TStr(fp.sSPLOffset)
            SignalBox("CenterFreq", ear).Text = TStr(fp.sCenterFreq)
            SignalBox("Bandwidth", ear).Text = TStr(fp.sBandwidth)
            SignalBox("THR", ear).Text = TStr(fp.sTHR)
            SignalBox("MCL", ear).Text = TStr(fp.sMCL)
            SignalBox("PhDur", ear).Text = TStr(fp.sPhDur)
        Next
        ' The shown type and output are recorded after filling, so later combo changes are
        ' compared against them.
        mlExpTypeShown = glExpType
        mOutputShown = gStimOutput
        mblnFilling = False
        ' OnLoad is called last, after every control holds its value.
        If mcbOnLoad IsNot Nothing Then mcbOnLoad()
    End Sub

    Private Function SignalBox(ByVal szName As String, ByVal szEar As String) As TextBox
        ' The box is found by name among tabSignal's direct children: ("Amp", "L") looks up
        ' txtAmpL.
        Return CType(tabSignal.Controls("txt" & szName & szEar), TextBox)
    End Function

    ''' <summary>Shows the definitions of the constants and variables with the values given.</summary>
    Private Sub FillGrids(ByVal szConst() As String, ByVal szVar() As String)
        Dim lIndex As Integer
        ' Rows are rebuilt from the current definitions, and the values are matched by index:
        ' szConst(i) goes with gconstExp(i). Each array must therefore have at least as many
        ' entries as its definitions.
        mblnFilling = True
        dgvConstants.Rows.Clear()
        For lIndex = 0 To GetUbound(gconstExp)
            With gconstExp(lIndex)
                AddRow(dgvConstants, .szName, szConst(lIndex), .szUnit, .szDescription, .Flags)
            End With
        Next
        dgvVariables.Rows.Clear()
        For lIndex = 0 To GetUbound(gvarExp)
            With gvarExp(lIndex)
                AddRow(dgvVariables, .szName, szVar(lIndex), .szUnit, .szDescription, .Flags)
            End With
        Next
        mblnFilling = False
    End Sub

    Private Sub AddRow(ByVal dgv As DataGridView, ByVal szName As String, ByVal szValue As String, ByVal szUnit As String, ByVal szDescription As String, ByVal Flags As VariableFlags)
        ' Appending "" turns a Nothing description into "", and line breaks are flattened so the
        ' description stays on one line.
        Dim lRow As Integer = dgv.Rows.Add(szName, szValue, szUnit, Replace(szDescription & "", vbNewLine, " "))
        If (Flags And VariableFlags.vfDisabled) <> 0 Then
            dgv.Rows(lRow).ReadOnly = True
            dgv.Rows(lRow).DefaultCellStyle.ForeColor = Color.Gray
        End If
    End Sub

    Private Function GridValues(ByVal dgv As DataGridView) As String()
        ' Empty cells give "" because CStr(Nothing) & "" is "". There is one string per row, in
        ' row order.
        Return dgv.Rows.Cast(Of DataGridViewRow).Select(Function(r) CStr(r.Cells(1).Value) & "").ToArray()
    End Function

    Private Sub cmbExpType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbExpType.SelectedIndexChanged
        ' This also skips re-selecting the type already shown.
        If mblnFilling OrElse cmbExpType.SelectedIndex = mlExpTypeShown Then Exit Sub
        ' The typed values are read before the hook, which may change the definitions; FillGrids
        ' then shows the new definitions with those values placed by index. For example, a change
        ' from type 0 to 2 calls the hook with (0, 2).
        Dim szConst() As String = GridValues(dgvConstants), szVar() As String = GridValues(dgvVariables)
        If mcbOnExpType IsNot Nothing Then mcbOnExpType(mlExpTypeShown, cmbExpType.SelectedIndex)
        mlExpTypeShown = cmbExpType.SelectedIndex
        FillGrids(szConst, szVar)
    End Sub

    Private Sub cmbOutput_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cmbOutput.SelectedIndexChanged
        If mblnFilling OrElse cmbOutput.SelectedIndex = mOutputShown Then Exit Sub
        ' This follows the same order as the type change: read the values, tell the hook, record
        ' the new output, then rebuild the grids.
        Dim szConst() As String = GridValues(dgvConstants), szVar() As String = GridValues(dgvVariables)
        If mcbOnOutputDeviceChange IsNot Nothing Then mcbOnOutputDeviceChange(mOutputShown, CType(cmbOutput.SelectedIndex, STIM.GENMODE))
        mOutputShown = CType(cmbOutput.SelectedIndex, STIM.GENMODE)
        FillGrids(szConst, szVar)
    End Sub

    Private Sub Value_Changed(sender As Object, e As EventArgs) Handles dgvConstants.CellValueChanged, dgvVariables.CellValueChanged,
            txtAmpL.TextChanged, txtAmpR.TextChanged, txtSPLOffsetL.TextChanged, txtSPLOffsetR.TextChanged, txtDataDir.TextChanged
        ' The hook gets the type selected in the dialog, which may differ from glExpType until OK.
        If Not mblnFilling AndAlso mcbOnChange IsNot Nothing Then mcbOnChange(cmbExpType.SelectedIndex)
    End Sub

    Private Sub btnDataDir_Click(sender As Object, e As EventArgs) Handles btnDataDir.Click
        Using dlg As New FolderBrowserDialog With {.SelectedPath = txtDataDir.Text}
            If dlg.ShowDialog(Me) = DialogResult.OK Then txtDataDir.Text = dlg.SelectedPath
        End Using
    End Sub

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        ' Every check runs before anything is stored, and the errors are collected into one
        ' message. On any error the dialog stays open and nothing global changes.
        Dim szError As String = "", lIndex As Integer
        Dim szConst() As String = GridValues(dgvConstants), szVar() As String = GridValues(dgvVariables)
        For lIndex = 0 To GetUbound(gconstExp)
            With gconstExp(lIndex)
                szError &= CheckValue("Constant " & .szName, Trim(szConst(lIndex)), .Flags, .dMin, .dMax)
            End With
        Next
        For lIndex = 0 To GetUbound(gvarExp)
            ' Each ";"-separated value of a variable is checked on its own; when SplitList returns
            ' Nothing, there is nothing to check.
            For Each szValue As String In If(SplitList(szVar(lIndex)), {})
                With gvarExp(lIndex)
                    szError &= CheckValue("Variable " & .szName, szValue, .Flags, .dMin, .dMax)
                End With
            Next
        Next
        For Each txt As TextBox In tabSignal.Controls.OfType(Of TextBox)()
            ' The label drops the "txt" prefix, so txtAmpL gives "Signal AmpL". Only visible boxes
            ' are checked.
            If txt.Visible Then szError &= CheckValue("Signal " & txt.Name.Substring(3), txt.Text, VariableFlags.vfNumeric Or VariableFlags.vfNegative, 0, 0)
        Next
        ' An empty data directory passes this check.
        If txtDataDir.Text <> "" AndAlso Not IO.Directory.Exists(txtDataDir.Text) Then szError &= "Data directory '" & txtDataDir.Text & "' not existing." & vbNewLine
        If szError <> "" Then
            MsgBox(szError, MsgBoxStyle.Exclamation, "Settings")
            Exit Sub
        End If
        For lIndex = 0 To GetUbound(gconstExp)
            ' Constants are stored trimmed; variables are stored as their split list.
            gconstExp(lIndex).varValue = Trim(szConst(lIndex))
        Next
        For lIndex = 0 To GetUbound(gvarExp)
            gvarExp(lIndex).varValue = SplitList(szVar(lIndex))
        Next
        For Each ear As String In {"L", "R"}
            ' Val takes the leading number of each text. Hidden boxes were not checked, so an
            ' empty one gives 0.
            Dim fp As FREQPAR = New FREQPAR With {.sAmp = Val(SignalBox("Amp", ear).Text), .sSPLOffset = Val(SignalBox("SPLOffset", ear).Text),
                .sCenterFreq = Val(SignalBox("CenterFreq", ear).Text), .sBandwidth = Val(SignalBox("Bandwidth", ear).Text),
                .sTHR = Val(SignalBox("THR", ear).Text), .sMCL = Val(SignalBox("MCL", ear).Text), .sPhDur = Val(SignalBox("PhDur", ear).Text)}
            If ear = "L" Then gfreqParL(0) = fp Else gfreqParR(0) = fp
        Next
        glExpType = cmbExpType.SelectedIndex
        gStimOutput = CType(cmbOutput.SelectedIndex, STIM.GENMODE)
        DataDirectory.Path(0) = txtDataDir.Text
        ' Clearing the backup before the hook and the close marks the session as confirmed, so
        ' FormClosing does not restore the definitions.
        mconstBackup = Nothing
        If mcbOnSet IsNot Nothing Then mcbOnSet()
        ' Setting DialogResult closes the modal dialog, which raises FormClosing.
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>Cancel: the hooks hear of the way back, then the definitions are restored.</summary>
    Private Sub frmSettings_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        ' After OK the backup is Nothing and nothing is undone.
        If mconstBackup Is Nothing Then Exit Sub
        ' The hooks are told of a change from the shown value back to the stored one, output
        ' first, then type. For example, if glExpType is 1 and type 3 is shown, the type hook gets
        ' (3, 1). Type, output, data directory and signal values are written only on OK, so only
        ' the definitions need restoring.
        If mOutputShown <> gStimOutput AndAlso mcbOnOutputDeviceChange IsNot Nothing Then mcbOnOutputDeviceChange(mOutputShown, gStimOutput)
        If mlExpTypeShown <> glExpType AndAlso mcbOnExpType IsNot Nothing Then mcbOnExpType(mlExpTypeShown, glExpType)
        gconstExp = mconstBackup
        gvarExp = mvarBackup
        mconstBackup = Nothing
    End Sub

End Class
