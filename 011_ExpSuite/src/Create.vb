' Creates the left and right stimulus files for one row of the item list, using Matlab to compute
' the signals. CreateStimulus first makes sure SOFA is started through RestartSofa. It then draws
' random levels into the row's "Actual Level" columns and builds both file names with FileName. If
' either file is missing, one Matlab call computes both channel vectors, and each vector is
' assembled in turn into its own open stimulus. Shared state is ItemList, the gstLeft/gstRight
' stimulus records, and the bRestartSofa flag.
Imports System.IO
Imports System.Windows


Module Create
    ''' <summary>
    ''' When True, the next RestartSofa call passes 'restart' to the SOFA start script; RestartSofa
    ''' clears it after that call.
    ''' </summary>
    Public bRestartSofa As Boolean

    ''' <summary>
    ''' The name depends only on row columns, including the actual levels, so it must be built after
    ''' those are drawn; callers add "_L"/"_R" to tell the ears apart.
    ''' </summary>
    Public Function FileName(ByRef lRow As Integer, Optional ByVal lEar As Integer = -1) As String
        Dim szReturn As String = Nothing
        With ItemList
            szReturn = gszExpID & "LC_T" & .Item(lRow, "LC_T") & "UC_T" & .Item(lRow, "UC_T") & "Az_T" & _
            .Item(lRow, "Az_T") & "Lev_T" & .Item(lRow, "Actual Level_T") & "LC_P" & .Item(lRow, "LC_P") & "UC_P" & .Item(lRow, "UC_P") & _
            "Az_P" & .Item(lRow, "Az_P") & "Lev_P" & .Item(lRow, "Actual Level_P") & _
            "Gap_T_P" & .Item(lRow, "Gap_T_P") & "HRTF" & .Item(lRow, "HRTF SET")
        End With
        FileName = szReturn
    End Function


    Public Function RestartSofa() As String
        ' A zero stability flag counts as Matlab being unavailable; the returned text contains
        ' "error", which CreateStimulus detects.
        If gblnOutputStable = 0 Then
            Return "Error: Matlab not available."
        End If

        If bRestartSofa = True Then
            frmMain.SetStatus("Force (re)start of SOFA")
            RestartSofa = STIM.Matlab("ConLocBias_SOFAstart('restart')")
        Else
            RestartSofa = STIM.Matlab("ConLocBias_SOFAstart")
        End If
        ' Cleared whatever the result, so a forced restart happens on one call only.
        bRestartSofa = False
    End Function

    'global or remote stimselect procedure
    Function CreateStimulus(ByVal lRow As Integer, ByRef szOutputfn0 As String, ByRef szOutputfn1 As String) As String
        ' Any non-empty text in Result is treated as failure and routed to CreateErrorHandler;
        ' empty means success.
        Dim Result As String = "" 'Error Code
        Dim szOutput As String = ""
        Dim sz As String = ""
        Dim szTemp As String = ""
        Dim ran As New Random()

        Randomize()

        szTemp = RestartSofa() 'Starts SOFA if not already running

        ' Case-insensitive check for "error" in the Matlab reply; any other non-empty reply is
        ' only shown as status and creation continues.
        If InStr(LCase(szTemp), "error") Then
            szTemp = "SOFAstart cannot be found or SOFA cannot be started! For now you cannot save structured meta data as SOFA!" & vbNewLine & vbNewLine & _
                     "Please download the SOFA package from:" & vbNewLine & _
                     "https://sourceforge.net/projects/sofacoustics/" & vbNewLine & _
                     "and extract the files to your \MATLAB\SOFA subfolder." & vbNewLine & vbNewLine & vbNewLine & szTemp

            Return szTemp ' Stop here
        ElseIf szTemp <> "" Then
            frmMain.SetStatus(szTemp)

        End If

        Dim Level_P As Double
        Dim Level_T As Double


        With ItemList
            'set new level for pink and target
            Level_P = CDbl(ran.NextDouble * Val(gconstExp(8).varValue) - Val(gconstExp(8).varValue) / 2)
            .Item(lRow, "Actual Level_P") = TStr(Math.Round(CDbl(Val(.Item(lRow, "Level_P")) + Val(Level_P)), 1))

            Randomize()
            Level_T = CDbl(ran.NextDouble * Val(gconstExp(8).varValue) - Val(gconstExp(8).varValue) / 2)
            .Item(lRow, "Actual Level_T") = TStr(Math.Round(CDbl(Val(.Item(lRow, "Level_T")) + Val(Level_T)), 1))
        End With

        frmMain.SetStatus("Creating item " & TStr(lRow + 1) & " in progress - Please wait...")

        ' The ear suffix goes on before the extension is added.
        szOutputfn0 = FileName(lRow, 0) & "_L"
        szOutputfn0 = STIM.AppendExtension(szOutputfn0)
        szOutputfn1 = FileName(lRow, 1) & "_R"
        szOutputfn1 = STIM.AppendExtension(szOutputfn1)

        ' check for existence of stimulus
        If STIM.CheckStimulationFile(szOutputfn0) And _
            STIM.CheckStimulationFile(szOutputfn1) Then
            frmMain.SetStatus("Stimulus item " & TStr(lRow + 1) & " already exists.")
        Else
            ' set output file name and create stimulus if it does not exist
            gstLeft.szStimFile = szOutputfn0
            Result = STIM.NewStimulus(gstLeft)
            If Len(Result) Then GoTo CreateErrorHandler
            ''''''''''''''''''''
            ' 1. write MATLAB code segment(s)
            'params:1:LC_T;2:Uc_T;3:Az_T;5:Lev_T;7 Dur_T;8 Fsam;9Ramp;10LC_P;11Uc_P;12Az_P;13Lev_P;14gap_T_p;15HRTFSET
            ''''''''''''''''''''
            If gStimOutput = STIM.GENMODE.genAcoustical Or gStimOutput = STIM.GENMODE.genAcousticalUnity Then
                ' In the acoustical modes, actual levels above 0 dB FS are rejected; the already
                ' opened left stimulus is closed before leaving.
                If CDbl(Val(ItemList.Item(lRow, "Actual Level_P"))) > 0 Then
                    Result = "Actual Level P of item " & TStr(lRow + 1) & " exceeding maximum value: " & ItemList.Item(lRow, "Actual Level_P") & " dB FS"
                    CloseStimulus()
                    GoTo CreateErrorHandler
                End If

                If CDbl(Val(ItemList.Item(lRow, "Actual Level_T"))) > 0 Then
                    Result = "Actual Level T of item " & TStr(lRow + 1) & " exceeding maximum value: " & ItemList.Item(lRow, "Actual Level_T") & " dB FS"
                    CloseStimulus()
                    GoTo CreateErrorHandler
                End If

                ' Matlab reads the HRTF set from the work directory, so a missing set is copied
                ' there from the first data directory; if it is in neither place, creation fails.
                If Not File.Exists(WorkDir & "\" & ItemList.Item(lRow, "HRTF Set")) Then
                    If File.Exists(DataDirectory.Path(0) & "\" & ItemList.Item(lRow, "HRTF Set")) = True Then
                        File.Copy(DataDirectory.Path(0) & "\" & ItemList.Item(lRow, "HRTF Set"), WorkDir & "\" & ItemList.Item(lRow, "HRTF Set"))
                        frmMain.SetStatus("Filed coped to work directory: " & DataDirectory.Path(0) & "\" & ItemList.Item(lRow, "HRTF Set"))
                    Else
                        Result = "HRTF set file not existing: " & vbNewLine & DataDirectory.Path(0) & "\" & ItemList.Item(lRow, "HRTF Set")
                        GoTo CreateErrorHandler
                    End If

                End If

                ' One call computes both channels: stimVec for the left file and stimVec2 for the
                ' right. The HRTF path is quoted as a Matlab string.
                Result = Matlab("[stimVec,stimVec2]=ConLocBias_CreateStim(stimPar," & ItemList.Item(lRow, "LC_T") & "," & ItemList.Item(lRow, "UC_T") & "," & ItemList.Item(lRow, "Az_T") & "," & _
                                ItemList.Item(lRow, "Actual Level_T") & "," & gconstExp(7).varValue & "," & ItemList.Item(lRow, "LC_P") & "," & ItemList.Item(lRow, "UC_P") & "," & _
                                ItemList.Item(lRow, "Az_P") & "," & ItemList.Item(lRow, "Actual Level_P") & "," & gconstExp(0).varValue & "," & gconstExp(1).varValue & "," & _
                                gconstExp(2).varValue & "," & ItemList.Item(lRow, "Gap_T_P") & ",'" & WorkDir & "\" & ItemList.Item(lRow, "HRTF Set") & "', " & gconstExp(6).varValue & ");")


                ' Besides "error", a reply saying the command could "not be executed" also aborts.
                If InStr(LCase(Result), "error") > 0 Or InStr(LCase(Result), "not be executed") > 0 Then
                    Result = "Matlab cannot proceed:" & vbNewLine & Result
                    CloseStimulus()
                    GoTo CreateErrorHandler
                End If

                Result = ""
                ' Assemble stimulus 
                Result = AssembleStimulus(gblnShowStimulus)
                If Len(Result) Then CloseStimulus() : GoTo CreateErrorHandler

                ' The left stimulus must be closed before the right one is opened.
                CloseStimulus()
                '##############################################
                'Now for the other stimulus file
                '##############################################
                ' set output file name and create stimulus if it does not exist
                gstRight.szStimFile = szOutputfn1
                Result = STIM.NewStimulus(gstRight)
                If Len(Result) Then GoTo CreateErrorHandler

                ''''''''''''''''''''
                ' 1. write MATLAB code segment(s)
                ''''''''''''''''''''
                With ItemList
                    Result = STIM.Matlab("stimVec=stimVec2;")
                End With
                If InStr(LCase(Result), "error") > 0 Then
                    Result = "Matlab cannot proceed:" & vbNewLine & Result
                    CloseStimulus()
                    GoTo CreateErrorHandler
                End If

                Result = ""
                ' Assemble stimulus 
                Result = AssembleStimulus(gblnShowStimulus)
                If Len(Result) Then CloseStimulus() : GoTo CreateErrorHandler

                CloseStimulus()

            Else ' unknown stmulation mode
                ' Output modes other than the two acoustical ones are rejected after the left
                ' stimulus was opened.
                Result = "Stimulation Type not supported."
                GoTo CreateErrorHandler
            End If 'gStimOutput

            ' Lets the form process pending messages so the status text updates.
            System.Windows.Forms.Application.DoEvents()
            frmMain.SetStatus("Stimuli item " & TStr(lRow + 1) & " created.")
        End If
        ' Empty means success, including when both files already existed.
        CreateStimulus = ""
        Exit Function


CreateErrorHandler:
        ' Every failure path lands here and prefixes its message.
        CreateStimulus = "Error when creating stimulus: " & vbNewLine & Result
        Exit Function

    End Function


End Module
