''' <summary>The item list file: settings and items saved and opened again.</summary>
Public Class TestItemListFile

    <Fact>
    Public Sub SaveThenOpenGivesBackTheSettingsAndTheItems()
        ' GetTempFileName creates an empty file. The temporary folder serves as a non-empty data
        ' directory that reading must restore.
        Dim szFile As String = IO.Path.GetTempFileName(), szDataDir As String = IO.Path.GetTempPath()
        FreshExperiment()
        gvarExp(0).varValue = {"500", "1000"}
        ' Two values each for CF_T and ILD_T give 2 x 2 = 4 items, as the count asserted after
        ' reading shows.
        gvarExp(1).varValue = {"-10", "10"}
        gconstExp(2).varValue = "20"
        gfreqParL(0).sSPLOffset = 7
        DataDirectory.Path(0) = szDataDir
        ExpSuite.Events.OnCreateItemList()
        ItemList.Item(2, "Response Azimuth") = "-45.5"
        ItemList.ItemStatus(2, "") = clsItemList.Status.FinishedOK
        Assert.Equal("", WriteItemListFile(szFile))

        ' The list and the data directory are cleared, so that everything asserted after reading
        ' can only come from the file.
        FreshExperiment()
        ItemList.ItemCount = 0
        DataDirectory.Path(0) = ""
        Assert.Equal("", ReadItemListFile(szFile))
        Assert.Equal(4, ItemList.ItemCount)
        Assert.Equal("1000", ItemList.Item(2, "CF_T"))
        Assert.Equal("-45.5", ItemList.Item(2, "RESPONSE AZIMUTH"))
        Assert.Equal(clsItemList.Status.FinishedOK, ItemList.ItemStatus(2, ""))
        Assert.Equal({"-10", "10"}, gvarExp(1).varValue)
        Assert.Equal("20", gconstExp(2).varValue)
        Assert.Equal(7.0, gfreqParL(0).sSPLOffset)
        Assert.Equal(szDataDir, DataDirectory.Path(0))
    End Sub

    <Fact>
    Public Sub AFileThatIsNoItemListLeavesTheListAsItWas()
        Dim szFile As String = IO.Path.GetTempFileName()
        FreshExperiment()
        ExpSuite.Events.OnCreateItemList()
        IO.File.WriteAllText(szFile, "hello" & vbLf)
        ' A file without the header is refused, and a missing file gives an error containing
        ' "not".
        Assert.Contains("is not an item list file", ReadItemListFile(szFile))
        Assert.Contains("not", ReadItemListFile(szFile & ".missing"))
        ' The header and a single Index column, followed by a row with three fields instead of
        ' one.
        IO.File.WriteAllText(szFile, "[ExpSuite Item List]" & vbLf & "ExpType=0" & vbLf & "[Items]" & vbLf &
                             "Column" & vbTab & "Index" & vbTab & "1" & vbTab & "" & vbTab & "0" & vbTab & "0" & vbLf & "0" & vbTab & "1" & vbTab & "extra" & vbLf)
        Assert.Contains("does not fit the 1 columns", ReadItemListFile(szFile))
        ' After each refused file, the 7 items and columns made by OnCreateItemList are still
        ' there.
        Assert.Equal(7, ItemList.ItemCount)
        Assert.Equal(16, ItemList.ColIndex("Description"))
    End Sub

End Class
