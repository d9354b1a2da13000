' Configures the experiment types on the settings form and in the item list. OnExpTypeChange
' rewrites the metadata of the shared gvarExp slots (indices 0 to 16) and gconstExp slots (0 to
' 14) for the chosen type: names, descriptions, units, flag casts, defaults and limits. OnSet
' later reads the entered values of those same slots by fixed index into global working variables.
' For some types it also checks the SIPI Rate suffixes. When glExpType differs from the type OnSet
' last handled, it rebuilds the ItemList columns and the result menu of frmMain, then clears the
' list. The slot indices are the contract between the two methods, so giving a slot a new meaning
' in OnExpTypeChange also changes what lands in the matching global in OnSet.
Imports ExpSuite.FWintern.VariableFlags
Imports ExpSuite.clsItemList.ItemListFlags

Module EventsSettings
    ''' <summary>
    ''' Holds the experiment type that OnSet last handled, so the item list layout is rebuilt only
    ''' when glExpType moves away from it. As an Integer field it starts at 0, so a first OnSet that
    ''' already finds type 0 does not enter the rebuild branch.
    ''' </summary>
    Dim mlExpType As Integer
    ''' <summary>
    ''' Prepares frmSettings when it loads. It passes False to TextBoxState for the left and right
    ''' amplitude boxes and hides the signal import button, whatever the experiment type is.
    ''' </summary>
    Public Sub OnLoad()
        Call TextBoxState(frmSettings.txtAmpL, False)
        Call TextBoxState(frmSettings.txtAmpR, False)
        frmSettings.cmdSignalImport.Visible = False
    End Sub
    ''' <summary>
    ''' Spreads the values entered in the constant and variable slots into the global working
    ''' variables. It reads by slot index, whatever name OnExpTypeChange gave each slot for the
    ''' current type. It then validates SIPI Rate suffixes where the type allows them, and on a
    ''' change of type it rebuilds the item list layout and result menu.
    ''' </summary>
    Public Sub OnSet()
        ' Each constant goes through CDbl first so that text with a decimal point converts. CInt
        ' then rounds to the nearest integer, and ties go to the even value: '2.5' gives 2 and
        ' '3.5' gives 4. Text that is not numeric makes the conversion throw. Under type 7, slots
        ' 0 to 4 hold Trapezoid Length, Reference Pulse Rate, both reference amplitudes and
        ' Trapezoid Interval, and they still land in these same five globals in that order.
        glRampOnDuration = CInt(CDbl(gconstExp(0).varValue))
        glRampOffDuration = CInt(CDbl(gconstExp(1).varValue))
        glTrapNumber = CInt(CDbl(gconstExp(2).varValue))
        ' The trapezoid interval is kept as the raw value with no numeric conversion, unlike the
        ' four integer globals around it. Under type 7 this slot holds the right reference
        ' amplitude.
        gsTrapInterval = gconstExp(3).varValue
        gl1stIntervalPresentations = CInt(CDbl(gconstExp(4).varValue))

        ' Variables 1 to 4 feed the same globals for every type. Under type 7, variable slot 0 is
        ' set to vfDisabled by OnExpTypeChange but is still read here. Under type 4, slot 1 is
        ' Bandwidth but still ends up in gPP.
        gTrapLength = CopyArray(gvarExp(0).varValue) 'Variable 1
        gPP = CopyArray(gvarExp(1).varValue) 'Variable 2 

        gAmpL = CopyArray(gvarExp(2).varValue) 'Variable 3
        gAmpR = CopyArray(gvarExp(3).varValue) 'Variable 4

        ' Slot 4 means ILD for type 8 and ITD for every other type. Exactly one of the two
        ' representations is filled, and the other side is set to Nothing, so code reading these
        ' globals can test for Nothing to tell which applies. Slot 5 is read as the envelope ITD
        ' for every type except 8, including types 5, 6, 7 and 9, where OnExpTypeChange disables
        ' it.
        If glExpType = 8 Then
            gITDfs = Nothing
            gITDenv = Nothing
            gILD = CopyArray(gvarExp(4).varValue) 'Variable 5
        Else
            gITDfs = CopyArray(gvarExp(4).varValue) 'Variable 5
            gITDenv = CopyArray(gvarExp(5).varValue) 'Variable 6
            gILD = Nothing
        End If

        ' Order and jitter come from slots 6 and 7 for every type. Under type 7, slot 6 carries
        ' the decision rule instead of an order. Under type 8, slot 7 is set to vfDisabled yet is
        ' read here all the same.
        gOrder = CopyArray(gvarExp(6).varValue) 'Variable 7
        gJI = CopyArray(gvarExp(7).varValue) 'Variable 8

        ' Slots 8 to 14 are read even for types 0 to 4, where OnExpTypeChange marks all of them
        ' 'Not used.'. The globals then hold whatever those slots contain.
        gSipiWidth = CopyArray(gvarExp(8).varValue)
        gSipiRate = CopyArray(gvarExp(9).varValue)
        MoRat = CopyArray(gvarExp(10).varValue)
        MoDep = CopyArray(gvarExp(11).varValue)
        SIPIph = CopyArray(gvarExp(12).varValue)

        ' Attack slope and speech come from slots 13 and 14. OnExpTypeChange makes these numeric
        ' for types 6, 7 and 9 and disables them for the other types.
        AttSl = CopyArray(gvarExp(13).varValue)
        Spch = CopyArray(gvarExp(14).varValue)

        ' Only types 6, 7, 8 and 9 have their SIPI Rate suffixes checked. An empty result means no
        ' invalid flag was found. A non-empty result only shows a warning; the values copied above
        ' stay in effect.
        If glExpType = 6 Or glExpType = 7 Or glExpType = 8 Or glExpType = 9 Then
            Dim strInvalidFlags As String
            strInvalidFlags = CheckSIPIperiodFlags()
            If Len(strInvalidFlags) > 0 Then
                ' The message box is modal. OnSet carries on once it is closed, so the type
                ' comparison and layout rebuild below still run after the warning.
                MsgBox("Invalid SIPI Rate Flags: " & strInvalidFlags, MsgBoxStyle.Exclamation, "Check SIPI Rate Flags")
            End If
        End If

        ' The rebuild sits behind this comparison so that repeated OnSet calls for the same type
        ' keep the current columns and item rows. Only a change of type reaches Reset, the new
        ' AddCol sequence, the new result menu and Clear. Each Case calls Reset before its AddCol
        ' calls and adds the columns in the order they are listed.
        If mlExpType <> glExpType Then
            Select Case glExpType
                Case 0
                    With ItemList
                        Call .Reset
                        ' In every layout the first AddCol is Index with ifIndex and an empty
                        ' unit. The exception is type 7, which uses ifInteger.
                        Call .AddCol("Index", ifIndex, "")
                        ' Type 0 declares Trap Length as a string column, as types 5, 6, 8 and 9
                        ' do, while types 1 to 4 declare it numeric.
                        Call .AddCol("Trap Length", ifString, "ms")
                        Call .AddCol("Pulse Period", ifNumeric, "pps")
                        Call .AddCol("ITD Fs", ifNumeric, "us")
                        Call .AddCol("ITD Env", ifNumeric, "us")
                        ' Order and Channel both get the 1555 flag cast, with the bounds 0 and 1
                        ' passed as the last two arguments. Most layouts use this same form for
                        ' their 0 or 1 columns.
                        Call .AddCol("Order", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("Channel", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("Response")
                        Call .AddCol("Correct")
                        Call .AddCol("Amp L", ifNumeric)
                        Call .AddCol("Amp R", ifNumeric)
                        Call .AddCol("Description", ifString)
                    End With
                ' Type 2 gives the trapezoid parameters (length, number, interval and both ramps)
                ' their own columns after the amplitudes. Unlike types 1 and 3, it has no Rep
                ' Index or JI column.
                Case 2
                    With ItemList
                        Call .Reset
                        Call .AddCol("Index", ifIndex, "")
                        Call .AddCol("Pulse Period", ifNumeric, "pps")
                        Call .AddCol("ITD Fs", ifNumeric, "us")
                        Call .AddCol("ITD Env", ifNumeric, "us")
                        Call .AddCol("Order", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("Channel", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("Response")
                        Call .AddCol("Correct")
                        Call .AddCol("Amp L", ifNumeric)
                        Call .AddCol("Amp R", ifNumeric)

                        Call .AddCol("Trap Length", ifNumeric, "ms")
                        ' Trap Nr uses the 531 flag cast and receives 1 as a fourth argument.
                        ' Types 1, 3 and 4 repeat this same call.
                        Call .AddCol("Trap Nr", CType(531, clsItemList.ItemListFlags), "", 1)
                        Call .AddCol("Trap Interval", ifNumeric, "us")
                        Call .AddCol("Ramp On", ifNumeric, "ms")
                        Call .AddCol("Ramp Off", ifNumeric, "ms")

                        Call .AddCol("Description", ifString)
                    End With
                ' Types 1 and 3 share one layout. Here Order and Channel use ifNonZero and pass
                ' '0;1' as the third argument, instead of the 1555 flag cast with numeric bounds
                ' used by most other types.
                Case 1, 3
                    With ItemList
                        Call .Reset
                        Call .AddCol("Index", ifIndex, "")
                        Call .AddCol("Pulse Period", ifNumeric, "pps")
                        Call .AddCol("ITD Fs", ifNumeric, "us")
                        Call .AddCol("ITD Env", ifNumeric, "us")
                        Call .AddCol("Order", ifNonZero, "0;1")
                        Call .AddCol("Channel", ifNonZero, "0;1")

                        Call .AddCol("Response")
                        Call .AddCol("Correct")
                        Call .AddCol("Amp L", ifNumeric)
                        Call .AddCol("Amp R", ifNumeric)

                        Call .AddCol("Trap Length", ifNumeric, "ms")
                        Call .AddCol("Trap Nr", CType(531, clsItemList.ItemListFlags), "", 1)
                        Call .AddCol("Trap Interval", ifNumeric, "us")
                        Call .AddCol("Ramp On", ifNumeric, "ms")
                        Call .AddCol("Ramp Off", ifNumeric, "ms")

                        ' Rep Index and JI come after the trapezoid block and before Description,
                        ' which is the last column in every layout.
                        Call .AddCol("Rep Index")
                        Call .AddCol("JI")
                        Call .AddCol("Description", ifString)
                    End With
                ' Type 4 has no Pulse Period column and adds a Bandwidth column instead. This
                ' matches OnExpTypeChange, which renames variable slot 1 to Bandwidth for this
                ' type. Order and Channel take the ifNonZero form of types 1 and 3.
                Case 4
                    With ItemList
                        Call .Reset
                        Call .AddCol("Index", ifIndex, "")
                        Call .AddCol("ITD Fs", ifNumeric, "us")
                        Call .AddCol("ITD Env", ifNumeric, "us")
                        Call .AddCol("Order", ifNonZero, "0;1")
                        Call .AddCol("Channel", ifNonZero, "0;1")
                        Call .AddCol("Response")
                        Call .AddCol("Correct")
                        Call .AddCol("Amp L", ifNumeric)
                        Call .AddCol("Amp R", ifNumeric)

                        Call .AddCol("Trap Length", ifNumeric, "ms")
                        Call .AddCol("Trap Nr", CType(531, clsItemList.ItemListFlags), "", 1)
                        Call .AddCol("Trap Interval", ifNumeric, "us")
                        Call .AddCol("Ramp On", ifNumeric, "ms")
                        Call .AddCol("Ramp Off", ifNumeric, "ms")

                        Call .AddCol("Rep Index")
                        Call .AddCol("Bandwidth")
                        Call .AddCol("Description", ifString)
                    End With
                ' Type 5 has a single ITD Start column plus ITD Values, Thr and Std. ITD Values,
                ' Turnarounds and Responses all share the 4099 flag cast. SIPI Rate is numeric
                ' here, matching the plain vfNumeric SIPI Rate slot this type gets, while types 6
                ' to 9 declare it as a string column.
                Case 5
                    With ItemList
                        Call .Reset
                        Call .AddCol("Index", ifIndex, "")
                        Call .AddCol("Trap Length", ifString, "ms")
                        Call .AddCol("Pulse Period", ifNumeric, "pps")
                        Call .AddCol("ITD Start", ifNumeric, "us")
                        Call .AddCol("ITD Values", CType(4099, clsItemList.ItemListFlags), "us")

                        Call .AddCol("Thr", ifNumeric)
                        Call .AddCol("Std", ifNumeric)

                        Call .AddCol("JI")
                        Call .AddCol("SIPI Width", ifNumeric, "%")
                        Call .AddCol("SIPI Rate", ifNumeric, "ms")
                        Call .AddCol("Modulation Rate", ifNumeric, "Hz")
                        Call .AddCol("Modulation Depth", ifNumeric)
                        Call .AddCol("SIPI Phase", ifNumeric)
                        Call .AddCol("Attack Slope", ifNumeric)
                        Call .AddCol("Speech", ifNumeric)
                        ' Type 5 has an Order column but no Channel, Response or Correct column.
                        Call .AddCol("Order", CType(1555, clsItemList.ItemListFlags), "", 0, 1)

                        Call .AddCol("Turnarounds", CType(4099, clsItemList.ItemListFlags))
                        Call .AddCol("Responses", CType(4099, clsItemList.ItemListFlags))

                        Call .AddCol("Amp L", ifNumeric)
                        Call .AddCol("Amp R", ifNumeric)

                        Call .AddCol("Description", ifString)
                    End With
                ' Type 6 carries the full SIPI and modulation column set between JI and Order.
                ' SIPI Rate is a string column here, so suffixed entries such as '20A', which this
                ' type accepts, can be held as entered.
                Case 6
                    With ItemList
                        Call .Reset
                        Call .AddCol("Index", ifIndex, "")
                        Call .AddCol("Trap Length", ifString, "ms")
                        Call .AddCol("Pulse Period", ifNumeric, "pps")
                        Call .AddCol("ITD Fs", ifNumeric, "us")
                        Call .AddCol("ITD Env", ifNumeric, "us")
                        Call .AddCol("JI")
                        Call .AddCol("SIPI Width", ifNumeric, "%")
                        Call .AddCol("SIPI Rate", ifString, "ms")
                        Call .AddCol("Modulation Rate", ifNumeric, "Hz")
                        Call .AddCol("Modulation Depth", ifNumeric)
                        Call .AddCol("SIPI Phase", ifNumeric)
                        Call .AddCol("Attack Slope", ifNumeric)
                        Call .AddCol("Speech", ifNumeric)
                        Call .AddCol("Order", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("Channel", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("Response")
                        Call .AddCol("Correct")
                        Call .AddCol("Amp L", ifNumeric)
                        Call .AddCol("Amp R", ifNumeric)
                        Call .AddCol("Rep Index")

                        Call .AddCol("Description", ifString)
                    End With
                ' Type 9 matches type 6 column for column, but gives the amplitudes the unit 'cu'.
                ' It also adds Target Amp L and R, which pair with variable slots 15 and 16;
                ' OnExpTypeChange enables those slots only for type 9.
                Case 9
                    With ItemList
                        Call .Reset
                        Call .AddCol("Index", ifIndex, "")
                        Call .AddCol("Trap Length", ifString, "ms")
                        Call .AddCol("Pulse Period", ifNumeric, "pps")
                        Call .AddCol("ITD Fs", ifNumeric, "us")
                        Call .AddCol("ITD Env", ifNumeric, "us")
                        Call .AddCol("JI")
                        Call .AddCol("SIPI Width", ifNumeric, "%")
                        Call .AddCol("SIPI Rate", ifString, "ms")
                        Call .AddCol("Modulation Rate", ifNumeric, "Hz")
                        Call .AddCol("Modulation Depth", ifNumeric)
                        Call .AddCol("SIPI Phase", ifNumeric)
                        Call .AddCol("Attack Slope", ifNumeric)
                        Call .AddCol("Speech", ifNumeric)
                        Call .AddCol("Order", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("Channel", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("Response")
                        Call .AddCol("Correct")
                        Call .AddCol("Amp L", ifNumeric, "cu")
                        Call .AddCol("Amp R", ifNumeric, "cu")
                        Call .AddCol("Target Amp L", ifNumeric, "cu")
                        Call .AddCol("Target Amp R", ifNumeric, "cu")
                        Call .AddCol("Rep Index")

                        Call .AddCol("Description", ifString)
                    End With
                ' Type 7 is the only layout whose Index uses ifInteger and whose Pulse Period has
                ' the unit 'us' instead of 'pps'. Start Amp L and R are bounded from 0 to 127, the
                ' same maximum OnExpTypeChange gives the reference amplitude constants of this
                ' type.
                Case 7
                    With ItemList
                        Call .Reset
                        Call .AddCol("Index", ifInteger, "")
                        Call .AddCol("Pulse Period", CType(515, clsItemList.ItemListFlags), "us", 1)
                        Call .AddCol("Start Amp L", CType(1555, clsItemList.ItemListFlags), "cu", 0, 127)
                        Call .AddCol("Start Amp R", CType(1555, clsItemList.ItemListFlags), "cu", 0, 127)
                        Call .AddCol("Modulation Rate", ifNumeric, "Hz")
                        Call .AddCol("Modulation Depth", ifNumeric)
                        Call .AddCol("SIPI Phase", ifNumeric)
                        Call .AddCol("Attack Slope", ifNumeric)
                        Call .AddCol("Speech", ifNumeric)
                        ' Amps L, Amps R and Responses share the 4115 flag cast, while Turnarounds
                        ' gets ifVectorized on its own. Thr and Std follow with no flags.
                        Call .AddCol("Amps L", CType(4115, clsItemList.ItemListFlags))
                        Call .AddCol("Amps R", CType(4115, clsItemList.ItemListFlags))
                        Call .AddCol("Responses", CType(4115, clsItemList.ItemListFlags))
                        Call .AddCol("Turnarounds", ifVectorized)
                        Call .AddCol("Thr")
                        Call .AddCol("Std")
                        ' The Dec. Rule column, bounded from 0 to 1, corresponds to variable slot
                        ' 6, which type 7 renames to Decision Rule.
                        Call .AddCol("Dec. Rule", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("JI")
                        Call .AddCol("SIPI Width", ifNumeric, "%")
                        Call .AddCol("SIPI Rate", ifString, "ms")
                        Call .AddCol("Description", ifString)
                    End With
                ' Type 8 replaces the two ITD columns with one ILD column bounded from -100 to
                ' 100, the same range OnExpTypeChange gives variable slot 4 for this type. It has
                ' no Channel, JI or modulation rate and depth columns. The ILD-adjusted amplitudes
                ' get their own pair of columns beside the plain ones.
                Case 8
                    With ItemList
                        Call .Reset
                        Call .AddCol("Index", ifIndex, "")
                        Call .AddCol("Trap Length", ifString, "ms")
                        Call .AddCol("Pulse Period", ifNumeric, "pps")
                        Call .AddCol("ILD", ifNumeric, "%", -100, 100)
                        Call .AddCol("SIPI Width", ifNumeric, "%")
                        Call .AddCol("SIPI Rate", ifString, "ms")
                        Call .AddCol("SIPI Phase", ifNumeric)
                        Call .AddCol("Order", CType(1555, clsItemList.ItemListFlags), "", 0, 1)
                        Call .AddCol("Response")
                        Call .AddCol("Correct")
                        Call .AddCol("Amp L", ifNumeric)
                        Call .AddCol("Amp R", ifNumeric)
                        Call .AddCol("Amp L (ILD)", ifNumeric)
                        Call .AddCol("Amp R (ILD)", ifNumeric)
                        Call .AddCol("Rep Index")

                        Call .AddCol("Description", ifString)
                    End With
            End Select
            ' The result menu is passed as a single semicolon-separated string. Types 2 and 3, and
            ' any type without a Case above, fall into the final Else and get only 'Show Average
            ' Results'. A type without a Case also keeps the previous columns, because nothing was
            ' reset, yet the list below is still cleared.
            If glExpType = 0 Or glExpType = 1 Or glExpType = 4 Then
                Call frmMain.SetResultList("Show Average Results;Show Response Distribution")
            ElseIf glExpType = 6 Or glExpType = 9 Then
                Call frmMain.SetResultList("Show Average Results;Show d'-Scores;Show Response Distribution")
            ElseIf glExpType = 5 Or glExpType = 7 Then
                ' Types 5 and 7, which both have Thr, Std and Turnarounds columns, get the
                ' staircase plot and the THR/STD recalculation for the current item.
                Call frmMain.SetResultList("Show Average Results;Plot Staircase (current item);Re-Calc. THR, STD (current item)")
            ElseIf glExpType = 8 Then
                Call frmMain.SetResultList("Show Average Results;Show d'-Scores;Show Response Distribution;Plot Psychometric Function")
            Else
                Call frmMain.SetResultList("Show Average Results")
            End If
            ' Clearing happens only inside the type-change branch, so item rows survive OnSet
            ' calls that keep the same type.
            Call ItemList.Clear()
        End If
        ' This is stored on every call, whether or not a rebuild happened, so the next OnSet
        ' compares against the type just applied.
        mlExpType = glExpType
    End Sub

    Public Sub OnChange(ByVal lExpType As Integer)

    End Sub

    ''' <summary>
    ''' Rewrites the metadata of the shared variable and constant slots for the newly selected type
    ''' lNew. Each case assigns only the fields it names. Any field a case leaves alone keeps what
    ''' an earlier type or the defaults put there, for example the name of variable slot 0, the unit
    ''' of constant slot 0, or the flags of constant slot 2 in most cases. User values change only
    ''' where a case assigns varValue directly.
    ''' </summary>
    Public Sub OnExpTypeChange(ByVal lOld As Integer, ByVal lNew As Integer)
        ' x is reused both as the index for single-slot edits and as the counter of the For loops
        ' over constant slots.
        Dim x As Integer
        Select Case lNew
            ' Types 0 and 2 share one setup. It differs from types 1 and 3 only in the flag cast
            ' and description of variable slot 7, the jitter slot.
            Case 0, 2
                ' The semicolon separates list entries in every szDefault of this method. Here,
                ' for example, '125;250;375' gives three trap length entries.
                gvarExp(0).Flags = CType(1555, VariableFlags)
                gvarExp(0).szDefault = "125;250;375"

                gvarExp(1).szName = "Pulse Period"
                gvarExp(1).szDescription = "Sets the period of pulses in the pulse train."
                gvarExp(1).szUnit = "us"
                gvarExp(1).Flags = CType(307, VariableFlags)
                ' The pulse period defaults are five entries in microseconds, each half of the one
                ' before, from 20000 down to 1250.
                gvarExp(1).szDefault = "20000;10000;5000;2500;1250"

                ' The amplitude defaults step down by 6 per entry, from 0 to -24. Only szDefault
                ' is set, so the names, units and flags of slots 2 and 3 stay as they were.
                gvarExp(2).szDefault = "0;-6;-12;-18;-24" 'Amp L
                gvarExp(3).szDefault = "0;-6;-12;-18;-24" 'Amp R

                ' Slot 4 receives its name, unit and default here. Slot 5 below receives only new
                ' flags and a new description.
                gvarExp(4).Flags = CType(2579, VariableFlags) 'Variable 5
                gvarExp(4).szName = "ITDfs"
                gvarExp(4).szDescription = "Sets the interaural time delay between each fine structure pulse." & vbNewLine & _
                "This values is applied to the active stimulus."
                gvarExp(4).szUnit = "us"
                gvarExp(4).szDefault = "100;200;300;400;500"

                gvarExp(5).Flags = CType(2579, VariableFlags) 'Variable 6
                gvarExp(5).szDescription = "Sets the interaural time delay of envelopes." & vbNewLine & _
                "This values is applied to the active stimulus." & _
                "Set value to -1 for ITDenv = ITDfs."

                ' Slot 6 is named Order again because type 7 renames it to Decision Rule. Its flag
                ' cast is restored here for the same reason.
                gvarExp(6).szName = "Order"
                gvarExp(6).Flags = CType(1555, VariableFlags)
                gvarExp(6).szDescription = "Sets the position of the active stimulus." & vbNewLine & _
                "(0: first stimulus is active, second stimulus is reference)"

                ' The jitter slot gets the 32771 cast, where types 1, 3, 5, 6, 7 and 9 use 131075.
                ' Its description calls it unused for this type, but OnSet still reads it into
                ' gJI.
                gvarExp(7).Flags = CType(32771, VariableFlags) 'Variable 8
                gvarExp(7).szDescription = "Sets the interval of jitter. Not used in this experiment type."

                ' Slots 8 to 16 are set to vfDisabled one by one, yet OnSet still reads slots 8 to
                ' 14 into the SIPI and modulation globals.
                gvarExp(8).Flags = vfDisabled 'Variables 9-16
                gvarExp(8).szDescription = "Not used."
                gvarExp(9).Flags = vfDisabled
                gvarExp(9).szDescription = "Not used."
                gvarExp(10).Flags = vfDisabled
                gvarExp(10).szDescription = "Not used."
                gvarExp(11).Flags = vfDisabled
                gvarExp(11).szDescription = "Not used."
                gvarExp(12).Flags = vfDisabled
                gvarExp(12).szDescription = "Not used."
                gvarExp(13).Flags = vfDisabled
                gvarExp(13).szDescription = "Not used."
                gvarExp(14).Flags = vfDisabled
                gvarExp(14).szDescription = "Not used."
                gvarExp(15).Flags = vfDisabled
                gvarExp(15).szDescription = "Not used."
                gvarExp(16).Flags = vfDisabled
                gvarExp(16).szDescription = "Not used."

                ' Constant slots 0 to 4 become the ramp and trapezoid group that OnSet reads into
                ' glRampOnDuration, glRampOffDuration, glTrapNumber, gsTrapInterval and
                ' gl1stIntervalPresentations, in that order.
                x = 0
                gconstExp(x).szName = "Ramp On Duration"
                gconstExp(x).szDescription = "Sets the duration of the fade in ramp of the stimulus."
                ' Ramp On Duration receives no szUnit here, unlike Ramp Off Duration, so its unit
                ' text stays whatever was set before.
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 1
                gconstExp(x).szName = "Ramp Off Duration"
                gconstExp(x).szDescription = "Sets the duration of fade out ramp in the stimulus."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 2
                gconstExp(x).szName = "Trapezoid Number"
                gconstExp(x).szDescription = "Sets the number of trapezoids in the stimulus."
                gconstExp(x).szUnit = ""
                ' Trapezoid Number gets a maximum of 1000 but no flags in this case, so its flags
                ' carry over from the previously selected type.
                gconstExp(x).dMax = 1000

                x = 3
                gconstExp(x).szName = "Trapezoid Interval"
                ' Trapezoid Interval gets the 1539 cast and a maximum of 1000. Its description
                ' ties it to Trapezoid Number values above 1.
                gconstExp(x).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1539, VariableFlags)
                gconstExp(x).dMax = 1000

                x = 4
                gconstExp(x).szName = "1st Interval"
                gconstExp(x).szDescription = "Sets the number of presentations of the 1st interval."
                gconstExp(x).szUnit = "presentations"
                gconstExp(x).Flags = CType(1555, VariableFlags)
                gconstExp(x).dMax = 100

                ' Constant slots 5 to 14 all receive the same 49152 cast, replacing the flags that
                ' types 5, 6, 7 and 8 set there. Names and descriptions of those slots are left
                ' unchanged.
                For x = 5 To 14
                    gconstExp(x).Flags = CType(49152, VariableFlags)
                Next x
            ' Types 1 and 3 repeat the setup of types 0 and 2 except for the jitter slot. Here
            ' that slot gets the 131075 cast, with positive entries described as random jitter and
            ' negative entries as deterministic jitter.
            Case 1, 3
                gvarExp(0).Flags = CType(1555, VariableFlags)
                gvarExp(0).szDefault = "125;250;375"

                gvarExp(1).szName = "Pulse Period"
                gvarExp(1).szDescription = "Sets the period of pulses in the pulse train."
                gvarExp(1).szUnit = "us"
                gvarExp(1).Flags = CType(307, VariableFlags)
                gvarExp(1).szDefault = "20000;10000;5000;2500;1250"

                gvarExp(2).szDefault = "0;-6;-12;-18;-24" 'Amp L
                gvarExp(3).szDefault = "0;-6;-12;-18;-24" 'Amp R

                gvarExp(4).Flags = CType(2579, VariableFlags) 'Variable 5
                gvarExp(4).szName = "ITDfs"
                gvarExp(4).szDescription = "Sets the interaural time delay between each fine structure pulse." & vbNewLine & _
                "This values is applied to the active stimulus."
                gvarExp(4).szUnit = "us"
                gvarExp(4).szDefault = "100;200;300;400;500"

                gvarExp(5).Flags = CType(2579, VariableFlags) 'Variable 6
                gvarExp(5).szDescription = "Sets the interaural time delay of envelopes." & vbNewLine & _
                "This values is applied to the active stimulus." & _
                "Set value to -1 for ITDenv = ITDfs."

                gvarExp(6).szName = "Order"
                gvarExp(6).Flags = CType(1555, VariableFlags)
                gvarExp(6).szDescription = "Sets the position of the active stimulus." & vbNewLine & _
                "(0: first stimulus is active, second stimulus is reference)"

                gvarExp(7).Flags = CType(131075, VariableFlags) 'Variable 8
                gvarExp(7).szDescription = "Sets the interval of jitter. Set to 0 for each Pulse Period if not used." & vbNewLine & _
                "- Positive values: random jitter" & vbNewLine & _
                "- Negative values: deterministic jitter."

                gvarExp(8).Flags = vfDisabled 'Variables 9-16
                gvarExp(8).szDescription = "Not used."
                gvarExp(9).Flags = vfDisabled
                gvarExp(9).szDescription = "Not used."
                gvarExp(10).Flags = vfDisabled
                gvarExp(10).szDescription = "Not used."
                gvarExp(11).Flags = vfDisabled
                gvarExp(11).szDescription = "Not used."
                gvarExp(12).Flags = vfDisabled
                gvarExp(12).szDescription = "Not used."
                gvarExp(13).Flags = vfDisabled
                gvarExp(13).szDescription = "Not used."
                gvarExp(14).Flags = vfDisabled
                gvarExp(14).szDescription = "Not used."
                gvarExp(15).Flags = vfDisabled
                gvarExp(15).szDescription = "Not used."
                gvarExp(16).Flags = vfDisabled
                gvarExp(16).szDescription = "Not used."

                x = 0
                gconstExp(x).szName = "Ramp On Duration"
                gconstExp(x).szDescription = "Sets the duration of the fade in ramp of the stimulus."
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 1
                gconstExp(x).szName = "Ramp Off Duration"
                gconstExp(x).szDescription = "Sets the duration of fade out ramp in the stimulus."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 2
                gconstExp(x).szName = "Trapezoid Number"
                gconstExp(x).szDescription = "Sets the number of trapezoids in the stimulus."
                gconstExp(x).szUnit = ""
                gconstExp(x).dMax = 1000

                x = 3
                gconstExp(x).szName = "Trapezoid Interval"
                gconstExp(x).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1539, VariableFlags)
                gconstExp(x).dMax = 1000

                x = 4
                gconstExp(x).szName = "1st Interval"
                gconstExp(x).szDescription = "Sets the number of presentations of the 1st interval."
                gconstExp(x).szUnit = "presentations"
                gconstExp(x).Flags = CType(1555, VariableFlags)
                gconstExp(x).dMax = 100

                For x = 5 To 14
                    gconstExp(x).Flags = CType(49152, VariableFlags)
                Next x
            ' Type 4 turns variable slot 1 from Pulse Period into Bandwidth in Hz, with the 51
            ' cast and defaults from 500 to 2000 in steps of 500. OnSet still stores this slot in
            ' gPP. Every other slot is set as for types 0 and 2.
            Case 4
                gvarExp(0).Flags = CType(1555, VariableFlags)
                gvarExp(0).szDefault = "125;250;375"

                gvarExp(1).szName = "Bandwidth"
                gvarExp(1).szUnit = "Hz"
                gvarExp(1).szDescription = "Sets the bandwidth of the filter."
                gvarExp(1).Flags = CType(51, VariableFlags)
                gvarExp(1).szDefault = "500;1000;1500;2000"

                gvarExp(2).szDefault = "0;-6;-12;-18;-24" 'Amp L
                gvarExp(3).szDefault = "0;-6;-12;-18;-24" 'Amp R

                gvarExp(4).Flags = CType(2579, VariableFlags) 'Variable 5
                gvarExp(4).szName = "ITDfs"
                gvarExp(4).szDescription = "Sets the interaural time delay between each fine structure pulse." & vbNewLine & _
                "This values is applied to the active stimulus."
                gvarExp(4).szUnit = "us"
                gvarExp(4).szDefault = "100;200;300;400;500"

                gvarExp(5).Flags = CType(2579, VariableFlags) 'Variable 6
                gvarExp(5).szDescription = "Sets the interaural time delay of envelopes." & vbNewLine & _
                "This values is applied to the active stimulus." & _
                "Set value to -1 for ITDenv = ITDfs."

                gvarExp(6).szName = "Order"
                gvarExp(6).Flags = CType(1555, VariableFlags)
                gvarExp(6).szDescription = "Sets the position of the active stimulus." & vbNewLine & _
                "(0: first stimulus is active, second stimulus is reference)"

                gvarExp(7).Flags = CType(32771, VariableFlags) 'Variable 8
                gvarExp(7).szDescription = "Sets the interval of jitter. Not used in this experiment type."

                gvarExp(8).Flags = vfDisabled 'Variables 9-16
                gvarExp(8).szDescription = "Not used."
                gvarExp(9).Flags = vfDisabled
                gvarExp(9).szDescription = "Not used."
                gvarExp(10).Flags = vfDisabled
                gvarExp(10).szDescription = "Not used."
                gvarExp(11).Flags = vfDisabled
                gvarExp(11).szDescription = "Not used."
                gvarExp(12).Flags = vfDisabled
                gvarExp(12).szDescription = "Not used."
                gvarExp(13).Flags = vfDisabled
                gvarExp(13).szDescription = "Not used."
                gvarExp(14).Flags = vfDisabled
                gvarExp(14).szDescription = "Not used."
                gvarExp(15).Flags = vfDisabled
                gvarExp(15).szDescription = "Not used."
                gvarExp(16).Flags = vfDisabled
                gvarExp(16).szDescription = "Not used."

                x = 0
                gconstExp(x).szName = "Ramp On Duration"
                gconstExp(x).szDescription = "Sets the duration of the fade in ramp of the stimulus."
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 1
                gconstExp(x).szName = "Ramp Off Duration"
                gconstExp(x).szDescription = "Sets the duration of fade out ramp in the stimulus."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 2
                gconstExp(x).szName = "Trapezoid Number"
                gconstExp(x).szDescription = "Sets the number of trapezoids in the stimulus."
                gconstExp(x).szUnit = ""
                gconstExp(x).dMax = 1000

                x = 3
                gconstExp(x).szName = "Trapezoid Interval"
                gconstExp(x).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1539, VariableFlags)
                gconstExp(x).dMax = 1000

                x = 4
                gconstExp(x).szName = "1st Interval"
                gconstExp(x).szDescription = "Sets the number of presentations of the 1st interval."
                gconstExp(x).szUnit = "presentations"
                gconstExp(x).Flags = CType(1555, VariableFlags)
                gconstExp(x).dMax = 100

                For x = 5 To 14
                    gconstExp(x).Flags = CType(49152, VariableFlags)
                Next x

            ' Type 5 gives single-entry defaults for trap length, pulse period and both
            ' amplitudes. It keeps one ITD slot, disables the envelope ITD, and fills constant
            ' slots 5 to 14 with turnaround, step size and offset settings. Its SIPI slots 8 to 12
            ' use plain vfNumeric, so SIPI Rate takes numbers only, and OnSet skips the suffix
            ' check for this type.
            Case 5
                gvarExp(0).Flags = CType(1555, VariableFlags)
                gvarExp(0).szDefault = "600"

                gvarExp(1).szName = "Pulse Period"
                gvarExp(1).szDescription = "Sets the period of pulses in the pulse train."
                gvarExp(1).szUnit = "us"
                gvarExp(1).Flags = CType(307, VariableFlags)
                gvarExp(1).szDefault = "1000"

                gvarExp(2).szDefault = "0" 'Amp L
                gvarExp(3).szDefault = "0" 'Amp R

                gvarExp(4).Flags = CType(2579, VariableFlags) 'Variable 5
                gvarExp(4).szName = "ITD"
                gvarExp(4).szDescription = "Sets the interaural time delay." & vbNewLine & _
                "This values is applied to the active stimulus."
                gvarExp(4).szUnit = "us"
                gvarExp(4).szDefault = "100;200;300;400;500"

                ' With slot 5 disabled, OnSet still reads it into gITDenv, so that global holds
                ' the disabled slot's value for this type.
                gvarExp(5).Flags = vfDisabled
                gvarExp(5).szDescription = "Not used."

                gvarExp(6).szName = "Order"
                gvarExp(6).Flags = CType(1555, VariableFlags)
                gvarExp(6).szDescription = "Sets the position of the active stimulus." & vbNewLine & _
                "(0: first stimulus is active, second stimulus is reference)"

                ' The jitter description for types 5 to 9 describes negative values as 'Clean
                ' short IPIs', whereas types 1 and 3 describe them as deterministic jitter.
                gvarExp(7).Flags = CType(131075, VariableFlags) 'Variable 8
                gvarExp(7).szDescription = "Sets the interval of jitter. Set to 0 for each Pulse Period if not used." & vbNewLine & _
                "- Positive values: random jitter" & vbNewLine & _
                "- Negative values: Clean short IPIs."

                ' Slots 8 and 9 receive only flags and descriptions, so their names and units come
                ' from whatever was set before.
                gvarExp(8).Flags = vfNumeric
                gvarExp(8).szDescription = "Sets the SIPI Width."

                gvarExp(9).Flags = vfNumeric
                gvarExp(9).szDescription = "Sets the SIPI Rate. Use numeric values."

                x = 10
                gvarExp(x).szDescription = "Modulation Rate."
                gvarExp(x).Flags = vfNumeric

                x = 11
                gvarExp(x).szDescription = "Modulation Depth."
                gvarExp(x).Flags = vfNumeric

                x = 12
                gvarExp(x).szDescription = "SIPI Phase."
                gvarExp(x).Flags = vfNumeric

                ' Slots 13 to 16 are set to vfDisabled for this type, and OnSet still reads slots
                ' 13 and 14 into AttSl and Spch.
                gvarExp(13).Flags = vfDisabled
                gvarExp(13).szDescription = "Not used."
                gvarExp(14).Flags = vfDisabled
                gvarExp(14).szDescription = "Not used."
                gvarExp(15).Flags = vfDisabled
                gvarExp(15).szDescription = "Not used."
                gvarExp(16).Flags = vfDisabled
                gvarExp(16).szDescription = "Not used."

                x = 0
                gconstExp(x).szName = "Ramp On Duration"
                gconstExp(x).szDescription = "Sets the duration of the fade in ramp of the stimulus."
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 1
                gconstExp(x).szName = "Ramp Off Duration"
                gconstExp(x).szDescription = "Sets the duration of fade out ramp in the stimulus."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 2
                gconstExp(x).szName = "Trapezoid Number"
                gconstExp(x).szDescription = "Sets the number of trapezoids in the stimulus."
                gconstExp(x).szUnit = ""
                gconstExp(x).dMax = 1000

                x = 3
                gconstExp(x).szName = "Trapezoid Interval"
                gconstExp(x).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1539, VariableFlags)
                gconstExp(x).dMax = 1000

                x = 4
                gconstExp(x).szName = "1st Interval"
                gconstExp(x).szDescription = "Sets the number of presentations of the 1st interval."
                gconstExp(x).szUnit = "presentations"
                gconstExp(x).Flags = CType(1555, VariableFlags)
                gconstExp(x).dMax = 100

                ' Turnarounds gets a minimum of 1 and a default of 8. The loop that follows gives
                ' slots 6 to 11 the same 531 cast as slot 5, and then slots 7, 8 and 11 receive
                ' their own descriptions.
                x = 5
                gconstExp(x).szName = "Turnarounds"
                gconstExp(x).szDescription = "Sets the number of Turnarounds for every item."
                gconstExp(x).Flags = CType(531, VariableFlags)
                gconstExp(x).dMin = 1
                gconstExp(x).varDefault = "8"
                For x = 6 To 11
                    gconstExp(x).Flags = CType(531, VariableFlags)
                Next x

                ' Step sizes for this type are in microseconds, with an initial default of 100.
                ' The minimal step size in slot 8 shares the unit but receives no default here.
                x = 7
                gconstExp(x).szDescription = "Step size for adaptive procedure. (Initial value, will be decreased with Factor at every Turnaround.)"
                gconstExp(x).szUnit = "us"
                gconstExp(x).varDefault = "100"

                x = 8
                gconstExp(x).szDescription = "Minimal Step size for adaptive procedure. (Initial value will be decreased with Factor until it reaches Min. Step Size Value.)"
                gconstExp(x).szUnit = "us"

                gconstExp(11).szDescription = "Number of correct intervals in a row for a step down (adaptive procedure)."

                ' Constant slot 12 only gets vfNumeric; its name and description carry over from
                ' earlier.
                gconstExp(12).Flags = vfNumeric

                ' Offset Amp L assigns varValue rather than varDefault, so selecting type 5 resets
                ' the current offset to '0' every time. Slot 14 gets the same 19 cast but no name
                ' or description.
                x = 13
                gconstExp(x).szName = "Offset Amp L"
                gconstExp(x).szUnit = "cu"
                gconstExp(x).szDescription = "Target offset amplitude to introduce ILD"
                gconstExp(x).Flags = CType(19, VariableFlags)
                gconstExp(x).varValue = "0"
                gconstExp(14).Flags = CType(19, VariableFlags)
            ' Type 6 reuses the type 5 variable defaults, but gives SIPI Width and SIPI Rate their
            ' own flag casts and enables attack slope and speech. Beyond the ramp and trapezoid
            ' group, only constant slots 13 and 14 stay active.
            Case 6
                gvarExp(0).Flags = CType(1555, VariableFlags)
                gvarExp(0).szDefault = "600"

                gvarExp(1).szName = "Pulse Period"
                gvarExp(1).szDescription = "Sets the period of pulses in the pulse train."
                gvarExp(1).szUnit = "us"
                gvarExp(1).Flags = CType(307, VariableFlags)
                gvarExp(1).szDefault = "1000"

                gvarExp(2).szDefault = "0" 'Amp L
                gvarExp(3).szDefault = "0" 'Amp R

                gvarExp(4).Flags = CType(2579, VariableFlags) 'Variable 5
                gvarExp(4).szName = "ITD"
                gvarExp(4).szDescription = "Sets the interaural time delay." & vbNewLine & _
                "This values is applied to the active stimulus."
                gvarExp(4).szUnit = "us"
                gvarExp(4).szDefault = "100;200;300;400;500"

                gvarExp(5).Flags = vfDisabled 'Variable 6
                gvarExp(5).szDescription = "Not used."

                gvarExp(6).szName = "Order"
                gvarExp(6).Flags = CType(1555, VariableFlags)
                gvarExp(6).szDescription = "Sets the position of the active stimulus." & vbNewLine & _
                "(0: first stimulus is active, second stimulus is reference)"

                gvarExp(7).Flags = CType(131075, VariableFlags) 'Variable 8
                gvarExp(7).szDescription = "Sets the interval of jitter. Set to 0 for each Pulse Period if not used." & vbNewLine & _
                "- Positive values: random jitter" & vbNewLine & _
                "- Negative values: Clean short IPIs."

                ' SIPI Width gets the 655363 cast, as in types 7, 8 and 9.
                gvarExp(8).Flags = CType(655363, VariableFlags) 'Variables 9
                gvarExp(8).szDescription = "Sets the SIPI Width."

                gvarExp(9).Flags = CType(589824, VariableFlags) 'Variables 10
                ' Accepts a letter suffix after the number, as in '20A' or '20S'. OnSet checks
                ' these suffixes in types 6, 7, 8 and 9 only.
                gvarExp(9).szDescription = "Sets the SIPI Rate. Use numeric values. The following letters can be appended:" & vbNewLine & _
                "  A: Every n-th pulse is amplified to double charge of the other single pulses. Example: '20A'" & vbNewLine & _
                "  S: Every short IPI double pulse is attenuated to be equivalent in charge to the other single pulses. Example: '20S'"

                x = 10 'Variable 11
                gvarExp(x).szDescription = "Modulation Rate."
                gvarExp(x).Flags = vfNumeric

                x = 11 'Variable 12
                gvarExp(x).szDescription = "Modulation Depth."
                gvarExp(x).Flags = vfNumeric

                x = 12 'Variable 13
                gvarExp(x).szDescription = "SIPI Phase."
                gvarExp(x).Flags = vfNumeric

                x = 13 'Variable 14
                gvarExp(x).szDescription = "Attack Slope."
                gvarExp(x).Flags = vfNumeric

                x = 14 'Variable 15
                gvarExp(x).szDescription = "Speech."
                gvarExp(x).Flags = vfNumeric

                gvarExp(15).Flags = vfDisabled 'Variables 16
                gvarExp(15).szDescription = "Not used."
                gvarExp(16).Flags = vfDisabled
                gvarExp(16).szDescription = "Not used."
                ' Constant slots 0 to 4 get the same ramp and trapezoid group as in types 0 to 4.
                x = 0
                gconstExp(x).szName = "Ramp On Duration"
                gconstExp(x).szDescription = "Sets the duration of the fade in ramp of the stimulus."
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 1
                gconstExp(x).szName = "Ramp Off Duration"
                gconstExp(x).szDescription = "Sets the duration of fade out ramp in the stimulus."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 2
                gconstExp(x).szName = "Trapezoid Number"
                gconstExp(x).szDescription = "Sets the number of trapezoids in the stimulus."
                gconstExp(x).szUnit = ""
                gconstExp(x).dMax = 1000

                x = 3
                gconstExp(x).szName = "Trapezoid Interval"
                gconstExp(x).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1539, VariableFlags)
                gconstExp(x).dMax = 1000

                x = 4
                gconstExp(x).szName = "1st Interval"
                gconstExp(x).szDescription = "Sets the number of presentations of the 1st interval."
                gconstExp(x).szUnit = "presentations"
                gconstExp(x).Flags = CType(1555, VariableFlags)
                gconstExp(x).dMax = 100

                ' Only slots 5 to 12 go to 49152 here, because slots 13 and 14 are set up right
                ' after as the target offsets.
                For x = 5 To 12
                    gconstExp(x).Flags = CType(49152, VariableFlags)
                Next x
                x = 13
                gconstExp(x).szName = "Offset Amp L"
                gconstExp(x).szUnit = "cu"
                gconstExp(x).szDescription = "Target offset amplitude to introduce ILD"
                gconstExp(x).Flags = CType(19, VariableFlags)
                gconstExp(x).varValue = "0"
                gconstExp(14).Flags = CType(19, VariableFlags)
            ' Type 7 disables variable slot 0 and the ITD slots 4 and 5, turns slot 6 into the
            ' decision rule, and makes constant slots 0 to 4 describe the trapezoid and reference
            ' signal instead of ramps. Because OnSet reads by index, under this type
            ' glRampOnDuration receives the Trapezoid Length and glRampOffDuration the Reference
            ' Pulse Rate. glTrapNumber and gsTrapInterval receive the two reference amplitudes,
            ' and gl1stIntervalPresentations receives the Trapezoid Interval.
            Case 7
                gvarExp(0).Flags = vfDisabled

                gvarExp(1).szName = "Pulse Period"
                gvarExp(1).szDescription = "Sets the period of pulses in the pulse train."
                gvarExp(1).szUnit = "us"
                gvarExp(1).Flags = CType(307, VariableFlags)
                gvarExp(1).szDefault = "1000"

                gvarExp(2).szDefault = "0" 'Amp L
                gvarExp(3).szDefault = "0" 'Amp R

                gvarExp(4).Flags = vfDisabled 'Variable 5
                gvarExp(4).szDescription = "Not used."

                gvarExp(5).Flags = vfDisabled 'Variable 6
                gvarExp(5).szDescription = "Not used."

                gvarExp(6).szName = "Decision Rule"
                ' The decision rule takes 0 or 1, as its description explains, which matches the 0
                ' and 1 bounds of the Dec. Rule item list column.
                gvarExp(6).Flags = CType(132627, VariableFlags)
                gvarExp(6).szDescription = "Sets the decision rule for the corresponding adaptive sequence: " & _
                "'0': xx consecutive responses of TARGET LOUDER cause the intensity of the stimulus to be " & _
                "decreased; '1': xx consecutive responses of REFERENCE LOUDER cause the intensity of the " + _
                "stimulus to be increased."

                gvarExp(7).Flags = CType(131075, VariableFlags) 'Variable 8
                gvarExp(7).szDescription = "Sets the interval of jitter. Set to 0 for each Pulse Period if not used." & vbNewLine & _
                "- Positive values: random jitter" & vbNewLine & _
                "- Negative values: Clean short IPIs."

                gvarExp(8).Flags = CType(655363, VariableFlags) 'Variables 9
                gvarExp(8).szDescription = "Sets the SIPI Width."

                gvarExp(9).Flags = CType(589824, VariableFlags) 'Variables 10
                gvarExp(9).szDescription = "Sets the SIPI Rate. Use numeric values. The following letters can be appended:" & vbNewLine & _
                "  A: Every n-th pulse is amplified to double charge of the other single pulses. Example: '20A'" & vbNewLine & _
                "  S: Every short IPI double pulse is attenuated to be equivalent in charge to the other single pulses. Example: '20S'"

                x = 10 'Variable 11
                gvarExp(x).szDescription = "Modulation Rate."
                gvarExp(x).Flags = vfNumeric

                x = 11 'Variable 12
                gvarExp(x).szDescription = "Modulation Depth."
                gvarExp(x).Flags = vfNumeric

                x = 12 'Variable 13
                gvarExp(x).szDescription = "SIPI Phase."
                gvarExp(x).Flags = vfNumeric

                x = 13 'Variable 14
                gvarExp(x).szDescription = "Attack Slope."
                gvarExp(x).Flags = vfNumeric

                x = 14 'Variable 15
                gvarExp(x).szDescription = "Speech."
                gvarExp(x).Flags = vfNumeric

                gvarExp(15).Flags = vfDisabled 'Variables 16
                gvarExp(15).szDescription = "Not used."
                gvarExp(16).Flags = vfDisabled
                gvarExp(16).szDescription = "Not used."

                x = 0
                gconstExp(x).szName = "Trapezoid Length"
                gconstExp(x).szDescription = "Sets the duration of the trapezoid signal."
                gconstExp(x).Flags = CType(19, VariableFlags)

                x = 1
                gconstExp(x).szName = "Reference Pulse Rate"
                gconstExp(x).szDescription = "Sets the pulse rate of the reference signal."
                gconstExp(x).szUnit = "us"
                gconstExp(x).Flags = CType(19, VariableFlags)

                x = 2
                gconstExp(x).szName = "Reference Amplitude Left"
                gconstExp(x).szDescription = "Sets the reference amplitude for the left ear."
                gconstExp(x).szUnit = "cu"
                ' The left reference amplitude gets a maximum of 127 but, unlike the right one, no
                ' flag assignment, so its flags carry over from the previously selected type.
                gconstExp(x).dMax = 127

                x = 3
                gconstExp(x).szName = "Reference Amplitude Right"
                gconstExp(x).szDescription = "Sets the reference amplitude for the right ear."
                gconstExp(x).szUnit = "cu"
                gconstExp(x).Flags = CType(1555, VariableFlags)
                gconstExp(x).dMax = 127

                x = 4
                gconstExp(x).szName = "Trapezoid Interval"
                gconstExp(x).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1539, VariableFlags)
                gconstExp(x).dMax = 1000

                ' Turnarounds here uses the 49683 cast rather than the 531 cast of type 5, with
                ' the same minimum of 1 and default of 8.
                x = 5
                gconstExp(x).szName = "Turnarounds"
                gconstExp(x).szDescription = "Sets the number of Turnarounds for every item."
                gconstExp(x).Flags = CType(49683, VariableFlags)
                gconstExp(x).dMin = 1
                gconstExp(x).varDefault = "8"

                gconstExp(6).Flags = CType(531, VariableFlags) 'Const 7

                x = 7 'Const 8
                ' Step sizes here are percentages of the dynamic range, where type 5 uses
                ' microseconds.
                gconstExp(x).szDescription = "Step size for adaptive procedure. (Initial value, will be decreased with percentage of dynamic range at every Turnaround.)"
                gconstExp(x).szUnit = "%"
                gconstExp(x).Flags = CType(531, VariableFlags)

                x = 8 'Const 9
                gconstExp(x).szDescription = "Minimal Step size for adaptive procedure. (Initial value will be decreased with percentage of dynamic range until it reaches Min. Step Size Value.)"
                gconstExp(x).szUnit = "%"
                gconstExp(x).Flags = CType(531, VariableFlags)

                ' Constant slots 9 and 10 receive flag casts but no names or descriptions in this
                ' case. Slot 11 keeps its name and gets a description that refers to the decision
                ' rule.
                gconstExp(9).Flags = CType(1539, VariableFlags) 'Const 10
                gconstExp(10).Flags = CType(528, VariableFlags) 'Const 11
                gconstExp(11).szDescription = "Number of correct intervals in a row for a step down (decision rule: 0) or for a step up (decision rule: 1). Used in adaptive procedure only."

                gconstExp(11).Flags = CType(531, VariableFlags) 'Const 12

                ' Modulation frequency sets only a default of 125 Hz. Modulation depth below has
                ' its current value set directly to 0.5, so selecting type 7 again resets the
                ' depth but not the frequency.
                x = 12 'Const 13
                gconstExp(x).szName = "Modulation Frequency"
                gconstExp(x).szUnit = "Hz"
                gconstExp(x).szDescription = "Modulation frequency for the reference stimulus"
                gconstExp(x).Flags = vfNumeric
                gconstExp(x).varDefault = "125"

                x = 13 'Const 14
                gconstExp(x).szName = "Modulation Depth"
                gconstExp(x).szDescription = "Modulation depth for the reference stimulus"
                gconstExp(x).Flags = vfNumeric
                gconstExp(x).varValue = "0.5"

                gconstExp(14).Flags = CType(49171, VariableFlags) 'Const 15
            ' Type 8 turns variable slot 4 into an ILD in percent, with default '-20;20', and
            ' disables the envelope ITD and the jitter; OnSet routes slot 4 into gILD for this
            ' type. Constant slot 5 becomes level roving, and slots 6 to 14 are reset to 49152.
            Case 8
                gvarExp(0).Flags = CType(1555, VariableFlags)
                gvarExp(0).szDefault = "600"

                gvarExp(1).szName = "Pulse Period"
                gvarExp(1).szDescription = "Sets the period of pulses in the pulse train."
                gvarExp(1).szUnit = "us"
                gvarExp(1).Flags = CType(307, VariableFlags)
                gvarExp(1).szDefault = "1000"

                gvarExp(2).szDefault = "0" 'Amp L
                gvarExp(3).szDefault = "0" 'Amp R

                gvarExp(4).Flags = CType(1539, VariableFlags) 'Variable 5
                gvarExp(4).szName = "ILD"
                gvarExp(4).szDescription = "Sets the interaural level difference in percent." & vbNewLine & _
                "-100% = left" & vbNewLine & _
                "100% = right"
                gvarExp(4).szDefault = "-20;20"
                ' dMax and dMin bound the ILD from -100 to 100, the same range as the ILD item
                ' list column.
                gvarExp(4).dMax = 100
                gvarExp(4).dMin = -100
                gvarExp(4).szUnit = "%"

                gvarExp(5).Flags = vfDisabled 'Variable 6
                gvarExp(5).szDescription = "Not used."

                gvarExp(6).szName = "Order"
                gvarExp(6).Flags = CType(1555, VariableFlags)
                gvarExp(6).szDescription = "Sets the position of the active stimulus." & vbNewLine & _
                "(0: first stimulus is active, second stimulus is reference)"

                gvarExp(7).Flags = vfDisabled 'Variable 8
                gvarExp(7).szDescription = "Not used."

                gvarExp(8).Flags = CType(655363, VariableFlags) 'Variables 9
                gvarExp(8).szDescription = "Sets the SIPI Width."

                gvarExp(9).Flags = CType(589824, VariableFlags) 'Variables 10
                gvarExp(9).szDescription = "Sets the SIPI Rate. Use numeric values. The following letters can be appended:" & vbNewLine & _
                "  A: Every n-th pulse is amplified to double charge of the other single pulses. Example: '20A'" & vbNewLine & _
                "  S: Every short IPI double pulse is attenuated to be equivalent in charge to the other single pulses. Example: '20S'"

                ' Modulation rate and depth are disabled for this type, while SIPI phase in slot
                ' 12 stays numeric.
                gvarExp(10).Flags = vfDisabled 'Variables 11
                gvarExp(10).szDescription = "Not used."
                gvarExp(11).Flags = vfDisabled 'Variables 12
                gvarExp(11).szDescription = "Not used."

                x = 12
                gvarExp(x).szDescription = "SIPI Phase."
                gvarExp(x).Flags = vfNumeric

                gvarExp(13).Flags = vfDisabled 'Variables 14-16
                gvarExp(13).szDescription = "Not used."
                gvarExp(14).Flags = vfDisabled
                gvarExp(14).szDescription = "Not used."
                gvarExp(15).Flags = vfDisabled
                gvarExp(15).szDescription = "Not used."
                gvarExp(16).Flags = vfDisabled
                gvarExp(16).szDescription = "Not used."

                x = 0
                gconstExp(x).szName = "Ramp On Duration"
                gconstExp(x).szDescription = "Sets the duration of the fade in ramp of the stimulus."
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 1
                gconstExp(x).szName = "Ramp Off Duration"
                gconstExp(x).szDescription = "Sets the duration of fade out ramp in the stimulus."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 2
                gconstExp(x).szName = "Trapezoid Number"
                gconstExp(x).szDescription = "Sets the number of trapezoids in the stimulus."
                gconstExp(x).szUnit = ""
                gconstExp(x).dMax = 1000

                x = 3
                gconstExp(x).szName = "Trapezoid Interval"
                gconstExp(x).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1539, VariableFlags)
                gconstExp(x).dMax = 1000

                x = 4
                gconstExp(x).szName = "1st Interval"
                gconstExp(x).szDescription = "Sets the number of presentations of the 1st interval."
                gconstExp(x).szUnit = "presentations"
                gconstExp(x).Flags = CType(1555, VariableFlags)
                gconstExp(x).dMax = 100

                x = 5
                ' Level roving is a percentage of the dynamic range, limited from 0 to 100 with a
                ' default of 0.
                gconstExp(x).szName = "Level Roving"
                gconstExp(x).szDescription = "Sets the level roving in a range of 0-100% within dynamic range." & vbNewLine & _
                "Reference and target stimuli are randomly roved in a range of -[(rov/100)*(MCL-THR)]/2 to +[(rov/100)*(MCL-THR)]/2." & vbNewLine & _
                "Roving is independantly calculated for reference and target."
                gconstExp(x).szUnit = "% dr"
                gconstExp(x).Flags = CType(1539, VariableFlags)
                gconstExp(x).dMin = 0
                gconstExp(x).dMax = 100
                gconstExp(x).varDefault = "0"

                For x = 6 To 14
                    gconstExp(x).Flags = CType(49152, VariableFlags)
                Next x
            ' Type 9 repeats the type 6 variable setup and also enables slots 15 and 16 as left
            ' and right target offsets with the 531 cast. These match the Target Amp columns of
            ' the type 9 item list. Its constant slots 5 to 14 are all reset to 49152, so unlike
            ' type 6 it keeps no constant offset slots.
            Case 9
                gvarExp(0).Flags = CType(1555, VariableFlags)
                gvarExp(0).szDefault = "600"

                gvarExp(1).szName = "Pulse Period"
                gvarExp(1).szDescription = "Sets the period of pulses in the pulse train."
                gvarExp(1).szUnit = "us"
                gvarExp(1).Flags = CType(307, VariableFlags)
                gvarExp(1).szDefault = "1000"

                gvarExp(2).szDefault = "0" 'Amp L
                gvarExp(3).szDefault = "0" 'Amp R

                gvarExp(4).Flags = CType(2579, VariableFlags) 'Variable 5
                gvarExp(4).szName = "ITD"
                gvarExp(4).szDescription = "Sets the interaural time delay." & vbNewLine & _
                "This values is applied to the active stimulus."
                gvarExp(4).szUnit = "us"
                gvarExp(4).szDefault = "100;200;300;400;500"

                gvarExp(5).Flags = vfDisabled 'Variable 6
                gvarExp(5).szDescription = "Not used."

                gvarExp(6).szName = "Order"
                gvarExp(6).Flags = CType(1555, VariableFlags)
                gvarExp(6).szDescription = "Sets the position of the active stimulus." & vbNewLine & _
                "(0: first stimulus is active, second stimulus is reference)"

                gvarExp(7).Flags = CType(131075, VariableFlags) 'Variable 8
                gvarExp(7).szDescription = "Sets the interval of jitter. Set to 0 for each Pulse Period if not used." & vbNewLine & _
                "- Positive values: random jitter" & vbNewLine & _
                "- Negative values: Clean short IPIs."

                gvarExp(8).Flags = CType(655363, VariableFlags) 'Variables 9
                gvarExp(8).szDescription = "Sets the SIPI Width."

                gvarExp(9).Flags = CType(589824, VariableFlags) 'Variables 10
                gvarExp(9).szDescription = "Sets the SIPI Rate. Use numeric values. The following letters can be appended:" & vbNewLine & _
                "  A: Every n-th pulse is amplified to double charge of the other single pulses. Example: '20A'" & vbNewLine & _
                "  S: Every short IPI double pulse is attenuated to be equivalent in charge to the other single pulses. Example: '20S'"

                x = 10 'Variable 11
                gvarExp(x).szDescription = "Modulation Rate."
                gvarExp(x).Flags = vfNumeric

                x = 11 'Variable 12
                gvarExp(x).szDescription = "Modulation Depth."
                gvarExp(x).Flags = vfNumeric

                x = 12 'Variable 13
                gvarExp(x).szDescription = "SIPI Phase."
                gvarExp(x).Flags = vfNumeric

                x = 13 'Variable 14
                gvarExp(x).szDescription = "Attack Slope."
                gvarExp(x).Flags = vfNumeric

                x = 14 'Variable 15
                gvarExp(x).szDescription = "Speech."
                gvarExp(x).Flags = vfNumeric

                ' The trailing comments number slots from 1, so index 15 is 'Variable 16' and
                ' index 16 is 'Variable 17'.
                x = 15 'Variable 16
                gvarExp(x).szDescription = "Target offset amplitude to introduce ILD Left."
                gvarExp(x).Flags = CType(531, VariableFlags)

                x = 16 'Variable 17
                gvarExp(x).szDescription = "Target offset amplitude to introduce ILD Right."
                gvarExp(x).Flags = CType(531, VariableFlags)

                x = 0
                gconstExp(x).szName = "Ramp On Duration"
                gconstExp(x).szDescription = "Sets the duration of the fade in ramp of the stimulus."
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 1
                gconstExp(x).szName = "Ramp Off Duration"
                gconstExp(x).szDescription = "Sets the duration of fade out ramp in the stimulus."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1043, VariableFlags)

                x = 2
                gconstExp(x).szName = "Trapezoid Number"
                gconstExp(x).szDescription = "Sets the number of trapezoids in the stimulus."
                gconstExp(x).szUnit = ""
                gconstExp(x).dMax = 1000

                x = 3
                gconstExp(x).szName = "Trapezoid Interval"
                gconstExp(x).szDescription = "Sets the interval (period) of the trapezoids in the stimulus. Used only in case of Trapezoid Number > 1 and must be greater than the greatest Trapezoid Length + Offset/2."
                gconstExp(x).szUnit = "ms"
                gconstExp(x).Flags = CType(1539, VariableFlags)
                gconstExp(x).dMax = 1000

                x = 4
                gconstExp(x).szName = "1st Interval"
                gconstExp(x).szDescription = "Sets the number of presentations of the 1st interval."
                gconstExp(x).szUnit = "presentations"
                gconstExp(x).Flags = CType(1555, VariableFlags)
                gconstExp(x).dMax = 100

                For x = 5 To 14
                    gconstExp(x).Flags = CType(49152, VariableFlags)
                Next x

        End Select
    End Sub
End Module
