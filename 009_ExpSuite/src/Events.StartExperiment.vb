' Runs one listening experiment over the items of FWintern.ItemList, choosing one of three
' procedures from INISettings.glExpType: an amplitude staircase for type 7, an ITD staircase for
' type 5, and one trial per item for types 0–4, 6, 8 and 9. Each procedure loops over items. It
' reads the item's stored columns, has Create.CreateStimSequence build target and reference files,
' loads and plays them through Output with timed pauses from WaitHP, polls frmExp for the
' subject's key, and writes answers, turnarounds and status back into the item. Staircase state is
' kept only in the item's space-separated text columns, so a later run continues an item from
' whatever those columns hold. Every path leaves through the labelled exit blocks at the end,
' which set the returned text.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports System.Runtime.InteropServices

Partial Module Events

    ''' <summary>
    ''' Returns an empty string when the item loop ends normally or when a cancel is noticed after a
    ''' timed wait. It returns "Experiment Canceled" on ESC, on Stop seen in a response loop, on a
    ''' True WaitHP result, or when the odd-value dialog is cancelled. It returns "Experiment Error:
    ''' " followed by the message for any failure routed to ExitOnError.
    ''' </summary>
    Public Function OnStartExperiment(ByRef lRow As Integer) As String

        ' Counter handed to every WaitHP call in this function; wherever WaitHP returns True the
        ' run is ended as a cancel.
        Dim lCounter As Long

        Dim iChan As Integer
        Dim i As Integer
        Dim j As Integer
        Dim iResponse As Integer

        ' Type 7 staircase settings read from gconstExp(5) to gconstExp(11), plus the THR/MCL of
        ' the selected electrodes; lStepL and lStepR are the per-trial amplitude steps derived
        ' from them.
        Dim lPrI As Integer
        Dim lPrK As Integer
        Dim sglPrC As Double
        Dim sglPrD As Double
        Dim sglPrK1 As Double
        Dim lPrF As Integer
        Dim lPrF1 As Integer
        Dim lPrC As Integer
        Dim lPrC1 As Integer
        Dim lMclL As Integer
        Dim lMclR As Integer
        Dim lStepL As Integer
        Dim lStepR As Integer

        Dim ampL1 As Double
        Dim ampR1 As Double

        ' Type 5 ITD staircase settings read from gconstExp(5) to gconstExp(12), and the per-trial
        ' ITD state built from the item's columns.
        Dim itd_iTurnarounds, itd_iTurnarounds_calc As Integer
        Dim itd_intNumIntPresTotal As Integer
        Dim itd_NumIntPresStep, itd_NumIntPresMin As Double

        Dim itd_sglITD As Double
        Dim itd_sglStepsize As Double
        Dim itd_saHelp() As String
        Dim itd_sglCorrCnt As Single
        Dim itd_lRest As Long
        Dim itd_lOrder As Integer
        Dim itd_iRandOrder As Integer
        Dim itd_sglMaxITD As Double
        Dim itd_sglFaktLastRED As Double
        Dim itd_lCorrCntR As Integer

        Dim strHelp As String
        Dim saHelp2() As String
        Dim saAmpsL() As String
        Dim saAmpsR() As String
        Dim saResponses() As String
        Dim lCorrCnt As Integer
        Dim lCorrCntR As Integer
        Dim lOrder As Integer
        Dim sglT_DRNumIntPresStep As Double
        Dim strStudyID As String
        Dim lItd_threshold As Long

        ' lNumIntPresSet sets the timeout for Output.WaitForReady, which is always passed twice
        ' this value.
        Dim lNumIntPresSet As Integer
        Dim lNumTraps As Integer
        Dim strFileLeft As String = ""
        Dim strWordL As String
        Dim strFileRight As String = ""
        Dim ftplL As String = ""
        Dim ftplR As String = ""

        ' Stays False until the type 7 gamepad-mode check passes once, so that check runs at most
        ' until its first success in this call; ph holds the value returned by HUI.IsModeEnabled.
        Dim blnModeChecked As Boolean
        Dim ph As Integer

        ' Holds the message returned by each called routine; any non-empty value that reaches
        ' ExitOnError becomes part of the returned text.
        Dim strReport As String
        strReport = ""

        ' Reset progressbar and show blank entry screen
        Call frmMain.SetProgressbar(0)
        ' Prepares the experiment window before any item: progress is cleared, the request text
        ' for this experiment type is shown, the blank screen is raised (on top if configured),
        ' and responses stay blocked until a procedure enables them.
        frmExp.SetProgress(0, "")
        frmExp.SetRequestText(FWintern.gszExpRequestText(INISettings.glExpType), Color.Empty)
        frmExp.ShowBlankScreen(INISettings.gblnExpOnTop)
        frmExp.DisableResponse()

        ' Start popup for task (LF, SSQ, ...)
        frmExp.ShowStartScreen()

        'Set volume to 100 % for each ear
        '--------------------------------
        Output.Send("/DAC/SetVol/*", 100)

        ' All item access below goes through this With block; .ItemIndex is the item being run,
        ' and .NextItem at the bottom of each loop moves on and reports when the loop should stop.
        With FWintern.ItemList

            ' Type 7 and type 5 are adaptive staircases that give an item many trials. The listed
            ' types give each item a single trial. Any other type only shows a message box and
            ' then reaches "Experiment finished".
            Select Case INISettings.glExpType

                ' Type 7 adjusts left and right current amplitudes together. A wrong answer moves
                ' them one step in one direction. Every run of lPrF1 correct answers moves them
                ' one step in the other direction. Steps shrink at each turnaround, and the item
                ' ends once lPrI turnarounds are stored.
                Case 7

                    '################################################################
                    ' Initialize variables
                    '################################################################

                    ' Check contants
                    '---------------
                    lPrI = Val(INISettings.gconstExp(5).varValue)
                    ' Going by their use below: lPrI is the number of turnarounds that ends an
                    ' item, lPrK the number used for the result, sglPrC the starting step in
                    ' percent, sglPrD the smallest step, sglPrK1 the factor applied per
                    ' turnaround, lPrF the interleave count passed to NextItem, and lPrF1 the run
                    ' of correct answers needed for a step.
                    lPrK = Val(INISettings.gconstExp(6).varValue)
                    sglPrC = Val(INISettings.gconstExp(7).varValue)
                    sglPrD = Val(INISettings.gconstExp(8).varValue)
                    sglPrK1 = Val(INISettings.gconstExp(9).varValue)
                    lPrF = Val(INISettings.gconstExp(10).varValue)
                    lPrF1 = Val(INISettings.gconstExp(11).varValue)

                    ' threshold and most comfortable level of the selected electrodes
                    lPrC = INISettings.gfreqParL(INISettings.glElectrodeL - 1).sTHR
                    ' The selected electrode's THR and MCL on each side bound the staircase:
                    ' amplitudes never drop below THR, are clipped at MCL, and their MCL−THR range
                    ' scales each step.
                    lMclL = INISettings.gfreqParL(INISettings.glElectrodeL - 1).sMCL
                    lPrC1 = INISettings.gfreqParR(INISettings.glElectrodeR - 1).sTHR
                    lMclR = INISettings.gfreqParR(INISettings.glElectrodeR - 1).sMCL

                    ' Each failed check jumps straight to ExitOnError with its own message, so
                    ' only the first failing setting is reported; sglPrK1 is checked only against
                    ' the upper bound of 1.
                    If lPrI < 1 Then
                        strReport = "Number of Turnarounds (" & TStr(lPrI) & ") must be at least 1!" & vbNewLine & _
                            "(Settings -> Constants -> Turnarounds)"
                        GoTo ExitOnError
                    End If
                    If lPrK < 1 Then
                        strReport = "Number of Turnarounds for Calculation (" & TStr(lPrK) & ") must be at least 1!" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Turnarounds for Calculation)"
                        GoTo ExitOnError
                    End If
                    If lPrK > lPrI Then
                        strReport = "Number of Turnarounds (" & TStr(lPrI) & _
                            ") may not be less than Number of Turnarounds for Calculation (" & TStr(lPrK) & ")!" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Turnarounds)" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Turnarounds for Calculation)"
                        GoTo ExitOnError
                    End If
                    If sglPrD < 0 Then
                        strReport = "Minimum Step size (" & TStr(sglPrD) & ") may not be negative!" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Min. Step Size)"
                        GoTo ExitOnError
                    End If
                    If sglPrK1 > 1 Then
                        strReport = "Factor to decrease Stepsize (" & TStr(sglPrK1) & ") must be between 0 and 1!" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Factor to decrease Step)"
                        GoTo ExitOnError
                    End If
                    If lPrF < 1 Then
                        strReport = "Number of interleaved items must be at least 1!" & vbNewLine & _
                            "(1: No items interleaved)" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Number of Interleaved Items)"
                        GoTo ExitOnError
                    End If
                    ' An odd lPrK only warns: OK starts the experiment, Cancel returns "Experiment
                    ' Canceled" before any item is touched.
                    If lPrK Mod 2 = 1 Then
                        If MsgBox("Number of Turnarounds for Calculation (" & TStr(lPrK) & ") is odd! It is recommended to use even values!" & vbNewLine & _
                                "You can continue now, change the value later and Re-Calculate the Results (Results Box)!" & _
                                vbNewLine & _
                                "(Settings -> Constants -> Turnarounds for Calculation)" & vbNewLine & vbNewLine & _
                                "Click OK to start the experiment!", _
                                MsgBoxStyle.OkCancel Or MsgBoxStyle.Information) = MsgBoxResult.Cancel Then
                            GoTo ExitOnCancel
                        End If
                    End If

                    If Len(strReport) Then
                        strReport = "The following errors occured:" & vbNewLine & strReport
                        GoTo ExitOnError
                    End If

                    ' Max. time distance between two successive sounds for which subject can be assumed to decide independentely from the first one presented
                    lNumIntPresSet = 2 * CInt(INISettings.gconstExp(4).varValue) ' Sec.

                    ' Each pass is one trial of the current item: derive the next amplitudes from
                    ' the item's history, build and play two intervals, read the answer, append
                    ' it, and check for a turnaround.
                    Do

                        WaitHP(lCounter, 0)

                        'If the actual item is a fresh item, reset results, status and description,...
                        '-----------------------------------------------------------------------------
                        If .ItemStatus(.ItemIndex, "") = clsItemList.Status.Fresh Then

                            ' A fresh item has all result columns cleared, so any earlier history
                            ' on it is discarded before its first trial.
                            .Item(.ItemIndex, "AMPS L") = ""
                            .Item(.ItemIndex, "AMPS R") = ""
                            .Item(.ItemIndex, "THR") = ""
                            .Item(.ItemIndex, "STD") = ""
                            .Item(.ItemIndex, "TURNAROUNDS") = ""
                            .Item(.ItemIndex, "RESPONSES") = ""
                            Call .SetOptimalColWidth()

                        End If

                        WaitHP(lCounter, 0)

                        lCorrCnt = 0

                        ' If any of the three history columns is empty, the item starts from its
                        ' START AMP values and the first trial plays them unchanged. Otherwise the
                        ' next amplitude is derived from the last answer.
                        If Len(.Item(.ItemIndex, "AMPS L")) = 0 Or Len(.Item(.ItemIndex, "AMPS R")) = 0 Or Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then 'If no result -> initialise it

                            .Item(.ItemIndex, "AMPS L") = .Item(.ItemIndex, "START AMP L")
                            .Item(.ItemIndex, "AMPS R") = .Item(.ItemIndex, "START AMP R")

                            ampL1 = Val(.Item(.ItemIndex, "START AMP L"))
                            ampR1 = Val(.Item(.ItemIndex, "START AMP R"))

                        Else
                            'Get amplitudes on previous turnarounds and last amplitude

                            saAmpsL = Split(.Item(.ItemIndex, "AMPS L"), " ")   'all previous  amplitudes (left)
                            saAmpsR = Split(.Item(.ItemIndex, "AMPS R"), " ")   'all previous  amplitudes (right)
                            saResponses = Split(.Item(.ItemIndex, "RESPONSES"), " ")

                            ' AMPS runs one entry ahead of RESPONSES when a trial was prepared but
                            ' never answered; trimming to the response count drops that unanswered
                            ' amplitude. Example: AMPS L "100 110 105" with RESPONSES "1 0" gives
                            ' UBounds 2 and 1, so the column is rewritten as "100 110".
                            If UBound(saAmpsL) > UBound(saResponses) Then 'If UBound(saAmpsL) = UBound(saResponses) + 1 -> no response to last value available
                                ReDim Preserve saAmpsL(UBound(saResponses))
                                ' Rejoins the trimmed array with single spaces, the same format in
                                ' which the column is written elsewhere.
                                strHelp = saAmpsL(0)
                                If UBound(saAmpsL) > 0 Then
                                    For iChan = 1 To UBound(saAmpsL)
                                        strHelp = strHelp & " " & saAmpsL(iChan)
                                    Next
                                End If
                                .Item(.ItemIndex, "AMPS L") = strHelp
                            End If
                            If UBound(saAmpsR) > UBound(saResponses) Then 'If UBound(saAmpsR) = UBound(saResponses) + 1 -> no response to last value available
                                ReDim Preserve saAmpsR(UBound(saResponses))
                                strHelp = saAmpsR(0)
                                If UBound(saAmpsR) > 0 Then
                                    For iChan = 1 To UBound(saAmpsR)
                                        strHelp = strHelp & " " & saAmpsR(iChan)
                                    Next
                                End If
                                .Item(.ItemIndex, "AMPS R") = strHelp
                            End If

                            ' After trimming, the last entry is the amplitude that received the
                            ' last answer, and the new amplitude is computed from it.
                            ampL1 = Val(saAmpsL(UBound(saAmpsL)))
                            ampR1 = Val(saAmpsR(UBound(saAmpsR)))
                            ' The step in percent starts at sglPrC and is reduced by sglPrK1 once
                            ' per stored turnaround, never below sglPrD. Example: sglPrC 20,
                            ' sglPrK1 0.5 and two turnarounds give 20·0.25 = 5; with sglPrD 8 the
                            ' step becomes 8.
                            sglT_DRNumIntPresStep = sglPrC

                            If Len(.Item(.ItemIndex, "TURNAROUNDS")) > 0 Then
                                saHelp2 = Split(.Item(.ItemIndex, "TURNAROUNDS"), " ")
                                sglT_DRNumIntPresStep = sglPrC * sglPrK1 ^ (UBound(saHelp2) + 1)
                                If sglT_DRNumIntPresStep < sglPrD Then
                                    sglT_DRNumIntPresStep = sglPrD
                                End If
                            End If

                            ' Converts the percent step into current units per side as a share of
                            ' that side's MCL−THR range. Example: MCL 200, THR 120 and a 5 % step
                            ' give 80·5/100 = 4.
                            lStepL = CInt(Round((lMclL - lPrC) * sglT_DRNumIntPresStep / 100, 0))
                            lStepR = CInt(Round((lMclR - lPrC1) * sglT_DRNumIntPresStep / 100, 0))

                            ' Logs the step in percent and in current units per side to the
                            ' console only.
                            strStudyID = "Stepsize: " & TStr(Round(sglT_DRNumIntPresStep, 2)) & "% -- Stepsize: " & TStr(lStepL) & " cuL, " & TStr(lStepR) & " cuR"
                            Console.WriteLine(strStudyID)

                            ' DEC. RULE 0 gives −1 and DEC. RULE 1 gives +1, so the rule flips the
                            ' direction in which wrong and correct answers move the amplitudes.
                            lOrder = CInt(Val(.Item(.ItemIndex, "DEC. RULE"))) * 2 - 1

                            'Count incorrect and correct responses given to the presentation of L

                            If saResponses(UBound(saResponses)) = 0 Then 'Incorrect response last presentation
                                ' After a wrong answer both amplitudes move one step against
                                ' lOrder, never below THR. Example: lOrder +1, amplitude 150, step
                                ' 4 and THR 120 give 146.
                                ampL1 = Max(ampL1 - lOrder * lStepL, lPrC)
                                ampR1 = Max(ampR1 - lOrder * lStepR, lPrC1)
                            Else  'Correct response last presentation
                                ' Counts the run of trailing correct answers. iChan runs from
                                ' −UBound up to 0, so −iChan indexes the newest entry first. With
                                ' Option Strict Off, the string entries are converted for the
                                ' comparison with 1. Example: "0 1 1" counts 2 and stops at index
                                ' 0.
                                For iChan = -UBound(saResponses) To LBound(saResponses)
                                    If saResponses(-iChan) = 1 Then
                                        lCorrCnt = lCorrCnt + 1
                                    Else
                                        Exit For
                                    End If
                                Next iChan

                                ' Steps only when the run length is a whole multiple of lPrF1.
                                ' Example: with lPrF1 2, runs of 2 and 4 step the amplitude toward
                                ' lOrder, and runs of 1 and 3 leave it unchanged.
                                lItd_threshold = (lCorrCnt Mod lPrF1)
                                If lItd_threshold = 0 Then
                                    ampL1 = Max(ampL1 + lOrder * lStepL, lPrC)
                                    ampR1 = Max(ampR1 + lOrder * lStepR, lPrC1)
                                End If
                            End If

                            ' Clips to MCL. If the previous amplitude already sat at MCL, the item
                            ' gets FinishedError and is skipped without a trial. Otherwise the
                            ' description is prefixed and the clipped value is played.
                            If ampL1 > lMclL Then
                                ampL1 = lMclL
                                If Val(saAmpsL(UBound(saAmpsL))) = lMclL Then
                                    .Item(.ItemIndex, "DESCRIPTION") = "MCL L reached again! " & .Item(.ItemIndex, "DESCRIPTION")
                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError 'set status to 'FinishedError'
                                    GoTo FinishedProcessingItem 'discard item and process next one in row
                                End If
                                .Item(.ItemIndex, "DESCRIPTION") = "MCL L reached! " & .Item(.ItemIndex, "DESCRIPTION")
                            End If

                            If ampR1 > lMclR Then
                                ampR1 = lMclR
                                If Val(saAmpsR(UBound(saAmpsR))) = lMclR Then
                                    .Item(.ItemIndex, "DESCRIPTION") = "MCL R reached again! " & .Item(.ItemIndex, "DESCRIPTION")
                                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError 'set status to 'FinishedError'
                                    GoTo FinishedProcessingItem 'discard item and process next one in row
                                End If
                                .Item(.ItemIndex, "DESCRIPTION") = "MCL R reached! " & .Item(.ItemIndex, "DESCRIPTION")
                            End If

                            ' Appends the new amplitudes, so AMPS is one entry ahead of RESPONSES
                            ' until the answer is recorded. After the trim above, this condition
                            ' holds.
                            If UBound(saAmpsL) <= UBound(saResponses) Then
                                .Item(.ItemIndex, "AMPS L") = .Item(.ItemIndex, "AMPS L") & " " & TStr(ampL1)
                                .Item(.ItemIndex, "AMPS R") = .Item(.ItemIndex, "AMPS R") & " " & TStr(ampR1)
                            End If

                            Call .SetOptimalColWidth()

                        End If

                        'Randomize
                        '---------
                        Randomize()
                        ' Int(2*Rnd()) yields 0 or 1, and i is the interval that plays the
                        ' reference files. CreateStimSequence gets ITD 0, order i and both
                        ' amplitudes, and fills the four file names.
                        i = Int(2 * Rnd())
                        strReport = Create.CreateStimSequence(.ItemIndex, strFileLeft, strFileRight, ftplL, ftplR, 0.0#, i, ampL1, ampR1)

                        ' A build failure here ends only this item with FinishedError and its
                        ' message; the loop then moves on to the next item.
                        If Len(strReport) Then 'If error status set error status
                            .Item(.ItemIndex, "DESCRIPTION") = strReport
                            .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                            GoTo FinishedProcessingItem
                        End If

                        ' Repeat pair until subject response
                        Do
                            ' Before the trial, waits for Next, Previous, ESC or Stop. Until the
                            ' mode check has passed once, HUI.IsModeEnabled is asked after the
                            ' key. While it returns 1, an error sound plays, the start screen asks
                            ' for the gamepad mode to be switched off, and the wait starts over.
                            frmExp.EnableResponse(False)

                            ' Get response
                            '--------------

                            j = -1
                            ' DoEvents keeps the form responsive while polling. Only Next, Previous, ESC
                            ' (Abort) or a cancel end the wait.
                            Do

                                ' DoEvents in stimulating routine
                                '----------------------------------------------------
                                System.Windows.Forms.Application.DoEvents()
                                ' Get key pressed
                                '----------------
                                Call frmExp.GetResponse(j, Date.MinValue)

                            Loop Until j = frmExp.RESP_NEXT Or j = frmExp.RESP_ABORT Or j = frmExp.RESP_PREV Or FWintern.gblnCancel
                            frmExp.DisableResponse()

                            ' If experiment is canceled -> exit sub
                            '--------------------------------------
                            If FWintern.gblnCancel = True Then
                                GoTo ExitOnCancel
                            End If

                            If j = frmExp.RESP_ABORT Then 'If key ESC was pressed -> leave routine here
                                GoTo ExitOnCancel
                            End If

                            ' Modes
                            '*************
                            If blnModeChecked = True Then Exit Do

                            ' Any value other than 1 counts as mode off and leaves the repeat
                            ' loop; blnModeChecked then skips the check on later trials.
                            ph = HUI.IsModeEnabled(strReport)
                            If ph <> 1 Then Exit Do

                            PlayWaveOnError()
                            frmExp.ShowStartScreen("Gamepad MODE bitte deaktivieren!" & vbCrLf & "Danach bitte erneut auf Start drücken!")

                        Loop
                        blnModeChecked = True

                        'If first presentation of stimulus -> change screen!
                        '---------------------------------------------------
                        frmExp.ShowStimScreen(256, 0)

                        ' Waits the pre-stimulus break once, before the first interval. A True
                        ' WaitHP result ends the run as cancelled, while a cancel flag noticed
                        ' afterwards ends it with an empty result.
                        WaitHP(lCounter, 0)

                        If WaitHP(lCounter, INISettings.glPreStimBreak) Then GoTo ExitOnCancel
                        If FWintern.gblnCancel Then
                            Call frmMain.SetStatus("Stimulation canceled")
                            GoTo ExitWithOutError
                        End If

                        ' Start measurement
                        '------------------

                        For j = 0 To 1

                            'Send stimulus with i:=0 -> notation in events-table: R T
                            '-----------------------------------------------------
                            If i = j Then
                                ' In interval j the reference pair (ftplL/ftplR) is loaded when j
                                ' equals i, and the target pair otherwise; the loaded file names
                                ' are shown in the status.
                                strReport = Output.LoadStimulationFile(ftplL, ftplR, 0, 0)
                                Call frmMain.SetStatus("Lref: " & ftplL) : Call frmMain.SetStatus("Rref: " & ftplR)
                            Else
                                strReport = Output.LoadStimulationFile(strFileLeft, strFileRight, 0, 0)
                                Call frmMain.SetStatus("Ltar: " & strFileLeft) : Call frmMain.SetStatus("Rtar: " & strFileRight)
                            End If
                            ' A load failure ends the whole experiment through ExitOnError, which
                            ' also marks the current item as FinishedError.
                            If Len(strReport) Then GoTo ExitOnError

                            ' wait before the second interval
                            '---------------------------------------
                            If j = 1 Then
                                ' Only the second interval waits glInterStimBreak. That wait
                                ' follows the first interval's post-visualisation and blank
                                ' screen.
                                WaitHP(lCounter, 0)

                                ' Wait if asked
                                '--------------
                                If WaitHP(lCounter, INISettings.glInterStimBreak) Then GoTo ExitOnCancel
                                If FWintern.gblnCancel Then
                                    Call frmMain.SetStatus("Stimulation canceled")
                                    GoTo ExitWithOutError
                                End If
                            End If

                            ' Show the stimulus status
                            '-------------------------
                            Call frmMain.SetOutputStatus(0, 3)
                            Call frmMain.SetOutputStatus(1, 3)
                            ' DoEvents lets the output status and the stimulus screen repaint
                            ' before the timed waits and playback start.
                            System.Windows.Forms.Application.DoEvents()

                            ' Stimulation screen
                            '------------------
                            Call frmExp.ShowStimScreen(j, 0)
                            System.Windows.Forms.Application.DoEvents()

                            WaitHP(lCounter, 0)

                            ' Wait pre stimulus visualisation
                            '--------------------------------
                            If WaitHP(lCounter, INISettings.glPreStimVisu) Then GoTo ExitOnCancel
                            If FWintern.gblnCancel Then
                                Call frmMain.SetStatus("Stimulation canceled")
                                GoTo ExitWithOutError
                            End If

                            ' Start play 'right'
                            '-------------------
                            strReport = Output.StartStimulation(False)
                            ' Playback starts here, and WaitForReady then blocks until output
                            ' finishes or the timeout runs out; a returned message ends the
                            ' experiment as an error.
                            If Len(strReport) Then GoTo ExitOnError

                            ' Wait for stimulation is ready
                            Call frmMain.SetStatus("Stimulation in process - Please wait...")
                            ' The timeout is 2·lNumIntPresSet, four times gconstExp(4). Example: a
                            ' constant of 3 gives lNumIntPresSet 6 and WaitForReady(12, 0).
                            strReport = Output.WaitForReady(2 * lNumIntPresSet, 0)
                            If Len(strReport) Then GoTo ExitOnError
                            If FWintern.gblnCancel Then
                                Call frmMain.SetStatus("Stimulation canceled")
                                GoTo ExitWithOutError
                            End If

                            ' After the post-stimulus visualisation, the output status is cleared
                            ' and the blank screen (256) returns, both between the intervals and
                            ' before the answer.
                            If WaitHP(lCounter, INISettings.glPostStimVisu) Then GoTo ExitOnCancel

                            Call frmMain.SetOutputStatus(0, 0)
                            Call frmMain.SetOutputStatus(1, 0)
                            Call frmExp.ShowStimScreen(256, 0)

                        Next j

                        ' The status shows the order as "R T" (reference first, i = 0) or "T R",
                        ' together with the item's decision rule.
                        If i = 0 Then
                            Call frmMain.SetStatus("Waiting for response... (R T)" & " (DR: " & .Item(.ItemIndex, "DEC. RULE") & ")")
                        ElseIf i = 1 Then
                            Call frmMain.SetStatus("Waiting for response... (T R)" & " (DR: " & .Item(.ItemIndex, "DEC. RULE") & ")")
                        End If

                        ' Get response
                        '--------------
                        j = -1
                        ' Only keys 0 and 1, meaning the first or second interval, end this wait,
                        ' apart from ESC and Stop.
                        Call frmExp.EnableResponse(False)
                        Do

                            ' DoEvents in stimulating routine
                            '----------------------------------------------------
                            System.Windows.Forms.Application.DoEvents()

                            ' Get key pressed
                            '----------------
                            Call frmExp.GetResponse(j, Date.MinValue)

                        Loop Until j = 0 Or j = 1 Or j = frmExp.RESP_ABORT Or FWintern.gblnCancel
                        frmExp.DisableResponse()

                        'If experiment is canceled -> exit sub
                        '--------------------------------------
                        If FWintern.gblnCancel = True Then
                            GoTo ExitOnCancel
                        End If

                        If j = frmExp.RESP_ABORT Then 'If key ESC was pressed -> leave routine here
                            GoTo ExitOnCancel
                        End If

                        lCorrCnt = 0
                        ' An item becomes Processing once it has at least one answer; Fresh status
                        ' is what clears its columns at the start of a pass.
                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

                        ' Shows the chosen interval number (j + 1) without any right or wrong
                        ' feedback.
                        frmExp.ShowNextScreen("Antwort: Ton " & TStr(j + 1), System.Drawing.Color.Black, False)

                        ' An answer is correct when j + i + DEC. RULE is odd. With rule 0 that
                        ' means j ≠ i, the target interval; with rule 1 it means j = i, the
                        ' reference. Example: i 1, j 0 and rule 0 sum to 1, so the answer is
                        ' correct.
                        If (j + i + Val(.Item(.ItemIndex, "DEC. RULE"))) Mod 2 = 1 Then 'Correct
                            If Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then
                                .Item(.ItemIndex, "RESPONSES") = "1"
                            Else
                                .Item(.ItemIndex, "RESPONSES") = .Item(.ItemIndex, "RESPONSES") & " 1"
                            End If

                            'count subsequent correct responses
                            saResponses = Split(.Item(.ItemIndex, "RESPONSES"), " ")
                            ' Recounts the trailing correct answers, now including the answer just
                            ' appended.
                            For iChan = -UBound(saResponses) To LBound(saResponses)
                                If saResponses(-iChan) = 1 Then
                                    lCorrCnt = lCorrCnt + 1
                                Else
                                    Exit For
                                End If
                            Next iChan
                            ' A correct answer is a turnaround only when the run has just reached
                            ' a multiple of lPrF1 and the entry lPrF1 places before the newest is
                            ' 0. That is, a run of exactly lPrF1 correct answers followed a wrong
                            ' one. Example: with lPrF1 2, "0 1 1" is a turnaround and "0 1 1 1 1"
                            ' is not.
                            lItd_threshold = (lCorrCnt Mod lPrF1)

                            If lItd_threshold = 0 Then
                                ' Setting the remainder to lPrF1 makes the status read "#2/2"
                                ' rather than "#0/2".
                                lItd_threshold = lPrF1
                                If UBound(saResponses) >= lPrF1 Then
                                    If saResponses(UBound(saResponses) - lPrF1) = 0 Then 'Turnaround
                                        Console.WriteLine("TURNAROUND")

                                        ' A turnaround is stored as "left/right" of the amplitudes
                                        ' just played and appended to TURNAROUNDS; that count also
                                        ' drives the step reduction above.
                                        strStudyID = TStr(ampL1) & "/" & TStr(ampR1)

                                        If Len(.Item(.ItemIndex, "TURNAROUNDS")) = 0 Then
                                            .Item(.ItemIndex, "TURNAROUNDS") = strStudyID
                                        Else
                                            .Item(.ItemIndex, "TURNAROUNDS") = .Item(.ItemIndex, "TURNAROUNDS") & " " & strStudyID
                                        End If

                                        saHelp2 = Split(.Item(.ItemIndex, "TURNAROUNDS"), " ")
                                        frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(lItd_threshold) & "/" & TStr(lPrF1) & "; Number of Turnarounds: " & TStr(UBound(saHelp2) + 1) & "/" & TStr(lPrI))

                                        ' Once the stored turnarounds reach lPrI,
                                        ' Result.CalcThrStdForItem is called for the item, which
                                        ' is then set to FinishedOK. A message from that call ends
                                        ' the experiment as an error.
                                        If UBound(saHelp2) + 1 >= lPrI Then
                                            strReport = Result.CalcThrStdForItem(.ItemIndex)
                                            If Len(strReport) Then GoTo ExitOnError
                                            .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK
                                        End If
                                    Else
                                        frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(lItd_threshold) & "/" & TStr(lPrF1))
                                    End If
                                Else
                                    frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(lItd_threshold) & "/" & TStr(lPrF1))
                                End If
                            Else
                                frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(lItd_threshold) & "/" & TStr(lPrF1))
                            End If

                        Else 'Incorrect response

                            ' A wrong answer appends 0 to RESPONSES, and the next pass moves the
                            ' amplitudes against lOrder.
                            If Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then
                                .Item(.ItemIndex, "RESPONSES") = "0"
                            Else
                                .Item(.ItemIndex, "RESPONSES") = .Item(.ItemIndex, "RESPONSES") & " 0"
                            End If

                            'Reviews lPrF1 previous responses
                            saResponses = Split(.Item(.ItemIndex, "RESPONSES"), " ")
                            ' A wrong answer is a turnaround when the lPrF1 answers just before it
                            ' were all correct, which needs at least lPrF1 + 1 answers. Example:
                            ' with lPrF1 2, "1 1 0" sums indexes 1 and 0 to 2, so it is a
                            ' turnaround.
                            If UBound(saResponses) >= lPrF1 Then
                                lCorrCntR = 0
                                For iChan = 1 To lPrF1
                                    lCorrCntR += Val(saResponses(UBound(saResponses) - iChan))
                                Next iChan
                                If lCorrCntR = lPrF1 Then 'Turnaround
                                    Console.WriteLine("TURNAROUND")

                                    strStudyID = TStr(ampL1) & "/" & TStr(ampR1)

                                    If Len(.Item(.ItemIndex, "TURNAROUNDS")) = 0 Then
                                        .Item(.ItemIndex, "TURNAROUNDS") = strStudyID
                                    Else
                                        .Item(.ItemIndex, "TURNAROUNDS") = .Item(.ItemIndex, "TURNAROUNDS") & " " & strStudyID
                                    End If

                                    saHelp2 = Split(.Item(.ItemIndex, "TURNAROUNDS"), " ")
                                    If UBound(saHelp2) + 1 >= lPrI Then
                                        ' In this branch the status is set to FinishedOK before
                                        ' CalcThrStdForItem is called, whereas the correct-answer
                                        ' branch calls it first.
                                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK
                                        strReport = Result.CalcThrStdForItem(.ItemIndex)
                                        If Len(strReport) Then GoTo ExitOnError
                                    End If

                                    frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong! Number of Turnarounds: " & TStr(UBound(saHelp2) + 1) & "/" & TStr(lPrI))
                                Else
                                    frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong!")
                                End If
                            Else
                                frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong!")
                            End If
                        End If

                        If Len(strReport) Then GoTo ExitOnError
