Public Class clsOther

    ''' <summary>
    ''' Adds a column named psField and bound to it. piType 3 gives a drop-down holding psList,
    ''' any other type a text column. piWidth 0 keeps the default width. piSortMode is a
    ''' DataGridViewColumnSortMode: 0 not sortable, 1 sorted by a click on its header.
    ''' </summary>
    Public Sub addColumn(ByVal pgrd As DataGridView, ByVal psCaption As String, ByVal psField As String, ByVal piWidth As Integer, ByVal piType As Integer, ByVal pbVisible As Boolean, ByVal pbReadOnly As Boolean, ByVal piSortMode As Integer, ByVal psFormat As String, ByVal pAlignment As DataGridViewContentAlignment, ByVal psList() As String)

        Dim col As DataGridViewColumn

        If piType = 3 Then
            Dim cboCol As New DataGridViewComboBoxColumn
            If psList IsNot Nothing Then cboCol.Items.AddRange(psList)
            col = cboCol
        Else
            col = New DataGridViewTextBoxColumn
        End If

        col.Name = psField
        col.DataPropertyName = psField
        col.HeaderText = psCaption
        If piWidth > 0 Then col.Width = piWidth
        col.Visible = pbVisible
        col.ReadOnly = pbReadOnly
        col.SortMode = piSortMode
        col.DefaultCellStyle.Format = psFormat
        col.DefaultCellStyle.Alignment = pAlignment

        pgrd.Columns.Add(col)

    End Sub

End Class
