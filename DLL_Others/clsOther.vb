''' <summary>
''' Grid helpers shared by the data-entry screens.
''' </summary>
Public Class clsOther

    ''' <summary>
    ''' Adds a column bound to psDataPropertyName. piKind 4 makes a check-box column, any other
    ''' value a text column. A column already bound to the same field is replaced, so fetching into
    ''' the same grid again does not double its columns. piX and pY are accepted for the callers'
    ''' sake and not used.
    ''' </summary>
    Public Sub addColumn(ByVal pgrd As DataGridView, ByVal psHeader As String, ByVal psDataPropertyName As String, _
                         ByVal piWidth As Integer, ByVal piKind As Integer, ByVal pbVisible As Boolean, ByVal pbReadOnly As Boolean, _
                         Optional ByVal piX As Integer = 0, Optional ByVal psFormat As String = Nothing, _
                         Optional ByVal pAlignment As DataGridViewContentAlignment = DataGridViewContentAlignment.NotSet, _
                         Optional ByVal pY As Object = Nothing)
        Dim col As DataGridViewColumn
        If piKind = 4 Then
            col = New DataGridViewCheckBoxColumn
        Else
            col = New DataGridViewTextBoxColumn
        End If
        col.Name = psDataPropertyName
        col.DataPropertyName = psDataPropertyName
        col.HeaderText = psHeader
        If piWidth > 0 Then col.Width = piWidth
        col.Visible = pbVisible
        col.ReadOnly = pbReadOnly
        If psFormat IsNot Nothing Then col.DefaultCellStyle.Format = psFormat
        col.DefaultCellStyle.Alignment = pAlignment

        pgrd.AutoGenerateColumns = False
        If pgrd.Columns.Contains(psDataPropertyName) Then pgrd.Columns.Remove(psDataPropertyName)
        pgrd.Columns.Add(col)
    End Sub

End Class