' Items ended with FinishedError jump here and skip the trial. Column widths are refitted, and
' NextItem receives lPrF; the loop ends when NextItem returns True.
FinishedProcessingItem:
                        Call .SetOptimalColWidth()
                    Loop Until .NextItem(lPrF, -1.0F)

                ' Type 5 adapts the interaural time difference. A wrong answer raises the ITD by
                ' one step, and each run of itd_lOrder correct answers lowers it. Steps shrink at
                ' each turnaround, and the item ends after itd_iTurnarounds turnarounds.
                Case 5

                    '################################################################
                    ' Initialize variables
                    '################################################################

                    ' Check contants
                    '---------------
                    itd_iTurnarounds = Val(INISettings.gconstExp(5).varValue)
                    ' Going by their use below: gconstExp(5) is the turnarounds that end an item,
                    ' (6) the turnarounds used for the result, (7) the starting step, (8) the
                    ' smallest step, (9) the factor per turnaround, (10) the interleave count,
                    ' (11) the correct run needed for a step, and (12) the largest allowed ITD.
                    itd_iTurnarounds_calc = Val(INISettings.gconstExp(6).varValue)
                    itd_NumIntPresStep = Val(INISettings.gconstExp(7).varValue)
                    itd_NumIntPresMin = Val(INISettings.gconstExp(8).varValue)
                    itd_sglFaktLastRED = Val(INISettings.gconstExp(9).varValue)
                    itd_intNumIntPresTotal = Val(INISettings.gconstExp(10).varValue)
                    itd_lOrder = Val(INISettings.gconstExp(11).varValue)
                    itd_sglMaxITD = Val(INISettings.gconstExp(12).varValue)
                    ' These checks mirror the type 7 ones. Each failure returns at once with its
                    ' message, and an odd count for calculation only asks whether to continue.
                    If itd_iTurnarounds < 1 Then
                        strReport = "Number of Turnarounds (" & TStr(itd_iTurnarounds) & ") must be at least 1!" & vbNewLine & _
                            "(Settings -> Constants -> Turnarounds)"
                        GoTo ExitOnError
                    End If
                    If itd_iTurnarounds_calc < 1 Then
                        strReport = "Number of Turnarounds for Calculation (" & TStr(itd_iTurnarounds_calc) & ") must be at least 1!" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Turnarounds for Calculation)"
                        GoTo ExitOnError
                    End If
                    If itd_iTurnarounds_calc > itd_iTurnarounds Then
                        strReport = "Number of Turnarounds (" & TStr(itd_iTurnarounds) & _
                            ") may not be less than Number of Turnarounds for Calculation (" & _
                            TStr(itd_iTurnarounds_calc) & ")!" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Turnarounds)" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Turnarounds for Calculation)"
                        GoTo ExitOnError
                    End If
                    If itd_NumIntPresMin < 0 Then
                        strReport = "Minimum Step size (" & TStr(itd_NumIntPresMin) & ") may not be negative!" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Min. Step Size)"
                        GoTo ExitOnError
                    End If
                    If itd_sglFaktLastRED > 1 Then
                        strReport = "Factor to decrease Stepsize (" & TStr(itd_sglFaktLastRED) & ") must be between 0 and 1!" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Factor to decrease Step)"
                        GoTo ExitOnError
                    End If
                    If itd_intNumIntPresTotal < 1 Then
                        strReport = "Number of interleaved items must be at least 1!" & vbNewLine & _
                            "(1: No items interleaved)" & _
                            vbNewLine & _
                            "(Settings -> Constants -> Number of Interleaved Items)"
                        GoTo ExitOnError

                    End If
                    If itd_iTurnarounds_calc Mod 2 = 1 Then
                        If MsgBox("Number of Turnarounds for Calculation (" & TStr(itd_iTurnarounds_calc) & ") is odd! It is recommended to use even values!" & vbNewLine & _
                                "You can continue now, change the value later and Re-Calculate the Results (Results Box)!" & _
                                vbNewLine & _
                                "(Settings -> Constants -> Turnarounds for Calculation)" & vbNewLine & vbNewLine & _
                                "Click OK to start the experiment!", _
                                MsgBoxStyle.OkCancel Or MsgBoxStyle.Information) = MsgBoxResult.Cancel Then
                            GoTo ExitOnCancel
                        End If
                    End If

                    'if available take ITD parameter from the items of the experiment
                    For iChan = frmMain.GetFirstItemOfExp() To frmMain.GetLastItemOfExp()
                        ' Leaves itd_sglITD at the ITD START of the last Fresh or Processing item
                        ' in the experiment's range; each trial below assigns it again before use.
                        If .ItemStatus(iChan, "") = clsItemList.Status.Fresh Or .ItemStatus(iChan, "") = clsItemList.Status.Processing Then
                            itd_sglITD = Val(.Item(iChan, "ITD START"))

                        End If
                    Next

                    If Len(strReport) Then
                        strReport = "The following errors occured:" & vbNewLine & strReport
                        GoTo ExitOnError
                    End If

                    ' Max. time distance between two successive sounds for which subject can be assumed to decide independentely from the first one presented
                    lNumIntPresSet = 2 * CInt(((lNumTraps + Config.gsTrapInterval * Config.glTrapNumber) * 1000 + INISettings.glOffsetL) / 1000)
                    'Parameters for Handling
                    strReport = Output.WaitForReady(2 * lNumIntPresSet, 0)


                    ' Each pass is one ITD trial of the current item, following the same history,
                    ' build, play, answer and turnaround steps as type 7.
                    Do

                        WaitHP(lCounter, 0)

                        'If the actual item is a fresh item, reset results, status and description,...
                        '-----------------------------------------------------------------------------
                        If .ItemStatus(.ItemIndex, "") = clsItemList.Status.Fresh Then

                            ' A fresh item has its ITD history, results and turnarounds cleared
                            ' before its first trial.
                            .Item(.ItemIndex, "ITD VALUES") = ""
                            .Item(.ItemIndex, "THR") = ""
                            .Item(.ItemIndex, "STD") = ""
                            .Item(.ItemIndex, "TURNAROUNDS") = ""
                            .Item(.ItemIndex, "RESPONSES") = ""
                            Call .SetOptimalColWidth()

                        End If

                        WaitHP(lCounter, 0)

                        itd_sglCorrCnt = 0

                        'If no result -> initialise it
                        If Len(.Item(.ItemIndex, "ITD VALUES")) = 0 Or Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then

                            ' With no history, the first trial plays ITD START unchanged.
                            .Item(.ItemIndex, "ITD VALUES") = .Item(.ItemIndex, "ITD START")
                            itd_sglITD = Val(.Item(.ItemIndex, "ITD START"))

                        Else
                            'Get ITD values of previous presentations and last ITD value

                            itd_saHelp = Split(.Item(.ItemIndex, "ITD VALUES"), " ")
                            saResponses = Split(.Item(.ItemIndex, "RESPONSES"), " ")

                            'If UBound(itd_saHelp) = UBound(saResponses) + 1 -> no response to last value available
                            If UBound(itd_saHelp) > UBound(saResponses) Then
                                ' Drops an ITD that was prepared but never answered, so that ITD
                                ' VALUES and RESPONSES line up again. Example: "0 50 100" with two
                                ' answers becomes "0 50".
                                ReDim Preserve itd_saHelp(UBound(saResponses))
                                strHelp = itd_saHelp(0)

                                If UBound(itd_saHelp) > 0 Then
                                    For iChan = 1 To UBound(itd_saHelp)
                                        strHelp = strHelp & " " & itd_saHelp(iChan)
                                    Next
                                End If

                                .Item(.ItemIndex, "ITD VALUES") = strHelp
                            End If

                            ' The last entry after trimming is the ITD that received the last
                            ' answer.
                            itd_sglITD = Val(itd_saHelp(UBound(itd_saHelp)))
                            itd_sglStepsize = itd_NumIntPresStep

                            If Len(.Item(.ItemIndex, "TURNAROUNDS")) > 0 Then
                                'Stepsize decreases with each turnaround
                                saHelp2 = Split(.Item(.ItemIndex, "TURNAROUNDS"), " ")
                                ' The step is scaled by the factor once per stored turnaround and
                                ' kept at or above the minimum. Example: a step of 100, factor 0.5
                                ' and three turnarounds give 12.5; with a minimum of 20 the step
                                ' becomes 20.
                                itd_sglStepsize = itd_NumIntPresStep * (itd_sglFaktLastRED ^ (UBound(saHelp2) + 1))
                                If itd_sglStepsize < itd_NumIntPresMin Then
                                    itd_sglStepsize = itd_NumIntPresMin
                                End If
                            End If

                            'Count incorrect and correct responses

                            'Last reponse Incorrect/wrong
                            If saResponses(UBound(saResponses)) = 0 Then
                                ' A wrong answer raises the ITD by one step.
                                itd_sglITD = itd_sglITD + itd_sglStepsize
                            Else ' last response correct
                                ' Counts trailing correct answers newest first, as in type 7. The
                                ' Single count is taken modulo itd_lOrder, so the ITD drops only
                                ' on whole multiples of itd_lOrder.
                                For iChan = -UBound(saResponses) To LBound(saResponses)
                                    If saResponses(-iChan) = 1 Then
                                        itd_sglCorrCnt = itd_sglCorrCnt + 1
                                    Else
                                        Exit For
                                    End If
                                Next iChan

                                itd_lRest = CInt(itd_sglCorrCnt Mod itd_lOrder)
                                If itd_lRest = 0 Then
                                    itd_sglITD = itd_sglITD - itd_sglStepsize
                                End If

                            End If

                            ' The ITD is floored at 0. A value above the maximum ends the item
                            ' with FinishedError before rounding. Example: maximum 800 and an ITD
                            ' of 812.5 end the item.
                            If itd_sglITD < 0 Then
                                itd_sglITD = 0
                            End If

                            If itd_sglITD > itd_sglMaxITD Then
                                .Item(.ItemIndex, "DESCRIPTION") = "ITD (" & TStr(itd_sglITD) & ") out of Range " & .Item(.ItemIndex, "DESCRIPTION")
                                .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError
                                GoTo FinishedProcessingItemITD 'discard item and process next one in row
                            End If

                            'Round ITD
                            itd_sglITD = Round(itd_sglITD, 2)

                            ' Appends the new ITD, already rounded to two decimals, so ITD VALUES
                            ' is one entry ahead of RESPONSES until the answer arrives.
                            If UBound(itd_saHelp) <= UBound(saResponses) Then
                                .Item(.ItemIndex, "ITD VALUES") = .Item(.ItemIndex, "ITD VALUES") & " " & TStr(itd_sglITD)
                            End If

                            Call .SetOptimalColWidth()

                        End If

                        'Randomize
                        '---------
                        Randomize()
                        ' itd_iRandOrder is the interval that plays the target pair. Unlike type
                        ' 7, a build failure here ends the whole experiment rather than only the
                        ' item.
                        itd_iRandOrder = Int(2 * Rnd())
                        strReport = Create.CreateStimSequence(.ItemIndex, strFileLeft, strFileRight, ftplL, ftplR, itd_sglITD, itd_iRandOrder, -200, -200)

                        If Len(strReport) Then 'If error status set error status
                            GoTo ExitOnError
                        End If

                        ' Each type 5 trial waits for Next, Previous, ESC or Stop first; there is
                        ' no gamepad-mode check in this branch.
                        frmExp.EnableResponse(False)

                        ' Get response
                        '--------------

                        j = -1
                        Do

                            ' DoEvents in stimulating routine
                            '----------------------------------------------------
                            System.Windows.Forms.Application.DoEvents()
                            ' Get key pressed
                            '----------------
                            Call frmExp.GetResponse(j, Date.MinValue)

                        Loop Until j = frmExp.RESP_NEXT Or j = frmExp.RESP_ABORT Or j = frmExp.RESP_PREV Or FWintern.gblnCancel
                        frmExp.DisableResponse()

                        ' If experiment is canceled -> exit sub
                        '--------------------------------------
                        If FWintern.gblnCancel = True Then
                            GoTo ExitOnCancel
                        End If

                        'If key ESC was pressed -> leave routine here
                        If j = frmExp.RESP_ABORT Then
                            GoTo ExitOnCancel
                        End If

                        ' If first presentation of stimulus -> change screen!
                        frmExp.ShowStimScreen(256, 0)

                        ' Start measurement
                        '------------------

                        For j = 0 To 1

                            ' Each interval waits the pre-stimulus break, loads its pair, sets the
                            ' output status, waits the pre-stimulus break again, shows its screen,
                            ' waits the pre-stimulus visualisation, plays, waits for the end, and
                            ' then waits the post-stimulus visualisation.
                            WaitHP(lCounter, 0)

                            If WaitHP(lCounter, INISettings.glPreStimBreak) Then GoTo ExitOnCancel
                            If FWintern.gblnCancel Then
                                Call frmMain.SetStatus("Stimulation canceled")
                                GoTo ExitWithOutError
                            End If

                            'Send stimulus with itd_iRandOrder = j -> first target, else reference sound
                            If itd_iRandOrder = j Then
                                ' The interval equal to itd_iRandOrder plays the target pair and
                                ' the other plays the reference. This is the reverse of the role
                                ' of i in type 7.
                                strReport = Output.LoadStimulationFile(strFileLeft, strFileRight, 0, 0)
                            Else
                                strReport = Output.LoadStimulationFile(ftplL, ftplR, 0, 0)
                            End If
                            If Len(strReport) Then GoTo ExitOnError

                            ' Show the stimulus status
                            '-------------------------
                            Call frmMain.SetOutputStatus(0, 3)
                            Call frmMain.SetOutputStatus(1, 3)
                            WaitHP(lCounter, 0)

                            If WaitHP(lCounter, INISettings.glPreStimBreak) Then GoTo ExitOnCancel
                            If FWintern.gblnCancel Then
                                Call frmMain.SetStatus("Stimulation canceled")
                                GoTo ExitWithOutError
                            End If

                            ' Stimulation screen
                            '------------------
                            Call frmExp.ShowStimScreen(j, 0)

                            If Len(strReport) Then GoTo ExitOnError
                            WaitHP(lCounter, 0)

                            'Wait pre stimulus visualisation
                            If WaitHP(lCounter, INISettings.glPreStimVisu) Then GoTo ExitOnCancel
                            If FWintern.gblnCancel Then
                                Call frmMain.SetStatus("Stimulation canceled")
                                GoTo ExitWithOutError
                            End If

                            ' Start play 'right'
                            '-------------------
                            strReport = Output.StartStimulation(False)
                            If Len(strReport) Then GoTo ExitOnError

                            ' Wait for stimulation is ready
                            Call frmMain.SetStatus("Stimulation in process - Please wait...")
                            ' lNumIntPresSet comes from the trap settings; lNumTraps is not
                            ' assigned in this branch, so its term is 0. Example: trap interval
                            ' 0.5, trap number 4 and offset 200 give CInt(2200/1000) = 2, doubled
                            ' to 4, and this wait uses 8.
                            strReport = Output.WaitForReady(2 * lNumIntPresSet, 0)
                            If Len(strReport) Then GoTo ExitOnError

                            If FWintern.gblnCancel Then
                                Call frmMain.SetStatus("Stimulation canceled")
                                GoTo ExitWithOutError
                            End If

                            If WaitHP(lCounter, INISettings.glPostStimVisu) Then GoTo ExitOnCancel
                            Call frmMain.SetOutputStatus(0, 0)
                            Call frmMain.SetOutputStatus(1, 0)
                            Call frmExp.ShowStimScreen(256, 0)

                        Next j

                        If itd_iRandOrder = 0 Then
                            ' "+ -" means the target played first (itd_iRandOrder 0), and "- +"
                            ' means it played second.
                            Call frmMain.SetStatus("Waiting for response... (+ -)")
                        ElseIf itd_iRandOrder = 1 Then
                            Call frmMain.SetStatus("Waiting for response... (- +)")
                        End If

                        ' Get response
                        '--------------

                        j = -1
                        ' Only keys 0 and 1 end this wait, apart from ESC and Stop.
                        Call frmExp.EnableResponse(False)
                        Do

                            ' DoEvents in stimulating routine
                            '----------------------------------------------------
                            System.Windows.Forms.Application.DoEvents()
                            ' Get key pressed
                            '----------------
                            Call frmExp.GetResponse(j, Date.MinValue)

                        Loop Until j = 0 Or j = 1 Or j = frmExp.RESP_ABORT Or FWintern.gblnCancel
                        frmExp.DisableResponse()

                        ' If experiment is canceled -> exit sub
                        '--------------------------------------
                        If FWintern.gblnCancel = True Then
                            GoTo ExitOnCancel
                        End If

                        'If key ESC was pressed -> leave routine here
                        If j = frmExp.RESP_ABORT Then
                            GoTo ExitOnCancel
                        End If

                        itd_sglCorrCnt = 0
                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

                        ' Correct means the subject picked the target interval. Feedback is the
                        ' green "Richtig!" with the target interval highlighted. A wrong answer
                        ' shows red text and highlights the target interval in blue.
                        If j = itd_iRandOrder Then 'Correct
                            frmExp.ShowNextScreen("Richtig!", System.Drawing.Color.DarkGreen, False)
                            frmExp.ShowHighlightedItem(itd_iRandOrder, System.Drawing.Color.DarkGreen)

                            If Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then
                                .Item(.ItemIndex, "RESPONSES") = "1"
                            Else
                                .Item(.ItemIndex, "RESPONSES") = .Item(.ItemIndex, "RESPONSES") & " 1"
                            End If

                            'count subsequent correct responses
                            saResponses = Split(.Item(.ItemIndex, "RESPONSES"), " ")
                            ' Counts the trailing correct answers, including the new one, as in
                            ' the pass setup.
                            For iChan = -UBound(saResponses) To LBound(saResponses)
                                If saResponses(-iChan) = 1 Then
                                    itd_sglCorrCnt = itd_sglCorrCnt + 1
                                Else
                                    Exit For
                                End If
                            Next iChan
                            ' The turnaround test matches type 7 with itd_lOrder in place of
                            ' lPrF1: a run of exactly itd_lOrder correct answers directly after a
                            ' wrong one.
                            itd_lRest = CInt(itd_sglCorrCnt Mod itd_lOrder)

                            If itd_lRest = 0 Then
                                itd_lRest = itd_lOrder
                                If UBound(saResponses) >= itd_lOrder Then
                                    If saResponses(UBound(saResponses) - itd_lOrder) = 0 Then 'Turnaround
                                        Console.WriteLine("TURNAROUND")

                                        ' A turnaround is stored as the ITD just played, rounded
                                        ' to two decimals.
                                        strStudyID = TStr(Val(Round(itd_sglITD, 2)))

                                        If Len(.Item(.ItemIndex, "TURNAROUNDS")) = 0 Then
                                            .Item(.ItemIndex, "TURNAROUNDS") = strStudyID
                                        Else
                                            .Item(.ItemIndex, "TURNAROUNDS") = .Item(.ItemIndex, "TURNAROUNDS") & " " & strStudyID
                                        End If

                                        saHelp2 = Split(.Item(.ItemIndex, "TURNAROUNDS"), " ")
                                        frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(itd_lRest) & "/" & TStr(itd_lOrder) & "; Number of Turnarounds: " & TStr(UBound(saHelp2) + 1) & "/" & TStr(itd_iTurnarounds))

                                        ' Once the stored turnarounds reach itd_iTurnarounds, the
                                        ' result routine is called and the item is set to
                                        ' FinishedOK; a message from that call ends the experiment
                                        ' as an error.
                                        If UBound(saHelp2) + 1 >= itd_iTurnarounds Then
                                            strReport = Result.CalcThrStdForItem(.ItemIndex)
                                            If Len(strReport) Then GoTo ExitOnError
                                            .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK
                                        End If
                                    Else
                                        frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(itd_lRest) & "/" & TStr(itd_lOrder))
                                    End If
                                Else
                                    frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(itd_lRest) & "/" & TStr(itd_lOrder))
                                End If
                            Else
                                frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Correct! #" & TStr(itd_lRest) & "/" & TStr(itd_lOrder))
                            End If

                        Else 'Incorrect response
                            frmExp.ShowNextScreen("Nicht Richtig!", System.Drawing.Color.Red, False)
                            frmExp.ShowHighlightedItem(itd_iRandOrder, System.Drawing.Color.Blue)
                            If Len(.Item(.ItemIndex, "RESPONSES")) = 0 Then
                                .Item(.ItemIndex, "RESPONSES") = "0"
                            Else
                                .Item(.ItemIndex, "RESPONSES") = .Item(.ItemIndex, "RESPONSES") & " 0"
                            End If

                            'Reviews itd_lOrder previous responses
                            saResponses = Split(.Item(.ItemIndex, "RESPONSES"), " ")
                            ' A wrong answer is a turnaround when the itd_lOrder answers just
                            ' before it were all correct; there must be at least itd_lOrder + 1
                            ' answers.
                            If UBound(saResponses) >= itd_lOrder Then
                                itd_lCorrCntR = 0
                                For iChan = 1 To itd_lOrder
                                    itd_lCorrCntR += Val(saResponses(UBound(saResponses) - iChan))
                                Next iChan
                                If itd_lCorrCntR = itd_lOrder Then 'Turnaround
                                    Console.WriteLine("TURNAROUND")

                                    strStudyID = TStr(Val(Round(itd_sglITD, 2)))
                                    If Len(.Item(.ItemIndex, "TURNAROUNDS")) = 0 Then
                                        .Item(.ItemIndex, "TURNAROUNDS") = strStudyID
                                    Else
                                        .Item(.ItemIndex, "TURNAROUNDS") = .Item(.ItemIndex, "TURNAROUNDS") & " " & strStudyID
                                    End If

                                    saHelp2 = Split(.Item(.ItemIndex, "TURNAROUNDS"), " ")
                                    If UBound(saHelp2) + 1 >= itd_iTurnarounds Then
                                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK
                                        strReport = Result.CalcThrStdForItem(.ItemIndex)
                                        If Len(strReport) Then GoTo ExitOnError
                                    End If
                                    frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong! Number of Turnarounds: " & TStr(UBound(saHelp2) + 1) & "/" & TStr(itd_iTurnarounds))
                                Else
                                    frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong!")
                                End If
                            Else
                                frmMain.SetStatus("** Item: " & TStr(.ItemIndex + 1) & " Wrong!")
                            End If
                        End If

                        If Len(strReport) Then GoTo ExitOnError
                        ' A pre-stimulus break also follows every answered trial before the next
                        ' item comes up.
                        WaitHP(lCounter, 0)
                        If WaitHP(lCounter, INISettings.glPreStimBreak) Then GoTo ExitOnCancel

