' Loads payment groups, payment items, packages and package items into WinForms controls, and
' keeps package and package-item edits in memory until they are saved to the database in one pass.
' The four clsDB objects are shared state. The fetch methods create them, the filter methods
' narrow their DataViews, and modifyPack, addPackItem and removePackItem change their DataTables.
' savePackage first renumbers newly added IDs against the database. It then writes the package
' rows and then the package-item rows inside a transaction opened on dbPackage. The fetch methods
' must run before any other member, because until then the filter and edit methods work on empty
' clsDB objects.
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows.Forms

Public Class clsDMPackage
    ''' <summary>
    ''' Every Catch in this class hands the exception to this logger with an empty second argument
    ''' instead of raising it. The one exception is editPack.
    ''' </summary>
    Dim EL As New DLL_Error_Log.clsErrorLog
    Dim clsOther As New DLL_Others.clsOther
    Dim clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Supplies sMaxItemID and iMaxItemOrder for new IDs and order values, and is built with the
    ''' same language and guard values as this object.
    ''' </summary>
    Private clsDM As clsDM

    ''' <summary>
    ''' Their DataTables hold unsaved package and package-item edits, tracked through
    ''' DataRow.RowState, until savePackage sends them to the database.
    ''' </summary>
    Dim dbPackage As New DLL_Connection.clsDB
    Dim dbPackageItem As New DLL_Connection.clsDB
    ''' <summary>
    ''' These are replaced by fetchPayGrp and fetchPayItem. filterPayGrp and addPackItem read
    ''' dbPayItem's DataView, so fetchPayItem must have run first.
    ''' </summary>
    Private dbPayGrp As New DLL_Connection.clsDB
    Private dbPayItem As New DLL_Connection.clsDB

    Private bEditMode As Boolean
    ''' <summary>
    ''' Applied in fetchPackageItem as the selection text colour of the quantity column only.
    ''' </summary>
    Private cSelectForeColor As Color = Color.LightSalmon
    ''' <summary>
    ''' Selects column headers, the combo's display column and message-box text. A code other than
    ''' "tc", "sc" or "en" matches no Case in the column builders and falls to Case Else in the
    ''' messages.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As String = 0

    ''' <summary>
    ''' The guard value is passed unchanged to the clsDM helper together with the language.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
        clsDM = New clsDM(msLang, piGuard)
    End Sub


    Public Property EditMode() As Boolean
        Get
            EditMode = bEditMode
        End Get
        Set(ByVal value As Boolean)
            bEditMode = value
        End Set
    End Property

    '載入付款組別下拉選項
    Public Sub fetchPayGrp(ByVal pcmb As ComboBox)
        Try
            ' The False argument to fetchPaymentGroup is passed on as given. Each call builds a
            ' new clsDB, so a ComboBox bound earlier keeps pointing at the old view.
            dbPayGrp = New DLL_Connection.clsDB(clsSQL.fetchPaymentGroup(False))
            ' DataSource is cleared first so that the new DisplayMember and ValueMember are set
            ' while nothing is bound. The combo is bound to the fresh view only at the end.
            pcmb.DataSource = Nothing

            ' Only the name column for the current language is shown. An unknown language code
            ' leaves DisplayMember as it was.
            Select Case msLang
                Case "tc"
                    pcmb.DisplayMember = "payGrp_item_name_tc"
                Case "sc"
                    pcmb.DisplayMember = "payGrp_item_name_sc"
                Case "en"
                    pcmb.DisplayMember = "payGrp_item_name_en"
            End Select
            pcmb.ValueMember = "payGrp_id"
            pcmb.DataSource = dbPayGrp.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    '載入付款項目
    Public Sub fetchPayItem(ByVal pgrd As DataGridView)
        Try
            ' Each call replaces dbPayItem. addPackItem indexes into this DataView by grid row, so
            ' the grid and dbPayItem.DataView must stay the same view.
            dbPayItem = New DLL_Connection.clsDB(clsSQL.fetchPaymentItem(False))


            ' Unbinding first lets the column definitions be added before the new source supplies
            ' its rows.
            pgrd.DataSource = Nothing

            ' Key and order columns get width 0 and False. Across the whole column set, only the
            ' current language's name column gets width 100 and True in the fifth argument.
            clsOther.addColumn(pgrd, "", "payGrp_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "名稱", "payItem_name_tc", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "payItem_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱(英)", "payItem_name_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "名称", "payItem_name_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称", "payItem_name_sc", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称(英)", "payItem_name_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "Chi. Name", "payItem_name_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Chi. Name", "payItem_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Item Name", "payItem_name_en", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            clsOther.addColumn(pgrd, "", "payItem_type", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_herb_cost_setting", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_herb_day", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_cost", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_default", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_display", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_default_prepaid", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_prepaid_amt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

            ' Unlike the package grids, this view is bound without a Sort, so rows appear in the
            ' order the query returned them.
            pgrd.DataSource = dbPayItem.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub


    '載入套票
    Public Sub fetchPackage(ByVal pgrd As DataGridView)
        Try
            ' Replaces dbPackage. Its DataView is later filtered by filterPayGrp and renumbered by
            ' delPack.
            dbPackage = New DLL_Connection.clsDB(clsSQL.fetchPackage(False))


            pgrd.DataSource = Nothing

            clsOther.addColumn(pgrd, "", "pack_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payGrp_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "pack_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "名稱(中)", "pack_name_tc", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称(中)", "pack_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱(英)", "pack_name_en", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    ' The custom format "0.0\0" shows one rounded decimal digit followed by a
                    ' literal 0. For example, 12.34 displays as 12.30.
                    clsOther.addColumn(pgrd, "金額", "pack_amt", 100, 0, True, True, 0, "0.0\0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "結束日期", "pack_expiry_dt", 120, 0, True, True, 0, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "名稱(中)", "pack_name_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称(中)", "pack_name_sc", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱(英)", "pack_name_en", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "金额", "pack_amt", 100, 0, True, True, 0, "0.0\0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "结束日期", "pack_expiry_dt", 120, 0, True, True, 0, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    ' In English the Chinese name column is visible with width 100, with False and
                    ' 1 in the sixth and seventh arguments. The other two languages show their own
                    ' name column with True and 0.
                    clsOther.addColumn(pgrd, "Chi. Name", "pack_name_tc", 100, 0, True, False, 1, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Chi. Name", "pack_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Eng. Name", "pack_name_en", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Amount", "pack_amt", 100, 0, True, True, 0, "0.0\0", DataGridViewContentAlignment.MiddleRight, Nothing)
                    clsOther.addColumn(pgrd, "Expiry Date", "pack_expiry_dt", 120, 0, True, True, 0, "yyyy/MM/dd", DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            ' The sort is set before binding, so the grid lists packages by pack_order. delPack
            ' rewrites pack_order to 0..n-1 to match this order.
            dbPackage.DataView.Sort = "pack_order"
            pgrd.DataSource = dbPackage.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    '載入套票付款項目
    Public Sub fetchPackageItem(ByVal pgrd As DataGridView)
        Try
            ' Replaces dbPackageItem, which filterPackage, addPackItem, removePackItem, delPack
            ' and the ID renumbering all work on.
            dbPackageItem = New DLL_Connection.clsDB(clsSQL.fetchPackageDetail(False))

            pgrd.DataSource = Nothing

            clsOther.addColumn(pgrd, "", "pack_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "packDtl_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payGrp_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "payItem_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            clsOther.addColumn(pgrd, "", "packDtl_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "名稱", "packDtl_name_tc", 150, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "packDtl_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱(英)", "packDtl_name_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "數量", "packDtl_total_amt", 100, 0, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleRight, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "名称", "packDtl_name_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称", "packDtl_name_sc", 150, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称(英)", "packDtl_name_en", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "數量", "packDtl_total_amt", 100, 0, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleRight, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "Chi. Name", "packDtl_name_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Chi. Name", "packDtl_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Eng. Name", "packDtl_name_en", 150, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Total Amount", "packDtl_total_amt", 100, 0, True, False, 0, Nothing, DataGridViewContentAlignment.MiddleRight, Nothing)
            End Select

            ' Rows follow packDtl_order, which removePackItem renumbers to 0..n-1 and addPackItem
            ' sets for new rows.
            dbPackageItem.DataView.Sort = "packDtl_order"
            pgrd.DataSource = dbPackageItem.DataView

            ' Columns are matched by DataPropertyName rather than by index. The quantity column is
            ' the only one given the LightSalmon selection colour.
            For i As Integer = 0 To pgrd.ColumnCount - 1
                If pgrd.Columns(i).DataPropertyName = "packDtl_total_amt" Then pgrd.Columns(i).DefaultCellStyle.SelectionForeColor = cSelectForeColor
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    '按付款組別過濾付款項目及套票
    Public Sub filterPayGrp(ByVal psID As String)
        Try
            ' An empty ID is mapped to "0" because "payGrp_id = " with nothing after it is not a
            ' valid filter expression. Mapping it to "0" also empties both lists.
            If psID = "" Then psID = "0"

            ' Pay items and packages are filtered together, so both grids always show the same pay
            ' group. delPack and addPack rely on the package view being limited to that group.
            dbPayItem.DataView.RowFilter = "payGrp_id = " & psID & ""
            dbPackage.DataView.RowFilter = "payGrp_id = " & psID & ""

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    '按套票過濾套票項目
    Public Sub filterPackage(ByVal psID As String)
        Try
            ' The ID is inserted unquoted, so it must be numeric. An empty value is not mapped to
            ' "0" here, and the invalid expression raises an exception that the Catch logs.
            dbPackageItem.DataView.RowFilter = "pack_id = " & psID & ""
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' No exception handling here, so a failure in any updateDataSet reaches the caller. The detail
    ''' set is refreshed first and the pay groups last.
    ''' </summary>
    Public Sub reloadPackage()
        dbPackageItem.updateDataSet()
        dbPackage.updateDataSet()
        dbPayItem.updateDataSet()
        dbPayGrp.updateDataSet()
    End Sub

    Public Function modifyPack(ByVal piRowIndex As Integer, ByVal pdv As DataView, ByVal psPayGrpID As String, ByVal psMode As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psPrice As String, ByVal psEndDate As String, Optional ByVal psEngItem As String = "") As Boolean
        Dim sID As String = "0"

        Try

            ' sID stays "0" when no row is selected (index -1). It is used only by the EDIT
            ' duplicate check, to leave the edited row out of the comparison.
            If piRowIndex > -1 Then sID = pdv(piRowIndex)("pack_id").ToString

            ' Deletions skip validation entirely. Modes other than ADD, EDIT and DEL are validated
            ' and then return True without changing anything.
            If psMode <> "DEL" Then
                If bValidationPack(psMode, psPayGrpID, sID, psItem_tc, psItem_sc, psEngItem, psPrice, psEndDate) = False Then Return False
            End If

            ' For ADD the new row goes into dbPackage.DataTable, not into pdv, and appears in pdv
            ' only if it passes pdv's current filter.
            Select Case psMode
                Case "ADD"
                    Return addPack(psItem_tc, psItem_sc, psPrice, psEndDate, psPayGrpID, dbPackage.DataTable, psEngItem)
                Case "EDIT"
                    ' editPack passes its errors on to the Catch below. delPack logs its own and
                    ' returns nothing, so DEL returns True whenever it is reached.
                    editPack(piRowIndex, psItem_tc, psItem_sc, psPrice, psEndDate, pdv, psEngItem)
                Case "DEL"
                    delPack(piRowIndex, pdv)
            End Select

            Return True

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    Public Function addPackItem(ByVal piRowIndex As Integer, ByVal psPayGrpID As String, ByVal psPackID As String, ByVal pdv As DataView) As Boolean
        Dim drItem() As DataRow = Nothing
        Dim sID As String = ""
        Try
            ' piRowIndex is a row of dbPayItem.DataView (the pay item grid), not of pdv. pdv is
            ' the package-item view the new line is added to.
            Dim dvPG As DataRowView = dbPayItem.DataView(piRowIndex)

            ' Select searches the whole package-item table, ignoring any view filter. Rows already
            ' marked Deleted are not returned, so a removed item can be added again as a new row.
            drItem = dbPackageItem.DataTable.Select("payGrp_id = " & psPayGrpID & " AND payItem_id = " & dvPG("payItem_id").ToString & " AND pack_id = " & psPackID & "")

            ' No existing line for this pay item in this package, so a new one is created with
            ' quantity 1. An existing line only has its quantity raised.
            If drItem.Length = 0 Then
                ' Returns "" only when sMaxPackItemID fails. A package with no items yields "0".
                sID = sMaxPackItemID(dbPackageItem.DataTable, psPackID)
                If sID <> "" Then
                    ' DataView.AddNew puts the pending row at the end of the view until EndEdit,
                    ' which is why every assignment below addresses index Count - 1.
                    pdv.AddNew.BeginEdit()

                    pdv(pdv.Count - 1)("pack_id") = psPackID
                    pdv(pdv.Count - 1)("packDtl_id") = sID
                    pdv(pdv.Count - 1)("payGrp_id") = psPayGrpID
                    pdv(pdv.Count - 1)("payItem_id") = dvPG("payItem_id").ToString
                    ' Order and names are copied from the pay item at the time of adding. Later
                    ' changes to the pay item do not update this line.
                    pdv(pdv.Count - 1)("packDtl_order") = clsDM.iMaxItemOrder(dbPackageItem.DataTable, "packDtl_order", "pack_id", psPackID)

                    pdv(pdv.Count - 1)("packDtl_name_tc") = dvPG("payItem_name_tc").ToString
                    pdv(pdv.Count - 1)("packDtl_name_sc") = dvPG("payItem_name_sc").ToString
                    pdv(pdv.Count - 1)("packDtl_name_en") = dvPG("payItem_name_en").ToString
                    ' After EndEdit the view re-sorts by packDtl_order, so the row is no longer
                    ' guaranteed to be at index Count - 1.
                    pdv(pdv.Count - 1)("packDtl_total_amt") = 1

                    pdv(pdv.Count - 1).EndEdit()

                    Return True
                End If
                ' Reached only when sMaxPackItemID failed. The error has already been logged, and
                ' the user is told the item could not be added.
                Select Case msLang
                    Case "tc"
                        MsgBox("無法加入", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("无法加入", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Invalid Input", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("無法加入", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            Else
                ' Only payItem_id is compared here, so pdv must already be filtered to psPackID by
                ' filterPackage. Otherwise a same-item line from another package could be
                ' incremented. If no row matches, nothing changes but True is still returned.
                For i As Integer = 0 To pdv.Count - 1
                    ' Both sides are trimmed strings, so an ID of 12 matches "12 ". Adding the
                    ' same item three times gives a quantity of 3 on one line.
                    If pdv(i)("payItem_id").ToString.Trim = drItem(0)("payItem_id").ToString.Trim Then
                        pdv(i).BeginEdit()
                        pdv(i)("packDtl_total_amt") += 1
                        pdv(i).EndEdit()
                        Exit For
                    End If
                Next
                Return True
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    Public Function removePackItem(ByVal piRowIndex As Integer, ByVal pdv As DataView) As Boolean
        Try
            Dim dr As DataRowView = pdv(piRowIndex)

            ' The index is applied to dbPackageItem.DataView while the renumbering walks pdv, so
            ' both must show the same rows in the same order. An Added row is removed outright,
            ' and a loaded row becomes Deleted for savePackage.
            dbPackageItem.DataView.Delete(piRowIndex)

            ' Closes the gap left by the removal. For example, orders 0,1,2,3 with index 1 removed
            ' become 0,1,2.
            For i As Integer = 0 To pdv.Count - 1
                pdv(i).BeginEdit()
                pdv(i)("packDtl_order") = i
                pdv(i).EndEdit()
            Next

            dr = Nothing
            Return True

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    Public Function savePackage(ByVal psStaff As String)
        Try

            ' Every statement below, detail ones included, is issued through dbPackage, the same
            ' object whose bCommitTransaction decides the final result.
            dbPackage.beginTransaction(True, psStaff)
            ' This must run before GetChanges, because it rewrites pack_id on added packages and
            ' their items. The change set taken afterwards then carries the final IDs.
            validatePackID()   'make sure no conflict for ADD Mode

            ' GetChanges returns Nothing when there is no pending edit. An empty DataTable is
            ' substituted so that the loop runs zero times. IIf evaluates both branches, so
            ' GetChanges is called twice.
            Dim dtChanges As Object = IIf(dbPackage.DataTable.GetChanges Is Nothing, New DataTable, dbPackage.DataTable.GetChanges)

            'insert new, update modified, delete deleted 
            For i As Integer = 0 To dtChanges.Rows.Count - 1
                ' Each changed row produces exactly one kind of statement, chosen by its RowState.
                ' The loop stops at the first statement that fails, and later rows are not sent.
                Select Case dtChanges.Rows(i).RowState
                    Case DataRowState.Added
                        ' The SQL text is built by clsSQL from the row and the staff code. The
                        ' remaining arguments are passed to bExNonQuery as given.
                        If dbPackage.bExNonQuery(clsSQL.insertPackage(dtChanges.Rows(i), psStaff, "", ""), True, "", "tcma") = False Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        Else
                            Continue For
                        End If

                    Case DataRowState.Modified
                        If dbPackage.bExNonQuery(clsSQL.updatePackage(dtChanges.Rows(i), psStaff, "", ""), True, "", "tcma") = False Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        Else
                            Continue For
                        End If

                    Case DataRowState.Deleted
                        ' A Deleted row's current values cannot be read, so RejectChanges restores
                        ' them on this GetChanges copy to read pack_id. The live table is
                        ' unaffected.
                        dtChanges.Rows(i).RejectChanges()
                        ' The package's items are deleted before the package itself, so no item
                        ' rows are left pointing at a removed package.
                        If dbPackage.bExNonQuery(clsSQL.deletePackDetail(dtChanges.Rows(i).Item("pack_id").ToString), True, "", "tcma") = False Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        Else
                            If dbPackage.bExNonQuery(clsSQL.deletePackage(dtChanges.Rows(i).Item("pack_id").ToString), True, "", "tcma") = False Then
                                Select Case msLang
                                    Case "tc"
                                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                    Case "sc"
                                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                    Case "en"
                                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                    Case Else
                                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                End Select
                                Return False
                            End If
                        End If

                End Select
            Next

            dtChanges = Nothing


            ' Runs after the package statements and after validatePackID. Item pack_ids already
            ' carry their final package IDs when the per-package maximum is looked up.
            validatePackDtlID()   'make sure no conflict for ADD Mode
            ' This is the same substitution as above. Item inserts run after package inserts, so a
            ' new item's package row has already been sent.
            Dim dtChangesIt As Object = IIf(dbPackageItem.DataTable.GetChanges Is Nothing, New DataTable, dbPackageItem.DataTable.GetChanges)


            For i As Integer = 0 To dtChangesIt.Rows.Count - 1
                Select Case dtChangesIt.Rows(i).RowState
                    Case DataRowState.Added
                        If dbPackage.bExNonQuery(clsSQL.insertPackageDetail(dtChangesIt.Rows(i), psStaff, "", ""), True, "", "tcma") = False Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        Else
                            Continue For
                        End If

                    Case DataRowState.Modified
                        If dbPackage.bExNonQuery(clsSQL.updatePackageDetail(dtChangesIt.Rows(i), psStaff, "", ""), True, "", "tcma") = False Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        Else
                            Continue For
                        End If

                    Case DataRowState.Deleted
                        ' As for packages, the deleted copy is restored so that pack_id and
                        ' packDtl_id can be read, which together identify the item row.
                        dtChangesIt.Rows(i).RejectChanges()
                        If dbPackage.bExNonQuery(clsSQL.deletePackageDetail(dtChangesIt.Rows(i).Item("pack_id").ToString, dtChangesIt.Rows(i).Item("packDtl_id").ToString), True, "", "tcma") = False Then
                            Select Case msLang
                                Case "tc"
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        End If
                End Select
            Next

            dtChangesIt = Nothing

            ' The True result is returned only when the commit succeeds. A failed commit shows the
            ' same "save failed" message as a failed statement.
            If dbPackage.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                End Select

                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    Public Function bHasChange() As Boolean
        Try
            ' Or evaluates both sides, so both DataSets are always checked. Any error is logged
            ' and reported as no change.
            Return dbPackage.DataSet.HasChanges Or dbPackageItem.DataSet.HasChanges
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

#Region "Private Function"

    Private Function bValidationPack(ByVal psMode As String, ByVal psPayGrpID As String, ByVal psID As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psItem_en As String, ByVal psPrice As String, ByVal psEndDate As String) As Boolean
        Dim sModeStr As String = ""

        Try
            ' Only the traditional Chinese and English names are checked, so a package with only a
            ' simplified Chinese name is refused.
            If psItem_tc.Trim = "" AndAlso psItem_en.Trim = "" Then
                Select Case msLang
                    Case "sc"
                        MsgBox("请输入名称", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input item name", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入名稱", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            ' For EDIT the edited package is excluded by its ID, so saving a row under its own
            ' unchanged name is not a duplicate. For ADD the clause is empty.
            If psMode = "EDIT" Then sModeStr = " AND pack_id <> " & psID & ""

            ' A match on any one of the three names within the same pay group counts as a
            ' duplicate. Single quotes are doubled so that names containing them stay valid in the
            ' filter. Empty names are not compared, since all names but one are optional.
            If (psItem_tc.Trim <> "" AndAlso dbPackage.DataTable.Select("pack_name_tc = '" & psItem_tc.Replace("'", "''") & "' AND payGrp_id = " & psPayGrpID & "" & sModeStr).Length > 0 OrElse psItem_sc.Trim <> "" AndAlso dbPackage.DataTable.Select("pack_name_sc = '" & psItem_sc.Replace("'", "''") & "' AND payGrp_id = " & psPayGrpID & "" & sModeStr).Length > 0) OrElse psItem_en.Trim <> "" AndAlso dbPackage.DataTable.Select("pack_name_en = '" & psItem_en.Replace("'", "''") & "' AND payGrp_id = " & psPayGrpID & "" & sModeStr).Length > 0 Then
                Select Case msLang
                    Case "sc"
                        MsgBox("名称重复", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Duplicated Item", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("名稱重複", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            ' The string is compared to 0 through implicit numeric conversion after TryParse has
            ' confirmed it is a number. "12.5" passes, "-1" fails the comparison and "abc" fails
            ' the parse.
            If Not (Double.TryParse(psPrice, New Double) AndAlso psPrice >= 0) Then
                Select Case msLang
                    Case "tc"
                        MsgBox("金額不是數字或不可小於零", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("金额不是数字或不可小於零", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Value is not numeric and cannot be smaller than zero ", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("金額不是數字或不可小於零", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            ' The date is parsed with the current culture and compared with today at midnight. An
            ' end date of today passes and yesterday fails. The ElseIf runs only after a
            ' successful parse, so CDate cannot fail there.
            If Not (Date.TryParse(psEndDate, New Date)) Then
                Select Case msLang
                    Case "tc"
                        MsgBox("日期格式錯誤", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("日期格式错误", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Invalid Date format ", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("日期格式錯誤", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False

            ElseIf CDate(psEndDate) < New Date(Now.Year, Now.Month, Now.Day) Then
                Select Case msLang
                    Case "tc"
                        MsgBox("結束日期不可小於今日日期", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("结束日期不可小於今日日期", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("End date cannot be earlier than today", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("結束日期不可小於今日日期", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            Return True

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    Private Function addPack(ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psPrice As String, ByVal psEndDate As String, ByVal psPayGrpID As String, ByVal pdt As DataTable, ByVal psEngItem As String) As Boolean
        Dim sID As String = ""
        Dim dr As DataRow = Nothing

        Try
            ' The new ID comes from the local table alone. validatePackID later moves it above the
            ' database's maximum if they overlap. An empty result means the helper failed.
            sID = clsDM.sMaxItemID(dbPackage.DataTable, "pack_id")

            If sID <> "" Then
                dr = pdt.NewRow
                dr("pack_id") = sID
                dr("payGrp_id") = psPayGrpID
                ' The order value is computed within the chosen pay group only, matching the
                ' per-group view that delPack renumbers.
                dr("pack_order") = clsDM.iMaxItemOrder(dbPackage.DataTable, "pack_order", "payGrp_id", psPayGrpID)

                dr("pack_name_tc") = psItem_tc.Trim
                dr("pack_name_sc") = psItem_sc.Trim
                dr("pack_name_en") = psEngItem.Trim

                ' The price is stored as text in the same "0.0\0" form the grid uses. For example,
                ' 7.25 becomes "7.20", with one decimal digit after rounding and then a literal 0.
                dr("pack_amt") = Format(CDbl(psPrice), "0.0\0")
                dr("pack_expiry_dt") = psEndDate

                ' Adding to the table marks the row Added. This is what validatePackID and
                ' savePackage select on, and savePackage turns it into an insert.
                pdt.Rows.Add(dr)

                Return True
            End If
            Select Case msLang
                Case "tc"
                    MsgBox("無法加入", MsgBoxStyle.Critical, "錯誤")
                Case "sc"
                    MsgBox("无法加入", MsgBoxStyle.Critical, "錯誤")
                Case "en"
                    MsgBox("Invalid Input", MsgBoxStyle.Critical, "Error")
                Case Else
                    MsgBox("無法加入", MsgBoxStyle.Critical, "錯誤")
            End Select
            Return False

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    Private Sub editPack(ByVal piRowIndex As Integer, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psPrice As String, ByVal psEndDate As String, ByVal pdv As DataView, ByVal psEngItem As String)
        Try
            ' Writing through the DataRowView indexer opens an edit on the row. Validation has
            ' already been done by modifyPack.
            pdv(piRowIndex)("pack_name_tc") = psItem_tc.Trim
            pdv(piRowIndex)("pack_name_sc") = psItem_sc.Trim
            pdv(piRowIndex)("pack_name_en") = psEngItem.Trim
            pdv(piRowIndex)("pack_amt") = Format(CDbl(psPrice), "0.0\0")
            pdv(piRowIndex)("pack_expiry_dt") = psEndDate

            ' EndEdit commits the values to the row, making its RowState Modified, which
            ' savePackage turns into an update.
            pdv(piRowIndex).EndEdit()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Private Sub delPack(ByVal piRowIndex As Integer, ByVal pdv As DataView)
        Try
            ' The table's DefaultView is used so that all of the package's items can be found
            ' regardless of the grid's own filter.
            Dim dvDtl As DataView = dbPackageItem.DataTable.DefaultView
            dvDtl.RowFilter = "pack_id = " & pdv(piRowIndex)("pack_id").ToString

            ' Deleting shrinks the view, so the loop runs from the last index down to 0. Walking
            ' upward would skip every other row.
            For i As Integer = dvDtl.Count - 1 To 0 Step -1 'ready for delete all relative items
                dvDtl.Delete(i)
            Next

            ' The filter is cleared so that later users of DefaultView, such as sMaxPackItemID and
            ' validatePackDtlID, see all rows again.
            dvDtl.RowFilter = ""
            dvDtl = Nothing

            ' A loaded package becomes Deleted and is removed in the database by savePackage. A
            ' package added since loading is dropped at once.
            pdv.Delete(piRowIndex) 'mark as deleted instead of physical delete

            'resort
            For i As Integer = 0 To pdv.Count - 1
                ' Renumbering runs over whatever pdv currently shows, normally one pay group after
                ' filterPayGrp. For example, orders 0,1,2 with the first deleted become 0,1.
                pdv(i)("pack_order") = i
                pdv(i).EndEdit()
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    Private Function sMaxPackItemID(ByVal pdt As DataTable, ByVal psPackID As String) As String
        Try
            ' The next item ID is per package, taken from the local table. For example, existing
            ' IDs 0, 1 and 3 give 4.
            Dim dvDtl As DataView = pdt.DefaultView
            dvDtl.RowFilter = "pack_id = " & psPackID & ""
            If dvDtl.Count > 0 Then
                ' Sort is set on DefaultView and not reset in Finally, so the view stays sorted by
                ' packDtl_id descending after this call.
                dvDtl.Sort = "packDtl_id DESC"
                ' Option Strict is off, so the boxed value plus 1 is converted to the String
                ' return type.
                Return pdt.DefaultView(0)("packDtl_id") + 1
            Else
                ' A package with no items starts at 0. The result is the string "0", which
                ' addPackItem accepts as valid.
                Return 0
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        Finally
            ' Runs on every path, so the package filter never stays on the shared DefaultView.
            pdt.DefaultView.RowFilter = ""
        End Try
    End Function
#End Region

    Private Sub validatePackID()
        Dim dr() As DataRow = Nothing
        Dim clsDB As New DLL_Connection.clsDB
        Dim sMaxDB As String = ""
        Dim sMinTbl As String = ""
        Try

            ' New packages are the only ones that can clash with IDs saved by others since
            ' loading. With none, the Finally still restores the view.
            dbPackage.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbPackage.DataTable.DefaultView.Count = 0 Then Exit Sub

            ' The current maximum pack_id in the database is read with a separate clsDB, outside
            ' the save transaction opened on dbPackage.
            sMaxDB = clsDB.sExReader(clsSQL.fetchMaxID("package", "pack_id", ""), "ID")

            Dim dvTbl As DataView = dbPackage.DataTable.DefaultView
            dvTbl.RowStateFilter = DataViewRowState.Added
            ' After sorting, the first added row holds the smallest new ID, which is compared with
            ' the database maximum.
            dvTbl.Sort = "pack_id"
            If dvTbl.Count = 0 Then Exit Sub
            sMinTbl = dvTbl(0)("pack_id").ToString
            dvTbl = Nothing

            ' If either value is not an integer, for example an empty result, no renumbering
            ' happens. And evaluates both parses.
            If Integer.TryParse(sMaxDB, New Integer) And Integer.TryParse(sMinTbl, New Integer) Then
                ' Shift = max - min + 1 moves the smallest new ID just above the database maximum
                ' and keeps the gaps. For example, max 20 with new IDs 18 and 19 gives 21 and 22.
                If CInt(sMaxDB) >= CInt(sMinTbl) Then
                    Dim dvNew As DataView = dbPackage.DataTable.DefaultView
                    dvNew.RowStateFilter = DataViewRowState.Added
                    dvNew.Sort = "pack_id DESC"
                    ' Working from the highest ID down means each raised value stays at the front
                    ' of the descending view. The remaining rows keep their indexes, and no two
                    ' new rows share an ID during the loop.
                    For i As Integer = 0 To dvNew.Count - 1
                        ' Items of the new package are moved to the same new pack_id before the
                        ' package itself changes, so they stay attached.
                        dr = dbPackageItem.DataTable.Select("pack_id = " & dvNew(i)("pack_id").ToString)

                        For j As Integer = 0 To dr.Length - 1
                            dr(j)("pack_id") = CInt(dvNew(i)("pack_id")) + (CInt(sMaxDB) - CInt(sMinTbl)) + 1
                        Next
                        dvNew(i)("pack_id") = CInt(dvNew(i)("pack_id")) + (CInt(sMaxDB) - CInt(sMinTbl)) + 1
                    Next

                    dvNew = Nothing
                End If
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            ' Restores the shared DefaultView to all current rows, unfiltered and unsorted,
            ' whether renumbering happened, was skipped or failed.
            dbPackage.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbPackage.DataTable.DefaultView.RowFilter = ""
            dbPackage.DataTable.DefaultView.Sort = ""
        End Try


    End Sub

    Private Sub validatePackDtlID()
        Dim dt As DataTable = Nothing
        Dim clsDB As New DLL_Connection.clsDB
        Dim sMaxDB As String = ""
        Dim sMinTbl As String = ""
        Try

            ' Only new items can clash. Items of packages renumbered earlier by validatePackID
            ' already carry the new pack_id.
            dbPackageItem.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbPackageItem.DataTable.DefaultView.Count = 0 Then Exit Sub

            ' The distinct pack_ids among the new items, so that each package's item IDs are
            ' checked against that package's database maximum.
            dt = dbPackageItem.DataTable.DefaultView.ToTable(True, "pack_id") 'to hv unique pack_id filter

            For i As Integer = 0 To dt.Rows.Count - 1
                ' For a package not yet in the database, the lookup may return a non-integer, and
                ' then that package's items keep their IDs.
                sMaxDB = clsDB.sExReader(clsSQL.fetchMaxID("package_detail", "packDtl_id", "pack_id = " & dt.Rows(i)("pack_id").ToString & ""), "ID")

                Dim dvTbl As DataView = dbPackageItem.DataTable.DefaultView
                dvTbl.RowStateFilter = DataViewRowState.Added
                dvTbl.RowFilter = "pack_id = " & dt.Rows(i)("pack_id").ToString
                ' The smallest new item ID of this package comes first and is compared with the
                ' database maximum for the same package.
                dvTbl.Sort = "packDtl_id"
                If dvTbl.Count = 0 Then Exit Sub
                sMinTbl = dvTbl(0)("packDtl_id").ToString
                dvTbl = Nothing

                ' If either value is not numeric, this package is skipped and the loop moves to
                ' the next one.
                If Integer.TryParse(sMaxDB, New Integer) And Integer.TryParse(sMinTbl, New Integer) Then
                    If CInt(sMaxDB) >= CInt(sMinTbl) Then
                        Dim dvNew As DataView = dbPackageItem.DataTable.DefaultView
                        dvNew.RowStateFilter = DataViewRowState.Added
                        dvNew.RowFilter = "pack_id = " & dt.Rows(i)("pack_id").ToString
                        dvNew.Sort = "packDtl_id DESC"
                        For j As Integer = 0 To dvNew.Count - 1
                            ' The same shift as for packages, done per package. For example,
                            ' database max 4 with new IDs 3 and 4 gives 5 and 6, highest first.
                            dvNew(j)("packDtl_id") = CInt(dvNew(j)("packDtl_id")) + (CInt(sMaxDB) - CInt(sMinTbl)) + 1
                        Next
                        dvNew = Nothing
                    End If
                End If
            Next

        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            ' Restores the shared item DefaultView so that the later GetChanges and the grids are
            ' not limited to added rows or one package.
            dbPackageItem.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbPackageItem.DataTable.DefaultView.RowFilter = ""
            dbPackageItem.DataTable.DefaultView.Sort = ""
        End Try


    End Sub

End Class
