''' <summary>
''' Builds per-ear stimulus files for one row of the shared item list. Acoustic output goes through
''' a Matlab CreateStim call, and electrical RIB2 output goes through STIM.MatlabStimulus with the
''' QWeightCI scheme. For acoustic output, CreateStimulus first fills the row's empty ACTUAL LEVEL,
''' ACTUAL ITD and ACTUAL ILD cells with randomly offset values, then calls FileName, which reads
''' those cells, to derive the left and right file names. If both files already exist nothing is
''' generated; otherwise each channel is opened with STIM.NewStimulus, filled, assembled and closed,
''' left before right. An empty return string means success, and failures are prefixed "Experiment
''' Error: ".
''' </summary>
Module Create


#Region "File Names"

    ''' <summary>
    ''' Returns only the base name, with no ear suffix or extension; CreateStimulus appends "_L" or
    ''' "_R" and then the extension. An output mode other than acoustic or RIB2, or an lEar other
    ''' than 0 or 1 on an electrical path, leaves the result Nothing. The caller's concatenation
    ''' then yields just the suffix.
    ''' </summary>
    Public Function FileName(ByRef lRow As Integer, Optional ByVal lEar As Integer = -1) As String
        ' Creates stimulus file name, based on experiment id and current ITD & ILD
        ' 1 file per condition, not per experiment
        Dim szRet As String = Nothing
        Dim cl As clsItemList
        ' The same shared list that CreateStimulus writes the ACTUAL cells into, so a name built
        ' after those writes reflects the randomized values.
        cl = ItemList

        ' The naming scheme depends on both the experiment type and the output mode.
        Select Case INISettings.glExpType
            Case 5
                ' With the default lEar of -1, neither branch runs and the result is Nothing.
                If lEar = 0 Then
                    szRet = INISettings.gszExpID & "_Itd" & cl.Item(lRow, "ITD") & "_Ild" & cl.Item(lRow, "ILD") & "_El" & cl.Item(lRow, "EL L") & _
                    "_Amp" & cl.Item(lRow, "Amp L")
                ElseIf lEar = 1 Then
                    szRet = INISettings.gszExpID & "_Itd" & cl.Item(lRow, "ITD") & "_Ild" & cl.Item(lRow, "ILD") & "_El" & cl.Item(lRow, "EL R") & _
                    "_Amp" & cl.Item(lRow, "Amp R")
                End If
            Case Else ' 5AFC
                ' The acoustic name ignores lEar and uses the randomized ACTUAL columns, so those
                ' must be filled before this is called. Both ears share one base name and differ
                ' only by the suffix the caller adds.
                If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
                    szRet = INISettings.gszExpID & "_Itd" & cl.Item(lRow, "ACTUAL ITD") & "_Ild" & cl.Item(lRow, "ACTUAL ILD") & "_Lev" & cl.Item(lRow, "ACTUAL LEVEL")
                    ' Only types above 5 carry a BAND column, so it is added to the name only for
                    ' them.
                    If INISettings.glExpType > 5 Then
                        szRet = szRet & "_Band" & cl.Item(lRow, "BAND")
                    End If

                ElseIf INISettings.gStimOutput = STIM.GENMODE.genElectricalRIB2 Then
                    ' Electrical names differ per ear: each side uses its own electrode and
                    ' amplitude columns, together with the shared nominal ITD and ILD.
                    If lEar = 0 Then
                        szRet = INISettings.gszExpID & "_Itd" & cl.Item(lRow, "ITD") & "_Ild" & cl.Item(lRow, "ILD") & "_El" & cl.Item(lRow, "EL L") & _
                             "_Amp" & cl.Item(lRow, "Amp L")
                    ElseIf lEar = 1 Then
                        szRet = INISettings.gszExpID & "_Itd" & cl.Item(lRow, "ITD") & "_Ild" & cl.Item(lRow, "ILD") & "_El" & cl.Item(lRow, "EL R") & _
                             "_Amp" & cl.Item(lRow, "Amp R")
                    End If
                End If
        End Select
        cl = Nothing
        Return szRet
    End Function

#End Region

