' Builds one stimulus pair per item list row. CreateStimFileName turns a row's parameters into a
' base file name. CreateStimulus marks both outputs busy and makes sure the current item has a
' T_diff value. It then runs a single MATLAB stimulus call and writes the left wave, then the
' right wave, from that call's workspace vectors. Finally it appends the values MATLAB reports
' back to the current item.
Option Strict On

Module Create
    ''' <summary>
    ''' Each row field follows a short tag, so for example T_diff "6" and Ord "1" end the name with
    ''' " Tdi6 Or1". The name has no extension; CreateStimulus adds the "_L" and "_R" suffixes.
    ''' </summary>
    Public Function CreateStimFileName(ByVal lRow As Integer, ByVal T_diff As String, ByVal Ord As String) As String
        With FWintern.ItemList
            Return "stim " & _
                "Ce" & .Item(lRow, "Center") & _
                " Q" & .Item(lRow, "Q") & _
                " MP" & .Item(lRow, "MPhaseJitter") & _
                " Le" & .Item(lRow, "LevT") & _
                " Tdu" & .Item(lRow, "T_dur") & _
                " ra" & .Item(lRow, "rampT") & _
                " F0" & .Item(lRow, "F0Roving") & _
                " TO" & .Item(lRow, "TOnly") & _
                " Tdi" & T_diff & _
                " Or" & Ord
        End With
    End Function

    ''' <summary>
    ''' Returns "" on success; otherwise returns the message prefixed with "CreateStimulus: ".
    ''' szLeft and szRight are returned ByRef as the two file names.
    ''' </summary>
    Public Function CreateStimulus(ByVal lRow As Integer, ByVal lOrd As Integer, ByRef szLeft As String, ByRef szRight As String) As String
        Dim sMsg As String = Nothing

        frmMain.SetOutputStatus(0, 1)
        frmMain.SetOutputStatus(1, 1)
        System.Windows.Forms.Application.DoEvents()

        Dim szOrd As String = TStr(lOrd)

        Dim szLabel As String
        With FWintern.ItemList
            ' Uses .ItemIndex rather than lRow. An empty T_diff is seeded from T_diff_start, so
            ' the split below always has something to work on.
            If .Item(.ItemIndex, "T_diff") = "" Then
                .Item(.ItemIndex, "T_diff") = .Item(.ItemIndex, "T_diff_start")
            End If
            ' Only the last space-separated token is used as the label, so "10 8 6" gives "6".
            Dim szA() As String = Split(.Item(.ItemIndex, "T_diff"), " ")
            szLabel = szA(UBound(szA))

            If Len(sMsg) > 0 Then
                '      Bail
                GoTo CreateStimulusExit
            Else
                ' szRight is taken before the "_L" suffix is added, so the two names share the
                ' same base.
                szLeft = CreateStimFileName(lRow, szLabel, szOrd).ToString()
                szRight = szLeft & "_R"
                szLeft &= "_L"

                frmMain.SetStatus("Creating audio files. Please wait...")

                ' Row values, experiment constants by index, the inter-stimulus break, label and
                ' order are all pasted in as literal text. The outputs stay in the MATLAB
                ' workspace for the "stimVec" and "disp" calls below, so this call must come
                ' first.
                sMsg = Matlab("[outL, outR, F0_vec1, F0_vec2, T_vec1, T_vec2, TPhase] = TemPitch_Stim(stimPar, " & _
                    .Item(lRow, "Center") & ", " & _
                    .Item(lRow, "Q") & ", " & _
                    .Item(lRow, "MPhaseJitter") & ", " & _
                    gconstExp(5).varValue & ", " & _
                    gconstExp(6).varValue & ", " & _
                    gconstExp(7).varValue & ", " & _
                    .Item(lRow, "LevT") & ", " & _
                    gconstExp(8).varValue & ", " & _
                    .Item(lRow, "T_dur") & ", " & _
                    TStr(glInterStimBreak) & ", " & _
                    .Item(lRow, "rampT") & ", " & _
                    gconstExp(9).varValue & ", " & _
                    gconstExp(10).varValue & ", " & _
                    gconstExp(11).varValue & ", " & _
                    gconstExp(13).varValue & ", " & _
                    gconstExp(14).varValue & ", " & _
                    gconstExp(15).varValue & ", " & _
                    gconstExp(16).varValue & ", " & _
                    gconstExp(17).varValue & ", " & _
                    .Item(lRow, "F0Roving") & ", " & _
                    .Item(lRow, "TOnly") & ", " & _
                    gconstExp(12).varValue & ", " & _
                    szLabel & ", " & _
                    szOrd & ", " & _
                    gconstExp(18).varValue & ");")

                ' Any reply containing "error", in any letter case, counts as failure. Any other
                ' reply is cleared and treated as success.
                If InStr(LCase(sMsg), "error") > 0 Then
                    'matlab error
                    sMsg = "Matlab cannot proceed:" & vbCrLf & sMsg
                Else
                    sMsg = ""
                End If

                If Len(sMsg) > 0 Then
                    GoTo CreateStimulusExit
                End If

                ' Left side
                gstLeft.szStimFile = szLeft

                ' From here on, every failure after a stimulus has been opened calls CloseStimulus
                ' before jumping to the exit.
                sMsg = NewStimulus(gstLeft)
                If Len(sMsg) <> 0 Then
                    GoTo CreateStimulusExit
                End If

                ' Copies the left output into stimVec before assembly. The right side repeats this
                ' step with outR.
                sMsg = Matlab("stimVec = outL;")
                If Len(sMsg) <> 0 Then
                    CloseStimulus()
                    GoTo CreateStimulusExit
                End If

                sMsg = AssembleStimulus(gblnShowStimulus)
                If Len(sMsg) <> 0 Then
                    CloseStimulus()
                    GoTo CreateStimulusExit
                End If

                CloseStimulus()

                frmMain.SetStatus("Created: " & szLeft & ".wav")


                ' Right side
                gstRight.szStimFile = szRight

                sMsg = NewStimulus(gstRight)
                If Len(sMsg) <> 0 Then
                    GoTo CreateStimulusExit
                End If

                sMsg = Matlab("stimVec = outR;")
                If Len(sMsg) <> 0 Then
                    CloseStimulus()
                    GoTo CreateStimulusExit
                End If

                sMsg = AssembleStimulus(gblnShowStimulus)
                If Len(sMsg) <> 0 Then
                    CloseStimulus()
                    GoTo CreateStimulusExit
                End If

                CloseStimulus()


                frmMain.SetStatus("Created: " & szRight & ".wav")


                ' Each value is read back as disp text, parsed with Val and rounded, for example
                ' 123.456 becomes 123.46. It is then appended with a space separator to the
                ' current item.
                .AppendToItem(.ItemIndex, "F0_vec1", False, " ") = TStr(System.Math.Round(Val(Matlab("disp(F0_vec1);")), 2))
                .AppendToItem(.ItemIndex, "F0_vec2", False, " ") = TStr(System.Math.Round(Val(Matlab("disp(F0_vec2);")), 2))
                .AppendToItem(.ItemIndex, "T_vec1", False, " ") = TStr(System.Math.Round(Val(Matlab("disp(T_vec1);")), 4))
                .AppendToItem(.ItemIndex, "T_vec2", False, " ") = TStr(System.Math.Round(Val(Matlab("disp(T_vec2);")), 4))
                ' Both TPhase elements are stored in one field joined by "/", for example
                ' "0.1234/0.5678".
                .AppendToItem(.ItemIndex, "TPhase", False, " ") = TStr(System.Math.Round(Val(Matlab("disp(TPhase(1));")), 4)) & "/" & TStr(System.Math.Round(Val(Matlab("disp(TPhase(2));")), 4))

            End If

        End With

        ' Only the success path reaches this; the early exits reset both outputs at CreateStimulusExit.
        frmMain.SetOutputStatus(0, 0)
        frmMain.SetOutputStatus(1, 0)
        System.Windows.Forms.Application.DoEvents()

        Return ""

' Both CRLF and bare LF become " - ", so "Matlab cannot proceed:" plus a line break plus "x"
' returns "CreateStimulus: Matlab cannot proceed: - x" on one line.
CreateStimulusExit:
        frmMain.SetOutputStatus(0, 0)
        frmMain.SetOutputStatus(1, 0)
        Return "CreateStimulus: " & sMsg.Replace(vbCrLf, " - ").Replace(vbLf, " - ")
    End Function

End Module
