Imports DLL_DataManagement

''' <summary>
''' The shared helpers of clsDM, called as the screens call them.
''' </summary>
Public Class DMTests
    Private ReadOnly clsDM As New clsDM("tc", 0)

    ''' <summary>
    ''' The rows get parent 1, orders from 0 upward and names of n plus the ID. They are then
    ''' accepted, so a later Delete marks a row as deleted instead of removing it.
    ''' </summary>
    Private Function Table(ByVal ParamArray piIDs() As Integer) As DataTable
        Dim dt As New DataTable
        dt.Columns.Add("t_id", GetType(Integer))
        dt.Columns.Add("t_parent", GetType(Integer))
        dt.Columns.Add("t_order", GetType(Integer))
        dt.Columns.Add("t_name")
        For i As Integer = 0 To piIDs.Length - 1
            dt.Rows.Add(piIDs(i), 1, i, "n" & piIDs(i))
        Next
        dt.AcceptChanges()
        Return dt
    End Function

    <Fact>
    Public Sub SelectRowEffectEnablesTheButtonsThatCanMove()
        Dim btnUp As New Button, btnDown As New Button
        ' Each case gives the selected row, the row count, then whether Up and Down should be
        ' enabled. The first row cannot go up and the last cannot go down. A single row or no
        ' selection (-1) enables neither.
        Dim cases = {({0, 3, False, True}), ({1, 3, True, True}), ({2, 3, True, False}), ({0, 1, False, False}), ({-1, 3, False, False})}
        For Each c In cases
            clsDM.selectRowEffect(c(0), c(1), btnUp, btnDown)
            Assert.Equal({c(2), c(3)}, {btnUp.Enabled, btnDown.Enabled})
        Next
    End Sub

    <Fact>
    Public Sub ChangeOrderSwapsTheOrdersAndTheSelectionFollows()
        Dim dv As New DataView(Table(7, 8, 9)) With {.Sort = "t_order"}
        Using frm As New Form
            Dim grd As New DataGridView
            frm.Controls.Add(grd)
            ' The form is shown so the bound grid builds its rows and a current cell can be set.
            frm.Show()
            grd.DataSource = dv
            grd.Columns("t_id").Visible = False
            ' The selected cell is the t_parent column of the row that holds ID 8.
            grd.CurrentCell = grd(1, 1)

            ' Moving up swaps the orders of IDs 8 and 7. The view re-sorts, and the selection
            ' stays on ID 8 in the same column.
            clsDM.changeOrder(grd, "t", True)
            Assert.Equal("8|7|9", Values(dv, "t_id"))
            Assert.Equal("0|1|2", Values(dv, "t_order"))
            Assert.Equal(0, grd.CurrentCell.RowIndex)
            Assert.Equal(1, grd.CurrentCell.ColumnIndex)

            clsDM.changeOrder(grd, "t", False)
            Assert.Equal("7|8|9", Values(dv, "t_id"))
            clsDM.changeOrder(grd, "t", False)
            Assert.Equal("7|9|8", Values(dv, "t_id"))
            Assert.Equal(2, grd.CurrentCell.RowIndex)
        End Using
    End Sub

    <Fact>
    Public Sub MaxItemIDSkipsDeletedAndCountsAddedIDs()
        Assert.Equal("1", clsDM.sMaxItemID(Table(), "t_id"))
        Dim dt As DataTable = Table(3, 7)
        dt.Rows(1).Delete()
        ' The deleted ID 7 still counts, so 8 is returned and a deleted, unsaved ID is not reused.
        ' An empty table gives 1.
        Assert.Equal("8", clsDM.sMaxItemID(dt, "t_id"))
        dt.Rows.Add(9, 1, 2, "new")
        Assert.Equal("10", clsDM.sMaxItemID(dt, "t_id"))
    End Sub

    <Fact>
    Public Sub MaxItemOrderWithinAParentOrOverTheTable()
        Dim dt As DataTable = Table(1, 2, 3)
        dt.Rows.Add(4, 2, 0, "other parent")
        ' The result is the next free order. It is one past the highest within the parent, 0 for a
        ' parent with no rows, and taken over the whole table when no parent is given.
        Assert.Equal(3, clsDM.iMaxItemOrder(dt, "t_order", "t_parent", "1"))
        Assert.Equal(1, clsDM.iMaxItemOrder(dt, "t_order", "t_parent", "2"))
        Assert.Equal(0, clsDM.iMaxItemOrder(dt, "t_order", "t_parent", "5"))
        Assert.Equal(3, clsDM.iMaxItemOrder(dt, "t_order"))
        Assert.Equal(0, clsDM.iMaxItemOrder(Table(), "t_order"))
    End Sub

    <Fact>
    Public Sub StrokesAndPinyinComeFromTheChineseCharacters()
        ' The count comes from the first character only. Text with no Chinese character gives 1.
        Assert.Equal(4, clsDM.iItemStroke("中"))
        Assert.Equal(18, clsDM.iItemStroke("藥材"))
        Assert.Equal(1, clsDM.iItemStroke("a"))
        ' Each Chinese character adds the first letter of its first reading; other characters add
        ' nothing.
        Assert.Equal("zy", clsDM.sItemPinyin("中藥abc"))
        Assert.Equal("", clsDM.sItemPinyin("abc"))
    End Sub

    <Fact>
    Public Sub GetSettingReturnsTheStoredRowsOrAnEmptyTable()
        Clear("setting")
        Exec("INSERT INTO setting (setting_name, setting_value) VALUES ('printer', 'A4'), ('printer', 'A5'), ('clinic', 'X')")
        Dim dt As DataTable = clsDM.getSetting("printer")
        Assert.Equal("A4|A5", Values(dt.DefaultView, "setting_value"))

        ' Renaming the table makes the query fail, which must give an empty table. Finally
        ' restores the name for the other tests that share the database.
        Exec("RENAME TABLE setting TO setting_away")
        Try
            Assert.Equal(0, clsDM.getSetting("printer").Rows.Count)
        Finally
            Exec("RENAME TABLE setting_away TO setting")
        End Try
    End Sub
End Class
