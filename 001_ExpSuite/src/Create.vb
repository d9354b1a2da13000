' Builds stimulus file names from the parameters of an item-list row and, when no file of that
' name exists yet, has the Matlab-side generator produce it. The CreateStimSequence functions get
' a name from a CreateStimFileName function, test it with STIM.CheckStimulationFile, and call the
' matching CreateStimulus function only for a missing file. Each CreateStimulus function opens a
' new stimulus on the shared global gstLeft, appends a Matlab-generated signal, assembles it and
' closes it. Errors travel back as strings, with an empty string meaning success. The notch path
' needs its reference generated before its target, because the target reuses a masker kept in the
' Matlab variable wavM.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic

Module Create

    ''' <summary>
    ''' Joins labelled values from row lX into one name whose pattern depends on glExpType. Rows
    ''' that agree in the columns a pattern uses get the same name, so callers can find an existing
    ''' file and skip regenerating it.
    ''' </summary>
    Public Function CreateStimFileName(ByRef lX As Integer, ByVal lSignalLevel As Double, ByVal szPostfix As String) _
    As String
        Dim szName As String
        Dim szSignalLevel As String

        With FWintern.ItemList

            ' Types 7, 6 and 5 each have their own pattern. Every other type, including 0 and 4,
            ' which CreateStimulus handles separately, uses the Case Else pattern.
            Select Case INISettings.glExpType
                Case 7
                    ' For type 7 the SL tag appears only for a nonzero level. CreateStimSequence7
                    ' defaults the level to 0, so with MaskerLevel 60 and postfix "T" such a name
                    ' ends in "Ml60_T".
                    szSignalLevel = ""
                    If lSignalLevel <> 0 Then szSignalLevel = "SL" & Proc.TStr(lSignalLevel)

                    ' Item values go into the name as their cell text, with no Val conversion, so
                    ' "60" and "60.0" give different names.
                    szName = "BiPhase_Md" & _
                        .Item(lX, "MaskerDur") & _
                        "Td" & _
                        .Item(lX, "TargetDur") & _
                        "Tl" & _
                        .Item(lX, "TargetLevel") & _
                        "Mc" & _
                        .Item(lX, "MaskerC") & _
                        "r" & _
                        .Item(lX, "randIntZeroToNine") & _
                        "Mf0" & _
                        .Item(lX, "MaskerF0") & _
                        "Mn1" & _
                        .Item(lX, "MaskerN1") & _
                        "Mn2" & _
                        .Item(lX, "MaskerN2") & _
                        "Ml" & _
                        .Item(lX, "MaskerLevel") & _
                        szSignalLevel & _
                        "_" & _
                        szPostfix

                ' Unlike type 7, this pattern always appends the SL tag, even when the level is 0.
                Case 6
                    szName = "BiPhase_SMc" & _
                        .Item(lX, "Simul Mask C") & _
                        "d" & _
                        .Item(lX, "Simul Mask Dur") & _
                        "Sf" & _
                        .Item(lX, "Signal Freq") & _
                        "SMf0" & _
                        .Item(lX, "Simul Mask F0") & _
                        "n1" & _
                        .Item(lX, "Simul Mask N1") & _
                        "n2" & _
                        .Item(lX, "Simul Mask N2") & _
                        "l" & _
                        .Item(lX, "Simul Mask Level") & _
                        "SOd" & _
                        .Item(lX, "SIGNAL ONSET DELAY") & _
                        "CTd" & _
                        .Item(lX, "Cursor Tone Dur") & _
                        "COd" & .Item(lX, "Cursor Onset Delay") & _
                        "CTf" & .Item(lX, "Cursor Tone Freq") & _
                        "CTl" & .Item(lX, "Cursor Tone Level") & _
                        "Cc" & _
                        .Item(lX, "Cursor SPHC C") & "f0" & .Item(lX, "Cursor SPHC F0") & _
                        "n1" & .Item(lX, "Cursor SPHC N1") & _
                        "n2" & .Item(lX, "Cursor SPHC N2") & _
                        "l" & .Item(lX, "Cursor SPHC Level") & _
                        "d" & .Item(lX, "Cursor SPHC Dur") & _
                        "SL" & Proc.TStr(lSignalLevel) & _
                        "_" & szPostfix

                Case 5
                    szName = "BiPhase_C" & _
                        .Item(lX, "C-VALUE") & _
                        "SF" & .Item(lX, "SIG FREQ") & _
                        "MF0" & .Item(lX, "MASK F0") & _
                        "MFMin" & .Item(lX, "MASK FMIN") & _
                        "MFMax" & .Item(lX, "MASK FMAX") & _
                        "ML" & .Item(lX, "MASK LEVEL") & _
                        "SD" & .Item(lX, "SIGNAL DURATION") & _
                        "SOD" & .Item(lX, "SIGNAL ONSET DELAY") & _
                        "MD" & .Item(lX, "MASK DURATION") & _
                        "SL" & Proc.TStr(lSignalLevel) & "_" & szPostfix

                ' This pattern uses the precursor and masker columns. The postfix ("T" or "R" from
                ' the callers) is the only part that separates target from reference.
                Case Else
                    szName = "BiPhase_C" & .Item(lX, "C-VALUE") & _
                    "PF" & .Item(lX, "PREC FREQ") & _
                    "SF" & .Item(lX, "SIG FREQ") & _
                    "MF0" & .Item(lX, "MASK F0") & _
                    "MFMin" & .Item(lX, "MASK FMIN") & _
                    "MFMax" & .Item(lX, "MASK FMAX") & _
                    "PL" & .Item(lX, "PREC LEVEL") & _
                    "ML" & .Item(lX, "MASK LEVEL") & _
                    "SL" & Proc.TStr(lSignalLevel) & _
                    "_" & szPostfix

            End Select
        End With

        CreateStimFileName = szName
    End Function

    ''' <summary>
    ''' Names the notch-experiment files with one fixed pattern whatever glExpType is.
    ''' CreateStimSequenceNN tells reference and target apart only by the postfix.
    ''' </summary>
    Public Function CreateStimFileNameNN(ByRef lX As Integer, ByVal lSignalLevel As Double, _
    ByVal szPostfix As String) As String
        Dim szName As String

        With FWintern.ItemList

            szName = "BiPhase_PF" & .Item(lX, "PREC FREQ") & _
            "SF" & .Item(lX, "SIG FREQ") & _
            "NwL" & .Item(lX, "NotchWidFacL") & _
            "NwU" & .Item(lX, "NotchWidFacU") & _
            "PL" & .Item(lX, "PREC LEVEL") & _
            "ML" & .Item(lX, "MASK LEVEL") & _
            "BF" & .Item(lX, "LUbwFac") & _
            "SL" & Proc.TStr(lSignalLevel) & _
            "_" & szPostfix
        End With

        CreateStimFileNameNN = szName
    End Function

    ''' <summary>
    ''' Names the ITD files. There is no postfix, so files differ only by the ITD value and by the
    ''' left or right level columns that lOrder selects.
    ''' </summary>
    Public Function CreateStimFileNameITD(ByRef lX As Integer, ByVal lITD As Double, ByVal lOrder As Integer) _
     As String
        Dim szName As String
        Dim PreCurLvl, HarLvl As Double

        With FWintern.ItemList
            ' An lOrder of 0 takes the left-ear levels and 1 the right-ear levels. Any other value
            ' leaves both Doubles at 0. If the left and right columns hold equal values, the two
            ' zero-ITD names come out identical.
            If lOrder = 0 Then
                PreCurLvl = Val(.Item(lX, "PRECURLVLL"))
                HarLvl = Val(.Item(lX, "HarmoLvlL")) ' Actually, this is the lower harmonic tone
            ElseIf lOrder = 1 Then
                PreCurLvl = Val(.Item(lX, "PRECURLVLR"))
                HarLvl = Val(.Item(lX, "HarmoLvlR"))
            End If


            ' The tags stand as written: "MFMax" labels HARMOFMAXN, "LPc" carries the precursor
            ' level and "PL" carries the harmonic level chosen above.
            szName = "BiPhase_ITD" & Proc.TStr(lITD) & _
            "C" & .Item(lX, "C-VALUE") & _
            "PF" & .Item(lX, "PREC FREQ") & _
            "HF0" & .Item(lX, "HARMOF0") & _
            "HFMin" & .Item(lX, "HARMOFMINN") & _
            "MFMax" & .Item(lX, "HARMOFMAXN") & _
            "LPc" & Proc.TStr(PreCurLvl) & _
            "PL" & Proc.TStr(HarLvl)

        End With

        CreateStimFileNameITD = szName
    End Function


    ''' <summary>
    ''' Builds the notch reference and target for the current ItemIndex row. If either file is
    ''' missing, both are regenerated, reference first. This keeps the target built from the same
    ''' masker that the reference stored in wavM.
    ''' </summary>
    Public Function CreateStimSequenceNN(ByVal lRow As Integer, ByRef szTarget As String, ByRef szReference As String, _
        ByVal lSignalLevel As Double) As String

        Dim lX As Integer
        Dim szErr As String

        szErr = ""
        ' The level must not be positive: -10 passes, 0 passes and 0.5 is rejected before any
        ' progress-bar change.
        If lSignalLevel > 0 Then
            szErr = "Signal level > 0 dB FS not allowed!"
        Else

            ' Both status lines are set to 2 while stimuli are made. DoEvents lets the form
            ' repaint before the long Matlab calls.
            frmMain.SetOutputStatus(0, 2)
            frmMain.SetOutputStatus(1, 2) ' Create Stimuli
            System.Windows.Forms.Application.DoEvents()

            With FWintern.ItemList
                ' Create stimulii
                szReference = CreateStimFileNameNN(.ItemIndex, lSignalLevel, "R")
                szTarget = CreateStimFileNameNN(.ItemIndex, lSignalLevel, "T")
                ' VB's Or does not short-circuit, so both files are always checked. A single
                ' missing file triggers both creations.
                If Not STIM.CheckStimulationFile(szReference) Or Not STIM.CheckStimulationFile(szTarget) Then
                    ' The reference call must come first. It fills wavM, which the following 'T'
                    ' call copies back into stimVec.
                    szErr = CreateStimulusNN(.ItemIndex, szReference, (lSignalLevel), "'R'")
                    If Len(szErr) Then GoTo CreateStimSequence_Error
                    szErr = CreateStimulusNN(.ItemIndex, szTarget, (lSignalLevel), "'T'")
                    If Len(szErr) Then GoTo CreateStimSequence_Error
                    ' wavM is cleared only after both stimuli succeed. An error jump skips this
                    ' line and leaves wavM in the Matlab workspace.
                    STIM.Matlab("clear wavM;")

                End If
            End With
        End If
