''' <summary>The experiment run (frmExp, Tracker, ViWo, HeadPointer, HandPointer), with the tracker's
''' stand-in reading tracker.txt and the virtual environment's stand-in logging to viwo.log.</summary>
Public Class TestExperiment

    ''' <summary>A subject: presses F3 at the start and next screens, looks at the reference (0/0) and
    ''' presses F3 there, then turns the head to the next of szAnswers and presses F3.</summary>
    Private Function Subject(ByVal szAnswers As Queue(Of String)) As Timer
        ' A Windows Forms timer ticks on the UI thread, so these ticks come only while the started
        ' run lets window messages through. Each tick answers whatever screen frmExp shows at that
        ' moment.
        Dim tmr As New Timer With {.Interval = 30, .Enabled = True}
        AddHandler tmr.Tick, Sub()
                                 ' Ticks before frmExp appears, or after it closes, press nothing.
                                 If Not Exp.Visible Then Exit Sub
                                 Select Case Exp.lblRequest.Text
                                     Case "Reference position"
                                         ' At the reference request the head is put at azimuth 0,
                                         ' elevation 0 before F3 is pressed.
                                         SetTracker("0 0")
                                     Case "Waiting for the response..."
                                         ' With every answer used up, the subject stops pressing
                                         ' keys on the response screen.
                                         If szAnswers.Count = 0 Then Exit Sub
                                         ' Peek rather than Dequeue keeps the answer until the
                                         ' feedback screen shows. A tick that meets the response
                                         ' screen again writes the same head direction: "30"
                                         ' becomes the tracker line "0 30 0".
                                         SetTracker(szAnswers.Peek() & " 0")
                                 End Select
                                 ' On every other screen, such as start and next, F3 alone is
                                 ' pressed.
                                 PressKey(Keys.F3)
                                 ' The label is read after the key press. "Show Feedback" there
                                 ' means the response was taken, so the next response screen gets
                                 ' the next azimuth.
                                 If Exp.lblRequest.Text = "Show Feedback" AndAlso szAnswers.Count > 0 Then szAnswers.Dequeue()
                             End Sub
        Return tmr
    End Function

    ''' <summary>Connected, with a two-item list and its stimuli, the head at the reference.</summary>
    Private Sub Ready()
        ' The two-item list is built in a new temporary data directory.
        TwoItems()
        glPreStimBreak = 10
        ExpSuite.Events.OnCreateAllStimuli()
        SetTracker("0 0")
        Main.mnuConnect.PerformClick()
        ' The log is removed after connecting, so that the later asserts see only the messages of
        ' the run.
        IO.File.Delete(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "viwo.log"))
    End Sub

    <Fact>
    Public Sub TheHeadsDirectionIsTheAnswerOfEachItem()
        Ready()
        ' Item 0 is answered with azimuth 30 and item 1 with -45.
        Dim tmr As Timer = Subject(New Queue(Of String)({"30", "-45"}))
        ItemList.ItemIndex = 0
        ' The asserts read the final status as soon as PerformClick returns, so the run must
        ' finish within this call.
        Main.mnuStartExperiment.PerformClick()
        ' Disposing stops the timer, so that it cannot press keys during later tests.
        tmr.Dispose()
        Assert.Equal("Experiment finished.", Main.lblStatus.Text)
        ' The stored responses are the azimuths written into tracker.txt, read back as text.
        Assert.Equal("30", ItemList.Item(0, "Response Azimuth"))
        Assert.Equal("-45", ItemList.Item(1, "Response Azimuth"))
        Assert.True(Val(ItemList.Item(1, "Response Time")) > 0)
        Assert.Equal(clsItemList.Status.FinishedOK, ItemList.ItemStatus(1, ""))
        Dim szViWo As String = IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "viwo.log"))
        Assert.Contains("Send /Crosshair/ShowCircle 1", szViWo)
        Assert.Contains("Send /Target/Show 1", szViWo)
        Assert.Contains("Send /Target/Mark 1", szViWo)
        ' After the run frmExp is expected to be closed.
        Assert.False(Exp.Visible)
        Main.mnuDisconnect.PerformClick()
    End Sub

    <Fact>
    Public Sub EscCancelsTheExperiment()
        Ready()
        ' Escape is pressed every 300 ms while frmExp is visible, so the run is canceled on its
        ' first screens.
        Dim tmr As New Timer With {.Interval = 300, .Enabled = True}
        AddHandler tmr.Tick, Sub() If Exp.Visible Then PressKey(Keys.Escape)
        Main.mnuStartExperiment.PerformClick()
        tmr.Dispose()
        Assert.Equal("Experiment canceled.", Main.lblStatus.Text)
        ' The cancel comes before any answer, so item 0 keeps an empty response.
        Assert.Equal("", ItemList.Item(0, "Response Azimuth"))
        Main.mnuDisconnect.PerformClick()
    End Sub

    <Fact>
    Public Sub AWarningToneThatCannotPlayEndsTheExperimentWithItsReason()
        Ready()
        ' TestOutput shows that an amplitude of 5 dB FS is refused for the warning tone, so the
        ' tone cannot play.
        gfreqParL(0).sAmp = 5
        Dim tmr As New Timer With {.Interval = 30, .Enabled = True}
        AddHandler tmr.Tick, Sub()
                                 If Not Exp.Visible Then Exit Sub
                                 ' The head sits at 20°, which CheckOrientation rejects below, so
                                 ' the run asks for the warning tone.
                                 SetTracker("20 0")
                                 PressKey(Keys.F3)
                             End Sub
        ' Single demands exactly one message box, whose text must name the tone's file.
        Dim szMsg As String = CatchMsgBoxes(Sub() Main.mnuStartExperiment.PerformClick()).Single()
        tmr.Dispose()
        Assert.Contains("'outsidereference", szMsg)
        Main.mnuDisconnect.PerformClick()
    End Sub

    <Fact>
    Public Sub CheckOrientationWrapsTheAngleAndTestsTheRange()
        Dim szErr As String = "", sAzi As Double, sEle As Double
        FreshExperiment()
        ' With the defaults from FreshExperiment, the test expects 1 at 5° and 0 at 20°.
        SetTracker("5 0")
        Assert.Equal(1, HeadPointer.CheckOrientation(szErr, 0, 0))
        SetTracker("20 0")
        Assert.Equal(0, HeadPointer.CheckOrientation(szErr, 0, 0))
        gtsTrackerMin(0).sngA = -175
        gtsTrackerMax(0).sngA = 175
        ' Within limits of -175..175, a reading of 190° must be wrapped to 190 - 360 = -170, which
        ' lies inside and gives 1. A reading of 178° stays outside and gives 0.
        SetTracker("190 0")
        Assert.Equal(1, HeadPointer.CheckOrientation(szErr, 0, 0))
        SetTracker("178 0")
        Assert.Equal(0, HeadPointer.CheckOrientation(szErr, 0, 0))
        gtsTrackerMin(0).sngA = -10
        gtsTrackerMax(0).sngA = 10
        glTrackerMode = 2
        ' With glTrackerMode 2 and limits of ±10, the hand's -30° is expected to fail, although
        ' the head is at 0.
        SetTracker("0 0", "-30 0")
        Assert.Equal(0, HandPointer.CheckOrientation(szErr, 0, 0))
        glTrackerMode = 0
        SetTracker(Nothing)
        Assert.Equal("Tracker time out", HeadPointer.GetResponse(sAzi, sEle))
        Assert.Equal(1, HeadPointer.CheckOrientation(szErr, 0, 0))
        ' CheckOrientation puts its own name in front of the error of GetResponse.
        Assert.Equal("CheckOrientation: Tracker time out", szErr)
    End Sub

    <Fact>
    Public Sub TheHandPointerAsksTheEnvironmentAndRefusesAMalformedAnswer()
        Dim szErr As String = "", sAzi As Double, sEle As Double
        FreshExperiment()
        ViWo.Open()
        SetTracker("0 0", "25 -5")
        HandPointer.OnResponse(0)
        Assert.Equal("", HandPointer.GetResponse(sAzi, sEle))
        Assert.Equal({25.0, -5.0}, {sAzi, sEle})
        ' Setting the stored answer directly imitates a malformed reply from the environment.
        ViWo.gszViWoResponse = "garbage"
        Assert.Equal("Wrong response:garbage", HandPointer.GetResponse(sAzi, sEle))
        Assert.Equal(1, HandPointer.CheckOrientation(szErr, 0, 0))
        Assert.Equal("Wrong response from ViWo: garbage", szErr)
        ViWo.gszViWoResponse = ""
        ' With an empty answer and gblnCancel set, GetResponse is expected to report no error.
        gblnCancel = True
        Assert.Equal("", HandPointer.GetResponse(sAzi, sEle))
        ViWo.Close()
    End Sub

End Class
