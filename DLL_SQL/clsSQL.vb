''' <summary>
''' Builds the commands the data-entry screens run through clsDB. Values always go in as
''' parameters. The Boolean of the fetch builders and the trailing "" arguments are accepted for
''' the callers' sake and not used.
''' </summary>
Public Class clsSQL

#Region "Helpers"
    ''' <summary>
    ''' A command whose values are the parameters @p0, @p1 and so on, in order.
    ''' </summary>
    Private Function cmd(ByVal psSQL As String, ByVal ParamArray pValues() As Object) As MySqlCommand
        ' Builds a command with no connection; clsDB attaches one when it runs it. Each value is
        ' bound by position: cmd("… @p0 … @p1", "A", "B") gives @p0 = "A" and @p1 = "B". With no
        ' values the ParamArray is empty, the loop does not run, and the SQL is used as written.
        Dim command As New MySqlCommand(psSQL)
        For i As Integer = 0 To pValues.Length - 1
            ' The index, not the place in the SQL, picks the name. A value given second is always
            ' @p1, even if @p1 comes first in the text.
            command.Parameters.AddWithValue("@p" & i, pValues(i))
        Next
        Return command
    End Function

    ''' <summary>
    ''' Inserts the named columns of the row, each as a parameter named after its column. With a
    ''' staff code the row is stamped with create_by and create_dt.
    ''' </summary>
    Private Function insertRow(ByVal psTable As String, ByVal pdr As DataRow, ByVal psColumns As String, Optional ByVal psStaff As String = Nothing) As MySqlCommand
        ' Split does not trim. A space after a comma would end up in the SQL column name, the
        ' parameter name and the row lookup, so the column lists must be written without spaces.
        Dim sColumns() As String = psColumns.Split(","c)
        ' Example: insertRow("dictionary_set", dr, "dictSet_id,dictSet_order,dictSet_content",
        ' "S1") gives INSERT INTO dictionary_set
        ' (dictSet_id,dictSet_order,dictSet_content,create_by,create_dt) VALUES
        ' (@dictSet_id,@dictSet_order,@dictSet_content,@staff,NOW()). The leading "@" names the
        ' first column and Join puts ",@" before each later one. Only Nothing skips the stamp; an
        ' empty staff code is still stamped.
        Dim command As New MySqlCommand("INSERT INTO " & psTable & " (" & psColumns & IIf(psStaff Is Nothing, "", ",create_by,create_dt") & _
                                        ") VALUES (@" & String.Join(",@", sColumns) & IIf(psStaff Is Nothing, "", ",@staff,NOW()") & ")")
        For Each sColumn As String In sColumns
            ' Each value is read by name from the row's current version, and a DBNull goes in as
            ' SQL NULL. Every listed column must exist in the row's table, or the lookup throws
            ' while the command is being built.
            command.Parameters.AddWithValue("@" & sColumn, pdr(sColumn))
        Next
        ' Added only when the SQL text above contains @staff, so the parameters and the
        ' placeholders always match.
        If psStaff IsNot Nothing Then command.Parameters.AddWithValue("@staff", psStaff)
        Return command
    End Function

    ''' <summary>
    ''' Updates the named columns of the row found by its key columns. With a staff code the row is
    ''' stamped with update_by and update_dt.
    ''' </summary>
    Private Function updateRow(ByVal psTable As String, ByVal pdr As DataRow, ByVal psKeys As String, ByVal psColumns As String, Optional ByVal psStaff As String = Nothing) As MySqlCommand
        ' Example: updateRow("package_detail", dr, "pack_id,packDtl_id", PACKAGE_DETAIL_COLUMNS,
        ' "S1") gives UPDATE package_detail SET
        ' payGrp_id=@payGrp_id,…,packDtl_total_amt=@packDtl_total_amt,update_by=@staff,update_dt=NOW()
        ' WHERE pack_id=@pack_id AND packDtl_id=@packDtl_id.
        Dim sSet As New List(Of String)
        Dim sWhere As New List(Of String)
        Dim command As New MySqlCommand
        For Each sColumn As String In psColumns.Split(","c)
            sSet.Add(sColumn & "=@" & sColumn)
            command.Parameters.AddWithValue("@" & sColumn, pdr(sColumn))
        Next
        ' Key columns become parameters named after themselves, just like the SET columns. A key
        ' must therefore not also be in psColumns, or the same name would be added twice; no
        ' caller here lists one in both. The WHERE uses the row's current key values.
        For Each sKey As String In psKeys.Split(","c)
            sWhere.Add(sKey & "=@" & sKey)
            command.Parameters.AddWithValue("@" & sKey, pdr(sKey))
        Next
        ' The stamp goes at the end of the SET list, after the row's own columns.
        If psStaff IsNot Nothing Then
            sSet.Add("update_by=@staff,update_dt=NOW()")
            command.Parameters.AddWithValue("@staff", psStaff)
        End If
        ' The text is built last because the SET and WHERE lists are only complete after both
        ' loops. Parameters bind by name, so it does not matter that they were added first.
        command.CommandText = "UPDATE " & psTable & " SET " & String.Join(",", sSet) & " WHERE " & String.Join(" AND ", sWhere)
        Return command
    End Function

    ''' <summary>
    ''' Puts the rel text worked out by the caller in place of the row's own.
    ''' </summary>
    Private Function withRelTxt(ByVal pCommand As MySqlCommand, ByVal psColumn As String, ByVal psRelTxt As String) As MySqlCommand
        ' Looks up the parameter that insertRow or updateRow made from the column list. psColumn
        ' must therefore be one of the listed columns, or the lookup fails. The caller's text
        ' replaces whatever value the row held.
        pCommand.Parameters("@" & psColumn).Value = psRelTxt
        Return pCommand
    End Function
#End Region

#Region "Shared"
    Public Function GetSetting(ByVal psName As String) As MySqlCommand
        ' The name is bound as @p0, and rows come back in setting_id order.
        Return cmd("SELECT * FROM setting WHERE setting_name = @p0 ORDER BY setting_id", psName)
    End Function

    ''' <summary>
    ''' psColumn and psCondition are SQL text written by the callers.
    ''' </summary>
    Public Function fetchMaxID(ByVal psTable As String, ByVal psColumn As String, Optional ByVal psCondition As String = "") As MySqlCommand
        ' Example: fetchMaxID("package", "pack_id") gives SELECT MAX(pack_id) AS ID FROM package.
        ' A condition "payGrp_id=2" appends WHERE payGrp_id=2. On an empty table MAX still returns
        ' one row with NULL, which clsDB.sExReader(…, "ID") turns into "".
        Return cmd("SELECT MAX(" & psColumn & ") AS ID FROM " & psTable & IIf(psCondition = "", "", " WHERE " & psCondition))
    End Function
