''' <summary>
''' Builds the settings for a psychoacoustic experiment suite according to the selected experiment
''' type. It fills the shared variable and constant tables (gvarExp, gconstExp) and the ItemList
''' column layout, and it validates the constants entered on the settings form. OnExpTypeChange runs
''' when the user picks a new type: it rewrites names, descriptions, flags, ranges and defaults.
''' OnSet runs when the settings are applied: it normalises the step-size list, collects warnings
''' into one message box, and rebuilds the ItemList columns only when the type differs from the one
''' remembered in mlExpType. For the two binaural types, OnSet is also where the flags of constants
''' 6 to 9 are assigned, so it has to run after a type change before those constants behave
''' correctly.
''' </summary>
Friend Module EventsSettings
    ''' <summary>
    ''' Experiment type for which the ItemList columns were last built. It starts at the Integer
    ''' default of 0 and is updated at the end of every OnSet call, so columns are rebuilt only on
    ''' the first OnSet after a type change.
    ''' </summary>
    Dim mlExpType As Integer

    ''' <summary>
    ''' Hides and disables the left/right offset text boxes and their two labels on the settings
    ''' form, so none of the types configured here shows stimulus offsets.
    ''' </summary>
    Public Sub OnLoad()
        frmSettings.txtOffsetL.Enabled = False
        frmSettings.txtOffsetR.Enabled = False
        frmSettings.txtOffsetL.Visible = False
        frmSettings.txtOffsetR.Visible = False
        frmSettings._lblStimOffset_2.Visible = False
        frmSettings.lblStimOffsetU.Visible = False
    End Sub

    ''' <summary>
    ''' Validates the constants of the current type (glExpType) and rebuilds the item-list columns
    ''' when the type has changed. It then sets the result-list menu entries and shows all gathered
    ''' warnings in a single message box. Warnings do not stop anything: mlExpType is updated and
    ''' the settings stay as entered even when sz is not empty.
    ''' </summary>
    Public Sub OnSet()
        Dim sz As String
        Dim Elements() As String
        Dim Measure() As String

        ' Warning lines are accumulated here, each ending in vbCrLf, and shown together at the
        ' end.
        sz = ""

        ' Normalises the step-size constant before any branch reads it: semicolons become commas
        ' and spaces are removed, so "4; 4;2" is stored back as "4,4,2". Every later Split on ","
        ' depends on this.
        gconstExp(9).varValue = Replace(gconstExp(9).varValue, ";", ",")
        gconstExp(9).varValue = Replace(gconstExp(9).varValue, " ", "")

        ' Types not listed here get no validation and no column rebuild, but they still reach the
        ' result-list setup below.
        Select Case glExpType
            Case EnumTypes.tMasking
                ' The column layout is rebuilt only when the type differs from the last built one.
                ' Reset clears the existing columns first, so their order follows the order of the
                ' AddCol calls.
                If mlExpType <> glExpType Then
                    With ItemList
                        .Reset()
                        ' In these calls the first argument is the column name and the second
                        ' combines ItemListFlags. The optional arguments that follow are a unit
                        ' text and the bounds used with ifMin/ifMax; an omitted unit is left blank
                        ' with a bare comma.
                        .AddCol("Index", clsItemList.ItemListFlags.ifIndex)
                        ' ifMin is given without a bound argument here, so whatever lower limit
                        ' AddCol uses by default applies to the durations.
                        .AddCol("MaskerDur", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin, "ms")
                        .AddCol("TargetDur", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin, "ms")
                        .AddCol("TargetLevel", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger, "dB FS")

                        ' The C-value column accepts non-integer values from -2 to 2, because
                        ' ifInteger is not set.
                        .AddCol("MaskerC", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , -2, 2)
                        .AddCol("randIntZeroToNine", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger, "ms")
                        .AddCol("MaskerF0", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin, "Hz")

                        .AddCol("MaskerN1", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin)

                        .AddCol("MaskerN2", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin)

                        .AddCol("MaskerLevel", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger, "dB FS")
                        ' The target and response interval columns are integers limited to 1..3.
                        .AddCol("Interval T", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , 1, 3)
                        .AddCol("Interval R", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , 1, 3)

                        ' Correct is an integer restricted to 0 or 1.
                        .AddCol("Correct", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , 0, 1)


                        .AddCol("RT", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin, "ms")
                        .AddCol("Description", clsItemList.ItemListFlags.ifString)

                    End With
                End If
            Case EnumTypes.tSPHC
                ' Cross-checks of the staircase constants, run on every apply and not only on a
                ' type change. For example, constant 1 = 40 and constant 2 = 30 pass, but 20 and
                ' 30 add a warning; likewise constant 8 = 4 with constant 7 = 8 passes, while 10
                ' with 8 warns.
                If gconstExp(1).varValue < gconstExp(2).varValue Then sz &= "Constant " & gconstExp(1).szName & " must not be smaller than " & gconstExp(2).szName & vbCrLf
                If gconstExp(8).varValue > gconstExp(7).varValue Then sz &= "Constant " & gconstExp(8).szName & " must not be larger than " & gconstExp(7).szName & vbCrLf
                ' An empty Turnarounds value gets its own message and skips the step-size count,
                ' because that count compares against constant 7.
                If gconstExp(7).varValue = "" Then
                    sz &= "Constant " & gconstExp(7).szName & " must not be empty " & vbCrLf
                Else
                    ' Elements holds one entry per comma-separated step size, so UBound + 1 is
                    ' their count.
                    Elements = Split(gconstExp(9).varValue, ",")
                    ' The warning fires only when there are fewer step sizes than turnarounds;
                    ' more entries are accepted. Example: "4,4,2" gives UBound 2, so a count of 3;
                    ' with Turnarounds = 8, 3 < 8 adds the message. The default "4,4,4,4,2,2,2,2"
                    ' gives 8 and passes.
                    If (UBound(Elements) + 1 < gconstExp(7).varValue) Then
                        sz &= "The number of step sizes must be the same like the value for Turnarounds! (Settings -> Constants)" & vbCrLf
                    End If
                End If

                ' The SPHC layout puts the cursor and masker parameters first. Next come the
                ' staircase result columns (levels, threshold, standard deviation, responses,
                ' turnarounds), then the remaining stimulus parameters, with Description last.
                If mlExpType <> glExpType Then
                    With ItemList
                        .Reset()
                        .AddCol("Index", clsItemList.ItemListFlags.ifIndex)

                        ' A 0..20000 Hz bound matches the range given to the Cursor Tone Frequency
                        ' variable in OnExpTypeChange.
                        .AddCol("Cursor Tone Freq", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 0, 20000)

                        .AddCol("Cursor SPHC F0", clsItemList.ItemListFlags.ifNumeric, "Hz")

                        ' This is the only column here whose lower bound is negative, which allows
                        ' the cursor to start up to 3000 ms before the reference onset; it matches
                        ' gvarExp(13).
                        .AddCol("Cursor Onset Delay", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "ms", -3000, 3000)
                        .AddCol("Simul Mask Dur", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , 0, 3000)
                        .AddCol("Signal Onset Delay", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "ms", 0, 3000)

                        .AddCol("Simul Mask C", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , -1, 2)

                        .AddCol("Cursor SPHC C", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , -1, 2)

                        ' The staircase results are stored as strings (level lists, responses,
                        ' turnarounds) or plain numerics (Thr, Std) without bounds.
                        .AddCol("Signal Levels", clsItemList.ItemListFlags.ifString)
                        .AddCol("Thr", clsItemList.ItemListFlags.ifNumeric)
                        .AddCol("Std", clsItemList.ItemListFlags.ifNumeric)
                        .AddCol("Responses", clsItemList.ItemListFlags.ifString)
                        .AddCol("Turnarounds", clsItemList.ItemListFlags.ifString)


                        .AddCol("Signal Freq", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 0, 20000)

                        .AddCol("Simul Mask F0", clsItemList.ItemListFlags.ifNumeric, "Hz")

                        .AddCol("Simul Mask N1", clsItemList.ItemListFlags.ifNumeric)

                        .AddCol("Simul Mask N2", clsItemList.ItemListFlags.ifNumeric)

                        .AddCol("Signal Start Level", clsItemList.ItemListFlags.ifNumeric, "dB FS")

                        .AddCol("Simul Mask Level", clsItemList.ItemListFlags.ifNumeric, "dB FS")

                        .AddCol("Cursor Tone Dur", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "ms", 0, 3000)

                        .AddCol("Cursor Tone Level", clsItemList.ItemListFlags.ifNumeric, "dB FS")

                        .AddCol("Cursor SPHC N1", clsItemList.ItemListFlags.ifNumeric)

                        .AddCol("Cursor SPHC N2", clsItemList.ItemListFlags.ifNumeric)

                        .AddCol("Cursor SPHC Level", clsItemList.ItemListFlags.ifNumeric)

                        .AddCol("Cursor SPHC Dur", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "ms", 0, 3000)

                        .AddCol("Description", clsItemList.ItemListFlags.ifString)
                    End With
                End If

            ' The three harmonic-masker types share their checks and most columns; glExpType is
            ' tested inside the block to add or drop the type-specific columns.
            Case EnumTypes.tModulPhase, EnumTypes.tBasilarMembrane, EnumTypes.tHarmo
                ' These are the same constant checks as in the SPHC branch. For tHarmo,
                ' OnExpTypeChange sets constants 0 to 2 to 0, so 0 < 0 is false and this first
                ' check stays silent.
                If gconstExp(1).varValue < gconstExp(2).varValue Then sz &= "Constant " & gconstExp(1).szName & " must not be smaller than " & gconstExp(2).szName & vbCrLf
                If gconstExp(8).varValue > gconstExp(7).varValue Then sz &= "Constant " & gconstExp(8).szName & " must not be larger than " & gconstExp(7).szName & vbCrLf
                If gconstExp(7).varValue = "" Then
                    sz &= "Constant " & gconstExp(7).szName & " must not be empty " & vbCrLf
                Else
                    ' Measure plays the role that Elements plays in the SPHC branch; the count
                    ' rule and worked example there apply unchanged.
                    Measure = Split(gconstExp(9).varValue, ",")
                    If (UBound(Measure) + 1 < gconstExp(7).varValue) Then
                        sz &= "The number of step sizes must be the same like the value for Turnarounds! (Settings -> Constants)" & vbCrLf
                    End If
                End If

                If mlExpType <> glExpType Then
                    With ItemList
                        .Reset()
                        .AddCol("Index", clsItemList.ItemListFlags.ifIndex)
                        ' The C-value column is bounded to -1..2, the same range as
                        ' gvarExp(0).dMin/dMax for these types.
                        .AddCol("C-value", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , -1, 2)

                        ' tHarmo gets no precursor columns. This matches OnExpTypeChange, which
                        ' disables the precursor frequency and level variables (gvarExp(1) and
                        ' (6)) for tHarmo.
                        If glExpType <> EnumTypes.tHarmo Then .AddCol("Prec Freq", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 0, 20000)

                        .AddCol("Sig Freq", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 0, 20000)
                        ' The lower bound of Mask F0 is 1 Hz for tModulPhase and 0 Hz for the
                        ' other two types, mirroring the dMin that OnExpTypeChange gives
                        ' gvarExp(3).
                        If glExpType = EnumTypes.tModulPhase Then
                            .AddCol("Mask F0", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 1, 10000)
                        Else
                            .AddCol("Mask F0", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 0, 10000)
                        End If

                        ' Fmin and Fmax have only lower bounds (1 and 2), so with integers the
                        ' smallest valid pair is Fmin = 1, Fmax = 2, matching the dMin of
                        ' gvarExp(4) and gvarExp(5).
                        .AddCol("Mask Fmin", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin, , 1)
                        .AddCol("Mask Fmax", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin, , 2)

                        ' Only the lower bound -200 is passed, although ifMax is set; the upper
                        ' bound is whatever AddCol uses when it is omitted.
                        If glExpType <> EnumTypes.tHarmo Then .AddCol("Prec Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "dB FS", -200)

                        .AddCol("Mask Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "dB FS", -200)

                        ' Only tHarmo gets these three columns. They correspond to variables 10 to
                        ' 12, which OnExpTypeChange enables only for tHarmo.
                        If glExpType = EnumTypes.tHarmo Then
                            .AddCol("Signal Duration", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin, "ms")
                            .AddCol("Signal Onset Delay", clsItemList.ItemListFlags.ifNumeric, "ms")
                            .AddCol("Mask Duration", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin, "ms")
                        End If

                        ' The start level is the only level column here marked as integer, so
                        ' fractional dB FS starting levels are rejected in the item list.
                        .AddCol("Signal Start Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "dB FS", -200)

                        ' These five result columns and Description close the layout in the same
                        ' order as in the SPHC and Lyzenga branches.
                        .AddCol("Signal Levels", clsItemList.ItemListFlags.ifString)
                        .AddCol("Thr", clsItemList.ItemListFlags.ifNumeric)
                        .AddCol("Std", clsItemList.ItemListFlags.ifNumeric)
                        .AddCol("Responses", clsItemList.ItemListFlags.ifString)
                        .AddCol("Turnarounds", clsItemList.ItemListFlags.ifString)
                        .AddCol("Description", clsItemList.ItemListFlags.ifString)
                    End With
                End If

            ' Both binaural types first round the ramp and onset-difference constants and store
            ' them back, so the form shows the rounded values after apply.
            Case EnumTypes.tIntenaurDisc, EnumTypes.tBinauralMasking
                ' Val reads the leading number from the text and gives 0 for non-numeric text;
                ' Math.Round then keeps two decimals, so "5.678" becomes 5.68.
                gconstExp(3).varValue = Math.Round(Val(gconstExp(3).varValue), 2)
                gconstExp(4).varValue = TStr(Math.Round(Val(gconstExp(4).varValue), 2))
                gconstExp(5).varValue = TStr(Math.Round(Val(gconstExp(5).varValue), 3))
                ' The harmonics ramp must be shorter than half the harmonics duration (constant
                ' 1). With a duration of 40, a ramp of 19.99 passes, while 20 gives 20 >= 20 and
                ' adds the warning.
                If gconstExp(3).varValue >= gconstExp(1).varValue / 2 Then sz &= "Constant " & gconstExp(3).szName & " must be smaller than " & gconstExp(1).szName & "/2" & vbCrLf
                ' The precursor ramp is checked the same way against half the precursor duration
                ' (constant 0). With the default of 400 ms, any ramp of 200 ms or more warns, even
                ' though the constant allows up to 1000.
                If gconstExp(4).varValue >= gconstExp(0).varValue / 2 Then sz &= "Constant " & gconstExp(4).szName & " must be smaller than " & gconstExp(0).szName & "/2" & vbCrLf
                ' Only binaural masking runs the staircase checks. Intenaural discrimination
                ' disables constants 6 to 9 below. An empty Turnarounds value yields the empty
                ' message instead of the count check.
                If glExpType = EnumTypes.tBinauralMasking Then
                    Measure = Split(gconstExp(9).varValue, ",")
                    If gconstExp(7).varValue = "" Then
                        sz &= "Constant " & gconstExp(7).szName & " must not be empty " & vbCrLf
                    ElseIf (UBound(Measure) + 1 < gconstExp(7).varValue) Then
                        sz &= "The number of step sizes must be the same like the value for Turnarounds! (Settings -> Constants)" & vbCrLf
                    End If
                    ' This check runs whether or not Turnarounds was empty.
                    If gconstExp(8).varValue > gconstExp(7).varValue Then sz &= "Constant " & gconstExp(8).szName & " must not be larger than " & gconstExp(7).szName & vbCrLf
                End If

                ' Both binaural types share the first eleven columns (Index through ITD); the type
                ' decides the tail.
                If mlExpType <> glExpType Then
                    With ItemList
                        .Reset()
                        .AddCol("Index", clsItemList.ItemListFlags.ifIndex)
                        .AddCol("C-value", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , -1, 2)
                        .AddCol("Prec Freq", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 0, 20000)
                        .AddCol("HarmoF0", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 1, 10000)
                        .AddCol("HarmoFminN", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin, "Hz", 1)
                        .AddCol("HarmoFmaxN", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin, "Hz", 2)
                        .AddCol("PrecurLvlL", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "db FS", -200)
                        .AddCol("PrecurLvlR", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "db FS", -200)
                        .AddCol("HarmoLvlL", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "db FS", -200)
                        .AddCol("HarmoLvlR", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "dB FS", -200)
                        ' The ITD bounds 1..10000 us equal the range of gvarExp(9).
                        .AddCol("ITD", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "us", 1, 10000)

                        ' Intenaural discrimination records a per-trial ear and correctness
                        ' instead of staircase results.
                        If glExpType = EnumTypes.tIntenaurDisc Then
                            .AddCol("ITD Ear", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , 0, 1)
                            .AddCol("Correct", clsItemList.ItemListFlags.ifNumeric)

                            ' Constants 6 to 9 (the up-down rule, turnarounds, turnarounds for
                            ' calculation, step factors) are disabled for this type.
                            ' OnExpTypeChange sets no flags on them for the binaural types, so
                            ' this block, reached only on a type change, is what sets them.
                            gconstExp(6).Flags = VariableFlags.vfDisabled
                            gconstExp(7).Flags = VariableFlags.vfDisabled
                            gconstExp(8).Flags = VariableFlags.vfDisabled
                            gconstExp(9).Flags = VariableFlags.vfDisabled

                        ElseIf glExpType = EnumTypes.tBinauralMasking Then

                            ' The staircase for binaural masking tracks ITDs, so its level list is
                            ' replaced by an ITDs string column.
                            .AddCol("ITDs", clsItemList.ItemListFlags.ifString)
                            .AddCol("Thr", clsItemList.ItemListFlags.ifNumeric)
                            .AddCol("Std", clsItemList.ItemListFlags.ifNumeric)
                            .AddCol("Responses", clsItemList.ItemListFlags.ifString)
                            .AddCol("Turnarounds", clsItemList.ItemListFlags.ifString)

                            ' Turns constants 6 to 9 back on as numeric/string entries, undoing
                            ' the disabling applied when intenaural discrimination was last built.
                            gconstExp(6).Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin
                            gconstExp(7).Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit
                            gconstExp(8).Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin
                            gconstExp(9).Flags = VariableFlags.vfString
                        End If
                        FWintern.ItemList.AddCol("Description", clsItemList.ItemListFlags.ifString)
                    End With
                End If
            ' Lyzenga only rebuilds its columns; none of its constants is cross-checked in this
            ' method.
            Case EnumTypes.tLyzenga
                If mlExpType <> glExpType Then
                    With ItemList
                        .Reset()
                        .AddCol("Index", clsItemList.ItemListFlags.ifIndex)

                        .AddCol("Prec Freq", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 0, 20000)
                        .AddCol("Sig Freq", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "Hz", 0, 20000)

                        ' The notch-width factors and LUbwFac are fractions bounded to 0..1, as
                        ' are gvarExp(3), (4) and (0) for this type.
                        .AddCol("NotchWidFacL", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , 0, 1)
                        .AddCol("NotchWidFacU", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , 0, 1)

                        .AddCol("Prec Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "dB FS", -200)
                        .AddCol("Mask Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "dB FS", -200)

                        .AddCol("LUbwFac", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, , 0, 1)

                        .AddCol("Signal Start Level", clsItemList.ItemListFlags.ifNumeric Or clsItemList.ItemListFlags.ifInteger Or clsItemList.ItemListFlags.ifMin Or clsItemList.ItemListFlags.ifMax, "dB FS", -200)
                        .AddCol("Signal Levels", clsItemList.ItemListFlags.ifString)
                        .AddCol("Thr", clsItemList.ItemListFlags.ifNumeric)
                        .AddCol("Std", clsItemList.ItemListFlags.ifNumeric)
                        .AddCol("Responses", clsItemList.ItemListFlags.ifString)
                        .AddCol("Turnarounds", clsItemList.ItemListFlags.ifString)
                        .AddCol("Description", clsItemList.ItemListFlags.ifString)
                    End With
                End If
        End Select
        ' The string passed to SetResultList lists the result menu entries, separated by
        ' semicolons.
        If glExpType = EnumTypes.tIntenaurDisc Then
            frmMain.SetResultList("Show Results Table")
        ElseIf glExpType = EnumTypes.tMasking Then
            ' The masking entry names the TargetLevel and randIntZeroToNine columns built above,
            ' so renaming those columns needs this text changed too.
            frmMain.SetResultList("Show Results Table;Random: TargetLevel, randIntZeroToNine")
        Else
            ' Every other type, including ones with no case above, gets the staircase plot and
            ' recalculation entries.
            frmMain.SetResultList("Show Results Table;Plot Staircase;Recalculate Current Item")
        End If
        ' Set only after the column branches have compared mlExpType, so each branch can tell a
        ' type change from a repeated apply.
        mlExpType = glExpType

        ' Nothing is shown when all checks pass.
        If sz <> "" Then MsgBox(sz, MsgBoxStyle.Exclamation, "Set Settings")
    End Sub

    ''' <summary>
    ''' Takes the type but does no work; the type-specific setup lives in OnExpTypeChange and OnSet.
    ''' </summary>
    Public Sub OnChange(ByVal lExpType As Integer)
    End Sub
    ''' <summary>
    ''' Sets sampling rate, names, descriptions, flags, ranges and defaults for the new experiment
    ''' type. Only the fields assigned in a branch are overwritten; everything else keeps what the
    ''' previous type left.
    ''' </summary>
    Public Sub OnExpTypeChange(ByVal lOld As Integer, ByVal lNew As Integer)
        Dim i As Integer
        ' Only lNew selects the branch; lOld is not read. Each branch also sets the sampling-rate
        ' text box, 48000 for all types except the binaural pair.
        Select Case lNew
            Case EnumTypes.tMasking
                frmSettings.txtSamplingRate.Text = "48000"

                'variables
                With gvarExp(0)
                    ' gvarExp entries are the experiment variables. szDefault holds
                    ' semicolon-separated value lists, and dMin/dMax apply when vfMin/vfMax are
                    ' set.
                    .szName = "C-value"
                    .szDescription = "Sets the C-values."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-1;-0.75;-0.5;-0.25;0;0.25;0.5;0.75;1"
                    .dMax = 2
                    .dMin = -1
                End With

                With gvarExp(1)
                    .szName = "Target Level"
                    ' The description refers to random use of these thirteen levels; OnSet's
                    ' result list names the TargetLevel column for the random entry.
                    .szDescription = "Sets the target level. One of these values is used randomly when creating an item list."
                    .Flags = VariableFlags.vfNumeric
                    .szDefault = "-20;-24;-28;-32;-36;-40;-44;-48;-52;-56;-60;-64;-68"
                    .szUnit = "dB FS"
                End With

                With gvarExp(2)
                    .szName = "Signal tone frequency"
                    .szDescription = "Sets the signal tone frequency."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "4000"
                    .dMax = 20000
                    .dMin = 0
                    .szUnit = "Hz"
                End With

                With gvarExp(3)
                    .szName = "Masker fundamental frequency"
                    .szDescription = "Sets the masker fundamental frequency."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "100"
                    .dMax = 10000
                    ' Inside the tMasking branch lNew is tMasking, so this test takes the Else
                    ' path and dMin becomes 0.
                    If lNew = EnumTypes.tModulPhase Then
                        .dMin = 1
                    Else
                        .dMin = 0
                    End If
                    .szUnit = "Hz"
                End With

                With gvarExp(4)
                    .szName = "Masker minimum frequency component"
                    .szDescription = "Sets the masker minimum frequency component."
                    ' Variables 4 and 5 carry vfLinkedMin and vfLinkedMax respectively, with
                    ' default component numbers 34 and 46.
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfLinkedMin Or VariableFlags.vfNotForOptimize
                    .szDefault = "34"
                    .dMin = 1
                End With

                With gvarExp(5)
                    .szName = "Masker maximum frequency component"
                    .szDescription = "Sets the masker maximum frequency component."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfLinkedMax Or VariableFlags.vfNotForOptimize
                    .szDefault = "46"
                    .dMin = 2
                End With

                ' Variable 6 is disabled for masking, leaving 0 to 5 and 7 to 9 as the active
                ' variables once the loop below disables 10 to 21.
                With gvarExp(6)
                    .szName = "not used"
                    .Flags = VariableFlags.vfDisabled
                    .szUnit = ""
                End With

                With gvarExp(7)
                    .szName = "Masker level"
                    .szDescription = "Sets the masker level."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-40"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                With gvarExp(8)
                    .szName = "Signal duration"
                    .szDescription = "Sets the signal tone duration."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "30"
                    .dMax = 10000
                    .dMin = 0
                    .szUnit = "ms"
                End With

                With gvarExp(9)
                    .szName = "Masker duration"
                    .szDescription = "Sets the signal tone duration."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "40"
                    .dMax = 10000
                    .dMin = 0
                    .szUnit = "ms"
                End With

                ' The loop sets only name, flags and unit; the descriptions and defaults of 10 to
                ' 21 keep their earlier values.
                For i = 10 To 21
                    With gvarExp(i)
                        .szName = "not used"
                        .Flags = VariableFlags.vfDisabled
                        .szUnit = ""
                    End With
                Next i

                'constants
                With gconstExp(0)
                    ' gconstExp entries are the constants. They use varDefault instead of
                    ' szDefault, and OnSet reads their varValue.
                    .szName = "Target Frequency"
                    .szDescription = "Sets the target frequency."
                    .szUnit = "Hz"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin
                    .dMin = 0
                    .varDefault = 4000
                End With

                ' Masking disables constants 1, 2 and 5 to 9 but leaves their names and values as
                ' before; OnSet's masking branch does not check them.
                With gconstExp(1)
                    .Flags = VariableFlags.vfDisabled
                End With

                With gconstExp(2)
                    .Flags = VariableFlags.vfDisabled
                End With

                With gconstExp(3)
                    .szName = "Ramp duration"
                    .szDescription = "Sets the onset and offset ramp duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 200
                    .dMin = 1
                    .varDefault = 5
                End With

                With gconstExp(4)
                    .szName = "Ear"
                    ' The ear code range 0..2 is enforced through dMin/dMax with vfMin/vfMax.
                    .szDescription = "Sets the ear(s) (0: left, 1: right, 2: both ears)."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 2
                    .dMin = 0
                    .varDefault = 0
                    .szUnit = ""
                End With

                With gconstExp(5)
                    .Flags = VariableFlags.vfDisabled
                End With

                With gconstExp(6)
                    .Flags = VariableFlags.vfDisabled
                End With

                With gconstExp(7)
                    .Flags = VariableFlags.vfDisabled
                End With

                With gconstExp(8)
                    .Flags = VariableFlags.vfDisabled
                End With

                With gconstExp(9)
                    .Flags = VariableFlags.vfDisabled
                End With

                ' Only the flags of constant 10 are set; its name and range stay as the previous
                ' type left them.
                With gconstExp(10)
                    .Flags = VariableFlags.vfNumeric
                End With

            Case EnumTypes.tSPHC

                ' SPHC uses almost the whole variable table: 0 to 7 and 11 to 21 are defined and 8
                ' to 10 are disabled.
                frmSettings.txtSamplingRate.Text = "48000"

                'variables
                With gvarExp(0)
                    .szName = "Simultaneous Masker C-value"
                    .szDescription = "Sets the simultaneous masker C-values."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    ' Two values each for C-value and masker duration give the C-value × duration
                    ' combinations that follow from the listed defaults.
                    .szDefault = "-1;0.25"
                    .dMax = 2
                    .dMin = -1
                End With

                With gvarExp(1)
                    .szName = "Simultaneous Masker Duration"
                    .szDescription = "Sets the simultaneous masker duration."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "40;320"
                    .dMax = 3000
                    .dMin = 0
                    .szUnit = "ms"
                End With

                With gvarExp(2)
                    .szName = "Signal Tone Frequency"
                    .szDescription = "Sets the signal tone frequency."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "4000"
                    .dMax = 20000
                    .dMin = 0
                    .szUnit = "Hz"
                End With

                With gvarExp(3)
                    .szName = "Simultaneous Masker fundamental frequency (F0)"
                    .szDescription = "Sets the simultaneous masker fundamental frequency."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "100"
                    .dMax = 10000
                    .dMin = 0
                    .szUnit = "Hz"
                End With

                With gvarExp(4)
                    .szName = "Simultaneous Masker Minimum Frequency Component (N1)"
                    .szDescription = "Sets the simultaneous masker minimum frequency component."
                    .Flags = VariableFlags.vfNumeric
                    .szDefault = "16"
                    .szUnit = ""
                End With

                With gvarExp(5)
                    .szName = "Simultaneous Masker Maximum Frequency Component (N2)"
                    .szDescription = "Sets the simultaneous masker maximum frequency component (N2))."
                    .Flags = VariableFlags.vfNumeric
                    .szDefault = "64"
                    .szUnit = ""
                End With

                With gvarExp(6)
                    .szName = "Signal Start Level"
                    .szDescription = "Sets the signal start level."
                    .Flags = VariableFlags.vfNumeric
                    .szDefault = "-9"
                    .szUnit = "dB FS"
                End With

                With gvarExp(7)
                    .szName = "SimultaneousMasker level"
                    .szDescription = "Sets the simultaneous masker level."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-29"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                ' Only Flags are changed for 8 to 10, so their names from a previous type remain.
                gvarExp(8).Flags = VariableFlags.vfDisabled

                gvarExp(9).Flags = VariableFlags.vfDisabled

                gvarExp(10).Flags = VariableFlags.vfDisabled

                With gvarExp(11)
                    .szName = "Signal Onset Delay"
                    .szDescription = "Sets the signal onset delay."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    ' Range 0..3000 ms, matching the Signal Onset Delay column bounds in OnSet.
                    .szDefault = "5;285"
                    .dMin = 0
                    .dMax = 3000
                    .szUnit = "ms"
                End With

                With gvarExp(12)
                    .szName = "Cursor Tone Duration"
                    .szDescription = "Sets the cursor tone duration."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "280;400"
                    .dMin = 0
                    .dMax = 3000
                    .szUnit = "ms"
                End With

                With gvarExp(13)
                    .szName = "Cursor Onset Delay"
                    .szDescription = "Sets the cursor onset delay."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    ' Negative defaults place the cursor before the reference onset; the -3000
                    ' lower bound matches the Cursor Onset Delay column.
                    .szDefault = "-400;-280;40"
                    .dMin = -3000
                    .dMax = 3000
                    .szUnit = "ms"
                End With

                With gvarExp(14)
                    .szName = "Cursor Tone Frequency"
                    .szDescription = "Sets the cursor tone frequency."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    ' The defaults include 0 Hz alongside 4000 Hz, and the range starts at 0.
                    .szDefault = "0;4000"
                    .dMax = 20000
                    .dMin = 0
                    .szUnit = "Hz"
                End With

                With gvarExp(15)
                    .szName = "Cursor Tone Level"
                    .szDescription = "Sets the cursor tone level."
                    .Flags = VariableFlags.vfNumeric
                    .szDefault = "-12.2"
                    .szUnit = "dB FS"
                End With

                With gvarExp(16)
                    .szName = "Cursor SPHC C-value"
                    .szDescription = "Sets the cursor SPHC C-value."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "0"
                    .dMax = 2
                    .dMin = -1
                    .szUnit = ""
                End With

                With gvarExp(17)
                    .szName = "Cursor SPHC F0"
                    .szDescription = "Sets the cursor SPHC F0."
                    .Flags = VariableFlags.vfNumeric
                    ' As with the tone frequency, the default list includes 0 alongside 100 Hz.
                    .szDefault = "0;100"
                    .szUnit = "Hz"
                End With

                With gvarExp(18)
                    .szName = "Cursor SPHC N1"
                    .szDescription = "Sets the cursor SPHC N1."
                    .Flags = VariableFlags.vfNumeric
                    .szDefault = "16"
                End With

                With gvarExp(19)
                    .szName = "Cursor SPHC N2"
                    .szDescription = "Sets the cursor SPHC N1."
                    .Flags = VariableFlags.vfNumeric
                    .szDefault = "64"
                End With

                With gvarExp(20)
                    .szName = "Cursor SPHC Level"
                    .szDescription = "Sets the cursor SPHC level."
                    .Flags = VariableFlags.vfNumeric
                    .szDefault = "-29"
                    .szUnit = "dB FS"
                End With

                With gvarExp(21)
                    .szName = "Cursor SPHC Duration"
                    .szDescription = "Sets the cursor SPHC duration."
                    .Flags = VariableFlags.vfNumeric
                    .szDefault = "280"
                    .szUnit = "ms"
                End With

                'constants

                With gconstExp(0)
                    ' Constants 0 to 2 define the cursor, masker and signal durations with
                    ' 0..10000 ms ranges.
                    .szName = "Cursor duration"
                    .szDescription = "Sets the cursor tone duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10000
                    .dMin = 0
                    .varDefault = 400
                End With

                With gconstExp(1)
                    .szName = "Masker duration"
                    .szDescription = "Sets the masker duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10000
                    .dMin = 0
                    .varDefault = 40
                End With

                With gconstExp(2)
                    .szName = "Signal duration"
                    .szDescription = "Sets the signal tone duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10000
                    .dMin = 0
                    .varDefault = 30
                End With

                With gconstExp(3)
                    .szName = "Ramp duration"
                    .szDescription = "Sets the onset and offset ramp duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 200
                    .dMin = 1
                    .varDefault = 5
                End With

                With gconstExp(4)
                    .szName = "Ear"
                    .szDescription = "Sets the ear(s) (0: left, 1: right, 2: both ears)."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 2
                    .dMin = 0
                    .varDefault = 0
                    .szUnit = ""
                End With

                ' The gap constant carries only vfNumeric, so no range is enforced on it.
                With gconstExp(5)
                    .szName = "Cursor-Masker Gap"
                    .szDescription = "Sets a gap interval between a pre-cursor and masker in ms."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric
                    .varDefault = 0
                End With

                ' Constant 6 is disabled for SPHC; OnSet's SPHC checks read only constants 1, 2
                ' and 7 to 9.
                With gconstExp(6)
                    .Flags = VariableFlags.vfDisabled
                End With

                With gconstExp(7)
                    ' Turnarounds range from 2 to 10 with a default of 8. OnSet warns if the
                    ' step-size list below has fewer entries than this value.
                    .szName = "Turarounds"
                    .szDescription = "Sets the number of turnarounds."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10
                    .dMin = 2
                    .varDefault = 8
                End With

                ' The default of 4 keeps this value at or below the default Turnarounds of 8, so
                ' OnSet's "must not be larger" check passes with the defaults.
                With gconstExp(8)
                    .szName = "Turarounds for calculation"
                    .szDescription = "Sets the number of last turnarounds to calculate the mean."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10
                    .dMin = 2
                    .varDefault = 4
                End With

                ' vfString lets the comma-separated list be entered as text. Its eight default
                ' entries match the default of 8 turnarounds, so the count check in OnSet passes
                ' unchanged.
                With gconstExp(9)
                    .szName = "Level step sizes"
                    .szDescription = "Sets the level step sizes for every turnaround during the adaptive procedure. Separate values with commas!"
                    .Flags = VariableFlags.vfString
                    .varDefault = "4,4,4,4,2,2,2,2"
                End With

                ' Only the flags of constant 10 are set here, as in the masking branch.
                With gconstExp(10)
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMax
                End With

            ' Lyzenga defines variables 0 to 7, disabling 5, and then disables 10 to 21.
            Case EnumTypes.tLyzenga
                frmSettings.txtSamplingRate.Text = "48000"
                'variables
                With gvarExp(0)
                    ' Variable 0 is a 0..1 factor; it corresponds to the LUbwFac column in OnSet.
                    .szName = "Lower and upper bandwidth factor"
                    .szDescription = "Sets the lower and upper bandwidth factor."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "0.4"
                    .dMax = 1
                    .dMin = 0
                End With

                With gvarExp(1)
                    .szName = "Precursor frequency"
                    .szDescription = "Sets the precursor tone frequency." & vbCrLf & "0 -> no precursor"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "0;800;4000"
                    .dMax = 20000
                    .dMin = 0
                    .szUnit = "Hz"
                End With

                With gvarExp(2)
                    .szName = "Signal tone frequency"
                    .szDescription = "Sets the signal tone frequency."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "4000"
                    .dMax = 20000
                    .dMin = 0
                    .szUnit = "Hz"
                End With

                With gvarExp(3)
                    .szName = "Factor lower notched noise frequency width"
                    .szDescription = "Sets the factor of lower notched noise frequency width."
                    ' The notch-width factors add vfNoConstEdit to the usual 0..1 numeric bounds.
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfNoConstEdit
                    .szDefault = "0;0.2;0.4"
                    .dMax = 1
                    .dMin = 0
                End With

                With gvarExp(4)
                    .szName = "Factor upper notched noise frequency width"
                    .szDescription = "Sets the factor of upper notched noise frequency width."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfNoConstEdit
                    .szDefault = "0;0.2;0.4"
                    .dMax = 1
                    .dMin = 0
                End With

                ' Variables 8 and 9 are not assigned in this branch, so they keep the settings of
                ' the previously selected type.
                gvarExp(5).Flags = VariableFlags.vfDisabled

                With gvarExp(6)
                    .szName = "Precursor level"
                    .szDescription = "Sets the precursor level."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-40"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                With gvarExp(7)
                    .szName = "Masker level"
                    .szDescription = "Sets the masker level."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-40"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                ' The same loop as in the other branches, leaving descriptions and defaults of 10
                ' to 21 untouched.
                For i = 10 To 21
                    With gvarExp(i)
                        .szName = "not used"
                        .Flags = VariableFlags.vfDisabled
                        .szUnit = ""
                    End With
                Next i

                'constants
                With gconstExp(0)
                    ' Constants 0 to 9 follow the same names, ranges and defaults as in the
                    ' harmonic-masker branch below; constant 10 differs, being disabled here.
                    .szName = "Precursor duration"
                    .szDescription = "Sets the precursor tone duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10000
                    .dMin = 0
                    .varDefault = 400
                End With

                With gconstExp(1)
                    .szName = "Masker duration"
                    .szDescription = "Sets the masker duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10000
                    .dMin = 0
                    .varDefault = 40
                End With

                With gconstExp(2)
                    .szName = "Signal duration"
                    .szDescription = "Sets the signal tone duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10000
                    .dMin = 0
                    .varDefault = 30
                End With

                With gconstExp(3)
                    .szName = "Ramp duration"
                    .szDescription = "Sets the onset and offset ramp duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 200
                    .dMin = 1
                    .varDefault = 5
                End With

                With gconstExp(4)
                    .szName = "Ear"
                    .szDescription = "Sets the ear(s) (0: left, 1: right, 2: both ears)."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 2
                    .dMin = 0
                    .varDefault = 0
                    .szUnit = ""
                End With

                ' The onset difference defaults to 400 ms, the same as the default precursor
                ' duration of constant 0.
                With gconstExp(5)
                    .szName = "Precursor mask onset difference"
                    .szDescription = "Sets the onset time difference between precursor and masker."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 5000
                    .dMin = 0
                    .varDefault = 400
                End With

                ' The starting level is limited to -200..0 dB FS with a default of -20.
                With gconstExp(6)
                    .szName = "Starting signal level"
                    .szDescription = "Sets the starting signal level."
                    .szUnit = "dB FS"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 0
                    .dMin = -200
                    .varDefault = -20
                End With

                ' Turnarounds, turnarounds for calculation and step sizes use the same defaults as
                ' SPHC, so OnSet's count and order checks hold with the defaults.
                With gconstExp(7)
                    .szName = "Turarounds"
                    .szDescription = "Sets the number of turnarounds."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10
                    .dMin = 2
                    .varDefault = 8
                End With

                With gconstExp(8)
                    .szName = "Turarounds for calculation"
                    .szDescription = "Sets the number of last turnarounds to calculate the mean."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10
                    .dMin = 2
                    .varDefault = 4
                End With

                With gconstExp(9)
                    .szName = "Level step sizes"
                    .szDescription = "Sets the level step sizes for every turnaround during the adaptive procedure. Separate values with commas!"
                    .Flags = VariableFlags.vfString
                    .varDefault = "4,4,4,4,2,2,2,2"
                End With

                ' Unlike the masking, SPHC and harmonic-masker branches, Lyzenga disables constant
                ' 10.
                With gconstExp(10)
                    .Flags = VariableFlags.vfDisabled
                End With

            ' One branch serves three types; lNew is tested inside to make the tHarmo-specific
            ' changes after the common setup.
            Case EnumTypes.tModulPhase, EnumTypes.tBasilarMembrane, EnumTypes.tHarmo
                frmSettings.txtSamplingRate.Text = "48000"

                'variables
                With gvarExp(0)
                    .szName = "C-value"
                    .szDescription = "Sets the C-values."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-1;-0.75;-0.5;-0.25;0;0.25;0.5;0.75;1"
                    .dMax = 2
                    .dMin = -1
                End With

                With gvarExp(1)
                    .szName = "Precursor frequency"
                    .szDescription = "Sets the precursor tone frequency." & vbCrLf & "0 -> no precursor"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "0;800;4000"
                    .dMax = 20000
                    .dMin = 0
                    .szUnit = "Hz"
                End With

                With gvarExp(2)
                    .szName = "Signal tone frequency"
                    .szDescription = "Sets the signal tone frequency."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "4000"
                    .dMax = 20000
                    .dMin = 0
                    .szUnit = "Hz"
                End With

                With gvarExp(3)
                    .szName = "Masker fundamental frequency"
                    .szDescription = "Sets the masker fundamental frequency."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "100"
                    .dMax = 10000
                    ' Here lNew can be tModulPhase, so masker F0 gets a 1 Hz minimum for that type
                    ' and 0 Hz for the other two, matching the Mask F0 column bounds in OnSet.
                    If lNew = EnumTypes.tModulPhase Then
                        .dMin = 1
                    Else
                        .dMin = 0
                    End If
                    .szUnit = "Hz"
                End With

                With gvarExp(4)
                    .szName = "Masker minimum frequency component"
                    .szDescription = "Sets the masker minimum frequency component."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfLinkedMin Or VariableFlags.vfNotForOptimize
                    .szDefault = "34"
                    .dMin = 1
                End With

                With gvarExp(5)
                    .szName = "Masker maximum frequency component"
                    .szDescription = "Sets the masker maximum frequency component."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfLinkedMax Or VariableFlags.vfNotForOptimize
                    .szDefault = "46"
                    .dMin = 2
                End With

                With gvarExp(6)
                    .szName = "Precursor level"
                    .szDescription = "Sets the precursor level."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-40"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                With gvarExp(7)
                    .szName = "Masker level"
                    .szDescription = "Sets the masker level."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-40"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                ' The disabling loop must run before the tHarmo block below, which re-enables 10
                ' to 12; reversing the order would leave them disabled.
                For i = 10 To 21
                    With gvarExp(i)
                        .szName = "not used"
                        .Flags = VariableFlags.vfDisabled
                        .szUnit = ""
                    End With
                Next i

                ' tHarmo has no precursor, so precursor frequency (1) and level (6) are disabled,
                ' and 10 to 12 become signal duration, signal onset delay and mask duration.
                If lNew = EnumTypes.tHarmo Then
                    gvarExp(1).Flags = VariableFlags.vfDisabled
                    gvarExp(6).Flags = VariableFlags.vfDisabled

                    ' Signal and mask durations get a 0 minimum; the onset delay is numeric with
                    ' no bounds.
                    gvarExp(10).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin
                    gvarExp(10).szName = "Signal Duration"
                    gvarExp(10).szUnit = "ms"
                    gvarExp(10).szDefault = "30"
                    gvarExp(10).dMin = 0
                    gvarExp(11).Flags = VariableFlags.vfNumeric
                    gvarExp(11).szName = "Signal Onset Delay"
                    gvarExp(11).szUnit = "ms"
                    gvarExp(11).szDefault = "5"
                    gvarExp(12).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin
                    gvarExp(12).szName = "Mask Duration"
                    gvarExp(12).szUnit = "ms"
                    gvarExp(12).szDefault = "40"
                    gvarExp(12).dMin = 0
                Else
                    ' For the other two types the precursor variables are re-enabled with their
                    ' normal flags, and 10 to 12 are disabled again after a possible earlier
                    ' tHarmo setup.
                    gvarExp(1).Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    gvarExp(6).Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax

                    gvarExp(10).Flags = VariableFlags.vfDisabled
                    gvarExp(11).Flags = VariableFlags.vfDisabled
                    gvarExp(12).Flags = VariableFlags.vfDisabled
                End If

                ' For tHarmo the duration constants 0 to 2 are disabled and their varValue is set
                ' to 0, so OnSet's comparison of constant 1 against constant 2 sees 0 < 0 and
                ' stays silent.
                If lNew = EnumTypes.tHarmo Then
                    With gconstExp(0)
                        .Flags = VariableFlags.vfDisabled
                        .varValue = 0
                    End With

                    With gconstExp(1)
                        .Flags = VariableFlags.vfDisabled
                        .varValue = 0
                    End With

                    With gconstExp(2)
                        .Flags = VariableFlags.vfDisabled
                        .varValue = 0
                    End With

                Else

                    'constants
                    With gconstExp(0)
                        ' The non-Harmo types get precursor, masker and signal durations of 400,
                        ' 40 and 30 ms as defaults, each within 0..10000.
                        .szName = "Precursor duration"
                        .szDescription = "Sets the precursor tone duration."
                        .szUnit = "ms"
                        .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                        .dMax = 10000
                        .dMin = 0
                        .varDefault = 400
                    End With

                    With gconstExp(1)
                        .szName = "Masker duration"
                        .szDescription = "Sets the masker duration."
                        .szUnit = "ms"
                        .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                        .dMax = 10000
                        .dMin = 0
                        .varDefault = 40
                    End With

                    With gconstExp(2)
                        .szName = "Signal duration"
                        .szDescription = "Sets the signal tone duration."
                        .szUnit = "ms"
                        .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                        .dMax = 10000
                        .dMin = 0
                        .varDefault = 30
                    End With
                End If

                ' Constants 3 to 9 are shared by all three types, including tHarmo.
                With gconstExp(3)
                    .szName = "Ramp duration"
                    .szDescription = "Sets the onset and offset ramp duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 200
                    .dMin = 1
                    .varDefault = 5
                End With

                With gconstExp(4)
                    .szName = "Ear"
                    .szDescription = "Sets the ear(s) (0: left, 1: right, 2: both ears)."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 2
                    .dMin = 0
                    .varDefault = 0
                    .szUnit = ""
                End With

                ' Defaults to 400 ms, equal to the default precursor duration.
                With gconstExp(5)
                    .szName = "Precursor mask onset difference"
                    .szDescription = "Sets the onset time difference between precursor and masker."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 5000
                    .dMin = 0
                    .varDefault = 400
                End With

                With gconstExp(6)
                    .szName = "Starting signal level"
                    .szDescription = "Sets the starting signal level."
                    .szUnit = "dB FS"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 0
                    .dMin = -200
                    .varDefault = -20
                End With

                ' Turnaround settings and step sizes match SPHC and Lyzenga, so OnSet's checks for
                ' this branch pass with the defaults.
                With gconstExp(7)
                    .szName = "Turarounds"
                    .szDescription = "Sets the number of turnarounds."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10
                    .dMin = 2
                    .varDefault = 8
                End With

                With gconstExp(8)
                    .szName = "Turarounds for calculation"
                    .szDescription = "Sets the number of last turnarounds to calculate the mean."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10
                    .dMin = 2
                    .varDefault = 4
                End With

                ' The comma-separated list is split in OnSet after semicolons and spaces are
                ' normalised; its entry count must reach the Turnarounds value.
                With gconstExp(9)
                    .szName = "Level step sizes"
                    .szDescription = "Sets the level step sizes for every turnaround during the adaptive procedure. Separate values with commas!"
                    .Flags = VariableFlags.vfString
                    .varDefault = "4,4,4,4,2,2,2,2"
                End With

                With gconstExp(10)
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMax
                End With

            ' The binaural types set a higher sampling rate and also fill the inter-stimulus break
            ' field, which the other branches leave alone.
            Case EnumTypes.tIntenaurDisc, EnumTypes.tBinauralMasking
                frmSettings.txtSamplingRate.Text = "96000"
                ' The break is set as text, 500; no other branch here changes it.
                frmSettings.txtInterStimBreak.Text = "500"
                'variables
                With gvarExp(0)
                    .szName = "C-value"
                    .szDescription = "Sets the C-values."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-1;-0.75;-0.5;-0.25;0;0.25;0.5;0.75;1"
                    .dMax = 2
                    .dMin = -1
                End With

                With gvarExp(1)
                    .szName = "Precursor frequency"
                    .szDescription = "Sets the precursor tone frequency." & vbCrLf & "0 -> no precursor"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "0;800;4000"
                    .dMax = 20000
                    .dMin = 0
                    .szUnit = "Hz"
                End With

                With gvarExp(2)
                    .szName = "Harmonics fundamental frequency"
                    .szDescription = "Sets the harmonics fundamental frequency."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "100"
                    .dMax = 10000
                    .dMin = 1
                    .szUnit = "Hz"
                End With

                With gvarExp(3)
                    .szName = "Harmonics minimum frequency component"
                    .szDescription = "Sets the harmonics minimum frequency component. Must be smaller than harmonics maximum frequency component."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin
                    .szDefault = "34"
                    .dMin = 1
                    .szUnit = "Hz"
                End With

                With gvarExp(4)
                    .szName = "Harmonics maximum frequency component"
                    .szDescription = "Sets the harmonics maximum frequency component. Must be larger than harmonics minimum frequency component."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin
                    .szDefault = "46"
                    .dMin = 2
                    .szUnit = "Hz"
                End With

                ' The left and right precursor levels default to value pairs 1 dB apart (-59/-60
                ' and -29/-30).
                With gvarExp(5)
                    .szName = "Precursor level left"
                    .szDescription = "Sets the precursor level for the left ear."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "-59;-29"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                With gvarExp(6)
                    .szName = "Precursor level right"
                    .szDescription = "Sets the precursor level for the right ear."
                    ' The right precursor level and both harmonics levels carry vfLinkedMin and
                    ' vfNotForOptimize; the left precursor level does not.
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfLinkedMin Or VariableFlags.vfNotForOptimize
                    .szDefault = "-60;-30"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                With gvarExp(7)
                    .szName = "Harmonics level left"
                    .szDescription = "Sets the precursor level for the left ear."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfLinkedMin Or VariableFlags.vfNotForOptimize
                    .szDefault = "-68;-38"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                With gvarExp(8)
                    .szName = "Harmonics level right"
                    .szDescription = "Sets the harmonics level for the right ear."
                    ' The flag combination is built in a local first and then assigned; the effect
                    ' equals assigning the expression directly.
                    Dim lQQ As Integer = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax Or VariableFlags.vfLinkedMin Or VariableFlags.vfNotForOptimize
                    .Flags = lQQ
                    .szDefault = "-68;-38"
                    .dMax = 0
                    .dMin = -200
                    .szUnit = "dB FS"
                End With

                ' The ITD range of 1..10000 us matches the ITD column bounds built in OnSet.
                With gvarExp(9)
                    .szName = "ITD"
                    .szDescription = "Sets the interaural time difference."
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .szDefault = "500"
                    .dMax = 10000
                    .dMin = 1
                    .szUnit = "us"
                End With

                ' Variables 0 to 9 are all used by the binaural types; only 10 to 21 are disabled.
                For i = 10 To 21
                    With gvarExp(i)
                        .szName = "not used"
                        .Flags = VariableFlags.vfDisabled
                        .szUnit = ""
                    End With
                Next i

                ' Constant 0 is the precursor duration; OnSet requires the precursor ramp
                ' (constant 4) to stay below half of it.
                With gconstExp(0)
                    .szName = "Precursor duration"
                    .szDescription = "Sets the precursor tone duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10000
                    .dMin = 0
                    .varDefault = 400
                End With

                With gconstExp(1)
                    .szName = "Target & reference harmonics duration"
                    .szDescription = "Sets the target harmonics duration."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfNoVariableEdit Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 10000
                    .dMin = 0
                    .varDefault = 40
                End With

                ' The trail duration is in microseconds, unlike the millisecond durations around
                ' it, and has only a lower bound of 0.
                With gconstExp(2)
                    .szName = "Trail duration"
                    .szDescription = "Sets the trail duration."
                    .szUnit = "us"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin
                    .dMin = 0
                    .varDefault = 5000
                End With

                ' OnSet enforces the half-duration rule stated in the description against constant
                ' 1 and rounds the value to two decimals.
                With gconstExp(3)
                    .szName = "Ramp duration harmonics"
                    .szDescription = "Sets the onset and offset ramp duration for harmonics. Must be smaller than [target duration] / 2."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 1000
                    .dMin = 1
                    .varDefault = 5
                End With

                ' OnSet checks this ramp against constant 0 / 2 after rounding it to two decimals,
                ' and stores the rounded value back.
                With gconstExp(4)
                    .szName = "Ramp duration precursor"
                    .szDescription = "Sets the onset and offset ramp duration for the precursor. Must be smaller than [precursor duration] / 2."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 1000
                    .dMin = 1
                    .varDefault = 5
                End With

                ' OnSet rounds this value to three decimals on every apply.
                With gconstExp(5)
                    .szName = "Precursor harmonic onset difference"
                    .szDescription = "Sets the onset time difference between precursor and masker."
                    .szUnit = "ms"
                    .Flags = VariableFlags.vfNumeric Or VariableFlags.vfMin Or VariableFlags.vfMax
                    .dMax = 5000
                    .dMin = 0
                    .varDefault = 400
                End With

                ' No Flags are set for constants 6 to 9 in this branch; OnSet assigns them when it
                ' builds the columns for the binaural type.
                With gconstExp(6)
                    .szName = "1-up, "
                    .szDescription = "Decrease ITD after ... succesive right responses. [Adaptive procedures]"
                    .szUnit = "-down method"
                    .dMin = 1
                    .varDefault = "3"
                End With

                ' For binaural masking, OnSet requires this value to be non-empty and at least as
                ' large as constant 8.
                With gconstExp(7)
                    .szName = "Turnarounds"
                    .szDescription = "Sets the number of turnarounds for every item. [Adaptive procedures]"
                    .dMin = 1
                    .varDefault = "8"
                End With

                ' The default of 6 keeps this at or below the default Turnarounds of 8.
                With gconstExp(8)
                    .szName = "Turnarounds for Calculation"
                    .szDescription = "Sets the number of last turnarounds for calculation. It is recommended to use even numbers. [Adaptive procedures]"
                    .varDefault = "6"
                    .dMin = 1
                End With

                ' OnSet only counts these factors against Turnarounds; the "greater than 1" rule
                ' in the description is not checked there. The eight defaults match the 8 default
                ' turnarounds.
                With gconstExp(9)
                    .szName = "Factor(s) to increase/decrease ITD [adaptive procedure]"
                    .szDescription = "Initial step size is increased/decreased with Factor at every turnaround; enter values comma-separated, one value before every turnaround, every value must be greater than 1! [ITD, adaptive procedures only]"
                    .varDefault = "4,4,2,2,1.5,1.5,1.2,1.2"
                End With

                ' Constant 10 is disabled for both binaural types.
                With gconstExp(10)
                    .Flags = VariableFlags.vfDisabled
                End With

        End Select
    End Sub

End Module
