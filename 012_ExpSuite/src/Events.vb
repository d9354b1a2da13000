' Sets up a two-interval, two-alternative discrimination experiment in four types (dual- or
' single-electrode, ITD or pitch) and holds the handlers that run it. OnLoad fills the global type
' tables, the settings constants gconstExp and variables gvarExp, the item-list columns and the
' settings-dialog callbacks; OnCreateItemList then expands the chosen variable values held in
' Config into one item per combination. OnStimulateSelected, OnStimulateAll and OnStartExperiment
' build each item's two stimulus interval pairs with Create.StimSequence, either directly or
' through OnStimulateSelected, and play them through Output in the same load, wait, start and
' wait-for-ready sequence. OnStartExperiment also collects the subject's answer and scores it
' against the item's Order. OnConnect must pass its fitting and electrode checks before it sets
' the connect flags and adds vfEditable to type-dependent constants, and OnDisconnect clears the
' flags and removes those bits again.
Option Strict Off
Option Explicit On

Imports ExpSuite.FWintern

''' <summary>
''' The handlers keep no fields of their own; whatever one handler leaves in gconstExp, ItemList,
''' Config or the connect flags is what the next one sees.
''' </summary>
Module Events

	''' <summary>
	''' Fills the tables by type index 0 to 3 in order; types 2 and 3 copy their values from types 0
	''' and 1, so the entries of 0 and 1 must be assigned first or the copies pick up whatever the
	''' arrays held before.
	''' </summary>
	Sub OnLoad()
        
		'
		'***** DEFINITION OF Experiment Types *****
        '

        ' Each Experiment Type is defined by its number (0, 1, ...) and its name.
        ' Furthermore, the AFC/IFC mode, the experiment mode, the response names
        ' and the request text are determined.

		' Experiment type 0
		gszExpTypeNames(0) = "Dual-electrode ITD"
		' Two response alternatives and two intervals; glExpAFC also sizes the response-code array
		' in OnExpShow and bounds the answers OnStartExperiment accepts, which are then 0 and 1.
		glExpAFC(0) = 2
		glExpIFC(0) = 2
		' Passed unchanged to frmExp.Init in OnExpShow.
		glExpMode(0) = 3
		' Split at the semicolon in OnExpShow; the position in the list is the response index, so
		' "Links" is answer 0 and "Rechts" answer 1, matching the Order meaning 0/left, 1/right.
		gszExpResponseNames(0) = "Links;Rechts"
		' Shown to the subject by OnExpShow and again by OnStartExperiment; it asks whether the
		' second tone was left or right of the first.
		gszExpRequestText(0) = "War der zweite Ton LINKS oder RECHTS vom ersten Ton?"

		' Experiment type 1
		gszExpTypeNames(1) = "Dual-electrode pitch"
		glExpAFC(1) = 2
		glExpIFC(1) = 2
		glExpMode(1) = 3
		' For pitch, answer 0 is "Tiefer" (lower) and answer 1 "Höher" (higher), matching Order
		' 0/lower, 1/higher.
		gszExpResponseNames(1) = "Tiefer;Höher"
		gszExpRequestText(1) = "Was der zweite Ton TIEFER oder HÖHER als der erste Ton?"

        ' Experiment type 2
        gszExpTypeNames(2) = "Single-electrode ITD"
        ' The single-electrode ITD type takes over every response setting of type 0; the values
        ' are copied at this moment, so a later change to type 0 in this routine would not reach
        ' type 2.
        glExpAFC(2) = glExpAFC(0)
        glExpIFC(2) = glExpIFC(0)
        glExpMode(2) = glExpMode(0)
        gszExpResponseNames(2) = gszExpResponseNames(0) 
        gszExpRequestText(2) = gszExpRequestText(0)

        ' Experiment type 3
        gszExpTypeNames(3) = "Single-electrode pitch"
        ' Same copy for single-electrode pitch from type 1; OnExpShow and OnStartExperiment then
        ' treat types 1 and 3 alike for buttons, keys and feedback.
        glExpAFC(3) = glExpAFC(1)
        glExpIFC(3) = glExpIFC(1)
        glExpMode(3) = glExpMode(1)
        gszExpResponseNames(3) = gszExpResponseNames(1) 
        gszExpRequestText(3) = gszExpRequestText(1)

		'
		'***** GLOBAL ROOTS FOR EXPERIMENTAL FILE DIRECTORIES *****
		'

		' DataDirectory.AddDir is needed in case you want to specify your experimental
		' file directories relative to a Directory Root Directory.
		DataDirectory.AddDir("Loudness-balanced amplitudes", "C:\Windows")

        '
        '***** DEFINITION OF SETTINGS/CONSTANTS *****
        '

        ' Set the dimension value of gconstExp accordingly
        ReDim gconstExp(27)

        ' *** General ***
		With gconstExp(Config.gExpConstCnt)
			' Every constant is addressed as gExpConstCnt plus an offset, and OnConnect and
			' OnDisconnect rewrite the Flags of offsets 0, 9, 11 and 15 to 27 by number, so moving
			' an entry to another offset changes what those handlers touch.
			.szName = "Stimulus Type"
			.szDescription = "MUST be either high-rate AM (HR), " & _
							 "high-rate AM with SIPI pulses (SIPI), " & _
						 	 "high-rate AM with ENH pulses (ENH), or low-rate (LR)."
			' For choice constants szUnit holds the allowed values separated by semicolons;
			' OnConnect compares Config.gStimType against exactly these four strings and reports
			' any other value as an unknown stimulus type.
			.szUnit = "HR;SIPI;ENH;LR"
			' Starts without vfEditable; OnConnect adds vfEditable and OnDisconnect sets the flags
			' back to this value, so the editable bit is present only between a successful connect
			' and the next disconnect.
			.Flags = VariableFlags.vfRelativeDataDir6
			.varDefault = "HR"
		End With

        With gconstExp(Config.gExpConstCnt + 1)
            ' gStimDur enters the hardware timeout in OnStimulateSelected and OnStartExperiment
            ' together with the stimulus buffer and the repetition count.
            .szName = "Stimulus Duration"
            .szDescription = "Duration of stimulus, including onset and offset ramp."
            .szUnit = "ms"
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
            .varDefault = "500"
            .dMin = 1.0
            .dMax = 2500.0
        End With

        With gconstExp(Config.gExpConstCnt + 2)
            ' Onset and offset ramps share the range 0 to 2500 ms with the stimulus duration,
            ' whose description says the duration includes both ramps.
            .szName = "Onset Ramp Duration"
            .szDescription = "Duration of the fade-in ramp of the stimulus."
            .szUnit = "ms"
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
            .varDefault = "100"
            .dMin = 0.0
            .dMax = 2500.0
        End With

        With gconstExp(Config.gExpConstCnt + 3)
            .szName = "Offset Ramp Duration"
            .szDescription = "Duration of the fade-out ramp of the stimulus."
            .szUnit = "ms"
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
            .varDefault = "100"
            .dMin = 0.0
            .dMax = 2500.0
        End With

        With gconstExp(Config.gExpConstCnt + 4)
            ' Gives 2 · n + 1 flanker stimuli; the same factor multiplies the per-stimulus time in
            ' the hardware timeout, e.g. 2 repetitions give 5 stimuli and five times duration plus
            ' buffer.
            .szName = "Stimulus Repetitions"
            .szDescription = "Inconsistent-cue stimuli ONLY: # of flanker repetitions both before and after " & _
                             "the target/flanker complex (# flanker stimuli = 2 · Stimulus Repetitions + 1)."
            .szUnit = ""
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
            .varDefault = "0"
            .dMin = 0.0
            .dMax = 10.0
        End With

		With gconstExp(Config.gExpConstCnt + 5)
			' Added to the stimulus duration for each of the 2 · Stimulus Repetitions + 1 stimuli
			' when the hardware timeout is computed.
			.szName = "Stimulus Buffer"
            .szDescription = "Duration of the temporal 'overhead' at the end of EACH stimulus."
			.szUnit = "ms"
			.Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
            .varDefault = "100"
            .dMin = 1.0
            .dMax = 2500.0
		End With

		' Offset 6 receives only vfHidden and no name, as do offsets 12 and 14, so the numbering
		' stays continuous while each such slot carries only the hidden flag.
		gconstExp(Config.gExpConstCnt + 6).Flags = VariableFlags.vfHidden

        ' *** Stimulation-type-specific ***

		' High-rate
		' (HR, SIPI, ENH)
		With gconstExp(Config.gExpConstCnt + 7)
			' For HR, SIPI and ENH, OnConnect requires the rounded product of each fitting's
			' PulsePeriod and TimeBase to equal the rounded carrier pulse period, so with the
			' default 1000 us both fittings must give a product that rounds to 1000.
			.szName = "Carrier Pulse Period (CPP)"
			.szDescription = "HR/SIPI/ENH only. Restricted by implementation of the variable FD."
			.szUnit = "us"
            .Flags = VariableFlags.vfInteger2 Or VariableFlags.vfNonZero Or VariableFlags.vfExp Or VariableFlags.vfStimTypeHRDepEx
            .varDefault = "1000"
            .dMin = 100.0
            .dMax = 10000.0
		End With

        ' Low-/high-rate
        With gconstExp(Config.gExpConstCnt + 8)
            ' For LR, OnConnect compares the fitting product against 1000 times the rounded AM
            ' period, so the default 10 ms requires a product that rounds to 10000.
            .szName = "AM Period"
            .szDescription = "AM period (HR/SIPI/ENH stimuli) or PULSE period (LR stimuli)."
            .szUnit = "ms"
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfExp Or VariableFlags.vfStimTypeHRDepEx
            .varDefault = "10"
            .dMin = 1.0
            .dMax = 100.0
        End With

        ' High-rate
        With gconstExp(Config.gExpConstCnt + 9)
            ' OnConnect replaces these flags by vfFloat, vfNonZero, vfExp, vfStimTypeHRDepEx and
            ' vfEditable, and OnDisconnect restores exactly this set.
            .szName = "AM Depth"
            .szDescription = "High-rate AM stimuli: Depth of the modulation."
            .szUnit = ""
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfExp Or VariableFlags.vfStimTypeHR
            .varDefault = "0.3"
            .dMin = 0.0
            .dMax = 1.0
        End With
		
        ' SIPI/ENH
        With gconstExp(Config.gExpConstCnt + 10)
            ' Integer from 1 to 10; per the formula in the description, an AM period of 10 with
            ' factor 3 gives a SIPI/ENH rate of 30, and the default 1 leaves it equal to the AM
            ' period.
            .szName = "SIPI/ENH Factor"
            .szDescription = "AM Period · SIPI/ENH Factor = SIPI/ENH Rate."
            .szUnit = ""
            .Flags = VariableFlags.vfInteger3 Or VariableFlags.vfExp Or VariableFlags.vfStimTypeHRDepEx
            .varDefault = "1"
            .dMin = 1.0
            .dMax = 10.0
        End With

		' SIPI/ENH
        With gconstExp(Config.gExpConstCnt + 11)
            ' The unit depends on the stimulus type, a delay in us for SIPI and an enhancement in
            ' dB for ENH; OnConnect and OnDisconnect switch its flags in the same way as those of
            ' the AM depth.
            .szName = "SIPI Delay/Pulse Enhancement (ENH)"
            .szDescription = "Delay SIPI-pulse onset (re its predecessing carrier pulse, HR-SIPI) OR " & _
                             "pulse enhancement (HR-ENH)."
            .szUnit = "us/dB"
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfStimTypeHR
            .varDefault = "55"
            .dMin = 1.0
            .dMax = 500.0
        End With

		gconstExp(Config.gExpConstCnt + 12).Flags = VariableFlags.vfHidden

		' General
		With gconstExp(Config.gExpConstCnt + 13)
            ' Given in percent of the dynamic range and limited to 0 to 10; the default 0 applies
            ' no roving per the description.
            .szName = "Rove Ratio"
            .szDescription = "Amount of uniformly distributed, random level roving relative to the " & _
							 "dynamic range (DR)."
            .szUnit = "% DR"
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfStimTypeHR
            .varDefault = "0"
            .dMin = 0.0
            .dMax = 10.0
        End With

		gconstExp(Config.gExpConstCnt + 14).Flags = VariableFlags.vfHidden


        '
        '***** DEFINITION OF SETTINGS/VARIABLES *****
        '

        ' Set the dimension value of gvarExp accordingly.

        ReDim gvarExp(5)

        ' Variables hold semicolon-separated lists; OnCreateItemList makes one item per
        ' combination of the entries it reads from Config, so the four default delays alone
        ' contribute a factor of 4 to the item count.
        With gvarExp(Config.gExpVarCnt + 0)
            .szName = "Between-Electrode Delay"
            .szDescription = "Delay between the stimuli at the two electrodes, " & _
                             "expressed relative to the Fundamental Period T0."
            .szUnit = "% T0"
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero
            .szDefault = "3.96;31.87;34.74;47.82"
            .dMin = 0.0
            .dMax = 100.0
        End With

        ' The With blocks use explicit offsets, so their order in the source does not matter;
        ' offsets 0 to 5 are all assigned.
        With gvarExp(Config.gExpVarCnt + 2)
            .szName = "Stimulation Mode"
            .szDescription = "Determines whether the cues are consistent or not across " & _
							 "the two intervals of the discrimination task." & _
							 "MUST be either consistent-cue (CC) or inconsistent-cue (IC)."
            ' The codes are copied unchanged into the item list's Stimulation Mode column.
            .szUnit = "CC;IC"
            .Flags = VariableFlags.vfRelativeDataDir6
            .szDefault = "CC"
        End With

        With gvarExp(Config.gExpVarCnt + 5)
            ' The Order value is the correct answer: OnStartExperiment compares it with the
            ' response index, so Order 1 in an ITD item means "Rechts" on NumPad6 is correct.
            .szName = "Order"
            .szDescription = "Order of intervals in the two-interval discrimination task." & vbCrLf & _
                             "Second interval: ITD: 0/left, 1/right; pitch: 0/lower, 1/higher."
            .szUnit = "0;1"
            .Flags = VariableFlags.vfNonZero
            ' Both orders by default, which doubles the item count.
            .szDefault = "0;1"
        End With

	' Read only for the dual-electrode types 0 and 1; the single-electrode types neither require
	' it nor write its column.
	With gvarExp(Config.gExpVarCnt + 1)
            .szName = "Tonotopic Separation"
            .szDescription = "Separation between target and flanker electrode. " & _
							 "MUST be either apical-narrow (AN), apical-wide (AW), " & _
							 "basal-narrow (BN), or basal-wide (BW)."
            .szUnit = "AN;AW;BN;BW"
            .Flags = VariableFlags.vfRelativeDataDir6
            .szDefault = "AN;AW;BN;BW"
        End With

        With gvarExp(Config.gExpVarCnt + 3)
            ' Read for types 0 and 2; its entry count multiplies the item count, so the five
            ' defaults make five items for each other combination.
            .szName = "ITD"
            .szDescription = "Interaural time difference, applied to all electrodes."
            .szUnit = "us"
            .Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero
            .szDefault = "50;100;200;400;800"
            .dMin = 0.0
            .dMax = 5000.0
        End With

       With gvarExp(Config.gExpVarCnt + 4)
            ' szUnit lists the permitted FD values and the default picks four of them; types 1 and
            ' 3 use it in place of the ITD.
            .szName = "FD"
            .szDescription = "Frequency difference between trials of the discrimination task, applied to all electrodes."
            .szUnit = "10;11;22;33;38;44;50;63;71;75;86;100"
            .Flags = VariableFlags.vfStimTypeLRDepEx Or VariableFlags.vfStimTypeHRDepEx
            .szDefault = "10;22;38;50"
        End With

        '
        '***** DEFINITION OF ITEMLIST COLUMNS *****
        '

        With ItemList
            ' Items are later addressed by column name, so each name added here must match the
            ' strings used in the Item calls of this module character for character.
            .Reset()

            ' Filled with the one-based position lCnt + 1 by OnCreateItemList.
            .AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0.0, 0.0)
            .AddCol("Between-Electrode Delay", clsItemList.ItemListFlags.ifFloat Or _
                    clsItemList.ItemListFlags.ifNonZero, "% T0", 0.0, 50.0)
            .AddCol("Tonotopic Separation", clsItemList.ItemListFlags.ifRelativeDataDir6, _
                    "AN;AW;BN;BW", 0.0, 0.0)
            .AddCol("Stimulation Mode", clsItemList.ItemListFlags.ifRelativeDataDir6, _
                    "CC;IC", 0.0, 0.0)
            .AddCol("ITD", clsItemList.ItemListFlags.ifFloat Or _
                    clsItemList.ItemListFlags.ifNonZero, "us", 0.0, 5000.0)
            .AddCol("FD", clsItemList.ItemListFlags.ifNonZero, _
                    "10;11;22;33;38;44;50;63;71;75;86;100", 0.0, 0.0)
            .AddCol("Order", clsItemList.ItemListFlags.ifNonZero, "0;1", 0.0, 0.0)
            ' The two amplitude columns take integers from 0 to 127 in "cu".
            .AddCol("Amp L (T/F)", clsItemList.ItemListFlags.ifInteger3 Or clsItemList.ItemListFlags.ifNonZero, "cu", 0.0, 127.0)
            .AddCol("Amp R (T/F)", clsItemList.ItemListFlags.ifInteger3 Or clsItemList.ItemListFlags.ifNonZero, "cu", 0.0, 127.0)
            ' Response receives the pressed answer index and Correct "1" or "0" in
            ' OnStartExperiment; both are emptied when an item is started while Fresh or
            ' Processing.
            .AddCol("Response", clsItemList.ItemListFlags.ifNonZero, "0;1", 0.0, 0.0)
            .AddCol("Correct", clsItemList.ItemListFlags.ifNonZero, "0;1", 0.0, 0.0)
            ' OnCreateAllStimuli and OnStartExperiment append the missing-amplitude note to what
            ' is already here, so each pass that finds missing amplitudes adds the text once more.
            .AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0.0, 0.0)
        End With

		'
        '***** DEFINITION OF RESULT ITEM LIST *****
        '

		frmMain.SetResultList("Possible Between-El. Delays [Sel. Item(s)];" & _
			                  "Show Unprocessed Results;" & _
			                  "Show Post-Processed d' Scores")


        ' Initialize settings dialog
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)
        ' Each callback is a delegate to a handler in EventsSettings, registered with frmSettings
        ' next to the load callback.
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)

    End Sub

	''' <summary>
	''' Prepares frmExp for experiment type lType and places it at rectPos; any non-empty string
	''' returned by Init, SetResponseButtons or SetResponseKeys ends the routine with a critical
	''' message box before the form is shown.
	''' </summary>
	Sub OnExpShow(ByVal lType As Integer, _
	              ByVal rectPos As RECT, Optional ByVal lFlags As frmExp.EXPFLAGS = 0)

		' tForceBits is reused: first it holds button codes for SetResponseButtons, then key codes
		' for SetResponseKeys; entry i belongs to response index i in both uses.
		Dim ret As String, tForceBits() As Integer
		Dim szButtons() As String

		'Initialize screen with error checking; use of ExpFlags is possible.
		ret = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
		' A non-zero Len counts as True, so any error text leads to error_proc.
		If Len(ret) Then GoTo error_proc

		'Set Response Names for AFC/IFC-mode toggling
		szButtons = Split(gszExpResponseNames(lType), ";")
        ' Splitting "Links;Rechts" gives two labels whose positions 0 and 1 are the response
        ' indices.
        frmExp.SetResponseNames(szButtons, Nothing, Nothing, Nothing)

        ' Map responses
        ReDim tForceBits(glExpAFC(lType) - 1)
        ' Types 0 and 2 share one mapping and types 1 and 3 the other, mirroring how OnLoad copied
        ' their response settings.
        Select Case lType
            Case 0, 2 ' ITD
                tForceBits(0) = 6
                tForceBits(1) = 7

            Case 1, 3 ' Pitch
                ' Position decides the answer: the first code belongs to "Tiefer", the second to
                ' "Höher".
                tForceBits(0) = 12
                tForceBits(1) = 11
        End Select

		' Set response buttons
        ret = frmExp.SetResponseButtons(tForceBits, 0, 0)
		If Len(ret) Then GoTo error_proc

        ' Set response keys
		Select Case lType
            Case 0, 2 ' ITD
                ' Keypad 4 and 6 lie left and right, so answer 0 ("Links") is on the left-hand key
                ' and answer 1 ("Rechts") on the right-hand key.
                tForceBits(0) = Keys.NumPad4
                tForceBits(1) = Keys.NumPad6

			Case 1, 3 ' Pitch
                ' Keypad 2 and 8 lie bottom and top, so the lower key gives answer 0 ("Tiefer")
                ' and the upper key answer 1 ("Höher").
                tForceBits(0) = Keys.NumPad2
                tForceBits(1) = Keys.NumPad8
        End Select
        ret = frmExp.SetResponseKeys(tForceBits, Keys.Return, Keys.Return)

		If Len(ret) Then GoTo error_proc

		'Set Request Text
		frmExp.SetRequestText(gszExpRequestText(lType), System.Drawing.Color.Empty)

		'Set Screen Position
		frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)

		'Show Dialog
		frmExp.Show()

		' Leaves before error_proc when every setup call returned an empty string.
		Exit Sub

