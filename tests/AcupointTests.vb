Imports DLL_DataManagement

''' <summary>
''' The acupoint screen: meridians (ZZ001, ZZ002, ...) and their points (ZZ001-1, ...).
''' </summary>
Public Class AcupointTests
    ''' <summary>
    ''' xUnit runs each Fact on a new instance, so every test gets its own traditional Chinese
    ''' clsDMAcupoint and grids seeded by the constructor below.
    ''' </summary>
    Private ReadOnly acup As New clsDMAcupoint("tc", 0)
    Private ReadOnly grdGrp As DataGridView = NewGrid()
    Private ReadOnly grdMain As DataGridView = NewGrid()

    Public Sub New()
        ' The seed holds meridians ZZ001 and ZZ002 and points ZZ001-1, ZZ001-2 and ZZ002-1, with
        ' no pinyin or strokes. The fetches then bind each grid to the DataView that the
        ' properties below read back.
        Clear("acupoint_group", "acupoint_main")
        Exec("INSERT INTO acupoint_group (acupGrp_id, acupGrp_name_tc, acupGrp_name_sc, acupGrp_name_en, acupGrp_order) VALUES " &
             "('ZZ001', '肺經', '肺经', 'Lung', 0), ('ZZ002', '大腸經', '大肠经', 'Large Intestine', 1);" &
             "INSERT INTO acupoint_main (acupMain_id, acupGrp_id, acupMain_name_tc, acupMain_name_sc, acupMain_name_en, acupMain_order) VALUES " &
             "('ZZ001-1', 'ZZ001', '中府', '中府', 'Zhongfu', 0), ('ZZ001-2', 'ZZ001', '雲門', '云门', 'Yunmen', 1), ('ZZ002-1', 'ZZ002', '商陽', '商阳', 'Shangyang', 0)")
        acup.fetchAcupGrp(grdGrp)
        acup.fetchAcupMain(grdMain)
    End Sub

    Private ReadOnly Property dvGrp As DataView
        Get
            Return grdGrp.DataSource
        End Get
    End Property

    Private ReadOnly Property dvMain As DataView
        Get
            Return grdMain.DataSource
        End Get
    End Property

    <Fact>
    Public Sub FetchFilterAndReloadShowWhatTheDatabaseHolds()
        Assert.Equal("經絡", grdGrp.Columns("acupGrp_name_tc").HeaderText)
        Assert.False(grdGrp.Columns("acupGrp_name_en").Visible)
        ' Passing True shows the English column, and the grid has five columns.
        acup.fetchAcupGrp(grdGrp, True)
        Assert.True(grdGrp.Columns("acupGrp_name_en").Visible)
        Assert.Equal(5, grdGrp.ColumnCount)
        Assert.Equal("ZZ001|ZZ002", Values(grdGrp.DataSource, "acupGrp_id"))

        ' Points show in acupMain_order within the chosen meridian.
        acup.filterAcupMain("ZZ001")
        Assert.Equal("中府|雲門", Values(dvMain, "acupMain_name_tc"))
        Exec("INSERT INTO acupoint_main (acupMain_id, acupGrp_id, acupMain_name_tc, acupMain_order) VALUES ('ZZ001-3', 'ZZ001', '天府', 2)")
        ' The reload reads the row written straight to the database. The ZZ001 filter still holds,
        ' so ZZ002-1 stays hidden.
        acup.reloadAcupoint()
        Assert.Equal("中府|雲門|天府", Values(dvMain, "acupMain_name_tc"))
    End Sub

    <Fact>
    Public Sub ModifyMeridianAddsTheNextIDAndRefusesBlankOrUsedNames()
        Assert.True(acup.modifyAcupGrp(-1, "心經", "心经", dvGrp, "ADD", "Heart"))
        ' ZZ002 is the highest ID, so the new one is ZZ003. Orders 0 and 1 are taken, so it gets
        ' 2.
        Assert.Equal("ZZ003:2", dvGrp(2)("acupGrp_id") & ":" & dvGrp(2)("acupGrp_order"))

        ' Each case holds the traditional name, the English name and the expected message. A blank
        ' English name is refused, and a repeat of either the Chinese or the English name counts
        ' as a duplicate.
        Dim cases = {({"腎經", "", "請輸入經絡"}), ({"肺經", "Kidney", "經絡重複"}), ({"腎經", "Lung", "經絡重複"})}
        For Each c In cases
            Dim bResult As Boolean = True
            Assert.Contains(c(2), Assert.Single(Dialogs(Sub() bResult = acup.modifyAcupGrp(-1, c(0), c(0), dvGrp, "ADD", c(1)))))
            Assert.False(bResult)
        Next

        acup.EditMode = True
        ' When editing, keeping row 0's own name 肺經 does not count as a duplicate.
        Assert.True(acup.modifyAcupGrp(0, "肺經", "肺经", dvGrp, "EDIT", "Lung Meridian"))
        Assert.Equal("Lung Meridian", dvGrp(0)("acupGrp_name_en"))
    End Sub

    <Fact>
    Public Sub ModifyAcupointAddsTheNextSuffixWithPinyinAndStrokes()
        acup.filterAcupMain("ZZ001")
        Assert.True(acup.modifyAcupMain(-1, "ZZ001", "天府", "天府", dvMain, "ADD", "Tianfu"))
        Dim drNew As DataRowView = dvMain(2)
        ' The suffix follows ZZ001-2. The pinyin is tf, the initials of tian fu, and the stroke
        ' count 4 is that of 天 alone, not of both characters.
        Assert.Equal("ZZ001-3:tf:4:2", drNew("acupMain_id") & ":" & drNew("acupMain_pinyin") & ":" & drNew("acupMain_stk_no") & ":" & drNew("acupMain_order"))

        Assert.Contains("穴位重複", Assert.Single(Dialogs(Sub() acup.modifyAcupMain(-1, "ZZ001", "中府", "中府", dvMain, "ADD", "Other"))))
        Assert.Contains("請輸入穴位", Assert.Single(Dialogs(Sub() acup.modifyAcupMain(-1, "ZZ001", "", "", dvMain, "ADD", "Other"))))
        ' Names need only differ within a meridian: 中府 is accepted under ZZ002, which takes suffix
        ' 2.
        Assert.True(acup.modifyAcupMain(-1, "ZZ002", "中府", "中府", dvMain, "ADD", "Zhongfu"))
        Assert.Equal("ZZ002-2", dvMain.Table.Select("acupGrp_id = 'ZZ002' AND acupMain_name_tc = '中府'")(0)("acupMain_id"))

        acup.EditMode = True
        Assert.True(acup.modifyAcupMain(1, "ZZ001", "雲門", "云门", dvMain, "EDIT", "Yunmen 2"))
        Assert.Contains("穴位重複", Assert.Single(Dialogs(Sub() acup.modifyAcupMain(1, "ZZ001", "天府", "天府", dvMain, "EDIT", "x"))))
        ' The refused edit left row 1 as the edit just before set it. That edit also filled in the
        ' pinyin and strokes, which the seeded row lacked.
        Assert.Equal("Yunmen 2:ym:12", dvMain(1)("acupMain_name_en") & ":" & dvMain(1)("acupMain_pinyin") & ":" & dvMain(1)("acupMain_stk_no"))

        ' With ZZ002-1 deleted, suffix 2 is still taken and 3 is the next free one.
        acup.EditMode = False
        acup.filterAcupMain("ZZ002")
        ' Row 0 of the ZZ002 view is ZZ002-1, and the delete drops it from the view.
        acup.modifyAcupMain(0, "ZZ002", "", "", dvMain, "DEL")
        Assert.True(acup.modifyAcupMain(-1, "ZZ002", "商陽", "商阳", dvMain, "ADD", "Shangyang"))
        Assert.Equal("ZZ002-2|ZZ002-3", Values(dvMain, "acupMain_id"))
    End Sub

    <Fact>
    Public Sub SaveMovesNewIDsPastTheDatabaseAndDeletesPointsWithTheirMeridian()
        acup.modifyAcupGrp(0, "", "", dvGrp, "DEL")
        ' Deleting meridian ZZ001 also removes its points from the unfiltered point view.
        Assert.Equal("ZZ002-1", Values(dvMain, "acupMain_id"))
        acup.modifyAcupGrp(-1, "心經", "心经", dvGrp, "ADD", "Heart")
        ' ZZ003 here is the meridian just added, so its point is ZZ003-1.
        acup.modifyAcupMain(-1, "ZZ003", "極泉", "极泉", dvMain, "ADD", "Jiquan")
        acup.modifyAcupMain(-1, "ZZ002", "二間", "二间", dvMain, "ADD", "Erjian")
        ' Another workstation saves meridians ZZ003 and ZZ004 and points ZZ002-2 and ZZ002-3.
        Exec("INSERT INTO acupoint_group (acupGrp_id, acupGrp_order) VALUES ('ZZ003', 5), ('ZZ004', 6);" &
             "INSERT INTO acupoint_main (acupMain_id, acupGrp_id, acupMain_order) VALUES ('ZZ002-2', 'ZZ002', 5), ('ZZ002-3', 'ZZ002', 6)")
        Assert.True(acup.bHasChange())

        ' Saving renumbers against the database. The new meridian moves past the stored ZZ004 to
        ' ZZ005 and takes its point along as ZZ005-1. The new ZZ002 point becomes ZZ002-4, and
        ' ZZ001 goes along with both its points. CONCAT_WS skips NULL names, so the rows saved
        ' elsewhere show bare IDs.
        Assert.True(acup.saveAcup("staff1", True))
        Assert.Equal("ZZ002:Large Intestine|ZZ003|ZZ004|ZZ005:Heart", Column("SELECT CONCAT_WS(':', acupGrp_id, acupGrp_name_en) FROM acupoint_group ORDER BY acupGrp_id"))
        Assert.Equal("ZZ002-1:Shangyang|ZZ002-2|ZZ002-3|ZZ002-4:Erjian:ej:2|ZZ005-1:Jiquan:jq:12", Column("SELECT CONCAT_WS(':', acupMain_id, acupMain_name_en, acupMain_pinyin, acupMain_stk_no) FROM acupoint_main ORDER BY acupMain_id"))
    End Sub

    <Fact>
    Public Sub SaveMovesEveryNewPointPastTheMeridiansStoredMaximum()
        ' Range(2, 7) gives suffixes 2 to 8, so after the reload the highest ZZ002 suffix in
        ' memory is 8.
        Exec("INSERT INTO acupoint_main (acupMain_id, acupGrp_id, acupMain_order) VALUES " & String.Join(", ", Enumerable.Range(2, 7).Select(Function(i) "('ZZ002-" & i & "', 'ZZ002', " & i & ")")))
        acup.reloadAcupoint()
        ' In memory, the loop adds ZZ001-3, ZZ001-4, ZZ002-9 and ZZ002-10.
        For Each sName As String In {"A", "B"}
            acup.modifyAcupMain(-1, "ZZ001", "新" & sName, "新" & sName, dvMain, "ADD", "New ZZ001 " & sName)
            acup.modifyAcupMain(-1, "ZZ002", "新" & sName, "新" & sName, dvMain, "ADD", "New ZZ002 " & sName)
        Next
        ' Another workstation saves ZZ001-3, ZZ001-4 and ZZ002-9: two points above the lowest new
        ' one, and a clash below a new suffix of two digits.
        Exec("INSERT INTO acupoint_main (acupMain_id, acupGrp_id, acupMain_order) VALUES ('ZZ001-3', 'ZZ001', 5), ('ZZ001-4', 'ZZ001', 6), ('ZZ002-9', 'ZZ002', 9)")

        Assert.Empty(Dialogs(Sub() Assert.True(acup.saveAcup("staff1", True))))
        ' Every new point moves past the stored maximum of its meridian, even ZZ002-10, which
        ' clashes with nothing. ZZ001 resumes after 4 and ZZ002 after 9. This shows the suffixes
        ' are compared as numbers: compared as text, ZZ002-9 would sort above ZZ002-10.
        Assert.Equal("ZZ001-5:New ZZ001 A|ZZ001-6:New ZZ001 B|ZZ002-10:New ZZ002 A|ZZ002-11:New ZZ002 B", Column("SELECT CONCAT_WS(':', acupMain_id, acupMain_name_en) FROM acupoint_main WHERE acupMain_name_en LIKE 'New%' ORDER BY acupMain_name_en"))
    End Sub

    <Fact>
    Public Sub SaveLeavesTheDatabaseAsItWasWhenAStatementFails()
        acup.modifyAcupGrp(0, "", "", dvGrp, "DEL")
        ' The 101-character English name makes a statement of the save fail.
        acup.modifyAcupMain(-1, "ZZ002", "二間", "二间", dvMain, "ADD", New String("x"c, 101))

        Dim bResult As Boolean = True
        Assert.Contains("儲存失敗", Assert.Single(Dialogs(Sub() bResult = acup.saveAcup("staff1", True))))
        Assert.False(bResult)
        ' The failure also undoes the deletion of ZZ001 and its points: all three seeded points
        ' are still stored.
        Assert.Equal("ZZ001-1|ZZ001-2|ZZ002-1", Column("SELECT acupMain_id FROM acupoint_main ORDER BY acupMain_id"))
    End Sub
End Class