' Success and error both reach this label, so the status lines are reset in every case. szErr is
' still empty on success.
CreateStimSequence_Error:
        frmMain.SetOutputStatus(0, 0) ' Reset progress bar "io"- line
        frmMain.SetOutputStatus(1, 0) ' Reset progress bar "create" - line
        System.Windows.Forms.Application.DoEvents()

        CreateStimSequenceNN = szErr


    End Function

    ''' <summary>
    ''' Generates target and reference separately, each only if its own file is missing. Unlike the
    ''' NN path, no Matlab variable carries data between the two.
    ''' </summary>
    Public Function CreateStimSequence(ByVal lRow As Integer, ByRef szTarget As String, ByRef szReference As String,
        ByVal lSignalLevel As Double) As String

        Dim lX As Integer
        Dim szErr As String

        szErr = ""
        ' The limit comes from gconstExp(10) rather than a fixed 0. If it holds "5", a level of 5
        ' passes and 5.5 is rejected.
        If lSignalLevel > Val(gconstExp(10).varValue) Then
            szErr = "Signal level > 0 dB FS not allowed!"
        Else

            frmMain.SetOutputStatus(0, 2)
            frmMain.SetOutputStatus(1, 2) ' Create Stimuli
            System.Windows.Forms.Application.DoEvents()

            With FWintern.ItemList
                ' Create stimulii
                szTarget = CreateStimFileName(.ItemIndex, lSignalLevel, "T")
                If Not STIM.CheckStimulationFile(szTarget) Then
                    szErr = CreateStimulus(.ItemIndex, szTarget, (lSignalLevel), "'T'")
                    If Len(szErr) Then GoTo CreateStimSequence_Error
                End If

                ' The reference name is built only after the target is done, so a target failure
                ' leaves szReference as the caller passed it.
                szReference = CreateStimFileName(.ItemIndex, lSignalLevel, "R")
                If Not STIM.CheckStimulationFile(szReference) Then
                    szErr = CreateStimulus(.ItemIndex, szReference, lSignalLevel, "'R'")
                    If Len(szErr) Then GoTo CreateStimSequence_Error
                End If

            End With
        End If