error_proc:
		MsgBox(ret, MsgBoxStyle.Critical, "Show Experiment Screen")
		Exit Sub

	End Sub

	''' <summary>
	''' Returns 0 after filling the list, or shows all validation messages in one box and returns a
	''' non-zero value; every missing variable is reported before the list is touched.
	''' </summary>
	Function OnCreateItemList() As Integer

        Dim ret As Integer, lCnt As Integer, strErrMsg As String
        Dim lACnt As Integer, _
            lMCnt As Integer, lITDCnt As Integer, lFDCnt As Integer, _
            lFlCnt As Integer, lOCnt As Integer
        ' Holds the separation count (1 for single-electrode types) multiplied by the ITD or FD
        ' count, e.g. 4 separations and 5 ITDs give 20.
        Dim lFlanMode As Integer


		With ItemList

			' Settings must be loaded and variables set
			If IsNothing(Config.gAcrossElStimDelay) Then _
                strErrMsg = strErrMsg & "Settings/Variables: No Between-Electrode Delay " & _
                            "specified." & vbCrLf
            If IsNothing(Config.gStimMode) Then _
                strErrMsg = strErrMsg & "Settings/Variables: No Stimulation Mode " & _
                            "specified." & vbCrLf

            Select Case INISettings.glExpType

                Case 0, 1
                    ' A missing separation leaves lFlanMode at 0, but that case already has a
                    ' message and never reaches the loops.
                    If IsNothing(Config.gElSep) Then _
                        strErrMsg = strErrMsg & "Settings/Variables: No Tonotopic " & _
                                    "Separation specified." & vbCrLf
                    If Not IsNothing(Config.gElSep) Then _
                        lFlanMode = UBound(Config.gElSep) + 1

                Case 2, 3 ' Single-electrode experiment
                    lFlanMode = 1

            End Select

            ' Only the cue variable of the chosen type is required: ITD for types 0 and 2, FD for
            ' types 1 and 3.
            Select Case INISettings.glExpType

                Case 0, 2 ' ITD
                    If IsNothing(Config.gITD) Then
                        strErrMsg = strErrMsg & "Settings/Variables: No ITD " & _
                                    "specified." & vbCrLf
                    Else
                        lFlanMode = lFlanMode * (UBound(Config.gITD) + 1)
                    End If

                Case 1, 3 ' Pitch
                    If IsNothing(Config.gFD) Then
                        strErrMsg = strErrMsg & "Settings/Variables: No FD " & _
                                    "specified." & vbCrLf
                    Else
                        lFlanMode = lFlanMode * (UBound(Config.gFD) + 1)
                    End If

            End Select

            If IsNothing(Config.gOrder) Then _
                strErrMsg = strErrMsg & "Settings/Variables: No Order " & _
                            "specified." & vbCrLf

            ' Any message jumps to oops before Clear, so an existing list is left as it was.
            If Len(strErrMsg) Then GoTo oops

            .Clear()

            ' Create item list, enter the loops!
            lCnt = 0

            ' The loops below write exactly delays × modes × lFlanMode × orders rows; with the
            ' defaults, type 0 gives 4 × 1 × (4 × 5) × 2 = 160 items, type 1 gives 128, type 2
            ' gives 40 and type 3 gives 32.
            .ItemCount = .ItemCount + _
                (UBound(Config.gAcrossElStimDelay) + 1) * _
                (UBound(Config.gStimMode) + 1) * _
                lFlanMode * _
                (UBound(Config.gOrder) + 1)

            ' Every type nests its loops in the same order, delay outermost and Order innermost,
            ' so neighbouring items differ first in Order; the loops must cover the same arrays as
            ' the count above or the rows written would not match it.
            Select Case INISettings.glExpType
                Case 0
                    For lACnt = 0 To UBound(Config.gAcrossElStimDelay)
                        For lFlCnt = 0 To UBound(Config.gElSep)
                            For lMCnt = 0 To UBound(Config.gStimMode)
                                For lITDCnt = 0 To UBound(Config.gITD)
                                    For lOCnt = 0 To UBound(Config.gOrder)
                                        ' Val reads the leading number of each entry before TStr
                                        ' writes it back, so numeric columns receive the parsed
                                        ' number instead of the raw text, and an entry without a
                                        ' leading number becomes 0.
                                        .Item(lCnt, "Index") = TStr(lCnt + 1)
                                        .Item(lCnt, "Between-Electrode Delay") = _
                                            TStr(CDbl(Val(Config.gAcrossElStimDelay(lACnt))))
                                        ' Separation and mode are codes and are copied as they
                                        ' are.
                                        .Item(lCnt, "Tonotopic Separation") = _
                                            Config.gElSep(lFlCnt)
                                        .Item(lCnt, "Stimulation Mode") = _
                                            Config.gStimMode(lMCnt)
                                        .Item(lCnt, "ITD") = _
                                            TStr(CDbl(Val(Config.gITD(lITDCnt))))
                                        .Item(lCnt, "Order") = _
                                            TStr(CDbl(Val(Config.gOrder(lOCnt))))
                                        lCnt = lCnt + 1
                                    Next
                                Next
                            Next
                        Next
                    Next
                ' Same as type 0 with FD in place of ITD; the ITD column stays unwritten.
                Case 1
                    For lACnt = 0 To UBound(Config.gAcrossElStimDelay)
                        For lFlCnt = 0 To UBound(Config.gElSep)
                            For lMCnt = 0 To UBound(Config.gStimMode)
                                For lFDCnt = 0 To UBound(Config.gFD)
                                    For lOCnt = 0 To UBound(Config.gOrder)
                                        .Item(lCnt, "Index") = TStr(lCnt + 1)
                                        .Item(lCnt, "Between-Electrode Delay") = _
                                            TStr(CDbl(Val(Config.gAcrossElStimDelay(lACnt))))
                                        .Item(lCnt, "Tonotopic Separation") = _
                                            Config.gElSep(lFlCnt)
                                        .Item(lCnt, "Stimulation Mode") = _
                                            Config.gStimMode(lMCnt)
                                        .Item(lCnt, "FD") = _
                                            TStr(CDbl(Val(Config.gFD(lFDCnt))))
                                        .Item(lCnt, "Order") = _
                                            TStr(CDbl(Val(Config.gOrder(lOCnt))))
                                        lCnt = lCnt + 1
                                    Next
                                Next
                            Next
                        Next
                    Next
                ' Single-electrode ITD has no separation loop, so the Tonotopic Separation column
                ' stays unwritten and lFlanMode was the ITD count alone.
                Case 2
                    For lACnt = 0 To UBound(Config.gAcrossElStimDelay)
                        For lMCnt = 0 To UBound(Config.gStimMode)
                            For lITDCnt = 0 To UBound(Config.gITD)
                                For lOCnt = 0 To UBound(Config.gOrder)
                                    .Item(lCnt, "Index") = TStr(lCnt + 1)
                                    .Item(lCnt, "Between-Electrode Delay") = _
                                        TStr(CDbl(Val(Config.gAcrossElStimDelay(lACnt))))
                                    .Item(lCnt, "Stimulation Mode") = _
                                        Config.gStimMode(lMCnt)
                                    .Item(lCnt, "ITD") = _
                                        TStr(CDbl(Val(Config.gITD(lITDCnt))))
                                    .Item(lCnt, "Order") = _
                                        TStr(CDbl(Val(Config.gOrder(lOCnt))))
                                    lCnt = lCnt + 1
                                Next
                            Next
                        Next
                    Next
                ' Single-electrode pitch loops over delays, modes, FDs and orders only.
                Case 3
                    For lACnt = 0 To UBound(Config.gAcrossElStimDelay)
                        For lMCnt = 0 To UBound(Config.gStimMode)
                            For lFDCnt = 0 To UBound(Config.gFD)
                                For lOCnt = 0 To UBound(Config.gOrder)
                                    .Item(lCnt, "Index") = TStr(lCnt + 1)
                                    .Item(lCnt, "Between-Electrode Delay") = _
                                        TStr(CDbl(Val(Config.gAcrossElStimDelay(lACnt))))
                                    .Item(lCnt, "Stimulation Mode") = _
                                        Config.gStimMode(lMCnt)
                                    .Item(lCnt, "FD") = _
                                        TStr(CDbl(Val(Config.gFD(lFDCnt))))
                                    .Item(lCnt, "Order") = _
                                        TStr(CDbl(Val(Config.gOrder(lOCnt))))
                                    lCnt = lCnt + 1
                                Next
                            Next
                        Next
                    Next
            End Select

        End With

		Return 0

