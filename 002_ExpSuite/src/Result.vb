' Builds summary tables from the experiment's item list and shows them in a new result form.
' Execute picks a routine by menu index: ShowResults gives per-condition statistics (mean and SD
' of centered amplitudes for experiment type 0, percent correct for type 1), and ShowdPrimeScores
' gives d' scores for type 1 by sending hit rates to MATLAB. Both read the text cells of
' FWintern.ItemList with Val and merge rows whose stimulus parameters are all equal into one Item
' group. They then add columns to the form's ResultList, write one row per group, and show the
' form. Notices about rejected rows appear only after the form is visible. Option Strict Off lets
' the code assign 0 to Booleans and use Len() as an If condition.
Option Strict Off
Option Explicit On
Module Result
	
	''' <summary>
	''' One record per stimulus condition. The fields other than the parameter fields are used
	''' differently by each routine: balance results use lMinItems, lMinTurnarounds, lAmp* and lSD*,
	''' percent correct uses lCorrect and lNr, and d' adds lCorrect1/2 and lNr1/2.
	''' </summary>
	Private Structure Item
		Dim lElL As Integer
		Dim lElR As Integer
        ''' <summary>
        ''' Read only for experiment type 1. In type 0 it is never read from a row, so grouping
        ''' there ignores it.
        ''' </summary>
        Dim lITD As Integer
        Dim lCPP As Integer
        ''' <summary>
        ''' The Double parameters are grouped by exact equality, so two values that differ only in
        ''' rounding form separate groups.
        ''' </summary>
        Dim lSIPIDelay As Double
        Dim lMD As Double
        Dim lSIPIPhase As Double
        Dim lAMPeriod As Integer
        Dim lSIPIFactor As Integer
		''' <summary>
		''' Sum of the 0/1 Correct values over the group's rows, not a rate.
		''' </summary>
		Dim lCorrect As Integer
        ''' <summary>
        ''' Count of rows with Order 0 whose Response equals the order; lCorrect2 counts the same
        ''' for Order 1.
        ''' </summary>
        Dim lCorrect1 As Integer
        Dim lCorrect2 As Integer
		Dim ldPrime As Double
		''' <summary>
		''' Rows in the group for percent correct and d'; lNr1 counts rows with Order 0 and lNr2
		''' counts all other rows, so lNr = lNr1 + lNr2.
		''' </summary>
		Dim lNr As Integer
        Dim lNr1 As Integer
        Dim lNr2 As Integer
		''' <summary>
		''' Row count for the balance groups; it is the n used in the running mean and in the SD
		''' divisor.
		''' </summary>
		Dim lMinItems As Integer
		''' <summary>
		''' Smallest turnaround count seen among the group's rows.
		''' </summary>
		Dim lMinTurnarounds As Integer
		Dim lAmpL As Double
		Dim lAmpR As Double
		''' <summary>
		''' Holds the running sum of squared deviations while rows are added; it becomes a standard
		''' deviation only when the table is written.
		''' </summary>
		Dim lSDL As Double
		Dim lSDR As Double
	End Structure
	
	''' <summary>
	''' Index 0 always goes to ShowResults; index 1 is accepted only for experiment type 1. Any
	''' other combination drops to the label and reports the index as not provided.
	''' </summary>
	Public Sub Execute(ByRef lIndex As Integer)
		Select Case lIndex
			Case 0
				
				ShowResults()
				
			Case 1
				
				Select Case INISettings.glExpType
					Case 1
						
						' d' scores are computed in MATLAB, so the routine runs only while
						' FWintern.gblnOutputStable is set; otherwise the user is told to connect
						' first.
						If FWintern.gblnOutputStable Then
							ShowdPrimeScores()
						Else
							MsgBox("You have to be connected to MATLAB (F5).", MsgBoxStyle.Critical, "Compute/Edit d' Scores")
						End If
						
					Case Else
						GoTo Execute_Renamed
				End Select
				
			Case Else
				GoTo Execute_Renamed
		End Select
		
		' Leaves before the label so that a handled index never shows the "not provided" box.
		Exit Sub
		
Execute_Renamed: 
		
		MsgBox("Execute #" & TStr(lIndex) & " not provided", MsgBoxStyle.Critical, "Result: Execute")
		
	End Sub
	
	''' <summary>
	''' Groups the item-list rows by stimulus parameters and shows one summary row per group. The
	''' columns and the statistic depend on INISettings.glExpType; for any other type no columns are
	''' added and the form appears with no results.
	''' </summary>
	Private Sub ShowResults()
		
		Dim i As Integer
		Dim j As Integer
		Dim k As Integer
		Dim c As clsItemList
        Dim lItems() As Item = Nothing
		Dim cR As clsItemList
		Dim lItem As Item
		Dim strMsg As String
		Dim strMsg2 As String
		Dim blnTurnarounds As Boolean
		Dim dOldMean, dOldMean2 As Double
		Dim frmResult As frmResult
		Dim blnInvalid As Boolean
		Dim bln As Boolean
        Dim blnTA4Individuals As Boolean
		
		strMsg = ""
		strMsg2 = ""
		blnTA4Individuals = False
		
		blnTurnarounds = False
		
		frmResult = New frmResult
		
		blnInvalid = False
		
		frmResult.Init()
		
        ' Keeps lItems a valid one-element array even when the list is empty.
        ReDim lItems(0)
		
		Select Case INISettings.glExpType
			
			
			Case 0 'Loudness balance within an IPI
				
				frmResult.Text = "Binaural image (ITD = 0): Centered amplitudes"
				
				' Each row must have a centered amplitude on both sides to be counted. Rows with
				' equal electrode, CPP, SIPI, modulation and AM settings are merged, and the mean
				' and SD of the amplitudes are built up one row at a time.
				c = FWintern.ItemList
				
				'Compute the statistic properties.
				k = 0
				If c.ItemCount > 0 Then
					' Sized to the row count because there can never be more groups than rows; k
					' counts the groups actually filled.
					ReDim lItems(c.ItemCount - 1)
					For j = 0 To c.ItemCount - 1
						
						' Val reads the leading number of the cell text, so text without a number
						' counts as 0 instead of raising an error.
						lItem.lElL = CInt(Val(c.Item(j, "El L")))
						lItem.lElR = CInt(Val(c.Item(j, "El R")))
                        lItem.lCPP = CInt(Val(c.Item(j, "CPP")))
                        lItem.lSIPIDelay = Val(c.Item(j, "SIPI Delay"))
                        lItem.lMD = Val(c.Item(j, "Modulation Depth"))
                        lItem.lSIPIPhase = Val(c.Item(j, "SIPI Phase"))
                        lItem.lAMPeriod = CInt(Val(c.Item(j, "AM Period")))
                        lItem.lSIPIFactor = CInt(Val(c.Item(j, "SIPI Factor")))
						
						' A True result sets blnTurnarounds, which raises the turnaround notice at
						' the end. Whatever is then held in lItem.lMinTurnarounds is what gets
						' stored or min-combined below.
						If CountTurnarounds(lItem.lMinTurnarounds, c.Item(j, "Turnarounds"), " ") Then
							blnTurnarounds = True
						End If
						
						' Rows with either centered amplitude blank take no part in the
						' statistics.
						If (c.Item(j, "Centered Amp L") <> "") And (c.Item(j, "Centered Amp R") <> "") Then
							
							' CInt rounds each amplitude to a whole number before it is stored as
							' Double, so fractional amplitudes are averaged as rounded values.
							lItem.lAmpL = CInt(Val(c.Item(j, "Centered Amp L")))
							lItem.lAmpR = CInt(Val(c.Item(j, "Centered Amp R")))
							
							' bln is the "group already exists" flag; under Option Strict Off the
							' 0 becomes False.
							bln = 0
							
							If k > 0 Then
								' Linear search over the groups found so far. Exit For leaves i on
								' the first matching group, and the Else branch below depends on
								' that index.
								For i = 0 To k - 1
									
									'Does the item(j) exist already (concerning ElL, ElR, ...)
									If (lItems(i).lElL = lItem.lElL) And (lItems(i).lElR = lItem.lElR) And (lItems(i).lCPP = lItem.lCPP) And (lItems(i).lSIPIDelay = lItem.lSIPIDelay) And (lItems(i).lSIPIPhase = lItem.lSIPIPhase) And (lItems(i).lMD = lItem.lMD) And (lItems(i).lAMPeriod = lItem.lAMPeriod) And (lItems(i).lSIPIFactor = lItem.lSIPIFactor) Then
										bln = True
									End If
									
									If bln Then
										Exit For
									End If
									
								Next i
							End If
							
							' A new condition starts a group with n = 1, its amplitudes as the
							' means and a zero deviation sum.
							If Not bln Then
								
                                With lItems(k)
                                    .lElL = lItem.lElL
                                    .lElR = lItem.lElR
                                    .lITD = lItem.lITD
                                    .lCPP = lItem.lCPP
                                    .lSIPIDelay = lItem.lSIPIDelay
                                    .lMD = lItem.lMD
                                    .lSIPIPhase = lItem.lSIPIPhase
                                    .lAMPeriod = lItem.lAMPeriod
                                    .lSIPIFactor = lItem.lSIPIFactor
                                    .lMinItems = 1
                                    .lMinTurnarounds = lItem.lMinTurnarounds
                                    .lAmpL = lItem.lAmpL
                                    .lAmpR = lItem.lAmpR
                                    .lSDL = 0
                                    .lSDR = 0
                                End With
								
								k = k + 1
								
							Else
								
                                ' i is still the index of the matched group because the search
                                ' loop exited early.
                                With lItems(i)
                                    .lMinItems = .lMinItems + 1
                                    .lMinTurnarounds = Math.Min((.lMinTurnarounds), lItem.lMinTurnarounds)
                                    dOldMean = .lAmpL
                                    ' Running mean: new mean = old mean + (x − old mean)/n, so no
                                    ' sum of all rows has to be kept.
                                    .lAmpL = dOldMean + (lItem.lAmpL - dOldMean) / .lMinItems

                                    dOldMean2 = .lAmpR
                                    .lAmpR = dOldMean2 + (lItem.lAmpR - dOldMean2) / .lMinItems

                                    ' Welford update: adds (x − old mean)·(x − new mean) to the
                                    ' deviation sum. Example: amplitudes 10 then 14 give means 10
                                    ' then 12 and a sum of (14−10)·(14−12) = 8.
                                    .lSDL = .lSDL + (lItem.lAmpL - dOldMean) * (lItem.lAmpL - .lAmpL)
                                    .lSDR = .lSDR + (lItem.lAmpR - dOldMean2) * (lItem.lAmpR - .lAmpR)
                                End With
								
							End If
							
						End If
						
					Next j
					
					If k > 0 Then
                        ' Trims the array to the k filled groups; with k = 0 it keeps its full
                        ' size, but nothing past k−1 is read.
                        ReDim Preserve lItems(k - 1)
					End If
				End If
				' The columns have to exist before ItemCount is set and cells are written by
				' column name.
				cR = frmResult.ResultList
				With cR
					.AddCol("Index", clsItemList.ItemListFlags.ifString, "")
					.AddCol("El L", clsItemList.ItemListFlags.ifString, "")
					.AddCol("El R", clsItemList.ItemListFlags.ifString, "")
					.AddCol("CPP", clsItemList.ItemListFlags.ifString, "")
					.AddCol("SIPI Delay", clsItemList.ItemListFlags.ifString, "")
					.AddCol("Modulation Depth", clsItemList.ItemListFlags.ifString, "")
					.AddCol("SIPI Phase", clsItemList.ItemListFlags.ifString, "")
					.AddCol("AM Period", clsItemList.ItemListFlags.ifString, "")
					.AddCol("SIPI Factor", clsItemList.ItemListFlags.ifString, "")
					.AddCol("# Items", clsItemList.ItemListFlags.ifString, "")
					.AddCol("Min. # Turnarounds", clsItemList.ItemListFlags.ifString, "")
					.AddCol("Centered Amp L", clsItemList.ItemListFlags.ifString, "")
					.AddCol("Centered Amp R", clsItemList.ItemListFlags.ifString, "")
					.AddCol("SD L", clsItemList.ItemListFlags.ifString, "")
					.AddCol("SD R", clsItemList.ItemListFlags.ifString, "")
					
					' With no valid rows ItemCount is left untouched, so the table shows only its
					' headers.
					If k > 0 Then
						.ItemCount = k
					End If
					
				End With
				
				For j = 0 To k - 1
					
					'Index
					cR.Item(j, "Index") = TStr(j + 1)
					cR.Item(j, "El L") = TStr(lItems(j).lElL)
					cR.Item(j, "El R") = TStr(lItems(j).lElR)
                    cR.Item(j, "CPP") = TStr(lItems(j).lCPP)
                    ' Doubles are rounded to two decimals for display only; the grouping used the
                    ' unrounded values.
                    cR.Item(j, "SIPI Delay") = TStr(Math.Round(lItems(j).lSIPIDelay, 2))
                    cR.Item(j, "Modulation Depth") = TStr(Math.Round(lItems(j).lMD, 2))
                    cR.Item(j, "SIPI Phase") = TStr(Math.Round(lItems(j).lSIPIPhase, 2))
					cR.Item(j, "AM Period") = TStr(lItems(j).lAMPeriod)
					cR.Item(j, "SIPI Factor") = TStr(lItems(j).lSIPIFactor)
					cR.Item(j, "# Items") = TStr(lItems(j).lMinItems)
					cR.Item(j, "Min. # Turnarounds") = TStr(lItems(j).lMinTurnarounds)
                    cR.Item(j, "Centered Amp L") = TStr(Math.Round(lItems(j).lAmpL, 2))
                    cR.Item(j, "Centered Amp R") = TStr(Math.Round(lItems(j).lAmpR, 2))
					' A group of one row has no n−1 divisor, so its SD is written as 0.
					If lItems(j).lMinItems = 1 Then
						cR.Item(j, "SD L") = "0"
						cR.Item(j, "SD R") = "0"
					Else
                        ' Sample SD = √(sum / (n−1)). In the 10/14 example that is √(8/1) ≈ 2.83.
                        ' Abs keeps a tiny negative sum from rounding out of Sqrt.
                        cR.Item(j, "SD L") = TStr(Math.Round(Math.Sqrt(Math.Abs(lItems(j).lSDL) / (lItems(j).lMinItems - 1)), 2))
                        cR.Item(j, "SD R") = TStr(Math.Round(Math.Sqrt(Math.Abs(lItems(j).lSDR) / (lItems(j).lMinItems - 1)), 2))
					End If
				Next j
				
				cR = Nothing
				c = Nothing
				
			' Percent correct per condition for the 2-2AFC task. The grouping key is the same as
			' in type 0 plus ITD, and only rows whose Correct is exactly 0 or 1 are counted.
			Case 1 ' for 2-2AFC
				
				c = FWintern.ItemList
				frmResult.Text = "Results: 2-2AFC ITD discrimination - % correct"
				
				'Compute the statistic properties.
				k = 0
				If c.ItemCount > 0 Then
					ReDim lItems(c.ItemCount - 1)
					
					For j = 0 To c.ItemCount - 1
						
						lItem.lElL = CInt(Val(c.Item(j, "El L")))
						lItem.lElR = CInt(Val(c.Item(j, "El R")))
						lItem.lITD = CInt(Val(c.Item(j, "ITD")))
                        lItem.lCPP = CInt(Val(c.Item(j, "CPP")))
                        lItem.lSIPIDelay = Val(c.Item(j, "SIPI Delay"))
                        lItem.lMD = Val(c.Item(j, "Modulation Depth"))
                        lItem.lSIPIPhase = Val(c.Item(j, "SIPI Phase"))
                        lItem.lAMPeriod = CInt(Val(c.Item(j, "AM Period")))
                        lItem.lSIPIFactor = CInt(Val(c.Item(j, "SIPI Factor")))
						
						' Blank cells and values other than 0 or 1 are left out of every group;
						' the second test below flags the non-blank invalid ones.
						If (c.Item(j, "Correct") <> "") And ((Val(c.Item(j, "Correct")) = 0) Or (Val(c.Item(j, "Correct")) = 1)) Then
							
							lItem.lCorrect = CInt(Val(c.Item(j, "Correct")))
							
							' Reset for each row so a match from the previous row does not carry
							' over.
							bln = 0
							
							If k > 0 Then
								
								For i = 0 To k - 1
									
									'Does the item(j) exist already (concerning ElL, ElR, ...)
									If (lItems(i).lElL = lItem.lElL) And (lItems(i).lElR = lItem.lElR) And (lItems(i).lITD = lItem.lITD) And (lItems(i).lCPP = lItem.lCPP) And (lItems(i).lSIPIDelay = lItem.lSIPIDelay) And (lItems(i).lSIPIPhase = lItem.lSIPIPhase) And (lItems(i).lMD = lItem.lMD) And (lItems(i).lAMPeriod = lItem.lAMPeriod) And (lItems(i).lSIPIFactor = lItem.lSIPIFactor) Then
										bln = True
									End If
									
									If bln Then
										Exit For
									End If
									
								Next i
							End If
							
							If Not bln Then
								
                                With lItems(k)
                                    .lElL = lItem.lElL
                                    .lElR = lItem.lElR
                                    .lITD = lItem.lITD
                                    .lCPP = lItem.lCPP
                                    .lSIPIDelay = lItem.lSIPIDelay
                                    .lMD = lItem.lMD
                                    .lSIPIPhase = lItem.lSIPIPhase
                                    .lAMPeriod = lItem.lAMPeriod
                                    .lSIPIFactor = lItem.lSIPIFactor
                                    .lCorrect = lItem.lCorrect
                                    .lNr = 1
                                End With
                                k = k + 1
								
							Else
                                ' Adds the row's 0/1 result to the matched group and increments
                                ' its trial count.
                                With lItems(i)
                                    .lCorrect = .lCorrect + lItem.lCorrect
                                    .lNr = .lNr + 1
                                End With
								
							End If
							
						End If
						
						' Sets the flag for a non-blank Correct that is neither 0 nor 1, which is
						' exactly the set of non-blank cells skipped above.
						If (c.Item(j, "Correct") <> "") And (Not (Val(c.Item(j, "Correct")) = 0) And Not (Val(c.Item(j, "Correct")) = 1)) Then
							blnInvalid = True
						End If
						
					Next j
					
					If k > 0 Then
                        ReDim Preserve lItems(k - 1)
					End If
				End If
				cR = frmResult.ResultList
				With cR
					.AddCol("Index", clsItemList.ItemListFlags.ifString, "")
					.AddCol("El L", clsItemList.ItemListFlags.ifString, "")
					.AddCol("El R", clsItemList.ItemListFlags.ifString, "")
					.AddCol("ITD", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("CPP", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("SIPI Delay", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("Modulation Depth", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("SIPI Phase", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("AM Period", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("SIPI Factor", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("# Items", clsItemList.ItemListFlags.ifString, "")
					.AddCol("# Correct", clsItemList.ItemListFlags.ifString, "")
					.AddCol("% Correct", clsItemList.ItemListFlags.ifString, "")
					
					If k > 0 Then
						.ItemCount = k
					End If
				End With
				
				' Writes one result row per group in the order in which the groups were first
				' seen.
				For j = 0 To k - 1
					
                    cR.Item(j, "Index") = TStr(j + 1)
                    cR.Item(j, "El L") = TStr(lItems(j).lElL)
                    cR.Item(j, "El R") = TStr(lItems(j).lElR)
                    cR.Item(j, "ITD") = TStr(lItems(j).lITD)
                    cR.Item(j, "CPP") = TStr(lItems(j).lCPP)
                    cR.Item(j, "SIPI Delay") = TStr(Math.Round(lItems(j).lSIPIDelay, 2))
                    cR.Item(j, "Modulation Depth") = TStr(Math.Round(lItems(j).lMD, 2))
                    cR.Item(j, "SIPI Phase") = TStr(Math.Round(lItems(j).lSIPIPhase, 2))
                    cR.Item(j, "AM Period") = TStr(lItems(j).lAMPeriod)
                    cR.Item(j, "SIPI Factor") = TStr(lItems(j).lSIPIFactor)
                    cR.Item(j, "# Items") = TStr(lItems(j).lNr)
                    cR.Item(j, "# Correct") = TStr(lItems(j).lCorrect)
                    ' Every stored group has at least one row, so this guard never uses its "0"
                    ' branch in practice. Example: 7 correct of 10 gives 70.
                    If lItems(j).lNr > 0 Then
                        cR.Item(j, "% Correct") = TStr(Math.Round(100 * lItems(j).lCorrect / lItems(j).lNr, 2))
                    Else
                        cR.Item(j, "% Correct") = "0"
                    End If
                Next j

                cR = Nothing
                c = Nothing

        End Select '-------------------------------------------------------------------------------------------------
		
        ' Tags this form as a percent-correct table; ShowdPrimeScores uses "dPrime" for the same
        ' form class.
        frmResult.PostFix = "Pc"

        ' The table is shown before any notice, so the user can see the results behind the message
        ' boxes.
        frmResult.Show()
		frmResult.SetOptimalColWidth()
		
		If blnTurnarounds Then
			strMsg = "At least one item contained invalid 'Turnarounds' (or doubled separators '/'). Only 'valid' values consider." & vbCrLf & "The respective item(s) was/were ignored."
		End If
		
		If blnInvalid Then
			strMsg2 = "At least one item contained an invalid 'Correct' result. Only 0 and 1 are valid." & vbCrLf & "The respective item(s) was/were ignored."
		End If
		
		' Len is used as a truth value, so a box appears only for a non-empty message; the two
		' notices come up one after the other.
		If Len(strMsg) Then
			MsgBox(strMsg, MsgBoxStyle.Information, "Compute/Edit Results")
		End If
		
		If Len(strMsg2) Then
			MsgBox(strMsg2, MsgBoxStyle.Information, "Compute/Edit Results")
		End If
		
	End Sub
	
    ' Calculate d' Scores
	Private Sub ShowdPrimeScores()
		
		Dim i, j, k As Integer
		Dim c As clsItemList
		Dim lItems() As Item = Nothing
		Dim cR As clsItemList
		Dim lItem As Item
		Dim blnInvalid As Boolean
        Dim sMsg As String = ""
        Dim sMsg2 As String = ""
        Dim order As Integer
        Dim response As Integer
		Dim blnErrDprime As Boolean
		Dim nErr As Integer
		Dim dPrimeScores(,) As Double
		Dim cErr(,) As Double
		
		Dim frmResult As frmResult
		
		frmResult = New frmResult
		
		blnInvalid = False
		nErr = 0
		' One-element matrices so that the first read of element (0,0) is valid before MATLAB
		' fills them.
		ReDim dPrimeScores(0, 0)
		ReDim cErr(0, 0)
		
		frmResult.Init()
		
        ReDim lItems(0)

        Select Case INISettings.glExpType

            Case 0 'Loudness balance within an IPI

                ' Type 0 has no d' routine. The jump skips showing the form and shows this text as
                ' an error.
                sMsg = "No routine implemented for selected experiment type!"
                GoTo Err_Handler

            Case 1

                c = FWintern.ItemList
                frmResult.Text = "Results: 2-2AFC ITD discrimination - d' Scores"

                'Compute the statistic properties.
                k = 0
                If c.ItemCount > 0 Then
                    ReDim lItems(c.ItemCount - 1)
                    
                    For j = 0 To c.ItemCount - 1

                        lItem.lElL = CInt(Val(c.Item(j, "El L")))
                        lItem.lElR = CInt(Val(c.Item(j, "El R")))
                        lItem.lITD = CInt(Val(c.Item(j, "ITD")))
                        lItem.lCPP = CInt(Val(c.Item(j, "CPP")))
                        lItem.lSIPIDelay = Val(c.Item(j, "SIPI Delay"))
                        lItem.lMD = Val(c.Item(j, "Modulation Depth"))
                        lItem.lSIPIPhase = Val(c.Item(j, "SIPI Phase"))
                        lItem.lAMPeriod = CInt(Val(c.Item(j, "AM Period")))
                        lItem.lSIPIFactor = CInt(Val(c.Item(j, "SIPI Factor")))

                        ' Order is the side the correct answer lay on. It decides which half the
                        ' row is counted in and what a correct per-order response is.
                        order = CInt(Val(c.Item(j, "Order")))

                        ' A row counts only if Response is present and both Response and Correct
                        ' are 0 or 1.
                        If c.Item(j, "Response") <> "" And (Val(c.Item(j, "Response")) = 0 Or Val(c.Item(j, "Response")) = 1) And (Val(c.Item(j, "Correct")) = 0 Or Val(c.Item(j, "Correct")) = 1) Then

                            lItem.lCorrect = CInt(Val(c.Item(j, "Correct")))
                            response = CInt(Val(c.Item(j, "Response"))) 'for d' calculations
                            ' lCorrect1/lCorrect2 count a response that matches the order, split
                            ' by order. A response that does not match gives zero to both,
                            ' whatever the Correct cell says; the overall lCorrect is taken from
                            ' Correct alone.
                            If response = order Then
                                If order = 0 Then
                                    lItem.lCorrect1 = 1 : lItem.lCorrect2 = 0
                                End If
                                If order = 1 Then
                                    lItem.lCorrect1 = 0 : lItem.lCorrect2 = 1
                                End If
                            Else
                                lItem.lCorrect1 = 0 : lItem.lCorrect2 = 0
                            End If

                            ' blnErrDprime serves here as the "group already exists" flag, the
                            ' same role bln has in ShowResults.
                            blnErrDprime = 0

                            If k > 0 Then
                                For i = 0 To k - 1

                                    'Does the item(j) exist already (concerning ElL, ElR, ...)
                                    If (lItems(i).lElL = lItem.lElL) And (lItems(i).lElR = lItem.lElR) And (lItems(i).lITD = lItem.lITD) And (lItems(i).lCPP = lItem.lCPP) And (lItems(i).lSIPIDelay = lItem.lSIPIDelay) And (lItems(i).lSIPIPhase = lItem.lSIPIPhase) And (lItems(i).lMD = lItem.lMD) And (lItems(i).lAMPeriod = lItem.lAMPeriod) And (lItems(i).lSIPIFactor = lItem.lSIPIFactor) Then
                                        blnErrDprime = True
                                    End If

                                    If blnErrDprime Then Exit For

                                Next i
                            End If

                            ' A new group starts with n = 1 and a count of 1 in the half given by
                            ' its order.
                            If Not blnErrDprime Then

                                With lItems(k)
                                    .lElL = lItem.lElL
                                    .lElR = lItem.lElR
                                    .lITD = lItem.lITD
                                    .lCPP = lItem.lCPP
                                    .lSIPIDelay = lItem.lSIPIDelay
                                    .lMD = lItem.lMD
                                    .lSIPIPhase = lItem.lSIPIPhase
                                    .lAMPeriod = lItem.lAMPeriod
                                    .lSIPIFactor = lItem.lSIPIFactor
                                    .lCorrect = lItem.lCorrect
                                    .lCorrect1 = lItem.lCorrect1
                                    .lCorrect2 = lItem.lCorrect2

                                    .lNr = 1

                                    If order = 0 Then
                                        .lNr1 = 1 'number of downward coded responses
                                    Else
                                        .lNr2 = 1 'number of upward coded responses
                                    End If
                                End With
                                k = k + 1

                            Else
                                ' i is the matched group left by Exit For; all counters add up,
                                ' including the per-order ones.
                                With lItems(i)
                                    .lCorrect = .lCorrect + lItem.lCorrect
                                    .lCorrect1 = .lCorrect1 + lItem.lCorrect1
                                    .lCorrect2 = .lCorrect2 + lItem.lCorrect2

                                    .lNr = .lNr + 1

                                    If order = 0 Then
                                        .lNr1 = .lNr1 + 1 'number of downward coded responses
                                    Else
                                        .lNr2 = .lNr2 + 1 'number of upward coded responses
                                    End If
                                End With
                            End If
                        End If

                        ' The notice is raised when Response or Correct lies outside 0/1.
                        If (c.Item(j, "Correct") <> "") And ((Not (Val(c.Item(j, "Response")) = 0) And Not (Val(c.Item(j, "Response")) = 1)) Or (Not (Val(c.Item(j, "Correct")) = 0) And Not (Val(c.Item(j, "Correct")) = 1))) Then
                            blnInvalid = True
                        End If
                    Next j


                    If k > 0 Then
                        ReDim Preserve lItems(k - 1)
                    End If

                End If

                ' The same columns as the percent-correct table, followed by per-order counts,
                ' per-order rates and the d' score.
                cR = frmResult.ResultList
                With cR
                    .AddCol("Index", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("El L", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("El R", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("ITD", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("CPP", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("SIPI Delay", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("Modulation Depth", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("SIPI Phase", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("AM Period", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("SIPI Factor", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("# Items", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("# Correct", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("% Correct", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("# Items downward", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("# Correct downward", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("# Items upward", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("# Correct upward", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("% Correct downward", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("% Correct upward", clsItemList.ItemListFlags.ifString, "")
                    .AddCol("d' Score", clsItemList.ItemListFlags.ifString, "")

                    If k > 0 Then
                        .ItemCount = k
                    End If

                End With

                ' Each row fills the counts first, then one of three cases according to which
                ' order halves have trials.
                For j = 0 To k - 1

                    'Index
                    cR.Item(j, "Index") = TStr(j + 1)
                    cR.Item(j, "El L") = TStr(lItems(j).lElL)
                    cR.Item(j, "El R") = TStr(lItems(j).lElR)
                    cR.Item(j, "ITD") = TStr(lItems(j).lITD)
                    cR.Item(j, "CPP") = TStr(lItems(j).lCPP)
                    cR.Item(j, "SIPI Delay") = TStr(Math.Round(lItems(j).lSIPIDelay, 2))
                    cR.Item(j, "Modulation Depth") = TStr(Math.Round(lItems(j).lMD, 2))
                    cR.Item(j, "SIPI Phase") = TStr(Math.Round(lItems(j).lSIPIPhase, 2))
                    cR.Item(j, "AM Period") = TStr(lItems(j).lAMPeriod)
                    cR.Item(j, "SIPI Factor") = TStr(lItems(j).lSIPIFactor)
                    cR.Item(j, "# Items") = TStr(lItems(j).lNr)
                    cR.Item(j, "# Correct") = TStr(lItems(j).lCorrect)
                    cR.Item(j, "# Items downward") = TStr(lItems(j).lNr1)
                    cR.Item(j, "# Correct downward") = TStr(lItems(j).lCorrect1)
                    cR.Item(j, "# Items upward") = TStr(lItems(j).lNr2)
                    cR.Item(j, "# Correct upward") = TStr(lItems(j).lCorrect2)

                    ' With no downward trials all trials are upward (lNr2 = lNr ≥ 1), so the
                    ' upward rate is defined, but d' needs both halves and is shown as "---".
                    If lItems(j).lNr1 = 0 Then
                        cR.Item(j, "% Correct") = TStr(Math.Round(lItems(j).lCorrect / lItems(j).lNr * 100, 2))
                        cR.Item(j, "% Correct downward") = "---"
                        cR.Item(j, "% Correct upward") = TStr(Math.Round(lItems(j).lCorrect2 / lItems(j).lNr2 * 100, 2))
                        cR.Item(j, "d' Score") = "---"
                    Else
                        ' Mirror case: only downward trials, so the upward rate and d' are "---".
                        If lItems(j).lNr2 = 0 Then
                            cR.Item(j, "% Correct") = TStr(Math.Round(lItems(j).lCorrect / lItems(j).lNr * 100, 2))
                            cR.Item(j, "% Correct downward") = TStr(Math.Round(lItems(j).lCorrect1 / lItems(j).lNr1 * 100, 2))
                            cR.Item(j, "% Correct upward") = "---"
                            cR.Item(j, "d' Score") = "---"
                        Else
                            cR.Item(j, "% Correct") = TStr(Math.Round(lItems(j).lCorrect / lItems(j).lNr * 100, 2))
                            cR.Item(j, "% Correct downward") = TStr(Math.Round(lItems(j).lCorrect1 / lItems(j).lNr1 * 100, 2))
                            cR.Item(j, "% Correct upward") = TStr(Math.Round(lItems(j).lCorrect2 / lItems(j).lNr2 * 100, 2))

                            '[dPrime,err]=dPrimeScores(.05,.18) 
                            sMsg = STIM.Matlab("[dPrime,err]=dPrimeScores(" & TStr(Math.Round(lItems(j).lCorrect1 / lItems(j).lNr1, 4)) & "," & TStr(Math.Round(lItems(j).lCorrect2 / lItems(j).lNr2, 4)) & ");")
                            If sMsg <> "" Then
                                ' Stops at the first failing group; rows already written stay in
                                ' the unshown form.
                                GoTo Err_Handler
                            Else
                                ' Reads the dPrime and err results back from the MATLAB workspace;
                                ' only element (0,0) of each is used.
                                STIM.MatlabGetRealMatrix2("dPrime", dPrimeScores)
                                STIM.MatlabGetRealMatrix2("err", cErr)
                                ' Adds up the err values over all groups so that a single notice
                                ' can follow the loop.
                                nErr = nErr + CInt(cErr(0, 0))
                                cR.Item(j, "d' Score") = TStr(Math.Round(dPrimeScores(0, 0), 3))
                            End If
                        End If
                    End If
                Next j

                ' Any non-zero err total shows the 100 %-to-99 % notice once, after all scores
                ' have been computed.
                If Not nErr = 0 Then
                    MsgBox("Results contain 100% values. These values are set to 99%.", MsgBoxStyle.Information)
                End If

                cR = Nothing
                c = Nothing

        End Select '-------------------------------------------------------------------------------------------------

        frmResult.PostFix = "dPrime"

        frmResult.Show()
        frmResult.SetOptimalColWidth()

        If blnInvalid Then
            sMsg2 = "At least one item contained an invalid 'Response' or 'Correct' result. Only 0 and 1 are valid." & vbCrLf & "The respective item(s) was/were ignored."
        End If

        If Len(sMsg2) Then
            MsgBox(sMsg2, MsgBoxStyle.Information, "Compute/Edit d' Scores")
        End If

        ' Keeps the normal path from falling into the error box below.
        Exit Sub

' Reached from the type 0 case or from a MATLAB error; sMsg holds the message to show in either
' case.
Err_Handler:

        MsgBox(sMsg, MsgBoxStyle.Critical, "Compute/Edit d' Scores")

    End Sub
End Module