#End Region

#Region "Voucher"
    ''' <summary>
    ''' These columns are the non-key ones. The insert adds voucherItem_id in front of them, and the
    ''' update uses voucherItem_id as the key, so the id is never in the SET list.
    ''' </summary>
    Private Const VOUCHER_COLUMNS As String = "voucherItem_order,voucherItem_name_tc,voucherItem_name_sc,voucherItem_name_en,voucherItem_val,voucherItem_status,location_id"

    Public Function insertVoucherItem(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        ' The id is one of the inserted columns, so the row must already hold its id when this is
        ' built.
        Return insertRow("voucher_item", pdr, "voucherItem_id," & VOUCHER_COLUMNS, psStaff)
    End Function

    Public Function updateVoucherItem(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return updateRow("voucher_item", pdr, "voucherItem_id", VOUCHER_COLUMNS, psStaff)
    End Function

    Public Function deleteVoucherItem(ByVal pdr As DataRow) As MySqlCommand
        ' Takes the id from the row's current version, so the row must still have one when the
        ' command is built.
        Return cmd("DELETE FROM voucher_item WHERE voucherItem_id = @p0", pdr("voucherItem_id"))
    End Function
#End Region

#Region "Address"
    Public Function fetchAddressArea() As MySqlCommand
        Return cmd("SELECT * FROM address_area")
    End Function

    Public Function fetchAddressEstate(ByVal pbType As Boolean) As MySqlCommand
        ' No ORDER BY, so the row order is whatever the database returns. Grids that need an order
        ' sort through the view.
        Return cmd("SELECT * FROM address_estate")
    End Function

    Public Function fetchAddressBuilding(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM address_building")
    End Function

    Public Function insertAddressEstate(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        ' The parent addrArea_id is written with the estate, so an estate row must carry its area
        ' before it is saved.
        Return insertRow("address_estate", pdr, "addrEstate_id,addrArea_id,addrEstate_order,addrEstate_content", psStaff)
    End Function

    Public Function updateAddressEstate(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return updateRow("address_estate", pdr, "addrEstate_id", "addrArea_id,addrEstate_order,addrEstate_content", psStaff)
    End Function

    Public Function deleteAddressEstate(ByVal psID As String) As MySqlCommand
        Return cmd("DELETE FROM address_estate WHERE addrEstate_id = @p0", psID)
    End Function

    Public Function insertAddressBuilding(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        ' addrEstate_id links the building to its estate; the building's own key is
        ' addrBuilding_id.
        Return insertRow("address_building", pdr, "addrBuilding_id,addrEstate_id,addrBuilding_order,addrBuilding_content", psStaff)
    End Function

    Public Function updateAddressBuilding(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return updateRow("address_building", pdr, "addrBuilding_id", "addrEstate_id,addrBuilding_order,addrBuilding_content", psStaff)
    End Function

    Public Function deleteAddressBuilding(ByVal psID As String) As MySqlCommand
        Return cmd("DELETE FROM address_building WHERE addrBuilding_id = @p0", psID)
    End Function
#End Region

#Region "Acupoint"
    Private Const ACUP_GROUP_COLUMNS As String = "acupGrp_name_tc,acupGrp_name_sc,acupGrp_name_en,acupGrp_order"
    Private Const ACUP_MAIN_COLUMNS As String = "acupGrp_id,acupMain_name_tc,acupMain_name_sc,acupMain_name_en,acupMain_pinyin,acupMain_stk_no,acupMain_order"

    Public Function fetchAcupointGroup(ByVal pbType As Boolean) As MySqlCommand
        ' Like the other fetches, it returns the whole table, for clsDB to load into its
        ' DataTable.
        Return cmd("SELECT * FROM acupoint_group")
    End Function

    Public Function fetchAcupointMain(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM acupoint_main")
    End Function

    Public Function insertAcupointGroup(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return insertRow("acupoint_group", pdr, "acupGrp_id," & ACUP_GROUP_COLUMNS, psStaff)
    End Function

    Public Function updateAcupointGroup(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return updateRow("acupoint_group", pdr, "acupGrp_id", ACUP_GROUP_COLUMNS, psStaff)
    End Function

    Public Function deleteAcupointGroup(ByVal psGrpID As String) As MySqlCommand
        ' Removes only the group row. Its acupoints go through deleteAcupointGroupMain.
        Return cmd("DELETE FROM acupoint_group WHERE acupGrp_id = @p0", psGrpID)
    End Function

    ''' <summary>
    ''' Deletes every acupoint of the meridian.
    ''' </summary>
    Public Function deleteAcupointGroupMain(ByVal psGrpID As String) As MySqlCommand
        ' Run through clsDB.bExNonQuery with a transaction open, this and deleteAcupointGroup
        ' commit or roll back together. A failure in either closes the transaction and undoes
        ' both.
        Return cmd("DELETE FROM acupoint_main WHERE acupGrp_id = @p0", psGrpID)
    End Function

    Public Function insertAcupointMain(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        ' acupGrp_id is the first of ACUP_MAIN_COLUMNS, so each acupoint is written with its
        ' meridian and can be moved to another one by an update.
        Return insertRow("acupoint_main", pdr, "acupMain_id," & ACUP_MAIN_COLUMNS, psStaff)
    End Function

    Public Function updateAcupointMain(ByVal pdr As DataRow, ByVal psStaff As String) As MySqlCommand
        Return updateRow("acupoint_main", pdr, "acupMain_id", ACUP_MAIN_COLUMNS, psStaff)
    End Function

    Public Function deleteAcupointMain(ByVal psMainID As String) As MySqlCommand
        Return cmd("DELETE FROM acupoint_main WHERE acupMain_id = @p0", psMainID)
    End Function
#End Region

#Region "Dictionary"
    ''' <summary>
    ''' dictTab_rel_txt is taken from the row itself; the tab level has no withRelTxt step, unlike
    ''' the three category levels.
    ''' </summary>
    Private Const DICT_TAB_COLUMNS As String = "dictSet_id,dictTab_order,dictTab_content,dictTab_rel_txt"
    ''' <summary>
    ''' dictIllGrp_id is not in this list. The insert leaves it to the database, and the update uses
    ''' it only as the key.
    ''' </summary>
    Private Const DICT_ILLGRP_COLUMNS As String = "dictTab_id,dictIllGrp_content,dictIllGrp_order,dictCat1_id"

    Public Function fetchDictSet(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM dictionary_set")
    End Function

    Public Function fetchDictTab(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM dictionary_tab")
    End Function

    Public Function fetchDictIllGrp(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM dictionary_ill_group")
    End Function

    Public Function fetchDict1(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM dictionary_catagory_1")
    End Function

    Public Function fetchDict2(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM dictionary_catagory_2")
    End Function

    Public Function fetchDict3(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM dictionary_catagory_3")
    End Function

    Public Function insertDictSet(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return insertRow("dictionary_set", pdr, "dictSet_id,dictSet_order,dictSet_content", psStaff)
    End Function

    Public Function updateDictSet(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return updateRow("dictionary_set", pdr, "dictSet_id", "dictSet_order,dictSet_content", psStaff)
    End Function

    Public Function deleteDictSet(ByVal psID As String) As MySqlCommand
        Return cmd("DELETE FROM dictionary_set WHERE dictSet_id = @p0", psID)
    End Function

    Public Function insertDictTab(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return insertRow("dictionary_tab", pdr, "dictTab_id," & DICT_TAB_COLUMNS, psStaff)
    End Function

    Public Function updateDictTab(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return updateRow("dictionary_tab", pdr, "dictTab_id", DICT_TAB_COLUMNS, psStaff)
    End Function

    Public Function deleteDictTab(ByVal psID As String) As MySqlCommand
        Return cmd("DELETE FROM dictionary_tab WHERE dictTab_id = @p0", psID)
    End Function

    Public Function DictTabRelTxt(ByVal psTabID As String) As MySqlCommand
        ' Read with clsDB.sExReader(…, "dictTab_rel_txt"), which gives "" when the tab does not
        ' exist or its text is NULL.
        Return cmd("SELECT dictTab_rel_txt FROM dictionary_tab WHERE dictTab_id = @p0", psTabID)
    End Function

    ''' <summary>
    ''' The link row's id is made by the database.
    ''' </summary>
    Public Function insertDictIllGrp(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return insertRow("dictionary_ill_group", pdr, DICT_ILLGRP_COLUMNS, psStaff)
    End Function

    Public Function updateDictIllGrp(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        ' The row must hold the id the database gave it, for example after the table is fetched
        ' again. Otherwise the WHERE matches no row.
        Return updateRow("dictionary_ill_group", pdr, "dictIllGrp_id", DICT_ILLGRP_COLUMNS, psStaff)
    End Function

    Public Function deleteDictIllGrp(ByVal psID As String) As MySqlCommand
        Return cmd("DELETE FROM dictionary_ill_group WHERE dictIllGrp_id = @p0", psID)
    End Function

    ''' <summary>
    ''' Columns of a category level: "dictCat2" with parent "dictCat1" gives dictCat1_id,
    ''' dictCat2_order, dictCat2_content, dictCat2_rel_txt, dictCat2_pinyin and dictCat2_stk_no.
    ''' </summary>
    Private Function sDictColumns(ByVal psAbbr As String, ByVal psParent As String) As String
        ' Example: sDictColumns("dictCat1", "dictTab") gives
        ' dictTab_id,dictCat1_order,dictCat1_content,dictCat1_rel_txt,dictCat1_pinyin,dictCat1_stk_no.
        ' The parent id comes first, then five columns of the level.
        Return psParent & "_id," & psAbbr & "_order," & psAbbr & "_content," & psAbbr & "_rel_txt," & psAbbr & "_pinyin," & psAbbr & "_stk_no"
    End Function

    Public Function insertDict1(ByVal pdr As DataRow, ByVal psRelTxt As String, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        ' insertRow first binds every column from the row. withRelTxt then overwrites
        ' @dictCat1_rel_txt, which exists because sDictColumns always includes the _rel_txt
        ' column.
        Return withRelTxt(insertRow("dictionary_catagory_1", pdr, "dictCat1_id," & sDictColumns("dictCat1", "dictTab"), psStaff), "dictCat1_rel_txt", psRelTxt)
    End Function

    Public Function updateDict1(ByVal pdr As DataRow, ByVal psRelTxt As String, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        ' The same overwrite on an update, so saving a category always rewrites its rel text with
        ' the caller's value, not the grid's.
        Return withRelTxt(updateRow("dictionary_catagory_1", pdr, "dictCat1_id", sDictColumns("dictCat1", "dictTab"), psStaff), "dictCat1_rel_txt", psRelTxt)
    End Function

    Public Function deleteDict1(ByVal psID As String) As MySqlCommand
        Return cmd("DELETE FROM dictionary_catagory_1 WHERE dictCat1_id = @p0", psID)
    End Function

    Public Function insertDict2(ByVal pdr As DataRow, ByVal psRelTxt As String, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        ' Level 2 hangs under level 1: the parent column is dictCat1_id.
        Return withRelTxt(insertRow("dictionary_catagory_2", pdr, "dictCat2_id," & sDictColumns("dictCat2", "dictCat1"), psStaff), "dictCat2_rel_txt", psRelTxt)
    End Function

    Public Function updateDict2(ByVal pdr As DataRow, ByVal psRelTxt As String, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return withRelTxt(updateRow("dictionary_catagory_2", pdr, "dictCat2_id", sDictColumns("dictCat2", "dictCat1"), psStaff), "dictCat2_rel_txt", psRelTxt)
    End Function

    Public Function deleteDict2(ByVal psID As String) As MySqlCommand
        Return cmd("DELETE FROM dictionary_catagory_2 WHERE dictCat2_id = @p0", psID)
    End Function

    Public Function insertDict3(ByVal pdr As DataRow, ByVal psRelTxt As String, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        ' Level 3 hangs under level 2 through dictCat2_id.
        Return withRelTxt(insertRow("dictionary_catagory_3", pdr, "dictCat3_id," & sDictColumns("dictCat3", "dictCat2"), psStaff), "dictCat3_rel_txt", psRelTxt)
    End Function

    Public Function updateDict3(ByVal pdr As DataRow, ByVal psRelTxt As String, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return withRelTxt(updateRow("dictionary_catagory_3", pdr, "dictCat3_id", sDictColumns("dictCat3", "dictCat2"), psStaff), "dictCat3_rel_txt", psRelTxt)
    End Function

    Public Function deleteDict3(ByVal psID As String) As MySqlCommand
        Return cmd("DELETE FROM dictionary_catagory_3 WHERE dictCat3_id = @p0", psID)
    End Function

    Public Function updateDict1RelTxt(ByVal psTabID As String, ByVal psRelTxt As String) As MySqlCommand
        ' The tab id is passed first and so is @p0, though @p1 comes first in the text. Every
        ' level-1 row under the tab gets the same text in one statement.
        Return cmd("UPDATE dictionary_catagory_1 SET dictCat1_rel_txt = @p1 WHERE dictTab_id = @p0", psTabID, psRelTxt)
    End Function

    Public Function updateDict2RelTxt(ByVal psCat1ID As String, ByVal psRelTxt As String) As MySqlCommand
        ' The same cascade one level down: every level-2 row of the level-1 parent.
        Return cmd("UPDATE dictionary_catagory_2 SET dictCat2_rel_txt = @p1 WHERE dictCat1_id = @p0", psCat1ID, psRelTxt)
    End Function

    Public Function updateDict3RelTxt(ByVal psCat2ID As String, ByVal psRelTxt As String) As MySqlCommand
        ' The last level: every level-3 row of the level-2 parent.
        Return cmd("UPDATE dictionary_catagory_3 SET dictCat3_rel_txt = @p1 WHERE dictCat2_id = @p0", psCat2ID, psRelTxt)
    End Function
#End Region

#Region "Package"
    Private Const PACKAGE_COLUMNS As String = "payGrp_id,pack_order,pack_name_tc,pack_name_sc,pack_name_en,pack_amt,pack_expiry_dt"
    ''' <summary>
    ''' The detail's key is pack_id with packDtl_id. Neither is in this list, so an update can never
    ''' change which package a detail belongs to.
    ''' </summary>
    Private Const PACKAGE_DETAIL_COLUMNS As String = "payGrp_id,payItem_id,packDtl_order,packDtl_name_tc,packDtl_name_sc,packDtl_name_en,packDtl_total_amt"

    Public Function fetchPackage(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM package")
    End Function

    Public Function fetchPackageDetail(ByVal pbType As Boolean) As MySqlCommand
        Return cmd("SELECT * FROM package_detail")
    End Function

    Public Function insertPackage(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return insertRow("package", pdr, "pack_id," & PACKAGE_COLUMNS, psStaff)
    End Function

    Public Function updatePackage(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return updateRow("package", pdr, "pack_id", PACKAGE_COLUMNS, psStaff)
    End Function

    Public Function deletePackage(ByVal psPackID As String) As MySqlCommand
        Return cmd("DELETE FROM package WHERE pack_id = @p0", psPackID)
    End Function

    Public Function insertPackageDetail(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        ' Both key columns are inserted with the row, so the caller supplies packDtl_id within its
        ' package.
        Return insertRow("package_detail", pdr, "pack_id,packDtl_id," & PACKAGE_DETAIL_COLUMNS, psStaff)
    End Function

    Public Function updatePackageDetail(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String, ByVal psB As String) As MySqlCommand
        Return updateRow("package_detail", pdr, "pack_id,packDtl_id", PACKAGE_DETAIL_COLUMNS, psStaff)
    End Function

    ''' <summary>
    ''' Deletes every detail of the package.
    ''' </summary>
    Public Function deletePackDetail(ByVal psPackID As String) As MySqlCommand
        ' Matches on pack_id only, so it takes every detail of the package; deletePackageDetail
        ' adds packDtl_id to remove one.
        Return cmd("DELETE FROM package_detail WHERE pack_id = @p0", psPackID)
    End Function

    Public Function deletePackageDetail(ByVal psPackID As String, ByVal psDtlID As String) As MySqlCommand
        Return cmd("DELETE FROM package_detail WHERE pack_id = @p0 AND packDtl_id = @p1", psPackID, psDtlID)
    End Function
#End Region

#Region "Payment"
    Private Const PAY_GROUP_COLUMNS As String = "payGrp_order,payGrp_item_name_tc,payGrp_item_name_sc,payGrp_item_name_en"
    Private Const PAY_METHOD_COLUMNS As String = "payMethod_order,payMethod_name_tc,payMethod_name_sc,payMethod_name_en"
    Private Const PAY_ITEM_COLUMNS As String = "payItem_order,payItem_name_tc,payItem_name_sc,payItem_name_en,payItem_type,payItem_herb_cost_setting,payItem_herb_day,payItem_cost,payItem_default,payItem_display,payItem_default_prepaid,payItem_prepaid_amt"
    Private Const PAY_DISCOUNT_COLUMNS As String = "payDisct_order,payDisct_name_tc,payDisct_name_sc,payDisct_name_en,payDisct_formula,payDisct_val"
    Private Const TAX_RATE_COLUMNS As String = "taxRate_name,taxRate_val"

    ''' <summary>
    ''' Only active groups: a removed group is retired, not deleted, since patients may still
    ''' point at it.
    ''' </summary>
    Public Function fetchPaymentGroup(Optional ByVal pbType As Boolean = False) As MySqlCommand
        ' Pairs with updatePaymentGroupStatus: setting a group to 0 drops it from this fetch
        ' without deleting the row. The ORDER BY gives the screens the groups in their set order.
        Return cmd("SELECT * FROM payment_group WHERE payGrp_status = 1 ORDER BY payGrp_order")
    End Function

    Public Function fetchPayMethod() As MySqlCommand
        Return cmd("SELECT * FROM payment_method")
    End Function

    Public Function fetchPaymentItem(Optional ByVal pbType As Boolean = False) As MySqlCommand
        Return cmd("SELECT * FROM payment_item ORDER BY payItem_order")
    End Function

    ''' <summary>
    ''' payDisct_forVal comes back empty for the caller to fill with the formula text.
    ''' </summary>
    Public Function fetchPaymentDiscount() As MySqlCommand
        ' The LEFT JOIN keeps a discount whose group row is missing, with payGrp_item_name_sc
        ' NULL. The CAST makes payDisct_forVal come back as a text column in the DataTable.
        Return cmd("SELECT d.*, g.payGrp_item_name_sc, CAST('' AS CHAR(20)) AS payDisct_forVal FROM payment_discount d LEFT JOIN payment_group g ON g.payGrp_id = d.payGrp_id")
    End Function

    Public Function insertPaymentGroup(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psA As String = "", Optional ByVal psB As String = "") As MySqlCommand
        Return insertRow("payment_group", pdr, "payGrp_id," & PAY_GROUP_COLUMNS, psStaff)
    End Function

    Public Function updatePaymentGroup(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psA As String = "", Optional ByVal psB As String = "") As MySqlCommand
        Return updateRow("payment_group", pdr, "payGrp_id", PAY_GROUP_COLUMNS, psStaff)
    End Function

    Public Function updatePaymentGroupStatus(ByVal psGrpID As String) As MySqlCommand
        ' Retiring sets the status to 0, which fetchPaymentGroup filters out. Patients still
        ' pointing at the group keep their payGrp_id.
        Return cmd("UPDATE payment_group SET payGrp_status = 0 WHERE payGrp_id = @p0", psGrpID)
    End Function

    Public Function insertPaymentMethod(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String) As MySqlCommand
        Return insertRow("payment_method", pdr, "payMethod_id," & PAY_METHOD_COLUMNS, psStaff)
    End Function

    Public Function updatePaymentMethod(ByVal pdr As DataRow, ByVal psStaff As String, ByVal psA As String) As MySqlCommand
        Return updateRow("payment_method", pdr, "payMethod_id", PAY_METHOD_COLUMNS, psStaff)
    End Function

    Public Function deletePaymentMethod(ByVal psID As String) As MySqlCommand
        Return cmd("DELETE FROM payment_method WHERE payMethod_id = @p0", psID)
    End Function

    Public Function insertPaymentItem(ByVal pdr As DataRow, ByVal psStaff As String, ByVal pdtItem As DataTable, ByVal pdtPresPaymethod As DataTable, Optional ByVal psA As String = "", Optional ByVal psB As String = "") As MySqlCommand
        ' The key is payGrp_id with payItem_id, and both are inserted from the row.
        Return insertRow("payment_item", pdr, "payGrp_id,payItem_id," & PAY_ITEM_COLUMNS, psStaff)
    End Function

    Public Function updatePaymentItem(ByVal pdr As DataRow, ByVal psStaff As String, ByVal pdtItem As DataTable, ByVal pdtPresPaymethod As DataTable, Optional ByVal psA As String = "", Optional ByVal psB As String = "") As MySqlCommand
        Return updateRow("payment_item", pdr, "payGrp_id,payItem_id", PAY_ITEM_COLUMNS, psStaff)
    End Function

    Public Function deletePaymentItem(ByVal psItemID As String, ByVal psGrpID As String) As MySqlCommand
        ' The item id is @p0 and the group id @p1, so callers pass the item first even though the
        ' group id comes first in the key used by updatePaymentItem.
        Return cmd("DELETE FROM payment_item WHERE payItem_id = @p0 AND payGrp_id = @p1", psItemID, psGrpID)
    End Function

    Public Function insertPaymentDiscount(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psA As String = "", Optional ByVal psB As String = "") As MySqlCommand
        Return insertRow("payment_discount", pdr, "payGrp_id,payDisct_id," & PAY_DISCOUNT_COLUMNS, psStaff)
    End Function

    Public Function updatePaymentDiscount(ByVal pdr As DataRow, ByVal psStaff As String, Optional ByVal psA As String = "", Optional ByVal psB As String = "") As MySqlCommand
        Return updateRow("payment_discount", pdr, "payGrp_id,payDisct_id", PAY_DISCOUNT_COLUMNS, psStaff)
    End Function

    Public Function deletePaymentDiscount(ByVal psDisctID As String, ByVal psGrpID As String) As MySqlCommand
        ' The same order as deletePaymentItem: the discount id first, then the group id.
        Return cmd("DELETE FROM payment_discount WHERE payDisct_id = @p0 AND payGrp_id = @p1", psDisctID, psGrpID)
    End Function

    Public Function insertTaxRate(ByVal pdr As DataRow) As MySqlCommand
        ' No staff code is passed, so the insert has no create_by or create_dt and the update
        ' below has no update_by or update_dt.
        Return insertRow("tax_rate", pdr, "taxRate_id," & TAX_RATE_COLUMNS)
    End Function

    Public Function updateTaxRate(ByVal pdr As DataRow) As MySqlCommand
        Return updateRow("tax_rate", pdr, "taxRate_id", TAX_RATE_COLUMNS)
    End Function

    Public Function countPaymentGroupPatient(ByVal psGrpID As String) As MySqlCommand
        ' COUNT(*) always returns one row, so clsDB.sExReader(…, "COUNTPAT") gives "0", not "",
        ' for a group with no patients.
        Return cmd("SELECT COUNT(*) AS COUNTPAT FROM patient WHERE payGrp_id = @p0", psGrpID)
    End Function

    ''' <summary>
    ''' Moves every patient of one group to another; "NULL" leaves them in no group.
    ''' </summary>
    Public Function updatePatient(ByVal psFromGrpID As String, ByVal psToGrpID As String) As MySqlCommand
        ' Example: updatePatient("3", "NULL") binds DBNull as @p1, giving SET payGrp_id = NULL
        ' WHERE payGrp_id = '3'. Any other text is stored as the new group id.
        Return cmd("UPDATE patient SET payGrp_id = @p1 WHERE payGrp_id = @p0", psFromGrpID, IIf(psToGrpID = "NULL", DBNull.Value, psToGrpID))
    End Function
#End Region

End Class