oops:
		If Len(strErrMsg) = 0 Then strErrMsg = TStr(ret)
        MsgBox(strErrMsg, MsgBoxStyle.Critical, "Create Item List")
        ' Only validation messages reach oops, so ret is still 0 here and the caller receives 1.
        If ret = 0 Then ret = 1
		Return ret

	End Function

	''' <summary>
	''' Plays the two interval pairs of item lRow without asking for a response; returns "" on
	''' success or after a cancel, otherwise the error text prefixed with "Stimulate Selected Item:
	''' ". lTO is overwritten before use and passed ByVal, so the caller's value has no effect.
	''' </summary>
	Function OnStimulateSelected(ByVal lRow As Integer, _
	                             ByVal lTO As Integer, _
	                             ByVal szLeft As String, _
	                             ByVal szRight As String) As String

        Dim lElCnt As Integer
		' Every WaitHP call of this item receives the same lStart, the first one with a wait of 0.
		Dim lStart As Int64
		
        Dim strErrMsg As String = ""
        Dim filename1L As String = "", filename1R As String = "", filename2L As String = "", filename2R As String = ""
        ' Set by Create.StimSequence; a True value means required amplitudes are missing.
        Dim blnCheckAmpNaN As Boolean = False


		' Hardware timeout in ms: with the defaults of 500 ms duration, 100 ms buffer and 0
		' repetitions it is 2 · (600 · 1) + 300 = 1500, and WaitForReady is later given twice
		' that, 3000 ms.
		With ItemList

            ' Maximum duration of waiting for hardware [in ms]
            lTO = 2 * ((Config.gStimDur + Config.gStimBuffer) * (2 * Config.gStimRep + 1)) + 300

            ' Create sound arrays
            ' Only CreateSamples of Create.vb has to be altered if 
            ' stimulation parameters are changed
            strErrMsg = Create.StimSequence(lRow, filename1L, filename1R, filename2L, filename2R, _
                                            blnCheckAmpNaN)
            ' A missing amplitude replaces any text StimSequence returned, and in either case
            ' nothing is played.
            If blnCheckAmpNaN Then
                strErrMsg = "Index #" & TStr(lRow + 1) & ": Required amplitude(s) not " & _
                            "available (NaN value(s) amplitude mat-file)."
            End If
            If Len(strErrMsg) Then GoTo oops

			' Play waiting
			WaitHP(lStart, 0)

            ' Sound files
            For lElCnt = 0 To 1

                ' Load sound into HW buffer and test levels
                If lElCnt = 0 Then
                    ' Left electrode
                    strErrMsg = Output.LoadStimulationFile(filename1L, filename1R, 0, 0)
                    ' The first pass loads the files of interval 1 for both sides, the second pass
                    ' those of interval 2.
                    frmMain.SetStatus("L1: " & filename1L)
                    frmMain.SetStatus("R1: " & filename1R)
                Else
                    ' Right electrode
                    strErrMsg = Output.LoadStimulationFile(filename2L, filename2R, 0, 0)
                    frmMain.SetStatus("L2: " & filename2L)
                    frmMain.SetStatus("R2: " & filename2R)
                End If
                ' A load error ends the routine with the error text.
                If Len(strErrMsg) Then GoTo oops

                ' Start of stimulation -----------------------------------------------------

                ' Wait before stimulus
                If WaitHP(lStart, glPreStimBreak) Then Exit For
                ' Both outputs are set to 2 after the pre-stimulus break and back to 0 after the
                ' post-stimulus hold; a True result from any WaitHP leaves the loop at once.
                frmMain.SetOutputStatus(0, 2)
                frmMain.SetOutputStatus(1, 2)

                ' Wait before stimulus
                If WaitHP(lStart, glPreStimVisu) Then Exit For

                ' Early cancel at the end of the pre stimulus break
                If gblnCancel Then
                    ' Cancel is read only here and after the hardware reports ready; Exit For
                    ' leads to the normal return of "", so a cancel is not reported as an error.
                    frmMain.SetStatus("Stimulation canceled")
                    Exit For
                End If

                ' Stimulate
                strErrMsg = Output.StartStimulation()
                ' Start errors leave through oops with the error text.
                If Len(strErrMsg) Then GoTo oops
                frmMain.SetStatus("Stimulation in process - Please wait...")

                ' Wait for DONE flags of hardware
                strErrMsg = Output.WaitForReady(2 * lTO, 0)
                ' WaitForReady gets twice the computed timeout before it reports an error.
                If Len(strErrMsg) Then GoTo oops

                ' Early testing for cancel
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    Exit For
                End If

                ' Hold signal
                If WaitHP(lStart, glPostStimVisu) Then Exit For

                ' Stimulus off, mute LEDs
                frmMain.SetOutputStatus(0, 0)
                frmMain.SetOutputStatus(1, 0)

                ' Wait after stimulus
                If lElCnt = 0 Then
                    ' The inter-stimulus break follows only the first interval, so the second
                    ' interval ends without it.
                    If WaitHP(lStart, glInterStimBreak) Then Exit For
                End If

            Next 'lElCnt

        End With
		' Reached after both intervals and also after any Exit For.
		Return ""

oops:
		Return "Stimulate Selected Item: " & strErrMsg

	End Function


	''' <summary>
	''' Builds the stimulus files of every item without playing them; missing amplitudes are noted
	''' in the item's Description and the run continues, while an error text from StimSequence or a
	''' cancel stops it with a message box.
	''' </summary>
	Sub OnCreateAllStimuli()
		
		Dim ret As String, lCnt As Integer
        Dim sFFile1L As String = "", sFFile1R As String = "", sFFile2L As String = "", sFFile2R As String = ""
        Dim blnCheckAmpNaN As Boolean = False

        ret = ""
		With ItemList

            ' Progress after each item is (lCnt + 1) / ItemCount · 100, e.g. 40 of 160 items give
            ' 25; with an empty list the loop is skipped and the status still reports all stimuli
            ' created.
            For lCnt = 0 To .ItemCount - 1

                ' The current item is selected before its files are built for the same row.
                .ItemIndex = lCnt

                ' Create sound arrays
                ' Only CreateSamples of Create.vb has to be altered if 
                ' stimulation parameters are changed
                ret = Create.StimSequence(lCnt, sFFile1L, sFFile1R, sFFile2L, sFFile2R, _
                                          blnCheckAmpNaN)
                ' An error text from StimSequence stops the whole run; later items are not built.
                If Len(ret) > 0 Then GoTo oops

                ' Check whether corresponding amplitudes exist
                If blnCheckAmpNaN Then
                    ' NOTE: Use "Description" to save short error message for the corresponding item:

                    ' Description
                    .Item(lCnt, "Description") = .Item(lCnt, "Description") & _
                        "Required amplitude(s) not available (NaN value(s) " & _
                            "amplitude mat-file)."

                    ' Reset logical variable
                    blnCheckAmpNaN = False

                End If

                ' Event queing
                System.Windows.Forms.Application.DoEvents()

                ' User interrupt
                If gblnCancel Then
                    ' The DoEvents call just before lets the interface set gblnCancel, which is
                    ' read once per item after that item's files are built.
                    ret = "Creating canceled"
                    GoTo oops
                End If

                ' Update progressbar
                frmMain.SetProgressbar(CSng(lCnt + 1) / CSng(.ItemCount) * 100)

            Next

            frmMain.SetStatus("All stimuli created.")

        End With
		Exit Sub

