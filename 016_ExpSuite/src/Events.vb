' Runs the hooks the framework calls for a hearing-level experiment with five types:
' three-interval forced choice with sine tones or wav files, manual level adjustment with sine
' tones or wav files, and manual adjustment with a left and a right wav file. OnLoad fills the
' per-type tables, item-list columns, constants and variables. OnCreateItemList turns the
' configured frequency or file lists into rows. OnStartExperiment then walks the rows through
' ItemList.NextItem: it generates or copies stimulus files into WorkDir, sets each channel's
' volume through Output.Send, and records levels, answers and turnarounds as space-separated
' strings in the row's columns. OnStimulateSelected and OnStimulateAll play rows once without
' collecting answers, every entry point runs CheckParameters first, and sine levels go through
' GetDBFS, which converts dB HL to dB FS using the Signal Tab tables gfreqParL and gfreqParR.
Imports System.IO
Imports System.Math

Imports ExpSuite.Proc
Imports ExpSuite.FWintern
Imports O = ExpSuite.Output


''' <summary>
''' The module declares no fields of its own; all shared state lives in globals such as ItemList,
''' Config, INISettings, frmExp and gblnCancel, and the long-running loops re-read gblnCancel after
''' Application.DoEvents so that UI actions processed there can stop them.
''' </summary>
Module Events


#Region "Experiment Events"


    ''' <summary>
    ''' Fills the per-type tables that OnExpShow and the experiment loops index by experiment type 0
    ''' to 4, defines the item-list columns and the constants and variables shown in Settings, seeds
    ''' default signal entries, names the result-box entries and hands settings events to
    ''' EventsSettings.
    ''' </summary>
    Public Sub OnLoad()
        ' The array index is the experiment type number that the rest of the module tests as
        ' INISettings.glExpType: 0 and 2 use sine tones, 1 and 3 a single wav file per row, and 4
        ' a left and a right wav file per row.
        gszExpTypeNames(0) = "Alternative Forced Choice (Sine)"
        gszExpTypeNames(1) = "Alternative Forced Choice (WAV-Files)"
        gszExpTypeNames(2) = "Manual Procedure (Sine)"
        gszExpTypeNames(3) = "Manual Procedure (WAV-Files)"
        gszExpTypeNames(4) = "Manual Procedure (WAV-Files) Left + Right"

        '============================================================================================
        '============================================================================================
        '============================================================================================

        glExpAFC(0) = 3
        ' glExpAFC sets how many response positions and keys OnExpShow allocates. The
        ' forced-choice types use 3, matching the three intervals OnStartExperiment plays, and the
        ' manual types use 4, one each for quieter, louder, play and finish.
        glExpIFC(0) = 3
        glExpMode(0) = 3
        ' OnStartExperiment shows this text on the subject form, and OnExpShow shows it as well,
        ' both looking it up by INISettings.glExpType.
        gszExpRequestText(0) = "Wo war der Ton?"
        ' OnExpShow splits the names at ';' to label the responses, so the forced-choice types get
        ' three labels for intervals one to three.
        gszExpResponseNames(0) = "Eins;Zwei;Drei"

        ' Type 1 repeats the forced-choice settings of type 0, since the two differ only in using
        ' wav files instead of generated sine tones.
        glExpAFC(1) = 3
        glExpIFC(1) = 3
        glExpMode(1) = 3
        gszExpRequestText(1) = "Wo war der Ton?"
        gszExpResponseNames(1) = "Eins;Zwei;Drei"

        ' The manual types use four response positions with glExpIFC set to 1. They keep the three
        ' response names of the forced-choice types, so the fourth position gets no name from this
        ' table.
        glExpAFC(2) = 4
        glExpIFC(2) = 1
        glExpMode(2) = 3
        ' The key hints follow the key order OnExpShow binds for the manual types: response 0 is
        ' Down (quieter), 1 is Up (louder), 2 is Space (play) and 3 is Enter (finish the item).
        gszExpRequestText(2) = "Down: Quieter  //  Up: Louder" & vbNewLine & "Space: Stimulate  //  Enter: Next"
        gszExpResponseNames(2) = "Eins;Zwei;Drei"

        glExpAFC(3) = 4
        glExpIFC(3) = 1
        glExpMode(3) = 3
        gszExpRequestText(3) = "Down: Quieter  //  Up: Louder" & vbNewLine & "Space: Stimulate  //  Enter: Next"
        gszExpResponseNames(3) = "Eins;Zwei;Drei"

        ' Type 4 shares the manual settings; it differs only in the item list and in playing a
        ' separate file on each side.
        glExpAFC(4) = 4
        glExpIFC(4) = 1
        glExpMode(4) = 3
        gszExpRequestText(4) = "Down: Quieter  //  Up: Louder" & vbNewLine & "Space: Stimulate  //  Enter: Next"
        gszExpResponseNames(4) = "Eins;Zwei;Drei"


        '============================================================================================
        '============================================================================================

        DataDirectory.AddDir("WAV Files (only for wav file stimulation)", "D:\Temp\")

        '====================================


        '----------------------------------------------------------------------------------------------------------
        '   Item list - definition of each column
        '   - 1. ADD COLUMNS first; 2. THEN use SETOPTIMALCOLWIDTH !!!
        '----------------------------------------------------------------------------------------------------------
        With ItemList
            .Reset()
            ' Index is written by OnCreateItemList as a 1-based running number over all rows, so
            ' it stays unique when both ears' frequencies are listed.
            .AddCol("Index", clsItemList.ItemListFlags.ifInteger, "", 0, 0)
            .AddCol("Frequency", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
            ' The Channel column holds 0 for left, 1 for right or 2 for both. Every stimulation
            ' path reads it and rejects any other value with the 'No (valid) channel' message.
            .AddCol("Channel", 1536 Or clsItemList.ItemListFlags.ifList Or clsItemList.ItemListFlags.ifInteger, "", 0, 2)
            ' OnCreateItemList fills Start [dB HL] from the Signal Tab amplitude of that frequency
            ' plus the global level offset. It is the first level of each adaptive track and the
            ' starting Amp of each manual item.
            .AddCol("Start [dB HL]", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
            ' In the forced-choice sine type, Amp grows into a space-separated list with one level
            ' per trial. While a trial is pending it holds one more entry than Responses, and
            ' after the answer the two counts are equal.
            .AddCol("Amp [dB HL]", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifExtra Or clsItemList.ItemListFlags.ifList, "", 0, 0)
            ' Thr and Std are filled by Result.CalcThrStdForItem once an item has recorded enough
            ' turnarounds. They are cleared when an item starts fresh or fails the level check.
            .AddCol("Thr", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
            .AddCol("Std", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
            ' Turnarounds is a space-separated list of the levels at which the track reversed. Its
            ' length sets the current step size and ends the item when it reaches the Turnarounds
            ' constant.
            .AddCol("Turnarounds", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifExtra Or clsItemList.ItemListFlags.ifList, "", 0, 0)
            .AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0, 0)   'Additional description.
            ' The forced-choice code appends 1 for a correct interval and 0 for a wrong one,
            ' separated by spaces. The run of trailing 1s decides when the level goes down.
            .AddCol("Responses", clsItemList.ItemListFlags.ifInteger, "", 0, 0)    'Listening Responses (0, 1, 2).
            ' STATUS mirrors ItemStatus as text: -1 for a fresh row, 0 while it is running, 1 when
            ' finished normally and 2 when it ended with a level error.
            .AddCol("Status", clsItemList.ItemListFlags.ifInteger, "", 0, 0)
        End With


        ' ======================================
        ' === Constants specific to this Exp ===

        ReDim gconstExp(13)

        ' Entries are filled by index, so the order of the 14 constants (ReDim 13 gives indices 0
        ' to 13) is the order they appear in Settings.
        Dim i As Integer = 0

        ' OnStimulateSelected computes its wav timeouts from INISettings.gconstExp(0).varValue
        ' plus 200 ms, which relies on the stimulus duration staying at index 0.
        gconstExp(i).szName = "Stimulus Duration"
        gconstExp(i).szDescription = "Sets the duration of the stimulus." & _
                                     "The STATIONARY stimulus duration can be calculated: stimulus duration - 2x ramp duration."
        gconstExp(i).szUnit = "ms"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfLimited Or VariableFlags.vfList
        gconstExp(i).dMin = 1
        ' With the defaults of 260 ms duration and 30 ms ramps, the stationary part is 260 − 2·30
        ' = 200 ms. CheckParameters rejects durations shorter than twice the ramp for the sine
        ' types.
        gconstExp(i).varDefault = "260"

        i = 1
        gconstExp(i).szName = "Ramp Duration"
        gconstExp(i).szDescription = "Sets the duration of the onset and offset ramps."
        gconstExp(i).szUnit = "ms"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfLimited Or VariableFlags.vfList
        gconstExp(i).dMin = 0
        ' For the sine types, CheckParameters requires the stimulus duration to be at least twice
        ' this value. With a 260 ms stimulus that allows ramps up to 130 ms.
        gconstExp(i).varDefault = "30"

        i = 2
        ' For the sine types this offset is added to each row's Signal Tab amplitude to give Start
        ' [dB HL]. For the wav types OnCreateItemList uses it directly as Start [dB FS], and
        ' CheckParameters then limits it to −130…0, narrower than the ±100 limits set here.
        gconstExp(i).szName = "Global Level Offset"
        gconstExp(i).szDescription = "Sets an offset for all presented stimuli. (re 0 dB HL)"
        gconstExp(i).szUnit = "dB"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfExtra Or VariableFlags.vfLimited
        gconstExp(i).dMax = 100
        gconstExp(i).dMin = -100
        gconstExp(i).varDefault = "10"

        i = 3
        ' An adaptive item finishes as soon as this many turnarounds have been recorded in its
        ' Turnarounds column.
        gconstExp(i).szName = "Turnarounds"
        gconstExp(i).szDescription = "Sets the number of Turnarounds for every item."
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfExtra Or VariableFlags.vfList
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "8"

        i = 4
        ' CheckParameters requires this value to be at least 1 and no larger than Turnarounds.
        ' OnStartExperiment asks for confirmation when it is odd.
        gconstExp(i).szName = "Turnarounds for Calculation"
        gconstExp(i).szDescription = "Sets the number of Turnarounds used for threshold calculation. It is recommended to use an even number!"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfExtra Or VariableFlags.vfList
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "6"

        i = 5
        ' In the adaptive procedure the step is Initial × Factor^n, where n is the number of
        ' turnarounds so far, and it never drops below Min. Step Size. In the manual types every
        ' Up or Down key changes Amp by this value unchanged.
        gconstExp(i).szName = "Initial Step Size"
        gconstExp(i).szDescription = "Step size for adaptive procedure. (Initial value, will be decreased with Factor at every Turnaround.)"
        gconstExp(i).szUnit = "dB"
        gconstExp(i).Flags = VariableFlags.vfNumeric
        gconstExp(i).varDefault = "20"
        ' Example with the defaults 20, 0.7 and 2: the steps are 20, 14, 9.8, 6.86, 4.8, 3.36 and
        ' 2.35 for n = 0 to 6, then 2 from n = 7 onward.
        gconstExp(i).dMin = 1

        i = 6
        gconstExp(i).szName = "Min. Step Size"
        gconstExp(i).szDescription = "Minimal Step size for adaptive procedure. (Initial value will be decreased with Factor until it reaches Min. Step Size Value.)"
        gconstExp(i).szUnit = "dB"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfLimited Or VariableFlags.vfList
        gconstExp(i).varDefault = "2"
        gconstExp(i).dMin = 1

        i = 7
        ' With Factor 0 the formula gives 0 for any n ≥ 1, which the Min. Step Size floor then
        ' raises. The first step still uses the initial size, because the formula is only applied
        ' once a turnaround exists.
        gconstExp(i).szName = "Factor to decrease Step Size"
        gconstExp(i).szDescription = "Initial value will be decreased with that Factor at every Turnaround. If value is '0' Step Size will jump to Min. Value after first " & _
                                     "Turnaround. If value is '1' Step Size will not deviate from Initial Step Size."
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfExtra Or VariableFlags.vfLimited
        gconstExp(i).varDefault = "0.7"
        gconstExp(i).dMin = 0
        gconstExp(i).dMax = 1

        i = 8
        ' When a sine target level in dB FS lies below −(this value), the experiment plays a copy
        ' of the tone attenuated by this many dB and adds the same amount back to the channel
        ' volume.
        gconstExp(i).szName = "Level Splitter"
        gconstExp(i).szDescription = "Level range can be seperated into two parts to " & _
                                     "increase dynamic. Another WAV-file will be " & _
                                     "created with a xx dB attenuation. Set value to " & _
                                     "'0' to create just one file."
        gconstExp(i).szUnit = "dB"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfExtra Or VariableFlags.vfLimited
        gconstExp(i).dMin = 0
        gconstExp(i).dMax = 130
        ' Example with 50: a target of −70 dB FS plays the attenuated file at −20, which is sent
        ' as volume 80. A target of −30 plays the normal file, sent as 70.
        gconstExp(i).varDefault = "50"

        i = 9
        gconstExp(i).szName = "Name"
        gconstExp(i).szDescription = "Enter subject's name(s). Will be used for " & _
                                     "result plots. (Optional)"
        gconstExp(i).Flags = VariableFlags.vfString
        gconstExp(i).varDefault = ""

        i = 10
        gconstExp(i).szName = "Age"
        gconstExp(i).szDescription = "Enter subject's age. Will be used for " & _
                                     "result plots. (0 = unspecified)"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfLimited Or VariableFlags.vfList
        gconstExp(i).dMin = 0
        gconstExp(i).varDefault = "0"

        i = 11
        gconstExp(i).szName = "Modulation Frequency"
        gconstExp(i).szDescription = "Set zero for no frequency modulation. " & _
                                     "For freefield measurement set this value to 5."
        gconstExp(i).szUnit = "Hz"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfLimited Or VariableFlags.vfList
        gconstExp(i).dMin = 0
        gconstExp(i).varDefault = "0"

        i = 12
        gconstExp(i).szName = "Modulation Index Prop. to Carrier Freq."
        gconstExp(i).szDescription = "Modulation Index = xx % of carrier frequency. " & _
                                     "Set zero for no frequency modulation. For " & _
                                     "freefield measurement set this value to 10."
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfExtra Or VariableFlags.vfLimited
        gconstExp(i).szUnit = "%"
        gconstExp(i).dMin = 0
        gconstExp(i).dMax = 100
        gconstExp(i).varDefault = "0"

        i = 13
        ' This value is passed to ItemList.NextItem when the experiment advances. CheckParameters
        ' requires it to be at least 1 only for type 0.
        gconstExp(i).szName = "Number of Interleaved Items"
        gconstExp(i).szDescription = "1: No interleaving; enter a high value like " & _
                                     "'1e9' to interleave all items"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfList Or VariableFlags.vfInteger
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "1"


        ' ========================================
        ' === Variables specific to this Exp ===
        '
        ReDim gvarExp(1)

        ' Variables are indexed like the constants; both entries list sine frequencies in Hz that
        ' must exist in the Signal Tab.
        Dim j As Integer = 0

        ' CheckParameters compares each frequency of the left and right lists with the sBandwidth
        ' field of gfreqParL or gfreqParR and names every one it cannot find.
        gvarExp(j).szName = "Frequencies Left Ear (Ch 0)"
        gvarExp(j).szDescription = "Choose the frequencies of the sine tones that " & _
                                   "will be used for the audiological measurement. Frequencies must be defined in Signal Tab!"
        gvarExp(j).Flags = VariableFlags.vfSine Or VariableFlags.vfListMultiple Or VariableFlags.vfNumeric Or VariableFlags.vfUnitHz
        ' OnCreateItemList makes one row per listed frequency, left ear first, so the two
        ' eight-entry defaults give 16 rows.
        gvarExp(j).szDefault = "125;250;500;1000;2000;4000;8000;12500"
        gvarExp(j).szUnit = "Hz"
        gvarExp(j).dMin = 0

        j = 1
        gvarExp(j).szName = "Frequencies Right Ear (Ch 1)"
        gvarExp(j).szDescription = "Choose the frequencies of the sine tones that " & _
                                   "will be used for the audiological measurement. Frequencies must be defined in Signal Tab!"
        gvarExp(j).Flags = VariableFlags.vfSine Or VariableFlags.vfListMultiple Or VariableFlags.vfNumeric Or VariableFlags.vfUnitHz
        gvarExp(j).szDefault = "125;250;500;1000;2000;4000;8000;12500"
        gvarExp(j).szUnit = "Hz"
        gvarExp(j).dMin = 0

        Call SignalDefault(0, 10, 30, 25, 125, 0, 0, 21)
        Call SignalDefault(1, 10, 30, 25, 125, 0, 0, 21)

        '============================================================================================
        '============================================================================================
        '============================================================================================

        frmMain.SetResultList("Plot Level Values [dB HL];Show Results Table;Plot Staircase (current item);Re-Calc. THR, STD (current item);" & _
                              "Plot Level Values [dB FS]")

        ' The result box receives five ';'-separated entries. The three callbacks route settings
        ' set, load and experiment-type changes to EventsSettings, and they are registered only
        ' after all tables above are filled.
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)
    End Sub

    ''' <summary>
    ''' Prepares frmExp for experiment type lType: it initialises the form with the type's mode and
    ''' counts, labels the responses, places the response buttons and binds the keys, then shows the
    ''' form at rectPos. When Init returns an error text, that text is shown in a message box and
    ''' nothing else is configured.
    ''' </summary>
    Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)
        Dim szError As String
        Dim lPos() As Integer
        Dim i As Integer
        Dim Name As String()

        ' frmExp.Init returns an empty string on success. Any text is treated as an error, which
        ' the Len test catches.
        szError = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical)
            Exit Sub
        End If

        'Set Responses: 
        Name = Split(gszExpResponseNames(lType), ";")
        ' The names come from the ';'-separated table entry filled in OnLoad, so the form gets
        ' three labels for every type.
        frmExp.SetResponseNames(Name, Nothing, Nothing, Nothing)

        'Set Response Positions...*
        ReDim lPos(glExpAFC(lType) - 1)

        ' lPos has glExpAFC(lType) entries: three for types 0 and 1 and four for types 2 to 4. The
        ' fixed indices assigned below need at least those sizes, otherwise the assignment raises
        ' an index error.
        Select Case lType
            Case 0, 1
                lPos(0) = 0
                lPos(1) = 1
                lPos(2) = 2
                frmExp.SetResponseButtons(lPos, 6, 6)

            Case 2, 3, 4
                ' The loop stops one entry short, so in this first call the last element keeps its
                ' initial 0 while all others are −1.
                For i = 0 To UBound(lPos) - 1
                    lPos(i) = -1
                Next
                frmExp.SetResponseButtons(lPos, -1, -1)

                ' The second call places the four manual responses with the values 12 and 11 for
                ' Down and Up and 0 and 1 for Space and Enter, in response order 0 to 3.
                lPos(0) = 12
                lPos(1) = 11
                lPos(2) = 0
                lPos(3) = 1
                frmExp.SetResponseButtons(lPos, 1, 1)
        End Select

        '*Set Response Keys...
        ReDim lPos(glExpAFC(lType) - 1)

        Select Case lType
            Case 0, 1
                ' Forced choice: the Left, Down and Right keys give responses 0, 1 and 2, which
                ' OnStartExperiment compares with the random target interval H.
                lPos(0) = Keys.Left
                lPos(1) = Keys.Down
                lPos(2) = Keys.Right
                frmExp.SetResponseKeys(lPos, Keys.Up, Keys.Up)

            Case 2, 3, 4
                ' Manual: Down, Up, Space and Enter give responses 0 to 3, which OnStartExperiment
                ' handles as quieter, louder, play and finish. Enter is also passed as the two
                ' extra key arguments.
                lPos(0) = Keys.Down
                lPos(1) = Keys.Up
                lPos(2) = Keys.Space
                lPos(3) = Keys.Enter
                frmExp.SetResponseKeys(lPos, Keys.Enter, Keys.Enter)
        End Select

        ' The request text is looked up by INISettings.glExpType rather than by lType, so the text
        ' follows the configured type.
        frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), Color.Black)

        frmExp.Show()
        ' SetSize runs after Show and takes the rectangle as left, width, top and height, in that
        ' order.
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)
    End Sub

    ''' <summary>
    ''' Rebuilds the item list for INISettings.glExpType from the configured frequencies or files.
    ''' Returns 1 after a message box when CheckParameters fails, leaving the old rows in place
    ''' because Clear has not run yet, and 0 otherwise. Every new row is marked Fresh with STATUS
    ''' −1, so OnStartExperiment treats it as not yet run.
    ''' </summary>
    Public Function OnCreateItemList() As Integer
        Dim szError As String
        Dim i As Long, j As Long, lCh As Integer

        ' For the sine types, CheckParameters has already confirmed that every listed frequency
        ' exists in the Signal Tab for its side, so the index lookups below find an entry.
        szError = CheckParameters()
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical, "Create Item List")
            Return 1
        End If

        ' Randomize seeds VB's Rnd from the system timer; OnStartExperiment later uses Rnd to
        ' choose the target interval.
        Randomize()

        With ItemList
            Dim k As Integer

            .Clear()

            Select Case INISettings.glExpType
                Case 0, 2
                    ' k counts rows across both ears, so right-ear rows follow the left-ear rows.
                    ' For example, four left and three right frequencies give rows 0 to 3 on the
                    ' left and 4 to 6 on the right, with INDEX 1 to 7.
                    k = 0
                    'If defined, add frequencies for the left ear (ch 0)
                    If Not IsNothing(Config.gFreqL) Then
                        ' ItemCount is set before the rows are written. The right-ear block below
                        ' adds its count to this one instead of replacing it.
                        .ItemCount = Config.gFreqL.Length
                        For i = 0 To Config.gFreqL.Length - 1
                            .Item(k, "INDEX") = TStr(k + 1)
                            .Item(k, "FREQUENCY") = TStr(CInt(Config.gFreqL(i)))

                            'Define which channel should be generated (left, in this case)
                            .Item(k, "CHANNEL") = "0"
                            ' The lookup returns the index of the left-table entry whose
                            ' sBandwidth matches the frequency; that entry supplies the starting
                            ' amplitude.
                            lCh = GetChannelFromFrequency(CInt(Config.gFreqL(i)), 0)
                            ' Start level = the table amplitude plus the global offset, rounded to
                            ' two decimals. For example, an sAmp of 20 with the default offset of
                            ' 10 gives 30.
                            .Item(k, "START [dB HL]") = TStr(Round(INISettings.gfreqParL(lCh).sAmp + Config.gsLevelOffset, 2))

                            .ItemStatus(k, "") = clsItemList.Status.Fresh
                            .Item(k, "STATUS") = "-1"
                            k = k + 1
                        Next
                    End If

                    'If defined, add frequencies for the right ear (ch 1)
                    If Not IsNothing(Config.gFreqR) Then
                        .ItemCount = Config.gFreqR.Length + .ItemCount
                        For i = 0 To Config.gFreqR.Length - 1
                            .Item(k, "INDEX") = TStr(k + 1)
                            .Item(k, "FREQUENCY") = TStr(CInt(Config.gFreqR(i)))

                            'Define which channel should be generated (right, in this case)
                            .Item(k, "CHANNEL") = "1"
                            ' The right-ear rows take their starting amplitude from gfreqParR, so
                            ' each ear can start at a different level for the same frequency.
                            lCh = GetChannelFromFrequency(CInt(Config.gFreqR(i)), 1)
                            .Item(k, "START [dB HL]") = TStr(Round(INISettings.gfreqParR(lCh).sAmp + Config.gsLevelOffset, 2))

                            .ItemStatus(k, "") = clsItemList.Status.Fresh
                            .Item(k, "STATUS") = "-1"
                            k = k + 1
                        Next
                    End If

                Case 1, 3
                    ' One row per pair of file and channel, grouped by file: files A and B with
                    ' channels 0 and 1 give the rows A/0, A/1, B/0, B/1.
                    .ItemCount = Config.gWavFile.Length * Config.gCh.Length

                    k = 0

                    For i = 0 To Config.gWavFile.Length - 1
                        For j = 0 To Config.gCh.Length - 1
                            .Item(k, "INDEX") = TStr(k + 1)

                            'Define which file is presented on which channel
                            .Item(k, "WAV FILE") = Config.gWavFile(i)
                            ' Each channel entry is truncated to an integer with CInt before it is
                            ' stored as text.
                            .Item(k, "CHANNEL") = TStr(CInt(Config.gCh(j)))
                            ' Wav rows start at the global offset, read directly as dB FS and not
                            ' converted through any table.
                            .Item(k, "START [dB FS]") = TStr(Config.gsLevelOffset)

                            .ItemStatus(k, "") = clsItemList.Status.Fresh
                            .Item(k, "STATUS") = "-1"
                            k = k + 1
                        Next
                    Next

                Case 4
                    ' gWavFileR is indexed in step with gWavFile, so it needs at least as many
                    ' entries. CheckParameters checks that it is defined and long enough.
                    .ItemCount = Config.gWavFile.Length
                    k = 0

                    For i = 0 To Config.gWavFile.Length - 1
                        .Item(k, "INDEX") = TStr(k + 1)
                        .Item(k, "WAV FILE L") = Config.gWavFile(i)
                        .Item(k, "WAV FILE R") = Config.gWavFileR(i)
                        ' Type 4 rows carry two file columns instead of a Channel column; both
                        ' sides always play.
                        .Item(k, "START [dB FS]") = TStr(Config.gsLevelOffset)

                        .ItemStatus(k, "") = clsItemList.Status.Fresh
                        .Item(k, "STATUS") = "-1"
                        k = k + 1
                    Next
            End Select


            ' Column widths are fitted only after all rows are written.
            .SetOptimalColWidth()
        End With

        Return 0
    End Function

    ''' <summary>
    ''' Plays row lRow once at its start level without collecting a response. Returns an empty
    ''' string, or an error text prefixed with 'Stimulate Selected Item: '. For each type it makes
    ''' sure the files exist in WorkDir, sets both DAC volumes, reports the file names through
    ''' szLeft and szRight and the timeout through lTO, then loads, starts and waits for playback;
    ''' playback is stopped on both exits.
    ''' </summary>
    Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
        Dim sWin As Long
        Dim szError As String
        Dim sLevel As Double
        Dim lCh As Integer

        'Level in [dB FS]
        Dim sOffset As Double

        'Stim files names
        Dim szEmpty As String = ""
        Dim sLevel2 As Double   'PD-Level if both channels are used
        Dim szLevelSplit As String = ""  'File name of the attenuated stimulus (level splitter)


        Dim clist As clsItemList = ItemList
        ' The parameters are checked on every call, so OnStimulateAll validates them again for
        ' each row it plays.
        szError = CheckParameters()

        If Len(szError) Then GoTo Error1

        ' Only the branch for the current type runs. Every branch leaves szLeft, szRight and lTO
        ' set before the shared playback steps that follow the Select.
        Select Case INISettings.glExpType
            Case 4 'Left+Right
                Dim szWavFileL As String
                Dim szWavFileR As String

                szWavFileL = clist.Item(lRow, "WAV FILE L")
                szWavFileR = clist.Item(lRow, "WAV FILE R")

                ' A file not yet in WorkDir is copied there from DataDirectory.Path(0). If it is
                ' missing there too, the call fails with the full source path in the message.
                If Not CheckStimulationFile(szWavFileL) Then
                    If Len(Dir(DataDirectory.Path(0) & "\" & szWavFileL, FileAttribute.Normal)) > 0 Then
                        FileCopy(DataDirectory.Path(0) & "\" & szWavFileL, WorkDir & "\" & szWavFileL)
                        frmMain.SetStatus("Copy file " & szWavFileL & " to Work Dir: " & WorkDir)
                    Else
                        szError = "File: " & DataDirectory.Path(0) & "\" & szWavFileL & " does not exist!"
                        GoTo Error1
                    End If
                End If

                If Not CheckStimulationFile(szWavFileR) Then
                    If Len(Dir(DataDirectory.Path(0) & "\" & szWavFileR, FileAttribute.Normal)) > 0 Then
                        FileCopy(DataDirectory.Path(0) & "\" & szWavFileR, WorkDir & "\" & szWavFileR)
                        frmMain.SetStatus("Copy file " & szWavFileR & " to Work Dir: " & WorkDir)
                    Else
                        szError = "File: " & DataDirectory.Path(0) & "\" & szWavFileR & " does not exist!"
                        GoTo Error1
                    End If
                End If

                ' The value sent is dB FS plus 100, so start levels from −100 to 0 dB FS map to 0
                ' to 100; for example, −30 dB FS sends 70. In type 4 both sides get the same
                ' value.
                O.Send("/DAC/SetVol/0", Val(clist.Item(lRow, "START [DB FS]")) + 100)
                O.Send("/DAC/SetVol/1", Val(clist.Item(lRow, "START [DB FS]")) + 100)

                szLeft = szWavFileL
                szRight = szWavFileR

                frmMain.SetStatus("Starting Stimulation: " & clist.Item(lRow, "START [dB FS]") & " [dB FS] - " & szLeft & " / " & szRight)

                ' The timeout is the stimulus-duration constant plus 200 ms, for example 460 ms
                ' with 260 ms.
                lTO = CInt(INISettings.gconstExp(0).varValue) + 200

            Case 1, 3  'Wav-File
                Dim szWavFile As String

                szWavFile = clist.Item(lRow, "WAV FILE")

                If Not CheckStimulationFile(szWavFile) Then
                    If Len(Dir(DataDirectory.Path(0) & "\" & szWavFile, FileAttribute.Normal)) > 0 Then
                        FileCopy(DataDirectory.Path(0) & "\" & szWavFile, WorkDir & "\" & szWavFile)
                        frmMain.SetStatus("Copy file " & szWavFile & " to Work Dir: " & WorkDir)
                    Else
                        szError = "File: " & DataDirectory.Path(0) & "\" & szWavFile & " does not exist!"
                        GoTo Error1
                    End If
                End If

                ' Channel 0 or 1 sends volume 0 to the other side, and channel 2 drives both sides
                ' at the start level. Any other value stops here before anything is loaded.
                If CInt(clist.Item(lRow, "CHANNEL")) = 0 Then
                    O.Send("/DAC/SetVol/0", Val(clist.Item(lRow, "START [DB FS]")) + 100)
                    O.Send("/DAC/SetVol/1", 0)
                ElseIf CInt(clist.Item(lRow, "CHANNEL")) = 1 Then
                    O.Send("/DAC/SetVol/0", 0)
                    O.Send("/DAC/SetVol/1", Val(clist.Item(lRow, "START [DB FS]")) + 100)
                ElseIf CInt(clist.Item(lRow, "CHANNEL")) = 2 Then
                    O.Send("/DAC/SetVol/0", Val(clist.Item(lRow, "START [DB FS]")) + 100)
                    O.Send("/DAC/SetVol/1", Val(clist.Item(lRow, "START [DB FS]")) + 100)
                Else
                    szError = "No (valid) channel defined (0: Left, 1: Right, 2: Left+Right)"
                    GoTo Error1
                End If

                ' The same file is named for both sides; the volumes set above decide which side
                ' is heard.
                szLeft = szWavFile
                szRight = szWavFile

                frmMain.SetStatus("Starting Stimulation: " & clist.Item(lRow, "START [dB FS]") & " [dB FS] - " & szWavFile)

                lTO = CInt(INISettings.gconstExp(0).varValue) + 200


            Case 0, 2    'calculating the correct dBFS, filename for sine
                'Timeout: 3 x stimulus duration

                'Create stimulus sound file

                Dim szFFSine As String  'Filename carrier sine tone
                ' CreateStimFileNames returns the tone file name for this frequency and fills
                ' szEmpty with the silence file name and szLevelSplit with the attenuated copy's
                ' name. The steps below generate whichever of these files WorkDir lacks.
                szFFSine = Create.CreateStimFileNames(CInt(clist.Item(lRow, "FREQUENCY")), szEmpty, szLevelSplit)

                If Not CheckStimulationFile(szFFSine) Then
                    szError = Create.CreateStimulus(szFFSine, clist.Item(lRow, "FREQUENCY"), 0)
                    If Len(szError) Then GoTo Error1
                End If

                ' The attenuated copy is generated only with a positive Level Splitter. Its last
                ' argument is the splitter in dB, where the normal tone got 0.
                If Config.gsLevelSplitter > 0 Then
                    If Not CheckStimulationFile(szLevelSplit) Then
                        szError = Create.CreateStimulus(szLevelSplit, clist.Item(lRow, "FREQUENCY"), Config.gsLevelSplitter)
                        If Len(szError) Then GoTo Error1
                    End If
                End If

                ' The silence file plays on the unused side for channels 0 and 1.
                If Not CheckStimulationFile(szEmpty) Then
                    szError = Create.CreateSilence(szEmpty)
                    If Len(szError) Then GoTo Error1
                End If

                'dBHL -> dBFS conversion and P1-Pressure level in dBFS to check for out of range

                sLevel = Val(clist.Item(lRow, "START [dB HL]"))
                ' GetDBFS converts the row's dB HL start level to dB FS for its channel. For
                ' channel 2 it also writes the right-side value into sLevel2.
                sOffset = GetDBFS(sLevel, CInt(clist.Item(lRow, "FREQUENCY")), CInt(clist.Item(lRow, "CHANNEL")), sLevel2)


                ' NaN means the frequency has no entry in that channel's Signal Tab, or the
                ' channel is not 0 to 2.
                If Double.IsNaN(sOffset) Then
                    szError = "Error when calculating Levels in [dB FS] for " & TStr(Val(clist.Item(lRow, "FREQUENCY"))) & " Hz for Channel " & clist.Item(lRow, "CHANNEL") & "!"
                    GoTo Error1
                Else

                    Dim szWaveFileNr As String
                    Dim bPopUp As MsgBoxResult
                    szWaveFileNr = ""

                    ' Example with splitter 50: an sOffset of −70 is below −50, so the attenuated
                    ' file plays and 50 dB is added back, giving −20 dB FS. For channel 2 both
                    ' sides use that file and both levels are raised.
                    If Config.gsLevelSplitter > 0 And sOffset < -Config.gsLevelSplitter Then
                        szFFSine = szLevelSplit
                        sOffset = sOffset + Config.gsLevelSplitter
                        sLevel2 = sLevel2 + Config.gsLevelSplitter
                        szWaveFileNr = ", WAV: -" & TStr(Config.gsLevelSplitter) & " dB"
                    End If


                    ' The range check applies to the level about to be sent. Outside −100…0 the
                    ' user may continue anyway or cancel; the message shows the value plus 100.
                    If sOffset < -100 Or sOffset > 0 Then

                        bPopUp = MsgBox("PD Level (" & TStr(Round(Val(sOffset + 100), 1)) & _
                                        " [dB HL]) out of range! Do you want to " & _
                                        "continue and ignore this warning?" & vbNewLine & _
                                        "(It is recommended to use a Level " & _
                                        "Splitter value of about 50 dB to cover " & _
                                        "the full range.)", _
                                        MsgBoxStyle.OkCancel + MsgBoxStyle.Question, "On Stimulate Selected")

                        ' Cancelling jumps to Exit1, which stops playback and returns an empty
                        ' string, so the caller sees no error.
                        If bPopUp = MsgBoxResult.Cancel Then GoTo Exit1
                    End If


                    ' Channel 2 also checks the right-side level separately, because GetDBFS can
                    ' give the two sides different dB FS values for the same dB HL.
                    If Val(clist.Item(lRow, "CHANNEL")) = 2 And (sLevel2 < -100 Or sLevel2 > 0) Then
                        bPopUp = MsgBox("PD Level (" & TStr(Round(Val(sLevel2 + 100), 1)) & _
                                            " [dB HL]) out of range! Do you want to " & _
                                            "continue and ignore this warning?" & vbNewLine & _
                                            "(It is recommended to use a Level " & _
                                            "Splitter value of about 50 dB to cover " & _
                                            "the full range.)", _
                                            MsgBoxStyle.OkCancel + MsgBoxStyle.Question, "On Stimulate Selected")

                        If bPopUp = MsgBoxResult.Cancel Then GoTo Exit1
                    End If

                    ' The channel decides where the tone goes: 0 plays it left with silence right,
                    ' 1 the reverse, and 2 on both sides.
                    If CInt(clist.Item(lRow, "CHANNEL")) = 0 Then
                        Dim sTestL As Integer
                        Dim sTestH As Integer
                        Dim sw As Integer

                        'Get index in frequencylist
                        sTestH = CInt(clist.Item(lRow, "FREQUENCY"))
                        sTestL = CInt(clist.Item(lRow, "CHANNEL"))
                        sw = -1

                        lCh = GetChannelFromFrequency(sTestH, sTestL, sw)

                        ' Left gets the tone at sOffset + 100, and right gets the silence file at
                        ' volume 0.
                        szLeft = szFFSine
                        szRight = szEmpty

                        O.Send("/DAC/SetVol/0", sOffset + 100)
                        O.Send("/DAC/SetVol/1", 0)


                        frmMain.SetStatus("Starting Stimulation: " & clist.Item(lRow, "START [dB HL]") & " [dB HL] (" & TStr(sOffset) & " [dB FS]" & szWaveFileNr & ")")

                    ElseIf CInt(clist.Item(lRow, "CHANNEL")) = 1 Then
                        Dim sTestL As Integer
                        Dim sTestH As Integer
                        Dim sw As Integer

                        'Get index in frequencylist
                        sTestH = CInt(clist.Item(lRow, "FREQUENCY"))
                        sTestL = CInt(clist.Item(lRow, "CHANNEL"))
                        sw = -1

                        lCh = GetChannelFromFrequency(sTestH, sTestL, sw)

                        ' Mirror of channel 0: silence at volume 0 on the left, the tone on the
                        ' right.
                        szLeft = szEmpty
                        szRight = szFFSine

                        O.Send("/DAC/SetVol/0", 0)
                        O.Send("/DAC/SetVol/1", sOffset + 100)

                        frmMain.SetStatus("Starting Stimulation: " & clist.Item(lRow, "START [dB HL]") & " [dB HL] (" & TStr(sOffset) & " [dB FS]" & szWaveFileNr & ")")

                    ElseIf CInt(clist.Item(lRow, "CHANNEL")) = 2 Then
                        Dim sTestL As Integer
                        Dim sTestH As Integer
                        Dim sw As Integer

                        'Get index in frequencylist
                        sTestH = CInt(clist.Item(lRow, "FREQUENCY"))
                        sTestL = CInt(clist.Item(lRow, "CHANNEL"))
                        sw = -1

                        lCh = GetChannelFromFrequency(sTestH, sTestL, sw)

                        ' Both sides play the tone, the left at sOffset and the right at sLevel2,
                        ' each with its own table correction.
                        szLeft = szFFSine
                        szRight = szFFSine

                        O.Send("/DAC/SetVol/0", sOffset + 100)
                        O.Send("/DAC/SetVol/1", sLevel2 + 100)


                        frmMain.SetStatus("Starting Stimulation: " & clist.Item(lRow, "START [dB HL]") & " [dB HL] (" & TStr(sOffset) & "/" & TStr(sLevel2) & " [dB FS]" & szWaveFileNr & ")")

                    Else    'No valid channel defined

                        szError = "No (valid) channel defined (0: Left, 1: Right, 2: Left+Right)"
                        GoTo Error1

                    End If

                    ' The sine timeout is three stimulus durations plus 100 ms, for example 880 ms
                    ' for 260 ms.
                    lTO = CInt(3 * Config.gsStimDur) + 100

                End If


        End Select

        ' Pending UI messages are processed before the timed wait, so a cancel raised meanwhile is
        ' seen by the check below.
        Application.DoEvents()
        WaitHP(sWin, 0)                                          'Reset Hires Clock

        ' The clock was reset just before, so this waits 35 ms from now before the files are
        ' loaded.
        szError = WaitHP(sWin, 35)

        Application.DoEvents()

        ' The volumes were already sent in the type branch, before the files are loaded here.
        szError = Output.LoadStimulationFile(szLeft, szRight, 0, 0)
        If Len(szError) Then GoTo Error1

        ' gblnCancel is checked once more after loading, so a cancel raised during the wait skips
        ' playback but still stops output at Exit1.
        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
            GoTo Exit1
        Else

            'Start with the stimulation
            szError = StartStimulation(False)
            If Len(szError) Then GoTo Error1

            frmMain.SetStatus("Stimulation in process - Please wait...")
            szError = Output.WaitForReady(lTO, 0)
            If Len(szError) Then GoTo Error1

            clist = Nothing

        End If
' Normal completion also falls through to this label, so output is stopped on every path that does
' not fail.
Exit1:
        O.Send("/Play/Stop/*")

        Return ""

' The error text goes both to the status bar and back to the caller, with the same prefix.
Error1:
        O.Send("/Play/Stop/*")
        frmMain.SetStatus("Stimulate Selected Item: " & szError)
        Return "Stimulate Selected Item: " & szError


    End Function

    ''' <summary>
    ''' Runs the experiment. It first checks every Fresh or Processing row from
    ''' frmMain.GetFirstItemOfExp to GetLastItemOfExp, then plays one trial of clist.ItemIndex per
    ''' pass until clist.NextItem reports the end. The forced-choice types play three intervals with
    ''' the tone in a random one and adapt the level by a three-down, one-up rule with shrinking
    ''' steps. The manual types let the subject step, play and confirm a level. Returns an empty
    ''' string when finished, cancelled or aborted, or 'Experiment Error: ' plus the text.
    ''' </summary>
    Public Function OnStartExperiment(ByRef lRow As Integer) As String
        Dim sWin As Long
        Dim i As Integer, t As Integer, c As Integer
        Dim H As Integer
        Dim lSplit As Integer
        Dim sTestL As Integer, sTestH As Integer, sw As Integer
        Dim sLevel As Double
        Dim szError As String
        Dim szFile1 As String = ""
        Dim szFile2 As String = ""
        Dim szFileFQ As String = ""
        Dim szFileEmpty As String
        Dim szFCalc As String = ""
        Dim asAmp() As String
        Dim asAmpFS() As String
        Dim asResp() As String
        Dim szColAMP As String = ""
        Dim ar1 As Double
        Dim szT() As String
        Dim nta As Double
        Dim sHighlight As String
        Dim sTurn As Double
        Dim asrp4 As String

        Dim sLevel2 As Double   'Level in [dB HL]
        Dim lTO As Integer
        Dim szLevelSplit As String = ""

        ' clist is another reference to the global ItemList, so every write through it changes the
        ' rows the main form shows.
        Dim clist As clsItemList = ItemList

        'Check parameters
        szError = CheckParameters()
        If Len(szError) Then GoTo Error1

        'Check all items to be executed
        Select Case INISettings.glExpType
            ' The pre-check covers only rows still to run and collects every problem into szError,
            ' one line per item, so they are all reported together before anything plays.
            Case 0 'sine

                'Check if Nta for Calc is even; if not display warning
                If Config.glNtaCalc Mod 2 = 1 Then
                    ' An odd calculation count only warns. Choosing Cancel ends the function with
                    ' an empty result.
                    If MsgBox("Number of Turnarounds for Calculation (" & TStr(Config.glNtaCalc) & ") is odd! It is recommended to use even values!" & vbNewLine & _
                              "You can continue now, change the value later and Re-Calculate the Results (Results Box)!" & vbNewLine & _
                              "(Settings -> Constants -> Turnarounds for Calculation)" & vbNewLine & vbNewLine & _
                              "Click OK to start the experiment!", MsgBoxStyle.OkCancel + MsgBoxStyle.Information) = vbCancel Then GoTo Exit1
                End If

                ' The pre-check loop covers the range from the main form, but the trial loop below
                ' moves by clist.ItemIndex and NextItem.
                For i = frmMain.GetFirstItemOfExp To frmMain.GetLastItemOfExp
                    If clist.ItemStatus(i, "") = clsItemList.Status.Fresh Or clist.ItemStatus(i, "") = clsItemList.Status.Processing Then
                        If Val(clist.Item(i, "CHANNEL")) < 0 Or Val(clist.Item(i, "CHANNEL")) > 2 Then
                            szError = szError & vbNewLine & "Item #" & TStr(i + 1) & ": No (valid) channel " & _
                                                             "defined (0: Left, 1: Right, 2: Left+Right)!"
                        Else
                            ' The start level is converted to dB FS here only to check its range;
                            ' the trial converts again from the row's current Amp.
                            sLevel2 = Val(clist.Item(i, "START [DB HL]"))

                            sLevel = GetDBFS(sLevel2, CInt(clist.Item(i, "FREQUENCY")), CInt(clist.Item(i, "CHANNEL")))

                            ' The accepted start range runs from −100 minus the splitter up to 0
                            ' dB FS, because levels below the splitter play from the attenuated
                            ' file. With a splitter of 50 that is −150…0.
                            If Double.IsNaN(sLevel) Then
                                szError = szError & vbNewLine & "Item #" & TStr(i + 1) & _
                               ": Error when calculating Levels in [dB FS] for " & TStr(Val(clist.Item(i, "FREQUENCY"))) & " Hz for " & "Channel " & clist.Item(i, "CHANNEL") & "!"
                            ElseIf sLevel + Config.gsLevelSplitter < -100 Or _
                                sLevel > 0 Then
                                szError = szError & vbNewLine & "Item #" & _
                                TStr(i + 1) & ": Start Level: " & TStr(sLevel2) & _
                                " [dB HL] (= " & TStr(sLevel) & _
                                " [dB FS]) out of range!"
                            End If
                        End If
                    End If
                Next
            ' Wav forced choice checks Start [dB FS] directly with the same splitter-widened
            ' floor, although wav trials never use the attenuated file.
            Case 1 'wav

                'Check if Nta for Calc is even; if not display warning
                If Config.glNtaCalc Mod 2 = 1 Then
                    If MsgBox("Number of Turnarounds for Calculation (" & TStr(Config.glNtaCalc) & ") is odd! It is recommended to use even values!" & vbNewLine & _
                              "You can continue now, change the value later and Re-Calculate the Results (Results Box)!" & vbNewLine & _
                              "(Settings -> Constants -> Turnarounds for Calculation)" & vbNewLine & vbNewLine & _
                              "Click OK to start the experiment!", MsgBoxStyle.OkCancel + MsgBoxStyle.Information) = vbCancel Then GoTo Exit1
                End If

                For i = frmMain.GetFirstItemOfExp To frmMain.GetLastItemOfExp
                    If clist.ItemStatus(i, "") = clsItemList.Status.Fresh Or clist.ItemStatus(i, "") = clsItemList.Status.Processing Then
                        sLevel = Val(clist.Item(i, "START [DB FS]"))
                        If Val(clist.Item(i, "CHANNEL")) < 0 Or Val(clist.Item(i, "CHANNEL")) > 2 Then
                            szError = szError & vbNewLine & "Item #" & TStr(i + 1) & ": No (valid) channel " & _
                                                             "defined (0: Left, 1: Right, 2: Left+Right)!"
                        ElseIf sLevel + Config.gsLevelSplitter < -100 Or sLevel > 0 Then
                            szError = szError & vbNewLine & "Item #" & TStr(i + 1) & ": Start Level: " & TStr(sLevel) & " [dB FS] out of range!"
                        End If
                    End If

                    ' For this type the pre-check tests gblnCancel inside the loop, once per row.
                    If gblnCancel Then GoTo Exit1
                Next

            Case 2 'sine

                ' szColAMP names the level column that the manual loop steps; it is set here only
                ' for the manual types, 2 to 4.
                szColAMP = "Amp [dB HL]"
                For i = frmMain.GetFirstItemOfExp To frmMain.GetLastItemOfExp
                    If clist.ItemStatus(i, "") = clsItemList.Status.Fresh Or clist.ItemStatus(i, "") = clsItemList.Status.Processing Then
                        If Val(clist.Item(i, "CHANNEL")) < 0 Or Val(clist.Item(i, "CHANNEL")) > 2 Then
                            szError = szError & vbNewLine & "Item #" & TStr(i + 1) & _
                                                             ": No (valid) channel " & _
                                                             "defined (0: Left, 1: Right, " & _
                                                             "2: Left+Right)!"
                        Else
                            sLevel2 = Val(clist.Item(i, "START [DB HL]"))
                            sLevel = GetDBFS(sLevel2, CInt(clist.Item(i, "FREQUENCY")), CInt(clist.Item(i, "CHANNEL")))
                            If Double.IsNaN(sLevel) Then
                                szError = szError & vbNewLine & "Item #" & TStr(i + 1) & _
                              ": Error when calculating Levels in [dB FS] for " & TStr(Val(clist.Item(i, "FREQUENCY"))) & " Hz for " & "Channel " & clist.Item(i, "CHANNEL") & "!"
                            ElseIf sLevel + Config.gsLevelSplitter < -100 Or sLevel > 0 Then
                                szError = szError & vbNewLine & "Item #" & _
                                TStr(i + 1) & ": Start Level: " & TStr(sLevel2) & _
                                " [dB HL] (= " & TStr(sLevel) & _
                                " [dB FS]) out of range!"
                            End If
                        End If
                    End If

                    If gblnCancel Then GoTo Exit1
                Next

            ' The manual wav types store their adjustable level in 'Amp [dB FS]'.
            Case 3 'wav

                szColAMP = "Amp [dB FS]"
                For i = frmMain.GetFirstItemOfExp To frmMain.GetLastItemOfExp
                    If clist.ItemStatus(i, "") = clsItemList.Status.Fresh Or clist.ItemStatus(i, "") = clsItemList.Status.Processing Then
                        sLevel = Val(clist.Item(i, "START [DB FS]"))
                        If Val(clist.Item(i, "CHANNEL")) < 0 Or Val(clist.Item(i, "CHANNEL")) > 2 Then
                            szError = szError & vbNewLine & "Item #" & TStr(i + 1) & ": No (valid) channel " & _
                                                             "defined (0: Left, 1: Right, 2: Left+Right)!"
                        ElseIf sLevel + Config.gsLevelSplitter < -100 Or _
                                sLevel > 0 Then
                            szError = szError & vbNewLine & "Item #" & TStr(i + 1) & ": Start Level: " & TStr(sLevel) & _
                            " [dB FS] out of range!"
                        End If
                    End If
                Next

                If gblnCancel Then GoTo Exit1

            Case 4 'wav
                szColAMP = "Amp [dB FS]"
                For i = frmMain.GetFirstItemOfExp To frmMain.GetLastItemOfExp
                    If clist.ItemStatus(i, "") = clsItemList.Status.Fresh Or clist.ItemStatus(i, "") = clsItemList.Status.Processing Then
                        sLevel = Val(clist.Item(i, "START [DB FS]"))
                        ' Type 4 rows have no Channel column, so only the start level is checked.
                        If sLevel + Config.gsLevelSplitter < -100 Or _
                                sLevel > 0 Then
                            szError = szError & vbNewLine & "Item #" & TStr(i + 1) & ": Start Level: " & TStr(sLevel) & _
                            " [dB FS] out of range!"
                        End If
                    End If
                Next

                If gblnCancel Then GoTo Exit1

        End Select

        '-------------------------------------------------------------------------------

        'Display errors and exit function...
        If Len(szError) Then
            ' All collected problems are returned together under one heading, and nothing has been
            ' shown to the subject yet.
            szError = "The following errors occured:" & vbNewLine & szError
            'return the error!
            GoTo Error1
        End If

        ' The subject form is prepared once before the trial loop: request text, blank screen,
        ' responses disabled, then the start screen and zero progress.
        frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), Color.Black)
        frmExp.ShowBlankScreen(INISettings.gblnExpOnTop)
        frmExp.DisableResponse()

        frmExp.ShowStartScreen()

        frmExp.SetProgress(0, "")
        frmMain.SetProgressbar(0)

        ' The sine and manual trials wait at most three stimulus durations plus 100 ms per
        ' playback; type 1 replaces this with 30000 ms in its own preparation.
        lTO = CInt(3 * Config.gsStimDur) + 100

        ' Each pass runs one trial of clist.ItemIndex: preparation for the type, a wait for the
        ' subject to press Next, stimulation, then handling the answer. Rows that fail a level
        ' check jump straight to NextItemExp, where NextItem picks the following row.
        Do

            '-----------------------------------------------------------------------------------
            '   Stimulation method is executed until all tones are completed...
            '-----------------------------------------------------------------------------------
            WaitHP(sWin, 0)    'Reset HP-Clock

            ' The first Select prepares files and computes sLevel (dB FS) and, for sine, sLevel2
            ' (dB HL) for this trial. The second Select after the start wait uses them.
            Select Case INISettings.glExpType
                Case 0  'ALTERNATIVE FORCED CHOICE PROCEDURE
                    ' A Fresh row has its result columns cleared and STATUS set to −1, so
                    ' re-running it starts a new track instead of continuing an old one.
                    If clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Fresh Then
                        clist.Item(clist.ItemIndex, "AMP [DB HL]") = ""
                        clist.Item(clist.ItemIndex, "THR") = ""
                        clist.Item(clist.ItemIndex, "STD") = ""
                        clist.Item(clist.ItemIndex, "TURNAROUNDS") = ""
                        clist.Item(clist.ItemIndex, "RESPONSES") = ""
                        clist.Item(clist.ItemIndex, "STATUS") = "-1"
                        clist.SetOptimalColWidth()
                    End If

                    'Generate Filenames
                    WaitHP(sWin, 0)    'Reset HP-Clock
                    ' Same three names as in OnStimulateSelected: szFileFQ for the tone, szFCalc
                    ' for silence and szLevelSplit for the attenuated copy. Missing files are
                    ' generated next.
                    szFileFQ = Create.CreateStimFileNames(CInt(clist.Item(clist.ItemIndex, "FREQUENCY")), szFCalc, szLevelSplit)
                    If Not CheckStimulationFile(szFileFQ) Then
                        szError = Create.CreateStimulus(szFileFQ, clist.Item(clist.ItemIndex, "FREQUENCY"), 0)
                        If Len(szError) Then GoTo Error1
                    End If

                    If Config.gsLevelSplitter > 0 Then
                        If Not CheckStimulationFile(szLevelSplit) Then
                            szError = Create.CreateStimulus(szLevelSplit, clist.Item(clist.ItemIndex, "FREQUENCY"), Config.gsLevelSplitter)
                            If Len(szError) Then GoTo Error1
                        End If
                    End If

                    If Not CheckStimulationFile(szFCalc) Then
                        szError = Create.CreateSilence(szFCalc)
                        If Len(szError) Then GoTo Error1
                    End If

                    'Get index in frequencylist
                    sTestH = CInt(clist.Item(clist.ItemIndex, "FREQUENCY"))
                    sTestL = CInt(clist.Item(clist.ItemIndex, "CHANNEL"))
                    sw = -1

                    ' The channel decides which table is searched; for channel 2 the right-side
                    ' index goes into sw.
                    c = GetChannelFromFrequency(sTestH, sTestL, sw)

                    ar1 = 0


                    ' The first trial of a track has no stored levels or answers and starts at
                    ' Start [dB HL]. A track interrupted before its first answer also lands here
                    ' and restarts from the start level.
                    If Len(clist.Item(clist.ItemIndex, "AMP [DB HL]")) = 0 Or Len(clist.Item(clist.ItemIndex, "RESPONSES")) = 0 Then

                        '============== FIRST TIME ==============
                        '========================================

                        clist.Item(clist.ItemIndex, "AMP [DB HL]") = clist.Item(clist.ItemIndex, "START [DB HL]")

                        ' On the first trial the start level is converted to dB FS without any
                        ' step; the new level is only computed from the second trial on.
                        sLevel2 = Val(clist.Item(clist.ItemIndex, "START [DB HL]"))

                        ' sw is reused here for the frequency, which GetDBFS needs as an integer
                        ' argument.
                        sw = CInt(clist.Item(clist.ItemIndex, "FREQUENCY"))
                        sTestL = CInt(clist.Item(clist.ItemIndex, "CHANNEL"))

                        sLevel = GetDBFS(sLevel2, sw, sTestL)

                        If Double.IsNaN(sLevel) Then
                            szError = "Error when calculating Levels in [dB FS] for " & TStr(Val(clist.Item(clist.ItemIndex, "FREQUENCY"))) & " Hz for " & "Channel " & TStr(Val(clist.Item(clist.ItemIndex, "CHANNEL"))) & "!"

                            GoTo Error1
                        End If

                    Else

                        '======== EVERY TIME AFTER AN ITEM'S FIRST TIME ========
                        '=====================================================

                        'Split item columns
                        asAmp = Split(clist.Item(clist.ItemIndex, "AMP [DB HL]"), " ")
                        ' Both columns are split at single spaces; each entry of asResp is
                        ' expected to be 0 or 1.
                        asResp = Split(clist.Item(clist.ItemIndex, "RESPONSES"), " ")

                        'Remove an amplitude value without a response at the end
                        If UBound(asAmp) > UBound(asResp) Then
                            ReDim Preserve asAmp(UBound(asResp))
                            ' szError serves as scratch space to rejoin the kept values with
                            ' spaces before they are written back.
                            szError = asAmp(0)
                            If UBound(asAmp) > 0 Then
                                For i = 1 To UBound(asAmp)
                                    szError = szError & " " & asAmp(i)
                                Next
                            End If
                            clist.Item(clist.ItemIndex, "AMP [DB HL]") = szError
                        End If


                        ' The last stored level is the one the newest answer refers to; the next
                        ' level is derived from it.
                        sLevel2 = Val(asAmp(UBound(asAmp)))

                        sw = CInt(clist.Item(clist.ItemIndex, "FREQUENCY"))
                        sTestL = CInt(clist.Item(clist.ItemIndex, "CHANNEL"))

                        sLevel = GetDBFS(sLevel2, sw, sTestL)

                        If Double.IsNaN(sLevel) Then
                            szError = "Error when calculating Levels in [dB FS] for " & TStr(Val(clist.Item(clist.ItemIndex, "FREQUENCY"))) & " Hz for " & "Channel " & TStr(Val(clist.Item(clist.ItemIndex, "CHANNEL"))) & "!"

                            GoTo Error1
                        End If

                        ' Calculate new level
                        nta = Config.gsStepSizeBegin
                        ' The step size depends on how many turnarounds the item has logged so
                        ' far, so it changes only when a turnaround is recorded.
                        If Len(clist.Item(clist.ItemIndex, "TURNAROUNDS")) > 0 Then
                            szT = Split(clist.Item(clist.ItemIndex, "TURNAROUNDS"), " ")
                            ' For example, with three turnarounds logged, 20 × 0.7³ gives 6.86.
                            ' The result is raised to Min. Step Size whenever it falls below it.
                            nta = Config.gsStepSizeBegin * Config.gsStepSizeFactor ^ (UBound(szT) + 1)
                            If nta < Config.gsStepSizeEnd Then nta = Config.gsStepSizeEnd
                        End If

                        ' After a wrong answer both the dB HL and the dB FS level rise by the
                        ' step, keeping the difference GetDBFS established between them.
                        If CDbl(asResp(UBound(asResp))) = 0 Then
                            ' Answer was wrong
                            sLevel2 = sLevel2 + nta
                            sLevel = sLevel + nta
                        Else
                            ' Answer was correct - 3 times in a row?
                            For i = -UBound(asResp) To LBound(asResp)
                                ' i runs from −UBound to 0, so asResp(−i) reads from the newest
                                ' answer backwards, counting consecutive 1s. For example, '0 1 1
                                ' 1' counts 3 and '1 0 1' counts 1.
                                If CDbl(asResp(-i)) = 1 Then
                                    ar1 = ar1 + 1
                                Else
                                    Exit For
                                End If
                            Next
                            ' The level drops only when the run of correct answers is a multiple
                            ' of three. Runs of 3 or 6 lower it; runs of 1, 2, 4 or 5 keep it
                            ' unchanged.
                            t = ar1 Mod 3
                            If t = 0 Then
                                sLevel2 = sLevel2 - nta
                                sLevel = sLevel - nta
                            End If
                        End If

                        ' update amp value
                        If UBound(asAmp) <= UBound(asResp) Then clist.Item(clist.ItemIndex, "AMP [DB HL]") = clist.Item(clist.ItemIndex, "AMP [DB HL]") & " " & TStr(Round(sLevel2, 1))
                        ' The new level is appended rounded to 0.1 dB as the pending trial's
                        ' level. Widths are refitted only while the current row is lRow.
                        If clist.ItemIndex = lRow Then clist.SetOptimalColWidth()

                    End If

                    ' A level outside the playable range (dB FS plus splitter below −100, or above
                    ' 0) ends the item as FinishedError without a trial. The warning is placed
                    ' before the existing description and Thr and Std are cleared.
                    If sLevel + Config.gsLevelSplitter < -100 Or sLevel > 0 Then
                        clist.Item(clist.ItemIndex, "DESCRIPTION") = "!!! WARNING: PD Level (" & _
                                                                     TStr(Round(Val(sLevel + lSplit * Config.gsLevelSplitter) + 100, 1)) & _
                                                                     " dB) out of Range!!! " & clist.Item(clist.ItemIndex, "DESCRIPTION")
                        clist.Item(clist.ItemIndex, "THR") = ""
                        clist.Item(clist.ItemIndex, "STD") = ""
                        clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedError
                        clist.SetOptimalColWidth()

                        ' The subject sees the next-tone screen; no response is collected for the
                        ' rejected row.
                        frmExp.ShowNextScreen("Nächster Ton...", Drawing.Color.Black, False)

                        If gblnCancel Then GoTo Exit1
                        If i = frmExp.RESP_ABORT Then GoTo Exit1   'Skip to next item

                        'Go through the complete item checking process again until PD Level is within range!
                        GoTo NextItemExp
                    End If


                ' Wav forced choice follows the same track logic as type 0 but keeps levels only
                ' in dB FS, in 'Amp [dB FS]'. There is no table conversion and no level splitter.
                Case 1  'Wav-Files
                    If clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Fresh Then
                        clist.Item(clist.ItemIndex, "AMP [DB FS]") = ""
                        clist.Item(clist.ItemIndex, "THR") = ""
                        clist.Item(clist.ItemIndex, "STD") = ""
                        clist.Item(clist.ItemIndex, "TURNAROUNDS") = ""
                        clist.Item(clist.ItemIndex, "RESPONSES") = ""
                        clist.Item(clist.ItemIndex, "STATUS") = "-1"
                        clist.SetOptimalColWidth()
                    End If

                    'Generate Filenames
                    WaitHP(sWin, 0)    'Reset HP-Clock

                    ' These volumes use the start level; during the trial they are replaced for
                    ' each interval.
                    If CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 0 Then
                        O.Send("/DAC/SetVol/0", Val(clist.Item(clist.ItemIndex, "START [DB FS]")) + 100)
                        O.Send("/DAC/SetVol/1", 0)
                    ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 1 Then
                        O.Send("/DAC/SetVol/0", 0)
                        O.Send("/DAC/SetVol/1", Val(clist.Item(clist.ItemIndex, "START [DB FS]")) + 100)
                    ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 2 Then
                        O.Send("/DAC/SetVol/0", Val(clist.Item(clist.ItemIndex, "START [DB FS]")) + 100)
                        O.Send("/DAC/SetVol/1", Val(clist.Item(clist.ItemIndex, "START [DB FS]")) + 100)
                    Else
                        szError = "No (valid) channel defined (0: Left, 1: Right, 2: Left+Right)"
                        GoTo Error1
                    End If

                    ' In type 1 the target and the other intervals use the same wav name; only the
                    ' volumes differ.
                    szFileFQ = clist.Item(clist.ItemIndex, "WAV FILE")
                    szFile1 = szFileFQ
                    szFile2 = szFileFQ

                    frmMain.SetStatus("Starting Stimulation: " & clist.Item(clist.ItemIndex, "START [dB FS]") & " [dB FS] - " & szFileFQ)

                    ' Each wav interval may take up to 30000 ms, whatever the stimulus-duration
                    ' constant says.
                    lTO = 30000

                    If Not CheckStimulationFile(szFileFQ) Then
                        If Len(Dir(DataDirectory.Path(0) & "\" & szFileFQ, FileAttribute.Normal)) > 0 Then
                            FileCopy(DataDirectory.Path(0) & "\" & szFileFQ, WorkDir & "\" & szFileFQ)
                            frmMain.SetStatus("Copy file " & szFileFQ & " to Work Dir: " & WorkDir)
                        Else
                            szError = "File: " & DataDirectory.Path(0) & "\" & szFileFQ & " does not exist!"
                            GoTo Error1
                        End If
                    End If
                    ' szFCalc is set to the wav file itself, so the non-target intervals play the
                    ' same file at volume 0 instead of a silence file.
                    szFCalc = szFileFQ

                    ar1 = 0

                    ' Same first-trial rule as type 0: an empty Amp or Responses restarts the
                    ' track at Start [dB FS].
                    If Len(clist.Item(clist.ItemIndex, "AMP [DB FS]")) = 0 Or Len(clist.Item(clist.ItemIndex, "RESPONSES")) = 0 Then
                        '== FIRST TIME ==

                        clist.Item(clist.ItemIndex, "AMP [DB FS]") = clist.Item(clist.ItemIndex, "START [DB FS]")
                        clist.SetOptimalColWidth()
                        sLevel = Val(clist.Item(clist.ItemIndex, "START [DB FS]"))
                    Else
                        'Split item columns
                        asAmpFS = Split(clist.Item(clist.ItemIndex, "AMP [DB FS]"), " ")
                        asResp = Split(clist.Item(clist.ItemIndex, "RESPONSES"), " ")
                        ' Same trimming as in type 0, keeping one Amp entry per answer before the
                        ' next level is appended.
                        If UBound(asAmpFS) > UBound(asResp) Then
                            ReDim Preserve asAmpFS(UBound(asResp))
                            szError = asAmpFS(0)
                            If UBound(asAmpFS) > 0 Then
                                For i = 1 To UBound(asAmpFS)
                                    szError = szError & " " & asAmpFS(i)
                                Next
                            End If
                            clist.Item(clist.ItemIndex, "AMP [DB FS]") = szError
                            If clist.ItemIndex = lRow Then clist.SetOptimalColWidth()
                        End If

                        sLevel = Val(asAmpFS(UBound(asAmpFS)))

                        ' Calculate new level
                        nta = Config.gsStepSizeBegin
                        If Len(clist.Item(clist.ItemIndex, "TURNAROUNDS")) > 0 Then
                            szT = Split(clist.Item(clist.ItemIndex, "TURNAROUNDS"), " ")
                            ' Same step formula as type 0: Initial × Factor^turnarounds, floored
                            ' at Min. Step Size.
                            nta = Config.gsStepSizeBegin * Config.gsStepSizeFactor ^ (UBound(szT) + 1)
                            If nta < Config.gsStepSizeEnd Then nta = Config.gsStepSizeEnd
                        End If
                        If CDbl(asResp(UBound(asResp))) = 0 Then
                            ' Answer was wrong
                            sLevel = sLevel + nta
                        Else
                            ' Answer was correct - 3 times in a row?
                            For i = -UBound(asResp) To LBound(asResp)
                                ' Counts the trailing run of correct answers, newest first,
                                ' exactly as type 0 does.
                                If CDbl(asResp(-i)) = 1 Then
                                    ar1 = ar1 + 1
                                Else
                                    Exit For
                                End If
                            Next
                            t = ar1 Mod 3
                            If t = 0 Then
                                sLevel = sLevel - nta
                            End If
                        End If

                        ' update amp value
                        If UBound(asAmpFS) <= UBound(asResp) Then
                            clist.Item(clist.ItemIndex, "AMP [DB FS]") = clist.Item(clist.ItemIndex, "AMP [DB FS]") & " " & TStr(Round(sLevel, 1))
                            clist.SetOptimalColWidth()
                        End If

                    End If

                    ' Wav levels are accepted from −130 to 0 dB FS here, wider than the
                    ' −100-minus-splitter floor of the start check.
                    If sLevel < -130 Or sLevel > 0 Then
                        clist.Item(clist.ItemIndex, "DESCRIPTION") = "!!! WARNING: PD Level (" & _
                                                                     TStr(Round(Val(sLevel) + 100, 1)) & _
                                                                     " dB) out of Range!!! " & clist.Item(clist.ItemIndex, "DESCRIPTION")
                        clist.Item(clist.ItemIndex, "THR") = Nothing
                        clist.Item(clist.ItemIndex, "STD") = Nothing
                        ' Besides ItemStatus, STATUS is set to 2 here, which the sine
                        ' forced-choice branch leaves as it was.
                        clist.Item(clist.ItemIndex, "STATUS") = "2"
                        clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedError
                        clist.SetOptimalColWidth()

                        frmExp.ShowNextScreen("Nächster Ton...", Drawing.Color.Black, False)

                        If gblnCancel Then GoTo Exit1
                        If i = frmExp.RESP_ABORT Then GoTo Exit1   'Skip to next item

                        'Go through the complete item checking process again until PD Level is within range!
                        GoTo NextItemExp
                    End If


                ' Manual sine: Amp is seeded from the start level only for a Fresh row. A row
                ' already in progress keeps the last adjusted level.
                Case 2  'Manual Procedure
                    If clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Fresh Then
                        clist.Item(clist.ItemIndex, szColAMP) = clist.Item(clist.ItemIndex, "START [DB HL]")
                        clist.SetOptimalColWidth()
                    End If

                    'Generate Filenames
                    WaitHP(sWin, 0)    'Reset HP-Clock

                    ' The three file names mean the same as in type 0; the existing comment
                    ' shortens FQ and FCalc to stimulus and silence.
                    szFileFQ = Create.CreateStimFileNames(CInt(clist.Item(clist.ItemIndex, "FREQUENCY")), szFCalc, szLevelSplit)      'FQ = stimulus; FCalc = silence

                    If Not CheckStimulationFile(szFileFQ) Then
                        szError = Create.CreateStimulus(szFileFQ, clist.Item(clist.ItemIndex, "FREQUENCY"), 0)
                        If Len(szError) Then GoTo Error1
                    End If

                    If Config.gsLevelSplitter > 0 Then
                        If Not CheckStimulationFile(szLevelSplit) Then
                            szError = Create.CreateStimulus(szLevelSplit, clist.Item(clist.ItemIndex, "FREQUENCY"), Config.gsLevelSplitter)
                            If Len(szError) Then GoTo Error1
                        End If
                    End If

                    If Not CheckStimulationFile(szFCalc) Then
                        szError = Create.CreateSilence(szFCalc)
                        If Len(szError) Then GoTo Error1
                    End If

                    ' The channel must be 0 to 2 before any conversion; otherwise the experiment
                    ' ends with an error instead of skipping the row.
                    If Val(clist.Item(clist.ItemIndex, "CHANNEL")) >= 0 And Val(clist.Item(clist.ItemIndex, "CHANNEL")) <= 2 Then

                        'Get index in frequencylist
                        sTestH = CInt(clist.Item(clist.ItemIndex, "FREQUENCY"))
                        sTestL = CInt(clist.Item(clist.ItemIndex, "CHANNEL"))
                        sw = -1

                        c = GetChannelFromFrequency(sTestH, sTestL, sw)

                    Else
                        szError = "No (valid) channel defined (0: Left, 1: Right, 2: Left+Right)"
                        GoTo Error1
                    End If

                    ar1 = 0


                    ' This range check uses Start [dB HL], not the current Amp, with the same
                    ' floor of −100 minus the splitter as the pre-check.
                    sLevel2 = Val(clist.Item(clist.ItemIndex, "START [DB HL]"))

                    sw = CInt(clist.Item(clist.ItemIndex, "FREQUENCY"))
                    sTestL = CInt(clist.Item(clist.ItemIndex, "CHANNEL"))

                    sLevel = GetDBFS(sLevel2, sw, sTestL)

                    If Double.IsNaN(sLevel) Then
                        szError = "Error when calculating Levels in [dB FS] for " & TStr(Val(clist.Item(clist.ItemIndex, "FREQUENCY"))) & " Hz for " & "Channel " & TStr(Val(clist.Item(clist.ItemIndex, "CHANNEL"))) & "!"

                        GoTo Error1
                    End If

                    ' A start level outside the range rejects the whole item before the subject
                    ' can adjust it.
                    If sLevel + Config.gsLevelSplitter < -100 Or sLevel > 0 Then
                        clist.Item(clist.ItemIndex, "DESCRIPTION") = "!!! WARNING: PD Level (" & _
                                                                     TStr(Round(Val(sLevel + lSplit * Config.gsLevelSplitter) + 100, 1)) & _
                                                                     " dB) out of Range!!! " & clist.Item(clist.ItemIndex, "DESCRIPTION")
                        clist.Item(clist.ItemIndex, "THR") = Nothing
                        clist.Item(clist.ItemIndex, "STD") = Nothing
                        clist.Item(clist.ItemIndex, "STATUS") = "2"
                        clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedError
                        clist.SetOptimalColWidth()

                        frmExp.ShowNextScreen("Nächster Ton...", Drawing.Color.Black, False)

                        If gblnCancel Then GoTo Exit1
                        If i = frmExp.RESP_ABORT Then GoTo Exit1   'Skip to next item

                        'Go through the complete item checking process again until PD Level is within range!
                        GoTo NextItemExp
                    End If


                ' Manual wav mono: Amp [dB FS] starts at Start [dB FS]. The same file is used for
                ' both sides, and the channel's volume decides where it is heard.
                Case 3  'Manual Procedure for Wav mono
                    If clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Fresh Then
                        clist.Item(clist.ItemIndex, szColAMP) = clist.Item(clist.ItemIndex, "START [DB FS]")
                        clist.SetOptimalColWidth()
                    End If

                    'Generate Filenames
                    WaitHP(sWin, 0)    'Reset HP-Clock

                    'Check if the stimulus file exists in the work directory; if not, copy it!
                    szFileFQ = clist.Item(clist.ItemIndex, "WAV FILE")
                    ' szFile1 and szFile2 are replaced in the shared manual branch below by the
                    ' split-or-normal file and szFCalc, which here both name this wav.
                    szFile1 = szFileFQ
                    szFile2 = szFileFQ

                    ' The status shows the row's current Amp, which for a resumed row can differ
                    ' from its start level.
                    frmMain.SetStatus("Starting Stimulation: " & clist.Item(clist.ItemIndex, "AMP [dB FS]") & " [dB FS] - " & szFileFQ)

                    If Not CheckStimulationFile(szFileFQ) Then
                        If Len(Dir(DataDirectory.Path(0) & "\" & szFileFQ, FileAttribute.Normal)) > 0 Then
                            FileCopy(DataDirectory.Path(0) & "\" & szFileFQ, WorkDir & "\" & szFileFQ)
                            frmMain.SetStatus("Copy file " & szFileFQ & " to Work Dir: " & WorkDir)
                        Else
                            szError = "File: " & DataDirectory.Path(0) & "\" & szFileFQ & " does not exist!"
                            GoTo Error1
                        End If
                    End If

                    szFCalc = szFileFQ

                    ar1 = 0

                    ' Unlike the sine branch, the range check here uses the current Amp, so an
                    ' item left out of range is rejected when it is resumed.
                    sLevel = Val(clist.Item(clist.ItemIndex, "AMP [DB FS]"))

                    If sLevel < -130 Or sLevel > 0 Then
                        clist.Item(clist.ItemIndex, "DESCRIPTION") = "!!! WARNING: PD Level (" & _
                                                                     TStr(Round(Val(sLevel) + 100, 1)) & _
                                                                     " dB) out of Range!!! " & clist.Item(clist.ItemIndex, "DESCRIPTION")
                        clist.Item(clist.ItemIndex, "STATUS") = "2"
                        clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedError
                        clist.SetOptimalColWidth()

                        frmExp.ShowNextScreen("Nächster Ton...", Drawing.Color.Black, False)

                        If gblnCancel Then GoTo Exit1
                        If i = frmExp.RESP_ABORT Then GoTo Exit1   'Skip to next item

                        'Go through the complete item checking process again until PD Level is within range!
                        GoTo NextItemExp
                    End If


                ' Manual left/right wav: Amp is seeded like type 3, and the two files always play
                ' on their own sides at one shared volume.
                Case 4  'Manual Procedure for Wav left&right
                    If clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Fresh Then
                        clist.Item(clist.ItemIndex, szColAMP) = clist.Item(clist.ItemIndex, "START [DB FS]")
                        clist.SetOptimalColWidth()
                    End If

                    'Generate Filenames
                    WaitHP(sWin, 0)    'Reset HP-Clock

                    ' The left and right file names are taken from the row and used as they are;
                    ' there is no split or silence file for this type.
                    szFile1 = clist.Item(clist.ItemIndex, "WAV FILE L")
                    szFile2 = clist.Item(clist.ItemIndex, "WAV FILE R")

                    frmMain.SetStatus("Starting Stimulation: " & clist.Item(clist.ItemIndex, "AMP [dB FS]") & " [dB FS] - " & szFile1 & " / " & szFile2)


                    'No "Level Splitter" even for both-channel stimulation for wav-files


                    'Check if the stimulus file for the left ear exists in the work directory; if not, copy it!
                    If Not CheckStimulationFile(szFile1) Then
                        If Len(Dir(DataDirectory.Path(0) & "\" & szFile1, FileAttribute.Normal)) > 0 Then
                            FileCopy(DataDirectory.Path(0) & "\" & szFile1, WorkDir & "\" & szFile1)
                            frmMain.SetStatus("Copy file " & szFile1 & " to Work Dir: " & WorkDir)
                        Else
                            szError = "File: " & DataDirectory.Path(0) & "\" & szFile1 & " does not exist!"
                            GoTo Error1
                        End If
                    End If

                    'Check if the stimulus file for the right ear exists in the work directory; if not, copy it!
                    If Not CheckStimulationFile(szFile2) Then
                        If Len(Dir(DataDirectory.Path(0) & "\" & szFile2, FileAttribute.Normal)) > 0 Then
                            FileCopy(DataDirectory.Path(0) & "\" & szFile2, WorkDir & "\" & szFile2)
                            frmMain.SetStatus("Copy file " & szFile2 & " to Work Dir: " & WorkDir)
                        Else
                            szError = "File: " & DataDirectory.Path(0) & "\" & szFile2 & " does not exist!"
                            GoTo Error1
                        End If
                    End If


                    ar1 = 0

                    ' The current Amp is checked against −130…0 before the subject may adjust it.
                    sLevel = Val(clist.Item(clist.ItemIndex, "AMP [DB FS]"))

                    If sLevel < -130 Or sLevel > 0 Then
                        clist.Item(clist.ItemIndex, "DESCRIPTION") = "!!! WARNING: PD Level (" & _
                                                                     TStr(Round(Val(sLevel) + 100, 1)) & _
                                                                     " dB) out of Range!!! " & clist.Item(clist.ItemIndex, "DESCRIPTION")
                        clist.Item(clist.ItemIndex, "STATUS") = "2"
                        clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedError
                        clist.SetOptimalColWidth()

                        frmExp.ShowNextScreen("Nächster Ton...", Drawing.Color.Black, False)

                        If gblnCancel Then GoTo Exit1
                        If i = frmExp.RESP_ABORT Then GoTo Exit1  'Skip to next item

                        'Go through the complete item checking process again until PD Level is within range!
                        GoTo NextItemExp
                    End If


            End Select

            '-----------------------------------------------------------------------------------
            '   Start Exp
            '-----------------------------------------------------------------------------------

            'Enable response buttons on frmExp and wait for the start...
            frmExp.EnableResponse(False)

            ' Each trial waits here for Next, Previous or Abort; other responses are ignored.
            ' DoEvents keeps the form responsive while polling.
            i = -1
            Do

                'Process Messages
                Application.DoEvents()

                'Show Messages in Waiting Loop
                frmExp.GetResponse(i, Date.MinValue)

            Loop While (i <> frmExp.RESP_NEXT And i <> frmExp.RESP_ABORT And i <> frmExp.RESP_PREV And Not gblnCancel)

            ' Responses stay disabled during the stimulation steps that follow.
            frmExp.DisableResponse()
            '-----------------------------------------------------

            If gblnCancel Then GoTo Exit1
            ' Abort leaves the whole experiment through Exit1 with an empty result, not just this
            ' item.
            If i = frmExp.RESP_ABORT Then GoTo Exit1   'Skip to next item
            ' The stimulus screen is set to its idle state before the type-specific stimulation
            ' begins.
            frmExp.ShowStimScreen(256, 0)

            'Use the attenuated file if the level is below the level splitter value
            If Config.gsLevelSplitter > 0 And sLevel < -Config.gsLevelSplitter And (INISettings.glExpType = 0 Or INISettings.glExpType = 2) Then
                ' Sine types only: below −splitter the attenuated copy plays, and lSplit = 1 adds
                ' the splitter back into every volume sent in this pass. In the manual types this
                ' choice is made once per item from the level computed before the loop and stays
                ' fixed while keys change Amp.
                szFileEmpty = szLevelSplit
                lSplit = 1
            Else
                ' Otherwise the normal stimulus plays and lSplit = 0 leaves the volumes unchanged.
                ' Despite its name, szFileEmpty holds the file to play, not silence.
                szFileEmpty = szFileFQ
                lSplit = 0
            End If


            Select Case INISettings.glExpType
                Case 0, 1   'Alternative Forced Choice
                    ' H is 0, 1 or 2 with equal chance; Int(3*Rnd()) stays below 3 because Rnd
                    ' returns values below 1.
                    H = CInt(Int(3 * Rnd()))    'Determines the interval with the stimulus

                    'Stimulation...

                    For i = 0 To 2

                        ' The clock is reset at the start of each of the three intervals, so the
                        ' break below is timed from here.
                        WaitHP(sWin, 0)    'Reset HP-Clock

                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            GoTo Exit1
                        End If

                        If i = H Then           'H is the random variable determining the correct interval

                            ' The target interval sends the stimulus to the row's channel or
                            ' channels at sLevel + lSplit·splitter + 100. For example, −70 with
                            ' splitter 50 and lSplit 1 gives 80; the unused side gets silence at
                            ' volume 0.
                            If Val(clist.Item(clist.ItemIndex, "CHANNEL")) = 0 Then
                                O.Send("/DAC/SetVol/0", sLevel + lSplit * Config.gsLevelSplitter + 100)
                                O.Send("/DAC/SetVol/1", 0)
                                szFile1 = szFileEmpty
                                szFile2 = szFCalc

                            ElseIf Val(clist.Item(clist.ItemIndex, "CHANNEL")) = 1 Then
                                O.Send("/DAC/SetVol/0", 0)
                                O.Send("/DAC/SetVol/1", sLevel + lSplit * Config.gsLevelSplitter + 100)
                                szFile1 = szFCalc
                                szFile2 = szFileEmpty

                            ElseIf Val(clist.Item(clist.ItemIndex, "CHANNEL")) = 2 Then
                                O.Send("/DAC/SetVol/0", sLevel + lSplit * Config.gsLevelSplitter + 100)
                                O.Send("/DAC/SetVol/1", sLevel + lSplit * Config.gsLevelSplitter + 100)
                                szFile1 = szFileEmpty
                                szFile2 = szFileEmpty

                            End If
                        Else
                            ' The other two intervals send volume 0 to both sides and play
                            ' szFCalc, which is silence for sine and the same wav for type 1.
                            O.Send("/DAC/SetVol/0", 0)
                            O.Send("/DAC/SetVol/1", 0)
                            szFile1 = szFCalc
                            szFile2 = szFCalc
                        End If


                        ' PreStimBreak comes before the first interval and InterStimBreak before
                        ' the other two. A true result from WaitHP ends the experiment through
                        ' Exit1.
                        If i = 0 Then
                            If WaitHP(sWin, INISettings.glPreStimBreak) Then GoTo Exit1
                        Else
                            If WaitHP(sWin, INISettings.glInterStimBreak) Then GoTo Exit1
                        End If

                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            GoTo Exit1
                        End If

                        ' The interval index is shown on the subject screen before its file is
                        ' loaded.
                        frmExp.ShowStimScreen(i, 0)

                        ' Files are loaded after the volumes, so each interval starts at its own
                        ' setting.
                        szError = Output.LoadStimulationFile(szFile1, szFile2, 0, 0)
                        If Len(szError) Then GoTo Error1

                        WaitHP(sWin, 0)    'Reset HP-Clock

                        ' PreStimVisu is waited after the interval marker appears and before
                        ' playback starts.
                        If WaitHP(sWin, INISettings.glPreStimVisu) Then GoTo Exit1

                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            GoTo Exit1
                        End If


                        'Stimulation needed for all intervals
                        szError = StartStimulation(False)
                        ' Each of the three intervals is played, including the silent ones, so all
                        ' intervals take the same time.
                        If Len(szError) Then GoTo Error1

                        frmMain.SetStatus("Stimulation in process - Please wait...")
                        szError = Output.WaitForReady(lTO, 0)
                        If Len(szError) Then GoTo Error1

                        If gblnCancel Then
                            frmMain.SetStatus("Stimulation canceled")
                            GoTo Exit1
                        End If

                        '-----------------------------------------------
                        If WaitHP(sWin, INISettings.glPostStimVisu) Then GoTo Exit1


                        ' Both output indicators are cleared after each interval, and the stimulus
                        ' screen goes back to idle.
                        frmMain.SetOutputStatus(0, 0)
                        frmMain.SetOutputStatus(1, 0)

                        frmExp.ShowStimScreen(256, 0)

                    Next i

                    ' The status shows this trial's level; type 0 also gives the dB HL value next
                    ' to the dB FS value.
                    sHighlight = TStr(Round(sLevel, 1)) & " [dBFS]"
                    If INISettings.glExpType = 0 Then sHighlight = TStr(Round(sLevel2, 1)) & " [dBHL] = " & TStr(Round(sLevel, 1)) & " [dBFS]"


                    ' The marker shows which interval held the target, for example '(- x -)' for H
                    ' = 1.
                    If H = 0 Then
                        frmMain.SetStatus("Waiting for response... (x - -); Amp: " & sHighlight)
                    ElseIf H = 1 Then
                        frmMain.SetStatus("Waiting for response... (- x -); Amp: " & sHighlight)
                    Else
                        frmMain.SetStatus("Waiting for response... (- - x); Amp: " & sHighlight)
                    End If

                    'Wait for the response (no time limit)
                    i = -1
                    ' Only the three interval answers or Abort end this wait; there is no time
                    ' limit.
                    frmExp.EnableResponse(False)
                    Do

                        'Process Messages
                        Application.DoEvents()

                        'Show Messages in Waiting Loop
                        frmExp.GetResponse(i, Date.MinValue)

                    Loop While (i <> 0 And i <> 1 And i <> 2 And i <> frmExp.RESP_ABORT And Not gblnCancel)
                    frmExp.DisableResponse()

                    '-----------------------------------------------

                    If gblnCancel Then GoTo Exit1
                    ' Abort here also ends the whole experiment with an empty result, and the
                    ' answer is not recorded.
                    If i = frmExp.RESP_ABORT Then GoTo Exit1   'Skip to next item

                    '===================================

                    ar1 = 0
                    ' Any answer puts the row into STATUS 0 and Processing, so it is no longer
                    ' Fresh when it is visited again.
                    clist.Item(clist.ItemIndex, "STATUS") = "0"
                    clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Processing

                    'Check if the answer was right
                    If i = H Then
                        ' For a correct answer the target interval is highlighted in green; for a
                        ' wrong one it is highlighted in blue.
                        frmExp.ShowNextScreen("Richtig!", Drawing.Color.DarkGreen, False)
                        frmExp.ShowHighlightedItem(H, Drawing.Color.DarkGreen)

                        ' The first answer starts the list, and later answers are appended after a
                        ' space.
                        If Len(clist.Item(clist.ItemIndex, "RESPONSES")) = 0 Then
                            clist.Item(clist.ItemIndex, "RESPONSES") = "1"
                        Else
                            clist.Item(clist.ItemIndex, "RESPONSES") = clist.Item(clist.ItemIndex, "RESPONSES") & " 1"
                        End If

                        ' The trailing run of correct answers is counted again in the same way as
                        ' in the level update.
                        asResp = Split(clist.Item(clist.ItemIndex, "RESPONSES"), " ")
                        For i = -UBound(asResp) To LBound(asResp)
                            If CDbl(asResp(-i)) = 1 Then
                                ar1 = ar1 + 1
                            Else
                                Exit For
                            End If
                        Next
                        t = CInt(ar1 Mod 3)
                        ' A turnaround is logged when the third correct answer in a row follows a
                        ' wrong one: in '… 0 1 1 1' the entry three before the last is 0. A run of
                        ' 6 has a 1 there and logs nothing.
                        If t = 0 Then
                            'Turnaround reached? Then calculate THR/STD
                            t = 3
                            If UBound(asResp) >= 3 Then
                                If CDbl(asResp(UBound(asResp) - 3)) = 0 Then
                                    ' The logged level is the dB HL value for type 0 and the dB FS
                                    ' value for type 1.
                                    sTurn = sLevel2
                                    If INISettings.glExpType = 1 Then sTurn = sLevel
                                    If Len(clist.Item(clist.ItemIndex, "TURNAROUNDS")) = 0 Then
                                        clist.Item(clist.ItemIndex, "TURNAROUNDS") = TStr(Val(Round(sTurn, 1)))
                                    Else
                                        clist.Item(clist.ItemIndex, "TURNAROUNDS") = clist.Item(clist.ItemIndex, "TURNAROUNDS") & " " & TStr(Val(Round(sTurn, 1)))
                                    End If
                                    ' The new turnaround count appears in the status line as
                                    ' count/Turnarounds.
                                    szT = Split(clist.Item(clist.ItemIndex, "TURNAROUNDS"), " ")
                                    frmMain.SetStatus("** Item: " & TStr(clist.ItemIndex + 1) & " Correct! #" & TStr(t) & _
                                                      "/3; Number of Turnarounds: " & TStr(UBound(szT) + 1) & "/" & TStr(Config.glNta))
                                    ' Once the count reaches the Turnarounds constant, Thr and Std
                                    ' are computed first and the row is then marked finished; an
                                    ' error from the computation ends the experiment.
                                    If UBound(szT) + 1 >= Config.glNta Then
                                        szError = Result.CalcThrStdForItem(clist.ItemIndex)
                                        If Len(szError) Then GoTo Error1
                                        clist.Item(clist.ItemIndex, "STATUS") = "1"
                                        clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedOK
                                    End If
                                Else
                                    frmMain.SetStatus("** Item: " & TStr(clist.ItemIndex + 1) & " Correct! #" & TStr(t) & "/3")
                                End If
                            Else
                                frmMain.SetStatus("** Item: " & TStr(clist.ItemIndex + 1) & " Correct! #" & TStr(t) & "/3")
                            End If
                        Else
                            frmMain.SetStatus("** Item: " & TStr(clist.ItemIndex + 1) & " Correct! #" & TStr(t) & "/3")
                        End If
                    Else
                        ' A wrong answer shows 'Nicht Richtig!' in red and highlights the target
                        ' interval in blue.
                        frmExp.ShowNextScreen("Nicht Richtig!", Drawing.Color.Red, False)
                        frmExp.ShowHighlightedItem(H, Drawing.Color.Blue)
                        If Len(clist.Item(clist.ItemIndex, "RESPONSES")) = 0 Then
                            clist.Item(clist.ItemIndex, "RESPONSES") = "0"
                        Else
                            clist.Item(clist.ItemIndex, "RESPONSES") = clist.Item(clist.ItemIndex, "RESPONSES") & " 0"
                        End If

                        'Turnaround after three correct answers?
                        asResp = Split(clist.Item(clist.ItemIndex, "RESPONSES"), " ")
                        ' A wrong answer right after three correct ones is the other kind of
                        ' turnaround: the three entries before the newest sum to 3, as in '1 1 1
                        ' 0'.
                        If UBound(asResp) >= 3 Then
                            If Val(asResp(UBound(asResp) - 1)) + Val(asResp(UBound(asResp) - 2)) + Val(asResp(UBound(asResp) - 3)) = 3 Then
                                ' As for a correct-answer turnaround, type 0 logs the dB HL level
                                ' and type 1 the dB FS level.
                                If INISettings.glExpType = 0 Then
                                    asrp4 = TStr(Val(Round(sLevel2, 1)))
                                Else
                                    asrp4 = TStr(Val(Round(sLevel, 1)))
                                End If
                                If Len(clist.Item(clist.ItemIndex, "TURNAROUNDS")) = 0 Then
                                    clist.Item(clist.ItemIndex, "TURNAROUNDS") = asrp4
                                Else
                                    clist.Item(clist.ItemIndex, "TURNAROUNDS") = clist.Item(clist.ItemIndex, "TURNAROUNDS") & " " & asrp4
                                End If
                                szT = Split(clist.Item(clist.ItemIndex, "TURNAROUNDS"), " ")
                                ' Here the row is marked finished before Thr and Std are computed,
                                ' the reverse of the order in the correct-answer branch.
                                If UBound(szT) + 1 >= Config.glNta Then
                                    clist.Item(clist.ItemIndex, "STATUS") = "1"
                                    clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedOK
                                    szError = Result.CalcThrStdForItem(clist.ItemIndex)
                                    If Len(szError) Then GoTo Error1
                                End If
                                frmMain.SetStatus("** Item: " & TStr(clist.ItemIndex + 1) & " Wrong! Number of Turnarounds: " & TStr(UBound(szT) + 1) & "/" & TStr(Config.glNta))
                            Else
                                frmMain.SetStatus("** Item: " & TStr(clist.ItemIndex + 1) & " Wrong!")
                            End If
                        Else
                            frmMain.SetStatus("** Item: " & TStr(clist.ItemIndex + 1) & " Wrong!")
                        End If
                    End If


                    '===================================


                Case 2, 3   'Manual Procedure
                    'Perform Stimulation...
                    WaitHP(sWin, 0)    'Reset HP-Clock

                    ' For the manual types, one pass of the outer loop covers the whole item; the
                    ' inner loop runs until the subject finishes it.
                    If WaitHP(sWin, INISettings.glPreStimBreak) Then GoTo Exit1

                    ' File routing is fixed once per item: the chosen stimulus on the row's
                    ' channel or channels and szFCalc on the other side. The indicator for each
                    ' played side is set to code 3.
                    If CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 0 Then
                        szFile1 = szFileEmpty
                        szFile2 = szFCalc
                        frmMain.SetOutputStatus(0, 3)
                    ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 1 Then
                        szFile1 = szFCalc
                        szFile2 = szFileEmpty
                        frmMain.SetOutputStatus(1, 3)
                    ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 2 Then
                        szFile1 = szFileEmpty
                        szFile2 = szFileEmpty
                        frmMain.SetOutputStatus(0, 3)
                        frmMain.SetOutputStatus(1, 3)
                    Else
                        szError = "No (valid) channel defined (0: Left, 1: Right, 2: Left+Right)"
                        GoTo Error1
                    End If

                    ' Each pass waits for one key. 0 and 1 change the level by Initial Step Size
                    ' without playing; 2 plays at the current level; 3 or Previous finishes the item.
                    ' The loop ends only through the finish branch.
                    Do
                        ' Each pass of the inner loop shows the idle stimulus screen and waits for
                        ' one of the four manual responses, Previous or Abort.
                        frmExp.ShowStimScreen(256, 0)

                        'Enable response buttons on frmExp...
                        i = -1
                        frmExp.EnableResponse(False)
                        Do

                            'Process Messages
                            Application.DoEvents()

                            'Show Messages in Waiting Loop
                            frmExp.GetResponse(i, Date.MinValue)

                        Loop While (i <> 0 And i <> 1 And i <> 2 And i <> 3 And i <> frmExp.RESP_PREV And i <> frmExp.RESP_ABORT And Not gblnCancel)

                        ' Responses are disabled while the key is handled, so further presses wait
                        ' for the next pass.
                        frmExp.DisableResponse()

                        If gblnCancel Then GoTo Exit1
                        ' Abort here also ends the experiment, and the row keeps the Amp and
                        ' STATUS it had reached.
                        If i = frmExp.RESP_ABORT Then GoTo Exit1   'Skip to next item


                        ' Response 0 (Down) lowers Amp by the Initial Step Size without playing
                        ' anything; for example, 40 becomes 20 with the default step of 20.
                        If i = 0 Then
                            'Decrease the level and continue...
                            clist.Item(clist.ItemIndex, szColAMP) = TStr(Val(clist.Item(clist.ItemIndex, szColAMP)) - Config.gsStepSizeBegin)

                            frmExp.ShowNextScreen("Quieter: " & clist.Item(clist.ItemIndex, szColAMP) & " dB  //  CH: " & clist.Item(clist.ItemIndex, "CHANNEL") & " (" & GetChName(CSng(clist.Item(clist.ItemIndex, "CHANNEL"))) & ")", Drawing.Color.DarkGreen, False)

                            ' Any adjustment marks the row as Processing, so it keeps its adjusted
                            ' Amp if it is visited again.
                            clist.Item(clist.ItemIndex, "STATUS") = "0"
                            clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Processing

                            clist.SetOptimalColWidth()

                            'Stimulation-Visu for decreasing level!
                            If CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 0 Then
                                ' The indicator code 1 is set for the affected side or sides
                                ' whenever the level changes.
                                frmMain.SetOutputStatus(0, 1)
                            ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 1 Then
                                frmMain.SetOutputStatus(1, 1)
                            ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 2 Then
                                frmMain.SetOutputStatus(0, 1)
                                frmMain.SetOutputStatus(1, 1)
                            End If


                        ElseIf i = 1 Then
                            'Increase the level and continue...
                            clist.Item(clist.ItemIndex, szColAMP) = TStr(Val(clist.Item(clist.ItemIndex, szColAMP)) + Config.gsStepSizeBegin)

                            ' Response 1 (Up) raises Amp by the same step; the level shown is the
                            ' column value after the change.
                            frmExp.ShowNextScreen("Louder: " & clist.Item(clist.ItemIndex, szColAMP) & " dB  //  CH: " & clist.Item(clist.ItemIndex, "CHANNEL") & " (" & GetChName(CSng(clist.Item(clist.ItemIndex, "CHANNEL"))) & ")", Drawing.Color.Red, False)

                            clist.Item(clist.ItemIndex, "STATUS") = "0"
                            clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Processing

                            clist.SetOptimalColWidth()

                            'Stimulation-Visu for increasing level!
                            If CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 0 Then
                                frmMain.SetOutputStatus(0, 1)
                            ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 1 Then
                                frmMain.SetOutputStatus(1, 1)
                            ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 2 Then
                                frmMain.SetOutputStatus(0, 1)
                                frmMain.SetOutputStatus(1, 1)
                            End If


                        ElseIf i = 2 Then    'Present the stimulus with the current level
                            ' Response 2 (Space) plays the stimulus at the current Amp. Nothing is
                            ' recorded except STATUS and a possible range warning.
                            clist.Item(clist.ItemIndex, "STATUS") = "0"
                            clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Processing

                            ' Type 2 stores Amp in dB HL and converts it on each play; type 3
                            ' reads Amp as dB FS directly.
                            If INISettings.glExpType = 2 Then

                                sLevel2 = Val(clist.Item(clist.ItemIndex, "AMP [DB HL]"))

                                sw = CInt(clist.Item(clist.ItemIndex, "FREQUENCY"))
                                sTestL = CInt(clist.Item(clist.ItemIndex, "CHANNEL"))

                                sLevel = GetDBFS(sLevel2, sw, sTestL)


                                ' A failed conversion ends the item as an error and also ends the
                                ' experiment.
                                If Double.IsNaN(sLevel) Then
                                    szError = "Error when calculating Levels in [dB FS] for " & TStr(Val(clist.Item(clist.ItemIndex, "FREQUENCY"))) & " Hz for " & "Channel " & TStr(Val(clist.Item(clist.ItemIndex, "CHANNEL"))) & "!"
                                    clist.Item(clist.ItemIndex, "STATUS") = "2"
                                    clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedError
                                    GoTo Error1
                                End If

                            Else
                                sLevel = Val(clist.Item(clist.ItemIndex, "AMP [DB FS]"))
                            End If


                            ' A level outside −130…0 dB FS is not played; the warning is added and
                            ' the subject can change the level or press Enter, which then records
                            ' a level error.
                            If sLevel < -130 Or sLevel > 0 Then
                                clist.Item(clist.ItemIndex, "DESCRIPTION") = "!!! WARNING: PD Level (" & _
                                                                             TStr(Round(Val(sLevel) + 100, 1)) & _
                                                                             " dB) out of Range!!! " & clist.Item(clist.ItemIndex, _
                                                                             "DESCRIPTION")
                                clist.SetOptimalColWidth()
                                frmExp.ShowNextScreen("!!! OUT OF RANGE !!!" & vbCrLf & _
                                                     "Change Amplitude or press ENTER to skip item!", _
                                                     Color.Red, False)

                            Else
                                frmExp.ShowNextScreen("Stimulate: " & clist.Item(clist.ItemIndex, szColAMP) & " dB  //  CH: " & GetChName(CSng(Val(clist.Item(clist.ItemIndex, "CHANNEL")))), Drawing.Color.Blue, False)

                                ' In this branch the files load before the volumes are sent, the
                                ' reverse of the order in OnStimulateSelected.
                                szError = Output.LoadStimulationFile(szFile1, szFile2, 0, 0)

                                If Len(szError) Then GoTo Error1

                                ' The volume uses the current Amp plus lSplit·splitter, with
                                ' lSplit as fixed for the item before the loop.
                                If CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 0 Then
                                    O.Send("/DAC/SetVol/0", sLevel + lSplit * Config.gsLevelSplitter + 100)
                                    O.Send("/DAC/SetVol/1", 0)
                                ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 1 Then
                                    O.Send("/DAC/SetVol/0", 0)
                                    O.Send("/DAC/SetVol/1", sLevel + lSplit * Config.gsLevelSplitter + 100)
                                ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 2 Then
                                    O.Send("/DAC/SetVol/0", sLevel + lSplit * Config.gsLevelSplitter + 100)
                                    O.Send("/DAC/SetVol/1", sLevel + lSplit * Config.gsLevelSplitter + 100)
                                End If

                                If gblnCancel Then
                                    frmMain.SetStatus("Stimulation canceled")
                                    GoTo Exit1
                                End If

                                WaitHP(sWin, 0)    'Reset HP-Clock

                                ' Order of each play: PreStimBreak, the stimulus screen,
                                ' PreStimVisu, playback limited by lTO, the indicators set back to
                                ' 3, then PostStimVisu.
                                If WaitHP(sWin, INISettings.glPreStimBreak) Then GoTo Exit1

                                frmExp.ShowStimScreen(0, 0)

                                If gblnCancel Then
                                    frmMain.SetStatus("Stimulation canceled")
                                    GoTo Exit1
                                End If

                                WaitHP(sWin, 0)    'Reset HP-Clock

                                If WaitHP(sWin, INISettings.glPreStimVisu) Then GoTo Exit1

                                If gblnCancel Then
                                    frmMain.SetStatus("Stimulation canceled")
                                    GoTo Exit1
                                End If

                                frmMain.SetStatus("Starting stimulation")

                                ' StartStimulation and WaitForReady errors end the experiment
                                ' through Error1, which returns the text without stopping output.
                                szError = StartStimulation(False)
                                If Len(szError) Then GoTo Error1

                                frmMain.SetStatus("Stimulation in process - Please wait...")
                                szError = Output.WaitForReady(lTO, 0)
                                If Len(szError) Then GoTo Error1

                                ' The indicators go back to code 3 after playback, the state set
                                ' for the item before the loop.
                                If CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 0 Then
                                    frmMain.SetOutputStatus(0, 3)
                                ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 1 Then
                                    frmMain.SetOutputStatus(1, 3)
                                ElseIf CInt(clist.Item(clist.ItemIndex, "CHANNEL")) = 2 Then
                                    frmMain.SetOutputStatus(0, 3)
                                    frmMain.SetOutputStatus(1, 3)
                                End If

                                If WaitHP(sWin, INISettings.glPostStimVisu) Then GoTo Exit1

                            End If


                        ElseIf i = frmExp.RESP_PREV Or i = 3 Then
                            'Finish the item with the current level

                            If INISettings.glExpType = 2 Then

                                ' Finishing converts the final Amp in the same way as playing. No
                                ' threshold is computed for manual items; the final Amp is the
                                ' result.
                                sLevel2 = Val(clist.Item(clist.ItemIndex, "AMP [DB HL]"))

                                sw = CInt(clist.Item(clist.ItemIndex, "FREQUENCY"))
                                sTestL = CInt(clist.Item(clist.ItemIndex, "CHANNEL"))

                                sLevel = GetDBFS(sLevel2, sw, sTestL)

                                If Double.IsNaN(sLevel) Then
                                    szError = "Error when calculating Levels in [dB FS] for " & TStr(Val(clist.Item(clist.ItemIndex, "FREQUENCY"))) & " Hz for " & "Channel " & TStr(Val(clist.Item(clist.ItemIndex, "CHANNEL"))) & "!"
                                    clist.Item(clist.ItemIndex, "STATUS") = "2"
                                    clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedError
                                    GoTo Error1
                                End If
                            Else
                                sLevel = Val(clist.Item(clist.ItemIndex, "AMP [DB FS]"))
                            End If


                            ' A final level outside −130…0 ends the item as FinishedError with
                            ' STATUS 2; otherwise it ends as FinishedOK with STATUS 1.
                            If sLevel < -130 Or sLevel > 0 Then
                                clist.Item(clist.ItemIndex, "DESCRIPTION") = "!!! ERROR: Final Level (" & _
                                                                             TStr(Round(Val(sLevel) + 100, 1)) & _
                                                                             " dB) out of Range!!! " & clist.Item(clist.ItemIndex, "DESCRIPTION")
                                clist.Item(clist.ItemIndex, "STATUS") = "2"
                                clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedError
                                frmExp.ShowNextScreen("Level Error -> Item skipped" & vbNewLine & "Level: " & clist.Item(clist.ItemIndex, szColAMP), Drawing.Color.Red, False)
                            Else
                                clist.Item(clist.ItemIndex, "STATUS") = "1"
                                clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedOK
                                frmExp.ShowNextScreen("Level: " & clist.Item(clist.ItemIndex, szColAMP), Drawing.Color.Black, False)
                            End If


                            clist.SetOptimalColWidth()

                            ' Both indicators are cleared whichever way the item ended.
                            frmMain.SetOutputStatus(0, 0)
                            frmMain.SetOutputStatus(1, 0)
                            ' Response 3 is mapped to Previous so that the loop condition ends the
                            ' item.
                            i = frmExp.RESP_PREV  'exit the do-while loop manually
                        End If

                        ' Widths are refitted after every key, since Amp and Description may have
                        ' grown.
                        clist.SetOptimalColWidth()
                    Loop While i <> frmExp.RESP_PREV


                ' Manual left/right wav: both sides always play, szFile1 on the left and szFile2
                ' on the right, at one common volume with no splitter.
                Case 4  'Manual Wav-Stimulation
                    WaitHP(sWin, 0)    'Reset clock
                    If WaitHP(sWin, INISettings.glPreStimBreak) Then GoTo Exit1

                    ' Both indicators are set to code 3 for the whole item, since this type has no
                    ' channel choice.
                    frmMain.SetOutputStatus(0, 3)
                    frmMain.SetOutputStatus(1, 3)

                    ' Same key handling as the manual types above, without channel routing and
                    ' without a dB HL conversion.
                    Do
                        frmExp.ShowStimScreen(256, 0)

                        'Enable response buttons on frmExp...
                        i = -1
                        frmExp.EnableResponse(False)
                        Do

                            'Process Messages
                            Application.DoEvents()

                            'Show Messages in Waiting Loop
                            frmExp.GetResponse(i, Date.MinValue)

                        Loop While (i <> 0 And i <> 1 And i <> 2 And i <> 3 And i <> frmExp.RESP_PREV And i <> frmExp.RESP_ABORT And Not gblnCancel)

                        frmExp.DisableResponse()

                        If gblnCancel Then GoTo Exit1
                        If i = frmExp.RESP_ABORT Then GoTo Exit1   'Skip to next item


                        If i = 0 Then
                            'Decrease the level and continue...
                            clist.Item(clist.ItemIndex, szColAMP) = TStr(Val(clist.Item(clist.ItemIndex, szColAMP)) - Config.gsStepSizeBegin)
                            ' The level shown is the column value after the step; the amount is
                            ' the Initial Step Size.
                            frmExp.ShowNextScreen("Quieter: " & clist.Item(clist.ItemIndex, szColAMP) & " dB", Drawing.Color.DarkGreen, False)

                            clist.Item(clist.ItemIndex, "STATUS") = "0"
                            clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Processing

                            clist.SetOptimalColWidth()

                            frmMain.SetOutputStatus(0, 1)
                            frmMain.SetOutputStatus(1, 1)

                        ElseIf i = 1 Then
                            'Increase the level and continue...
                            clist.Item(clist.ItemIndex, szColAMP) = TStr(Val(clist.Item(clist.ItemIndex, szColAMP)) + Config.gsStepSizeBegin)

                            frmExp.ShowNextScreen("Louder: " & clist.Item(clist.ItemIndex, szColAMP) & " dB", Drawing.Color.Red, False)

                            clist.Item(clist.ItemIndex, "STATUS") = "0"
                            clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Processing

                            clist.SetOptimalColWidth()

                            frmMain.SetOutputStatus(0, 1)
                            frmMain.SetOutputStatus(1, 1)

                        ElseIf i = 2 Then
                            'Present the stimulus with the current level
                            clist.Item(clist.ItemIndex, "STATUS") = "0"
                            clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.Processing

                            ' Amp is read as dB FS and checked against −130…0 before anything is
                            ' played.
                            sLevel = Val(clist.Item(clist.ItemIndex, "AMP [DB FS]"))

                            If sLevel < -130 Or sLevel > 0 Then
                                clist.Item(clist.ItemIndex, "DESCRIPTION") = "!!! WARNING: PD Level (" & _
                                                                             TStr(Round(Val(sLevel) + 100, 1)) & _
                                                                             " dB) out of Range!!! " & clist.Item(clist.ItemIndex, _
                                                                             "DESCRIPTION")
                                clist.SetOptimalColWidth()

                                frmExp.ShowNextScreen("!!! OUT OF RANGE !!!" & vbCrLf & _
                                                     "Change Amplitude or press ENTER to skip item!", Drawing.Color.Red, False)
                            Else
                                frmExp.ShowNextScreen("Stimulate: " & clist.Item(clist.ItemIndex, szColAMP) & " dB", Drawing.Color.Blue, False)

                                szError = Output.LoadStimulationFile(szFile1, szFile2, 0, 0)

                                If Len(szError) Then GoTo Error1

                                ' lSplit is always 0 for type 4 because the splitter branch is
                                ' limited to types 0 and 2, so the sent volume is Amp + 100.
                                O.Send("/DAC/SetVol/0", sLevel + lSplit * Config.gsLevelSplitter + 100)
                                O.Send("/DAC/SetVol/1", sLevel + lSplit * Config.gsLevelSplitter + 100)

                                If gblnCancel Then
                                    frmMain.SetStatus("Stimulation canceled")
                                    GoTo Exit1
                                End If

                                WaitHP(sWin, 0)    'Reset clock

                                If WaitHP(sWin, INISettings.glPreStimBreak) Then GoTo Exit1

                                frmExp.ShowStimScreen(0, 0)

                                If gblnCancel Then
                                    frmMain.SetStatus("Stimulation canceled")
                                    GoTo Exit1
                                End If

                                WaitHP(sWin, 0)    'Reset clock

                                If WaitHP(sWin, INISettings.glPreStimVisu) Then GoTo Exit1

                                If gblnCancel Then
                                    frmMain.SetStatus("Stimulation canceled")
                                    GoTo Exit1
                                End If

                                frmMain.SetStatus("Starting stimulation")

                                szError = StartStimulation(False)
                                If Len(szError) Then GoTo Error1

                                frmMain.SetStatus("Stimulation in process - Please wait...")
                                szError = Output.WaitForReady(lTO, 0)
                                If Len(szError) Then GoTo Error1

                                frmMain.SetOutputStatus(0, 3)
                                frmMain.SetOutputStatus(1, 3)

                                If WaitHP(sWin, INISettings.glPostStimVisu) Then GoTo Exit1

                            End If


                        ElseIf i = frmExp.RESP_PREV Or i = 3 Then
                            'Finish the item with the current level
                            sLevel = Val(clist.Item(clist.ItemIndex, "AMP [DB FS]"))

                            ' Same finishing rule as the manual types: STATUS 1 and FinishedOK
                            ' within range, STATUS 2 and FinishedError otherwise.
                            If sLevel < -130 Or sLevel > 0 Then
                                clist.Item(clist.ItemIndex, "DESCRIPTION") = "!!! ERROR: Final Level (" & _
                                                                             TStr(Round(Val(sLevel) + 100, 1)) & _
                                                                             " dB) out of Range!!! " & clist.Item(clist.ItemIndex, "DESCRIPTION")
                                clist.Item(clist.ItemIndex, "STATUS") = "2"
                                clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedError

                                frmExp.ShowNextScreen("Level Error -> Item skipped" & vbNewLine & "Level: " & clist.Item(clist.ItemIndex, szColAMP), Drawing.Color.Red, False)
                            Else
                                clist.Item(clist.ItemIndex, "STATUS") = "1"
                                clist.ItemStatus(clist.ItemIndex, "") = clsItemList.Status.FinishedOK

                                frmExp.ShowNextScreen("Level: " & clist.Item(clist.ItemIndex, szColAMP), Drawing.Color.Black, False)
                            End If

                            clist.SetOptimalColWidth()

                            frmMain.SetOutputStatus(0, 0)
                            frmMain.SetOutputStatus(1, 0)

                            ' Forcing RESP_PREV ends the inner loop, since both finish responses
                            ' share this exit.
                            i = frmExp.RESP_PREV
                        End If

                        clist.SetOptimalColWidth()
                    Loop While i <> frmExp.RESP_PREV


            End Select

            ' Any text still in szError after the trial ends the experiment, with that text as the
            ' error result.
            If Len(szError) Then GoTo Error1

            'Pause before the next item
            WaitHP(sWin, 0)    'Reset HP-Clock
            ' The PreStimBreak is also waited between trials; a true result ends the experiment.
            If WaitHP(sWin, INISettings.glPreStimBreak) Then GoTo Exit1

' This label is also the target for rows rejected by a level check. The loop test passes the
' interleave count to NextItem and stops once it returns True.
NextItemExp:    'Go through all item checks again if error occured in PD Level check...
        Loop While Not clist.NextItem(Config.gsNumberInterleaved, -1)
        '=======================================================================================

        clist.SetOptimalColWidth()

        'Print text on status bar
        frmMain.SetStatus("Experiment finished.")

        ' Only the local reference is released; the rows stay in the global ItemList.
        clist = Nothing

' Cancel and Abort both arrive here and return an empty string, the same as normal completion.
Exit1:
        Return ""

' Errors return without stopping output or resetting the subject form; the caller receives the
' text.
Error1:
        Return "Experiment Error: " & szError

    End Function


    Public Sub OnSnapshot()
    End Sub

#End Region


#Region "Communication Events"

    ''' <summary>
    ''' Marks both sides as connected and refreshes the constants page when gblnSettingsForm shows
    ''' that the settings form is open.
    ''' </summary>
    Public Sub OnConnect()
        gblnConnectLeft = True
        gblnConnectRight = True

        'Update the settings constants if frmSettings is visible
        If gblnSettingsForm Then frmSettings.UpdateConstants()
    End Sub


    ''' <summary>
    ''' Only refreshes the settings constants; the connection flags set in OnConnect are left as
    ''' they are.
    ''' </summary>
    Public Sub OnDisconnect()
        'Update the settings constants if frmSettings is visible
        If gblnSettingsForm Then frmSettings.UpdateConstants()
    End Sub

    ''' <summary>
    ''' Handles a message from the output side. SeparateCommand fills szSubDir from szCmd, and only
    ''' 'MIDI' is matched.
    ''' </summary>
    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
        Dim lch As Integer, lKey As Integer
        Dim szSubDir As String = Nothing

        OSC.SeparateCommand(szCmd, szSubDir)

        Select Case szSubDir
            Case "MIDI"
                ' A MIDI message must carry three arguments. With more than three, a message box
                ' appears and arguments 1 and 2 are still read; with fewer, the box appears and
                ' the handler returns.
                If varArgs.Length <> 3 Then
                    MsgBox("MIDI In: 3 parameters expected.")
                    If varArgs.Length < 3 Then Exit Sub
                End If

                ' Channel and key are converted with CInt; values that cannot be converted raise
                ' an exception here.
                lch = CInt(varArgs(1))
                lKey = CInt(varArgs(2))

        End Select

    End Sub

#End Region


    ''' <summary>
    ''' Prepares every stimulus file in WorkDir for the whole item list before a run. The sine types
    ''' generate the silence file and, per row, the tone plus the attenuated copy when the splitter
    ''' is positive; the wav types copy missing files from DataDirectory.Path(0). Files that already
    ''' exist are kept. Some cancel checks go to Error2, which only sets the status text, and others
    ''' to Error1, which shows a message box.
    ''' </summary>
    Public Sub OnCreateAllStimuli()
        Dim i As Integer
        Dim szError As String
        Dim szFile1 As String
        Dim szFile2 As String
        Dim sTmp As String = ""

        ' Invalid parameters stop the run before any file is touched and are reported in a message
        ' box.
        szError = CheckParameters()
        If Len(szError) Then GoTo Error1

        With ItemList

            frmMain.SetProgressbar(0)

            'Build stimulus set
            Select Case INISettings.glExpType
                ' szFile2 starts as 'silence' for the silence file. CreateStimFileNames then
                ' overwrites it for each row with the silence name it derives.
                Case 0, 2   'sine
                    'Generate and save Empty File
                    szFile2 = "silence"

                    If Not CheckStimulationFile(szFile2) Then
                        szError = Create.CreateSilence(szFile2)
                        If Len(szError) Then GoTo Error1
                        frmMain.SetStatus("silence.wav created")
                    Else
                        frmMain.SetStatus("silence.wav already existing")
                    End If

                    Application.DoEvents()
                    If gblnCancel Then
                        szError = "Creating canceled"
                        GoTo Error2
                    End If

                    For i = 0 To .ItemCount - 1
                        .ItemIndex = i
                        ' Here the frequency is passed as a Single, where the experiment code
                        ' passes an Integer.
                        szFile1 = Create.CreateStimFileNames(CSng(.Item(i, "FREQUENCY")), szFile2, sTmp)

                        If Len(szError) > 0 Then
                            GoTo Error1
                        End If

                        Application.DoEvents()
                        If gblnCancel Then
                            szError = "Creating canceled"
                            GoTo Error2
                        End If

                        ' Existing tone files are reported in the status bar rather than
                        ' regenerated, so changed stimulus settings need the old files removed
                        ' first.
                        If Not CheckStimulationFile(szFile1) Then
                            szError = Create.CreateStimulus(szFile1, .Item(i, "FREQUENCY"), 0)
                            If Len(szError) Then GoTo Error1
                        Else
                            frmMain.SetStatus("File: " & szFile1 & " already existing")
                        End If

                        ' The attenuated copy is made only with a positive splitter, using the
                        ' name CreateStimFileNames wrote into sTmp.
                        If Config.gsLevelSplitter > 0 Then
                            If Not CheckStimulationFile(sTmp) Then
                                szError = Create.CreateStimulus(sTmp, .Item(i, "FREQUENCY"), Config.gsLevelSplitter)
                                If Len(szError) Then GoTo Error1
                            Else
                                frmMain.SetStatus("File: " & sTmp & " already existing")
                            End If
                        End If

                        Application.DoEvents()
                        If gblnCancel Then
                            szError = "Creating canceled"
                            GoTo Error1
                        End If

                        ' Progress is (i+1)/ItemCount × 100, for example 37.5 after the third of
                        ' eight rows.
                        frmMain.SetProgressbar(CSng(i + 1) / CSng(.ItemCount) * 100.0F)
                    Next

                ' For the single-file wav types each row's file is copied once; duplicates across
                ' channel rows are skipped because the copy already exists.
                Case 1, 3   'wav
                    'Copy the wav files to the work directory
                    For i = 0 To .ItemCount - 1
                        .ItemIndex = i
                        szFile1 = .Item(i, "WAV FILE")

                        If Not CheckStimulationFile(szFile1) Then
                            If Len(Dir(DataDirectory.Path(0) & "\" & szFile1, FileAttribute.Normal)) > 0 Then
                                FileCopy(DataDirectory.Path(0) & "\" & szFile1, WorkDir & "\" & szFile1)
                                frmMain.SetStatus("Copy file " & szFile1 & " to Work Dir: " & WorkDir)
                            Else
                                szError = "File: " & DataDirectory.Path(0) & "\" & szFile1 & " does not exist!"
                                GoTo Error1
                            End If
                        End If


                        'Check(s)
                        Application.DoEvents()
                        If gblnCancel Then
                            szError = "Creating canceled"
                            GoTo Error1
                        End If

                        frmMain.SetProgressbar(CSng(i + 1) / CSng(.ItemCount) * 100.0F)
                    Next


                ' Type 4 checks and copies both files of each row; the first missing source ends
                ' the run with a message.
                Case 4   'wav left&right
                    For i = 0 To .ItemCount - 1
                        .ItemIndex = i
                        szFile1 = .Item(i, "WAV FILE L")
                        szFile2 = .Item(i, "WAV FILE R")

                        'Check if the stimulus file for the left ear exists in the work directory; if not, copy it!
                        If Not CheckStimulationFile(szFile1) Then
                            If Len(Dir(DataDirectory.Path(0) & "\" & szFile1, FileAttribute.Normal)) > 0 Then
                                FileCopy(DataDirectory.Path(0) & "\" & szFile1, WorkDir & "\" & szFile1)
                                frmMain.SetStatus("Copy file " & szFile1 & " to Work Dir: " & WorkDir)
                            Else
                                szError = "File: " & DataDirectory.Path(0) & "\" & szFile1 & " does not exist!"
                                GoTo Error1
                            End If
                        End If

                        'Check if the stimulus file for the right ear exists in the work directory; if not, copy it!
                        If Not CheckStimulationFile(szFile2) Then
                            If Len(Dir(DataDirectory.Path(0) & "\" & szFile2, FileAttribute.Normal)) > 0 Then
                                FileCopy(DataDirectory.Path(0) & "\" & szFile2, WorkDir & "\" & szFile2)
                                frmMain.SetStatus("Copy file " & szFile2 & " to Work Dir: " & WorkDir)
                            Else
                                szError = "File: " & DataDirectory.Path(0) & "\" & szFile2 & " does not exist!"
                                GoTo Error1
                            End If
                        End If


                        Application.DoEvents()
                        If gblnCancel Then
                            szError = "Creating canceled"
                            GoTo Error1
                        End If

                        frmMain.SetProgressbar(CSng(i + 1) / CSng(.ItemCount) * 100.0F)
                    Next

            End Select

            ' This message appears only when every row was handled without an error or cancel.
            frmMain.SetStatus("All stimuli created.")

        End With

Exit1:
        Exit Sub

Error1:
        MsgBox(szError, MsgBoxStyle.Critical, "Create All Stimuli")
        GoTo Exit1

Error2:
        frmMain.SetStatus("Creating of stimuli canceled!")
        GoTo Exit1

    End Sub

    ''' <summary>
    ''' Plays every row once, in order, through OnStimulateSelected. It waits InterStimBreak between
    ''' rows, updates the progress bar and checks gblnCancel before and after each row. The first
    ''' error shows a message box and stops the run.
    ''' </summary>
    Public Sub OnStimulateAll()
        Dim sWin As Long
        Dim szError As String
        Dim lRow As Integer, lTO As Integer
        Dim szFile1 As String = Nothing
        Dim szFile2 As String = Nothing

        'Check Parameters!
        szError = CheckParameters()
        If Len(szError) Then
            MsgBox("Error on Stimulate All: " & szError, MsgBoxStyle.Critical, "On Stimulate All")
            Exit Sub
        End If

        With ItemList

            frmMain.SetProgressbar(0)

            For lRow = 0 To .ItemCount - 1
                ' There is no break before the first row; every later row waits InterStimBreak
                ' from a freshly reset clock.
                If lRow <> 0 Then
                    WaitHP(sWin, 0)

                    If WaitHP(sWin, INISettings.glInterStimBreak) Then GoTo Exit1

                End If

                '---------------------------------------------------------------------------------------------------------------------------

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo Exit1
                End If

                'Set ItemIndex to perform stimulation of row
                .ItemIndex = lRow

                ' OnStimulateSelected checks the parameters again and stops output itself, so each
                ' row is handled on its own.
                szError = OnStimulateSelected(lRow, lTO, szFile1, szFile2)


                ' The first failing row ends the loop, and its error text is shown in a message
                ' box.
                If Len(szError) Then GoTo Error1

                '-------------------------------------------------------------------

                frmMain.SetProgressbar(CSng(lRow + 1) / CSng(.ItemCount) * 100.0F)
                ' DoEvents lets a cancel arrive before the next row starts.
                Application.DoEvents()

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo Exit1
                End If

                '--------------------------------------------------------------------------------------------------------------------------------

            Next
        End With

        frmMain.SetStatus("All items stimulated.")

Exit1:
        Exit Sub

Error1:
        MsgBox(szError, MsgBoxStyle.Critical, "Stimulate All")

    End Sub


    '------------------------------------------------------------------------------------------------------------------------------

    Public Function GetChannelFromFrequency(ByRef lFreq As Integer, ByRef lCh As Integer, Optional ByRef lCH2 As Integer = -1) As Integer
        ' Returns the index of the Signal Tab entry whose sBandwidth equals lFreq: from gfreqParL
        ' for channel 0, from gfreqParR for channel 1, or −1 when nothing matches or the channel
        ' is not 0 to 2. For channel 2 it writes the right-table index into lCH2 and returns the
        ' left-table index. If the right table has no match, lCH2 keeps the value the caller
        ' passed in.
        Dim i As Integer

        'Determine channel
        If lCh = 0 Then
            ' The search returns the first matching entry, so a frequency listed twice always
            ' resolves to its first entry.
            For i = 0 To Proc.GetUbound(gfreqParL)
                If gfreqParL(i).sBandwidth = lFreq Then
                    Return i
                End If
            Next
        ElseIf lCh = 1 Then
            For i = 0 To Proc.GetUbound(gfreqParR)
                If gfreqParR(i).sBandwidth = lFreq Then
                    Return i
                End If
            Next
        ElseIf lCh = 2 Then
            'Index for the right channel
            For i = 0 To Proc.GetUbound(gfreqParR)
                ' This loop has no early exit, so lCH2 ends up as the last matching right-table
                ' entry.
                If gfreqParR(i).sBandwidth = lFreq Then
                    lCH2 = i
                End If
            Next

            For i = 0 To Proc.GetUbound(gfreqParL)
                If gfreqParL(i).sBandwidth = lFreq Then
                    Return i
                End If
            Next
        End If

        ' Callers treat −1 as not found; GetDBFS turns it into NaN.
        Return -1
    End Function

    Private Function CheckParameters() As String
        ' Checks the settings for INISettings.glExpType and returns the first problem as a message
        ' with the Settings path to fix it, or Nothing when every check passes. Callers test the
        ' result with Len, which gives 0 for Nothing. The frequency checks collect every unlisted
        ' frequency before failing and add the list of valid ones.
        Dim i As Integer, j As Integer
        Dim szS1 As String = Nothing
        Dim szTmp As String = Nothing

        'Check whether experiment variables are defined and valid...

        '-----------------------------------------------------------

        If Config.gsStepSizeBegin < 0 Then
            ' The step-size sign is checked for every type, because the manual types step Amp by
            ' the same value.
            szTmp = "(Initial) Stepsize (" & TStr(Config.gsStepSizeBegin) & ") may not be negative!" & vbNewLine & _
                    "(Settings -> Constants -> (Initial) StepSize)"
            GoTo Exit1
        End If

        Select Case INISettings.glExpType
            Case 0 'sine
                ' Types 0 and 1 check the turnaround counts, since only the adaptive procedure
                ' uses them.
                If Config.glNta < 1 Then
                    szTmp = "Number of Turnarounds (" & TStr(Config.glNta) & ") must be at least 1!" & vbNewLine & _
                            "(Settings -> Constants -> Turnarounds)"
                    GoTo Exit1
                End If

                If Config.glNtaCalc < 1 Then
                    szTmp = "Number of Turnarounds for Calculation (" & TStr(Config.glNtaCalc) & ") must be at least 1!" & vbNewLine & _
                            "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo Exit1
                End If

                ' The calculation count cannot exceed the turnarounds recorded per item: 6 of 8
                ' passes, 9 of 8 fails.
                If Config.glNtaCalc > Config.glNta Then
                    szTmp = "Number of Turnarounds (" & TStr(Config.glNta) & ") may not be less than Number of Turnarounds for Calculation (" & TStr(Config.glNtaCalc) & ")!" & vbNewLine & _
                    "(Settings -> Constants -> Turnarounds)" & vbNewLine & _
                    "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo Exit1
                End If

                If Config.gsStepSizeEnd < 0 Then
                    szTmp = "Minimum Step size (" & TStr(Config.gsStepSizeEnd) & ") may not be negative!" & vbNewLine & _
                            "(Settings -> Constants -> Min. Step Size)"
                    GoTo Exit1
                End If

                ' Only the upper bound is checked here; OnLoad defines the constant with limits 0
                ' and 1.
                If Config.gsStepSizeFactor > 1 Then
                    szTmp = "Factor to decrease Stepsize (" & TStr(Config.gsStepSizeFactor) & ") must be between 0 and 1!" & vbNewLine & _
                            "(Settings -> Constants -> Factor to decrease Step)"
                    GoTo Exit1
                End If

                If Config.gsStimDur < 1 Then
                    szTmp = "Stimulus Duration (" & TStr(Config.gsStimDur) & " ms) too short!" & vbNewLine & _
                            "(Settings -> Constants -> Stimulus Duration)"
                    GoTo Exit1
                End If

                ' For example, a ramp of 30 ms needs at least 60 ms, so 260 passes and 50 fails.
                If Config.gsStimDur < (Config.gsRampDur * 2) Then
                    szTmp = "Stimulus Duration must be longer than 2x ramp duration!" & vbNewLine & _
                            "(Settings -> Constants -> Stimulus Duration)" & vbNewLine & _
                            "(Settings -> Constants -> Ramp Duration)"
                    GoTo Exit1
                End If

                If Config.gsRampDur < 0 Then
                    szTmp = "Ramp Duration (" & TStr(Config.gsRampDur) & " ms) may not be negative!" & vbNewLine & _
                            "(Settings -> Constants -> Ramp Duration)"
                    GoTo Exit1
                End If

                If Config.gsLevelSplitter < 0 Then
                    szTmp = "Level Splitter (" & TStr(Config.gsLevelSplitter) & ") may not be negative!" & vbNewLine & _
                            "(Settings -> Constants -> Level Splitter)"
                    GoTo Exit1
                End If

                ' This check exists only for type 0, although NextItem receives the value for
                ' every type.
                If Config.gsNumberInterleaved < 1 Then
                    szTmp = "Number of interleaved items must not at least 1!" & vbNewLine & _
                            "(1: No items interleaved)" & vbNewLine & _
                            "(Settings -> Constants -> Number of Interleaved Items)"
                    GoTo Exit1
                End If

                ' At least one ear must list frequencies. A side that lists frequencies while its
                ' Signal Tab table is empty fails immediately.
                If IsNothing(Config.gFreqL) And IsNothing(Config.gFreqR) Then
                    szTmp = "No frequencies defined in variables!"
                    GoTo Exit1
                Else
                    If Not IsNothing(Config.gFreqL) Then
                        'Check Frequencies if they are listed in frmsignal
                        For i = 0 To Config.gFreqL.Length - 1
                            ' For each frequency, szS1 starts as its label and is cleared when a
                            ' match is found, so only unmatched ones are added to szTmp; a missing
                            ' 3000 adds the line '3000 Hz'.
                            If Proc.GetUbound(gfreqParL) >= 0 Then
                                szS1 = TStr(CInt(Config.gFreqL(i))) & " Hz"
                                For j = 0 To Proc.GetUbound(gfreqParL)
                                    If Config.gFreqL(i) = gfreqParL(j).sBandwidth Then
                                        szS1 = ""
                                        Exit For
                                    End If
                                Next
                                If Len(szS1) Then szTmp = szTmp & vbNewLine & szS1
                            Else
                                szTmp = "No frequencies defined for the LEFT channel in Signal Tab!"
                                GoTo Exit1
                            End If
                        Next

                        'Display error if frequency not defined in frmsignal and exit function
                        If Len(szTmp) Then
                            ' szS1 is reused to list every valid frequency of that table,
                            ' comma-separated, for the message.
                            For j = 0 To Proc.GetUbound(gfreqParL)
                                If j = 0 Then
                                    szS1 = TStr(gfreqParL(j).sBandwidth) & " Hz"
                                Else
                                    szS1 = szS1 & ", " & TStr(gfreqParL(j).sBandwidth) & " Hz"
                                End If
                            Next

                            szTmp = "One or more frequencies in the current item list for the LEFT channel are not defined in Signal Tab: " & _
                                     szTmp & vbNewLine & vbNewLine & _
                                     "Please define all those frequencies in Signal Tab or use only valid values: " & vbNewLine & szS1
                            GoTo Exit1
                        End If
                    End If

                    If Not IsNothing(Config.gFreqR) Then
                        'Check Frequencies if they are listed in frmsignal
                        For i = 0 To Config.gFreqR.Length - 1
                            If Proc.GetUbound(gfreqParR) >= 0 Then
                                szS1 = TStr(CInt(Config.gFreqR(i))) & " Hz"
                                For j = 0 To Proc.GetUbound(gfreqParR)
                                    If Config.gFreqR(i) = gfreqParR(j).sBandwidth Then
                                        szS1 = ""
                                        Exit For
                                    End If
                                Next
                                If Len(szS1) Then szTmp = szTmp & vbNewLine & szS1
                            Else
                                szTmp = "No frequencies defined for the RIGHT channel in Signal Tab!"
                                GoTo Exit1
                            End If
                        Next

                        'Display error if frequency not defined in frmsignal and exit function
                        If Len(szTmp) Then
                            For j = 0 To Proc.GetUbound(gfreqParR)
                                If j = 0 Then
                                    szS1 = TStr(gfreqParR(j).sBandwidth) & " Hz"
                                Else
                                    szS1 = szS1 & ", " & TStr(gfreqParR(j).sBandwidth) & " Hz"
                                End If
                            Next

                            szTmp = "One or more frequencies in the current item list for the RIGHT channel are not defined in Signal Tab: " & _
                                     szTmp & vbNewLine & vbNewLine & _
                                     "Please define all those frequencies in Signal Tab or use only valid values: " & vbNewLine & szS1
                            GoTo Exit1
                        End If
                    End If
                End If

            ' The adaptive wav type checks the turnaround and step settings like type 0, then the
            ' wav-specific inputs.
            Case 1 'wav
                If Config.glNta < 1 Then
                    szTmp = "Number of Turnarounds (" & TStr(Config.glNta) & ") must be at least 1!" & vbNewLine & _
                            "(Settings -> Constants -> Turnarounds)"
                    GoTo Exit1
                End If

                If Config.glNtaCalc < 1 Then
                    szTmp = "Number of Turnarounds for Calculation (" & TStr(Config.glNtaCalc) & ") must be at least 1!" & vbNewLine & _
                            "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo Exit1
                End If

                If Config.glNtaCalc > Config.glNta Then
                    szTmp = "Number of Turnarounds (" & TStr(Config.glNta) & ") may not be less than Number of Turnarounds for Calculation (" & TStr(Config.glNtaCalc) & ")!" & vbNewLine & _
                    "(Settings -> Constants -> Turnarounds)" & vbNewLine & _
                    "(Settings -> Constants -> Turnarounds for Calculation)"
                    GoTo Exit1
                End If

                If Config.gsStepSizeEnd < 0 Then
                    szTmp = "Minimum Step size (" & TStr(Config.gsStepSizeEnd) & ") may not be negative!" & vbNewLine & _
                            "(Settings -> Constants -> Min. Step Size)"
                    GoTo Exit1
                End If

                If Config.gsStepSizeFactor > 1 Then
                    szTmp = "Factor to decrease Step (" & TStr(Config.gsStepSizeFactor) & ") must be between 0 and 1!" & vbNewLine & _
                            "(Settings -> Constants -> Factor to decrease Step)"
                    GoTo Exit1
                End If


                ' The wav types use the global offset as the dB FS start level, so it must lie
                ' within −130…0.
                If Config.gsLevelOffset > 0 Or Config.gsLevelOffset < -130 Then
                    szTmp = "Global Start Level (" & TStr(Config.gsLevelOffset) & " dB FS) is out of range (-130 ... 0 dB FS)!"
                    GoTo Exit1
                End If

                If IsNothing(Config.gWavFile) Then
                    szTmp = "No wav/wave files defined!" & vbNewLine & _
                            "(Settings -> Variables)"
                    GoTo Exit1
                End If

                If IsNothing(Config.gCh) Then
                    szTmp = "No Channels defined!" & vbNewLine & _
                            "(Settings -> Variables)"
                    GoTo Exit1
                End If


            ' The manual sine type skips the turnaround and step-factor checks, which only the
            ' adaptive procedure uses.
            Case 2 'sine
                If Config.gsStimDur < 1 Then
                    szTmp = "Stimulus Duration (" & TStr(Config.gsStimDur) & " ms) too short!" & vbNewLine & _
                            "(Settings -> Constants -> Stimulus Duration)"
                    GoTo Exit1
                End If

                If Config.gsStimDur < (Config.gsRampDur * 2) Then
                    szTmp = "Stimulus Duration must be longer than 2x ramp duration!" & vbNewLine & _
                            "(Settings -> Constants -> Stimulus Duration)" & vbNewLine & _
                            "(Settings -> Constants -> Ramp Duration)"
                    GoTo Exit1
                End If

                If Config.gsRampDur < 0 Then
                    szTmp = "Ramp Duration (" & TStr(Config.gsRampDur) & " ms) may not be negative!" & vbNewLine & _
                            "(Settings -> Constants -> Ramp Duration)"
                    GoTo Exit1
                End If

                If Config.gsLevelSplitter < 0 Then
                    szTmp = "Level Splitter (" & TStr(Config.gsLevelSplitter) & ") may not be negative!" & vbNewLine & _
                            "(Settings -> Constants -> Level Splitter)"
                    GoTo Exit1
                End If

                If IsNothing(Config.gFreqL) And IsNothing(Config.gFreqR) Then
                    szTmp = "No frequencies defined in variables!"
                    GoTo Exit1
                End If

                'Check if every frequency is defined in the Signal Tab
                If Not IsNothing(Config.gFreqL) Then
                    For i = 0 To Config.gFreqL.Length - 1
                        If Proc.GetUbound(gfreqParL) > -1 Then
                            szS1 = TStr(CInt(Config.gFreqL(i))) & " Hz"
                            For j = 0 To Proc.GetUbound(gfreqParL)
                                If Config.gFreqL(i) = gfreqParL(j).sBandwidth Then
                                    szS1 = ""
                                    Exit For
                                End If
                            Next
                            If Len(szS1) Then szTmp = szTmp & vbNewLine & szS1
                        Else
                            szTmp = "No frequencies defined for the LEFT channel in Signal Tab!"
                            GoTo Exit1
                        End If
                    Next
                End If

                'display error if frequency not defined in frmsignal and exit function
                If Len(szTmp) Then
                    ' The left-side report is built before the right list is checked, so problems
                    ' on the left are reported first and stop the check.
                    For j = 0 To Proc.GetUbound(gfreqParL)
                        If j = 0 Then
                            szS1 = TStr(gfreqParL(j).sBandwidth) & " Hz"
                        Else
                            szS1 = szS1 & ", " & TStr(gfreqParL(j).sBandwidth) & " Hz"
                        End If
                    Next
                    szTmp = "One or more frequencies in the current item list for the LEFT channel are not defined in Signal Tab: " & _
                             szTmp & vbNewLine & vbNewLine & _
                             "Please define all those frequencies in Signal Tab or use only valid values: " & vbNewLine & szS1
                    GoTo Exit1
                End If

                If Not IsNothing(Config.gFreqR) Then
                    For i = 0 To Config.gFreqR.Length - 1
                        If Proc.GetUbound(gfreqParR) > -1 Then
                            szS1 = TStr(CInt(Config.gFreqR(i))) & " Hz"
                            For j = 0 To Proc.GetUbound(gfreqParR)
                                If Config.gFreqR(i) = gfreqParR(j).sBandwidth Then
                                    szS1 = ""
                                    Exit For
                                End If
                            Next
                            If Len(szS1) Then szTmp = szTmp & vbNewLine & szS1
                        Else
                            szTmp = "No frequencies defined for the RIGHT channel in Signal Tab!"
                            GoTo Exit1
                        End If
                    Next
                End If
                'display error if frequency not defined in frmsignal and exit function
                If Len(szTmp) Then
                    For j = 0 To Proc.GetUbound(gfreqParR)
                        If j = 0 Then
                            szS1 = TStr(gfreqParR(j).sBandwidth) & " Hz"
                        Else
                            szS1 = szS1 & ", " & TStr(gfreqParR(j).sBandwidth) & " Hz"
                        End If
                    Next
                    szTmp = "One or more frequencies in the current item list for the RIGHT channel are not defined in Signal Tab: " & _
                             szTmp & vbNewLine & vbNewLine & _
                             "Please define all those frequencies in Signal Tab or use only valid values: " & vbNewLine & szS1
                    GoTo Exit1
                End If


            ' The manual wav mono type checks only the start level, the file list and the channel
            ' list.
            Case 3 'wav
                If Config.gsLevelOffset > 0 Or Config.gsLevelOffset < -130 Then
                    szTmp = "Global Start Level (" & TStr(Config.gsLevelOffset) & " dB FS) is out of range (-130 ... 0 dB FS)!"
                    GoTo Exit1
                End If

                If IsNothing(Config.gWavFile) Then
                    szTmp = "No wav/wave files defined!" & vbNewLine & _
                            "(Settings -> Variables)"
                    GoTo Exit1
                End If

                If IsNothing(Config.gCh) Then
                    szTmp = "No Channels defined!" & vbNewLine & _
                            "(Settings -> Variables)"
                    GoTo Exit1
                End If
                'excluded max check for wav file, because tone level range (max value) is unknown.

            Case 4 'wav left&right
                ' Type 4 checks the offset, then that both file lists exist, then that they pair
                ' up.
                If Config.gsLevelOffset > 0 Or Config.gsLevelOffset < -130 Then
                    szTmp = "Global Start Level (" & TStr(Config.gsLevelOffset) & " dB FS) is out of range (-130 ... 0 dB FS)!"
                    GoTo Exit1
                End If

                If IsNothing(Config.gWavFile) Then
                    szTmp = "No wav/wave files Left defined!" & vbNewLine & _
                    "(Settings -> Variables)"
                    GoTo Exit1
                End If

                If IsNothing(Config.gWavFileR) Then
                    szTmp = "No wav/wave files Right defined!" & vbNewLine & _
                    "(Settings -> Variables)"
                    GoTo Exit1
                End If

                ' Type 4 pairs left file i with right file i. Extra right files are allowed and
                ' are not used by OnCreateItemList.
                If Config.gWavFileR.Length < Config.gWavFile.Length Then
                    szTmp = "Fewer wav/wave files Right than Left defined!" & vbNewLine & _
                    "(Settings -> Variables)"
                    GoTo Exit1
                End If

                'excluded max check for wav file, because tone level range (max value) is unknown.
        End Select

Exit1:
        Return szTmp
    End Function

    'Function returns dBFS level of an item; used to evaluate if stimulus exists and to present the stimulus
    Public Function GetDBFS(ByRef sLevel As Double, ByRef lFreq As Integer, Optional ByRef lCh As Integer = 0, Optional ByRef sLevel2 As Double = -1) As Double
        ' Converts a dB HL level to dB FS as sLevel + sCenterFreq − sSPLOffset of the matching
        ' table entry, rounded to two decimals; for example, 30 with sCenterFreq −90 and
        ' sSPLOffset 5 gives −65. Channel 0 uses gfreqParL and channel 1 uses gfreqParR. Channel 2
        ' returns the left value and writes the right value into sLevel2. A missing entry or any
        ' other channel gives NaN, which callers test with Double.IsNaN.
        Dim lFrq1 As Integer, lFrq2 As Integer = -1
        lFrq1 = GetChannelFromFrequency(lFreq, lCh, lFrq2)
        ' sLevel2 is NaN on every path except a successful channel-2 lookup, so callers reading it
        ' for a single channel get NaN.
        sLevel2 = Double.NaN

        If lCh = 0 Then
            If lFrq1 = -1 Then
                Return Double.NaN
            Else
                Return Round(sLevel + gfreqParL(lFrq1).sCenterFreq - _
                             gfreqParL(lFrq1).sSPLOffset, 2)
            End If
        ElseIf lCh = 1 Then
            If lFrq1 = -1 Then
                Return Double.NaN
            Else
                Return Round(sLevel + gfreqParR(lFrq1).sCenterFreq - _
                             gfreqParR(lFrq1).sSPLOffset, 2)
            End If
        ElseIf lCh = 2 Then
            ' Channel 2 needs matches in both tables; a frequency missing on either side makes the
            ' whole result NaN.
            If lFrq1 = -1 Or lFrq2 = -1 Then
                Return Double.NaN
            Else
                sLevel2 = Round(sLevel + gfreqParR(lFrq2).sCenterFreq - _
                                gfreqParR(lFrq2).sSPLOffset, 2)
                Return Round(sLevel + gfreqParL(lFrq1).sCenterFreq - _
                         gfreqParL(lFrq1).sSPLOffset, 2)
            End If
        Else
            Return Double.NaN
        End If
    End Function

    ''' <summary>
    ''' Gives the display name for channel codes 0, 1 and 2, or an empty string for any other value.
    ''' It takes a Single, so callers convert the Channel column with CSng first.
    ''' </summary>
    Public Function GetChName(ByVal sCh As Single) As String
        If sCh = 0 Then
            Return "Left"
        ElseIf sCh = 1 Then
            Return "Right"
        ElseIf sCh = 2 Then
            Return "Left+Right"
        Else
            Return ""
        End If
    End Function


End Module
