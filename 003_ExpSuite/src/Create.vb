' Builds stimulus files for rows of the experiment's item list, along with the file names and
' level variation offsets those files depend on. CreateStimulus calls CreateFileName first. When
' Num or LEVVAR OFFSETS are empty, CreateFileName fills them in the item list (the offsets through
' CreateLevelVar), so later reads of the row see them. If CheckStimulationFile does not find the
' named file, acoustic output runs a makeWAV command through Matlab, and electrical RIB output
' calls NewStimulus, MatlabStimulus with appendSTIM, then AssembleStimulus, in that order.
' CheckSilence does the same for silence files made from 0001.wav, and GetText reads the first
' line of an item's text file.
Imports Microsoft.VisualBasic.Compatibility
Imports System.IO
Module Create

    '===========================================================================
    Public Function CreateStimulus(ByRef lRow As Integer) As String
        'Purpose: Create a stimulus.
        '---------------------------------------------------------------------------
        'Inputs:    lRow           Item in the item file.
        'Outputs:   CreateStimulus Name of the output file or error message.
        '---------------------------------------------------------------------------

        Dim CSV As CSVParser = New CSVParser
        ' Returns the stimulus file name whether the file already existed or was just generated.
        ' On failure it shows a message box and returns the error prefixed with "CreateStimulus:
        ' ". A Matlab error in acoustic mode does not count as a failure.
        Dim szErr As String
        Dim gStimFile As String

        Dim lNUM As Integer ' number of the wav-file
        Dim szWavFILE As String
        Dim [iN] As Integer, iM As Integer, iStimLevel As Integer
        Dim iNoiseLevel As Integer
        Dim gstim As String

        With FWintern.ItemList
            [iN] = .Item(lRow, "Num Channels (N)")
            iM = .Item(lRow, "UFB Index (M)")
            iStimLevel = .Item(lRow, "Stim Level")
            iNoiseLevel = .Item(lRow, "Noise Level")
            lNUM = .Item(lRow, "Num")
        End With


        ' The source wave name is Num padded to four digits, e.g. Num 7 gives "0007.wav", taken
        ' from data directory 0.
        szWavFILE = VB6.Format(lNUM, "0000") & ".wav"
        ' CreateFileName may write Num and LEVVAR OFFSETS back into the row, so it must run before
        ' LEVVAR OFFSETS is read below. An empty name means it failed, for example while loading
        ' the level variation file.
        gStimFile = CreateFileName(lRow)
        If Len(gStimFile) = 0 Then
            szErr = "Output File for Item #" & TStr(lRow + 1) & " (Index #" & FWintern.ItemList.Item(lRow, "INDEX") & ") could not be created."
            GoTo ErrorHandler
        End If
        Dim gstrLevVarOffset As String
        ' Without offsets the Matlab literal '' is passed, so the makeWAV call still gets its last
        ' argument as an empty Matlab string.
        If FWintern.ItemList.Item(lRow, "LEVVAR OFFSETS") = "" Then
            gstrLevVarOffset = "''"
        Else
            gstrLevVarOffset = FWintern.ItemList.Item(lRow, "LEVVAR OFFSETS")
        End If

        Dim filefound As Boolean
        ' Generation is skipped when CheckStimulationFile finds the file. The name encodes Num, N,
        ' M, both levels and the offsets, so an existing file with that name is reused.
        filefound = CheckStimulationFile(gStimFile)

        If Not filefound Then
            'Matlab stim generation:
            My.Forms.frmMain.SetStatus("Create output file for item " & TStr(lRow + 1) & ". Please wait...")
            ' Both output indicators are set busy. They are cleared again at the end or in
            ' ErrorHandler.
            My.Forms.frmMain.SetOutputStatus(0, 1)
            My.Forms.frmMain.SetOutputStatus(1, 1)

            'electrical stim:
            If INISettings.glExpType = 0 Then 'left
                ' glExpType 0 uses the left record and clears indicator 1, while 1 uses the right
                ' record and clears indicator 0. The output name is placed in the record before
                ' NewStimulus is called, and this happens before the acoustic or electrical choice
                ' below.
                My.Forms.frmMain.SetOutputStatus(1, 0)
                gstLeft.szStimFile = gStimFile
                szErr = NewStimulus(gstLeft)
                If Len(szErr) Then GoTo ErrorHandler
            ElseIf INISettings.glExpType = 1 Then 'right
                My.Forms.frmMain.SetOutputStatus(0, 0)
                gstRight.szStimFile = gStimFile
                szErr = NewStimulus(gstRight)
                If Len(szErr) Then GoTo ErrorHandler
            End If
            If INISettings.gStimOutput = GENMODE.genAcoustical Then
                'acoustic stim:
                gstim = "makeWAV('" & FWintern.DataDirectory.Path(0) & "\" & szWavFILE & "','" & WorkDir & "\" & gStimFile & "'," & TStr([iN]) & "," & TStr(iM) & "," & TStr(iStimLevel) & "," & TStr(iNoiseLevel) & "," & TStr(Config.LowerFreq) & "," & TStr(Config.UpperFreq) & ",stimPar," & gstrLevVarOffset & ");"
                ' The makeWAV command passes the source wave path, the output path in WorkDir, N,
                ' M, stimulus and noise level, the Config frequency limits, the Matlab variable
                ' stimPar and the offsets.
                szErr = Matlab(gstim)
                ' Any reply containing "error", in any case, counts as a Matlab error. It does not
                ' abort, and the file name is still returned.
                If InStr(LCase(szErr), "error") > 0 Then
                    ' The dialog keeps appearing until the user answers Yes once, which sets
                    ' glIgnoreCreateError to 1 for later calls.
                    If Config.glIgnoreCreateError <> 1 Then
                        If MsgBox(szErr & vbCrLf & vbCrLf & "Do you want to ignore the further error message boxes when creating stimuli? The warning will still be visible in the item's description.", MsgBoxStyle.YesNo + MsgBoxStyle.Critical + MsgBoxStyle.DefaultButton2, "Matlab error") = MsgBoxResult.Yes Then Config.glIgnoreCreateError = 1
                    End If
                    ' The warning is kept in the row's description as "!!! ", at most 42
                    ' characters of the error and "... ", placed in front of the old description.
                    FWintern.ItemList.Item(lRow, "DESCRIPTION") = "!!! " & Left(szErr, 42) & "... " & FWintern.ItemList.Item(lRow, "DESCRIPTION")
                End If
            ElseIf INISettings.gStimOutput = GENMODE.genElectricalRIB Then
                'electrical stim:
                szErr = MatlabStimulus("appendSTIM", FWintern.DataDirectory.Path(0) & "\" & szWavFILE, [iN], iM, iStimLevel, iNoiseLevel, Config.LowerFreq, Config.UpperFreq, gstrLevVarOffset)
                ' For electrical RIB output, appendSTIM for the source wave goes through
                ' MatlabStimulus, then AssembleStimulus is called with the show-stimulus flag. Any
                ' non-empty result jumps to ErrorHandler.
                If Len(szErr) Then GoTo ErrorHandler
                szErr = AssembleStimulus(FWintern.gblnShowStimulus)
                If Len(szErr) Then GoTo ErrorHandler
            End If
            My.Forms.frmMain.SetOutputStatus(0, 0)
            My.Forms.frmMain.SetOutputStatus(1, 0)
        End If
        ' Reached both after generation and when the file already existed.
        CreateStimulus = gStimFile
        Exit Function
        ' -------------------------------------------------------

ErrorHandler:

        ' Resets both indicators, which may still be set to 1, before reporting the error.
        My.Forms.frmMain.SetOutputStatus(0, 0)
        My.Forms.frmMain.SetOutputStatus(1, 0)
        MsgBox(szErr, MsgBoxStyle.Critical, "Error when creating output file")
        CreateStimulus = "CreateStimulus: " & szErr
    End Function

    Public Function CreateStimulusBlock(ByRef lRow As Integer) As String
        'Purpose: Create a stimulus.
        '---------------------------------------------------------------------------
        'Inputs:    lRow           Item in the item file.
        'Outputs:   CreateStimulus Error code.
        '---------------------------------------------------------------------------

        Dim szErr As String = ""
        Dim szLine As String = ""
        Dim szWavFILE As String = "", szCellWavFile As String = "", szBlockWAVFile As String = ""
        Dim lNUM As Integer = 0, lCellNum As Integer = 0, lBlockNum As Integer = 0
        Dim [iN] As Integer = 0, iM As Integer = 0, iStimLevel As Integer = 0
        Dim iNoiseLevel As Integer = 0

        ' Returns only the prefix "CreateStimulus: " joined to szErr, which is still empty at this
        ' point. lRow and the other locals are not used.
        CreateStimulusBlock = "CreateStimulus: " & szErr

    End Function

    ''' <summary>
    ''' Makes sure the silence stimulus exists for the current output mode. It returns "" on
    ''' success, or the error prefixed with "CheckSilence: " without showing a message box.
    ''' </summary>
    Public Function CheckSilence() As String
        Dim szErr As String, gstim As String
        My.Forms.frmMain.SetOutputStatus(0, 1)
        My.Forms.frmMain.SetOutputStatus(1, 1)
        Dim gstimFile As String
        If INISettings.gStimOutput = GENMODE.genAcoustical Then
            gstimFile = "silence"
            If Not CheckStimulationFile(gstimFile) Then
                My.Forms.frmMain.SetStatus("Create silence file. Please wait...")
                ' The acoustic silence file is made from 0001.wav with N 12, M 12, stimulus and
                ' noise level 0, frequency limits 300 and 8500, and no offsets. All of these
                ' values are fixed here instead of being taken from Config.
                gstim = "makeWAV('" & FWintern.DataDirectory.Path(0) & "\0001.wav','" & WorkDir & "\silence.wav',12,12,0,0, 300, 8500,stimPar,'');"
                szErr = Matlab(gstim)
                ' Uses the same case-insensitive "error" test as CreateStimulus, but here it
                ' aborts and adds the path of 0001.wav to the message.
                If InStr(LCase(szErr), "error") > 0 Then
                    szErr = szErr & vbCrLf & vbCrLf & "Please check if file is existing (needed to create silence file): " & vbCrLf & FWintern.DataDirectory.Path(0) & "\0001.wav"
                    GoTo ErrorHandler
                End If

            End If
        ElseIf INISettings.gStimOutput = GENMODE.genElectricalRIB Then
            ' Electrical output needs one silence file per side, right first, then left. Each is
            ' prepared by NewStimulus, filled by appendSTIM with the same fixed N, M and levels,
            ' then assembled, with frequency limits taken from Config.
            gstimFile = "R_silence"
            If Not CheckStimulationFile(gstimFile) Then
                My.Forms.frmMain.SetStatus("Create silence file right. Please wait...")

                gstRight.szStimFile = "R_Silence"
                szErr = NewStimulus(gstRight)
                If Len(szErr) Then GoTo ErrorHandler
                szErr = MatlabStimulus("appendSTIM", FWintern.DataDirectory.Path(0) & "\0001.wav", 12, 12, 0, 0, Config.LowerFreq, Config.UpperFreq, "")
                If Len(szErr) > 0 Then GoTo ErrorHandler
                szErr = AssembleStimulus(FWintern.gblnShowStimulus)
                If Len(szErr) Then GoTo ErrorHandler
            End If
            gstimFile = "L_silence"
            If Not CheckStimulationFile(gstimFile) Then
                My.Forms.frmMain.SetStatus("Create silence file left. Please wait...")

                gstLeft.szStimFile = "L_Silence"
                szErr = NewStimulus(gstLeft)
                If Len(szErr) Then GoTo ErrorHandler
                szErr = MatlabStimulus("appendSTIM", FWintern.DataDirectory.Path(0) & "\0001.wav", 12, 12, 0, 0, Config.LowerFreq, Config.UpperFreq, "")
                If Len(szErr) > 0 Then GoTo ErrorHandler
                szErr = AssembleStimulus(FWintern.gblnShowStimulus)
                If Len(szErr) Then GoTo ErrorHandler
            End If
        End If
        ' Reached when the needed files exist or were created. When gStimOutput matches neither
        ' mode, nothing is made.
        My.Forms.frmMain.SetOutputStatus(0, 0)
        My.Forms.frmMain.SetOutputStatus(1, 0)
        CheckSilence = ""
        Exit Function
        ' -------------------------------------------------------

ErrorHandler:

        My.Forms.frmMain.SetOutputStatus(0, 0)
        My.Forms.frmMain.SetOutputStatus(1, 0)
        CheckSilence = "CheckSilence: " & szErr
    End Function

    ''' <summary>
    ''' Builds a row's stimulus file name from Num, N, M, stimulus and noise level, and the level
    ''' variation offsets, first filling in a missing Num and missing offsets in the item list.
    ''' Returns "" if creating the offsets failed.
    ''' </summary>
    Function CreateFileName(ByRef lRow As Integer) As String
        'Purpose: Check if Account Level Variation is defined and create account file if not.
        '---------------------------------------------------------------------------
        'Inputs:    lRow           Item in the item files to create name for.
        'Outputs:   CreateFileName Name of the stimulation file to be created.
        '---------------------------------------------------------------------------

        Dim lNUM As Integer, [iN] As Integer, iM As Integer, iStimLevel As Integer
        Dim iNoiseLevel As Integer, szWavFILE As String, gName As String, szErr As String

        szErr = ""
        szWavFILE = ""
        gName = ""
        Randomize()
        With FWintern.ItemList
            [iN] = .Item(lRow, "Num Channels (N)")
            iM = .Item(lRow, "UFB Index (M)")
            iStimLevel = .Item(lRow, "Stim Level")
            iNoiseLevel = .Item(lRow, "Noise Level")
            ' An empty Num is replaced by a random integer from 1 to 1200 and stored, so later
            ' calls for the row reuse it. Rnd stays below 1, so Int(1200 * Rnd + 1) never reaches
            ' 1201.
            If Len(.Item(lRow, "Num")) = 0 Then .Item(lRow, "Num") = TStr(Int((1200 * Rnd()) + 1))
            lNUM = .Item(lRow, "Num")
        End With

        Dim szLevelVarOffsets As String
        ' CreateLevelVar stores the offsets in the row itself, so random offsets are drawn once
        ' per row. It returns "" when the row names no level variation file.
        If Len(FWintern.ItemList.Item(lRow, "LEVVAR OFFSETS")) = 0 Then
            szLevelVarOffsets = CreateLevelVar(lRow, szErr)
        Else
            szLevelVarOffsets = FWintern.ItemList.Item(lRow, "LEVVAR OFFSETS")
        End If
        ' szErr is only set by CreateLevelVar, which has already shown its own message box.
        If Len(szErr) Then
            CreateFileName = gName
            Exit Function
        End If

        ' Create file name:
        szWavFILE = VB6.Format(lNUM, "0000") & ".wav"
        If INISettings.gStimOutput = GENMODE.genAcoustical Then
            ' For example, Num 7, N 12, M 8, stimulus level 50 and noise level 0 give
            ' "sent0007_N12_M08_SL50_NL00". Format("SL", "") returns the text unchanged.
            gName = "sent" & VB6.Format(lNUM, "0000") & "_N" & VB6.Format([iN], "00") & "_M" & VB6.Format(iM, "00") & "_" & VB6.Format("SL", "") & VB6.Format(iStimLevel, "00") & "_" & VB6.Format("NL", "") & VB6.Format(iNoiseLevel, "00")
        ElseIf INISettings.gStimOutput = GENMODE.genElectricalRIB Then
            ' Electrical names get an L_ or R_ prefix depending on glExpType. Any other glExpType
            ' value leaves the base name empty.
            If INISettings.glExpType = 0 Then 'left
                gName = "L_sent" & VB6.Format(lNUM, "0000") & "_N" & VB6.Format([iN], "00") & "_M" & VB6.Format(iM, "00") & "_" & VB6.Format("SL", "") & VB6.Format(iStimLevel, "00") & "_" & VB6.Format("NL", "") & VB6.Format(iNoiseLevel, "00")
            ElseIf INISettings.glExpType = 1 Then 'right
                gName = "R_sent" & VB6.Format(lNUM, "0000") & "_N" & VB6.Format([iN], "00") & "_M" & VB6.Format(iM, "00") & "_" & VB6.Format("SL", "") & VB6.Format(iStimLevel, "00") & "_" & VB6.Format("NL", "") & VB6.Format(iNoiseLevel, "00")
            End If
        End If
        ' Offsets are appended exactly as built, e.g. "_LV[[03 02];[10 -01]]", so different drawn
        ' offsets give a different file name.
        If Len(szLevelVarOffsets) > 0 Then
            gName = gName & "_LV" & szLevelVarOffsets
        End If

        CreateFileName = gName
    End Function
    '=========================================================================
    Function GetText(ByRef lRow As Integer) As String
        'Purpose: read out description from text file.
        '---------------------------------------------------------------------------
        'Inputs:    lRow           Index of the item in the item file.
        'Outputs:   GetText        Text.
        '---------------------------------------------------------------------------

        Dim f As StreamReader, sFile As String, szText As String = Nothing

        ' The text file shares the wave file's four-digit number, e.g. Num 7 reads "0007.txt".
        ' Only its first line is returned, read with the system default encoding, and Num must
        ' convert with CInt.
        sFile = FWintern.DataDirectory.Path(0) & "\" & VB6.Format(CInt(FWintern.ItemList.Item(lRow, "Num")), "0000") & ".txt"
        f = My.Computer.FileSystem.OpenTextFileReader(sFile, System.Text.Encoding.Default)
        szText = f.ReadLine
        f.Close()
        GetText = szText
    End Function

    ''' <summary>
    ''' Reads the row's level variation file from data directory 1, checks it, sorts it by
    ''' electrode, and turns it into the offset string that it stores in LEVVAR OFFSETS and returns.
    ''' On failure it sets szErr, shows a message box and returns "". When the row names no file, it
    ''' returns "" and leaves szErr untouched.
    ''' </summary>
    Public Function CreateLevelVar(ByRef lRow As Integer, ByRef szErr As String) As String
        Dim CSV As CSVParser = New CSVParser
        Dim i As Integer
        Dim j As Integer, k As Integer
        Dim arrszStringData(,) As String = Nothing
        '--------
        'read in levvar file and remove all irrelevant lines from the arrays.
        If Len(FWintern.ItemList.Item(lRow, "LEVVAR FILE")) = 0 Then
            CreateLevelVar = ""
            Exit Function
        End If
        ' ReadArr reports progress on the main form's status bar and returns error text. The first
        ' array index is the row and the second is the column.
        szErr = CSV.ReadArr(FWintern.DataDirectory.Path(1) & "\" & FWintern.ItemList.Item(lRow, "LEVVAR FILE"), arrszStringData, My.Forms.frmMain.pbStatus)

        If Len(szErr) > 0 Then
            szErr = "Error when loading the level variation file." & vbCrLf & szErr
            GoTo ErrorHandler
        Else
            ' A column upper bound of 1 means two columns (electrode and fixed offset), and 2
            ' means three (electrode, min and max). A single column, or more than three, is
            ' rejected.
            If UBound(arrszStringData, 2) = 0 Or UBound(arrszStringData, 2) > 2 Then
                szErr = "Could not load Level Variation File: " & vbCrLf & FWintern.ItemList.Item(lRow, "LEVVAR FILE") & vbCrLf & vbCrLf & "Number of columns differs from the file format." & vbCrLf & "The files may either have 2 columns: " & vbCrLf & "Electrode [1-12]  |  Level Variation [+/- cu] " & vbCrLf & "for a fixed peak/notch, or 3 columns:" & vbCrLf & "Electrode [1-12] | min. offset | max. offset" & vbCrLf & "for a randomized offset in that range." & vbCrLf & "(Combinations of 2 and 3 columns in one file are possible)" & vbCrLf & "The file must NOT contain any text."
                GoTo ErrorHandler
            End If

            For i = LBound(arrszStringData, 1) To UBound(arrszStringData, 1)
                ' Only the first two columns are tested here. A blank third cell is handled
                ' further down.
                If Not IsNumeric(arrszStringData(i, 0)) Or Not IsNumeric(arrszStringData(i, 1)) Then
                    szErr = "Could not load Level Variation File: " & vbCrLf & FWintern.ItemList.Item(lRow, "LEVVAR FILE") & vbCrLf & vbCrLf & "Level Variation File must contain only numeric values!" & vbCrLf & vbCrLf & "The files may either have 2 columns: " & vbCrLf & "Electrode [1-12]  |  Level Variation [+/- cu] " & vbCrLf & "for a fixed peak/notch, or 3 columns:" & vbCrLf & "Electrode [1-12] | min. offset | max. offset" & vbCrLf & "for a randomized offset in that range." & vbCrLf & "(Combinations of 2 and 3 columns in one file are possible)"
                    GoTo ErrorHandler
                End If
            Next i
            Dim sL As String, sML As String, sR As String
            ' Exchange sort by the numeric value of the electrode column. Columns 0 and 1 of every
            ' row were checked as numeric above.
            If UBound(arrszStringData, 2) = 1 Then
                'sort rows according to rising first column (electrode no) - that is the loudspeaker no.
                For i = LBound(arrszStringData, 1) To UBound(arrszStringData, 1) - 1
                    For j = i + 1 To UBound(arrszStringData, 1)
                        ' check if numeric:
                        If Not IsNumeric(arrszStringData(i, 0)) Or Not IsNumeric(arrszStringData(i, 1)) Then
                            szErr = "Could not load Level Variation File: " & vbCrLf & FWintern.ItemList.Item(lRow, "LEVVAR FILE") & vbCrLf & vbCrLf & "Level Variation File must contain only numeric values!" & vbCrLf & vbCrLf & "The files may either have 2 columns: " & vbCrLf & "Electrode [1-12]  |  Level Variation [+/- cu] " & vbCrLf & "for a fixed peak/notch, or 3 columns:" & vbCrLf & "Electrode [1-12] | min. offset | max. offset" & vbCrLf & "for a randomized offset in that range." & vbCrLf & "(Combinations of 2 and 3 columns in one file are possible)"
                            GoTo ErrorHandler
                        End If

                        ' Exchange sort: when the inner loop ends, row i holds the smallest
                        ' remaining electrode number. Values are compared with Val, so "10" sorts
                        ' after "3".
                        If Val(arrszStringData(i, 0)) > Val(arrszStringData(j, 0)) Then
                            sL = arrszStringData(i, 0)
                            sR = arrszStringData(i, 1)
                            arrszStringData(i, 0) = arrszStringData(j, 0)
                            arrszStringData(i, 1) = arrszStringData(j, 1)
                            arrszStringData(j, 0) = sL
                            arrszStringData(j, 1) = sR
                        End If

                        ' Checked after the swap against the row now at i, by comparing the text
                        ' of the electrode cells. Equal text aborts the load.
                        If arrszStringData(j, 0) = arrszStringData(i, 0) Then
                            szErr = "Multiple rows with the same electrode (# " & arrszStringData(j, 0) & ") are not allowed in the Level Variation File!"
                            GoTo ErrorHandler
                        End If

                    Next j
                Next i
            ElseIf UBound(arrszStringData, 2) = 2 Then
                ' add a column for the randomized offset
                ReDim Preserve arrszStringData(UBound(arrszStringData), UBound(arrszStringData, 2) + 1)

                'sort rows according to rising first column (electrode no) - that is the loudspeaker no.
                For i = LBound(arrszStringData, 1) To UBound(arrszStringData, 1) - 1
                    ' Same sort as above, but the swap also moves column 2. Column 3, added by the
                    ' ReDim Preserve, which may only grow the last dimension, is still empty here.
                    For j = i + 1 To UBound(arrszStringData, 1)
                        ' check if numeric:
                        If Not IsNumeric(arrszStringData(i, 0)) Or Not IsNumeric(arrszStringData(i, 1)) Then
                            szErr = "Could not load Level Variation File: " & vbCrLf & FWintern.ItemList.Item(lRow, "LEVVAR FILE") & vbCrLf & vbCrLf & "Level Variation File must contain only numeric values!" & vbCrLf & vbCrLf & "The files may either have 2 columns: " & vbCrLf & "Electrode [1-12]  |  Level Variation [+/- cu] " & vbCrLf & "for a fixed peak/notch, or 3 columns:" & vbCrLf & "Electrode [1-12] | min. offset | max. offset" & vbCrLf & "for a randomized offset in that range." & vbCrLf & "(Combinations of 2 and 3 columns in one file are possible)"
                            GoTo ErrorHandler
                        End If

                        If Val(arrszStringData(i, 0)) > Val(arrszStringData(j, 0)) Then
                            sL = arrszStringData(i, 0)
                            sR = arrszStringData(i, 1)
                            sML = arrszStringData(i, 2)

                            arrszStringData(i, 0) = arrszStringData(j, 0)
                            arrszStringData(i, 1) = arrszStringData(j, 1)
                            arrszStringData(i, 2) = arrszStringData(j, 2)
                            arrszStringData(j, 0) = sL
                            arrszStringData(j, 1) = sR
                            arrszStringData(j, 2) = sML
                        End If

                        If arrszStringData(j, 0) = arrszStringData(i, 0) Then
                            szErr = "Multiple rows with the same electrode (# " & arrszStringData(j, 0) & ") are not allowed in the Level Variation File!"
                            GoTo ErrorHandler
                        End If

                    Next j
                    ' if min or max is missing, set it to the other value.
                    If arrszStringData(i, 2) = "" Then arrszStringData(i, 2) = arrszStringData(i, 1)
                    ' set max to be larger value (if both have been set)
                    If Val(arrszStringData(i, 2)) < Val(arrszStringData(i, 1)) Then
                        ' Row i is in its final place once its inner loop ends, so its min and max
                        ' are put in order here, before its offset is drawn.
                        sL = arrszStringData(i, 2)
                        arrszStringData(i, 2) = arrszStringData(i, 1)
                        arrszStringData(i, 1) = sL
                    End If
                    Randomize()
                    ' Int((max - min + 1) * Rnd + min) gives an integer from min to max. For
                    ' example, min -2 and max 3 give Int of a value in [-2, 4), so a result from
                    ' -2 to 3.
                    arrszStringData(i, 3) = Int((Val(arrszStringData(i, 2)) - Val(arrszStringData(i, 1)) + 1) * Rnd() + Val(arrszStringData(i, 1)))
                Next i

                ' if min or max is missing, set it to the other value.
                If arrszStringData(i, 2) = "" Then arrszStringData(i, 2) = arrszStringData(i, 1)
                'if min>max: swap values
                If Val(arrszStringData(i, 2)) < Val(arrszStringData(i, 1)) Then
                    ' The outer loop stops one row short and leaves i on the last row, so that row
                    ' is finished here. With a single row the loops do not run, and i is that row.
                    sL = arrszStringData(i, 2)
                    arrszStringData(i, 2) = arrszStringData(i, 1)
                    arrszStringData(i, 1) = sL
                End If

                ' pick random value between min and max values.
                Randomize()
                arrszStringData(i, 3) = Int((Val(arrszStringData(i, 2)) - Val(arrszStringData(i, 1)) + 1) * Rnd() + Val(arrszStringData(i, 1)))
            End If

            'create offset-string from levvarfile:
            ' summary:
            ' [[03 0.2][10 0.3]]
            ' [[el X loudsp][el Y loudsp]]
            ' in formula: [[ElX LX][ElY LY]]
            Dim gLevVarOffset As String = "[", gLevVar_Part1 As String
            ' k marks the first pair, which gets no leading semicolon.
            k = 0

            For i = LBound(arrszStringData, 1) To UBound(arrszStringData, 1)
                If k = 0 Then
                    ' The last column holds the final offset: column 1 for two-column files, or
                    ' column 3, the random draw, for three-column files. Both numbers are
                    ' formatted with "00", e.g. rows (3, 2) and (10, -1) give "[[03 02];[10
                    ' -01]]".
                    gLevVar_Part1 = gLevVarOffset & "[" & VB6.Format(arrszStringData(i, 0), "00") & " " & VB6.Format(arrszStringData(i, UBound(arrszStringData, 2)), "00") & "]"
                    gLevVarOffset = gLevVar_Part1
                    k = 1
                Else
                    gLevVar_Part1 = gLevVarOffset & ";[" & VB6.Format(arrszStringData(i, 0), "00") & " " & VB6.Format(arrszStringData(i, UBound(arrszStringData, 2)), "00") & "]"
                    gLevVarOffset = gLevVar_Part1
                End If
            Next i
            gLevVarOffset = gLevVarOffset & "]"
            ' Stored in the row so that CreateFileName and CreateStimulus reuse these offsets
            ' instead of drawing new ones.
            FWintern.ItemList.Item(lRow, "LEVVAR OFFSETS") = gLevVarOffset
            CreateLevelVar = gLevVarOffset
            Exit Function
        End If

ErrorHandler:
        ' -------------------------------------------------------
        MsgBox(szErr, MsgBoxStyle.Critical, "Error when loading Level Variation File")
        ' szErr keeps the message, and CreateFileName checks it to detect the failure.
        CreateLevelVar = ""
        Exit Function
    End Function

End Module
