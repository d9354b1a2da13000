''' <summary>
''' Turns one row of the item list into four stimulus files and reads experiment items back from
''' MATLAB. The four files are reference and target, each for the left and right ear.
''' CreateStimSequence validates the row for the current experiment type, derives reference and
''' target F0 and draws one roved amplitude. For each file it then gets a name from
''' CreateStimFileName and calls CreateStimulus only when STIM.CheckStimulationFile returns False.
''' CreateStimulus fills the shared gstLeft or gstRight record, opens a stimulus in STIM, has MATLAB
''' synthesise it through AmbiQ_Stim, then assembles and closes it. GetMATLABItem,
''' CreateStimSequence and CreateStimulus return an empty string on success and a message on
''' failure.
''' </summary>
Module Create

    ''' <summary>
    ''' Asks MATLAB's AmbiQ_GetItem for item lX of profile lProfile, passing lX + 1 because MATLAB
    ''' indexes from 1. It copies the returned 1-by-6 row into the ByRef outputs. For "AAT" only
    ''' lF0Ref, lF0Diff, lUCF and lNmin are written, so lHarmonics and lOrder keep whatever the
    ''' caller passed in.
    ''' </summary>
    Public Function GetMATLABItem(ByVal lX As Integer, ByVal lProfile As String, ByRef lF0Ref As Double, ByRef lF0Diff As Double, ByRef lUCF As Double, ByRef lNmin As String, ByRef lHarmonics As String, Optional ByRef lOrder As Integer = 0) As String
        Dim nRows As Integer, nCols As Integer, szTemp As String = ""
        Dim mtrxCurrentIterationValues(0, 5) As Double

        'Return whole line
        szTemp = STIM.Matlab("lItem = AmbiQ_GetItem(" & TStr(lX + 1) & ",'" & lProfile & "');")
        If Len(szTemp) > 0 Then GoTo EndSub

        'Check size
        szTemp = STIM.MatlabGetMatrixSize("lItem", nRows, nCols)
        If Len(szTemp) > 0 Then GoTo EndSub
        ' The unpacking below reads columns 0 to 5 of a single row, so any other shape is rejected
        ' before MatlabGetRealMatrix2 fills the fixed (0, 5) array.
        If nRows <> 1 Or nCols <> 6 Then szTemp = "Wrong formatting of item returned by MATLAB."
        If Len(szTemp) > 0 Then GoTo EndSub

        'real return value
        szTemp = STIM.MatlabGetRealMatrix2("lItem", mtrxCurrentIterationValues)
        If Len(szTemp) > 0 Then GoTo EndSub

        ' AAT rows hold reference F0, F0 difference and the two Nmin values in columns 0 to 3. The
        ' pair is joined with a space, e.g. 5 and 12 become "5 12", matching the "Nmin [-]" format
        ' that CreateStimSequence later splits.
        Select Case lProfile
            Case "AAT"
                lF0Ref = mtrxCurrentIterationValues(0, 0)
                lF0Diff = mtrxCurrentIterationValues(0, 1)
                lUCF = 0
                lNmin = TStr(CInt(mtrxCurrentIterationValues(0, 2))) & " " & TStr(CInt(mtrxCurrentIterationValues(0, 3)))
            ' The PPPT rows interleave the values: columns 1 and 3 are the reference and target
            ' Nmin, and columns 2 and 4 are the matching numbers of harmonics. Column 0 is the UCF
            ' and column 5 the order.
            Case "PPPT_L", "PPPT_M", "PPPT_S"
                lF0Ref = 0
                lF0Diff = 0
                lUCF = mtrxCurrentIterationValues(0, 0)
                lNmin = TStr(CInt(mtrxCurrentIterationValues(0, 1))) & " " & TStr(CInt(mtrxCurrentIterationValues(0, 3)))
                lHarmonics = TStr(CInt(mtrxCurrentIterationValues(0, 2))) & " " & TStr(CInt(mtrxCurrentIterationValues(0, 4)))
                lOrder = mtrxCurrentIterationValues(0, 5)
            Case Else
                szTemp = "No routine implemented for selected Experiment Type!"
                GoTo EndSub
        End Select

        ' The MATLAB variable is cleared only on this success path; every earlier GoTo EndSub
        ' jumps past it.
        szTemp = STIM.Matlab("clear lItem")
        If Len(szTemp) > 0 Then GoTo EndSub

EndSub:
        GetMATLABItem = szTemp
    End Function

    ''' <summary>
    ''' Validates row lRow of FWintern.ItemList for INISettings.glExpType and builds the parameter
    ''' arrays. It returns the four stimulus file names through the ByRef arguments. Every missing
    ''' field of a type is collected into one message before anything is parsed.
    ''' </summary>
    Function CreateStimSequence(ByVal lRow As Integer, ByRef szLRef As String, ByRef szRRef As String, _
            ByRef szLTar As String, ByRef szRTar As String) As String

        Dim szMsg As String = "", oRand As Random

        Dim lF0R As Double, lF0T, lUCF As Double
        Dim lHarmStandard() As String
        Dim lHarmTarget() As String, lNmin() As String
        Dim lOrder As Integer, lPhaseEffect As String = ""
        Dim lAmpR As Double

        Randomize()
        oRand = New System.Random()

        ' Types 0 and 2 need F0 and F0 difference, type 1 needs UCF, Nmin and harmonic counts; all
        ' three need Phase and Order. Whichever of lNmin, lHarmStandard and lHarmTarget a type
        ' does not use is set to Nothing.
        With FWintern.ItemList
            Select Case INISettings.glExpType
                Case 0
                    ' Reference F
                    If .Item(lRow, "Reference F0 [Hz]") = "" Then
                        szMsg = szMsg + "No Reference F0 specified." & vbNewLine
                    End If
                    ' F0 Difference
                    If .Item(lRow, "F0 Difference [%]") = "" Then
                        szMsg = szMsg + "No F0 difference specified." & vbNewLine
                    End If
                    ' Nmin separate by space
                    If .Item(lRow, "Nmin [-]") = "" Then
                        szMsg = szMsg + "No Nmin specified." & vbNewLine
                    End If
                    ' Phase Effect String
                    If .Item(lRow, "Phase [Cos;Alt;Rnd]") = "" Then
                        szMsg = szMsg + "No Phase specified." & vbNewLine
                    End If

                    ' Target Order
                    If .Item(lRow, "Order [0;1]") = "" Then
                        szMsg = szMsg + "No Order specified." & vbNewLine
                    End If

                    If Len(szMsg) > 0 Then GoTo EndSub

                    lF0R = Val(.Item(lRow, "Reference F0 [Hz]"))
                    ' The target F0 is a percentage offset from the reference, e.g. 200 Hz with
                    ' "5" gives (1 + 0.05) * 200 = 210 Hz; a negative percentage lowers it.
                    lF0T = (1 + Val(.Item(lRow, "F0 Difference [%]")) / 100) * lF0R
                    lNmin = Split(.Item(lRow, "Nmin [-]"), " ")
                    ' Split on a single space gives UBound 0 for one value, so fewer than two
                    ' entries are rejected. Extra entries pass, but only indices 0 and 1 are read
                    ' later, for the reference and the target.
                    If UBound(lNmin) < 1 Then
                        szMsg = "You have to exactly TWO Nmin, separated by a space!"
                        GoTo EndSub
                    End If
                    lPhaseEffect = .Item(lRow, "Phase [Cos;Alt;Rnd]")
                    lOrder = CInt(Val(.Item(lRow, "Order [0;1]")))
                    lHarmStandard = Nothing
                    lHarmTarget = Nothing

                Case 1
                    If .Item(lRow, "UCF [Hz]") = "" Then
                        szMsg = szMsg + "No Upper Component Frequency (UCF) specified." & vbNewLine
                    End If
                    ' Nmin separate by space
                    If .Item(lRow, "Nmin [-]") = "" Then
                        szMsg = szMsg + "No Nmin specified." & vbNewLine
                    End If
                    ' Nr of Harmonics separate by space
                    If .Item(lRow, "Nr of Harmonics [-]") = "" Then
                        szMsg = szMsg + "No Nr of Harmonics specified." & vbNewLine
                    End If
                    ' Phase Effect String
                    If .Item(lRow, "Phase [Cos;Alt;Rnd]") = "" Then
                        szMsg = szMsg + "No Phase specified." & vbNewLine
                    End If
                    ' Target Order
                    If .Item(lRow, "Order [0;1]") = "" Then
                        szMsg = szMsg + "No Order specified." & vbNewLine
                    End If

                    If Len(szMsg) > 0 Then GoTo EndSub

                    lUCF = Val(.Item(lRow, "UCF [Hz]"))
                    lNmin = Split(.Item(lRow, "Nmin [-]"), " ")
                    lHarmStandard = Split(.Item(lRow, "Nr of Harmonics [-]"), " ")
                    If UBound(lNmin) < 1 Then
                        szMsg = "You have to exactly TWO Nmin, separated by a space!"
                        GoTo EndSub
                    End If
                    If UBound(lHarmStandard) < 1 Then
                        szMsg = "You have to exactly TWO Nr of Harmonics, separated by a space!"
                        GoTo EndSub
                    End If
                    ' Each F0 is UCF divided by the highest harmonic number, Nmin + count - 1.
                    ' With UCF 2000, Nmin "5 8" and harmonics "5 5": reference 2000/9 = 222.22222,
                    ' target 2000/12 = 166.66667.
                    lF0R = Math.Round(lUCF / (Val(lNmin(0)) + Val(lHarmStandard(0)) - 1), 5)
                    lF0T = Math.Round(lUCF / (Val(lNmin(1)) + Val(lHarmStandard(1)) - 1), 5)
                    ' Writes the derived values back into the row so it shows F0 like the other
                    ' types. The example above stores an F0 difference of 100 *
                    ' (166.66667/222.22222 - 1) = -25.
                    .Item(lRow, "Reference F0 [Hz]") = TStr(lF0R)
                    .Item(lRow, "F0 Difference [%]") = TStr(Math.Round(100 * (lF0T / lF0R - 1), 5))
                    lPhaseEffect = .Item(lRow, "Phase [Cos;Alt;Rnd]")
                    lOrder = CInt(Val(.Item(lRow, "Order [0;1]")))
                    lHarmTarget = Nothing

                Case 2
                    ' Reference F
                    If .Item(lRow, "Reference F0 [Hz]") = "" Then
                        szMsg = szMsg + "No Reference F0 specified." & vbNewLine
                    End If
                    ' F0 Difference
                    If .Item(lRow, "F0 Difference [%]") = "" Then
                        szMsg = szMsg + "No F0 difference specified." & vbNewLine
                    End If
                    ' Tone 1: Harmonics
                    If .Item(lRow, "Tone 1: Harmonics [-]") = "" Then
                        szMsg = szMsg + "No Harmonics for tone 1 specified." & vbNewLine
                    End If
                    ' Tone 2: Harmonics
                    If .Item(lRow, "Tone 2: Harmonics [-]") = "" Then
                        szMsg = szMsg + "No Harmonics for tone 2 specified." & vbNewLine
                    End If
                    ' Phase Effect String
                    If .Item(lRow, "Phase [Cos;Alt;Rnd]") = "" Then
                        szMsg = szMsg + "No Phase specified." & vbNewLine
                    End If

                    ' Target Order
                    If .Item(lRow, "Order [0;1]") = "" Then
                        szMsg = szMsg + "No Order specified." & vbNewLine
                    End If

                    If Len(szMsg) > 0 Then GoTo EndSub

                    lF0R = Val(.Item(lRow, "Reference F0 [Hz]"))
                    lF0T = (1 + Val(.Item(lRow, "F0 Difference [%]")) / 100) * lF0R
                    ' The two harmonic lists are taken as given, with no count check, and may
                    ' differ in length. An unvalidated empty token becomes part of the later name
                    ' and MATLAB vector.
                    lHarmStandard = Split(.Item(lRow, "Tone 1: Harmonics [-]"), " ")
                    lHarmTarget = Split(.Item(lRow, "Tone 2: Harmonics [-]"), " ")
                    lPhaseEffect = .Item(lRow, "Phase [Cos;Alt;Rnd]")
                    lOrder = CInt(Val(.Item(lRow, "Order [0;1]")))
                    lNmin = Nothing

                Case Else
                    lNmin = Nothing
                    lHarmStandard = Nothing
                    lHarmTarget = Nothing
                    szMsg = szMsg + "Unknown experiment type!"
                    GoTo EndSub

            End Select
        End With

        'create two stimuli
        'reference:
        Randomize()
        ' NextDouble lies in [0, 1), so the amplitude is spread uniformly over gAmplitude +/-
        ' gRoveInt, e.g. -20 with rove 5 gives -25 up to nearly -15. The same value is used for
        ' all four files.
        lAmpR = Config.gAmplitude + (2 * (oRand.NextDouble) - 1) * Config.gRoveInt
        ' Any positive roved amplitude stops the sequence before any file name or stimulus is
        ' produced.
        If lAmpR > 0 Then
            szMsg = "(Roved) amplitude exceeds 0 dBFS!"
        ElseIf (IsNothing(lNmin) And IsNothing(lHarmStandard)) Then
            szMsg = "Item incompletely defined!"
        Else
            ' Reference files use interval 0 with lF0R and target files use interval 1 with lF0T.
            ' Channel 0 is the left ear and 1 the right. Each step stops at its first error, so
            ' later names may stay unset.
            szLRef = CreateStimFileName(INISettings.glExpType, lF0R, 0, lNmin, lHarmStandard, lHarmTarget, lPhaseEffect, lAmpR, "L")
            If Not (STIM.CheckStimulationFile(szLRef)) Then
                szMsg = CreateStimulus(INISettings.glExpType, szLRef, 0, lF0R, 0, lNmin, lHarmStandard, lHarmTarget, lPhaseEffect, lAmpR)
            End If
            If Len(szMsg) > 0 Then GoTo EndSub
            szRRef = CreateStimFileName(INISettings.glExpType, lF0R, 0, lNmin, lHarmStandard, lHarmTarget, lPhaseEffect, lAmpR, "R")
            If Not (STIM.CheckStimulationFile(szRRef)) Then
                szMsg = CreateStimulus(INISettings.glExpType, szRRef, 1, lF0R, 0, lNmin, lHarmStandard, lHarmTarget, lPhaseEffect, lAmpR)
            End If
            If Len(szMsg) > 0 Then GoTo EndSub
            ' target:
            szLTar = CreateStimFileName(INISettings.glExpType, lF0T, 1, lNmin, lHarmStandard, lHarmTarget, lPhaseEffect, lAmpR, "L")
            If Not (STIM.CheckStimulationFile(szLTar)) Then
                szMsg = CreateStimulus(INISettings.glExpType, szLTar, 0, lF0T, 1, lNmin, lHarmStandard, lHarmTarget, lPhaseEffect, lAmpR)
            End If
            If Len(szMsg) > 0 Then GoTo EndSub
            szRTar = CreateStimFileName(INISettings.glExpType, lF0T, 1, lNmin, lHarmStandard, lHarmTarget, lPhaseEffect, lAmpR, "R")
            If Not (STIM.CheckStimulationFile(szRTar)) Then
                szMsg = CreateStimulus(INISettings.glExpType, szRTar, 1, lF0T, 1, lNmin, lHarmStandard, lHarmTarget, lPhaseEffect, lAmpR)
            End If
            If Len(szMsg) > 0 Then GoTo EndSub
            szMsg = ""
        End If

