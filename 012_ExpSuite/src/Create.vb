' Builds the stimuli for one item of a two-interval experiment, with helpers for fitting
' comparison, d' scoring and reading data kept in the MATLAB workspace. StimSequence drives one
' ItemList row. On first use it loads the per-ear amplitude files and, for period-based types, the
' FD setup. It then reads the row, picks electrodes with GetElectrodes and looks up amplitudes
' with GetMATAmp, roving some of them. It checks the amplitudes against MCL/THR, names each
' stimulus with StimFileName and builds missing ones with Stimulus. The workspace variables
' DualTimingLoudness_L/_R and DualTiming_Setup are state shared between the loaders and the
' lookups, so the loaders must run first.
Option Strict Off
Option Explicit On

Module Create
    ''' <summary>
    ''' Returns True as soon as one of the 12 channels differs between F4FL and F4FR. A channel
    ''' differs when only one side marks it used, or when both use it with a different MCL or THR.
    ''' Returns False when every channel matches. Channels unused on both sides are not compared, so
    ''' their MCL/THR values may differ freely.
    ''' </summary>
    Public Function FittingDuplicated(ByVal lExpType As Integer) As Boolean
        ' Checks if fitting files are identical
        Select Case lExpType
            ' Only types 1 and 3 compare the fittings; any other glExpType skips the loop and
            ' returns False without reading either array.
            Case 1, 3
                ' Loop throught MCLs/THRs in all 12 channels
                For lI As Integer = 0 To 11
                    ' Check if electrodes are used
                    If (F4FL(lI).blnChUsed And Not F4FR(lI).blnChUsed) Or (Not F4FL(lI).blnChUsed And F4FR(lI).blnChUsed) Then
                        ' A channel used on one side only is already a difference, so its MCL and
                        ' THR are not looked at.
                        Return True
                    ElseIf F4FL(lI).blnChUsed And F4FR(lI).blnChUsed Then
                        ' Check if MCLs and THRs are equal
                        If F4FL(lI).lMCL <> F4FR(lI).lMCL Or F4FL(lI).lTHR <> F4FR(lI).lTHR Then Return True
                    End If
                Next lI
        End Select
        ' Reached when all 12 channels matched, or for a type that is not compared at all.
        Return False
    End Function

    ''' <summary>
    ''' Runs DualTiming_dPrime in MATLAB with the correct counts and totals of two conditions, then
    ''' reads back three 1x1 results in the order err, warn, dPrime. Returns an error text, empty on
    ''' success. Warning texts are appended to szWarning and never replace what the caller had
    ''' there. dPrime is only assigned after every read and format check has passed, so on any
    ''' failure the caller sees 0.
    ''' </summary>
    Public Function dPrimeScore(ByRef szWarning As String, ByRef dPrime As Double, lNcorr1 As Integer, lN1 As Integer, lNcorr2 As Integer, lN2 As Integer) As String
        ' Calculates d'
        Dim szErrMessage As String = ""
        ' Bounds (0, 0) give one-element arrays, the shape MatlabGetRealMatrix2 fills for a scalar
        ' result.
        Dim dMatrixD(0, 0), dMatrixW(0, 0) As Double
        Dim dMatrixErr(0, 0) As Double
        Dim lType, lRows As Integer
        ' Reset first so that every early exit leaves 0 rather than the caller's previous value.
        dPrime = 0.0
        ' Both ear connections must be up; otherwise no MATLAB call is made and only the
        ' connection message is returned.
        If Not gblnConnectLeft Or Not gblnConnectRight Then
            szErrMessage += "You have to be connected (F5) to MATLAB to create the item list." & vbNewLine & "Please connect and try again!" & vbNewLine
        Else
            ' The four counts are formatted with TStr into the command. The call assigns dPrime,
            ' err and warn in the workspace, and all reads below depend on them. A non-empty
            ' return jumps past every read.
            szErrMessage = STIM.Matlab("[dPrime,err,warn]=DualTiming_dPrime(" & TStr(lNcorr1) & "," & TStr(lN1) & "," & TStr(lNcorr2) & "," & TStr(lN2) & ");")
            If szErrMessage <> "" Then GoTo Err
            ' Each result is checked before it is read: it must have exactly one row, and the
            ' second size value must be 1. An empty or vector result is reported as a format error
            ' instead of being read.
            szErrMessage = STIM.MatlabGetMatrixSize("err", lRows, lType)
            If Len(szErrMessage) Then GoTo Err
            If lRows <> 1 Or lType <> 1 Then
                szErrMessage += "MATLAB error was returned in an invalid format."
            Else
                szErrMessage = STIM.MatlabGetRealMatrix2("err", dMatrixErr)
                If Len(szErrMessage) Then GoTo Err
                ' An err value of 1 is the only one rejected; any other err value continues to the
                ' warning.
                If dMatrixErr(0, 0) = 1 Then
                    szErrMessage += "# Items must not be below 1."
                Else
                    szErrMessage = STIM.MatlabGetMatrixSize("warn", lRows, lType)
                    If Len(szErrMessage) Then GoTo Err
                    If lRows <> 1 Or lType <> 1 Then
                        szErrMessage += "MATLAB warning was returned in an invalid format."
                    Else
                        szErrMessage = STIM.MatlabGetRealMatrix2("warn", dMatrixW)
                        If Len(szErrMessage) Then GoTo Err
                        ' dprime code: 0 = normal operation; 1= % was set to 1/(# items); 2= % is set to 100% - 1/(# items)
                        If dMatrixW(0, 0) = 1 Then
                            ' Warning texts are appended without a separator, so a caller reusing
                            ' szWarning across calls gets them run together. A warn value of 0
                            ' adds nothing.
                            szWarning += "Results contain 0% values. These values are set to 1/(# Items)."
                        ElseIf dMatrixW(0, 0) = 2 Then
                            szWarning += "Results contain 100% values. These values are set to 100%-1/(# Items)."
                        End If
                        ' dPrime itself is read last, after both flags, so a warning is recorded
                        ' even when the dPrime read then fails.
                        szErrMessage = STIM.MatlabGetMatrixSize("dPrime", lRows, lType)
                        If Len(szErrMessage) Then GoTo Err
                        If lRows <> 1 Or lType <> 1 Then
                            szErrMessage += "MATLAB result matrix has an invalid format."
                        Else
                            szErrMessage = STIM.MatlabGetRealMatrix2("dPrime", dMatrixD)
                            If Len(szErrMessage) Then GoTo Err
                            ' Rounded to three decimals, e.g. 1.23456 becomes 1.235.
                            dPrime = Math.Round(dMatrixD(0, 0), 3)
                        End If
                    End If
                End If
            End If
        End If
' Every GoTo Err lands here carrying the failing call's message. The nested Else branches reach it
' with either an empty string or a format message.
Err:
        Return szErrMessage
    End Function

    ''' <summary>
    ''' Loads the left file and validates its shape, then does the same for the right file. It then
    ''' checks, for both ears, that the settings stored in each file equal the current globals. It
    ''' stops at the first problem and returns its text. An empty result means DualTimingLoudness_L
    ''' and DualTimingLoudness_R are in the workspace for GetMATAmp. Both parameters are full path
    ''' strings.
    ''' </summary>
    Public Function LoadMATAmpFiles(ByVal lFileL As String, ByVal lFileR As String) As String
        ' Load MATLAB Amplitude files
        Dim szErrMessage As String = ""
        ' Sized for the row vector that size() returns: three values for a 3-D array, four for a
        ' 4-D one.
        Dim dMatrixSize(0, 2), dMatrixSize4(0, 3), dPropertyCheck(0, 0) As Double
        ' Ear suffixes used to build the per-ear variable names in the property loop below.
        Dim szEar() As String = {"L", "R"}
        Dim lRows, lCols, lI As Integer

        ' Types 0 and 2 read a variable already named per ear from each file. Types 1 and 3 read a
        ' common name and rename it. Other types load nothing here.
        Select Case glExpType
            Case 0, 2
                ' Loading MATLAB files containing amplitude values
                ' Loads only Amp variable to avoid time shift caused by saving audio object along.
                szErrMessage = STIM.Matlab("load('" & Replace(lFileL, "'", "''") & "','-mat','DualTimingLoudness_L');")
                ' The path in the load command above has its single quotes doubled so it stays
                ' inside the MATLAB single-quoted literal, e.g. a folder named it's. A load error,
                ' such as a missing file or missing variable, ends the method here.
                If Len(szErrMessage) Then Return szErrMessage
                ' Checks structures and sizes in loadness file
                If glExpType = 0 Then
                    ' Type 0 expects a 3-D array, so size() is computed in MATLAB and read back as
                    ' three values. GetMATAmp indexes its first dimension by delay step, its
                    ' second by tonotopic separation and its third by target/flanker.
                    szErrMessage = STIM.Matlab("lSize=size(DualTimingLoudness_L.gAmps);")
                    If Len(szErrMessage) Then Return szErrMessage
                    szErrMessage = STIM.MatlabGetRealMatrix2("lSize", dMatrixSize)
                    If Len(szErrMessage) Then Return szErrMessage
                    ' Every dimension is compared exactly, so an array with extra delay steps,
                    ' such as 5002, is rejected.
                    If dMatrixSize(0, 0) <> 5001 Or dMatrixSize(0, 1) <> 4 Or dMatrixSize(0, 2) <> 2 Then szErrMessage = "Left ear: Wrong size of DualTimingLoudness_L.gAmps - must be 5001 x 4 x 2."
                Else
                    ' Type 2 expects a 1 x 5001 row, and MatlabGetMatrixSize gives rows and
                    ' columns directly without a size() call. A failure of the query itself is
                    ' returned at the next check, or replaced by the size message when the sizes
                    ' do not match.
                    szErrMessage = STIM.MatlabGetMatrixSize("DualTimingLoudness_L.gAmps", lRows, lCols)
                    If lRows <> 1 Or lCols <> 5001 Then szErrMessage = "Left ear: Wrong size of DualTimingLoudness_L.gAmps - must be 1 x 5001."
                End If
                If Len(szErrMessage) Then Return szErrMessage
            Case 1, 3
                ' Loading MATLAB files
                ' Loads only variable DualTimingLoudness to avoid time shift caused by saving audio object along. Use temporary variable for easier assessment.
                szErrMessage = STIM.Matlab("load('" & Replace(lFileL, "'", "''") & "','-mat','DualTimingLoudness');DualTimingLoudness_L = DualTimingLoudness;clear DualTimingLoudness")
                ' Copying to DualTimingLoudness_L and clearing the common name lets the right-ear
                ' load reuse the same file variable name without overwriting the left data.
                If Len(szErrMessage) Then Return szErrMessage
                ' Checks structures and sizes in loadness file
                If glExpType = 1 Then
                    ' Type 1 adds a leading period dimension, giving 8 x 5001 x 4 x 2. GetMATAmp
                    ' selects the first index by matching gPeriods, so all four sizes must match
                    ' exactly.
                    szErrMessage = STIM.Matlab("lSize=size(DualTimingLoudness_L.gAmps);")
                    If Len(szErrMessage) Then Return szErrMessage
                    szErrMessage = STIM.MatlabGetRealMatrix2("lSize", dMatrixSize4)
                    If Len(szErrMessage) Then Return szErrMessage
                    If dMatrixSize4(0, 0) <> 8 Or dMatrixSize4(0, 1) <> 5001 Or dMatrixSize4(0, 2) <> 4 Or dMatrixSize4(0, 3) <> 2 Then szErrMessage = "Left ear: Wrong size of DualTimingLoudness.gAmps - must be 8 x 5001 x 4 x 2."
                Else
                    ' Type 3 has no tonotopic or electrode dimensions and expects 8 periods by
                    ' 5001 delay steps.
                    szErrMessage = STIM.MatlabGetMatrixSize("DualTimingLoudness_L.gAmps", lRows, lCols)
                    If lRows <> 8 Or lCols <> 5001 Then szErrMessage = "Left ear: Wrong size of DualTimingLoudness.gAmps - must be 8 x 5001."
                End If
                If Len(szErrMessage) Then Return szErrMessage
        End Select

        ' The right ear repeats the same steps. Any left-ear failure has already returned, so the
        ' right file is never loaded after a bad left file.
        Select Case glExpType
            Case 0, 2
                ' Loading MATLAB files containing amplitude values
                ' Loads only Amp variable to avoid time shift caused by saving audio object along.
                szErrMessage = STIM.Matlab("load('" & Replace(lFileR, "'", "''") & "','-mat','DualTimingLoudness_R');")
                If Len(szErrMessage) Then Return szErrMessage
                ' Checks structures and sizes in loadness file
                If glExpType = 0 Then
                    szErrMessage = STIM.Matlab("lSize=size(DualTimingLoudness_R.gAmps);")
                    If Len(szErrMessage) Then Return szErrMessage
                    szErrMessage = STIM.MatlabGetRealMatrix2("lSize", dMatrixSize)
                    If Len(szErrMessage) Then Return szErrMessage
                    If dMatrixSize(0, 0) <> 5001 Or dMatrixSize(0, 1) <> 4 Or dMatrixSize(0, 2) <> 2 Then szErrMessage = "Right ear: Wrong size of DualTimingLoudness_R.gAmps - must be 5001 x 4 x 2."
                Else
                    szErrMessage = STIM.MatlabGetMatrixSize("DualTimingLoudness_R.gAmps", lRows, lCols)
                    If lRows <> 1 Or lCols <> 5001 Then szErrMessage = "Right ear: Wrong size of DualTimingLoudness_R.gAmps - must be 1 x 5001."
                End If
                If Len(szErrMessage) Then Return szErrMessage
            Case 1, 3
                ' Loading MATLAB files
                ' Loads only variable DualTimingLoudness to avoid time shift caused by saving audio object along. Use temporary variable for easier assessment.
                szErrMessage = STIM.Matlab("load('" & Replace(lFileR, "'", "''") & "','-mat','DualTimingLoudness');DualTimingLoudness_R = DualTimingLoudness;clear DualTimingLoudness")
                If Len(szErrMessage) Then Return szErrMessage
                ' Checks structures and sizes in loadness file
                If glExpType = 1 Then
                    szErrMessage = STIM.Matlab("lSize=size(DualTimingLoudness_R.gAmps);")
                    If Len(szErrMessage) Then Return szErrMessage
                    szErrMessage = STIM.MatlabGetRealMatrix2("lSize", dMatrixSize4)
                    If Len(szErrMessage) Then Return szErrMessage
                    If dMatrixSize4(0, 0) <> 8 Or dMatrixSize4(0, 1) <> 5001 Or dMatrixSize4(0, 2) <> 4 Or dMatrixSize4(0, 3) <> 2 Then szErrMessage = "Right ear: Wrong size of DualTimingLoudness.gAmps - must be 8 x 5001 x 4 x 2."
                Else
                    szErrMessage = STIM.MatlabGetMatrixSize("DualTimingLoudness_R.gAmps", lRows, lCols)
                    If lRows <> 8 Or lCols <> 5001 Then szErrMessage = "Right ear: Wrong size of DualTimingLoudness.gAmps - must be 8 x 5001."
                End If
                If Len(szErrMessage) Then Return szErrMessage
        End Select
        ' Checks if amplitude were measured in according to settings
        For lI = 0 To 1
            ' Each ear's file must have been made with the current settings. Six stored values are
            ' compared with the globals in a fixed order, and the first mismatch ends the method.
            ' Numbers travel through the temporary lProperty and are compared with exact equality,
            ' so 10 and 10.0001 count as different.
            szErrMessage = STIM.Matlab("lProperty=DualTimingLoudness_" & szEar(lI) & ".gAMDepth;")
            If Len(szErrMessage) Then Return szErrMessage
            szErrMessage = STIM.MatlabGetRealMatrix2("lProperty", dPropertyCheck)
            If Len(szErrMessage) Then Return szErrMessage
            ' The message starts with the ear letter, L or R, taken from szEar.
            If dPropertyCheck(0, 0) <> gAMDepth Then szErrMessage = szEar(lI) & ": Amplitudes were measured with an AM Depth that differes from that specified in Settings/Constants."
            If Len(szErrMessage) Then Return szErrMessage
            szErrMessage = STIM.Matlab("lProperty=DualTimingLoudness_" & szEar(lI) & ".gSIPIENH;")
            If Len(szErrMessage) Then Return szErrMessage
            szErrMessage = STIM.MatlabGetRealMatrix2("lProperty", dPropertyCheck)
            If Len(szErrMessage) Then Return szErrMessage
            If dPropertyCheck(0, 0) <> gSIPIENH Then szErrMessage = szEar(lI) & ": Amplitudes were measured with a SIPI/ENH Factor that differes from that specified in Settings/Constants."
            If Len(szErrMessage) Then Return szErrMessage
            szErrMessage = STIM.Matlab("lProperty=DualTimingLoudness_" & szEar(lI) & ".gSIPIDelay;")
            If Len(szErrMessage) Then Return szErrMessage
            szErrMessage = STIM.MatlabGetRealMatrix2("lProperty", dPropertyCheck)
            If Len(szErrMessage) Then Return szErrMessage
            If dPropertyCheck(0, 0) <> gSIPIDelay Then szErrMessage = szEar(lI) & ": Amplitudes were measured with a SIPI Delay/Pulse Enhancement (EHN) that differes from that specified in Settings/Constants."
            If Len(szErrMessage) Then Return szErrMessage
            ' The stimulus type is text, so the comparison runs in MATLAB with strcmp and only a
            ' 1/0 flag comes back. gStimType has its quotes doubled for the literal.
            szErrMessage = STIM.Matlab("if strcmp('" & Replace(gStimType, "'", "''") & "',DualTimingLoudness_" & szEar(lI) & ".gStimType);lProperty=1;else;lProperty=0;end")
            If Len(szErrMessage) Then Return szErrMessage
            szErrMessage = STIM.MatlabGetRealMatrix2("lProperty", dPropertyCheck)
            If Len(szErrMessage) Then Return szErrMessage
            If dPropertyCheck(0, 0) <> 1 Then szErrMessage = szEar(lI) & ": Amplitudes were measured with a Stimulus Type that differes from that specified in Settings/Constants."
            If Len(szErrMessage) Then Return szErrMessage
            ' The file field gCPP is compared with gCarrierPulsePeriod.
            szErrMessage = STIM.Matlab("lProperty=DualTimingLoudness_" & szEar(lI) & ".gCPP;")
            If Len(szErrMessage) Then Return szErrMessage
            szErrMessage = STIM.MatlabGetRealMatrix2("lProperty", dPropertyCheck)
            If Len(szErrMessage) Then Return szErrMessage
            If dPropertyCheck(0, 0) <> gCarrierPulsePeriod Then szErrMessage = szEar(lI) & ": Amplitudes were measured with a Carrier Pulse Period (CPP) that differes from that specified in Settings/Constants."
            If Len(szErrMessage) Then Return szErrMessage
            ' AM period is the last property checked; after it both ears are accepted.
            szErrMessage = STIM.Matlab("lProperty=DualTimingLoudness_" & szEar(lI) & ".gAMPeriod;")
            If Len(szErrMessage) Then Return szErrMessage
            szErrMessage = STIM.MatlabGetRealMatrix2("lProperty", dPropertyCheck)
            If Len(szErrMessage) Then Return szErrMessage
            If dPropertyCheck(0, 0) <> gAMPeriod Then szErrMessage = szEar(lI) & ": Amplitudes were measured with an AM Period that differes from that specified in Settings/Constants."
            If Len(szErrMessage) Then Return szErrMessage
        Next lI
        ' Only the temporaries are cleared. DualTimingLoudness_L and _R stay in the workspace for
        ' later lookups. The result of the final clear is the method's return value.
        szErrMessage = STIM.Matlab("clear lSize")
        If Len(szErrMessage) Then Return szErrMessage
        szErrMessage = STIM.Matlab("clear lProperty")
        Return szErrMessage
    End Function

    ''' <summary>
    ''' For types 1 and 3, loads DualTiming_FDs.mat by bare name, so MATLAB resolves it against its
    ''' own current folder and path. It checks that the file's constraint rates match the current
    ''' periods and leaves a numeric 12 x 3 array DualTiming_Setup for GetMATPeriods. Every other
    ''' type gets an explanatory text back, which StimSequence would treat as an error; StimSequence
    ''' only calls this for types 1 and 3.
    ''' </summary>
    Public Function LoadMATPeriods() As String
        ' Load MATLAB file "DualTiming_FDs.mat" (Dual Timing - Frequency Differences (FDs))
        Dim szErrMessage As String = ""
        Dim dPropertyCheck(0, 0) As Double
        Dim lRows, lCols As Integer

        Select Case glExpType
            Case 1, 3
                ' Loading MATLAB files containing setup of FDs
                szErrMessage = STIM.Matlab("load('DualTiming_FDs.mat','-mat');")
                If Len(szErrMessage) Then Return szErrMessage
                ' Checks if rates in "DualTiming_FDs.mat" satisfy the parameters specified in Settings/Constants
                ' Carrier rate
                szErrMessage = STIM.Matlab("lProperty=DualTiming_FDs.Constraints.fCarrier;")
                If Len(szErrMessage) Then Return szErrMessage
                szErrMessage = STIM.MatlabGetRealMatrix2("lProperty", dPropertyCheck)
                If Len(szErrMessage) Then Return szErrMessage
                ' The file holds a rate while the settings hold a period. 1000000 divided by the
                ' rate must equal gCarrierPulsePeriod exactly: a rate of 1000 gives 1000, while a
                ' rate of 900 gives 1111.11… and matches only an identical stored double.
                If 1000000 / dPropertyCheck(0, 0) <> gCarrierPulsePeriod Then szErrMessage = "FDs and corresponding periods not specified for Carrier Pulse Period (CPP) specified in Settings/Constants."
                If Len(szErrMessage) Then Return szErrMessage
                ' AM rate
                szErrMessage = STIM.Matlab("lProperty=DualTiming_FDs.Constraints.fTargeted;")
                If Len(szErrMessage) Then Return szErrMessage
                szErrMessage = STIM.MatlabGetRealMatrix2("lProperty", dPropertyCheck)
                If Len(szErrMessage) Then Return szErrMessage
                ' The AM rate converts with 1000 instead: a rate of 100 gives 10, which must equal
                ' gAMPeriod.
                If 1000 / dPropertyCheck(0, 0) <> gAMPeriod Then szErrMessage = "FDs and corresponding periods not specified for AM Period specified in Settings/Constants."
                If Len(szErrMessage) Then Return szErrMessage
                ' Checks size of setup in MATLAB files
                szErrMessage = STIM.MatlabGetMatrixSize("DualTiming_FDs.Setup", lRows, lCols)
                ' The setup table must have 12 rows and 7 columns. Any error from the size query
                ' is overwritten whenever the sizes differ.
                If lRows <> 12 Or lCols <> 7 Then szErrMessage = "Wrong size of DualTiming_FDs.Setup - must be 12 x 7."
                If Len(szErrMessage) Then Return szErrMessage
                ' Keeps columns 1, 2 and 4 as a plain numeric array. GetMATPeriods matches column
                ' 1 against an FD and reads the next two as the higher and lower period. The
                ' struct is then cleared, so only this array and the check temporaries remain.
                szErrMessage = STIM.Matlab("DualTiming_Setup=table2array(DualTiming_FDs.Setup(:,[1 2 4]));")
                If Len(szErrMessage) Then Return szErrMessage
                szErrMessage = STIM.Matlab("clear DualTiming_FDs")
                If Len(szErrMessage) Then Return szErrMessage
                szErrMessage = STIM.Matlab("clear lProperty")
                If Len(szErrMessage) Then Return szErrMessage
            ' Types 2 and all other values return the same message without touching MATLAB.
            Case 2
                Return "LoadMATPeriods() is not required for ITD-related experiment types."
            Case Else
                Return "LoadMATPeriods() is not required for ITD-related experiment types."
        End Select
        Return szErrMessage

    End Function

    ''' <summary>
    ''' Target electrodes come from gElTaL/gElTaR for the four listed types. Flanker electrodes are
    ''' chosen from the row's Tonotopic Separation only for LOUDNESS and PITCH. The numbers are
    ''' 1-based, and callers subtract 1 to index F4FL/F4FR. For any other glExpType nothing is
    ''' assigned and False is returned, so the caller's variables keep their prior values.
    ''' </summary>
    Public Function GetElectrodes(ByVal lRow As Integer, ByRef lTarElL As Integer, ByRef lTarElR As Integer, Optional ByRef lFlElL As Integer = 0, Optional ByRef lFlElR As Integer = 0) As Boolean
        ' Returns electrode combination as follows:
        '           EXP 0/1:    tar | easy ->  FL4(lTarElL-1), FR4(lTarElR-1), FL4(lFlElL-1), FR4(lFlElR-1)
        '           EXP 2/3:    tar     ->  FL4(lTarElL-1), FR4(lTarElR-1)
        ' Returns False if successful.
        ' Returns True if the tonotopic condition is not specified.
        Dim blnErr As Boolean = False
        With ItemList
            Select Case glExpType
                Case EXPERIMENT_TYPE.LOUDNESS, EXPERIMENT_TYPE.PITCH
                    ' GEt target electrodes
                    lTarElL = gElTaL
                    lTarElR = gElTaR
                    ' Get easy electrodes
                    Select Case .Item(lRow, "Tonotopic Separation")
                        Case "AN"
                            lFlElL = gElFlANL
                            lFlElR = gElFlANR
                        Case "AW"
                            lFlElL = gElFlAWL
                            lFlElR = gElFlAWR
                        Case "BN"
                            lFlElL = gElFlBNL
                            lFlElR = gElFlBNR
                        Case "BW"
                            lFlElL = gElFlBWL
                            lFlElR = gElFlBWR
                        Case Else
                            blnErr = True
                            Return blnErr
                    End Select
                ' ITD types never touch the optional flanker arguments. They keep whatever the
                ' caller passed, which is 0 when omitted.
                Case EXPERIMENT_TYPE.ITD, EXPERIMENT_TYPE.ITD_ROVING
                    ' Get target electrodes
                    lTarElL = gElTaL
                    lTarElR = gElTaR
            End Select
        End With
        Return blnErr
    End Function

    ''' <summary>
    ''' Reads one amplitude from the ear's DualTimingLoudness array in the MATLAB workspace, which
    ''' LoadMATAmpFiles must have loaded. For every type the variable is first checked in MATLAB to
    ''' exist, be numeric and have the expected size. The element is then picked by an index built
    ''' from the delay and, depending on type, the period, tonotopic separation and electrode. A NaN
    ''' element sets lNaN and returns an empty string without touching szAmp. lNaN is only ever set
    ''' here, never cleared, so callers must start with False.
    ''' </summary>
    Public Function GetMATAmp(ByRef lNaN As Boolean, ByVal lCh As String, ByRef szAmp As Double, ByVal lAcrossElStimDelay As Double, lPeriod As Double, Optional lTonSep As String = "", Optional ByVal lEl As String = "T") As String
        ' Returns amplitude value out of the respective MATLAB Amplitude file.
        ' lCh = L/R according to left/right
        ' lAcrossElStimDelay = specifies the percentage/time used for the Across Electrode Stimulation Delay (Percentage/Time)
        ' lPeriod = corresponding period as time in ms
        ' lTonSep = "" <N/A/AN/AW/BN/BW
        ' lEl = T/F target/flanker electrode
        Dim dMatrixAmp(0, 0), dpIsNaN(0, 0) As Double
        ' Last index of the 3-D or 4-D array: 1 for the target, 2 for the flanker. Types 2 and 3
        ' have no electrode dimension, so lEl is not checked for them.
        Dim lElectrodeNr As String = "1"
        Dim szErrMessage As String

        ' Checks for correct input
        If lCh <> "L" And lCh <> "R" Then
            ' lCh is pasted into workspace variable names, so only L or R can name an existing
            ' variable.
            szErrMessage = "Please specify left/right ear using 'L' or 'R', respectively."
            GoTo endofsub
        End If
        ' Checks type of electrode
        Select Case glExpType
            Case 0, 1
                If lEl = "T" Then
                    lElectrodeNr = "1"
                ElseIf lEl = "F" Then
                    lElectrodeNr = "2"
                Else
                    szErrMessage = "Unknown type of electrode."
                    GoTo endofsub
                End If
        End Select

        ' Delays above 50 are mirrored into 0..50, since the arrays hold only that half; 70
        ' becomes 30. The index below is Round(100 * delay) + 1, so each 0.01 step is one row. A
        ' delay of 30 gives 3001 and 50 gives 5001, the last of the 5001 delay rows.
        If lAcrossElStimDelay > 50 Then lAcrossElStimDelay = 100 - lAcrossElStimDelay

        ' Checks structures and sizes in loadness using the Fitting database + Loads amplitude from Fitting database
        Select Case glExpType
            Case 0
                ' The whole existence and shape test runs in MATLAB. && short-circuits, so a
                ' missing variable does not fail on the field access, and only a 0/1 flag comes
                ' back.
                szErrMessage = STIM.Matlab("if exist('DualTimingLoudness_" & lCh & "','var') && isnumeric(DualTimingLoudness_" & lCh & ".gAmps) && (size(DualTimingLoudness_" & lCh & ".gAmps,1)==5001) && (size(DualTimingLoudness_" & lCh & ".gAmps,2)==4) && (size(DualTimingLoudness_" & lCh & ".gAmps,3)==2);lMissing=0;else;lMissing=1;end")
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.MatlabGetRealMatrix2("lMissing", dMatrixAmp)
                If Len(szErrMessage) Then GoTo endofsub
                If dMatrixAmp(0, 0) <> 0 Then szErrMessage = lCh & ": Amplitudes missing or corrupted in MATLAB workspace."
                If Len(szErrMessage) Then GoTo endofsub
                ' The tonotopic column is found by matching lTonSep against the gTonSep names
                ' stored with the data, taking the first match. This makes the column order in the
                ' file irrelevant. lTonSep has its quotes doubled for the literal.
                szErrMessage = STIM.Matlab("lAmp=DualTimingLoudness_" & lCh & ".gAmps(" & TStr(Math.Round(100 * lAcrossElStimDelay) + 1) & ",find(strcmp('" & Replace(lTonSep, "'", "''") & "',DualTimingLoudness_" & lCh & ".gTonSep),1)," & lElectrodeNr & ");")
                If Len(szErrMessage) Then GoTo endofsub
                ' In case well cancellation leads NaN amplitudes
                szErrMessage = STIM.Matlab("lIsNaN = sum(isnan(lAmp));")
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.MatlabGetRealMatrix2("lIsNaN", dpIsNaN)
                If Len(szErrMessage) Then GoTo endofsub
                ' lAmp is one element, so the NaN count is 0 or 1. This early exit skips the
                ' clears at the end, leaving lAmp, lMissing and lIsNaN in the workspace until the
                ' next call overwrites them.
                If dpIsNaN(0, 0) = 1 Then
                    lNaN = True
                    Return ""
                End If
                ' dMatrixAmp first held the lMissing flag and is reused here for the amplitude
                ' itself.
                szErrMessage = STIM.MatlabGetRealMatrix2("lAmp", dMatrixAmp)
                If Len(szErrMessage) Then GoTo endofsub
                szAmp = dMatrixAmp(0, 0)
            Case 1
                ' Type 1 checks all four dimensions, with the period dimension first.
                szErrMessage = STIM.Matlab("if exist('DualTimingLoudness_" & lCh & "','var') && isnumeric(DualTimingLoudness_" & lCh & ".gAmps) && (size(DualTimingLoudness_" & lCh & ".gAmps,1)==8) && (size(DualTimingLoudness_" & lCh & ".gAmps,2)==5001) && (size(DualTimingLoudness_" & lCh & ".gAmps,3)==4) && (size(DualTimingLoudness_" & lCh & ".gAmps,4)==2);lMissing=0;else;lMissing=1;end")
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.MatlabGetRealMatrix2("lMissing", dMatrixAmp)
                If Len(szErrMessage) Then GoTo endofsub
                If dMatrixAmp(0, 0) <> 0 Then szErrMessage = lCh & ": Amplitudes missing or corrupted in MATLAB workspace."
                If Len(szErrMessage) Then GoTo endofsub
                ' Type 1 prepends a period index: the first entry of gPeriods equal to lPeriod,
                ' compared exactly against its TStr form. The period passed in must therefore be
                ' one stored in the file, such as a value from GetMATPeriods or gAMPeriod.
                szErrMessage = STIM.Matlab("lAmp=DualTimingLoudness_" & lCh & ".gAmps(find(DualTimingLoudness_" & lCh & ".gPeriods==" & TStr(lPeriod) & ",1)," & TStr(Math.Round(100 * lAcrossElStimDelay) + 1) & ",find(strcmp('" & Replace(lTonSep, "'", "''") & "',DualTimingLoudness_" & lCh & ".gTonSep),1)," & lElectrodeNr & ");")
                If Len(szErrMessage) Then GoTo endofsub
                ' In case well cancellation leads NaN amplitudes
                szErrMessage = STIM.Matlab("lIsNaN = sum(isnan(lAmp));")
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.MatlabGetRealMatrix2("lIsNaN", dpIsNaN)
                If Len(szErrMessage) Then GoTo endofsub
                If dpIsNaN(0, 0) = 1 Then
                    lNaN = True
                    Return ""
                End If
                szErrMessage = STIM.MatlabGetRealMatrix2("lAmp", dMatrixAmp)
                If Len(szErrMessage) Then GoTo endofsub
                szAmp = dMatrixAmp(0, 0)
            Case 2
                ' Type 2 holds one amplitude per delay step, so only the delay index is used.
                ' lTonSep and lEl play no part.
                szErrMessage = STIM.Matlab("if exist('DualTimingLoudness_" & lCh & "','var') && isnumeric(DualTimingLoudness_" & lCh & ".gAmps) && (size(DualTimingLoudness_" & lCh & ".gAmps,1)==1) && (size(DualTimingLoudness_" & lCh & ".gAmps,2)==5001);lMissing=0;else;lMissing=1;end")
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.MatlabGetRealMatrix2("lMissing", dMatrixAmp)
                If Len(szErrMessage) Then GoTo endofsub
                If dMatrixAmp(0, 0) <> 0 Then szErrMessage = lCh & ": Amplitudes missing or corrupted in MATLAB workspace."
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.Matlab("lAmp=DualTimingLoudness_" & lCh & ".gAmps(" & TStr(Math.Round(100 * lAcrossElStimDelay) + 1) & ");")
                If Len(szErrMessage) Then GoTo endofsub
                ' In case well cancellation leads NaN amplitudes
                szErrMessage = STIM.Matlab("lIsNaN = sum(isnan(lAmp));")
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.MatlabGetRealMatrix2("lIsNaN", dpIsNaN)
                If Len(szErrMessage) Then GoTo endofsub
                If dpIsNaN(0, 0) = 1 Then
                    lNaN = True
                    Return ""
                End If
                szErrMessage = STIM.MatlabGetRealMatrix2("lAmp", dMatrixAmp)
                If Len(szErrMessage) Then GoTo endofsub
                szAmp = dMatrixAmp(0, 0)
            Case 3
                ' Type 3 is the 2-D form of type 1: a period row, then a delay column, with no
                ' tonotopic or electrode index.
                szErrMessage = STIM.Matlab("if exist('DualTimingLoudness_" & lCh & "','var') && isnumeric(DualTimingLoudness_" & lCh & ".gAmps) && (size(DualTimingLoudness_" & lCh & ".gAmps,1)==8) && (size(DualTimingLoudness_" & lCh & ".gAmps,2)==5001);lMissing=0;else;lMissing=1;end")
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.MatlabGetRealMatrix2("lMissing", dMatrixAmp)
                If Len(szErrMessage) Then GoTo endofsub
                If dMatrixAmp(0, 0) <> 0 Then szErrMessage = lCh & ": Amplitudes missing or corrupted in MATLAB workspace."
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.Matlab("lAmp=DualTimingLoudness_" & lCh & ".gAmps(find(DualTimingLoudness_" & lCh & ".gPeriods==" & TStr(lPeriod) & ",1)," & TStr(Math.Round(100 * lAcrossElStimDelay) + 1) & ");")
                If Len(szErrMessage) Then GoTo endofsub
                ' In case well cancellation leads NaN amplitudes
                szErrMessage = STIM.Matlab("lIsNaN = sum(isnan(lAmp));")
                If Len(szErrMessage) Then GoTo endofsub
                szErrMessage = STIM.MatlabGetRealMatrix2("lIsNaN", dpIsNaN)
                If Len(szErrMessage) Then GoTo endofsub
                If dpIsNaN(0, 0) = 1 Then
                    lNaN = True
                    Return ""
                End If
                szErrMessage = STIM.MatlabGetRealMatrix2("lAmp", dMatrixAmp)
                If Len(szErrMessage) Then GoTo endofsub
                szAmp = dMatrixAmp(0, 0)
        End Select

        ' The temporaries are cleared only on the success path; the error and NaN exits leave them
        ' behind.
        szErrMessage = STIM.Matlab("clear lAmp")
        If Len(szErrMessage) Then GoTo endofsub
        szErrMessage = STIM.Matlab("clear lMissing lIsNaN")

endofsub:
        ' Errors get a trailing newline because StimSequence concatenates several lookups' results
        ' with +=. This gives one message per line.
        If Len(szErrMessage) > 0 Then szErrMessage += vbNewLine

        Return szErrMessage
    End Function

    ''' <summary>
    ''' Writes columns 2 and 3 of the DualTiming_Setup row whose first column equals lFD into
    ''' lHigherPeriod and lLowerPeriod. Works only for types 1 and 3, after LoadMATPeriods has built
    ''' the array. Other types return a message and leave both outputs unchanged.
    ''' </summary>
    Public Function GetMATPeriods(ByVal lFD As Double, ByRef lHigherPeriod As Double, ByRef lLowerPeriod As Double) As String
        ' Write higher/lower periods belonging to specific FD into lHigherPeriod and lLowerPeriod, respectively.
        Dim dProperty(0, 0), dMatrixPeriods(0, 1) As Double
        Select Case glExpType
            Case 1, 3
                ' The array is rechecked for its 12 x 3 numeric shape on every call, since it
                ' lives in the shared MATLAB workspace.
                Dim szErrMessage As String = STIM.Matlab("if exist('DualTiming_Setup','var') && isnumeric(DualTiming_Setup) && (size(DualTiming_Setup,1)==12) && (size(DualTiming_Setup,2)==3);lMissing=0;else;lMissing=1;end")
                If Len(szErrMessage) Then Return szErrMessage
                szErrMessage = STIM.MatlabGetRealMatrix2("lMissing", dProperty)
                If Len(szErrMessage) Then Return szErrMessage
                If dProperty(0, 0) <> 0 Then szErrMessage = "Setup of FDs missing or corrupted in MATLAB workspace."
                If Len(szErrMessage) Then Return szErrMessage
                szErrMessage = STIM.Matlab("clear lMissing")
                If Len(szErrMessage) Then Return szErrMessage
                ' Rows are matched by exact equality with the TStr form of lFD. If two rows
                ' matched, only the first row of the result would be read into the (0, 1) array.
                szErrMessage = STIM.Matlab("lPeriods=DualTiming_Setup(DualTiming_Setup(:,1)==" & TStr(lFD) & ",[2 3]);")
                If Len(szErrMessage) Then Return szErrMessage
                szErrMessage = STIM.MatlabGetRealMatrix2("lPeriods", dMatrixPeriods)
                If Len(szErrMessage) Then Return szErrMessage
                ' Column 2 of the setup row becomes the higher period and column 3 the lower one.
                ' StimSequence relies on this order when it writes the Higher Period and Lower
                ' Period cells.
                lHigherPeriod = dMatrixPeriods(0, 0)
                lLowerPeriod = dMatrixPeriods(0, 1)
                szErrMessage = STIM.Matlab("clear lPeriods")
                If Len(szErrMessage) Then Return szErrMessage
            Case Else
                Return "GetMATPeriods() is not required for ITD-related experiment types."
        End Select
        ' Reached only after the type 1/3 branch has succeeded and cleared lPeriods.
        Return ""
    End Function

    ''' <summary>
    ''' Shifts every amplitude by the same random fraction of its own dynamic range. One value r in
    ''' [-1, 1) is drawn, and each amplitude gains DR * r * lRoveRatio / 100. With amplitude 100, DR
    ''' 50, ratio 10 and r = 0.5 the result is 100 + 50 * 0.5 * 10 / 100 = 102.5. All four
    ''' amplitudes move in the same direction. The flanker arguments default to 0 with a range of 0,
    ''' so then they stay 0.
    ''' </summary>
    Public Sub RoveAmps(ByRef lTarAmpL As Double, ByVal lTarDRL As Integer, ByRef lTarAmpR As Double, ByVal lTarDRR As Integer, lRoveRatio As Double, Optional ByRef lFlAmpL As Double = 0, Optional lFlDRL As Integer = 0, Optional ByRef lFlAmpR As Double = 0, Optional ByVal lFlDRR As Integer = 0)
        Randomize()
        Dim dRovingVal As Double
        Dim noRovingRandFactor As New Random()
        ' Initiatlize Randomize to produce different string
        Randomize()

        ' NextDouble lies in [0, 1), so 2x - 1 lies in [-1, 1), and lRoveRatio percent is the
        ' largest possible shift of a range.
        dRovingVal = (2 * noRovingRandFactor.NextDouble - 1)
        lTarAmpL = lTarAmpL + lTarDRL * dRovingVal * lRoveRatio / 100
        lTarAmpR = lTarAmpR + lTarDRR * dRovingVal * lRoveRatio / 100
        lFlAmpL = lFlAmpL + lFlDRL * dRovingVal * lRoveRatio / 100
        lFlAmpR = lFlAmpR + lFlDRR * dRovingVal * lRoveRatio / 100
    End Sub

    ''' <summary>
    ''' Concatenates the global stimulus settings and the per-stimulus values into a name ending in
    ''' _L or _R. Doubles are rounded to two decimals and integers printed as they are, so parameter
    ''' sets differing only beyond the second decimal share one name. StimSequence uses this name to
    ''' decide whether a stimulus must be built again, so every value that changes the stimulus has
    ''' to appear here. Flanker values default to 0 for single-electrode stimuli.
    ''' </summary>
    Public Function StimFileName(ByVal lCh As String, ByVal lAcrossElStimDelay As Double, ByVal lTarITD As Integer, lTarPeriod As Double, ByVal lTarAmp As Integer, ByVal lTarEl As Integer, Optional ByVal lFlITD As Integer = 0, Optional lFlPeriod As Double = 0, Optional ByVal lFlAmp As Integer = 0, Optional ByVal lFlEl As Integer = 0) As String
        ' Generierate the file name w/o checking
        Return gStimType & "_Dur" & TStr(gStimDur) & _
            "On" & TStr(gOnRampDur) & _
            "Off" & TStr(gOffRampDur) & _
            "Rep" & TStr(gStimRep) & _
            "Buff" & TStr(gStimBuffer) & _
            "CPP" & TStr(Math.Round(gCarrierPulsePeriod, 2)) & _
            "AMDepth" & TStr(Math.Round(gAMDepth, 2)) & _
            "SIPIENH" & TStr(gSIPIENH) & _
            "SIPIDelENH" & TStr(Math.Round(gSIPIDelay, 2)) & _
            "FlDelay" & TStr(Math.Round(lAcrossElStimDelay, 2)) & _
            "TarITD" & TStr(lTarITD) & _
            "TarPer" & TStr(Math.Round(lTarPeriod, 2)) & _
            "TarAmp" & TStr(lTarAmp) & _
            "TarEl#" & TStr(lTarEl) & _
            "FlITD" & TStr(lFlITD) & _
            "FlPer" & TStr(Math.Round(lFlPeriod, 2)) & _
            "FlAmp" & TStr(lFlAmp) & _
            "FlEl#" & TStr(lFlEl) & "_" & lCh
    End Function

    ''' <summary>
    ''' Prepares both intervals of one ItemList row: szL1/szR1 name the first interval's left and
    ''' right stimuli, szL2/szR2 the second's. Returns empty on success and a text on failure or
    ''' when an amplitude leaves the MCL/THR range; in the range case the row is marked
    ''' FinishedError. A NaN amplitude returns empty with lNaN True, so callers must check lNaN too.
    ''' A stimulus is built only when STIM.CheckStimulationFile returns False for its name.
    ''' </summary>
    Public Function StimSequence(ByVal lRow As Integer, ByRef szL1 As String, ByRef szR1 As String, ByRef szL2 As String, ByRef szR2 As String, ByRef lNaN As Boolean) As String
        ' Set exps with tonotopic separation
        Dim lRovL1, lRovR1, lRovL2, lRovR2 As Integer
        Dim lOTDIsLeft As Integer
        Dim szErrMessage As String = ""
        Dim dpHigherPeriod As Double
        Dim dpLowerPeriod As Double
        Dim dFD As Double
        Dim lTarITD As Double
        Dim lAcrossElStimDelay As Double
        ' Stays 0 unless an IC branch of the second interval computes it.
        Dim dpFlITD As Double = 0.0
        Dim lTarAmpL1, lTarAmpR1 As Double
        Dim lFlAmpL1, lFlAmpR1 As Double
        Dim lTarElectrodeL, lTarElectrodeR, lFlElectrodeL, lFlElectrodeR As Integer
        Dim lIndexCh, lOrder As Integer
        Dim szStimulationMode As String = "CC"
        Dim szTSep As String = ""

        ' Initiatlize Randomize to produce different string
        Randomize()
        ' One generator serves both 0/1 draws below, one for each interval.
        Dim lRandOTD As System.Random = New System.Random()

        ' Load amplitude values
        If Not gAmpsLoaded Then
            ' Files are loaded once: gAmpsLoaded is set only after both loads succeed, so a
            ' failure leaves it False and the next item tries again. New files or changed settings
            ' take effect only after gAmpsLoaded is reset. The paths join DataDirectory.Path with
            ' the global file names.
            szErrMessage = LoadMATAmpFiles(DataDirectory.Path & System.IO.Path.DirectorySeparatorChar & gAmpFileNameL, DataDirectory.Path & System.IO.Path.DirectorySeparatorChar & gAmpFileNameR)
            If Len(szErrMessage) > 0 Then GoTo endofsub
            Select Case glExpType
                ' Period-based types also need DualTiming_Setup for the GetMATPeriods call below.
                Case 1, 3
                    szErrMessage = LoadMATPeriods() ' Different FDs are used (instead of using SyncDelays)
                    If Len(szErrMessage) > 0 Then GoTo endofsub
            End Select
            gAmpsLoaded = True
        End If

        ' Get item information
        With ItemList
            ' Common values
            lAcrossElStimDelay = Val(.Item(lRow, "Between-Electrode Delay"))
            szStimulationMode = .Item(lRow, "Stimulation Mode")
            ' Val gives 0 for empty or non-numeric text, so a blank Order reads as 0, the same as
            ' an explicit 0.
            lOrder = Val(.Item(lRow, "Order"))
            Select Case glExpType
                Case EXPERIMENT_TYPE.LOUDNESS, EXPERIMENT_TYPE.PITCH
                    ' Only LOUDNESS and PITCH have a tonotopic column. For the ITD types szTSep
                    ' stays empty, which GetMATAmp ignores for those types.
                    szTSep = .Item(lRow, "Tonotopic Separation")
            End Select

            ' Get exp parameters and Periods
            Select Case glExpType
                Case EXPERIMENT_TYPE.LOUDNESS, EXPERIMENT_TYPE.ITD
                    lTarITD = Val(.Item(lRow, "ITD"))
                Case EXPERIMENT_TYPE.PITCH, EXPERIMENT_TYPE.ITD_ROVING
                    dFD = Val(.Item(lRow, "FD"))
            End Select
            Select Case glExpType
                Case EXPERIMENT_TYPE.PITCH, EXPERIMENT_TYPE.ITD_ROVING
                    ' The FD is resolved to two periods, which are written back into the row.
                    ' Which interval uses which period depends on lOrder below.
                    szErrMessage = GetMATPeriods(dFD, dpHigherPeriod, dpLowerPeriod)
                    If Len(szErrMessage) > 0 Then GoTo endofsub
                    .Item(lRow, "Higher Period") = TStr(dpHigherPeriod)
                    .Item(lRow, "Lower Period") = TStr(dpLowerPeriod)
            End Select

            ' Get electrodes
            If GetElectrodes(lRow, lTarElectrodeL, lTarElectrodeR, lFlElectrodeL, lFlElectrodeR) Then szErrMessage = "Unknown Tonotopic Separation."
            ' GetElectrodes returns True only for an unknown tonotopic code. The electrode numbers
            ' it sets are 1-based and are used below as index minus one.
            If Len(szErrMessage) > 0 Then GoTo endofsub


            ' Get levels
            ' Get Roving Ratios used for levels later
            lRovL1 = F4FL(lTarElectrodeL - 1).lMCL - F4FL(lTarElectrodeL - 1).lTHR
            ' Dynamic ranges, MCL minus THR, of the target electrodes for RoveAmps; e.g. MCL 200
            ' and THR 120 give 80.
            lRovR1 = F4FR(lTarElectrodeR - 1).lMCL - F4FR(lTarElectrodeR - 1).lTHR
            Select Case glExpType
                Case EXPERIMENT_TYPE.LOUDNESS, EXPERIMENT_TYPE.PITCH
                    ' Get easy level
                    lRovL2 = F4FL(lFlElectrodeL - 1).lMCL - F4FL(lFlElectrodeL - 1).lTHR
                    ' Flanker ranges are computed only where GetElectrodes set flanker electrodes.
                    ' For the ITD types lRovL2/lRovR2 stay 0 and are never passed on.
                    lRovR2 = F4FR(lFlElectrodeR - 1).lMCL - F4FR(lFlElectrodeR - 1).lTHR
            End Select

            ' Calc stimulus and assign it left/right channel
            ' ********************************************************************************************************************************************************************
            ' ********************************************************************************************************************************************************************
            ' Experiment 1: ITD = 0; select left/right electrode for the first earli rand, then carry it
            ' ********************************************************************************************************************************************************************
            Randomize()
            ' Rounding NextDouble away from zero gives 0 below 0.5 and 1 from 0.5 on, an even 0/1
            ' draw. It is passed as blnAM to both ears' Stimulus calls of the first interval.
            lOTDIsLeft = Math.Round(lRandOTD.NextDouble(), MidpointRounding.AwayFromZero)
            Select Case glExpType
                Case EXPERIMENT_TYPE.LOUDNESS
                    ' Get amplitudes
                    szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, gAMPeriod, szTSep, "T")
                    szErrMessage += GetMATAmp(lNaN, "L", lFlAmpL1, lAcrossElStimDelay, gAMPeriod, szTSep, "F")
                    szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, gAMPeriod, szTSep, "T")
                    szErrMessage += GetMATAmp(lNaN, "R", lFlAmpR1, lAcrossElStimDelay, gAMPeriod, szTSep, "F")
                    ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                    If lNaN Then Return ""
                    ' Each of the four lookups runs even after another one failed, so the message
                    ' lists every failing lookup, one per line.
                    If Len(szErrMessage) > 0 Then GoTo endofsub
                    ' Store selected amplitude values for following Mat-file lookups
                    .Item(lRow, "Amp L (T/F)") = TStr(Math.Round(lTarAmpL1)) & "/" & TStr(Math.Round(lFlAmpL1))
                    .Item(lRow, "Amp R (T/F)") = TStr(Math.Round(lTarAmpR1)) & "/" & TStr(Math.Round(lFlAmpR1))
                    ' Check for MCL/THR-Crossing and stop experiment in this case
                    ' Check only Tar, since it was checked in settings that the maximum of both ears still covers all MCL values for pitch/loudness tasks
                    lIndexCh = 0
                    ' Any of the four amplitudes above its electrode's MCL stops the row. The
                    ' check runs before any stimulus is built, so nothing is created for a
                    ' rejected row.
                    If lTarAmpL1 > F4FL(lTarElectrodeL - 1).lMCL Or lTarAmpR1 > F4FR(lTarElectrodeR - 1).lMCL Or lFlAmpL1 > F4FL(lFlElectrodeL - 1).lMCL Or lFlAmpR1 > F4FR(lFlElectrodeR - 1).lMCL Then
                        ' The note is appended, so earlier text in Description stays in front of
                        ' it.
                        .Item(lRow, "Description") += "MCL reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "MCL reached."
                    End If
                    lIndexCh = 0
                    ' Mirrors the MCL check: an amplitude below its THR ends the row the same way,
                    ' with a different message.
                    If lTarAmpL1 < F4FL(lTarElectrodeL - 1).lTHR Or lTarAmpR1 < F4FR(lTarElectrodeR - 1).lTHR Or lFlAmpL1 < F4FL(lFlElectrodeL - 1).lTHR Or lFlAmpR1 < F4FR(lFlElectrodeR - 1).lTHR Then
                        .Item(lRow, "Description") += "THR reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "THR reached."
                    End If
                    ' Create file names and madd stimulation to stimulation string
                    szL1 = StimFileName("L", lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, gAMPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                    ' Names use the rounded amplitudes, the same values passed to Stimulus, so a
                    ' name always describes the stimulus built under it. In this interval both
                    ' ears carry ITD 0 and both electrodes use gAMPeriod.
                    szR1 = StimFileName("R", lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, gAMPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                    ' Stimulate left/right in first interval
                    If Not STIM.CheckStimulationFile(szL1) Then szErrMessage = Stimulus(szL1, 0, lOTDIsLeft, lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, gAMPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                    ' Left is ear 0 and right is ear 1 in Stimulus. When the file already exists,
                    ' szErrMessage keeps its earlier empty value and the check passes.
                    If Len(szErrMessage) > 0 Then GoTo endofsub
                    If Not STIM.CheckStimulationFile(szR1) Then szErrMessage = Stimulus(szR1, 1, lOTDIsLeft, lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, gAMPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                    If Len(szErrMessage) > 0 Then GoTo endofsub
                ' lOrder 1 plays the higher period first and any other value the lower one. The
                ' second interval takes the opposite, so the two intervals always differ in
                ' period.
                Case EXPERIMENT_TYPE.PITCH
                    ' Ascending/descending
                    If lOrder = 1 Then
                        ' Get amplitudes
                        szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "L", lFlAmpL1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "F")
                        szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "R", lFlAmpR1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "F")
                        ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                        If lNaN Then Return ""
                        ' PITCH roves the looked-up amplitudes, so the MCL/THR check further down
                        ' tests the roved values. A large roving ratio can therefore end a row
                        ' that would otherwise pass.
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' Roving for higher period
                        RoveAmps(lTarAmpL1, lRovL1, lTarAmpR1, lRovR1, gRoveRatio, lFlAmpL1, lRovL2, lFlAmpR1, lRovR2)
                        ' Store selected amplitude values for following Mat-file lookups
                        .Item(lRow, "Higher Period: Amp L Roved (T/F)") = TStr(Math.Round(lTarAmpL1)) & "/" & TStr(Math.Round(lFlAmpL1))
                        .Item(lRow, "Higher Period: Amp R Roved (T/F)") = TStr(Math.Round(lTarAmpR1)) & "/" & TStr(Math.Round(lFlAmpR1))
                    Else
                        ' Get amplitudes
                        szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "L", lFlAmpL1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "F")
                        szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "R", lFlAmpR1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "F")
                        ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                        If lNaN Then Return ""
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' Roving for lower period
                        RoveAmps(lTarAmpL1, lRovL1, lTarAmpR1, lRovR1, gRoveRatio, lFlAmpL1, lRovL2, lFlAmpR1, lRovR2)
                        ' Store selected amplitude values for following Mat-file lookups
                        .Item(lRow, "Lower Period: Amp L Roved (T/F)") = TStr(Math.Round(lTarAmpL1)) & "/" & TStr(Math.Round(lFlAmpL1))
                        ' Each period's column is filled by the interval that uses that period, so
                        ' after both intervals both the Higher and Lower cells hold roved values.
                        .Item(lRow, "Lower Period: Amp R Roved (T/F)") = TStr(Math.Round(lTarAmpR1)) & "/" & TStr(Math.Round(lFlAmpR1))
                    End If
                    ' Check for MCL/THR-Crossing and stop experiment in this case
                    ' Check only Tar, since it was checked in settings that the maximum of both ears still covers all MCL values for pitch/loudness tasks
                    lIndexCh = 0
                    ' Same four-amplitude MCL check as in LOUDNESS, now on the roved values.
                    If lTarAmpL1 > F4FL(lTarElectrodeL - 1).lMCL Or lTarAmpR1 > F4FR(lTarElectrodeR - 1).lMCL Or lFlAmpL1 > F4FL(lFlElectrodeL - 1).lMCL Or lFlAmpR1 > F4FR(lFlElectrodeR - 1).lMCL Then
                        .Item(lRow, "Description") += "MCL reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "MCL reached."
                    End If
                    lIndexCh = 0
                    If lTarAmpL1 < F4FL(lTarElectrodeL - 1).lTHR Or lTarAmpR1 < F4FR(lTarElectrodeR - 1).lTHR Or lFlAmpL1 < F4FL(lFlElectrodeL - 1).lTHR Or lFlAmpR1 < F4FR(lFlElectrodeR - 1).lTHR Then
                        .Item(lRow, "Description") += "THR reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "THR reached."
                    End If
                    ' Create file names and add stimulation to stimulation string
                    If lOrder = 1 Then
                        ' Create file names
                        szL1 = StimFileName("L", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpHigherPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                        szR1 = StimFileName("R", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpHigherPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                        ' Stimulate left/right in first interval
                        If Not STIM.CheckStimulationFile(szL1) Then szErrMessage = Stimulus(szL1, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpHigherPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        If Not STIM.CheckStimulationFile(szR1) Then szErrMessage = Stimulus(szR1, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpHigherPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                    Else
                        ' Create file names
                        szL1 = StimFileName("L", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpLowerPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                        ' In the first interval target and flanker share one period; only the
                        ' second interval's IC mode gives them different periods.
                        szR1 = StimFileName("R", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpLowerPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                        ' Stimulate left/right in first interval
                        If Not STIM.CheckStimulationFile(szL1) Then szErrMessage = Stimulus(szL1, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpLowerPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        If Not STIM.CheckStimulationFile(szR1) Then szErrMessage = Stimulus(szR1, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpLowerPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                    End If
                ' ITD types use target electrodes only. StimFileName and Stimulus get the default
                ' flanker values of 0, and Stimulus then leaves every flanker amplitude untouched.
                Case EXPERIMENT_TYPE.ITD
                    ' Get amplitudes
                    szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, gAMPeriod, szTSep, "T")
                    szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, gAMPeriod, szTSep, "T")
                    ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                    If lNaN Then Return ""
                    If Len(szErrMessage) > 0 Then GoTo endofsub
                    ' Store selected amplitude values for following Mat-file lookups
                    .Item(lRow, "Amp L") = TStr(Math.Round(lTarAmpL1))
                    .Item(lRow, "Amp R") = TStr(Math.Round(lTarAmpR1))
                    ' Check for MCL/THR-Crossing and stop experiment in this case
                    ' Check only Tar, since it was checked in settings that the maximum of both ears still covers all MCL values for pitch/loudness tasks
                    lIndexCh = 0
                    ' Only the two target amplitudes are checked, since no flanker amplitude was
                    ' read for this type.
                    If lTarAmpL1 > F4FL(lTarElectrodeL - 1).lMCL Or lTarAmpR1 > F4FR(lTarElectrodeR - 1).lMCL Then
                        .Item(lRow, "Description") += "MCL reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "MCL reached."
                    End If
                    lIndexCh = 0
                    If lTarAmpL1 < F4FL(lTarElectrodeL - 1).lTHR Or lTarAmpR1 < F4FR(lTarElectrodeR - 1).lTHR Then
                        .Item(lRow, "Description") += "THR reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "THR reached."
                    End If
                    ' Create file names and madd stimulation to stimulation string
                    szL1 = StimFileName("L", lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                    szR1 = StimFileName("R", lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                    ' Stimulate left/right in first interval
                    If Not STIM.CheckStimulationFile(szL1) Then szErrMessage = Stimulus(szL1, 0, lOTDIsLeft, lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                    If Len(szErrMessage) > 0 Then GoTo endofsub
                    If Not STIM.CheckStimulationFile(szR1) Then szErrMessage = Stimulus(szR1, 1, lOTDIsLeft, lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                    If Len(szErrMessage) > 0 Then GoTo endofsub
                ' Same period-order rule as PITCH, with roving applied to the two target
                ' amplitudes only.
                Case EXPERIMENT_TYPE.ITD_ROVING
                    ' Ascending/descending
                    If lOrder = 1 Then
                        ' Get amplitudes
                        szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "T")
                        ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                        If lNaN Then Return ""
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' Roving for higher period
                        RoveAmps(lTarAmpL1, lRovL1, lTarAmpR1, lRovR1, gRoveRatio)
                        ' Store selected amplitude values for following Mat-file lookups
                        .Item(lRow, "Higher Period: Amp L Roved") = TStr(Math.Round(lTarAmpL1))
                        .Item(lRow, "Higher Period: Amp R Roved") = TStr(Math.Round(lTarAmpR1))
                    Else
                        ' Get amplitudes
                        szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "T")
                        ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                        If lNaN Then Return ""
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' Roving for lower period
                        RoveAmps(lTarAmpL1, lRovL1, lTarAmpR1, lRovR1, gRoveRatio)
                        ' Store selected amplitude values for following Mat-file lookups
                        .Item(lRow, "Lower Period: Amp L Roved") = TStr(Math.Round(lTarAmpL1))
                        .Item(lRow, "Lower Period: Amp R Roved") = TStr(Math.Round(lTarAmpR1))
                    End If
                    ' Check for MCL/THR-Crossing and stop experiment in this case
                    ' Check only Tar, since it was checked in settings that the maximum of both ears still covers all MCL values for pitch/loudness tasks
                    lIndexCh = 0
                    ' Checked after roving, so the roved target amplitudes must stay within MCL
                    ' and THR.
                    If lTarAmpL1 > F4FL(lTarElectrodeL - 1).lMCL Or lTarAmpR1 > F4FR(lTarElectrodeR - 1).lMCL Then
                        .Item(lRow, "Description") += "MCL reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "MCL reached."
                    End If
                    lIndexCh = 0
                    If lTarAmpL1 < F4FL(lTarElectrodeL - 1).lTHR Or lTarAmpR1 < F4FR(lTarElectrodeR - 1).lTHR Then
                        .Item(lRow, "Description") += "THR reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "THR reached."
                    End If
                    ' Create file names and add stimulation to stimulation string
                    If lOrder = 1 Then
                        ' Create file names
                        szL1 = StimFileName("L", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                        szR1 = StimFileName("R", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                        ' Stimulate left/right in first interval
                        If Not STIM.CheckStimulationFile(szL1) Then szErrMessage = Stimulus(szL1, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        If Not STIM.CheckStimulationFile(szR1) Then szErrMessage = Stimulus(szR1, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                    Else
                        ' Create file names
                        szL1 = StimFileName("L", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                        szR1 = StimFileName("R", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                        ' Stimulate left/right in first interval
                        If Not STIM.CheckStimulationFile(szL1) Then szErrMessage = Stimulus(szL1, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        If Not STIM.CheckStimulationFile(szR1) Then szErrMessage = Stimulus(szR1, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                    End If
            End Select

            Randomize()
            ' A fresh 0/1 draw for the second interval, independent of the first interval's value.
            lOTDIsLeft = Math.Round(lRandOTD.NextDouble(), MidpointRounding.AwayFromZero)
            Select Case glExpType
                ' The second interval keeps the first interval's amplitudes unless the mode is IC.
                ' In IC mode the ear carrying the ITD gets amplitudes looked up at an adjusted
                ' delay.
                Case EXPERIMENT_TYPE.LOUDNESS
                    ' ********************************************************************************************************************************************************************
                    ' Experiment 2: change ITD; select left/right randomly for the first interval, then carry the last OTD from the first interval
                    ' ********************************************************************************************************************************************************************
                    ' SELECTION
                    ' IC or CC
                    If szStimulationMode = "IC" Then
                        ' Get phase percentage of corresponding time cycle
                        dpFlITD = lAcrossElStimDelay / 100 - lTarITD / (1000 * gAMPeriod)
                        ' dpFlITD is the across-electrode delay minus the ITD, both as fractions
                        ' of the AM period, wrapped into 0..1 and mirrored into 0..50 percent.
                        ' Delay 25, ITD 400 and gAMPeriod 10 give 0.25 - 400/10000 = 0.21, so 21.
                        ' Delay 0 with the same ITD gives -0.04; Mod keeps the sign, so -0.04 + 1
                        ' = 0.96, which becomes 96 and then mirrors to 4.
                        If dpFlITD < 0 Then dpFlITD = (dpFlITD Mod 1) + 1
                        dpFlITD *= 100
                        If dpFlITD > 50 Then dpFlITD = 100 - dpFlITD
                        ' Second interval only
                        If lOrder = 0 Then
                            ' With lOrder 0 the ITD sits on the right ear in this interval, so
                            ' only the right amplitudes are replaced; otherwise only the left
                            ' ones. The += keeps a message from either lookup.
                            szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, dpFlITD, gAMPeriod, szTSep, "T")
                            szErrMessage += GetMATAmp(lNaN, "R", lFlAmpR1, dpFlITD, gAMPeriod, szTSep, "F")
                            ' Description is overwritten here, dropping earlier text. Later
                            ' MCL/THR notes are appended after it.
                            .Item(lRow, "Description") = "Amp R (T/F): 2nd interval only"
                        Else
                            szErrMessage += GetMATAmp(lNaN, "L", lTarAmpL1, dpFlITD, gAMPeriod, szTSep, "T")
                            szErrMessage += GetMATAmp(lNaN, "L", lFlAmpL1, dpFlITD, gAMPeriod, szTSep, "F")
                            .Item(lRow, "Description") = "Amp L (T/F): 2nd interval only"
                        End If
                        If lNaN Then Return ""
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                    End If
                    ' Check for MCL/THR-Crossing and stop experiment in this case
                    ' Check only Tar, since it was checked in settings that the maximum of both ears still covers all MCL values for pitch/loudness tasks
                    lIndexCh = 0
                    ' The check sees the replaced amplitudes, so the adjusted lookup is bounded by
                    ' MCL/THR as well.
                    If lTarAmpL1 > F4FL(lTarElectrodeL - 1).lMCL Or lTarAmpR1 > F4FR(lTarElectrodeR - 1).lMCL Or lFlAmpL1 > F4FL(lFlElectrodeL - 1).lMCL Or lFlAmpR1 > F4FR(lFlElectrodeR - 1).lMCL Then
                        .Item(lRow, "Description") += "MCL reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "MCL reached."
                    End If
                    lIndexCh = 0
                    If lTarAmpL1 < F4FL(lTarElectrodeL - 1).lTHR Or lTarAmpR1 < F4FR(lTarElectrodeR - 1).lTHR Or lFlAmpL1 < F4FL(lFlElectrodeL - 1).lTHR Or lFlAmpR1 < F4FR(lFlElectrodeR - 1).lTHR Then
                        .Item(lRow, "Description") += "THR reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "THR reached."
                    End If
                    ' First Interval = Non-Target-Lead
                    If lOrder = 0 Then
                        ' CREATION
                        szL2 = StimFileName("L", lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, gAMPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                        ' Stimulate left/right in first interval only if necessary
                        If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, gAMPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                        ' The left ear is the ITD-free side here, and its name equals the first
                        ' interval's left name when lOTDIsLeft plays no part in the name. In that
                        ' case an existing file is reused without rebuilding.
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' IC or CC
                        If szStimulationMode = "IC" Then
                            ' In IC mode only the target carries lTarITD and the flanker keeps ITD
                            ' 0. In CC mode both carry it, which also makes the two file names
                            ' differ.
                            szR2 = StimFileName("R", lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, gAMPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, gAMPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        Else
                            szR2 = StimFileName("R", lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, lTarITD, gAMPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, lTarITD, gAMPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        End If
                    Else
                        ' IC or CC
                        If szStimulationMode = "IC" Then
                            szL2 = StimFileName("L", lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, gAMPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, gAMPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        Else
                            ' CREATION
                            szL2 = StimFileName("L", lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, lTarITD, gAMPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, lTarITD, gAMPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        End If
                        ' With lOrder not 0 the ITD moves to the left ear, and the right ear is
                        ' built with ITD 0.
                        szR2 = StimFileName("R", lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, gAMPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                        If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, gAMPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                    End If

                ' Amplitudes are looked up again and roved with a new random value, so the second
                ' interval's roving is independent of the first. lOrder 0 gives the target the
                ' higher period here, the reverse of the first interval.
                Case EXPERIMENT_TYPE.PITCH
                    ' ********************************************************************************************************************************************************************
                    ' Experiment 2: change periods keeping the order of periods fixed
                    ' ********************************************************************************************************************************************************************
                    ' Non-Target-Lead first
                    If lOrder = 0 Then
                        ' Get amplitudes
                        szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "T")
                        'CC or IC
                        If szStimulationMode = "IC" Then
                            ' In IC mode the flanker uses the other period, so its amplitudes come
                            ' from that period's rows. In CC mode target and flanker share a
                            ' period.
                            szErrMessage += GetMATAmp(lNaN, "L", lFlAmpL1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "F")
                            szErrMessage += GetMATAmp(lNaN, "R", lFlAmpR1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "F")
                        Else
                            szErrMessage += GetMATAmp(lNaN, "L", lFlAmpL1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "F")
                            szErrMessage += GetMATAmp(lNaN, "R", lFlAmpR1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "F")
                        End If
                        ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                        If lNaN Then Return ""
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' Roving for higher period
                        RoveAmps(lTarAmpL1, lRovL1, lTarAmpR1, lRovR1, gRoveRatio, lFlAmpL1, lRovL2, lFlAmpR1, lRovR2)
                        ' Store selected amplitude values for following Mat-file lookups
                        .Item(lRow, "Higher Period: Amp L Roved (T/F)") = TStr(Math.Round(lTarAmpL1)) & "/" & TStr(Math.Round(lFlAmpL1))
                        .Item(lRow, "Higher Period: Amp R Roved (T/F)") = TStr(Math.Round(lTarAmpR1)) & "/" & TStr(Math.Round(lFlAmpR1))
                    Else
                        ' Get amplitudes
                        szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "T")
                        'CC or IC
                        If szStimulationMode = "IC" Then
                            szErrMessage += GetMATAmp(lNaN, "L", lFlAmpL1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "F")
                            szErrMessage += GetMATAmp(lNaN, "R", lFlAmpR1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "F")
                        Else
                            szErrMessage += GetMATAmp(lNaN, "L", lFlAmpL1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "F")
                            szErrMessage += GetMATAmp(lNaN, "R", lFlAmpR1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "F")
                        End If
                        ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                        If lNaN Then Return ""
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' Roving for lower period
                        RoveAmps(lTarAmpL1, lRovL1, lTarAmpR1, lRovR1, gRoveRatio, lFlAmpL1, lRovL2, lFlAmpR1, lRovR2)
                        ' Store selected amplitude values for following Mat-file lookups
                        .Item(lRow, "Lower Period: Amp L Roved (T/F)") = TStr(Math.Round(lTarAmpL1)) & "/" & TStr(Math.Round(lFlAmpL1))
                        .Item(lRow, "Lower Period: Amp R Roved (T/F)") = TStr(Math.Round(lTarAmpR1)) & "/" & TStr(Math.Round(lFlAmpR1))
                    End If
                    ' Check for MCL/THR-Crossing and stop experiment in this case
                    ' Check only Tar, since it was checked in settings that the maximum of both ears still covers all MCL values for pitch/loudness tasks
                    lIndexCh = 0
                    ' Same four-amplitude MCL check as the first interval, applied to the second
                    ' interval's roved values.
                    If lTarAmpL1 > F4FL(lTarElectrodeL - 1).lMCL Or lTarAmpR1 > F4FR(lTarElectrodeR - 1).lMCL Or lFlAmpL1 > F4FL(lFlElectrodeL - 1).lMCL Or lFlAmpR1 > F4FR(lFlElectrodeR - 1).lMCL Then
                        .Item(lRow, "Description") += "MCL reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "MCL reached."
                    End If
                    lIndexCh = 0
                    If lTarAmpL1 < F4FL(lTarElectrodeL - 1).lTHR Or lTarAmpR1 < F4FR(lTarElectrodeR - 1).lTHR Or lFlAmpL1 < F4FL(lFlElectrodeL - 1).lTHR Or lFlAmpR1 < F4FR(lFlElectrodeR - 1).lTHR Then
                        .Item(lRow, "Description") += "THR reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "THR reached."
                    End If
                    ' First Interval = Non-Target-Lead
                    If lOrder = 0 Then
                        ' Create file names and stimulation to stimulation string
                        If szStimulationMode = "IC" Then
                            ' Names carry both periods, so IC and CC stimuli that are otherwise
                            ' equal get different names.
                            szL2 = StimFileName("L", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpLowerPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            szR2 = StimFileName("R", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpLowerPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            ' Stimulate left/right in first interval
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpLowerPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpLowerPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        Else
                            ' Create file names and stimulation to stimulation string
                            szL2 = StimFileName("L", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpHigherPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            szR2 = StimFileName("R", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpHigherPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            ' Stimulate left/right in first interval
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpHigherPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpHigherPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        End If
                    Else
                        ' Create file names and stimulation to stimulation string
                        If szStimulationMode = "IC" Then
                            ' Taget = lower, Flank = higher Period = desc.
                            szL2 = StimFileName("L", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpHigherPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            szR2 = StimFileName("R", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpHigherPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            ' Stimulate left/right in first interval
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpHigherPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpHigherPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        Else
                            ' Taget = flank = lower Period = desc.
                            szL2 = StimFileName("L", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpLowerPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            szR2 = StimFileName("R", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpLowerPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpLowerPeriod, Math.Round(lFlAmpL1), lFlElectrodeL)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpLowerPeriod, Math.Round(lFlAmpR1), lFlElectrodeR)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        End If
                    End If

                ' Like the LOUDNESS second interval, but with targets only. GetMATAmp ignores the
                ' electrode argument for this type, so the IC target and flanker lookups read the
                ' same element. Only the target amplitude is used in the stimuli below.
                Case EXPERIMENT_TYPE.ITD
                    ' ********************************************************************************************************************************************************************
                    ' Experiment 2: change ITD; select left/right randomly for the first interval, then carry the last OTD from the first interval
                    ' ********************************************************************************************************************************************************************
                    ' SELECTION
                    ' IC or CC
                    If szStimulationMode = "IC" Then
                        ' Get item for measured amplitude
                        ' Get phase percentage of corresponding time cycle
                        dpFlITD = lAcrossElStimDelay / 100 - lTarITD / (1000 * gAMPeriod)
                        ' Same wrap and mirror into 0..50 as in the LOUDNESS branch.
                        If dpFlITD < 0 Then dpFlITD = (dpFlITD Mod 1) + 1
                        dpFlITD *= 100
                        If dpFlITD > 50 Then dpFlITD = 100 - dpFlITD
                        ' Second interval only
                        If lOrder = 0 Then
                            szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, dpFlITD, gAMPeriod, szTSep, "T")
                            szErrMessage += GetMATAmp(lNaN, "R", lFlAmpR1, dpFlITD, gAMPeriod, szTSep, "F")
                            .Item(lRow, "Description") = "Amp R (T/F): 2nd interval only"
                        Else
                            szErrMessage += GetMATAmp(lNaN, "L", lTarAmpL1, dpFlITD, gAMPeriod, szTSep, "T")
                            szErrMessage += GetMATAmp(lNaN, "L", lFlAmpL1, dpFlITD, gAMPeriod, szTSep, "F")
                            .Item(lRow, "Description") = "Amp L (T/F): 2nd interval only"
                        End If
                        If lNaN Then Return ""
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                    End If
                    ' Check for MCL/THR-Crossing and stop experiment in this case
                    ' Check only Tar, since it was checked in settings that the maximum of both ears still covers all MCL values for pitch/loudness tasks
                    lIndexCh = 0
                    ' Only the targets are bounded here, including a target amplitude replaced by
                    ' the IC lookup.
                    If lTarAmpL1 > F4FL(lTarElectrodeL - 1).lMCL Or lTarAmpR1 > F4FR(lTarElectrodeR - 1).lMCL Then
                        .Item(lRow, "Description") += "MCL reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "MCL reached."
                    End If
                    lIndexCh = 0
                    If lTarAmpL1 < F4FL(lTarElectrodeL - 1).lTHR Or lTarAmpR1 < F4FR(lTarElectrodeR - 1).lTHR Then
                        .Item(lRow, "Description") += "THR reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "THR reached."
                    End If
                    ' First Interval = Non-Target-Lead
                    If lOrder = 0 Then
                        ' CREATION
                        szL2 = StimFileName("L", lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                        ' Stimulate left/right in first interval only if necessary
                        If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' IC or CC
                        If szStimulationMode = "IC" Then
                            ' In IC mode dpFlITD is passed in the flanker ITD position, converted
                            ' to Integer. It therefore also appears in the file name as FlITD.
                            szR2 = StimFileName("R", lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, dpFlITD)
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, dpFlITD)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        Else
                            szR2 = StimFileName("R", lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        End If
                    Else
                        ' IC or CC
                        If szStimulationMode = "IC" Then
                            szL2 = StimFileName("L", lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, dpFlITD)
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, dpFlITD)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        Else
                            ' CREATION
                            szL2 = StimFileName("L", lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, lTarITD, gAMPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        End If
                        ' With lOrder not 0 the right ear is the ITD-free side and keeps ITD 0.
                        szR2 = StimFileName("R", lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                        If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, gAMPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                    End If

                ' Same scheme as the PITCH second interval without flankers. Fresh lookup and
                ' roving of the targets, with the period opposite to the first interval.
                Case EXPERIMENT_TYPE.ITD_ROVING
                    ' ********************************************************************************************************************************************************************
                    ' Experiment 2: change periods keeping the order of periods fixed
                    ' ********************************************************************************************************************************************************************
                    ' Non-Target-Lead first
                    If lOrder = 0 Then
                        ' Get amplitudes
                        szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, dpHigherPeriod, szTSep, "T")
                        ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                        If lNaN Then Return ""
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' Roving for higher period
                        RoveAmps(lTarAmpL1, lRovL1, lTarAmpR1, lRovR1, gRoveRatio)
                        ' Store selected amplitude values for following Mat-file lookups
                        .Item(lRow, "Higher Period: Amp L Roved") = TStr(Math.Round(lTarAmpL1))
                        .Item(lRow, "Higher Period: Amp R Roved") = TStr(Math.Round(lTarAmpR1))
                    Else
                        ' Get amplitudes
                        szErrMessage = GetMATAmp(lNaN, "L", lTarAmpL1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "T")
                        szErrMessage += GetMATAmp(lNaN, "R", lTarAmpR1, lAcrossElStimDelay, dpLowerPeriod, szTSep, "T")
                        ' Check if "BadAmp was returned" in one of the MATLAB Loudness Files, then go to next item
                        If lNaN Then Return ""
                        If Len(szErrMessage) > 0 Then GoTo endofsub
                        ' Roving for lower period
                        RoveAmps(lTarAmpL1, lRovL1, lTarAmpR1, lRovR1, gRoveRatio)
                        ' Store selected amplitude values for following Mat-file lookups
                        .Item(lRow, "Lower Period: Amp L Roved") = TStr(Math.Round(lTarAmpL1))
                        .Item(lRow, "Lower Period: Amp R Roved") = TStr(Math.Round(lTarAmpR1))
                    End If
                    ' Check for MCL/THR-Crossing and stop experiment in this case
                    ' Check only Tar, since it was checked in settings that the maximum of both ears still covers all MCL values for pitch/loudness tasks
                    lIndexCh = 0
                    ' Roved target amplitudes are bounded just as in the first interval.
                    If lTarAmpL1 > F4FL(lTarElectrodeL - 1).lMCL Or lTarAmpR1 > F4FR(lTarElectrodeR - 1).lMCL Then
                        .Item(lRow, "Description") += "MCL reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "MCL reached."
                    End If
                    lIndexCh = 0
                    If lTarAmpL1 < F4FL(lTarElectrodeL - 1).lTHR Or lTarAmpR1 < F4FR(lTarElectrodeR - 1).lTHR Then
                        .Item(lRow, "Description") += "THR reached"
                        .ItemStatus(lRow, "") = clsItemList.Status.FinishedError
                        Return "THR reached."
                    End If
                    ' First Interval = Non-Target-Lead
                    If lOrder = 0 Then
                        ' Create file names and stimulation to stimulation string
                        If szStimulationMode = "IC" Then
                            ' Only the flanker period is given here. Flanker amplitude and
                            ' electrode stay 0, so Stimulus writes no flanker amplitude, but
                            ' MatlabStimulus still receives both periods.
                            szL2 = StimFileName("L", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpLowerPeriod)
                            szR2 = StimFileName("R", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpLowerPeriod)
                            ' Stimulate left/right in first interval
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpLowerPeriod)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpLowerPeriod)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        Else
                            ' Create file names and stimulation to stimulation string
                            szL2 = StimFileName("L", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                            szR2 = StimFileName("R", lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                            ' Stimulate left/right in first interval
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpHigherPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        End If
                    Else
                        ' Create file names and stimulation to stimulation string
                        If szStimulationMode = "IC" Then
                            ' Taget = lower, Flank = higher Period = desc.
                            szL2 = StimFileName("L", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpHigherPeriod)
                            szR2 = StimFileName("R", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpHigherPeriod)
                            ' Stimulate left/right in first interval
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL, 0, dpHigherPeriod)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR, 0, dpHigherPeriod)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        Else
                            ' Taget = flank = lower Period = desc.
                            szL2 = StimFileName("L", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                            szR2 = StimFileName("R", lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                            If Not STIM.CheckStimulationFile(szL2) Then szErrMessage = Stimulus(szL2, 0, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpL1), lTarElectrodeL)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                            If Not STIM.CheckStimulationFile(szR2) Then szErrMessage = Stimulus(szR2, 1, lOTDIsLeft, lAcrossElStimDelay, 0, dpLowerPeriod, Math.Round(lTarAmpR1), lTarElectrodeR)
                            If Len(szErrMessage) > 0 Then GoTo endofsub
                        End If
                    End If
            End Select
        End With
' Every error jump lands here. The MCL/THR and NaN exits return directly and skip it.
endofsub:
        Return szErrMessage
    End Function

    ''' <summary>
    ''' Fills the ear record gstLeft or gstRight from the globals, sets target and flanker
    ''' amplitudes, then runs NewStimulus, MatlabStimulus, AssembleStimulus and CloseStimulus in
    ''' that order. The first non-empty error text ends the method and is returned. lCh 0 is left
    ''' and 1 is right. blnAM is the 0/1 value drawn in StimSequence and goes to MatlabStimulus as
    ''' its last argument. The function name doubles as the result variable.
    ''' </summary>
    Public Function Stimulus(ByVal szFileName As String, ByVal lCh As Integer, ByVal blnAM As Integer, ByVal lAcrossElStimDelay As Double, ByVal lTarITD As Integer, lTarPeriod As Double, ByVal lTarAmp As Integer, ByVal lTarEl As Integer, Optional ByVal lFlITD As Integer = 0, Optional lFlPeriod As Double = Nothing, Optional ByVal lFlAmp As Integer = 0, Optional ByVal lFlEl As Integer = 0) As String
        ' Creates a stimulus without presentation
        Select Case lCh
            Case 0
                ' A missing fitting returns before anything in gstLeft is changed.
                If IsNothing(gfreqParL) Then Return "Settings/Signal: Fitting file values for the left ear are missing. Check Signal tab!"
                gstLeft.szStimFile = szFileName
                gstLeft.freqPar = gfreqParL
                gstLeft.lElectrode = lTarEl
                ' Times become counts of sTimeBase units, rounded. Ramps and duration are first
                ' multiplied by 1000, so with an sTimeBase of 25, a gOnRampDur of 10 gives
                ' Round(10000 / 25) = 400.
                gstLeft.lPulsePeriod = Math.Round(gCarrierPulsePeriod / gstLeft.sTimeBase)
                gstLeft.lOffset = Math.Round(glOffsetL / gstLeft.sTimeBase)
                ' Main.lFadeIn, which is in microseconds and calculated as (gOnRampDur / msTimeBase), need to be adapted:
                ' 1000 * gOnRampDur / gstLeft.sTimeBase
                gstLeft.lFadeIn = Math.Round(1000 * gOnRampDur / gstLeft.sTimeBase)
                ' Main.lFadeOut, which is in microseconds and calculated as (gOffRampDur / msTimeBase), need to be adapted:
                ' 1000 * gOffRampDur / gstLeft.sTimeBase
                gstLeft.lFadeOut = Math.Round(1000 * gOffRampDur / gstLeft.sTimeBase)
                ' Main.lPulseNr, which is in microseconds and calculated as (gStimDur / msTimeBase), need to be adapted:
                ' 1000 * gStimDur / gstLeft.sTimeBase
                gstLeft.lPulseNr = Math.Round(1000 * gStimDur / gstLeft.sTimeBase)
                ' lTarEl is 1-based and must be at least 1 for this index. The flanker amplitude
                ' is written only for electrode numbers 1 to 12, so the default 0 leaves the other
                ' channels' amplitudes as they are in freqPar.
                gstLeft.freqPar(lTarEl - 1).sAmp = lTarAmp
                If lFlEl > 0 And lFlEl < 13 Then
                    gstLeft.freqPar(lFlEl - 1).sAmp = lFlAmp
                End If
                ' The record is handed over only after all fields are set; its result decides
                ' whether the MATLAB steps run.
                Stimulus = STIM.NewStimulus(gstLeft)
            Case 1
                ' The right ear follows the same steps with gstRight, gfreqParR and glOffsetR.
                If IsNothing(gfreqParR) Then Return "Settings/Signal: Fitting file values for the right ear are missing. Check Signal tab!"
                gstRight.szStimFile = szFileName
                gstRight.freqPar = gfreqParR
                gstRight.lElectrode = lTarEl
                gstRight.lPulsePeriod = Math.Round(gCarrierPulsePeriod / gstRight.sTimeBase)
                gstRight.lOffset = Math.Round(glOffsetR / gstRight.sTimeBase)
                ' Main.lFadeIn, which is in microseconds and calculated as (gOnRampDur / msTimeBase), need to be adapted:
                ' 1000 * gOnRampDur / gstRight.sTimeBase
                gstRight.lFadeIn = Math.Round(1000 * gOnRampDur / gstRight.sTimeBase)
                ' Main.lFadeOut, which is in microseconds and calculated as (gOffRampDur / msTimeBase), need to be adapted:
                ' 1000 * gOffRampDur / gstRight.sTimeBase
                gstRight.lFadeOut = Math.Round(1000 * gOffRampDur / gstRight.sTimeBase)
                ' Main.lPulseNr, which is in microseconds and calculated as (gStimDur / msTimeBase), need to be adapted:
                ' 1000 * gStimDur / gstRight.sTimeBase
                gstRight.lPulseNr = Math.Round(1000 * gStimDur / gstRight.sTimeBase)
                gstRight.freqPar(lTarEl - 1).sAmp = lTarAmp
                If lFlEl > 0 And lFlEl < 13 Then
                    gstRight.freqPar(lFlEl - 1).sAmp = lFlAmp
                End If
                Stimulus = STIM.NewStimulus(gstRight)
            Case Else
                ' Any other lCh returns before any STIM call or status change.
                Return "Unknown ear type. Only 0 and 1 are permitted."
        End Select
        ' An error from NewStimulus returns at once, before the output status is raised.
        If Len(Stimulus) Then Exit Function
        ' Output status is set to 1 while the stimulus is being built. An error from the MATLAB or
        ' assembly step below resets it too.
        frmMain.SetOutputStatus(lCh, 1)
        ' Target amplitude and electrode are not in this argument list; they were set in the
        ' record given to NewStimulus. The delay is rounded to two decimals, as in StimFileName.
        Stimulus = STIM.MatlabStimulus("DualTiming_Stim", gszAPP_TITLE, glExpType, gStimType, gStimBuffer, gStimRep, gAMDepth, gSIPIENH, gSIPIDelay, 90, Math.Round(lAcrossElStimDelay, 2), lTarITD, lTarPeriod, lFlPeriod, lFlITD, lFlEl, blnAM)
        ' On failure the status is reset and CloseStimulus is called, but its return value is
        ' dropped. The caller therefore sees the MATLAB step's error text.
        If Len(Stimulus) Then frmMain.SetOutputStatus(lCh, 0) : STIM.CloseStimulus() : Exit Function
        Stimulus = STIM.AssembleStimulus(gblnShowStimulus)
        If Len(Stimulus) Then frmMain.SetOutputStatus(lCh, 0) : STIM.CloseStimulus() : Exit Function
        frmMain.SetOutputStatus(lCh, 0)
        ' On success the method returns whatever CloseStimulus returns.
        Stimulus = STIM.CloseStimulus()
    End Function

End Module
