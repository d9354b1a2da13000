''' <summary>
''' The virtual environment that the subject sees (crosshair, pointer, targets, OSD text). Reached
''' through its automation object (ProgId "ViWo.Application"); its parameters are defined in
''' Resources\ViWo.par (name, command and value of each, separated by tabs).
''' </summary>
Module ViWo

    Public Structure VIWOPARAMETER
        Dim szName As String
        Dim szCommand As String
        Dim Value As String
    End Structure

    Public gviwoparParameters() As VIWOPARAMETER
    Public gblnViWoLoaded As Boolean
    ''' <summary>The last answer of the virtual environment.</summary>
    Public gszViWoResponse As String = ""

    Private mViWo As Object

    ''' <summary>Opens the virtual environment and loads its parameters. Returns "" or an error text.</summary>
    Public Function Open() As String
        Dim lstPar As New List(Of VIWOPARAMETER), szCols() As String
        Try
            For Each szLine As String In IO.File.ReadAllLines(AppResourcesDirectory & "\ViWo.par")
                szCols = Split(szLine, vbTab)
                If szCols.Length = 3 Then lstPar.Add(New VIWOPARAMETER With {.szName = szCols(0), .szCommand = szCols(1), .Value = szCols(2)})
            Next
            mViWo = CreateObject("ViWo.Application")
        Catch ex As Exception
            gblnViWoLoaded = False
            Return "Virtual environment not available: " & ex.Message
        End Try
        gviwoparParameters = lstPar.ToArray()
        gblnViWoLoaded = True
        Return ""
    End Function

    Public Sub Close()
        gblnViWoLoaded = False
        mViWo = Nothing
    End Sub

    ''' <summary>Index of the parameter with that name (any letter case), -1 when absent.</summary>
    Public Function GetParameterIndex(ByVal szName As String) As Integer
        Dim lIndex As Integer
        For lIndex = 0 To GetUbound(gviwoparParameters)
            If String.Compare(gviwoparParameters(lIndex).szName, szName, True) = 0 Then Return lIndex
        Next
        Return -1
    End Function

    ''' <summary>The command of the parameter with that name, "" when absent.</summary>
    Public Function GetParameterCommand(ByVal szName As String) As String
        Dim lIndex As Integer = GetParameterIndex(szName)
        If lIndex < 0 Then Return ""
        Return gviwoparParameters(lIndex).szCommand
    End Function

    ''' <summary>Sends a message with its arguments; an answer lands in gszViWoResponse.</summary>
    Public Sub Send(ByVal szCmd As String, ByVal ParamArray varArgs() As Object)
        Dim szResponse As String
        If Not gblnViWoLoaded OrElse szCmd = "" Then Exit Sub
        szResponse = mViWo.Send(szCmd & ArgText(varArgs))
        If Len(szResponse) Then gszViWoResponse = szResponse
    End Sub

    Public Sub SendParameter(ByVal par As VIWOPARAMETER)
        Send(par.szCommand, par.Value)
    End Sub

    ''' <summary>Sends the parameter to the MIDI controller, which mirrors the environment's state.</summary>
    Public Sub SendParameterToMIDI(ByVal par As VIWOPARAMETER)
        If Not gblnViWoLoaded Then Exit Sub
        mViWo.SendMIDI(par.szName, par.Value)
    End Sub

End Module