#Region "Create stimulus"

    ''' <summary>
    ''' Generates both channel files for row lRow. It hands back their full names through
    ''' szOutputfn0 and szOutputfn1, and hands back the last STIM or Matlab message through szErr.
    ''' It returns "" both when the files were created and when they already existed.
    ''' </summary>
    Public Function CreateStimulus(ByVal lRow As Integer, ByRef szOutputfn0 As String, ByRef szOutputfn1 As String, ByRef szErr As String) As String
        Dim szRet As String = ""
        Dim szLine As String = ""
        Dim szLine2 As String = ""
        Dim szLevel As String = ""

        Dim rnd As Random
        Dim varr, fiAdj, laN As Double
        Dim varX() As String
        Dim i, ubnd, v As Integer
        Dim ic As clsItemList

        ' Randomize reseeds Visual Basic's own generator; the offsets below all come from rnd, a
        ' Random seeded when it is created.
        Randomize()
        rnd = New Random()

        ' Row numbers are shown 1-based.
        frmMain.SetStatus("Creating item " & TStr(lRow + 1) & " in progress - Please wait...")

        ic = ItemList
        ' Sets the row that the ic.Item writes below go to.
        ic.ItemIndex = lRow

        ' The type 5 branch only checks the output mode and writes no ACTUAL cells, because its
        ' names and stimuli use the nominal columns.
        Select Case INISettings.glExpType
            Case 5
                ' Type 5 supports only RIB2 output. Any other output mode returns the message
                ' without creating files.
                If INISettings.gStimOutput <> STIM.GENMODE.genElectricalRIB2 Then
                    szRet = "Stimulation type not implemented yet, please change to RIB2 stimulation! (Settings -> General)"
                    Return szRet
                End If
            Case Else ' 5-AFC
                ' Offsets are drawn only for acoustic output, and each ACTUAL cell is filled only
                ' while it is empty. A row therefore keeps its first random draw on later calls,
                ' and its file name stays stable.
                If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
                    If INISettings.glExpType > 5 Then
                        'nachsehen ob LEVEL variiert werden soll
                        If ic.Item(ic.ItemIndex, "ACTUAL LEVEL") = "" Then
                            If InStr(ic.Item(ic.ItemIndex, "LEVEL"), " ") > 0 Then '(Multiple values)
                                ' rnd.Next(-v*50, v*50)/100 draws an offset in the range [-v/2,
                                ' v/2) in steps of 0.01. For example, with v = 4 the offset runs
                                ' from -2.00 to 1.99.
                                varr = (rnd.Next(-Val(INISettings.gconstExp(3).varValue) * 50, Val(INISettings.gconstExp(3).varValue) * 50)) / 100
                                'variation random generieren
                                varX = Split(ic.Item(ic.ItemIndex, "LEVEL"), " ")
                                szLevel = ""
                                ' One common offset is added to every listed value, so their
                                ' spacing is kept. For example, "60 70" with offset 1.5 becomes
                                ' "61.5 71.5".
                                For i = 0 To UBound(varX)
                                    ' Val reads each space-separated token as a number, and the
                                    ' sum is rounded to two decimals before it is turned back into
                                    ' text.
                                    szLevel = szLevel & " " & TStr(Math.Round(Val(varX(i)) + varr, 2))
                                Next i
                                ic.Item(ic.ItemIndex, "ACTUAL LEVEL") = Trim(szLevel)
                            Else
                                ' A single LEVEL value gets the same kind of offset without
                                ' explicit rounding. For example, LEVEL 60 with a variation of 4
                                ' gives a value from 58.00 to 61.99.
                                ic.Item(ic.ItemIndex, "ACTUAL LEVEL") = TStr(Val(ic.Item(ic.ItemIndex, "LEVEL")) + (rnd.Next(-Val(INISettings.gconstExp(3).varValue) * 50, Val(INISettings.gconstExp(3).varValue) * 50)) / 100)
                            End If
                        End If
                    ElseIf ic.Item(ic.ItemIndex, "ACTUAL LEVEL") = "" Then
                        ' Types below 5 have no LEVEL column, so the base level comes from
                        ' gconstExp(2). For example, a base of 65 with a variation of 10 draws
                        ' rnd.Next(-500, 500)/100 and gives 60.00 to 69.99.
                        ic.Item(ic.ItemIndex, "ACTUAL LEVEL") = TStr(Val(INISettings.gconstExp(2).varValue) + (rnd.Next(-Val(INISettings.gconstExp(3).varValue) * 50, Val(INISettings.gconstExp(3).varValue) * 50)) / 100)
                    End If
                    ' ITD 
                    If ic.Item(ic.ItemIndex, "ACTUAL ITD") = "" Then
                        ' Types 1 and 7 copy the nominal ITD unchanged, and only ILD and level
                        ' vary.
                        If INISettings.glExpType = 1 Or INISettings.glExpType = 7 Then 'no ITD var on band
                            ic.Item(ic.ItemIndex, "ACTUAL ITD") = ic.Item(ic.ItemIndex, "ITD")
                        Else
                            ' The ITD offset uses the variation in gconstExp(4) with the same
                            ' half-range rule. A variation of 100 moves a nominal ITD of 300 to a
                            ' value from 250.00 to 349.99.
                            ic.Item(ic.ItemIndex, "ACTUAL ITD") = TStr(Val(ic.Item(ic.ItemIndex, "ITD")) + (rnd.Next(-Val(INISettings.gconstExp(4).varValue) * 50, Val(INISettings.gconstExp(4).varValue) * 50)) / 100)
                        End If
                    End If
                    ' ILD 
                    If ic.Item(ic.ItemIndex, "ACTUAL ILD") = "" Then
                        ' Types 2 and 8 copy the nominal ILD unchanged.
                        If INISettings.glExpType = 2 Or INISettings.glExpType = 8 Then 'no ILD var on band
                            ic.Item(ic.ItemIndex, "ACTUAL ILD") = ic.Item(ic.ItemIndex, "ILD")
                        Else
                            If InStr(ic.Item(ic.ItemIndex, "ILD"), " ") > 0 Then '(Multiple values)
                                ' The ILD variation range comes from gconstExp(5).
                                laN = (rnd.Next(-Val(INISettings.gconstExp(5).varValue) * 50, Val(INISettings.gconstExp(5).varValue) * 50)) / 100
                                'variation random generieren
                                varX = Split(ic.Item(ic.ItemIndex, "ILD"), " ")
                                szLine = ""
                                ' Same scheme as the level: one shared ILD offset for all listed
                                ' values, rounded to 2 decimals.
                                For i = 0 To UBound(varX)
                                    szLine = szLine & " " & TStr(Math.Round(Val(varX(i)) + laN, 2))
                                Next i
                                ic.Item(ic.ItemIndex, "ACTUAL ILD") = Trim(szLine)
                            Else
                                ' A single ILD value gets its own offset from the same
                                ' gconstExp(5) range.
                                ic.Item(ic.ItemIndex, "ACTUAL ILD") = TStr(Val(ic.Item(ic.ItemIndex, "ILD")) + (rnd.Next(-Val(INISettings.gconstExp(5).varValue) * 50, Val(INISettings.gconstExp(5).varValue) * 50)) / 100)
                            End If
                        End If

                    End If

                End If
        End Select

        ic = Nothing

        ' ------------------------------------------------------------------------------------
        szOutputfn0 = FileName(lRow, 0) & "_L"
        szOutputfn0 = STIM.AppendExtension(szOutputfn0)
        szOutputfn1 = FileName(lRow, 1) & "_R"
        szOutputfn1 = STIM.AppendExtension(szOutputfn1)
        ' check if stimulus already exists
        If STIM.CheckStimulationFile(szOutputfn0) And STIM.CheckStimulationFile(szOutputfn1) Then
            frmMain.SetStatus("Stimulus item " & TStr(lRow + 1) & " already exists.")
            szRet = ""
            Return szRet
        End If

        ' CHANNEL 0
        gstLeft.szStimFile = szOutputfn0
        ' The file name must be stored in gstLeft before NewStimulus, which receives that
        ' structure.
        szErr = STIM.NewStimulus(gstLeft)
        If Len(szErr) Then GoTo ErrorHandler

        Dim cl As clsItemList
        cl = ItemList

        If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Then
            Dim szC As String
            Dim szIld As String
            Dim szAtt As String
            ' "0" is passed as the band argument when the type has no BAND column.
            szC = "0"
            If INISettings.glExpType > 5 Then
                szC = cl.Item(lRow, "BAND")
            End If

            szIld = cl.Item(lRow, "ACTUAL ILD")
            If InStr(szIld, " ") > 0 Then
                ' A multi-value entry is wrapped in brackets so Matlab receives one vector
                ' argument instead of space-separated tokens inside the argument list.
                szIld = "[" & szIld & "]"
            End If

            szAtt = cl.Item(lRow, "ACTUAL LEVEL")
            ' A multi-value level is bracketed in the same way as the ILD.
            If InStr(szAtt, " ") > 0 Then
                szAtt = "[" & szAtt & "]"
            End If
            ' One CreateStim call produces both ears at once, as stimVec and stimVec2, from the
            ' same randomized ITD, ILD and level. stimVec2 stays in the Matlab workspace for
            ' channel 1.
            szErr = STIM.Matlab("[stimVec,stimVec2]=CreateStim(stimPar," & INISettings.gconstExp(0).varValue & "," & _
                                                                INISettings.gconstExp(1).varValue & "," & _
                                                                cl.Item(lRow, "ACTUAL ITD") & "," & _
                                                                szIld & "," & _
                                                                szAtt & "," & _
                                                                INISettings.gconstExp(6).varValue & "," & _
                                                                INISettings.gconstExp(7).varValue & "," & _
                                                                szC & ");")

            ' Any Matlab output containing "error", in any case, is treated as failure.
            If InStr(LCase(szErr), "error") > 0 Then
                szErr = "Matlab cannot proceed:" & vbNewLine & szErr
                Call STIM.CloseStimulus()
                GoTo ErrorHandler
            End If
            szErr = ""

            ' The assembled channel comes from the Matlab variable stimVec, as the copy before the
            ' right channel shows.
            szErr = STIM.AssembleStimulus(gblnShowStimulus)
            If Len(szErr) Then Call STIM.CloseStimulus() : GoTo ErrorHandler
            ' Each NewStimulus is paired with CloseStimulus on both the success and the failure
            ' paths. The left stimulus is closed before the right one is opened.
            Call STIM.CloseStimulus()

            ' CHANNEL 1
            gstRight.szStimFile = szOutputfn1
            ' Channel 1 calls CreateStim again nowhere; it reuses the stimVec2 already held in
            ' Matlab, so both ears stay consistent.
            szErr = STIM.NewStimulus(gstRight)
            If Len(szErr) Then GoTo ErrorHandler

            Dim cl2 As clsItemList
            cl2 = ItemList


            ' fix pad issue - stimvec has different length for l/r
            szErr = STIM.Matlab("stimVec=stimVec2;")
            cl2 = Nothing
            If InStr(LCase(szErr), "error") > 0 Then
                szErr = "Matlab cannot proceed:" & vbNewLine & szErr
                Call STIM.CloseStimulus()
                GoTo ErrorHandler
            End If
            szErr = ""

            szErr = STIM.AssembleStimulus(gblnShowStimulus)
            If Len(szErr) Then Call STIM.CloseStimulus() : GoTo ErrorHandler
            Call STIM.CloseStimulus()

        ElseIf INISettings.gStimOutput = STIM.GENMODE.genElectricalRIB2 Then
            ' EL L and EL R act as 1-based electrode numbers, used as lBand and indexed into
            ' gfreqParL or gfreqParR at lBand - 1. They must therefore be 1 or greater and within
            ' the table. Phase duration, offset and ITD are divided by the channel's sTimeBase and
            ' rounded to whole time-base units.
            Dim lBand As Integer

            ' CHANNEL 0
            lBand = CInt(Val(cl.Item(lRow, "EL L")))
            ' The electrical path uses the nominal ITD and ILD columns. The ACTUAL columns are
            ' filled only for acoustic output.
            szErr = STIM.MatlabStimulus("QWeightCI", Val(cl.Item(lRow, "AMP L")), _
                                                     INISettings.gfreqParL(lBand - 1).lRange, _
                                                     lBand, _
                                                     CInt(Math.Round(INISettings.gfreqParL(lBand - 1).lPhDur / gstLeft.sTimeBase)), _
                                                     CInt(1000 * Val(INISettings.gconstExp(1).varValue) / Val(INISettings.gconstExp(0).varValue)), _
                                                     CInt(Math.Round(Val(INISettings.gconstExp(0).varValue) / gstLeft.sTimeBase)), _
                                                     CInt(Math.Round(INISettings.glOffsetL / gstLeft.sTimeBase)), _
                                                     Math.Max(0, Math.Round(Val(cl.Item(lRow, "ITD")) / gstLeft.sTimeBase)), _
                                                     Math.Max(0, Math.Round(Val(cl.Item(lRow, "ITD")) / gstLeft.sTimeBase)), _
                                                      1, _
                                                     1, _
                                                     Math.Round(1000 * Val(INISettings.gconstExp(6).varValue) / Val(INISettings.gconstExp(0).varValue)), _
                                                     Math.Round(1000 * Val(INISettings.gconstExp(6).varValue) / Val(INISettings.gconstExp(0).varValue)), _
                                                     INISettings.gfreqParL(lBand - 1).sTHR, _
                                                     INISettings.gfreqParL(lBand - 1).sTHR, _
                                                     Val(INISettings.gconstExp(4).varValue), _
                                                     "", -1, 0, 0, "[]", 0, 0, 0)
            If InStr(LCase(szErr), "error") > 0 Then
                szErr = "Matlab cannot proceed:" & vbNewLine & szErr
                Call STIM.CloseStimulus()
                GoTo ErrorHandler
            End If
            szErr = ""

            szErr = STIM.AssembleStimulus(gblnShowStimulus)
            ' On an assembly failure the open stimulus is closed before the jump, so no channel is
            ' left open.
            If Len(szErr) Then Call STIM.CloseStimulus() : GoTo ErrorHandler
            Call STIM.CloseStimulus()

            ' CHANNEL 1
            gstRight.szStimFile = szOutputfn1
            ' The right channel follows the same open, fill, assemble and close order with
            ' gstRight and the EL R and AMP R columns.
            szErr = STIM.NewStimulus(gstRight)
            If Len(szErr) Then GoTo ErrorHandler
            lBand = CInt(Val(cl.Item(lRow, "EL R")))
            ' The ITD is split between ears so only one side is delayed. The left side takes
            ' Max(0, ITD/timebase) and the right side takes Abs(Min(0, ITD/timebase)). For
            ' example, with a time base of 10, an ITD of 200 delays left by 20 and right by 0,
            ' while -200 delays right by 20 and left by 0.
            szErr = STIM.MatlabStimulus("QWeightCI", Val(cl.Item(lRow, "AMP R")), _
                                                    INISettings.gfreqParR(lBand - 1).lRange, _
                                                    lBand, _
                                                    CInt(Math.Round(INISettings.gfreqParR(lBand - 1).lPhDur / gstRight.sTimeBase)), _
                                                    CInt(1000 * Val(INISettings.gconstExp(1).varValue) / Val(INISettings.gconstExp(0).varValue)), _
                                                     CInt(Math.Round(Val(INISettings.gconstExp(0).varValue) / gstRight.sTimeBase)), _
                                                    CInt(Math.Round(INISettings.glOffsetR / gstRight.sTimeBase)), _
                                                    Math.Abs(Math.Min(0, Math.Round(Val(cl.Item(lRow, "ITD")) / gstRight.sTimeBase))), _
                                                    Math.Abs(Math.Min(0, Math.Round(Val(cl.Item(lRow, "ITD")) / gstRight.sTimeBase))), _
                                                    1, _
                                                     1, _
                                                     Math.Round(1000 * Val(INISettings.gconstExp(6).varValue) / Val(INISettings.gconstExp(0).varValue)), _
                                                     Math.Round(1000 * Val(INISettings.gconstExp(6).varValue) / Val(INISettings.gconstExp(0).varValue)), _
                                                    INISettings.gfreqParR(lBand - 1).sTHR, _
                                                    INISettings.gfreqParR(lBand - 1).sTHR, _
                                                      Val(INISettings.gconstExp(4).varValue), _
                                                     "", -1, 0, 0, "[]", 0, 0, 0)
            If InStr(LCase(szErr), "error") > 0 Then
                szErr = "Matlab cannot proceed:" & vbNewLine & szErr
                Call STIM.CloseStimulus()
                GoTo ErrorHandler
            End If
            szErr = ""

            szErr = STIM.AssembleStimulus(gblnShowStimulus)
            If Len(szErr) Then Call STIM.CloseStimulus() : GoTo ErrorHandler
            Call STIM.CloseStimulus()
        Else
            ' Output modes other than acoustic and RIB2 end here with an error, after the left
            ' channel file was already opened.
            szErr = "Stimulation Type not supported."
            GoTo ErrorHandler
        End If

        cl = Nothing

        ' Next stimuli row
        Application.DoEvents()
        frmMain.SetStatus("Stimuli item " & TStr(lRow + 1) & " created.")


        ' An empty string means success. Failures come back prefixed "Experiment Error: ".
        szRet = ""
        Return szRet

ErrorHandler:
        ' szErr holds the message from whichever step failed, and the caller also receives it
        ' unprefixed through the ByRef parameter.
        Return "Experiment Error: " & szErr
    End Function


#End Region

End Module
