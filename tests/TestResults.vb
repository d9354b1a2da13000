''' <summary>The entries of the result list (Result.Execute) on a small list with known answers;
''' the plots are read from the commands that MATLAB's stand-in logs to matlab.log.</summary>
Public Class TestResults

    ''' <summary>
    ''' The folder where matlab.log is read, shared by all the tests of this class.
    ''' </summary>
    Private Shared ReadOnly szDir As String = AppDomain.CurrentDomain.BaseDirectory

    Private Function MatlabLog() As String
        Return IO.File.ReadAllText(IO.Path.Combine(szDir, "matlab.log"))
    End Function

    ''' <summary>ITD_T 0/500 x ILD_T -10/10 answered -20, 20, -5, 30; a fifth item without answer.</summary>
    Private Sub Answered()
        FreshExperiment()
        gvarExp(1).varValue = {"-10", "10"}
        ' ILD_T -10/10 and ITD_T 0/500 give four items. From the asserts below, rows 0 to 3 are
        ' ILD -10/ITD 0, ILD -10/ITD 500, ILD 10/ITD 0 and ILD 10/ITD 500.
        gvarExp(2).varValue = {"0", "500"}
        gvarExp(11).varValue = {"1"}
        ExpSuite.Events.OnCreateItemList()
        ' The fifth row gets no answer and no FinishedOK status, so it is left out of the plots
        ' and of the bias.
        ItemList.ItemCount = 5
        Dim szAnswers() As String = {"-20", "-5", "20", "30"}
        For lRow As Integer = 0 To 3
            ItemList.Item(lRow, "Response Azimuth") = szAnswers(lRow)
            ItemList.ItemStatus(lRow, "") = clsItemList.Status.FinishedOK
        Next
        ' The plots need this flag set; PlotsNeedMatlabConnected shows that they are refused
        ' without it.
        gblnOutputStable = True
        IO.File.Delete(IO.Path.Combine(szDir, "matlab.log"))
    End Sub

    <Fact>
    Public Sub ThePlotsGetTheAnswersGroupedByTheirCues()
        Answered()
        ' Entries 0, 1, 2, 9 and 3 must each run without any message box.
        Assert.Empty(CatchMsgBoxes(Sub()
                                       Result.Execute(0)
                                       Result.Execute(1)
                                       Result.Execute(2)
                                       Result.Execute(9)
                                       Result.Execute(3)
                                   End Sub))
        Dim szLog As String = MatlabLog()
        ' Grouped by ITD 0, the ILD values -10 and 10 were answered with -20 and 20. Grouped by
        ' ILD -10 below, ITD 0 and 500 were answered with -20 and -5.
        Assert.Contains("PlotTradingRatio([-20;20],[-10;10],'Trading Ratio - ITD: 0 ms','ILD [dB]','ITD: 0 ms', 0,-10,0)", szLog)
        Assert.Contains("PlotTradingRatio([-5;30],[-10;10],'Trading Ratio - ITD: 500 ms','ILD [dB]','ITD: 500 ms', 0,-10,0)", szLog)
        Assert.Contains("PlotTradingRatio([-20;-5],[0;500],'Trading Ratio - ILD: -10 dB','ITD [ms]','ILD: -10 dB', 0,0,0)", szLog)
        Assert.Contains("plot([0,0,0,0],[-20,-5,20,30],'*')", szLog)
        ' 6.25 is the mean of the four answers: (-20 - 5 + 20 + 30) / 4.
        Assert.Contains("plot([;0],[;6.25],'o')", szLog)
        Assert.Contains("close all;", szLog)
    End Sub

    <Fact>
    Public Sub BiasOfTheAnsweredItems()
        Answered()
        ' Show RMS Error takes items with a target azimuth only, which this experiment does not record
        Assert.Single(CatchMsgBoxes(Sub() Result.Execute(7), "No"))
        ' Only the four FinishedOK rows count; the fifth row has no answer.
        Assert.Contains("Bias: 6.25 deg" & vbCrLf & "Valid items: 4", CatchMsgBoxes(Sub() Result.Execute(8)).Single())
        ' An empty list is reported by the bias and by the plots, each with its own wording.
        ItemList.ItemCount = 0
        Assert.Contains("No valid items!", CatchMsgBoxes(Sub() Result.Execute(8)).Single())
        Assert.Contains("No valid items.", CatchMsgBoxes(Sub() Result.Execute(0)).Single())
    End Sub

    <Fact>
    Public Sub PlotsNeedMatlabConnected()
        Answered()
        gblnOutputStable = False
        For Each lEntry As Integer In {0, 1, 2, 9}
            Assert.Contains("Not connected to Output (Matlab)!", CatchMsgBoxes(Sub() Result.Execute(lEntry)).Single())
        Next
    End Sub

    <Fact>
    Public Sub TheAzimuthRangeOfShowRMSErrorIsAskedFor()
        FreshExperiment()
        ' Type 3 with target-azimuth columns added by hand lets Show RMS Error find items.
        glExpType = 3
        ItemList.Reset()
        For Each szCol As String In {"ITD Target Azimuth", "ILD Target Azimuth", "Response Azimuth"}
            ItemList.AddCol(szCol, clsItemList.ItemListFlags.ifNumeric, "deg", 0, 0)
        Next
        ItemList.ItemCount = 2
        For Each lRow As Integer In {0, 1}
            ItemList.Item(lRow, "ITD Target Azimuth") = {"30", "60"}(lRow)
            ItemList.Item(lRow, "ILD Target Azimuth") = {"30", "60"}(lRow)
            ItemList.Item(lRow, "Response Azimuth") = {"35", "70"}(lRow)
            ItemList.ItemStatus(lRow, "") = clsItemList.Status.FinishedOK
        Next
        ' A range of 45 keeps only the target at 30, so the error is 35 - 30 = 5. A range of 90
        ' keeps both: sqrt((5² + 10²) / 2) = sqrt(62.5), about 7.91.
        Assert.Contains("ITD RMS Error:" & vbTab & "5° " & vbTab & "(1 valid items)", AnswerRange("45", "OK").Single())
        Assert.Contains("ITD RMS Error:" & vbTab & "7.91° " & vbTab & "(2 valid items)", AnswerRange("90", "OK").Single())
        ' Cancel in the input box ends the entry without a message box.
        Assert.Empty(AnswerRange("10", "Cancel"))
        ' Keeping the range shown counts both items, so that range reaches the target at 60.
        Assert.Contains("(2 valid items)", AnswerRange(Nothing, "OK").Single())
        glExpType = 0
    End Sub

    ''' <summary>Runs Show RMS Error, typing szRange (Nothing: keeps the one shown) into the input
    ''' box and leaving it by szButton; returns the message boxes.</summary>
    Private Function AnswerRange(ByVal szRange As String, ByVal szButton As String) As List(Of String)
        Dim tmr As New Timer With {.Interval = 50, .Enabled = True}
        AddHandler tmr.Tick, Sub()
                                 Dim frm As frmInputBox = Application.OpenForms.OfType(Of frmInputBox).FirstOrDefault()
                                 If frm Is Nothing OrElse Not frm.Visible Then Exit Sub
                                 ' The timer stops before clicking, so the input box is answered
                                 ' only once.
                                 tmr.Stop()
                                 If szRange IsNot Nothing Then frm.tlpFields.Controls.OfType(Of TextBox).First().Text = szRange
                                 If szButton = "OK" Then frm.btnOK.PerformClick() Else frm.btnCancel.PerformClick()
                             End Sub
        Try
            Return CatchMsgBoxes(Sub() Result.Execute(7))
        Finally
            tmr.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub TrackerOffsetsZeroTheReferenceAndTheTrackerTestRecordsNinePositions()
        Dim ts As Tracker.TrackerSensor
        FreshExperiment()
        ' The head line reads azimuth 20, elevation 0, roll 0, x 0, y 0, z 5. The offsets must
        ' cancel the azimuth to -20 and z to -5.
        SetTracker("20 0 0 0 0 5")
        Dim tmr As New Timer With {.Interval = 50, .Enabled = True}
        ' F3 answers each screen of the offset and tracker-test runs while frmExp is visible.
        AddHandler tmr.Tick, Sub() If Exp.Visible Then PressKey(Keys.F3)
        Assert.Contains("Offset values changed successfully", CatchMsgBoxes(Sub() Result.Execute(4)).Single())
        Assert.Equal(-20.0, gtsTrackerOffset(0).sngA, 3)
        Assert.Equal(-5.0, gtsTrackerOffset(0).sngZ, 3)
        ' Sensor 1 is expected to get the same azimuth offset of -20, although the hand line reads
        ' 0.
        Assert.Equal(-20.0, gtsTrackerOffset(1).sngA, 3)
        Assert.Equal("", Tracker.GetCurrentValues(0, 0, ts))
        Assert.Equal({0.0, 0.0, -85.0}, {Math.Round(ts.sngA, 3), Math.Round(ts.sngZ, 3), CDbl(ts.sngX)})
        SetTracker("25 0")
        ' With the head at 25 and the offset at -20, the tracker test is expected to report A: 5
        ' over nine positions.
        Dim szPositions As String = CatchMsgBoxes(Sub() Result.Execute(5)).Single()
        tmr.Dispose()
        Assert.Contains("#9:", szPositions)
        Assert.Contains("A: 5" & vbTab, szPositions)
    End Sub

End Class
