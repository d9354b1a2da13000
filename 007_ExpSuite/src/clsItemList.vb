''' <summary>
''' A list of items (rows) with named columns. Cells hold text; a column is found by its name in any
''' letter case, and a column that the list lacks reads as "". A grid (Grid) shows the list.
''' </summary>
Public Class clsItemList

    <Flags()> Public Enum ItemListFlags
        ifIndex = 1
        ifNumeric = 2
        ifString = 4
        ifInteger = 8
        ifNegative = 16
        ifMinimumDefined = 32
        ifMin = ifMinimumDefined
        ifMaximumDefined = 64
        ifMax = ifMaximumDefined
    End Enum

    Public Enum Status
        Fresh = 0
        Processing = 1
        FinishedOK = 2
    End Enum

    Private Class Column
        Public szName As String
        Public Flags As ItemListFlags
        Public szUnit As String
        Public dMin As Double
        Public dMax As Double
    End Class

    Private ReadOnly mCols As New List(Of Column)
    Private ReadOnly mRows As New List(Of String())
    Private ReadOnly mStatus As New List(Of Status)
    Private mlItemIndex As Integer
    Private WithEvents mGrid As DataGridView

    ''' <summary>Removes all columns and items.</summary>
    Public Sub Reset()
        mCols.Clear()
        mRows.Clear()
        mStatus.Clear()
        mlItemIndex = 0
        RefreshGrid()
    End Sub

    Public Sub AddCol(ByVal szName As String, ByVal Flags As ItemListFlags, ByVal szUnit As String, ByVal dMin As Double, ByVal dMax As Double)
        mCols.Add(New Column With {.szName = szName, .Flags = Flags, .szUnit = szUnit, .dMin = dMin, .dMax = dMax})
        For lRow As Integer = 0 To mRows.Count - 1
            mRows(lRow) = mRows(lRow).Concat({""}).ToArray()
        Next
        RefreshGrid()
    End Sub

    ''' <summary>Index of the column with that name in any letter case, -1 when absent.</summary>
    Public Function ColIndex(ByVal szName As String) As Integer
        Return mCols.FindIndex(Function(c) String.Compare(c.szName, szName, True) = 0)
    End Function

    ''' <summary>Number of items; setting it adds empty items or removes the last ones.</summary>
    Public Property ItemCount As Integer
        Get
            Return mRows.Count
        End Get
        Set(ByVal value As Integer)
            Do While mRows.Count > value
                mRows.RemoveAt(mRows.Count - 1)
                mStatus.RemoveAt(mStatus.Count - 1)
            Loop
            Do While mRows.Count < value
                mRows.Add(Enumerable.Repeat("", mCols.Count).ToArray())
                mStatus.Add(Status.Fresh)
            Loop
            If mlItemIndex >= value Then mlItemIndex = 0
            RefreshGrid()
        End Set
    End Property

    Public Property Item(ByVal lRow As Integer, ByVal szCol As String) As String
        Get
            Return Item(lRow, ColIndex(szCol))
        End Get
        Set(ByVal value As String)
            Item(lRow, ColIndex(szCol)) = value
        End Set
    End Property

    Public Property Item(ByVal lRow As Integer, ByVal lCol As Integer) As String
        Get
            If lCol < 0 OrElse lCol >= mCols.Count Then Return ""
            Return mRows(lRow)(lCol)
        End Get
        Set(ByVal value As String)
            If lCol < 0 OrElse lCol >= mCols.Count Then Exit Property
            mRows(lRow)(lCol) = value
            If mGrid IsNot Nothing Then mGrid.InvalidateCell(lCol, lRow)
        End Set
    End Property

    ''' <summary>The current item.</summary>
    Public Property ItemIndex As Integer
        Get
            Return mlItemIndex
        End Get
        Set(ByVal value As Integer)
            mlItemIndex = value
            If mGrid IsNot Nothing AndAlso value < mGrid.RowCount AndAlso mGrid.ColumnCount > 0 Then mGrid.CurrentCell = mGrid.Rows(value).Cells(0)
        End Set
    End Property

    ''' <summary>Status of an item; szNote is shown with it in the grid's row header.</summary>
    Public Property ItemStatus(ByVal lRow As Integer, ByVal szNote As String) As Status
        Get
            Return mStatus(lRow)
        End Get
        Set(ByVal value As Status)
            mStatus(lRow) = value
            If mGrid IsNot Nothing AndAlso lRow < mGrid.RowCount Then
                mGrid.Rows(lRow).HeaderCell.Value = If(value = Status.Fresh, "", If(value = Status.Processing, ">", "OK")) & If(szNote = "", "", " " & szNote)
            End If
        End Set
    End Property

    ''' <summary>Ends the current item (FinishedOK) and goes to item lIndex, -1 for the next one.
    ''' Returns True when there is no next item.</summary>
    Public Function NextItem(ByVal lIndex As Integer) As Boolean
        ItemStatus(mlItemIndex, "") = Status.FinishedOK
        If lIndex < 0 Then lIndex = mlItemIndex + 1
        If lIndex >= mRows.Count Then Return True
        ItemIndex = lIndex
        Return False
    End Function

    ''' <summary>The grid that shows the list.</summary>
    Public Property Grid As DataGridView
        Get
            Return mGrid
        End Get
        Set(ByVal value As DataGridView)
            mGrid = value
            mGrid.VirtualMode = True
            mGrid.AllowUserToAddRows = False
            RefreshGrid()
        End Set
    End Property

    Public Sub SetOptimalColWidth()
        If mGrid IsNot Nothing Then mGrid.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.AllCells)
    End Sub

    Private Sub RefreshGrid()
        Dim lCol As Integer
        If mGrid Is Nothing Then Exit Sub
        mGrid.RowCount = 0
        mGrid.ColumnCount = mCols.Count
        For lCol = 0 To mCols.Count - 1
            mGrid.Columns(lCol).HeaderText = mCols(lCol).szName & If(mCols(lCol).szUnit = "", "", " [" & mCols(lCol).szUnit & "]")
            mGrid.Columns(lCol).SortMode = DataGridViewColumnSortMode.NotSortable
        Next
        If mCols.Count > 0 Then mGrid.RowCount = mRows.Count
        For lRow As Integer = 0 To mRows.Count - 1
            If mStatus(lRow) <> Status.Fresh Then ItemStatus(lRow, "") = mStatus(lRow)
        Next
    End Sub

    Private Sub mGrid_CellValueNeeded(sender As Object, e As DataGridViewCellValueEventArgs) Handles mGrid.CellValueNeeded
        If e.RowIndex < mRows.Count AndAlso e.ColumnIndex < mCols.Count Then e.Value = mRows(e.RowIndex)(e.ColumnIndex)
    End Sub

    Private Sub mGrid_CellValuePushed(sender As Object, e As DataGridViewCellValueEventArgs) Handles mGrid.CellValuePushed
        mRows(e.RowIndex)(e.ColumnIndex) = If(e.Value Is Nothing, "", CStr(e.Value))
    End Sub

    ''' <summary>Writes the columns and items, one line each, tab separated; each item line starts
    ''' with its status.</summary>
    Public Sub Save(ByVal sw As IO.TextWriter)
        For Each col As Column In mCols
            sw.WriteLine("Column" & vbTab & col.szName & vbTab & TStr(col.Flags) & vbTab & col.szUnit & vbTab & TStr(col.dMin) & vbTab & TStr(col.dMax))
        Next
        For lRow As Integer = 0 To mRows.Count - 1
            sw.WriteLine(TStr(mStatus(lRow)) & vbTab & Join(mRows(lRow), vbTab))
        Next
    End Sub

    ''' <summary>Reads what Save wrote; the list stays as it was unless all lines read. Returns ""
    ''' or an error text.</summary>
    Public Function Load(ByVal szLines As List(Of String)) As String
        Dim cols As New List(Of Column), rows As New List(Of String()), stat As New List(Of Status), szCols() As String
        For Each szLine As String In szLines
            szCols = Split(szLine, vbTab)
            If szCols(0) = "Column" AndAlso szCols.Length = 6 Then
                cols.Add(New Column With {.szName = szCols(1), .Flags = CType(Val(szCols(2)), ItemListFlags), .szUnit = szCols(3), .dMin = Val(szCols(4)), .dMax = Val(szCols(5))})
            ElseIf szCols.Length = cols.Count + 1 AndAlso IsNumeric(szCols(0)) Then
                stat.Add(CType(Val(szCols(0)), Status))
                rows.Add(szCols.Skip(1).ToArray())
            Else
                Return "Item list: line '" & szLine & "' does not fit the " & TStr(cols.Count) & " columns."
            End If
        Next
        Reset()
        mCols.AddRange(cols)
        mRows.AddRange(rows)
        mStatus.AddRange(stat)
        RefreshGrid()
        Return ""
    End Function

End Class
