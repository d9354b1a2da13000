''' <summary>
''' Builds results tables, staircase plots and recalculated thresholds from the shared item list
''' (ItemList), and Execute picks the routine from the experiment type and a menu index. Each table
''' routine sizes a scratch Item array to the list length. It then calls a matching CheckRepetition
''' routine that merges finished rows with identical condition values into one entry, trims the
''' array to the merged count, sorts it and writes one row per condition into a new frmResult
''' window. Threshold tables average the THR values of the repetitions and report their spread,
''' while percent-correct tables sum CORRECT counts instead. The plot routines pass the signal,
''' response and turnaround columns of the selected rows to Matlab, and ReCalcThrStdForItem rewrites
''' THR and STD from the last turnarounds through CalcThrStdForItem.
''' </summary>
Module Result

    ''' <summary>
    ''' Scratch record for one stimulus condition: the key fields a CheckRepetition routine
    ''' compares, plus accumulated results. Each experiment type fills only its own subset and unset
    ''' fields stay zero, which matters to SortArray, whose keys CValue, PrecFreq and SigFreq are
    ''' zero for some types.
    ''' </summary>
    Private Structure Item
        Dim CValue As Double
        Dim PrecFreq As Integer
        Dim SigFreq As Integer
        Dim MaskF0 As Integer
        Dim MaskFmin As Integer
        Dim MaskFmax As Integer
        Dim PrecLevel As Double
        Dim MaskLevel As Double

        Dim SMc As Double
        Dim SMD As Double
        Dim SF As Double
        Dim SMf0 As Double
        Dim SMn1 As Double
        Dim SMn2 As Double
        Dim SML As Double
        Dim SOD As Double
        Dim CTD As Double
        Dim COD As Double
        Dim CTF As Double
        Dim CTL As Double
        Dim CSc As Double
        Dim CSf0 As Double
        Dim CSn1 As Double
        Dim CSn2 As Double
        Dim CSl As Double
        Dim CSd As Double

        ''' <summary>
        ''' One element per merged repetition: Thr(k) and Std(k) come from the k-th matching
        ''' finished row in list order, and the arrays grow with ReDim Preserve as repeats are
        ''' found.
        ''' </summary>
        Dim Thr() As Double
        Dim Std() As Double
        ''' <summary>
        ''' Number of list rows merged into this entry; in threshold tables it equals the filled
        ''' length of Thr, in percent-correct tables it is the trial count used as the denominator.
        ''' </summary>
        Dim lNr As Integer

        Dim HarmoF0 As Integer
        Dim HarmoFminN As Integer
        Dim HarmoFmaxN As Integer
        Dim PrecurLvlLeft As Double
        Dim PrecurLvlRight As Double
        Dim HarmoLvlLeft As Double
        Dim HarmoLvlRight As Double

        Dim ITD As Double
        Dim SigDur As Double
        Dim SigOnDel As Double
        Dim MaskDur As Double

        ''' <summary>
        ''' TarDur and TarLev are Integer, so the Val result of the list text is rounded to a whole
        ''' number when stored, and rows whose values round alike are merged.
        ''' </summary>
        Dim TarDur As Integer
        Dim TarLev As Integer
        Dim randIntZeroToNine As Integer

        Dim NotchWidFacL As Double
        Dim NotchWidFacU As Double

        ''' <summary>
        ''' Running sum of the CORRECT column over all merged rows, divided by lNr for the
        ''' percent-correct column.
        ''' </summary>
        Dim lCorrect As Integer
    End Structure

    ''' <summary>
    ''' Dispatches a results-menu action: for every listed type index 0 opens that type's table,
    ''' while 1 and 2 map to plotting or recalculation where the type offers them. A type or index
    ''' without a Case does nothing.
    ''' </summary>
    Public Sub Execute(ByRef lIndex As Integer)
        Select Case INISettings.glExpType
            Case ExpType.BS_Masking
                Select Case lIndex
                    Case 0 : ShowResultsTable7()
                    ' For this type index 1 refills the random columns instead of plotting a
                    ' staircase.
                    Case 1 : FillRandomTargetLevelsRandIntZeroToNine()
                End Select
            Case ExpType.Notching
                Select Case lIndex
                    Case 0 : ShowResultsTable6()
                    Case 1 : PlotStaircase()
                    Case 2 : ReCalcThrStdForItem()
                End Select
            ' Both level types share one table because both are grouped by the same eight columns
            ' in CheckRepetition.
            Case ExpType.RM_Level, ExpType.RM_Level_CSpec
                Select Case lIndex
                    Case 0 : ShowResultsTable()
                    Case 1 : PlotStaircase()
                    Case 2 : ReCalcThrStdForItem()
                End Select
            Case ExpType.Backward_Masking
                Select Case lIndex
                    Case 0 : ShowResultsTable5()
                    Case 1 : PlotStaircase()
                    Case 2 : ReCalcThrStdForItem()
                End Select
            Case ExpType.ITDCS
                Select Case lIndex
                    Case 0 : ShowResultsTableITDCS()
                End Select
            Case ExpType.ITD
                Select Case lIndex
                    Case 0 : ShowResultsTableITD()
                    Case 1 : PlotStaircaseITD()
                    Case 2 : ReCalcThrStdForItem()
                End Select
            Case ExpType.BiPhasic2IFC
                Select Case lIndex
                    Case 0 : ShowResultsTableNN()
                    Case 1 : PlotStaircase()
                    Case 2 : ReCalcThrStdForItem()
                End Select
        End Select
    End Sub

    ''' <summary>
    ''' Overwrites TARGETLEVEL and RANDINTZEROTONINE in every row after the user confirms; an empty
    ''' list or a No answer leaves the list unchanged.
    ''' </summary>
    Public Sub FillRandomTargetLevelsRandIntZeroToNine()
        Dim i As Integer, l As clsItemList

        l = ItemList
        If l.ItemCount = 0 Then Exit Sub

        If MsgBox("Dou you want to (re)fill the columns TargetLevel and randIntZeroToNine with random values? Existing" &
                  " values will be overwritten!", vbYesNo + vbQuestion, "TargetLevel, randIntZeroToNine") = vbNo Then _
                  Exit Sub

        ' Reseeds Rnd from the system timer so each fill gives a different sequence.
        Randomize()

        For i = 0 To l.ItemCount - 1
            ' Rnd() lies in [0,1), so Floor((UBound+1)*Rnd()) yields an index from 0 to UBound
            ' with equal chance; with four values in gvarExp(1).varValue, Rnd() = 0.73 gives
            ' Floor(2.92) = 2, the third value.
            l.Item(i, "TARGETLEVEL") = gvarExp(1).varValue(Math.Floor((UBound(gvarExp(1).varValue) + 1) * Rnd()))
            ' The same scheme over ten slots gives a whole number from 0 to 9, stored as text
            ' through TStr.
            l.Item(i, "RANDINTZEROTONINE") = TStr(CInt(Math.Floor(10 * Rnd())))
        Next i
        l = Nothing
    End Sub

    ''' <summary>
    ''' Percent-correct table for BS_Masking: CheckRepetition7 merges rows on nine stimulus columns
    ''' and sums their correct counts.
    ''' </summary>
    Public Sub ShowResultsTable7()
        Dim Form As New frmResult
        Dim l As clsItemList
        Dim Item() As Item, NrOfRep As Integer
        Dim i As Integer
        Dim sText As String = "", sTemp As String

        Form.Init()

        ' Sized for the case where no two rows match; the merge routine fills entries from index 0
        ' upward and reports how many it used.
        ReDim Item(ItemList.ItemCount - 1)
        CheckRepetition7(Item, NrOfRep)
        ' NrOfRep stays 0 when the list is empty or no row qualified; in the second case the merge
        ' routine has already warned the user, so the form is not shown.
        If NrOfRep = 0 Then Exit Sub 'NrOfRep = # of items w/o repetition!
        ' Drops the unused tail so UBound(Item)+1 equals the number of distinct conditions.
        ReDim Preserve Item(NrOfRep - 1)
        ' Of the three SortArray keys only CValue (MaskerC) is filled for this type, so rows are
        ' ordered by masker C alone.
        SortArray(Item)

        ' Columns are added below and cells are written by position, so the AddCol order must
        ' match the order of the numCol writes in the loop.
        Form.Init()
        Form.Text = "Results Table"
        l = Form.ResultList
        l.AddCol("Index", clsItemList.ItemListFlags.ifString)
        l.AddCol("MaskerDur", clsItemList.ItemListFlags.ifString)
        l.AddCol("TargetDur", clsItemList.ItemListFlags.ifString)
        l.AddCol("TargetLevel", clsItemList.ItemListFlags.ifString)
        l.AddCol("MaskerC", clsItemList.ItemListFlags.ifString)
        l.AddCol("randIntZeroToNine", clsItemList.ItemListFlags.ifString)
        l.AddCol("MaskerF0", clsItemList.ItemListFlags.ifString)
        l.AddCol("MaskerN1", clsItemList.ItemListFlags.ifString)
        l.AddCol("MaskerN2", clsItemList.ItemListFlags.ifString)
        l.AddCol("MaskerLevel", clsItemList.ItemListFlags.ifString)
        l.AddCol("Pc Correct", clsItemList.ItemListFlags.ifString)
        l.AddCol("Correct", clsItemList.ItemListFlags.ifString)
        l.AddCol("# of Items", clsItemList.ItemListFlags.ifString)
        ' Sets the row count before any cell is written, so every (i, numCol) target exists.
        l.ItemCount = UBound(Item) + 1

        For i = 0 To UBound(Item)
            ' numCol advances after each write, so a new column needs its AddCol at the same
            ' position as its write.
            Dim numCol As Integer = 0
            l.Item(i, numCol) = TStr(i + 1) : numCol += 1
            l.Item(i, numCol) = TStr(Item(i).MaskDur) : numCol += 1
            l.Item(i, numCol) = TStr(Item(i).TarDur) : numCol += 1
            l.Item(i, numCol) = TStr(Item(i).TarLev) : numCol += 1
            l.Item(i, numCol) = TStr(Item(i).CValue) : numCol += 1
            l.Item(i, numCol) = TStr(Item(i).randIntZeroToNine) : numCol += 1
            l.Item(i, numCol) = TStr(Item(i).MaskF0) : numCol += 1
            l.Item(i, numCol) = TStr(Item(i).MaskFmin) : numCol += 1
            l.Item(i, numCol) = TStr(Item(i).MaskFmax) : numCol += 1
            l.Item(i, numCol) = TStr(Item(i).MaskLevel) : numCol += 1
            ' Example: three merged rows with CORRECT 1, 0 and 1 give lCorrect 2 and lNr 3, shown
            ' as Round(100*2/3, 2) = 66.67.
            l.Item(i, numCol) = TStr(Math.Round(100 * Val(Item(i).lCorrect) / Val(Item(i).lNr),
                                                2)) : numCol += 1 'Pc correct
            l.Item(i, numCol) = TStr(Item(i).lCorrect) : numCol += 1 'Nr of correct
            l.Item(i, numCol) = TStr(Item(i).lNr) : numCol += 1 'Nr of total
        Next i

        Form.Show()
        l.SetOptimalColWidth()
        l = Nothing
    End Sub

    ''' <summary>
    ''' Merges finished rows of ItemList into ItemArr, one entry per distinct combination of the
    ''' nine masker and target columns, and returns the entry count in lNr. ItemArr must already
    ''' hold at least ItemCount elements; on an empty list lNr is left as it was.
    ''' </summary>
    Private Sub CheckRepetition7(ByRef ItemArr() As Item, ByRef lNr As Integer)
        Dim Item As New Item
        Dim i, j, k As Integer
        Dim l As clsItemList, blnSkip As Boolean

        l = ItemList
        If l.ItemCount = 0 Then Exit Sub

        lNr = 0
        ' The scratch Item is reused for every row, and each key field is overwritten on each
        ' pass, so no key carries over from the previous row.
        For i = 0 To l.ItemCount - 1 'Backward masking --> MaskerDur and TargetDur!
            Item.MaskDur = Val(l.Item(i, "MaskerDur"))
            Item.TarDur = Val(l.Item(i, "TargetDur"))
            Item.TarLev = Val(l.Item(i, "TargetLevel"))
            Item.CValue = Val(l.Item(i, "MaskerC"))
            Item.randIntZeroToNine = Val(l.Item(i, "randIntZeroToNine"))
            Item.MaskF0 = Val(l.Item(i, "MaskerF0"))
            Item.MaskFmin = Val(l.Item(i, "MaskerN1"))
            Item.MaskFmax = Val(l.Item(i, "MaskerN2"))
            ' CInt rounds the masker level to a whole number before grouping, so levels such as
            ' 60.2 and 59.8 fall into the same entry.
            Item.MaskLevel = CInt(Val(l.Item(i, "MaskerLevel")))
            Item.lCorrect = Val(l.Item(i, "CORRECT"))

            ' A row counts only when CORRECT has text and its status is FinishedOK; rows with any
            ' other status are ignored.
            If IsNumeric(Val(l.Item(i, "CORRECT"))) And l.Item(i, "CORRECT") <> "" And
                                                           ItemList.ItemStatus(i) = clsItemList.Status.FinishedOK Then

                blnSkip = 0
                ' The first qualifying row has nothing to match, so the search starts only once
                ' one entry exists.
                If lNr > 0 Then
                    For j = 0 To UBound(ItemArr)
                        With ItemArr(j)
                            ' All nine fields must be equal; doubles are compared with =, so
                            ' values that differ only in a late digit form separate groups.
                            If .MaskDur = Item.MaskDur And .TarDur = Item.TarDur And .TarLev = Item.TarLev And
                                                           .CValue = Item.CValue And .randIntZeroToNine =
                                                           Item.randIntZeroToNine And .MaskF0 = Item.MaskF0 And
                                                           .MaskFmin = Item.MaskFmin And .MaskFmax = Item.MaskFmax And
                                                           .MaskLevel = Item.MaskLevel Then blnSkip = True
                        End With
                        ' Exit For leaves j on the matching entry, which the Else branch below
                        ' updates.
                        If blnSkip Then Exit For
                    Next j
                End If

                ' A new condition takes the next free slot ItemArr(lNr) with a trial count of one
                ' and this row's CORRECT value.
                If blnSkip = False Then
                    With ItemArr(lNr)
                        .MaskDur = Item.MaskDur : .TarDur = Item.TarDur : .TarLev = Item.TarLev :
                                                                          .CValue = Item.CValue : .randIntZeroToNine =
                                                                          Item.randIntZeroToNine : .MaskF0 =
                                                                          Item.MaskF0 : .MaskFmin = Item.MaskFmin :
                                                                          .MaskFmax = Item.MaskFmax : .MaskLevel =
                                                                          Item.MaskLevel : .lNr = 1 : .lCorrect =
                                                                          Item.lCorrect
                        lNr += 1
                    End With
                Else
                    ' A repeat adds one trial and its CORRECT value: an entry with lNr 2 and
                    ' lCorrect 1, merged with a row whose CORRECT is 1, becomes lNr 3 and lCorrect
                    ' 2.
                    With ItemArr(j)
                        .lNr += 1 : .lCorrect += Item.lCorrect
                    End With
                End If
            End If
        Next i
        l = Nothing

        ' The user is warned here, so callers can simply exit when lNr is 0.
        If lNr = 0 Then MsgBox("There are no valid items in the current item list!", vbCritical)

    End Sub

    ''' <summary>
    ''' Threshold table for Notching: CheckRepetition6 merges rows on eighteen masker, signal and
    ''' cursor columns, and each condition shows its mean THR, the spread of the THR values and the
    ''' repeat count.
    ''' </summary>
    Public Sub ShowResultsTable6()
        Dim Form As New frmResult
        Dim l As clsItemList
        Dim Item() As Item, NrOfRep As Integer
        Dim i As Integer, j As Integer
        Dim sText As String = "", sTemp As String, blnErr As Boolean
        Dim dStd As Double, dThr As Double

        Form.Init()

        blnErr = False
        ReDim Item(ItemList.ItemCount - 1)
        CheckRepetition6(Item, NrOfRep)
        If NrOfRep = 0 Then Exit Sub 'NrOfRep = # of items w/o repetition!
        ReDim Preserve Item(NrOfRep - 1)
        ' CheckRepetition6 never sets CValue, PrecFreq or SigFreq, so every SortArray key is zero,
        ' no swap happens and rows stay in the order their conditions first appear in the item
        ' list.
        SortArray(Item)

        Form.Init()
        Form.Text = "Results Table"
        l = Form.ResultList
        l.AddCol("Index", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor Tone Freq", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor SPHC F0", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor Onset Delay", clsItemList.ItemListFlags.ifString)
        l.AddCol("Simul Mask Dur", clsItemList.ItemListFlags.ifString)
        l.AddCol("Signal Onset Delay", clsItemList.ItemListFlags.ifString)
        l.AddCol("Simul Mask C", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor SPHC C", clsItemList.ItemListFlags.ifString)
        l.AddCol("Signal Freq", clsItemList.ItemListFlags.ifString)
        l.AddCol("Simul Mask F0", clsItemList.ItemListFlags.ifString)
        l.AddCol("Simul Mask N1", clsItemList.ItemListFlags.ifString)
        l.AddCol("Simul Mask N2", clsItemList.ItemListFlags.ifString)
        l.AddCol("Simul Mask Level", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor Tone Dur", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor Tone Level", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor SPHC N1", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor SPHC N2", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor SPHC Level", clsItemList.ItemListFlags.ifString)
        l.AddCol("Cursor SPHC Dur", clsItemList.ItemListFlags.ifString)
        l.AddCol("Thr", clsItemList.ItemListFlags.ifString)
        l.AddCol("Std all Items", clsItemList.ItemListFlags.ifString)
        l.AddCol("# of Items", clsItemList.ItemListFlags.ifString)
        l.ItemCount = UBound(Item) + 1

        For i = 0 To UBound(Item)
            ' Cells here are addressed by column header text, not by position as in the other
            ' tables.
            l.Item(i, "INDEX") = TStr(i + 1)
            l.Item(i, "Simul Mask C") = TStr(Item(i).SMc)
            l.Item(i, "Simul Mask Dur") = TStr(Item(i).SMD)
            l.Item(i, "Signal Freq") = TStr(Item(i).SF)
            l.Item(i, "Simul Mask F0") = TStr(Item(i).SMf0)
            l.Item(i, "Simul Mask N1") = TStr(Item(i).SMn1)
            l.Item(i, "Simul Mask N2") = TStr(Item(i).SMn2)
            l.Item(i, "Simul Mask Level") = TStr(Item(i).SML)
            l.Item(i, "Signal Onset Delay") = TStr(Item(i).SOD)
            l.Item(i, "Cursor Tone Dur") = TStr(Item(i).CTD)
            l.Item(i, "Cursor Onset Delay") = TStr(Item(i).COD)
            l.Item(i, "Cursor Tone Freq") = TStr(Item(i).CTF)
            l.Item(i, "Cursor Tone Level") = TStr(Item(i).CTL)
            l.Item(i, "Cursor SPHC C") = TStr(Item(i).CSc)
            l.Item(i, "Cursor SPHC F0") = TStr(Item(i).CSf0)
            l.Item(i, "Cursor SPHC N1") = TStr(Item(i).CSn1)
            l.Item(i, "Cursor SPHC N2") = TStr(Item(i).CSn2)
            l.Item(i, "Cursor SPHC Level") = TStr(Item(i).CSl)
            l.Item(i, "Cursor SPHC Dur") = TStr(Item(i).CSd)

            ' Both sums restart for each condition, so dStd does not carry the previous
            ' condition's value.
            dThr = 0 : dStd = 0
            For j = 0 To GetUbound(Item(i).Thr)
                dThr += Item(i).Thr(j)
            Next j
            ' After the For loop j is one past GetUbound, which is the number of stored
            ' thresholds, so this gives the mean; Thr {-40, -44} leaves j = 2 and dThr = -42.
            dThr /= j
            l.Item(i, "Thr") = TStr(Math.Round(dThr, 2))

            For j = 0 To GetUbound(Item(i).Thr)
                dStd += (Item(i).Thr(j) - dThr) ^ 2
            Next j
            ' Population standard deviation of the repetition thresholds, divided by n: for {-40,
            ' -44} around -42 the squares 4 and 4 give Sqrt(8/2) = 2, and a single repetition
            ' gives 0.
            dStd = Math.Sqrt(dStd / j)
            l.Item(i, "Std all Items") = TStr(Math.Round(dStd, 2))

            ' j still holds the count from the second loop, which equals the first because both
            ' loops run over the same Thr array.
            l.Item(i, "# of Items") = TStr(j)

        Next i

        Form.Show()
        l.SetOptimalColWidth()
        l = Nothing

        If blnErr Then MsgBox("One or more errors occured when calculating levels in [dB FS]!", vbCritical,
                              "Show Results Table")
    End Sub

    ''' <summary>
    ''' Merges finished Notching rows into ItemArr by the eighteen columns read below, collecting
    ''' one THR and one STD for each matching row; lNr returns the number of distinct conditions.
    ''' </summary>
    Private Sub CheckRepetition6(ByRef ItemArr() As Item, ByRef lNr As Integer)
        Dim Item As New Item
        Dim i, j, k As Integer
        Dim l As clsItemList, blnSkip As Boolean

        l = ItemList
        If l.ItemCount = 0 Then Exit Sub

        lNr = 0
        For i = 0 To l.ItemCount - 1
            Item.SMc = Val(l.Item(i, "Simul Mask C"))
            Item.SMD = Val(l.Item(i, "Simul Mask Dur"))
            Item.SF = Val(l.Item(i, "Signal Freq"))
            Item.SMf0 = Val(l.Item(i, "Simul Mask F0"))
            Item.SMn1 = Val(l.Item(i, "Simul Mask N1"))
            Item.SMn2 = Val(l.Item(i, "Simul Mask N2"))
            Item.SML = Val(l.Item(i, "Simul Mask Level"))
            Item.SOD = Val(l.Item(i, "Signal Onset Delay"))
            Item.CTD = Val(l.Item(i, "Cursor Tone Dur"))
            Item.COD = Val(l.Item(i, "Cursor Onset Delay"))
            Item.CTF = Val(l.Item(i, "Cursor Tone Freq"))
            Item.CTL = Val(l.Item(i, "Cursor Tone Level"))
            Item.CSc = Val(l.Item(i, "Cursor SPHC C"))
            Item.CSf0 = Val(l.Item(i, "Cursor SPHC F0"))
            Item.CSn1 = Val(l.Item(i, "Cursor SPHC N1"))
            Item.CSn2 = Val(l.Item(i, "Cursor SPHC N2"))
            Item.CSl = Val(l.Item(i, "Cursor SPHC Level"))
            Item.CSd = Val(l.Item(i, "Cursor SPHC Dur"))

            ' A row qualifies only when THR has text, RESPONSES is not empty and the status is
            ' FinishedOK, so rows without a measured staircase are skipped.
            If IsNumeric(Val(l.Item(i, "THR"))) And l.Item(i, "THR") <> "" And Len(l.Item(i, "RESPONSES")) > 0 And ItemList.ItemStatus(
                i) = clsItemList.Status.FinishedOK Then

                ' Resets the scratch arrays to one element for each qualifying row, so Item.Thr(0)
                ' and Item.Std(0) hold only the current row's values.
                ReDim Preserve Item.Thr(0), Item.Std(0)
                Item.Thr(0) = Val(l.Item(i, "THR"))
                Item.Std(0) = Val(l.Item(i, "STD"))

                blnSkip = 0
                If lNr > 0 Then
                    For j = 0 To UBound(ItemArr)
                        With ItemArr(j)
                            If .SMc = Item.SMc And .SMD = Item.SMD And .SF = Item.SF And .SMf0 = Item.SMf0 And .SMn1 =
                            Item.SMn1 And .SMn2 = Item.SMn2 And .SML = Item.SML And .SOD = Item.SOD And .CTD = Item.CTD And .COD =
                            Item.COD And .CTF = Item.CTF And .CTL = Item.CTL And .CSc = Item.CSc And .CSf0 = Item.CSf0 And .CSn1 =
                            Item.CSn1 And .CSn2 = Item.CSn2 And .CSl = Item.CSl And .CSd = Item.CSd Then blnSkip = True
                        End With
                        If blnSkip Then Exit For
                    Next j
                End If

                If blnSkip = False Then
                    ' For a new condition the key fields are copied, and ReDim Preserve allocates
                    ' the entry's own one-element arrays instead of sharing the scratch arrays,
                    ' which are reallocated on the next row.
                    With ItemArr(lNr)
                        .SMc = Item.SMc : .SMD = Item.SMD : .SF = Item.SF : .SMf0 = Item.SMf0 : .SMn1 = Item.SMn1 :
                        .SMn2 = Item.SMn2 : .SML = Item.SML : .SOD = Item.SOD : .CTD = Item.CTD : .COD = Item.COD : .CTF =
                        Item.CTF : .CTL = Item.CTL : .CSc = Item.CSc : .CSf0 = Item.CSf0 : .CSn1 = Item.CSn1 : .CSn2 =
                        Item.CSn2 : .CSl = Item.CSl : .CSd = Item.CSd
                        ReDim Preserve .Thr(0), .Std(0)
                        .Thr(0) = Item.Thr(0) : .Std(0) = Item.Std(0) : .lNr = 1

                        lNr += 1
                    End With
                Else
                    With ItemArr(j)
                        ' Grows the entry's arrays by one, using the current count as the new
                        ' upper bound: with lNr 2 the arrays become indices 0 to 2, the new values
                        ' land at index 2, and then lNr becomes 3.
                        ReDim Preserve .Thr(.lNr), .Std(.lNr)
                        .Thr(.lNr) = Item.Thr(0)
                        .Std(.lNr) = Item.Std(0)
                        .lNr += 1
                    End With
                End If
            End If
        Next i
        l = Nothing

        If lNr = 0 Then MsgBox("There are no valid items in the current item list!", vbCritical)

    End Sub

    ''' <summary>
    ''' Threshold table for BiPhasic2IFC: CheckRepetitionNN merges rows on precursor and signal
    ''' frequency, both notch width factors and the two levels, and SortArrayNN sorts them before
    ''' mean THR, spread and repeat count are listed.
    ''' </summary>
    Public Sub ShowResultsTableNN()
        'NN= New "x"-IFC (more exactly, CSpec or Ellipsis next neighbor dependence)
        Dim Form As New frmResult
        Dim l As clsItemList
        Dim Item() As Item, NrOfRep As Integer
        Dim i As Integer, j As Integer
        Dim sText As String = "", sTemp As String
        Dim dStd As Double, dThr As Double

        Form.Init()

        ReDim Item(ItemList.ItemCount - 1)
        CheckRepetitionNN(Item, NrOfRep)
        If NrOfRep = 0 Then Exit Sub 'NrOfRep = # of items w/o repetition!
        ReDim Preserve Item(NrOfRep - 1)
        ' SortArrayNN is used because CValue is not among this type's keys; it orders by PrecFreq
        ' and then SigFreq.
        SortArrayNN(Item)

        Form.Init()
        Form.Text = "Results Table"
        l = Form.ResultList
        l.AddCol("Index", clsItemList.ItemListFlags.ifString)
        l.AddCol("Prec Freq", clsItemList.ItemListFlags.ifString)
        l.AddCol("Sig Freq", clsItemList.ItemListFlags.ifString)
        l.AddCol("NotchWidFacL", clsItemList.ItemListFlags.ifString)
        l.AddCol("NotchWidFacU", clsItemList.ItemListFlags.ifString)
        l.AddCol("Prec Level", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask Level", clsItemList.ItemListFlags.ifString)
        l.AddCol("Thr", clsItemList.ItemListFlags.ifString)
        l.AddCol("Std all Items", clsItemList.ItemListFlags.ifString)
        l.AddCol("# of Items", clsItemList.ItemListFlags.ifString)
        l.ItemCount = UBound(Item) + 1

        For i = 0 To UBound(Item)
            l.Item(i, 0) = TStr(i + 1)
            l.Item(i, 1) = TStr(Item(i).PrecFreq)
            l.Item(i, 2) = TStr(Item(i).SigFreq)
            l.Item(i, 3) = TStr(Item(i).NotchWidFacL)
            l.Item(i, 4) = TStr(Item(i).NotchWidFacU)
            l.Item(i, 5) = TStr(Item(i).PrecLevel)
            l.Item(i, 6) = TStr(Item(i).MaskLevel)

            dThr = 0 : dStd = 0
            For j = 0 To GetUbound(Item(i).Thr)
                dThr += Item(i).Thr(j)
            Next j
            ' Same scheme as the other threshold tables: j ends as the number of thresholds, and
            ' both the mean and the spread divide by that count.
            dThr /= j
            l.Item(i, 7) = TStr(Math.Round(dThr, 2))

            For j = 0 To GetUbound(Item(i).Thr)
                dStd += (Item(i).Thr(j) - dThr) ^ 2
            Next j
            dStd = Math.Sqrt(dStd / j)
            l.Item(i, 8) = TStr(Math.Round(dStd, 2))

            l.Item(i, 9) = TStr(j)

        Next i

        Form.Show()
        l.SetOptimalColWidth()
        l = Nothing
    End Sub

    ''' <summary>
    ''' Exchange sort in place: position i is compared with every later position j and swapped
    ''' whenever j holds the smaller key, so after pass i position i holds the smallest remaining
    ''' entry. The order is ascending PrecFreq with ties broken by ascending SigFreq, and entries
    ''' equal in both have no fixed relative order. Whole Item structures are swapped, so Thr and
    ''' Std move with their keys.
    ''' </summary>
    Private Function SortArrayNN(ByRef ItemArr() As Item)
        Dim Temp(0) As Item, i As Integer, j As Integer
        For i = 0 To UBound(ItemArr) - 1 'Weil letztes Element nicht vorher verglichen werden
            'kann
            For j = i + 1 To UBound(ItemArr)
                ' Equal precursor frequencies fall through to the signal frequency comparison; a
                ' larger key at i is the only case that swaps.
                If ItemArr(i).PrecFreq = ItemArr(j).PrecFreq Then
                    If ItemArr(i).SigFreq > ItemArr(j).SigFreq Then 'bei kleineren Zahlen tauschen
                        Temp(0) = ItemArr(i)
                        ItemArr(i) = ItemArr(j)
                        ItemArr(j) = Temp(0)
                    End If
                ElseIf ItemArr(i).PrecFreq > ItemArr(j).PrecFreq Then 'bei kleineren Zahlen tauschen
                    Temp(0) = ItemArr(i)
                    ItemArr(i) = ItemArr(j)
                    ItemArr(j) = Temp(0)
                End If
            Next j
        Next i
    End Function


    ''' <summary>
    ''' Merges finished Backward_Masking rows on nine columns (C-value, signal frequency, masker F0,
    ''' Fmin, Fmax, masker level, signal duration, signal onset delay and masker duration) and
    ''' collects one THR and one STD per repetition for ShowResultsTable5.
    ''' </summary>
    Private Sub CheckRepetition5(ByRef ItemArr() As Item, ByRef lNr As Integer)
        Dim Item As New Item
        Dim i, j, k As Integer
        Dim l As clsItemList, blnSkip As Boolean

        l = ItemList
        If l.ItemCount = 0 Then Exit Sub

        lNr = 0
        For i = 0 To l.ItemCount - 1
            Item.CValue = Val(l.Item(i, "C-VALUE"))
            Item.SigFreq = Val(l.Item(i, "SIG FREQ"))
            Item.MaskF0 = Val(l.Item(i, "MASK F0"))
            Item.MaskFmin = Val(l.Item(i, "MASK FMIN"))
            Item.MaskFmax = Val(l.Item(i, "MASK FMAX"))
            Item.MaskLevel = Val(l.Item(i, "MASK LEVEL"))
            Item.SigDur = Val(l.Item(i, "SIGNAL DURATION"))
            Item.SigOnDel = Val(l.Item(i, "SIGNAL ONSET DELAY"))
            Item.MaskDur = Val(l.Item(i, "MASK DURATION"))

            ' Same rule as the other threshold merges: THR and RESPONSES must have text and the
            ' row must be FinishedOK.
            If IsNumeric(Val(l.Item(i, "THR"))) And l.Item(i, "THR") <> "" And Len(l.Item(i, "RESPONSES")) > 0 And ItemList.ItemStatus(
                i) = clsItemList.Status.FinishedOK Then

                ReDim Preserve Item.Thr(0), Item.Std(0)
                Item.Thr(0) = Val(l.Item(i, "THR"))
                Item.Std(0) = Val(l.Item(i, "STD"))

                blnSkip = 0
                If lNr > 0 Then
                    For j = 0 To UBound(ItemArr)
                        With ItemArr(j)
                            ' All nine values must be equal for the row to count as a repetition
                            ' of an existing entry.
                            If .CValue = Item.CValue And .SigFreq = Item.SigFreq And .MaskF0 = Item.MaskF0 And .MaskFmin =
                            Item.MaskFmin And .MaskFmax = Item.MaskFmax And .MaskLevel = Item.MaskLevel And .SigDur = Item.SigDur And
                            .SigOnDel = Item.SigOnDel And .MaskDur = Item.MaskDur Then blnSkip = True
                        End With
                        If blnSkip Then Exit For
                    Next j
                End If

                If blnSkip = False Then
                    With ItemArr(lNr)
                        .CValue = Item.CValue : .SigFreq = Item.SigFreq : .MaskF0 = Item.MaskF0 : .MaskFmin =
                        Item.MaskFmin : .MaskFmax = Item.MaskFmax : .MaskLevel = Item.MaskLevel : .SigDur = Item.SigDur : .SigOnDel =
                        Item.SigOnDel : .MaskDur = Item.MaskDur
                        ReDim Preserve .Thr(0), .Std(0)
                        .Thr(0) = Item.Thr(0) : .Std(0) = Item.Std(0) : .lNr = 1

                        lNr += 1
                    End With
                Else
                    With ItemArr(j)
                        ' The new values go to index lNr before the count is raised, so Thr and
                        ' Std stay exactly lNr long.
                        ReDim Preserve .Thr(.lNr), .Std(.lNr)
                        .Thr(.lNr) = Item.Thr(0)
                        .Std(.lNr) = Item.Std(0)
                        .lNr += 1
                    End With
                End If
            End If
        Next i
        l = Nothing

        If lNr = 0 Then MsgBox("There are no valid items in the current item list!", vbCritical)

    End Sub

    ''' <summary>
    ''' Merge routine for the two RM_Level types: groups finished rows by C-value, precursor and
    ''' signal frequency, masker F0, Fmin and Fmax, precursor level and masker level.
    ''' </summary>
    Private Sub CheckRepetition(ByRef ItemArr() As Item, ByRef lNr As Integer)
        Dim Item As New Item
        Dim i, j, k As Integer
        Dim l As clsItemList, blnSkip As Boolean

        l = ItemList
        If l.ItemCount = 0 Then Exit Sub

        lNr = 0
        For i = 0 To l.ItemCount - 1
            Item.CValue = Val(l.Item(i, "C-VALUE"))
            ' PrecFreq, SigFreq and the three masker frequency fields are Integer, so the list
            ' text is rounded when stored and grouping uses the rounded values.
            Item.PrecFreq = Val(l.Item(i, "PREC FREQ"))
            Item.SigFreq = Val(l.Item(i, "SIG FREQ"))
            Item.MaskF0 = Val(l.Item(i, "MASK F0"))
            Item.MaskFmin = Val(l.Item(i, "MASK FMIN"))
            Item.MaskFmax = Val(l.Item(i, "MASK FMAX"))
            Item.PrecLevel = Val(l.Item(i, "PREC LEVEL"))
            Item.MaskLevel = Val(l.Item(i, "MASK LEVEL"))

            If IsNumeric(Val(l.Item(i, "THR"))) And l.Item(i, "THR") <> "" And Len(l.Item(i, "RESPONSES")) > 0 And ItemList.ItemStatus(
                i) = clsItemList.Status.FinishedOK Then

                ReDim Preserve Item.Thr(0), Item.Std(0)
                Item.Thr(0) = Val(l.Item(i, "THR"))
                Item.Std(0) = Val(l.Item(i, "STD"))

                blnSkip = 0
                If lNr > 0 Then
                    For j = 0 To UBound(ItemArr)
                        With ItemArr(j)
                            ' The whole eight-field combination must match; a difference in any
                            ' one field opens a new entry.
                            If .CValue = Item.CValue And .PrecFreq = Item.PrecFreq And .SigFreq = Item.SigFreq And .MaskF0 =
                            Item.MaskF0 And .MaskFmin = Item.MaskFmin And .MaskFmax = Item.MaskFmax And .PrecLevel =
                            Item.PrecLevel And .MaskLevel = Item.MaskLevel Then blnSkip = True
                        End With
                        If blnSkip Then Exit For
                    Next j
                End If

                If blnSkip = False Then
                    With ItemArr(lNr)
                        .CValue = Item.CValue : .PrecFreq = Item.PrecFreq : .SigFreq = Item.SigFreq : .MaskF0 =
                        Item.MaskF0 : .MaskFmin = Item.MaskFmin : .MaskFmax = Item.MaskFmax : .PrecLevel = Item.PrecLevel :
                        .MaskLevel = Item.MaskLevel
                        ReDim Preserve .Thr(0), .Std(0)
                        .Thr(0) = Item.Thr(0) : .Std(0) = Item.Std(0) : .lNr = 1
                        lNr += 1
                    End With
                Else
                    ' j is the matching entry left by the search above.
                    With ItemArr(j)
                        ReDim Preserve .Thr(.lNr), .Std(.lNr)
                        .Thr(.lNr) = Item.Thr(0)
                        .Std(.lNr) = Item.Std(0)
                        .lNr += 1
                    End With
                End If
            End If
        Next i
        l = Nothing

        If lNr = 0 Then MsgBox("There are no valid items in the current item list!", vbCritical)

    End Sub

    ''' <summary>
    ''' Merge routine for BiPhasic2IFC: groups finished rows by precursor and signal frequency, the
    ''' lower and upper notch width factors, and the precursor and masker levels.
    ''' </summary>
    Private Sub CheckRepetitionNN(ByRef ItemArr() As Item, ByRef lNr As Integer)
        'NN= New "x"-IFC (more exactly, CSpec or Ellipsis next neighbor dependence)
        Dim Item As New Item
        Dim i, j, k As Integer
        Dim l As clsItemList, blnSkip As Boolean

        l = ItemList
        If l.ItemCount = 0 Then Exit Sub

        lNr = 0
        For i = 0 To l.ItemCount - 1
            Item.PrecFreq = Val(l.Item(i, "PREC FREQ"))
            Item.SigFreq = Val(l.Item(i, "SIG FREQ"))
            ' The notch width factors are Double fields, so they are compared without rounding,
            ' unlike the Integer frequency fields above.
            Item.NotchWidFacL = Val(l.Item(i, "NotchWidFacL"))
            Item.NotchWidFacU = Val(l.Item(i, "NotchWidFacU"))
            Item.PrecLevel = Val(l.Item(i, "PREC LEVEL"))
            Item.MaskLevel = Val(l.Item(i, "MASK LEVEL"))

            If IsNumeric(Val(l.Item(i, "THR"))) And l.Item(i, "THR") <> "" And Len(l.Item(i, "RESPONSES")) > 0 And ItemList.ItemStatus(
                i) = clsItemList.Status.FinishedOK Then

                ReDim Preserve Item.Thr(0), Item.Std(0)
                Item.Thr(0) = Val(l.Item(i, "THR"))
                Item.Std(0) = Val(l.Item(i, "STD"))

                blnSkip = 0
                If lNr > 0 Then
                    For j = 0 To UBound(ItemArr)
                        With ItemArr(j)
                            ' All six values must be equal for the row to join an existing entry.
                            If .PrecFreq = Item.PrecFreq And .SigFreq = Item.SigFreq And .NotchWidFacL = Item.NotchWidFacL And .NotchWidFacU =
                            Item.NotchWidFacU And .PrecLevel = Item.PrecLevel And .MaskLevel = Item.MaskLevel Then blnSkip = True
                        End With
                        If blnSkip Then Exit For
                    Next j
                End If

                If blnSkip = False Then
                    With ItemArr(lNr)
                        .PrecFreq = Item.PrecFreq : .SigFreq = Item.SigFreq : .NotchWidFacL = Item.NotchWidFacL : .NotchWidFacU =
                        Item.NotchWidFacU : .PrecLevel = Item.PrecLevel : .MaskLevel = Item.MaskLevel
                        ReDim Preserve .Thr(0), .Std(0)
                        .Thr(0) = Item.Thr(0) : .Std(0) = Item.Std(0) : .lNr = 1
                        lNr += 1
                    End With
                Else
                    With ItemArr(j)
                        ReDim Preserve .Thr(.lNr), .Std(.lNr)
                        .Thr(.lNr) = Item.Thr(0)
                        .Std(.lNr) = Item.Std(0)
                        .lNr += 1
                    End With
                End If
            End If
        Next i
        l = Nothing

        If lNr = 0 Then MsgBox("There are no valid items in the current item list!", vbCritical)
    End Sub

    ''' <summary>
    ''' Merge routine for ITD thresholds: groups finished rows by C-value, precursor frequency, the
    ''' three harmonic settings and the left and right levels of precursor and harmonic complex.
    ''' </summary>
    Private Sub CheckRepetitionITD(ByRef ItemArr() As Item, ByRef lNr As Integer)
        Dim Item As New Item
        Dim i, j, k As Integer
        Dim l As clsItemList, blnSkip As Boolean

        l = ItemList
        If l.ItemCount = 0 Then Exit Sub

        lNr = 0
        For i = 0 To l.ItemCount - 1
            Item.CValue = Val(l.Item(i, "C-VALUE"))
            Item.PrecFreq = Val(l.Item(i, "PREC FREQ"))
            ' HarmoF0, HarmoFminN and HarmoFmaxN are Integer fields, so these columns are rounded
            ' to whole numbers before comparison.
            Item.HarmoF0 = Val(l.Item(i, "HARMOF0"))
            Item.HarmoFminN = Val(l.Item(i, "HARMOFMINN"))
            Item.HarmoFmaxN = Val(l.Item(i, "HARMOFMAXN"))
            Item.PrecurLvlLeft = Val(l.Item(i, "PRECURLVLL"))
            Item.PrecurLvlRight = Val(l.Item(i, "PRECURLVLR"))
            Item.HarmoLvlLeft = Val(l.Item(i, "HarmoLvlL"))
            Item.HarmoLvlRight = Val(l.Item(i, "HarmoLvlR"))

            If IsNumeric(Val(l.Item(i, "THR"))) And l.Item(i, "THR") <> "" And Len(l.Item(i, "RESPONSES")) > 0 And ItemList.ItemStatus(
                i) = clsItemList.Status.FinishedOK Then

                ReDim Preserve Item.Thr(0), Item.Std(0)
                Item.Thr(0) = Val(l.Item(i, "THR"))
                Item.Std(0) = Val(l.Item(i, "STD"))

                blnSkip = 0
                If lNr > 0 Then
                    For j = 0 To UBound(ItemArr)
                        With ItemArr(j)
                            ' All nine fields must match; the left and right levels are compared
                            ' separately, so swapping the ears gives a different condition.
                            If .CValue = Item.CValue And .PrecFreq = Item.PrecFreq And .HarmoF0 = Item.HarmoF0 And .HarmoFminN =
                            Item.HarmoFminN And .HarmoFmaxN = Item.HarmoFmaxN And .PrecurLvlLeft =
                            Item.PrecurLvlLeft And .PrecurLvlRight = Item.PrecurLvlRight And .HarmoLvlLeft = Item.HarmoLvlLeft And .HarmoLvlRight _
                            = Item.HarmoLvlRight Then blnSkip = True
                        End With
                        If blnSkip Then Exit For
                    Next j
                End If

                If blnSkip = False Then
                    With ItemArr(lNr)
                        .CValue = Item.CValue : .PrecFreq = Item.PrecFreq : .HarmoF0 = Item.HarmoF0 : .HarmoFminN =
                        Item.HarmoFminN : .HarmoFmaxN = Item.HarmoFmaxN : .PrecurLvlLeft = Item.PrecurLvlLeft : .PrecurLvlRight =
                        Item.PrecurLvlRight : .HarmoLvlLeft = Item.HarmoLvlLeft : .HarmoLvlRight = Item.HarmoLvlRight
                        ReDim Preserve .Thr(0), .Std(0)
                        .Thr(0) = Item.Thr(0) : .Std(0) = Item.Std(0) : .lNr = 1

                        lNr += 1
                    End With
                Else
                    With ItemArr(j)
                        ReDim Preserve .Thr(.lNr), .Std(.lNr)
                        .Thr(.lNr) = Item.Thr(0)
                        .Std(.lNr) = Item.Std(0)
                        .lNr += 1
                    End With
                End If
            End If
        Next i
        l = Nothing

        If lNr = 0 Then MsgBox("There are no valid items in the current item list!", vbCritical)
    End Sub

    ''' <summary>
    ''' Merge routine for the ITDCS percent-correct table: the nine keys of CheckRepetitionITD plus
    ''' the ITD column, summing CORRECT counts instead of collecting thresholds.
    ''' </summary>
    Private Sub CheckRepetitionITDCS(ByRef ItemArr() As Item, ByRef lNr As Integer)
        Dim Item As New Item
        Dim i, j, k As Integer
        Dim l As clsItemList, blnSkip As Boolean

        l = ItemList
        If l.ItemCount = 0 Then Exit Sub

        lNr = 0
        For i = 0 To l.ItemCount - 1
            Item.CValue = Val(l.Item(i, "C-VALUE"))
            Item.PrecFreq = Val(l.Item(i, "PREC FREQ"))
            Item.HarmoF0 = Val(l.Item(i, "HARMOF0"))
            Item.HarmoFminN = Val(l.Item(i, "HARMOFMINN"))
            Item.HarmoFmaxN = Val(l.Item(i, "HARMOFMAXN"))
            Item.PrecurLvlLeft = Val(l.Item(i, "PRECURLVLL"))
            Item.PrecurLvlRight = Val(l.Item(i, "PRECURLVLR"))
            Item.HarmoLvlLeft = Val(l.Item(i, "HarmoLvlL"))
            Item.HarmoLvlRight = Val(l.Item(i, "HarmoLvlR"))
            Item.ITD = Val(l.Item(i, "ITD"))
            Item.lCorrect = Val(l.Item(i, "CORRECT"))

            ' Unlike the threshold merges, RESPONSES is not required here: CORRECT must have text
            ' and the row must be FinishedOK.
            If IsNumeric(Val(l.Item(i, "CORRECT"))) And l.Item(i, "CORRECT") <> "" And
                                                           ItemList.ItemStatus(i) = clsItemList.Status.FinishedOK Then

                blnSkip = 0
                If lNr > 0 Then
                    For j = 0 To UBound(ItemArr)
                        With ItemArr(j)
                            ' The ITD value is part of the key, so each ITD step of an otherwise
                            ' equal condition gets its own entry.
                            If .CValue = Item.CValue And .PrecFreq = Item.PrecFreq And .HarmoF0 = Item.HarmoF0 And .HarmoFminN =
                            Item.HarmoFminN And .HarmoFmaxN = Item.HarmoFmaxN And .PrecurLvlLeft =
                            Item.PrecurLvlLeft And .PrecurLvlRight = Item.PrecurLvlRight And .HarmoLvlLeft = Item.HarmoLvlLeft And _
                            .HarmoLvlRight = Item.HarmoLvlRight And .ITD = Item.ITD Then blnSkip = True
                        End With
                        If blnSkip Then Exit For
                    Next j
                End If

                If blnSkip = False Then
                    With ItemArr(lNr)
                        .CValue = Item.CValue : .PrecFreq = Item.PrecFreq : .HarmoF0 = Item.HarmoF0 : .HarmoFminN =
                        Item.HarmoFminN : .HarmoFmaxN = Item.HarmoFmaxN : .PrecurLvlLeft = Item.PrecurLvlLeft : .PrecurLvlRight =
                        Item.PrecurLvlRight : .HarmoLvlLeft = Item.HarmoLvlLeft : .HarmoLvlRight = Item.HarmoLvlRight : .ITD =
                        Item.ITD
                        ReDim Preserve .Thr(0), .Std(0) 'not used for ITDCS!
                        .lNr = 1 'init .lCorrect bzw. .lNr!
                        .lCorrect = Item.lCorrect 'init .lCorrect bzw. .lNr!

                        lNr += 1
                    End With
                Else
                    ' Adds one trial and this row's correct count to the matched entry; the
                    ' percentage is formed later in ShowResultsTableITDCS.
                    With ItemArr(j)
                        .lNr += 1
                        .lCorrect += Item.lCorrect
                    End With
                End If
            End If
        Next i
        l = Nothing

        If lNr = 0 Then MsgBox("There are no valid items in the current item list!", vbCritical)
    End Sub
    ''' <summary>
    ''' Threshold table for RM_Level and RM_Level_CSpec: CheckRepetition merges the rows, SortArray
    ''' sorts them by C-value, precursor frequency and signal frequency, and each condition shows
    ''' mean THR, spread and repeat count.
    ''' </summary>
    Public Sub ShowResultsTable()
        Dim Form As New frmResult
        Dim l As clsItemList
        Dim Item() As Item, NrOfRep As Integer
        Dim i As Integer, j As Integer
        Dim sText As String = "", sTemp As String, blnErr As Boolean
        Dim dStd As Double, dThr As Double

        Form.Init()

        blnErr = False
        ReDim Item(ItemList.ItemCount - 1)
        CheckRepetition(Item, NrOfRep)
        If NrOfRep = 0 Then Exit Sub 'NrOfRep = # of items w/o repetition!
        ReDim Preserve Item(NrOfRep - 1)
        ' All three SortArray keys are filled for these types, so the full three-level order
        ' applies.
        SortArray(Item)

        Form.Init()
        Form.Text = "Results Table"
        l = Form.ResultList
        l.AddCol("Index", clsItemList.ItemListFlags.ifString)
        l.AddCol("C-value", clsItemList.ItemListFlags.ifString)
        l.AddCol("Prec Freq", clsItemList.ItemListFlags.ifString)
        l.AddCol("Sig Freq", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask F0", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask Fmin", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask Fmax", clsItemList.ItemListFlags.ifString)
        l.AddCol("Prec Level", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask Level", clsItemList.ItemListFlags.ifString)
        l.AddCol("Thr", clsItemList.ItemListFlags.ifString)
        l.AddCol("Std all Items", clsItemList.ItemListFlags.ifString)
        l.AddCol("# of Items", clsItemList.ItemListFlags.ifString)
        ' Cells below are written by position, so indices 0 to 11 must follow the AddCol order
        ' above.
        l.ItemCount = UBound(Item) + 1

        For i = 0 To UBound(Item)
            l.Item(i, 0) = TStr(i + 1)
            l.Item(i, 1) = TStr(Item(i).CValue)
            l.Item(i, 2) = TStr(Item(i).PrecFreq)
            l.Item(i, 3) = TStr(Item(i).SigFreq)
            l.Item(i, 4) = TStr(Item(i).MaskF0)
            l.Item(i, 5) = TStr(Item(i).MaskFmin)
            l.Item(i, 6) = TStr(Item(i).MaskFmax)
            l.Item(i, 7) = TStr(Item(i).PrecLevel)
            l.Item(i, 8) = TStr(Item(i).MaskLevel)

            dThr = 0 : dStd = 0
            For j = 0 To GetUbound(Item(i).Thr)
                dThr += Item(i).Thr(j)
            Next j
            ' Mean over the repetitions: thresholds -38, -40 and -45 leave j at 3 and give dThr =
            ' -123/3 = -41.
            dThr /= j
            l.Item(i, 9) = TStr(Math.Round(dThr, 2))

            For j = 0 To GetUbound(Item(i).Thr)
                dStd += (Item(i).Thr(j) - dThr) ^ 2
            Next j
            ' Spread around that mean: deviations 3, 1 and -4 give squares 9, 1 and 16, and
            ' Sqrt(26/3) rounds to 2.94.
            dStd = Math.Sqrt(dStd / j)
            l.Item(i, 10) = TStr(Math.Round(dStd, 2))

            ' Number of merged repetitions for this condition.
            l.Item(i, 11) = TStr(j)

        Next i

        Form.Show()
        l.SetOptimalColWidth()
        l = Nothing

        If blnErr Then MsgBox("One or more errors occured when calculating levels in [dB FS]!", vbCritical,
                              "Show Results Table")
    End Sub

    ''' <summary>
    ''' Threshold table for Backward_Masking: CheckRepetition5 merges rows on nine columns, and each
    ''' condition is listed with its signal and masker timing, mean THR, spread and repeat count.
    ''' </summary>
    Public Sub ShowResultsTable5()
        Dim Form As New frmResult
        Dim l As clsItemList
        Dim Item() As Item, NrOfRep As Integer
        Dim i As Integer, j As Integer
        Dim sText As String = "", sTemp As String, blnErr As Boolean
        Dim dStd As Double, dThr As Double

        Form.Init()

        blnErr = False
        ReDim Item(ItemList.ItemCount - 1)
        CheckRepetition5(Item, NrOfRep)
        If NrOfRep = 0 Then Exit Sub 'NrOfRep = # of items w/o repetition!
        ReDim Preserve Item(NrOfRep - 1)
        ' CheckRepetition5 never reads PrecFreq, so SortArray orders by C-value and then signal
        ' frequency.
        SortArray(Item)

        Form.Init()
        Form.Text = "Results Table"
        l = Form.ResultList
        l.AddCol("Index", clsItemList.ItemListFlags.ifString)
        l.AddCol("C-value", clsItemList.ItemListFlags.ifString)
        l.AddCol("Sig Freq", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask F0", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask Fmin", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask Fmax", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask Level", clsItemList.ItemListFlags.ifString)
        l.AddCol("Signal Duration", clsItemList.ItemListFlags.ifString)
        l.AddCol("Signal Onset Delay", clsItemList.ItemListFlags.ifString)
        l.AddCol("Mask Duration", clsItemList.ItemListFlags.ifString)
        l.AddCol("Thr", clsItemList.ItemListFlags.ifString)
        l.AddCol("Std all Items", clsItemList.ItemListFlags.ifString)
        l.AddCol("# of Items", clsItemList.ItemListFlags.ifString)
        ' Thirteen columns, written by position from 0 to 12 below.
        l.ItemCount = UBound(Item) + 1

        For i = 0 To UBound(Item)
            l.Item(i, 0) = TStr(i + 1)
            l.Item(i, 1) = TStr(Item(i).CValue)
            l.Item(i, 2) = TStr(Item(i).SigFreq)
            l.Item(i, 3) = TStr(Item(i).MaskF0)
            l.Item(i, 4) = TStr(Item(i).MaskFmin)
            l.Item(i, 5) = TStr(Item(i).MaskFmax)
            l.Item(i, 6) = TStr(Item(i).MaskLevel)
            l.Item(i, 7) = TStr(Item(i).SigDur)
            l.Item(i, 8) = TStr(Item(i).SigOnDel)
            l.Item(i, 9) = TStr(Item(i).MaskDur)

            dThr = 0 : dStd = 0
            For j = 0 To GetUbound(Item(i).Thr)
                dThr += Item(i).Thr(j)
            Next j
            ' j now equals the number of merged thresholds, so this is their mean.
            dThr /= j
            l.Item(i, 10) = TStr(Math.Round(dThr, 2))

            For j = 0 To GetUbound(Item(i).Thr)
                dStd += (Item(i).Thr(j) - dThr) ^ 2
            Next j
            ' Population spread over the same thresholds; one repetition gives 0.
            dStd = Math.Sqrt(dStd / j)
            l.Item(i, 11) = TStr(Math.Round(dStd, 2))

            l.Item(i, 12) = TStr(j)

        Next i

        Form.Show()
        l.SetOptimalColWidth()
        l = Nothing

        If blnErr Then MsgBox("One or more errors occured when calculating levels in [dB FS]!", vbCritical,
                              "Show Results Table")
    End Sub

    ''' <summary>
    ''' Threshold table for ITD, merged by CheckRepetitionITD on nine columns. Where THR was written
    ''' by CalcThrStdForItem it is a positive mean for this type, because ITD is not among the types
    ''' it negates.
    ''' </summary>
    Public Sub ShowResultsTableITD()
        Dim Form As New frmResult
        Dim l As clsItemList
        Dim Item() As Item, NrOfRep As Integer
        Dim i As Integer, j As Integer
        Dim sText As String = "", sTemp As String, blnErr As Boolean
        Dim dStd As Double, dThr As Double

        Form.Init()

        blnErr = False
        ReDim Item(ItemList.ItemCount - 1)
        CheckRepetitionITD(Item, NrOfRep)
        If NrOfRep = 0 Then Exit Sub 'NrOfRep = # of items w/o repetition!
        ReDim Preserve Item(NrOfRep - 1)
        ' SigFreq is not read for ITD, so the order is by C-value and then precursor frequency.
        SortArray(Item)

        Form.Init()
        Form.Text = "Results Table"
        l = Form.ResultList
        l.AddCol("Index", clsItemList.ItemListFlags.ifString)
        l.AddCol("C-value", clsItemList.ItemListFlags.ifString)
        l.AddCol("Prec Freq", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoF0", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoFminN", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoFmaxN", clsItemList.ItemListFlags.ifString)
        l.AddCol("PrecurLvlL", clsItemList.ItemListFlags.ifString)
        l.AddCol("PrecurLvlR", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoLvlL", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoLvlR", clsItemList.ItemListFlags.ifString)
        l.AddCol("Thr", clsItemList.ItemListFlags.ifString)
        l.AddCol("Std all Items", clsItemList.ItemListFlags.ifString)
        l.AddCol("# of Items", clsItemList.ItemListFlags.ifString)
        l.ItemCount = UBound(Item) + 1

        For i = 0 To UBound(Item)
            l.Item(i, 0) = TStr(i + 1)
            l.Item(i, 1) = TStr(Item(i).CValue)
            l.Item(i, 2) = TStr(Item(i).PrecFreq)
            l.Item(i, 3) = TStr(Item(i).HarmoF0)
            l.Item(i, 4) = TStr(Item(i).HarmoFminN)
            l.Item(i, 5) = TStr(Item(i).HarmoFmaxN)
            l.Item(i, 6) = TStr(Item(i).PrecurLvlLeft)
            l.Item(i, 7) = TStr(Item(i).PrecurLvlRight)
            l.Item(i, 8) = TStr(Item(i).HarmoLvlLeft)
            l.Item(i, 9) = TStr(Item(i).HarmoLvlRight)

            dThr = 0 : dStd = 0
            For j = 0 To GetUbound(Item(i).Thr)
                dThr += Item(i).Thr(j)
            Next j
            ' Mean of the merged thresholds, with j equal to their count.
            dThr /= j
            l.Item(i, 10) = TStr(Math.Round(dThr, 2))

            For j = 0 To GetUbound(Item(i).Thr)
                dStd += (Item(i).Thr(j) - dThr) ^ 2
            Next j
            ' Population spread of the merged thresholds around that mean.
            dStd = Math.Sqrt(dStd / j)
            l.Item(i, 11) = TStr(Math.Round(dStd, 2))

            l.Item(i, 12) = TStr(j)

        Next i

        Form.Show()
        l.SetOptimalColWidth()
        l = Nothing

        If blnErr Then MsgBox("One or more errors occured when calculating ITD!", vbCritical, "Show Results Table")
    End Sub

    ''' <summary>
    ''' Percent-correct table for ITDCS: CheckRepetitionITDCS merges rows on ten columns including
    ''' ITD, and each row shows percent correct, the summed correct count and the number of merged
    ''' trials.
    ''' </summary>
    Public Sub ShowResultsTableITDCS()
        Dim Form As New frmResult
        Dim l As clsItemList
        Dim Item() As Item, NrOfRep As Integer
        Dim i As Integer
        Dim sText As String = "", sTemp As String, blnErr As Boolean

        Form.Init()

        blnErr = False
        ReDim Item(ItemList.ItemCount - 1)
        CheckRepetitionITDCS(Item, NrOfRep)
        If NrOfRep = 0 Then Exit Sub 'NrOfRep = # of items w/o repetition!
        ReDim Preserve Item(NrOfRep - 1)
        ' SigFreq is zero for every entry of this type, so the order is by C-value and then
        ' precursor frequency.
        SortArray(Item)

        Form.Init()
        Form.Text = "Results Table"
        l = Form.ResultList
        l.AddCol("Index", clsItemList.ItemListFlags.ifString)
        l.AddCol("C-value", clsItemList.ItemListFlags.ifString)
        l.AddCol("Prec Freq", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoF0", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoFminN", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoFmaxN", clsItemList.ItemListFlags.ifString)
        l.AddCol("PrecurLvlL", clsItemList.ItemListFlags.ifString)
        l.AddCol("PrecurLvlR", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoLvlL", clsItemList.ItemListFlags.ifString)
        l.AddCol("HarmoLvlR", clsItemList.ItemListFlags.ifString)
        l.AddCol("ITD", clsItemList.ItemListFlags.ifString)
        l.AddCol("Pc Correct", clsItemList.ItemListFlags.ifString)
        l.AddCol("Correct", clsItemList.ItemListFlags.ifString)
        l.AddCol("# of Items", clsItemList.ItemListFlags.ifString)
        l.ItemCount = UBound(Item) + 1

        For i = 0 To UBound(Item)
            l.Item(i, 0) = TStr(i + 1)
            l.Item(i, 1) = TStr(Item(i).CValue)
            l.Item(i, 2) = TStr(Item(i).PrecFreq)
            l.Item(i, 3) = TStr(Item(i).HarmoF0)
            l.Item(i, 4) = TStr(Item(i).HarmoFminN)
            l.Item(i, 5) = TStr(Item(i).HarmoFmaxN)
            l.Item(i, 6) = TStr(Item(i).PrecurLvlLeft)
            l.Item(i, 7) = TStr(Item(i).PrecurLvlRight)
            l.Item(i, 8) = TStr(Item(i).HarmoLvlLeft)
            l.Item(i, 9) = TStr(Item(i).HarmoLvlRight)
            l.Item(i, 10) = TStr(Item(i).ITD)
            ' Example: five merged rows, three of them with CORRECT 1, give 100*3/5 = 60.
            l.Item(i, 11) = TStr(Math.Round(100 * Val(Item(i).lCorrect) / Val(Item(i).lNr), 2)) 'Pc correct
            l.Item(i, 12) = TStr(Item(i).lCorrect) 'Nr of correct
            l.Item(i, 13) = TStr(Item(i).lNr) 'Nr of total
        Next i

        Form.Show()
        l.SetOptimalColWidth()
        l = Nothing

        If blnErr Then MsgBox("One or more errors occured when calculating ITD!", vbCritical, "Show Results Table")
    End Sub

    ''' <summary>
    ''' Exchange sort used by most tables: ascending by CValue, then PrecFreq, then SigFreq,
    ''' swapping whole Item structures so the thresholds stay with their keys. Entries equal on all
    ''' three keys have no fixed relative order. Example: keys (C 1, Prec 500), (C 0, Prec 800), (C
    ''' 1, Prec 200) end as (0, 800), (1, 200), (1, 500).
    ''' </summary>
    Private Function SortArray(ByRef ItemArr() As Item)
        Dim Temp(0) As Item, i As Integer, j As Integer
        For i = 0 To UBound(ItemArr) - 1 'Weil letztes Element nicht vorher verglichen werden
            'kann
            For j = i + 1 To UBound(ItemArr)
                ' Only a larger key at i causes a swap; an equal key passes the decision to the
                ' next field.
                If ItemArr(i).CValue = ItemArr(j).CValue Then
                    If ItemArr(i).PrecFreq = ItemArr(j).PrecFreq Then
                        If ItemArr(i).SigFreq > ItemArr(j).SigFreq Then 'bei kleineren Zahlen tauschen
                            Temp(0) = ItemArr(i)
                            ItemArr(i) = ItemArr(j)
                            ItemArr(j) = Temp(0)
                        End If
                    ElseIf ItemArr(i).PrecFreq > ItemArr(j).PrecFreq Then 'bei kleineren Zahlen tauschen
                        Temp(0) = ItemArr(i)
                        ItemArr(i) = ItemArr(j)
                        ItemArr(j) = Temp(0)
                    End If
                ElseIf ItemArr(i).CValue > ItemArr(j).CValue Then 'bei kleineren Zahlen tauschen
                    Temp(0) = ItemArr(i)
                    ItemArr(i) = ItemArr(j)
                    ItemArr(j) = Temp(0)
                End If
            Next j
        Next i
    End Function

    'Plot Staircase: -----------------------------------------------
    Public Sub PlotStaircase()
        ' Plots the staircase of each selected row through Matlab. Rows missing SIGNAL LEVELS or
        ' RESPONSES are collected into one warning, and the first non-empty reply from Matlab
        ' stops the loop and is shown as an error.
        Dim i As Integer, sSignal As String, sTurns As String, sText As String = ""
        Dim sList As String, sTitle As String, sResponse As String

        ' Nothing is plotted unless gblnOutputStable is set; the message is shown at the Err
        ' label.
        If gblnOutputStable = False Then
            sList = "Not connected to Output!"
            GoTo Err
        End If

        With ItemList
            ' Asks before plotting when SelectedItemLast - SelectedItemFirst exceeds 9, for
            ' example a selection from row 0 to row 10; answering No jumps to Exit1 without
            ' plotting.
            If .SelectedItemLast - .SelectedItemFirst > 9 Then If MsgBox(TStr(.SelectedItemLast - .SelectedItemFirst) & " Figures will be plotted! Do" &
                                                                         " you really want to continue?", vbCritical +
                                                                         vbQuestion + vbYesNo, "Plot Staircase: many, many figures...") = _
                                                                         vbNo Then GoTo Exit1

            For i = .SelectedItemFirst To .SelectedItemLast
                ' A negative index is taken as no selection; since i starts at SelectedItemFirst,
                ' this fires on the first pass before anything is plotted.
                If i < 0 Then
                    sList = "No item(s) selected!"
                    GoTo Err
                End If
                If Len(.Item(i, "SIGNAL LEVELS")) = 0 Or Len(.Item(i, "RESPONSES")) = 0 Then
                    sText &= vbNewLine & "Index # " & TStr(i + 1)
                Else
                    ' Space-separated list text becomes a bracketed, semicolon-separated vector,
                    ' so "-40 -42 -44" turns into "[-40;-42;-44]" and reaches Matlab as a column.
                    sSignal = "[" & .Item(i, "SIGNAL LEVELS") & "]"
                    sSignal = Replace(sSignal, " ", ";")
                    sTurns = "[" & .Item(i, "TURNAROUNDS") & "]"
                    sTurns = Replace(sTurns, " ", ";")
                    sResponse = "[" & .Item(i, "RESPONSES") & "]"
                    sResponse = Replace(sResponse, " ", ";")
                    ' Ear label from gconstExp(4): 0 gives Left, 1 gives Right, and any other
                    ' value gives Left & Right.
                    sTitle = If(Val(gconstExp(4).varValue) = 0, "Left", (If(Val(
                                                                                  gconstExp(4).varValue) = 1,
                                                                              "Right", "Left & Right")))
                    sTitle = "Staircase Item #" & TStr(i + 1) & ", Ear: " & sTitle
                    ' The command passes the signal, response and turnaround vectors, then
                    ' gconstExp(8) (the turnaround count CalcThrStdForItem also reads), the title,
                    ' the axis unit and the row's THR text inserted as is.
                    sList = Matlab("BiPhase_PlotStaircase(" & sSignal & "," & sResponse & "," & sTurns & "," &
                                   gconstExp(8).varValue & ",'" & sTitle & "','dB FS'," & .Item(i, "THR") & ")")

                    ' A non-empty reply has a nonzero Len, which counts as True, so any returned
                    ' text ends the loop and skips the remaining rows.
                    If Len(sList) Then GoTo Err
                End If
            Next i
        End With

        ' Skipped rows are reported together after the loop, one index per line.
        If Len(sText) > 0 Then MsgBox("The following Indices did not contain valid data and could not be" &
                                      " plotted: " & vbNewLine & sText, vbExclamation, "Plot Staircase")

        ' The normal path jumps over the error box.
        GoTo Exit1

Err: MsgBox(sList, vbCritical, "Plot Staircase")
Exit1:
    End Sub

    ''' <summary>
    ''' Same flow as PlotStaircase, but plots the ITDS column against the responses and turnarounds,
    ''' labels the axis 'ITD [us]' and leaves the ear out of the title.
    ''' </summary>
    Public Sub PlotStaircaseITD()
        Dim i As Integer, sSignal As String, sTurns As String, sText As String = ""
        Dim sList As String, sTitle As String, sResponse As String

        If gblnOutputStable = False Then
            sList = "Not connected to Output!"
            GoTo Err
        End If

        With ItemList
            If .SelectedItemLast - .SelectedItemFirst > 9 Then If MsgBox(TStr(.SelectedItemLast - .SelectedItemFirst) & " Figures will be plotted! Do" &
                                                                         " you really want to continue?", vbCritical +
                                                                         vbQuestion + vbYesNo, "Plot Staircase: many, many figures...") = _
                                                                         vbNo Then GoTo Exit1

            For i = .SelectedItemFirst To .SelectedItemLast
                If i < 0 Then
                    sList = "No item(s) selected!"
                    GoTo Err
                End If
                If Len(.Item(i, "ITDS")) = 0 Or Len(.Item(i, "RESPONSES")) = 0 Then
                    sText &= vbNewLine & "Index # " & TStr(i + 1)
                Else
                    sSignal = "[" & .Item(i, "ITDS") & "]"
                    sSignal = Replace(sSignal, " ", ";")
                    sTurns = "[" & .Item(i, "TURNAROUNDS") & "]"
                    sTurns = Replace(sTurns, " ", ";")
                    sResponse = "[" & .Item(i, "RESPONSES") & "]"
                    sResponse = Replace(sResponse, " ", ";")
                    sTitle = "Staircase Item #" & TStr(i + 1)
                    sList = Matlab("BiPhase_PlotStaircase(" & sSignal & "," & sResponse & "," & sTurns & "," &
                                   gconstExp(8).varValue & ",'" & sTitle & "','ITD [us]'," & .Item(i, "THR") & ")")

                    If Len(sList) Then GoTo Err
                End If
            Next i
        End With

        If Len(sText) > 0 Then MsgBox("The following Indices did not contain valid data and could not be" &
                                      " plotted: " & vbNewLine & sText, vbExclamation, "Plot Staircase")

        GoTo Exit1

Err: MsgBox(sList, vbCritical, "Plot Staircase")
Exit1:
    End Sub


    ''' <summary>
    ''' Recomputes THR and STD for each selected row from its TURNAROUNDS column through
    ''' CalcThrStdForItem, after checking the turnaround count read from gconstExp(8) and warning
    ''' before results are overwritten.
    ''' </summary>
    Public Sub ReCalcThrStdForItem()
        'Control both numbers
        Dim blnWarn As Boolean = True, i As Integer, lRes As Integer
        Dim sText As String = Nothing, sList As String
        Dim nTurn As Double = gconstExp(8).varValue
        ' Fewer than one turnaround cannot form a mean, so the routine stops with a hint pointing
        ' to the constants settings.
        If nTurn < 1 Then
            sList = "Number of Turnarounds for Calculation must be at least 1!" & vbNewLine & "(Settings -> Constants)"
            GoTo Err
        ElseIf (nTurn Mod 2) = 1 Then
            'odd numbers
            If MsgBox("Number of Turnarounds for Calculation (" & TStr(nTurn) & ") is odd! It is recommended to use" _
                & " even values!" & vbNewLine & "(Settings -> Constants -> Turnarounds for Calculation)" & _
                vbNewLine & vbNewLine & "Click OK to calculate the results anyhow!", vbOKCancel _
                    + vbInformation) = vbCancel Then Exit Sub
        End If

        With ItemList
            For i = .SelectedItemFirst To .SelectedItemLast
                If i < 0 Then
                    sList = "No items selected!"
                    GoTo Err
                ElseIf blnWarn AndAlso (Not IsNothing(.Item(i, "THR")) Or Not IsNothing(.Item(i, "STD"))) Then
                    lRes = MsgBox("Warning: If you continue now, existing results for (at least) item" _
                      & " index " & TStr(i + 1) & " will be overwritten!" & vbNewLine & "Do you want to skip further" _
                      & " warnings?" & vbNewLine & vbNewLine & "Press YES to continue, overwrite all results and" _
                      & " ignore further warnings!" & vbNewLine & "Press NO to continue and overwrite only the" _
                      & " results of item index " & TStr(i + 1) & "! (Warnings will be displayed!)" & vbNewLine _
                      & "Press CANCEL to cancel now!", vbAbortRetryIgnore + vbOKCancel + vbCritical _
                      + vbQuestion, "Recalculate THR and STD")
                    If lRes = vbCancel Then Exit Sub
                    If lRes = vbYes Then blnWarn = False
                End If
                ' Rows without turnarounds are collected for one message at the end instead of
                ' stopping the loop.
                If Len(.Item(i, "TURNAROUNDS")) = 0 Then
                    sText = sText & vbNewLine & "Index # " & TStr(i + 1)
                Else
                    ' A non-empty return text is shown as an error and ends the loop;
                    ' CalcThrStdForItem returns Nothing on both of its paths, and Len of Nothing
                    ' is 0.
                    sList = CalcThrStdForItem(i)
                    If Len(sList) Then GoTo Err
                End If
            Next i
            ' Column widths are refitted once, after all rows are written.
            .SetOptimalColWidth()
        End With

        If Len(sText) > 0 Then MsgBox("The following Indices did not contain valid data and could not " &
                                      "be calculated: " & vbNewLine & sText, vbExclamation, "Calculate THR and STD " & "for current item(s)")

        GoTo Exit1

