Imports DLL_DataManagement

''' <summary>
''' The payment screen: groups, methods, items, discounts, tax rates and patient moves.
''' </summary>
Public Class PaymentTests
    ''' <summary>
    ''' A fresh instance per test; dtTax is built here and handed to bHasChange and savePayment as
    ''' the tax rows to compare and write.
    ''' </summary>
    Private ReadOnly payment As New clsDMPayment("tc", 0)
    Private ReadOnly grdGrp As DataGridView = NewGrid()
    Private ReadOnly grdMethod As DataGridView = NewGrid()
    Private ReadOnly grdItem As DataGridView = NewGrid()
    Private ReadOnly grdDisc As DataGridView = NewGrid()
    Private ReadOnly dtTax As New DataTable

    Public Sub New()
        ' Patients 1 and 2 sit in group 2 and patient 3 in none; group 1 has a five-off and a 15
        ' percent discount, group 2 a ten-off one.
        Clear("payment_group", "payment_method", "payment_item", "payment_discount", "patient", "tax_rate")
        Exec("INSERT INTO payment_group (payGrp_id, payGrp_order, payGrp_item_name_tc, payGrp_item_name_sc, payGrp_item_name_en) VALUES (1, 0, '標準', '标准', 'Standard'), (2, 1, '長者', '长者', 'Elderly');" &
             "INSERT INTO payment_method (payMethod_id, payMethod_order, payMethod_name_tc, payMethod_name_sc, payMethod_name_en) VALUES (1, 0, '現金', '现金', 'Cash');" &
             "INSERT INTO payment_item (payGrp_id, payItem_id, payItem_order, payItem_name_tc, payItem_name_sc, payItem_name_en, payItem_type, payItem_cost, payItem_default) VALUES (1, 1, 0, '診金', '诊金', 'Consult', '診金', 100, TRUE), (2, 1, 0, '診金', '诊金', 'Consult', '診金', 80, TRUE);" &
             "INSERT INTO payment_discount (payGrp_id, payDisct_id, payDisct_order, payDisct_name_tc, payDisct_name_sc, payDisct_name_en, payDisct_formula, payDisct_val) VALUES (1, 1, 0, '減五元', '减五元', 'Five off', '-', 5), (1, 2, 1, '八五折', '八五折', 'Fifteen percent', '*', 0.15), (2, 1, 0, '長者', '长者', 'Senior', '-', 10);" &
             "INSERT INTO patient VALUES (1, 'A', 2), (2, 'B', 2), (3, 'C', NULL);" &
             "INSERT INTO tax_rate VALUES (1, 'VAT', 0.05)")
        ' In both setups refreshTransferPat runs after the four fetches and before any transfer.
        payment.fetchPayGrp(grdGrp)
        payment.fetchPaydbPayMethod(grdMethod)
        payment.fetchPayItem(grdItem)
        payment.fetchPayDisc(grdDisc)
        payment.refreshTransferPat()
        payment.filterPayGrp("1")
        ' dtTax repeats the seeded tax row; AcceptChanges marks it unchanged, so bHasChange(dtTax,
        ' True) stays false until a test edits it.
        dtTax.Columns.Add("taxRate_id", GetType(Integer))
        dtTax.Columns.Add("taxRate_name")
        dtTax.Columns.Add("taxRate_val", GetType(Decimal))
        dtTax.Rows.Add(1, "VAT", 0.05)
        dtTax.AcceptChanges()
    End Sub

    Private Function dv(ByVal grd As DataGridView) As DataView
        Return grd.DataSource
    End Function

    <Fact>
    Public Sub FetchFilterAndReloadShowWhatTheDatabaseHolds()
        ' Discounts display by formula: '-' with 5 gives -5.00 and '*' with 0.15 gives 15.0%;
        ' costs show two decimals and the default flag is a check box column.
        Assert.Equal("標準|長者", Values(dv(grdGrp), "payGrp_item_name_tc"))
        Assert.Equal("類別", grdGrp.Columns("payGrp_item_name_tc").HeaderText)
        Assert.Equal("現金", Values(dv(grdMethod), "payMethod_name_tc"))
        Assert.IsType(Of DataGridViewCheckBoxColumn)(grdItem.Columns("payItem_default"))
        Assert.IsType(Of DataGridViewTextBoxColumn)(grdItem.Columns("payItem_cost"))
        Assert.Equal("100.00", Values(dv(grdItem), "payItem_cost"))
        Assert.Equal("-5.00|15.0%", Values(dv(grdDisc), "payDisct_forVal"))
        Assert.False(payment.bHasChange(dtTax, True))

        ' The inserted discount appears after reloadPayment, last by its order 2, as 50.0%, and a
        ' reload alone counts as no change; group 2's filter then shows its own ten-off discount.
        Exec("INSERT INTO payment_discount (payGrp_id, payDisct_id, payDisct_order, payDisct_name_tc, payDisct_formula, payDisct_val) VALUES (1, 3, 2, '半價', '*', 0.5)")
        payment.reloadPayment()
        Assert.Equal("-5.00|15.0%|50.0%", Values(dv(grdDisc), "payDisct_forVal"))
        Assert.False(payment.bHasChange(dtTax, True))
        payment.filterPayGrp("2")
        Assert.Equal("-10.00", Values(dv(grdDisc), "payDisct_forVal"))
    End Sub

    <Fact>
    Public Sub ModifyGroupAndMethodFillBothScriptsAndRefuseBlankOrUsedNames()
        ' Takes the row index, a Chinese name in either script, the English name, the view and the
        ' mode; 中药组 is stored as 中藥組 and 中药组, with id 3 and order 2 after the seeded groups.
        Assert.True(payment.modifyPayGrp(-1, "中药组", "Herb", dv(grdGrp), "ADD"))
        Assert.Equal("3:2:中藥組:中药组", dv(grdGrp)(2)("payGrp_id") & ":" & dv(grdGrp)(2)("payGrp_order") & ":" & dv(grdGrp)(2)("payGrp_item_name_tc") & ":" & dv(grdGrp)(2)("payGrp_item_name_sc"))
        ' Duplicates are caught across scripts: 标准 matches the seeded 標準. A name of spaces counts
        ' as blank.
        Assert.Contains("類別重複", Assert.Single(Dialogs(Sub() payment.modifyPayGrp(-1, "标准", "Other", dv(grdGrp), "ADD"))))
        Assert.Contains("請輸入類別", Assert.Single(Dialogs(Sub() payment.modifyPayGrp(-1, " ", "Other", dv(grdGrp), "ADD"))))

        ' Methods keep the same rules, and an empty English name is refused as well.
        Assert.True(payment.modifyPayMethod(-1, "信用咭", "Card", dv(grdMethod), "ADD"))
        Assert.Equal("2:1", dv(grdMethod)(1)("payMethod_id") & ":" & dv(grdMethod)(1)("payMethod_order"))
        Assert.Contains("方法重複", Assert.Single(Dialogs(Sub() payment.modifyPayMethod(-1, "现金", "Money", dv(grdMethod), "ADD"))))
        Assert.Contains("請輸入方法", Assert.Single(Dialogs(Sub() payment.modifyPayMethod(-1, "支票", "", dv(grdMethod), "ADD"))))

        payment.EditMode = True
        ' Editing converts Simplified input to Traditional; deleting group 1 empties the item and
        ' discount views filtered to it and renumbers the two remaining groups 0 and 1.
        Assert.True(payment.modifyPayGrp(0, "标准组", "Standard", dv(grdGrp), "EDIT"))
        Assert.Equal("標準組", dv(grdGrp)(0)("payGrp_item_name_tc"))
        Assert.True(payment.modifyPayGrp(0, "標準組", "Standard", dv(grdGrp), "DEL"))
        Assert.Equal(0, dv(grdItem).Count)
        Assert.Equal(0, dv(grdDisc).Count)
        Assert.Equal("長者|中藥組", Values(dv(grdGrp), "payGrp_item_name_tc"))
        Assert.Equal("0|1", Values(dv(grdGrp), "payGrp_order"))
    End Sub

    <Fact>
    Public Sub ModifyPayItemKeepsWhatTheTypeUsesAndChecksThePrice()
        ' Adds to group 1 with one name for all three scripts, varying only type, herb cost
        ' setting, default days and price.
        Dim modify = Function(sName As String, sType As String, sHerb As String, sDays As String, sPrice As String) _
                         payment.modifyPayItem(-1, dv(grdItem), "1", "ADD", sName, sName, True, True, sType, sHerb, sDays, sPrice, False, 0, sName)
        Assert.True(modify("藥一", "藥費", "配藥價", "3", "10"))
        Assert.True(modify("藥二", "藥費", "每劑", "3", "10"))
        Assert.True(modify("藥三", "診金連藥費", "每劑", "3", "10"))
        Assert.True(modify("藥四", "名貴藥材", "每劑", "3", "10"))
        Assert.True(modify("藥五", "附加藥費", "每劑", "3", "10"))
        Assert.True(modify("藥六", "額外藥費", "每劑", "3", "10"))
        ' Each type keeps some fields: days survive only for 診金連藥費, 名貴藥材 keeps neither setting nor
        ' price, 附加藥費 keeps the setting but not the price, and 藥費 keeps the price with 每劑 but not
        ' with 配藥價. Skip(1) leaves out the seeded 診金; new ids run 2 to 7.
        Assert.Equal("藥一:配藥價::|藥二:每劑::10|藥三:每劑:3:10|藥四:::|藥五:每劑::|藥六:每劑::10",
                     String.Join("|", dv(grdItem).Cast(Of DataRowView).Skip(1).Select(Function(r) r("payItem_name_tc") & ":" & r("payItem_herb_cost_setting").ToString & ":" & r("payItem_herb_day").ToString & ":" & r("payItem_cost").ToString)))
        Assert.Equal("2|3|4|5|6|7", String.Join("|", dv(grdItem).Cast(Of DataRowView).Skip(1).Select(Function(r) r("payItem_id").ToString)))

        ' Zero days are refused like non-numeric ones, and a negative price like a non-numeric
        ' one.
        Dim cases = {({"診金連藥費", "0", "10", "預設天數不是數字"}), ({"診金連藥費", "x", "10", "預設天數不是數字"}), ({"診金", "", "-1", "金額不是數字"}), ({"藥費", "", "abc", "金額不是數字"})}
        For Each c In cases
            Dim bResult As Boolean = True
            Assert.Contains(c(3), Assert.Single(Dialogs(Sub() bResult = modify("藥七", c(0), "每劑", c(1), c(2)))))
            Assert.False(bResult)
        Next
        Assert.Contains("名稱重複", Assert.Single(Dialogs(Sub() modify("診金", "診金", "", "", "5"))))

        ' Ids and orders count within a group: group 2 already holds item 1 at order 0, so
        ' Follow-up gets 2 and 1; it is read through the table because the view is still filtered
        ' to group 1.
        Assert.True(payment.modifyPayItem(-1, dv(grdItem), "2", "ADD", "覆診", "复诊", False, True, "診金", "", "", "50", False, 0, "Follow-up"))
        Assert.Equal("2:1", dv(grdItem).Table.Select("payItem_name_en = 'Follow-up'")(0)("payItem_id") & ":" & dv(grdItem).Table.Select("payItem_name_en = 'Follow-up'")(0)("payItem_order"))
    End Sub

    <Fact>
    Public Sub ModifyPayDiscTakesAnAmountOrAPercentage()
        ' An amount discount keeps its value, while a percentage entered as 10 is stored as 0.1
        ' and shown as 10.0%; new ids 3 and 4 follow the seeded two.
        Assert.True(payment.modifyPayDisc(-1, dv(grdDisc), "1", "ADD", "減十元", "减十元", "-", "10", "Ten off"))
        Assert.True(payment.modifyPayDisc(-1, dv(grdDisc), "1", "ADD", "九折", "九折", "*", "10", "Ten percent"))
        Assert.Equal("-10.00:-:10:3|10.0%:*:0.1:4", String.Join("|", dv(grdDisc).Cast(Of DataRowView).Skip(2).Select(Function(r) r("payDisct_forVal") & ":" & r("payDisct_formula") & ":" & CDbl(r("payDisct_val")) & ":" & r("payDisct_id"))))

        ' A negative amount is refused; a percentage above 100 or not a number gets the range
        ' message, while 100 itself passes in the edit below.
        Dim cases = {({"-", "-1", "算式數值不是數字或不可小於零"}), ({"*", "101", "不可超出範圍"}), ({"*", "abc", "不可超出範圍"})}
        For Each c In cases
            Dim bResult As Boolean = True
            Assert.Contains(c(2), Assert.Single(Dialogs(Sub() bResult = payment.modifyPayDisc(-1, dv(grdDisc), "1", "ADD", "新", "新", c(0), c(1), "New"))))
            Assert.False(bResult)
        Next

        ' The edit turns row 0 from an amount into a percentage; deleting it renumbers the other
        ' three 0 to 2.
        payment.EditMode = True
        Assert.True(payment.modifyPayDisc(0, dv(grdDisc), "1", "EDIT", "減五元", "减五元", "*", "100", "Five off"))
        Assert.Equal("100.0%", dv(grdDisc)(0)("payDisct_forVal"))
        Assert.True(payment.modifyPayDisc(0, dv(grdDisc), "1", "DEL", "", "", "", ""))
        Assert.Equal("0|1|2", Values(dv(grdDisc), "payDisct_order"))
    End Sub

    <Fact>
    Public Sub TransferPatientQueuesTheMoveAndSaveRetiresTheGroup()
        ' Group 1 holds no patients, so its transfer asks nothing; group 2 holds two, so a dialog
        ' asks for a target group, with btnCancel giving False and btnOK True.
        Assert.Equal(0, Dialogs(Sub() Assert.True(payment.bTransferPatient("1", dv(grdGrp)))).Count)

        Dim bResult As Boolean = True
        Dim texts = Dialogs(Sub() bResult = payment.bTransferPatient("2", dv(grdGrp)), Sub(frm) CType(frm.Controls("btnCancel"), Button).PerformClick())
        Assert.False(bResult)
        texts = Dialogs(Sub() bResult = payment.bTransferPatient("2", dv(grdGrp)), Sub(frm) CType(frm.Controls("btnOK"), Button).PerformClick())
        Assert.True(bResult)
        Assert.Contains("選擇類別", Assert.Single(texts))

        ' Deleting group 2 and saving moves its patients to group 1, leaves patient 3's NULL (read
        ' back as empty), keeps the group row with status 0 and removes its items.
        payment.modifyPayGrp(1, "長者", "Elderly", dv(grdGrp), "DEL")
        Assert.True(payment.savePayment("staff1", Nothing, Nothing, dtTax, True))
        Assert.Equal("1|1|", Column("SELECT payGrp_id FROM patient ORDER BY patient_id"))
        Assert.Equal("1:1|2:0", Column("SELECT CONCAT(payGrp_id, ':', payGrp_status) FROM payment_group ORDER BY payGrp_id"))
        Assert.Equal("1", Column("SELECT DISTINCT payGrp_id FROM payment_item"))
    End Sub

    <Fact>
    Public Sub TransferPatientWithOneGroupLeftMovesToNoGroup()
        Exec("UPDATE payment_group SET payGrp_status = 0 WHERE payGrp_id = 1")
        ' With group 1 at status 0 the fresh instance lists only group 2, at row 0; the other
        ' fetches use throwaway grids.
        Dim lastGroup As New clsDMPayment("en", 0)
        Dim grd As DataGridView = NewGrid()
        lastGroup.fetchPayGrp(grd)
        lastGroup.fetchPaydbPayMethod(NewGrid())
        lastGroup.fetchPayItem(NewGrid())
        lastGroup.fetchPayDisc(NewGrid())
        lastGroup.refreshTransferPat()

        ' With no other group to move to, the transfer asks nothing, and the save leaves all three
        ' patients without a group.
        Assert.Equal(0, Dialogs(Sub() Assert.True(lastGroup.bTransferPatient("2", dv(grd)))).Count)
        lastGroup.modifyPayGrp(0, "長者", "Elderly", dv(grd), "DEL")
        Assert.True(lastGroup.savePayment("staff1", Nothing, Nothing, dtTax, True))
        Assert.Equal("||", Column("SELECT IFNULL(payGrp_id, '') FROM patient ORDER BY patient_id"))
    End Sub

    <Fact>
    Public Sub SaveWritesEachTableAndMovesNewGroupAndMethodIDsPastTheDatabase()
        ' Group 3 gets an item and a discount, then a method and tax changes are queued; the group
        ' 3 inserted below clashes with the local id.
        payment.modifyPayGrp(-1, "中藥組", "Herb", dv(grdGrp), "ADD")
        payment.filterPayGrp("3")
        payment.modifyPayItem(-1, dv(grdItem), "3", "ADD", "藥費", "药费", False, True, "診金", "", "", "20", False, 0, "Herbs")
        payment.modifyPayDisc(-1, dv(grdDisc), "3", "ADD", "減一元", "减一元", "-", "1", "One off")
        payment.modifyPayMethod(-1, "信用咭", "Card", dv(grdMethod), "ADD")
        dtTax.Rows(0)("taxRate_val") = 0.06
        dtTax.Rows.Add(2, "GST", 0.1)
        ' Another workstation saves group 3 in the meantime.
        Exec("INSERT INTO payment_group (payGrp_id, payGrp_order, payGrp_item_name_en) VALUES (3, 5, 'elsewhere')")
        Assert.True(payment.bHasChange(dtTax, False))

        ' The new group moves to 4, past the database's 3, and its item and discount follow it
        ' with id 0; tax rows are updated and added from dtTax. With False last, payment_method
        ' keeps only its seeded row.
        Assert.True(payment.savePayment("staff1", Nothing, Nothing, dtTax, False))
        Assert.Equal("4:Herb:staff1", Column("SELECT CONCAT_WS(':', payGrp_id, payGrp_item_name_en, create_by) FROM payment_group WHERE payGrp_item_name_tc = '中藥組'"))
        Assert.Equal("4:0:20.00", Column("SELECT CONCAT_WS(':', payGrp_id, payItem_id, payItem_cost) FROM payment_item WHERE payItem_name_en = 'Herbs'"))
        Assert.Equal("4:0:-:1.0000", Column("SELECT CONCAT_WS(':', payGrp_id, payDisct_id, payDisct_formula, payDisct_val) FROM payment_discount WHERE payDisct_name_en = 'One off'"))
        Assert.Equal("1", Column("SELECT COUNT(*) FROM payment_method"))
        Assert.Equal("1:0.0600|2:0.1000", Column("SELECT CONCAT(taxRate_id, ':', taxRate_val) FROM tax_rate ORDER BY taxRate_id"))

        ' A second instance adds the method again; saved with True and an empty tax table, it
        ' takes id 3, past the 2 inserted meanwhile.
        Dim methods As New clsDMPayment("tc", 0)
        methods.fetchPayGrp(NewGrid())
        methods.fetchPaydbPayMethod(grdMethod)
        methods.fetchPayItem(NewGrid())
        methods.fetchPayDisc(NewGrid())
        methods.modifyPayMethod(-1, "信用咭", "Card", dv(grdMethod), "ADD")
        Exec("INSERT INTO payment_method (payMethod_id, payMethod_order, payMethod_name_en) VALUES (2, 5, 'elsewhere')")
        Assert.Empty(Dialogs(Sub() Assert.True(methods.savePayment("staff1", Nothing, Nothing, New DataTable, True))))
        Assert.Equal("1:Cash|2:elsewhere|3:Card", Column("SELECT CONCAT_WS(':', payMethod_id, payMethod_name_en) FROM payment_method ORDER BY payMethod_id"))
    End Sub

    <Fact>
    Public Sub SaveLeavesTheDatabaseAsItWasWhenAStatementFails()
        ' A new group and a method edit are queued before the failing item; afterwards both tables
        ' are as seeded, so statements run before the failure did not last.
        payment.modifyPayGrp(-1, "中藥組", "Herb", dv(grdGrp), "ADD")
        payment.EditMode = True
        payment.modifyPayMethod(0, "現金", "Money", dv(grdMethod), "EDIT")
        ' Items are written after the methods, and this one fails.
        payment.modifyPayItem(-1, dv(grdItem), "1", "ADD", New String("x"c, 101), "", False, True, "診金", "", "", "20", False, 0, "Long")

        Dim bResult As Boolean = True
        Assert.Contains("儲存失敗", Assert.Single(Dialogs(Sub() bResult = payment.savePayment("staff1", Nothing, Nothing, dtTax, True))))
        Assert.False(bResult)
        Assert.Equal("1|2", Column("SELECT payGrp_id FROM payment_group ORDER BY payGrp_id"))
        Assert.Equal("Cash", Column("SELECT payMethod_name_en FROM payment_method"))
    End Sub

    <Fact>
    Public Sub SaveThatThrowsMidwayReleasesItsTransaction()
        payment.EditMode = True
        payment.modifyPayGrp(0, "標準", "Standard 2", dv(grdGrp), "EDIT")

        ' With no tax table the save throws after the group update ran.
        Assert.False(payment.savePayment("staff1", Nothing, Nothing, Nothing, False))
        ' A new connection with a one-second lock wait updates the same row; if the failed save
        ' still held its transaction and row lock, Exec would time out. The name is still
        ' Standard, so the edit did not last.
        Exec("SET SESSION innodb_lock_wait_timeout = 1; UPDATE payment_group SET payGrp_order = 9 WHERE payGrp_id = 1")
        Assert.Equal("Standard:9", Column("SELECT CONCAT(payGrp_item_name_en, ':', payGrp_order) FROM payment_group WHERE payGrp_id = 1"))
    End Sub

    <Fact>
    Public Sub TSTransConvertsBetweenScripts()
        ' tc turns Simplified into Traditional, sc does the reverse, and en leaves text unchanged.
        Assert.Equal("中藥費", payment.TSTrans("中药费", "tc"))
        Assert.Equal("中药费", payment.TSTrans("中藥費", "sc"))
        Assert.Equal("abc", payment.TSTrans("abc", "en"))
    End Sub
End Class
