' Turns the rows of the global ItemList into per-condition results and either shows them in a
' results table form or plots them through STIM.Matlab. Execute picks a routine from the
' experiment type and the chosen menu index. Each table or plot routine follows the same order:
' copy the STATUS column into the row status for fresh rows, group accepted rows into conditions
' with CheckRepetition, trim and sort the array, then compute mean and standard deviation.
' ReCalcThrStdForItem sets glNtaCalc and writes THR and STD back into the selected rows;
' PlotStaircase and CalcThrStdForItem read that global.
Imports Microsoft.VisualBasic.Compatibility

''The class "Result" calculates results from the item list and processes and formats those results.
Module Result

    ''The procedure "Execute" is the only procedure that has to be called to process ALL results. Depending on the experiment type",
    ''it calls one or more functions to show a results table,  to show audiograms or to show psychometric functions.
    Sub Execute(ByRef lIndex As Integer)
        Dim frmM As New frmResult
        '---
        If ItemList.ItemCount <= 0 Then
            ' An empty list stops here, so every routine dispatched below can assume the item list
            ' has at least one row.
            MsgBox("No Items available in current item list!", MsgBoxStyle.Exclamation, "Results")
            Return
        End If
        '---
        Select Case glExpType
            ' The same index means a different action for each experiment type: index 1 shows the
            ' table for Hughson-Westlake but plots staircases for ATT. An index with no case for
            ' the current type does nothing, and so does an experiment type that is not listed.
            Case ExpTypeEnum.clsHughsonWestlake
                Select Case lIndex
                    Case 0 : PlotDBHL()
                    Case 1 : ShowResultsTable()
                    Case 2 : PlotStaircase()
                    Case 3 : ReCalcThrStdForItem()
                    Case 4 : PlotDBFS()
                End Select
            Case ExpTypeEnum.clsATT
                Select Case lIndex
                    Case 0 : ShowResultsTable()
                    Case 1 : PlotStaircase()
                    Case 2 : ReCalcThrStdForItem()
                End Select
            Case ExpTypeEnum.clsManualProcedureHL
                Select Case lIndex
                    Case 0 : PlotDBHL()
                    Case 1 : ShowResultsTable()
                    Case 2 : PlotDBFS()
                End Select
            Case ExpTypeEnum.clsManualProcedureFS
                Select Case lIndex
                    Case 0 : ShowResultsTable()
                End Select
            Case ExpTypeEnum.clsLPC
                Select Case lIndex
                    Case 0 : ShowResultsTable4()
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Results table for the LPC type, where a condition is a pair of left and right WAV files, not
    ''' a frequency and a channel. It fills Index, both file names, the repetition count, the mean
    ''' amplitude and its standard deviation.
    ''' </summary>
    Sub ShowResultsTable4()
        Dim frm1 As New frmResult
        Dim Items() As Item
        Dim i4, lRows, ctr, lNr As Integer
        Dim sTitle As String
        Dim s2 As String = ""
        Dim sMean, sStd As Double
        '---
        frm1.Init()
        Dim bolError As Boolean = False
        For i4 = 0 To ItemList.ItemCount - 1
            ' Only rows still marked Fresh take their status from the STATUS column ("0", "1" or
            ' "2"). This must run before CheckRepetition, which only accepts rows whose status is
            ' FinishedOK.
            If ItemList.ItemStatus(i4, "") = clsItemList.Status.Fresh Then
                If ItemList.Item(i4, "STATUS") = "0" Then ItemList.ItemStatus(i4, "") = clsItemList.Status.Processing
                If ItemList.Item(i4, "STATUS") = "1" Then ItemList.ItemStatus(i4, "") = clsItemList.Status.FinishedOK
                If ItemList.Item(i4, "STATUS") = "2" Then ItemList.ItemStatus(i4, "") = clsItemList.Status.FinishedError
            End If
        Next

        '---
        ReDim Items(ItemList.ItemCount - 1)
        ' The array is sized for the worst case of one condition per row. CheckRepetition returns
        ' the number of distinct conditions in lNr and fills only that many slots.
        CheckRepetition(Items, lNr)
        ' On zero conditions CheckRepetition has already shown its message, so this routine leaves
        ' without opening the form.
        If lNr = 0 Then Exit Sub
        ' Drops the unused slots, so that UBound(Items) + 1 is the number of conditions used for
        ' the table rows below.
        ReDim Preserve Items(lNr - 1)
        '-------------------------------------------------------------------------
        SortArray4(Items)
        frm1.Init()
        frm1.Text = "Results Table"
        With frm1.ResultList
            .AddCol("Index", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Select Case glExpType
                Case ExpTypeEnum.clsLPC
                    .AddCol("WAV File L", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("WAV File R", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Amp [dB FS]", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    sTitle = "Amp [dB FS]"
                    .AddCol("Std", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    s2 = "Amplitude Average [dB FS] and Standard Deviation for each condition."
            End Select

            '-----------------------------------
            .ItemCount = UBound(Items) + 1
            ' Rows follow the SortArray4 order, and the Index column numbers them from 1.
            For lRows = 0 To UBound(Items)
                .Item(lRows, 0) = TStr(lRows + 1)
                .Item(lRows, 1) = Items(lRows).szFileName
                .Item(lRows, 2) = Items(lRows).szFileName2
                .Item(lRows, 3) = TStr(Items(lRows).lNr)
                sMean = 0.0
                sStd = 0.0
                ' When the loop ends, ctr holds the upper bound plus one, which is the number of
                ' repetitions. The division that follows therefore gives the mean; for amplitudes
                ' -20 and -30, ctr ends at 2 and the mean is -25.
                For ctr = 0 To GetUbound(Items(lRows).sThreshold)
                    sMean = sMean + Items(lRows).sThreshold(ctr)
                Next
                sMean = sMean / ctr
                .Item(lRows, 4) = TStr(Math.Round(sMean, 2))

                ' Population standard deviation, divided by n and not n - 1. With -20 and -30 the
                ' squared deviations are 25 and 25, so the result is Sqrt(50 / 2) = 5.
                For ctr = 0 To GetUbound(Items(lRows).sThreshold)
                    sStd = sStd + (Math.Pow(Items(lRows).sThreshold(ctr) - sMean, 2))
                Next
                sStd = Math.Sqrt(sStd / ctr)
                .Item(lRows, 5) = TStr(Math.Round(sStd, 2))
            Next lRows
            '---
            frm1.Show()
            .SetOptimalColWidth()
        End With
        '---
        If bolError Then MsgBox("One or more errors occured when calculating levels in [dB FS]!", MsgBoxStyle.Critical, "Show Results Table")
    End Sub


    ''' <summary>
    ''' Exchange sort: every slot i is compared with every later slot and they swap when out of
    ''' order. The result is ordered by left file name, and by right file name where the left names
    ''' are equal. The function changes the array in place and returns Nothing.
    ''' </summary>
    Private Function SortArray4(ByRef ItemArr() As Item)
        Dim tmpItem(0) As Item
        '----------------------------------------------------
        Dim i, i2 As Integer
        ' Example with (B,x), (A,z), (A,y): slot 0 swaps with slot 1 to give (A,z), (B,x), (A,y).
        ' Slot 1 then swaps with slot 2 to give (A,z), (A,y), (B,x). The second pass puts y before
        ' z.
        For i = 0 To UBound(ItemArr) - 1
            For i2 = i + 1 To UBound(ItemArr)
                If ItemArr(i).szFileName = ItemArr(i2).szFileName Then
                    If ItemArr(i).szFileName2 > ItemArr(i2).szFileName2 Then
                        tmpItem(0) = ItemArr(i)
                        ItemArr(i) = ItemArr(i2)
                        ItemArr(i2) = tmpItem(0)
                    End If
                Else
                    If ItemArr(i).szFileName > ItemArr(i2).szFileName Then
                        tmpItem(0) = ItemArr(i)
                        ItemArr(i) = ItemArr(i2)
                        ItemArr(i2) = tmpItem(0)
                    End If
                End If
            Next
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes made-up results into the selected rows. While an experiment runs, it only appends
    ''' three positive responses to those rows. Otherwise it fills amplitude, turnaround, response,
    ''' THR and STD columns with random values.
    ''' </summary>
    Sub DEBUG_AGRA()
        Dim s2, s3, s6 As String
        Dim i2, i5, lIndex, i17 As Integer
        Dim dVal As Double
        '------------------------------------------------------------------------------------------------
        With ItemList
            ' During an experiment every selected row receives the RESPONSES text of the current
            ' row (ItemIndex) with " 1 1 1" added, not its own text.
            If gblnExperiment Then
                For i2 = 0 To .SelectedItems.Length - 1
                    lIndex = .SelectedItems(i2)
                    .Item(lIndex, "RESPONSES") = .Item(ItemList.ItemIndex, "RESPONSES") & " 1 1 1"
                Next
            Else
                For i2 = 0 To .SelectedItems.Length - 1
                    lIndex = .SelectedItems(i2)
                    ' The random walk starts from the row's starting level in dB HL.
                    dVal = Val(.Item(lIndex, "START [DB HL]"))

                    'generate some fake data
                    s2 = "30 30 30"
                    s6 = "30"
                    s3 = "1 1 1"
                    ' Gives glNta - 2 blocks of six steps. With the fixed three values at the
                    ' start and the three at the end, the amplitude list and the response list
                    ' both hold 6 * (glNta - 2) + 6 entries, so the two stay aligned.
                    For i5 = 1 To Config.glNta - 2
                        ' Reseeds the generator from the system timer before each block.
                        Randomize()
                        For i17 = 0 To 5
                            ' Rnd() lies in [0, 1), so each step moves the level by an amount in
                            ' [-20, 20).
                            dVal = dVal + 40 * Rnd() - 20
                            ' Levels beyond ±50 are halved so the walk stays near the range; for
                            ' example 62.4 becomes 31.2, while 42.37 is only rounded to 42.4.
                            If Math.Abs(dVal) > 50 Then
                                dVal = Math.Round(dVal / 2, 1)
                            Else
                                dVal = Math.Round(dVal, 1)
                            End If
                            s2 = s2 & " " & TStr(dVal)
                            ' Int(2 * Rnd()) is 0 or 1, which gives a random response for each
                            ' step.
                            s3 = s3 & " " & TStr(CInt(Int(2 * Rnd())))
                        Next
                        ' Adds one turnaround per block, so TURNAROUNDS holds glNta - 1 values
                        ' including the leading 30.
                        s6 = s6 & " " & TStr(dVal)
                    Next
                    s2 = s2 & " " & TStr(dVal) & " " & TStr(dVal) & " " & TStr(dVal)
                    s3 = s3 & " 1 1 1"

                    .Item(lIndex, "AMP [DB HL]") = s2
                    ' THR is the last level plus a random 0 to 5 dB, and STD is a random 0 to 10.
                    ' Both are rounded to two decimals.
                    .Item(lIndex, "THR") = TStr(Math.Round(dVal + Rnd() * 5, 2))
                    .Item(lIndex, "STD") = TStr(Math.Round(Rnd() * 10, 2))
                    .Item(lIndex, "TURNAROUNDS") = s6
                    .Item(lIndex, "RESPONSES") = s3
                    .Item(lIndex, "DESCRIPTION") = "!! DEBUG: FILLED !! " & .Item(lIndex, "DESCRIPTION")
                    ' The filled rows are marked as still processing. CheckRepetition only accepts
                    ' FinishedOK rows, so tables and plots skip these rows until their status
                    ' changes.
                    .Item(lIndex, "STATUS") = "0" 'processing
                    .ItemStatus(lIndex, "") = clsItemList.Status.Processing
                    .SetOptimalColWidth()
                Next
            End If
        End With
        '------------------------------------------------------------------------------------------------
    End Sub

    ''The function "ShowResultsTable" fills a ListView with values from an item list.
    Sub ShowResultsTable()
        ' Results table for the Hughson-Westlake, ATT and both manual procedure types. Each table
        ' row is one condition (frequency or WAV file, plus channel), with its repetition count,
        ' mean level and standard deviation.
        Dim frm1 As New frmResult
        Dim Items() As Item
        Dim sThrMean As Double
        Dim sStd As Double
        Dim i4, lRows, ctr, lNr As Integer
        Dim s1 As String
        Dim s2 As String = ""
        Dim i6 As Integer
        Dim bolError As Boolean = False
        '-------------------------------------------------------------------------
        frm1.Init()
        ' Copies the STATUS column into the row status for Fresh rows. This must happen before
        ' CheckRepetition, which keeps only FinishedOK rows.
        For i4 = 0 To ItemList.ItemCount - 1
            If ItemList.ItemStatus(i4, "") = clsItemList.Status.Fresh Then
                If ItemList.Item(i4, "STATUS") = "0" Then ItemList.ItemStatus(i4, "") = clsItemList.Status.Processing
                If ItemList.Item(i4, "STATUS") = "1" Then ItemList.ItemStatus(i4, "") = clsItemList.Status.FinishedOK
                If ItemList.Item(i4, "STATUS") = "2" Then ItemList.ItemStatus(i4, "") = clsItemList.Status.FinishedError
            End If
        Next
        '-------------------------------------------------------------------------
        ReDim Items(ItemList.ItemCount - 1)
        ' Worst-case size of one condition per item row; lNr returns how many were actually
        ' filled.
        CheckRepetition(Items, lNr)
        ' CheckRepetition has already told the user when nothing was valid.
        If lNr = 0 Then Exit Sub
        ' Trims to the filled conditions before sorting, so that empty slots take no part in the
        ' ordering.
        ReDim Preserve Items(lNr - 1)
        '-------------------------------------------------------------------------
        SortArray(Items)
        frm1.Init()
        frm1.Text = "Results Table"
        With frm1.ResultList
            ' Column layout depends on the type. Hughson-Westlake has seven columns, with dB HL
            ' and dB FS thresholds, so its Std column is 6. The other types have six columns with
            ' Std in column 5, as chosen through i6 below.
            .AddCol("Index", clsItemList.ItemListFlags.ifString, "", 0, 0)
            Select Case glExpType
                Case ExpTypeEnum.clsHughsonWestlake
                    .AddCol("Frequency", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Channel", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Thr [dB HL]", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Thr [dB FS]", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Std", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    s2 = "Threshold ([dB FS] and [dB HL]) and Standard Deviation for each condition."
                Case ExpTypeEnum.clsATT
                    .AddCol("WAV File", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Channel", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Thr [dB FS]", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Std", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    s2 = "Threshold [dB FS] and Standard Deviation for each condition."
                Case ExpTypeEnum.clsManualProcedureHL
                    .AddCol("Frequency", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Channel", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Amp [dB HL]", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    s1 = "Amp [dB HL]"
                    .AddCol("Std", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    s2 = "Amplitude Average [dB HL] and Standard Deviation for each condition."
                Case ExpTypeEnum.clsManualProcedureFS
                    .AddCol("WAV File", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Channel", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("# of Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    .AddCol("Amp [dB FS]", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    s1 = "Amp [dB FS]"
                    .AddCol("Std", clsItemList.ItemListFlags.ifString, "", 0, 0)
                    s2 = "Amplitude Average [dB FS] and Standard Deviation for each condition."
            End Select
            '-----------------------------------
            .ItemCount = UBound(Items) + 1
            ' Rows follow the SortArray order: channel first, then frequency or WAV file name.
            For lRows = 0 To UBound(Items)
                .Item(lRows, 0) = TStr(lRows + 1)
                ' Column 1 shows the frequency for the HL types and the WAV file name for the FS
                ' types.
                Select Case glExpType
                    Case ExpTypeEnum.clsHughsonWestlake, ExpTypeEnum.clsManualProcedureHL
                        .Item(lRows, 1) = TStr(Items(lRows).lFreq)
                    Case ExpTypeEnum.clsATT, ExpTypeEnum.clsManualProcedureFS
                        .Item(lRows, 1) = Items(lRows).szFileName
                End Select

                .Item(lRows, 2) = TStr(Items(lRows).lCh)
                .Item(lRows, 3) = TStr(Items(lRows).lNr)
                sThrMean = 0.0
                sStd = 0.0
                For ctr = 0 To GetUbound(Items(lRows).sThreshold)
                    sThrMean = sThrMean + Items(lRows).sThreshold(ctr)
                Next
                ' ctr equals the repetition count after the loop ends. For THR values 20, 25 and
                ' 30, ctr is 3 and the mean is 25.
                sThrMean = sThrMean / ctr
                .Item(lRows, 4) = TStr(Math.Round(sThrMean, 2))
                Select Case glExpType
                    Case ExpTypeEnum.clsHughsonWestlake
                        ' Only Hughson-Westlake gets an extra dB FS column, converted from the dB
                        ' HL mean at this frequency and channel. A NaN result marks the cell and
                        ' sets bolError; the message about it appears after the form is shown.
                        Dim sTmp As Double = GetDBFS(sThrMean, Items(lRows).lFreq, Items(lRows).lCh, -1)
                        If Double.IsNaN(sTmp) Then
                            bolError = True
                            .Item(lRows, 5) = "ERROR: [dB FS] could not be calculated!!!"
                        Else
                            .Item(lRows, 5) = TStr(Math.Round(sTmp, 2))
                        End If
                        ' i6 points to the Std column: 6 when the extra dB FS column exists, else
                        ' 5.
                        i6 = 6
                    Case ExpTypeEnum.clsATT, ExpTypeEnum.clsManualProcedureHL, ExpTypeEnum.clsManualProcedureFS
                        i6 = 5
                End Select
                For ctr = 0 To GetUbound(Items(lRows).sThreshold)
                    sStd = sStd + (Math.Pow(Items(lRows).sThreshold(ctr) - sThrMean, 2))
                Next
                ' Population standard deviation of the repetition values; for 20, 25 and 30 it is
                ' Sqrt(50 / 3) ≈ 4.08.
                sStd = Math.Sqrt(sStd / ctr)
                .Item(lRows, i6) = TStr(Math.Round(sStd, 2))
            Next lRows
            '---
            frm1.Show()
            .SetOptimalColWidth()
        End With
        '---
        If bolError Then MsgBox("One or more errors occured when calculating levels in [dB FS]!", MsgBoxStyle.Critical, "Show Results Table")
    End Sub

    ''Procedure to plot the levels in [dB HL] of a LEFT and a RIGHT function.
    ''Every different condition (frequency) will be averaged.
    Sub PlotDBHL()
        ' Called from Execute only for Hughson-Westlake and Manual Procedure HL, the two types
        ' that set the plot title below.
        Dim i2, lNr As Integer
        Dim Items() As Item
        Dim x As Integer
        Dim sThr, sThr2, sThrMean, sThrMean2, sStdOverAll As String
        Dim sStdOverAll2, sName As String
        '----P L O T - L E V E L - V A L U E S - [ d B - H L ]-----------------------------------------------
        If gblnOutputStable = False Then GoTo ERR01
        '------------------------------------------------------
        'Build THR list
        For i2 = 0 To ItemList.ItemCount - 1
            ' Status sync, which must come before CheckRepetition because that routine keeps only
            ' FinishedOK rows.
            If ItemList.ItemStatus(i2, "") = clsItemList.Status.Fresh Then
                If ItemList.Item(i2, "STATUS") = "0" Then ItemList.ItemStatus(i2, "") = clsItemList.Status.Processing
                If ItemList.Item(i2, "STATUS") = "1" Then ItemList.ItemStatus(i2, "") = clsItemList.Status.FinishedOK
                If ItemList.Item(i2, "STATUS") = "2" Then ItemList.ItemStatus(i2, "") = clsItemList.Status.FinishedError
            End If
        Next
        ' One slot per row as the upper bound; CheckRepetition reports the number of conditions
        ' actually found.
        ReDim Items(ItemList.ItemCount - 1)
        CheckRepetition(Items, lNr)
        If lNr = 0 Then Exit Sub
        '--
        ReDim Preserve Items(lNr - 1)
        ' Sorting by channel and then frequency makes the left and right lists below run in
        ' ascending frequency.
        SortArray(Items)
        ' Fills sThrMean and sStdOverAll for each condition; the loop below reads only these two
        ' values and the frequency.
        CalcThrStd(Items)
        '---
        sStdOverAll = Nothing
        sName = Nothing
        '-----------------------------------------------------------------------
        For x = 0 To UBound(Items)
            ' Channel 0 goes to the left lists and channel 1 to the right lists; conditions on any
            ' other channel are not plotted. Example: left conditions 250 Hz (mean 20) and 1000 Hz
            ' (mean 30) give sThr "250;1000" and sThrMean "20;30".
            If Items(x).lCh = 0 Then
                ' The first value starts a list, and every later value is joined with ";", which
                ' makes the list a MATLAB column vector once wrapped in brackets.
                If Len(sThr) = 0 Then
                    sThr = TStr(Items(x).lFreq)
                    sThrMean = TStr(Items(x).sThrMean)
                    sStdOverAll = TStr(Items(x).sStdOverAll)
                Else
                    sThr = sThr & ";" & TStr(Items(x).lFreq)
                    sThrMean = sThrMean & ";" & TStr(Items(x).sThrMean)
                    sStdOverAll = sStdOverAll & ";" & TStr(Items(x).sStdOverAll)
                End If
            ElseIf Items(x).lCh = 1 Then
                If Len(sThr2) = 0 Then
                    sThr2 = TStr(Items(x).lFreq)
                    sThrMean2 = TStr(Items(x).sThrMean)
                    sStdOverAll2 = TStr(Items(x).sStdOverAll)
                Else
                    sThr2 = sThr2 & ";" & TStr(Items(x).lFreq)
                    sThrMean2 = sThrMean2 & ";" & TStr(Items(x).sThrMean)
                    sStdOverAll2 = sStdOverAll2 & ";" & TStr(Items(x).sStdOverAll)
                End If
            End If
        Next x
        ' The title depends on the experiment type, then gets the optional subject name, the age
        ' when it is positive, and today's date.
        Select Case glExpType
            Case ExpTypeEnum.clsHughsonWestlake
                sName = "Audiogram [dB HL]"
            Case ExpTypeEnum.clsManualProcedureHL
                sName = "Manual Procedure: Level [dB HL]"
        End Select

        If Len(gszName) > 0 Then sName = sName & " " & gszName
        If glAge > 0 Then sName = sName & ", Age: " & TStr(glAge)
        sName = sName & ", Date: " & VB6.Format(Today, "DD.MM.YYYY")
        ' Sends frequencies, means and standard deviations for both channels, the title, and the
        ' unit 'HL'. Single quotes in the title are doubled so that it stays a valid MATLAB string
        ' literal.
        Dim s4 As String = STIM.Matlab("Agra_PlotLevelValues([" & sThr & "],[" & sThrMean & "],[" & sThr2 & "],[" & sThrMean2 & "],[" & sStdOverAll & "],[" & sStdOverAll2 & "],'" & Replace(sName, "'", "''") & "','HL')")
        ' A non-empty return text is treated as an error message from MATLAB and shown under
        ' ERR02.
        If Len(s4) Then GoTo ERR02
        '------------------------------------------------------
        Exit Sub
' Error exits are reached by GoTo: ERR01 when the output is not stable, ERR02 with the text
' returned by MATLAB.
ERR01:  MsgBox("Not connected to Output!", MsgBoxStyle.Critical, "Plot Level Values [dB HL]")
        Exit Sub
ERR02:  MsgBox(s4, MsgBoxStyle.Critical, "Plot Level Values [dB HL]")
    End Sub

    ''Procedure to plot the levels in [dB FS] of a LEFT and a RIGHT function.
    ''Every different condition (frequency) will be averaged.
    Sub PlotDBFS()
        Dim sThr As String
        Dim sThr2 As String
        Dim sError As String
        Dim i2, lNr As Integer
        Dim Items() As Item
        Dim x As Integer
        '----P L O T - L E V E L - V A L U E S - [ d B - F S ]-----------------------------------------------
        If gblnOutputStable = False Then GoTo ERR01
        '------------------------------------------------------
        'Build THR list
        For i2 = 0 To ItemList.ItemCount - 1
            ' Status sync ahead of CheckRepetition, as in the other routines.
            If ItemList.ItemStatus(i2, "") = clsItemList.Status.Fresh Then
                If ItemList.Item(i2, "STATUS") = "0" Then ItemList.ItemStatus(i2, "") = clsItemList.Status.Processing
                If ItemList.Item(i2, "STATUS") = "1" Then ItemList.ItemStatus(i2, "") = clsItemList.Status.FinishedOK
                If ItemList.Item(i2, "STATUS") = "2" Then ItemList.ItemStatus(i2, "") = clsItemList.Status.FinishedError
            End If
        Next i2
        ReDim Items(ItemList.ItemCount - 1)
        CheckRepetition(Items, lNr)
        If lNr = 0 Then Exit Sub
        '--
        ReDim Preserve Items(lNr - 1)
        ' Channel-then-frequency order makes each channel's frequency list ascending.
        SortArray(Items)
        CalcThrStd(Items)
        '---
        Dim sDbFs, sDbFs2 As String
        Dim sName As String
        Dim sStdOverAll As String
        Dim sStdOverAll2 As String
        '---
        For x = 0 To UBound(Items)
            ' Each mean in dB HL is converted to dB FS for its frequency and channel. Unlike the
            ' table, a single failed conversion ends the whole plot with a message naming the
            ' frequency and channel.
            If Items(x).lCh = 0 Then
                Dim sTmp As Double = Val(Items(x).sThrMean)
                Dim s1 As Double = GetDBFS(sTmp, Items(x).lFreq, 0, -1)
                If Double.IsNaN(s1) Then
                    sError = "Error when calculating Levels in [dB FS] for " & TStr(Items(x).lFreq) & " Hz for LEFT channel!"
                    GoTo ERR02
                Else
                    ' Builds semicolon-separated lists for each channel (frequencies, dB FS
                    ' levels, standard deviations), which become MATLAB column vectors in the call
                    ' below.
                    If Len(sThr) = 0 Then
                        sThr = TStr(Items(x).lFreq)
                        sDbFs = TStr(s1)
                        sStdOverAll = TStr(Items(x).sStdOverAll)
                    Else
                        sThr = sThr & ";" & TStr(Items(x).lFreq)
                        sDbFs = sDbFs & ";" & TStr(s1)
                        sStdOverAll = sStdOverAll & ";" & TStr(Items(x).sStdOverAll)
                    End If
                End If
            ElseIf Items(x).lCh = 1 Then
                Dim s2 As Double = Val(Items(x).sThrMean)
                Dim sTmp As Double = GetDBFS(s2, Items(x).lFreq, 1, -1)
                If Double.IsNaN(sTmp) Then
                    sError = "Error when calculating Levels in [dB FS] for " & TStr(Items(x).lFreq) & " Hz for RIGHT channel!"
                    GoTo ERR02
                Else
                    If Len(sThr2) = 0 Then
                        sThr2 = TStr(Items(x).lFreq)
                        sDbFs2 = TStr(sTmp)
                        sStdOverAll2 = TStr(Items(x).sStdOverAll)
                    Else
                        sThr2 = sThr2 & ";" & TStr(Items(x).lFreq)
                        sDbFs2 = sDbFs2 & ";" & TStr(sTmp)
                        sStdOverAll2 = sStdOverAll2 & ";" & TStr(Items(x).sStdOverAll)
                    End If
                End If
            End If
        Next x
        ' Only Hughson-Westlake and Manual Procedure HL get a title here, the two types for which
        ' Execute offers this plot.
        Select Case glExpType
            Case ExpTypeEnum.clsHughsonWestlake
                sName = "Level Thresholds [dB FS]"
            Case ExpTypeEnum.clsManualProcedureHL
                sName = "Manual Procedure: Level [dB FS]"
        End Select
        If Len(gszName) > 0 Then sName = sName & " " & gszName
        If glAge > 0 Then sName = sName & ", Age: " & TStr(glAge)
        sName = sName & ", Date: " & VB6.Format(Today, "DD.MM.YYYY")
        ' Same MATLAB function as the dB HL plot, with converted levels and the unit flag 'FS'.
        ' The standard deviations passed are the ones computed from the dB HL values.
        Dim s4 As String = STIM.Matlab("Agra_PlotLevelValues([" & sThr & "],[" & sDbFs & "],[" & sThr2 & "],[" & sDbFs2 & "],[" & sStdOverAll & "],[" & sStdOverAll2 & "],'" & Replace(sName, "'", "''") & "','FS')")
        ' A non-empty reply from MATLAB is treated as an error text.
        If Len(s4) Then
            sError = s4
            GoTo ERR02
        End If
        '----------------------------------------------------------------------------------------
        Exit Sub
ERR01:  MsgBox("Not connected to Output!", MsgBoxStyle.Critical, "Plot Level Values [dB FS]")
        Exit Sub
' Shows either the conversion error or the MATLAB reply gathered in sError.
ERR02:  MsgBox(sError, MsgBoxStyle.Critical, "Plot Level Values [dB FS]")

    End Sub

    ''Procedure to plot the staircases of selected rows (conditions).
    Sub PlotStaircase()
        Dim sAmp As String = ""
        Dim sTmp0 As String = ""
        Dim sResp As String
        Dim sTA As String
        Dim sChNr As String
        Dim x As Integer
        Dim i1 As Integer
        Dim sTmp As String
        Dim sError As String
        '----------------------------------------------------
        If gblnOutputStable = False Then GoTo ERR01
        ' The column holding the staircase levels depends on the type. Execute offers this plot
        ' only for Hughson-Westlake (dB HL) and ATT (dB FS).
        Select Case glExpType
            Case ExpTypeEnum.clsHughsonWestlake
                sAmp = "AMP [DB HL]"
            Case ExpTypeEnum.clsATT
                sAmp = "AMP [DB FS]"
        End Select
        '---
        With ItemList
            ' More than nine selected rows would open as many figures, so the user must confirm
            ' first.
            If .SelectedItems.Length > 9 Then
                If MsgBox(TStr(.SelectedItems.Length) & " Figures will be plotted! Do you really want to continue?", MsgBoxStyle.YesNo Or MsgBoxStyle.Exclamation, "Plot Staircase: many, many figures...") = MsgBoxResult.No Then Return
            End If
            For i1 = 0 To .SelectedItems.Length - 1
                x = .SelectedItems(i1)
                ' A negative selected index is treated as nothing selected and stops at once.
                If x < 0 Then
                    sError = "No item(s) selected!"
                    GoTo ERR02
                End If
                ' Status is synced here as well, although the plot below does not check the row
                ' status.
                If .ItemStatus(x, "") = clsItemList.Status.Fresh Then
                    If .Item(x, "STATUS") = "0" Then .ItemStatus(x, "") = clsItemList.Status.Processing
                    If .Item(x, "STATUS") = "1" Then .ItemStatus(x, "") = clsItemList.Status.FinishedOK
                    If .Item(x, "STATUS") = "2" Then .ItemStatus(x, "") = clsItemList.Status.FinishedError
                End If
                ' Rows without levels or responses are skipped and collected by their 1-based
                ' index, then reported together after the loop.
                If Len(.Item(x, sAmp)) = 0 Or Len(.Item(x, "RESPONSES")) = 0 Then
                    sTmp0 = sTmp0 & vbCrLf & "Index # " & TStr(x + 1)
                Else
                    sTmp = "[" & .Item(x, sAmp) & "]"
                    ' Space-separated values become semicolon-separated inside brackets; for
                    ' example "30 25 35" becomes the MATLAB column vector [30;25;35]. Turnarounds
                    ' and responses are converted the same way.
                    sTmp = Replace(sTmp, " ", ";")
                    sTA = "[" & .Item(x, "TURNAROUNDS") & "]"
                    sTA = Replace(sTA, " ", ";")
                    sResp = "[" & .Item(x, "RESPONSES") & "]"
                    sResp = Replace(sResp, " ", ";")
                    ' Channel 0 is labelled LEFT, 1 RIGHT, and any other value both channels.
                    If CInt(.Item(x, "CHANNEL")) = 0 Then
                        sChNr = "LEFT"
                    ElseIf CInt(.Item(x, "CHANNEL")) = 1 Then
                        sChNr = "RIGHT"
                    Else
                        sChNr = "LEFT + RIGHT"
                    End If
                    ' The figure title names the 1-based item, then the frequency for
                    ' Hughson-Westlake or the WAV file for ATT, then the channel.
                    Select Case glExpType
                        Case ExpTypeEnum.clsHughsonWestlake
                            sChNr = "Staircase Item #" & TStr(x + 1) & ", f: " & .Item(x, "FREQUENCY") & "Hz, Ch: " & sChNr
                        Case ExpTypeEnum.clsATT
                            sChNr = "Staircase Item #" & TStr(x + 1) & ", File Name: " & .Item(x, "WAV FILE") & ", Ch: " & sChNr
                    End Select

                    ' Passes levels, responses, turnarounds, the current glNtaCalc, the title
                    ' (quotes doubled for MATLAB) and the level column name. A non-empty reply
                    ' stops the loop, so later rows are not plotted.
                    sError = STIM.Matlab("Agra_PlotStaircase(" & sTmp & "," & sResp & "," & sTA & "," & glNtaCalc & ",'" & Replace(sChNr, "'", "''") & "','" & sAmp & "')")
                    If Len(sError) Then GoTo ERR02
                End If
            Next
        End With
        ' Invalid rows are reported only when the loop finishes without a MATLAB error.
        If Len(sTmp0) > 0 Then MsgBox("The following Indices did not contain valid data and could not be plotted: " & vbCrLf & sTmp0, MsgBoxStyle.Exclamation, "Plot Staircase")
        Exit Sub
ERR01:  MsgBox("Not connected to Output!", MsgBoxStyle.Critical, "Plot Staircase")
        Exit Sub
ERR02:  MsgBox(sError, MsgBoxStyle.Critical, "Plot Staircase")
    End Sub

    ''Procedure to recalculate threshold and standard deviation for the current condition.
    Sub ReCalcThrStdForItem()
        Dim x, lRow, lAnswer As Integer
        Dim sErr2, sErr5 As String
        Dim bolAsk As Boolean
        '-----------------------------------------
        glNtaCalc = gconstExp(constEnum.gconstNumOfTurnArVBounds).varValue
        If glNtaCalc < 1 Then
            sErr5 = "Number of Turnarounds for Calculation must be at least 1!" & vbCrLf & _
                    "(Settings -> Constants)"
            GoTo ERR01
        End If
        '---
        If glNtaCalc Mod 2 = 1 Then
            ' An odd count only triggers a warning; Cancel stops before any row is touched, and OK
            ' goes on.
            If MsgBox("Number of Turnarounds for Calculation (" & TStr(glNtaCalc) & ") is odd! It is recommended to use even values!" & vbCrLf & _
                     "(Settings -> Constants -> Turnarounds for Calculation)" _
                     & vbCrLf & vbCrLf & "Click OK to calculate the results anyhow!", MsgBoxStyle.Information Or MsgBoxStyle.OkCancel) = MsgBoxResult.Cancel Then Return
        End If
        '---
        bolAsk = True
        ' bolAsk controls the overwrite warning: Yes turns it off for the remaining rows, No keeps
        ' it on, and Cancel returns at once. Rows already recalculated before a Cancel keep their
        ' new values.
        With ItemList
            For x = 0 To .SelectedItems.Length - 1
                lRow = .SelectedItems(x)
                ' A negative selected index stands for no selection.
                If lRow < 0 Then
                    sErr5 = "No items selected!"
                    GoTo ERR01
                Else
                    ' Warns when the THR or STD column of the row holds a value that is not
                    ' Nothing.
                    If bolAsk AndAlso ((Not (IsNothing(.Item(lRow, "THR"))) Or (Not (IsNothing(.Item(lRow, "STD")))))) Then

                        lAnswer = MsgBox("Warning: If you continue now, existing results for (at least) item index " & TStr(lRow + 1) & " will be overwritten!" & vbCrLf & _
                                   "Do you want to skip further warnings?" & vbCrLf & vbCrLf & _
                                   "Press YES to continue, overwrite all results and ignore further warnings!" & vbCrLf & _
                                   "Press NO to continue and overwrite only the results of item index " & TStr(lRow + 1) & "! (Warnings will be displayed!)" & vbCrLf & _
                                   "Press CANCEL to cancel now!", MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Exclamation, "Recalculate THR and STD")
                        If lAnswer = MsgBoxResult.Cancel Then Return
                        If lAnswer = MsgBoxResult.Yes Then bolAsk = False
                    End If
                    '---
                    If Len(.Item(lRow, "TURNAROUNDS")) = 0 Then
                        ' Rows without turnarounds are listed by 1-based index and reported after
                        ' the loop; the other rows are still processed.
                        sErr2 = sErr2 & vbCrLf & "Index # " & TStr(lRow + 1)
                    Else
                        ' A non-empty return means there were too few turnarounds. It ends the
                        ' loop, and that row's values stay unchanged.
                        sErr5 = CalcThrStdForItem(lRow)
                        If Len(sErr5) Then GoTo ERR01
                        .SetOptimalColWidth()
                    End If
                End If
            Next x
        End With
        If Len(sErr2) > 0 Then MsgBox("The following Indices did not contain valid data and could not be calculated: " & vbCrLf & sErr2, MsgBoxStyle.Exclamation, "Calculate THR and STD for current item(s)")
        Exit Sub
ERR01:  MsgBox(sErr5, MsgBoxStyle.Critical, "Plot Turnarounds")
    End Sub

    ''Procedure to recalculate threshold and standard deviation for the specified condition.
    Function CalcThrStdForItem(ByRef lRow As Integer) As String
        Dim lCtr As Integer
        Dim sThrMean As Double
        Dim sStd As Double
        Dim arrTA() As Double
        Dim sSplit() As String
        '-----------------------------------------
        With ItemList
            ' TURNAROUNDS holds space-separated levels; only the last glNtaCalc of them count.
            sSplit = Split(.Item(lRow, "TURNAROUNDS"), " ")
            ReDim arrTA(UBound(sSplit))
            ' Example: "30 25 35 20 30" with glNtaCalc = 4 has UBound 4, so the loop runs lCtr 1
            ' to 4 and sums 25, 35, 20 and 30 to get 110.
            For lCtr = UBound(sSplit) - glNtaCalc + 1 To UBound(sSplit)
                ' When glNtaCalc is larger than the number of turnarounds, the first index is
                ' negative. The error text is returned before THR, STD or DESCRIPTION are written.
                If lCtr < 0 Then
                    CalcThrStdForItem = "Not enough Turnarounds available for calculation!"
                    GoTo ERR01
                End If
                sThrMean = sThrMean + Val(sSplit(lCtr))
            Next
            ' For the example above, 110 / 4 gives a mean of 27.5.
            sThrMean = sThrMean / glNtaCalc
            '---
            For lCtr = UBound(sSplit) - glNtaCalc + 1 To UBound(sSplit)
                sStd = sStd + (Math.Pow(Val(sSplit(lCtr)) - sThrMean, 2))
            Next
            ' Population standard deviation over the same turnarounds. In the example the squared
            ' deviations 6.25, 56.25, 56.25 and 6.25 sum to 125, and Sqrt(125 / 4) ≈ 5.59.
            sStd = Math.Sqrt(sStd / glNtaCalc)
            '-----------------------------------
            .Item(lRow, "THR") = TStr(Math.Round(sThrMean, 2))
            .Item(lRow, "STD") = TStr(Math.Round(sStd, 2))
            ' Each recalculation appends the turnaround count to DESCRIPTION, so repeated runs add
            ' repeated notes.
            .Item(lRow, "DESCRIPTION") = .Item(lRow, "DESCRIPTION") & "#TAs for calc: " & TStr(glNtaCalc)
        End With
' Returns the implicit function result: the error text when set, otherwise an empty value, which
' the caller checks with Len.
ERR01:  Return CalcThrStdForItem
    End Function

    ''The function "CalcThrStd" calculates mean level and standard deviation of results.
    Private Function CalcThrStd(ByRef ItemArr() As Item)
        ' Fills sThrMean and sStdOverAll for each condition from its repetition values in
        ' sThreshold; the plot routines read these two fields. The array is changed in place and
        ' the function returns Nothing.
        Dim i, i2 As Integer
        For i = 0 To UBound(ItemArr)
            ItemArr(i).sThrMean = 0.0
            ItemArr(i).sStdOverAll = 0.0
            For i2 = 0 To GetUbound(ItemArr(i).sThreshold)
                ItemArr(i).sThrMean = ItemArr(i).sThrMean + ItemArr(i).sThreshold(i2)
            Next
            ' i2 holds the value count after the loop, so this is the mean. For 10 and 20 it is
            ' 15.
            ItemArr(i).sThrMean = ItemArr(i).sThrMean / i2
            For i2 = 0 To GetUbound(ItemArr(i).sThreshold)
                ItemArr(i).sStdOverAll = ItemArr(i).sStdOverAll + (Math.Pow(ItemArr(i).sThreshold(i2) - ItemArr(i).sThrMean, 2))
            Next
            ' Population standard deviation: for 10 and 20 it is Sqrt((25 + 25) / 2) = 5.
            ItemArr(i).sStdOverAll = Math.Sqrt(ItemArr(i).sStdOverAll / i2)
        Next

        Return Nothing
    End Function

    ''The function "SortArray" sorts the results given in "ItemArr" according to their index.
    Private Function SortArray(ByRef ItemArr() As Item)
        ' Exchange sort that orders conditions by channel and then, within a channel, by frequency
        ' for the HL types or by WAV file name for the FS types. Other experiment types are
        ' ordered by channel only.
        Dim tmpItem(0) As Item
        '----------------------------------------------------
        Dim i, i2 As Integer
        ' Example (channel, frequency): (1,500), (0,1000), (0,250). Pass i = 0 gives (0,1000),
        ' (1,500), (0,250) and then (0,250), (1,500), (0,1000). Pass i = 1 gives (0,250),
        ' (0,1000), (1,500).
        For i = 0 To UBound(ItemArr) - 1
            For i2 = i + 1 To UBound(ItemArr)
                'Sort First According to Channel
                If ItemArr(i).lCh = ItemArr(i2).lCh Then
                    ' Equal channels compare on the type's second key; slots swap only when the
                    ' earlier one is greater.
                    Select Case glExpType
                        Case ExpTypeEnum.clsHughsonWestlake, ExpTypeEnum.clsManualProcedureHL
                            If ItemArr(i).lFreq > ItemArr(i2).lFreq Then
                                tmpItem(0) = ItemArr(i)
                                ItemArr(i) = ItemArr(i2)
                                ItemArr(i2) = tmpItem(0)
                            End If
                        Case ExpTypeEnum.clsATT, ExpTypeEnum.clsManualProcedureFS
                            If ItemArr(i).szFileName > ItemArr(i2).szFileName Then
                                tmpItem(0) = ItemArr(i)
                                ItemArr(i) = ItemArr(i2)
                                ItemArr(i2) = tmpItem(0)
                            End If
                    End Select
                Else
                    ' Different channels compare only by channel number, so every channel 0
                    ' condition comes before channel 1.
                    If ItemArr(i).lCh > ItemArr(i2).lCh Then
                        tmpItem(0) = ItemArr(i)
                        ItemArr(i) = ItemArr(i2)
                        ItemArr(i2) = tmpItem(0)
                    End If
                End If
            Next
        Next

        Return Nothing
    End Function

    ''A new Item has been read (Frequency, Channel, Threshold). This is compared with the
    ''other items. If the current Item is a repetition of an earlier Item, it is added to the
    ''list, else it is added to the list to form a new condition (again).
    Private Sub CheckRepetition(ByRef ItemArr() As Item, ByRef lNr As Integer)
        ' Groups item rows into conditions in ItemArr. Each new key takes the next free slot and
        ' starts its count at 1; a repeated key appends its value to the existing slot. The key is
        ' frequency and channel, WAV file and channel, or the left and right WAV files for LPC,
        ' depending on the type. lNr returns the number of filled slots.
        Dim RowItem As Item
        Dim bolFound, lNr2 As Integer
        Dim i As Integer
        Dim sAmp As String = Nothing
        RowItem.szFileName = Nothing
        Dim sTmpL, sTmpR, sValueL As String

        With ItemList
            Select Case glExpType
                Case ExpTypeEnum.clsHughsonWestlake
                    sValueL = Nothing
                    ' An empty list jumps to the end without setting lNr or showing the message.
                    If .ItemCount = 0 Then GoTo ERR01
                    lNr = 0
                    For i = 0 To .ItemCount - 1
                        RowItem.lFreq = Val(.Item(i, "FREQUENCY"))
                        RowItem.lCh = Val(.Item(i, "CHANNEL"))
                        ' A row is used only when THR and RESPONSES are not empty and the row
                        ' status is FinishedOK.
                        If IsNumeric(Val(.Item(i, "THR"))) And .Item(i, "THR") <> "" And Len(.Item(i, "RESPONSES")) > 0 And ItemList.ItemStatus(i, "") = clsItemList.Status.FinishedOK Then
                            ' The THR and STD values are copied into single-element arrays of
                            ' RowItem and then copied value by value into the condition. Each
                            ' condition therefore keeps arrays of its own.
                            ReDim Preserve RowItem.sThreshold(0)
                            ReDim Preserve RowItem.sStd(0)
                            RowItem.sThreshold(0) = Val(.Item(i, "THR"))
                            RowItem.sStd(0) = Val(.Item(i, "STD"))
                            bolFound = 0
                            ' Searching starts only once at least one condition exists.
                            If lNr > 0 Then
                                For lNr2 = 0 To UBound(ItemArr)
                                    With ItemArr(lNr2)
                                        If .lFreq = RowItem.lFreq And .lCh = RowItem.lCh Then
                                            bolFound = 1
                                        End If
                                    End With
                                    ' On a match the loop exits early, so lNr2 stays at the index
                                    ' of the matching condition for the append branch below.
                                    If bolFound Then Exit For
                                Next lNr2
                            End If
                            ' No match: the row starts a new condition in the next free slot, lNr,
                            ' with a count of 1.
                            If bolFound = 0 Then
                                With ItemArr(lNr)
                                    .lFreq = RowItem.lFreq
                                    .lCh = RowItem.lCh
                                    ReDim Preserve .sThreshold(0)
                                    ReDim Preserve .sStd(0)
                                    .sThreshold(0) = RowItem.sThreshold(0)
                                    .sStd(0) = RowItem.sStd(0)
                                    .lNr = 1
                                End With
                                lNr = lNr + 1
                            Else
                                ' Match: both arrays grow by one slot and the new value goes at
                                ' index lNr, the old count. For example, the third repetition
                                ' lands at index 2 and the count becomes 3.
                                With ItemArr(lNr2)
                                    ReDim Preserve .sThreshold(.lNr)
                                    ReDim Preserve .sStd(.lNr)
                                    .sThreshold(.lNr) = RowItem.sThreshold(0)
                                    .sStd(.lNr) = RowItem.sStd(0)
                                    .lNr = .lNr + 1
                                End With
                            End If 'ENDE Add to list
                        End If
                    Next i
                Case ExpTypeEnum.clsATT
                    sTmpL = Nothing
                    If .ItemCount = 0 Then GoTo ERR01
                    lNr = 0
                    For i = 0 To .ItemCount - 1
                        RowItem.szFileName = .Item(i, "WAV FILE")
                        ' ATT uses the WAV file and channel as the key, with the same acceptance
                        ' test and grouping as above.
                        RowItem.lCh = .Item(i, "CHANNEL")
                        If IsNumeric(Val(.Item(i, "THR"))) And .Item(i, "THR") <> "" And Len(.Item(i, "RESPONSES")) > 0 And ItemList.ItemStatus(i, "") = clsItemList.Status.FinishedOK Then
                            ReDim Preserve RowItem.sThreshold(0)
                            ReDim Preserve RowItem.sStd(0)
                            RowItem.sThreshold(0) = Val(.Item(i, "THR"))
                            RowItem.sStd(0) = Val(.Item(i, "STD"))
                            bolFound = 0
                            If lNr > 0 Then
                                For lNr2 = 0 To UBound(ItemArr)
                                    With ItemArr(lNr2)
                                        If .szFileName = RowItem.szFileName And .lCh = RowItem.lCh Then
                                            bolFound = 1
                                        End If
                                    End With
                                    If bolFound Then Exit For
                                Next lNr2
                            End If
                            If bolFound = 0 Then
                                With ItemArr(lNr)
                                    .szFileName = RowItem.szFileName
                                    .lCh = RowItem.lCh
                                    ReDim Preserve .sThreshold(0)
                                    ReDim Preserve .sStd(0)
                                    .sThreshold(0) = RowItem.sThreshold(0)
                                    .sStd(0) = RowItem.sStd(0)
                                    .lNr = 1
                                End With
                                lNr = lNr + 1
                            Else
                                With ItemArr(lNr2)
                                    ReDim Preserve .sThreshold(.lNr)
                                    ReDim Preserve .sStd(.lNr)
                                    .sThreshold(.lNr) = RowItem.sThreshold(0)
                                    .sStd(.lNr) = RowItem.sStd(0)
                                    .lNr = .lNr + 1
                                End With
                            End If 'ENDE Add to list
                        End If
                    Next i
                ' The manual procedures group on the amplitude column, not on THR, and need no
                ' RESPONSES. The HL variant keys on frequency and the FS variant on WAV file, in
                ' each case together with the channel.
                Case ExpTypeEnum.clsManualProcedureHL, ExpTypeEnum.clsManualProcedureFS
                    sValueL = Nothing
                    Select Case glExpType
                        Case ExpTypeEnum.clsManualProcedureHL
                            sAmp = "AMP [DB HL]"
                            sValueL = "FREQUENCY"
                        Case ExpTypeEnum.clsManualProcedureFS
                            sAmp = "AMP [DB FS]"
                            sValueL = "WAV FILE"
                    End Select
                    If .ItemCount = 0 Then GoTo ERR01
                    lNr = 0
                    For i = 0 To .ItemCount - 1
                        Select Case glExpType
                            Case ExpTypeEnum.clsManualProcedureHL
                                RowItem.lFreq = .Item(i, sValueL)
                            Case ExpTypeEnum.clsManualProcedureFS
                                RowItem.szFileName = .Item(i, sValueL)
                        End Select
                        RowItem.lCh = .Item(i, "CHANNEL")
                        ' Only non-empty amplitude values on FinishedOK rows are used; no STD
                        ' value is recorded for these types.
                        If IsNumeric(Val(.Item(i, sAmp))) And .Item(i, sAmp) <> "" And ItemList.ItemStatus(i, "") = clsItemList.Status.FinishedOK Then
                            ReDim Preserve RowItem.sThreshold(0)
                            RowItem.sThreshold(0) = Val(.Item(i, sAmp))
                            bolFound = 0
                            If lNr > 0 Then
                                For lNr2 = 0 To UBound(ItemArr)
                                    With ItemArr(lNr2)
                                        Select Case glExpType
                                            Case ExpTypeEnum.clsManualProcedureHL
                                                If .lFreq = RowItem.lFreq And .lCh = RowItem.lCh Then
                                                    bolFound = 1
                                                End If
                                            Case ExpTypeEnum.clsManualProcedureFS
                                                If .szFileName = RowItem.szFileName And .lCh = RowItem.lCh Then
                                                    bolFound = 1
                                                End If
                                        End Select
                                    End With
                                    If bolFound Then Exit For
                                Next lNr2
                            End If
                            If bolFound = 0 Then
                                With ItemArr(lNr)
                                    .szFileName = RowItem.szFileName
                                    .lFreq = RowItem.lFreq
                                    .lCh = RowItem.lCh
                                    ReDim Preserve .sThreshold(0)
                                    .sThreshold(0) = RowItem.sThreshold(0)
                                    .lNr = 1
                                End With
                                lNr = lNr + 1
                            Else
                                With ItemArr(lNr2)
                                    ReDim Preserve .sThreshold(.lNr)
                                    ReDim Preserve .sStd(.lNr)
                                    .sThreshold(.lNr) = RowItem.sThreshold(0)
                                    .lNr = .lNr + 1
                                End With
                            End If 'ENDE Add to list
                        End If
                    Next i
                ' LPC keys on the left and right WAV files together, with no channel, and averages
                ' the dB FS amplitude column.
                Case ExpTypeEnum.clsLPC
                    sAmp = "AMP [DB FS]"
                    sTmpL = "WAV FILE L"
                    sTmpR = "WAV FILE R"
                    If .ItemCount = 0 Then GoTo ERR01
                    lNr = 0
                    For i = 0 To .ItemCount - 1
                        RowItem.szFileName = .Item(i, sTmpL)
                        RowItem.szFileName2 = .Item(i, sTmpR)
                        If IsNumeric(Val(.Item(i, sAmp))) And .Item(i, sAmp) <> "" And ItemList.ItemStatus(i, "") = clsItemList.Status.FinishedOK Then
                            ReDim Preserve RowItem.sThreshold(0)
                            RowItem.sThreshold(0) = Val(.Item(i, sAmp))
                            bolFound = 0
                            If lNr > 0 Then
                                For lNr2 = 0 To UBound(ItemArr)
                                    With ItemArr(lNr2)
                                        ' Two rows belong to the same LPC condition only when both
                                        ' file names match.
                                        If .szFileName = RowItem.szFileName And .szFileName2 = RowItem.szFileName2 Then
                                            bolFound = 1
                                        End If
                                    End With
                                    If bolFound Then Exit For
                                Next lNr2
                            End If
                            If bolFound = 0 Then
                                With ItemArr(lNr)
                                    .szFileName = RowItem.szFileName
                                    .szFileName2 = RowItem.szFileName2
                                    ReDim Preserve .sThreshold(0)
                                    .sThreshold(0) = RowItem.sThreshold(0)
                                    .lNr = 1
                                End With
                                lNr = lNr + 1
                            Else
                                With ItemArr(lNr2)
                                    ReDim Preserve .sThreshold(.lNr)
                                    ReDim Preserve .sStd(.lNr)
                                    .sThreshold(.lNr) = RowItem.sThreshold(0)
                                    .lNr = .lNr + 1
                                End With
                            End If 'ENDE Add to list
                        End If
                    Next
            End Select
        End With

        ' Shown by CheckRepetition itself, which is why its callers leave silently when lNr is 0.
        If lNr = 0 Then MsgBox("There are no valid items in the current item list!", MsgBoxStyle.Critical)
ERR01:
    End Sub

    ''' <summary>
    ''' One condition built by CheckRepetition, together with its repetitions.
    ''' </summary>
    Private Structure Item
        ''' <summary>
        ''' Number of repetitions collected, and therefore the number of used slots in sThreshold.
        ''' </summary>
        Public lNr As Integer
        Public lFreq As Integer
        Public lCh As Integer
        ''' <summary>
        ''' One THR or amplitude value for each repetition, in the order the rows were found.
        ''' </summary>
        Public sThreshold() As Double
        ''' <summary>
        ''' The STD column value for each repetition; it is filled only for the staircase types.
        ''' </summary>
        Public sStd() As Double
        ''' <summary>
        ''' Mean and population standard deviation of sThreshold, written by CalcThrStd for the
        ''' plots.
        ''' </summary>
        Public sThrMean As Double
        Public sStdOverAll As Double
        '---
        Public szFileName As String
        ''' <summary>
        ''' Right-ear WAV file, used only as part of the LPC key; szFileName holds the single or
        ''' left file name.
        ''' </summary>
        Public szFileName2 As String
    End Structure

End Module
