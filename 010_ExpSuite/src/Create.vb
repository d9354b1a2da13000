' Builds the reference and target stimulus files for one row of the item list. CreateStimSequence
' reads BPM, stimulus ratio and jitter from FWintern.ItemList and names each file with
' CreateStimFileName. It calls CreateStimulus only when CheckStimulationFile rejects that name.
' CreateStimulus fills the shared left and right stimulus settings, then runs NewStimulus,
' MatlabStimulus and AssembleStimulus in that order. Errors travel back as text, and an empty
' string means success.
Option Strict Off
Option Explicit On
Friend Module Create
    '======================================================================
    'Purpose  : This function calls stimulus generation procedures
    Public Function CreateStimSequence(ByVal lRow As Integer,
                                       ByRef szReference As String, ByRef szTarget As String) As String
        ' szReference and szTarget are outputs holding the generated file names; the return value
        ' is the error text.
        Dim lJitter As Double
        Dim lBPM As Integer
        Dim szErrorString As String
        Dim szJitters() As String
        Dim szPar() As String
        Dim lStimRatio As Double

        Dim colRnd As Random

        szErrorString = ""

        Randomize()
        colRnd = New Random

        With FWintern.ItemList
            ' Fields are checked only when glExpType is 0; for other types lJitter keeps its
            ' default of 0.
            If glExpType = 0 Then
                If .Item(lRow, "BPM Jittered") = "" Then
                    szErrorString = szErrorString & "No BPM specified." & vbNewLine
                End If

                If .Item(lRow, "Stimulus ratio") = "" Then
                    szErrorString = szErrorString & "No Stimulus ratio specified." & vbNewLine
                End If

                If .Item(lRow, "Jitter start") = "" Then
                    szErrorString = szErrorString & "No start value for jitter specified." & vbNewLine
                End If

                ' All missing fields are collected, one per line, before returning, so the user
                ' sees every problem at once.
                If Len(szErrorString) > 0 Then Return szErrorString

                'select last jitter value calculated throughout runs
                szJitters = Split(.Item(.ItemIndex, "Jitters"), " ")
                ' Jitters is read from row .ItemIndex, not lRow, and its last space-separated
                ' token wins, e.g. "0.1 0.25 0.3" gives 0.3; an empty field falls back to Jitter
                ' start of lRow.
                If .Item(.ItemIndex, "Jitters") = "" Then
                    lJitter = Val(.Item(lRow, "Jitter start"))
                Else
                    If szJitters.Length <= 1 Then
                        lJitter = Val(szJitters(0))
                    Else
                        lJitter = Val(szJitters(szJitters.Length - 1))
                    End If
                End If
            End If
            lStimRatio = Val(.Item(lRow, "Stimulus ratio"))

            ' Same last-token rule for BPM, e.g. "120 126" gives 126; CInt raises an exception on
            ' empty or non-numeric text.
            szPar = Split(.Item(.ItemIndex, "BPM Jittered"), " ")
            If szPar.Length <= 1 Then
                lBPM = CInt(szPar(0))
            Else
                lBPM = CInt(szPar(szPar.Length - 1))
            End If
        End With

        szReference = CreateStimFileName(gFrequency, lBPM, gStimDur, lStimRatio, lJitter, "Reference")
        ' Generation is tried up to three times while the file check fails; szErrorString keeps
        ' only the result of the last attempt made.
        If Not CheckStimulationFile(szReference) Then szErrorString = CreateStimulus(szReference, lBPM, lStimRatio, lJitter, 0)
        If Not CheckStimulationFile(szReference) Then szErrorString = CreateStimulus(szReference, lBPM, lStimRatio, lJitter, 0)
        If Not CheckStimulationFile(szReference) Then szErrorString = CreateStimulus(szReference, lBPM, lStimRatio, lJitter, 0)
        ' A non-zero length counts as True, so a reference error stops the run before any target
        ' is built.
        If Len(szErrorString) Then Return szErrorString

        szTarget = CreateStimFileName(gFrequency, lBPM, gStimDur, lStimRatio, lJitter, "Target")
        ' The target uses case 1 where the reference used case 0, so the names and generated
        ' content differ only by case.
        If Not CheckStimulationFile(szTarget) Then szErrorString = CreateStimulus(szTarget, lBPM, lStimRatio, lJitter, 1)
        If Not CheckStimulationFile(szTarget) Then szErrorString = CreateStimulus(szTarget, lBPM, lStimRatio, lJitter, 1)
        If Not CheckStimulationFile(szTarget) Then szErrorString = CreateStimulus(szTarget, lBPM, lStimRatio, lJitter, 1)
        Return szErrorString
    End Function
    Public Function CreateStimFileName(ByVal gFrequency As Double,
                                       ByVal lBPM As Integer, ByVal gStimDur As Double,
                                       ByVal lStimRatio As Double, ByVal lJitter As Double,
                                       ByVal lStimCase As String) As String

        ' Example: BPM 120, StimDur 2, ratio 1.5, jitter 0, case Target give a name ending
        ' "_BPM120_StimDur2_StimRatio1.5_Jitter0_CaseTarget".
        CreateStimFileName = "_Frequency" & Proc.TStr(Val(Math.Round(gFrequency))) & "_BPM" & CStr(lBPM) & "_StimDur" & CStr(gStimDur) & "_StimRatio" & CStr(lStimRatio) & "_Jitter" & CStr(lJitter) & "_Case" & lStimCase
    End Function
    Public Function CreateStimulus(ByRef szStimName As String, ByVal lBPM As Integer,
                                   ByVal lStimRatio As Double, ByVal lJitter As Double,
                                   ByVal lStimCase As Integer) As String

        ' Both channels get the same file name and amplitude, but only gstLeft is passed to
        ' NewStimulus.
        FWintern.gstLeft.szStimFile = szStimName
        FWintern.gstLeft.freqPar = gfreqParL
        FWintern.gstLeft.freqPar(0).sAmp = gAmp
        FWintern.gstRight.szStimFile = szStimName
        FWintern.gstRight.freqPar = gfreqParR
        FWintern.gstRight.freqPar(0).sAmp = gAmp

        CreateStimulus = NewStimulus(FWintern.gstLeft)

        frmMain.SetStatus("Monaural stimulus: " & szStimName)

        ' A NewStimulus error returns before the output status changes; every later failure resets
        ' the status and calls CloseStimulus first.
        If Len(CreateStimulus) Then Exit Function
        frmMain.SetOutputStatus(0, 1)
        CreateStimulus = MatlabStimulus("PolyRhy_stim", gFrequency, lBPM, gStimDur, lStimRatio, lJitter, lStimCase)
        If Len(CreateStimulus) Then frmMain.SetOutputStatus(0, 0) : Call CloseStimulus() : Exit Function
        CreateStimulus = AssembleStimulus(FWintern.gblnShowStimulus)
        If Len(CreateStimulus) Then frmMain.SetOutputStatus(0, 0) : Call CloseStimulus() : Exit Function
        frmMain.SetOutputStatus(0, 0)
        Call CloseStimulus()
    End Function
End Module
