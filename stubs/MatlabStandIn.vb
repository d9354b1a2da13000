' Stand-in for MATLAB's automation server (ProgId "Matlab.Application"): hands each command to a
' persistent GNU Octave process (octave-cli) and returns what Octave printed for it; each command
' is logged to matlab.log in the folder of Stubs.dll.
'
' Octave runs with readline line editing on (although its input is a pipe): readline then calls
' Octave's input event hook while Octave waits for the next command, and that hook keeps the fltk
' figure windows drawn and responsive until "close all". With line editing Octave does not end when
' its input closes, so the Octave process is killed when the program's process exits. Each command
' is run inside try/eval, so a failing or unfinished command comes back as "error: ..." instead of
' leaving Octave waiting for more input; printed markers before and after the command tell where
' its output starts and ends.
<Runtime.InteropServices.ProgId("Matlab.Application")>
Public Class MatlabStandIn

    Private mprcOctave As Diagnostics.Process
    ''' <summary>What Octave printed and nobody has taken yet; guarded by mobjOutputLock.</summary>
    Private ReadOnly msbOutput As New Text.StringBuilder
    Private ReadOnly mobjOutputLock As New Object
    ''' <summary>Octave's output has ended (the process is gone).</summary>
    Private mblnEnded As Boolean
    ''' <summary>One command at a time.</summary>
    Private ReadOnly mobjCommandLock As New Object
    Private mlCommand As Integer

    Public Sub New()
        AddHandler AppDomain.CurrentDomain.ProcessExit, AddressOf EndOctave
    End Sub

    ''' <summary>Runs szCmd in Octave (started on first use) and returns everything Octave printed
    ''' for it, stdout and stderr; a failing command gives text containing "error: ...".</summary>
    Public Function Execute(ByVal szCmd As String) As String
        Dim szError As String
        SyncLock mobjCommandLock
            AppendLog("matlab.log", "Execute " & szCmd)
            szError = StartOctave()
            If Len(szError) Then Return "error: " & szError
            Return RunCommand(szCmd)
        End SyncLock
    End Function

    ''' <summary>The numeric variable szName of the workspace "base" as Double(), the matrix
    ''' flattened column by column. Throws an exception when the variable is missing or not numeric.</summary>
    Public Function GetVariable(ByVal szName As String, ByVal szWorkspace As String) As Object
        Dim szOut As String, lstValues As New List(Of Double), dValue As Double
        If Not Text.RegularExpressions.Regex.IsMatch(szName, "^[A-Za-z]\w*$") Then Throw New ArgumentException("GetVariable: invalid variable name '" & szName & "'.")
        If LCase(Trim(szWorkspace)) <> "base" Then Throw New ArgumentException("GetVariable: unknown workspace '" & szWorkspace & "'.")
        szOut = Execute("fprintf('%.17g\n', double(real(" & szName & "(:))));")
        For Each szLine As String In Split(Replace(szOut, vbCr, ""), vbLf)
            If Trim(szLine) = "" Then Continue For
            If Not ParseOctaveNumber(Trim(szLine), dValue) Then Throw New InvalidOperationException("GetVariable '" & szName & "': " & Trim(szOut))
            lstValues.Add(dValue)
        Next
        Return lstValues.ToArray()
    End Function

    ''' <summary>Ends the Octave process.</summary>
    Public Sub Quit()
        SyncLock mobjCommandLock
            If mprcOctave Is Nothing Then Exit Sub
            Try
                If Not mprcOctave.HasExited Then
                    mprcOctave.StandardInput.WriteLine("exit")
                    mprcOctave.StandardInput.Close()
                    If Not mprcOctave.WaitForExit(5000) Then mprcOctave.Kill()
                End If
            Catch ex As Exception
                Try
                    mprcOctave.Kill()
                Catch
                End Try
            End Try
            mprcOctave.Dispose()
            mprcOctave = Nothing
        End SyncLock
    End Sub

    ''' <summary>Kills Octave when the program ends without Quit.</summary>
    Private Sub EndOctave(ByVal sender As Object, ByVal e As EventArgs)
        Try
            If mprcOctave IsNot Nothing AndAlso Not mprcOctave.HasExited Then mprcOctave.Kill()
        Catch
        End Try
    End Sub

    ''' <summary>Starts Octave unless it runs already. Returns "" or an error text.</summary>
    Private Function StartOctave() As String
        Dim psi As Diagnostics.ProcessStartInfo, thrReader As Threading.Thread, szOut As String, szDir As String
        If mprcOctave IsNot Nothing AndAlso Not mblnEnded Then Return ""
        If mprcOctave IsNot Nothing Then mprcOctave.Dispose()
        mprcOctave = Nothing
        ' stderr joins stdout in the shell so that both arrive in the order printed.
        psi = New Diagnostics.ProcessStartInfo("/bin/sh", "-c ""exec octave-cli --no-gui --quiet --interactive --line-editing --no-history 2>&1""")
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.StandardOutputEncoding = Text.Encoding.UTF8
        psi.EnvironmentVariables("TERM") = "dumb"
        SyncLock mobjOutputLock
            msbOutput.Clear()
            mblnEnded = False
        End SyncLock
        Try
            mprcOctave = Diagnostics.Process.Start(psi)
            mprcOctave.StandardInput.AutoFlush = True
        Catch ex As Exception
            mprcOctave = Nothing
            Return "GNU Octave (octave-cli) could not be started: " & ex.Message
        End Try
        thrReader = New Threading.Thread(AddressOf ReadOutput)
        thrReader.IsBackground = True
        thrReader.Start(mprcOctave.StandardOutput)
        szDir = Replace(Replace(IO.Path.Combine(StubsDirectory(), "matlab"), "\", "/"), "'", "''")
        ' MATLAB places a legend at 'best'; Octave places it too, but warns that it takes 'northeast'.
        szOut = RunCommand("PS1(''); PS2(''); more off; page_output_immediately(true); " & _
            "warning('off', 'Octave:legend:unimplemented-location'); " & _
            "if ~isempty(getenv('DISPLAY')), graphics_toolkit('fltk'); end; addpath('" & szDir & "');")
        If InStr(LCase(szOut), "error") > 0 Then Return "GNU Octave could not be set up: " & szOut
        Return ""
    End Function

    ''' <summary>Collects what Octave prints until its output ends.</summary>
    Private Sub ReadOutput(ByVal objReader As Object)
        Dim srOut As IO.StreamReader = CType(objReader, IO.StreamReader), chBuffer(4095) As Char, lCount As Integer
        Do
            Try
                lCount = srOut.Read(chBuffer, 0, chBuffer.Length)
            Catch ex As Exception
                lCount = 0
            End Try
            SyncLock mobjOutputLock
                If lCount > 0 Then msbOutput.Append(chBuffer, 0, lCount) Else mblnEnded = True
                Threading.Monitor.PulseAll(mobjOutputLock)
            End SyncLock
        Loop While lCount > 0
    End Sub

    ''' <summary>Sends one command to the running Octave and waits for its output.</summary>
    Private Function RunCommand(ByVal szCmd As String) As String
        Dim szBegin As String, szEnd As String, lEnd As Integer, lSearched As Integer, lBegin As Integer, szText As String
        mlCommand += 1
        szBegin = "@@BEGIN" & mlCommand & "@@" & vbLf
        szEnd = "@@END" & mlCommand & "@@"
        ' The markers are printed from pieces so that the echo of this line never contains them.
        Try
            mprcOctave.StandardInput.WriteLine("fprintf('@@%s%d@@\n','BEGIN'," & mlCommand & "); " & _
                "try, eval(" & OctaveString(szCmd) & "); catch, fflush(stdout); fprintf(2, 'error: %s\n', lasterr()); end; " & _
                "fflush(stdout); fflush(stderr); fprintf('@@%s%d@@','END'," & mlCommand & "); fflush(stdout);")
        Catch ex As Exception
            Return "error: GNU Octave does not take commands: " & ex.Message
        End Try
        SyncLock mobjOutputLock
            Do
                lEnd = msbOutput.ToString(lSearched, msbOutput.Length - lSearched).IndexOf(szEnd, StringComparison.Ordinal)
                If lEnd >= 0 Then
                    lEnd += lSearched
                    Exit Do
                End If
                lSearched = Math.Max(0, msbOutput.Length - szEnd.Length)
                If mblnEnded Then
                    szText = msbOutput.ToString()
                    msbOutput.Clear()
                    Return szText & vbLf & "error: GNU Octave has ended."
                End If
                Threading.Monitor.Wait(mobjOutputLock, 1000)
            Loop
            szText = msbOutput.ToString(0, lEnd)
            msbOutput.Remove(0, lEnd + szEnd.Length)
        End SyncLock
        lBegin = szText.IndexOf(szBegin, StringComparison.Ordinal)
        If lBegin >= 0 Then szText = szText.Substring(lBegin + szBegin.Length)
        Return szText
    End Function

    ''' <summary>szText as an Octave expression of printable ASCII alone: a quoted string, with
    ''' line breaks, tabs and other characters given as char(...) so readline sees none of them.</summary>
    Private Shared Function OctaveString(ByVal szText As String) As String
        Dim sbOut As New Text.StringBuilder("['"), lCode As Integer
        For Each bChar As Byte In Text.Encoding.UTF8.GetBytes(szText)
            lCode = bChar
            If lCode = 39 Then
                sbOut.Append("''")
            ElseIf lCode >= 32 AndAlso lCode < 127 Then
                sbOut.Append(ChrW(lCode))
            Else
                sbOut.Append("' char(" & lCode & ") '")
            End If
        Next
        Return sbOut.Append("']").ToString()
    End Function

    ''' <summary>Reads a number as printed by Octave's %.17g (Inf, -Inf, NaN included).</summary>
    Private Shared Function ParseOctaveNumber(ByVal szText As String, ByRef dValue As Double) As Boolean
        Select Case LCase(szText)
            Case "inf" : dValue = Double.PositiveInfinity : Return True
            Case "-inf" : dValue = Double.NegativeInfinity : Return True
            Case "nan", "-nan" : dValue = Double.NaN : Return True
        End Select
        Return Double.TryParse(szText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValue)
    End Function

End Class
