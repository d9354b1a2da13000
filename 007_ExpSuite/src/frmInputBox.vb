''' <summary>
''' A small modal dialog that asks for a few values. Each field is added with Add; after ShowForm
''' the values are read by index: frmInput(0).
''' </summary>
Friend Class frmInputBox

    Private Class Field
        Public szLabel As String
        Public Flags As VariableFlags
        Public dMin As Double
        Public dMax As Double
        Public txtValue As TextBox
    End Class

    Private ReadOnly mFields As New List(Of Field)

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>Adds a field with its default value; the value is checked by Flags (with dMin, dMax)
    ''' on OK, and vfShowUnit shows the unit beside it.</summary>
    Public Sub Add(ByVal szLabel As String, ByVal Flags As VariableFlags, ByVal szValue As String, ByVal szUnit As String, ByVal dMin As Double, ByVal dMax As Double)
        Dim fld As New Field With {.szLabel = szLabel, .Flags = Flags, .dMin = dMin, .dMax = dMax, .txtValue = New TextBox With {.Text = szValue, .Width = 100}}
        tlpFields.Controls.Add(New Label With {.Text = szLabel, .AutoSize = True, .Anchor = AnchorStyles.Left}, 0, mFields.Count)
        tlpFields.Controls.Add(fld.txtValue, 1, mFields.Count)
        If (Flags And VariableFlags.vfShowUnit) <> 0 Then tlpFields.Controls.Add(New Label With {.Text = szUnit, .AutoSize = True, .Anchor = AnchorStyles.Left}, 2, mFields.Count)
        mFields.Add(fld)
    End Sub

    Public WriteOnly Property SetLeft As Integer
        Set(ByVal value As Integer)
            Me.Left = value
        End Set
    End Property

    Public WriteOnly Property SetTop As Integer
        Set(ByVal value As Integer)
            Me.Top = value
        End Set
    End Property

    ''' <summary>Shows the dialog; True on OK, False when cancelled.</summary>
    Public Function ShowForm(ByVal szTitle As String) As Boolean
        Me.Text = szTitle
        Return Me.ShowDialog() = DialogResult.OK
    End Function

    Default Public ReadOnly Property Item(ByVal lIndex As Integer) As String
        Get
            Return mFields(lIndex).txtValue.Text
        End Get
    End Property

    Private Sub btnOK_Click(sender As Object, e As EventArgs) Handles btnOK.Click
        Dim szError As String = ""
        For Each fld As Field In mFields
            szError &= CheckValue(fld.szLabel, Trim(fld.txtValue.Text), fld.Flags, fld.dMin, fld.dMax)
        Next
        If szError <> "" Then
            MsgBox(szError, MsgBoxStyle.Exclamation, Me.Text)
            Exit Sub
        End If
        Me.DialogResult = DialogResult.OK
    End Sub

End Class
