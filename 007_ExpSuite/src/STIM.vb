''' <summary>
''' Stimuli: their files in the data directory, and MATLAB, which computes them (ProgId
''' "Matlab.Application"). A stimulus is opened with NewStimulus, computed by MATLAB commands into
''' the variable stimVec, written by AssembleStimulus and closed with CloseStimulus.
''' </summary>
Module STIM

    ''' <summary>The output device (Settings, General).</summary>
    Public Enum GENMODE
        genAcoustical = 0
        genAcousticalUnity = 1
        genElectricalRIB2 = 2
    End Enum

    ''' <summary>Caption size of the response buttons.</summary>
    Public Enum LOUDNESS
        ltxSmallest = 0
    End Enum

    Private mMatlab As Object
    Private mstCurrent As STIMULUS

    Public ReadOnly Property GenerationMode As GENMODE
        Get
            Return gStimOutput
        End Get
    End Property

    ''' <summary>Starts MATLAB. Returns "" or an error text.</summary>
    Public Function OpenMatlab() As String
        Try
            If mMatlab Is Nothing Then mMatlab = CreateObject("Matlab.Application")
        Catch ex As Exception
            Return "MATLAB not available: " & ex.Message
        End Try
        Return ""
    End Function

    Public Sub CloseMatlab()
        If mMatlab IsNot Nothing Then mMatlab.Quit()
        mMatlab = Nothing
    End Sub

    ''' <summary>Runs a command in MATLAB (started if needed) and returns what MATLAB printed.</summary>
    Public Function Matlab(ByVal szCmd As String) As String
        Dim szError As String = OpenMatlab()
        If Len(szError) Then Return "Error: " & szError
        Return mMatlab.Execute(szCmd)
    End Function

    Public Function AppendExtension(ByVal szName As String) As String
        Return szName & ".wav"
    End Function

    ''' <summary>The path of a stimulus file in the data directory.</summary>
    Public Function StimPath(ByVal szName As String) As String
        If IO.Path.IsPathRooted(szName) Then Return szName
        Return DataDirectory.Path(0) & "\" & szName
    End Function

    ''' <summary>True when the stimulus file exists already.</summary>
    Public Function CheckStimulationFile(ByVal szName As String) As Boolean
        Return IO.File.Exists(StimPath(szName))
    End Function

    ''' <summary>Opens a stimulus: MATLAB gets its parameters as stimPar. Returns "" or an error text.</summary>
    Public Function NewStimulus(ByRef st As STIMULUS) As String
        Dim szOut As String
        If DataDirectory.Path(0) = "" OrElse Not IO.Directory.Exists(DataDirectory.Path(0)) Then
            Return "Data directory '" & DataDirectory.Path(0) & "' not existing (Settings)."
        End If
        mstCurrent = st
        szOut = Matlab("stimPar=struct('SamplingRate'," & TStr(glSamplingRate) & ",'FileName','" & Replace(StimPath(st.szStimFile), "'", "''") & "');")
        If InStr(LCase(szOut), "error") > 0 Then Return szOut
        Return ""
    End Function

    ''' <summary>Writes MATLAB's stimVec (-1..1) as the stimulus' WAV file (16 bit, mono,
    ''' glSamplingRate); with blnShow MATLAB plots it too. Returns "" or an error text.</summary>
    Public Function AssembleStimulus(ByVal blnShow As Boolean) As String
        Dim varData As Object, lstSamples As New List(Of Short)
        Try
            varData = mMatlab.GetVariable("stimVec", "base")
            For Each dSample As Double In CType(varData, Array)
                lstSamples.Add(CShort(Math.Max(-1, Math.Min(1, dSample)) * 32767))
            Next
            Using bw As New IO.BinaryWriter(IO.File.Create(StimPath(mstCurrent.szStimFile)))
                bw.Write(Text.Encoding.ASCII.GetBytes("RIFF"))
                bw.Write(36 + lstSamples.Count * 2)
                bw.Write(Text.Encoding.ASCII.GetBytes("WAVEfmt "))
                bw.Write(16) : bw.Write(CShort(1)) : bw.Write(CShort(1))
                bw.Write(glSamplingRate) : bw.Write(glSamplingRate * 2) : bw.Write(CShort(2)) : bw.Write(CShort(16))
                bw.Write(Text.Encoding.ASCII.GetBytes("data"))
                bw.Write(lstSamples.Count * 2)
                For Each iSample As Short In lstSamples
                    bw.Write(iSample)
                Next
            End Using
        Catch ex As Exception
            Return "Assembling '" & mstCurrent.szStimFile & "': " & ex.Message
        End Try
        If blnShow Then Matlab("figure; plot(stimVec); title('" & Replace(mstCurrent.szStimFile, "'", "''") & "');")
        Return ""
    End Function

    Public Sub CloseStimulus()
        mstCurrent = Nothing
    End Sub

End Module