CreateStimSequence_Error:

        frmMain.SetOutputStatus(0, 0) ' Reset progress bar "io"- line
        frmMain.SetOutputStatus(1, 0) ' Reset progress bar "create" - line
        System.Windows.Forms.Application.DoEvents()
        CreateStimSequence = szErr

    End Function
    ''' <summary>
    ''' Same flow as CreateStimSequence but with no level check. An Integer level defaulting to 0
    ''' makes type-7 names omit the SL tag.
    ''' </summary>
    Public Function CreateStimSequence7(ByVal lRow As Integer, _
                             ByRef szTarget As String, _
                             ByRef szReference As String, _
                             Optional ByVal lSignalLevel As Integer = 0 _
                             ) As String

        Dim lX As Integer
        Dim szErr As String

        szErr = ""

        frmMain.SetOutputStatus(0, 2)
        frmMain.SetOutputStatus(1, 2) ' Create Stimuli
        System.Windows.Forms.Application.DoEvents()

        With FWintern.ItemList
            ' Create stimulii
            szTarget = CreateStimFileName(.ItemIndex, lSignalLevel, "T")
            If Not STIM.CheckStimulationFile(szTarget) Then
                ' For type 7, CreateStimulus takes the target level from the row's TargetLevel
                ' column, so this level shapes only the file name.
                szErr = CreateStimulus(.ItemIndex, szTarget, (lSignalLevel), "'T'")
                If Len(szErr) Then GoTo CreateStimSequence_Error
            End If

            szReference = CreateStimFileName(.ItemIndex, lSignalLevel, "R")
            If Not STIM.CheckStimulationFile(szReference) Then
                szErr = CreateStimulus(.ItemIndex, szReference, lSignalLevel, "'R'")
                If Len(szErr) Then GoTo CreateStimSequence_Error
            End If

        End With


