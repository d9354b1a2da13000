''' <summary>
''' Framework internals: the item list, the flags of constants and variables, and the state that
''' the experiment's modules share while a command runs.
''' </summary>
Module FWintern

    ''' <summary>
    ''' Flags of the experiment's constants and variables (INISettings.gconstExp, gvarExp) and of
    ''' the fields of frmInputBox. frmSettings checks a value by the flags that it carries.
    ''' </summary>
    <Flags()> Public Enum VariableFlags
        vfNumeric = 1
        vfInteger = 2
        vfNegative = 4
        vfMinimum = 8
        vfMin = vfMinimum
        vfMaximum = 16
        vfMax = vfMaximum
        vfMinMaxEnabled = vfMinimum Or vfMaximum
        vfDisabled = 32
        vfString = 64
        vfStrings = 128
        vfDescription = 256
        vfFileName = 512
        vfIndex = 1024
        vfDecibel = 2048
        vfFixed = 4096
        vfShowUnit = 8192
    End Enum

    ''' <summary>
    ''' Checks a value by its flags: a number where vfNumeric or vfInteger is set, whole with
    ''' vfInteger, not below 0 unless vfNegative, within dMin with vfMinimum and dMax with
    ''' vfMaximum. A disabled field or an empty value passes. Returns "" or a message naming the field.
    ''' </summary>
    Public Function CheckValue(ByVal szField As String, ByVal szValue As String, ByVal Flags As VariableFlags, ByVal dMin As Double, ByVal dMax As Double) As String
        Dim dValue As Double
        If (Flags And VariableFlags.vfDisabled) <> 0 OrElse szValue = "" Then Return ""
        If (Flags And (VariableFlags.vfNumeric Or VariableFlags.vfInteger)) = 0 Then Return ""
        If Not Double.TryParse(szValue, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue) Then
            Return szField & ": '" & szValue & "' is not a number." & vbNewLine
        End If
        If (Flags And VariableFlags.vfInteger) <> 0 AndAlso dValue <> Math.Round(dValue) Then Return szField & ": " & szValue & " is not an integer." & vbNewLine
        If (Flags And VariableFlags.vfNegative) = 0 AndAlso dValue < 0 Then Return szField & ": " & szValue & " must not be negative." & vbNewLine
        If (Flags And VariableFlags.vfMinimum) <> 0 AndAlso dValue < dMin Then Return szField & ": " & szValue & " is below the minimum " & TStr(dMin) & "." & vbNewLine
        If (Flags And VariableFlags.vfMaximum) <> 0 AndAlso dValue > dMax Then Return szField & ": " & szValue & " is above the maximum " & TStr(dMax) & "." & vbNewLine
        Return ""
    End Function

    ''' <summary>A stimulus file being written by STIM.</summary>
    Public Structure STIMULUS
        Dim szStimFile As String
    End Structure

    ''' <summary>The item list: one row per trial. frmMain shows it.</summary>
    Public ItemList As New clsItemList

    ''' <summary>Set by Esc or Stop; every running command ends at its next check.</summary>
    Public gblnCancel As Boolean
    ''' <summary>When set, STIM.AssembleStimulus also plots each stimulus in MATLAB.</summary>
    Public gblnShowStimulus As Boolean
    Public gstLeft As STIMULUS
    Public gstRight As STIMULUS

    ''' <summary>True while MATLAB and the output device are connected (frmMain.Connect).</summary>
    Public gblnOutputStable As Boolean
    ''' <summary>Set by Events.OnConnect: a signal channel is defined for that ear.</summary>
    Public gblnConnectLeft As Boolean
    Public gblnConnectRight As Boolean

    ''' <summary>Folder of the files that ship with the program (the feedback tone).</summary>
    Public AppResourcesDirectory As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Resources")

End Module

''' <summary>The data directory: Path(0) holds the stimulus files.</summary>
Module DataDirectory
    Public Path() As String = {""}
End Module

''' <summary>A rectangle on the screen, as the settings keep it.</summary>
Public Structure RECT
    Dim Left As Integer
    Dim Top As Integer
    Dim Width As Integer
    Dim Height As Integer
End Structure
