''' <summary>The rules of clsItemList that the jobs rest on.</summary>
Public Class TestItemList

    <Fact>
    Public Sub ColumnsByNameInAnyCaseAndMissingColumnsReadEmpty()
        Dim il As New clsItemList
        il.AddCol("Response Azimuth", clsItemList.ItemListFlags.ifNumeric, "deg", 0, 0)
        il.AddCol("ILD_T", clsItemList.ItemListFlags.ifNumeric, "dB", 0, 0)
        il.ItemCount = 3
        ' Column names match in any case, and column 0 is the first column added.
        il.Item(1, "RESPONSE AZIMUTH") = "30"
        Assert.Equal("30", il.Item(1, "response azimuth"))
        Assert.Equal("30", il.Item(1, 0))
        Assert.Equal("", il.Item(1, "TARGET AZIMUTH"))
        ' Writing to a missing column is ignored: it still reads "".
        il.Item(1, "TARGET AZIMUTH") = "5"
        Assert.Equal("", il.Item(1, "TARGET AZIMUTH"))
        ' Shrinking ItemCount keeps the values of the rows that remain.
        il.ItemCount = 2
        Assert.Equal(2, il.ItemCount)
        Assert.Equal("30", il.Item(1, "Response Azimuth"))
    End Sub

    <Fact>
    Public Sub NextItemFinishesTheCurrentItemAndTellsTheEnd()
        Dim il As New clsItemList
        il.AddCol("Index", clsItemList.ItemListFlags.ifIndex, "", 0, 0)
        il.ItemCount = 2
        il.ItemIndex = 0
        ' NextItem returns False while items remain. It marks the current item FinishedOK and
        ' moves on. At the last item it returns True.
        Assert.False(il.NextItem(-1))
        Assert.Equal(1, il.ItemIndex)
        Assert.Equal(clsItemList.Status.FinishedOK, il.ItemStatus(0, ""))
        Assert.Equal(clsItemList.Status.Fresh, il.ItemStatus(1, ""))
        Assert.True(il.NextItem(-1))
        Assert.Equal(clsItemList.Status.FinishedOK, il.ItemStatus(1, ""))
    End Sub

End Class
