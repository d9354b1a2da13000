' Stand-in for the audio output device (ProgId "AudioDevice.Output"): plays nothing, but logs
' every command and file it gets, time-stamped, to output.log in the folder of Stubs.dll, and
' answers "/Ready" once the duration of the loaded files has passed since Start.
<Runtime.InteropServices.ProgId("AudioDevice.Output")>
Public Class OutputStandIn

    Private Const LOGFILE As String = "output.log"

    Private mblnOpen As Boolean
    ''' <summary>Duration of the loaded files in s; negative when nothing is loaded.</summary>
    Private mdDuration As Double = -1
    Private ReadOnly mswPlayback As New Diagnostics.Stopwatch
    Private mblnReadyPending As Boolean

    ''' <summary>Opens the device. Returns "" or an error text.</summary>
    Public Function Open(ByVal lSamplingRate As Integer, ByVal lChannels As Integer) As String
        If lSamplingRate <= 0 OrElse lChannels <= 0 Then
            AppendLog(LOGFILE, "Open " & lSamplingRate & " Hz, " & lChannels & " channels: invalid")
            Return "Output device: invalid sampling rate (" & lSamplingRate & ") or channel count (" & lChannels & ")."
        End If
        mblnOpen = True
        AppendLog(LOGFILE, "Open " & lSamplingRate & " Hz, " & lChannels & " channels")
        Return ""
    End Function

    Public Sub Close()
        mblnOpen = False
        mblnReadyPending = False
        mswPlayback.Reset()
        AppendLog(LOGFILE, "Close")
    End Sub

    ''' <summary>A command for the device (for example "/DAC/SetVol/0 90"): logged.</summary>
    Public Sub Send(ByVal szMsg As String)
        AppendLog(LOGFILE, "Send " & szMsg)
    End Sub

    ''' <summary>Loads the left and right files, played from sample lOffsetLeft and lOffsetRight on.
    ''' Returns "" or an error text.</summary>
    Public Function Load(ByVal szLeft As String, ByVal szRight As String, ByVal lOffsetLeft As Integer, ByVal lOffsetRight As Integer) As String
        Dim dLeft As Double, dRight As Double, szError As String
        If Not mblnOpen Then Return "Output device: not open."
        szError = WavDuration(szLeft, lOffsetLeft, dLeft)
        If Len(szError) = 0 Then szError = WavDuration(szRight, lOffsetRight, dRight)
        If Len(szError) Then
            AppendLog(LOGFILE, "Load failed: " & szError)
            Return szError
        End If
        mdDuration = Math.Max(dLeft, dRight)
        mblnReadyPending = False
        AppendLog(LOGFILE, "Load left '" & szLeft & "' from sample " & lOffsetLeft & ": " & dLeft.ToString("0.000", Globalization.CultureInfo.InvariantCulture) & " s; " & _
            "right '" & szRight & "' from sample " & lOffsetRight & ": " & dRight.ToString("0.000", Globalization.CultureInfo.InvariantCulture) & " s")
        Return ""
    End Function

    ''' <summary>Starts the playback of the loaded files. Returns "" or an error text.</summary>
    Public Function Start() As String
        If Not mblnOpen Then Return "Output device: not open."
        If mdDuration < 0 Then
            AppendLog(LOGFILE, "Start failed: nothing loaded")
            Return "Output device: no files loaded."
        End If
        mswPlayback.Restart()
        mblnReadyPending = True
        AppendLog(LOGFILE, "Start (" & mdDuration.ToString("0.000", Globalization.CultureInfo.InvariantCulture) & " s)")
        Return ""
    End Function

    ''' <summary>The next answer of the device, "" when there is none: "/Ready" once the loaded
    ''' duration has passed since Start (once per Start).</summary>
    Public Function Receive() As String
        If mblnReadyPending AndAlso mswPlayback.Elapsed.TotalSeconds >= mdDuration Then
            mblnReadyPending = False
            AppendLog(LOGFILE, "Answer /Ready")
            Return "/Ready"
        End If
        Return ""
    End Function

    ''' <summary>Reads the header of a WAV file: dDuration gets its duration in s after skipping
    ''' lOffset samples. Returns "" or an error text naming the file.</summary>
    Private Shared Function WavDuration(ByVal szFile As String, ByVal lOffset As Integer, ByRef dDuration As Double) As String
        Dim szId As String, lSize As Long, lRate As Integer, lChannels As Integer, lBits As Integer, lBlockAlign As Integer
        Dim lDataBytes As Long = -1, blnFmt As Boolean
        If Not IO.File.Exists(LocalPath(szFile)) Then Return "Output device: file not found: " & szFile
        Try
            Using br As New IO.BinaryReader(IO.File.OpenRead(LocalPath(szFile)))
                If br.BaseStream.Length < 12 Then Return "Output device: not a WAV file: " & szFile
                szId = Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                br.ReadUInt32()
                If szId <> "RIFF" OrElse Text.Encoding.ASCII.GetString(br.ReadBytes(4)) <> "WAVE" Then Return "Output device: not a WAV file: " & szFile
                ' The chunks: "fmt " and "data" wanted, others skipped (each padded to an even size).
                Do While br.BaseStream.Position + 8 <= br.BaseStream.Length
                    szId = Text.Encoding.ASCII.GetString(br.ReadBytes(4))
                    lSize = br.ReadUInt32()
                    If szId = "fmt " AndAlso lSize >= 16 Then
                        br.ReadUInt16()
                        lChannels = br.ReadUInt16()
                        lRate = br.ReadInt32()
                        br.ReadInt32()
                        lBlockAlign = br.ReadUInt16()
                        lBits = br.ReadUInt16()
                        br.BaseStream.Seek(lSize - 16, IO.SeekOrigin.Current)
                        blnFmt = True
                    ElseIf szId = "data" Then
                        lDataBytes = Math.Min(lSize, br.BaseStream.Length - br.BaseStream.Position)
                        Exit Do
                    Else
                        br.BaseStream.Seek(lSize, IO.SeekOrigin.Current)
                    End If
                    If lSize Mod 2 = 1 Then br.BaseStream.Seek(1, IO.SeekOrigin.Current)
                Loop
            End Using
        Catch ex As Exception
            Return "Output device: " & szFile & ": " & ex.Message
        End Try
        If Not blnFmt OrElse lDataBytes < 0 OrElse lRate <= 0 OrElse lChannels <= 0 Then Return "Output device: not a WAV file (no fmt or data chunk): " & szFile
        If lBlockAlign <= 0 Then lBlockAlign = lChannels * Math.Max(1, lBits \ 8)
        dDuration = Math.Max(0, lDataBytes \ lBlockAlign - Math.Max(0, lOffset)) / lRate
        Return ""
    End Function

End Class
