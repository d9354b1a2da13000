' Builds the stimulus files for one row of the item list. GetData reads and checks the row's HRTF
' set, sound, azimuth, elevation and amplitude. FileName turns those values into an output base
' name. CreateStimulus has MATLAB render left and right wave files into the stimulus work
' directory. Errors are passed as strings: each function returns an empty string on success or a
' message on failure, and output indicators 0 and 1 stay at 1 while the work runs.
Option Strict Off
Option Explicit On

Module Create

    ''' <summary>
    ''' Returns "" on success, or the error text prefixed with "Experiment Error: ". The output file
    ''' names, the amplitude and the raw error text come back through the ByRef parameters.
    ''' </summary>
    Function CreateStimulus(ByVal lRow As Integer, ByRef szOutputfn0 As String, ByRef szOutputfn1 As String, ByRef szOutputfn2 As String, ByRef sAmp As Double, ByRef szErr As String) As String
        Dim szHRTF As String
        Dim szSound As String
        Dim szAzimuth As String
        Dim szEle As String
        Dim ItemList As clsItemList

        frmMain.SetOutputStatus(0, 1)
        frmMain.SetOutputStatus(1, 1)

        System.Windows.Forms.Application.DoEvents()

        ItemList = FWintern.ItemList
        szErr = Create.GetData(lRow, szAzimuth, szEle, szHRTF, szSound, sAmp)

        ' If GetData fails, file naming is skipped, so the output name parameters keep the values
        ' the caller passed in.
        If (Len(szErr) > 0) Then GoTo GoErr

        szOutputfn0 = Create.FileName(lRow, szAzimuth, szEle, szHRTF, szSound).ToString & "_L.wav"
        szOutputfn1 = Create.FileName(lRow, szAzimuth, szEle, szHRTF, szSound).ToString & "_R.wav"

        ' An HRTF entry that contains "?" takes a separate path. A third "_M.wav" name is set and
        ' no MATLAB command is issued here, so the status text only reports whether the left file
        ' already exists.
        If InStr(szHRTF, "?") Then
            szOutputfn2 = Create.FileName(lRow, szAzimuth, szEle, szHRTF, szSound).ToString & "_M.wav"
            If Len(Dir(STIM.WorkDir & "\" & szOutputfn0)) = 0 Then
                If InStr(LCase(szErr), "undefined function or variable 'sofastart'") > 0 Then
                    szErr = "SOFAstart cannot be found! Please download the SOFA package from:" & vbNewLine & _
                    "https://sourceforge.net/projects/sofacoustics/" & vbNewLine & _
                    "and extract the files to your \MATLAB\SOFA subfolder." & vbNewLine & vbNewLine & vbNewLine & szErr
                    GoTo GoErr
                End If
                If InStr(LCase(szErr), "error") > 0 Then
                    szErr = "Matlab cannot proceed:" & vbNewLine & szErr
                    GoTo GoErr
                Else
                    szErr = "" 'only Warning existing or file already created
                End If
                System.Windows.Forms.Application.DoEvents()
                frmMain.SetStatus("Stimulus item " & Proc.TStr(lRow) & " created")
            Else
                frmMain.SetStatus("Stimulus item " & Proc.TStr(lRow) & " already existing")
            End If
        Else
            ' Only the left file's presence is tested. An existing "_L.wav" therefore skips
            ' rendering of both channels, and repeated runs reuse earlier output.
            If Len(Dir(STIM.WorkDir & "\" & szOutputfn0)) = 0 Then
                ' The reply is matched case-insensitively: any text containing "error" aborts, and
                ' any other non-empty text is shown as status.
                Dim szConnect As String = Result.RestartSofa()
                If (InStr(LCase(szConnect), "error") <> 0) Then
                    szErr = "SOFAstart cannot be found or SOFA cannot be started! Please download the SOFA package from:" & vbNewLine & _
                    "https://sourceforge.net/projects/sofacoustics/" & vbNewLine & _
                    "and extract the files to your \MATLAB\SOFA subfolder." & vbNewLine & vbNewLine & vbNewLine & szConnect
                    GoTo GoErr
                ElseIf szConnect <> "" Then
                    frmMain.SetStatus(szConnect)
                End If
                ' Every path piece goes through MatlabQuote because the command embeds it in
                ' single-quoted MATLAB strings. Azimuth and elevation are inserted as bracketed
                ' space-separated vectors.
                szErr = STIM.Matlab("VSP('" & MatlabQuote(FWintern.DataDirectory.Path(0)) & "\" & MatlabQuote(szSound) & "','" & MatlabQuote(FWintern.DataDirectory.Path(1)) & "\" & MatlabQuote(szHRTF) & "',[" & szAzimuth & "],[" & szEle & "]," & Proc.TStr(Config.glWinS) & ",'" & MatlabQuote(STIM.WorkDir) & "\" & MatlabQuote(szOutputfn0) & "','" & MatlabQuote(STIM.WorkDir) & "\" & MatlabQuote(szOutputfn1) & "','', " & Proc.TStr(lRow) & ",stimPar," & Proc.TStr(Config.gsScaling) & ");")
                If InStr(LCase(szErr), "undefined function or variable 'sofastart'") > 0 Then
                    szErr = "SOFAstart cannot be found! Please download the SOFA package from:" & vbNewLine & _
                    "https://sourceforge.net/projects/sofacoustics/" & vbNewLine & _
                    "and extract the files to your \MATLAB\SOFA subfolder." & vbNewLine & vbNewLine & vbNewLine & szErr
                    GoTo GoErr
                End If
                ' The MATLAB reply counts as a failure when it contains "error" anywhere, ignoring
                ' case. Any other reply, such as a warning, is discarded.
                If InStr(LCase(szErr), "error") > 0 Then
                    szErr = "Matlab cannot proceed:" & vbNewLine & szErr
                    GoTo GoErr
                Else
                    szErr = "" 'only Warning existing or file already created
                End If
                System.Windows.Forms.Application.DoEvents()
            End If
        End If

        ItemList = Nothing

        frmMain.SetOutputStatus(0, 0)
        frmMain.SetOutputStatus(1, 0)

        System.Windows.Forms.Application.DoEvents()
        Return ""
' The error exit resets the same output indicators as the success path, so they do not stay at 1.
GoErr:
        frmMain.SetOutputStatus(0, 0)
        frmMain.SetOutputStatus(1, 0)

        System.Windows.Forms.Application.DoEvents()

        CreateStimulus = "Experiment Error: " & szErr

    End Function

    ''' <summary>
    ''' Doubles each apostrophe so the text is valid inside a MATLAB char literal; for example,
    ''' O'Brien becomes O''Brien.
    ''' </summary>
    Private Function MatlabQuote(ByVal szText As String) As String
        Return Replace(szText, "'", "''")
    End Function

    ''' <summary>
    ''' For "?" entries the name is the experiment ID plus the sound entry. Otherwise, ID "E1",
    ''' sound "a\n.wav", azimuth "30", elevation "0" and HRTF "s\h.mat" give "E1_a#na30e0_s#h".
    ''' Azimuth and elevation are each cut to 7 characters. szHRTF and szSound are ByVal, so these
    ''' edits stay local.
    ''' </summary>
    Function FileName(ByRef lRow As Integer, ByRef szAzi As String, ByRef szEle As String, ByVal szHRTF As String, ByVal szSound As String) As String
        Dim sRet As String
        If InStr(1, szHRTF, "?") > 0 Then
            sRet = INISettings.gszExpID & "_" & szSound
        Else
            szSound = Replace(szSound, "\", "#")
            szSound = Replace(szSound, ".wav", "")
            szHRTF = Replace(szHRTF, "\", "#")
            szHRTF = Replace(szHRTF, ".mat", "")

            sRet = INISettings.gszExpID & "_" & szSound & "a" & Mid(szAzi, 1, 7) & "e" & Mid(szEle, 1, 7) & "_" & szHRTF
        End If
        Return sRet
    End Function


    Function GetData(ByRef lRow As Integer, ByRef szAzimuth As String, ByRef szEle As String, ByRef szHRTF As String, ByRef szSound As String, ByRef sAmp As Double) As String
        Dim i As Integer
        Dim szRet As String = Nothing
        Dim szTmp As String()
        Dim ItemList As clsItemList

        ItemList = FWintern.ItemList
        ' Val returns 0 for text that does not start with a number, so a blank AMP cell gives
        ' amplitude 0.
        sAmp = Val(ItemList.Item(lRow, "AMP"))

        szHRTF = Trim(ItemList.Item(lRow, "HRTF SET"))
        If Len(szHRTF) = 0 Then
            szRet = "File name of the HRTF set required. Please insert a valid file name."
            GoTo GoErr
        End If

        ' Azimuth and elevation are read and validated only when the HRTF entry has no "?".
        ' Otherwise those ByRef values are left as passed.
        If InStr(1, szHRTF, "?") = 0 Then
            szAzimuth = ItemList.Item(lRow, "AZIMUTH")
            If Len(szAzimuth) = 0 Then
                szRet = "No Azimuth defined."
                GoTo GoErr
            End If

            ' Splitting on single spaces turns doubled or trailing spaces into empty tokens, which
            ' fail IsNumeric. For example, "0 30" passes but "0  30" fails at value 2. The message
            ' numbers values from 1 and reports the list's ItemIndex rather than lRow.
            szTmp = Split(szAzimuth, " ")
            For i = 0 To Proc.GetUbound(szTmp)
                If IsNumeric(szTmp(i)) = 0 Then
                    szRet = szRet & "Azimuth Index " & Proc.TStr(FWintern.ItemList.ItemIndex) & ", value " & Proc.TStr(i + 1) & " must be a valid numeric." & vbNewLine
                    GoTo GoErr
                End If
            Next
            szEle = ItemList.Item(lRow, "ELEVATION")
            If Len(szEle) = 0 Then
                szRet = "No Elevation defined."
                GoTo GoErr
            End If
            szTmp = Split(szEle, " ")
            For i = 0 To Proc.GetUbound(szTmp)
                If IsNumeric(szTmp(i)) = 0 Then
                    szRet = szRet & "Elevation Index " & Proc.TStr(FWintern.ItemList.ItemIndex) & ", value " & Proc.TStr(i + 1) & " must be a valid numeric." & vbNewLine
                    GoTo GoErr
                End If
            Next
        End If

        ' Unlike the HRTF entry, the sound entry is not trimmed, so a cell holding only spaces
        ' passes the length check.
        szSound = ItemList.Item(lRow, "SOUND")

        If Len(szSound) = 0 Then
            szRet = "Sound file is required."
            GoTo GoErr
        End If

        ItemList = Nothing
        Return ""
GoErr:
        GetData = szRet
    End Function


End Module
