' Configures and runs an auditory localization experiment with a target and a precursor or
' postcursor. OnLoad must run first: it sizes and fills the shared gconstExp and gvarExp arrays,
' defines the result columns of ItemList and registers the EventsSettings callbacks.
' OnCreateItemList expands every variable list into one item per combination. OnStimulateSelected,
' OnStimulateAll and OnCreateAllStimuli build files through Create.CreateStimulus and play them on
' Output. OnStartExperiment drives the tracked trial loop: reference position, playback, an
' optional movement check with acoustic feedback and repeat, then the pointing response, which is
' written back into the item list.
Imports ExpSuite.Create

Module Events

    Public Sub OnLoad()
        Dim lChan As Integer

        glExpHUIID = 0
        ' Only type 0 is defined here, and OnCreateItemList only fills items for type 0.
        gszExpTypeNames(0) = "Contextual Localization"

        ' OnExpShow sizes its button and key arrays from this count and writes indices 0 and 1, so
        ' the value must stay at least 2; the response loops of OnStartExperiment accept statuses
        ' 0 to this count minus one.
        glExpAFC(0) = 2 'numeric
        glExpIFC(0) = 2       'numeric
        glExpMode(0) = 3      'numeric

        'Add columns for results list
        ItemList.Reset()
        ' Other methods address these columns by name, some in upper case ("INDEX", "RESPONSE
        ' AZIMUTH", "REPETITIONS"), so renaming a column here breaks those reads and writes.
        ItemList.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)
        'Target parameters
        ItemList.AddCol("CF_T", clsItemList.ItemListFlags.ifMin, "", 0, 0)
        ItemList.AddCol("ILD_T", clsItemList.ItemListFlags.ifNumeric, "dB", 0, 0)
        ItemList.AddCol("ITD_T", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
        ItemList.AddCol("Level_T", clsItemList.ItemListFlags.ifNumeric + clsItemList.ItemListFlags.ifMax, "", 0, 0)
        ItemList.AddCol("Dur_T", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("Type_T", clsItemList.ItemListFlags.ifString, "", 0, 0)
        'Precursor parameters
        ItemList.AddCol("CF_P", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("ILD_P", clsItemList.ItemListFlags.ifString, "", 0, 0)
        ItemList.AddCol("ITD_P", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
        ItemList.AddCol("Level_P", clsItemList.ItemListFlags.ifNumeric + clsItemList.ItemListFlags.ifMax, "", 0, 0)

        ' Response Azimuth and Response Time are not taken from variables; OnStartExperiment
        ' writes them after each pointing response.
        ItemList.AddCol("Response Azimuth", clsItemList.ItemListFlags.ifNumeric, "deg", 0, 0)
        ItemList.AddCol("Response Time", clsItemList.ItemListFlags.ifNumeric, "ms", 0, 0)

        ' Gap_T_P and Rep_number are filled from gvarExp(10) and gvarExp(11), and both also feed
        ' the playback timeout.
        ItemList.AddCol("Gap_T_P", clsItemList.ItemListFlags.ifString, "", 0, 0)

        ItemList.AddCol("Rep_number", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)

        ' Repetitions counts how often an item was replayed because the subject left the reference
        ' position during playback; OnStartExperiment adds one per replay.
        ItemList.AddCol("Repetitions", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)

        ItemList.AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0, 0)

        ' Entry i runs Result.Execute(i): the list that EventsSettings.OnSet sets for type 0.
        frmMain.SetResultList("Plot Trading Ratio (Constant ITD);Plot Trading Ratio (Constant ILD);Plot Response Azimuths;Close All Figures;Set Tracker Offsets;" _
        & "Tracker Test;Test warning tone for 'out of reference';Show RMS Error;Show Bias;Plot Bias")

        ' Indices 0..12; this experiment defines 0..8, and 9..12, which EventsSettings and Result
        ' read, stay disabled. Other code reads these constants by number: 0 Dur_P, 4 Rep_Gap, 5
        ' feedback offset, 6 post-stimulus check and 7 minimum onset interval. Reordering the
        ' entries breaks those reads.
        ReDim gconstExp(12)
        ' CheckParameters skips only entries whose Flags equal vfDisabled exactly, so these four
        ' slots need no value.
        For lChan = 9 To 12 : gconstExp(lChan).Flags = VariableFlags.vfDisabled : Next
        lChan = 0
        ' Dur_P is added to Rep_Gap and multiplied by Rep_number in the timeout that
        ' OnStimulateSelected and OnStartExperiment pass to Output.WaitForReady.
        gconstExp(lChan).szName = "Dur_P"
        gconstExp(lChan).szUnit = "ms"
        gconstExp(lChan).varDefault = "200"
        gconstExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin
        gconstExp(lChan).dMin = 1

        lChan = 1
        ' vfMin and vfMax with 0 and 1 limit this switch to those two values.
        gconstExp(lChan).szName = "Type_P"
        gconstExp(lChan).szUnit = "0 / 1"
        gconstExp(lChan).szDescription = "0=interaurally correlated" & vbNewLine & _
        "1=interaurally uncorrelated"
        gconstExp(lChan).varDefault = "0"
        gconstExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfStrings
        gconstExp(lChan).dMin = 0
        gconstExp(lChan).dMax = 1
        lChan = 2
        gconstExp(lChan).szName = "ramp"
        gconstExp(lChan).szUnit = "ms"
        gconstExp(lChan).varDefault = "50"
        gconstExp(lChan).Flags = VariableFlags.vfNumeric
        lChan = 3
        gconstExp(lChan).szName = "P_mode"
        gconstExp(lChan).szUnit = "0 / 1"
        gconstExp(lChan).szDescription = "0=precursor" & vbNewLine & _
        "1=postcursor"
        gconstExp(lChan).varDefault = "0"
        gconstExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfStrings
        gconstExp(lChan).dMin = 0
        gconstExp(lChan).dMax = 1
        lChan = 4
        ' Rep_Gap joins Dur_P in the timeout sum, (Rep_Gap + Dur_P) times Rep_number.
        gconstExp(lChan).szName = "Rep_Gap"
        gconstExp(lChan).szUnit = "ms"
        gconstExp(lChan).varDefault = "80"
        gconstExp(lChan).Flags = VariableFlags.vfNumeric

        lChan = 5
        ' PlayAcousticFeedback waits this value in 10 ms steps after muting, and OnStartExperiment
        ' plays feedback before playback only when it is above 0. With the default 50 the wait
        ' loop runs 50 \ 10 + 1 = 6 times, about 60 ms plus event handling.
        gconstExp(lChan).szName = "Offset acoustic feedback (out of ref)"
        gconstExp(lChan).szDescription = "0: disable / otherwise: Play acoustic feedback with a time offset of this value, " & _
            "if the subject was outside reference tolerance window, during the stimulation." & _
            vbNewLine & vbNewLine & _
            "Feedback file: 'outsidereference[sampling rate].wav' in application folder," & vbNewLine & _
            "example: outsidereference48000.wav, for 48000 Hz sampling rate." & vbNewLine & vbNewLine & _
            "Define amplitude for acoustic feedback in Settings -> Signal tab."
        gconstExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfStrings Or VariableFlags.vfMin
        gconstExp(lChan).varDefault = "50"
        gconstExp(lChan).szUnit = "ms"
        gconstExp(lChan).dMin = 0

        lChan = 6
        ' OnStartExperiment compares the value with the string "1" exactly, so any other text,
        ' such as "1.0", turns the check off.
        gconstExp(lChan).szName = "Check reference position after playing"
        gconstExp(lChan).szDescription = "0: disable" & vbNewLine & "1: enable" & vbNewLine & _
            "Check if subject moved during stimulus being played on reference position"
        gconstExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfStrings Or VariableFlags.vfMin Or VariableFlags.vfMax
        gconstExp(lChan).varDefault = "1"
        gconstExp(lChan).szUnit = "0 / 1"
        gconstExp(lChan).dMin = 0
        gconstExp(lChan).dMax = 1

        lChan = 7
        ' Measured in OnStartExperiment from the moment just before the previous StartStimulation;
        ' the first trial never waits, because that moment starts at the earliest date.
        gconstExp(lChan).szName = "Min. duration between stimulation onsets"
        gconstExp(lChan).szDescription = "Min. time interval between starting one stimulus, and the next one." & _
            " Set to '0' to disable."
        gconstExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfStrings Or VariableFlags.vfMin
        gconstExp(lChan).varDefault = "0"
        gconstExp(lChan).szUnit = "ms"
        gconstExp(lChan).dMin = 0

        lChan = 8
        gconstExp(lChan).szName = "Transposed"
        gconstExp(lChan).szUnit = "0 / 1"
        gconstExp(lChan).szDescription = "0=noise signals" & vbNewLine & _
        "1=transposed noise signals"
        gconstExp(lChan).varDefault = "0"
        gconstExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfStrings
        gconstExp(lChan).dMin = 0
        gconstExp(lChan).dMax = 1

        ' Twelve variables, slots 0 to 11; OnCreateItemList multiplies and nests over all twelve,
        ' so each slot must exist and hold a value.
        ReDim gvarExp(11)
        lChan = 0
        gvarExp(lChan).szName = "CF_T"
        gvarExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfDescription
        gvarExp(lChan).dMin = 0
        gvarExp(lChan).szUnit = "Hz"
        ' Defaults are text, and a list of several values is written with ";" between them, as in
        ' ILD_T below.
        gvarExp(lChan).szDefault = "4000"
        lChan = 1
        gvarExp(lChan).szName = "ILD_T"
        gvarExp(lChan).szUnit = "dB"
        ' Seven values; with every other variable at a single value, OnCreateItemList creates
        ' seven items.
        gvarExp(lChan).szDefault = "-12;-8;-4;0;4;8;12"
        lChan = 2
        gvarExp(lChan).szName = "ITD_T"
        ' ITD values are in microseconds and are divided by 1000 before entering the millisecond
        ' timeout.
        gvarExp(lChan).szDefault = "10000"
        gvarExp(lChan).szUnit = "us"
        lChan = 3
        gvarExp(lChan).szName = "Level_T"
        gvarExp(lChan).szDefault = "-30"
        gvarExp(lChan).szUnit = "dB FS"
        ' vfMax with dMax 0 keeps the level at or below 0 dB FS, and vfNegative allows values
        ' below zero.
        gvarExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMax Or VariableFlags.vfNegative
        gvarExp(lChan).dMax = 0
        lChan = 4
        gvarExp(lChan).szName = "Dur_T"
        gvarExp(lChan).szDefault = "200"
        gvarExp(lChan).szUnit = "ms"
        lChan = 5
        gvarExp(lChan).szName = "Type_T"
        gvarExp(lChan).szDefault = "0"
        gvarExp(lChan).szDescription = "0=pure tone, 1=noise"
        lChan = 6
        gvarExp(lChan).szName = "CF_P"
        gvarExp(lChan).szDefault = "4000"
        gvarExp(lChan).szUnit = "Hz"
        lChan = 7
        gvarExp(lChan).szName = "ILD_P"
        gvarExp(lChan).szDefault = "-6"
        gvarExp(lChan).szUnit = "dB"
        gvarExp(lChan).szDescription = "-1000: no precursor"
        lChan = 8
        gvarExp(lChan).szName = "ITD_P"
        gvarExp(lChan).szDefault = "20000"
        gvarExp(lChan).szUnit = "us"
        lChan = 9
        gvarExp(lChan).szName = "Level_P"
        gvarExp(lChan).szDefault = "-30"
        gvarExp(lChan).szUnit = "dB FS"
        gvarExp(lChan).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMax Or VariableFlags.vfNegative
        gvarExp(lChan).dMax = 0
        lChan = 10
        gvarExp(lChan).szName = "Gap_T_P"
        gvarExp(lChan).szDefault = "50"
        gvarExp(lChan).szUnit = "ms"
        lChan = 11
        ' The timeout uses Math.Max(1, Rep_number), so 0 is treated as a single repetition.
        gvarExp(lChan).szName = "Rep_number"
        gvarExp(lChan).szDefault = "2"
        gvarExp(lChan).szUnit = "ms"

        ' Also part of the feedback file name that OnStartExperiment builds:
        ' outsidereference96000.wav at this rate.
        glSamplingRate = 96000 'sampling rate in Hz

        SignalDefault(0, -50, 0, 25, 125, 0, 0, 21)
        SignalDefault(1, -50, 0, 25, 125, 0, 0, 21)

        'INI data
        glPreStimVisu = 300

        ' From here on, frmSettings calls these EventsSettings handlers when settings are set,
        ' loaded, changed, switched to another experiment type or given another output device.
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        frmSettings.SetOnChangeCallback(AddressOf EventsSettings.OnChange)
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)
        frmSettings.SetOnOutputDeviceChangeCallback(AddressOf EventsSettings.OnOutputDeviceChange)
    End Sub

    ' lVolume: a volume that Result passes; the amplitudes of the Signal tab set the volume.
    Function PlayAcousticFeedback(ByVal szFileName As String, Optional ByVal lVolume As Integer = 0) As String
        Dim lTO As Integer, szReturn As String
        Dim dAmp As Double
        ' Errors come back as text, never as exceptions; callers append the result to szError and
        ' treat any non-empty string as a failure.
        If Not IO.File.Exists(AppResourcesDirectory & "\" & szFileName) Then
            Return "Feedback file '" & szFileName & "' not existing!" & vbNewLine & vbNewLine & "Resources folder: " & _
        vbNewLine & AppResourcesDirectory
        End If

        ' The louder channel after subtracting its SPL offset decides. Example: left -20 with
        ' offset 5 gives -25, right -10 with offset 0 gives -10; the maximum is -10, which is not
        ' above 0, so playback goes on.
        dAmp = Math.Max(gfreqParL(0).sAmp - gfreqParL(0).sSPLOffset, gfreqParR(0).sAmp - gfreqParR(0).sSPLOffset)
        'Check 
        If dAmp > 0 Then
            Return "Amplitude for '" & szFileName & "' too high: " & TStr(gfreqParL(0).sAmp - gfreqParL(0).sSPLOffset) & _
                    " / " & TStr(gfreqParR(0).sAmp - gfreqParR(0).sSPLOffset) & " dB FS"
        End If

        'Mute all output and enable manual amplitude
        Output.Send("/DAC/SetVol/*", 0)
        ' Lets the mute take effect before the offset wait starts.
        Application.DoEvents()

        ' Waits about the feedback offset of constant 5 in 10 ms steps. An empty or non-numeric
        ' value yields 0 through Val and gives a single 10 ms step.
        For lTO = 0 To CInt(Val(gconstExp(5).varValue)) \ 10
            System.Threading.Thread.Sleep(10)
            Application.DoEvents()
        Next

        'Set amplitude for feedback
        Application.DoEvents()
        ' The level sent is amplitude minus SPL offset plus 100; a left amplitude of -20 with
        ' offset 5 sends 75. Unity mode addresses outputs 0 and 1, while acoustical mode addresses
        ' the headphone player channels after converting them from 1-based to 0-based.
        If STIM.GenerationMode = STIM.GENMODE.genAcousticalUnity Then
            Output.Send("/DAC/SetVol/0", gfreqParL(0).sAmp - gfreqParL(0).sSPLOffset + 100)
            Output.Send("/DAC/SetVol/1", gfreqParR(0).sAmp - gfreqParR(0).sSPLOffset + 100)
        ElseIf STIM.GenerationMode = STIM.GENMODE.genAcoustical Then
            Output.Send("/DAC/SetVol/" & TStr(glPlayerHPLeft - 1), gfreqParL(0).sAmp - gfreqParL(0).sSPLOffset + 100)
            Output.Send("/DAC/SetVol/" & TStr(glPlayerHPRight - 1), gfreqParR(0).sAmp - gfreqParR(0).sSPLOffset + 100)
        Else
            Return "Stimulation type not supported."
        End If

        Application.DoEvents()
        'Load file
        szReturn = Output.LoadStimulationFile(AppResourcesDirectory & "\" & szFileName, AppResourcesDirectory & "\" & szFileName, 0, 0)
        ' Output is muted again before the error returns, so nothing can play at the feedback
        ' level.
        If Len(szReturn) Then
            Output.Send("/DAC/SetVol/*", 0)
            Return szReturn        'Send error
        End If
        Application.DoEvents()
        ' A cancel returns an empty string, which callers take as success.
        If gblnCancel Then Return ""
        'Start
        szReturn = Output.StartStimulation()
        ' The status line reports the levels before the start result is checked, so it appears
        ' even when the start fails.
        frmMain.SetStatus("Stimulating '" & szFileName & "' with " & TStr(gfreqParL(0).sAmp - gfreqParL(0).sSPLOffset) & _
                " / " & TStr(gfreqParR(0).sAmp - gfreqParR(0).sSPLOffset) & " dB FS")
        If Len(szReturn) Then
            If Len(szReturn) Then
                Output.Send("/DAC/SetVol/*", 0)
                Return szReturn
            End If
        Else
            'Wait
            szReturn = Output.WaitForReady(2000, 0)
            If Len(szReturn) Then
                If Len(szReturn) Then
                    Output.Send("/DAC/SetVol/*", 0)
                    Return szReturn
                End If
            End If
        End If
        ' On success the volume stays at the feedback level; the stimulus paths set their own
        ' volume again before the next file is loaded.
        Return ""
    End Function

    '-----------------------------------------------
    '
    'Name:	OnExpShow
    'Type:	Event
    'Desc:	Show the experiment window
    '
    'Parm:	Type: type of experiment
    '		rectPos: position and size of window on screen
    '		Flags: reserved for future use
    '	
    '-----------------------------------------------
    Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)
        Dim lResponseKeys() As Integer, szReturn As String
        Dim lResponseButtons() As Integer
        Dim szResponses() As String = Nothing   'Response button names

        ' Sets up the experiment form with the mode, AFC and IFC counts that OnLoad stored for
        ' this type; on failure the form is not shown.
        szReturn = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If Len(szReturn) Then
            MsgBox(szReturn, MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' Response names are stored as a single string separated by ";".
        szResponses = Split(gszExpResponseNames(lType), ";")
        frmExp.SetResponseNames(szResponses, Nothing, Nothing, Nothing)

        ' Both arrays are sized from the AFC count and indices 0 and 1 are written directly, so
        ' this needs a count of at least 2. Both buttons get 6, and both keys and the two extra
        ' keys are F3.
        ReDim lResponseButtons(glExpAFC(lType) - 1)
        lResponseButtons(0) = 6
        lResponseButtons(1) = 6
        frmExp.SetResponseButtons(lResponseButtons, 0, STIM.LOUDNESS.ltxSmallest)

        ReDim lResponseKeys(glExpAFC(lType) - 1)
        lResponseKeys(0) = Keys.F3
        lResponseKeys(1) = Keys.F3

        frmExp.SetResponseKeys(lResponseKeys, Keys.F3, Keys.F3)
        frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Black)
        frmExp.Show()
        ' Position and size are applied after Show, from the rectangle the caller passed.
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)
    End Sub

    Function CheckParameters(Optional ByVal bConstantsVariablesOnly As Boolean = False) As String
        Dim szError As String, lChan As Integer
        szError = ""
        For lChan = 0 To gvarExp.Length - 1
            ' For experiment types other than 0, variable 1 is not checked.
            If glExpType <> 0 AndAlso lChan = 1 Then Continue For
            ' Only Flags equal to vfDisabled exactly are skipped; a disabled entry with extra
            ' flags is still checked.
            If gvarExp(lChan).Flags <> VariableFlags.vfDisabled Then
                ' Variables hold arrays of values, which OnCreateItemList indexes, so a missing
                ' array counts as unspecified.
                If IsNothing(gvarExp(lChan).varValue) Then
                    szError = szError & "Variable " & gvarExp(lChan).szName & " not specified." & vbNewLine
                End If
            End If
        Next lChan
        For lChan = 0 To gconstExp.Length - 1
            If gconstExp(lChan).Flags <> VariableFlags.vfDisabled Then
                ' Constants hold one string each, and an empty string counts as unspecified.
                If gconstExp(lChan).varValue = "" Then
                    szError = szError & "Constant " & gconstExp(lChan).szName & " not specified." & vbNewLine
                End If
            End If
        Next lChan
        ' OnCreateItemList passes True, so building the list needs no data directory, while a full
        ' check also requires Path(0).
        If Not bConstantsVariablesOnly AndAlso DataDirectory.Path(0) = "" Then
            szError = szError & "Data directory for wave files not specified."
        End If
        ' All messages are joined in one string, each ending with a new line; an empty string
        ' means every check passed.
        CheckParameters = szError
    End Function


    '-----------------------------------------------
    '
    'Name:	OnCreateItemList
    'Type:	Function (mandatory)
    'Desc:	Fills the item list using the specified
    '		variables.
    'Note:	Use LogEvent to document the reason
    '		for each rejected parameter set.
    '
    'Parm:	None
    'Return:0 if no error, otherwise error line number
    '
    '-----------------------------------------------
    Function OnCreateItemList() As Integer
        Dim t, i, j, k, l, m, n, o, p, rr, ss, uu, vv As Integer, szError As String
        With ItemList

            ' Only constants and variables are checked; the data directory is not needed to build
            ' the list.
            szError = CheckParameters(True)
            If Len(szError) = 0 Then

                t = 0

                Select Case glExpType
                    Case 0
                        ' The item count is the product of all twelve list lengths. Example with
                        ' the defaults: 7 ILD_T values and one value for each other variable give
                        ' 7 items; two Rep_number values would make 14.
                        .ItemCount = (UBound(gvarExp(0).varValue) + 1) * (UBound(gvarExp(1).varValue) + 1) * (UBound(gvarExp(2).varValue) + 1) * (UBound(gvarExp(3).varValue) + 1) * (UBound(gvarExp(4).varValue) + 1) * (UBound(gvarExp(5).varValue) + 1) * (UBound(gvarExp(6).varValue) + 1) * (UBound(gvarExp(7).varValue) + 1) * (UBound(gvarExp(8).varValue) + 1) * (UBound(gvarExp(9).varValue) + 1) * (UBound(gvarExp(10).varValue) + 1) * (UBound(gvarExp(11).varValue) + 1)
                        ' Loop order sets row order: the outer loop is CF_T and the inner loop is
                        ' Rep_number, so Rep_number changes from row to row and CF_T changes last.
                        For i = 0 To UBound(gvarExp(0).varValue)
                            For j = 0 To UBound(gvarExp(1).varValue)
                                For k = 0 To UBound(gvarExp(2).varValue)
                                    For l = 0 To UBound(gvarExp(3).varValue)
                                        For m = 0 To UBound(gvarExp(4).varValue)
                                            For n = 0 To UBound(gvarExp(5).varValue)
                                                For o = 0 To UBound(gvarExp(6).varValue)
                                                    For p = 0 To UBound(gvarExp(7).varValue)
                                                        For rr = 0 To UBound(gvarExp(8).varValue)
                                                            For ss = 0 To UBound(gvarExp(9).varValue)
                                                                For uu = 0 To UBound(gvarExp(10).varValue)
                                                                    For vv = 0 To UBound(gvarExp(11).varValue)
                                                                        ' INDEX counts from 1, while t, the row number,
                                                                        ' counts from 0.
                                                                        .Item(t, "INDEX") = TStr(t + 1)
                                                                        .Item(t, "CF_T") = gvarExp(0).varValue(i)
                                                                        .Item(t, "ILD_T") = gvarExp(1).varValue(j)
                                                                        .Item(t, "ITD_T") = gvarExp(2).varValue(k)
                                                                        .Item(t, "Level_T") = gvarExp(3).varValue(l)
                                                                        .Item(t, "Dur_T") = gvarExp(4).varValue(m)
                                                                        .Item(t, "Type_T") = gvarExp(5).varValue(n)
                                                                        .Item(t, "CF_P") = gvarExp(6).varValue(o)
                                                                        .Item(t, "ILD_P") = gvarExp(7).varValue(p)
                                                                        .Item(t, "ITD_P") = gvarExp(8).varValue(rr)
                                                                        .Item(t, "Level_P") = gvarExp(9).varValue(ss)
                                                                        .Item(t, "Gap_T_P") = gvarExp(10).varValue(uu)
                                                                        .Item(t, "Rep_number") = gvarExp(11).varValue(vv)
                                                                        t = t + 1
                                                                    Next vv
                                                                Next uu
                                                            Next ss
                                                        Next rr
                                                    Next p
                                                Next o
                                            Next n
                                        Next m
                                    Next l
                                Next k
                            Next j
                        Next i

                End Select

                ' Column widths are fitted after all rows exist.
                .SetOptimalColWidth()

            Else
                If Len(szError) = 0 Then szError = TStr(i)
                ' The caller reads any nonzero return as failure; with i still 0 at this point, 1
                ' is returned.
                MsgBox(szError, MsgBoxStyle.Critical, "Create Item List")
                If i = 0 Then i = 1
                Return i    'Return line number for error
            End If

        End With
        ' Success returns 0; for types other than 0 the Select Case writes no rows.
        Return 0
    End Function

    '-----------------------------------------------
    '
    'Name:	OnStimulateSelected
    '
    'Desc:	Stimulate the selected item in the list.
    'Note:	Use LogEvent to document the reason
    '		for each rejected parameter set.
    '
    'Parm:	Row: row index of selected row in item
    '			list. This value is also set as current
    '			item index.
    '		Timeout (out): return value for this
    '			procedure in ms.	
    '		szLeft (out): left wave file name in
    '			output data path
    '		szRight (out): as above for right wave file
    'Return:Error message if error	
    '
    '-----------------------------------------------
    Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, ByRef szRight As String) As String
        Dim sngWait As Long, szError As String, szOutputfn0 As String, szOutputfn1 As String

        ' Output level is later sent as 100 minus the SPL offset, so a negative offset would push
        ' it above 100; the stimulus is neither built nor played.
        If Math.Min(gfreqParL(0).sSPLOffset, gfreqParR(0).sSPLOffset) < 0 Then
            szError = "Amplitude SPL offsets must not be negative (amplitudes will be reduced by ... dB):" & _
                vbNewLine & "L: " & TStr(gfreqParL(0).sSPLOffset) & " dB / R: " & TStr(gfreqParR(0).sSPLOffset) & " dB" & _
            vbNewLine & vbNewLine & "Define in Settings -> Signal tab."
            GoTo ErrLine
        End If

        With ItemList
            ' Setting ItemIndex makes this row the current item for the list and for later reads
            ' by ItemIndex.
            .ItemIndex = lRow
            ' Timeout in ms, three times the expected length plus 500. With the defaults (Rep_Gap
            ' 80, Dur_P 200, Rep_number 2, ITD_T 10000 us, ITD_P 20000 us, Dur_T 200, Gap_T_P 50):
            ' (80 + 200) * 2 + 10 + 20 + 200 + 50 + 500 = 1340, times 3 = 4020.
            lTO = ((Val(gconstExp(4).varValue) + Val(gconstExp(0).varValue)) * Math.Max(1, Val(.Item(lRow, "Rep_number"))) + Val(.Item(lRow, "ITD_T")) / 1000 + Val(.Item(lRow, "ITD_P")) / 1000 + Val(.Item(lRow, "Dur_T")) + Val(.Item(lRow, "Gap_T_P")) + 500) * 3
        End With

        ' CreateStimulus writes the two output file names into the ByRef arguments; they are used
        ' further down for loading.
        szError = Create.CreateStimulus(lRow, szOutputfn0, szOutputfn1)
        ' Cancel is checked before the error, so a cancel during creation yields the canceled
        ' message, not an error.
        If gblnCancel Then GoTo CancelLine
        If Len(szError) Then GoTo ErrLine
        ' WaitHP is first called with 0 and then with the pre-stimulus break; a True result from
        ' the second call leads to the cancel exit.
        WaitHP(sngWait, 0)
        If WaitHP(sngWait, glPreStimBreak) Then GoTo CancelLine

        If STIM.GenerationMode = STIM.GENMODE.genAcousticalUnity Then
            ' The level is 100 minus the SPL offset, so offset 0 sends 100 and offset 5 sends 95.
            ' Any mode other than unity uses the headphone player channels, converted from 1-based
            ' to 0-based.
            Output.Send("/DAC/SetVol/0", 100 - gfreqParL(0).sSPLOffset)
            Output.Send("/DAC/SetVol/1", 100 - gfreqParR(0).sSPLOffset)
        Else
            Output.Send("/DAC/SetVol/" & TStr(glPlayerHPLeft - 1), 100 - gfreqParL(0).sSPLOffset)
            Output.Send("/DAC/SetVol/" & TStr(glPlayerHPRight - 1), 100 - gfreqParR(0).sSPLOffset)
        End If
        szError = Output.LoadStimulationFile(szOutputfn0, szOutputfn1, 0, 0)
        If Len(szError) Then GoTo ErrLine
        ' A cancel after loading returns an empty string, unlike CancelLine, so callers see no
        ' error and check gblnCancel themselves.
        If gblnCancel Then
            frmMain.SetStatus("Stimulation canceled")
            OnStimulateSelected = ""
            Exit Function
        End If

        szError = Output.StartStimulation()
        If Len(szError) Then GoTo ErrLine

        frmMain.SetStatus("Stimulation in process - Please wait...")

        ' The computed timeout limits the wait for playback to finish.
        szError = Output.WaitForReady(lTO, 0)
        If Len(szError) Then GoTo ErrLine
        OnStimulateSelected = ""
        Exit Function

' CancelLine returns a message, while ErrLine also sets an error status and adds a prefix to the
' error text.
CancelLine:
        OnStimulateSelected = "Experiment canceled."
        Exit Function

ErrLine:
        frmMain.SetStatus("Error when stimulating item")
        OnStimulateSelected = "On Stimulate Selected: " & szError
        Exit Function

    End Function

    '-----------------------------------------------
    '
    'Name:	PlayStimulus
    '
    'Desc:	Play the specified stimulus.
    '
    'Parm:	Row: row index in stimulus list.
    '		Outputfn0/1(out): output files in Data path
    '
    '-----------------------------------------------
    Function PlayStimulus(ByRef lRow As Integer, ByRef szOutputfn0 As String, ByRef szOutputfn1 As String, ByRef sAmp As Double, ByRef lTO As Integer) As String
        Dim lChan As Integer, szError As String
        Dim szCmd As String, lHRTF08 As Integer

        ' Reads the "HRTF SET" column and trims it; a "?" in the name is reported as an invalid
        ' file name.
        szCmd = Trim(ItemList.Item(lRow, "HRTF SET"))
        lChan = 0

        If InStr(1, szCmd, "?") > 0 Then
            szError = "HRTF Set: File name invalid."
            GoTo ErrLine
        End If

        ' Sets the stream of every player channel, 0 to glPlayerChannels minus one, to silence;
        ' the ByRef file names, amplitude and timeout are not written.
        For lHRTF08 = 0 To glPlayerChannels - 1
            Output.Send("/DAC/SetStream/" & TStr(lHRTF08), "set", "silence")
        Next lHRTF08

        PlayStimulus = ""
        Exit Function

ErrLine:
        PlayStimulus = "Experiment Error: " & szError

    End Function

    '-----------------------------------------------
    '
    'Name:	OnCreateAllStimuli
    '
    'Desc:	Create all stimuli in the item list.
    'Note:	Both left and right files are written
    '		even if they are identical, so that the
    '		data path allways contains a complete
    '		set of data regardless of other lists.
    'Parm:	None.
    '
    '-----------------------------------------------
    Sub OnCreateAllStimuli()
        Dim lRow As Integer, szError As String
        Dim szOutputfn(1) As String
        Dim dtStart As Date, tsDuration As TimeSpan

        szOutputfn(0) = ""
        szOutputfn(1) = ""

        ' The start time is kept to report the total creation time in the status line.
        dtStart = Date.Now

        With ItemList
            For lRow = 0 To .ItemCount - 1
                ' Moving ItemIndex keeps the current item in step with the row being created.
                .ItemIndex = lRow
                Application.DoEvents()
                ' The same two-element array is reused, so only the file names of the last row
                ' remain after the loop.
                szError = Create.CreateStimulus(lRow, szOutputfn(0), szOutputfn(1))
                ' Cancel is checked before the error text, so a cancel mid-row stops quietly
                ' without a message box.
                If gblnCancel Then
                    frmMain.SetStatus("Creating stimuli canceled")
                    Exit Sub
                ElseIf Len(szError) Then
                    GoTo ErrLine
                Else
                    ' Progress is reported after a row is done, as lRow / ItemCount * 100; the
                    ' last of 14 rows reports 13 / 14 * 100, about 92.9, and the status line then
                    ' marks completion. An empty list skips the loop and only reports the
                    ' duration.
                    frmMain.SetProgressbar(CSng(lRow) / CSng(.ItemCount) * 100)
                    Application.DoEvents()
                End If
            Next lRow
            ' The duration covers creation and event handling for all rows, shown in whole
            ' milliseconds.
            tsDuration = Date.Now - dtStart
            frmMain.SetStatus("Stimuli created (" & TStr(CInt(tsDuration.TotalMilliseconds)) & "ms)")
        End With
        Exit Sub

ErrLine:
        'This code lines execute only if an error has occured.
        frmMain.SetStatus("Error when creating all stimuli")
        MsgBox("Error when creating all Stimuli " & vbNewLine & vbNewLine & szError, MsgBoxStyle.Critical, "Create All Stimuli ")

    End Sub

    '-----------------------------------------------
    '
    'Name:	OnStimulateAll
    '
    'Desc:	Stimulate all items in the list
    'Parm:	None
    '
    '-----------------------------------------------
    Sub OnStimulateAll()
        Dim szError As String
        Dim lRow As Integer, sngWait As Long
        Dim lTO As Integer, szOutputfn0 As String, szOutputfn1 As String

        With ItemList
            For lRow = 0 To .ItemCount - 1
                Application.DoEvents()
                ' OnStimulateSelected waits the pre-stimulus break before each item, and an
                ' inter-stimulus break follows it. Either break can end the run on cancel.
                If WaitHP(sngWait, 0) Then GoTo CancelLine

                ' lTO and the file names are filled by OnStimulateSelected, but this loop does not
                ' use them.
                szError = OnStimulateSelected(lRow, lTO, szOutputfn0, szOutputfn1)

                ' gblnCancel is checked before the returned text, since OnStimulateSelected
                ' reports cancels as either an empty string or a message.
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    Exit Sub
                ElseIf Len(szError) Then
                    GoTo ErrLine
                End If

                ' Same two-step WaitHP pattern, here with the inter-stimulus break; True ends the
                ' run without a message.
                WaitHP(sngWait, 0)
                If WaitHP(sngWait, glInterStimBreak) Then GoTo CancelLine
            Next lRow
        End With
        Exit Sub

ErrLine:
        'This code lines execute only if an error has occured.	
        frmMain.SetStatus("Error when stimulating all items")
        MsgBox("Error when stimulating all items" & vbNewLine & vbNewLine & szError, MsgBoxStyle.Critical, "Stimulate All")
        Exit Sub

CancelLine:
    End Sub

    '-----------------------------------------------
    '
    'Name:	OnStartExperiment
    '
    'Desc:	Start experiment.
    'Note:	Stimulus and plot files are not reloaded
    '		if already present (for higher speed)
    '		for both active and inactive rows.
    'Parm:	Row: row index of active row (currently
    '			selected	
    'Return:Error message if error	
    '
    '-----------------------------------------------
    Function OnStartExperiment(ByRef lRow As Integer) As String
        Dim szError As String
        Dim lExpStatus As Integer, lTO As Integer
        Dim sngTime As Long, sngValue As Double
        Dim udtPointer As Tracker.TrackerSensor
        Dim udtPointerAzimuth(1) As Tracker.TrackerSensor
        Dim lFirstTrial As Integer
        Dim lScreenPosition As Integer
        Dim sngTargetTime As Date
        Dim szOutputFileLeft As String, szOutputFileRight As String
        Dim sXAfter As Double, sYAfter As Double
        Dim dScaleBefore As Double, dThresholdBefore As Double
        Dim dHorScaleBefore As Double, dVertScaleBefore As Double
        Dim lFontColor As Integer
        Dim lComStatusWaitPar As Integer, lCheckScreenPosition As Integer
        Dim szAnimalType As String, lAnimalTypePos(1) As Integer
        Dim szOSDText As String
        Dim szIterationStart As String

        szError = ""
        ' A value above 0 makes the next pass show the start screen and wait for a start key; it
        ' is set again at each break.
        lFirstTrial = 1
        ' Nothing turns the date into its minimum value, so the first check against the minimum
        ' onset interval sees a huge elapsed time and does not wait.
        sngTargetTime = Nothing
        szOutputFileRight = ""
        szOutputFileLeft = ""
        lFontColor = 0

        'Check if SPL Offsets are negativ, avoiding that the amplitude parameter is reduced
        'during amplitude conversion
        If Math.Min(gfreqParL(0).sSPLOffset, gfreqParR(0).sSPLOffset) < 0 Then
            szError = "Amplitude SPL offsets must not be negative (amplitudes will be reduced by ... dB):" & _
                vbNewLine & "L: " & TStr(gfreqParL(0).sSPLOffset) & " dB / R: " & TStr(gfreqParR(0).sSPLOffset) & " dB" & _
            vbNewLine & vbNewLine & "Define in Settings -> Signal tab."
            GoTo ErrLine
        End If

        ' The experiment form is reset to a blank screen with responses disabled before tracking
        ' starts.
        frmExp.SetProgress(0, "")
        frmExp.SetRequestText("", Color.Black)
        frmExp.ShowBlankScreen(gblnExpOnTop)
        frmExp.DisableResponse()

        ' Tracker data goes to ViWo until one of the three exits (finish, cancel, error) switches
        ' it off.
        Auxi.SendTrackerDataToViWo(True)

        frmExp.ShowStartScreen()
        Auxi.OSDText("Start")
        Auxi.OSDTextColor(lFontColor)
        Auxi.HideTarget()
        frmMain.SetStatus("Experiment started.")

        HeadPointer.SetState("OK")
        HeadPointer.Show()
        HandPointer.Hide()

        ' No response callback is set; responses are polled through GetResponse in the loops
        ' below.
        frmExp.SetOnResponseCallback(Nothing)

        ' One pass per item; the loop ends when ItemList.NextItem(-1) returns True.
        Do
            If lFirstTrial > 0 Then
                If gblnCancel Then GoTo CancelLine
                '-------------------- SHOW TARGET
                Auxi.ShowTarget(0, 0)
                ' GetParameterIndex returns -1 when a ViWo parameter is not defined, and every
                ' send below is skipped in that case.
                lScreenPosition = ViWo.GetParameterIndex("Reference Marker: Size Reference")
                If lScreenPosition > -1 Then ViWo.SendParameter(ViWo.gviwoparParameters(lScreenPosition))
                'Disable reaction if target it
                lScreenPosition = ViWo.GetParameterIndex("Target: Arrow: Threshold")
                If lScreenPosition > -1 Then
                    dThresholdBefore = Val(ViWo.gviwoparParameters(lScreenPosition).Value)
                    ViWo.Send(ViWo.GetParameterCommand("Target: Arrow: Threshold"), 0)
                End If
                lScreenPosition = ViWo.GetParameterIndex("Target: Scale")
                If lScreenPosition > -1 Then
                    dScaleBefore = Val(ViWo.gviwoparParameters(lScreenPosition).Value)
                    ViWo.Send(ViWo.GetParameterCommand("Target: Scale"), 0)
                End If
                lScreenPosition = ViWo.GetParameterIndex("Target: Hor Bar Scale")
                If lScreenPosition > -1 Then
                    dHorScaleBefore = Val(ViWo.gviwoparParameters(lScreenPosition).Value)
                    ViWo.Send(ViWo.GetParameterCommand("Target: Hor Bar Scale"), 100000)
                End If
                lScreenPosition = ViWo.GetParameterIndex("Target: Vert Bar Scale")
                If lScreenPosition > -1 Then
                    dVertScaleBefore = Val(ViWo.gviwoparParameters(lScreenPosition).Value)
                    ViWo.Send(ViWo.GetParameterCommand("Target: Vert Bar Scale"), 10)
                End If

                frmExp.ShowStartScreen()
                frmExp.EnableResponse(True)

                ' -1 is not a response value, so the polling loop waits for a real key.
                lExpStatus = -1

                WaitHP(sngTime, 0)
                szAnimalType = ""
                lAnimalTypePos(1) = 0
                ' A subject tag is taken from the current directory: up to 12 characters after
                ' "\NH\", "\CI\" or "\HI\", cut at the next backslash. Example: "D:\X\NH\AB12\run"
                ' gives the start 4 characters past the match (InStr counts from 1), then "AB12",
                ' shown as " [AB12]".
                If InStr(1, gszCurrentDir, "\NH\") > 0 Then
                    lAnimalTypePos(1) = InStr(1, gszCurrentDir, "\NH\") + 4
                ElseIf InStr(1, gszCurrentDir, "\CI\") > 0 Then
                    lAnimalTypePos(1) = InStr(1, gszCurrentDir, "\CI\") + 4
                ElseIf InStr(1, gszCurrentDir, "\HI\") > 0 Then
                    lAnimalTypePos(1) = InStr(1, gszCurrentDir, "\HI\") + 4
                End If

                If lAnimalTypePos(1) > 0 Then
                    szAnimalType = Mid(gszCurrentDir, lAnimalTypePos(1), 12)

                    If InStr(1, szAnimalType, "\") > 0 Then szAnimalType = Left(szAnimalType, InStr(1, szAnimalType, "\") - 1)
                    szAnimalType = " [" & szAnimalType & "]"
                End If

                ' Until the start key, tracker x and y (rounded) and the subject tag are shown on
                ' the OSD, and polling is paced by WaitHP with 50.
                Do
                    Application.DoEvents()

                    Tracker.GetCurrentValues(200, 0, udtPointerAzimuth(0))

                    szOSDText = "x: " & TStr(Math.Round(udtPointerAzimuth(0).sngX)) & ", y: " & TStr(Math.Round(udtPointerAzimuth(0).sngY)) & szAnimalType
                    Auxi.OSDText(szOSDText)
                    frmExp.GetResponse(lExpStatus, Date.MinValue)

                    If gblnCancel Or lExpStatus = frmExp.RESP_ABORT Then GoTo CancelLine

                    WaitHP(sngTime, 50)

                Loop Until lExpStatus = frmExp.RESP_NEXT Or lExpStatus = frmExp.RESP_ABORT _
                    Or lExpStatus = frmExp.RESP_PREV Or gblnCancel

                ' Abort and cancel both take the cancel exit; next and previous both start the
                ' experiment.
                If gblnCancel Or lExpStatus = frmExp.RESP_ABORT Then GoTo CancelLine

                Auxi.HideTarget()

                ' The head pointer goes to STANDBY while the start-screen marker and target
                ' settings are restored.
                HeadPointer.SetState("STANDBY")

                lScreenPosition = ViWo.GetParameterIndex("Reference Marker: Size Experiment")
                If lScreenPosition > -1 Then ViWo.SendParameter(ViWo.gviwoparParameters(lScreenPosition))
                lScreenPosition = ViWo.GetParameterIndex("Target: Arrow: Threshold")
                If lScreenPosition > -1 Then
                    ViWo.Send(ViWo.GetParameterCommand("Target: Arrow: Threshold"), dThresholdBefore)
                End If
                lScreenPosition = ViWo.GetParameterIndex("Target: Scale")
                If lScreenPosition > -1 Then
                    ViWo.Send(ViWo.GetParameterCommand("Target: Scale"), dScaleBefore)
                End If
                lScreenPosition = ViWo.GetParameterIndex("Target: Hor Bar Scale")
                If lScreenPosition > -1 Then
                    ViWo.Send(ViWo.GetParameterCommand("Target: Hor Bar Scale"), dHorScaleBefore)
                End If
                lScreenPosition = ViWo.GetParameterIndex("Target: Vert Bar Scale")
                If lScreenPosition > -1 Then
                    ViWo.Send(ViWo.GetParameterCommand("Target: Vert Bar Scale"), dVertScaleBefore)
                End If

                ' From now on the start block is skipped until a break sets lFirstTrial again.
                lFirstTrial = 0
                lExpStatus = frmExp.RESP_NEXT

            Else
                lExpStatus = -1
            End If

            ' Marks the current item as being processed in the list.
            ItemList.ItemStatus(ItemList.ItemIndex, "") = clsItemList.Status.Processing

            ' Waits for next, previous or abort. Previous with WaitForNext checks the head
            ' orientation and repeats while that returns 0; every other key sets 1, which ends the
            ' loop, since Loop Until reads any nonzero value as true.
            Do
                frmExp.EnableResponse(True)
                Do
                    Application.DoEvents()
                    frmExp.GetResponse(lExpStatus, Date.MinValue)
                Loop Until lExpStatus = frmExp.RESP_NEXT Or lExpStatus = _
                        frmExp.RESP_ABORT Or lExpStatus = frmExp.RESP_PREV _
                        Or gblnCancel

                If gblnCancel Or lExpStatus = frmExp.RESP_ABORT Then GoTo CancelLine

                If lExpStatus = frmExp.RESP_PREV And frmExp.WaitForNext() Then
                    lExpStatus = HeadPointer.CheckOrientation(szError, 0, 0)
                    If Len(szError) > 0 Then
                        GoTo ErrLine
                    ElseIf lExpStatus <> 0 Then
                        Auxi.HideTarget()
                    End If
                Else
                    lExpStatus = 1
                End If

            Loop Until lExpStatus

            If gblnCancel Then GoTo CancelLine
            frmExp.DisableResponse()
            frmExp.SetOnResponseCallback(Nothing)

            ' The pointer is shown in the OK state while the stimulus is built.
            HeadPointer.SetState("OK")
            HeadPointer.Show()
            Auxi.OSDText("Bitte warten...")
            frmExp.ShowStimScreen(256, 0)

            frmExp.SetRequestText("Calculating stimuli...", Color.Black)
            ' Stimulus files are created once per item; a replay through IterationStart reuses
            ' them.
            szError = Create.CreateStimulus(ItemList.ItemIndex, szOutputFileLeft, szOutputFileRight)
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo CancelLine
            End If

            If Len(szError) Then GoTo ErrLine

            ' Progress text: with break flag bit 0 and the sync-to-break flag, the share within
            ' the current break block is added only when bit 1 is also set; otherwise the overall
            ' share is added. Example: ItemIndex 7, glBreakInterval 5 gives 7 mod 5 = 2, or 40%;
            ' overall with 14 items, 7 / 14 gives 50%.
            szIterationStart = "Ausgangsposition"
            If (glBreakFlags And 1) <> 0 And (glExpFlags And frmExp.EXPFLAGS.expflProgressSyncToBreak) <> 0 Then
                If (glBreakFlags And 2) <> 0 Then szIterationStart = szIterationStart & " (" & TStr(Math.Round(CSng(ItemList.ItemIndex Mod glBreakInterval) / CSng(glBreakInterval) * 100)) & "%)"

            Else
                szIterationStart = szIterationStart & " (" & TStr(Math.Round(ItemList.ItemIndex / ItemList.ItemCount * 100)) & "%)"
            End If

' Jump target for replaying the same item after the subject moved during playback.
IterationStart:
            ' Screen step counter: 0 before reference, 1 for playback, 2 for response, 3
            ' afterwards; the azimuth is stored only when it reads 2.
            lCheckScreenPosition = 0
            frmExp.ShowStimScreen(lCheckScreenPosition, 0)

            frmExp.SetRequestText("Reference position", Color.Black)

            ' The head pointer gets the prompt text, which a replay changes to the stay-still
            ' notice.
            HeadPointer.Prepare(szIterationStart)
            lScreenPosition = ViWo.GetParameterIndex("Reference Marker: Size Reference")
            If lScreenPosition > -1 Then ViWo.SendParameter(ViWo.gviwoparParameters(lScreenPosition))

            'Wait for pointer in position
            lComStatusWaitPar = 0
            ' Repeats until the orientation check returns nonzero, that is, until the subject is
            ' in the reference position.
            Do

                'Display 'wait':
                '-Text marked 'in progress' 
                '-Text response is disabled for pause
                Do While Val(gconstExp(7).varValue) > 0 AndAlso (Now - sngTargetTime).TotalMilliseconds < Val(gconstExp(7).varValue)
                    ' The wait ends when constant 7 ms have passed since the last start. Example:
                    ' constant 3000 with the last start 1200 ms ago waits about 1800 ms. During
                    ' the wait the OSD text colour is 1, and afterwards it is set back to 0.
                    If lFontColor = 0 Then
                        lFontColor = 1
                        Auxi.OSDTextColor(lFontColor)
                    End If
                    Application.DoEvents()
                Loop

                If lFontColor = 1 Then
                    lFontColor = 0
                    Auxi.OSDTextColor(lFontColor)
                End If

                frmExp.EnableResponse(True)
                ' szError may hold text from an earlier orientation check or feedback call.
                If Len(szError) > 0 Then GoTo ErrLine

                ' Waits for a response key from 0 to the AFC count minus one, or for previous,
                ' abort or cancel.
                lExpStatus = -1
                Do
                    Application.DoEvents()
                    frmExp.GetResponse(lExpStatus, Date.MinValue)
                Loop Until (lExpStatus >= 0 And lExpStatus < glExpAFC(glExpType)) Or lExpStatus = frmExp.RESP_PREV Or lExpStatus = frmExp.RESP_ABORT Or gblnCancel

                If gblnCancel Then GoTo CancelLine
                If lExpStatus = frmExp.RESP_ABORT Then GoTo CancelLine

                ' A result of 0 keeps the loop going and, when constant 5 is above 0, plays the
                ' out-of-reference file.
                lComStatusWaitPar = HeadPointer.CheckOrientation(szError, 0, 0)

                If lComStatusWaitPar = 0 AndAlso Val(gconstExp(5).varValue) > 0 Then
                    ' The file name follows the sampling rate, for example
                    ' outsidereference96000.wav at 96000 Hz; the result is appended to any text
                    ' from the orientation check.
                    szError = szError & PlayAcousticFeedback("outsidereference" & TStr(glSamplingRate) & ".wav")
                    If Len(szError) > 0 Then GoTo ErrLine
                End If

            Loop Until lComStatusWaitPar <> 0 Or gblnCancel

            If gblnCancel Then GoTo CancelLine

            If Len(szError) > 0 Then GoTo ErrLine

            'Show 'wait':		
            '-Text marked 'incorrect'
            '-Text response is disabled

            frmExp.DisableResponse()
            ' Responses stay off from here until the pointing response is requested.
            frmExp.SetOnResponseCallback(Nothing)
            lCheckScreenPosition = lCheckScreenPosition + 1
            frmExp.ShowStimScreen(256, 0)

            'Wait for given min. time between stimuli (if defined)
            WaitHP(sngTime, 0)
            ' Same two-step WaitHP pattern with the pre-stimulus break; True leads to the cancel
            ' exit.
            If WaitHP(sngTime, glPreStimBreak) Then GoTo CancelLine

            ' Step 1 of the screen counter: the playback screen.
            frmExp.ShowStimScreen(lCheckScreenPosition, 0)
            'Play Stimulus		
            Auxi.OSDText("Abspielen")
            ' The pointer switches to ATTENTION, then glPreStimVisu is waited before loading.
            HeadPointer.SetState("ATTENTION")
            frmExp.SetRequestText("Playing...", Color.Black)
            If WaitHP(sngTime, glPreStimVisu) Then GoTo CancelLine

            With ItemList
                ' Same timeout formula as OnStimulateSelected, using the current item; with the
                ' defaults it gives 4020 ms.
                lTO = ((Val(gconstExp(4).varValue) + Val(gconstExp(0).varValue)) * Math.Max(1, Val(.Item(.ItemIndex, "Rep_number"))) + Val(.Item(.ItemIndex, "ITD_T")) / 1000 + Val(.Item(.ItemIndex, "ITD_P")) / 1000 + Val(.Item(.ItemIndex, "Dur_T")) + Val(.Item(.ItemIndex, "Gap_T_P")) + 500) * 3
            End With
            If lTO = -1 Then GoTo ErrLine

            ' Level is 100 minus the SPL offset per ear; any mode other than unity uses the
            ' headphone player channels, converted from 1-based to 0-based.
            If STIM.GenerationMode = STIM.GENMODE.genAcousticalUnity Then
                Output.Send("/DAC/SetVol/0", 100 - gfreqParL(0).sSPLOffset)
                Output.Send("/DAC/SetVol/1", 100 - gfreqParR(0).sSPLOffset)
            Else
                Output.Send("/DAC/SetVol/" & TStr(glPlayerHPLeft - 1), 100 - gfreqParL(0).sSPLOffset)
                Output.Send("/DAC/SetVol/" & TStr(glPlayerHPRight - 1), 100 - gfreqParR(0).sSPLOffset)
            End If

            ' Loads the files created for this item; they are loaded again on every replay.
            szError = Output.LoadStimulationFile(szOutputFileLeft, szOutputFileRight, 0, 0)
            If Len(szError) Then GoTo ErrLine
            Application.DoEvents()
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo CancelLine
            End If

            ' The minimum onset interval of constant 7 is measured from this moment, just before
            ' the start.
            sngTargetTime = Now

            szError = Output.StartStimulation()
            If Len(szError) Then GoTo ErrLine
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo CancelLine
            End If

            frmMain.SetStatus("Stimulation in progress - Please wait...")
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo CancelLine
            End If
            ' Waits up to the computed timeout, then checks cancel before the error, so a cancel
            ' during playback is not reported as an error.
            szError = Output.WaitForReady(lTO, 0)
            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo CancelLine
            End If
            If Len(szError) Then GoTo ErrLine

            ' When constant 6 is "1" and the subject left the reference during playback, feedback
            ' is played, REPETITIONS goes up by one (empty counts as 0 through Val, so the first
            ' replay writes "1") and the same item is played again from IterationStart. The new
            ' prompt text has no progress percentage.
            If gconstExp(6).varValue = "1" Then
                lComStatusWaitPar = HeadPointer.CheckOrientation(szError, 0, 0)

                If lComStatusWaitPar = 0 Then

                    szError = szError & PlayAcousticFeedback("outsidereference" & TStr(glSamplingRate) & ".wav")
                    If Len(szError) > 0 Then
                        GoTo ErrLine

                        'Indicate that subjects moved during acoustic stimulation
                    Else
                        szIterationStart = "Bitte Ausgangsposition beibehalten!"
                        ItemList.Item(ItemList.ItemIndex, "REPETITIONS") = TStr(Val(ItemList.Item(ItemList.ItemIndex, "REPETITIONS")) + 1)
                        GoTo IterationStart
                    End If
                End If
            End If

            ' After playback, glPostStimVisu is waited before the response screen appears.
            If WaitHP(sngTime, glPostStimVisu) Then GoTo CancelLine
            frmExp.ShowStimScreen(256, 0)
            lScreenPosition = ViWo.GetParameterIndex("Reference Marker: Size Experiment")
            If lScreenPosition > -1 Then ViWo.SendParameter(ViWo.gviwoparParameters(lScreenPosition))
            ' Step 2 of the screen counter: the pointing response.
            lCheckScreenPosition = lCheckScreenPosition + 1

            frmExp.SetRequestText("Waiting for the response...", Color.Black)
            frmExp.ShowStimScreen(lCheckScreenPosition, 0)

            HeadPointer.Prepare("Position angeben!")
            HeadPointer.SetState("OK")
            ' Response time is measured from after the prompt to the accepted key, including event
            ' handling.
            Dim datStartWaitStartResp As Date = Date.Now

            ' Any accepted status other than -1 ends the wait, so a previous key also counts as
            ' the response.
            Do
                frmExp.EnableResponse(True)
                lExpStatus = -1
                Do
                    Application.DoEvents()
                    frmExp.GetResponse(lExpStatus, Date.MinValue)
                Loop Until (lExpStatus >= 0 And lExpStatus < glExpAFC(glExpType)) Or _
                    lExpStatus = frmExp.RESP_PREV Or gblnCancel Or lExpStatus = frmExp.RESP_ABORT
                If gblnCancel Or lExpStatus = frmExp.RESP_ABORT Then GoTo CancelLine

            Loop Until lExpStatus <> -1

            Dim datEndWaitStartResp As Date = Date.Now

            Dim tspWaitStartResp As TimeSpan = datEndWaitStartResp - datStartWaitStartResp
            ' Stored in whole milliseconds; 2345.6 ms becomes "2346".
            ItemList.Item(ItemList.ItemIndex, "RESPONSE TIME") = TStr(CInt(tspWaitStartResp.TotalMilliseconds))

            ' The pointer azimuth and elevation are read into udtPointer; only the azimuth is used
            ' below.
            HeadPointer.GetResponse(udtPointer.sngA, udtPointer.sngE)
            HeadPointer.Hide()
            Auxi.MarkTarget()

            ' The sign is flipped, then values above 180 wrap down by 360. Example: azimuth 30
            ' gives -30, and azimuth -190 gives 190, which becomes -170.
            sngValue = -1 * udtPointer.sngA
            If sngValue > 180 Then sngValue = sngValue - 360
            ' The counter reads 2 only on the path from playback to the response, so the value is
            ' written once per completed response.
            If lCheckScreenPosition = 2 Then
                ItemList.Item(ItemList.ItemIndex, "RESPONSE AZIMUTH") = TStr(Math.Round(sngValue, 2))
            End If

            If gblnCancel Then GoTo CancelLine
            If lExpStatus = frmExp.RESP_ABORT Then GoTo CancelLine
            'Prepare next step
            frmExp.ShowStimScreen(256, 0)
            lCheckScreenPosition = lCheckScreenPosition + 1

            ' With WaitForNext, feedback shows the target at the negated value of the "TARGET
            ' AZIMUTH" column; otherwise target and pointers are hidden.
            If frmExp.WaitForNext() Then
                frmExp.ShowNextScreen("Show Feedback", Color.Black)

                sXAfter = -1 * Val(ItemList.Item(ItemList.ItemIndex, "TARGET AZIMUTH"))
                sYAfter = 0
                Auxi.ShowTarget(sXAfter, sYAfter)
                HeadPointer.Prepare("Ziel")

            Else
                frmExp.ShowNextScreen("", Color.Black)
                Auxi.HideTarget()
                HeadPointer.Hide()
                HandPointer.Hide()
            End If

            'Insert break after every nth run
            If (ItemList.ItemIndex + 1) Mod glBreakInterval = 0 And ((ItemList.ItemIndex + 1) <> 0) And ItemList.ItemIndex <> ItemList.ItemCount Then
                If (glBreakFlags And 3) = 3 Then
                    Auxi.OSDText("Pause")
                    lFirstTrial = 1
                End If
            End If

        Loop Until ItemList.NextItem(-1)

        ' Normal end: columns are fitted, target and pointers are hidden, the head pointer goes to
        ' STANDBY and tracker forwarding to ViWo stops.
        ItemList.SetOptimalColWidth()
        frmMain.SetStatus("Experiment finished.")
        Auxi.OSDText("Ende")
        Auxi.HideTarget()
        HandPointer.Hide()
        HeadPointer.Hide()
        HeadPointer.SetState("STANDBY")
        Auxi.SendTrackerDataToViWo(False)
        Return ""

' A cancel returns an empty string, as a normal finish does, so callers cannot tell the two apart
' by the result.
CancelLine:
        Auxi.OSDText("Abbruch...")
        Auxi.HideTarget()
        HandPointer.Hide()
        HeadPointer.Hide()
        HeadPointer.SetState("STANDBY")
        Auxi.SendTrackerDataToViWo(False)
        frmMain.SetStatus("Experiment canceled.")
        Return ""

' Runs the same cleanup as a cancel, but the returned text carries the error.
ErrLine:
        Auxi.OSDText("Fehler...")
        Auxi.HideTarget()
        HandPointer.Hide()
        HeadPointer.Hide()
        HeadPointer.SetState("STANDBY")
        Auxi.SendTrackerDataToViWo(False)
        Return "Experiment Error: " & szError
    End Function

    Sub OnSnapshot()
    End Sub

    Sub OnConnect()
        Dim lUbound As Integer

        ' A channel side counts as connected when GetUbound gives 0 or more for its parameter
        ' array.
        lUbound = Proc.GetUbound(gfreqParL)
        gblnConnectLeft = (lUbound >= 0)
        lUbound = Proc.GetUbound(gfreqParR)
        gblnConnectRight = (lUbound >= 0)

        ' A missing left or right channel is only reported; the flags stay False and the
        ' connection is not stopped.
        If gblnConnectLeft = False Or gblnConnectRight = False Then
            MsgBox("Define a channel in Settings/Signal for the headphones" & vbNewLine & _
            "The entries Amplitude and SPL Offset will be used in the experiments", MsgBoxStyle.Critical)
        End If
    End Sub

    Sub OnDisconnect()
    End Sub

    '-----------------------------------------------
    '
    'Name:	OnOutputResponse
    '
    'Desc:	Handle the response from the OutputDevice
    '
    'Parm:	Command: command which is to be processed
    '
    '-----------------------------------------------
    Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
    End Sub

End Module
