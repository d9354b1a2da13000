''' <summary>
''' Runs a two-interval, two-alternative pulse-rate discrimination experiment with left and right
''' stimulation outputs. OnLoad registers the experiment type, constants, variables, item-list
''' columns and settings callbacks. OnCreateItemList expands the variable lists into one item per
''' combination. OnConnect checks the fitting data and locks the timing constants until OnDisconnect
''' unlocks them. For each item, Create.CreateStimSequence yields reference and target file names
''' for both sides, which are loaded, started and awaited through Output. OnStartExperiment wraps
''' this in a subject loop that waits for START, plays both intervals in the item's Order, and
''' stores Response and Correct in FWintern.ItemList.
''' </summary>
Module Events


    '###################################################
    ' Events Interface
    '###################################################


    Public Sub OnLoad()

        ' init the experiments
        gszExpTypeNames(0) = "Pitch discrimination, 2I-2AFC"
        ' Type 0 has two alternatives and two intervals; glExpAFC sizes the response button and
        ' key arrays in OnExpShow and bounds the accepted response value in OnStartExperiment.
        glExpAFC(0) = 2
        glExpIFC(0) = 2
        glExpMode(0) = 3
        ' Semicolon-separated; OnExpShow splits it into one name per alternative, in the same
        ' order as the response index 0, 1.
        gszExpResponseNames(0) = "Erster;Zweiter"
        gszExpRequestText(0) = "Welcher der beiden Töne war HÖHER?"


        ' init the constants
        ReDim gconstExp(5)
        ' Six constants, indices 0 to 5; entries 1 and 4 carry only vfHidden, and OnConnect and
        ' OnDisconnect address entries 0, 2 and 3 by index, so these positions must stay as set
        ' here.
        With gconstExp(0)
            .szName = "Reference Pulse Rate"
            .szDescription = "Rate of the unmodulated reference pulse train."
            .szUnit = "pps"
            ' This flag combination is the unlocked state; OnDisconnect restores exactly it for
            ' entries 0, 2 and 3, while OnConnect replaces it with a constant, permanent
            ' combination.
            .Flags = vfUserV10 Or vfInOptimizeExp Or vfNonZero
            .varDefault = "400"
            .dMin = 1.0#
            .dMax = 5000.0#
        End With
        With gconstExp(1)
            .Flags = FWintern.VariableFlags.vfHidden
        End With
        With gconstExp(2)
            .szName = "Stimulus Repetitions"
            .szDescription = "Amount of times the stimulus is repeated AFTER the first presentation."
            .szUnit = ""
            .Flags = vfUserV10 Or vfInOptimizeExp Or vfNonZero
            .varDefault = "0"
            .dMin = 0.0#
            .dMax = 100.0#
        End With
        With gconstExp(3)
            .szName = "Repetition Period"
            .szDescription = "Period after which a stimulus is repeated. Only used if if Stimulus Repetitions is > 0."
            .szUnit = "ms"
            .Flags = vfUserV10 Or vfInOptimizeExp Or vfNonZero
            .varDefault = "200"
            .dMin = 0.0#
            .dMax = 1000.0#
        End With
        With gconstExp(4)
            .Flags = FWintern.VariableFlags.vfHidden
        End With
        With gconstExp(5)
            .szName = "Rove Ratio"
            .szDescription = "Sets the Interval (+- Rove Ratio in % of the dynamic Range of the test person), in which the stimulus amplitudes randomly vary between intervals. Set to 0 if roving is not wanted."
            .szUnit = "% DR"
            ' Rove Ratio is not among the entries OnConnect and OnDisconnect change, so these
            ' flags stay the same whether connected or not.
            .Flags = vfUser Or vfInOptimizeExp
            .dMax = 10
            .dMin = 0
            .varDefault = "3"
        End With

        ' init the experiment variables
        ReDim gvarExp(3)
        ' Four variables whose defaults are semicolon-separated value lists, for example four
        ' pulse counts in "2;4;8;32".
        With gvarExp(0)
            .szName = "# Pulses"
            .szDescription = "# of pulses in a stimulus. The length of the stimulus covaries with the Nominal Pulse Rate (Settings/Constants)."
            .szUnit = ""
            .Flags = vfUserV10 Or vfInOptimizeExp Or vfNonZero
            .szDefault = "2;4;8;32"
            .dMin = 2.0#
            .dMax = 1000.0#
        End With
        With gvarExp(1)
            .szName = "# Ramped Pulses"
            .szDescription = "# of ramped pulses at the stimulus onset."
            .szUnit = ""
            .Flags = vfUser Or vfInOptimizeExp
            .szDefault = "0"
            .dMin = 0.0#
            .dMax = 1000.0#
        End With
        With gvarExp(2)
            .szName = "Rate Difference"
            .szDescription = "Difference in pulse rate between the two stimuli of a trial in the 2I-2AFC task."
            .szUnit = "%"
            .Flags = vfUserV10 Or vfInOptimizeExp Or vfNonZero
            .szDefault = "10;20"
            .dMin = 0.0#
            .dMax = 1000.0#
        End With
        ' Order 0 puts the target in the first interval and 1 in the second; OnStartExperiment
        ' plays the target when the interval index equals Order and scores a response as correct
        ' when it equals Order.
        With gvarExp(3)
            .szName = "Order"
            .szDescription = "Defines the pitch trajectory." & vbCrLf & "0: downward (target stimulus first, reference stimulus second), 1: upward"
            .szUnit = "0;1"
            .Flags = vfNonZero
            .szDefault = "0;1"
        End With

        ' define the item list
        With FWintern.ItemList
            .Reset()
            ' Filled by OnCreateItemList with the 1-based item number as text.
            .AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)
            .AddCol("# Pulses", vfUserV10 Or vfInOptimizeExp Or vfNonZero, "", 2.0#, 1000.0#)
            .AddCol("# Ramped Pulses", vfUserV10 Or vfInOptimizeExp Or vfNonZero, "", 0.0#, 1000.0#)
            .AddCol("Rate Difference", vfUser Or vfInOptimizeExp, "%", 0.0#, 1000.0#)
            .AddCol("Order", clsItemList.ItemListFlags.ifNonZero, "0;1", 0, 0)
            ' The four amplitude columns and Description are not written by any handler in this
            ' module.
            .AddCol("Reference Amp", vfUserV10 Or vfInOptimizeExp Or vfNonZero, "cu", 0.0#, 127.0#)
            .AddCol("Target Amp", vfUserV10 Or vfInOptimizeExp Or vfNonZero, "cu", 0.0#, 127.0#)
            .AddCol("Roved Ref. Amp", vfUserV10 Or vfInOptimizeExp Or vfNonZero, "cu", 0.0#, 127.0#)
            .AddCol("Roved Tar. Amp", vfUserV10 Or vfInOptimizeExp Or vfNonZero, "cu", 0.0#, 127.0#)
            ' Response holds the chosen alternative index and Correct holds "1" or "0";
            ' OnStartExperiment clears both when an item is Fresh or still Processing.
            .AddCol("Response", clsItemList.ItemListFlags.ifNonZero, "0;1", 0, 0)
            .AddCol("Correct", clsItemList.ItemListFlags.ifNonZero, "0;1", 0, 0)
            .AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0, 0)
            .SetOptimalColWidth()
        End With


        ' init the results item list
        frmMain.SetResultList("Compute/Edit Results")


        ' init the settings callbacks
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        ' The settings form calls these EventsSettings handlers on load, on set and on experiment
        ' type change.
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)

    End Sub

    ''' <summary>
    ''' Prepares the subject screen for experiment type lType. Any non-empty message from a frmExp
    ''' call jumps to the message box, so the form is then not shown.
    ''' </summary>
    Public Sub OnExpShow(ByVal lType As Integer, ByVal rectPos As Proc.RECT, Optional ByVal lFlags As frmExp.EXPFLAGS = 0)
        Dim szMsg As String

        ' init the experiment
        szMsg = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If Len(szMsg) Then GoTo OnErrorExit


        ' init the response

        ' names
        Dim Names As String() = Split(gszExpResponseNames(lType), ";")
        frmExp.SetResponseNames(Names, Nothing, Nothing, Nothing)

        ' buttons
        Dim Buttons(glExpAFC(lType) - 1) As Integer
        Select Case lType
            Case 0
                ReDim Buttons(1)
                Buttons(0) = 6
                Buttons(1) = 7
        End Select
        szMsg = frmExp.SetResponseButtons(Buttons, 0, 0)
        If Len(szMsg) Then GoTo OnErrorExit

        ' keys
        ReDim Buttons(glExpAFC(lType) - 1)
        Select Case lType
            ' NumPad4 answers alternative 0 and NumPad6 alternative 1, so the selected type needs
            ' at least two alternatives here.
            Case 0, 2
                Buttons(0) = Keys.NumPad4
                Buttons(1) = Keys.NumPad6
        End Select

        szMsg = frmExp.SetResponseKeys(Buttons, Keys.Add, Keys.Add)
        If Len(szMsg) Then GoTo OnErrorExit
        '###################################################
        ' texts
        frmExp.SetStartOfExperimentText("Bitte drücken Sie auf START um zu beginnen!")
        frmExp.SetEndOfExperimentText("Das Experiment ist beendet." & vbCrLf & "Vielen Dank!")

        frmExp.SetRequestText(gszExpRequestText(lType), Color.Empty)

        'size and position of the form
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)

        ' Shown only after SetSize has placed it; SetSize takes left, width, top, height in that
        ' order, not left, top, width, height.
        frmExp.Show()

        Exit Sub

OnErrorExit:
        MsgBox(szMsg, MsgBoxStyle.Critical, "Show Experiment Screen")
    End Sub

    ''' <summary>
    ''' Builds the full factorial item list for type 0. Returns 0 on success or a non-zero value
    ''' after showing an error message.
    ''' </summary>
    Public Function OnCreateItemList() As Integer
        Dim szMsg As String = "" ' error message string
        Dim i As Integer
        Dim j, k, l, m As Integer

        With FWintern.ItemList
            Select Case glExpType
                Case 0 ' pitch discrimination
                    ' Each missing list appends its own line, so one message box reports all
                    ' missing variables at once.
                    If IsNothing(Config.gNPulses) Then szMsg = szMsg & "Settings/Variables: No # Pulses specified." & vbCrLf
                    If IsNothing(Config.gNRampedPulses) Then szMsg = szMsg & "Settings/Variables: No # Ramped Pulses specified." & vbCrLf
                    If IsNothing(Config.gRateDiff) Then szMsg = szMsg & "Settings/Variables: No Rate Difference specified." & vbCrLf
                    If IsNothing(Config.gOrder) Then szMsg = szMsg & "Settings/Variables: No Order specified." & vbCrLf

                    ' tries to compute the number of items and exit if an error is detected --> otherwise the programme crashes here
                    If Len(szMsg) Then GoTo OnErrorExit


                    ' Clear runs before the count is added, so the list starts empty and ends with
                    ' exactly the product below.
                    .Clear()

                    i = 0

                    ' The product of the four list lengths, e.g. four pulse counts, one ramp
                    ' count, two rate differences and two orders give 4 * 1 * 2 * 2 = 16 items.
                    .ItemCount += (UBound(Config.gNPulses) + 1) _
                                 * (UBound(Config.gNRampedPulses) + 1) _
                                 * (UBound(Config.gRateDiff) + 1) _
                                 * (UBound(Config.gOrder) + 1)

                    ' Order varies fastest: in the example above, items 1 and 2 differ only in
                    ' Order, and the rate difference changes every two items.
                    For j = 0 To UBound(Config.gNPulses)
                        For k = 0 To UBound(Config.gNRampedPulses)
                            For l = 0 To UBound(Config.gRateDiff)
                                For m = 0 To UBound(Config.gOrder)
                                    ' i counts across all combinations from 0, so it ends equal to
                                    ' the item count, and Index shows i + 1.
                                    .Item(i, "Index") = Proc.TStr(i + 1)
                                    .Item(i, "# Pulses") = Config.gNPulses(j).ToString
                                    .Item(i, "# Ramped Pulses") = Config.gNRampedPulses(k).ToString
                                    .Item(i, "Rate Difference") = Config.gRateDiff(l).ToString
                                    .Item(i, "Order") = Config.gOrder(m).ToString
                                    i += 1
                                Next


                            Next
                        Next
                    Next
            End Select


            ' Reached for every experiment type; types other than 0 leave the list as it was and
            ' still return 0.
            .SetOptimalColWidth()
            OnCreateItemList = 0
        End With

        Exit Function

OnErrorExit:
        ' The missing-list path arrives with l still 0 and a non-empty message, so the function
        ' returns 1 and the result is non-zero on that error.
        If Len(szMsg) = 0 Then szMsg = Str(l)
        MsgBox(szMsg, MsgBoxStyle.Critical, "Create Item List")

        If l = 0 Then l = 1

        OnCreateItemList = l
    End Function

    ''' <summary>
    ''' Plays row lRow as reference first, then target, whatever its Order column says. Returns ""
    ''' on success or cancellation and a prefixed message on failure.
    ''' </summary>
    Public Function OnStimulateSelected(ByVal lRow As Integer, ByVal lTO As Integer, ByVal szLeft As String, ByVal szRight As String) As String
        ' szLeft and szRight are list delimited by a semicolon ";"!!!

        Dim szMsg As String ' error message string
        Dim lOffset As Double
        Dim dPhDurMax As Double
        Dim dFlushTime As Double

        Dim szLRef As String = ""
        Dim szRRef As String = ""

        Dim szLTar As String = ""
        Dim szRTar As String = ""

        Dim lDummy As Long

        Dim i As Integer

        szMsg = ""
        szLRef = ""
        szRRef = ""
        szLTar = ""
        szRTar = ""


        ' The larger phase duration of the two selected electrodes, each scaled by its fitting's
        ' TimeBase, and the smaller of the two side offsets feed the flush time; glElectrodeL and
        ' glElectrodeR are 1-based here.
        With FWintern.ItemList

            ' Max Phase Duration
            dPhDurMax = Math.Max(FWintern.F4FL(glElectrodeL - 1).lPhDur * FWintern.F4FL.TimeBase, FWintern.F4FR(glElectrodeR - 1).lPhDur * FWintern.F4FR.TimeBase)

            ' Compute the Offset between Left and Right Stimulation
            lOffset = Math.Min(glOffsetL, glOffsetR)

            ' Compute the amount of time to wait before the next Experiment to avoid temporal mixing
            ' flush time is defined by the rule of thumb: 3 x (length of Train+pause between trains+time between Left and right stimulation)
            If lOffset < (2.0# * dPhDurMax) Then
                ' Adds the repetition block to twice the larger phase duration or the offset,
                ' whichever is larger, divided by 1000. Example: gStimRep 0, gRepPeriod 200, phase
                ' duration 50, offset 0 gives 0 < 100, so 200 + 100 / 1000 = 200.1.
                dFlushTime = ((gStimRep + 1) * gRepPeriod) + ((2 * dPhDurMax) / 1000)
            Else
                dFlushTime = ((gStimRep + 1) * gRepPeriod) + (lOffset / 1000)
            End If

            ' Create stimulation sequence
            szMsg = Create.CreateStimSequence(lRow, szLRef, szRRef, szLTar, szRTar)

            ' CreateStimSequence fills the four file names by reference; any message aborts before
            ' anything is loaded.
            If Len(szMsg) Then GoTo OnErrorExit


            ' 1st the reference stimulus, 2nd the target stimulus
            FWintern.WaitHP(lDummy, 0)
            ' Pass 0 loads the reference pair and pass 1 the target pair. Each pass runs load,
            ' pre-stimulus break, pre-visual wait, start, wait for ready, post-visual wait.
            For i = 0 To 1

                ' is it the reference or the target?
                If i = 1 Then
                    szMsg = Output.LoadStimulationFile(szLTar, szRTar, 0, 0)
                    frmMain.SetStatus("LTar: " & szLTar)
                    frmMain.SetStatus("RTar: " & szRTar)
                Else
                    szMsg = Output.LoadStimulationFile(szLRef, szRRef, 0, 0)
                    frmMain.SetStatus("LRef: " & szLRef)
                    frmMain.SetStatus("RRef: " & szRRef)
                End If


                If Len(szMsg) Then GoTo OnErrorExit '--------------------------------------------------------------------------


                '## Produces a stimulation break to get a stimulation pause
                If FWintern.WaitHP(lDummy, glPreStimBreak) Then GoTo OnCancel '------------------------------------------------
                ' Both outputs are set to status 2 after the pre-stimulus break and back to 0
                ' after the post-stimulus wait.
                frmMain.SetOutputStatus(0, 2)
                frmMain.SetOutputStatus(1, 2)


                If FWintern.WaitHP(lDummy, glPreStimVisu) Then GoTo OnCancel '---------------------------------------------------


                ' gblnCancel is checked right before starting and again after completion; a WaitHP
                ' that returns True also leads to OnCancel.
                If FWintern.gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo OnCancel '--------------------------------------------------------------------------------------------
                End If

                szMsg = Output.StartStimulation()

                If Len(szMsg) Then GoTo OnErrorExit '--------------------------------------------------------------------------


                frmMain.SetStatus("Stimulation in process - Please wait...")
                ' Timeout is 500 plus three times the flush time, rounded by CInt; the flush time
                ' 200.1 from the example gives 500 + 600 = 1100.
                szMsg = Output.WaitForReady(500 + CInt(3 * dFlushTime), 0)

                If Len(szMsg) Then GoTo OnErrorExit '--------------------------------------------------------------------------


                If FWintern.gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo OnCancel '--------------------------------------------------------------------------------------------
                End If

                '& holds stimulation, that will not produce confusion about auditory stream integration
                If FWintern.WaitHP(lDummy, glPostStimVisu) Then GoTo OnCancel '---------------------------------------------------


                '## Produces a stimulation break to get a stimulation pause
                frmMain.SetOutputStatus(0, 0)
                frmMain.SetOutputStatus(1, 0)
                ' The inter-stimulus break follows only the first interval, so no break trails the
                ' target.
                If i = 0 Then
                    If FWintern.WaitHP(lDummy, glInterStimBreak) Then GoTo OnCancel '----------------------------------------------
                End If

            Next


        End With


' Normal completion falls through to this label, so success and cancellation both return an empty
' string.
OnCancel:
        OnStimulateSelected = ""
        Exit Function

OnErrorExit:
        OnStimulateSelected = "Stimulate Selected Item: " & szMsg
    End Function

    ''' <summary>
    ''' Sets ItemIndex to each row in turn and creates its stimulus sequence, stopping at the first
    ''' error or cancellation.
    ''' </summary>
    Public Sub OnCreateAllStimuli()
        Dim i As Integer
        Dim szMsg As String = ""

        Dim szLRef As String = ""
        Dim szRRef As String = ""
        Dim szLTar As String = ""
        Dim szRTar As String = ""


        With FWintern.ItemList

            For i = 0 To .ItemCount - 1

                .ItemIndex = i

                szMsg = Create.CreateStimSequence(i, szLRef, szRRef, szLTar, szRTar)

                If Len(szMsg) > 0 Then GoTo OnErrorExit

                ' DoEvents lets the UI process input, and this is how gblnCancel can become set
                ' while the loop runs.
                System.Windows.Forms.Application.DoEvents()

                If FWintern.gblnCancel Then
                    szMsg = "Creating canceled"
                    GoTo OnErrorExit
                End If

                ' Percentage of rows done: with 16 items, finishing row 3 sets 4 / 16 * 100 = 25.
                frmMain.SetProgressbar(CSng(i + 1) / CSng(.ItemCount) * 100)
            Next


            frmMain.SetStatus("All stimuli created.")

        End With

        Exit Sub

OnErrorExit:
        ' Cancellation reports through the same critical message box as errors, using the text set
        ' in the loop.
        MsgBox(szMsg, MsgBoxStyle.Critical, "Create All Stimuli")
    End Sub

    ''' <summary>
    ''' Calls OnStimulateSelected on each row in turn, stopping at the first non-empty message or
    ''' when gblnCancel is set between rows.
    ''' </summary>
    Public Sub OnStimulateAll()

        Dim i As Integer
        Dim lOrderRandom As Integer
        Dim szMsg As String = ""
        Dim szLeft As String = ""
        Dim szRight As String = ""


        With FWintern.ItemList

            For i = 0 To .ItemCount - 1

                .ItemIndex = i

                ' A cancel inside OnStimulateSelected returns "", so the loop reaches the
                ' gblnCancel check below, which ends it with "Stimulation canceled".
                szMsg = OnStimulateSelected(i, lOrderRandom, szLeft, szRight)

                If Len(szMsg) > 0 Then GoTo OnErrorExit

                System.Windows.Forms.Application.DoEvents()

                If FWintern.gblnCancel Then
                    szMsg = "Stimulation canceled"
                    GoTo OnErrorExit
                End If

                frmMain.SetProgressbar(CSng(i + 1) / CSng(.ItemCount) * 100)
            Next


            frmMain.SetStatus("All items stimulated.")

        End With

        Exit Sub

OnErrorExit:
        MsgBox(szMsg, MsgBoxStyle.Critical, "Stimulate All")
    End Sub


    ''' <summary>
    ''' Runs the subject session from FWintern.ItemList.ItemIndex until NextItem reports the end or
    ''' the session is canceled. Returns "" when finished, "Experiment Canceled" on cancel, or an
    ''' error text after marking the current item FinishedError.
    ''' </summary>
    Public Function OnStartExperiment(ByVal lRow As Integer) As String


        Dim szMsg As String = "" ' error message string

        Dim lDummy As Long

        Dim i As Integer
        Dim lResponse As Integer

        Dim lOrderPulses As Integer
        Dim dPhDurMax As Double
        Dim lOffset As Double
        Dim dFlushTime As Double


        Dim szLRef As String = ""
        Dim szRRef As String = ""

        Dim szLTar As String = ""
        Dim szRTar As String = ""

        ' The first START press in a session is accepted without the mode check; every later press
        ' must first pass HUI.IsModeEnabled.
        Dim reallyDoIt As Boolean = False

        Dim ErrStr As String


        With FWintern.ItemList


            '## Activates the progress bar
            frmMain.SetProgressbar(0)

            frmExp.SetProgress(0, "")
            frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Empty)
            ' Screen setup order: progress reset, request text, blank screen, responses disabled,
            ' then the start screen before the first item.
            frmExp.ShowBlankScreen(gblnExpOnTop)

            frmExp.DisableResponse()

            frmExp.ShowStartScreen()


            frmMain.SetStatus("Experiment started.")


            While True

                If FWintern.gblnCancel Then Exit While


                ' Fresh or Processing items get their results cleared; items in other states keep
                ' their old values until the new response overwrites them.
                If .ItemStatus(.ItemIndex, "") = clsItemList.Status.Fresh Or .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing Then

                    ' initialize the results
                    .Item(.ItemIndex, "Response") = ""
                    .Item(.ItemIndex, "Correct") = ""

                End If


                '----------------------------------------------------------------------------------------------------------------------------------------------------------
                .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

                frmMain.SetStatus("Waiting for subject...")

                ' This loop waits for the start press. It ends on RP_BT_PRESSED, RP_BT_PREGATED,
                ' Previous or cancel.
                Do
                    ' Responses are enabled only while waiting and disabled right after, so
                    ' presses during stimulation are not read.
                    frmExp.EnableResponse(False)

                    lResponse = -1

                    Do
                        System.Windows.Forms.Application.DoEvents()

                        ' GetResponse updates lResponse by reference; it stays -1 until a response
                        ' arrives.
                        frmExp.GetResponse(lResponse, Date.MinValue)

                    Loop Until lResponse = HWKeyboard.RhConstants.RP_BT_PRESSED Or _
                        lResponse = HWKeyboard.RhConstants.RP_BT_PREGATED Or _
                        lResponse = frmExp.RESP_PREV Or _
                         FWintern.gblnCancel
                    frmExp.DisableResponse()

                    If FWintern.gblnCancel Then
                        GoTo OnCancel
                    End If
                    If lResponse = KB_BT_ABORT Then
                        GoTo OnCancel
                    End If

                    ' When the mode check reports an error, an error sound plays and the start
                    ' screen asks to turn off gamepad mode; the outer Do then waits for another
                    ' press.
                    If reallyDoIt Then
                        Dim resIsNotOK As Integer = HUI.IsModeEnabled(ErrStr)
                        If resIsNotOK <> HwConstants.RPTdt.RCX_RESULT_NO_ERR Then
                            FWintern.PlayWaveOnError()
                            frmExp.ShowStartScreen("Gamepad MODE bitte deaktivieren!" & vbCrLf & "Danach bitte erneut auf Start drücken!")
                        Else
                            Exit Do
                        End If
                    Else
                        reallyDoIt = True
                        Exit Do
                    End If

                Loop

                ' target stimulus 1st or 2nd
                lOrderPulses = Val(.Item(.ItemIndex, "Order"))
                ' lOrderPulses, read with Val from the Order column, decides the interval of the
                ' target; the flush time below follows the same rule as in OnStimulateSelected,
                ' recomputed each trial.
                dPhDurMax = Math.Max(FWintern.F4FL(glElectrodeL - 1).lPhDur * FWintern.F4FL.TimeBase, FWintern.F4FR(glElectrodeR - 1).lPhDur * FWintern.F4FR.TimeBase)

                ' Computes the amount of time to wait before the next Experiment to avoid temporal mixing
                ' Flush time is defined by the next rule of thumb: 3 x (length of Train+pause between trains+time between Left and right stimulation)
                lOffset = Math.Min(glOffsetL, glOffsetR)

                If lOffset < 2.0# * dPhDurMax Then
                    dFlushTime = ((gStimRep + 1) * gRepPeriod) + ((2 * dPhDurMax) / 1000)
                Else
                    dFlushTime = ((gStimRep + 1) * gRepPeriod) + (lOffset / 1000)
                End If

                ' Stimulus files are created for each trial just before its playback.
                szMsg = Create.CreateStimSequence(.ItemIndex, szLRef, szRRef, szLTar, szRTar)
                If Len(szMsg) Then GoTo OnError


                ' play the reference stimulus and then the target stimulus
                frmExp.ShowStimScreen(HWKeyboard.RhConstants.RP_BT_PRESSED, 0)
                FWintern.WaitHP(lDummy, 0)

                For i = 0 To 1


                    ' The target plays when i equals Order, so Order 1 gives reference then
                    ' target, as in OnStimulateSelected, and Order 0 reverses it.
                    If lOrderPulses = i Then
                        szMsg = Output.LoadStimulationFile(szLTar, szRTar, 0, 0)
                        frmMain.SetStatus("LTar: " & szLTar)
                        frmMain.SetStatus("RTar: " & szRTar)
                    Else
                        szMsg = Output.LoadStimulationFile(szLRef, szRRef, 0, 0)
                        frmMain.SetStatus("LRef: " & szLRef)
                        frmMain.SetStatus("RRef: " & szRRef)
                    End If
                    If Len(szMsg) Then GoTo OnError

                    '## Produces a stimulation break to get a stimulation pause
                    If FWintern.WaitHP(lDummy, glPreStimBreak) Then GoTo OnCancel


                    '& hold stimulation, that will not produce confusion about auditory stream integration 
                    frmExp.ShowStimScreen(i, 0)
                    frmMain.SetOutputStatus(0, 2)
                    frmMain.SetOutputStatus(1, 2)


                    If FWintern.WaitHP(lDummy, glPreStimVisu) Then GoTo OnCancel


                    frmMain.SetStatus("Starting stimulation " & TStr(i + 1))
                    szMsg = Output.StartStimulation()

                    If Len(szMsg) Then GoTo OnError

                    ' Same timeout rule as OnStimulateSelected: 500 plus three times the flush
                    ' time.
                    szMsg = Output.WaitForReady(500 + CInt(3 * dFlushTime), 0)
                    If Len(szMsg) Then GoTo OnError


                    '& holds stimulation, that will not produce confusion about auditory stream integration 
                    If FWintern.WaitHP(lDummy, glPostStimVisu) Then GoTo OnCancel


                    '## Produces a stimulation break to get a stimulation pause
                    frmExp.ShowStimScreen(HWKeyboard.RhConstants.RP_BT_PRESSED, 0)
                    ' Inserts the break only between the two intervals.
                    If i = 0 Then
                        If FWintern.WaitHP(lDummy, glInterStimBreak) Then GoTo OnCancel
                    End If

                    ' wiedergabe der Trains

                    '---------------------------------------------------------------------------------
                Next

                '----------------------------------------------------------------------------------------------------------------------------------------------------------
                '----------------------------------------------------------------------------------------------------------------------------------------------------------
                frmMain.SetStatus("Waiting for subject response...")
                ' Only values from 0 to glExpAFC - 1 end the wait normally, so with two
                ' alternatives only 0 or 1 is stored; abort or cancel leaves the item in
                ' Processing.
                frmExp.EnableResponse(False)
                lResponse = -1
                Do
                    System.Windows.Forms.Application.DoEvents()

                    frmExp.GetResponse(lResponse, Date.MinValue)

                Loop Until ((lResponse >= 0) And lResponse < glExpAFC(glExpType)) Or _
                    lResponse = KB_BT_ABORT Or _
                    FWintern.gblnCancel
                frmExp.DisableResponse()

                If FWintern.gblnCancel Then GoTo OnCancel
                If lResponse = KB_BT_ABORT Then GoTo OnCancel

                'Store the result
                .Item(.ItemIndex, "Response") = TStr(lResponse)

                ' A response equal to Order is correct, e.g. Order 1 puts the target second, so
                ' answer 1 stores "1" and shows the green text.
                If lOrderPulses = lResponse Then
                    .Item(.ItemIndex, "Correct") = "1"
                    frmExp.ShowNextScreen("Richtig", Color.DarkGreen)
                Else
                    .Item(.ItemIndex, "Correct") = "0"
                    frmExp.ShowNextScreen("Nicht Richtig", Color.Red)
                End If

                ' The item becomes FinishedOK only after Response and Correct are both stored.
                .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK


                ' NextItem(-1) advances ItemIndex; True means there is no further item and ends
                ' the session.
                If .NextItem(-1) Then Exit While
            End While


            frmMain.SetStatus("Experiment finished.")

        End With


        OnStartExperiment = ""
        Exit Function

OnCancel:
        OnStartExperiment = "Experiment Canceled"
        Exit Function

OnError:
        ' Only errors mark the item FinishedError; cancellations leave it in Processing.
        FWintern.ItemList.ItemStatus(FWintern.ItemList.ItemIndex, "") = clsItemList.Status.FinishedError
        OnStartExperiment = "Experiment Error: " & szMsg
    End Function

    Public Sub OnSnapshot()

    End Sub

    ''' <summary>
    ''' Checks both fitting files and electrode choices before marking both sides connected; on any
    ''' failure a message box lists the problems and no flag is changed.
    ''' </summary>
    Public Sub OnConnect()
        ' The pulse rate implied by each fitting file, 1000000 divided by PulsePeriod times
        ' TimeBase and rounded, must equal Config.gPulseRate; a product of 2500 gives 400.
        Dim szMsg As String = "" ' error message string

        ' check fitting file compatibility
        If Math.Round(1000000 / (FWintern.F4FL.PulsePeriod * FWintern.F4FL.TimeBase)) <> Config.gPulseRate Then _
           szMsg = szMsg & "Left ear: Fitting file does not match the Reference Pulse Rate (Settings/Fitting Left)." & vbCrLf
        If Math.Round(1000000 / (FWintern.F4FR.PulsePeriod * FWintern.F4FR.TimeBase)) <> Config.gPulseRate Then _
           szMsg = szMsg & "Right ear: Fitting file does not match the Reference Pulse Rate (Settings/Fitting Right)." & vbCrLf
        ' Each group of checks stops here if it failed, so the channel-used check runs only with
        ' non-zero electrodes and glElectrodeL - 1 cannot be -1 there.
        If Len(szMsg) > 0 Then GoTo OnErrorExit


        ' electrode selection
        If glElectrodeL = 0 Then szMsg = szMsg & "Left ear: No electrode selected (Settings/Signal)." & vbCrLf
        If glElectrodeR = 0 Then szMsg = szMsg & "Right ear: No electrode selected (Settings/Signal)." & vbCrLf
        If Len(szMsg) > 0 Then GoTo OnErrorExit


        ' electrode active or not
        If Not FWintern.F4FL(glElectrodeL - 1).blnChUsed Then szMsg = szMsg & "Left ear: Electrode deactivated in fitting file (Settings/Fitting Left)." & vbCrLf
        If Not FWintern.F4FR(glElectrodeR - 1).blnChUsed Then szMsg = szMsg & "Right ear: Electrode deactivated in fitting file (Settings/Fitting Right)." & vbCrLf
        If Len(szMsg) > 0 Then GoTo OnErrorExit


        ' Connecting switches entries 0, 2 and 3 to constant, permanent flags; OnDisconnect
        ' restores the OnLoad flags.
        gconstExp(0).Flags = vfConstant Or vfPermanent Or vfUserV11 Or vfInOptimizeExp

        gconstExp(2).Flags = vfConstant Or vfPermanent Or vfUserV11 Or vfInOptimizeExp
        gconstExp(3).Flags = vfConstant Or vfPermanent Or vfUserV11 Or vfInOptimizeExp
        FWintern.gblnConnectLeft = True
        FWintern.gblnConnectRight = True


        ' The settings form refreshes its constants only when it is open.
        If FWintern.gblnSettingsForm Then frmSettings.UpdateConstants()

        Exit Sub

OnErrorExit:
        MsgBox(szMsg, MsgBoxStyle.Information, "Connect")
    End Sub

    Public Sub OnDisconnect()

        ' Restores the same flag combination as OnLoad, undoing OnConnect, and clears both connect
        ' flags.
        gconstExp(0).Flags = vfUserV10 Or vfInOptimizeExp Or vfNonZero

        gconstExp(2).Flags = vfUserV10 Or vfInOptimizeExp Or vfNonZero
        gconstExp(3).Flags = vfUserV10 Or vfInOptimizeExp Or vfNonZero
        FWintern.gblnConnectLeft = False
        FWintern.gblnConnectRight = False


        If FWintern.gblnSettingsForm Then frmSettings.UpdateConstants()

    End Sub

    Public Sub OnOutputResponse(ByVal szCmd As String, ByVal varArgs() As Object)

    End Sub

End Module