Err: MsgBox(sList, vbCritical, "Plot Turnarounds")
Exit1:
    End Sub

    ''' <summary>
    ''' Computes THR and STD for row lRow from the last nTurn turnaround values and writes them
    ''' back, together with a note of nTurn, into the item list. Mean and spread use absolute
    ''' values, and THR is then negated for the level-based types listed below.
    ''' </summary>
    Public Function CalcThrStdForItem(ByRef lRow As Integer) As String
        Dim nTurn As Double = gconstExp(8).varValue
        Dim i As Integer, lMultTHR As Integer
        Dim dThr As Double, dStd As Double, dTurn() As Double, sTemp() As String
        Dim l As clsItemList = ItemList
        l.ItemIndex = lRow
        ' TURNAROUNDS holds space-separated values; each piece is parsed with Val below.
        sTemp = Split(l.Item(lRow, "TURNAROUNDS"), " ")
        ReDim dTurn(UBound(sTemp))

        dThr = 0
        dStd = 0
        ' The window covers the last nTurn entries: with six turnarounds (UBound 5) and nTurn 4, i
        ' runs from 2 to 5.
        For i = UBound(sTemp) - CInt(nTurn) + 1 To UBound(sTemp)
            ' With fewer entries than nTurn the start index is negative, so this fires on the
            ' first pass and returns before THR or STD is touched.
            If i < 0 Then
                MsgBox("Not enough turnarounds!", vbCritical, "Calculate THR and STD")
                CalcThrStdForItem = Nothing
                GoTo Exit1
            End If
            ' The first value starts the sum and later values are added, all as magnitudes.
            If dThr = 0 Then
                dThr = Math.Abs(Val(sTemp(i)))
            Else
                dThr = dThr + Math.Abs(Val(sTemp(i)))
            End If
        Next i
        ' Example: turnarounds -50 -44 -48 -42 -46 -40 with nTurn 4 use 48, 42, 46 and 40, giving
        ' 176/4 = 44.
        dThr = dThr / nTurn
        For i = UBound(sTemp) - CInt(nTurn) + 1 To UBound(sTemp)
            dStd = dStd + (Math.Abs(Val(sTemp(i))) - Math.Abs(dThr)) ^ 2
        Next i
        ' Population spread of the same magnitudes: deviations 4, -2, 2 and -4 give squares
        ' summing to 40, and Sqrt(40/4) is about 3.16.
        dStd = Math.Sqrt(dStd / Val(nTurn))

        ' These four types store THR negated, so the example above is written as -44; other types
        ' such as ITD keep the positive mean, and STD is never negated.
        lMultTHR = 1 : Select Case glExpType
            Case ExpType.RM_Level, ExpType.BiPhasic2IFC, ExpType.RM_Level_CSpec,
                 ExpType.Backward_Masking : lMultTHR = -1
        End Select

        l.Item(lRow, "THR") = TStr(lMultTHR * Math.Round(dThr, 2))
        l.Item(lRow, "STD") = TStr(Math.Round(dStd, 2))
        ' Prepends the turnaround count to DESCRIPTION, so each recalculation adds another prefix
        ' in front of the existing text.
        l.Item(lRow, "DESCRIPTION") = "#TAs for calc: " & TStr(nTurn) & " " & l.Item(lRow, "DESCRIPTION")
        l = Nothing

        ' Success also returns Nothing, which the caller reads as no error.
        CalcThrStdForItem = Nothing

Exit1:
    End Function

End Module