' Errors and cancels both end here with a critical message.
oops:

        ' Message if some settings have not been loaded
        MsgBox(ret, MsgBoxStyle.Critical, "Create All Stimuli")
        Exit Sub

	End Sub

	''' <summary>
	''' Plays every item in turn through OnStimulateSelected; the first non-empty return text, or a
	''' cancel seen between items, stops the run with a message.
	''' </summary>
	Sub OnStimulateAll()
		
        Dim ret As String, lCnt As Integer
		' Never assigned here, so 0 is passed; OnStimulateSelected computes its own timeout.
		Dim lTO As Integer
		Dim filename1L As String, filename1R As String

		' Passed as the szLeft and szRight arguments of OnStimulateSelected.
		filename1L = "" : filename1R = ""

		With ItemList

			For lCnt = 0 To .ItemCount - 1

                .ItemIndex = lCnt

                ' A cancel inside OnStimulateSelected returns "", so the run reaches the
                ' gblnCancel check below, which then stops it.
                ret = OnStimulateSelected(lCnt, lTO, filename1L, filename1R)
                If Len(ret) > 0 Then GoTo oops

				'Event queing
				System.Windows.Forms.Application.DoEvents()

				'User interrupt
				If gblnCancel Then
					ret = "Stimulation canceled"
					GoTo oops
				End If

				'Update progressbar
				frmMain.SetProgressbar(CSng(lCnt + 1) / CSng(.ItemCount) * 100)

            Next

			frmMain.SetStatus("All items stimulated.")

        End With
		Exit Sub

