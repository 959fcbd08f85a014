' Keeps the voucher_item list in memory for a Windows Forms grid and writes it back to the
' database in one transaction. RefreshVoucher must run first, because it loads every row into
' dbVoucher, which the other methods read or change. The caller edits through modifyVoucher, which
' validates the input and then adds, edits or deletes rows in memory only. Nothing reaches the
' database until saveVoucherItem runs. That method moves newly added IDs past the stored maximum,
' sends one insert, update or delete per changed row, and commits. Headers and messages follow the
' language code given to the constructor.
Imports System.Windows.Forms
Imports DLL_Others
Imports DLL_Connection
Imports DLL_SQL

Public Class clsDMVoucher
    Private EL As New DLL_Error_Log.clsErrorLog
    Private clsOther As New DLL_Others.clsOther
    Private clsSQL As New clsSQL
    Private clsDM As clsDM


    ''' <summary>
    ''' Created by RefreshVoucher. Most methods dereference it, so calling them before a refresh
    ''' raises an error that their Catch blocks log before returning False or doing nothing.
    ''' </summary>
    Private dbVoucher As clsDB
    ''' <summary>
    ''' Language code "tc", "sc" or "en" picks grid headers and message text. For any other value,
    ''' messages fall back to the "tc" wording and RefreshVoucher adds no columns.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As String = 0
    Private bEditMode As Boolean

    ''' <summary>
    ''' Stores the language and passes both arguments on to clsDM, whose iMaxItemOrder gives new
    ''' rows their display order in addVoucher.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
        Me.clsDM = New DLL_DataManagement.clsDM(msLang, piGuard)

    End Sub

    Public Property EditMode As Boolean
        Get
            Return bEditMode
        End Get
        Set(value As Boolean)
            bEditMode = value
        End Set
    End Property


    ''' <summary>
    ''' True when the loaded DataSet holds row changes not yet accepted. It is also False when
    ''' nothing has been loaded yet, because the resulting error is caught and logged.
    ''' </summary>
    Public Function bHasChange() As Boolean
        Try
            Return dbVoucher.DataSet.HasChanges
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rebuilds the grid columns for msLang, then reloads all voucher_item rows and binds them
    ''' sorted by display order. Replacing dbVoucher drops any unsaved in-memory changes.
    ''' </summary>
    Public Sub RefreshVoucher(ByVal pgrd As DataGridView)

        If Not pgrd Is Nothing Then pgrd.DataSource = Nothing
        Try

            ' Each case binds the same twelve fields in the same order; only the header text and
            ' per-column arguments differ, and only the amount column passes the "0.00" format.
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "編號", "voucherItem_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "次序", "voucherItem_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱(中)", "voucherItem_name_tc", 150, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "voucherItem_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱(英)", "voucherItem_name_en", 150, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "金額", "voucherItem_val", 50, 0, True, True, 0, "0.00", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "狀態", "voucherItem_status", 50, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "create_by", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "create_dt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_by", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_dt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "编号", "voucherItem_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "次序", "voucherItem_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称", "voucherItem_name_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称(中)", "voucherItem_name_sc", 150, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名称(英)", "voucherItem_name_en", 150, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "金额", "voucherItem_val", 50, 0, True, True, 0, "0.00", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "状态", "voucherItem_status", 50, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "create_by", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "create_dt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_by", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_dt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "編號", "voucherItem_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "次序", "voucherItem_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Name(Chi)", "voucherItem_name_tc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "名稱", "voucherItem_name_sc", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Name(Eng)", "voucherItem_name_en", 150, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Amt.", "voucherItem_val", 50, 0, True, True, 0, "0.00", DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Status", "voucherItem_status", 50, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "location_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "create_by", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "create_dt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_by", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "update_dt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)

            End Select

            dbVoucher = New clsDB("SELECT * FROM voucher_item")
            ' Sorting by voucherItem_order makes grid row indexes match display order, which
            ' delVoucher relies on when modifyVoucher passes it an index into this view.
            dbVoucher.DataView.Sort = "voucherItem_order"
            pgrd.DataSource = dbVoucher.DataView

        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Converts text with StrConv and the locale ID passed to it: "tc" converts to traditional
    ''' Chinese, "sc" to simplified, and any other code returns the text unchanged.
    ''' </summary>
    Public Function TSTrans(ByVal psStr As String, ByVal psLang As String) As String
        Select Case psLang
            Case "tc"
                Return Microsoft.VisualBasic.StrConv(psStr, VbStrConv.TraditionalChinese, 2052)
            Case "sc"
                Return Microsoft.VisualBasic.StrConv(psStr, VbStrConv.SimplifiedChinese, 2052)
        End Select
        Return psStr
    End Function

    ''' <summary>
    ''' psMode is "ADD", "EDIT" or "DEL", and piRowIndex indexes pdv, or is -1 for a new row. Any
    ''' other mode still runs validation, matches no branch and returns True.
    ''' </summary>
    Public Function modifyVoucher(ByVal piRowIndex As Integer, ByVal pdv As DataView, ByVal psMode As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psValue As String, Optional psItem_en As String = "") As Boolean

        ' Stays "0" for ADD, where piRowIndex is -1. For EDIT it holds the row's own ID so the
        ' duplicate-name check can skip that row.
        Dim sDBID As String = "0"
        Try
            If piRowIndex > -1 Then
                sDBID = pdv.Item(piRowIndex)("voucherItem_id").ToString
            End If

            ' Deletes carry no names or value, so they skip validation.
            If Not psMode = "DEL" Then
                If Not bValidationVoucher(psMode, sDBID, psItem_tc, psItem_sc, psItem_en, psValue) Then Return False
            End If

            Select Case psMode
                Case "ADD"

                    ' Only ADD reports its own result. DEL returns True here because its helper
                    ' catches its own errors; EDIT's helper passes them on to the Catch below.
                    Return addVoucher(psItem_tc, psItem_sc, dbVoucher.DataTable, psValue, psItem_en)
                Case "EDIT"
                    editVoucher(piRowIndex, psItem_tc, psItem_sc, pdv, psValue, psItem_en)
                Case "DEL"
                    ' DEL indexes dbVoucher.DataView rather than pdv, so the caller's index must
                    ' follow that view's order by voucherItem_order.
                    delVoucher("voucherItem", piRowIndex, dbVoucher.DataView)
            End Select
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Appends a new in-memory row whose ID is one past the highest loaded ID; validateVoucherID
    ''' may raise it again at save time. Shows a message and returns False if no ID could be
    ''' computed.
    ''' </summary>
    Private Function addVoucher(ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal pdt As DataTable, ByVal psValue As String, ByVal psItem_en As String) As Boolean
        Dim sID As String = ""
        Dim drAdd As DataRow = Nothing
        Try


            sID = sMaxVoucherItemID(dbVoucher.DataTable, "voucherItem")
            ' sMaxVoucherItemID returns "" only after an error. An empty table gives "0", which
            ' becomes the first ID.
            If Not sID = "" Then
                drAdd = pdt.NewRow()
                drAdd.Item("voucherItem_id") = sID
                drAdd.Item("voucherItem_order") = Me.clsDM.iMaxItemOrder(dbVoucher.DataTable, "voucherItem_order")
                drAdd.Item("voucherItem_name_tc") = psItem_tc.Trim
                drAdd.Item("voucherItem_name_sc") = psItem_sc.Trim
                drAdd.Item("voucherItem_name_en") = psItem_en.Trim
                ' psValue has already passed the positive-number check and is formatted to two
                ' decimals, e.g. "12.5" becomes "12.50".
                drAdd.Item("voucherItem_val") = Format(CDbl(psValue), "0.00")

                pdt.Rows.Add(drAdd)
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("無法加入", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                    Case "sc"
                        MsgBox("无法加入", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                    Case "en"
                        MsgBox("Invalid Input", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                    Case Else
                        MsgBox("無法加入", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                End Select
            End If

            Return False
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Errors here go on to modifyVoucher, which logs them and returns False.
    ''' </summary>
    Private Sub editVoucher(ByVal piRowIndex As Integer, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal pdv As DataView, ByVal psValue As String, ByVal psItem_en As String)
        Try
            ' pdv and piRowIndex are used as given, so the index must address the edited row in
            ' that view's current order.
            pdv.Item(piRowIndex).Item("voucherItem_name_tc") = psItem_tc.Trim
            pdv.Item(piRowIndex).Item("voucherItem_name_sc") = psItem_sc.Trim
            pdv.Item(piRowIndex).Item("voucherItem_name_en") = psItem_en.Trim
            pdv.Item(piRowIndex).Item("voucherItem_val") = Format(CDbl(psValue), "0.00")
            ' EndEdit commits the pending DataRowView edit so the row counts as a change that
            ' saveVoucherItem picks up.
            pdv(piRowIndex).EndEdit()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one row from the view, then rewrites the order column of the rows still counted in
    ''' it as 0..Count-1, closing the gap. Errors are logged here and not passed back to
    ''' modifyVoucher.
    ''' </summary>
    Private Sub delVoucher(ByVal psTableAbbr As String, ByVal piRowIndex As Integer, ByVal pdv As DataView)

        Try
            pdv.Delete(piRowIndex)

            ' pdv.Count is read after the delete, and rows are renumbered by their position in the
            ' view. Example: orders 0,1,2,3 with index 1 removed leave 0,2,3, rewritten as 0,1,2.
            ' Relative order is kept, so each row stays at its index while its sort key changes.
            For i As Integer = 0 To pdv.Count - 1
                pdv(i)(psTableAbbr & "_order") = i
                pdv(i).EndEdit()
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the next ID as text: the highest psTableAbbr &amp; "_id" in pdt plus one, "0" for an
    ''' empty table, or "" on error. Example: loaded IDs 1, 5 and 3 give 6.
    ''' </summary>
    Private Function sMaxVoucherItemID(ByVal pdt As DataTable, ByVal psTableAbbr As String) As String
        Dim dvVoucher As DataView
        Try
            dvVoucher = pdt.DefaultView
            If dvVoucher.Count > 0 Then
                ' The descending sort on the DefaultView puts the highest ID at index 0. The
                ' Finally below clears only the RowFilter, not this sort.
                dvVoucher.Sort = psTableAbbr & "_id DESC"
                Return pdt.DefaultView.Item(0).Item(psTableAbbr & "_id") + 1
            End If
            Return 0
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        Finally
            pdt.DefaultView.RowFilter = ""
        End Try
    End Function

    ''' <summary>
    ''' Checks the rules in order and stops at the first one that fails, showing its message in
    ''' msLang and returning False. A name must be given, no other row may share any of the names,
    ''' and the value must be a number above zero.
    ''' </summary>
    Private Function bValidationVoucher(ByVal psMode As String, ByVal psID As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psItem_en As String, ByVal psValue As String) As Boolean
        Dim sCond As String = ""
        Try

            ' The simplified name alone is not enough; the traditional or the English name must be
            ' filled in.
            If psItem_tc = "" AndAlso psItem_en = "" Then

                Select Case msLang
                    Case "sc"
                        MsgBox("请输入名称", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    Case "en"
                        MsgBox("Please input Pay Discount item", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Information")
                    Case Else
                        MsgBox("請輸入名稱", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                End Select
                Return False

            End If

            ' For EDIT the row's own ID is excluded, so resaving a row with unchanged names is not
            ' flagged. psID is appended unquoted, so it must be numeric text.
            If psMode = "EDIT" Then sCond = " AND voucherItem_id <> " & psID & ""

            ' A name that matches any existing row in any of the three languages blocks the save.
            ' Single quotes are doubled so the name stays a literal inside the DataTable.Select
            ' expression. A blank name is not compared, since all names but one may stay blank.
            If psItem_tc <> "" AndAlso dbVoucher.DataTable.Select("voucherItem_name_tc = '" & psItem_tc.Replace("'", "''") & "' " & sCond).Length > 0 OrElse
               psItem_sc <> "" AndAlso dbVoucher.DataTable.Select("voucherItem_name_sc = '" & psItem_sc.Replace("'", "''") & "' " & sCond).Length > 0 OrElse
                psItem_en <> "" AndAlso dbVoucher.DataTable.Select("voucherItem_name_en = '" & psItem_en.Replace("'", "''") & "' " & sCond).Length > 0 Then
                Select Case msLang
                    Case "sc"
                        MsgBox("名称重复", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    Case "en"
                        MsgBox("Duplicated Name", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Information")
                    Case Else
                        MsgBox("名稱重複", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                End Select
                Return False
            End If

            Dim dVal As Double = 0

            ' The value must parse as a Double and be greater than zero: "abc", "0" and "-3" fail,
            ' while "12.5" passes. OrElse stops after a failed TryParse, so CDbl never sees
            ' non-numeric text.
            If Not Double.TryParse(psValue, dVal) OrElse CDbl(psValue) <= 0 Then
                Select Case msLang
                    Case "sc"
                        MsgBox("算式数值不是数字或不可小於一", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                    Case "en"
                        MsgBox("Formula is not numeric or cannot be smaller than one ", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "Information")
                    Case Else
                        MsgBox("算式數值不是數字或不可小於一", MsgBoxStyle.Exclamation + MsgBoxStyle.OkOnly, "提示")
                End Select
                Return False
            End If

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Shows only Added rows in the DefaultView and reads the stored maximum ID. If that maximum is
    ''' at least the lowest new ID, every new ID shifts by the same amount. Example: stored max 10
    ''' with new IDs 3 and 4 gives a shift of 10 - 3 + 1 = 8, so 4 becomes 12 and 3 becomes 11.
    ''' </summary>
    Private Sub validateVoucherID()
        Dim dbFree As New clsDB
        Dim sNewID As String = ""
        Dim sOldID As String = ""

        Try
            dbVoucher.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added


            If dbVoucher.DataTable.DefaultView.Count = 0 Then Exit Sub
            ' dbFree is a separate clsDB used only to read the maximum. The query comes from
            ' clsSQL.fetchMaxID and is read from its "ID" column.
            sNewID = dbFree.sExReader(clsSQL.fetchMaxID("voucher_item", "voucherItem_id", ""), "ID")

            With dbVoucher.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                ' The ascending sort puts the lowest new ID at index 0.
                .Sort = "voucherItem_id"
                If .Count = 0 Then Exit Sub
                sOldID = .Item(0)("voucherItem_id").ToString
            End With

            ' New IDs move past the stored maximum, highest first, as in validatePayGrpID.
            If Integer.TryParse(sNewID, 0) And Integer.TryParse(sOldID, 0) AndAlso CInt(sNewID) >= CInt(sOldID) Then
                With dbVoucher.DataTable.DefaultView
                    ' Going from highest to lowest, each new value lands above every ID not yet
                    ' shifted. No two rows share an ID midway, and under this descending sort each
                    ' row keeps its index after its key changes.
                    .Sort = "voucherItem_id DESC"
                    For i As Integer = 0 To .Count - 1
                        .Item(i)("voucherItem_id") = CInt(.Item(i)("voucherItem_id")) + (CInt(sNewID) - CInt(sOldID)) + 1
                    Next
                End With
            End If


        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            ' Restores the DefaultView to all current rows with no filter or sort. This also runs
            ' after an error or an early Exit Sub, since sMaxVoucherItemID reads the same view
            ' later.
            dbVoucher.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbVoucher.DataTable.DefaultView.RowFilter = ""
            dbVoucher.DataTable.DefaultView.Sort = ""
        End Try

    End Sub

    ''' <summary>
    ''' Writes all in-memory changes inside a transaction started for psStaff. The first failed
    ''' statement shows a message and returns False. True is returned only if every statement and
    ''' the commit succeed.
    ''' </summary>
    Public Function saveVoucherItem(ByVal psStaff As String)
        Try
            dbVoucher.beginTransaction(True, psStaff)

            ' Must run before GetChanges below: GetChanges copies the rows, and the copy would
            ' keep the old IDs.
            validateVoucherID()

            ' GetChanges returns Nothing when there are no changes. An empty DataTable stands in
            ' so the loop runs zero times and only the commit is attempted.
            Dim dtChg As Object = IIf(dbVoucher.DataTable.GetChanges Is Nothing, New DataTable, dbVoucher.DataTable.GetChanges)
            Dim i As Integer
            With dtChg
                For i = 0 To .Rows.Count - 1
                    Select Case .Rows(i).RowState
                        Case DataRowState.Added
                            If Not dbVoucher.bExNonQuery(clsSQL.insertVoucherItem(dtChg.Rows(i), psStaff, "", ""), True, "", "tcma") Then
                                Select Case msLang
                                    Case "tc"
                                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                                    Case "sc"
                                        MsgBox("储存失败", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                                    Case "en"
                                        MsgBox("Save failed", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                                    Case Else
                                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                                End Select
                                Return False
                            End If
                        Case DataRowState.Modified
                            If Not dbVoucher.bExNonQuery(clsSQL.updateVoucherItem(dtChg.Rows(i), psStaff, "", ""), True, "", "tcma") Then
                                Select Case msLang
                                    Case "tc"
                                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                                    Case "sc"
                                        MsgBox("储存失败", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                                    Case "en"
                                        MsgBox("Save failed", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                                    Case Else
                                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                                End Select
                                Return False
                            End If
                        Case DataRowState.Deleted
                            ' A Deleted row's current values cannot be read. RejectChanges on this
                            ' copy restores them so deleteVoucherItem can build its statement,
                            ' while the loaded table keeps the deletion.
                            dtChg.Rows(i).RejectChanges()
                            If dbVoucher.bExNonQuery(clsSQL.deleteVoucherItem(dtChg.Rows(i)), True, "", "tcma") = False Then
                                Select Case msLang
                                    Case "tc"
                                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                                    Case "sc"
                                        MsgBox("储存失败", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                                    Case "en"
                                        MsgBox("Save failed", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                                    Case Else
                                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                                End Select
                                Return False
                            End If
                    End Select

                Next
            End With

            dtChg = Nothing

            ' Reached only when every changed row was written; the commit's outcome becomes the
            ' method's result.
            If dbVoucher.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                    Case "sc"
                        MsgBox("储存失败", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                    Case "en"
                        MsgBox("Save failed", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "Error")
                    Case Else
                        MsgBox("儲存失敗", MsgBoxStyle.Critical + MsgBoxStyle.OkOnly, "錯誤")
                End Select
                Return False
            End If

        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

End Class
