''' <summary>
''' The experiment's settings: what Events.OnLoad defines and frmSettings edits. The item list file
''' keeps them together with the items.
''' </summary>
Module INISettings

    ''' <summary>A constant of the experiment (one value).</summary>
    Public Structure EXPCONSTANT
        Dim szName As String
        Dim szUnit As String
        Dim szDescription As String
        Dim Flags As VariableFlags
        Dim dMin As Double
        Dim dMax As Double
        Dim varValue As String
        Dim varDefault As String
    End Structure

    ''' <summary>A variable of the experiment: a list of values, entered separated by ";".</summary>
    Public Structure EXPVARIABLE
        Dim szName As String
        Dim szUnit As String
        Dim szDescription As String
        Dim Flags As VariableFlags
        Dim dMin As Double
        Dim dMax As Double
        Dim varValue() As String
        Dim szDefault As String
    End Structure

    ''' <summary>A signal channel of one ear (Settings, tab Signal).</summary>
    Public Structure FREQPAR
        Dim sAmp As Double
        Dim sSPLOffset As Double
        Dim sPhDur As Double
        Dim sCenterFreq As Double
        Dim sTHR As Double
        Dim sMCL As Double
        Dim sBandwidth As Double
    End Structure

    Public gconstExp() As EXPCONSTANT
    Public gvarExp() As EXPVARIABLE
    Public gfreqParL() As FREQPAR
    Public gfreqParR() As FREQPAR

    Public glExpType As Integer
    Public gStimOutput As STIM.GENMODE = STIM.GENMODE.genAcoustical
    Public gszExpID As String = ""
    Public glExpHUIID As Integer
    Public glExpFlags As Integer
    Public gszExpTypeNames(ExpTypeNumber - 1) As String
    Public gszExpRequestText(ExpTypeNumber - 1) As String
    Public gszExpResponseNames(ExpTypeNumber - 1) As String
    Public glExpAFC(ExpTypeNumber - 1) As Integer
    Public glExpIFC(ExpTypeNumber - 1) As Integer
    Public glExpMode(ExpTypeNumber - 1) As Integer

    Public glSamplingRate As Integer = 48000
    Public glPlayerChannels As Integer = PLAYER_MAXCHANNELS
    Public glPlayerHPLeft As Integer = 1
    Public glPlayerHPRight As Integer = 2

    ''' <summary>Breaks and visual cues of the procedure, in ms; a break every glBreakInterval items.</summary>
    Public glPreStimBreak As Integer = 500
    Public glInterStimBreak As Integer = 500
    Public glPreStimVisu As Integer
    Public glPostStimVisu As Integer
    Public glBreakInterval As Integer = 20
    Public glBreakFlags As Integer

    ''' <summary>Position and size of the experiment window.</summary>
    Public grectExp As RECT = New RECT With {.Left = 50, .Top = 50, .Width = 800, .Height = 600}

    ''' <summary>Tracker: offsets applied to sensor 0 (head) and 1 (hand), and the range of the
    ''' reference position (lStatus bit 8: azimuth limit on, bit 16: elevation limit on).</summary>
    Public gtsTrackerOffset(1) As Tracker.TrackerSensor
    Public gtsTrackerMin() As Tracker.TrackerSensor = {New Tracker.TrackerSensor With {.lStatus = 24, .sngA = -10, .sngE = -10}, New Tracker.TrackerSensor With {.lStatus = 24, .sngA = -10, .sngE = -10}}
    Public gtsTrackerMax() As Tracker.TrackerSensor = {New Tracker.TrackerSensor With {.lStatus = 24, .sngA = 10, .sngE = 10}, New Tracker.TrackerSensor With {.lStatus = 24, .sngA = 10, .sngE = 10}}

    ''' <summary>Defines the default signal channel of an ear (0: left, 1: right).</summary>
    Public Sub SignalDefault(ByVal lEar As Integer, ByVal sAmp As Double, ByVal sSPLOffset As Double, ByVal sPhDur As Double,
                             ByVal sCenterFreq As Double, ByVal sTHR As Double, ByVal sMCL As Double, ByVal sBandwidth As Double)
        Dim fp As FREQPAR = New FREQPAR With {.sAmp = sAmp, .sSPLOffset = sSPLOffset, .sPhDur = sPhDur,
            .sCenterFreq = sCenterFreq, .sTHR = sTHR, .sMCL = sMCL, .sBandwidth = sBandwidth}
        If lEar = 0 Then
            gfreqParL = {fp}
        Else
            gfreqParR = {fp}
        End If
    End Sub

    ''' <summary>Sets every constant and variable to its default.</summary>
    Public Sub SetDefaults()
        Dim lChan As Integer
        For lChan = 0 To GetUbound(gconstExp)
            gconstExp(lChan).varValue = gconstExp(lChan).varDefault
        Next
        For lChan = 0 To GetUbound(gvarExp)
            gvarExp(lChan).varValue = SplitList(gvarExp(lChan).szDefault)
        Next
    End Sub

    ''' <summary>A ";" list as an array; an empty list gives Nothing (not specified).</summary>
    Public Function SplitList(ByVal szList As String) As String()
        If Trim(szList) = "" Then Return Nothing
        Return Split(szList, ";").Select(Function(s) Trim(s)).ToArray()
    End Function

    Private Const ITEMLIST_HEADER As String = "[ExpSuite Item List]"

    ''' <summary>Writes the settings and the item list into a file. Returns "" or an error text.</summary>
    Public Function WriteItemListFile(ByVal szFile As String) As String
        Dim lChan As Integer
        Try
            Using sw As New IO.StreamWriter(szFile, False, New Text.UTF8Encoding(False))
                sw.WriteLine(ITEMLIST_HEADER)
                sw.WriteLine("ExpType=" & TStr(glExpType))
                sw.WriteLine("StimOutput=" & TStr(gStimOutput))
                sw.WriteLine("DataDirectory=" & DataDirectory.Path(0))
                sw.WriteLine("[Constants]")
                For lChan = 0 To GetUbound(gconstExp)
                    sw.WriteLine(TStr(lChan) & vbTab & gconstExp(lChan).szName & vbTab & gconstExp(lChan).varValue)
                Next
                sw.WriteLine("[Variables]")
                For lChan = 0 To GetUbound(gvarExp)
                    sw.WriteLine(TStr(lChan) & vbTab & gvarExp(lChan).szName & vbTab & JoinList(gvarExp(lChan).varValue))
                Next
                sw.WriteLine("[Signal]")
                For lChan = 0 To GetUbound(gfreqParL)
                    sw.WriteLine("L" & vbTab & FreqParText(gfreqParL(lChan)))
                Next
                For lChan = 0 To GetUbound(gfreqParR)
                    sw.WriteLine("R" & vbTab & FreqParText(gfreqParR(lChan)))
                Next
                sw.WriteLine("[Items]")
                ItemList.Save(sw)
            End Using
        Catch ex As Exception
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>Reads a file written by WriteItemListFile. Nothing changes unless the whole file
    ''' reads. Returns "" or an error text.</summary>
    Public Function ReadItemListFile(ByVal szFile As String) As String
        Dim szLines() As String, lLine As Integer, szSection As String = ""
        Dim szCols() As String
        Dim constExp() As EXPCONSTANT = CType(gconstExp.Clone(), EXPCONSTANT())
        Dim varExp() As EXPVARIABLE = CType(gvarExp.Clone(), EXPVARIABLE())
        Dim freqL As New List(Of FREQPAR), freqR As New List(Of FREQPAR)
        Dim lExpType As Integer = glExpType, lStimOutput As Integer = gStimOutput
        Dim szDataDir As String = DataDirectory.Path(0)
        Dim lstItems As New List(Of String)
        Try
            szLines = IO.File.ReadAllLines(szFile)
        Catch ex As Exception
            Return ex.Message
        End Try
        If szLines.Length = 0 OrElse szLines(0) <> ITEMLIST_HEADER Then Return "'" & szFile & "' is not an item list file."
        For lLine = 1 To szLines.Length - 1
            If szLines(lLine).StartsWith("[") Then
                szSection = szLines(lLine)
                Continue For
            End If
            szCols = Split(szLines(lLine), vbTab)
            Select Case szSection
                Case ""
                    szCols = Split(szLines(lLine), "=", 2)
                    If szCols.Length < 2 Then Return "Line " & TStr(lLine + 1) & ": 'name=value' expected."
                    Select Case szCols(0)
                        Case "ExpType" : lExpType = CInt(Val(szCols(1)))
                        Case "StimOutput" : lStimOutput = CInt(Val(szCols(1)))
                        Case "DataDirectory" : szDataDir = szCols(1)
                    End Select
                Case "[Constants]", "[Variables]"
                    If szCols.Length < 3 OrElse Not IsNumeric(szCols(0)) Then Return "Line " & TStr(lLine + 1) & ": 'index, name, value' expected."
                    If szSection = "[Constants]" AndAlso CInt(szCols(0)) <= UBound(constExp) Then constExp(CInt(szCols(0))).varValue = szCols(2)
                    If szSection = "[Variables]" AndAlso CInt(szCols(0)) <= UBound(varExp) Then varExp(CInt(szCols(0))).varValue = SplitList(szCols(2))
                Case "[Signal]"
                    If szCols.Length < 8 Then Return "Line " & TStr(lLine + 1) & ": signal channel expected."
                    Dim fp As New FREQPAR With {.sAmp = Val(szCols(1)), .sSPLOffset = Val(szCols(2)), .sPhDur = Val(szCols(3)),
                        .sCenterFreq = Val(szCols(4)), .sTHR = Val(szCols(5)), .sMCL = Val(szCols(6)), .sBandwidth = Val(szCols(7))}
                    If szCols(0) = "L" Then freqL.Add(fp) Else freqR.Add(fp)
                Case "[Items]"
                    lstItems.Add(szLines(lLine))
            End Select
        Next
        Dim szError As String = ItemList.Load(lstItems)
        If Len(szError) Then Return szError
        glExpType = lExpType
        gStimOutput = CType(lStimOutput, STIM.GENMODE)
        DataDirectory.Path(0) = szDataDir
        gconstExp = constExp
        gvarExp = varExp
        gfreqParL = If(freqL.Count > 0, freqL.ToArray(), Nothing)
        gfreqParR = If(freqR.Count > 0, freqR.ToArray(), Nothing)
        Return ""
    End Function

    Public Function JoinList(ByVal szValues() As String) As String
        If szValues Is Nothing Then Return ""
        Return Join(szValues, ";")
    End Function

    Private Function FreqParText(ByVal fp As FREQPAR) As String
        Return TStr(fp.sAmp) & vbTab & TStr(fp.sSPLOffset) & vbTab & TStr(fp.sPhDur) & vbTab & TStr(fp.sCenterFreq) &
            vbTab & TStr(fp.sTHR) & vbTab & TStr(fp.sMCL) & vbTab & TStr(fp.sBandwidth)
    End Function

End Module

''' <summary>Options of this workplace, not of the experiment.</summary>
Module INIOptions
    ''' <summary>0: the hand's direction comes from the virtual environment; 2: from tracker sensor 1.</summary>
    Public glTrackerMode As Integer
    ''' <summary>Folder of the item list file last opened or saved.</summary>
    Public gszCurrentDir As String = ""
    ''' <summary>Keeps the experiment window on top of the others.</summary>
    Public gblnExpOnTop As Boolean
End Module
