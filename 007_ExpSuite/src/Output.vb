''' <summary>
''' The audio output device (ProgId "AudioDevice.Output"): volumes, stimulus files, start and the
''' wait until it has played them. What the device answers goes to Events.OnOutputResponse.
''' </summary>
Module Output

    Private mDevice As Object

    ''' <summary>Opens the device. Returns "" or an error text.</summary>
    Public Function Open() As String
        Try
            mDevice = CreateObject("AudioDevice.Output")
            Return mDevice.Open(glSamplingRate, glPlayerChannels)
        Catch ex As Exception
            mDevice = Nothing
            Return "Output device not available: " & ex.Message
        End Try
    End Function

    Public Sub Close()
        If mDevice IsNot Nothing Then mDevice.Close()
        mDevice = Nothing
    End Sub

    ''' <summary>Sends a command with its values, for example "/DAC/SetVol/0" and a volume.</summary>
    Public Sub Send(ByVal szCmd As String, ByVal ParamArray varArgs() As Object)
        If mDevice Is Nothing Then Exit Sub
        mDevice.Send(szCmd & ArgText(varArgs))
    End Sub

    ''' <summary>Loads the files of the left and right channel, played from the given sample on.
    ''' Returns "" or an error text.</summary>
    Public Function LoadStimulationFile(ByVal szLeft As String, ByVal szRight As String, ByVal lOffsetLeft As Integer, ByVal lOffsetRight As Integer) As String
        If mDevice Is Nothing Then Return "Output device not connected."
        Return mDevice.Load(StimPath(szLeft), StimPath(szRight), lOffsetLeft, lOffsetRight)
    End Function

    Public Function StartStimulation() As String
        If mDevice Is Nothing Then Return "Output device not connected."
        Return mDevice.Start()
    End Function

    ''' <summary>Waits up to lTimeOut ms until the device reports that it is ready, handing on what
    ''' it answers. Returns "" or an error text.</summary>
    Public Function WaitForReady(ByVal lTimeOut As Integer, ByVal lFlags As Integer) As String
        Dim lStart As Integer = Environment.TickCount, szResponse As String, szArgs() As String
        If mDevice Is Nothing Then Return "Output device not connected."
        Do
            szResponse = mDevice.Receive()
            If Len(szResponse) Then
                szArgs = Split(szResponse, " ")
                Events.OnOutputResponse(szArgs(0), szArgs.Skip(1).Cast(Of Object).ToArray())
                If szArgs(0) = "/Ready" Then Return ""
            ElseIf Environment.TickCount - lStart > lTimeOut Then
                Return "Output device: time out after " & TStr(lTimeOut) & " ms."
            Else
                Application.DoEvents()
                Threading.Thread.Sleep(2)
            End If
        Loop
    End Function

End Module
