' Stand-in for the head tracker (ProgId "Tracker.Device"): reports the angles and positions that
' the person running it writes into the text file tracker.txt in the folder of Stubs.dll. The file
' is read anew on every call, so it can be edited while the program runs.
'
' Format of tracker.txt: one line per sensor (0 = head, 1 = hand),
'     <sensor> <azimuth> <elevation> [roll x y z]
' separated by spaces or tabs, numbers written with "." (angles in deg, positions in cm); missing
' trailing values are 0; empty lines and lines starting with # are skipped. Example:
'     # sensor azimuth elevation roll x y z
'     0 10 0
'     1 -30 5.5 0 0 0 0
<Runtime.InteropServices.ProgId("Tracker.Device")>
Public Class TrackerStandIn

    Private Const TRACKERFILE As String = "tracker.txt"

    ''' <summary>The values azimuth, elevation, roll, x, y, z of the sensor lSensor, or Nothing when
    ''' tracker.txt or the sensor's line is missing or unreadable.</summary>
    Public Function GetValues(ByVal lSensor As Integer) As Double()
        Dim szLines() As String, szCols() As String, dValues(5) As Double, lIndex As Integer
        Try
            szLines = IO.File.ReadAllLines(IO.Path.Combine(StubsDirectory(), TRACKERFILE))
        Catch ex As Exception
            Return Nothing
        End Try
        For Each szLine As String In szLines
            szCols = Split(Trim(Replace(szLine, vbTab, " ")), " ").Where(Function(sz) sz <> "").ToArray()
            If szCols.Length < 3 OrElse szCols(0).StartsWith("#") OrElse szCols(0) <> CStr(lSensor) Then Continue For
            For lIndex = 0 To 5
                If lIndex + 1 < szCols.Length Then
                    If Not Double.TryParse(szCols(lIndex + 1), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, dValues(lIndex)) Then Return Nothing
                Else
                    dValues(lIndex) = 0
                End If
            Next
            Return dValues
        Next
        Return Nothing
    End Function

End Class
