Imports System.IO.Ports
Imports ExpSuite.frmExp
Imports ExpSuite.CSVParser
Imports ExpSuite.FWintern.VariableFlags
Imports ExpSuite.clsItemList.ItemListFlags

Module Events
    ' ===========================================================================================
    '   Events for MusiCI2 project
    ' -------------------------------------------------------------------------------------------
    '	2015 02 10, v0.1: First version - created from MusiCI1
    '	2015 05 12, v0.1.1: 63 Bug fixes
    '	2015 08 06, v0.1.6: Added optional trigger values per stimulation file
    '	2015 08 06, v0.1.7: Added lTO to OnStimulateSelected() to show item TO times in Item list
    ' ===========================================================================================

    Private mlMyRow As Int32
    Private mlCrossTop As Integer = Integer.MinValue
    Private mlCrossLeft As Integer = Integer.MinValue
    Private mblnStimuliReady As Boolean
    ''' <summary>
    ''' Column 0 holds wave file names and column 1 trigger values. It is filled from the trigger
    ''' file when the item list is built and read by AddTrigger.
    ''' </summary>
    Friend szTriggerArr(0, 0) As String

    Public Sub OnLoad()
        ' ===========================================================================================
        '   Set application properties
        ' ===========================================================================================

        gszExpTypeNames(0) = "Triad Discrimination"									'Single Experiment Type Name (Max. 30 CHR)
        glExpAFC(0) = 1																'Single Experiment # AFCTions
        glExpIFC(0) = 1																'Single Experiment Interstimulus Pauses
        glExpMode(0) = 5															'Single Experiment Mode
        gszExpRequestText(0) = " "													' Single Experiment Request Text, must be set (at least to " ")
        gszExpResponseNames(0) = "Target"											' Single Experiment Interstimulus Response Names, must be set (at least to " ")
        DataDirectory.AddDir("Wave Files", "P:\Projects\MusiCI\Experiments\Experiment 2")

        ' ===========================================================================================
        '   Set item list
        ' ===========================================================================================

        With ItemList																'Short cut for better reading
            .Reset()																'Try to reset to default
            ' Other methods look these columns up by name, partly in upper case ("FILE",
            ' "TRIGGER", "RT abs"). Renaming a column means changing those lookups too.
            .AddCol("Index", ifInteger, "#", 0, 0)								'Add a column; set visibility to False for Columns which should be hidden
            .AddCol("File", ifFileName, "*.wav", 0, 0)							'Add a column; set visibility to False for Columns which should be hidden
            .AddCol("Type", ifString, "", 0, 0)									'Add a column; set visibility to False for Columns which should be hidden
            ' 0–255 matches the single byte written to the trigger box.
            .AddCol("Trigger", ifInteger, "", 0, 255)							'Add a column; set visibility to False for Columns which should be hidden
            .AddCol("Type Count", ifInteger, "#", 0, 0)							'Add a column; set visibility to False for Columns which should be hidden
            .AddCol("Dur", ifInteger, "ms", 0, 0)								'Add a column; set visibility to False for Columns which should be hidden
            .AddCol("Response", ifInteger, "", 0, 0)							'Add a column; set visibility to False for Columns which should be hidden
            .AddCol("RT", ifInteger, "ms", 0, 0)								'Add a column; set visibility to False for Columns which should be hidden
            .AddCol("RT abs", ifInteger, "ms", 0, 0)							'Add a column; set visibility to False for Columns which should be hidden
            .AddCol("Description", ifString, "", 0, 0)
        End With

        ' ===========================================================================================
        '   Define experiment constants (visible in Settings under Experiment tab) (start at zero)
        ' ===========================================================================================

        ReDim gconstExp(9)

        ' Other code reads these constants by index: 0 deviant count, 1 training count, 2 ear, 3
        ' block size, 4 min deviant distance, 5–7 cross size and offsets, 8 trigger file, 9 start
        ' trigger. Reordering them changes what those reads mean.
        Dim lIndex As Integer = 0
        gconstExp(lIndex).szName = "# Deviant (dev) files"
        gconstExp(lIndex).szDescription = "Sets the number of deviant wave files, the length of the item list depends on the percentage and number of deviant files."
        gconstExp(lIndex).szUnit = "#"
        gconstExp(lIndex).Flags = vfList Or vfInteger Or vfMin Or vfMax
        gconstExp(lIndex).dMin = 1
        gconstExp(lIndex).dMax = 100
        gconstExp(lIndex).varDefault = "15"

        lIndex = 1
        gconstExp(lIndex).szName = "# Training (std) files"
        gconstExp(lIndex).szDescription = "Sets the number of training wave files, before the first deviant file may appear. The randomization of the following items is considered only after the training items."
        gconstExp(lIndex).szUnit = "#"
        gconstExp(lIndex).Flags = vfList Or vfInteger Or vfMin Or vfMax
        gconstExp(lIndex).dMin = 0
        gconstExp(lIndex).dMax = 100
        gconstExp(lIndex).varDefault = "5"

        lIndex = 2
        gconstExp(lIndex).szName = "Ear"
        gconstExp(lIndex).szDescription = "Choose the stimulation side (ear) to be played. (0: Left, 1: right)"
        gconstExp(lIndex).Flags = vfList Or vfInteger Or vfMin Or vfMax
        gconstExp(lIndex).dMax = 1
        gconstExp(lIndex).dMin = 0
        gconstExp(lIndex).varDefault = "0"
        gconstExp(lIndex).szUnit = "0/1"

        lIndex = 3
        gconstExp(lIndex).szName = "Block size"
        ' Example: 15 deviants × block size 6 + 5 training = 95 items.
        gconstExp(lIndex).szDescription = "Define block size for sorted item list creation. The item list will be created in blocks, each containing items of this number. Each of these blocks contains 1 deviant file." & vbCrLf & _
        "Total number of items is: [# Deviant (dev) files] x [block size] + # Training (std) files."
        gconstExp(lIndex).Flags = vfInteger Or vfList Or vfMin
        gconstExp(lIndex).dMin = 1
        gconstExp(lIndex).varDefault = "6"

        lIndex = 4
        gconstExp(lIndex).szName = "Min deviant distance"
        gconstExp(lIndex).szDescription = "Define the number of the first items of each block which may not be deviant stimuli."
        gconstExp(lIndex).Flags = vfInteger Or vfList Or vfMin
        gconstExp(lIndex).dMin = 0
        gconstExp(lIndex).varDefault = "3"

        lIndex = 5
        gconstExp(lIndex).szName = "Font size target cross"
        gconstExp(lIndex).szDescription = "Define the font size of the target cross (""+"") icon. Set to 0 for automatic font size."
        gconstExp(lIndex).Flags = vfList Or vfInteger Or vfMin Or vfMax
        gconstExp(lIndex).dMax = 2000
        gconstExp(lIndex).dMin = 0
        gconstExp(lIndex).varDefault = "0"

        lIndex = 6
        gconstExp(lIndex).szName = "Target cross top/down position offset"
        gconstExp(lIndex).szDescription = "Define the offset of the top position of the target cross (""+"") icon. Set to 0 for automatic position. Set positive value to shift it down, set negative value to shift it up."
        gconstExp(lIndex).Flags = vfList Or vfInteger Or vfMin Or vfMax
        gconstExp(lIndex).dMax = 2000
        gconstExp(lIndex).dMin = -2000
        gconstExp(lIndex).varDefault = "0"

        lIndex = 7
        gconstExp(lIndex).szName = "Target cross left/right position offset"
        gconstExp(lIndex).szDescription = "Define the offset of the left/right position of the target cross (""+"") icon. Set to 0 for automatic position. Set positive value to shift it to the right, set negative value to shift it to the left."
        gconstExp(lIndex).Flags = vfList Or vfInteger Or vfMin Or vfMax
        gconstExp(lIndex).dMax = 2000
        gconstExp(lIndex).dMin = -2000
        gconstExp(lIndex).varDefault = "0"

        lIndex = 8
        gconstExp(lIndex).szName = "Trigger file"
        gconstExp(lIndex).szDescription = "Comma-separated text file (csv) containing 2 columns:" & vbCrLf & _
        "- Column 1 = file names (e.g.: 0001.wav" & vbCrLf & _
        "- Column 2 = trigger value (range: 0-255)" & vbCrLf & _
        "Define EEG trigger box COM port in Options."
        gconstExp(lIndex).Flags = vfFileName
        gconstExp(lIndex).varDefault = "C:\Temp\Experiment 2\MusiCI2Trigger.csv"

        lIndex = 9
        gconstExp(lIndex).szName = "Trigger on experiment start"
        gconstExp(lIndex).szDescription = "Send trigger value to EEG trigger box when starting experiment. Set this value to 0 to send no trigger value." & vbCrLf & _
        "Define EEG trigger box COM port in Options."
        gconstExp(lIndex).Flags = vfList Or vfInteger Or vfMin Or vfMax
        gconstExp(lIndex).dMin = 0
        gconstExp(lIndex).dMax = 255
        gconstExp(lIndex).varDefault = "1"


        ' ===========================================================================================
        '   Define experiment variables (visible in Settings under Experiment tab) (start at zero)
        ' ===========================================================================================

        ReDim gvarExp(2)

        ' Index 0 holds the std list; 1 and 2 are the deviant lists chosen by lDev = 1 or 2 when
        ' the item list is built.
        lIndex = 0
        gvarExp(lIndex).szName = "Standard (std) files"
        gvarExp(lIndex).szDescription = "Choose the standard wave file(s) to be played."
        gvarExp(lIndex).Flags = vfList Or vfString
        gvarExp(lIndex).szDefault = "A_STD_1.wav;A_STD_2.wav;A_STD_3.wav;A_STD_4.wav"
        gvarExp(lIndex).szUnit = "*.wav"

        lIndex = 1
        gvarExp(lIndex).szName = "Deviant (dev) files 1"
        gvarExp(lIndex).szDescription = "Choose the standard wave file(s) to be played."
        gvarExp(lIndex).Flags = vfList Or vfString Or vfToggle
        gvarExp(lIndex).szDefault = "A_DEV_1_1_down.wav;A_DEV_1_1_up.wav;A_DEV_2_1_down.wav;A_DEV_2_1_up.wav"
        gvarExp(lIndex).szUnit = "*.wav"

        lIndex = 2
        gvarExp(lIndex).szName = "Deviant (dev) files 2"
        gvarExp(lIndex).szDescription = "Choose the standard wave file(s) to be played."
        gvarExp(lIndex).Flags = vfList Or vfString Or vfEvent
        gvarExp(lIndex).szDefault = "A_DEV_1_2_down_down.wav;A_DEV_1_2_down_up.wav;A_DEV_2_2_down_down.wav;A_DEV_2_2_down_up.wav"
        gvarExp(lIndex).szUnit = "*.wav"

        ' ===========================================================================================
        '   Create result list items
        '       - This list can be edited in Settings / Results
        ' ===========================================================================================
        frmMain.SetResultList("Show Stimulus;Send to Trigger-Box")

        ' ===========================================================================================
        '   Events in SETTINGS
        ' ===========================================================================================
        frmSettings.SetOnSetCallback(AddressOf EventsSettings.OnSet)					'Initialize OnSet (editing constants and variables, non-standard dialogs)
        frmSettings.SetOnLoadCallback(AddressOf EventsSettings.OnLoad)				' Attach function OnLoad to frmSetting.OnLoad
        frmSettings.SetOnExpTypeCallback(AddressOf EventsSettings.OnExpTypeChange)	'Initialize OnExpTypeChange (optional changes when changing exp. type)

    End Sub

    ''' <summary>
    ''' An Init failure ends here before the form is shown.
    ''' </summary>
    Public Sub OnExpShow(ByRef lType As Int32, ByRef rectPos As RECT, Optional ByRef lFlags As EXPFLAGS = 0)
        ' =====================================================================================
        '   Remember: rectPos.Left = screen.width + nExpScreenLeft in INI file = pixel
        '             rectPos.Width = screen.width
        '             rectPos.Top = nExpScreenTop in INI file = pixel
        '             rectPos.iHeight = screen.iHeight
        ' =====================================================================================
        ' * Will be called when starting experiment, before experiment form is made visible
        Dim szMsg As String
        Dim aszTmp() As String
        Dim alTmp() As Integer

        ' =====================================================================================
        '   Define experiment type screen
        ' =====================================================================================
        ' *** The initialisation of the experiment form must always be made here!!! ***
        szMsg = frmExp.Init(glExpMode(lType), glExpAFC(lType), glExpIFC(lType), lFlags)
        If Len(szMsg) Then
            MsgBox(szMsg, MsgBoxStyle.Critical)
            Exit Sub
        End If

        ' =====================================================================================
        '   Set result names (if not called here, the buttons keep their last names)
        '   If result names are changed below, the new result names will apply immediately (like here)
        ' =====================================================================================
        aszTmp = Split(gszExpResponseNames(lType), ";")

        frmExp.SetResponseNames(aszTmp, Nothing, Nothing, Nothing)		' Single Experiment: set result names

        ' =====================================================================================
        '   Define and set result Buttons and Buttons->Keys
        '       This will set the key responses
        '       NOTE: If only SetResponseButtons or SetResponseKeys is called for a single
        '       experiment, the other property with the same array index is set to 0.
        ' =====================================================================================
        ReDim alTmp(glExpAFC(lType) - 1)
        ' glExpAFC(0) = 1, so this array has a single entry.
        Select Case lType
            Case 0
                alTmp(0) = 0
                frmExp.SetResponseButtons(alTmp, 6, 6)			' Single Experiment: Triad discrimination: set responses
        End Select

        ReDim alTmp(glExpAFC(lType) - 1)
        Select Case lType
            Case 0
                alTmp(0) = 32
                ' 32 is the space key code.
                frmExp.SetResponseKeys(alTmp, 32, 32)		' Single Experiment: Triad discrimination: set responses
        End Select

        ' =====================================================================================
        '   Set visual caption (number of visual(s))
        ' =====================================================================================
        Dim szTmp() As String = New String() {"+"}
        frmExp.SetVisuCaption(szTmp)

        ' =====================================================================================
        '   Set request text
        '       If the request text is empty, no differentiation between target/standard is made
        ' =====================================================================================
        frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Black)

        ' =====================================================================================
        '   Show the experiment form
        ' =====================================================================================
        frmExp.Show()

        ' =====================================================================================
        '   Set size and position
        ' =====================================================================================
        frmExp.SetSize(rectPos.Left, rectPos.Width, rectPos.Top, rectPos.Height)

        SetVisuals()

    End Sub

    ''' <summary>
    ''' Applies the cross font size and offset settings to the visual label.
    ''' </summary>
    Sub SetVisuals()
        frmExp._lblVisu_5.BorderStyle = BorderStyle.None
        Application.DoEvents()
        ' 0 keeps the current label size and font size and only switches the font family. Any
        ' positive value is used both as the label width and height in pixels and as the font
        ' size.
        If Val(gconstExp(5).varValue) > 0 Then
            frmExp._lblVisu_5.Width = Val(gconstExp(5).varValue)
            frmExp._lblVisu_5.Height = Val(gconstExp(5).varValue)
            frmExp._lblVisu_5.Font = New System.Drawing.Font("Times New Roman", CInt(Val(gconstExp(5).varValue)))
        Else
            frmExp._lblVisu_5.Font = New System.Drawing.Font("Times New Roman", frmExp._lblVisu_5.Font.Size)
        End If
        ' The offsets are added to the label's current position, not to a fixed base. The shifted
        ' position is remembered, so a repeated call leaves an already shifted cross in place.
        If frmExp._lblVisu_5.Top <> mlCrossTop Or frmExp._lblVisu_5.Left <> mlCrossLeft Then
            frmExp._lblVisu_5.Top = frmExp._lblVisu_5.Top + CInt(Val(gconstExp(6).varValue))
            frmExp._lblVisu_5.Left = frmExp._lblVisu_5.Left + CInt(Val(gconstExp(7).varValue))
            mlCrossTop = frmExp._lblVisu_5.Top
            mlCrossLeft = frmExp._lblVisu_5.Left
        End If
    End Sub

    Function OnCreateItemList() As Integer
        ' ===========================================================================================
        '   This function is called when either changing experiment type or Creating ItemList
        '   (see Settings or Main form; function Initialize). The ItemList must always be filled in
        '   here. The function is also called when settings are loaded.
        '       glExpType may change at any time to show another ItemList.
        ' ---------------------------------------------------------------------------------------------------
        Dim szMsg As String
        Dim bTarget As Boolean = False
        Dim lResult As Integer
        Dim oRan As Random
        Dim lCurrentPosition As Integer
        Dim lNewPosition As Integer
        ' ** This routine is called once for each experiment.

        ' ===========================================================================================
        '   Check constants
        ' ===========================================================================================
        If gvarExp(0).varValue Is Nothing Then
            szMsg = "No Standard files (std) defined in Settings → Variables."
            GoTo OnCreateItemList_Err
        End If
        If gvarExp(1).varValue Is Nothing Then
            szMsg = "No Deviant 1 files (dev1) defined in Settings → Variables."
            GoTo OnCreateItemList_Err
        End If
        If gvarExp(2).varValue Is Nothing Then
            szMsg = "No Deviant 2 files (dev2) defined in Settings → Variables."
            GoTo OnCreateItemList_Err
        End If

        ' ===========================================================================================
        '   Ask for the item list order and define the deviant positions within the blocks
        ' ===========================================================================================

        Randomize()

        ' vbOKCancel (1) plus AbortRetryIgnore (2) adds up to 3, which is the YesNoCancel button
        ' set. Yes builds the sorted list, No builds the randomized list, and Cancel aborts.
        lResult = MsgBox("Do you want to create a sorted item list?" & vbCrLf & _
                         "Otherwise the item list will be randomized.", vbOKCancel + MsgBoxStyle.AbortRetryIgnore + _
                         MsgBoxStyle.Question, "Create Item List")
        If lResult = MsgBoxResult.Cancel Then
            OnCreateItemList = 1			' Aborted
            Exit Function
        End If

        Dim newArray() As Integer
        ' One entry per deviant, which is also one per block.
        ReDim Preserve newArray(CInt(Val(gconstExp(0).varValue)) - 1)
        Dim lID As Integer = CInt(Val(gconstExp(4).varValue)) + 1
        ' Builds one deviant position per block. The position cycles from Min deviant distance + 1
        ' up to Block size. With block size 6 and distance 3 the values are 4,5,6,4,5,6,…, so 15
        ' deviants give each position five times. Min deviant distance must stay below Block size:
        ' otherwise every position lies past the block end and no block gets a deviant.
        For i As Integer = 0 To CInt(Val(gconstExp(0).varValue)) - 1		' Create offset values (sorted ItemList)
            If lID > CInt(Val(gconstExp(3).varValue)) Then
                lID = CInt(Val(gconstExp(4).varValue)) + 1
            End If
            newArray(i) = lID
            lID += 1
        Next i

        ' Randomize seeds only VB's Rnd; this Random object is seeded by its own constructor.
        oRan = New Random()													' Shuffle the offset values
        ' Fisher–Yates shuffle: k may equal n, so an entry can stay in place, and every order is
        ' equally likely.
        For n As Integer = newArray.Length - 1 To 0 Step -1
            Randomize()
            Dim k As Integer = oRan.Next(0, n + 1)
            Dim Tmp As Integer = newArray(n)
            newArray(n) = newArray(k)
            newArray(k) = Tmp
        Next

        ' ===========================================================================================
        '   Read trigger file if defined (check if it exists)
        ' ===========================================================================================
        szTriggerArr = Nothing
        If Not gconstExp(8).varValue = "" Then

            Dim szTriggerFName As String
            szTriggerFName = Trim(gconstExp(8).varValue)
            If IO.File.Exists(szTriggerFName) = True Then
                ' File found, read
                Dim oCSV As New CSVParser
                szMsg = oCSV.ReadArr(szTriggerFName, szTriggerArr, Nothing)
                If Len(szMsg) Then
                    szMsg = "Error reading trigger file:" & vbCrLf & szTriggerFName _
                           & vbCrLf & vbCrLf & szMsg
                    GoTo OnCreateItemList_Err
                End If
                ' An empty file leaves the array Nothing, which is reported as an error.
                If IsNothing(szTriggerArr) Then
                    szMsg = "Trigger file is empty:" & vbCrLf & szTriggerFName _
                           & vbCrLf & vbCrLf & szMsg
                    GoTo OnCreateItemList_Err
                End If
            Else
                ' Not found
                szMsg = "Trigger file not existing:" & vbCrLf & szTriggerFName
                GoTo OnCreateItemList_Err
            End If
        End If

        ' Keeps an open Settings dialog showing the current constant values.
        If gblnSettingsForm Then						' If Settings open, refresh constants
            frmSettings.UpdateConstants()
        End If

        ' ===========================================================================================
        '   Fill the ItemList
        ' ===========================================================================================
        With ItemList												' Short cut

            Dim lSTDid As Integer = 0 'counter STD stimuli
            Dim lDEVid As Integer = 0 'counter DEV stimuli
            If lResult = MsgBoxResult.Yes Then
                ' In the sorted list std and dev files are paired by index, so dev1 must have the
                ' same length as std, and dev2 (used from 2 deviants on) at least that length.
                If gvarExp(0).varValue.Length <> gvarExp(1).varValue.Length Or (Val(gconstExp(0).varValue) > 1 And gvarExp(2).varValue.Length < gvarExp(0).varValue.Length) Then
                    szMsg = "Number of Standard files and Deviant files must be equal (Settings → Variables)."
                    GoTo OnCreateItemList_Err
                End If
                ' Total items = deviants × block size + training items, for example 15 × 6 + 5 =
                ' 95.
                .ItemCount = CInt(Val(gconstExp(0).varValue) * Val(gconstExp(3).varValue) + Val(gconstExp(1).varValue))
                lCurrentPosition = 0
                Dim lNewRegion As Integer

                'Training files
                Randomize()
                For lNewRegion = 0 To CInt(Val(gconstExp(1).varValue) - 1)
                    .Item(lNewRegion, "INDEX") = TStr(lNewRegion + 1)
                    .Item(lNewRegion, "Type") = "std"

                    .Item(lNewRegion, "DESCRIPTION") = "training"

                    .Item(lNewRegion, "File") = gvarExp(0).varValue(lCurrentPosition)
                    szMsg = AddTrigger(lNewRegion)
                    If szMsg <> "" Then
                        ' Return no trigger value defined:
                        szMsg = "Trigger not found in trigger file:" & vbCrLf & gvarExp(0).varValue(lCurrentPosition) & vbCrLf & vbCrLf
                        GoTo OnCreateItemList_Err
                    End If
                    lSTDid += 1
                    .Item(lNewRegion, "TYPE COUNT") = TStr(lSTDid)

                    ' Steps through the std list and wraps after its last entry: with 4 files the
                    ' index runs 0,1,2,3,0,… The same index carries on across training, std and
                    ' deviant rows.
                    If Not lCurrentPosition > UBound(gvarExp(0).varValue, 1) - 1 Then
                        lCurrentPosition += 1
                    Else
                        lCurrentPosition = 0
                    End If

                Next lNewRegion

                'Define positions of the deviants
                Dim iDevPositions As Integer
                Dim lDev As Integer
                Dim arrayX As Integer = ((CInt(gconstExp(0).varValue) - 1) \ 2) + 1    'determine the number of deviants
                Dim arr(arrayX - 1) As Integer
                ' arr ends up with N\2 ones followed by zeros, N entries in all (N = number of
                ' deviants). After the shuffle, lDev = arr(i) + 1 takes a block's deviant from
                ' "Deviant (dev) files 1" for a 0 and from "Deviant (dev) files 2" for a 1. With
                ' 15 deviants that gives 8 dev1 and 7 dev2 blocks, so dev1 never exceeds dev2 by
                ' more than one.
                arr = Enumerable.Repeat(Of Integer)(1, CInt(gconstExp(0).varValue) \ 2).ToArray()
                ReDim Preserve arr(CInt(gconstExp(0).varValue) - 1)
                Dim lCount As Integer = 0
                Randomize()
                ' randomize algorithm
                oRan = New Random()
                For n As Integer = arr.Length - 1 To 0 Step -1
                    Dim k As Integer = oRan.Next(0, n + 1)
                    Dim Tmp As Integer = arr(n)
                    arr(n) = arr(k)
                    arr(k) = Tmp
                Next

                ' The For loop above leaves lNewRegion at the training count, for example 5. The
                ' first block therefore starts right after the training rows; with 0 training
                ' items it starts at row 0.
                For i As Integer = 0 To Val(gconstExp(0).varValue) - 1		' Loop through blocks
                    Randomize()
                    iDevPositions = newArray(i)

                    For j As Integer = 0 To CInt(Val(gconstExp(3).varValue) - 1)			' Loop through the items of the block
                        .Item(lNewRegion, "INDEX") = TStr(lNewRegion + 1)

                        ' iDevPositions is 1-based and j is 0-based. With position 4 the deviant
                        ' is the 4th item of the block, and the first Min deviant distance items
                        ' are always std.
                        If j = iDevPositions - 1 Then
                            lDev = arr(i) + 1
                            .Item(lNewRegion, "Type") = "dev" & TStr(lDev)				' Set type
                            lCount = 0
                            Randomize()

                            ' The deviant file is picked with the running std index; the length
                            ' check above makes each deviant list long enough.
                            .Item(lNewRegion, "File") = gvarExp(lDev).varValue(lCurrentPosition)	' Set the dev file name
                            szMsg = AddTrigger(lNewRegion)
                            If szMsg <> "" Then	' Return no trigger value defined:
                                szMsg = "Trigger not found in trigger file:" & vbCrLf & gvarExp(lDev).varValue(lCurrentPosition) & vbCrLf & vbCrLf
                                GoTo OnCreateItemList_Err
                            End If
                            lDEVid += 1
                            .Item(lNewRegion, "TYPE COUNT") = TStr(lDEVid)
                            bTarget = True
                        Else
                            ' lCount restarts only at a deviant, not at a block start, so it
                            ' numbers the std items since the last deviant. With block size 6 and
                            ' deviants at positions 4 and 5 of two blocks: std1 std2 std3 dev std1
                            ' std2 | std3 std4 std5 std6 dev std1.
                            .Item(lNewRegion, "Type") = "std" & TStr(lCount + 1)
                            lCount = lCount + 1                         'define type count according to occurrence of std-stimuli

                            .Item(lNewRegion, "File") = gvarExp(0).varValue(lCurrentPosition)	' Set the std file name
                            szMsg = AddTrigger(lNewRegion)
                            If szMsg <> "" Then	' Return no trigger value defined:
                                szMsg = "Trigger not found in trigger file:" & vbCrLf & gvarExp(0).varValue(lCurrentPosition) & vbCrLf & vbCrLf
                                GoTo OnCreateItemList_Err
                            End If
                            lSTDid += 1
                            .Item(lNewRegion, "TYPE COUNT") = TStr(lSTDid)
                            bTarget = False
                        End If

                        If Not lCurrentPosition > UBound(gvarExp(0).varValue, 1) - 1 Then
                            lCurrentPosition += 1
                        Else
                            lCurrentPosition = 0
                        End If
                        lNewRegion += 1														' Increase ItemList index (must always appear here)
                    Next j
                Next i
            Else
                Dim lOldPosition As Integer = -1

                .ItemCount = CInt(Val(gconstExp(0).varValue) * Val(gconstExp(3).varValue) + Val(gconstExp(1).varValue))

                Dim lNewRegion As Integer
                'Training files

                Randomize()
                For lNewRegion = 0 To CInt(Val(gconstExp(1).varValue) - 1)

                    .Item(lNewRegion, "INDEX") = TStr(lNewRegion + 1)
                    .Item(lNewRegion, "Type") = "std"
                    .Item(lNewRegion, "DESCRIPTION") = "training"

                    Do
                        ' Assigning the Double to an Integer rounds to the nearest whole number.
                        ' With 4 files (UBound 3), Rnd in [0,1) gives 0 for [0,0.5), 1 and 2 for a
                        ' width of 1 each, and 3 for [2.5,3). The first and last files are drawn
                        ' half as often as the others.
                        lNewPosition = UBound(gvarExp(0).varValue, 1) * Rnd()
                    Loop While (UBound(gvarExp(0).varValue, 1) > 0 And lNewPosition = lOldPosition)
                    lOldPosition = lNewPosition														' Remember last position

                    .Item(lNewRegion, "File") = gvarExp(0).varValue(lNewPosition)	' Set the std file name
                    szMsg = AddTrigger(lNewRegion)
                    If szMsg <> "" Then	' Return no trigger value defined:
                        szMsg = "Trigger not found in trigger file:" & vbCrLf & gvarExp(0).varValue(lNewPosition) & vbCrLf & vbCrLf
                        GoTo OnCreateItemList_Err
                    End If
                    lSTDid += 1
                    .Item(lNewRegion, "TYPE COUNT") = TStr(lSTDid)
                Next lNewRegion

                'Define positions of the deviants
                Dim iDevPositions As Integer
                Dim lDev As Integer
                Dim arrayX As Integer = ((CInt(gconstExp(0).varValue) - 1) \ 2) + 1    'determine the number of deviants
                Dim arr(arrayX - 1) As Integer
                arr = Enumerable.Repeat(Of Integer)(1, CInt(gconstExp(0).varValue) \ 2).ToArray()
                ReDim Preserve arr(CInt(gconstExp(0).varValue) - 1)
                Dim lCount As Integer = 0
                Randomize()
                ' randomize algorithm
                oRan = New Random()
                For n As Integer = arr.Length - 1 To 0 Step -1
                    Dim k As Integer = oRan.Next(0, n + 1)
                    Dim Tmp As Integer = arr(n)
                    arr(n) = arr(k)
                    arr(k) = Tmp
                Next

                For i As Integer = 0 To Val(gconstExp(0).varValue) - 1		' Loop through blocks
                    Randomize()
                    iDevPositions = newArray(i)

                    For j As Integer = 0 To CInt(Val(gconstExp(3).varValue) - 1)			' Loop through the items of the block
                        .Item(lNewRegion, "INDEX") = TStr(lNewRegion + 1)

                        If j = iDevPositions - 1 Then
                            lDev = arr(i) + 1
                            .Item(lNewRegion, "Type") = "dev" & TStr(lDev)				' Set type
                            lCount = 0

                            ' Deviants are drawn from their own list length with the same rounding
                            ' as the std draw, and repeats are not excluded.
                            lNewPosition = UBound(gvarExp(lDev).varValue, 1) * Rnd()

                            .Item(lNewRegion, "File") = gvarExp(lDev).varValue(lNewPosition)	' Set the dev file name

                            szMsg = AddTrigger(lNewRegion)
                            If szMsg <> "" Then	' Return no trigger value defined:
                                szMsg = "Trigger not found in trigger file:" & vbCrLf & gvarExp(lDev).varValue(lNewPosition) & vbCrLf & vbCrLf
                                GoTo OnCreateItemList_Err
                            End If
                            lDEVid += 1
                            .Item(lNewRegion, "TYPE COUNT") = TStr(lDEVid)
                            bTarget = True
                        Else
                            .Item(lNewRegion, "Type") = "std" & TStr(lCount + 1)				' Set type (e.g. std2)
                            lCount = lCount + 1                         'define type count according to occurrence of std-stimuli

                            ' lOldPosition is shared by training and block std rows, and deviant
                            ' rows leave it alone. The std files on either side of a deviant
                            ' therefore still differ.
                            Do
                                lNewPosition = UBound(gvarExp(0).varValue, 1) * Rnd()
                            Loop While (UBound(gvarExp(0).varValue, 1) > 0 And lNewPosition = lOldPosition)
                            lOldPosition = lNewPosition														' Remember last position

                            .Item(lNewRegion, "File") = gvarExp(0).varValue(lNewPosition)	' Set the std file name
                            szMsg = AddTrigger(lNewRegion)
                            If szMsg <> "" Then	' Return no trigger value defined:
                                szMsg = "Trigger not found in trigger file:" & vbCrLf & gvarExp(0).varValue(lNewPosition) & vbCrLf & vbCrLf
                                GoTo OnCreateItemList_Err
                            End If
                            lSTDid += 1
                            .Item(lNewRegion, "TYPE COUNT") = TStr(lSTDid)
                            bTarget = False
                        End If
                        lNewRegion += 1														' Increase ItemList index (must always appear here)
                    Next j
                Next i

            End If

            frmMain.SetStatus("# Standard files: " & TStr(lSTDid))
            frmMain.SetStatus("# Deviant files: " & TStr(lDEVid))    'Output total number of DEV stimuli
            .SetOptimalColWidth()																' Set column width of grid to fill in grid size
        End With

        ' ===========================================================================================
        ' All done
        ' ===========================================================================================
        OnCreateItemList = 0							' Success
        Exit Function

