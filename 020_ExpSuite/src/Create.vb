''' <summary>
''' Builds the stimulus files for one row of the item list: a reference and a target sequence for
''' each ear, four files in all. CreateStimSequence reads and roves the row's amplitudes, checks
''' them against each electrode's THR and MCL, and writes the averaged roved values back into the
''' row. It then names each file with CreateStimFileName and calls CreateStimulus only when
''' STIM.CheckStimulationFile reports that the file is not there yet. CreateStimulus fills the
''' shared gstLeft or gstRight structure and runs STIM.NewStimulus, MatlabStimulus, AssembleStimulus
''' and CloseStimulus in that order. Every function reports failure as a non-empty message string
''' and success as "".
''' </summary>
Module Create

    ''' <summary>
    ''' The four file names are filled in the order left reference, right reference, left target,
    ''' right target; after the first failure, the names not yet reached keep whatever the caller
    ''' passed in.
    ''' </summary>
    Function CreateStimSequence(ByVal lRow As Integer, _
                    ByRef szLRef As String, ByRef szRRef As String, _
                    ByRef szLTar As String, ByRef szRTar As String) As String
        ' creates the files for one stimulus sequence for each channel (left and right, reference and target)
        ' provided by line lRow
        ' the names of the 4 files are returned in szLRef, szRRef, szLTar and szRTar
        ' if the file exists, the name is returned but no stimulus sequence is generated
        ' returns an error in case of failure
        ' returns "" and the file names in case of success

        Dim lNPulses As Integer, lNRamped As Integer
        Dim lOrder As Integer
        Dim lRefAmpR As Integer, lRefAmpL As Integer
        Dim lTarAmpR As Integer, lTarAmpL As Integer
        Dim lTarRate As Integer

        Dim szErr As String

        Dim lRangeL As Integer
        Dim lRangeR As Integer

        szErr = ""

        Randomize()
        Dim rng As New Random()

        'now converting and checking the stimulus parameters for mistakes:

        Dim i1 As clsItemList = ItemList
        ' Only experiment type 0 reads the row; for any other glExpType the amplitudes, pulse
        ' counts and target rate stay 0 for the file steps below.
        Select Case glExpType
            Case 0
                If (i1.Item(lRow, "Reference Amp") = "") Then szErr = szErr & "No Reference Amp specified." & vbNewLine
                If (i1.Item(lRow, "Target Amp") = "") Then szErr = szErr & "No Target Amp specified." & vbNewLine

                ' Missing amplitudes are reported together and stop the function before any
                ' roving, so no range lookup is done on empty input.
                If (Len(szErr) > 0) Then
                    CreateStimSequence = szErr
                    Exit Function
                End If

                ' Electrode numbers are 1-based while the fitting arrays are indexed from 0; the
                ' range is MCL minus THR for that electrode.
                lRangeL = F4FL(glElectrodeL - 1).lMCL - F4FL(glElectrodeL - 1).lTHR
                lRangeR = F4FR(glElectrodeR - 1).lMCL - F4FR(glElectrodeR - 1).lTHR

                Randomize()
                ' The rove half-width is gRoveRatio percent of the range, and Next's upper bound
                ' is exclusive, so the offset lies in -k..k; e.g. MCL 200, THR 100, gRoveRatio 10
                ' gives k = 10, and a Reference Amp of 150 becomes 140..160. Each ear and each of
                ' reference/target draws its own offset.
                lRefAmpL = CInt(Val(i1.Item(lRow, "Reference Amp"))) + rng.Next(-CInt(lRangeL * gRoveRatio / 100), CInt(lRangeL * gRoveRatio / 100) + 1)

                Randomize()
                lRefAmpR = CInt(Val(i1.Item(lRow, "Reference Amp"))) + rng.Next(-CInt(lRangeR * gRoveRatio / 100), CInt(lRangeR * gRoveRatio / 100) + 1)

                Randomize()
                lTarAmpL = CInt(Val(i1.Item(lRow, "Target Amp"))) + rng.Next(-CInt(lRangeL * gRoveRatio / 100), CInt(lRangeL * gRoveRatio / 100) + 1)

                Randomize()
                lTarAmpR = CInt(Val(i1.Item(lRow, "Target Amp"))) + rng.Next(-CInt(lRangeR * gRoveRatio / 100), CInt(lRangeR * gRoveRatio / 100) + 1)

                ' All eight limit checks run before returning, so one message lists every roved
                ' amplitude outside its electrode's THR..MCL window.
                If (F4FL(glElectrodeL - 1).lMCL < lRefAmpL) Then _
                            szErr = szErr & "Roved Ref. Amp (=" & TStr(lRefAmpL) & ") must not exceed left-electrode MCL (=" & TStr(F4FL(glElectrodeL - 1).lMCL) & ")." & vbNewLine
                If (F4FL(glElectrodeL - 1).lTHR > lRefAmpL) Then _
                           szErr = szErr & "Roved Ref. Amp (=" & TStr(lRefAmpL) & ") must be at least at left-electrode THR (=" & TStr(F4FL(glElectrodeL - 1).lTHR) & ")." & vbNewLine
                If (F4FR(glElectrodeR - 1).lMCL < lRefAmpR) Then _
                            szErr = szErr & "Roved Ref. Amp (=" & TStr(lRefAmpR) & ") must not exceed right-electrode MCL (=" & TStr(F4FR(glElectrodeR - 1).lMCL) & ")." & vbNewLine
                If (F4FR(glElectrodeR - 1).lTHR > lRefAmpR) Then _
                           szErr = szErr & "Roved Ref. Amp (=" & TStr(lRefAmpR) & ") must be at least at right-electrode THR (=" & TStr(F4FR(glElectrodeR - 1).lTHR) & ")." & vbNewLine

                If (F4FL(glElectrodeL - 1).lMCL < lTarAmpL) Then _
                            szErr = szErr & "Roved Tar. Amp (=" & TStr(lTarAmpL) & ") must not exceed left-electrode MCL (=" & TStr(F4FL(glElectrodeL - 1).lMCL) & ")." & vbNewLine
                If (F4FL(glElectrodeL - 1).lTHR > lTarAmpL) Then _
                           szErr = szErr & "Roved Tar. Amp (=" & TStr(lTarAmpL) & ") must be at least at left-electrode THR (=" & TStr(F4FL(glElectrodeL - 1).lTHR) & ")." & vbNewLine
                If (F4FR(glElectrodeR - 1).lMCL < lTarAmpR) Then _
                            szErr = szErr & "Roved Tar. Amp (=" & TStr(lTarAmpR) & ") must not exceed right-electrode MCL (=" & TStr(F4FR(glElectrodeR - 1).lMCL) & ")." & vbNewLine
                If (F4FR(glElectrodeR - 1).lTHR > lTarAmpR) Then _
                           szErr = szErr & "Roved Tar. Amp (=" & TStr(lTarAmpR) & ") must be at least at right-electrode THR (=" & TStr(F4FR(glElectrodeR - 1).lTHR) & ")." & vbNewLine

                If (Len(szErr) <> 0) Then
                    CreateStimSequence = szErr
                    Exit Function
                End If

                ' The row shows the mean of the left and right roved amplitudes rounded to one
                ' decimal, e.g. 145 and 152 give 148.5.
                i1.Item(lRow, "Roved Ref. Amp") = TStr(System.Math.Round((lRefAmpL + lRefAmpR) / 2, 1))
                i1.Item(lRow, "Roved Tar. Amp") = TStr(System.Math.Round((lTarAmpL + lTarAmpR) / 2, 1))

                lNPulses = CInt(Val(i1.Item(lRow, "# Pulses")))
                lNRamped = CInt(Val(i1.Item(lRow, "# Ramped Pulses")))

                ' More ramped pulses than pulses is not an error: the count is clamped and the
                ' row's Description records the change.
                If (lNRamped > lNPulses) Then
                    lNRamped = lNPulses
                    i1.Item(lRow, "Description") = "# Ramped Pulses > # Pulses: # Ramped Pulses set to # Pulses"
                    i1.SetOptimalColWidth()
                End If
                ' The target rate is the global pulse rate shifted by Rate Difference percent,
                ' e.g. 1000 pps with 10 gives 1100; reference files always use gPulseRate.
                lTarRate = System.Math.Round(gPulseRate * (1.0# + Val(i1.Item(lRow, "Rate Difference")) / 100))
                lOrder = CInt(Val(i1.Item(lRow, "Order")))
        End Select
        i1 = Nothing
        '   Now that the non-channel - specific parameters are fine, create the stimulus

        '   Write the files

        '   Left RefAmp

        szLRef = CreateStimFileName(gPulseRate, glElectrodeL, gStimRep, gRepPeriod, lNPulses, lNRamped, lRefAmpL, "L")
        ' If the file already exists, szErr stays "" and the existing file is reused;
        ' CreateStimulus may also replace szLRef with the name stored in gstLeft.
        If Not (STIM.CheckStimulationFile(szLRef)) Then szErr = CreateStimulus(szLRef, 0, gPulseRate, gStimRep, gRepPeriod, lNPulses, lNRamped, lRefAmpL)

        ' Len of a non-empty message is non-zero, which VB treats as True.
        If Len(szErr) Then
            CreateStimSequence = szErr
            Exit Function
        End If

        '   Right RefAmp

        szRRef = CreateStimFileName(gPulseRate, glElectrodeR, gStimRep, gRepPeriod, lNPulses, lNRamped, lRefAmpR, "R")
        If Not (STIM.CheckStimulationFile(szRRef)) Then szErr = CreateStimulus(szRRef, 1, gPulseRate, gStimRep, gRepPeriod, lNPulses, lNRamped, lRefAmpR)
        If Len(szErr) Then
            CreateStimSequence = szErr
            Exit Function
        End If

        '   Left Target Amp

        szLTar = CreateStimFileName(lTarRate, glElectrodeL, gStimRep, gRepPeriod, lNPulses, lNRamped, lTarAmpL, "L")
        If Not (STIM.CheckStimulationFile(szLTar)) Then szErr = CreateStimulus(szLTar, 0, lTarRate, gStimRep, gRepPeriod, lNPulses, lNRamped, lTarAmpL)
        If Len(szErr) Then
            CreateStimSequence = szErr
            Exit Function
        End If

        '   Right Target Amp

        szRTar = CreateStimFileName(lTarRate, glElectrodeR, gStimRep, gRepPeriod, lNPulses, lNRamped, lTarAmpR, "R")
        If Not (STIM.CheckStimulationFile(szRTar)) Then szErr = CreateStimulus(szRTar, 1, lTarRate, gStimRep, gRepPeriod, lNPulses, lNRamped, lTarAmpR)
        If Len(szErr) Then
            CreateStimSequence = szErr
            Exit Function
        End If

        CreateStimSequence = ""
    End Function


    ''' <summary>
    ''' Every parameter, plus the ear letter, goes into the name, so identical parameters give the
    ''' same name and the existence check in CreateStimSequence can reuse a file made earlier.
    ''' </summary>
    Function CreateStimFileName(ByVal lRate As Integer, ByVal lEl As Integer, ByVal lStimRep As Integer, ByVal lRepPeriod As Integer, ByVal lNPulses As Integer, ByVal lNRamped As Integer, ByVal lAmp As Integer, ByVal lCh As String) As String
        '   helper function to create the stimulus file name

        CreateStimFileName = "PulseRate" & TStr(lRate) & "El#" & TStr(lEl) & "StimRep" & TStr(lStimRep) & _
                                "RepPeriod" & TStr(lRepPeriod) & "#Pulses" & TStr(lNPulses) & _
                                "#RampedPulses" & TStr(lNRamped) & "Amp" & TStr(lAmp) & "_" & lCh
    End Function


    ''' <summary>
    ''' Channel 0 works on gstLeft and channel 1 on gstRight; these globals keep the values set here
    ''' after the call returns.
    ''' </summary>
    Function CreateStimulus(ByRef szStimName As String, ByVal lCh As Integer, ByVal lRate As Integer, ByVal lStimRep As Integer, ByVal lRepPeriod As Integer, ByVal lNPulses As Integer, ByVal lNRamped As Integer, ByVal lAmp As Integer) As String
        '   function to create a stimulus and write it

        '   call this subroutine with lCh = 0 for LEFT and lCh = 1 for RIGHT

        Dim lRepPeriodTB As Integer
        Dim szDummy As String

        szDummy = ""

        Select Case lCh
            Case 0
                gstLeft.szStimFile = szStimName
                ' Only the amplitude of the selected electrode is overwritten below, and its index
                ' is the electrode number minus 1.
                gstLeft.freqPar = gfreqParL
                gstLeft.lElectrode = glElectrodeL
                gstLeft.lPulseNr = lNPulses
                ' The pulse period is expressed in time-base units: 1000000 / (rate * sTimeBase);
                ' e.g. 1000 pps with sTimeBase 2 gives 500.
                gstLeft.lPulsePeriod = 1000000 / (lRate * gstLeft.sTimeBase)
                ' The offset is converted into the same time-base units as the pulse period.
                gstLeft.lOffset = glOffsetL / gstLeft.sTimeBase
                gstLeft.lFadeIn = lNRamped
                gstLeft.freqPar(glElectrodeL - 1).sAmp = lAmp

                '   prepare stimulus parameters
                lRepPeriodTB = 1000 * lRepPeriod / gstLeft.sTimeBase

                ' The repetition period is scaled by 1000 into time-base units just before, e.g.
                ' 500 with sTimeBase 2 gives 250000, and it is passed to MatlabStimulus further
                ' down.
                szDummy = STIM.NewStimulus(gstLeft)
                frmMain.SetStatus("Stimulus for the left ear: " & szStimName)
            Case 1
                gstRight.szStimFile = szStimName
                gstRight.freqPar = gfreqParR
                gstRight.lElectrode = glElectrodeR
                gstRight.lPulseNr = lNPulses
                gstRight.lPulsePeriod = 1000000 / (lRate * gstRight.sTimeBase)
                gstRight.lOffset = glOffsetR / gstRight.sTimeBase
                gstRight.lFadeIn = lNRamped
                gstRight.freqPar(glElectrodeR - 1).sAmp = lAmp

                '   prepare stimulus parameters
                lRepPeriodTB = 1000 * lRepPeriod / gstRight.sTimeBase

                szDummy = STIM.NewStimulus(gstRight)
                frmMain.SetStatus("Stimulus for the right ear: " & szStimName)

            ' An unknown channel returns before the output status is touched and before any STIM
            ' call.
            Case Else

                szDummy = "Unknown channel # (only 0=left and 1=right allowed)."

        End Select

        If Len(szDummy) Then
            CreateStimulus = szDummy
            Exit Function
        End If

        ' The channel's output status is 1 only while the stimulus is being built; each later exit
        ' path resets it to 0 and closes the stimulus.
        frmMain.SetOutputStatus(lCh, 1)
        szDummy = STIM.MatlabStimulus("PitchAdaptStim", lStimRep, lRepPeriodTB)
        If Len(szDummy) Then
            frmMain.SetOutputStatus(lCh, 0)
            STIM.CloseStimulus()
            CreateStimulus = szDummy
            Exit Function
        End If

        ' Assembly runs only after MatlabStimulus succeeded and uses the stimulus opened by
        ' NewStimulus.
        szDummy = STIM.AssembleStimulus(gblnShowStimulus)
        If Len(szDummy) Then
            frmMain.SetOutputStatus(lCh, 0)
            STIM.CloseStimulus()
            CreateStimulus = szDummy
            Exit Function
        End If

        frmMain.SetOutputStatus(lCh, 0)
        ' The caller's name is replaced by the file name held in the channel structure after
        ' assembly, so CreateStimSequence receives that value through its ByRef argument.
        If lCh = 0 Then
            szStimName = gstLeft.szStimFile
        Else
            szStimName = gstRight.szStimFile
        End If
        ' The stimulus is also closed on success, so the next call starts again with NewStimulus.
        STIM.CloseStimulus()

        CreateStimulus = ""
    End Function
End Module
