''' <summary>
''' Auxiliary functions of the experiment: what the subject sees in the virtual environment (ViWo),
''' waits, and coordinate conversions.
''' </summary>
Module Auxi

    Private WithEvents mTimerTracker As Timer
    Private mszTrackerData As String = ""

    ''' <summary>Shows a text to the subject in the virtual environment.</summary>
    Public Sub OSDText(ByRef szText As String)
        ViWo.Send("/OSD/Text", szText)
    End Sub

    ''' <summary>Colour of the OSD text: 0 normal, 1 "in progress".</summary>
    Public Sub OSDTextColor(ByVal lColor As Integer)
        ViWo.Send("/OSD/Color", lColor)
    End Sub

    ''' <summary>Shows the target at the azimuth and elevation given in deg.</summary>
    Public Sub ShowTarget(ByVal sAzi As Double, ByVal sEle As Double)
        ViWo.Send("/Target/Position", sAzi, sEle)
        ViWo.Send("/Target/Show", 1)
    End Sub

    Public Sub HideTarget()
        ViWo.Send("/Target/Show", 0)
    End Sub

    ''' <summary>Marks the target as answered.</summary>
    Public Sub MarkTarget()
        ViWo.Send("/Target/Mark", 1)
    End Sub

    ''' <summary>Starts or stops sending the tracker's values to the virtual environment, which moves
    ''' the subject's view with them. Values are sent when they change.</summary>
    Public Sub SendTrackerDataToViWo(ByVal blnSend As Boolean)
        If mTimerTracker Is Nothing Then mTimerTracker = New Timer With {.Interval = 50}
        mszTrackerData = ""
        mTimerTracker.Enabled = blnSend
    End Sub

    Private Sub mTimerTracker_Tick(sender As Object, e As EventArgs) Handles mTimerTracker.Tick
        Dim ts As Tracker.TrackerSensor, lSensor As Integer, szData As String = ""
        For lSensor = 0 To 1
            If Tracker.GetCurrentValues(0, lSensor, ts) <> "" Then Exit Sub
            szData &= " " & TStr(ts.sngA) & " " & TStr(ts.sngE) & " " & TStr(ts.sngR) & " " & TStr(ts.sngX) & " " & TStr(ts.sngY) & " " & TStr(ts.sngZ)
        Next
        If szData = mszTrackerData Then Exit Sub
        mszTrackerData = szData
        ViWo.Send("/Tracker/Data" & szData)
    End Sub

    ''' <summary>
    ''' Waits lTime ms from the time in lStart (ms), pumping events. lTime = 0 sets lStart to now;
    ''' otherwise lStart moves on to the end of the wait. Returns True when cancelled.
    ''' </summary>
    Public Function WaitHP(ByRef lStart As Long, ByVal lTime As Integer) As Boolean
        If lTime = 0 Then
            lStart = Environment.TickCount
            Return gblnCancel
        End If
        Do While Environment.TickCount - lStart < lTime And Not gblnCancel
            Application.DoEvents()
            Threading.Thread.Sleep(1)
        Loop
        lStart = Environment.TickCount
        Return gblnCancel
    End Function

    ''' <summary>Keeps the mouse cursor within the rectangle given in screen pixels; a width of 0
    ''' frees it. lHandle: the window it is kept in (reserved).</summary>
    Public Sub ClipCursorToWindow(ByVal lHandle As Integer, ByVal lLeft As Integer, ByVal lTop As Integer, ByVal lWidth As Integer, ByVal lHeight As Integer)
        Cursor.Clip = If(lWidth > 0, New Rectangle(lLeft, lTop, lWidth, lHeight), Rectangle.Empty)
    End Sub

    Private Const DEG As Double = Math.PI / 180

    ''' <summary>Geodesic azimuth and elevation (deg) to horizontal-polar lateral and polar angle.</summary>
    Public Sub Geodesic2HorizontalPolar(ByVal sAzi As Double, ByVal sEle As Double, ByRef sLat As Single, ByRef sPol As Single)
        sLat = CSng(Math.Asin(Math.Sin(sAzi * DEG) * Math.Cos(sEle * DEG)) / DEG)
        sPol = CSng(Math.Atan2(Math.Sin(sEle * DEG), Math.Cos(sAzi * DEG) * Math.Cos(sEle * DEG)) / DEG)
    End Sub

    ''' <summary>Horizontal-polar lateral and polar angle (deg) to geodesic azimuth and elevation.</summary>
    Public Sub HorizontalPolar2Geodesic(ByVal sLat As Double, ByVal sPol As Double, ByRef sAzi As Single, ByRef sEle As Single)
        sAzi = CSng(Math.Atan2(Math.Sin(sLat * DEG), Math.Cos(sLat * DEG) * Math.Cos(sPol * DEG)) / DEG)
        sEle = CSng(Math.Asin(Math.Cos(sLat * DEG) * Math.Sin(sPol * DEG)) / DEG)
    End Sub

End Module