' Rows written before the error stay in the item list. The caller gets 1.
OnCreateItemList_Err:
        MsgBox(szMsg, MsgBoxStyle.Critical, "Create Item List")
        OnCreateItemList = 1							' Error

    End Function

    ''' <summary>
    ''' Returns "" when the trigger is set or when no trigger table exists. Otherwise it returns a
    ''' message that the callers replace with their own.
    ''' </summary>
    Private Function AddTrigger(ByVal lRow As Integer) As String
        ' --------------------------------------------------------------------------------------
        '   Sets trigger value in current row depending on file name, requires that trigger
        '   array has been filled in szTriggerArr
        ' --------------------------------------------------------------------------------------
        Dim lIndex As Integer
        Dim lTriggerIndex As Integer
        ' With no trigger table every row is accepted without a trigger value.
        If IsNothing(szTriggerArr) Then		' Empty list
            AddTrigger = ""
            Exit Function
        End If
        With ItemList										' Short cut
            ' ================================================================================
            '   Find correct trigger value
            ' ================================================================================
            lTriggerIndex = -1
            For lIndex = 0 To szTriggerArr.GetLength(0) - 1
                ' Exact match against the file name as stored in the item list; the first matching
                ' row wins.
                If szTriggerArr(lIndex, 0) = .Item(lRow, "FILE") Then
                    lTriggerIndex = lIndex
                    Exit For
                ElseIf lTriggerIndex > -1 Then
                    Exit For
                End If
            Next
            ' The value is copied as text without a range check; 1–255 is enforced only when
            ' sending.
            If lTriggerIndex > -1 Then
                ' Set trigger value
                .Item(lRow, "TRIGGER") = szTriggerArr(lTriggerIndex, 1)
            Else
                ' Return no trigger value defined:
                AddTrigger = "No trigger value defined for: " & .Item(lRow, "FILE")
                Exit Function
            End If
        End With
        AddTrigger = ""

    End Function

    ''' <summary>
    ''' Shuffles in place: the array is passed by reference value, so the caller's elements change.
    ''' For 5 items, i = 0 swaps with any index from 0 to 4 and i = 3 with 3 or 4.
    ''' </summary>
    Sub RandomizeList(ByVal items() As Integer)
        ' Randomize an array using the Knuth Shuffle algorithm
        Dim i As Integer
        Dim j As Integer
        Dim tmp As Integer

        For i = LBound(items) To UBound(items) - 1
            j = CInt(Int((UBound(items) - i + 1) * Rnd())) + i
            tmp = items(i)
            items(i) = items(j)
            items(j) = tmp
        Next i
    End Sub

    ''' <summary>
    ''' Plays the RT abs data stimulus of a row on the data channel and sends the row's trigger. It
    ''' does nothing unless a data channel is set and enabled.
    ''' </summary>
    Public Sub SendRTabsToDataChannel(ByVal lRow As Integer, ByVal RTabs As Integer)
        ' -----------------------------------------------------------------------------------------------------
        '   Create data channel RT absolute file of the current row's start time
        '       Make sure that data channel is unused for stimulation
        ' -----------------------------------------------------------------------------------------------------
        Dim szMsg As String
        Dim trigger As Integer
        Dim szData As String

        If CInt(glDataChannel) > 0 And gblnUseDataChannel Then
            szData = "RTabs_Item" & TStr(lRow)

            szMsg = STIM.NewDataStimulus("RT abs item #" & TStr(lRow), szData, 128, 64)
            ' Any returned text containing "error" in any case counts as a failure.
            If InStr(LCase(szMsg), "error") > 0 Then				' Note: file must be created during audio test; function will run without audio (must be done on new systems before, maybe load audio first, stop stimulation, then test RTabs)
                GoTo SendRTabsToDataChannel_Err
            End If
            szMsg = Nothing
            frmMain.SetStatus("RT abs file created (Item " & TStr(lRow + 1) & ")")

            szMsg = OUTPUT.LoadDataStimulus(szData)
            If Len(szMsg) Then
                GoTo SendRTabsToDataChannel_Err
            End If

            OUTPUT.Send("/DAC/SetVol/*", 0)			' Set zero volume for all channels
            ' glDataChannel is 1-based and the DAC index 0-based, for example data channel 3 sets
            ' "/DAC/SetVol/2". Muting all channels first lets only the data channel play.
            OUTPUT.Send("/DAC/SetVol/" & TStr(CInt(glDataChannel - 1)), 100)		' Set volume to 100%

            trigger = Val(ItemList.Item(lRow, "TRIGGER"))
            ' The trigger is sent only for 1–255 and before the stimulation starts.
            If trigger > 0 AndAlso trigger < 256 Then
                OUTPUT.SendToTriggerbox(trigger)
            End If

            szMsg = OUTPUT.StartStimulation(False)
            If Len(szMsg) Then
                GoTo SendRTabsToDataChannel_Err
            End If
        End If
        Exit Sub

