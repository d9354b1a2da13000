''' <summary>Creating the item list and the stimuli (Create, STIM, MATLAB's stand-in).</summary>
Public Class TestStimuli

    <Fact>
    Public Sub ItemListIsTheFullFactorialOfTheVariables()
        FreshExperiment()
        gvarExp(0).varValue = {"500", "1000"}
        gvarExp(1).varValue = {"-10", "10"}
        ' Three variables with two values each give 2 × 2 × 2 = 8 items.
        gvarExp(11).varValue = {"1", "2"}
        Assert.Equal(0, ExpSuite.Events.OnCreateItemList())
        Assert.Equal(8, ItemList.ItemCount)
        ' Rep_number varies fastest, then ILD_T, then CF_T. Index counts from 1, so the last row,
        ' 7, shows "8".
        Assert.Equal({"500", "-10", "1"}, {ItemList.Item(0, "CF_T"), ItemList.Item(0, "ILD_T"), ItemList.Item(0, "Rep_number")})
        Assert.Equal({"500", "-10", "2"}, {ItemList.Item(1, "CF_T"), ItemList.Item(1, "ILD_T"), ItemList.Item(1, "Rep_number")})
        Assert.Equal({"500", "10", "1"}, {ItemList.Item(2, "CF_T"), ItemList.Item(2, "ILD_T"), ItemList.Item(2, "Rep_number")})
        Assert.Equal({"8", "1000", "10", "2"}, {ItemList.Item(7, "Index"), ItemList.Item(7, "CF_T"), ItemList.Item(7, "ILD_T"), ItemList.Item(7, "Rep_number")})
    End Sub

    <Fact>
    Public Sub AVariableNotSetGivesTheMessageAndTheListStays()
        Dim lResult As Integer
        FreshExperiment()
        ' The first call builds the list from the defaults; the assert below shows that it has 7
        ' items.
        ExpSuite.Events.OnCreateItemList()
        gvarExp(1).varValue = Nothing
        Dim lstBoxes As List(Of String) = CatchMsgBoxes(Sub() lResult = ExpSuite.Events.OnCreateItemList())
        ' The failing call returns 1 and leaves the earlier 7 items in place.
        Assert.Equal(1, lResult)
        Assert.Contains("Variable ILD_T not specified.", lstBoxes.Single())
        Assert.Equal(7, ItemList.ItemCount)
    End Sub

    ''' <summary>RMS level in dB FS of a 16-bit mono WAV file as STIM writes it.</summary>
    Private Function LevelOf(ByVal szFile As String) As Double
        ' The first 44 bytes, the WAV header, are skipped. Each 16-bit sample takes 2 bytes, so
        ' for example 88 bytes of data give 22 samples.
        Dim bData() As Byte = IO.File.ReadAllBytes(szFile), dSum As Double, lCount As Integer = (bData.Length - 44) \ 2
        For lIndex As Integer = 0 To lCount - 1
            ' Each sample is scaled to the range ±1 by 32767 and squared.
            dSum += (BitConverter.ToInt16(bData, 44 + 2 * lIndex) / 32767.0) ^ 2
        Next
        ' 10·log10 of the mean square is the RMS level in dB FS. A square wave at ±32767 gives 0
        ' dB.
        Return 10 * Math.Log10(dSum / lCount)
    End Function

    <Fact>
    Public Sub StimuliAreWrittenUnderTheirNamesWithTheItemsILDAndReused()
        TwoItems()
        Assert.Empty(CatchMsgBoxes(Sub() ExpSuite.Events.OnCreateAllStimuli()))
        For lRow As Integer = 0 To 1
            Dim szLeft As String = IO.Path.Combine(DataDirectory.Path(0), Create.FileName(lRow) & "_L.wav")
            Dim szRight As String = IO.Path.Combine(DataDirectory.Path(0), Create.FileName(lRow) & "_R.wav")
            ' Right minus left level must equal the item's ILD_T. The third argument rounds both
            ' numbers to one decimal place before they are compared.
            Assert.Equal(Val(ItemList.Item(lRow, "ILD_T")), LevelOf(szRight) - LevelOf(szLeft), 1)
        Next
        ' Two items with a left and a right file each give 4 files.
        Assert.Equal(4, IO.Directory.GetFiles(DataDirectory.Path(0)).Length)
        Dim dtWritten As Date = IO.Directory.GetFiles(DataDirectory.Path(0)).Max(Function(f) IO.File.GetLastWriteTimeUtc(f))
        ' A second run leaves the newest write time unchanged, so existing files are reused rather
        ' than written again.
        ExpSuite.Events.OnCreateAllStimuli()
        Assert.Equal(dtWritten, IO.Directory.GetFiles(DataDirectory.Path(0)).Max(Function(f) IO.File.GetLastWriteTimeUtc(f)))
    End Sub

    <Fact>
    Public Sub ALevelAboveZeroOrAnErrorThatMatlabPrintsStopsTheCreation()
        TwoItems()
        ItemList.Item(1, "Level_T") = "3"
        ' The message counts items from 1, so row 1 is item 2.
        Assert.Contains("Level T of item 2 exceeding maximum value: 3 dB FS", CatchMsgBoxes(Sub() ExpSuite.Events.OnCreateAllStimuli()).Single())
        ItemList.Item(1, "Level_T") = "-30"
        ' A CF_T that is not a number makes MATLAB report an error, which stops the creation.
        ItemList.Item(1, "CF_T") = "nonsense"
        Assert.Contains("Matlab cannot proceed", CatchMsgBoxes(Sub() ExpSuite.Events.OnCreateAllStimuli()).Single())
        ' After both stops, the data directory holds two files, one left/right pair.
        Assert.Equal(2, IO.Directory.GetFiles(DataDirectory.Path(0)).Length)
    End Sub

End Class