oops:
		' Shows the error or cancel text in a critical box.
		MsgBox(ret, vbCritical, "Stimulate All")
		Exit Sub

	End Sub


    ''' <summary>
    ''' Runs the experiment item by item from ItemList.ItemIndex: wait for the subject's start,
    ''' build and play the two intervals, wait for an answer and score it against Order, then move
    ''' on with NextItem. Returns "" when the loop ends, "Experiment Canceled" on cancel or abort,
    ''' or "Experiment Error: " with the error text.
    ''' </summary>
    Function OnStartExperiment(ByVal lRow As Integer) As String

        Dim lElCnt As Integer
        Dim FFile1L As String = "", FFile1R As String = "", FFile2L As String = "", FFile2R As String = ""
		Dim lStart As Int64
		' lR first receives the start request code and is later reused for the item's expected
		' answer, the Order value; lResponseFlags holds the subject's answer.
		Dim lResponseFlags As Integer, lR As Integer, lTO As Integer
        ' Becomes True once the gamepad check has passed, so later items skip it.
        Dim blnExpReset As Boolean = False
        Dim blnCheckAmpNaN As Boolean = False
        Dim strErrMsg As String = ""

        frmMain.SetProgressbar(0)
        frmExp.SetProgress(0, "")

        ' Init frmExp for experiment canceling in case of extensive preparation phase
        frmExp.SetRequestText(gszExpRequestText(INISettings.glExpType), System.Drawing.Color.Empty)
        ' The form is shown blank with responses off before any stimulus is built, so a cancel is
        ' possible during preparation.
        frmExp.ShowBlankScreen(INISettings.gblnExpOnTop)
        frmExp.DisableResponse()
        frmExp.ShowStartScreen()

        frmMain.SetStatus("Experiment started.")

        With ItemList

            ' One pass per item; the loop ends when NextItem(0, -1) returns True.
            Do

                'User interrupt
                If gblnCancel Then GoTo cancelitem

                ' Preprocessing and variable determination
                ' Initializing status and item flags
                If .ItemStatus(.ItemIndex, "") = clsItemList.Status.Fresh Or _
                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing Then
                    ' Old results are cleared only for Fresh or Processing items; after a cancel
                    ' the item is still Processing, so a restart clears and repeats it.
                    .Item(.ItemIndex, "Response") = ""
                    .Item(.ItemIndex, "Correct") = ""
                End If
                .ItemStatus(.ItemIndex, "") = clsItemList.Status.Processing

				' Wait for subject's BOC (~ start stimulus)
				frmMain.SetStatus("Waiting for subject...")
                ' Repeats until the gamepad check passes or has passed before; a failed check
                ' shows a request and waits for the next start.
                Do
                    ' Init experiment flow
                    frmExp.EnableResponse(False)

                    ' Wait for subject BOC-Request
                    lR = -1
                    ' Waits for the subject's start request. The codes Next, Previous and Abort end the
                    ' wait, and Abort is then treated as a cancel.
                    Do
                        System.Windows.Forms.Application.DoEvents()
                        ' Polled together with DoEvents so the form and the cancel flag can change
                        ' while waiting.
                        frmExp.GetResponse(lR, Date.MinValue)
                    Loop While lR <> frmExp.RESP_NEXT And lR <> frmExp.RESP_ABORT And _
                        lR <> frmExp.RESP_PREV And Not gblnCancel

                    ' Disable response so that potential space presses before
                    ' start of stimulation are disabled.
                    frmExp.DisableResponse()

                    ' Exit with canceling if requested
                    If gblnCancel Then GoTo cancelitem
                    ' Abort from the subject is handled like a cancel.
                    If lR = frmExp.RESP_ABORT Then GoTo cancelitem

                    ' Check whether Gamepad mode is active when needed
                    If Not blnExpReset Then

                        ' Gamepad mode is NOT wanted
                        If HUI.IsModeEnabled(strErrMsg) = 1 Then

                            ' Gamepad mode is enabled; ask for reset
                            PlayWaveOnError()
                            ' Plays the error sound and asks, in German, to deactivate gamepad
                            ' mode and press start again; the loop then waits for the next start
                            ' request.
                            frmExp.ShowStartScreen("Gamepad MODE bitte deaktivieren!" & vbCrLf & _
                                                   "Danach bitte erneut auf Start drücken!")

                        Else

                            ' Gamepad mode is disabled; execute experiment
                            blnExpReset = True

                            ' Escape loop
                            Exit Do

                        End If

                    Else

                        ' Later items pass straight through once the check has succeeded.
                        Exit Do

                    End If

                Loop

                ' Set again after the loop; from here lR is reused, receiving the item's Order as
                ' the expected answer.
                blnExpReset = True

                ' Get stimulus information
                lR = CInt(Val(.Item(.ItemIndex, "Order")))

                ' The following line sets a limit for the maximum duration of waiting for
                ' hardware
                lTO = 2 * ((Config.gStimDur + Config.gStimBuffer) * _
                            (2 * Config.gStimRep + 1)) + 300 '[in ms]

                ' Get output file (samples) name(s) and create sample file
                ' Only CreateSamples of Create.vb has to be altered if 
                ' stimulation parameters are changed
                strErrMsg = Create.StimSequence(.ItemIndex, FFile1L, FFile1R, FFile2L, FFile2R, _
                                                blnCheckAmpNaN)
                ' An error text from StimSequence is fatal, while missing amplitudes are not: the
                ' item then gets the Description note and FinishedError and is skipped to NextItem
                ' without stimulus or response.
                If Len(strErrMsg) Then GoTo oops

                ' Check whether corresponding amplitudes exist
                If blnCheckAmpNaN Then
                    ' NOTE: Use "Description" to save short error message for the corresponding item:

                    ' Description
                    .Item(.ItemIndex, "Description") = .Item(.ItemIndex, "Description") & _
                        "Required amplitude(s) not available (NaN value(s) " & _
                            "amplitude mat-file)."

                    ' Reset logical variable
                    blnCheckAmpNaN = False

                    ' Set PREPROCESSING_ERROR flag
                    .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedError

                    ' Go to next item
                    GoTo NextItem

                End If

                ' Reset interval display
                frmExp.ShowStimScreen(256, 0)

                ' Play waiting
                WaitHP(lStart, 0)

                ' Sound files
                For lElCnt = 0 To 1

                    ' Load sound into HW buffer and test levels
                    If lElCnt = 0 Then
                        ' Left electrode
                        strErrMsg = Output.LoadStimulationFile(FFile1L, FFile1R, 0, 0)
                        ' Interval 1 files for both sides are loaded first, interval 2 files in
                        ' the second pass.
                        frmMain.SetStatus("L1: " & FFile1L)
                        frmMain.SetStatus("R1: " & FFile1R)
                    Else
                        ' Right electrode
                        strErrMsg = Output.LoadStimulationFile(FFile2L, FFile2R, 0, 0)
                        frmMain.SetStatus("L2: " & FFile2L)
                        frmMain.SetStatus("R2: " & FFile2R)
                    End If
                    ' Load, start and ready errors leave through oops, which marks the current
                    ' item FinishedError.
                    If Len(strErrMsg) Then GoTo oops

                    ' Start of stimulation -----------------------------------------------------

                    ' Wait before stimulus
                    If WaitHP(lStart, glPreStimBreak) Then GoTo cancel
                    ' The display receives the interval number 0 or 1 while it plays and 256
                    ' before and after; the outputs are set to 2 as in OnStimulateSelected.
                    frmExp.ShowStimScreen(lElCnt, 0)
                    frmMain.SetOutputStatus(0, 2)
                    frmMain.SetOutputStatus(1, 2)

                    ' Wait before stimulus
                    If WaitHP(lStart, glPreStimVisu) Then GoTo cancel

                    ' Indicate the start of the stimulation
                    frmMain.SetStatus("Starting stimulation " & TStr(lElCnt + 1))

                    ' Stimulate
                    strErrMsg = Output.StartStimulation()
                    If Len(strErrMsg) Then GoTo oops

                    ' Wait for DONE flags of hardware
                    strErrMsg = Output.WaitForReady(2 * lTO, 0)
                    ' WaitForReady receives twice the timeout, as in OnStimulateSelected.
                    If Len(strErrMsg) Then GoTo oops

                    ' Hold signal
                    If WaitHP(lStart, glPostStimVisu) Then GoTo cancel

                    ' Stimulus off
                    frmExp.ShowStimScreen(256, 0)

                    ' Wait after stimulus
                    If lElCnt = 0 Then
                        ' Only the first interval is followed by the inter-stimulus break.
                        If WaitHP(lStart, glInterStimBreak) Then GoTo cancel
                    End If

                Next 'lElCnt

                ' Get response
                frmMain.SetStatus("Waiting for subject response...")
                ' Wait for subject interval response
                frmExp.EnableResponse(False)
                ' Starts below 0 so the wait loop cannot end before a response arrives.
                lResponseFlags = -1
                ' Only an index from 0 to glExpAFC - 1 or the cancel code Abort ends this wait. Any
                ' other code, including the start codes Next and Previous, is ignored here.
                Do
                    System.Windows.Forms.Application.DoEvents()
                    ' Polled with DoEvents; codes outside 0 to glExpAFC - 1 other than Abort keep
                    ' the loop running.
                    frmExp.GetResponse(lResponseFlags, Date.MinValue)
                Loop While (lResponseFlags < 0 Or lResponseFlags >= glExpAFC(INISettings.glExpType)) And _
                    lResponseFlags <> frmExp.RESP_ABORT And Not gblnCancel
                frmExp.DisableResponse()
                If gblnCancel Then GoTo cancelitem
                ' Abort while answering is handled like a cancel and leaves the item unscored.
                If lResponseFlags = frmExp.RESP_ABORT Then GoTo cancelitem

                ' Process responses
                '------------------
                ' Determine correctness of response
                .Item(.ItemIndex, "Response") = TStr(lResponseFlags)
                ' The answer is correct when its index equals Order, e.g. a pitch item with Order
                ' 0 is correct only for "Tiefer", on NumPad2.
                If lR = lResponseFlags Then
                    .Item(.ItemIndex, "Correct") = "1"
                    ' Feedback reads "Richtig" in green or "Nicht richtig" in red.
                    frmExp.ShowNextScreen("Richtig", System.Drawing.Color.DarkGreen)
                Else
                    .Item(.ItemIndex, "Correct") = "0"
                    frmExp.ShowNextScreen("Nicht richtig", System.Drawing.Color.Red)
                End If

                ' Set flag so that trial is never again selected - all post-processing
                ' data is stored now
                .ItemStatus(.ItemIndex, "") = clsItemList.Status.FinishedOK