SendRTabsToDataChannel_Err:
        ' Make sure stimulation stops
        OUTPUT.Send("/Play/Stop/*")							' Make sure everything is stopped
        frmMain.SetStatus("RT abs file could not be created (Item " & TStr(lRow + 1) & "): " & szMsg)

    End Sub


    ''' <summary>
    ''' Plays one row on the chosen ear, copying the file to the work directory first if needed. lTO
    ''' and szRight are returned through ByRef; szRight equals szLeft.
    ''' </summary>
    Public Function OnStimulateSelected(ByRef lRow As Integer, ByRef lTO As Integer, ByRef szLeft As String, _
                                        ByRef szRight As String) As String
        ' ===========================================================================================
        '   This function stimulates the selected item (only one row of the ItemList)
        '       szLeft = file to play left (set from the item list)
        '       szRight = file to play right (set to szLeft)
        '       lTO = projected maximum ready wait time in ms
        ' ===========================================================================================

        Dim lSwTime As Long				' Stop watch value for WaitHPSw
        Dim szMsg As String
        Dim szData As String
        Dim trigger As Integer
        ' All channels are muted first. Any Ear value other than "0" or "1" leaves everything
        ' muted.
        OUTPUT.Send("/DAC/SetVol/*", 0)			' Set zero volume for all channels
        szLeft = ItemList.Item(lRow, "FILE")
        szData = "Data_" & szLeft

        ' ===========================================================================================
        '   Stimulate this item
        ' ===========================================================================================
        ' Load wav files

        If STIM.CheckStimulationFile(szLeft) = False Then ' CAN use full path or only file name
            ' Dir returns "" when the file does not exist in the first data directory.
            If Not Len(Dir(DataDirectory(0) & "\" & szLeft)) > 0 Then
                szMsg = "File: " & DataDirectory(0) & "\" & szLeft & " does not exist!"
                GoTo OnStimulateSelected_Err
            End If

            FileCopy(DataDirectory(0) & "\" & szLeft, STIM.WorkDir & "\" & szLeft)
            frmMain.SetStatus("Copy file " & szLeft & " to Work Dir: " & STIM.WorkDir)
        End If

        If CInt(glDataChannel) > 0 And gblnUseDataChannel Then
            ' Data stimuli are named after the wave file and created only once, then reused for
            ' every row that plays the same file.
            If (STIM.CheckStimulationFile(szData) = True) Then
                frmMain.SetStatus("Existing (Item " & TStr(lRow + 1) & " Data): " & szData)
            Else
                szMsg = STIM.NewDataStimulus(szLeft, szData, 128, 64)
                ' Any returned text containing "error" in any case counts as a failure; other text
                ' is ignored.
                If InStr(LCase(szMsg), "error") > 0 Then
                    GoTo OnStimulateSelected_Err
                Else
                    szMsg = Nothing
                    frmMain.SetStatus("Created (Item " & TStr(lRow + 1) & " Data): " & szData)
                End If
            End If
        End If

        System.Windows.Forms.Application.DoEvents()
        If gblnCancel Then
            GoTo OnStimulateSelected_Exit
        End If
        ' ===========================================================================================
        '   Set volume
        ' ===========================================================================================
        If gconstExp(2).varValue = "0" Then
            If gfreqParL Is Nothing Then
                szMsg = "Please define Amplitude for left channel in Settings / Signal tab."
                GoTo OnStimulateSelected_Err
            End If
            ' sAmp is in dB FS and the DAC volume is offset by 100, for example -20 dB FS gives
            ' 80. Only the chosen ear gets a volume; the other channel keeps the 0 set at the
            ' start of this function.
            OUTPUT.Send("/DAC/SetVol/0", gfreqParL(0).sAmp + 100)
            frmMain.SetStatus("Amp: L: " & TStr(gfreqParL(0).sAmp) & " dB FS")
        End If
        If gconstExp(2).varValue = "1" Then
            If gfreqParR Is Nothing Then
                szMsg = "Please define Amplitude for right channel in Settings / Signal tab."
                GoTo OnStimulateSelected_Err
            End If
            OUTPUT.Send("/DAC/SetVol/1", gfreqParR(0).sAmp + 100)
            frmMain.SetStatus("Amp: R: " & TStr(gfreqParR(0).sAmp) & " dB FS")
        End If

        With ItemList												' Short cut
            frmMain.SetStatus("Starting Stimulation: " & szLeft)
            .Item(lRow, "Dur") = TStr(OUTPUT.GetStimulusDuration(szLeft, 0))
            ' Wait limit for WaitForReady: stimulus duration plus 2000 ms, for example 500 ms
            ' gives 2500 ms.
            lTO = OUTPUT.GetStimulusDuration(szLeft, 0) + 2000							' Fixed time out value for stimulation

            System.Windows.Forms.Application.DoEvents()

            WaitHPSw(lSwTime, 0)															' Start and clear high precision stop watch
            szMsg = WaitHPSw(lSwTime, 35)												' Short wait to stabilize the beginning of the stimulus
            System.Windows.Forms.Application.DoEvents()
            szRight = szLeft
            szMsg = OUTPUT.LoadStimulationFile(szLeft, szRight, 0, 0)
            If Len(szMsg) Then
                GoTo OnStimulateSelected_Err
            End If
            ' ===========================================================================================
            '   Load data channel if desired
            ' ===========================================================================================
            If CInt(glDataChannel) > 0 And gblnUseDataChannel Then
                szMsg = OUTPUT.LoadDataStimulus(szData)
                If Len(szMsg) Then
                    GoTo OnStimulateSelected_Err
                End If
            End If

            If gblnCancel Then
                frmMain.SetStatus("Stimulation canceled")
                GoTo OnStimulateSelected_Exit
            End If
            ' ===========================================================================================
            ' Send trigger value out serial port
            ' ===========================================================================================
            trigger = Val(.Item(lRow, "TRIGGER"))
            ' The trigger goes out right before the stimulation start, so the EEG marker precedes
            ' the onset. Values outside 1–255 send nothing.
            If trigger > 0 AndAlso trigger < 256 Then
                OUTPUT.SendToTriggerbox(trigger)
            End If

            ' ===========================================================================================
            '   Start stimulation
            ' ===========================================================================================
            szMsg = OUTPUT.StartStimulation(False)			' (When calling this function, the stimulation must be running!)
            If Len(szMsg) Then
                GoTo OnStimulateSelected_Err
            End If

            frmMain.SetStatus("Stimulation in process - Please wait...")

            szMsg = OUTPUT.WaitForReady(lTO, 0)		' Wait for stimulation to end
            If Len(szMsg) Then
                GoTo OnStimulateSelected_Err
            End If
        End With

        ' ===================================================================================
        '   All done
        ' ===================================================================================
OnStimulateSelected_Exit:
        ' Cancel also ends here and returns an empty string, the same as success.
        OUTPUT.Send("/Play/Stop/*")							' Stop command in case list was not stopped correctly
        OnStimulateSelected = ""
        Exit Function

OnStimulateSelected_Err:

        OUTPUT.Send("/Play/Stop/*")							' Stop command in case list was not stopped correctly
        frmMain.SetStatus("Stimulate Selected Item: " & szMsg)
        OnStimulateSelected = "Stimulate Selected Item: " & szMsg
    End Function


    ''' <summary>
    ''' Runs the whole experiment from lRow to the last row. It waits for the start key, then plays
    ''' each item, collects responses and sends serial triggers.
    ''' </summary>
    Public Function OnStartExperiment(ByRef lRow As Integer) As String
        Dim szMsg As String
        Dim lRes As Int32
        Dim lTO As Integer
        Dim szFile As String
        Dim szRes As String = ""
        Dim iLastResult As Integer = -1
        Dim iRemainingItems As Integer
        Dim lITI As Integer = 2000
        Dim lRT As Long = 0
        Dim szLastFileName As String = ""
        Dim bAudioTarget As Boolean
        Dim swStim As New Stopwatch
        Dim swExp As New Stopwatch
        Dim dWaitUntil As DateTime = Nothing
        Dim stimuli As Integer

        'Set COM port to COM x (trigger box)
        Dim currentComPortTrig As String = "COM" & Proc.TStr(INIOptions.glCOMTrigger)
        Dim comport As System.IO.Ports.SerialPort
        ' 9600 baud, no parity, 8 data bits, one stop bit. The port number comes from the options,
        ' for example 3 gives "COM3". The port is closed at both exit labels.
        comport = My.Computer.Ports.OpenSerialPort(currentComPortTrig, 9600, Parity.None, 8, StopBits.One)
        ' 0 is the resting value on the trigger line: every trigger value sent below is followed
        ' by a 0 byte.
        comport.Write(vbNullChar)

        ' One-byte buffer reused for every trigger write.
        Dim data As Byte() = New Byte(0) {}

        frmMain.SetStatus("Copy stimulation files to work directory...")

        OnCreateAllStimuli()
        If Not mblnStimuliReady And Not gblnCancel Then
            szMsg = "Stimulation files could not be copied to the work directory."
            GoTo OnStartExperiment_Err
        End If

        ' ===========================================================================================
        '   Start experiment
        ' ===========================================================================================
        With ItemList											' Short cut
            myItemIndex = lRow

            frmExp.lblProgressText.Visible = False							' Must be set invisible after a call to ShowStimScreen
            frmExp.Mode5TrackBar.Visible = False
            frmExp.SetRequestText(gszExpRequestText(glExpType), Color.Black)
            frmExp.ShowBlankScreen(gblnExpOnTop)							' Change to this routine to show starting screen
            frmExp.DisableResponse()										' Disable as soon as possible
            frmExp.ShowStartScreen()

            frmExp.SetProgress(0, "")										' Reset progress bar
            frmMain.SetProgressbar(0)										' Reset experiment progress bar

            ' Send trigger value
            stimuli = CInt(Val(gconstExp(9).varValue))

            ' 0 disables the start trigger. The 1–255 guard also keeps Convert.ToByte within its
            ' range, since it throws above 255.
            If stimuli > 0 AndAlso stimuli < 256 Then

                Dim swatch As New Stopwatch()
                swatch.Start()
                data(0) = Convert.ToByte(stimuli)
                comport.Write(data, 0, 1)
                frmMain.SetStatus("Opened COM port (Trigger Box) after " & TStr(Val(swatch.Elapsed.TotalMilliseconds)) & "ms")

                data(0) = Convert.ToByte(0)
                comport.Write(data, 0, 1)

            End If

            .SetOptimalColWidth()
            ' ===========================================================================================
            '   Start experiment
            ' ===========================================================================================
            frmMain.SetStatus("Waiting for subject...")

            frmExp.EnableResponse(False)										' Enable only in experiment
            lRes = -1														' Check correct CMD output
            ' Waits for Next or Abort or a cancel. Abort ends the experiment without an error message.
            Do While lRes <> frmExp.RESP_NEXT And lRes <> frmExp.RESP_ABORT And Not gblnCancel
                frmExp.GetResponse(lRes, DateTime.MinValue)					' Wait for space bar
                System.Windows.Forms.Application.DoEvents()
            Loop
            frmExp.DisableResponse()										' Disable as soon as possible

            If gblnCancel OrElse lRes = frmExp.RESP_ABORT Then
                GoTo OnStartExperiment_Exit
            End If
            frmMain.SetStatus("Experiment started... (avoiding latency-threating status updates from now)")

            SetVisuals()
            frmExp.ShowStimScreen(256, 0)
            SetVisuals()
            ' ===========================================================================================
            '   Stimulate all items until the end
            ' ===========================================================================================
            If gconstExp(2).varValue = "0" Then
                If gfreqParL Is Nothing Then
                    szMsg = "Please define Amplitude for left channel in Settings / Signal tab."
                    GoTo OnStartExperiment_Err
                End If
                OUTPUT.Send("/DAC/SetVol/0", gfreqParL(0).sAmp + 100)
                OUTPUT.Send("/DAC/SetVol/1", 0)
                frmMain.SetOutputStatus(0, 1)
            ElseIf gconstExp(2).varValue = "1" Then
                If gfreqParR Is Nothing Then
                    szMsg = "Please define Amplitude for right channel in Settings / Signal tab."
                    GoTo OnStartExperiment_Err
                End If
                OUTPUT.Send("/DAC/SetVol/1", gfreqParR(0).sAmp + 100)
                OUTPUT.Send("/DAC/SetVol/0", 0)
                frmMain.SetOutputStatus(1, 1)
            End If

            Do
                bAudioTarget = False

                ' Cleared first so a rerun from a row overwrites the old results of that row.
                .Item(myItemIndex, "RESPONSE") = ""
                .Item(myItemIndex, "RT") = ""							' Clean up previous results
                .Item(myItemIndex, "RT abs") = ""						' Clean up previous results

                szFile = .Item(myItemIndex, "FILE")

                If gblnCancel Then GoTo OnStartExperiment_Exit


                .Item(myItemIndex, "Dur") = TStr(OUTPUT.GetStimulusDuration(szFile, 0))
                lTO = Val(.Item(myItemIndex, "Dur")) + lITI		' Projected end time for max wait

                szMsg = OUTPUT.LoadStimulationFile(szFile, szFile, 0, 0)				' Load full-path stimulus file
                If Len(szMsg) Then
                    GoTo OnStartExperiment_Err
                End If

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo OnStartExperiment_Exit
                End If

                frmExp.ShowStimScreen(-1, 0)									' Show stimulus info screen
                dWaitUntil = Nothing
                lRes = -1												' Check correct CMD output
                ' ===========================================================================================
                '   Send trigger of the current item to the trigger box across serial port
                ' ===========================================================================================
                stimuli = CInt(Val(.Item(myItemIndex, "TRIGGER")))
                ' Item triggers outside 1–255, including an empty Trigger cell, are not sent.
                If stimuli > 0 AndAlso stimuli < 256 Then

                    data(0) = Convert.ToByte(stimuli)
                    comport.Write(data, 0, 1)
                    frmMain.SetStatus("Item " & TStr(myItemIndex) & " - send to Trigger box: " & TStr(stimuli))
                    data(0) = Convert.ToByte(0)
                    comport.Write(data, 0, 1)
                End If

                bAudioTarget = False

                frmExp.EnableResponse(False)									' Enable only in experiment
                ' ===========================================================================================
                '   Start stimulation
                ' ===========================================================================================
                System.Windows.Forms.Application.DoEvents()

                ' swStim starts at the first played item and is never reset. RT abs is the time
                ' since that first onset, and it also gives the experiment duration reported at
                ' the end.
                If Not swStim.IsRunning Then
                    swStim.Start()								' Start the experiment time after the first stimulus onset
                End If
                ' swExp restarts for every item just before StartStimulation, so RT is measured
                ' from the onset of the current item. A response during the break gets an RT
                ' longer than the stimulus.
                swExp.Reset()
                swExp.Start()

                ' Start audio
                szMsg = OUTPUT.StartStimulation(False)
                If Len(szMsg) Then
                    GoTo OnStartExperiment_Err
                End If

                ' ===========================================================================================
                '   Get time and responses until stimulation end
                ' ===========================================================================================
                Do
                    ' Once a response (lRes = 0) is stored, polling stops for the rest of the
                    ' playback. Only the first response per item is recorded.
                    If lRes <> 0 Then
                        Do
                            System.Windows.Forms.Application.DoEvents()
                            frmExp.GetResponse(lRes, dWaitUntil)
                        Loop While lRes <> frmExp.RESP_NEXT And lRes <> 0 And lRes <> frmExp.RESP_ABORT And Not gblnCancel And Not AllStoppedPlaying(glOutputPlay)
                        If lRes = 0 Then
                            .Item(myItemIndex, "RT") = TStr(swExp.Elapsed.TotalMilliseconds)
                            .AppendToItem(myItemIndex, "RESPONSE", False, " ") = "1"			' Must be set at end
                            .Item(myItemIndex, "RT abs") = TStr(swStim.Elapsed.TotalMilliseconds)				' Must be set at end
                            bAudioTarget = True																	' Audio target has been answered
                        End If
                    End If
                    If gblnCancel Or lRes = frmExp.RESP_ABORT Then
                        frmMain.SetStatus("Stimulation canceled")
                        GoTo OnStartExperiment_Exit
                    End If
                Loop While Not AllStoppedPlaying(glOutputPlay)
                If bAudioTarget Then

                    ' 255 marks an answered item on the EEG trigger. The item trigger check lets
                    ' 255 through as well, so an item trigger of 255 looks the same. The 0 written
                    ' when the item is finalised resets the line.
                    data(0) = Convert.ToByte(255)
                    comport.Write(data, 0, 1)
                    frmMain.SetStatus("Item " & TStr(myItemIndex) & " - send to Trigger box: " & TStr(255))

                End If
                If glInterStimBreak > 0 Then
                    Dim swITI = New Stopwatch()
                    swITI.Start()								' Measure local time
                    Dim lBreakResponse As Integer = 0
                    gblnCancel = False
                    Dim d As Long = swITI.ElapsedMilliseconds + glInterStimBreak

                    Do
                        ' A response not given during playback is still accepted once during the
                        ' break. It is recorded and marked with 255 in the same way.
                        If Not bAudioTarget Then
                            'Still audio target to check
                            frmExp.GetResponse(lRes, dWaitUntil)
                            lBreakResponse = lRes

                            Select Case lRes
                                Case 0
                                    .Item(myItemIndex, "RT") = TStr(swExp.Elapsed.TotalMilliseconds)
                                    .AppendToItem(myItemIndex, "RESPONSE", False, " ") = "1"			' Must be set at end
                                    .Item(myItemIndex, "RT abs") = TStr(swStim.Elapsed.TotalMilliseconds)				' Must be set at end
                                    System.Windows.Forms.Application.DoEvents()
                                    data(0) = Convert.ToByte(255)
                                    comport.Write(data, 0, 1)
                                    frmMain.SetStatus("Item " & TStr(myItemIndex) & " - send to Trigger box: " & TStr(255))
                                    System.Windows.Forms.Application.DoEvents()
                                    bAudioTarget = True															' Audio target has been answered
                            End Select
                        Else
                            frmExp.GetResponse(lBreakResponse, dWaitUntil)
                        End If
                        If (swITI.ElapsedMilliseconds Mod 10 = 0) Then
                            System.Windows.Forms.Application.DoEvents()
                        End If

                        ' =========================================================================================
                        '   Check end condition
                        ' =========================================================================================
                        If lBreakResponse = frmExp.RESP_ABORT Then
                            gblnCancel = True
                        End If
                    Loop While Not (swITI.ElapsedMilliseconds >= d Or gblnCancel)
                End If

                ' ===========================================================================================
                '   Finalise item
                ' ===========================================================================================

                frmExp.DisableResponse()									' Disable as soon as possible
                ' A 0 byte after every item returns the trigger line to its resting value,
                ' clearing any 255.
                data(0) = Convert.ToByte(0)
                comport.Write(data, 0, 1)

                lRes = -1												' Check correct CMD output
                bAudioTarget = False										' Re-enable responses

                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo OnStartExperiment_Exit
                End If

                .ItemStatus(myItemIndex, "") = clsItemList.Status.FinishedOK

                ' =================================================================================
                '   Go to next item
                ' =================================================================================
                iRemainingItems = .ItemCount - 1 - myItemIndex
                If iRemainingItems > 0 Then
                    myItemIndex += 1
                End If
            Loop While iRemainingItems
            frmMain.SetStatus(String.Format("Experiment duration: " & TStr(Val(swStim.Elapsed.TotalSeconds)) & _
                        "s (" & TStr(Val(swStim.Elapsed.TotalMilliseconds))) & "ms)")
            .SetOptimalColWidth()

            frmMain.SetStatus("Experiment finished.")
        End With						' ItemList
OnStartExperiment_Exit:
        comport.Close()
        frmMain.SetStatus("Closed COM port")
        OnStartExperiment = ""
        Exit Function

OnStartExperiment_Err:
        comport.Close()
        frmMain.SetStatus("Closed COM port")
        OnStartExperiment = "Experiment Error: " & szMsg
    End Function

    Friend Property myItemIndex() As Int32
        Get
            Return mlMyRow
        End Get
        Set(ByVal value As Int32)
            ' --------------------------------------------------------------------------------------
            '   Set ItemList.ItemIndex and visual marker (no Changed event)
            ' --------------------------------------------------------------------------------------
            mlMyRow = value
            ' value must be an existing row index, since Rows(value) is read directly.
            With ItemList.mdgvList										' Don't call Select event
                .CurrentCell = .Rows(value).Cells(0)
                .Rows(value).Selected = True
            End With
        End Set
    End Property

    Public Sub OnSnapshot()
        ' -----------------------------------------------------------------------------------------------------
        '   (Snapshot must be set in options, temp must be the same folder as set in newStim() call)
        ' -----------------------------------------------------------------------------------------------------
    End Sub

    Public Sub OnConnect()
        gblnConnectLeft = True					' TEST
        gblnConnectRight = True					' TEST
    End Sub

    Public Sub OnDisconnect()
        If gblnSettingsForm Then
            frmSettings.UpdateConstants()
        End If
    End Sub

    ''' <summary>
    ''' A MIDI message must carry exactly three arguments; index 0 is not read.
    ''' </summary>
    Public Sub OnOutputResponse(ByRef szCmd As String, ByRef varArgs() As Object)
        ' --------------------------------------------------------------------------------------------------------
        ' Output control responses processing
        ' --------------------------------------------------------------------------------------------------------
        ' * szCmd = Output response command (e.g. "MIDI")
        ' * varArgs = Array of arguments following the first command.
        ' --------------------------------------------------------------------------------------------------------
        Dim szCmd0 As String = Nothing
        Dim lStatus As Integer, lData1 As Integer

        OSC.SeparateCommand(szCmd, szCmd0)		' Separate first param from command, e.g. "MIDI"

        Select Case szCmd0
            Case "MIDI"
                ' ===========================================================================================
                '   MIDI
                '       varArgs(1) = STATUS
                '       varArgs(2) = DATA 1
                ' ===========================================================================================
                If varArgs.Length <> 3 Then
                    MsgBox("MIDI In: 3 parameters expected.")
                Else
                    lStatus = CInt(varArgs(1))
                    lData1 = CInt(varArgs(2))
                End If
        End Select
    End Sub


    ''' <summary>
    ''' Copies only files not yet in the work directory. Errors and cancel are shown in a message
    ''' box, not returned; the experiment start checks whether all files were copied.
    ''' </summary>
    Public Sub OnCreateAllStimuli()
        ' ===========================================================================================
        '   Copy all stimulus files of the item list to the work directory
        ' ---------------------------------------------------------------------------------------------------
        Dim lIndex As Integer
        Dim szMsg As String
        Dim szData As String = ""
        Dim szFileLeft As String
        ' ===========================================================================================
        '   Go through all stimuli
        ' ===========================================================================================
        With ItemList													' Short cut
            ' ===========================================================================================
            '   Initialise progress bar for experiment progress
            ' ===========================================================================================
            frmMain.SetProgressbar(0)

            mblnStimuliReady = False
            For lIndex = 0 To .ItemCount - 1
                ' Moves the list selection along with the copy progress.
                .ItemIndex = lIndex
                szFileLeft = .Item(lIndex, "FILE")
                ' ===========================================================================================
                '   Load wav files
                ' ===========================================================================================
                If STIM.CheckStimulationFile(szFileLeft) = False Then ' CAN use full path or only file name
                    If Not Len(Dir(DataDirectory(0) & "\" & szFileLeft)) > 0 Then
                        szMsg = "File: " & DataDirectory(0) & "\" & szFileLeft & " does not exist!"
                        GoTo OnCreateAllStimuli_Err
                    End If

                    FileCopy(DataDirectory(0) & "\" & szFileLeft, STIM.WorkDir & "\" & szFileLeft)
                    frmMain.SetStatus("Copy file " & szFileLeft & " to Work Dir: " & STIM.WorkDir)
                End If

                System.Windows.Forms.Application.DoEvents()
                If gblnCancel Then
                    szMsg = "Creating canceled"
                    GoTo OnCreateAllStimuli_Err
                End If
                frmMain.SetProgressbar(CSng((lIndex + 1) / .ItemCount * 100))
            Next lIndex
            frmMain.SetStatus("All stimulus files copied to work directory.")
            mblnStimuliReady = True
        End With						' ItemList
OnCreateAllStimuli_Exit:
        Exit Sub

OnCreateAllStimuli_Err:
        MsgBox(szMsg, MsgBoxStyle.Critical, "Create All Stimuli")
        GoTo OnCreateAllStimuli_Exit

    End Sub

    ''' <summary>
    ''' Plays every row in order with glInterStimBreak between items, stopping on the first error or
    ''' on cancel.
    ''' </summary>
    Public Sub OnStimulateAll()
        Dim lSwTime As Long				' Stop watch value for WaitHPSw
        Dim lRow As Integer
        Dim lTO As Integer
        Dim szMsg As String
        Dim szLeft As String = Nothing
        Dim szRight As String = Nothing

        ' ===========================================================================================
        '   Go through all stimuli
        ' ===========================================================================================

        WaitHPSw(lSwTime, 0)								' Start HP stop watch and clear values
        With ItemList													' Short cut

            ' ===========================================================================================
            '   Initialise progress bar for experiment progress
            ' ===========================================================================================
            frmMain.SetProgressbar(0)

            For lRow = 0 To .ItemCount - 1									' Do NOT!!! use For Each bItem, because the selected item must have its own number
                ' The stop watch is cleared after each item has finished, so the break counts from
                ' the end of the previous playback. The first item starts without waiting.
                If lRow <> 0 AndAlso WaitHPSw(lSwTime, glInterStimBreak) Then	' Wait until previous stimulation + pause is finished
                    GoTo OnStimulateAll_Exit
                ElseIf gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo OnStimulateAll_Exit		' Abort stimulation on cancel
                End If

                .ItemIndex = lRow

                szMsg = OnStimulateSelected(lRow, lTO, szLeft, szRight)
                If Len(szMsg) > 0 Then
                    GoTo OnStimulateAll_Err
                End If
                WaitHPSw(lSwTime, 0)										' Start HP stop watch and clear values
                ' ===========================================================================================
                '   Update progress bar for experiment progress
                ' ===========================================================================================
                frmMain.SetProgressbar(CSng((lRow + 1) / .ItemCount * 100))

                System.Windows.Forms.Application.DoEvents()
                If gblnCancel Then
                    frmMain.SetStatus("Stimulation canceled")
                    GoTo OnStimulateAll_Exit
                End If
            Next lRow

            ' ===========================================================================================
            '   All done
            ' ===========================================================================================
        End With						' ItemList
        frmMain.SetStatus("All items stimulated.")

OnStimulateAll_Exit:
        Exit Sub

OnStimulateAll_Err:
        MsgBox(szMsg, MsgBoxStyle.Critical, "Stimulate All")

    End Sub

End Module
