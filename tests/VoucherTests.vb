Imports DLL_DataManagement

''' <summary>
''' The voucher-item screen: load, add, edit, delete, save and the script conversion.
''' </summary>
Public Class VoucherTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test starts from the constructor's two
    ''' seeded rows and this one "tc" instance.
    ''' </summary>
    Private ReadOnly voucher As New clsDMVoucher("tc", 0)
    Private ReadOnly grd As DataGridView = NewGrid()

    ''' <summary>
    ''' The seeded ids and order values run in opposite directions. So 甲 can only appear before 乙 if
    ''' rows are sorted on voucherItem_order rather than on id.
    ''' </summary>
    Public Sub New()
        Clear("voucher_item")
        Exec("INSERT INTO voucher_item (voucherItem_id, voucherItem_order, voucherItem_name_tc, voucherItem_name_sc, voucherItem_name_en, voucherItem_val) VALUES " &
             "(1, 1, '乙', '乙', 'B', '20.00'), (2, 0, '甲', '甲', 'A', '10.00')")
        ' The grid is bound here, so dv has a view to return before any test calls modifyVoucher.
        voucher.RefreshVoucher(grd)
    End Sub

    ''' <summary>
    ''' The grid's DataSource is read back as a DataView, and edits made through it reach the bound
    ''' table.
    ''' </summary>
    Private ReadOnly Property dv As DataView
        Get
            Return grd.DataSource
        End Get
    End Property

    <Fact>
    Public Sub RefreshVoucherShowsTheStoredVouchersInOrder()
        voucher.RefreshVoucher(grd)

        Assert.Equal("甲|乙", Values(grd.DataSource, "voucherItem_name_tc"))
        ' Of the twelve columns, only three are visible: the traditional-Chinese name, the English
        ' name and the value.
        Assert.Equal(12, grd.ColumnCount)
        Assert.Equal("名稱(中)", grd.Columns("voucherItem_name_tc").HeaderText)
        Assert.Equal("voucherItem_name_tc|voucherItem_name_en|voucherItem_val", String.Join("|", grd.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.DataPropertyName)))
        Assert.Equal("0.00", grd.Columns("voucherItem_val").DefaultCellStyle.Format)
    End Sub

    <Fact>
    Public Sub ModifyVoucherAddsEditsAndDeletesInMemory()
        Dim english As New clsDMVoucher("en", 0)
        Dim grdEnglish As DataGridView = NewGrid()
        english.RefreshVoucher(grdEnglish)
        Dim dvEnglish As DataView = grdEnglish.DataSource

        Assert.Equal("Name(Eng)", grdEnglish.Columns("voucherItem_name_en").HeaderText)
        ' With index -1 the row is added. It takes id 3, one past the highest id 2, and order 2,
        ' next after orders 0 and 1. "12.5" is stored as "12.50".
        Assert.True(english.modifyVoucher(-1, dvEnglish, "ADD", "丙", "丙", "12.5", "C"))
        Dim drNew As DataRow = dvEnglish.Table.Select("voucherItem_name_en = 'C'")(0)
        Assert.Equal("3", drNew("voucherItem_id").ToString)
        Assert.Equal("2", drNew("voucherItem_order").ToString)
        Assert.Equal("12.50", drNew("voucherItem_val").ToString)
        ' The English name may stay empty on more than one item.
        Assert.Empty(Dialogs(Sub() Assert.True(english.modifyVoucher(-1, dvEnglish, "ADD", "丁", "丁", "1", "") And
                                                english.modifyVoucher(-1, dvEnglish, "ADD", "戊", "戊", "1", ""))))

        english.EditMode = True
        ' EDIT picks a row by its position in the sorted view, so index 0 is 甲, the row with order
        ' 0.
        Assert.True(english.modifyVoucher(0, dvEnglish, "EDIT", "甲甲", "甲甲", "7", "AA"))
        Assert.Equal("AA", dvEnglish(0)("voucherItem_name_en"))
        Assert.Equal("7.00", dvEnglish(0)("voucherItem_val"))

        ' Deleting position 0 leaves four rows, whose orders 1 to 4 are renumbered 0 to 3, so the
        ' sequence has no gap.
        Assert.True(english.modifyVoucher(0, dvEnglish, "DEL", "", "", ""))
        Assert.DoesNotContain("AA", Values(dvEnglish, "voucherItem_name_en"))
        Assert.Equal("0|1|2|3", Values(dvEnglish, "voucherItem_order"))
        Assert.True(english.bHasChange())
    End Sub

    <Fact>
    Public Sub ModifyVoucherRefusesBadInputWithItsMessage()

        ' Each case holds a name, an English name, a value and the expected message text. The
        ' second case repeats the seeded name 甲. Zero and negative values get the same message as
        ' text that is not a number.
        Dim cases = {({"", "", "5", "請輸入名稱"}), ({"甲", "C", "5", "名稱重複"}), ({"丙", "C", "0", "算式數值不是數字"}),
                     ({"丙", "C", "-1", "算式數值不是數字"}), ({"丙", "C", "abc", "算式數值不是數字"})}
        For Each c In cases
            Dim bResult As Boolean = True
            Dim texts = Dialogs(Sub() bResult = voucher.modifyVoucher(-1, dv, "ADD", c(0), c(0), c(2), c(1)))
            Assert.False(bResult)
            ' Each refused input must produce exactly one message containing the expected text.
            Assert.Contains(c(3), Assert.Single(texts))
        Next
        ' After every refusal, the view still holds only the two seeded rows and reports no
        ' change.
        Assert.Equal(2, dv.Count)
        Assert.False(voucher.bHasChange())
    End Sub

    <Fact>
    Public Sub SaveVoucherItemWritesEveryChange()
        Assert.False(New clsDMVoucher("tc", 0).bHasChange())
        voucher.modifyVoucher(-1, dv, "ADD", "丙", "丙", "3", "C")
        voucher.EditMode = True
        ' The sorted view is 甲, 乙, 丙, so index 1 edits id 1, and the delete at index 0 removes id
        ' 2.
        voucher.modifyVoucher(1, dv, "EDIT", "乙乙", "乙乙", "21", "BB")
        voucher.modifyVoucher(0, dv, "DEL", "", "", "")

        Assert.True(voucher.saveVoucherItem("staff1"))
        ' IFNULL(update_by, create_by) lets one query check the staff name on both the updated row
        ' and the inserted row.
        Assert.Equal("1:BB:21.00:staff1|3:C:3.00:staff1", Column("SELECT CONCAT_WS(':', voucherItem_id, voucherItem_name_en, voucherItem_val, IFNULL(update_by, create_by)) FROM voucher_item ORDER BY voucherItem_id"))
    End Sub

    <Fact>
    Public Sub SaveVoucherItemMovesNewIDsPastTheDatabase()
        voucher.modifyVoucher(-1, dv, "ADD", "丙", "丙", "3", "C")
        voucher.modifyVoucher(-1, dv, "ADD", "丁", "丁", "4", "D")
        ' Another workstation saves ID 3 in the meantime.
        Exec("INSERT INTO voucher_item (voucherItem_id, voucherItem_order, voucherItem_name_en) VALUES (3, 2, 'elsewhere')")

        ' In memory the new rows hold ids 3 and 4. Id 3 is taken before the save, so the save
        ' moves them to 4 and 5 silently and keeps C before D.
        Assert.Empty(Dialogs(Sub() Assert.True(voucher.saveVoucherItem("staff1"))))
        Assert.Equal("1:B|2:A|3:elsewhere|4:C|5:D", Column("SELECT CONCAT_WS(':', voucherItem_id, voucherItem_name_en) FROM voucher_item ORDER BY voucherItem_id"))
    End Sub

    <Fact>
    Public Sub SaveVoucherItemLeavesNothingWhenAStatementFails()
        voucher.EditMode = True
        voucher.modifyVoucher(1, dv, "EDIT", "乙乙", "乙乙", "21", "BB")
        ' The insert fails after the update ran: the name is too long for its column.
        voucher.modifyVoucher(-1, dv, "ADD", "丙", "丙", "3", New String("x"c, 101))

        Dim bResult As Boolean = True
        Dim texts = Dialogs(Sub() bResult = voucher.saveVoucherItem("staff1"))
        Assert.False(bResult)
        Assert.Contains("儲存失敗", Assert.Single(texts))
        ' Names are listed by id descending, so "A|B" means id 1 kept its old name. The earlier
        ' update was undone along with the failed insert.
        Assert.Equal("A|B", Column("SELECT voucherItem_name_en FROM voucher_item ORDER BY voucherItem_id DESC"))
    End Sub

    <Fact>
    Public Sub TSTransConvertsBetweenScripts()
        ' The second argument names the target script, and "en" returns the text unchanged.
        Assert.Equal("中藥費", voucher.TSTrans("中药费", "tc"))
        Assert.Equal("中药费", voucher.TSTrans("中藥費", "sc"))
        Assert.Equal("中药费", voucher.TSTrans("中药费", "en"))
        Assert.Equal("家庭會員", voucher.TSTrans("家庭会员", "tc"))
    End Sub
End Class
