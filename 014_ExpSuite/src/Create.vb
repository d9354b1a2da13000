''' <summary>
''' Turns one row of the experiment item list into pairs of stimulus files for the FreqDisc, SIPI
''' and AMI_CPP experiment types selected by glExpType. StimSequence reads the row and validates it
''' with CheckPeriodRatios and the left and right fitting tables F4FL and F4FR. It then roves the
''' amplitudes and checks them against their limits, names each file with StimFileName, and builds a
''' file through Stimulus only when CheckStimulationFile returns False for that name. Stimulus fills
''' the shared gstLeft or gstRight record and calls NewStimulus, MatlabStimulus, AssembleStimulus
''' and CloseStimulus in that order. Errors come back as non-empty message strings, and an empty
''' string means success. GetRovedStartAmp, FittingDuplicated and CountTurnarounds are independent
''' helpers that StimSequence does not call.
''' </summary>
Module Create

    ''' <summary>
    ''' Shifts lAmp in place by lStartDR percent of lDR, in the direction of lSign, and scales that
    ''' step at random by up to ±lRove percent. Returns True to flag rejected arguments, leaving
    ''' lAmp untouched, and False after a successful update. Example: lAmp 500, lDR 200, lStartDR
    ''' 50, lSign -1 and lRove 33 give a base step of 100, so lAmp ends between about 367 and 433,
    ''' and at 400 when the draw is zero.
    ''' </summary>
    Function GetRovedStartAmp(ByRef lAmp As Integer, lDR As Integer, lStartDR As Double, Optional lSign As Integer = -1, Optional lRove As Integer = 33) As Boolean
        Randomize()
        Dim dRove As Double
        Dim RandNum As New Random()
        GetRovedStartAmp = False
        ' Only exactly -1 or +1 is accepted as a direction; any other sign, including 0, is an
        ' error.
        If lSign <> -1 And lSign <> 1 Then
            GetRovedStartAmp = True
            Exit Function
        End If
        ' The rove is a percentage, so values outside 0 to 100 are rejected.
        If lRove < 0 Or lRove > 100 Then
            GetRovedStartAmp = True
            Exit Function
        End If
        Randomize()
        ' NextDouble lies in [0, 1), so dRove lies in [-1, 1) and the step factor lies in [1 -
        ' lRove/100, 1 + lRove/100).
        dRove = RandNum.NextDouble() * 2 - 1
        ' Math.Round uses banker's rounding here, so a result of exactly x.5 goes to the even
        ' neighbour before the implicit conversion back to Integer.
        lAmp = System.Math.Round(lAmp + lSign * lDR * lStartDR / 100 * (1 + dRove * lRove / 100))
    End Function

    ''' <summary>
    ''' Checks that each AM period on the row is a whole multiple of its matching CPP. It uses the
    ''' Higher/Lower column names for FreqDisc and SIPI, and the Reference/Target names for AMI_CPP.
    ''' Returns "" when both pairs pass or for any other experiment type; otherwise it returns a
    ''' message that starts with the 1-based line number. In the checked types it also rewrites both
    ''' AM period cells to the nearest multiple, whether or not the check passed.
    ''' </summary>
    Function CheckPeriodRatios(ByRef lRow As Integer) As String
        Dim lAMRatio, lCPPRatio As Double
        Dim lCPP1, lCPP2, lAMP1, lAMP2 As Integer
        Dim lMsgbody As String = ""
        Dim lTemp As String = "Line " & TStr(lRow + 1) & ":" & vbCrLf

        Select Case glExpType
            Case ExpType.FreqDisc, ExpType.SIPI
                With ItemList
                    lCPP1 = Val(.Item(lRow, "Higher CPP"))
                    lCPP2 = Val(.Item(lRow, "Lower CPP"))
                    lAMP1 = Val(.Item(lRow, "Higher AM Period"))
                    lAMP2 = Val(.Item(lRow, "Lower AM Period"))
                End With
                ' lAMRatio belongs to the higher pair and lCPPRatio to the lower pair.
                lAMRatio = lAMP1 / lCPP1
                lCPPRatio = lAMP2 / lCPP2
                ' A ratio is accepted only if dividing it by its rounded value gives exactly 1.
                ' Example: AM period 250 with CPP 100 gives 2.5, which rounds to even 2, and 2.5 /
                ' 2 = 1.25 fails. AM period 40 gives 0.4, which rounds to 0, and 0.4 / 0 is
                ' infinite, so it fails too.
                If lAMRatio / System.Math.Round(lAMRatio) <> 1 Then
                    lMsgbody = "Higher AM Period has to be an integer multiple of the Higher CPP." & vbCrLf
                End If
                If lCPPRatio / System.Math.Round(lCPPRatio) <> 1 Then
                    lMsgbody = lMsgbody & "Lower AM Period has to be an integer multiple of the Lower CPP." & vbCrLf
                End If
                With ItemList
                    ' The cell is overwritten with the rounded multiple even on failure, so the
                    ' 250 example above is stored as 200 and the 40 example as 0.
                    .Item(lRow, "Higher AM Period") = TStr(System.Math.Round(lAMRatio) * lCPP1)
                    .Item(lRow, "Lower AM Period") = TStr(System.Math.Round(lCPPRatio) * lCPP2)
                End With
            ' Same check and rewrite as above, applied to the Reference and Target columns.
            Case ExpType.AMI_CPP
                With ItemList
                    lCPP1 = Val(.Item(lRow, "Reference CPP"))
                    lCPP2 = Val(.Item(lRow, "Target CPP"))
                    lAMP1 = Val(.Item(lRow, "Reference AM Period"))
                    lAMP2 = Val(.Item(lRow, "Target AM Period"))
                End With
                lAMRatio = lAMP1 / lCPP1
                lCPPRatio = lAMP2 / lCPP2
                If lAMRatio / System.Math.Round(lAMRatio) <> 1 Then
                    lMsgbody = "Reference AM Period has to be an integer multiple of the Reference CPP." & vbCrLf
                End If
                If lCPPRatio / System.Math.Round(lCPPRatio) <> 1 Then
                    lMsgbody = lMsgbody & "Target AM Period has to be an integer multiple of the Target CPP." & vbCrLf
                End If
                With ItemList
                    .Item(lRow, "Reference AM Period") = TStr(System.Math.Round(lAMRatio) * lCPP1)
                    .Item(lRow, "Target AM Period") = TStr(System.Math.Round(lCPPRatio) * lCPP2)
                End With
        End Select
        ' Len is used as a condition, so any non-empty body gets the line prefix.
        If Len(lMsgbody) Then
            lMsgbody = lTemp & lMsgbody
        End If
        CheckPeriodRatios = lMsgbody
    End Function

    ''' <summary>
    ''' Returns True when the left and right fittings disagree for FreqDisc or AMI_CPP. That means a
    ''' channel at index 0 to 11 is used on only one side, or is used on both sides with a different
    ''' MCL or THR. Channels unused on both sides are ignored, and every other experiment type
    ''' returns False without any check.
    ''' </summary>
    Function FittingDuplicated(lExpType As Integer) As Boolean
        Select Case lExpType
            Case ExpType.FreqDisc, ExpType.AMI_CPP
                For lCount As Integer = 0 To 11
                    ' VB And binds tighter than Or, so this condition is an exclusive-or of the
                    ' two used flags.
                    If F4FL(lCount).blnChUsed And Not F4FR(lCount).blnChUsed Or Not F4FL(lCount).blnChUsed And F4FR(lCount).blnChUsed Then
                        FittingDuplicated = True
                        Exit Function
                    End If
                    ' When both sides use the channel, a mismatch in either limit counts as
                    ' disagreement; equal limits move on to the next channel.
                    If (F4FL(lCount).blnChUsed And F4FR(lCount).blnChUsed) Then
                        If (F4FL(lCount).lMCL <> F4FR(lCount).lMCL) Or (F4FL(lCount).lTHR <> F4FR(lCount).lTHR) Then
                            FittingDuplicated = True
                            Exit Function
                        End If
                    End If
                Next
        End Select
        ' Reaching here means all 12 channels agree, or the experiment type is not checked.
        FittingDuplicated = False
    End Function

    ''' <summary>
    ''' Sums a delimiter-separated list of 0/1 flags into lNTurnarounds and returns True as an error
    ''' flag when a token is not 0 or 1. Example: "1 0 1 1" gives 3 and False; "1 2 1" stops at the
    ''' 2 with lNTurnarounds at 1 and returns True.
    ''' </summary>
    Function CountTurnarounds(ByRef lNTurnarounds As Integer, itemString As String, Optional delimiter As String = " ") As Boolean
        CountTurnarounds = False
        lNTurnarounds = 0
        ' Adjacent delimiters produce empty tokens, which Val reads as 0, so they count as valid
        ' zeros. An empty itemString yields a single empty token and a count of 0.
        Dim vTurnaroundList() As String = Split(itemString, delimiter)
        If Not IsNothing(vTurnaroundList) Then
            For lCount As Integer = 0 To UBound(vTurnaroundList)
                ' CInt rounds the Val result, so "0.6" counts as 1, while "1.5" rounds to 2 and is
                ' rejected.
                If CInt(Val(vTurnaroundList(lCount))) < 0 Or CInt(Val(vTurnaroundList(lCount))) > 1 Then
                    CountTurnarounds = True
                    Exit For
                End If
                lNTurnarounds = lNTurnarounds + CInt(Val(vTurnaroundList(lCount)))
            Next
        End If
    End Function

    ''' <summary>
    ''' Builds a stimulus file name by concatenating a tag/value pair for each parameter, ending in
    ''' "_" and the ear letter, in the form Dur…On…Off…Buff…CPP…Rnd…_L. StimSequence uses the name
    ''' as the key for CheckStimulationFile. A parameter that changes the signal but is missing from
    ''' the name would therefore make different stimuli share one file. Any other experiment type
    ''' returns "".
    ''' </summary>
    Function StimFileName(lEar As String, lEl As Integer, lCPP As Integer, lSIPIDelay As Double, lMD As Double,
        lSIPIPhase As Double, lAMPeriod As Integer, lSIPIPeriod As Integer, lAmp As Integer, blnAM As Integer) As String
        Dim sTemp() As String
        Select Case glExpType
            Case ExpType.FreqDisc
                ReDim sTemp(27)
                sTemp(0) = "Dur"
                sTemp(1) = TStr(gStimDur)
                sTemp(2) = "On"
                sTemp(3) = TStr(gOnRampDur)
                sTemp(4) = "Off"
                sTemp(5) = TStr(gOffRampDur)
                sTemp(6) = "Buff"
                sTemp(7) = TStr(gStimBuffer)
                sTemp(8) = "CPP"
                sTemp(9) = TStr(lCPP)
                sTemp(10) = "SIPIDel"
                ' Fractional parameters are rounded to two decimals, so values that differ only
                ' beyond the second decimal produce the same name.
                sTemp(11) = TStr(System.Math.Round(lSIPIDelay, 2))
                sTemp(12) = "MD"
                sTemp(13) = TStr(System.Math.Round(lMD, 2))
                sTemp(14) = "SIPIPh"
                sTemp(15) = TStr(System.Math.Round(lSIPIPhase, 2))
                sTemp(16) = "AMPer"
                sTemp(17) = TStr(lAMPeriod)
                sTemp(18) = "SIPIPer"
                sTemp(19) = TStr(lSIPIPeriod)
                sTemp(20) = "El"
                sTemp(21) = TStr(lEl)
                sTemp(22) = "Amp"
                sTemp(23) = TStr(lAmp)
                sTemp(24) = "Rnd"
                sTemp(25) = TStr(blnAM)
                sTemp(26) = "_"
                sTemp(27) = lEar
                StimFileName = String.Concat(sTemp)
            Case ExpType.SIPI, ExpType.AMI_CPP
                ' Stimulus sets both fades to 0 for these types, so the ramp fields become the
                ' fixed "On0Off0Buff" tag, followed by twice the buffer.
                ReDim sTemp(23)
                sTemp(0) = "Dur"
                sTemp(1) = TStr(gStimDur)
                sTemp(2) = "On0Off0Buff"
                sTemp(3) = TStr(2 * gStimBuffer)
                sTemp(4) = "CPP"
                sTemp(5) = TStr(lCPP)
                sTemp(6) = "SIPIDel"
                sTemp(7) = TStr(System.Math.Round(lSIPIDelay, 2))
                sTemp(8) = "MD"
                sTemp(9) = TStr(System.Math.Round(lMD, 2))
                sTemp(10) = "SIPIPh"
                sTemp(11) = TStr(System.Math.Round(lSIPIPhase, 2))
                sTemp(12) = "AMPer"
                sTemp(13) = TStr(lAMPeriod)
                sTemp(14) = "SIPIPer"
                sTemp(15) = TStr(lSIPIPeriod)
                sTemp(16) = "El"
                sTemp(17) = TStr(lEl)
                sTemp(18) = "Amp"
                sTemp(19) = TStr(lAmp)
                sTemp(20) = "Rnd"
                sTemp(21) = TStr(blnAM)
                sTemp(22) = "_"
                sTemp(23) = lEar
                StimFileName = String.Concat(sTemp)
            Case Else
                StimFileName = "" 'No stimulus to treat
        End Select
    End Function

    ''' <summary>
    ''' Prepares both intervals of one trial for row lRow. It fills szL1/szR1 with the left and
    ''' right file names of the first stimulus and szL2/szR2 with those of the second, generating
    ''' any file not yet present. Returns "" on success and a non-empty message on a period, limit
    ''' or generation error. It returns "" with blnEl set to True when either ear has no fitting for
    ''' the electrode, and then sets no names. lAmp is used only as the target amplitude in AMI_CPP.
    ''' </summary>
    Function StimSequence(lRow As Integer, ByRef szL1 As String, ByRef szR1 As String, ByRef szL2 As String, ByRef szR2 As String, ByRef blnEl As Boolean, Optional lAmp As Integer = 0) As String
        Dim lRandom, lElectrode, lCCL, lMCL, lCPP1, lCPP2, lSIPIFactor1, lSIPIFactor2, lMCL_R, lCCL_R As Integer
        Dim lAMPeriod1, lAMPeriod2, lSIPIPeriod1, lSIPIPeriod2, lOrder, lDR1L, lDR1R As Integer
        Dim sType1, sType2, sTemp As String
        Dim dSIPIDelay, dMD, lSIPIPhase, dRove1, dRove2 As Double
        Dim RandNum, RandNum2 As Random

        sTemp = ""
        ' Two generators are used: RandNum decides the per-stimulus Rnd flag and seeds RandNum2,
        ' which draws the amplitude roves.
        Randomize()
        RandNum = New Random()
        Randomize()
        RandNum2 = New Random(RandNum.Next())
        With ItemList
            Select Case glExpType
                Case ExpType.FreqDisc
                    lElectrode = Val((.Item(lRow, "Electrode")))
                    lCPP1 = Val(.Item(lRow, "Higher CPP"))
                    lCPP2 = Val(.Item(lRow, "Lower CPP"))
                    dSIPIDelay = Val(.Item(lRow, "SIPI Delay"))
                    dMD = Val(.Item(lRow, "Modulation Depth"))
                    lSIPIPhase = Val(.Item(lRow, "SIPI Phase"))
                    lAMPeriod1 = Val(.Item(lRow, "Higher AM Period"))
                    lAMPeriod2 = Val(.Item(lRow, "Lower AM Period"))
                    ' Order comes from the row at ItemList.ItemIndex, not from lRow.
                    lOrder = Val(.Item(.ItemIndex, "Order"))
                    lSIPIFactor1 = Val(.Item(lRow, "Higher SIPI Factor"))
                    lSIPIFactor2 = Val(.Item(lRow, "Lower SIPI Factor"))
                    lMCL = Val(.Item(lRow, "Higher AM: Amp"))
                    lMCL_R = Val(.Item(lRow, "Lower AM: Amp"))
                    ' CheckPeriodRatios makes this method return on any mismatch, so past this
                    ' point the AM periods read above are already exact multiples of their CPPs.
                    sTemp = CheckPeriodRatios(lRow)
                    If Len(sTemp) Then
                        Return sTemp
                    End If
                    'Check whether fitting for left and right ear is available
                    If Not (F4FL(lElectrode - 1).blnChUsed And F4FR(lElectrode - 1).blnChUsed) Then
                        blnEl = True
                        Return ""
                    End If
                    Randomize()
                    ' Here the rove is a fraction of the amplitude itself, and each amplitude gets
                    ' its own draw. Example: lMCL 600 with gRoveRatio 10 and a draw of 0.5 becomes
                    ' 600 + 30 = 630.
                    lMCL = lMCL + CInt(System.Math.Round(lMCL * (RandNum2.NextDouble() * 2 - 1) * gRoveRatio / 100))
                    lMCL_R = lMCL_R + CInt(System.Math.Round(lMCL_R * (RandNum2.NextDouble() * 2 - 1) * gRoveRatio / 100))
                    ' The roved values are stored in the row, and the limit checks below run on
                    ' them, so a rove that pushes an amplitude past MCL or below THR rejects the
                    ' item.
                    .Item(lRow, "Higher AM: Amp Roved") = TStr(lMCL)
                    .Item(lRow, "Lower AM: Amp Roved") = TStr(lMCL_R)
                    If lMCL > F4FL(lElectrode - 1).lMCL Or lMCL_R > F4FR(lElectrode - 1).lMCL Then
                        Return String.Concat("Item", TStr(lRow + 1), ": MCL reached.")
                    End If
                    If lMCL < F4FL(lElectrode - 1).lTHR Or lMCL_R < F4FR(lElectrode - 1).lTHR Then
                        Return String.Concat("Item", TStr(lRow + 1), ": THR reached.")
                    End If
                    ' Integer SIPI period from the SIPI factor times the AM period; factor 2 and
                    ' AM period 400 give 800.
                    lSIPIPeriod1 = System.Convert.ToInt32(System.Math.Round(lSIPIFactor1 * lAMPeriod1))
                    lSIPIPeriod2 = System.Convert.ToInt32(System.Math.Round(lSIPIFactor2 * lAMPeriod2))
                    .Item(lRow, "Higher SIPI Period") = TStr(lSIPIPeriod1 * lSIPIFactor1)
                    .Item(lRow, "Lower SIPI Period") = TStr(lSIPIPeriod2 * lSIPIFactor2)
                    ' Each interval gets a stimulus type: "LR" when the AM period equals the CPP,
                    ' otherwise "HR" without a SIPI delay and "SIPI" with one. Example: CPP 100
                    ' with AM period 100 is LR; AM period 400 with delay 0 is HR.
                    If lCPP1 = lAMPeriod1 Then
                        sType1 = "LR"
                    Else
                        If dSIPIDelay = 0 Then
                            sType1 = "HR"
                        Else
                            sType1 = "SIPI"
                        End If
                    End If
                    If lCPP2 = lAMPeriod2 Then
                        sType2 = "LR"
                    Else
                        If dSIPIDelay = 0 Then
                            sType2 = "HR"
                        Else
                            sType2 = "SIPI"
                        End If
                    End If
                    Randomize()
                    ' Rounding a value in [0, 1) away from zero yields 0 below 0.5 and 1 from 0.5
                    ' up. This fair coin becomes the Rnd field and the blnAM argument. It is drawn
                    ' again before the second stimulus, so the two intervals choose independently.
                    lRandom = Math.Round(RandNum.NextDouble, MidpointRounding.AwayFromZero)
                    ' Order 1 puts the higher pair first; any other value puts the lower pair
                    ' first and the higher pair second.
                    If lOrder = 1 Then
                        'Now create names of stimulus files for first stimulus
                        szL1 = StimFileName("L", lElectrode, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lMCL, lRandom)
                        szR1 = StimFileName("R", lElectrode, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lMCL, lRandom)
                        ' A file is generated only when CheckStimulationFile returns False for its
                        ' name; otherwise sTemp keeps its previous empty value and the existing
                        ' file is used.
                        If Not CheckStimulationFile(szL1) Then
                            sTemp = Stimulus(szL1, 0, lElectrode, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lMCL)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                        If Not CheckStimulationFile(szR1) Then
                            ' Ear 0 is left and 1 is right; in this experiment both ears use the
                            ' same electrode and amplitude.
                            sTemp = Stimulus(szR1, 1, lElectrode, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lMCL)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                    Else
                        'Now create names of stimulus files for first stimulus
                        szL1 = StimFileName("L", lElectrode, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lMCL_R, lRandom)
                        szR1 = StimFileName("R", lElectrode, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lMCL_R, lRandom)
                        If Not CheckStimulationFile(szL1) Then
                            sTemp = Stimulus(szL1, 0, lElectrode, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lMCL_R)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                        If Not CheckStimulationFile(szR1) Then
                            sTemp = Stimulus(szR1, 1, lElectrode, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lMCL_R)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                    End If
                    Randomize()
                    lRandom = Math.Round(RandNum.NextDouble, MidpointRounding.AwayFromZero)
                    If lOrder = 1 Then
                        'Now create names of stimulus files for second stimulus
                        szL2 = StimFileName("L", lElectrode, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lMCL_R, lRandom)
                        szR2 = StimFileName("R", lElectrode, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lMCL_R, lRandom)
                        If Not CheckStimulationFile(szL2) Then
                            sTemp = Stimulus(szL2, 0, lElectrode, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lMCL_R)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                        If Not CheckStimulationFile(szR2) Then
                            sTemp = Stimulus(szR2, 1, lElectrode, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lMCL_R)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                    Else
                        'Now create names of stimulus files for second stimulus
                        szL2 = StimFileName("L", lElectrode, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lMCL, lRandom)
                        szR2 = StimFileName("R", lElectrode, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lMCL, lRandom)
                        If Not CheckStimulationFile(szL2) Then
                            sTemp = Stimulus(szL2, 0, lElectrode, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lMCL)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                        If Not CheckStimulationFile(szR2) Then
                            sTemp = Stimulus(szR2, 1, lElectrode, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lMCL)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                    End If
                ' In AMI_CPP the reference always forms the first interval, using the amplitude
                ' from the "Reference: CL" cell. The target forms the second interval with lAmp,
                ' and neither amplitude is roved.
                Case ExpType.AMI_CPP
                    lElectrode = Val(.Item(lRow, "Electrode"))
                    lCPP1 = Val(.Item(lRow, "Reference CPP"))
                    lCPP2 = Val(.Item(lRow, "Target CPP"))
                    dSIPIDelay = Val(.Item(lRow, "SIPI Delay"))
                    dMD = Val(.Item(lRow, "Modulation Depth"))
                    lSIPIPhase = Val(.Item(lRow, "SIPI Phase"))
                    lAMPeriod1 = Val(.Item(lRow, "Reference AM Period"))
                    lAMPeriod2 = Val(.Item(lRow, "Target AM Period"))
                    lOrder = Val(.Item(.ItemIndex, "Order"))
                    lSIPIFactor1 = Val(.Item(lRow, "Reference SIPI Factor"))
                    lSIPIFactor2 = Val(.Item(lRow, "Target SIPI Factor"))
                    lMCL = Val(.Item(lRow, "Reference: CL"))
                    sTemp = CheckPeriodRatios(lRow)
                    If Len(sTemp) Then
                        Return sTemp
                    End If
                    'Check whether fitting for left and right ear is available
                    If Not (F4FL(lElectrode - 1).blnChUsed And F4FR(lElectrode - 1).blnChUsed) Then
                        blnEl = True
                        Return ""
                    End If
                    ' The reference amplitude is checked against the left fitting and lAmp against
                    ' the right one.
                    If lMCL > F4FL(lElectrode - 1).lMCL Or lAmp > F4FR(lElectrode - 1).lMCL Then
                        Return String.Concat("Item", TStr(lRow + 1), ": MCL reached.")
                    End If
                    If lMCL < F4FL(lElectrode - 1).lTHR Or lAmp < F4FR(lElectrode - 1).lTHR Then
                        Return String.Concat("Item", TStr(lRow + 1), ": THR reached.")
                    End If
                    lSIPIPeriod1 = System.Convert.ToInt32(System.Math.Round(lSIPIFactor1 * lAMPeriod1))
                    lSIPIPeriod2 = System.Convert.ToInt32(System.Math.Round(lSIPIFactor2 * lAMPeriod2))
                    .Item(lRow, "Reference SIPI Period") = TStr(lSIPIPeriod1 * lSIPIFactor1)
                    .Item(lRow, "Target SIPI Period") = TStr(lSIPIPeriod2 * lSIPIFactor2)
                    If lCPP1 = lAMPeriod1 Then
                        sType1 = "LR"
                    Else
                        If dSIPIDelay = 0 Then
                            sType1 = "HR"
                        Else
                            sType1 = "SIPI"
                        End If
                    End If
                    If lCPP2 = lAMPeriod2 Then
                        sType2 = "LR"
                    Else
                        If dSIPIDelay = 0 Then
                            sType2 = "HR"
                        Else
                            sType2 = "SIPI"
                        End If
                    End If
                    Randomize()
                    lRandom = Math.Round(RandNum.NextDouble, MidpointRounding.AwayFromZero)
                    'Now create names of stimulus files for first stimulus
                    szL1 = StimFileName("L", lElectrode, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lMCL, lRandom)
                    szR1 = StimFileName("R", lElectrode, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lMCL, lRandom)
                    If Not CheckStimulationFile(szL1) Then
                        sTemp = Stimulus(szL1, 0, lElectrode, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lMCL)
                    End If
                    If Len(sTemp) > 0 Then
                        Return sTemp
                    End If
                    If Not CheckStimulationFile(szR1) Then
                        sTemp = Stimulus(szR1, 1, lElectrode, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lMCL)
                    End If
                    If Len(sTemp) > 0 Then
                        Return sTemp
                    End If
                    Randomize()
                    lRandom = Math.Round(RandNum.NextDouble, MidpointRounding.AwayFromZero)
                    'Now create names of stimulus files for second stimulus
                    szL2 = StimFileName("L", lElectrode, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lAmp, lRandom)
                    szR2 = StimFileName("R", lElectrode, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lAmp, lRandom)
                    If Not CheckStimulationFile(szL2) Then
                        sTemp = Stimulus(szL2, 0, lElectrode, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lAmp)
                    End If
                    If Len(sTemp) > 0 Then
                        Return sTemp
                    End If
                    If Not CheckStimulationFile(szR2) Then
                        sTemp = Stimulus(szR2, 1, lElectrode, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lAmp)
                    End If
                    If Len(sTemp) > 0 Then
                        Return sTemp
                    End If
                ' In SIPI each ear has its own electrode and its own higher and lower amplitudes,
                ' so four amplitudes are roved and bounded.
                Case ExpType.SIPI
                    Dim lElectrodeL As Integer
                    Dim lElectrodeR As Integer
                    lElectrodeL = Val(.Item(lRow, "El L"))
                    lElectrodeR = Val(.Item(lRow, "El R"))
                    lCPP1 = Val(.Item(lRow, "Higher CPP"))
                    lCPP2 = Val(.Item(lRow, "Lower CPP"))
                    dSIPIDelay = Val(.Item(lRow, "SIPI Delay"))
                    dMD = Val(.Item(lRow, "Modulation Depth"))
                    lSIPIPhase = Val(.Item(lRow, "SIPI Phase"))
                    lAMPeriod1 = Val(.Item(lRow, "Higher AM Period"))
                    lAMPeriod2 = Val(.Item(lRow, "Lower AM Period"))
                    lOrder = Val(.Item(.ItemIndex, "Order"))
                    lSIPIFactor1 = Val(.Item(lRow, "Higher SIPI Factor"))
                    lSIPIFactor2 = Val(.Item(lRow, "Lower SIPI Factor"))
                    lMCL = Val(.Item(lRow, "Higher AM: Amp L"))
                    lMCL_R = Val(.Item(lRow, "Lower AM: Amp L"))
                    lCCL = Val(.Item(lRow, "Higher AM: Amp R"))
                    lCCL_R = Val(.Item(lRow, "Lower AM: Amp R"))
                    sTemp = CheckPeriodRatios(lRow)
                    If Len(sTemp) Then
                        Return sTemp
                    End If
                    'Check whether fitting for left and right ear is available
                    If Not (F4FL(lElectrodeL - 1).blnChUsed And F4FR(lElectrodeR - 1).blnChUsed) Then
                        blnEl = True
                        Return ""
                    End If
                    'Roving of amplitude
                    Randomize()
                    ' dRove1 is shared by both higher amplitudes and dRove2 by both lower ones, so
                    ' the two ears move together within each interval.
                    dRove1 = RandNum2.NextDouble() * 2 - 1
                    dRove2 = RandNum2.NextDouble() * 2 - 1
                    ' Unlike FreqDisc, the rove here is a fraction of each ear's dynamic range
                    ' (MCL minus THR). Example: left MCL 800 and THR 300 give 500, so gRoveRatio
                    ' 10 with dRove1 0.4 adds 20 to the left higher amplitude.
                    lDR1L = F4FL(lElectrodeL - 1).lMCL - F4FL(lElectrodeL - 1).lTHR
                    lDR1R = F4FR(lElectrodeR - 1).lMCL - F4FR(lElectrodeR - 1).lTHR
                    lMCL = lMCL + CInt(System.Math.Round(lDR1L * dRove1 * gRoveRatio / 100))
                    lMCL_R = lMCL_R + CInt(System.Math.Round(lDR1L * dRove2 * gRoveRatio / 100))
                    lCCL = lCCL + CInt(System.Math.Round(lDR1R * dRove1 * gRoveRatio / 100))
                    lCCL_R = lCCL_R + CInt(System.Math.Round(lDR1R * dRove2 * gRoveRatio / 100))
                    .Item(lRow, "Higher AM: Amp Roved L") = TStr(lMCL)
                    .Item(lRow, "Lower AM: Amp Roved L") = TStr(lMCL_R)
                    .Item(lRow, "Higher AM: Amp Roved R") = TStr(lCCL)
                    .Item(lRow, "Lower AM: Amp Roved R") = TStr(lCCL_R)
                    ' Every roved amplitude is checked against the limits of its own ear and
                    ' electrode.
                    If lMCL > F4FL(lElectrodeL - 1).lMCL Or lMCL_R > F4FL(lElectrodeL - 1).lMCL Or lCCL > F4FR(lElectrodeR - 1).lMCL Or lCCL_R > F4FR(lElectrodeR - 1).lMCL Then
                        Return String.Concat("Item", TStr(lRow + 1), ": MCL reached.")
                    End If
                    If lMCL < F4FL(lElectrodeL - 1).lTHR Or lMCL_R < F4FL(lElectrodeL - 1).lTHR Or lCCL < F4FR(lElectrodeR - 1).lTHR Or lCCL_R < F4FR(lElectrodeR - 1).lTHR Then
                        Return String.Concat("Item", TStr(lRow + 1), ": THR reached.")
                    End If
                    lSIPIPeriod1 = System.Convert.ToInt32(System.Math.Round(lSIPIFactor1 * lAMPeriod1))
                    lSIPIPeriod2 = System.Convert.ToInt32(System.Math.Round(lSIPIFactor2 * lAMPeriod2))
                    .Item(lRow, "Higher SIPI Period") = TStr(lSIPIPeriod1 * lSIPIFactor1)
                    .Item(lRow, "Lower SIPI Period") = TStr(lSIPIPeriod2 * lSIPIFactor2)
                    If lCPP1 = lAMPeriod1 Then
                        sType1 = "LR"
                    Else
                        If dSIPIDelay = 0 Then
                            sType1 = "HR"
                        Else
                            sType1 = "SIPI"
                        End If
                    End If
                    If lCPP2 = lAMPeriod2 Then
                        sType2 = "LR"
                    Else
                        If dSIPIDelay = 0 Then
                            sType2 = "HR"
                        Else
                            sType2 = "SIPI"
                        End If
                    End If
                    Randomize()
                    lRandom = Math.Round(RandNum.NextDouble, MidpointRounding.AwayFromZero)
                    If lOrder = 1 Then
                        'Now create names of stimulus files for first stimulus
                        szL1 = StimFileName("L", lElectrodeL, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lMCL, lRandom)
                        ' Left and right files differ in electrode and amplitude, so each ear gets
                        ' its own name.
                        szR1 = StimFileName("R", lElectrodeR, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lCCL, lRandom)
                        If Not CheckStimulationFile(szL1) Then
                            sTemp = Stimulus(szL1, 0, lElectrodeL, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lMCL)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                        If Not CheckStimulationFile(szR1) Then
                            sTemp = Stimulus(szR1, 1, lElectrodeR, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lCCL)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                    Else
                        'Now create names of stimulus files for first stimulus -> lower
                        szL1 = StimFileName("L", lElectrodeL, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lMCL_R, lRandom)
                        szR1 = StimFileName("R", lElectrodeR, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lCCL_R, lRandom)
                        If Not CheckStimulationFile(szL1) Then
                            sTemp = Stimulus(szL1, 0, lElectrodeL, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lMCL_R)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                        If Not CheckStimulationFile(szR1) Then
                            sTemp = Stimulus(szR1, 1, lElectrodeR, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lCCL_R)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                    End If
                    Randomize()
                    lRandom = Math.Round(RandNum.NextDouble, MidpointRounding.AwayFromZero)
                    If lOrder = 1 Then
                        'Now create names of stimulus files for second stimulus -> lower
                        szL2 = StimFileName("L", lElectrodeL, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lMCL_R, lRandom)
                        szR2 = StimFileName("R", lElectrodeR, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIPeriod2, lCCL_R, lRandom)
                        If Not CheckStimulationFile(szL2) Then
                            sTemp = Stimulus(szL2, 0, lElectrodeL, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lMCL_R)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                        If Not CheckStimulationFile(szR2) Then
                            sTemp = Stimulus(szR2, 1, lElectrodeR, sType2, lCPP2, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod2, lSIPIFactor2, lRandom, lCCL_R)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                    Else
                        'Now create names of stimulus files for second stimulus
                        szL2 = StimFileName("L", lElectrodeL, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lMCL, lRandom)
                        szR2 = StimFileName("R", lElectrodeR, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIPeriod1, lCCL, lRandom)
                        If Not CheckStimulationFile(szL2) Then
                            sTemp = Stimulus(szL2, 0, lElectrodeL, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lMCL)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                        If Not CheckStimulationFile(szR2) Then
                            sTemp = Stimulus(szR2, 1, lElectrodeR, sType1, lCPP1, dSIPIDelay, dMD, lSIPIPhase, lAMPeriod1, lSIPIFactor1, lRandom, lCCL)
                        End If
                        If Len(sTemp) > 0 Then
                            Return sTemp
                        End If
                    End If
            End Select
        End With
        ' Reached when every needed file exists or was built, or when glExpType matches none of
        ' the cases; sTemp is then "".
        Return sTemp
    End Function

    ''' <summary>
    ''' Generates one stimulus file for one ear. It fills gstLeft (lEar 0) or gstRight (lEar 1) from
    ''' the arguments and globals, opens the stimulus with NewStimulus, computes the signal with
    ''' MatlabStimulus, writes it with AssembleStimulus and finishes with CloseStimulus. Returns ""
    ''' on success or the first error message. The ear's output status is raised to 1 only after
    ''' NewStimulus succeeds, and it is lowered again on every later path.
    ''' </summary>
    Function Stimulus(szFileName As String, lEar As Integer, lEl As Integer, lStimType As String, lCPP As Integer, lSIPIDelay As Double, lMD As Double, lSIPIPhase As Double, lAMPeriod As Integer, lSIPIFactor As Integer, blnAM As Integer, lAmp As Integer) As String
        Dim sTemp1, sTemp2, sMsgbody As String
        'Decide which ear to use
        Select Case lEar
            Case 0
                If IsNothing(gfreqParL) Then
                    Return "Settings/Signal: Fitting file values for the left ear are missing. Check Signal tab!"
                End If
                gstLeft.szStimFile = szFileName
                gstLeft.freqPar = gfreqParL
                gstLeft.lElectrode = lEl
                ' Times are converted to counts of sTimeBase and rounded. With sTimeBase 10, a CPP
                ' of 100 gives a pulse period of 10, and an offset of 55 gives 6 because 5.5
                ' rounds to even.
                gstLeft.lPulsePeriod = System.Math.Round(lCPP / gstLeft.sTimeBase)
                gstLeft.lOffset = System.Math.Round(glOffsetL / gstLeft.sTimeBase)
                Select Case glExpType
                    Case ExpType.FreqDisc
                        ' Ramp durations and gStimDur are scaled by 1000 before dividing, so they
                        ' are in a unit 1000 times larger than CPP; a 0.05 ramp with sTimeBase 10
                        ' gives 5.
                        gstLeft.lFadeIn = System.Math.Round(1000 * gOnRampDur / gstLeft.sTimeBase)
                        gstLeft.lFadeOut = System.Math.Round(1000 * gOffRampDur / gstLeft.sTimeBase)
                        ' For FreqDisc the amplitude is written into the electrode's entry of
                        ' freqPar before NewStimulus receives the record.
                        gstLeft.freqPar(lEl - 1).sAmp = lAmp
                    Case ExpType.SIPI, ExpType.AMI_CPP 'On the matlab routine only one sample is used to on and offtime -> whole duration can be muliplied by 2
                        gstLeft.lFadeIn = 0
                        gstLeft.lFadeOut = 0
                End Select
                ' Example: gStimDur 0.5 with sTimeBase 10 gives 50 pulses.
                gstLeft.lPulseNr = System.Math.Round(1000 * gStimDur / gstLeft.sTimeBase)
                ' A failure here returns before the output status is raised, so nothing needs
                ' resetting.
                sMsgbody = NewStimulus(gstLeft)
            Case 1
                If IsNothing(gfreqParR) Then
                    Return "Settings/Signal: Fitting file values for the right ear are missing. Check Signal tab!"
                End If
                gstRight.szStimFile = szFileName
                gstRight.freqPar = gfreqParR
                gstRight.lElectrode = lEl
                gstRight.lPulsePeriod = System.Math.Round(lCPP / gstRight.sTimeBase)
                gstRight.lOffset = System.Math.Round(glOffsetR / gstRight.sTimeBase)
                Select Case glExpType
                    Case ExpType.FreqDisc
                        gstRight.lFadeIn = System.Math.Round(1000 * gOnRampDur / gstRight.sTimeBase)
                        gstRight.lFadeOut = System.Math.Round(1000 * gOffRampDur / gstRight.sTimeBase)
                        gstRight.freqPar(lEl - 1).sAmp = lAmp
                    Case ExpType.SIPI, ExpType.AMI_CPP
                        gstRight.lFadeIn = 0
                        gstRight.lFadeOut = 0
                End Select
                gstRight.lPulseNr = System.Math.Round(1000 * gStimDur / gstRight.sTimeBase)
                sMsgbody = NewStimulus(gstRight)
            Case Else
                Return "Unknown ear type. Only 0 and 1 are permitted."
        End Select
        If Len(sMsgbody) Then
            Return sMsgbody
        End If
        ' The output status is set to 1 before the signal routine and reset to 0 after
        ' assembly or on an error.
        frmMain.SetOutputStatus(lEar, 1)
        Select Case glExpType
            Case ExpType.FreqDisc
                ' The AM period is divided by 1000 and rounded to two decimals, so 1000 becomes 1
                ' and 1234 becomes 1.23.
                sMsgbody = MatlabStimulus("DualTiming_Stim", "DualTimingLoudness", 0, lStimType, gStimBuffer, 0, lMD, lSIPIFactor, lSIPIDelay, lSIPIPhase, 0, 0, System.Math.Round(lAMPeriod / 1000, 2), 0, 0, 0, blnAM)
            Case ExpType.SIPI, ExpType.AMI_CPP
                ' Amplitude and Rnd flag are packed as 8-element column vectors with only the
                ' first entry set; lAmp 600 gives "[600;0;0;0;0;0;0;0]".
                sTemp1 = "[" + TStr(lAmp) + ";0;0;0;0;0;0;0]"
                sTemp2 = "[" + TStr(blnAM) + ";0;0;0;0;0;0;0]"
                ' lEar and 1 - lEar are passed as a pair of flags: (0, 1) for left and (1, 0) for
                ' right.
                sMsgbody = MatlabStimulus("RhySeg_Stim", lStimType, lSIPIFactor, lSIPIDelay, lSIPIPhase, lEar, 2 * gStimDur, 1, 1, lMD, lEl, 0, 1 - lEar, System.Math.Round(lAMPeriod / 1000, 2), System.Math.Round(lAMPeriod / 1000, 2), sTemp1, "[0;0;0;0;0;0;0;0]", sTemp2)
        End Select

        ' On a script error the status is lowered and the stimulus closed, but the close result is
        ' dropped so that the script's message is returned.
        If Len(sMsgbody) Then
            frmMain.SetOutputStatus(lEar, 0)
            CloseStimulus()
            Return sMsgbody
        End If
        'Stimulus is assembled
        sMsgbody = AssembleStimulus(gblnShowStimulus)
        If Len(sMsgbody) Then
            frmMain.SetOutputStatus(lEar, 0)
            CloseStimulus()
            Return sMsgbody
        End If
        frmMain.SetOutputStatus(lEar, 0)
        ' The close result becomes the method's result, so a non-empty message from CloseStimulus
        ' also reports failure.
        Return CloseStimulus()
    End Function

End Module