CreateStimSequence_Error:

        frmMain.SetOutputStatus(0, 0) ' Reset progress bar "io"- line
        frmMain.SetOutputStatus(1, 0) ' Reset progress bar "create" - line
        System.Windows.Forms.Application.DoEvents()
        CreateStimSequence7 = szErr

    End Function

    '---------------------------------------------------------------------------------------
    ' Procedure : CreateStimulusNN
    ' DateTime  : 02.01.09 17:00
    ' Purpose   : erzeugt ein Spectral Notch Stimulus
    '---------------------------------------------------------------------------------------
    '
    Public Function CreateStimulusNN(ByVal lX As Integer, _
                           ByVal szFile As String, _
                           ByVal lSignalLevel As Double, _
                           ByVal szType As String) _
                           As String
        'szType contains ' at beginning and end

        Dim szErr As String

        ' Generates one notch stimulus into szFile. szType must be "'R'" or "'T'", quotes
        ' included, because the Select compares the whole string.
        Dim ST As New clsSTIMULUS

        With ST
            ' gstLeft is a shared global. Its file and frequency parameters must be set before
            ' NewStimulus opens it, and later appends go into that stimulus until CloseStimulus.
            gstLeft.szStimFile = szFile
            gstLeft.freqPar = gfreqParL
            szErr = NewStimulus(gstLeft)
            ' A NewStimulus failure jumps straight to the error label without calling
            ' CloseStimulus, unlike every later failure.
            If Len(szErr) Then GoTo CreateStimulus_Error

            frmMain.SetOutputStatus(0, 1)
            With FWintern.ItemList

                ' Any other szType skips both branches and goes directly to AppendStimGenNotchExp.
                Select Case szType
                    Case "'R'" 'Referenz stimulus gets created once
                        ' The reference builds the frozen notch masker from the row's mask level,
                        ' bandwidth factor and lower and upper notch widths.
                        szErr = MatlabStimulus("AppendStimFrozenNotch", _
                        Val(.Item(lX, "Mask Level")), _
                        Val(gconstExp(3).varValue), _
                        Val(gconstExp(1).varValue), _
                        Val(.Item(lX, "LUbwFac")), _
                        Val(.Item(lX, "NotchWidFacL")), _
                        Val(.Item(lX, "NotchWidFacU")))
                        If Len(szErr) Then CloseStimulus() : GoTo CreateStimulus_Error

                        ' Saves the masker in wavM so a later 'T' call in the same Matlab session
                        ' can reuse it.
                        Matlab("wavM=stimVec;")
                        If Len(szErr) Then CloseStimulus() : GoTo CreateStimulus_Error

                    Case "'T'" 'Testsignal Stimulus gets created every trial from saved masker stimulus variable
                        ' The target restores the masker from wavM instead of regenerating it.
                        ' This only works if an 'R' call ran earlier and wavM was not cleared
                        ' since.
                        Matlab("stimVec=wavM;")
                        If Len(szErr) Then CloseStimulus() : GoTo CreateStimulus_Error
                End Select

                ' Both types then add precursor and signal through the same generator, which
                ' receives szType to tell them apart.
                szErr = MatlabStimulus("AppendStimGenNotchExp", _
                        Val(.Item(lX, "PREC FREQ")), _
                        Val(.Item(lX, "SIG FREQ")), _
                        Val(.Item(lX, "PREC LEVEL")), _
                        lSignalLevel, _
                        Val(gconstExp(3).varValue), _
                        Val(gconstExp(5).varValue), _
                        Val(gconstExp(0).varValue), _
                        Val(gconstExp(1).varValue), _
                        Val(gconstExp(2).varValue), _
                        szType)

                If Len(szErr) Then CloseStimulus() : GoTo CreateStimulus_Error
            End With


            ' gblnShowStimulus is passed through, so display of the assembled stimulus follows
            ' that global flag.
            szErr = AssembleStimulus(gblnShowStimulus)
            If Len(szErr) Then CloseStimulus() : GoTo CreateStimulus_Error

            ' Reset progress bar
            frmMain.SetOutputStatus(0, 0)
            CloseStimulus()
        End With
        CreateStimulusNN = ""
        Exit Function

