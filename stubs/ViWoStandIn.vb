' Stand-in for the virtual environment's renderer (ProgId "ViWo.Application"): shows nothing, but
' logs every message, time-stamped, to viwo.log in the folder of Stubs.dll, and answers the
' pointer's orientation with the angles of sensor 1 (hand) from the tracker stand-in's tracker.txt.
<Runtime.InteropServices.ProgId("ViWo.Application")>
Public Class ViWoStandIn

    Private Const LOGFILE As String = "viwo.log"

    Private ReadOnly mtrkTracker As New TrackerStandIn

    ''' <summary>Logs the message and returns the answer: "/Pointer/Orientation azimuth elevation"
    ''' for "/Pointer/GetOrientation" (when sensor 1 is there), "" for every other message.</summary>
    Public Function Send(ByVal szMsg As String) As String
        Dim dValues() As Double, szAnswer As String = ""
        AppendLog(LOGFILE, "Send " & szMsg)
        If String.Compare(Split(Trim(szMsg), " ")(0), "/Pointer/GetOrientation", True) = 0 Then
            dValues = mtrkTracker.GetValues(1)
            If dValues IsNot Nothing Then
                szAnswer = "/Pointer/Orientation " & dValues(0).ToString("R", Globalization.CultureInfo.InvariantCulture) & " " & _
                    dValues(1).ToString("R", Globalization.CultureInfo.InvariantCulture)
            End If
            AppendLog(LOGFILE, "Answer " & If(szAnswer = "", "(none: sensor 1 missing)", szAnswer))
        End If
        Return szAnswer
    End Function

    ''' <summary>A value for the MIDI controller: logged.</summary>
    Public Sub SendMIDI(ByVal szName As String, ByVal szValue As String)
        AppendLog(LOGFILE, "MIDI " & szName & " = " & szValue)
    End Sub

End Class
