' Defines the experiment types, item-list columns and settings variables that the host program
' offers, then shows and configures the participant response window for a chosen type. OnLoad
' fills parallel arrays indexed by experiment type (names, alternative and interval counts, mode,
' response names, prompt text), the constant and variable settings tables, and the item-list
' columns, and then hands the settings-form events to EventsSettings. OnExpShow reads those same
' per-type arrays by index, so an index added in OnLoad needs matching cases in OnExpShow's Select
' blocks. CheckSIPIperiodFlags checks the separate gSipiRate array and returns the offending
' entries as text.
Partial Module Events

    '<COMPONENT_INTERFACE>

    Public Sub OnLoad()
        '// Set experiment description:
        '// This includes the name of the experiment,
        '// and what controls the experiment makes available to the user.
        '// The text is displayed to the user in the Experimental Control Window of the host program.

        gszExpTypeNames(0) = "Discrimination, Classic"
        ' Each type index fills the same five parallel arrays. OnExpShow sizes its key arrays from
        ' glExpAFC and passes glExpMode, glExpAFC and glExpIFC to frmExp.Init, so these three
        ' numbers must agree with the key codes OnExpShow assigns for this index.
        glExpAFC(0) = 2
        glExpIFC(0) = 2
        glExpMode(0) = 0
        ' Split on ";" in OnExpShow gives two response names here, one per alternative, matching
        ' glExpAFC = 2.
        gszExpResponseNames(0) = "Links;Rechts"
        gszExpRequestText(0) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(1) = "Discrimination, Jittered Pulses"
        glExpAFC(1) = 2
        glExpIFC(1) = 2
        glExpMode(1) = 0
        gszExpResponseNames(1) = "Links;Rechts"
        gszExpRequestText(1) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(2) = "Lateralization, Classic"
        ' Twelve alternatives in a single interval. OnExpShow fills twelve key slots (indices 0 to
        ' 11) for types 2 and 3, so this count and that key list must change together.
        glExpAFC(2) = 12
        glExpIFC(2) = 1
        glExpMode(2) = 3
        ' No response names are given for the lateralization types. OnExpShow still splits this
        ' empty string and passes the result to SetResponseNames.
        gszExpResponseNames(2) = ""
        gszExpRequestText(2) = "Drücken eine der Tasten -5 bis +5," & vbCrLf & "entsprechend der Position," & vbCrLf & "von der sie den Ton hörten"

        gszExpTypeNames(3) = "Lateralization, Jittered Pulses"
        glExpAFC(3) = 12
        glExpIFC(3) = 1
        glExpMode(3) = 3
        gszExpResponseNames(3) = ""
        gszExpRequestText(3) = "Drücken eine der Tasten -5 bis +5," & vbCrLf & "entsprechend der Position," & vbCrLf & "von der sie den Ton hörten"

        gszExpTypeNames(4) = "Discrimination, Noise"
        glExpAFC(4) = 2
        glExpIFC(4) = 2
        glExpMode(4) = 0
        gszExpResponseNames(4) = "Links;Rechts"
        gszExpRequestText(4) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(5) = "Discrimination, Jitter+Short IPI, Adaptive"
        glExpAFC(5) = 2
        glExpIFC(5) = 2
        glExpMode(5) = 0
        gszExpResponseNames(5) = "Links;Rechts"
        gszExpRequestText(5) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(6) = "Discrimination, Jitter+Short IPI"
        glExpAFC(6) = 2
        glExpIFC(6) = 2
        glExpMode(6) = 0
        gszExpResponseNames(6) = "Links;Rechts"
        gszExpRequestText(6) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(7) = "Loudness Balancing, Adaptive"
        glExpAFC(7) = 2
        glExpIFC(7) = 2
        ' Unlike the other two-alternative types, this one uses mode 3. It still gets the same two
        ' mouse buttons and keys in OnExpShow because it is listed with them there.
        glExpMode(7) = 3
        gszExpResponseNames(7) = "Erster lauter;Zweiter lauter"
        gszExpRequestText(7) = "Welcher Ton war lauter?"

        gszExpTypeNames(8) = "Discrimination, Short IPI, ILD"
        glExpAFC(8) = 2
        glExpIFC(8) = 2
        glExpMode(8) = 0
        gszExpResponseNames(8) = "Links;Rechts"
        gszExpRequestText(8) = "War der zweite Ton links oder rechts vom ersten Ton?"

        gszExpTypeNames(9) = "Discrimination, Jitter+Short IPI+ILD"
        glExpAFC(9) = 2
        glExpIFC(9) = 2
        glExpMode(9) = 0
        gszExpResponseNames(9) = "Links;Rechts"
        gszExpRequestText(9) = "War der zweite Ton links oder rechts vom ersten Ton?"

        '// Set item list columns.
        '// The Flags specify the way the column content is sorted. With "ifIndex", the items
        '// remain in the order they have when the ReadItemList event handler returns.
        ItemList.Reset()
        '// Mandatory: The Index column must be present and must have the sort flag "ifIndex".
        ItemList.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)
        '// Add additional columns.
        '// The order of columns in the Item List box is determined by the order they are added with AddCol.
        ItemList.AddCol("Trap Length", clsItemList.ItemListFlags.ifString, "ms", 0, 0)
        ItemList.AddCol("Pulse Period", clsItemList.ItemListFlags.ifNumeric, "pps", 0, 0)
        ItemList.AddCol("ITD Fs", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
        ItemList.AddCol("ITD Env", clsItemList.ItemListFlags.ifNumeric, "us", 0, 0)
        ' Order and Channel are the only columns given min/max flags, with the range 0 to 1 passed
        ' in the last two arguments. The other columns pass 0, 0 and set no min/max flag.
        ItemList.AddCol("Order", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifSortAscending Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "", 0, 1)
        ItemList.AddCol("Channel", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifSortAscending Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "", 0, 1)
        ItemList.AddCol("Response", clsItemList.ItemListFlags.ifString, "", 0, 0)
        ItemList.AddCol("Correct", clsItemList.ItemListFlags.ifString, "", 0, 0)
        ItemList.AddCol("Amp L", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("Amp R", clsItemList.ItemListFlags.ifNumeric, "", 0, 0)
        ItemList.AddCol("Description", clsItemList.ItemListFlags.ifString, "", 0, 0)

        ' Added experiment related control values.
        frmMain.SetResultList("Show Average Results;Show Response Distribution")

        ' ReDim with upper bound 14 gives fifteen slots (0 to 14), and exactly fifteen entries
        ' follow. Adding an entry below means raising this bound, or the extra assignment fails
        ' with an index out of range.
        ReDim gconstExp(14)

        ' i starts at -1 and is incremented before each entry, so the first entry lands in slot 0.
        ' Each varXxx local records the slot its entry received, which is its position in the
        ' order written.
        Dim i As Integer = -1
        i += 1
        gconstExp(i).szName = "Ramp On Duration"
        gconstExp(i).szDescription = "Sets the duration of the fade in ramp of the stimulus."
        gconstExp(i).szUnit = "ms"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMax
        gconstExp(i).dMax = 2500
        gconstExp(i).varDefault = "50"

        Dim varRampOff As Integer
        i += 1
        varRampOff = i
        gconstExp(i).szName = "Ramp Off Duration"
        gconstExp(i).szDescription = "Sets the duration of fade out ramp in the stimulus."
        gconstExp(i).szUnit = "ms"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMax
        gconstExp(i).dMax = 2500
        gconstExp(i).varDefault = "50"

        Dim varTrapNumber As Integer
        i += 1
        varTrapNumber = i
        gconstExp(i).szName = "Trapezoid Number"
        gconstExp(i).szDescription = "Sets the number of trapezoids in the stimulus."
        gconstExp(i).szUnit = ""
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfMax
        gconstExp(i).dMax = 1000
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "1"

        Dim varTrapPeriod As Integer
        i += 1
        varTrapPeriod = i
        gconstExp(i).szName = "Trapezoid Interval"
        ' The description ties this value to Trapezoid Length. With the default lengths 125, 250
        ' and 375 ms, the default interval of 630 ms exceeds the largest length when Offset is
        ' small.
        gconstExp(i).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
        gconstExp(i).szUnit = "ms"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
        gconstExp(i).dMax = 1000
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "630"

        Dim varNumFirstInt As Integer
        i += 1
        varNumFirstInt = i
        gconstExp(i).szName = "1st Interval"
        gconstExp(i).szDescription = "Sets the number of presentations of the 1st interval."
        gconstExp(i).szUnit = "presentations"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfMax
        gconstExp(i).dMax = 100
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "1"

        Dim varTurnarounds As Integer
        i += 1
        varTurnarounds = i
        gconstExp(i).szName = "Turnarounds"
        gconstExp(i).szDescription = "Sets the number of Turnarounds for every item."
        ' This entry and all the entries after it in this table carry vfAdaptive together with
        ' vfDisabled.
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "8"

        Dim varTurnaroundsTH As Integer
        i += 1
        varTurnaroundsTH = i
        gconstExp(i).szName = "Turnarounds for Calculation"
        gconstExp(i).szDescription = "Sets the number of Turnarounds used for threshold calculation. It is recommended to use an even number!"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).dMin = 1
        ' The default of 6 turnarounds used for the threshold is below the default of 8 total
        ' turnarounds (slot 5), and it is even, as the description recommends.
        gconstExp(i).varDefault = "6"

        Dim varInitialStepSize As Integer
        i += 1
        varInitialStepSize = i
        gconstExp(i).szName = "Initial Step Size"
        gconstExp(i).szDescription = "Step size for adaptive procedure. (Initial value, will be decreased with Factor at every Turnaround.)"
        gconstExp(i).szUnit = "us"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).varDefault = "100"
        gconstExp(i).dMin = 1

        Dim varMinStepSizeADP As Integer
        i += 1
        varMinStepSizeADP = i
        gconstExp(i).szName = "Min. Step Size"
        gconstExp(i).szDescription = "Minimal Step size for adaptive procedure. (Initial value will be decreased with Factor until it reaches Min. Step Size Value.)"
        gconstExp(i).szUnit = "us"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).varDefault = "10"
        gconstExp(i).dMin = 1

        Dim varFactorDecadentADP As Integer
        i += 1
        varFactorDecadentADP = i
        gconstExp(i).szName = "Factor to decrease Step Size"
        gconstExp(i).szDescription = "Initial value will be decreased with that Factor at every Turnaround. If value is '0' Step Size will jump to Min. Value after first Turnaround. If value is '1' Step Size will not deviate from Initial Step Size."
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).varDefault = "0.7"
        gconstExp(i).dMin = 0
        ' The bounds 0 and 1 cover the two end cases named in the description: 0 drops straight to
        ' the minimum step, and 1 keeps the initial step.
        gconstExp(i).dMax = 1

        Dim varInterleave As Integer
        i += 1
        varInterleave = i
        gconstExp(i).szName = "Number of Interleaved Items"
        gconstExp(i).szDescription = "1: No interleaving; enter a high value like '1e9' to interleave all items"
        ' This entry's flags, unlike its neighbours, omit vfNumeric. Its description still expects
        ' a number, such as 1e9 to interleave all items.
        gconstExp(i).Flags = VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "1"

        Dim varGoneDown As Integer
        i += 1
        varGoneDown = i
        gconstExp(i).szName = "-down 1-up"
        gconstExp(i).szDescription = "Number of correct intervals in a row for a step down (adaptive procedure)."
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).dMin = 1
        gconstExp(i).varDefault = "3"

        Dim varMaxiTD As Integer
        i += 1
        varMaxiTD = i
        gconstExp(i).szName = "Max. ITD"
        gconstExp(i).szUnit = "us"
        ' No vfMin or vfMax flag is set here, so no dMin or dMax is assigned. The same holds for
        ' Modulation Depth below.
        gconstExp(i).szDescription = "Maximal ITD value, reaching it will skipt the current item."
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).varDefault = "2500"

        Dim varModulationDepth As Integer
        i += 1
        varModulationDepth = i
        gconstExp(i).szName = "Modulation Depth"
        gconstExp(i).szDescription = "Modulation depth for the reference stimulus"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).varDefault = "0.5"

        Dim varOffsetAmpR As Integer
        i += 1
        varOffsetAmpR = i
        gconstExp(i).szName = "Offset Amp R"
        gconstExp(i).szUnit = "cu"
        gconstExp(i).szDescription = "Target offset amplitude to introduce ILD"
        gconstExp(i).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfAdaptive Or VariableFlags.vfDisabled
        gconstExp(i).varDefault = "0"

        ' Upper bound 16 gives seventeen slots (0 to 16), matching the seventeen entries assigned
        ' below with k, which uses the same start-at-minus-one pattern as i.
        ReDim gvarExp(16)

        Dim k As Integer = -1
        k += 1
        gvarExp(k).szName = "Trapezoid Length"
        gvarExp(k).szDescription = "Sets the length of each trapezoid in the stimulus." & vbCrLf & "The total stimulus length is: Trap. Number * Trap. Period - (Trap. Period - Trap. Length) + Offset/2"
        gvarExp(k).szUnit = "ms"
        gvarExp(k).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfMax
        gvarExp(k).dMax = 2500
        gvarExp(k).dMin = 1
        ' The description gives the total stimulus length. For example, with Trap. Number 3,
        ' Period 630, Length 125 and Offset 0, the total is 3*630 - (630-125) + 0 = 1890 - 505 =
        ' 1385 ms. With Number 1 it reduces to the trapezoid length, 125 ms.
        gvarExp(k).szDefault = "125;250;375"

        Dim varPulsePeriod As Integer
        k += 1
        varPulsePeriod = k
        gvarExp(k).szName = "Pulse Period"
        gvarExp(k).szDescription = "Sets the period of pulses in the pulse train."
        gvarExp(k).szUnit = "us"
        gvarExp(k).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfBitsetList Or VariableFlags.vfBitsetLinkedList
        ' Five default periods. The Amplitude Left and Amplitude Right defaults below also have
        ' five entries each, one per period, which matches their descriptions of following the
        ' linked Pulse Period.
        gvarExp(k).szDefault = "20000;10000;5000;2500;1250"

        Dim varAmpL As Integer
        k += 1
        varAmpL = k
        gvarExp(k).szName = "Amplitude Left"
        gvarExp(k).szDescription = "Sets the amplitude for the left channel according to the linked Pulse Period."
        gvarExp(k).szUnit = "dB/cu"
        gvarExp(k).Flags = VariableFlags.vfNumeric Or VariableFlags.vfLinked
        ' vfLinked with five values, in the same order as the five Pulse Period defaults, so the
        ' first amplitude (0) goes with 20000 and the last (-24) with 1250.
        gvarExp(k).szDefault = "0;-6;-12;-18;-24"

        Dim varAmpR As Integer
        k += 1
        varAmpR = k
        gvarExp(k).szName = "Amplitude Right"
        gvarExp(k).szDescription = "Sets the amplitude for the right channel according to the linked Pulse Period."
        gvarExp(k).szUnit = "dB/cu"
        gvarExp(k).Flags = VariableFlags.vfNumeric Or VariableFlags.vfLinked
        gvarExp(k).szDefault = "0;-6;-12;-18;-24"

        Dim varITDfs As Integer
        k += 1
        varITDfs = k
        gvarExp(k).szName = "ITDfs"
        gvarExp(k).szDescription = "Sets the interaural time delay between each fine structure pulse." & vbCrLf & "This values is applied to the active stimulus."
        gvarExp(k).szUnit = "us"
        gvarExp(k).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfDynamic
        gvarExp(k).dMin = 0
        gvarExp(k).szDefault = "100;200;300;400;500"

        Dim varITDenv As Integer
        k += 1
        varITDenv = k
        gvarExp(k).szName = "ITDenv"
        gvarExp(k).szDescription = "Sets the interaural time delay of envelopes." & vbCrLf & "This values is applied to the active stimulus." & _
           "Set value to -1 for ITDenv = ITDfs."
        gvarExp(k).szUnit = "us"
        gvarExp(k).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfDynamic
        ' The minimum is -1 rather than 0 so that the special value -1 from the description
        ' (ITDenv taken equal to ITDfs) passes the vfMin check.
        gvarExp(k).dMin = -1
        gvarExp(k).szDefault = "100;200;300;400;500"

        Dim varOrder As Integer
        k += 1
        varOrder = k
        gvarExp(k).szName = "Order"
        gvarExp(k).szDescription = "Sets the position of the active stimulus." & vbCrLf & "(0: first stimulus is active, second stimulus is reference)"
        ' The unit text lists the only two allowed values. dMin 0, dMax 1 and the default "0;1"
        ' together make each order appear as its own list entry.
        gvarExp(k).szUnit = "0;1"
        gvarExp(k).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfMax
        gvarExp(k).dMax = 1
        gvarExp(k).dMin = 0
        gvarExp(k).szDefault = "0;1"

        Dim varJitter As Integer
        k += 1
        varJitter = k
        gvarExp(k).szName = "Jitter Interval"
        gvarExp(k).szDescription = "Sets the interval of jitter. Not used in this experiment type."
        gvarExp(k).szUnit = "us"
        gvarExp(k).Flags = VariableFlags.vfNumeric
        gvarExp(k).szDefault = "0"

        Dim varSipiWidth As Integer
        k += 1
        varSipiWidth = k
        gvarExp(k).szName = "SIPI Width"
        gvarExp(k).szDescription = "SIPI Width."
        gvarExp(k).szUnit = "%"
        gvarExp(k).Flags = VariableFlags.vfDisabled
        gvarExp(k).szDefault = "6;10;20;50"
        ' szDescription is assigned a second time, so "Not used." is the text that remains. The
        ' same happens for every later entry in this table.
        gvarExp(k).szDescription = "Not used."

        Dim varSipiRate As Integer
        k += 1
        varSipiRate = k
        gvarExp(k).szName = "SIPI Rate"
        gvarExp(k).szDescription = "SIPI Rate."
        gvarExp(k).szUnit = "ms"
        gvarExp(k).Flags = VariableFlags.vfDisabled
        gvarExp(k).szDefault = "5;10;20"
        gvarExp(k).szDescription = "Not used."

        Dim varModulationRate As Integer
        k += 1
        varModulationRate = k
        gvarExp(k).szName = "Modulation Rate"
        gvarExp(k).szDescription = "Modulation Rate."
        gvarExp(k).szUnit = "Hz"
        gvarExp(k).Flags = VariableFlags.vfDisabled
        gvarExp(k).szDefault = "250;125"
        gvarExp(k).szDescription = "Not used."

        Dim varModulationDepthA As Integer
        k += 1
        varModulationDepthA = k
        gvarExp(k).szName = "Modulation Depth"
        gvarExp(k).szDescription = "Modulation Depth."
        gvarExp(k).Flags = VariableFlags.vfDisabled
        gvarExp(k).szDefault = "0;1"
        gvarExp(k).szDescription = "Not used."

        Dim varSipiPhase As Integer
        k += 1
        varSipiPhase = k
        gvarExp(k).szName = "SIPI Phase"
        gvarExp(k).szDescription = "SIPI Phase."
        gvarExp(k).Flags = VariableFlags.vfDisabled
        gvarExp(k).szDefault = "-22.5;0;22.5"
        gvarExp(k).szDescription = "Not used."

        Dim varAttack As Integer
        k += 1
        varAttack = k
        gvarExp(k).szName = "Attack Slope"
        gvarExp(k).szDescription = "Attack Slope."
        gvarExp(k).Flags = VariableFlags.vfDisabled
        gvarExp(k).szDefault = "0.35"
        gvarExp(k).szDescription = "Not used."

        Dim varSpeech As Integer
        k += 1
        varSpeech = k
        gvarExp(k).szName = "Speech"
        gvarExp(k).szDescription = "Whether the stimulus is speech or generalized pulse train. 0 indicates pulse train"
        gvarExp(k).Flags = VariableFlags.vfDisabled
        gvarExp(k).szDefault = "0"
        gvarExp(k).szDescription = "Not used."

        Dim varOffsetAmpL As Integer
        k += 1
        varOffsetAmpL = k
        gvarExp(k).szName = "Offset Amp L"
        gvarExp(k).szDescription = "Target offset amplitude to introduce ILD Left."
        gvarExp(k).szUnit = "cu"
        gvarExp(k).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfDisabled
        gvarExp(k).szDefault = "0"
        gvarExp(k).szDescription = "Not used."
        gvarExp(k).dMin = 0

        Dim varOffsetAmpR2 As Integer
        k += 1
        varOffsetAmpR2 = k
        gvarExp(k).szName = "Offset Amp R"
        gvarExp(k).szDescription = "Target offset amplitude to introduce ILD Right."
        gvarExp(k).szUnit = "cu"
        gvarExp(k).Flags = VariableFlags.vfNumeric Or VariableFlags.vfSortAscending Or VariableFlags.vfMin Or VariableFlags.vfDisabled
        gvarExp(k).szDefault = "0"
        gvarExp(k).szDescription = "Not used."
        gvarExp(k).dMin = 0

        ' Registers the EventsSettings handlers with the settings form. These calls come after
        ' both tables are filled.
        frmSettings.SetOnSetCallback(New OnSetDelegate(AddressOf EventsSettings.OnSet))
        frmSettings.SetOnLoadCallback(New OnLoadDelegate(AddressOf EventsSettings.OnLoad))
        frmSettings.SetOnChangeCallback(New OnChangeDelegate(AddressOf EventsSettings.OnChange))
        frmSettings.SetOnExpTypeCallback(New OnExpTypeChangeDelegate(AddressOf EventsSettings.OnExpTypeChange))

    End Sub

    '</COMPONENT_INTERFACE>

    '// Event handlers

    Public Sub OnExpShow(ByRef lType As Integer, ByRef rectPos As RECT, Optional ByRef lFlags As frmExp.EXPFLAGS = 0)
        ' Prepares the response window for experiment type lType from the arrays OnLoad filled. A
        ' non-empty error from Init shows a critical message box and returns before any buttons,
        ' keys or text are set and before the window is shown.
        Dim szError As String
        szError = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        ' Len of a non-empty string is non-zero and counts as True, and Len of Nothing is 0, so
        ' only a real error message stops the setup.
        If Len(szError) Then
            MsgBox(szError, MsgBoxStyle.Critical)
            Exit Sub
        End If
        '// Set the response names. You can provide up to four response names separated by semicolons.
        Dim sResponseNames As String()
        sResponseNames = Split(gszExpResponseNames(lType), ";")
        frmExp.SetResponseNames(sResponseNames, Nothing, Nothing, Nothing)

        ' The array has one slot per alternative: two for the discrimination and loudness types,
        ' twelve for types 2 and 3. The fixed indices written below depend on these sizes.
        Dim keys(glExpAFC(lType) - 1) As Integer
        Dim l As Integer
        Select Case lType
            ' Writes only slots 0 and 1, which is correct only while glExpAFC is 2 for every type
            ' listed here. A larger count would leave the extra slots at 0.
            Case 0, 1, 4, 5, 6, 7, 8, 9
                '// All responses via mouse.
                keys(0) = 6
                keys(1) = 7
            Case 2, 3
                ' For the lateralization types, every one of the twelve button slots gets -1.
                For l = 0 To UBound(keys)
                    keys(l) = -1
                Next
        End Select
        frmExp.SetResponseButtons(keys, 0, 0)

        '// ...and by keys.
        ReDim keys(glExpAFC(lType) - 1)
        ' The ReDim above has no Preserve, so it starts a fresh zero-filled array of the same size
        ' before the key codes are written.
        Select Case lType
            Case 0, 1, 4, 5, 6, 7, 8, 9
                keys(0) = 100
                keys(1) = 102
                ' Both discrimination responses are bound to keys in slots 0 and 1, and the same
                ' code, 107, is passed for both trailing arguments.
                frmExp.SetResponseKeys(keys, 107, 107)
            Case 2, 3
                '// 0 .. 9
                keys(0) = 220
                keys(1) = 49
                keys(2) = 50
                keys(3) = 51
                keys(4) = 52
                keys(5) = 53
                keys(6) = 54
                keys(7) = 55
                keys(8) = 56
                keys(9) = 57
                keys(10) = 48
                keys(11) = 96
                ' Both trailing arguments receive 32 here, against 107 for the two-alternative
                ' types.
                frmExp.SetResponseKeys(keys, 32, 32)

                '// Set the text of the visual rating button. The text is "!" in this case.
                Dim sCaptions(0) As String
                ' Only the lateralization types set a visual rating caption. The other types leave
                ' it at whatever Init or frmExp provides.
                sCaptions(0) = "!"
                frmExp.SetVisuCaption(sCaptions)
        End Select

        '// Set the text to be displayed for the participant.
        frmExp.SetRequestText(gszExpRequestText(lType), Color.Empty)

        '// Show the window.
        frmExp.Show()

        '// Set window position.
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)
    End Sub

    ''' <summary>
    ''' Returns Nothing when every gSipiRate entry is valid or when the array itself is Nothing.
    ''' Otherwise it returns a string that starts with a line break and lists each invalid entry on
    ''' its own line.
    ''' </summary>
    Public Function CheckSIPIperiodFlags() As String ' Check that SIPI periods are numeric, or rates with A or S
        Dim sError As String = Nothing

        ' Exit Function leaves the return value at its default, Nothing, so a missing array is
        ' reported the same way as a valid one.
        If (gSipiRate Is Nothing) Then Exit Function

        For i As Integer = 0 To UBound(gSipiRate) ' Reading SIPI period flags
            ' Upper-casing first makes lowercase "a" and "s" count too. Replace removes every
            ' occurrence, so "5A" becomes "5" and passes, while "AS" becomes "" and fails
            ' IsNumeric, so it is reported here.
            If Not (IsNumeric(Replace(Replace(UCase(gSipiRate(i).ToString), "A", ""), "S", ""))) Then ' Removing "A" and "S" to detect the numbers
                ' Concatenating onto Nothing treats it as an empty string, so the first faulty
                ' entry needs no special case.
                sError &= vbCrLf & gSipiRate(i).ToString ' Returning a string with the faulty SIPI period values
            ElseIf Not (InStr(UCase(gSipiRate(i).ToString), "A") = 0) And Not (InStr(UCase(gSipiRate(i).ToString), "S") = 0) Then
                ' This branch is reached only by entries that are numeric once the letters are
                ' removed. An entry with both letters, such as "5AS", is still rejected, so a
                ' valid entry is a number alone, or with A only, or with S only.
                sError &= vbCrLf & gSipiRate(i).ToString
            End If
        Next i

        ' sError stays Nothing when no entry is appended, so callers can check the result for
        ' Nothing or emptiness to tell success from failure.
        CheckSIPIperiodFlags = sError

    End Function
End Module
