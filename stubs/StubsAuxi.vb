' Helpers shared by the stand-ins (not a stand-in itself): the folder of Stubs.dll, where the
' stand-ins keep their logs and read their input files, and the appending of time-stamped log lines.
Friend Module StubsAuxi

    Private ReadOnly mobjLogLock As New Object

    ''' <summary>The folder of Stubs.dll.</summary>
    Friend Function StubsDirectory() As String
        Return IO.Path.GetDirectoryName(GetType(StubsAuxi).Assembly.Location)
    End Function

    ''' <summary>A path of the program (maybe with backslashes) as a path of this system.</summary>
    Friend Function LocalPath(ByVal szPath As String) As String
        If IO.Path.DirectorySeparatorChar = "/"c Then Return Replace(szPath, "\", "/")
        Return szPath
    End Function

    ''' <summary>Appends a time-stamped line to the log file szFile in the folder of Stubs.dll.</summary>
    Friend Sub AppendLog(ByVal szFile As String, ByVal szText As String)
        Try
            SyncLock mobjLogLock
                IO.File.AppendAllText(IO.Path.Combine(StubsDirectory(), szFile), _
                    DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & " " & szText & vbLf)
            End SyncLock
        Catch ex As Exception
            ' A log that can't be written must not stop the stand-in.
        End Try
    End Sub

End Module