' Items ended for an out-of-range ITD land here. NextItem receives the interleave count, and the
' loop ends when NextItem returns True.
FinishedProcessingItemITD:
                        Call .SetOptimalColWidth()
                    Loop Until .NextItem(itd_intNumIntPresTotal, -1.0F)

                ' These types give each item a single trial and store the raw key in RESPONSE and
                ' its scoring in CORRECT. Types 2 and 3 play one stimulus; the others play two
                ' intervals.
                Case 0, 1, 2, 3, 4, 6, 8, 9

                    Do

                        'Exit only if stop has been pressed or ESC during the last loop
                        '--------------------------------------------------------------
                        If FWintern.gblnCancel = True Then
                            GoTo ExitOnCancel
                        End If

                        'If the actual item is a fresh item or a processing item, reset responses
                        '---------------------------------------------------------------------------
                        If .ItemStatus(.ItemIndex, "") = clsItemList.Status.Fresh Or _
                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing Then

                            ' Fresh and Processing items have their earlier answer cleared. Every
                            ' item is then set to Processing before its trial.
                            .Item(.ItemIndex, "RESPONSE") = ""
                            .Item(.ItemIndex, "CORRECT") = ""

                        End If

                        'Set item status to processing
                        '------------------------------
                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

                        ' The trial starts only after the subject presses Next or Previous; ESC or
                        ' Stop cancels instead.
                        Call frmMain.SetStatus("Waiting for subject...")

                        ' Get response
                        '--------------
                        frmExp.EnableResponse(False)
                        j = -1
                        Do

                            ' DoEvents in stimulating routine
                            '----------------------------------------------------
                            System.Windows.Forms.Application.DoEvents()
                            ' Get key pressed
                            '----------------
                            Call frmExp.GetResponse(j, Date.MinValue)

                        Loop Until j = frmExp.RESP_NEXT Or j = frmExp.RESP_ABORT Or j = frmExp.RESP_PREV Or FWintern.gblnCancel
                        frmExp.DisableResponse()

                        ' If experiment is canceled -> exit sub
                        '--------------------------------------
                        If FWintern.gblnCancel = True Then
                            GoTo ExitOnCancel
                        End If

                        'If key ESC was pressed -> leave routine here
                        If j = frmExp.RESP_ABORT Then
                            GoTo ExitOnCancel
                        End If

                        'Repeat pair 'gl1stIntervalPresentations' times