EndSub:

        CreateStimSequence = szMsg
    End Function

    ''' <summary>
    ''' Encodes type, F0 (rounded to 5 decimals), the interval's harmonic description, the phase
    ''' setting, amplitude (2 decimals) and ear into one name. Equal parameters therefore give equal
    ''' names, which lets the caller reuse files through STIM.CheckStimulationFile.
    ''' </summary>
    Public Function CreateStimFileName(ByVal lExpType As Integer, ByVal lF0 As Double, _
        ByVal lInterval As Integer, ByVal lNmin() As String, _
        ByVal lHarmonics() As String, ByVal lHarmonics2() As String, _
        ByVal lPhaseEffect As String, ByVal lAmpRoved As Double, ByVal lEar As String) As String
        Dim szName As String = "", szName2 As String = "", _
            szName3 As String = "", szPhase As String = ""

        Dim lCount As Integer, lPhase As Integer, oRand As Random

        Randomize()
        oRand = New System.Random()

        'name starts with experiment type, then chooses Nmin according to experiment
        Select Case lExpType
            Case 0
                szName = "AAT"
                ' For AAT only the Nmin of this interval is used, e.g. "5 12" with interval 1
                ' gives "12". PPPT joins Nmin and count, e.g. "12_5".
                szName2 = lNmin(lInterval)
            Case 1
                szName = "PPPT"
                szName2 = lNmin(lInterval) & "_" & lHarmonics(lInterval)
            Case 2
                szName = "Custom"
                If lInterval = 0 Then
                    ' Custom joins the chosen tone's harmonic list with underscores, e.g. {"1",
                    ' "2", "3"} gives "1_2_3". Only one of szName2 or szName3 is filled, so the
                    ' concatenation below yields just that list.
                    For lCount = 0 To UBound(lHarmonics)
                        If lCount = UBound(lHarmonics) Then _
                            szName2 += lHarmonics(lCount) Else _
                            szName2 += lHarmonics(lCount) & "_"
                    Next
                Else
                    For lCount = 0 To UBound(lHarmonics2)
                        If lCount = UBound(lHarmonics2) Then _
                            szName3 += lHarmonics2(lCount) Else _
                            szName3 += lHarmonics2(lCount) & "_"
                    Next
                End If
                szName2 += szName3
        End Select

        ' With "Rnd" a whole number from 0 to 360 is appended, so names usually differ between
        ' calls, even between the left and right file of one interval. The number appears only in
        ' the name and is not passed to CreateStimulus.
        If lPhaseEffect = "Rnd" Then
            Randomize()
            lPhase = Math.Round(360 * oRand.NextDouble)
            szPhase = TStr(lPhase)
        End If

        'assemble name
        CreateStimFileName = szName & "_F0" & TStr(Val(Math.Round(lF0, 5))) & "Harm" & _
            szName2 & "Phase" & lPhaseEffect & szPhase & "Amp" & TStr((Math.Round(lAmpRoved, 2))) & "Ear" & lEar

    End Function

    ''' <summary>
    ''' Prepares the ear record for channel lCh, opens it with STIM.NewStimulus, and has MATLAB
    ''' synthesise the tone. It then assembles the result into szStimName. Only channels 0 (left)
    ''' and 1 (right) are handled.
    ''' </summary>
    Public Function CreateStimulus(ByVal lExpType As Integer, ByRef szStimName As String, ByVal lCh As Integer, ByVal lF0 As Double, _
        ByVal lInterval As Integer, ByVal lNmin() As String, _
        ByVal lHarmonics() As String, ByVal lHarmonics2() As String, _
        ByVal lPhaseEffect As String, ByVal lAmpRoved As Double) As String
        Dim szStimPar As String = ""
        Dim lCount As Integer, szExpText As String, szHarm As String = "", szHarmMult As String = ""
        Dim szTemp As String = ""

        Select Case lCh
            Case 0 ' only left
                ' The roved amplitude is checked against the threshold in the first
                ' frequency-parameter entry of that ear. A value below it returns an error before
                ' the shared record is touched.
                If lAmpRoved < INISettings.gfreqParL(0).sTHR Then
                    szStimPar = "Left ear: (Roved) amplitude deceeds THR (Settings/Signal)!"
                    GoTo EndFunc
                End If
                gstLeft.szStimFile = szStimName
                ' The ear's frequency settings are attached to the record, and the roved
                ' amplitude, rounded to 2 decimals, goes into entry 0.
                gstLeft.freqPar = INISettings.gfreqParL
                gstLeft.freqPar(0).sAmp = Math.Round(lAmpRoved, 2)
                szStimPar = STIM.NewStimulus(gstLeft)
                frmMain.SetStatus("Stimulus for the left ear: " & szStimName)
            Case 1 ' only right
                If lAmpRoved < INISettings.gfreqParR(0).sTHR Then
                    szStimPar = "Right ear: (Roved) amplitude deceeds THR (Settings/Signal)!"
                    GoTo EndFunc
                End If
                gstRight.szStimFile = szStimName
                gstRight.freqPar = INISettings.gfreqParR
                gstRight.freqPar(0).sAmp = Math.Round(lAmpRoved, 2)
                szStimPar = STIM.NewStimulus(gstRight)
                frmMain.SetStatus("Stimulus for the right ear: " & szStimName)
            Case Else
                szStimPar = "Unknown channel # (only 0=left and 1=right allowed)."
        End Select

        ' An error from NewStimulus or an unknown channel returns here, before the output status
        ' is set and without calling STIM.CloseStimulus.
        If Len(szStimPar) > 0 Then GoTo EndFunc

        'do MATLAB syntax
        szExpText = ""
        Select Case lExpType
            Case 0
                szExpText = "AAT"
                ' The harmonic text is passed as a MATLAB vector literal: AAT gives "[12]", PPPT
                ' gives Nmin and count, e.g. "[12 5]".
                szHarm = lNmin(lInterval)
                szHarmMult = "[" & szHarm & "]"
            Case 1
                szExpText = "PPPT"
                szHarm = lNmin(lInterval) & " " & lHarmonics(lInterval)
                szHarmMult = "[" & szHarm & "]"
            Case 2
                szExpText = "Custom"
                If lInterval = 0 Then
                    ' Custom uses the chosen tone's list joined by spaces, e.g. {"1", "2", "3"}
                    ' becomes "[1 2 3]".
                    For lCount = 0 To UBound(lHarmonics)
                        If lCount = UBound(lHarmonics) Then
                            szHarm = szHarm + lHarmonics(lCount)
                        Else
                            szHarm = szHarm + lHarmonics(lCount) + " "
                        End If
                    Next
                Else
                    For lCount = 0 To UBound(lHarmonics2)
                        If lCount = UBound(lHarmonics2) Then
                            szHarm = szHarm + lHarmonics2(lCount)
                        Else
                            szHarm = szHarm + lHarmonics2(lCount) + " "
                        End If
                    Next
                End If
                szHarmMult = "[" & szHarm & szTemp & "]"
        End Select

        ' The channel's output status is set to 1 while MATLAB generates the signal and reset to 0
        ' at CloseStim.
        frmMain.SetOutputStatus(lCh, 1)
        szStimPar = STIM.MatlabStimulus("AmbiQ_Stim", lF0, szHarmMult, szExpText, _
            lPhaseEffect, Config.gStimDur, Config.gDampingFactor)
        If Len(szStimPar) > 0 Then GoTo CloseStim

        szStimPar = STIM.AssembleStimulus(gblnShowStimulus)
        If Len(szStimPar) > 0 Then GoTo CloseStim
' Reached after both success and failure of the MATLAB steps, so the status reset and
' STIM.CloseStimulus always follow a successful NewStimulus.
CloseStim:
        frmMain.SetOutputStatus(lCh, 0)

        STIM.CloseStimulus()

' Returns the first error met, or the empty result of STIM.AssembleStimulus on success.
EndFunc:
        CreateStimulus = szStimPar
    End Function

End Module
