''' <summary>
''' The head tracker: sensor 0 on the subject's head, sensor 1 in the hand. Reached through the
''' tracker's automation object (ProgId "Tracker.Device").
''' </summary>
Module Tracker

    ''' <summary>Values of a sensor: azimuth, elevation, roll (deg) and position (cm); lStatus
    ''' carries the flags of a range (INISettings.gtsTrackerMin/Max).</summary>
    Public Structure TrackerSensor
        Dim sngA As Single
        Dim sngE As Single
        Dim sngR As Single
        Dim sngX As Single
        Dim sngY As Single
        Dim sngZ As Single
        Dim lStatus As Integer
    End Structure

    Private mTracker As Object
    Private mtsOffset(1) As TrackerSensor

    ''' <summary>Opens the tracker; with blnApplyOffsets, the offsets of the settings apply from now
    ''' on. Returns "" or an error text.</summary>
    Public Function Open(Optional ByVal blnApplyOffsets As Boolean = True) As String
        Dim lSensor As Integer
        Try
            mTracker = CreateObject("Tracker.Device")
        Catch ex As Exception
            mTracker = Nothing
            Return "Tracker not available: " & ex.Message
        End Try
        For lSensor = 0 To 1
            With gtsTrackerOffset(lSensor)
                If blnApplyOffsets Then SetOffset(lSensor, .sngX, .sngY, .sngZ, .sngA, .sngE, .sngR)
            End With
        Next
        Return ""
    End Function

    ''' <summary>Sets the offsets that are added to the values of a sensor from now on.</summary>
    Public Sub SetOffset(ByVal lSensor As Integer, ByVal sX As Double, ByVal sY As Double, ByVal sZ As Double, ByVal sA As Double, ByVal sE As Double, ByVal sR As Double)
        mtsOffset(lSensor) = New TrackerSensor With {.sngX = CSng(sX), .sngY = CSng(sY), .sngZ = CSng(sZ), .sngA = CSng(sA), .sngE = CSng(sE), .sngR = CSng(sR)}
    End Sub

    ''' <summary>
    ''' Reads the current values of a sensor, offsets applied, waiting up to |lTimeOut| ms for the
    ''' tracker. Returns "" or an error text.
    ''' </summary>
    Public Function GetCurrentValues(ByVal lTimeOut As Integer, ByVal lSensor As Integer, ByRef tsValue As TrackerSensor) As String
        Dim dValues() As Double = Nothing, lStart As Integer = Environment.TickCount
        If mTracker Is Nothing Then
            Dim szError As String = Open(False)
            If Len(szError) Then Return szError
        End If
        Do
            dValues = mTracker.GetValues(lSensor)
            If dValues IsNot Nothing OrElse Environment.TickCount - lStart >= Math.Abs(lTimeOut) Then Exit Do
            Threading.Thread.Sleep(5)
        Loop
        If dValues Is Nothing Then Return "Time out of sensor " & TStr(lSensor)
        With mtsOffset(lSensor)
            tsValue.sngA = CSng(dValues(0)) + .sngA
            tsValue.sngE = CSng(dValues(1)) + .sngE
            tsValue.sngR = CSng(dValues(2)) + .sngR
            tsValue.sngX = CSng(dValues(3)) + .sngX
            tsValue.sngY = CSng(dValues(4)) + .sngY
            tsValue.sngZ = CSng(dValues(5)) + .sngZ
        End With
        Return ""
    End Function

End Module