2:                      For iChan = 1 To Config.gl1stIntervalPresentations

                            ' This For statement carries the label 2, so the GoTo 2 below restarts
                            ' this whole block with iChan back at 1. The block repeats
                            ' gl1stIntervalPresentations times.
                            frmExp.ShowStimScreen(256, 0)

                            WaitHP(lCounter, 0)

                            ' With i = 0 the target pair plays first and the reference second;
                            ' otherwise the order is reversed. Types 2 and 3 always use 0, so
                            ' their single stimulus is the target pair.
                            Select Case INISettings.glExpType

                                Case 0, 1, 4, 6, 8, 9

                                    i = Val(.Item(.ItemIndex, "ORDER"))

                                Case 2, 3

                                    i = 0

                            End Select

                            ' The item's TRAP LENGTH feeds the timeout computed below.
                            lNumTraps = Val(.Item(.ItemIndex, "TRAP LENGTH"))

                            ' Create the reference and the target files
                            '------------------------------------------------------------------
                            strReport = Create.CreateStimSequence(.ItemIndex, strFileLeft, _
                                strFileRight, ftplL, ftplR, -1.0#, -1, -200, -200)

                            ' CreateStimSequence is given −1 for ITD and order and −200 for both
                            ' amplitudes; a failure ends the whole experiment.
                            If Len(strReport) Then 'If error status set error status
                                GoTo ExitOnError
                            End If

                            ' Types 0, 6 and 9 take trap interval and count from Config, while the
                            ' others take them from the item. Example: TRAP LENGTH 1, interval
                            ' 0.5, number 3 and offset 200 give CInt(((1 + 1)·1000 + 200)/1000) =
                            ' 2, so WaitForReady gets 4.
                            Select Case INISettings.glExpType

                                Case 0, 6, 9

                                    lNumIntPresSet = CInt(((lNumTraps + Config.gsTrapInterval * (Config.glTrapNumber - 1)) * 1000 + INISettings.glOffsetL) / 1000)

                                Case Else
                                    lNumIntPresSet = CInt(((lNumTraps + Val(.Item(.ItemIndex, "TRAP INTERVAL")) * (Val(.Item(.ItemIndex, "TRAP NR")) - 1)) * 1000 + INISettings.glOffsetL) / 1000)

                            End Select

                            ' Load the reference and the target files
                            '-----------------------------------------
                            If i = 0 Then
                                ' The first presentation plays the target pair when i is 0 and the
                                ' reference pair otherwise.
                                strReport = Output.LoadStimulationFile(strFileLeft, strFileRight, 0, 0)
                            Else
                                strReport = Output.LoadStimulationFile(ftplL, ftplR, 0, 0)
                            End If
                            If Len(strReport) Then GoTo ExitOnError
                            ' Show the stimulus status
                            '-------------------------
                            Call frmMain.SetOutputStatus(0, 3)
                            Call frmMain.SetOutputStatus(1, 3)

                            If WaitHP(lCounter, INISettings.glPreStimBreak) Then GoTo ExitOnCancel

                            ' Display for this stimulation first room
                            '----------------------------------------
                            Call frmExp.ShowStimScreen(0, 0)

                            If WaitHP(lCounter, INISettings.glPreStimVisu) Then GoTo ExitOnCancel

                            ' Start play 'right'
                            '-------------------
                            Call frmMain.SetStatus("Starting stimulation 1")
                            strReport = Output.StartStimulation(False)
                            If Len(strReport) Then GoTo ExitOnError

                            ' Types 2 and 3 accept answers as soon as their only stimulus starts,
                            ' so the subject can respond while it plays.
                            If INISettings.glExpType = 2 Or INISettings.glExpType = 3 Then
                                frmExp.EnableResponse(True)
                            End If

                            ' Wait for stimulation is ready
                            '------------------------------
                            strReport = Output.WaitForReady(2 * lNumIntPresSet, 0)
                            If Len(strReport) Then GoTo ExitOnError

                            If WaitHP(lCounter, 0) Then GoTo ExitOnCancel

                        Next iChan

                        'For DRA1 -> dont change screen a second time !!
                        If Not (INISettings.glExpType = 2 Or INISettings.glExpType = 3) Then

                            ' A second interval follows for types other than 2 and 3. If the post
                            ' visualisation is shorter than the inter-stimulus break, the screen
                            ' is blanked before the second pair loads. Otherwise the pair loads
                            ' first and the blank follows the post-visualisation wait. Both orders
                            ' then wait the full inter-stimulus break.
                            If INISettings.glPostStimVisu < INISettings.glInterStimBreak Then
                                If WaitHP(lCounter, INISettings.glPostStimVisu) Then GoTo ExitOnCancel
                                Call frmExp.ShowStimScreen(256, 0)
                            End If

                            ' Load the reference and the target files
                            '-----------------------------------------
                            If i = 1 Then
                                ' The second interval plays the pair the first one did not: the
                                ' target pair when i is 1, the reference pair otherwise.
                                strReport = Output.LoadStimulationFile(strFileLeft, _
                                strFileRight, 0, 0)
                            Else
                                strReport = Output.LoadStimulationFile(ftplL, ftplR, 0, 0)
                            End If
                            If Len(strReport) Then GoTo ExitOnError

                            If INISettings.glPostStimVisu >= INISettings.glInterStimBreak Then
                                If WaitHP(lCounter, INISettings.glPostStimVisu) Then GoTo ExitOnCancel
                                ' Stimulation screen
                                '------------------
                                Call frmExp.ShowStimScreen(256, 0)

                            End If


                            ' Show the stimulus status
                            '-------------------------
                            Call frmMain.SetOutputStatus(0, 3)
                            Call frmMain.SetOutputStatus(1, 3)

                            ' Pre stimulus screen
                            If WaitHP(lCounter, INISettings.glInterStimBreak) Then GoTo ExitOnCancel


                            ' Display the screen for the second stimulus
                            frmExp.ShowStimScreen(1, 0)
                            ' Pre stimulus visualisation
                            If WaitHP(lCounter, INISettings.glPreStimVisu) Then GoTo ExitOnCancel
                            ' Start play 'right'
                            '-------------------
                            Call frmMain.SetStatus("Starting stimulation 2")
                            ' Answers are enabled once the second stimulus has started, before
                            ' WaitForReady returns.
                            strReport = Output.StartStimulation(False)
                            If Len(strReport) Then GoTo ExitOnError


                            If Not (INISettings.glExpType = 2 Or INISettings.glExpType = 3) Then 'Enable Response
                                frmExp.EnableResponse(True)
                            End If

                            ' Wait for stimulation is ready
                            '------------------------------
                            strReport = Output.WaitForReady(2 * lNumIntPresSet, 0)
                            If Len(strReport) Then GoTo ExitOnError

                        End If

                        ' After the last stimulus and its post-visualisation, the blank screen
                        ' stays up while the program waits for the answer.
                        If WaitHP(lCounter, INISettings.glPostStimVisu) Then GoTo ExitOnCancel

                        'Screen show during response
                        Call frmExp.ShowStimScreen(256, 0)
                        Call frmMain.SetStatus("Waiting for subject response...")

                        ' Get subject response
                        '---------------------
                        iResponse = -1

                        ' Accepts only keys 0 up to glExpAFC(type) − 1, plus ESC and Stop.
                        Do

                            System.Windows.Forms.Application.DoEvents()

                            ' Get key pressed !!
                            '----------------
                            Call frmExp.GetResponse(iResponse, Date.MinValue)

                        Loop Until (iResponse >= 0 And iResponse < FWintern.glExpAFC(INISettings.glExpType)) Or iResponse = frmExp.RESP_ABORT Or FWintern.gblnCancel

                        frmExp.DisableResponse()
                        'If experiment is canceled -> exit sub
                        '--------------------------------------
                        If FWintern.gblnCancel = True Then
                            GoTo ExitOnCancel
                        End If

                        'If key ESC was pressed -> leave routine here
                        '--------------------------------------------
                        If iResponse = frmExp.RESP_ABORT Then
                            GoTo ExitOnCancel
                        End If
                        'Wait for OnAftrPresentation for DRA1 and go back to Loop1
                        If iResponse = 11 And (INISettings.glExpType = 2 Or INISettings.glExpType = 3) Then
                            ' For types 2 and 3, key 11 replays the presentation block without
                            ' storing an answer. It can be reached only when glExpAFC for those
                            ' types is greater than 11.
                            GoTo 2
                        End If

                        ' The raw key is stored as text. For every type except 8, j becomes the
                        ' expected key, CHANNEL, which is turned into 1 − CHANNEL when ORDER is
                        ' non-zero. Example: CHANNEL 1 with ORDER 1 expects key 0.
                        .Item(.ItemIndex, "RESPONSE") = TStr(iResponse)
                        If Not INISettings.glExpType = 8 Then
                            j = Val(.Item(.ItemIndex, "CHANNEL"))
                            ' correct for reverse sign
                            If Val(.Item(.ItemIndex, "ORDER")) <> 0 Then j = 1 - j
                        End If
                        If INISettings.glExpType = 2 Or INISettings.glExpType = 3 Then
                            ' Types 2 and 3 are not scored as right or wrong; CORRECT holds the
                            ' key minus 5. Example: key 7 stores 2 and shows "Antwort: 2".
                            .Item(.ItemIndex, "CORRECT") = TStr(iResponse - 5)
                            frmExp.ShowNextScreen("Antwort: " & TStr(iResponse - 5), System.Drawing.Color.Black, False)
                        ElseIf INISettings.glExpType = 8 Then
                            ' Type 8 scores from the ILD sign and ORDER. With ILD ≤ 0, key 0 is
                            ' correct for ORDER 1 and key 1 for ORDER 0; with ILD ≥ 0 it is the
                            ' reverse. An ILD of exactly 0 matches both, so keys 0 and 1 both
                            ' count as correct.
                            If Val(.Item(.ItemIndex, "ILD")) <= 0 And Val(.Item(.ItemIndex, "ORDER")) = 1 And iResponse = 0 Then
                                .Item(.ItemIndex, "CORRECT") = "1"
                                frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen, False)
                            ElseIf Val(.Item(.ItemIndex, "ILD")) <= 0 And Val(.Item(.ItemIndex, "ORDER")) = 0 And iResponse = 1 Then
                                .Item(.ItemIndex, "CORRECT") = "1"
                                frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen, False)
                            ElseIf Val(.Item(.ItemIndex, "ILD")) >= 0 And Val(.Item(.ItemIndex, "ORDER")) = 1 And iResponse = 1 Then
                                .Item(.ItemIndex, "CORRECT") = "1"
                                frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen, False)
                            ElseIf Val(.Item(.ItemIndex, "ILD")) >= 0 And Val(.Item(.ItemIndex, "ORDER")) = 0 And iResponse = 0 Then
                                .Item(.ItemIndex, "CORRECT") = "1"
                                frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen, False)
                            Else
                                .Item(.ItemIndex, "CORRECT") = "0"
                                frmExp.ShowNextScreen("Nicht Richtig", System.Drawing.Color.Red, False)
                            End If
                        Else
                            ' All other types count the answer as correct when the key equals the
                            ' expected j.
                            If iResponse = j Then
                                .Item(.ItemIndex, "CORRECT") = "1"
                                frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen, False)
                            Else
                                .Item(.ItemIndex, "CORRECT") = "0"
                                frmExp.ShowNextScreen("Nicht Richtig", System.Drawing.Color.Red, False)
                            End If
                        End If

                        ' Each item is finished after one trial. NextItem gets no interleave count
                        ' here, and the loop ends when it returns True.
                        .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK

                    Loop Until .NextItem(-1.0F)

                Case Else
                    ' After this message, control continues to "Experiment finished." and the
                    ' function returns an empty string.
                    MsgBox("Not implemented yet!", MsgBoxStyle.Critical)

            End Select

        End With

        ' Leave routine here
        '-------------------
        frmMain.SetStatus("Experiment finished.")

' Also reached by cancels noticed after a timed wait or after playback; those return the same
' empty string as a normal finish.
ExitWithOutError:
        OnStartExperiment = ""
        GoTo ExitOfSub

ExitOnCancel:
        ' Reached from ESC, from Stop seen in a response loop, from a True WaitHP result and from
        ' the cancelled odd-value dialog; item statuses are left unchanged on this path.
        OnStartExperiment = "Experiment Canceled"
        GoTo ExitOfSub

ExitOnError:
        ' Marks whichever item is current as FinishedError, even when the failure was a settings
        ' check made before any trial, and returns the message with a fixed prefix.
        FWintern.ItemList.ItemStatus(FWintern.ItemList.ItemIndex, "") = clsItemList.Status.FinishedError
        OnStartExperiment = "Experiment Error: " & strReport

' Common end of all exit paths; the return value has already been set by the block that jumped
' here.
ExitOfSub:

    End Function

End Module
