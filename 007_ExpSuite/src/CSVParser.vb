''' <summary>Reads files of comma separated values.</summary>
Public Class CSVParser

    ''' <summary>
    ''' Reads a file into a two-dimensional array (row, column); short rows are filled with "".
    ''' szDelimiter: the separator, Nothing for ",". Returns "" or an error text.
    ''' </summary>
    Public Function ReadArr(ByVal szFile As String, ByRef szArr(,) As String, ByVal szDelimiter As String) As String
        Dim szLines() As String, lRow As Integer, lCol As Integer, szCells() As String, lCols As Integer
        If szDelimiter Is Nothing Then szDelimiter = ","
        Try
            szLines = IO.File.ReadAllLines(szFile).Where(Function(s) s.Trim() <> "").ToArray()
        Catch ex As Exception
            Return ex.Message
        End Try
        If szLines.Length = 0 Then Return "File '" & szFile & "' is empty."
        lCols = szLines.Max(Function(s) Split(s, szDelimiter).Length)
        ReDim szArr(szLines.Length - 1, lCols - 1)
        For lRow = 0 To szLines.Length - 1
            szCells = Split(szLines(lRow), szDelimiter)
            For lCol = 0 To lCols - 1
                szArr(lRow, lCol) = If(lCol < szCells.Length, Trim(szCells(lCol)), "")
            Next
        Next
        Return ""
    End Function

End Class