CreateStimulus_Error:

        ' The same "CreateStimulusEnvSin: " prefix is used by all three generator functions in
        ' this module.
        CreateStimulusNN = "CreateStimulusEnvSin: " & szErr


    End Function
    '---------------------------------------------------------------------------------------
    ' Procedure : CreateStimulus
    ' DateTime  : 02.01.09 17:00
    ' Purpose   : erzeugt ein Precursor Experimenten Stimulus
    '---------------------------------------------------------------------------------------
    '
    Public Function CreateStimulus(ByVal lX As Integer, _
                              ByVal szFile As String, _
                              ByVal lSignalLevel As Double, _
                              ByVal szType As String) _
                              As String
        'szType contains ' at beginning and end

        Dim szErr As String

        ' Generates one stimulus by calling the Matlab function chosen by glExpType. Types other
        ' than 0, 4, 5, 6 and 7 call no generator and go straight to AssembleStimulus with szErr
        ' still empty.
        Dim ST As New clsSTIMULUS
        With ST
            gstLeft.szStimFile = szFile
            gstLeft.freqPar = gfreqParL
            szErr = NewStimulus(gstLeft)
            If Len(szErr) Then GoTo CreateStimulus_Error

            frmMain.SetOutputStatus(0, 1)
            With FWintern.ItemList
                Select Case glExpType
                    ' Type 7 passes the row's TargetLevel and ignores lSignalLevel. It also passes
                    ' randIntZeroToNine, which is part of the type-7 file name as well.
                    Case 7
                        szErr = MatlabStimulus("AppendStimGen_StimDurExptPF2021", _
                        Val(.Item(lX, "MaskerC")), _
                        Val(gconstExp(0).varValue), _
                        Val(.Item(lX, "MASKERF0")), _
                        Val(.Item(lX, "MASKERN1")), _
                        Val(.Item(lX, "MASKERN2")), _
                        Val(.Item(lX, "MaskerLevel")), _
                        Val(.Item(lX, "TargetLevel")), _
                        Val(gconstExp(3).varValue), _
                        Val(.Item(lX, "MASKERDUR")), _
                        Val(.Item(lX, "TargetDur")), _
                        Val(.Item(lX, "randIntZeroToNine")), _
                        szType)

                    ' Type 6 passes szType as the first argument, while every other type passes it
                    ' last.
                    Case 6
                        szErr = MatlabStimulus("AppendStimGenPostcursorExp", _
                        szType, _
                        Val(gconstExp(2).varValue), _
                        lSignalLevel, _
                        Val(gconstExp(3).varValue), _
                        Val(.Item(lX, "SIMUL MASK C")), _
                        Val(.Item(lX, "SIMUL MASK F0")), _
                        Val(.Item(lX, "SIMUL MASK N1")), _
                        Val(.Item(lX, "SIMUL MASK N2")), _
                        Val(.Item(lX, "SIMUL MASK DUR")), _
                        Val(.Item(lX, "SIMUL MASK LEVEL")), _
                        Val(.Item(lX, "SIGNAL FREQ")), _
                        Val(.Item(lX, "SIGNAL ONSET DELAY")), _
                        Val(.Item(lX, "CURSOR ONSET DELAY")), _
                        Val(.Item(lX, "CURSOR TONE FREQ")), _
                        Val(.Item(lX, "CURSOR TONE LEVEL")), _
                        Val(.Item(lX, "CURSOR TONE DUR")), _
                        Val(.Item(lX, "CURSOR SPHC C")), _
                        Val(.Item(lX, "CURSOR SPHC F0")), _
                        Val(.Item(lX, "CURSOR SPHC N1")), _
                        Val(.Item(lX, "CURSOR SPHC N2")), _
                        Val(.Item(lX, "CURSOR SPHC LEVEL")), _
                        Val(.Item(lX, "CURSOR SPHC DUR")), _
                        Val(gconstExp(5).varValue))
                    ' Types 0 and 4 send the same argument list, in the same order, to different
                    ' Matlab functions.
                    Case 0
                        szErr = MatlabStimulus("AppendStimGenPrecExp", _
                        Val(.Item(lX, "C-VALUE")), _
                        Val(.Item(lX, "PREC FREQ")), _
                        Val(.Item(lX, "SIG FREQ")), _
                        Val(.Item(lX, "MASK F0")), _
                        Val(.Item(lX, "MASK FMIN")), _
                        Val(.Item(lX, "MASK FMAX")), _
                        Val(.Item(lX, "PREC LEVEL")), _
                        Val(.Item(lX, "MASK LEVEL")), _
                        lSignalLevel, _
                        Val(gconstExp(3).varValue), _
                        Val(gconstExp(5).varValue), _
                        Val(gconstExp(0).varValue), _
                        Val(gconstExp(1).varValue), _
                        Val(gconstExp(2).varValue), _
                        szType)

                    Case 4
                        szErr = MatlabStimulus("AppendStimGenPrecInPhzExp", _
                        Val(.Item(lX, "C-VALUE")), _
                        Val(.Item(lX, "PREC FREQ")), _
                        Val(.Item(lX, "SIG FREQ")), _
                        Val(.Item(lX, "MASK F0")), _
                        Val(.Item(lX, "MASK FMIN")), _
                        Val(.Item(lX, "MASK FMAX")), _
                        Val(.Item(lX, "PREC LEVEL")), _
                        Val(.Item(lX, "MASK LEVEL")), _
                        lSignalLevel, _
                        Val(gconstExp(3).varValue), _
                        Val(gconstExp(5).varValue), _
                        Val(gconstExp(0).varValue), _
                        Val(gconstExp(1).varValue), _
                        Val(gconstExp(2).varValue), _
                        szType)

                    ' Type 5 has no precursor arguments. Instead it passes mask and signal
                    ' durations and the signal onset delay.
                    Case 5
                        szErr = MatlabStimulus("AppendStimGen_TargetCondExp", _
                        Val(.Item(lX, "C-VALUE")), _
                        Val(.Item(lX, "SIG FREQ")), _
                        Val(.Item(lX, "MASK F0")), _
                        Val(.Item(lX, "MASK FMIN")), _
                        Val(.Item(lX, "MASK FMAX")), _
                        Val(.Item(lX, "MASK LEVEL")), _
                        lSignalLevel, _
                        Val(gconstExp(3).varValue), _
                        Val(.Item(lX, "MASK DURATION")), _
                        Val(.Item(lX, "SIGNAL DURATION")), _
                        Val(.Item(lX, "SIGNAL ONSET DELAY")), szType)
                End Select
                ' One check after the Select covers whichever generator ran.
                If Len(szErr) Then CloseStimulus() : GoTo CreateStimulus_Error
            End With


            ' The progress line reset below runs only on success. The error path leaves it at 1
            ' for the calling sequence function to reset.
            szErr = AssembleStimulus(gblnShowStimulus)
            If Len(szErr) Then CloseStimulus() : GoTo CreateStimulus_Error

            ' Reset progress bar
            frmMain.SetOutputStatus(0, 0)
            szFile = gstLeft.szStimFile
            CloseStimulus()


        End With
        CreateStimulus = ""
        Exit Function


