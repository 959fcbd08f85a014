Imports DLL_DataManagement

''' <summary>
''' The package screen: prepaid packages of a payment group and the payment items they hold.
''' </summary>
Public Class PackageTests
    ''' <summary>
    ''' xUnit builds a new instance for each test, so the package object and its three grids start
    ''' from the seeded rows; NewGrid gives them a binding context so they fill without a form.
    ''' </summary>
    Private ReadOnly package As New clsDMPackage("tc", 0)
    Private ReadOnly grdItem As DataGridView = NewGrid()
    Private ReadOnly grdPack As DataGridView = NewGrid()
    Private ReadOnly grdDtl As DataGridView = NewGrid()

    Public Sub New()
        ' Seeds two groups, three items (two in group 1), package 1 in group 1 and one detail of
        ' ten 診金; the fetches bind the grids, and the filters then narrow those views to group 1
        ' and package 1.
        Clear("payment_group", "payment_item", "package", "package_detail")
        Exec("INSERT INTO payment_group (payGrp_id, payGrp_order, payGrp_item_name_tc, payGrp_item_name_sc, payGrp_item_name_en) VALUES (1, 0, '標準', '标准', 'Standard'), (2, 1, '長者', '长者', 'Elderly');" &
             "INSERT INTO payment_item (payGrp_id, payItem_id, payItem_order, payItem_name_tc, payItem_name_sc, payItem_name_en) VALUES (1, 1, 0, '診金', '诊金', 'Consult'), (1, 2, 1, '藥費', '药费', 'Herbs'), (2, 1, 0, '診金', '诊金', 'Consult');" &
             "INSERT INTO package (pack_id, payGrp_id, pack_order, pack_name_tc, pack_name_sc, pack_name_en, pack_amt, pack_expiry_dt) VALUES (1, 1, 0, '十次', '十次', 'Ten', '500.00', '2030-12-31');" &
             "INSERT INTO package_detail (pack_id, packDtl_id, payGrp_id, payItem_id, packDtl_order, packDtl_name_tc, packDtl_total_amt) VALUES (1, 0, 1, 1, 0, '診金', 10)")
        package.fetchPayItem(grdItem)
        package.fetchPackage(grdPack)
        package.fetchPackageItem(grdDtl)
        package.filterPayGrp("1")
        package.filterPackage("1")
    End Sub

    ''' <summary>
    ''' Read from the grid on each use, so it follows whichever view the class bound last, such as
    ''' after reloadPackage.
    ''' </summary>
    Private ReadOnly Property dvPack As DataView
        Get
            Return grdPack.DataSource
        End Get
    End Property

    Private ReadOnly Property dvDtl As DataView
        Get
            Return grdDtl.DataSource
        End Get
    End Property

    <Fact>
    Public Sub FetchFilterAndReloadShowWhatTheDatabaseHolds()
        ' A combo box needs a binding context before SelectedValue works off screen; the en
        ' instance shows English names and selects group 1, the lowest order.
        Dim cmb As New ComboBox With {.BindingContext = New BindingContext}
        Call New clsDMPackage("en", 0).fetchPayGrp(cmb)
        Assert.Equal(2, cmb.Items.Count)
        Assert.Equal("payGrp_item_name_en", cmb.DisplayMember)
        Assert.Equal("1", cmb.SelectedValue.ToString)

        Assert.Equal("診金|藥費", Values(grdItem.DataSource, "payItem_name_tc"))
        Assert.Equal("金額", grdPack.Columns("pack_amt").HeaderText)
        Assert.Equal("yyyy/MM/dd", grdPack.Columns("pack_expiry_dt").DefaultCellStyle.Format)
        Assert.Equal("十次", Values(dvPack, "pack_name_tc"))
        Assert.Equal("10", Values(dvDtl, "packDtl_total_amt"))

        ' An empty group filter matches no package and no item; the row inserted directly appears
        ' only after reloadPackage re-reads the table and filter 2 selects it.
        package.filterPayGrp("")
        Assert.Equal(0, dvPack.Count)
        Assert.Equal(0, CType(grdItem.DataSource, DataView).Count)
        Exec("INSERT INTO package (pack_id, payGrp_id, pack_order, pack_name_tc, pack_amt) VALUES (5, 2, 0, '長者套票', '1.00')")
        package.reloadPackage()
        package.filterPayGrp("2")
        Assert.Equal("長者套票", Values(dvPack, "pack_name_tc"))
    End Sub

    <Fact>
    Public Sub FetchPayGrpAndPayItemFollowTheStoredOrders()
        ' Swaps the stored orders, 0 with 1, so the refetched lists come out reversed: sorting
        ' follows the order columns, not the ids.
        Exec("UPDATE payment_group SET payGrp_order = 1 - payGrp_order; UPDATE payment_item SET payItem_order = 1 - payItem_order WHERE payGrp_id = 1")
        Dim cmb As New ComboBox With {.BindingContext = New BindingContext}
        package.fetchPayGrp(cmb)
        package.fetchPayItem(grdItem)
        package.filterPayGrp("1")

        Assert.Equal("長者|標準", String.Join("|", cmb.Items.Cast(Of DataRowView).Select(Function(r) r("payGrp_item_name_tc"))))
        Assert.Equal("藥費|診金", Values(grdItem.DataSource, "payItem_name_tc"))
    End Sub

    <Fact>
    Public Sub ModifyPackAddsEditsAndRefusesBadInput()
        ' After the mode come the Traditional name, Simplified name, amount, expiry as yyyy/MM/dd
        ' and English name; the new package takes id 2, one past package 1, and order 1 within
        ' group 1.
        Assert.True(package.modifyPack(-1, dvPack, "1", "ADD", "五次", "五次", "12.345", "2031/01/31", "Five"))
        Assert.Equal("2:1:12.30:2031-01-31", dvPack(1)("pack_id") & ":" & dvPack(1)("pack_order") & ":" & dvPack(1)("pack_amt") & ":" & CDate(dvPack(1)("pack_expiry_dt")).ToString("yyyy-MM-dd"))

        Dim sYesterday As String = Today.AddDays(-1).ToString("yyyy/MM/dd")
        ' Each case holds the name (passed as both Chinese names), English name, amount, expiry
        ' and expected message: blank name, a Traditional name already used, negative or
        ' non-numeric amount, unparsable date and a past date.
        Dim cases = {({"", "", "5", "2031/01/31", "請輸入名稱"}), ({"十次", "Other", "5", "2031/01/31", "名稱重複"}), ({"三次", "Three", "-1", "2031/01/31", "金額不是數字"}),
                     ({"三次", "Three", "abc", "2031/01/31", "金額不是數字"}), ({"三次", "Three", "5", "notadate", "日期格式錯誤"}), ({"三次", "Three", "5", sYesterday, "結束日期不可小於今日日期"})}
        For Each c In cases
            Dim bResult As Boolean = True
            Assert.Contains(c(4), Assert.Single(Dialogs(Sub() bResult = package.modifyPack(-1, dvPack, "1", "ADD", c(0), c(0), c(2), c(3), c(1)))))
            Assert.False(bResult)
        Next
        ' Zero and today's date fall on the accepted side of the checks above.
        Assert.True(package.modifyPack(-1, dvPack, "1", "ADD", "三次", "三次", "0", Today.ToString("yyyy/MM/dd"), "Three"))
        ' The optional names may stay empty in more than one package.
        Assert.Empty(Dialogs(Sub() Assert.True(package.modifyPack(-1, dvPack, "1", "ADD", "七次", "", "5", "2031/01/31", "") And
                                                package.modifyPack(-1, dvPack, "1", "ADD", "八次", "", "5", "2031/01/31", ""))))

        package.EditMode = True
        Assert.True(package.modifyPack(0, dvPack, "1", "EDIT", "十次", "十次", "450", "2032/06/30", "Ten"))
        Assert.Equal("450.00", dvPack(0)("pack_amt"))
    End Sub

    <Fact>
    Public Sub AddAndRemovePackItemsKeepQuantitiesAndOrders()
        ' The first argument picks the item grid row (0 is 診金, 1 is 藥費), the third the package;
        ' adding 藥費 twice gives one row with quantity 2 and id 1, and adding 診金 raises the seeded
        ' 10 to 11 rather than adding a row.
        Assert.True(package.addPackItem(1, "1", "1", dvDtl))
        Assert.True(package.addPackItem(1, "1", "1", dvDtl))
        Assert.True(package.addPackItem(0, "1", "1", dvDtl))
        Assert.Equal("診金:11:0|藥費:2:1", String.Join("|", dvDtl.Cast(Of DataRowView).Select(Function(r) r("packDtl_name_tc") & ":" & r("packDtl_total_amt") & ":" & r("packDtl_id"))))

        ' Removing row 0 drops it whole, and the remaining row's order closes the gap to 0.
        Assert.True(package.removePackItem(0, dvDtl))
        Assert.Equal("藥費", Values(dvDtl, "packDtl_name_tc"))
        Assert.Equal("0", Values(dvDtl, "packDtl_order"))
    End Sub

    <Fact>
    Public Sub SaveMovesNewIDsPastTheDatabaseAndDeletesDetailsWithTheirPackage()
        package.modifyPack(-1, dvPack, "1", "ADD", "五次", "五次", "250", "2031/01/31", "Five")
        package.filterPackage("2")
        package.addPackItem(1, "1", "2", dvDtl)
        package.filterPackage("1")
        package.addPackItem(1, "1", "1", dvDtl)
        ' Another workstation saves package 2 and detail 1 of package 1 in the meantime.
        Exec("INSERT INTO package (pack_id, payGrp_id, pack_order, pack_name_tc, pack_amt) VALUES (2, 1, 9, 'x', '1.00');" &
             "INSERT INTO package_detail (pack_id, packDtl_id, payGrp_id, payItem_id, packDtl_order, packDtl_total_amt) VALUES (1, 1, 1, 2, 9, 1)")
        Assert.True(package.bHasChange())

        ' The new package moves to 3, past the database's 2, and its detail follows; package 1's
        ' new detail moves to id 2, past the other workstation's 1. CONCAT_WS skips package 2's
        ' NULL English name.
        Assert.True(package.savePackage("staff1"))
        Assert.Equal("1:Ten|2|3:Five", Column("SELECT CONCAT_WS(':', pack_id, pack_name_en) FROM package ORDER BY pack_id"))
        Assert.Equal("250.00:2031-01-31", Column("SELECT CONCAT_WS(':', pack_amt, pack_expiry_dt) FROM package WHERE pack_id = 3"))
        Assert.Equal("1:0:10|1:1:1|1:2:1|3:0:1", Column("SELECT CONCAT_WS(':', pack_id, packDtl_id, packDtl_total_amt) FROM package_detail ORDER BY pack_id, packDtl_id"))

        package.reloadPackage()
        package.filterPackage("1")
        ' Deleting package 1 empties its detail view, and the save then removes every detail of
        ' package 1, including the other workstation's.
        package.modifyPack(0, dvPack, "1", "DEL", "", "", "", "")
        Assert.Equal(0, dvDtl.Count)
        Assert.True(package.savePackage("staff1"))
        Assert.Equal("3", Column("SELECT DISTINCT pack_id FROM package_detail"))
    End Sub

    <Fact>
    Public Sub SaveLeavesTheDatabaseAsItWasWhenAStatementFails()
        ' A new 藥費 detail is queued before the 101-character name makes the save fail; the detail
        ' count staying at 1 shows nothing from that save was kept.
        package.addPackItem(1, "1", "1", dvDtl)
        package.modifyPack(-1, dvPack, "1", "ADD", New String("x"c, 101), "", "1", "2031/01/31", "Long")

        Dim bResult As Boolean = True
        Assert.Contains("儲存失敗", Assert.Single(Dialogs(Sub() bResult = package.savePackage("staff1"))))
        Assert.False(bResult)
        Assert.Equal("1", Column("SELECT COUNT(*) FROM package_detail"))
    End Sub
End Class
