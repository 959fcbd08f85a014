Imports DLL_DataManagement

''' <summary>
''' The dictionary screen: sets, tabs, disease groups and categories 1 to 3.
''' </summary>
Public Class DictionaryTests
    ''' <summary>
    ''' Each test gets its own traditional Chinese instance, starting from the seed below.
    ''' </summary>
    Private ReadOnly dict As New clsDMDictionary("tc", 0)
    Private ReadOnly grdSet As DataGridView = NewGrid()
    Private ReadOnly grdTab As DataGridView = NewGrid()
    Private ReadOnly grdIllGrp As DataGridView = NewGrid()
    Private ReadOnly grd1 As DataGridView = NewGrid()
    Private ReadOnly grd2 As DataGridView = NewGrid()
    Private ReadOnly grd3 As DataGridView = NewGrid()

    Public Sub New()
        Clear("dictionary_set", "dictionary_tab", "dictionary_ill_group", "dictionary_catagory_1", "dictionary_catagory_2", "dictionary_catagory_3")
        ' Set 1 holds tabs 1 and 2, and set 2 holds tab 3. Tab 1 holds item 1, and tab 2 holds
        ' items 2 and 3. Item 2 has category 2 rows 1 and 2, item 1 has row 3, and category 2 row
        ' 1 has category 3 row 1. The disease-group table has one row per link between a group and
        ' an item: 外感 links items 2 and 3, and 內傷 links item 3, all in tab 2.
        Exec("INSERT INTO dictionary_set (dictSet_id, dictSet_order, dictSet_content) VALUES (1, 0, '中醫'), (2, 1, '針灸');" &
             "INSERT INTO dictionary_tab (dictTab_id, dictSet_id, dictTab_order, dictTab_content, dictTab_rel_txt) VALUES (1, 1, 0, '脈象', '脈診'), (2, 1, 1, '診斷', '病名'), (3, 2, 0, '其他', '備註');" &
             "INSERT INTO dictionary_catagory_1 (dictCat1_id, dictTab_id, dictCat1_order, dictCat1_content, dictCat1_rel_txt) VALUES (1, 1, 0, '浮脈', '脈診'), (2, 2, 0, '感冒', '病名'), (3, 2, 1, '咳嗽', '病名');" &
             "INSERT INTO dictionary_catagory_2 (dictCat2_id, dictCat1_id, dictCat2_order, dictCat2_content, dictCat2_rel_txt) VALUES (1, 2, 0, '風寒', '證型'), (2, 2, 1, '風熱', '證型'), (3, 1, 0, '有力', '脈診');" &
             "INSERT INTO dictionary_catagory_3 (dictCat3_id, dictCat2_id, dictCat3_order, dictCat3_content, dictCat3_rel_txt) VALUES (1, 1, 0, '辛溫解表', '治則治法');" &
             "INSERT INTO dictionary_ill_group (dictTab_id, dictIllGrp_content, dictIllGrp_order, dictCat1_id) VALUES (2, '外感', 0, 2), (2, '外感', 0, 3), (2, '內傷', 1, 3)")
        dict.fetchDictSet(grdSet)
        dict.fetchDictTab(grdTab)
        dict.fetchDictIllGrp(grdIllGrp)
        dict.fetchDict1(grd1)
        dict.fetchDict2(grd2)
        dict.fetchDict3(grd3)
    End Sub

    Private Function dv(ByVal grd As DataGridView) As DataView
        Return grd.DataSource
    End Function

    ''' <summary>
    ''' The three empty strings are passed as they stand. pbType True also writes sets and tabs,
    ''' which False leaves in memory.
    ''' </summary>
    Private Function Save(ByVal pbType As Boolean) As Boolean
        Return dict.saveDict("", "", "", "staff1", pbType)
    End Function

    <Fact>
    Public Sub GetdReltxtGivesTheRelTextInTheLanguage()
        ' BuildReltxt is called before GetdReltxt. The key Pulse gives the rel text in the
        ' instance's language.
        dict.BuildReltxt()
        Assert.Equal("脈診", dict.GetdReltxt("Pulse"))
        Dim simplified As New clsDMDictionary("sc", 0)
        simplified.BuildReltxt()
        Assert.Equal("脉诊", simplified.GetdReltxt("Pulse"))
        ' The simplified instance also turns the traditional text into its simplified form, and an
        ' unknown key comes back unchanged.
        Assert.Equal("脉诊", simplified.GetdReltxt("脈診"))
        Assert.Equal("unknown", simplified.GetdReltxt("unknown"))
    End Sub

    <Fact>
    Public Sub FetchAndFilterShowTheLevelsBelowTheChosenRow()
        Assert.Equal("字庫集", grdSet.Columns("dictSet_content").HeaderText)
        Assert.Equal("中醫|針灸", Values(dv(grdSet), "dictSet_content"))
        ' The ComboBox is not on a form, so it is given a BindingContext to fill Items from its
        ' DataSource. It lists all three tabs.
        Dim cmb As New ComboBox With {.BindingContext = New BindingContext}
        dict.fetchCmbDictTab(cmb)
        Assert.Equal(3, cmb.Items.Count)
        Assert.Equal("dictTab_content", cmb.DisplayMember)
        dict.fetchDictTab(grdTab)

        dict.filterDictTab("1", dv(grdTab))
        Assert.Equal("脈象|診斷", Values(dv(grdTab), "dictTab_content"))
        dict.filterDictIllGrp("2", dv(grdIllGrp))
        ' Each group name shows once, although 外感 has two link rows.
        Assert.Equal("外感|內傷", Values(dv(grdIllGrp), "dictIllGrp_content"))
        dict.filterDictIll("2", "外感", dv(grd1))
        ' Items are chosen by their links to the group: 咳嗽 shows under 外感 even though it is also
        ' under 內傷.
        Assert.Equal("感冒|咳嗽", Values(dv(grd1), "dictCat1_content"))
        dict.filterDictIll("2", "無", dv(grd1))
        ' A group with no links leaves the item view empty.
        Assert.Equal(0, dv(grd1).Count)
        dict.filterDict("2", dv(grd2), "dictCat1")
        Assert.Equal("風寒|風熱", Values(dv(grd2), "dictCat2_content"))
        dict.filterDict("1", dv(grd3), "dictCat2")
        Assert.Equal("辛溫解表", Values(dv(grd3), "dictCat3_content"))

        Dim cmbRel As New ComboBox
        cmbRel.Items.AddRange({"脈診", "病名"})
        ' With set 1's tabs in view, the combo selects 脈診, the rel text of 脈象. With no tab in view
        ' (set 9), it selects nothing.
        dict.setRelCmb(cmbRel, dv(grdTab), "dictTab")
        Assert.Equal(0, cmbRel.SelectedIndex)
        dict.filterDictTab("9", dv(grdTab))
        dict.setRelCmb(cmbRel, dv(grdTab), "dictTab")
        Assert.Equal(-1, cmbRel.SelectedIndex)

        Exec("INSERT INTO dictionary_catagory_2 (dictCat2_id, dictCat1_id, dictCat2_order, dictCat2_content) VALUES (9, 2, 2, '暑濕')")
        ' The reload with True keeps the item 2 filter on the category 2 view and adds the new
        ' row.
        dict.reloadDictionary(True)
        Assert.Equal("風寒|風熱|暑濕", Values(dv(grd2), "dictCat2_content"))
    End Sub

    <Fact>
    Public Sub GroupOrderAndAutoOrderRenumber()
        dict.filterDictIllGrp("2", dv(grdIllGrp))
        ' Moving 內傷 up swaps it with 外感, and both 外感 link rows take order 1 together.
        dict.changeDictIllGrpOrder(1, True, dv(grdIllGrp))
        Assert.True(dict.bHasChange())
        ' Save(False) still writes the group orders.
        Assert.True(Save(False))
        Assert.Equal("內傷:0|外感:1|外感:1", Column("SELECT CONCAT(dictIllGrp_content, ':', dictIllGrp_order) FROM dictionary_ill_group ORDER BY dictIllGrp_order, dictIllGrp_id"))

        ' A reload makes a new group view, so the screen binds the grid again.
        dict.reloadDictionary()
        dict.fetchDictIllGrp(grdIllGrp)
        dict.filterDictIllGrp("2", dv(grdIllGrp))
        ' Moving row 0, 內傷, down restores the first order.
        dict.changeDictIllGrpOrder(0, False, dv(grdIllGrp))
        Assert.True(Save(False))
        Assert.Equal("外感:0|外感:0|內傷:1", Column("SELECT CONCAT(dictIllGrp_content, ':', dictIllGrp_order) FROM dictionary_ill_group ORDER BY dictIllGrp_order, dictIllGrp_id"))

        ' Rows 1 and 2 of the item table are items 2 and 3 of tab 2.
        dv(grd1).Table.Rows(1)("dictCat1_order") = 4
        dv(grd1).Table.Rows(2)("dictCat1_order") = -1
        dict.autoUpdateDictOrder(dv(grd1), "dictTab_id", "dictCat1_order")
        ' Within tab 2, the row moved to 4 closes up to 0, and the row set to -1 is left as it is.
        ' Item 1 of tab 1 keeps 0.
        Assert.Equal("0|0|-1", String.Join("|", dv(grd1).Table.Rows.Cast(Of DataRow).Select(Function(r) r("dictCat1_order").ToString)))

        ' Without a parent column a deleted row is passed over.
        dict.modifyDictSet(0, "中醫", dv(grdSet), "DEL")
        ' Row 0 still holds the deleted set, so Rows(1) is set 2.
        dv(grdSet).Table.Rows(1)("dictSet_order") = 7
        dict.autoUpdateDictOrder(dv(grdSet), "", "dictSet_order")
        Assert.Equal("0", Values(dv(grdSet), "dictSet_order"))
    End Sub

    <Fact>
    Public Sub ModifyAddsWithinTheParentAndRefusesBlankOrDuplicateNames()
        Assert.True(dict.modifyDictSet(-1, "方劑", dv(grdSet), "ADD"))
        ' Set ID 3 and order 2 each follow the highest value, 2 and 1.
        Assert.Equal("3:2", dv(grdSet)(2)("dictSet_id") & ":" & dv(grdSet)(2)("dictSet_order"))
        dict.filterDictTab("1", dv(grdTab))
        Assert.True(dict.modifyDictTab(-1, "1", "舌診", "舌象", dv(grdTab), "ADD"))
        ' The new tab gets ID 4 and order 2, and its third argument is saved as its rel text.
        Assert.Equal("4:2:舌診", dv(grdTab)(2)("dictTab_id") & ":" & dv(grdTab)(2)("dictTab_order") & ":" & dv(grdTab)(2)("dictTab_rel_txt"))
        ' Tab names may repeat across sets: 脈象 is accepted in set 2.
        Assert.True(dict.modifyDictTab(-1, "2", "備註", "脈象", dv(grdTab), "ADD"))
        dict.filterDictIllGrp("2", dv(grdIllGrp))
        Assert.True(dict.modifyDictIllGrp(-1, "2", "雜病", dv(grdIllGrp), "ADD"))
        Assert.Equal("外感|內傷|雜病", Values(dv(grdIllGrp), "dictIllGrp_content"))
        dict.filterDict("2", dv(grd1), "dictTab")
        ' The new item's pinyin tt and strokes 16 come from 頭痛. The trailing arguments link it to
        ' row 0 of the group view, 外感, as the saved link at the end of the test shows.
        Assert.True(dict.modifyDict1(-1, "2", "頭痛", dv(grd1), "ADD", 0, dv(grdIllGrp), True))
        Assert.Equal("4:2:tt:16", dv(grd1)(2)("dictCat1_id") & ":" & dv(grd1)(2)("dictCat1_order") & ":" & dv(grd1)(2)("dictCat1_pinyin") & ":" & dv(grd1)(2)("dictCat1_stk_no"))
        dict.filterDict("4", dv(grd2), "dictCat1")
        Assert.True(dict.modifyDict2(-1, "4", "肝陽", dv(grd2), "ADD"))
        ' Item 4 has no category 2 rows yet, so the first one gets order 0. Its ID 4 follows the
        ' highest, 3.
        Assert.Equal("4:0", dv(grd2)(0)("dictCat2_id") & ":" & dv(grd2)(0)("dictCat2_order"))
        dict.filterDict("4", dv(grd3), "dictCat2")
        Assert.True(dict.modifyDict3(-1, "4", "平肝", dv(grd3), "ADD"))

        ' Each refusal is a duplicate or a blank at one level. 肝陽 repeats a row added above and
        ' not yet saved, so unsaved rows count too.
        Dim refusals As New List(Of Func(Of Boolean)) From {
            Function() dict.modifyDictSet(-1, "中醫", dv(grdSet), "ADD"), Function() dict.modifyDictSet(-1, " ", dv(grdSet), "ADD"),
            Function() dict.modifyDictTab(-1, "1", "", "脈象", dv(grdTab), "ADD"), Function() dict.modifyDictIllGrp(-1, "2", "外感", dv(grdIllGrp), "ADD"),
            Function() dict.modifyDict1(-1, "2", "感冒", dv(grd1), "ADD"), Function() dict.modifyDict2(-1, "4", "肝陽", dv(grd2), "ADD"),
            Function() dict.modifyDict3(-1, "4", "", dv(grd3), "ADD")}
        Dim texts As New List(Of String)
        For Each refuse In refusals
            Dim bResult As Boolean = True
            texts.Add(Assert.Single(Dialogs(Sub() bResult = refuse())))
            Assert.False(bResult)
        Next
        Assert.Equal({"字庫集重複", "請輸入字庫集", "主目錄重複", "病名分類重複", "分類一重複", "分類二重複", "請輸入分類三"},
                     texts.Select(Function(t) t.Split(" "c)(1)).ToArray())

        dict.EditMode = True
        ' A group renamed to another group's name is refused, but keeping its own name passes.
        Assert.Contains("病名分類重複", Assert.Single(Dialogs(Sub() Assert.False(dict.modifyDictIllGrp(1, "2", "外感", dv(grdIllGrp), "EDIT")))))
        Assert.True(dict.modifyDictIllGrp(1, "2", "內傷", dv(grdIllGrp), "EDIT"))
        Assert.True(dict.modifyDict1(0, "2", "感冒", dv(grd1), "EDIT"))
        ' The rename recomputes the pinyin from the new name.
        Assert.True(dict.modifyDict1(0, "2", "傷風", dv(grd1), "EDIT"))
        Assert.Equal("sf", dv(grd1)(0)("dictCat1_pinyin"))

        Assert.True(Save(True))
        Assert.Equal("3:方劑", Column("SELECT CONCAT(dictSet_id, ':', dictSet_content) FROM dictionary_set WHERE dictSet_id = 3"))
        ' Rows added or edited under tab 2 are saved with its rel text 病名, and the category 2 and
        ' 3 rows below take 證型 and 治則治法. The new item's group link is saved too.
        Assert.Equal("傷風:病名|頭痛:病名", Column("SELECT CONCAT(dictCat1_content, ':', dictCat1_rel_txt) FROM dictionary_catagory_1 WHERE dictCat1_id IN (2, 4) ORDER BY dictCat1_id"))
        Assert.Equal("肝陽:證型", Column("SELECT CONCAT(dictCat2_content, ':', dictCat2_rel_txt) FROM dictionary_catagory_2 WHERE dictCat2_id = 4"))
        Assert.Equal("平肝:治則治法", Column("SELECT CONCAT(dictCat3_content, ':', dictCat3_rel_txt) FROM dictionary_catagory_3 WHERE dictCat3_content = '平肝'"))
        Assert.Equal("外感", Column("SELECT dictIllGrp_content FROM dictionary_ill_group WHERE dictCat1_id = 4"))
    End Sub

    <Fact>
    Public Sub DeletingASetDeletesEveryLevelBelowIt()
        ' Deleting set 1 removes its tabs 1 and 2 along with every item, category row and group
        ' link below them.
        Assert.True(dict.modifyDictSet(0, "中醫", dv(grdSet), "DEL"))
        Assert.Equal("針灸", Values(dv(grdSet), "dictSet_content"))
        Assert.Equal("其他", Values(dv(grdTab), "dictTab_content"))
        Assert.Equal(0, dv(grd1).Count + dv(grd2).Count + dv(grd3).Count)
        Assert.True(dict.bHasChange(True))

        Assert.True(Save(True))
        Assert.Equal("2", Column("SELECT dictSet_id FROM dictionary_set"))
        Assert.Equal("3", Column("SELECT dictTab_id FROM dictionary_tab"))
        ' Every seeded category row and group link lay under set 1, so none is left.
        Assert.Equal("0", Column("SELECT (SELECT COUNT(*) FROM dictionary_catagory_1) + (SELECT COUNT(*) FROM dictionary_catagory_2) + (SELECT COUNT(*) FROM dictionary_catagory_3) + (SELECT COUNT(*) FROM dictionary_ill_group)"))
    End Sub

    <Fact>
    Public Sub SaveWithoutTypeLeavesSetsAndTabsAndPushesAChangedRelTextDown()
        dict.modifyDictSet(-1, "方劑", dv(grdSet), "ADD")
        dict.modifyDict1(-1, "1", "沉脈", dv(grd1), "ADD")
        ' Save(False) writes the new item with tab 1's rel text, but not the new set.
        Assert.True(Save(False))
        Assert.Equal("1|2", Column("SELECT dictSet_id FROM dictionary_set ORDER BY dictSet_id"))
        Assert.Equal("沉脈:脈診", Column("SELECT CONCAT(dictCat1_content, ':', dictCat1_rel_txt) FROM dictionary_catagory_1 WHERE dictCat1_id = 4"))
        dict.reloadDictionary(True)

        dict.EditMode = True
        ' The edit changes tab 1's rel text to 舌診. The save pushes it to both items of tab 1 and
        ' to category 2 row 3 under item 1.
        Assert.True(dict.modifyDictTab(0, "1", "舌診", "脈象", dv(grdTab), "EDIT"))
        Assert.True(Save(True))
        Assert.Equal("舌診|舌診|舌診", Column("SELECT dictCat1_rel_txt FROM dictionary_catagory_1 WHERE dictTab_id = 1 UNION ALL SELECT dictCat2_rel_txt FROM dictionary_catagory_2 WHERE dictCat1_id = 1"))

        ' A tab turned to 病名 gives the Category 2 and 3 rows below it 證型 and 治則治法.
        Exec("INSERT INTO dictionary_catagory_3 (dictCat3_id, dictCat2_id, dictCat3_order, dictCat3_content) VALUES (2, 3, 0, '強')")
        ' The reload brings the directly inserted category 3 row into the views before the edit.
        dict.reloadDictionary(True)
        Assert.True(dict.modifyDictTab(0, "1", "病名", "脈象", dv(grdTab), "EDIT"))
        Assert.True(Save(True))
        Assert.Equal("病名|病名|證型|治則治法", Column("SELECT dictCat1_rel_txt FROM dictionary_catagory_1 WHERE dictTab_id = 1 UNION ALL SELECT dictCat2_rel_txt FROM dictionary_catagory_2 WHERE dictCat1_id = 1 UNION ALL SELECT dictCat3_rel_txt FROM dictionary_catagory_3 WHERE dictCat2_id = 3"))
    End Sub

    <Fact>
    Public Sub SaveMovesNewSetAndTabIDsPastTheDatabaseWithTheirChildren()
        dict.modifyDictSet(-1, "方劑", dv(grdSet), "ADD")
        dict.modifyDictTab(-1, "3", "方劑", "湯方", dv(grdTab), "ADD")
        dict.modifyDict1(-1, "4", "麻黃湯", dv(grd1), "ADD")
        ' Another workstation saves set 3 and tabs 4 and 5 in the meantime.
        Exec("INSERT INTO dictionary_set (dictSet_id, dictSet_order, dictSet_content) VALUES (3, 5, 'x');" &
             "INSERT INTO dictionary_tab (dictTab_id, dictSet_id, dictTab_order, dictTab_content) VALUES (4, 3, 0, 'y'), (5, 3, 1, 'z')")

        Assert.True(Save(True))
        ' The new set moves past the stored 3 to 4, and the new tab moves past 5 to 6, taking the
        ' set link along. The item follows its tab to 6 and gets its rel text 方劑.
        Assert.Equal("6:4:方劑", Column("SELECT CONCAT_WS(':', dictTab_id, dictSet_id, dictTab_rel_txt) FROM dictionary_tab WHERE dictTab_content = '湯方'"))
        Assert.Equal("4", Column("SELECT dictSet_id FROM dictionary_set WHERE dictSet_content = '方劑'"))
        Assert.Equal("6:方劑", Column("SELECT CONCAT(dictTab_id, ':', dictCat1_rel_txt) FROM dictionary_catagory_1 WHERE dictCat1_content = '麻黃湯'"))
    End Sub

    <Fact>
    Public Sub SaveLandsADeleteWithAnAddOneLevelBelow()
        dict.filterDict("2", dv(grd2), "dictCat1")
        ' Index 1 under item 2 is 風熱, category 2 row 2.
        Assert.True(dict.modifyDict2(1, "2", "風熱", dv(grd2), "DEL"))
        dict.filterDict("1", dv(grd3), "dictCat2")
        Assert.True(dict.modifyDict3(-1, "1", "疏風", dv(grd3), "ADD"))

        ' The delete and the add one level lower are written in one save, with no dialog.
        Assert.Empty(Dialogs(Sub() Assert.True(Save(False))))
        Assert.Equal("1|3", Column("SELECT dictCat2_id FROM dictionary_catagory_2 ORDER BY dictCat2_id"))
        Assert.Equal("辛溫解表|疏風", Column("SELECT dictCat3_content FROM dictionary_catagory_3 ORDER BY dictCat3_id"))
    End Sub

    <Fact>
    Public Sub SaveWritesTheLinkOfANewItemOnceBesideADelete()
        dict.filterDict("1", dv(grd1), "dictTab")
        Assert.True(dict.modifyDict1(0, "1", "浮脈", dv(grd1), "DEL"))
        dict.filterDict("2", dv(grd1), "dictTab")
        dict.filterDictIllGrp("2", dv(grdIllGrp))
        Assert.True(dict.modifyDict1(-1, "2", "頭痛", dv(grd1), "ADD", 0, dv(grdIllGrp), True))

        Assert.Empty(Dialogs(Sub() Assert.True(Save(False))))
        Assert.Equal("2|3|4", Column("SELECT dictCat1_id FROM dictionary_catagory_1 ORDER BY dictCat1_id"))
        ' A single joined value shows that the new item's link row was written once.
        Assert.Equal("2:外感", Column("SELECT CONCAT(dictTab_id, ':', dictIllGrp_content) FROM dictionary_ill_group WHERE dictCat1_id = 4"))
    End Sub

    <Fact>
    Public Sub SaveMovesTheLinksOfNewTabsAndItemsWithTheirIDs()
        dict.modifyDictTab(-1, "1", "舌診", "舌象", dv(grdTab), "ADD")
        ' The group is added under the new tab 4 before the view is filtered to it.
        dict.modifyDictIllGrp(-1, "4", "舌色", dv(grdIllGrp), "ADD")
        dict.filterDictIllGrp("4", dv(grdIllGrp))
        Assert.True(dict.modifyDict1(-1, "4", "淡白", dv(grd1), "ADD", 0, dv(grdIllGrp), True))
        ' Another workstation saves tab 4 and item 4 in the meantime.
        Exec("INSERT INTO dictionary_tab (dictTab_id, dictSet_id, dictTab_order, dictTab_content) VALUES (4, 2, 5, 'x');" &
             "INSERT INTO dictionary_catagory_1 (dictCat1_id, dictTab_id, dictCat1_order, dictCat1_content) VALUES (4, 4, 0, 'y')")

        Assert.Empty(Dialogs(Sub() Assert.True(Save(True))))
        Assert.Equal("5:5", Column("SELECT CONCAT(dictTab_id, ':', dictCat1_id) FROM dictionary_catagory_1 WHERE dictCat1_content = '淡白'"))
        ' Tab 4 and item 4 both move to 5, past the rows saved elsewhere, and the group link row
        ' follows both IDs.
        Assert.Equal("5:舌色:5", Column("SELECT CONCAT_WS(':', dictTab_id, dictIllGrp_content, dictCat1_id) FROM dictionary_ill_group WHERE dictTab_id > 2"))
    End Sub

    <Fact>
    Public Sub SaveLeavesTheDatabaseAsItWasWhenAStatementFails()
        dict.modifyDict1(-1, "1", "沉脈", dv(grd1), "ADD")
        ' The 256-character content makes a statement of the save fail.
        dict.modifyDict2(-1, "1", New String("x"c, 256), dv(grd2), "ADD")

        Dim bResult As Boolean = True
        Assert.Contains("儲存失敗", Assert.Single(Dialogs(Sub() bResult = Save(False))))
        Assert.False(bResult)
        ' The item 沉脈 is not kept, so the three seeded items remain.
        Assert.Equal("3", Column("SELECT COUNT(*) FROM dictionary_catagory_1"))
    End Sub
End Class