' Reached after a scored item and after a skipped missing-amplitude item; NextItem picks the next
' item.
NextItem:
            Loop While Not .NextItem(0, -1)
            ' Status and return value for a loop that ended through NextItem.
            frmMain.SetStatus("Experiment finished.")
            OnStartExperiment = ""
            Exit Function

' Both cancel labels return the same text and leave the current item's status as it was; cancel is
' reached from waits during playback, cancelitem from the flag or Abort while waiting for input.
cancel:
            OnStartExperiment = "Experiment Canceled"
            Exit Function

cancelitem:
            OnStartExperiment = "Experiment Canceled"
            Exit Function


' Only this path marks the current item FinishedError.
oops:
            ' Set error status
            ItemList.ItemStatus(ItemList.ItemIndex, "") = clsItemList.Status.FinishedError
            OnStartExperiment = "Experiment Error: " & strErrMsg
            Exit Function


        End With

    End Function


	''' <summary>
	''' Has no body.
	''' </summary>
	Sub OnSnapshot()


	End Sub

	''' <summary>
	''' Checks settings in stages and stops at the first stage that produces messages: the fitting
	''' pulse period against the stimulus type, then Create.FittingDuplicated, then distinct target
	''' and flanker electrodes, then whether those electrodes are used in the fittings. Only when
	''' all pass are the constants made editable and both connect flags set.
	''' </summary>
	Sub OnConnect()
		
        Dim strErrMsg As String

		'Verification of Preconditions for Connect

        ' Initialize error message
        strErrMsg = ""

        ' Check whether period of stimulation has been correctly selected
        ' for application
        If Config.gStimType = "LR" Then
            ' Low-rate
            If Math.Round(F4FL.PulsePeriod * F4FL.TimeBase) <> 1000.0 * Math.Round(Config.gAMPeriod) Then
                ' Math.Round rounds halves to even; for LR the rounded AM period is multiplied by
                ' 1000, so 10.4 ms becomes 10 and then 10000, and a fitting product of 10000.5
                ' also rounds to 10000 and passes.
                strErrMsg = strErrMsg & "Left ear: Fitting file is not suitable for " & _
                            "LR stimulation (Settings/Fitting Left)." & vbCrLf
            End If
            ' Same test for the right-ear fitting.
            If Math.Round(F4FR.PulsePeriod * F4FR.TimeBase) <> 1000.0 * Math.Round(Config.gAMPeriod) Then
                strErrMsg = strErrMsg & "Right ear: Fitting file is not suitable for " & _
                            "LR stimulation (Settings/Fitting Right)." & vbCrLf
            End If
        ElseIf Config.gStimType = "HR" Or Config.gStimType = "SIPI" Or Config.gStimType = "ENH" Then
            ' High-rate
            If Math.Round(F4FL.PulsePeriod * F4FL.TimeBase) <> Math.Round(Config.gCarrierPulsePeriod) Then
                ' For high-rate types the rounded product is compared directly with the rounded
                ' carrier pulse period in us.
                strErrMsg = strErrMsg & "Left ear: Fitting file is not suitable for " & _
                            Config.gStimType & " stimulation (Settings/Fitting Left)." & vbCrLf
            End If
            If Math.Round(F4FR.PulsePeriod * F4FR.TimeBase) <> Math.Round(Config.gCarrierPulsePeriod) Then
                strErrMsg = strErrMsg & "Right ear: Fitting file is not suitable for " & _
                            Config.gStimType & " stimulation (Settings/Fitting Right)." & vbCrLf
            End If
        Else
            ' Any value other than LR, HR, SIPI and ENH ends up here.
            strErrMsg = strErrMsg & "Unknown Stimulus Type (Settings/Constants)." & vbCrLf
        End If

        ' Check whether duplicated THRs and MCLs of active electrodes are equal
        If Len(strErrMsg) > 0 Then
            ' Fitting mismatches stop here before FittingDuplicated is called.
            GoTo oops
        ElseIf ((Create.FittingDuplicated(INISettings.glExpType))) Then
            ' A True result from Create.FittingDuplicated for the current type blocks connecting
            ' with this message.
            strErrMsg = strErrMsg & "Experiment type " & TStr(INISettings.glExpType) & _
                        ":" & vbCrLf & vbCrLf & _
                        "- Active electrodes and" & vbCrLf & _
                        "- for active electrodes: THR and MCL" & vbCrLf & vbCrLf & _
                        "must be the same for both ears!" & vbCrLf
        End If

        If Len(strErrMsg) > 0 Then
            GoTo oops
        Else

            Select Case INISettings.glExpType

                ' ITD types check each ear's target against its four flankers.
                Case 0, 2 ' ITD

                    ' Check whether tonotopic separations are different
                    If Config.gElTaL = Config.gElFlANL Then _
                        strErrMsg = strErrMsg & "Left ear: Target and Flanker AN electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaL = Config.gElFlAWL Then _
                        strErrMsg = strErrMsg & "Left ear: Target and Flanker AW electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaL = Config.gElFlBNL Then _
                        strErrMsg = strErrMsg & "Left ear: Target and Flanker BN electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaL = Config.gElFlBWL Then _
                        strErrMsg = strErrMsg & "Left ear: Target and Flanker BW electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaR = Config.gElFlANR Then _
                        strErrMsg = strErrMsg & "Right ear: Target and Flanker AN electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaR = Config.gElFlAWR Then _
                        strErrMsg = strErrMsg & "Right ear: Target and Flanker AW electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaR = Config.gElFlBNR Then _
                        strErrMsg = strErrMsg & "Right ear: Target and Flanker BN electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaR = Config.gElFlBWR Then _
                        strErrMsg = strErrMsg & "Right ear: Target and Flanker BW electrode " & _
                                    "must not be the same!" & vbCrLf

                ' Pitch types check only the left-ear target against the left-ear flankers.
                Case 1, 3 ' Pitch

                    ' Check whether tonotopic separations are different
                    If Config.gElTaL = Config.gElFlANL Then _
                        strErrMsg = strErrMsg & "Target and Flanker AN electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaL = Config.gElFlAWL Then _
                        strErrMsg = strErrMsg & "Target and Flanker AW electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaL = Config.gElFlBNL Then _
                        strErrMsg = strErrMsg & "Target and Flanker BN electrode " & _
                                    "must not be the same!" & vbCrLf
                    If Config.gElTaL = Config.gElFlBWL Then _
                        strErrMsg = strErrMsg & "Target and Flanker BW electrode " & _
                                    "must not be the same!" & vbCrLf

            End Select

            ' Leave if global error exist (no need to check again)
            If Len(strErrMsg) > 0 Then GoTo oops

            ' Target
            If F4FL(Config.gElTaL - 1).blnChUsed = False Then
                ' Electrode numbers are one-based while the fitting arrays start at 0, so
                ' electrode 1 checks entry 0.
                strErrMsg = strErrMsg & "Left ear: Target, El # " & _
                            "(Settings/Constants) deactivated in fitting file (Settings/Fitting Left)." & vbCrLf
            End If
            If F4FR(Config.gElTaR - 1).blnChUsed = False Then
                strErrMsg = strErrMsg & "Right ear: Target, El # " & _
                            "(Settings/Constants) deactivated in fitting file (Settings/Fitting Right)." & vbCrLf
            End If
            Select Case INISettings.glExpType

                ' Flankers are checked only for the dual-electrode types; the single-electrode
                ' types need only the two targets.
                Case 0, 1 ' Dual-electrode

                    ' Flanker electrodes
                    If F4FL(Config.gElFlANL - 1).blnChUsed = False Then
                        strErrMsg = strErrMsg & "Left ear: Flanker AN, El # " & _
                                    "(Settings/Constants) deactivated in fitting file (Settings/Fitting Left)." & vbCrLf
                    End If
                    If F4FL(Config.gElFlAWL - 1).blnChUsed = False Then
                        strErrMsg = strErrMsg & "Left ear: Flanker AW, El # " & _
                                    "(Settings/Constants) deactivated in fitting file (Settings/Fitting Left)." & vbCrLf
                    End If
                    If F4FL(Config.gElFlBNL - 1).blnChUsed = False Then
                        strErrMsg = strErrMsg & "Left ear: Flanker BN, El # " & _
                                    "(Settings/Constants) deactivated in fitting file (Settings/Fitting Left)." & vbCrLf
                    End If
                    If F4FL(Config.gElFlBWL - 1).blnChUsed = False Then
                        strErrMsg = strErrMsg & "Left ear: Flanker BW, El # " & _
                                    "(Settings/Constants) deactivated in fitting file (Settings/Fitting Left)." & vbCrLf
                    End If
                    If F4FR(Config.gElFlANR - 1).blnChUsed = False Then
                        strErrMsg = strErrMsg & "Right ear: Flanker AN, El # " & _
                                    "(Settings/Constants) deactivated in fitting file (Settings/Fitting Right)." & vbCrLf
                    End If
                    If F4FR(Config.gElFlAWR - 1).blnChUsed = False Then
                        strErrMsg = strErrMsg & "Right ear: Flanker AW, El # " & _
                                    "(Settings/Constants) deactivated in fitting file (Settings/Fitting Right)." & vbCrLf
                    End If
                    If F4FR(Config.gElFlBNR - 1).blnChUsed = False Then
                        strErrMsg = strErrMsg & "Right ear: Flanker BN, El # " & _
                                    "(Settings/Constants) deactivated in fitting file (Settings/Fitting Right)." & vbCrLf
                    End If
                    If F4FR(Config.gElFlBWR - 1).blnChUsed = False Then
                        strErrMsg = strErrMsg & "Right ear: Flanker BW, El # " & _
                                    "(Settings/Constants) deactivated in fitting file (Settings/Fitting Right)." & vbCrLf
                    End If

            End Select

        End If

        ' Check if there's something in 'strErrMsg'. If so, pop up NO connect
        If Len(strErrMsg) > 0 Then
            ' Any collected message stops here before flags or connect state change.
            GoTo oops
        Else

            ' Adjust visibility of settings/constants variables
            ' NOTE that some might depends on the ExpType and therefore some still
            ' might be hidden/invisible after this operation

            ' Stimulus type (HR/SIPI/ENH/LR)
            gconstExp(Config.gExpConstCnt + 0).Flags = VariableFlags.vfEditable Or _
                                                       VariableFlags.vfRelativeDataDir6

            ' AM depth (only for HR)
            gconstExp(Config.gExpConstCnt + 9).Flags = VariableFlags.vfFloat Or _
                                                        VariableFlags.vfNonZero Or _
                                                        VariableFlags.vfExp Or _
                                                        VariableFlags.vfStimTypeHRDepEx Or _
                                                        VariableFlags.vfEditable

            ' SIPI delay/pulse enhancement
            gconstExp(Config.gExpConstCnt + 11).Flags = VariableFlags.vfFloat Or _
                                                        VariableFlags.vfNonZero Or _
                                                        VariableFlags.vfExp Or _
                                                        VariableFlags.vfStimTypeHRDepEx Or _
                                                        VariableFlags.vfEditable

            ' Switch on variables that could have been disabled in OnDisconnect
            Select Case INISettings.glExpType

                ' Adds vfEditable to the type-dependent constants: ITD uses 15, 16 and 18 to 27,
                ' pitch 15 and 17 to 21, single-electrode ITD 15, 16, 18 and 19, single-electrode
                ' pitch 15 and 17; OnDisconnect rewrites the same offsets without the bit.
                Case 0 ' ITD
                    gconstExp(Config.gExpConstCnt + 15).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 16).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 18).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 19).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 20).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 21).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 22).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 23).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 24).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 25).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 26).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 27).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable

                ' Pitch leaves offsets 16 and 22 to 27 untouched.
                Case 1 ' Pitch
                    gconstExp(Config.gExpConstCnt + 15).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 17).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 18).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 19).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 20).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 21).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable

                ' Single-electrode ITD enables only the first four of the ITD offsets.
                Case 2 ' Single-electrode ITD
                    gconstExp(Config.gExpConstCnt + 15).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 16).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 18).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 19).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable

                ' Single-electrode pitch enables offsets 15 and 17 only.
                Case 3 ' Single-electrode pitch
                    gconstExp(Config.gExpConstCnt + 15).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfEditable
                    gconstExp(Config.gExpConstCnt + 17).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp Or VariableFlags.vfEditable

            End Select

			' Set connect flags
			gblnConnectLeft = True
            ' Both sides are set together, so a connect succeeds for both ears or for neither.
            gblnConnectRight = True
        End If
        ' Leaves before the message box when every check passed.
        Exit Sub

' Shown as information; the connect flags and constant flags keep their previous values.
oops:

        ' Show error message
        MsgBox(strErrMsg, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "Connect")
        Exit Sub

	End Sub

	''' <summary>
	''' Clears both connect flags and gAmpsLoaded and rewrites the same constants as OnConnect
	''' without vfEditable; offsets 9 and 11 go back to their OnLoad flags.
	''' </summary>
	Sub OnDisconnect()

        ' Reset connect flags
        gblnConnectLeft = False
        gblnConnectRight = False
        ' Marks the amplitudes as not loaded.
        Config.gAmpsLoaded = False

        ' Disable AND hide settings/constants variables
        gconstExp(Config.gExpConstCnt + 0).Flags = VariableFlags.vfRelativeDataDir6
        gconstExp(Config.gExpConstCnt + 9).Flags = VariableFlags.vfFloat Or VariableFlags.vfExp Or VariableFlags.vfStimTypeHR
        gconstExp(Config.gExpConstCnt + 11).Flags = VariableFlags.vfFloat Or VariableFlags.vfExp Or VariableFlags.vfStimTypeHR

        ' Disable and hide settings/constants that depend on the experiment type
        Select Case INISettings.glExpType

            ' The offsets reset here follow glExpType at the time of this call, so if the type
            ' changed since OnConnect, other offsets are reset than were enabled.
            Case 0  ' ITD
                gconstExp(Config.gExpConstCnt + 15).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst
                gconstExp(Config.gExpConstCnt + 16).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst
                gconstExp(Config.gExpConstCnt + 18).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 19).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 20).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 21).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 22).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 23).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 24).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 25).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 26).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 27).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp

            ' Pitch resets offsets 15 and 17 to 21.
            Case 1 ' Pitch
                gconstExp(Config.gExpConstCnt + 15).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst
                gconstExp(Config.gExpConstCnt + 17).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 18).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 19).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 20).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 21).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp

            ' Single-electrode ITD resets offsets 15, 16, 18 and 19.
            Case 2 ' Single-electrode ITD
                gconstExp(Config.gExpConstCnt + 15).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst
                gconstExp(Config.gExpConstCnt + 16).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst
                gconstExp(Config.gExpConstCnt + 18).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp
                gconstExp(Config.gExpConstCnt + 19).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp

            ' Single-electrode pitch resets offsets 15 and 17.
            Case 3 ' Single-electrode pitch
                gconstExp(Config.gExpConstCnt + 15).Flags = VariableFlags.vfInteger Or VariableFlags.vfAlwaysFirst
                gconstExp(Config.gExpConstCnt + 17).Flags = VariableFlags.vfFloat Or VariableFlags.vfNonZero Or VariableFlags.vfAlwaysFirst Or VariableFlags.vfExp

        End Select

	End Sub

	''' <summary>
	''' Has no body.
	''' </summary>
	Sub OnOutputResponse(ByVal szCmd As String, ByVal varArgs() As Object)

	End Sub

End Module
