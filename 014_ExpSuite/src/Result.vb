' Folds the rows of the global item list gItemList into one row per unique stimulus condition and
' shows them in a new frmResult table. Execute maps a menu index and the global experiment type
' glExpType onto one of three result routines or onto the StimulusCalculator form. Each result
' routine follows the same path: parse every list row into a structure, merge it in place into a
' compacted array of unique condition keys, write the groups as string columns into fR.ResultList,
' show the form, and then report any input-format problems in a message box. The d' routine also
' sends hit rates for each group to MATLAB through STIM and reads back two matrices, so Execute
' checks the output state before calling it.
Option Strict Off
Option Explicit On

Imports System.Math

''' <summary>
''' Holds no module-level state: every routine rebuilds its arrays from gItemList on each call, so a
''' table reflects the list as it is at that moment.
''' </summary>
Module Result

''' <summary>
''' One parsed row or one merged group for the percent-correct and d' tables. lEl through
''' lLowerSIPIFactor form the grouping key, with lElR filled only for RhySeg lists; the remaining
''' fields are counters.
''' </summary>
Private Structure Item     '2 types of results: correct/incorrect and dPrimeScores
    ''' <summary>
    ''' The Integer fields receive Val results (Double); with Option Strict Off these are converted
    ''' implicitly, so fractional text is rounded to a whole number (halves to even, e.g. "2.5"
    ''' becomes 2) before grouping.
    ''' </summary>
    Dim lEl As Integer
    Dim lElR As Integer
    Dim lHigherCPP As Integer
    Dim lLowerCPP As Integer
    ''' <summary>
    ''' The Double key fields are compared exactly when grouping, so two rows fall into one group
    ''' only if their text parses to the identical value.
    ''' </summary>
    Dim lSIPIDelay As Double
    Dim lMD As Double
    Dim lSIPIPhase As Double
    Dim lHigherAMPeriod As Integer
    Dim lLowerAMPeriod As Integer
    Dim lHigherSIPIFactor As Integer
    Dim lLowerSIPIFactor As Integer
    Dim lCorrect As Integer         '# modulated items identified
    Dim lCorrect1 As Integer        '# correct answers when stimulus 1 is correct
    Dim lCorrect2 As Integer        '# correct answers when stimulus 2 is correct
    Dim ldPrime As Double
    Dim lNr As Integer              'number of presentations
    Dim lNr1 As Integer             'number of presentations in which stimulus 1 is correct
    Dim lNr2 As Integer             'number of presentations in which stimulus 2 is correct
End Structure

''' <summary>
''' One parsed row or one merged group for the loudness-balancing summary. Ten fields from lEl to
''' lLowerSIPIFactor form the key; the last five carry the per-group statistics.
''' </summary>
Private Structure ItemAmp  'compute / edit results
    Dim lEl As Integer
    Dim lHigherCPP As Integer
    Dim lLowerCPP As Integer
    Dim lSIPIDelay As Double
    Dim lMD As Double
    Dim lSIPIPhase As Double
    Dim lHigherAMPeriod As Integer
    Dim lLowerAMPeriod As Integer
    Dim lHigherSIPIFactor As Integer
    Dim lLowerSIPIFactor As Integer
    ''' <summary>
    ''' In ShowResults this counts the rows merged into the group, starting at 1, and serves as n
    ''' for the running mean and SD.
    ''' </summary>
    Dim lMinItems As Integer        'minimum # presentations per device/button/sequence
    ''' <summary>
    ''' Each merge replaces this with the Min of the group value and the new row's value, so the
    ''' group keeps the smallest count among its rows.
    ''' </summary>
    Dim lMinTurnarounds As Integer  '# turnarounds used to compute values
    ''' <summary>
    ''' Taken from the group's first row only; it is not part of the key, so later rows with another
    ''' reference level leave it unchanged.
    ''' </summary>
    Dim lRefAmp As Double           'reference contour to which all targets were matched
    ''' <summary>
    ''' Kept as text: it starts as the raw cell text and, after each merge, holds the running mean
    ''' rounded to 2 decimals, which is parsed back with Val on the next step.
    ''' </summary>
    Dim lTarAmp As String          'single, balanced target amp
    ''' <summary>
    ''' While merging, this accumulates the running sum of squared deviations (Welford's M2) as
    ''' text, not the SD itself; the SD is derived only when the table is written.
    ''' </summary>
    Dim lTarSD As String            'std dev for targets (for multiple presentations of the same target)
End Structure

''' <summary>
''' Index 0 shows a results table, 1 shows d' scores and 2 opens the stimulus calculator. Cases 1
''' and 2 are served only for the two pitch-SIPI experiment types; other types get an error box.
''' </summary>
Public Sub Execute(ByRef lIndex As Integer)

    ' Only case 2 shows this form.
    Dim fSC As New StimulusCalculator
    Select Case lIndex
    Case 0 '---Compute/Edit results---------------------------------------------------------------------------------------------------------------------------
        Select Case glExpType
        Case EXPTYPE.expPitchSIPIMust, EXPTYPE.expPitchSIPIRhySeg
            Call ShowCorrectPercentagePitchSIPI()
        Case EXPTYPE.expSIPILoudnessBalance
            Call ShowResults()
        ' Experiment types not listed here produce no window and no message.
        Case Else
        End Select

    Case 1 '---Compute/Edit d' scores---------------------------------------------------------------------------------------------------------------------------
        Select Case glExpType
        Case EXPTYPE.expPitchSIPIMust, EXPTYPE.expPitchSIPIRhySeg
            ' VB's And does not short-circuit, so both operands are evaluated. Both conditions
            ' must hold before ShowdPrimeScoresPitchSIPI, which calls MATLAB, is entered.
            If (gblnOutputStable And gStimOutput <> STIM.GENMODE.genVocoder) Then Call ShowdPrimeScoresPitchSIPI() Else MsgBox("You have to be connected to MATLAB (F5).", MsgBoxStyle.Critical, "Compute/Edit d' Scores")
        Case Else
            MsgBox("Not implemented yet for the Experiment Type!", MsgBoxStyle.Critical, "Compute/Edit d' Scores")
        End Select

    Case 2 '---Stimulus calculator----------------------------------------------------------------------------------------------------------------------------
        Select Case glExpType
        Case EXPTYPE.expPitchSIPIMust, EXPTYPE.expPitchSIPIRhySeg
            ' Same guard as for d' scores: the calculator opens only when output is stable and the
            ' generator mode is not the vocoder.
            If (gblnOutputStable And gStimOutput <> STIM.GENMODE.genVocoder) Then fSC.Show() Else MsgBox("You have to be connected to MATLAB (F5).", MsgBoxStyle.Critical, "Stimulus Calculator")
        Case Else
            MsgBox("Not implemented yet for the Experiment Type!", MsgBoxStyle.Critical, "Stimulus Calculator")
        End Select
    Case Else
        ' Any other index is reported by number rather than ignored.
        MsgBox("Execute #" & Proc.TStr(lIndex) & " not provided", MsgBoxStyle.Critical, "Result: Execute")
    End Select
End Sub
                                    
''' <summary>
''' Groups list rows by stimulus condition and reports the count, the number correct and the
''' percentage for each group. Rows with an empty Correct cell are skipped silently. Rows whose
''' Correct value is anything other than 0 or 1 are skipped and flagged.
''' </summary>
Private Sub ShowCorrectPercentagePitchSIPI()

    Dim lItem() As Item                    'to show % correct
    Dim i, lFind, j, lNewIndex As Integer
    Dim ls As String = ""
    Dim lsErrorFormat As String = ""
    ' A new form is created on every call, so each call opens a separate result window.
    Dim fR As New frmResult
    Dim blnErrorFormat As Boolean = False

    Select Case glExpType
    Case EXPTYPE.expPitchSIPIMust
        With gItemList
            Call fR.Init()
            ' Gives the array one element so that it exists even when the list is empty; it is
            ' resized below once the row count is known.
            ReDim lItem(0)

            fR.Text = "Results: 2-2AFC pitch discrimination - % correct"

            '---initialize lRes with unique items-----------------------------------------------------------------------------------------------------------------
            j = 0
            ' With no rows, j stays 0, no ResultList rows are created, and an empty table is still
            ' shown.
            If .ItemCount > 0 Then
                ' Sized to all rows. The same array first holds raw parsed rows and is then
                ' compacted in place: slots 0 to j-1 hold unique groups and j never exceeds i, so
                ' each raw row is read before its slot can be overwritten.
                ReDim lItem(.ItemCount - 1)
                For i = 0 To .ItemCount - 1
                    lItem(i).lEl = Val(.Item(i, "Electrode"))
                    lItem(i).lHigherCPP = Val(.Item(i, "Higher CPP"))
                    lItem(i).lLowerCPP = Val(.Item(i, "Lower CPP"))
                    lItem(i).lSIPIDelay = Val(.Item(i, "SIPI Delay"))
                    lItem(i).lMD = Val(.Item(i, "Modulation Depth"))
                    lItem(i).lSIPIPhase = Val(.Item(i, "SIPI Phase"))
                    lItem(i).lHigherAMPeriod = Val(.Item(i, "Higher AM Period"))
                    lItem(i).lLowerAMPeriod = Val(.Item(i, "Lower AM Period"))
                    lItem(i).lHigherSIPIFactor = Val(.Item(i, "Higher SIPI Factor"))
                    lItem(i).lLowerSIPIFactor = Val(.Item(i, "Lower SIPI Factor"))
                    ' Only rows whose Correct text is non-empty and parses to exactly 0 or 1 are
                    ' counted. Val reads leading digits, so text such as "1x" counts as 1.
                    If (.Item(i, "Correct") <> "" And (Val(.Item(i, "Correct")) = 0 Or Val(.Item(i, "Correct")) = 1)) Then

                        lItem(i).lCorrect = Val(.Item(i, "Correct"))

                        '---update lRes-----------------------------------------------------------------------------------------------------------------------------
                        lFind = 0
                        ' Linear search over the groups found so far; the first matching group
                        ' wins, and the cost grows with rows times groups.
                        If j > 0 Then
                            For lNewIndex = 0 To j - 1

                                '---does item already exist in lRes?---------------------------------------------------------------------------------------------
                                With lItem(lNewIndex)
                                    ' All ten key fields must match exactly. Correct is not part
                                    ' of the key, so right and wrong answers to the same condition
                                    ' share a group.
                                    If lItem(lNewIndex).lEl = lItem(i).lEl And _
                                        lItem(lNewIndex).lHigherCPP = lItem(i).lHigherCPP And _
                                        lItem(lNewIndex).lLowerCPP = lItem(i).lLowerCPP And _
                                        lItem(lNewIndex).lSIPIDelay = lItem(i).lSIPIDelay And _
                                        lItem(lNewIndex).lSIPIPhase = lItem(i).lSIPIPhase And _
                                        lItem(lNewIndex).lMD = lItem(i).lMD And _
                                        lItem(lNewIndex).lHigherAMPeriod = lItem(i).lHigherAMPeriod And _
                                        lItem(lNewIndex).lLowerAMPeriod = lItem(i).lLowerAMPeriod And _
                                        lItem(lNewIndex).lHigherSIPIFactor = lItem(i).lHigherSIPIFactor And _
                                        lItem(lNewIndex).lLowerSIPIFactor = lItem(i).lLowerSIPIFactor Then
                                        lFind = 1
                                    End If
                                    If lFind Then Exit For
                                End With
                            Next lNewIndex
                        End If
                        ' A new condition: its key is copied into the next free slot j and
                        ' counting starts at one presentation. When j equals i, the row is copied
                        ' onto itself.
                        If lFind = 0 Then

                            '---itemlist[] doesn't contain current item, add to itemlist[]----------------------------------------------------------------------------------
                            With lItem(j)
                                .lEl = lItem(i).lEl
                                .lHigherCPP = lItem(i).lHigherCPP
                                .lLowerCPP = lItem(i).lLowerCPP
                                .lSIPIDelay = lItem(i).lSIPIDelay
                                .lMD = lItem(i).lMD
                                .lSIPIPhase = lItem(i).lSIPIPhase
                                .lHigherAMPeriod = lItem(i).lHigherAMPeriod
                                .lLowerAMPeriod = lItem(i).lLowerAMPeriod
                                .lHigherSIPIFactor = lItem(i).lHigherSIPIFactor
                                .lLowerSIPIFactor = lItem(i).lLowerSIPIFactor
                                .lCorrect = lItem(i).lCorrect
                                .lNr = 1
                            End With
                            j = j + 1
                        Else

                            '---itemlist[] contains current item (lNewIndex)-----------------------------------------------------------------------------------------------
                            With lItem(lNewIndex)
                                ' Example: a condition answered 1, 0, 1 ends with lCorrect = 2 and
                                ' lNr = 3.
                                .lCorrect = .lCorrect + lItem(i).lCorrect
                                .lNr = .lNr + 1
                            End With
                        End If
                    End If
                    ' Rows flagged here were already excluded by the test above; the flag only
                    ' triggers the message shown after the form opens.
                    If (.Item(i, "Correct") <> "" And Not (Val(.Item(i, "Correct")) = 0 Or Val(.Item(i, "Correct")) = 1)) Then blnErrorFormat = True
                Next i
                ' Trims the array to the j unique groups. The trim is skipped when no row was
                ' valid, and the loop below then writes nothing.
                If j > 0 Then ReDim Preserve lItem(j - 1)
            End If

            '---create results string for output------------------------------------------------------------------------------------------------------------------
            With fR.ResultList
                ' Every column is string-typed, so each number is formatted with Proc.TStr before
                ' it is stored.
                .AddCol("Index", clsItemList.ItemListFlags.ifString)
                .AddCol("Electrode", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Delay", clsItemList.ItemListFlags.ifString)
                .AddCol("Modulation Depth", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Phase", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher SIPI Factor", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower SIPI Factor", clsItemList.ItemListFlags.ifString)
                .AddCol("# Items", clsItemList.ItemListFlags.ifString)
                .AddCol("# Correct", clsItemList.ItemListFlags.ifString)
                .AddCol("% Correct", clsItemList.ItemListFlags.ifString)
                ' Setting ItemCount creates the rows before their cells are written; it is left
                ' unset when there are no groups.
                If j > 0 Then .ItemCount = j
                For i = 0 To j - 1
                    ' Index is 1-based and follows the order in which each condition first
                    ' appeared in the list.
                    .Item(i, "Index") = Proc.TStr(i + 1)
                    .Item(i, "Electrode") = Proc.TStr(lItem(i).lEl)
                    .Item(i, "Higher CPP") = Proc.TStr(lItem(i).lHigherCPP)
                    .Item(i, "Lower CPP") = Proc.TStr(lItem(i).lLowerCPP)
                    ' Rounding to 2 decimals is for display only. Grouping used the unrounded
                    ' values, so two rows can show the same rounded delay, depth or phase.
                    .Item(i, "SIPI Delay") = Proc.TStr(Round(lItem(i).lSIPIDelay, 2))
                    .Item(i, "Modulation Depth") = Proc.TStr(Round(lItem(i).lMD, 2))
                    .Item(i, "SIPI Phase") = Proc.TStr(Round(lItem(i).lSIPIPhase, 2))
                    .Item(i, "Higher AM Period") = Proc.TStr(lItem(i).lHigherAMPeriod)
                    .Item(i, "Lower AM Period") = Proc.TStr(lItem(i).lLowerAMPeriod)
                    .Item(i, "Higher SIPI Factor") = Proc.TStr(lItem(i).lHigherSIPIFactor)
                    .Item(i, "Lower SIPI Factor") = Proc.TStr(lItem(i).lLowerSIPIFactor)
                    .Item(i, "# Items") = Proc.TStr(lItem(i).lNr)
                    .Item(i, "# Correct") = Proc.TStr(lItem(i).lCorrect)
                    If lItem(i).lNr > 0 Then
                        ' Integer operands with / give a Double. Example: 7 correct of 9 gives
                        ' 100*7/9 = 77.777…, shown as 77.78.
                        .Item(i, "% Correct") = Proc.TStr(Round(100 * lItem(i).lCorrect / lItem(i).lNr, 2))
                    Else
                        .Item(i, "% Correct") = "0"
                    End If
                Next i
            End With
        End With

    ' Same procedure as the branch above, but the list has separate "El L" and "El R" columns and
    ' both are part of the grouping key.
    Case EXPTYPE.expPitchSIPIRhySeg 'diotic
        With gItemList
            Call fR.Init()
            ReDim lItem(0)

            fR.Text = "Results: 2-2AFC pitch discrimination, RhySeg, diotic - % correct"

            '---initialize lRes with unique items-----------------------------------------------------------------------------------------------------------------
            j = 0
            If .ItemCount > 0 Then
                ReDim lItem(.ItemCount - 1)
                For i = 0 To .ItemCount - 1
                    lItem(i).lEl = Val(.Item(i, "El L"))
                    ' lElR is read only in this branch; in the other branch it stays 0 for every
                    ' row.
                    lItem(i).lElR = Val(.Item(i, "El R"))
                    lItem(i).lHigherCPP = Val(.Item(i, "Higher CPP"))
                    lItem(i).lLowerCPP = Val(.Item(i, "Lower CPP"))
                    lItem(i).lSIPIDelay = Val(.Item(i, "SIPI Delay"))
                    lItem(i).lMD = Val(.Item(i, "Modulation Depth"))
                    lItem(i).lSIPIPhase = Val(.Item(i, "SIPI Phase"))
                    lItem(i).lHigherAMPeriod = Val(.Item(i, "Higher AM Period"))
                    lItem(i).lLowerAMPeriod = Val(.Item(i, "Lower AM Period"))
                    lItem(i).lHigherSIPIFactor = Val(.Item(i, "Higher SIPI Factor"))
                    lItem(i).lLowerSIPIFactor = Val(.Item(i, "Lower SIPI Factor"))
                    If (.Item(i, "Correct") <> "" And (Val(.Item(i, "Correct")) = 0 Or Val(.Item(i, "Correct")) = 1)) Then

                        lItem(i).lCorrect = Val(.Item(i, "Correct"))

                        '---update lRes-----------------------------------------------------------------------------------------------------------------------------
                        lFind = 0
                        If j > 0 Then
                            For lNewIndex = 0 To j - 1

                                '---does item already exist in lRes?---------------------------------------------------------------------------------------------
                                With lItem(lNewIndex)
                                    ' Eleven-field key: left and right electrode must both match,
                                    ' along with the nine stimulus fields.
                                    If lItem(lNewIndex).lEl = lItem(i).lEl And _
                                        lItem(lNewIndex).lElR = lItem(i).lElR And _
                                        lItem(lNewIndex).lHigherCPP = lItem(i).lHigherCPP And _
                                        lItem(lNewIndex).lLowerCPP = lItem(i).lLowerCPP And _
                                        lItem(lNewIndex).lSIPIDelay = lItem(i).lSIPIDelay And _
                                        lItem(lNewIndex).lSIPIPhase = lItem(i).lSIPIPhase And _
                                        lItem(lNewIndex).lMD = lItem(i).lMD And _
                                        lItem(lNewIndex).lHigherAMPeriod = lItem(i).lHigherAMPeriod And _
                                        lItem(lNewIndex).lLowerAMPeriod = lItem(i).lLowerAMPeriod And _
                                        lItem(lNewIndex).lHigherSIPIFactor = lItem(i).lHigherSIPIFactor And _
                                        lItem(lNewIndex).lLowerSIPIFactor = lItem(i).lLowerSIPIFactor Then
                                        lFind = 1
                                    End If
                                    If lFind Then Exit For
                                End With
                            Next lNewIndex
                        End If
                        If lFind = 0 Then

                            '---itemlist[] doesn't contain current item, add to itemlist[]----------------------------------------------------------------------------------
                            With lItem(j)
                                .lEl = lItem(i).lEl
                                .lElR = lItem(i).lElR
                                .lHigherCPP = lItem(i).lHigherCPP
                                .lLowerCPP = lItem(i).lLowerCPP
                                .lSIPIDelay = lItem(i).lSIPIDelay
                                .lMD = lItem(i).lMD
                                .lSIPIPhase = lItem(i).lSIPIPhase
                                .lHigherAMPeriod = lItem(i).lHigherAMPeriod
                                .lLowerAMPeriod = lItem(i).lLowerAMPeriod
                                .lHigherSIPIFactor = lItem(i).lHigherSIPIFactor
                                .lLowerSIPIFactor = lItem(i).lLowerSIPIFactor
                                .lCorrect = lItem(i).lCorrect
                                .lNr = 1
                            End With
                            j = j + 1
                        Else

                            '---itemlist[] contains current item (lNewIndex)-----------------------------------------------------------------------------------------------
                            With lItem(lNewIndex)
                                .lCorrect = .lCorrect + lItem(i).lCorrect
                                .lNr = .lNr + 1
                            End With
                        End If
                    End If
                    ' Drives only the message after the form is shown; these rows were not
                    ' counted.
                    If (.Item(i, "Correct") <> "" And Not (Val(.Item(i, "Correct")) = 0 Or Val(.Item(i, "Correct")) = 1)) Then blnErrorFormat = True
                Next i
                ' Reduces the array to the unique groups found.
                If j > 0 Then ReDim Preserve lItem(j - 1)
            End If

            '---create results string for output------------------------------------------------------------------------------------------------------------------
            With fR.ResultList
                .AddCol("Index", clsItemList.ItemListFlags.ifString)
                .AddCol("El L", clsItemList.ItemListFlags.ifString)
                .AddCol("El R", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Delay", clsItemList.ItemListFlags.ifString)
                .AddCol("Modulation Depth", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Phase", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher SIPI Factor", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower SIPI Factor", clsItemList.ItemListFlags.ifString)
                .AddCol("# Items", clsItemList.ItemListFlags.ifString)
                .AddCol("# Correct", clsItemList.ItemListFlags.ifString)
                .AddCol("% Correct", clsItemList.ItemListFlags.ifString)
                ' Rows are created only when at least one valid row was found.
                If j > 0 Then .ItemCount = j
                For i = 0 To j - 1
                    .Item(i, "Index") = Proc.TStr(i + 1)
                    .Item(i, "El L") = Proc.TStr(lItem(i).lEl)
                    .Item(i, "El R") = Proc.TStr(lItem(i).lElR)
                    .Item(i, "Higher CPP") = Proc.TStr(lItem(i).lHigherCPP)
                    .Item(i, "Lower CPP") = Proc.TStr(lItem(i).lLowerCPP)
                    .Item(i, "SIPI Delay") = Proc.TStr(Round(lItem(i).lSIPIDelay, 2))
                    .Item(i, "Modulation Depth") = Proc.TStr(Round(lItem(i).lMD, 2))
                    .Item(i, "SIPI Phase") = Proc.TStr(Round(lItem(i).lSIPIPhase, 2))
                    .Item(i, "Higher AM Period") = Proc.TStr(lItem(i).lHigherAMPeriod)
                    .Item(i, "Lower AM Period") = Proc.TStr(lItem(i).lLowerAMPeriod)
                    .Item(i, "Higher SIPI Factor") = Proc.TStr(lItem(i).lHigherSIPIFactor)
                    .Item(i, "Lower SIPI Factor") = Proc.TStr(lItem(i).lLowerSIPIFactor)
                    .Item(i, "# Items") = Proc.TStr(lItem(i).lNr)
                    .Item(i, "# Correct") = Proc.TStr(lItem(i).lCorrect)
                    If lItem(i).lNr > 0 Then
                        ' Percent correct per group, rounded to 2 decimals; e.g. 3 of 4 gives 75.
                        .Item(i, "% Correct") = Proc.TStr(Round(100 * lItem(i).lCorrect / lItem(i).lNr, 2))
                    Else
                        .Item(i, "% Correct") = "0"
                    End If
                Next i
            End With
        End With

    ' For any other experiment type the form is still shown, with no columns added here.
    Case Else
    End Select
    ' Set in every path before Show, including the empty one.
    fR.PostFix = "Pc"
    fR.Show()
    ' Column widths are set after the form is shown and its table filled.
    fR.SetOptimalColWidth()

    If blnErrorFormat Then
        ls &= "At least one item contained an invalid 'Correct' result. Only 0 and 1 are valid." & vbNewLine & "The respective item(s) was/were ignored."
    End If
    ' ls is non-empty only when the format flag was raised, so the notice appears only after the
    ' table window is already open.
    If Len(ls) Then MsgBox(ls, MsgBoxStyle.Information, "Compute/Edit Results")

End Sub

''' <summary>
''' Summarizes loudness-balancing rows. Rows with identical stimulus keys are merged; each group
''' keeps a count, the smallest turnaround count, the reference level of its first row, and a
''' running mean and sample SD of the balanced target amplitude.
''' </summary>
Private Sub ShowResults()


    Dim i, j, k, lFind, lNewIndex As Integer
    Dim ls As String = ""
    Dim lsErrorFormat As String = ""
    Dim lItemAmp() As ItemAmp            'compute/edit results
    Dim dSum As Double
    Dim fR As New frmResult
    Dim blnErrorFormat As Boolean = False
    Dim blnValueAmp As Boolean = False

    ' Unlike the other routines, the experiment-type switch sits inside the With, and only the
    ' loudness-balancing type fills the table.
    With gItemList
        Call fR.Init()
        ReDim lItemAmp(0)
        Select Case glExpType
        Case EXPTYPE.expSIPILoudnessBalance
            fR.Text = "Loudness balancing: RhySeg, adjustment"

            '---initialize lRes with unique items-----------------------------------------------------------------------------------------------------------------
            j = 0
            ' With an empty list, j stays 0 and the table is shown with headers only.
            If .ItemCount > 0 Then
                ' Raw rows and merged groups share this array, compacted in place as in the
                ' percent-correct routine: slot j is never past the row i being read.
                ReDim lItemAmp(.ItemCount - 1)
                For i = 0 To .ItemCount - 1
                    lItemAmp(i).lEl = Val(.Item(i, "Electrode"))
                    ' Reference and Target columns are stored in the fields named Higher and
                    ' Lower, so the same key comparison works for this list.
                    lItemAmp(i).lHigherCPP = Val(.Item(i, "Reference CPP"))
                    lItemAmp(i).lLowerCPP = Val(.Item(i, "Target CPP"))
                    lItemAmp(i).lSIPIDelay = Val(.Item(i, "SIPI Delay"))
                    lItemAmp(i).lMD = Val(.Item(i, "Modulation Depth"))
                    lItemAmp(i).lSIPIPhase = Val(.Item(i, "SIPI Phase"))
                    lItemAmp(i).lHigherAMPeriod = Val(.Item(i, "Reference AM Period"))
                    lItemAmp(i).lLowerAMPeriod = Val(.Item(i, "Target AM Period"))
                    lItemAmp(i).lHigherSIPIFactor = Val(.Item(i, "Reference SIPI Factor"))
                    lItemAmp(i).lLowerSIPIFactor = Val(.Item(i, "Target SIPI Factor"))
                    ' CInt rounds to the nearest whole number with halves to even, e.g. 100.5
                    ' gives 100; the level is then stored as a Double.
                    lItemAmp(i).lRefAmp = CInt(Val(.Item(i, "Reference: CL")))

                    ' Runs for every row, including rows skipped below for a missing amplitude. A
                    ' True return raises the flag reported after the form is shown.
                    If Create.CountTurnarounds(lItemAmp(i).lMinTurnarounds, .Item(i, "Turnarounds"), " ") Then blnErrorFormat = True

                    ' Only rows with a non-empty balanced amplitude are merged; rows with an empty
                    ' cell are dropped without any notice.
                    If .Item(i, "Target: Balanced Amp") <> "" Then 'value present
                        lItemAmp(i).lTarAmp = .Item(i, "Target: Balanced Amp")  'single value

                        '---update lRes-----------------------------------------------------------------------------------------------------------------------------
                        lFind = 0
                        ' Searches the existing groups for a matching key; the first match ends
                        ' the search with lNewIndex on that group.
                        If j > 0 Then
                            For lNewIndex = 0 To j - 1

                                '---does item already exist in lRes?---------------------------------------------------------------------------------------------
                                With lItemAmp(lNewIndex)
                                    ' Ten-field key. The reference level, turnarounds and
                                    ' amplitude are not compared, so they do not split groups.
                                    If lItemAmp(lNewIndex).lEl = lItemAmp(i).lEl And _
                                        lItemAmp(lNewIndex).lHigherCPP = lItemAmp(i).lHigherCPP And _
                                        lItemAmp(lNewIndex).lLowerCPP = lItemAmp(i).lLowerCPP And _
                                        lItemAmp(lNewIndex).lSIPIDelay = lItemAmp(i).lSIPIDelay And _
                                        lItemAmp(lNewIndex).lSIPIPhase = lItemAmp(i).lSIPIPhase And _
                                        lItemAmp(lNewIndex).lMD = lItemAmp(i).lMD And _
                                        lItemAmp(lNewIndex).lHigherAMPeriod = lItemAmp(i).lHigherAMPeriod And _
                                        lItemAmp(lNewIndex).lLowerAMPeriod = lItemAmp(i).lLowerAMPeriod And _
                                        lItemAmp(lNewIndex).lHigherSIPIFactor = lItemAmp(i).lHigherSIPIFactor And _
                                        lItemAmp(lNewIndex).lLowerSIPIFactor = lItemAmp(i).lLowerSIPIFactor Then
                                        lFind = 1
                                    End If
                                    If lFind Then Exit For
                                End With
                            Next lNewIndex
                        End If
                        If lFind = 0 Then

                            '---itemlist[] doesn't contain current item, add to itemlist[]----------------------------------------------------------------------------------
                            With lItemAmp(j)
                                .lEl = lItemAmp(i).lEl
                                .lHigherCPP = lItemAmp(i).lHigherCPP
                                .lLowerCPP = lItemAmp(i).lLowerCPP
                                .lSIPIDelay = lItemAmp(i).lSIPIDelay
                                .lMD = lItemAmp(i).lMD
                                .lSIPIPhase = lItemAmp(i).lSIPIPhase
                                .lHigherAMPeriod = lItemAmp(i).lHigherAMPeriod
                                .lLowerAMPeriod = lItemAmp(i).lLowerAMPeriod
                                .lHigherSIPIFactor = lItemAmp(i).lHigherSIPIFactor
                                .lLowerSIPIFactor = lItemAmp(i).lLowerSIPIFactor
                                .lMinItems = 1
                                .lMinTurnarounds = lItemAmp(i).lMinTurnarounds
                                .lRefAmp = lItemAmp(i).lRefAmp
                                .lTarAmp = lItemAmp(i).lTarAmp
                                .lTarSD = "0"
                            End With
                            j = j + 1
                        Else

                            '---itemlist[] contains current item (lNewIndex)-----------------------------------------------------------------------------------------------
                            With lItemAmp(lNewIndex)
                                ' Welford update: n is increased first because the new mean
                                ' divides by the new count.
                                .lMinItems = .lMinItems + 1
                                ' Example: groups with turnaround counts 6 and 4 keep 4.
                                .lMinTurnarounds = Min(.lMinTurnarounds, lItemAmp(i).lMinTurnarounds)
                                ' dSum holds the previous mean, not a sum; the M2 update below
                                ' needs it after lTarAmp has been overwritten.
                                dSum = Val(.lTarAmp)
                                ' New mean = old mean + (x - old mean)/n. Example: values 10 then
                                ' 12 give n = 2 and mean 10 + 2/2 = 11.
                                .lTarAmp = Proc.TStr(Round(dSum + (Val(lItemAmp(i).lTarAmp) - dSum) / .lMinItems, 2))
                                ' M2 += (x - old mean)*(x - new mean). Continuing the example, M2
                                ' = 0 + 2*1 = 2. A third value of 14 gives mean 12 and M2 = 2 +
                                ' 3*2 = 8. Both values are rounded to 2 decimals at every step.
                                .lTarSD = Proc.TStr(Round(Val(.lTarSD) + (Val(lItemAmp(i).lTarAmp) - dSum) * (Val(lItemAmp(i).lTarAmp) - Val(.lTarAmp)), 2))
                            End With
                        End If
                    End If
                Next i
                ' Trims the array to the merged groups.
                If j > 0 Then ReDim Preserve lItemAmp(j - 1)
            End If

            '---create results string for output------------------------------------------------------------------------------------------------------------------
            With fR.ResultList
                ' The SIPI factor columns are not written, although the factors are part of the
                ' key, so two displayed rows can look identical yet differ in factor.
                .AddCol("Index", clsItemList.ItemListFlags.ifString)
                .AddCol("Electrode", clsItemList.ItemListFlags.ifString)
                .AddCol("Reference CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("Target CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Delay", clsItemList.ItemListFlags.ifString)
                .AddCol("Modulation Depth", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Phase", clsItemList.ItemListFlags.ifString)
                .AddCol("Reference AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("Target AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("# Items", clsItemList.ItemListFlags.ifString)
                .AddCol("Min. # Turnarounds", clsItemList.ItemListFlags.ifString)
                .AddCol("Reference: CL", clsItemList.ItemListFlags.ifString)
                .AddCol("Target: Balanced Amp", clsItemList.ItemListFlags.ifString)
                .AddCol("Target: SD", clsItemList.ItemListFlags.ifString)

                ' Rows are created only when at least one group exists.
                If j > 0 Then .ItemCount = j
                For i = 0 To j - 1
                    .Item(i, "Index") = Proc.TStr(i + 1)
                    .Item(i, "Electrode") = Proc.TStr(lItemAmp(i).lEl)
                    ' Round without a digits argument rounds to a whole number with halves to
                    ' even; CDec sets the numeric type passed to Proc.TStr.
                    .Item(i, "Reference CPP") = Proc.TStr(CDec(Round(lItemAmp(i).lHigherCPP)))
                    .Item(i, "Target CPP") = Proc.TStr(CDec(Round(lItemAmp(i).lLowerCPP)))
                    ' SIPI Delay and Phase are shown as whole numbers and Modulation Depth with 1
                    ' decimal, unlike the 2 decimals in the other tables.
                    .Item(i, "SIPI Delay") = Proc.TStr(Round(lItemAmp(i).lSIPIDelay))
                    .Item(i, "Modulation Depth") = Proc.TStr(Round(lItemAmp(i).lMD, 1))
                    .Item(i, "SIPI Phase") = Proc.TStr(Round(lItemAmp(i).lSIPIPhase))
                    .Item(i, "Reference AM Period") = Proc.TStr(CDec(Round(lItemAmp(i).lHigherAMPeriod, 2)))
                    .Item(i, "Target AM Period") = Proc.TStr(CDec(Round(lItemAmp(i).lLowerAMPeriod, 2)))
                    .Item(i, "# Items") = Proc.TStr(lItemAmp(i).lMinItems)
                    .Item(i, "Min. # Turnarounds") = Proc.TStr(lItemAmp(i).lMinTurnarounds)
                    .Item(i, "Reference: CL") = Proc.TStr(lItemAmp(i).lRefAmp)
                    ' Written as stored. For a single-row group this is the raw cell text;
                    ' otherwise it is the rounded running mean.
                    .Item(i, "Target: Balanced Amp") = lItemAmp(i).lTarAmp
                    ' With one row there is no spread to estimate, and n - 1 would be 0.
                    If lItemAmp(i).lMinItems = 1 Then
                        .Item(i, "Target: SD") = "0"
                    Else
                        ' Sample SD = Sqrt(M2/(n-1)); Abs keeps Sqrt from receiving a negative
                        ' value. Continuing the example, Sqrt(8/2) = 2.
                        .Item(i, "Target: SD") = Proc.TStr(Round(Sqrt(Abs(Val(lItemAmp(i).lTarSD)) / (Val(lItemAmp(i).lMinItems) - 1)), 2))
                    End If
                Next i
            End With
        ' Other experiment types reach Show with no columns added.
        Case Else
        End Select
    End With

    fR.PostFix = ""
    ' The form opens before any format notice, so the notice appears over a visible table.
    fR.Show()
    fR.SetOptimalColWidth()

    If blnErrorFormat Then
        ' Reports the flag raised by the turnaround counting step; the message text states that
        ' the count is set to 0 for the affected rows.
        ls &= "Format of column 'Turnarounds' is invalid. Only 0 and 1, separated by blank spaces, are allowed. " & vbNewLine & "# Turnarounds set to 0 for respective item(s)." & vbNewLine & vbNewLine
    End If
    If blnValueAmp Then
        ls &= "Column(s) with balanced/centered amps either empty or not formatted correctly. Column(s) should contain a single T/F amp pair." & vbNewLine & "Respective item(s) were ignored."
    End If
    If Len(ls) Then MsgBox(ls, MsgBoxStyle.Information, "Compute/Edit Results")

End Sub


''' <summary>
''' Groups two-interval pitch-SIPI rows and reports overall and per-order counts, percentages and a
''' d' score per group. d' is computed in MATLAB only when both presentation orders occur in the
''' group. A MATLAB error aborts the routine before the form is shown.
''' </summary>
Private Sub ShowdPrimeScoresPitchSIPI()

    Dim lItem() As Item
    Dim lOrder As Integer
    Dim lIndex As Integer
    Dim i, j, lFind, lNewIndex As Integer
    Dim ls As String = ""
    Dim lsErrorFormat As String = ""
    Dim fR As New frmResult
    Dim blnErrorFormat As Boolean = False
    ' Bracketed because Error is a VB keyword. This and dPrimeScore are 1x1 arrays that receive
    ' the MATLAB variables read back for each group.
    Dim [error](0, 0) As Double
    Dim searchResult As String = ""
    Dim dPrimeScore(0, 0) As Double
    ' Sums MATLAB's err value across all groups; any nonzero total triggers one information
    ' message.
    Dim lMaxErr As Integer = 0

    Select Case glExpType
    Case EXPTYPE.expPitchSIPIMust
        With gItemList
            Call fR.Init()
            ReDim lItem(0)

            fR.Text = "Results: 2-2AFC pitch discrimination - d' Scores"

            '---initialize lRes with unique items-----------------------------------------------------------------------------------------------------------------
            j = 0
            If .ItemCount > 0 Then
                ' Raw rows are compacted in place into unique groups, as in the percent-correct
                ' routine.
                ReDim lItem(.ItemCount - 1)
                For i = 0 To .ItemCount - 1
                    lItem(i).lEl = Val(.Item(i, "Electrode"))
                    lItem(i).lHigherCPP = Val(.Item(i, "Higher CPP"))
                    lItem(i).lLowerCPP = Val(.Item(i, "Lower CPP"))
                    lItem(i).lSIPIDelay = Val(.Item(i, "SIPI Delay"))
                    lItem(i).lMD = Val(.Item(i, "Modulation Depth"))
                    lItem(i).lSIPIPhase = Val(.Item(i, "SIPI Phase"))
                    lItem(i).lHigherAMPeriod = Val(.Item(i, "Higher AM Period"))
                    lItem(i).lLowerAMPeriod = Val(.Item(i, "Lower AM Period"))
                    lItem(i).lHigherSIPIFactor = Val(.Item(i, "Higher SIPI Factor"))
                    lItem(i).lLowerSIPIFactor = Val(.Item(i, "Lower SIPI Factor"))
                    ' Order 0 counts toward lNr1 (shown as downward) and any other value toward
                    ' lNr2 (upward), but only Order 1 can score lCorrect2.
                    lOrder = Val(.Item(i, "Order"))
                    ' Response must be non-empty and 0 or 1. Correct is only tested for 0 or 1, so
                    ' an empty Correct cell reads as 0 and is counted as incorrect.
                    If (.Item(i, "Response") <> "" And (Val(.Item(i, "Response")) = 0 Or Val(.Item(i, "Response")) = 1)) And _
                        (Val(.Item(i, "Correct")) = 0 Or Val(.Item(i, "Correct")) = 1) Then

                        '---create correct, items1, correct1, items2, correct2-----------------------------------------------------------------------------------------------
                        lItem(i).lCorrect = Val(.Item(i, "Correct"))
                        ' The per-order hits come from Response matching Order, not from the
                        ' Correct column. Example: Order 1 and Response 1 give lCorrect2 = 1;
                        ' Order 0 and Response 1 give no hit on either side.
                        lIndex = Val(.Item(i, "Response"))
                        If lIndex = lOrder Then
                            If lOrder = 0 Then
                                lItem(i).lCorrect1 = 1
                                lItem(i).lCorrect2 = 0
                            End If
                            If lOrder = 1 Then
                                lItem(i).lCorrect1 = 0
                                lItem(i).lCorrect2 = 1
                            End If
                        Else
                            ' A mismatch scores nothing on either side, whatever the Correct
                            ' column says.
                            lItem(i).lCorrect1 = 0
                            lItem(i).lCorrect2 = 0
                        End If

                        '---update lRes-----------------------------------------------------------------------------------------------------------------------------
                        lFind = 0
                        If j > 0 Then
                            For lNewIndex = 0 To j - 1

                                '---does item already exist in lRes?---------------------------------------------------------------------------------------------
                                With lItem(lNewIndex)
                                    ' Same ten-field key as the percent-correct table; Order and
                                    ' Response do not split groups.
                                    If lItem(lNewIndex).lEl = lItem(i).lEl And _
                                        lItem(lNewIndex).lHigherCPP = lItem(i).lHigherCPP And _
                                        lItem(lNewIndex).lLowerCPP = lItem(i).lLowerCPP And _
                                        lItem(lNewIndex).lSIPIDelay = lItem(i).lSIPIDelay And _
                                        lItem(lNewIndex).lSIPIPhase = lItem(i).lSIPIPhase And _
                                        lItem(lNewIndex).lMD = lItem(i).lMD And _
                                        lItem(lNewIndex).lHigherAMPeriod = lItem(i).lHigherAMPeriod And _
                                        lItem(lNewIndex).lLowerAMPeriod = lItem(i).lLowerAMPeriod And _
                                        lItem(lNewIndex).lHigherSIPIFactor = lItem(i).lHigherSIPIFactor And _
                                        lItem(lNewIndex).lLowerSIPIFactor = lItem(i).lLowerSIPIFactor Then
                                        lFind = 1
                                    End If
                                    If lFind Then Exit For
                                End With
                            Next lNewIndex
                        End If
                        If lFind = 0 Then

                            '---itemlist[] doesn't contain current item, add to itemlist[]----------------------------------------------------------------------------------
                            With lItem(j)
                                .lEl = lItem(i).lEl
                                .lHigherCPP = lItem(i).lHigherCPP
                                .lLowerCPP = lItem(i).lLowerCPP
                                .lSIPIDelay = lItem(i).lSIPIDelay
                                .lMD = lItem(i).lMD
                                .lSIPIPhase = lItem(i).lSIPIPhase
                                .lHigherAMPeriod = lItem(i).lHigherAMPeriod
                                .lLowerAMPeriod = lItem(i).lLowerAMPeriod
                                .lHigherSIPIFactor = lItem(i).lHigherSIPIFactor
                                .lLowerSIPIFactor = lItem(i).lLowerSIPIFactor
                                .lCorrect = lItem(i).lCorrect
                                .lCorrect1 = lItem(i).lCorrect1
                                .lCorrect2 = lItem(i).lCorrect2
                                .lNr = 1
                                If lOrder = 0 Then
                                    .lNr1 = 1
                                Else
                                    .lNr2 = 1
                                End If
                            End With
                            j = j + 1
                        Else

                            '---itemlist[] contains current item (lNewIndex)-----------------------------------------------------------------------------------------------
                            With lItem(lNewIndex)
                                .lCorrect = .lCorrect + lItem(i).lCorrect
                                .lCorrect1 = .lCorrect1 + lItem(i).lCorrect1
                                .lCorrect2 = .lCorrect2 + lItem(i).lCorrect2
                                .lNr = .lNr + 1
                                If lOrder = 0 Then
                                    .lNr1 = .lNr1 + 1
                                Else
                                    .lNr2 = .lNr2 + 1
                                End If
                            End With
                        End If
                    End If
                    ' Raised when Correct is non-empty but either Response or Correct is outside 0
                    ' or 1. Those rows were skipped above; the flag only drives the closing
                    ' message.
                    If (.Item(i, "Correct") <> "" And (Not (Val(.Item(i, "Response")) = 0 Or Val(.Item(i, "Response")) = 1) Or _
                        Not (Val(.Item(i, "Correct")) = 0 Or Val(.Item(i, "Correct")) = 1))) Then blnErrorFormat = True
                Next i
                If j > 0 Then ReDim Preserve lItem(j - 1)
            End If

            '---create results string for output------------------------------------------------------------------------------------------------------------------
            With fR.ResultList
                .AddCol("Index", clsItemList.ItemListFlags.ifString)
                .AddCol("Electrode", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Delay", clsItemList.ItemListFlags.ifString)
                .AddCol("Modulation Depth", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Phase", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher SIPI Factor", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower SIPI Factor", clsItemList.ItemListFlags.ifString)
                .AddCol("# Items", clsItemList.ItemListFlags.ifString)
                .AddCol("# Correct", clsItemList.ItemListFlags.ifString)
                .AddCol("% Correct", clsItemList.ItemListFlags.ifString)
                ' Downward columns report Order 0 presentations and upward columns report the
                ' remaining presentations.
                .AddCol("# Items downward", clsItemList.ItemListFlags.ifString)
                .AddCol("# Correct downward", clsItemList.ItemListFlags.ifString)
                .AddCol("# Items upward", clsItemList.ItemListFlags.ifString)
                .AddCol("# Correct upward", clsItemList.ItemListFlags.ifString)
                .AddCol("% Correct downward", clsItemList.ItemListFlags.ifString)
                .AddCol("% Correct upward", clsItemList.ItemListFlags.ifString)
                .AddCol("d' Score", clsItemList.ItemListFlags.ifString)
                If j > 0 Then .ItemCount = j
                For i = 0 To j - 1
                    .Item(i, "Index") = Proc.TStr(i + 1)
                    .Item(i, "Electrode") = Proc.TStr(lItem(i).lEl)
                    .Item(i, "Higher CPP") = Proc.TStr(lItem(i).lHigherCPP)
                    .Item(i, "Lower CPP") = Proc.TStr(lItem(i).lLowerCPP)
                    .Item(i, "SIPI Delay") = Proc.TStr(Round(lItem(i).lSIPIDelay, 2))
                    .Item(i, "Modulation Depth") = Proc.TStr(Round(lItem(i).lMD, 2))
                    .Item(i, "SIPI Phase") = Proc.TStr(Round(lItem(i).lSIPIPhase, 2))
                    .Item(i, "Higher AM Period") = Proc.TStr(lItem(i).lHigherAMPeriod)
                    .Item(i, "Lower AM Period") = Proc.TStr(lItem(i).lLowerAMPeriod)
                    .Item(i, "Higher SIPI Factor") = Proc.TStr(lItem(i).lHigherSIPIFactor)
                    .Item(i, "Lower SIPI Factor") = Proc.TStr(lItem(i).lLowerSIPIFactor)
                    .Item(i, "# Items") = Proc.TStr(lItem(i).lNr)
                    .Item(i, "# Correct") = Proc.TStr(lItem(i).lCorrect)
                    .Item(i, "# Items downward") = Proc.TStr(lItem(i).lNr1)
                    .Item(i, "# Correct downward") = Proc.TStr(lItem(i).lCorrect1)
                    .Item(i, "# Items upward") = Proc.TStr(lItem(i).lNr2)
                    .Item(i, "# Correct upward") = Proc.TStr(lItem(i).lCorrect2)
                    ' If lNr1 is 0, every presentation in the group had a nonzero order, so lNr2
                    ' equals lNr and is at least 1; d' is not computed when one side is missing.
                    If lItem(i).lNr1 = 0 Then
                        ' CSng forces floating-point division before scaling to percent and
                        ' rounding to 2 decimals.
                        .Item(i, "% Correct") = Proc.TStr(Round(CSng(lItem(i).lCorrect) / lItem(i).lNr * 100, 2))
                        .Item(i, "% Correct downward") = "---"
                        .Item(i, "% Correct upward") = Proc.TStr(Round(CSng(lItem(i).lCorrect2) / lItem(i).lNr2 * 100, 2))
                        .Item(i, "d' Score") = "---"
                    ElseIf lItem(i).lNr2 = 0 Then
                        .Item(i, "% Correct") = Proc.TStr(Round(CSng(lItem(i).lCorrect) / lItem(i).lNr * 100, 2))
                        .Item(i, "% Correct downward") = Proc.TStr(Round(CSng(lItem(i).lCorrect1) / lItem(i).lNr1 * 100, 2))
                        .Item(i, "% Correct upward") = "---"
                        .Item(i, "d' Score") = "---"
                    Else
                        .Item(i, "% Correct") = Proc.TStr(Round(CSng(lItem(i).lCorrect) / lItem(i).lNr * 100, 2))
                        .Item(i, "% Correct downward") = Proc.TStr(Round(CSng(lItem(i).lCorrect1) / lItem(i).lNr1 * 100, 2))
                        .Item(i, "% Correct upward") = Proc.TStr(Round(CSng(lItem(i).lCorrect2) / lItem(i).lNr2 * 100, 2))
                        ' Passes the two hit rates, each rounded to 4 decimals, as literal
                        ' arguments. Example: 3 of 4 and 5 of 5 build the command
                        ' "[dPrime,err]=dPrimeScores(0.75,1);".
                        searchResult = STIM.Matlab("[dPrime,err]=dPrimeScores(" & Proc.TStr(Round(CSng(lItem(i).lCorrect1) / lItem(i).lNr1, 4)) & "," & Proc.TStr(Round(CSng(lItem(i).lCorrect2) / lItem(i).lNr2, 4)) & ");")
                        ' An empty reply is treated as success. Any returned text is shown as an
                        ' error, and Exit Sub leaves without showing the form, so every group
                        ' computed so far is discarded.
                        If searchResult = "" Then
                            STIM.MatlabGetRealMatrix2("dPrime", dPrimeScore)
                            STIM.MatlabGetRealMatrix2("err", [error])
                            ' err from each call is added up; a nonzero total produces the message
                            ' below.
                            lMaxErr = lMaxErr + CInt([error](0, 0))
                            ' d' is shown with 3 decimals.
                            .Item(i, "d' Score") = Proc.TStr(Round(dPrimeScore(0, 0), 3))
                        Else : MsgBox(searchResult, MsgBoxStyle.Critical, "Compute/Edit d' Scores") : Exit Sub
                        End If
                    End If
                Next i
                ' This message appears before the table window opens, because Show is called only
                ' after the Select block.
                If lMaxErr <> 0 Then MsgBox("Results contain 100% values. These values are set to 99%.", MsgBoxStyle.Information)
            End With
        End With

    ' Same procedure as the branch above, with the left and right electrodes both in the key and a
    ' looser validity test.
    Case EXPTYPE.expPitchSIPIRhySeg 'diotic
        With gItemList
            Call fR.Init()
            ReDim lItem(0)

            fR.Text = "Results: 2-2AFC pitch discrimination, RhySeg, diotic - d' Scores"

            '---initialize lRes with unique items-----------------------------------------------------------------------------------------------------------------
            j = 0
            If .ItemCount > 0 Then
                ReDim lItem(.ItemCount - 1)
                For i = 0 To .ItemCount - 1
                    lItem(i).lEl = Val(.Item(i, "El L"))
                    lItem(i).lElR = Val(.Item(i, "El R"))
                    lItem(i).lHigherCPP = Val(.Item(i, "Higher CPP"))
                    lItem(i).lLowerCPP = Val(.Item(i, "Lower CPP"))
                    lItem(i).lSIPIDelay = Val(.Item(i, "SIPI Delay"))
                    lItem(i).lMD = Val(.Item(i, "Modulation Depth"))
                    lItem(i).lSIPIPhase = Val(.Item(i, "SIPI Phase"))
                    lItem(i).lHigherAMPeriod = Val(.Item(i, "Higher AM Period"))
                    lItem(i).lLowerAMPeriod = Val(.Item(i, "Lower AM Period"))
                    lItem(i).lHigherSIPIFactor = Val(.Item(i, "Higher SIPI Factor"))
                    lItem(i).lLowerSIPIFactor = Val(.Item(i, "Lower SIPI Factor"))
                    lOrder = Val(.Item(i, "Order"))
                    ' Only Correct is validated here; Response is not required to be present.
                    If (.Item(i, "Correct") <> "" And (Val(.Item(i, "Correct")) = 0 Or Val(.Item(i, "Correct")) = 1)) Then

                        '---create correct, items1, correct1, items2, correct2-----------------------------------------------------------------------------------------------
                        lItem(i).lCorrect = Val(.Item(i, "Correct"))
                        ' Val of an empty Response is 0, so a missing response matches Order 0 and
                        ' counts as a downward hit.
                        lIndex = Val(.Item(i, "Response"))
                        If lIndex = lOrder Then
                            If lOrder = 0 Then
                                lItem(i).lCorrect1 = 1
                                lItem(i).lCorrect2 = 0
                            End If
                            If lOrder = 1 Then
                                lItem(i).lCorrect1 = 0
                                lItem(i).lCorrect2 = 1
                            End If
                        Else
                            lItem(i).lCorrect1 = 0
                            lItem(i).lCorrect2 = 0
                        End If

                        '---update lRes-----------------------------------------------------------------------------------------------------------------------------
                        lFind = 0
                        If j > 0 Then
                            For lNewIndex = 0 To j - 1

                                '---does item already exist in lRes?---------------------------------------------------------------------------------------------
                                With lItem(lNewIndex)
                                    ' Eleven-field key including the right electrode.
                                    If lItem(lNewIndex).lEl = lItem(i).lEl And _
                                        lItem(lNewIndex).lElR = lItem(i).lElR And _
                                        lItem(lNewIndex).lHigherCPP = lItem(i).lHigherCPP And _
                                        lItem(lNewIndex).lLowerCPP = lItem(i).lLowerCPP And _
                                        lItem(lNewIndex).lSIPIDelay = lItem(i).lSIPIDelay And _
                                        lItem(lNewIndex).lSIPIPhase = lItem(i).lSIPIPhase And _
                                        lItem(lNewIndex).lMD = lItem(i).lMD And _
                                        lItem(lNewIndex).lHigherAMPeriod = lItem(i).lHigherAMPeriod And _
                                        lItem(lNewIndex).lLowerAMPeriod = lItem(i).lLowerAMPeriod And _
                                        lItem(lNewIndex).lHigherSIPIFactor = lItem(i).lHigherSIPIFactor And _
                                        lItem(lNewIndex).lLowerSIPIFactor = lItem(i).lLowerSIPIFactor Then
                                        lFind = 1
                                    End If
                                    If lFind Then Exit For
                                End With
                            Next lNewIndex
                        End If
                        If lFind = 0 Then

                            '---itemlist[] doesn't contain current item, add to itemlist[]----------------------------------------------------------------------------------
                            With lItem(j)
                                .lEl = lItem(i).lEl
                                .lElR = lItem(i).lElR
                                .lHigherCPP = lItem(i).lHigherCPP
                                .lLowerCPP = lItem(i).lLowerCPP
                                .lSIPIDelay = lItem(i).lSIPIDelay
                                .lMD = lItem(i).lMD
                                .lSIPIPhase = lItem(i).lSIPIPhase
                                .lHigherAMPeriod = lItem(i).lHigherAMPeriod
                                .lLowerAMPeriod = lItem(i).lLowerAMPeriod
                                .lHigherSIPIFactor = lItem(i).lHigherSIPIFactor
                                .lLowerSIPIFactor = lItem(i).lLowerSIPIFactor
                                .lCorrect = lItem(i).lCorrect
                                .lCorrect1 = lItem(i).lCorrect1
                                .lCorrect2 = lItem(i).lCorrect2
                                .lNr = 1
                                If lOrder = 0 Then
                                    .lNr1 = 1
                                Else
                                    .lNr2 = 1
                                End If
                            End With
                            j = j + 1
                        Else

                            '---itemlist[] contains current item (lNewIndex)-----------------------------------------------------------------------------------------------
                            With lItem(lNewIndex)
                                .lCorrect = .lCorrect + lItem(i).lCorrect
                                .lCorrect1 = .lCorrect1 + lItem(i).lCorrect1
                                .lCorrect2 = .lCorrect2 + lItem(i).lCorrect2
                                .lNr = .lNr + 1
                                If lOrder = 0 Then
                                    .lNr1 = .lNr1 + 1
                                Else
                                    .lNr2 = .lNr2 + 1
                                End If
                            End With
                        End If
                    End If
                    ' Only a non-empty Correct outside 0 or 1 raises the flag in this branch.
                    If (.Item(i, "Correct") <> "" And Not (Val(.Item(i, "Correct")) = 0 Or Val(.Item(i, "Correct")) = 1)) Then blnErrorFormat = True
                Next i
                If j > 0 Then ReDim Preserve lItem(j - 1)
            End If

            '---create results string for output------------------------------------------------------------------------------------------------------------------
            With fR.ResultList
                .AddCol("Index", clsItemList.ItemListFlags.ifString)
                .AddCol("El L", clsItemList.ItemListFlags.ifString)
                .AddCol("El R", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower CPP", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Delay", clsItemList.ItemListFlags.ifString)
                .AddCol("Modulation Depth", clsItemList.ItemListFlags.ifString)
                .AddCol("SIPI Phase", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower AM Period", clsItemList.ItemListFlags.ifString)
                .AddCol("Higher SIPI Factor", clsItemList.ItemListFlags.ifString)
                .AddCol("Lower SIPI Factor", clsItemList.ItemListFlags.ifString)
                .AddCol("# Items", clsItemList.ItemListFlags.ifString)
                .AddCol("# Correct", clsItemList.ItemListFlags.ifString)
                .AddCol("% Correct", clsItemList.ItemListFlags.ifString)
                .AddCol("# Items downward", clsItemList.ItemListFlags.ifString)
                .AddCol("# Correct downward", clsItemList.ItemListFlags.ifString)
                .AddCol("# Items upward", clsItemList.ItemListFlags.ifString)
                .AddCol("# Correct upward", clsItemList.ItemListFlags.ifString)
                .AddCol("% Correct downward", clsItemList.ItemListFlags.ifString)
                .AddCol("% Correct upward", clsItemList.ItemListFlags.ifString)
                .AddCol("d' Score", clsItemList.ItemListFlags.ifString)
                If j > 0 Then .ItemCount = j
                For i = 0 To j - 1
                    .Item(i, "Index") = Proc.TStr(i + 1)
                    .Item(i, "El L") = Proc.TStr(lItem(i).lEl)
                    .Item(i, "El R") = Proc.TStr(lItem(i).lElR)
                    .Item(i, "Higher CPP") = Proc.TStr(lItem(i).lHigherCPP)
                    .Item(i, "Lower CPP") = Proc.TStr(lItem(i).lLowerCPP)
                    .Item(i, "SIPI Delay") = Proc.TStr(Round(lItem(i).lSIPIDelay, 2))
                    .Item(i, "Modulation Depth") = Proc.TStr(Round(lItem(i).lMD, 2))
                    .Item(i, "SIPI Phase") = Proc.TStr(Round(lItem(i).lSIPIPhase, 2))
                    .Item(i, "Higher AM Period") = Proc.TStr(lItem(i).lHigherAMPeriod)
                    .Item(i, "Lower AM Period") = Proc.TStr(lItem(i).lLowerAMPeriod)
                    .Item(i, "Higher SIPI Factor") = Proc.TStr(lItem(i).lHigherSIPIFactor)
                    .Item(i, "Lower SIPI Factor") = Proc.TStr(lItem(i).lLowerSIPIFactor)
                    .Item(i, "# Items") = Proc.TStr(lItem(i).lNr)
                    .Item(i, "# Correct") = Proc.TStr(lItem(i).lCorrect)
                    .Item(i, "# Items downward") = Proc.TStr(lItem(i).lNr1)
                    .Item(i, "# Correct downward") = Proc.TStr(lItem(i).lCorrect1)
                    .Item(i, "# Items upward") = Proc.TStr(lItem(i).lNr2)
                    .Item(i, "# Correct upward") = Proc.TStr(lItem(i).lCorrect2)
                    ' Percentages are still shown for the side that has presentations; only d'
                    ' needs both sides.
                    If lItem(i).lNr1 = 0 Then
                        .Item(i, "% Correct") = Proc.TStr(Round(CSng(lItem(i).lCorrect) / lItem(i).lNr * 100, 2))
                        .Item(i, "% Correct downward") = "---"
                        .Item(i, "% Correct upward") = Proc.TStr(Round(CSng(lItem(i).lCorrect2) / lItem(i).lNr2 * 100, 2))
                        .Item(i, "d' Score") = "---"
                    ElseIf lItem(i).lNr2 = 0 Then
                        .Item(i, "% Correct") = Proc.TStr(Round(CSng(lItem(i).lCorrect) / lItem(i).lNr * 100, 2))
                        .Item(i, "% Correct downward") = Proc.TStr(Round(CSng(lItem(i).lCorrect1) / lItem(i).lNr1 * 100, 2))
                        .Item(i, "% Correct upward") = "---"
                        .Item(i, "d' Score") = "---"
                    Else
                        .Item(i, "% Correct") = Proc.TStr(Round(CSng(lItem(i).lCorrect) / lItem(i).lNr * 100, 2))
                        .Item(i, "% Correct downward") = Proc.TStr(Round(CSng(lItem(i).lCorrect1) / lItem(i).lNr1 * 100, 2))
                        .Item(i, "% Correct upward") = Proc.TStr(Round(CSng(lItem(i).lCorrect2) / lItem(i).lNr2 * 100, 2))
                        ' Same MATLAB call as above: hit rates for order 0 and order 1, each
                        ' rounded to 4 decimals.
                        searchResult = STIM.Matlab("[dPrime,err]=dPrimeScores(" & Proc.TStr(Round(CSng(lItem(i).lCorrect1) / lItem(i).lNr1, 4)) & "," & Proc.TStr(Round(CSng(lItem(i).lCorrect2) / lItem(i).lNr2, 4)) & ");")
                        ' A non-empty reply from MATLAB ends the routine immediately, without the
                        ' table.
                        If searchResult = "" Then
                            STIM.MatlabGetRealMatrix2("dPrime", dPrimeScore)
                            STIM.MatlabGetRealMatrix2("err", [error])
                            ' The err values from all groups are summed for the single message
                            ' after the loop.
                            lMaxErr = lMaxErr + CInt([error](0, 0))
                            .Item(i, "d' Score") = Proc.TStr(Round(dPrimeScore(0, 0), 3))
                        Else : MsgBox(searchResult, MsgBoxStyle.Critical, "Compute/Edit d' Scores") : Exit Sub
                        End If
                    End If
                Next i
                ' Shown once, before the form opens, when any group reported a nonzero err.
                If lMaxErr <> 0 Then MsgBox("Results contain 100% values. These values are set to 99%.", MsgBoxStyle.Information)
            End With
        End With
    ' Other experiment types fall through to an empty form.
    Case Else
    End Select

    ' Reached only if no MATLAB call failed, since a failure leaves the routine early.
    fR.PostFix = "dPrime"
    fR.Show()
    fR.SetOptimalColWidth()

    If blnErrorFormat Then
        ls &= "At least one item contained an invalid 'Response' or 'Correct' result. Only 0 and 1 are valid." & vbNewLine & "The respective item(s) was/were ignored."
    End If
    ' The format notice is shown after the table window and after any MATLAB message.
    If Len(ls) Then MsgBox(ls, MsgBoxStyle.Information, "Compute/Edit d' Scores")

End Sub

End Module
