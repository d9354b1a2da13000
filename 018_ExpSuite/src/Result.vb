''' <summary>
''' Gathers post-processing and utility actions and runs them through Execute, which dispatches them
''' by a numeric index. Most actions build a MATLAB command string, escape each quoted argument by
''' doubling its single quotes, and send it through STIM.Matlab. They then treat any output that
''' contains "error" in any letter case as a failure. The module-level fields carry state between
''' calls: the post-processing name and parameters persist across dialogs, and bRestartSofa is read
''' and cleared by RestartSofa. ShowResponseFigure groups item responses into Item records and
''' scores them with the RMS helpers and CheckLateral. SetOffsets calibrates the tracker
''' interactively and restores the ViWo parameters and offsets it changes.
''' </summary>
Module Result

    ''' <summary>
    ''' Accumulator for one condition, meaning one distinct HRTF and sound pair. The four angle
    ''' arrays are parallel: index k of each array belongs to the same trial, and each array holds
    ''' exactly lNr filled entries.
    ''' </summary>
    Private Structure Item
        Dim szSound As String           'sound
        Dim szHRTF As String            'HRTF
        Dim sTargetLat() As Double      'lateral target
        Dim sTargetPol() As Double      'polar target
        Dim sResponseLat() As Double    'lateral response
        Dim sResponsePol() As Double    'polar response
        ''' <summary>
        ''' Also serves as the next free index when a trial is appended, so every array is resized
        ''' to lNr + 1 before writing at index lNr.
        ''' </summary>
        Dim lNr As Integer              'number of AZ samples for this condition (usually 1)
    End Structure

    ''' <summary>
    ''' Shared by RandomizeBlocks and PostProcHRTFs. A name confirmed in either dialog becomes the
    ''' default shown next time by PostProcHRTFs, for the rest of the session.
    ''' </summary>
    Private szPPName As String = "FLastname"
    ''' <summary>
    ''' These defaults for the post-processing dialog are overwritten with the last confirmed
    ''' values, so repeated runs start from what was entered before.
    ''' </summary>
    Private lPPNdivide As Integer = 3
    Private lPPTOAremoval As Integer = 2
    Private lPPfig As Integer = 1

    ''' <summary>
    ''' One-shot request flag. When True, the next RestartSofa call passes 'restart' to MATLAB, and
    ''' RestartSofa resets it to False after every call.
    ''' </summary>
    Public bRestartSofa As Boolean
    ''' <summary>
    ''' Set True by QuickPrepAndStart when the user chooses Yes, and set back to False before the
    ''' experiment starts or when a step is canceled.
    ''' </summary>
    Public gbMsgBoxQuickPrepAndStart As Boolean = False

    ''' <summary>
    ''' Maps a menu index to an action. Cases 5 and 6 call ShowPositions with (show=1, get=0) and
    ''' (show=0, get=1). Case 8 passes 1, which becomes True for the Boolean parameter, so only
    ''' selected items are used. A negative index returns at once. An index above 15 matches no case
    ''' and only clears gblnShowStimulus.
    ''' </summary>
    Public Sub Execute(ByRef lIndex As Integer)
        If lIndex <= -1 Then Exit Sub

        Select Case lIndex
            Case 0 : SetOffsets()
            Case 1 : CalcMaxVelocity()
            Case 2 : CalcAvgMaxVelocity()
            Case 3 : PostProcHRTFs()
            Case 4 : RandomizeBlocks()
            Case 5 : ShowPositions(True, 1, 0)
            Case 6 : ShowPositions(True, 0, 1)
            Case 7 : ShowResponseFigure()
            Case 8 : ShowResponseFigure(1)
            Case 9 : ShowTrajectory()
            Case 10 : CalcMaxHRTFScalingFactor()
            Case 11 : HorizontalPolar2Geodesic()
            Case 12 : TestAcousticFeedbackAfterResponse()
            Case 13 : TestAcousticFeedbackOutsideReference()
            Case 14 : TrackerRecording()
            Case 15 : StreamUnity2BeRTA()
        End Select

        ' Runs after every dispatched action, including indexes that match no case, but not for
        ' negative ones.
        FWintern.gblnShowStimulus = False
    End Sub

    '*****************************************************************************************
    Private Sub StreamUnity2BeRTA()

        Dim szErr As String = ""

        ' Toggles the stream: when it is currently on it is switched off, otherwise it is switched
        ' on. Both calls return an empty string when they succeed.
        If ViWo.gblnViWoUnityStream = True Then
            szErr = ViWo.StreamUnityBeRTAoff()
        Else
            szErr = ViWo.StreamUnityBeRTAon()
        End If

        ' Non-empty text means failure and is reported both in the status bar and in a dialog.
        ' Nothing is rolled back.
        If szErr <> "" Then
            frmMain.SetStatus("Unity/BeRTA connection error: " + szErr)
            MsgBox("Unity/BeRTA connection error: " & vbCrLf & vbCrLf & szErr, MsgBoxStyle.Exclamation, "Unity & BeRTA Connection")
        End If
    End Sub

    '*****************************************************************************************
    Private Sub RandomizeBlocks()
        ' A stable output connection is required, because the work is done by a MATLAB function.
        If FWintern.gblnOutputStable = False Then
            MsgBox("Matlab connection required.", MsgBoxStyle.Exclamation, "Post Process HRTFs")
            Exit Sub
        End If

        Dim szError As String
        Dim frmInput As frmInputBox
        Dim lPos As Integer
        Dim szName As String = "FLastname"

        ' Derives the default name from the current directory: the text after the first "\NH\",
        ' "\CI\" or "\HI\" marker, checked in that order. For "C:\Data\NH\P01\Exp1", InStr finds
        ' the marker at position 8, and 8 + 4 = 12 points at "P". Mid then takes 12 characters,
        ' "P01\Exp1", which is cut at the backslash to give "P01". Names longer than 12 characters
        ' are truncated. Without a marker the default stays "FLastname".
        lPos = 0
        If InStr(1, INIOptions.gszCurrentDir, "\NH\") > 0 Then
            lPos = InStr(1, INIOptions.gszCurrentDir, "\NH\") + 4
        ElseIf InStr(1, INIOptions.gszCurrentDir, "\CI\") > 0 Then
            lPos = InStr(1, INIOptions.gszCurrentDir, "\CI\") + 4
        ElseIf InStr(1, INIOptions.gszCurrentDir, "\HI\") > 0 Then
            lPos = InStr(1, INIOptions.gszCurrentDir, "\HI\") + 4
        End If
        If lPos > 0 Then
            szName = Mid(INIOptions.gszCurrentDir, lPos, 12)
            If InStr(1, szName, "\") > 0 Then szName = Left(szName, InStr(1, szName, "\") - 1)
        End If

        frmInput = New frmInputBox
        frmInput.Add("Name", FWintern.VariableFlags.vfString, szName, "FLastname", 0, 0)
        frmInput.SetLeft = frmMain.Left + 100
        frmInput.SetTop = frmMain.Top + 200

        ' Keeps the main window from staying above the parameter dialog that is about to open.
        frmMain.TopMost = False

        ' ShowForm returns False when the dialog is canceled. The form is disposed and szPPName
        ' keeps its previous value.
        If frmInput.ShowForm("Input Parameters for LocaDyn_RandomizeBlocks") = False Then
            frmInput.Dispose()
            Exit Sub
        End If

        ' Stored in the module field, so PostProcHRTFs offers this name as its default.
        szPPName = frmInput.Item(0)
        frmInput.Dispose()

        ' Doubling single quotes keeps the name a valid MATLAB character literal, so a'b becomes
        ' 'a''b'.
        Dim szCMD As String = "[output]=LocaDyn_RandomizeBlocks('" & Replace(szPPName, "'", "''") & "');"

        ' Lets the UI finish closing the dialog and repaint before the MATLAB call starts.
        System.Windows.Forms.Application.DoEvents()

        ' Any non-empty output is shown as information. Unlike the other actions, no "error" check
        ' decides success here.
        szError = STIM.Matlab(szCMD)
        If szError <> "" Then
            MsgBox("Output of LocaDyn_RandomizeBlocks:" & vbCrLf & vbCrLf & szError, MsgBoxStyle.Information, "LocaDyn_RandomizeBlocks")
        End If
    End Sub

    '*****************************************************************************************
    Private Sub PostProcHRTFs()
        If FWintern.gblnOutputStable = False Then
            MsgBox("Matlab connection required.", MsgBoxStyle.Exclamation, "Post Process HRTFs")
            Exit Sub
        End If

        Dim frmInput As frmInputBox

        frmInput = New frmInputBox
        ' Each field is prefilled from the module fields, so the last confirmed values reappear.
        frmInput.Add("Name", FWintern.VariableFlags.vfString, szPPName, "FLastname", 0, 0)
        frmInput.Add("NDivide", FWintern.VariableFlags.vfInteger, Proc.TStr(lPPNdivide), "", 0, 0)
        frmInput.Add("TOAremoval", FWintern.VariableFlags.vfInteger, Proc.TStr(lPPTOAremoval), "0;1;2", 0, 0)
        frmInput.Add("fig", FWintern.VariableFlags.vfInteger, Proc.TStr(lPPfig), "0;1", 0, 0)
        frmInput.SetLeft = frmMain.Left + 100
        frmInput.SetTop = frmMain.Top + 200

        frmMain.TopMost = False

        If frmInput.ShowForm("Input Parameters for LocaDyn_PostProcHRTFs") = False Then
            frmInput.Dispose()
            Exit Sub
        End If

        szPPName = frmInput.Item(0)
        ' Val returns 0 for non-numeric text, and the Double it returns is converted implicitly to
        ' the Integer field.
        lPPNdivide = Val(frmInput.Item(1))
        lPPTOAremoval = Val(frmInput.Item(2))
        lPPfig = Val(frmInput.Item(3))
        frmInput.Dispose()

        Dim szCMD As String
        ' With the defaults and name P01, the command is [TOAcheck]=LocaDyn_PostProcHRTFs('P01',
        ' 3, 2, 1);
        szCMD = "[TOAcheck]=LocaDyn_PostProcHRTFs('" & Replace(szPPName, "'", "''") & "', " & Proc.TStr(lPPNdivide) & ", " & Proc.TStr(lPPTOAremoval) & ", " & Proc.TStr(lPPfig) & ");"

        System.Windows.Forms.Application.DoEvents()

        Dim szError As String

        szError = STIM.Matlab(szCMD)
        ' Only the substring "error" marks a failure. Any other output, including warnings, takes
        ' the success path.
        If InStr(LCase(szError), "error") > 0 Then
            MsgBox("Error in LocaDyn_PostProcHRTFs:" & vbCrLf & vbCrLf & szError, MsgBoxStyle.Critical, "LocaDyn_PostProcHRTFs")
        Else
            ' Reads TOAcheck back from the MATLAB workspace, where the preceding command assigned
            ' it. The disp output is trimmed for the dialog.
            MsgBox("Post Processing HRTFs finished successfully. TOA sanity check:" & vbCrLf & vbCrLf & Trim(STIM.Matlab("disp(TOAcheck)")), MsgBoxStyle.Information, "LocaDyn_PostProcHRTFs")
        End If
    End Sub

    '*****************************************************************************************
    Public Sub CalcAvgMaxVelocity()
        ' dAz and dEle start at 0 and are summed over the counted items before the mean is taken.
        Dim dAz As Double, dEle As Double
        Dim i As Integer
        Dim lItems As Integer
        Dim mItemList As ExpSuite.clsItemList

        mItemList = FWintern.ItemList
        If mItemList.ItemCount = 0 Then
            MsgBox("No items in the list!", MsgBoxStyle.Exclamation, "Show Response Figure")
            Exit Sub
        End If

        lItems = 0
        For i = 0 To mItemList.ItemCount - 1
            ' An item is counted only if its status is FinishedOK and both max-velocity columns
            ' are non-empty. Other items are ignored without comment.
            If mItemList.ItemStatus(i, "") = clsItemList.Status.FinishedOK Then
                If Len(mItemList.Item(i, "MAX VEL A")) > 0 And Len(mItemList.Item(i, "MAX VEL E")) > 0 Then
                    dAz += Val(mItemList.Item(i, "MAX VEL A"))
                    dEle += Val(mItemList.Item(i, "MAX VEL E"))
                    lItems += 1
                End If
            End If
        Next
        ' Prevents a division by zero when no item qualified.
        If lItems = 0 Then
            MsgBox("No valid items found.", MsgBoxStyle.Critical, "Average Max Velocities")
            Exit Sub
        End If

        ' Means are rounded to two decimals. For two items with azimuth values 120 and 80, the
        ' azimuth shown is 100.
        MsgBox("Average Max Velocities (" & Proc.TStr(lItems) & " items):" & vbCrLf & vbCrLf & "Azimuth:  " & vbTab & Proc.TStr(Math.Round(dAz / lItems, 2)) & vbCrLf & "Elevation:" & vbTab & Proc.TStr(Math.Round(dEle / lItems, 2)), MsgBoxStyle.OkOnly, "Average Max Velocities")
        mItemList = Nothing
    End Sub

    '*****************************************************************************************
    Public Sub CalcMaxVelocity(Optional ByVal lIndex As Integer = -1)
        ' Works in three modes: -1 processes all selected items with dialogs, -2 runs one call on
        ' a dummy file and stores nothing, and any other index processes that single item and
        ' reports problems only in the status bar.
        Dim szCMD As String, szError As String
        Dim szRecFile As String
        Dim i As Integer

        If lIndex = -1 Then
            '-- no item index given. Calculate for all selected items!

            If FWintern.gblnOutputStable = False Then
                MsgBox("Connect to output first. A work directory is required.", MsgBoxStyle.Exclamation, "Calculate Velocity")
                Exit Sub
            End If

            If FWintern.ItemList.ItemCount = 0 Then
                MsgBox("No items in the list!", MsgBoxStyle.Exclamation, "Calculate Velocity")
                Exit Sub
            End If

            If FWintern.ItemList.SelectedItems.Count = 0 Then
                MsgBox("No (valid) items selected.", MsgBoxStyle.Exclamation, "Calculate Velocity")
                Exit Sub
            End If

            ' lIndex is reused as the current item. Cancel is checked before the MATLAB call,
            ' right before it and after it, so an abort takes effect between items.
            For i = 0 To FWintern.ItemList.SelectedItems.Length - 1
                lIndex = FWintern.ItemList.SelectedItems(i)

                If FWintern.gblnCancel = True Then GoTo CanceledCalc

                ' The recording is expected in the work directory as "Tracker_" + the item's
                ' record prefix + " stim.csv".
                szRecFile = "Tracker_" & Output.CreateRecPrefix(lIndex) & " stim.csv"

                ' A missing recording is only reported in the status bar, and the loop carries on
                ' with the next selected item.
                If My.Computer.FileSystem.FileExists(STIM.WorkDir & "\" & szRecFile) = True Then
                    szCMD = "[maxVel] = LocaDyn_CalcVelocity('" & Replace(STIM.WorkDir & "\" & szRecFile, "'", "''") & "');"

                    System.Windows.Forms.Application.DoEvents()

                    If FWintern.gblnCancel = True Then GoTo CanceledCalc

                    szError = STIM.Matlab(szCMD)
                    ' A MATLAB error stops the whole batch. Items processed earlier keep their
                    ' newly written values.
                    If InStr(LCase(szError), "error") > 0 Then
                        MsgBox("Matlab cannot proceed:" & vbCrLf & szError, MsgBoxStyle.Critical, "Calculate Velocity, Item #" & Proc.TStr(lIndex + 1))
                        Exit Sub
                    End If

                    ' maxVel(1) is stored in the azimuth column and maxVel(2) in the elevation
                    ' column. Line feeds are removed from the disp output and the result is
                    ' trimmed before it is stored as text.
                    FWintern.ItemList.Item(lIndex, "Max Vel A") = Trim(Replace(STIM.Matlab("disp(maxVel(1))"), vbLf, ""))
                    FWintern.ItemList.Item(lIndex, "Max Vel E") = Trim(Replace(STIM.Matlab("disp(maxVel(2))"), vbLf, ""))
                Else
                    frmMain.SetStatus("Tracker recording not existing: " & STIM.WorkDir & "\" & szRecFile)
                End If

                System.Windows.Forms.Application.DoEvents()

                If FWintern.gblnCancel = True Then GoTo CanceledCalc
            Next
        ElseIf lIndex = -2 Then
            '-- define loading properties
            szCMD = "[maxVel] = LocaDyn_CalcVelocity('LocaDyn_dummy.csv');"
            ' Only errors matter in this mode: they go to the status bar and no item values are
            ' written.
            szError = STIM.Matlab(szCMD)
            If InStr(LCase(szError), "error") > 0 Then
                frmMain.SetStatus("Error in LocaDyn_CalcVelocity: " & szError)
                Exit Sub
            End If
        Else
            ' The single-item mode shows no dialogs, so it can run without user interaction.
            ' Errors and missing files end up in the status bar.
            szRecFile = "Tracker_" & Output.CreateRecPrefix(lIndex) & " stim.csv"

            If My.Computer.FileSystem.FileExists(STIM.WorkDir & "\" & szRecFile) = True Then
                szCMD = "[maxVel] = LocaDyn_CalcVelocity('" & Replace(STIM.WorkDir & "\" & szRecFile, "'", "''") & "');"

                szError = STIM.Matlab(szCMD)
                If InStr(LCase(szError), "error") > 0 Then
                    frmMain.SetStatus("Error in LocaDyn_CalcVelocity: " & szError)
                Else
                    FWintern.ItemList.Item(lIndex, "Max Vel A") = Trim(Replace(STIM.Matlab("disp(maxVel(1))"), vbLf, ""))
                    FWintern.ItemList.Item(lIndex, "Max Vel E") = Trim(Replace(STIM.Matlab("disp(maxVel(2))"), vbLf, ""))
                End If
            Else
                frmMain.SetStatus("Tracker recording not existing: " & STIM.WorkDir & "\" & szRecFile)
            End If
        End If

        ' Keeps normal completion from falling through into the cancel label below.
        Exit Sub

CanceledCalc:
        frmMain.SetStatus("Calculate Velocity Canceled")
    End Sub

    '*****************************************************************************************
    Public Sub TrackerRecording()
        If FWintern.gblnOutputStable = False Then
            MsgBox("Connect to output first. A work directory is required.", MsgBoxStyle.Exclamation, "Tracker Recording")
            Exit Sub
        End If

        Dim szFile As String
        ' The file name comes from the current time in HHmmss format, so two recordings started
        ' within the same second share a name.
        szFile = "Tracker_" & Date.Now.ToString("HHmmss") & ".csv"

        ' Starts writing tracker data to the file. The modal message box holds the recording open,
        ' and once OK is pressed the call with an empty file name follows, which the message
        ' presents as stopping the recording.
        Tracker.RecordTracker(0, STIM.WorkDir & "\" & szFile, False)
        MsgBox("Tracker position & rotation recording in progress. Press 'ok' to stop recording." & vbCrLf & vbCrLf & "Output file: " & vbCrLf & STIM.WorkDir & "\" & szFile, MsgBoxStyle.Information, "Tracker Recording in Progress...")
        Tracker.RecordTracker(0, "", False)
    End Sub

    '*****************************************************************************************
    Public Function RestartSofa() As String
        ' The returned text contains "Error", so callers that look for "error" in any letter case
        ' treat it as a failure.
        If FWintern.gblnOutputStable = False Then
            Return "Error: Matlab not available."
        End If

        ' The one-shot flag decides whether SOFA is forced to restart or merely started.
        If bRestartSofa = True Then
            frmMain.SetStatus("Force (re)start of SOFA")
            RestartSofa = STIM.Matlab("LocaDyn_SOFAstart('restart')")
        Else
            RestartSofa = STIM.Matlab("LocaDyn_SOFAstart")
        End If

        ' Cleared after every call, so a forced restart applies only to the next call. The MATLAB
        ' output is returned as it is, and callers treat text containing "error" as a failure and
        ' other text as a status message.
        bRestartSofa = False
    End Function

    '*****************************************************************************************
    Public Sub TestAcousticFeedbackAfterResponse()
        ' szErr starts as Nothing. In VB a string comparison treats Nothing as equal to "", so the
        ' check below passes when output is connected.
        Dim szErr As String = Nothing

        If FWintern.gblnOutputStable = False Then szErr = "Not connected to output!"
        If szErr <> "" Then GoTo TestSignalError

        ' An empty return means the tone played. Any other text is shown in the error dialog.
        szErr = Events.PlayAcousticFeedback("afterresponse.wav", 50, True, False)
        If szErr <> "" Then GoTo TestSignalError

        Exit Sub

TestSignalError:
        MsgBox("Error when stimulating afterresponse.wav: " & szErr, MsgBoxStyle.Critical, "Test warning tone for 'after response'")
    End Sub

    '*****************************************************************************************
    Public Sub TestAcousticFeedbackOutsideReference()
        ' Same sequence as the "after response" test, but with the out-of-reference tone file.
        Dim szErr As String = Nothing

        If FWintern.gblnOutputStable = False Then szErr = "Not connected to output!"
        If szErr <> "" Then GoTo TestSignalError

        szErr = Events.PlayAcousticFeedback("outsidereference.wav", 50, True, False)
        If szErr <> "" Then GoTo TestSignalError

        Exit Sub

TestSignalError:
        MsgBox("Error when stimulating outsidereference.wav: " & szErr, MsgBoxStyle.Critical, "Test warning tone for 'out of reference'")
    End Sub

    '*****************************************************************************************
    Public Sub CalcMaxHRTFScalingFactor()
        ' sngLowestFactor starts at 0 and can only decrease, so the reported value is the minimum
        ' of 0 and all computed factors. If every factor is positive, it stays 0.
        Dim sngLowestFactor As Double, sngFactor As Double
        Dim sngScale As Double
        Dim lItem As Integer
        Dim lListIndex As Integer
        Dim szTarg As String = "", szSrc As String = ""
        Dim szHRTFset As String = "", szSound As String = ""
        ' Scratch buffer of 41 elements that Create.GetData receives. Its contents are not used
        ' here.
        Dim lTMP() As Integer = New Integer(40) {}
        Dim lNum As Integer
        Dim szCMD As String, szError As String
        ' Holds a MATLAB character literal passed as the last argument: an empty '' by default, or
        ' 'all' once the user chooses all positions.
        Dim szAllPos As String = "''"

        ' Any output mode other than 7 is rejected before MATLAB is touched.
        If INISettings.gStimOutput <> 7 Then
            szError = "Not implemented for VBAP stimulation."
            GoTo CalcError
        End If

        If FWintern.ItemList.ItemCount = 0 Then
            szError = "No items selected!"
            GoTo CalcError
        End If

        ' Initializes factor in the MATLAB workspace. Here any output at all counts as failure,
        ' which is stricter than the "error" check used elsewhere.
        szError = STIM.Matlab("factor=0;")
        If Len(szError) > 0 Then GoTo CalcError

        ' RestartSofa output containing "error" aborts with an install hint. Other output is only
        ' shown in the status bar.
        szError = RestartSofa()
        If InStr(LCase(szError), "error") <> 0 Then
            szError = "SOFAstart cannot be found or SOFA cannot be started! Please download the SOFA package from:" & vbCrLf & "https://sourceforge.net/projects/sofacoustics/" & vbCrLf & "and extract the files to your \MATLAB\SOFA subfolder." & vbCrLf & vbCrLf & vbCrLf & szError
            GoTo CalcError
        ElseIf szError <> "" Then
            frmMain.SetStatus(szError)
        End If

        ' With exactly one selected item, its condition is read first to build the question. The
        ' list's ItemIndex is saved and restored around GetData.
        If FWintern.ItemList.SelectedItems.Length = 1 Then
            With FWintern.ItemList
                lListIndex = .ItemIndex
                szError = Create.GetData(lListIndex, szTarg, szSrc, szHRTFset, szSound, sngScale, lNum, lTMP)
                .ItemIndex = lListIndex
            End With
            If Len(szError) > 0 Then GoTo CalcError

            ' Yes switches to 'all' positions, No keeps the item's own target and source values,
            ' and Cancel leaves without computing anything.
            Select Case MsgBox("Do you want to calculate Max. HRTF Scaling factor for ALL possible positions for selected condition?" & vbCrLf & vbCrLf & "Sound:" & vbTab & szSound & vbCrLf & "HRTF Set:" & vbTab & szHRTFset & vbCrLf & vbCrLf & "Positions:" & vbCrLf & " YES -> " & vbTab & "ALL POSITIONS" & vbCrLf & " NO -> " & vbTab & "Azi: " & szTarg & ", Ele: " & szSrc, MsgBoxStyle.YesNoCancel Or MsgBoxStyle.Question, "Max. HRTF Scaling Factor")
                Case MsgBoxResult.Yes
                    szAllPos = "'all'"
                    If Len(szError) > 0 Then GoTo CalcError
                Case MsgBoxResult.Cancel
                    Exit Sub
            End Select
        End If

        ' With several selected items no question is asked, and szAllPos stays the empty literal.
        If FWintern.ItemList.SelectedItems.Length >= 1 Then
            frmMain.SetProgressbar(0)
            For lListIndex = 0 To FWintern.ItemList.SelectedItems.Length - 1
                lItem = FWintern.ItemList.SelectedItems(lListIndex)
                If szAllPos = "'all'" Then
                    frmMain.SetStatus("Calculating Max. HRTF Scaling Factor for all positions")
                Else
                    frmMain.SetStatus("Calculating Max. HRTF Scaling Factor for item " & (lItem + 1))
                End If
                szError = Create.GetData(lItem, szTarg, szSrc, szHRTFset, szSound, sngScale, lNum, lTMP)
                If Len(szError) > 0 Then GoTo CalcError
                ' Sound files are looked up under DataDirectory.Path(0) and HRTF sets under
                ' Path(1). stimPar must already exist in the MATLAB workspace, because it is
                ' passed by name.
                szCMD = "factor=CalcMaxHRTFScalingFactor('" & Replace(FWintern.DataDirectory.Path(0) & "\" & szSound, "'", "''") & "','" & Replace(FWintern.DataDirectory.Path(1) & "\" & szHRTFset, "'", "''") & "',[" & szTarg & "],[" & szSrc & "]," & Proc.TStr(Config.glWinS) & ",stimPar," & szAllPos & ");"
                szError = STIM.Matlab(szCMD)

                ' The missing-SOFAload message is checked first so the user gets the install hint.
                ' The general "error" check comes second.
                If InStr(LCase(szError), "undefined function 'sofaload'") > 0 Then
                    szError = "SOFAload cannot be found! Please download the SOFA package from:" & vbCrLf & "https://sourceforge.net/projects/sofacoustics/" & vbCrLf & "and extract the files to your \MATLAB\SOFA subfolder." & vbCrLf & vbCrLf & vbCrLf & szError
                    GoTo CalcError
                ElseIf InStr(LCase(szError), "error") > 0 Then
                    szError = "Matlab cannot proceed:" & vbCrLf & szError
                    GoTo CalcError
                End If
                ' Val parses the leading number of the disp output and gives 0 if none is found.
                sngFactor = Val(STIM.Matlab("disp(factor)").Trim)
                ' Appends "Factor: <value>" to the item's DESCRIPTION column instead of replacing
                ' it, so repeated runs add further entries.
                FWintern.ItemList.AppendToItem(lItem, "DESCRIPTION", False, " ") = "Factor: " & Proc.TStr(sngFactor)
                If sngLowestFactor > sngFactor Then sngLowestFactor = sngFactor
                ' Percentage of finished items. For the 2nd of 4 selected items, (1 + 1) / 4 * 100
                ' = 50.
                frmMain.SetProgressbar((lListIndex + 1) / FWintern.ItemList.SelectedItems.Length * 100)
                System.Windows.Forms.Application.DoEvents()
                ' Canceling returns at once, so the adopt question is skipped and the progress bar
                ' keeps its current value.
                If FWintern.gblnCancel = True Then Exit Sub
            Next

            ' Adopting writes the value to Config.gsScaling and to the first experiment constant
            ' and marks the settings as changed. Saving them is left to the user.
            If MsgBox("Max. HRTF Scaling Factor is " & Proc.TStr(sngLowestFactor) & "dB." & vbCrLf & "Do you want to adopt the value to settings?" & vbCrLf & vbCrLf & "Do NOT forget to save settings!!!", vbQuestion Or vbYesNo, "Max. HRTF Scaling Factor") = vbYes Then
                Config.gsScaling = sngLowestFactor
                INISettings.gconstExp(1).varValue = Proc.TStr(sngLowestFactor)
                FWintern.gblnSettingsChanged = True
            End If
        End If

        frmMain.SetProgressbar(0)
        Exit Sub

CalcError:
        MsgBox(szError, MsgBoxStyle.Critical, "Calculating Max. HRTF Scaling Factor")
    End Sub

    ''' <summary>
    ''' Builds a per-condition error table from items that have a response and can also plot each
    ''' condition in MATLAB. False uses the whole list, True only the selected items.
    ''' </summary>
    Public Sub ShowResponseFigure(Optional ByVal bSelectedItems As Boolean = False)
        Dim frmResults As frmResult
        Dim stItem() As Item
        Dim stDif As Item, lIndex As Integer, lTemp As Integer, N As Integer
        Dim dTarAz As Double, dTarEle As Double
        Dim dResAz As Double, dResEle As Double
        Dim lSamples As Integer
        Dim i As Integer
        Dim mItemList As ExpSuite.clsItemList
        Dim lItemIndex As Integer
        Dim szErr As String, szTmp As String
        Dim szTmp2 As String, szTmp3 As String
        Dim dQE As Double
        Dim nCM As Integer
        Dim sItemTarAz() As Double
        Dim sItemTarEle() As Double
        Dim dRMS As Double, dBias As Double

        ' The form is created up front. Every early exit drops the reference without showing it.
        frmResults = New frmResult
        frmResults.Init()

        '-- find different HRTFs and different sounds
        mItemList = FWintern.ItemList
        If mItemList.ItemCount = 0 Then
            MsgBox("No items in the list!", MsgBoxStyle.Exclamation, "Show Response Figure")
            GoTo ResultClean
        End If

        nCM = 0
        If bSelectedItems = False Then
            For i = 0 To mItemList.ItemCount - 1
                ' Items without a response azimuth are skipped through the label at the end of the
                ' loop body.
                If Len(mItemList.Item(i, "RESPONSE A")) <= 0 Then GoTo DontUseItem

                ' A space in a target value, as in the "L 30" form that HorizontalPolar2Geodesic
                ' writes, makes the target 0/0 instead of converting it.
                If InStr(1, mItemList.Item(i, "TARGET A"), " ") > 0 Or InStr(1, mItemList.Item(i, "TARGET E"), " ") > 0 Then
                    dTarAz = 0
                    dTarEle = 0
                Else
                    ' Converts geodesic azimuth/elevation into lateral (dTarAz) and polar
                    ' (dTarEle) angles. The response below is converted in the same way.
                    Auxi.Geodesic2HorizontalPolar(Val(mItemList.Item(i, "TARGET A")), Val(mItemList.Item(i, "TARGET E")), dTarAz, dTarEle)
                End If

                stDif.szHRTF = mItemList.Item(i, "HRTF")
                stDif.szSound = mItemList.Item(i, "SOUND")
                Auxi.Geodesic2HorizontalPolar(Val(mItemList.Item(i, "RESPONSE A")), Val(mItemList.Item(i, "RESPONSE E")), dResAz, dResEle)

                '-- check if HRTF and sound already exist
                lTemp = 0
                ' Linear search for the same HRTF and sound. Exit For leaves N on the matching
                ' group, which the Else branch below relies on.
                If nCM > 0 Then
                    For N = 0 To UBound(stItem)

                        If stItem(N).szHRTF = stDif.szHRTF And stItem(N).szSound = stDif.szSound Then lTemp = 1
                        If lTemp = 1 Then Exit For 'found a same set
                    Next
                End If

                If lTemp = 0 Then
                    ' Grows the group array by one. A new group starts with one trial stored at
                    ' index 0 of each of its four arrays.
                    ReDim Preserve stItem(nCM)

                    stItem(nCM).szHRTF = stDif.szHRTF
                    stItem(nCM).szSound = stDif.szSound
                    stItem(nCM).lNr = 1

                    ReDim stItem(nCM).sTargetLat(0)
                    ReDim stItem(nCM).sTargetPol(0)
                    ReDim stItem(nCM).sResponseLat(0)
                    ReDim stItem(nCM).sResponsePol(0)
                    stItem(nCM).sTargetLat(0) = dTarAz
                    stItem(nCM).sTargetPol(0) = dTarEle
                    stItem(nCM).sResponseLat(0) = dResAz
                    stItem(nCM).sResponsePol(0) = dResEle

                    nCM = nCM + 1
                Else
                    ' Appends at index lNr after growing each of the four arrays by one, which
                    ' keeps them parallel.
                    ReDim Preserve stItem(N).sTargetLat(stItem(N).lNr)
                    ReDim Preserve stItem(N).sTargetPol(stItem(N).lNr)
                    ReDim Preserve stItem(N).sResponseLat(stItem(N).lNr)
                    ReDim Preserve stItem(N).sResponsePol(stItem(N).lNr)
                    stItem(N).sTargetLat(stItem(N).lNr) = dTarAz
                    stItem(N).sTargetPol(stItem(N).lNr) = dTarEle
                    stItem(N).sResponseLat(stItem(N).lNr) = dResAz
                    stItem(N).sResponsePol(stItem(N).lNr) = dResEle
                    stItem(N).lNr = stItem(N).lNr + 1
                End If

DontUseItem:
            Next
        Else
            ' In selection mode, an empty selection ends the method before anything is grouped.
            If FWintern.ItemList.SelectedItems.Length < 1 Then
                MsgBox("No valid item selected.", MsgBoxStyle.Critical)
                frmResults = Nothing
                Exit Sub
            End If

            For lItemIndex = 0 To FWintern.ItemList.SelectedItems.Length - 1
                i = FWintern.ItemList.SelectedItems(lItemIndex)
                ' Continue For has the same effect here as the DontUseItem label in the all-items
                ' branch.
                If Len(mItemList.Item(i, "RESPONSE A")) <= 0 Then Continue For

                If InStr(1, mItemList.Item(i, "TARGET A"), " ") > 0 Or InStr(1, mItemList.Item(i, "TARGET E"), " ") > 0 Then
                    dTarAz = 0
                    dTarEle = 0
                Else
                    Auxi.Geodesic2HorizontalPolar(Val(mItemList.Item(i, "TARGET A")), Val(mItemList.Item(i, "TARGET E")), dTarAz, dTarEle)
                End If

                stDif.szHRTF = mItemList.Item(i, "HRTF")
                stDif.szSound = mItemList.Item(i, "SOUND")
                Auxi.Geodesic2HorizontalPolar(Val(mItemList.Item(i, "RESPONSE A")), Val(mItemList.Item(i, "RESPONSE E")), dResAz, dResEle)

                '-- check if HRTF and sound already exist
                lTemp = 0
                If nCM > 0 Then
                    For N = 0 To UBound(stItem)

                        If stItem(N).szHRTF = stDif.szHRTF And stItem(N).szSound = stDif.szSound Then lTemp = 1
                        If lTemp = 1 Then Exit For 'found a same set
                    Next
                End If

                If lTemp = 0 Then
                    ReDim Preserve stItem(nCM)

                    stItem(nCM).szHRTF = stDif.szHRTF
                    stItem(nCM).szSound = stDif.szSound
                    stItem(nCM).lNr = 1

                    ReDim stItem(nCM).sTargetLat(0)
                    ReDim stItem(nCM).sTargetPol(0)
                    ReDim stItem(nCM).sResponseLat(0)
                    ReDim stItem(nCM).sResponsePol(0)
                    stItem(nCM).sTargetLat(0) = dTarAz
                    stItem(nCM).sTargetPol(0) = dTarEle
                    stItem(nCM).sResponseLat(0) = dResAz
                    stItem(nCM).sResponsePol(0) = dResEle

                    nCM = nCM + 1
                Else
                    ReDim Preserve stItem(N).sTargetLat(stItem(N).lNr)
                    ReDim Preserve stItem(N).sTargetPol(stItem(N).lNr)
                    ReDim Preserve stItem(N).sResponseLat(stItem(N).lNr)
                    ReDim Preserve stItem(N).sResponsePol(stItem(N).lNr)
                    stItem(N).sTargetLat(stItem(N).lNr) = dTarAz
                    stItem(N).sTargetPol(stItem(N).lNr) = dTarEle
                    stItem(N).sResponseLat(stItem(N).lNr) = dResAz
                    stItem(N).sResponsePol(stItem(N).lNr) = dResEle
                    stItem(N).lNr = stItem(N).lNr + 1
                End If
            Next
        End If
        mItemList = Nothing

        ' Neither the table nor the plots are produced when no item had a response.
        If nCM = 0 Then
            MsgBox("There is no item with a valid response entry.", MsgBoxStyle.Critical)
            frmResults = Nothing
            Exit Sub
        End If

        If nCM > 0 Then
            '-- check for different HRTFs and sounds
            stDif.szHRTF = "0"
            stDif.szSound = "0"
            For N = 1 To nCM - 1
                If stItem(N).szHRTF <> stItem(0).szHRTF Then stDif.szHRTF = "1"
                If stItem(N).szSound <> stItem(0).szSound Then stDif.szSound = "1"
            Next
        Else
            stDif.szHRTF = "1"
            stDif.szSound = "1"
        End If

        With frmResults.ResultList
            N = Val(stDif.szHRTF) + Val(stDif.szSound)

            '-- define column header
            .AddCol("Index", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = 1
            ' The flags hold "0" or "1", both non-empty, so the Sound and HRTF columns are added
            ' in every case.
            If Len(stDif.szSound) <> 0 Then
                .AddCol("Sound", clsItemList.ItemListFlags.ifString, "", 0, 0)
                N = N + 1
            End If
            If Len(stDif.szHRTF) <> 0 Then
                .AddCol("HRTF", clsItemList.ItemListFlags.ifString, "", 0, 0)
                N = N + 1
            End If
            .AddCol("# Items", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = N + 1
            .AddCol("# valid lateral", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = N + 1
            .AddCol("lateral error", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = N + 1
            .AddCol("lateral bias", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = N + 1
            .AddCol("# valid polar", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = N + 1
            .AddCol("polar error", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = N + 1
            .AddCol("polar bias", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = N + 1
            .AddCol("quadrant error %", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = N + 1
            .AddCol("polar corr.", clsItemList.ItemListFlags.ifString, "", 0, 0)
            N = N + 1

            ' lSamples is reused to hold the answer. MsgBoxResult.Yes equals 6, and so does the
            ' value set directly when there is one condition, so 6 means plot.
            If FWintern.gblnOutputStable = True And STIM.UseMatlab = True And nCM > 1 Then
                lSamples = MsgBox(nCM & " conditions found. Do you want to plot data anyway (" & (3 * nCM) & " figures)?", MsgBoxStyle.Question Or MsgBoxStyle.YesNo, "Show Response")
            Else
                lSamples = 6
            End If

            ' One table row per condition group, numbered from 1 in the Index column.
            .ItemCount = nCM
            For lIndex = 0 To nCM - 1
                N = 0
                .Item(lIndex, 0) = lIndex + 1
                N = N + 1

                If Len(stDif.szSound) <> 0 Then
                    .Item(lIndex, N) = stItem(lIndex).szSound
                    N = N + 1
                End If
                If Len(stDif.szHRTF) <> 0 Then
                    .Item(lIndex, N) = stItem(lIndex).szHRTF
                    N = N + 1
                End If
                .Item(lIndex, N) = stItem(lIndex).lNr
                N = N + 1

                sItemTarAz = Proc.CopyArray(stItem(lIndex).sResponseLat)
                sItemTarEle = Proc.CopyArray(stItem(lIndex).sTargetLat)


                ' A polar range of 360 makes CheckLateral accept every trial whose polar angles
                ' lie within ±360. lTemp receives the number of trials used.
                dRMS = RMSLateralError(stItem(lIndex), 360, lTemp, dBias)
                .Item(lIndex, N) = Proc.TStr(lTemp)
                N = N + 1
                .Item(lIndex, N) = Proc.TStr(Math.Round(dRMS, 2))
                N = N + 1
                .Item(lIndex, N) = Proc.TStr(Math.Round(dBias, 2))
                N = N + 1

                ' Only trials whose target and response lateral angles are both within
                ' Config.gsLateralRange are counted. dQE receives the quadrant error percentage.
                dRMS = RMSPolarError(stItem(lIndex), Config.gsLateralRange, lTemp, dBias, dQE)
                .Item(lIndex, N) = Proc.TStr(lTemp)
                N = N + 1
                .Item(lIndex, N) = Proc.TStr(Math.Round(dRMS, 2))
                N = N + 1
                .Item(lIndex, N) = Proc.TStr(Math.Round(dBias, 2))
                N = N + 1
                .Item(lIndex, N) = Proc.TStr(Math.Round(dQE, 2))
                N = N + 1

                ' Only the corrected RMS is shown. The count and bias it returns overwrite lTemp
                ' and dBias without being displayed.
                dRMS = RMSPolarCorrectedError(stItem(lIndex), Config.gsLateralRange, lTemp, dBias)
                .Item(lIndex, N) = Proc.TStr(Math.Round(dRMS, 2))
                N = N + 1

                '-- plot all results together with the sound and HRTF details (only one result per condition is expected)
                If FWintern.gblnOutputStable = True And (STIM.UseMatlab = True) And lSamples = 6 Then
                    With stItem(lIndex)
                        If nCM > 1 Then
                            szTmp = ": " & .szSound & ", " & .szHRTF
                            szTmp = Replace(szTmp, "_", "\_")        'hide potential underscore useage for subscript
                        Else
                            szTmp = ""
                        End If
                        ' Quotes are doubled after the underscores are escaped, so the title stays
                        ' a valid MATLAB character literal.
                        szTmp = Replace(szTmp, "'", "''")

                        '-- lateral
                        szTmp2 = ""
                        szTmp3 = ""
                        ' lTemp is reused as the trial counter. The plot selects the same trials
                        ' as RMSLateralError with a range of 360.
                        For lTemp = 0 To .lNr - 1
                            If CheckLateral(.sTargetPol(lTemp), .sResponsePol(lTemp), 360) = True Then
                                szTmp2 = szTmp2 & Proc.TStr(.sTargetLat(lTemp)) & " "
                                szTmp3 = szTmp3 & Proc.TStr(.sResponseLat(lTemp)) & " "
                            End If
                        Next
                        ' The vectors are sent as space-separated lists, so "10 20 " becomes [10
                        ' 20 ]. Any MATLAB output aborts the remaining plots and drops the form.
                        szErr = STIM.Matlab("[target,response]=LocaDyn_PlotResponse([" & szTmp2 & "],[" & szTmp3 & "],'lateral',['LATERAL' '" & szTmp & "']);")
                        If Len(szErr) > 0 Then
                            MsgBox(szErr, MsgBoxStyle.Critical)
                            GoTo ResultClean
                        End If

                        '-- polar (with lateral restriction)
                        szTmp2 = ""
                        szTmp3 = ""
                        For lTemp = 0 To .lNr - 1
                            '-- due to restriction: no need to calculate quadrant erros.
                            If Math.Abs(.sTargetLat(lTemp)) <= Config.gsLateralRange And Math.Abs(.sResponseLat(lTemp)) <= Config.gsLateralRange Then
                                ' The polar plot uses the same lateral restriction as
                                ' RMSPolarError, but it includes trials with differences of 90 or
                                ' more.
                                szTmp2 = szTmp2 & Proc.TStr(.sTargetPol(lTemp)) & " "
                                szTmp3 = szTmp3 & Proc.TStr(.sResponsePol(lTemp)) & " "
                            End If
                        Next
                        szErr = STIM.Matlab("[target,response]=LocaDyn_PlotResponse([" & szTmp2 & "],[" & szTmp3 & "],'polar',['POLAR' '" & szTmp & "']);")
                        If Len(szErr) > 0 Then
                            MsgBox(szErr, MsgBoxStyle.Critical)
                            GoTo ResultClean
                        End If

                        '-- polar (with lateral restriction and corrected response/polar difference)
                        szTmp2 = ""
                        szTmp3 = ""
                        For lTemp = 0 To .lNr - 1
                            If Math.Abs(.sTargetLat(lTemp)) <= Config.gsLateralRange And Math.Abs(.sResponseLat(lTemp)) <= Config.gsLateralRange Then
                                szTmp2 = szTmp2 & Proc.TStr(.sTargetPol(lTemp)) & " "
                                ' The response is mirrored as 180 - response when that lands
                                ' closer to the target. For target 10 and response 160, |180 - 160
                                ' - 10| = 10 is less than 150, so 20 is plotted.
                                If Math.Abs(180 - .sResponsePol(lTemp) - .sTargetPol(lTemp)) < Math.Abs(.sResponsePol(lTemp) - .sTargetPol(lTemp)) Then
                                    '-- mirrored response is closer to the target (e.g. for front-back confusion)
                                    szTmp3 = szTmp3 & Proc.TStr(180 - .sResponsePol(lTemp)) & " "
                                Else
                                    szTmp3 = szTmp3 & Proc.TStr(.sResponsePol(lTemp)) & " "
                                End If
                            End If
                        Next
                        szErr = STIM.Matlab("[target,response]=LocaDyn_PlotResponse([" & szTmp2 & "],[" & szTmp3 & "],'polar',['POLAR corr' '" & szTmp & "']);")
                        If Len(szErr) > 0 Then
                            MsgBox(szErr, MsgBoxStyle.Critical)
                            GoTo ResultClean
                        End If
                    End With
                End If
            Next
        End With

        ' The form is shown before SetOptimalColWidth sizes the columns to their content.
        frmResults.Text = "Response errors in horizontal-polar coordinate system"
        frmResults.PostFix = "horpolar_errors"
        frmResults.Show()
        frmResults.SetOptimalColWidth()

        Exit Sub

' Reached only after a failed plot command. The table is discarded without being shown.
ResultClean:
        frmResults = Nothing
        Exit Sub
    End Sub

    ''' <summary>
    ''' Returns the RMS of the lateral response minus target differences over trials accepted by
    ''' CheckLateral on their polar angles, along with the mean signed difference in sBias and the
    ''' trial count in lNrR. For differences 10 and -20, the RMS is sqrt((100 + 400) / 2) ≈ 15.81
    ''' and the bias is -5.
    ''' </summary>
    Private Function RMSLateralError(ByRef itemArr As Item, ByRef sPolRange As Double, ByRef lNrR As Integer, ByRef sBias As Double) As Double
        Dim dErr As Double
        Dim dBias As Double
        Dim i As Integer

        ' With no trials, the function returns 0 and leaves lNrR and sBias as the caller passed
        ' them.
        If itemArr.lNr <= 0 Then
            RMSLateralError = 0

            Exit Function
        End If

        lNrR = 0
        For i = 0 To itemArr.lNr - 1
            If CheckLateral(itemArr.sTargetPol(i), itemArr.sResponsePol(i), sPolRange) = True Then
                dErr += (itemArr.sResponseLat(i) - itemArr.sTargetLat(i)) ^ 2

                dBias += itemArr.sResponseLat(i) - itemArr.sTargetLat(i)

                lNrR = lNrR + 1
            End If
        Next

        ' When no trial qualifies, it returns 0 while sBias keeps the caller's previous value.
        If lNrR = 0 Then
            RMSLateralError = 0

            Exit Function
        End If


        RMSLateralError = Math.Sqrt(dErr / lNrR)
        sBias = dBias / lNrR
    End Function


    ''' <summary>
    ''' True when both polar angles lie within sRange of 0 (front), or both lie within sRange of 180
    ''' (back). With a range of 30, target 10 and response 170 give False, because they sit on
    ''' opposite sides.
    ''' </summary>
    Private Function CheckLateral(ByVal sT As Double, ByVal sR As Double, ByRef sRange As Double) As Boolean
        If Math.Abs(sT) <= sRange And Math.Abs(sR) <= sRange Then
            CheckLateral = True
        ElseIf Math.Abs(sT - 180) <= sRange And Math.Abs(sR - 180) <= sRange Then
            CheckLateral = True
        Else
            CheckLateral = False
        End If
    End Function

    ''' <summary>
    ''' Counts in lNrR the trials whose target and response lateral angles are both within
    ''' sLatRange. Among these, a polar difference below 90 counts as local and feeds the RMS and
    ''' bias, while the rest are quadrant errors. With 4 counted trials and one difference of 120,
    ''' sQE is 25 and the RMS uses the other 3.
    ''' </summary>
    Private Function RMSPolarError(ByRef itemArr As Item, ByVal sLatRange As Double, ByRef lNrR As Integer, ByRef sBias As Double, ByRef sQE As Double) As Double
        Dim dErr As Double
        Dim dBias As Double
        Dim i As Integer
        Dim dNR As Integer

        If itemArr.lNr <= 0 Then
            RMSPolarError = 0

            Exit Function
        End If

        lNrR = 0
        dNR = 0
        For i = 0 To itemArr.lNr - 1
            If Math.Abs(itemArr.sTargetLat(i)) <= sLatRange And Math.Abs(itemArr.sResponseLat(i)) <= sLatRange Then
                lNrR = lNrR + 1

                If Math.Abs(itemArr.sResponsePol(i) - itemArr.sTargetPol(i)) < 90 Then
                    dErr += (itemArr.sResponsePol(i) - itemArr.sTargetPol(i)) ^ 2

                    dBias += itemArr.sResponsePol(i) - itemArr.sTargetPol(i)

                    dNR = dNR + 1
                End If
            End If
        Next

        ' sQE and sBias are reset only after the lNr check, so the early return above leaves the
        ' caller's values in place.
        sQE = 0
        sBias = 0
        If lNrR = 0 Then
            RMSPolarError = 0

            Exit Function
        End If


        ' If every counted trial was a quadrant error, the function returns 0 with a bias of 0 and
        ' sQE reaches 100.
        If dNR > 0 Then
            RMSPolarError = Math.Sqrt(dErr / dNR)
            sBias = dBias / dNR
        End If
        sQE = (1 - (dNR / lNrR)) * 100
    End Function

    ''' <summary>
    ''' Like RMSPolarError, but each trial within the lateral range uses the smaller squared error
    ''' against either the target or its mirror 180 - target, while the bias uses the plain
    ''' difference. For target 20 and response 150, d1 = 16900 and d2 = 100, so 100 is added.
    ''' </summary>
    Private Function RMSPolarCorrectedError(ByRef itemArr As Item, ByVal sLatRange As Double, ByRef lNrR As Integer, ByRef sBias As Double) As Double
        Dim dErr As Double
        Dim dBias As Double
        Dim i As Integer
        Dim d1 As Double, d2 As Double

        If itemArr.lNr <= 0 Then
            RMSPolarCorrectedError = 0

            Exit Function
        End If

        lNrR = 0
        For i = 0 To itemArr.lNr - 1
            If Math.Abs(itemArr.sTargetLat(i)) <= sLatRange And Math.Abs(itemArr.sResponseLat(i)) <= sLatRange Then
                d1 = (itemArr.sResponsePol(i) - itemArr.sTargetPol(i)) ^ 2
                d2 = (itemArr.sResponsePol(i) - (180 - itemArr.sTargetPol(i))) ^ 2

                If d1 > d2 Then
                    dErr += d2
                Else
                    dErr += d1
                End If

                dBias += itemArr.sResponsePol(i) - itemArr.sTargetPol(i)

                lNrR = lNrR + 1
            End If
        Next

        If lNrR = 0 Then
            RMSPolarCorrectedError = 0

            Exit Function
        End If

        RMSPolarCorrectedError = Math.Sqrt(dErr / lNrR)
        sBias = dBias / lNrR
    End Function

    ''' <summary>
    ''' Toggles every row from the first to the last selected index between geodesic and
    ''' horizontal-polar notation. The notation is recognized by an "L" or "l" at the start of
    ''' TARGET A. Values are rounded to two decimals, so repeated toggling can drift.
    ''' </summary>
    Public Sub HorizontalPolar2Geodesic()
        Dim i As Integer
        Dim dTA As Double, dTE As Double
        Dim dTA2 As Double, dTE2 As Double
        Dim dAz As Double, dEle As Double

        If FWintern.ItemList.ItemCount = 0 Then
            MsgBox("No items selected!", MsgBoxStyle.Exclamation, "Horizontal-Polar <> Geodesic")
            Exit Sub
        End If

        ' Taken before any change, so the whole conversion can be undone as one step.
        frmMain.UndoSnapshot()

        Dim szA As String
        With FWintern.ItemList
            For i = .SelectedItemFirst To .SelectedItemLast
                szA = .Item(i, "TARGET A")

                If LCase(Mid(szA, 1, 1)) = "l" Then
                    '-- convert horizontal-polar to geodesic coordinates
                    dTA2 = Val(Mid(szA, 2))
                    dTE2 = Val(.Item(i, "TARGET E"))

                    Auxi.HorizontalPolar2Geodesic(dTA2, dTE2, dTA, dTE)
                    .Item(i, "TARGET A") = Proc.TStr(Math.Round(dTA, 2))
                    .Item(i, "TARGET E") = Proc.TStr(Math.Round(dTE, 2))

                    szA = .Item(i, "RESPONSE A")
                    If Len(szA) > 0 Then
                        ' The response's first character is dropped in the same way, on the
                        ' assumption that it carries the same "L" prefix as the target.
                        dTA2 = Val(Mid(szA, 2))
                        dTE2 = Val(.Item(i, "RESPONSE E"))

                        Auxi.HorizontalPolar2Geodesic(dTA2, dTE2, dAz, dEle)
                        .Item(i, "RESPONSE A") = Proc.TStr(Math.Round(dAz, 2))
                        .Item(i, "RESPONSE E") = Proc.TStr(Math.Round(dEle, 2))
                    End If
                Else
                    dTA = Val(szA)
                    dTE = Val(.Item(i, "TARGET E"))

                    Auxi.Geodesic2HorizontalPolar(dTA, dTE, dTA2, dTE2)
                    ' Only the azimuth column gets the "L " prefix. The elevation column stays a
                    ' plain number, and the prefix is what marks the row for the reverse
                    ' conversion.
                    .Item(i, "TARGET A") = "L " & Proc.TStr(Math.Round(dTA2, 2))
                    .Item(i, "TARGET E") = Proc.TStr(Math.Round(dTE2, 2))

                    szA = .Item(i, "RESPONSE A")
                    If Len(szA) > 0 Then
                        dTA = Val(szA)
                        dTE = Val(.Item(i, "RESPONSE E"))

                        Auxi.Geodesic2HorizontalPolar(dTA, dTE, dTA2, dTE2)
                        .Item(i, "RESPONSE A") = "L " & Proc.TStr(Math.Round(dTA2, 2))
                        .Item(i, "RESPONSE E") = Proc.TStr(Math.Round(dTE2, 2))
                    End If
                End If
            Next
        End With
    End Sub

    'sub to set the tracker's HP and geodesic offsets
    Public Sub SetOffsets()

        ' Timing state passed to FWintern.WaitHP, first with 0 and then with 50 on each poll.
        Dim lTime As Long
        Dim lItemIndex As Integer
        Dim i As Integer
        Dim aOffsetTarget() As Integer, lHor As Double, lVert As Double
        Dim szError As String = ""
        Dim sngA As Double, sngE As Double
        ' Index 0 and 1 are the two tracker sensors. Later the array is reused to hold the rounded
        ' offsets for the listing.
        Dim tsTracker(1) As Tracker.TrackerSensor
        Dim szListing As String = ""
        Dim szText As String
        Dim bApplyTrackerSettings As Boolean

        ' Stays False on cancel and error paths, so the cleanup re-applies the offsets already
        ' stored in INISettings.
        bApplyTrackerSettings = False

        ' Even this early failure passes through the shared cleanup at Ende.
        If FWintern.gblnOutputStable = False Then
            szError = "Not connected!"
            GoTo ReadError
        End If

        frmExp.Init(3, 1, 1, 0)
        ' One response button and the F3 key are registered as ways to confirm the reference
        ' position.
        ReDim aOffsetTarget(0)
        aOffsetTarget(0) = Key.Button3
        frmExp.SetResponseButtons(aOffsetTarget, 0, 2)
        aOffsetTarget(0) = Key.F3
        frmExp.SetResponseKeys(aOffsetTarget, Key.F3, Key.F3)
        frmExp.SetRequestText("Set up reference position and press button", Color.Black)
        frmExp.InExperiment = True

        frmExp.SetSize(INISettings.grectExp.Left, INISettings.grectExp.Width, INISettings.grectExp.Top, INISettings.grectExp.Height)
        frmExp.SetProgress(0, "")
        frmExp.ShowBlankScreen(False)
        frmExp.ShowStartScreen()

        frmExp.Show()

        '-- dont do any more coordinate transformation or head-shadow-compensation
        Auxi.SendTrackerDataToViWo(True)

        '-- reset offsets to get new reference position in case something went wrong!
        If INIOptions.glTrackerMode = 2 Then     'in HMD mode, do not add a sensor offset to the visual objects!
            Tracker.SetOffset(0, 0, 0, 0, 0, 0, 0)
            Tracker.SetOffset(1, 0, 0, 0, 0, 0, 0)
        Else
            ' Outside mode 2 only the fixed x of -85 remains, so the readings taken below are raw
            ' positions and angles relative to that base.
            Tracker.SetOffset(0, -85, 0, 0, 0, 0, 0)
            Tracker.SetOffset(1, -85, 0, 0, 0, 0, 0)
        End If

        'disable visual representation of hand-held pointer
        HandPointer.Hide()

        Auxi.ShowTarget(0, 0)

        ' Saves four ViWo target parameters and sends temporary values (0, 0, 100000, 10) for the
        ' calibration. sngE holds the arrow threshold and sngA the target scale. A parameter that
        ' is not found is neither changed nor restored.
        lItemIndex = ViWo.GetParameterIndex("Target: Arrow: Threshold")
        If lItemIndex > -1 Then
            sngE = Val(ViWo.gviwoparParameters(lItemIndex).Value)
            ViWo.Send(ViWo.GetParameterCommand("Target: Arrow: Threshold"), 0)
        End If
        lItemIndex = ViWo.GetParameterIndex("Target: Scale")
        If lItemIndex > -1 Then
            sngA = Val(ViWo.gviwoparParameters(lItemIndex).Value)
            ViWo.Send(ViWo.GetParameterCommand("Target: Scale"), 0)
        End If

        lItemIndex = ViWo.GetParameterIndex("Target: Hor Bar Scale")
        If lItemIndex > -1 Then
            lHor = Val(ViWo.gviwoparParameters(lItemIndex).Value)
            ViWo.Send(ViWo.GetParameterCommand("Target: Hor Bar Scale"), 100000)
        End If
        lItemIndex = ViWo.GetParameterIndex("Target: Vert Bar Scale")
        If lItemIndex > -1 Then
            lVert = Val(ViWo.gviwoparParameters(lItemIndex).Value)
            ViWo.Send(ViWo.GetParameterCommand("Target: Vert Bar Scale"), 10)
        End If

        frmExp.EnableResponse(True)

        lItemIndex = -1
        ' A call with 0 starts the timing before the poll loop waits 50 on each pass.
        FWintern.WaitHP(lTime, 0)
        Dim szName As String = ""
        Dim lStart As Integer = 0
        ' Takes the name from the current directory the same way RandomizeBlocks does and appends
        ' it as " [P01]" to the on-screen text.
        If InStr(1, INIOptions.gszCurrentDir, "\NH\") > 0 Then
            lStart = InStr(1, INIOptions.gszCurrentDir, "\NH\") + 4
        ElseIf InStr(1, INIOptions.gszCurrentDir, "\CI\") > 0 Then
            lStart = InStr(1, INIOptions.gszCurrentDir, "\CI\") + 4
        ElseIf InStr(1, INIOptions.gszCurrentDir, "\HI\") > 0 Then
            lStart = InStr(1, INIOptions.gszCurrentDir, "\HI\") + 4
        End If
        If lStart > 0 Then
            szName = Mid(INIOptions.gszCurrentDir, lStart, 12)
            If InStr(1, szName, "\") > 0 Then szName = Left(szName, InStr(1, szName, "\") - 1)
            szName = " [" & szName & "]"
        End If

        ' Polls sensor 0, shows its rounded x/y and checks for a response about every 50. Read
        ' errors inside the loop are ignored.
        Do
            System.Windows.Forms.Application.DoEvents()
            Tracker.GetCurrentValues(200, 0, tsTracker(0))
            If FWintern.gblnCancel = True Then GoTo CanceledRef

            szText = "x: " & Proc.TStr(Math.Round(tsTracker(0).sngX)) & ", " & "y: " & Proc.TStr(Math.Round(tsTracker(0).sngY)) & szName
            Auxi.OSDText(szText)

            frmExp.GetResponse(lItemIndex, Date.MinValue)
            FWintern.WaitHP(lTime, 50)
        Loop Until lItemIndex = Key.ResponseButton Or lItemIndex = Key.Button2 Or lItemIndex = Key.ResponseKey Or FWintern.gblnCancel = True

        ' Button2 counts as canceling the calibration.
        If FWintern.gblnCancel = True Or lItemIndex = Key.Button2 Then GoTo CanceledRef

        ' Both sensors are read again after confirmation. A failure on either one leaves the
        ' stored offsets untouched and goes to ReadError.
        szError = Tracker.GetCurrentValues(200, 0, tsTracker(0))
        If Len(szError) > 0 Then
            szError = "Tracker problem (sensor 0): " & szError
            GoTo ReadError
        End If

        szError = Tracker.GetCurrentValues(200, 1, tsTracker(1))
        If Len(szError) > 0 Then
            szError = "Tracker problem (sensor 1): " & szError
            GoTo ReadError
        End If

        szText = "Danke!"
        Auxi.OSDText(szText)
        System.Windows.Forms.Application.DoEvents()

        Dim i0 As Integer = 0

        '-- calculate new reference offset for sensor 0
        If INIOptions.glTrackerMode = 2 Then
            ' In mode 2 only Y is compensated, so a sensor y of 120 gives an offset of -120 and
            ' makes the current height zero.
            INISettings.gtsTrackerOffset(i0).sngX = 0
            INISettings.gtsTrackerOffset(i0).sngY = -tsTracker(0).sngY
            INISettings.gtsTrackerOffset(i0).sngZ = 0
            INISettings.gtsTrackerOffset(i0).sngA = 0
        Else
            ' prepare values based on sensor position
            INISettings.gtsTrackerOffset(i0).sngX = -85
            INISettings.gtsTrackerOffset(i0).sngY = 0
            ' Negating the measured z makes the current z the zero point.
            INISettings.gtsTrackerOffset(i0).sngZ = -tsTracker(0).sngZ

            ' compensate rotation based on current tracker position
            Auxi.Geodesic2HorizontalPolar(-tsTracker(0).sngA, -tsTracker(0).sngE, INISettings.gtsTrackerOffset(i0).sngA, INISettings.gtsTrackerOffset(i0).sngE)
            ' Converts the negated azimuth and elevation to horizontal-polar and back, writing
            ' into the same offset fields. Only A is kept, because E is set to 0 right after.
            Auxi.HorizontalPolar2Geodesic(INISettings.gtsTrackerOffset(i0).sngA, INISettings.gtsTrackerOffset(i0).sngE, INISettings.gtsTrackerOffset(i0).sngA, INISettings.gtsTrackerOffset(i0).sngE)
        End If
        ' Elevation and roll offsets are zeroed in both modes.
        INISettings.gtsTrackerOffset(i0).sngE = 0
        INISettings.gtsTrackerOffset(i0).sngR = 0

        '-- calculate new reference offset for sensor 1
        Dim i1 As Integer = 1
        If INIOptions.glTrackerMode = 2 Then
            INISettings.gtsTrackerOffset(i1).sngX = 0
            INISettings.gtsTrackerOffset(i1).sngZ = 0
            INISettings.gtsTrackerOffset(i1).sngA = 0
        Else
            INISettings.gtsTrackerOffset(i1).sngX = -85
            ' Sensor 1 is derived from sensor 0's reading: its z is 10 above sensor 0's offset and
            ' its azimuth offset is copied.
            INISettings.gtsTrackerOffset(i1).sngZ = -tsTracker(0).sngZ + 10
            INISettings.gtsTrackerOffset(i1).sngA = INISettings.gtsTrackerOffset(i0).sngA
        End If
        INISettings.gtsTrackerOffset(i1).sngY = 0
        INISettings.gtsTrackerOffset(i1).sngE = 0
        INISettings.gtsTrackerOffset(i1).sngR = 0

        ' Builds the listing from offsets rounded to two decimals. In mode 2 only sensor 0 is
        ' listed.
        i = 0
        Do
            With tsTracker(i)
                .sngX = Math.Round(INISettings.gtsTrackerOffset(i).sngX, 2)
                .sngY = Math.Round(INISettings.gtsTrackerOffset(i).sngY, 2)
                .sngZ = Math.Round(INISettings.gtsTrackerOffset(i).sngZ, 2)
                .sngA = Math.Round(INISettings.gtsTrackerOffset(i).sngA, 2)
                .sngE = Math.Round(INISettings.gtsTrackerOffset(i).sngE, 2)
                .sngR = Math.Round(INISettings.gtsTrackerOffset(i).sngR, 2)
                szListing = szListing & "Sensor " & i & ": " & vbCrLf _
                            & "  x: " & Proc.TStr(.sngX) & vbCrLf _
                            & "  y: " & Proc.TStr(.sngY) & vbCrLf _
                            & "  z: " & Proc.TStr(.sngZ) & vbCrLf _
                            & "  A: " & Proc.TStr(.sngA) & vbCrLf _
                            & "  E: " & Proc.TStr(.sngE) & vbCrLf & vbCrLf
            End With
            If INIOptions.glTrackerMode = 2 Then Exit Do
            i = i + 1
        Loop Until i > 1
        HandPointer.Show()

        ' use offset reference values to set real tracker offset for sensors
        i = 0
        ' The new offsets are applied to both sensors in every mode, including mode 2.
        Do
            Tracker.SetOffset(i, INISettings.gtsTrackerOffset(i).sngX, INISettings.gtsTrackerOffset(i).sngY, INISettings.gtsTrackerOffset(i).sngZ, INISettings.gtsTrackerOffset(i).sngA, INISettings.gtsTrackerOffset(i).sngE, INISettings.gtsTrackerOffset(i).sngR)
            i = i + 1
        Loop Until i > 1

        ' Tells the cleanup that the offsets have already been applied.
        bApplyTrackerSettings = True

        MsgBox("Offset values changed successfully" & vbCrLf & vbCrLf & szListing, MsgBoxStyle.Information, "Tracker Reference Values")

' Shared exit for success, cancel and error. It restores the saved ViWo parameters, ends the
' experiment screen, releases the cursor clip and re-enables tracker processing.
Ende:
        lItemIndex = ViWo.GetParameterIndex("Target: Arrow: Threshold")
        If lItemIndex > -1 Then
            ViWo.Send(ViWo.GetParameterCommand("Target: Arrow: Threshold"), sngE)
        End If
        lItemIndex = ViWo.GetParameterIndex("Target: Scale")
        If lItemIndex > -1 Then
            ViWo.Send(ViWo.GetParameterCommand("Target: Scale"), sngA)
        End If
        lItemIndex = ViWo.GetParameterIndex("Target: Hor Bar Scale")
        If lItemIndex > -1 Then
            ViWo.Send(ViWo.GetParameterCommand("Target: Hor Bar Scale"), lHor)
        End If
        lItemIndex = ViWo.GetParameterIndex("Target: Vert Bar Scale")
        If lItemIndex > -1 Then
            ViWo.Send(ViWo.GetParameterCommand("Target: Vert Bar Scale"), lVert)
        End If

        frmExp.InExperiment = False
        frmExp.ShowEndScreen()

        Proc.ClipCursorToWindow(0, 0, 0, 0, 0)

        ' On cancel or error the stored offsets were never overwritten, so re-applying them
        ' replaces the temporary reset made at the start.
        If bApplyTrackerSettings = False Then
            For i = 0 To 1
                Tracker.SetOffset(i, INISettings.gtsTrackerOffset(i).sngX, INISettings.gtsTrackerOffset(i).sngY, INISettings.gtsTrackerOffset(i).sngZ, INISettings.gtsTrackerOffset(i).sngA, INISettings.gtsTrackerOffset(i).sngE, INISettings.gtsTrackerOffset(i).sngR)
            Next

        End If
        ' Undoes the switch made at the start of SetOffsets.
        Auxi.SendTrackerDataToViWo(False)

        Exit Sub

' Reports the cancel, then runs the same cleanup.
CanceledRef:
        frmMain.SetStatus("Setting offsets has been cancelled")
        GoTo Ende

' Shows the error, then runs the same cleanup.
ReadError:
        MsgBox(szError, MsgBoxStyle.Critical, "Tracker Reference Values")
        GoTo Ende

    End Sub

    '*********************************************************************************************
    Private Sub ShowTrajectory()
        Dim i As Integer
        Dim lItem As Integer
        Dim szHRTFset As String = "", szSound As String = ""
        Dim szTarg As String = "", szAzi As String = ""
        Dim sngFactor As Double, lSounds As Integer
        Dim lTMP() As Integer = New Integer(40) {}
        Dim szCMD As String, szError As String

        ' Any output mode other than 7 is rejected with a message.
        If INISettings.gStimOutput <> 7 Then
            MsgBox("Not implemented for VBAP stimulation.", MsgBoxStyle.Exclamation, "Show Sound Trajectory")
            Exit Sub
        End If

        If FWintern.ItemList.ItemCount = 0 Then
            MsgBox("No items in the list!", MsgBoxStyle.Exclamation, "Show Sound Trajectory")
            Exit Sub
        End If

        If FWintern.ItemList.SelectedItems.Count = 0 Then
            MsgBox("No valid items selected.", MsgBoxStyle.Critical, "Show Trajectory")
            Exit Sub
        End If

        ' More than 9 selected items need confirmation. i is reused to hold the answer.
        If FWintern.ItemList.SelectedItems.Count > 9 Then
            i = MsgBox("You selected " & Proc.TStr(FWintern.ItemList.SelectedItems.Count) & " items! It may take some time to display the trajectory! Do you want to continue?", MsgBoxStyle.Exclamation Or MsgBoxStyle.YesNo, "Many items selected")
            If i = MsgBoxResult.No Then Exit Sub
        End If

        ' SOFA is started only in the Unity or BeRTA acoustic modes.
        If INISettings.gStimOutput = STIM.GENMODE.genAcousticalUnity Or INISettings.gStimOutput = STIM.GENMODE.genAcousticalBeRTA Then
            szError = RestartSofa()
            If InStr(LCase(szError), "error") <> 0 Then
                MsgBox("SOFAstart cannot be found or SOFA cannot be started! Please download the SOFA package from:" & vbCrLf & "https://sourceforge.net/projects/sofacoustics/" & vbCrLf & "and extract the files to your \MATLAB\SOFA subfolder." & vbCrLf & vbCrLf & vbCrLf & szError, MsgBoxStyle.Critical, "Load SOFA: Error when starting SOFA")
                Exit Sub
            ElseIf szError <> "" Then
                frmMain.SetStatus(szError)
            End If
        End If

        ' All item trajectories are drawn after this single figure command. Any output counts as
        ' an error.
        szError = STIM.Matlab("figure;")
        If Len(szError) > 0 Then GoTo TrajectoryError

        For i = 0 To FWintern.ItemList.SelectedItems.Length - 1
            lItem = FWintern.ItemList.SelectedItems(i)
            ' szTarg and szAzi receive the item's two position strings, which are passed to MATLAB
            ' as vectors.
            szError = Create.GetData(lItem, szTarg, szAzi, szHRTFset, szSound, sngFactor, lSounds, lTMP)
            If Len(szError) > 0 Then GoTo TrajectoryError

            ' lItem + 1 passes the item's 1-based number, and stimPar must already exist in the
            ' MATLAB workspace.
            szCMD = "LocaDyn_ShowTrajectory('" & Replace(FWintern.DataDirectory.Path(0) & "\" & szSound, "'", "''") & "','" & Replace(FWintern.DataDirectory.Path(1) & "\" & szHRTFset, "'", "''") & "',[" & szTarg & "],[" & szAzi & "]," & Proc.TStr(Config.glWinS) & "," & Proc.TStr(lItem + 1) & ",stimPar);"

            System.Windows.Forms.Application.DoEvents()
            If FWintern.gblnCancel = True Then GoTo TrajectoryCanceled

            szError = STIM.Matlab(szCMD)

            ' Per-item MATLAB errors are shown, but the loop continues with the next item.
            If InStr(LCase(szError), "undefined function 'sofaload'") > 0 Then
                MsgBox("SOFAload cannot be found! Please download the SOFA package from:" & vbCrLf & "https://sourceforge.net/projects/sofacoustics/" & vbCrLf & "and extract the files to your \MATLAB\SOFA subfolder." & vbCrLf & vbCrLf & vbCrLf & szError, MsgBoxStyle.Critical, "Show Trajectory, Item #" & Proc.TStr(lItem + 1))
            ElseIf InStr(LCase(szError), "error") > 0 Then
                MsgBox("Matlab cannot proceed:" & vbCrLf & szError, MsgBoxStyle.Critical, "Show Trajectory, Items #" & Proc.TStr(lItem + 1))
            End If

            System.Windows.Forms.Application.DoEvents()
            If FWintern.gblnCancel = True Then GoTo TrajectoryCanceled
        Next

        Exit Sub

TrajectoryCanceled:
        frmMain.SetStatus("Show Sound Trajectory Canceled")
        ' The number shown is that of the item being processed when cancel was noticed.
        MsgBox("Show Sound Trajectory canceled at item #" & Proc.TStr(lItem + 1) & ".", MsgBoxStyle.Critical, "Show Sound Trajectory")
        Exit Sub

TrajectoryError:
        MsgBox("Error when creating figure:" & vbCrLf & szError, MsgBoxStyle.Critical, "Show Trajectory")
        Exit Sub
    End Sub

    ''' <summary>
    ''' lShow and lGet are passed to MATLAB as flags. A value of -1 makes the method ask the user,
    ''' and because they are ByRef the answer is written back to the caller's variable.
    ''' </summary>
    Public Sub ShowPositions(ByVal bSelected As Boolean, ByRef lShow As Integer, ByRef lGet As Integer)
        Dim szCMD As String = Nothing, szError As String
        Dim lItem As Integer, lRow As Integer, N As Integer, M As Integer
        Dim i As Integer
        Dim dAzi(,) As Double, dEle(,) As Double
        Dim stTarg As Double
        Dim szA As String = ""
        Dim szE As String = ""
        Dim szHRTF As String = "", szSound As String = ""
        Dim szAziStim As String = ""
        Dim szElevStim As String = ""
        Dim szAziEng As String = ""
        Dim lTMP() As Integer = New Integer(40) {}
        Dim lStimNr As Integer

        ' A failed precondition skips the whole Else block and falls through to the error dialog.
        If FWintern.ItemList.ItemCount = 0 Then
            szError = "No items selected!"
        ElseIf INIOptions.gblnUseMATLAB <> True Or FWintern.gblnOutputStable <> True Then
            szError = "MATLAB not available"
        Else
            ' In Unity/BeRTA modes the positions come from the first item's HRTF set. Other modes
            ' use the fixed speaker layout name.
            If INISettings.gStimOutput = STIM.GENMODE.genAcousticalUnity Or INISettings.gStimOutput = STIM.GENMODE.genAcousticalBeRTA Then
                szError = RestartSofa()
                If InStr(LCase(szError), "error") <> 0 Then
                    szError = "SOFAstart cannot be found or SOFA cannot be started! Please download the SOFA package from:" & vbCrLf & "https://sourceforge.net/projects/sofacoustics/" & vbCrLf & "and extract the files to your \MATLAB\SOFA subfolder." & vbCrLf & vbCrLf & vbCrLf & szError
                    GoTo ShowPositionError
                ElseIf szError <> "" Then
                    frmMain.SetStatus(szError)
                End If
            Else
                szAziEng = "SpeakerPositionsLAS"
            End If

            If bSelected = True Then
                For N = 0 To FWintern.ItemList.SelectedItems.Length - 1
                    lRow = FWintern.ItemList.SelectedItems(N)

                    '-- get sound, hrtfset and target values
                    szError = Create.GetData(lRow, szA, szE, szHRTF, szSound, stTarg, lStimNr, lTMP)
                    If szError = "" Then
                        ' Only the first item's HRTF set is used. Later items' sets are ignored.
                        If szAziEng = "" Then szAziEng = szHRTF
                    Else
                        GoTo ShowPositionError
                    End If

                    ' Targets are collected as space-separated lists, so two items with azimuth 30
                    ' and -30 give "30 -30 ".
                    szAziStim = szAziStim & szA & " "
                    szElevStim = szElevStim & szE & " "
                Next
            Else
                For lRow = 0 To FWintern.ItemList.ItemCount - 1
                    szError = Create.GetData(lRow, szA, szE, szHRTF, szSound, stTarg, lStimNr, lTMP)

                    If szError = "" Then
                        ' In all-items mode, items whose HRTF name contains "?" are skipped. The
                        ' write-back loop applies the same filter in the same order, because row N
                        ' of the result belongs to the N-th collected item.
                        If InStr(1, szHRTF, "?") = 0 Then
                            If szAziEng = "" Then szAziEng = szHRTF

                            szAziStim = szAziStim & szA & " "
                            szElevStim = szElevStim & szE & " "
                        End If
                    Else
                        GoTo ShowPositionError
                    End If
                Next
            End If

            If lShow = -1 Then
                If MsgBox("Do you want to plot the target positions?", vbYesNo Or vbQuestion, "Target Positions") = vbYes Then
                    lShow = 1
                End If
            End If

            ' If nothing was collected, no command runs and no message appears.
            If szAziEng <> "" Then
                If INISettings.gStimOutput = STIM.GENMODE.genAcousticalUnity Or INISettings.gStimOutput = STIM.GENMODE.genAcousticalBeRTA Then
                    ' Example: [azi,ele]=LocaDyn_ShowPositions ('<HRTF dir>','<set>',[30 -30 ],[0
                    ' 0 ],0,1);
                    szCMD = "[azi,ele]=LocaDyn_ShowPositions  ('" & Replace(FWintern.DataDirectory.Path(1), "'", "''") & "','" & Replace(szAziEng, "'", "''") & "',[" & szAziStim & "],[" & szElevStim & "]," & Proc.TStr(lGet) & "," & Proc.TStr(lShow) & ");"
                Else
                    szCMD = "[azi,ele]=LocaDyn_ShowPositions  ('','SpeakerPositionsLAS',[" & szAziStim & "],[" & szElevStim & "]," & Proc.TStr(lGet) & "," & Proc.TStr(lShow) & ");"
                End If

                szError = STIM.Matlab(szCMD)

                ' The missing-SOFAload case is checked before the general "error" match so the
                ' user gets the install hint.
                If InStr(LCase(szError), "undefined function 'sofaload'") > 0 Then
                    szError = "SOFAload cannot be found! Please download the SOFA package from:" & vbCrLf & "https://sourceforge.net/projects/sofacoustics/" & vbCrLf & "and extract the files to your \MATLAB\SOFA subfolder." & vbCrLf & vbCrLf & vbCrLf & szError
                    GoTo ShowPositionError
                ElseIf InStr(LCase(szError), "error") > 0 Then
                    szError = "Matlab cannot proceed:" & vbCrLf & vbCrLf & szError
                    GoTo ShowPositionError
                End If

                If lGet = -1 Then
                    If MsgBox("Transfer the actual positions to the item list?", vbYesNo Or vbQuestion, "Target Positions") = vbYes Then lGet = 1
                End If

                If lGet = 1 Then
                    ' Taken before the targets are overwritten, so the transfer can be undone.
                    frmMain.UndoSnapshot()

                    '-- replace target and save old target values
                    szError = STIM.MatlabGetMatrixSize("azi", N, M)
                    If Len(szError) > 0 Then GoTo ShowPositionError

                    ReDim dAzi(N - 1, M - 1)
                    ReDim dEle(N - 1, M - 1)

                    szError = STIM.MatlabGetRealMatrix2("azi", dAzi)
                    If Len(szError) > 0 Then GoTo ShowPositionError

                    szError = STIM.MatlabGetRealMatrix2("ele", dEle)
                    If Len(szError) > 0 Then GoTo ShowPositionError

                    N = 0
                    If bSelected = True Then
                        For i = 0 To FWintern.ItemList.SelectedItems.Length - 1
                            lItem = FWintern.ItemList.SelectedItems(i)

                            '-- get sound, hrtfset and target values
                            szError = Create.GetData(lItem, szA, szE, szHRTF, szSound, stTarg, lStimNr, lTMP)
                            If szError = "" Then
                                ' Each selected item receives the next row, rounded to two
                                ' decimals. Selection mode does not skip "?" sets, which matches
                                ' the way its positions were collected.
                                FWintern.ItemList.Item(lItem, "TARGET A") = Proc.TStr(Math.Round(dAzi(N, 0), 2))
                                FWintern.ItemList.Item(lItem, "TARGET E") = Proc.TStr(Math.Round(dEle(N, 0), 2))

                                N = N + 1
                            Else
                                GoTo ShowPositionError
                            End If
                        Next
                    Else
                        For lItem = 0 To FWintern.ItemList.ItemCount - 1
                            szError = Create.GetData(lItem, szA, szE, szHRTF, szSound, stTarg, lStimNr, lTMP)

                            If szError = "" Then
                                If InStr(1, szHRTF, "?") = 0 Then
                                    FWintern.ItemList.Item(lItem, "TARGET A") = Proc.TStr(Math.Round(dAzi(N, 0), 2))
                                    FWintern.ItemList.Item(lItem, "TARGET E") = Proc.TStr(Math.Round(dEle(N, 0), 2))

                                    N = N + 1
                                End If
                            Else
                                GoTo ShowPositionError
                            End If
                        Next
                    End If
                End If
            End If

            Exit Sub
        End If

ShowPositionError:
        MsgBox(szError, MsgBoxStyle.Critical, "Show Positions")

        Exit Sub
    End Sub

    '*********************************************************************************************
    Private Sub QuickPrepAndStart()
        Dim b As Integer
        Dim szErr As String

        If INIOptions.gblnUseMATLAB <> True Or FWintern.gblnOutputStable <> True Then
            MsgBox("MATLAB not available", MsgBoxStyle.Exclamation, "Quick Preparation and Start")

            Exit Sub
        End If

        gbMsgBoxQuickPrepAndStart = False

        ' OkCancel (1) combined with AbortRetryIgnore (2) gives style 3, the Yes/No/Cancel
        ' buttons. The result 2 means Cancel and 6 means Yes. No continues without suppressing
        ' dialogs.
        b = MsgBox("You are going to:" & vbLf & vbLf & "- Create Item List" & vbLf & "- Create all stimuli" & vbLf & "- START EXPERIMENT?" & vbLf & vbLf & "Do you want to suppress further message boxes for 'Create Item List'?" & vbLf & "(Press Yes for: Uniform Distribution, Real Positions)", MsgBoxStyle.OkCancel Or MsgBoxStyle.AbortRetryIgnore Or MsgBoxStyle.Question, "Quick Preparation and Starting Experiment")

        If b = 2 Then
            Exit Sub
        ElseIf b = 6 Then
            gbMsgBoxQuickPrepAndStart = True
        End If

        ' Cancel is checked after each step, and the flag is reset on that path.
        frmMain.CreateItemList(1)
        If FWintern.gblnCancel = True Then GoTo CanceledBtn

        ' SOFA is (re)started after the item list is created and before the stimuli are created. A
        ' failure exits with an install hint.
        szErr = RestartSofa()
        If InStr(LCase(szErr), "error") <> 0 Then
            MsgBox("SOFAstart cannot be found or SOFA cannot be started! Please download the SOFA package from:" & vbCrLf & "https://sourceforge.net/projects/sofacoustics/" & vbCrLf & "and extract the files to your \MATLAB\SOFA subfolder." & vbCrLf & vbCrLf & vbCrLf & szErr, MsgBoxStyle.Critical, "Load SOFA: Error when starting SOFA")
            Exit Sub
        ElseIf szErr <> "" Then
            frmMain.SetStatus(szErr)
        End If

        frmMain.CreateAllStimuli()
        If FWintern.gblnCancel = True Then GoTo CanceledBtn

        ' Suppression covers only creating the item list and the stimuli.
        gbMsgBoxQuickPrepAndStart = False

        ' Both automation flags tell StartExperiment that the item list and stimuli were just
        ' prepared.
        frmMain.StartExperiment(FWintern.AutomatisationFlags.aufItemList Or FWintern.AutomatisationFlags.aufStimuli)

        Exit Sub

CanceledBtn:
        gbMsgBoxQuickPrepAndStart = False

        frmMain.SetStatus("Quick Preparation and Start canceled")

        Exit Sub
    End Sub

    '*********************************************************************************************
    Private Function DeleteFile(ByRef szFile As String) As String
        ' Returns "" on success and error text otherwise. Because szFile is ByRef, the caller's
        ' variable holds the full path after a successful attempt.
        DeleteFile = ""

        ' The name is relative to the work directory. A file that fails this check is reported as
        ' not found.
        If STIM.CheckStimulationFile(szFile) = False Then
            DeleteFile = "Error deleting file " & STIM.WorkDir & "\" & szFile & ": File not found"
            Exit Function
        End If

        szFile = STIM.WorkDir & "\" & szFile
        ' File.Delete exceptions are routed to ErrHandler, where Err.Description supplies the
        ' message.
        On Error GoTo ErrHandler
        System.IO.File.Delete(szFile)
        On Error GoTo 0

        frmMain.SetStatus("Deleted: " & szFile)

        MsgBox("File(s) deleted:" & vbCrLf & szFile)

        Exit Function

ErrHandler:
        DeleteFile = "Error deleting file " & szFile & ": " & Err.Description

        Exit Function
    End Function
End Module
