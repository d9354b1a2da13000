' Builds the left and right stimulus files for one row of the rhythm segregation item list.
' CreateStimSequence reads and checks the row's columns against the per-electrode fitting data in
' F4FL and F4FR, and randomly roves four target and four distractor amplitudes. It then gets a
' name for each ear from CreateStimFileName and, when STIM.CheckStimulationFile returns False for
' that name, calls CreateStimulus. CreateStimulus fills gstLeft or gstRight and drives STIM
' through NewStimulus, MatlabStimulus, AssembleStimulus and CloseStimulus. Each function returns
' an empty string on success and a message on failure, and callers stop at the first message; the
' right ear is only built after the left one succeeds.
Option Strict Off
Option Explicit On

Module Create
    
    ' Creates the stimulus for the (Rythm-) Segregation test previously selected.
    ' Returns stimulus files in szL and szR.
    Function CreateStimSequence(ByVal lRow As Integer, ByRef szL As String, ByRef szR As String) As String
        
        ' Each amplitude array has four entries (indices 0 to 3), one roved level per slot, and
        ' all four go into the file name and the amplitude strings.
        Dim lLeftAmp(3) As Integer
        Dim lLeftDisAmp(3) As Integer
        Dim lRightAmp(3) As Integer
        Dim lRightDisAmp(3) As Integer

        Dim szCarrier As String
        Dim R As Double
        Dim X As Double
        Dim Y As Double

        Dim lLeftCarrier As Integer
        Dim lLeftDistractor As Integer
        Dim lRightCarrier As Integer
        Dim lRightDistractor As Integer
        Dim szLAmp As String
        Dim szLDisAmp As String
        Dim blnDisFirst As Boolean
        Dim dblLAC As Double
        Dim dblLDC As Double
        Dim dblTarAM As Double
        Dim dblDisAM As Double
        Dim lITDus As Integer
        Dim lLevIndex As Integer
        Dim lOrderITDms As Integer
        Dim lOrderRateHZ As Integer
        Dim szRAmp As String
        Dim szRDisAmp As String
        ' Eight random flags of 0 or 1. They are turned into szCarrier for CreateStimulus and also
        ' become the LenRove part of the file name.
        Dim iDummy(7) As Integer
        Dim lLeftCarrier_Renamed As Integer
        Dim lLeftDistractor_Renamed As Integer
        Dim lRightCarrier_Renamed As Integer
        Dim lRightDistractor_Renamed As Integer
        Dim h As Integer
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim lLeftMCL As Integer
        Dim rMCL As Integer
        Dim lDLeftMCL As Integer
        Dim lDrightMCL As Integer
        Dim l As Integer
        Dim m As Integer
        Dim n As Integer
        Dim o As Integer
        Dim p As Integer

        CreateStimSequence = ""

        Randomize()
        Dim rnd As New System.Random

        With ItemList

            For h = 0 To 7
                Randomize()
                ' NextDouble is in [0, 1), so rounding half away from zero gives 0 for values
                ' below 0.5 and 1 from 0.5 upward.
                iDummy(h) = CInt(System.Math.Round(rnd.NextDouble, System.MidpointRounding.AwayFromZero))
            Next h

            ' Create Carrier File Name for Reference
            szCarrier = "["
            ' Gives a bracketed, semicolon-separated list, for example [0;1;1;0;0;1;0;1].
            For j = 0 To UBound(iDummy)
                szCarrier = szCarrier & TStr(iDummy(j))
                
                If j < UBound(iDummy) Then
                    szCarrier = szCarrier & ";"
                End If
                
            Next j
            szCarrier = szCarrier & "]"

            ' Every required column is tested before returning, so the message lists all empty
            ' fields at once rather than only the first.
            If (.Item(lRow, "ITD") = "") Then
                CreateStimSequence = CreateStimSequence & "No ITD specified." & vbNewLine
            End If

            If (.Item(lRow, "Order ITD") = "") Then
                CreateStimSequence = CreateStimSequence & "No Order ITD specified." & vbNewLine
            End If

            If (.Item(lRow, "Higher AM Period") = "") Then
                CreateStimSequence = CreateStimSequence & "No Higher AM Period specified." & vbNewLine
            End If

            If (.Item(lRow, "Lower AM Period") = "") Then
                CreateStimSequence = CreateStimSequence & "No Lower AM Period specified." & vbNewLine
            End If

            If (.Item(lRow, "Order Rate") = "") Then
                CreateStimSequence = CreateStimSequence & "No Order Rate specified." & vbNewLine
            End If

            If (.Item(lRow, "Rhythm Number") = "") Then
                CreateStimSequence = CreateStimSequence & "No Rhythm Number specified." & vbNewLine
            End If

            If (.Item(lRow, "Target El L") = "") Then
                CreateStimSequence = CreateStimSequence & "No Target El L specified." & vbNewLine
            End If

            If (.Item(lRow, "Distractor El L") = "") Then
                CreateStimSequence = CreateStimSequence & "No Distractor El L specified." & vbNewLine
            End If

            If (.Item(lRow, "Target El R") = "") Then
                CreateStimSequence = CreateStimSequence & "No Target El R specified." & vbNewLine
            End If

            If (.Item(lRow, "Distractor El R") = "") Then
                CreateStimSequence = CreateStimSequence & "No Distractor El R specified." & vbNewLine
            End If

            If (.Item(lRow, "Target Amp L") = "") Then
                CreateStimSequence = CreateStimSequence & "No Target Amp L specified." & vbNewLine
            End If

            If (.Item(lRow, "Target Amp R") = "") Then
                CreateStimSequence = CreateStimSequence & "No Target Amp R specified." & vbNewLine
            End If

            If (.Item(lRow, "Distractor Amp L") = "") Then
                CreateStimSequence = CreateStimSequence & "No Distractor Amp L specified." & vbNewLine
            End If

            If (.Item(lRow, "Distractor Amp R") = "") Then
                CreateStimSequence = CreateStimSequence & "No Distractor Amp R specified." & vbNewLine
            End If

            If (Len(CreateStimSequence) > 0) Then
                Exit Function
            End If

            ' Val parses only the leading number of a cell, so trailing text is ignored and
            ' non-numeric text gives 0. With Option Strict Off the Double is narrowed implicitly
            ' to Integer.
            lLeftCarrier = Val(.Item(lRow, "Target Amp L"))
            lRightCarrier = Val(.Item(lRow, "Target Amp R"))
            lLeftDistractor = Val(.Item(lRow, "Distractor Amp L"))
            lRightDistractor = Val(.Item(lRow, "Distractor Amp R"))
            lOrderITDms = Val(.Item(lRow, "Order ITD"))
            lOrderRateHZ = Val(.Item(lRow, "Order Rate"))
            lITDus = Val(.Item(lRow, "ITD"))
            dblLAC = CDbl((Val(.Item(lRow, "Higher AM Period"))))
            dblLDC = CDbl((Val(.Item(lRow, "Lower AM Period"))))
            lLevIndex = Val(.Item(lRow, "Rhythm Number"))
            lLeftCarrier_Renamed = Val(.Item(lRow, "Target El L"))
            lLeftDistractor_Renamed = Val(.Item(lRow, "Distractor El L"))
            lRightCarrier_Renamed = Val(.Item(lRow, "Target El R"))
            lRightDistractor_Renamed = Val(.Item(lRow, "Distractor El R"))

            ' Converts each AM period into a count of carrier pulse periods. For example, with
            ' gCarrierPulsePeriod 2000 the divisor is 2, so a period of 10 gives X = 5. A period
            ' of 9 gives X = 4.5, which Math.Round turns into 4 (round half to even).
            X = dblLAC / (gCarrierPulsePeriod / 1000)
            Y = dblLDC / (gCarrierPulsePeriod / 1000)

            ' The ratio is 1 only for whole multiples. With X = 4.5 it is 1.125 and the message is
            ' set. A period of 0 gives 0/0 = NaN, which also compares unequal to 1.
            If (X / System.Math.Round(X) <> 1) Then
                CreateStimSequence = "Higher AM Period has to be an integer multiple of the CPP." & vbNewLine
            End If

            If (Y / System.Math.Round(Y) <> 1) Then
                CreateStimSequence = CreateStimSequence & "Lower AM Period has to be an integer multiple of the CPP." & vbNewLine
            End If

            ' Writes the nearest whole multiple back into the item list, for example 9 becomes 4 *
            ' 2 = 8. This happens before the function exits on the multiple errors, so the row is
            ' corrected even when this call fails.
            With ItemList
                .Item(lRow, "Higher AM Period") = TStr(System.Math.Round(X) * (gCarrierPulsePeriod / 1000))
                .Item(lRow, "Lower AM Period") = TStr(System.Math.Round(Y) * (gCarrierPulsePeriod / 1000))
            End With

            ' Electrode numbers are 1-based and the fitting arrays are 0-based, so electrode n is
            ' read from index n - 1. The electrode columns must therefore hold values from 1 up to
            ' the array length.
            If (F4FL(lLeftCarrier_Renamed - 1).blnChUsed = False) Then
                CreateStimSequence = CreateStimSequence & "Item #" & TStr(lRow + 1) & ": Target El L deactivated in fitting file (Settings/Fitting Left)." & vbNewLine
            End If
            
            If (F4FR(lRightCarrier_Renamed - 1).blnChUsed = False) Then
                CreateStimSequence = CreateStimSequence & "Item #" & TStr(lRow + 1) & ": Target El R deactivated in fitting file (Settings/Fitting Right)." & vbNewLine
            End If
                
            If (F4FL(lLeftDistractor_Renamed - 1).blnChUsed = False) Then
                CreateStimSequence = CreateStimSequence & "Item #" & TStr(lRow + 1) & ": Distractor El L deactivated in fitting file (Settings/Fitting Left)." & vbNewLine
            End If

            If (F4FR(lRightDistractor_Renamed - 1).blnChUsed = False) Then
                CreateStimSequence = CreateStimSequence & "Item #" & TStr(lRow + 1) & ": Distractor El R deactivated in fitting file (Settings/Fitting Right)." & vbNewLine
            End If

            ' Exits here on the AM period errors and on the deactivated-electrode errors together.
            If (Len(CreateStimSequence) > 0) Then
                Exit Function
            End If

            ' When both AM periods are equal, no roving happens and all four slots get the entered
            ' amplitudes unchanged.
            If (dblLAC = dblLDC) Then
                For l = 0 To 3
                    lLeftAmp(l) = lLeftCarrier
                    lRightAmp(l) = lRightCarrier
                    ' A left distractor amplitude of 0 turns the distractor off for both ears. The
                    ' right distractor amplitude is then ignored, and blnDisFirst later skips the
                    ' distractor range checks.
                    If (lLeftDistractor = 0) Then
                        blnDisFirst = True
                        lLeftDisAmp(l) = 0
                        lRightDisAmp(l) = 0
                    Else
                        lLeftDisAmp(l) = lLeftDistractor
                        lRightDisAmp(l) = lRightDistractor
                    End If
                Next l
            Else
                ' Each range is the electrode's dynamic range, MCL minus THR, and it scales the
                ' rove.
                lLeftMCL = F4FL(lLeftCarrier_Renamed - 1).lMCL - F4FL(lLeftCarrier_Renamed - 1).lTHR
                rMCL = F4FR(lRightCarrier_Renamed - 1).lMCL - F4FR(lRightCarrier_Renamed - 1).lTHR
                lDLeftMCL = F4FL(lLeftDistractor_Renamed - 1).lMCL - F4FL(lLeftDistractor_Renamed - 1).lTHR
                lDrightMCL = F4FR(lRightDistractor_Renamed - 1).lMCL - F4FR(lRightDistractor_Renamed - 1).lTHR
                
                For m = 0 To 3 ' Rove in each line
                    Randomize()
                    ' R is uniform in [-1, 1). One R is shared by the left and right target in the
                    ' same slot, so both ears rove in the same direction.
                    R = 2 * rnd.NextDouble - 1
                    ' Example: target 150, THR 100, MCL 200 (range 100), gRoveRatio 10 and R = 0.5
                    ' give 150 + CInt(0.5 * 100 * 10 / 100) = 155. CInt rounds halves to even.
                    lLeftAmp(m) = lLeftCarrier + CInt(R * lLeftMCL * gRoveRatio / 100) ' Rove in Leftel
                    lRightAmp(m) = lRightCarrier + CInt(R * rMCL * gRoveRatio / 100) ' Rove in Rightel
                    
                    If (lLeftDistractor = 0) Then
                        blnDisFirst = True
                        lLeftDisAmp(m) = 0
                        lRightDisAmp(m) = 0
                    Else
                        Randomize()
                        ' The distractors draw their own R, so their rove does not depend on the
                        ' target rove in the same slot.
                        R = 2 * rnd.NextDouble - 1
                        lLeftDisAmp(m) = lLeftDistractor + CInt(R * lDLeftMCL * gRoveRatio / 100)  ' Rove in Leftel
                        lRightDisAmp(m) = lRightDistractor + CInt(R * lDrightMCL * gRoveRatio / 100)  ' Rove in Rightel
                    End If
                Next m
            End If
             
            ' Check Values
            For n = 0 To 3
                ' Each roved level must stay within [THR, MCL] of its own electrode. All four
                ' slots are checked and every violation is reported.
                If (F4FL(lLeftCarrier_Renamed - 1).lMCL < lLeftAmp(n)) Then
                    CreateStimSequence = CreateStimSequence & "Roved Tar Amp L (=" & TStr(lLeftAmp(n)) & ") must not exceed left-electrode MCL (=" & TStr(F4FL(lLeftCarrier_Renamed - 1).lMCL) & ")." & vbNewLine
                End If
                
                If (F4FL(lLeftCarrier_Renamed - 1).lTHR > lLeftAmp(n)) Then
                    CreateStimSequence = CreateStimSequence & "Roved Tar Amp L (=" & TStr(lLeftAmp(n)) & ") must be at least at left-electrode THR (=" & TStr(F4FL(lLeftCarrier_Renamed - 1).lTHR) & ")." & vbNewLine
                End If

                If (F4FR(lRightCarrier_Renamed - 1).lMCL < lRightAmp(n)) Then
                    CreateStimSequence = CreateStimSequence & "Roved Tar Amp R (=" & TStr(lRightAmp(n)) & ") must not exceed right-electrode MCL (=" & TStr(F4FR(lRightCarrier_Renamed - 1).lMCL) & ")." & vbNewLine
                End If

                If (F4FR(lRightCarrier_Renamed - 1).lTHR > lRightAmp(n)) Then
                    CreateStimSequence = CreateStimSequence & "Roved Tar Amp R (=" & TStr(lRightAmp(n)) & ") must be at least at right-electrode THR (=" & TStr(F4FR(lRightCarrier_Renamed - 1).lTHR) & ")." & vbNewLine
                End If
                 
                ' Distractor limits are checked only when the distractor is enabled. Disabled
                ' distractors hold 0, which would fail any THR above 0.
                If (blnDisFirst = False) Then
                    If (F4FL(lLeftDistractor_Renamed - 1).lMCL < lLeftDisAmp(n)) Then
                        CreateStimSequence = CreateStimSequence & "Roved Dis Amp L (=" & TStr(lLeftDisAmp(n)) & ") must not exceed left-electrode MCL (=" & TStr(F4FL(lLeftDistractor_Renamed - 1).lMCL) & ")." & vbNewLine
                    End If
                    
                    If (F4FL(lLeftDistractor_Renamed - 1).lTHR > lLeftDisAmp(n)) Then
                        CreateStimSequence = CreateStimSequence & "Roved Dis Amp L (=" & TStr(lLeftDisAmp(n)) & ") must be at least at left-electrode THR (=" & TStr(F4FL(lLeftDistractor_Renamed - 1).lTHR) & ")." & vbNewLine
                    End If

                    If (F4FR(lRightDistractor_Renamed - 1).lMCL < lRightDisAmp(n)) Then
                        CreateStimSequence = CreateStimSequence & "Roved Dis Amp R (=" & TStr(lRightDisAmp(n)) & ") must not exceed right-electrode MCL (=" & TStr(F4FR(lRightDistractor_Renamed - 1).lMCL) & ")." & vbNewLine
                    End If

                    If (F4FR(lRightDistractor_Renamed - 1).lTHR > lRightDisAmp(n)) Then
                        CreateStimSequence = CreateStimSequence & "Roved Dis Amp R (=" & TStr(lRightDisAmp(n)) & ") must be at least at right-electrode THR (=" & TStr(F4FR(lRightDistractor_Renamed - 1).lTHR) & ")." & vbNewLine
                    End If
                End If
            Next n

            ' Exits if any roved level is out of range. Because the rove is random, a repeated
            ' call can pass with the same row.
            If (Len(CreateStimSequence) <> 0) Then
                Exit Function
            End If

            ' The four levels are formatted as [a;b;c;d] to be passed to MatlabStimulus; the
            ' distractor strings below follow the same format.
            szLAmp = "["
            For o = 0 To UBound(lLeftAmp)
                szLAmp = szLAmp & TStr(lLeftAmp(o))
                If (o < UBound(lLeftAmp)) Then
                    szLAmp = szLAmp & ";"
                End If
            Next o
            szLAmp = szLAmp & "]"

            szRAmp = "["
            For p = 0 To UBound(lRightAmp)
                szRAmp = szRAmp & TStr(lRightAmp(p))
                If (p < UBound(lRightAmp)) Then
                    szRAmp = szRAmp & ";"
                End If
            Next p
            szRAmp = szRAmp & "]"
            
            szLDisAmp = "["
            For i = 0 To UBound(lLeftDisAmp)
                szLDisAmp = szLDisAmp & TStr(lLeftDisAmp(i))
                If (i < UBound(lLeftDisAmp)) Then
                    szLDisAmp = szLDisAmp & ";"
                End If
            Next i
            szLDisAmp = szLDisAmp & "]"

            szRDisAmp = "["
            For k = 0 To UBound(lRightDisAmp)
                szRDisAmp = szRDisAmp & TStr(lRightDisAmp(k))
                If (k < UBound(lRightDisAmp)) Then
                    szRDisAmp = szRDisAmp & ";"
                End If
            Next k
            szRDisAmp = szRDisAmp & "]"

            ' An Order Rate of 1 gives the target the Lower AM Period and the distractor the
            ' Higher one; any other value keeps Higher for the target.
            If (lOrderRateHZ = 1) Then
                dblTarAM = dblLDC
                dblDisAM = dblLAC
            Else
                dblTarAM = dblLAC
                dblDisAM = dblLDC
            End If

            ' The left name uses only left electrodes and left amplitudes. szL is assigned even
            ' when the file is not built.
            szL = CreateStimFileName(lITDus, lOrderITDms, dblTarAM, dblDisAM, lOrderRateHZ, lLevIndex, lLeftCarrier_Renamed, lLeftDistractor_Renamed, lLeftAmp, lLeftDisAmp, iDummy, "L")
            ' CreateStimulus runs only when CheckStimulationFile returns False; otherwise the
            ' result stays empty and only the name is returned.
            If (STIM.CheckStimulationFile(szL) = False) Then
                ' Both ears' electrode numbers are passed, but channel 0 makes CreateStimulus use
                ' only the left pair.
                CreateStimSequence = CreateStimulus(szL, 0, lITDus, lOrderITDms, lLevIndex, dblTarAM, dblDisAM, szLAmp, szLDisAmp, lLeftCarrier_Renamed, lLeftDistractor_Renamed, lRightCarrier_Renamed, lRightDistractor_Renamed, szCarrier)
            End If

            If (Len(CreateStimSequence) <> 0) Then
                Exit Function
            End If

            ' Reached only after the left ear succeeds, so a left failure leaves szR as the caller
            ' passed it.
            szR = CreateStimFileName(lITDus, lOrderITDms, dblTarAM, dblDisAM, lOrderRateHZ, lLevIndex, lRightCarrier_Renamed, lRightDistractor_Renamed, lRightAmp, lRightDisAmp, iDummy, "R")

            If (STIM.CheckStimulationFile(szR) = False) Then
                CreateStimSequence = CreateStimulus(szR, 1, lITDus, lOrderITDms, lLevIndex, dblTarAM, dblDisAM, szRAmp, szRDisAmp, lLeftCarrier_Renamed, lLeftDistractor_Renamed, lRightCarrier_Renamed, lRightDistractor_Renamed, szCarrier)
            End If

            If (Len(CreateStimSequence) <> 0) Then
                Exit Function
            End If
            
            ' Clears the result so success is always reported as an empty string.
            CreateStimSequence = ""
        End With
    End Function
    
    ' Creates the stimulus file name
    Function CreateStimFileName(ByVal lITD As Integer, ByVal lOrderITD As Integer, ByVal lTarF0_AM As Double, ByVal lDisF0_AM As Double, ByVal lOrderRATE As Integer, ByVal lRhythmNr As Integer, ByVal lTarEl As Integer, ByVal lDisEl As Integer, ByVal lTarAmp() As Integer, ByVal lDisAmp() As Integer, ByVal blnLen() As Integer, ByVal lCh As String) As String
        ' Builds a name from the global signal settings and the item's parameters, so runs with
        ' different settings get different names.
        Dim szLenRove As String = ""
        Dim szTarAmp As String = ""
        Dim szDisAmp As String = ""
        
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        
        ' The flags are joined without separators, for example 01100101.
        For i = 0 To UBound(blnLen)
            szLenRove = szLenRove & TStr(blnLen(i))
        Next i

        ' Amplitudes are joined without separators, so 155, 160, 148, 152 becomes 155160148152.
        For j = 0 To UBound(lTarAmp)
            szTarAmp = szTarAmp & TStr(lTarAmp(j))
        Next j

        For k = 0 To UBound(lTarAmp)
            szDisAmp = szDisAmp & TStr(lDisAmp(k))
        Next k

        ' Each value follows a fixed text tag, and the name ends with _L or _R.
        CreateStimFileName = gStimType & "_CPP" & TStr(gCarrierPulsePeriod) & "AMDepth" & TStr(gAMDepth _
                             ) & "SIPIENH" & TStr(gSIPIFactor) & "SIPIDelENH" & TStr(gSIPIENH) & "BDur" & TStr(gBurstDur _
                             ) & "BPer" & TStr(gBurstPeriod) & "RhyRep" & TStr(gRhythmRep) & "ITD" & TStr(lITD) _
                             & "OrdITD" & TStr(lOrderITD) & "TarAM" & TStr(lTarF0_AM) & "DisAM" & TStr(lDisF0_AM _
                             ) & "OrdRate" & TStr(lOrderRATE) & "RhyNr" & TStr(lRhythmNr) & "TarEl" & TStr(lTarEl _
                             ) & "DisEl" & TStr(lDisEl) & "TarAmps" & szTarAmp & "DisAmps" & szDisAmp _
                             & "LenRove" & szLenRove & "_" & lCh
    End Function
   
    ' Creates the stimulus and returns the reference to the files
    Function CreateStimulus(ByVal szFileName As String, ByVal lCh As Integer, ByVal lITD As Integer, ByVal lOrderITD As Integer, ByVal lRhythmNr As Integer, ByVal lTarF0_AM As Double, ByVal lDisF0_AM As Double, ByVal lTarAmpRoved As String, ByVal lDisAmpRoved As String, ByVal lTarElectrodeL As Integer, ByVal lDisElectrodeL As Integer, ByVal lTarElectrodeR As Integer, ByVal lDisElectrodeR As Integer, ByVal blnAM As String) As String
        ' Carries the distractor electrode of the chosen ear into the MatlabStimulus call.
        Dim i As Integer

        ' Channel 0 selects the left settings and gstLeft, and channel 1 selects the right
        ' settings and gstRight.
        Select Case lCh
            Case 0
                ' Without frequency parameters for the ear, nothing is built and the message is
                ' returned.
                If (IsNothing(gfreqParL)) Then
                    CreateStimulus = "Settings/Signal: Fitting file values for the left ear are missing. Check Signal tab!"
                    Exit Function
                End If

                gstLeft.szStimFile = szFileName
                gstLeft.freqPar = gfreqParL
                gstLeft.lElectrode = lTarElectrodeL
                i = lDisElectrodeL
                ' The offset, pulse period and burst length are turned into whole counts of the
                ' structure's time base by dividing and rounding.
                gstLeft.lOffset = CInt(System.Math.Round(glOffsetL / gstLeft.sTimeBase))
                gstLeft.lPulsePeriod = CInt(System.Math.Round(gCarrierPulsePeriod / gstLeft.sTimeBase))
                ' gBurstDur is multiplied by 1000 before dividing. For example, gBurstDur 300 with
                ' sTimeBase 2.5 gives 120000.
                gstLeft.lPulseNr = CInt(System.Math.Round(1000 * gBurstDur / gstLeft.sTimeBase))
                ' A non-empty result from NewStimulus stops the function below, before the output
                ' status is set and before any STIM call that follows.
                CreateStimulus = STIM.NewStimulus(gstLeft)
                frmMain.SetStatus("Stimulus for the left ear: " & szFileName)

            Case 1
                If (IsNothing(gfreqParR)) Then
                    CreateStimulus = "Settings/Signal: Fitting file values for the right ear are missing. Check Signal tab!"
                    Exit Function
                End If

                gstRight.szStimFile = szFileName
                gstRight.freqPar = gfreqParR
                gstRight.lElectrode = lTarElectrodeR
                i = lDisElectrodeR
                gstRight.lOffset = CInt(System.Math.Round(glOffsetR / gstRight.sTimeBase))
                gstRight.lPulsePeriod = CInt(System.Math.Round(gCarrierPulsePeriod / gstRight.sTimeBase))
                gstRight.lPulseNr = CInt(System.Math.Round(1000 * gBurstDur / gstRight.sTimeBase))
                CreateStimulus = STIM.NewStimulus(gstRight)
                frmMain.SetStatus("Stimulus for the right ear: " & szFileName)

            Case Else
                ' Any channel other than 0 or 1 is rejected before STIM is used.
                CreateStimulus = "Unknown ear type. Only 0 and 1 are permitted."
                Exit Function
        End Select

        If (Len(CreateStimulus) <> 0) Then
            Exit Function
        End If

        ' Marks the channel's output as busy. Every later exit path sets it back to 0.
        frmMain.SetOutputStatus((lCh), 1)
        ' The literal name, the settings and both amplitude strings go to MatlabStimulus. blnAM
        ' carries the bracketed 0/1 list built by CreateStimSequence.
        CreateStimulus = STIM.MatlabStimulus("RhySeg_Stim", gStimType, gSIPIFactor, gSIPIENH, 90, lCh, gBurstPeriod, gRhythmRep, lRhythmNr, gAMDepth, i, lITD, lOrderITD, lTarF0_AM, lDisF0_AM, lTarAmpRoved, lDisAmpRoved, blnAM)

        ' On failure the stimulus is closed so that NewStimulus is always paired with
        ' CloseStimulus; the error message is what the function returns.
        If (Len(CreateStimulus) <> 0) Then
            frmMain.SetOutputStatus(lCh, 0)
            STIM.CloseStimulus()
            Exit Function
        End If

        ' gblnShowStimulus is passed to AssembleStimulus, and its error string is handled the same
        ' way.
        CreateStimulus = STIM.AssembleStimulus(gblnShowStimulus)

        If (Len(CreateStimulus) <> 0) Then
            frmMain.SetOutputStatus(lCh, 0)
            STIM.CloseStimulus()
            Exit Function
        End If

        frmMain.SetOutputStatus(lCh, 0)
        ' On success the result of CloseStimulus is returned, so an error while closing still
        ' reaches CreateStimSequence as a message.
        CreateStimulus = STIM.CloseStimulus
    End Function
End Module
