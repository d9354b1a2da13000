''' <summary>A window with a table of results (ResultList).</summary>
Friend Class frmResult

    Public ReadOnly Property ResultList As New clsItemList

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>Empties the table.</summary>
    Public Sub Init()
        ResultList.Reset()
        ResultList.Grid = dgvResults
    End Sub

    ''' <summary>What the items counted in the table are, shown below it.</summary>
    Public Property PostFix As String
        Get
            Return lblPostFix.Text
        End Get
        Set(ByVal value As String)
            lblPostFix.Text = TStr(ResultList.ItemCount) & " items, " & value
        End Set
    End Property

    Public Sub SetOptimalColWidth()
        ResultList.SetOptimalColWidth()
    End Sub

End Class
