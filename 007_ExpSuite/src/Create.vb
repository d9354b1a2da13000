''' <summary>
''' Builds and writes left and right ear stimulus files for one row of the experiment's item list.
''' FileName derives a file name from the experiment ID and that row's target (T) and probe (P)
''' parameters. CreateStimulus gives the names "_L" and "_R" suffixes and skips generation when both
''' files already exist. Otherwise it opens the left stimulus, has Matlab compute both channel
''' vectors in one call, and assembles and closes the left file. It then opens the right file, moves
''' the second vector into stimVec, and assembles it the same way. It returns an empty string on
''' success, or a prefixed error message.
''' </summary>
Module Create
#Region "Create Stim File Name"
    Function FileName(ByRef lRow As Integer, Optional ByVal lEar As Integer = -1) As String
        Dim szName As String = Nothing
        Dim ItemList As clsItemList = FWintern.ItemList
        ' Each value follows a fixed tag, so rows that differ in any listed column, including
        ' Rep_number, get different names.
        szName = gszExpID & "CF_T" & ItemList.Item(lRow, "CF_T") & "ILD_T" & ItemList.Item(lRow, "ILD_T") & "ITD_T" & ItemList.Item(lRow, "ITD_T") & "Lev_T" & ItemList.Item(lRow, "Level_T") & _
        "Dur_T" & ItemList.Item(lRow, "Dur_T") & "Type_T" & ItemList.Item(lRow, "Type_T") & _
        "CF_P" & ItemList.Item(lRow, "CF_P") & "ILD_P" & ItemList.Item(lRow, "ILD_P") & "ITD_P" & ItemList.Item(lRow, "ITD_P") & "Lev_P" & ItemList.Item(lRow, "Level_P") & _
        "Gap_T_P" & ItemList.Item(lRow, "Gap_T_P") & _
        "R_n" & ItemList.Item(lRow, "Rep_number")
        ItemList = Nothing
        Return szName
    End Function
#End Region

#Region "Create Stimulus"
    Function CreateStimulus(ByVal lRow As Integer, ByRef szOutputfn0 As String, ByRef szOutputfn1 As String) As String
        Dim szError As String, RandomGenerator As System.Random

        Randomize()
        RandomGenerator = New System.Random


        'Create FileName from Parameters
        frmMain.SetStatus("Creating item " & TStr(lRow + 1) & " in progress - Please wait...")
        szOutputfn0 = FileName(lRow, 0) & "_L"
        szOutputfn0 = STIM.AppendExtension(szOutputfn0)
        szOutputfn1 = FileName(lRow, 1) & "_R"
        szOutputfn1 = STIM.AppendExtension(szOutputfn1)

        'Check File Existence
        If STIM.CheckStimulationFile(szOutputfn0) And STIM.CheckStimulationFile(szOutputfn1) Then
            frmMain.SetStatus("Stimulus item " & TStr(lRow + 1) & " already exists.")
        Else
            'create new file
            FWintern.gstLeft.szStimFile = szOutputfn0
            szError = STIM.NewStimulus(FWintern.gstLeft)
            If Len(szError) Then GoTo Error_CreateStimulus
            Dim ItemList As clsItemList = FWintern.ItemList

            ' Only the two acoustical output modes are handled; any other mode falls through to
            ' the unsupported-type error.
            If INISettings.gStimOutput = STIM.GENMODE.genAcoustical Or INISettings.gStimOutput = STIM.GENMODE.genAcousticalUnity Then

                ' Levels are in dB FS, so anything above 0 is rejected: "3" fails while "-10" or
                ' "0" passes. Val returns 0 for non-numeric text, so such a value passes this
                ' check.
                If Val(ItemList.Item(lRow, "Level_P")) > 0 Then
                    szError = "Level P of item " & TStr(lRow + 1) & " exceeding maximum value: " & ItemList.Item(lRow, "Level_P") & " dB FS"
                    STIM.CloseStimulus()
                    GoTo Error_CreateStimulus
                End If

                If Val(ItemList.Item(lRow, "Level_T")) > 0 Then
                    szError = "Level T of item " & TStr(lRow + 1) & " exceeding maximum value: " & ItemList.Item(lRow, "Level_T") & " dB FS"
                    STIM.CloseStimulus()
                    GoTo Error_CreateStimulus
                End If

                'Call the matlab function
                szError = STIM.Matlab("[stimVec,stimVec2]=CreateStim_ConLoc(stimPar," & _
                ItemList.Item(lRow, "CF_T") & "," & ItemList.Item(lRow, "ILD_T") & "," & ItemList.Item(lRow, "ITD_T") & "," & ItemList.Item(lRow, "Level_T") & "," & ItemList.Item(lRow, "Dur_T") & "," & ItemList.Item(lRow, "Type_T") & _
                "," & ItemList.Item(lRow, "CF_P") & "," & ItemList.Item(lRow, "ILD_P") & "," & ItemList.Item(lRow, "ITD_P") & "," & ItemList.Item(lRow, "Level_P") & _
                "," & gconstExp(0).varValue & "," & gconstExp(1).varValue & "," & gconstExp(2).varValue & "," & gconstExp(3).varValue & _
                "," & ItemList.Item(lRow, "Gap_T_P") & _
                "," & ItemList.Item(lRow, "Rep_number") & "," & gconstExp(4).varValue & "," & gconstExp(8).varValue & _
                ");")
                ' Failure is detected only by searching Matlab's returned text,
                ' case-insensitively. Any other output is cleared so it is not mistaken for an
                ' error.
                If InStr(LCase(szError), "error") > 0 Or InStr(LCase(szError), "not be executed") > 0 Then
                    szError = "Matlab cannot proceed:" & vbNewLine & szError
                    STIM.CloseStimulus()
                    GoTo Error_CreateStimulus
                Else
                    szError = ""
                End If

                'assemble left channel
                szError = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                If Len(szError) Then STIM.CloseStimulus() : GoTo Error_CreateStimulus
                ' The left stimulus is closed before the right one is opened, so only one stimulus
                ' is open at a time.
                STIM.CloseStimulus()

                'New File for other ear

                FWintern.gstRight.szStimFile = szOutputfn1
                szError = STIM.NewStimulus(FWintern.gstRight)
                If Len(szError) Then GoTo Error_CreateStimulus

                With FWintern.ItemList
                    ' This relies on stimVec2 still being in the Matlab workspace from the earlier
                    ' call. Copying it into stimVec lets the same assembly step build the right
                    ' channel.
                    szError = STIM.Matlab("stimVec=stimVec2;")
                End With
                ' Unlike the first call, only the word "error" is checked here.
                If InStr(LCase(szError), "error") > 0 Then
                    szError = "Matlab cannot proceed:" & vbNewLine & szError
                    STIM.CloseStimulus()
                    GoTo Error_CreateStimulus
                Else
                    szError = ""
                End If
                'assemble right channel
                szError = STIM.AssembleStimulus(FWintern.gblnShowStimulus)
                If Len(szError) Then STIM.CloseStimulus() : GoTo Error_CreateStimulus
                STIM.CloseStimulus()
            Else
                szError = "Stimulation Type not supported."
                GoTo Error_CreateStimulus
            End If
            ItemList = Nothing
            ' Lets pending window messages run so the status text updates during long batches.
            System.Windows.Forms.Application.DoEvents()
            frmMain.SetStatus("Stimuli item " & TStr(lRow + 1) & " created.")
        End If
        ' An empty return value means success, including when existing files were skipped.
        CreateStimulus = ""
        Exit Function

Error_CreateStimulus:
        CreateStimulus = "Error when creating stimulus: " & szError
    End Function
#End Region

End Module
