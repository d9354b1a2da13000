''' <summary>The output device (its stand-in logs what it gets): connect, stimulate, feedback tone.</summary>
Public Class TestOutput

    Private ReadOnly szLog As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "output.log")

    Private Function OutputLog() As String
        ' A missing log reads as "", so DoesNotContain works even when nothing was logged after
        ' the deletion.
        Return If(IO.File.Exists(szLog), IO.File.ReadAllText(szLog), "")
    End Function

    ''' <summary>Connected, with a two-item list.</summary>
    Private Sub Connected()
        TwoItems()
        glPreStimBreak = 10
        glInterStimBreak = 10
        Main.mnuConnect.PerformClick()
        ' The log is removed after connecting, so that each test sees only its own commands.
        IO.File.Delete(szLog)
    End Sub

    <Fact>
    Public Sub ConnectNeedsAChannelForEachEarAndDisconnectCloses()
        Connected()
        Assert.True(gblnOutputStable)
        Assert.True(gblnConnectLeft And gblnConnectRight)
        Assert.Equal("Connected", Main.lblConnection.Text)
        Main.mnuDisconnect.PerformClick()
        Assert.False(gblnOutputStable)
        Assert.Equal("Disconnected", Main.lblConnection.Text)
        ' Without a right channel, Connect shows a message and leaves the right side unconnected.
        gfreqParR = Nothing
        Assert.Contains("Define a channel in Settings/Signal", CatchMsgBoxes(Sub() Main.mnuConnect.PerformClick()).Single())
        Assert.False(gblnConnectRight)
        Main.mnuDisconnect.PerformClick()
    End Sub

    <Fact>
    Public Sub StimulateSelectedSendsTheVolumesAndTheItemsFiles()
        Connected()
        ' The expected volumes fit 100 minus the SPL offset: offset 10 gives 90 on channel 0, and
        ' offset 20 gives 80 on channel 1.
        gfreqParL(0).sSPLOffset = 10
        gfreqParR(0).sSPLOffset = 20
        ItemList.ItemIndex = 1
        Assert.Empty(CatchMsgBoxes(Sub() Main.mnuStimulateSelected.PerformClick()))
        Dim szLines() As String = Split(OutputLog(), vbLf)
        Assert.Contains(szLines, Function(s) s.EndsWith("Send /DAC/SetVol/0 90"))
        Assert.Contains(szLines, Function(s) s.EndsWith("Send /DAC/SetVol/1 80"))
        ' The Load line names both the _L and _R files of item index 1.
        Assert.Contains(szLines, Function(s) s.Contains("Load left") And s.Contains(Create.FileName(1) & "_L.wav") And s.Contains(Create.FileName(1) & "_R.wav"))
        Assert.Contains(szLines, Function(s) s.EndsWith("Answer /Ready"))
        ' The status counts items from 1, so index 1 reads "Item 2".
        Assert.Equal("Item 2 stimulated", Main.lblStatus.Text)
        Main.mnuDisconnect.PerformClick()
    End Sub

    <Fact>
    Public Sub StimulateAllPlaysEveryItemInOrderAndStopCancels()
        Connected()
        Main.mnuStimulateAll.PerformClick()
        ' Every item is loaded once, in the order of the list.
        Dim szLoads() As String = Split(OutputLog(), vbLf).Where(Function(s) s.Contains("Load left")).ToArray()
        Assert.Equal(2, szLoads.Length)
        Assert.Contains(Create.FileName(0) & "_L.wav", szLoads(0))
        Assert.Contains(Create.FileName(1) & "_L.wav", szLoads(1))
        IO.File.Delete(szLog)
        ' A 2000 break with Stop after 300 ms makes Stop arrive before the first Load, so the log
        ' stays absent.
        glPreStimBreak = 2000
        Dim tmrStop As New Timer With {.Interval = 300, .Enabled = True}
        AddHandler tmrStop.Tick, Sub() Main.mnuStop.PerformClick()
        Main.mnuStimulateAll.PerformClick()
        tmrStop.Dispose()
        Assert.DoesNotContain("Load left", OutputLog())
        Main.mnuDisconnect.PerformClick()
    End Sub

    <Fact>
    Public Sub ANegativeSPLOffsetIsRefused()
        Connected()
        gfreqParL(0).sSPLOffset = -5
        ' A negative offset is refused before anything is loaded.
        Assert.Contains("Amplitude SPL offsets must not be negative", CatchMsgBoxes(Sub() Main.mnuStimulateSelected.PerformClick()).Single())
        Assert.DoesNotContain("Load", OutputLog())
        Main.mnuDisconnect.PerformClick()
    End Sub

    <Fact>
    Public Sub TheWarningTonePlaysFromTheResultListAtTheSignalAmplitude()
        Connected()
        gfreqParL(0).sAmp = -20
        gfreqParR(0).sAmp = -30
        ' Entry 6 of the result list plays the warning tone at the signal amplitude: -20 and -30
        ' dB FS give volumes 80 and 70. Its file name carries the sampling rate, 96000 with the
        ' defaults.
        Assert.Empty(CatchMsgBoxes(Sub() Result.Execute(6)))
        Assert.Contains("Send /DAC/SetVol/0 80", OutputLog())
        Assert.Contains("Send /DAC/SetVol/1 70", OutputLog())
        Assert.Contains("outsidereference96000.wav", OutputLog())
        gfreqParL(0).sAmp = 5
        Assert.Contains("too high: 5 / -30 dB FS", CatchMsgBoxes(Sub() Result.Execute(6)).Single())
        ' No tone file exists for 44100, so its name is reported.
        glSamplingRate = 44100
        Assert.Contains("Feedback file 'outsidereference44100.wav' not existing!", CatchMsgBoxes(Sub() Result.Execute(6)).Single())
        Main.mnuDisconnect.PerformClick()
        Assert.Contains("Not connected to output!", CatchMsgBoxes(Sub() Result.Execute(6)).Single())
    End Sub

End Class