CreateStimulus_Error:

        CreateStimulus = "CreateStimulusEnvSin: " & szErr


    End Function
    ''' <summary>
    ''' Makes three ITD files. The left and right files use ITD 0 with each ear's levels, and the
    ''' target uses row lRow's ITD with the ear given by ITDear. Each file is created only if
    ''' missing.
    ''' </summary>
    Public Function CreateStimSequenceITD(ByVal lRow As Integer, ByVal ITDear As Integer, ByRef szLeft As String, ByRef szRight As String, ByRef szTarget As String) As String

        Dim sztemp As String
        Dim lX As Integer
        Dim szErr As String

        szErr = ""


        frmMain.SetOutputStatus(0, 2)
        frmMain.SetOutputStatus(1, 2) ' Create Stimuli
        System.Windows.Forms.Application.DoEvents()

        With FWintern.ItemList


            ' Create stimulii
            szLeft = CreateStimFileNameITD(.ItemIndex, 0&, 0)
            sztemp = szLeft
            ' The names are written to the console for tracing, with an L, R or T label.
            Console.WriteLine("L " & sztemp)
            If Not STIM.CheckStimulationFile(szLeft) Then
                szErr = CreateStimulusITD(.ItemIndex, szLeft, 0&, 0)
                If Len(szErr) Then GoTo CreateStimSequence_Error
            End If

            szRight = CreateStimFileNameITD(.ItemIndex, 0&, 1)
            sztemp = szRight
            Console.WriteLine("R " & sztemp)
            If Not STIM.CheckStimulationFile(szRight) Then
                szErr = CreateStimulusITD(.ItemIndex, szRight, 0&, 1)
                If Len(szErr) Then GoTo CreateStimSequence_Error
            End If
            ' Val turns an empty or non-numeric ITD cell into 0. With ITDear 0, that gives a
            ' target name equal to szLeft, so the existing left file is reused.
            szTarget = CreateStimFileNameITD(.ItemIndex, Val(.Item((lRow), "ITD")), ITDear)


            sztemp = szTarget
            Console.WriteLine("T " & sztemp)
            If Not STIM.CheckStimulationFile(szTarget) Then
                szErr = CreateStimulusITD(.ItemIndex, szTarget, Val(.Item(lRow, "ITD")), ITDear)
                If Len(szErr) Then GoTo CreateStimSequence_Error
            End If

        End With
CreateStimSequence_Error:
        frmMain.SetOutputStatus(0, 0) ' Reset progress bar "io"- line
        frmMain.SetOutputStatus(1, 0) ' Reset progress bar "create" - line
        System.Windows.Forms.Application.DoEvents()


        CreateStimSequenceITD = szErr
    End Function

    ''' <summary>
    ''' Generates one ITD stimulus. ITDear picks the left (0) or right (1) precursor and harmonic
    ''' levels. Any other value sends both levels as 0.
    ''' </summary>
    Public Function CreateStimulusITD(ByVal lX As Integer, _
                             ByVal szFile As String, _
                             ByVal ITD As Double, _
                             ByVal ITDear As Integer) _
                               As String
        Dim szErr As String

        Dim ST As New clsSTIMULUS
        With ST
            gstLeft.szStimFile = szFile
            gstLeft.freqPar = gfreqParL
            szErr = NewStimulus(gstLeft)
            If Len(szErr) Then GoTo CreateStimulus_Error


            Dim PreCurLvl, HarLvl As Double
            With FWintern.ItemList
                If ITDear = 0 Then
                    PreCurLvl = Val(.Item(lX, "PRECURLVLL"))
                    HarLvl = Val(.Item(lX, "HarmoLvlL"))   ' Actually, this is the lower harmonic tone
                ElseIf ITDear = 1 Then
                    PreCurLvl = Val(.Item(lX, "PRECURLVLR"))
                    HarLvl = Val(.Item(lX, "HarmoLvlR"))
                End If

                ' The ITD goes first, followed by constants gconstExp(2), then row columns, then
                ' constants 3, 4, 5, 0 and 1. The order must match the Matlab function's parameter
                ' list.
                szErr = MatlabStimulus("AppendStimGenPrecExp_ITD", _
                         ITD, _
                         Val(gconstExp(2).varValue), _
                         Val(.Item(lX, "C-VALUE")), _
                         Val(.Item(lX, "PREC FREQ")), _
                         Val(.Item(lX, "HARMOF0")), _
                         Val(.Item(lX, "HARMOFMINN")), _
                         Val(.Item(lX, "HARMOFMAXN")), _
                         PreCurLvl, _
                         HarLvl, _
                         Val(gconstExp(3).varValue), _
                         Val(gconstExp(4).varValue), _
                         Val(gconstExp(5).varValue), _
                         Val(gconstExp(0).varValue), _
                         Val(gconstExp(1).varValue))

                If Len(szErr) Then CloseStimulus() : GoTo CreateStimulus_Error 'The error is likely that the frequencies are not compatible
            End With


            ' Assembly runs only after the generator succeeds. Either failure closes the stimulus
            ' before jumping to the error label.
            szErr = AssembleStimulus(gblnShowStimulus)
            If Len(szErr) Then CloseStimulus() : GoTo CreateStimulus_Error

            szFile = gstLeft.szStimFile
            CloseStimulus()
        End With
        CreateStimulusITD = ""
        Exit Function


CreateStimulus_Error:

        ' The error text is returned to CreateStimSequenceITD, which stops at the first failure
        ' and returns it unchanged.
        CreateStimulusITD = "CreateStimulusEnvSin: " & szErr


    End Function
End Module
