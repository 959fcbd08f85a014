' Maintains the payment setup behind a WinForms screen: payment groups, payment methods, and the
' items and discounts that belong to each group, each held in its own DLL_Connection.clsDB. The
' fetch methods load each table, build localized grid columns and bind the grid, and filterPayGrp
' then narrows items and discounts to the selected group. The modify methods validate user input
' and stage adds, edits and deletes in the in-memory tables, while bTransferPatient records where
' a removed group's patients go. savePayment later shifts new IDs past the database maximum and
' writes every staged change in a transaction begun on the group connection, committing last.
' bHasChange reports whether anything is still staged.
Imports NORREZA02
Imports System.Windows.Forms

Public Class clsDMPayment

    Private EL As New DLL_Error_Log.clsErrorLog
    Private clsOther As New DLL_Others.clsOther
    Private clsSQL As New DLL_SQL.clsSQL
    Private clsDM As clsDM
    ''' <summary>
    ''' The four clsDB fields start as empty instances and are replaced by the matching fetch
    ''' method. filterPayGrp, the modify methods, savePayment and bHasChange all work on these
    ''' replacements, so the fetch methods have to run first.
    ''' </summary>
    Private dbPayGrp As New DLL_Connection.clsDB
    Private dbPayMethod As New DLL_Connection.clsDB
    Private dbPayItem As New DLL_Connection.clsDB
    Private dbPayDisct As New DLL_Connection.clsDB


    ''' <summary>
    ''' Read only by modifyPayGrp and modifyPayMethod, where True excludes the row being edited from
    ''' the duplicate-name check; items and discounts use their psMode argument instead.
    ''' </summary>
    Private bEditMode As Boolean
    ''' <summary>
    ''' Pending patient moves, one row per payGrp_id and trans_id pair. refreshTransferPat creates
    ''' or empties it, bTransferPatient fills it, and savePayment replays it when it writes a
    ''' deleted group.
    ''' </summary>
    Private dtTransferPat As DataTable
    ''' <summary>
    ''' Picks the visible name column, the name column bTransferPatient reads, and the message
    ''' language. Any value other than tc, sc or en gets the traditional Chinese messages but no
    ''' name columns in the fetch methods, because those Select Case blocks have no Case Else.
    ''' </summary>
    Private msLang As String = "tc"
    ''' <summary>
    ''' Passed on unchanged to clsDM and to frmSelectGrp.
    ''' </summary>
    Private miGuard As String = 0

#Region "Constructor"

    ''' <summary>
    ''' Builds the shared clsDM helper with the same language and guard value. It supplies the next
    ''' ID and next order used when groups and methods are added, and the per-group order for items
    ''' and discounts.
    ''' </summary>
    Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
        clsDM = New clsDM(msLang, piGuard)
    End Sub

#End Region

#Region "Property & Methods"

    Public Property EditMode() As Boolean
        Set(ByVal value As Boolean)
            bEditMode = value
        End Set
        Get
            Return bEditMode
        End Get
    End Property

    ''' <summary>
    ''' Loads payment groups into a new clsDB and binds its view to the grid, sorted by
    ''' payGrp_order. The ID and order columns are added with no width and False, like the other
    ''' languages' name columns; only the name column for msLang gets a width of 100 and True.
    ''' Errors are logged, not rethrown.
    ''' </summary>
    Public Sub fetchPayGrp(ByVal pgrd As DataGridView)
        Try
            ' Replacing the instance drops any group changes staged in the previous one.
            dbPayGrp = New DLL_Connection.clsDB(clsSQL.fetchPaymentGroup)

            pgrd.DataSource = Nothing
            clsOther.addColumn(pgrd, "", "payGrp_id", Nothing, Nothing, False, True)
            clsOther.addColumn(pgrd, "", "payGrp_order", Nothing, Nothing, False, True)

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "類別", "payGrp_item_name_tc", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "类别", "payGrp_item_name_sc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "Payment Group", "payGrp_item_name_en", Nothing, Nothing, False, True)
                Case "sc"
                    clsOther.addColumn(pgrd, "類別", "payGrp_item_name_tc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "类别", "payGrp_item_name_sc", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "Payment Group", "payGrp_item_name_en", Nothing, Nothing, False, True)
                Case "en"
                    clsOther.addColumn(pgrd, "類別", "payGrp_item_name_tc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "类别", "payGrp_item_name_sc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "Payment Group", "payGrp_item_name_en", 100, Nothing, True, True)
            End Select

            ' The sort is set on the view itself. Delete indexes passed by modifyPayGrp are
            ' therefore positions in this sorted order, and delPayGrp renumbers payGrp_order in
            ' the same order.
            dbPayGrp.DataView.Sort = "payGrp_order"
            pgrd.DataSource = dbPayGrp.DataView
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same pattern as fetchPayGrp for payment methods. The order column is added after
    ''' the name columns, and the view is sorted by payMethod_order, so row indexes given to
    ''' modifyPayMethod for delete are positions in that order.
    ''' </summary>
    Public Sub fetchPaydbPayMethod(ByVal pgrd As DataGridView)
        Try
            dbPayMethod = New DLL_Connection.clsDB(clsSQL.fetchPayMethod)

            pgrd.DataSource = Nothing
            clsOther.addColumn(pgrd, "", "payMethod_id", Nothing, Nothing, False, True)

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "方法", "payMethod_name_tc", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "方法", "payMethod_name_sc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "Payment Method", "payMethod_name_en", Nothing, Nothing, False, True)
                Case "sc"
                    clsOther.addColumn(pgrd, "方法", "payMethod_name_tc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "方法", "payMethod_name_sc", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "Payment Method", "payMethod_name_en", Nothing, Nothing, False, True)
                Case "en"
                    clsOther.addColumn(pgrd, "方法", "payMethod_name_tc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "方法", "payMethod_name_sc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "Payment Method", "payMethod_name_en", 100, Nothing, True, True)
            End Select

            clsOther.addColumn(pgrd, "", "payMethod_order", Nothing, Nothing, False, True)
            dbPayMethod.DataView.Sort = "payMethod_order"
            pgrd.DataSource = dbPayMethod.DataView
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads the payment items of every group; filterPayGrp later restricts the view to one group.
    ''' Besides the names it adds the type, herb cost setting, default days, cost, three flag
    ''' columns and the prepaid amount. Amounts use the format 0.0\0, where \0 is a literal zero, so
    ''' 12.5 shows as 12.50 and 12.34 as 12.30. Days use the format 0.
    ''' </summary>
    Public Sub fetchPayItem(ByVal pgrd As DataGridView)
        Try
            dbPayItem = New DLL_Connection.clsDB(clsSQL.fetchPaymentItem)

            pgrd.DataSource = Nothing
            clsOther.addColumn(pgrd, "", "payGrp_id", Nothing, Nothing, False, True)
            clsOther.addColumn(pgrd, "", "payItem_id", Nothing, Nothing, False, True)
            clsOther.addColumn(pgrd, "", "payItem_order", Nothing, Nothing, False, True)

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "名稱(中)", "payItem_name_tc", 150, Nothing, True, True)
                    clsOther.addColumn(pgrd, "名称(中)", "payItem_name_sc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "Item Name", "payItem_name_en", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "種類", "payItem_type", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "藥物計費", "payItem_herb_cost_setting", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "天數", "payItem_herb_day", 65, Nothing, True, True, 0, "0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "金額", "payItem_cost", 50, Nothing, True, True, 0, "0.0\0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "預設", "payItem_default", 65, 4, True, True)
                    clsOther.addColumn(pgrd, "顯示", "payItem_display", 65, 4, True, True)
                    clsOther.addColumn(pgrd, "預繳", "payItem_default_prepaid", 65, 4, True, True)
                    clsOther.addColumn(pgrd, "預繳金額", "payItem_prepaid_amt", 85, Nothing, True, True, 0, "0.0\0", DataGridViewContentAlignment.MiddleRight)
                Case "sc"
                    clsOther.addColumn(pgrd, "名稱(中)", "payItem_name_tc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "名称(中)", "payItem_name_sc", 150, Nothing, True, True)
                    clsOther.addColumn(pgrd, "Item Name", "payItem_name_en", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "种类", "payItem_type", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "药物计费", "payItem_herb_cost_setting", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "天数", "payItem_herb_day", 65, Nothing, True, True, 0, "0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "金额", "payItem_cost", 50, Nothing, True, True, 0, "0.0\0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "预设", "payItem_default", 65, 4, True, True)
                    clsOther.addColumn(pgrd, "显示", "payItem_display", 65, 4, True, True)
                    clsOther.addColumn(pgrd, "预缴", "payItem_default_prepaid", 65, 4, True, True)
                    clsOther.addColumn(pgrd, "预缴金额", "payItem_prepaid_amt", 85, Nothing, True, True, 0, "0.0\0", DataGridViewContentAlignment.MiddleRight)
                Case "en"
                    clsOther.addColumn(pgrd, "名稱(中)", "payItem_name_tc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "名称(中)", "payItem_name_sc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "Item Name", "payItem_name_en", 150, Nothing, True, True)
                    clsOther.addColumn(pgrd, "Item Type", "payItem_type", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "Herb Cost", "payItem_herb_cost_setting", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "Default Day", "payItem_herb_day", 65, Nothing, True, True, 0, "0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "Amt", "payItem_cost", 50, Nothing, True, True, 0, "0.0\0", DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "Default", "payItem_default", 65, 4, True, True)
                    clsOther.addColumn(pgrd, "Enable", "payItem_display", 65, 4, True, True)
                    clsOther.addColumn(pgrd, "Prepaid", "payItem_default_prepaid", 65, 4, True, True)
                    clsOther.addColumn(pgrd, "Prepaid Amt", "payItem_prepaid_amt", 85, Nothing, True, True, 0, "0.0\0", DataGridViewContentAlignment.MiddleRight)
            End Select

            dbPayItem.DataView.Sort = "payItem_order"
            pgrd.DataSource = dbPayItem.DataView
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads discounts with hidden group, ID, order, raw formula and raw value columns. It also
    ''' adds a visible payDisct_forVal column whose display text is computed locally for every row
    ''' from the formula and value.
    ''' </summary>
    Public Sub fetchPayDisc(ByVal pgrd As DataGridView)
        Try
            dbPayDisct = New DLL_Connection.clsDB(clsSQL.fetchPaymentDiscount)

            pgrd.DataSource = Nothing
            clsOther.addColumn(pgrd, "", "payGrp_id", Nothing, Nothing, False, True)
            clsOther.addColumn(pgrd, "", "payGrp_item_name_sc", Nothing, Nothing, False, True)
            clsOther.addColumn(pgrd, "", "payDisct_id", Nothing, Nothing, False, True)
            clsOther.addColumn(pgrd, "", "payDisct_order", Nothing, Nothing, False, True)

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "名稱(中)", "payDisct_name_tc", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "名称(中)", "payDisct_name_sc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "名稱(英)", "payDisct_name_en", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "算式", "payDisct_forVal", 100, Nothing, True, True, -1, Nothing, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "payDisct_formula", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "", "payDisct_val", Nothing, Nothing, False, True)
                Case "sc"
                    clsOther.addColumn(pgrd, "名稱(中)", "payDisct_name_tc", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "名称(中)", "payDisct_name_sc", Nothing, Nothing, True, True)
                    clsOther.addColumn(pgrd, "名称(英)", "payDisct_name_en", 100, Nothing, False, True)
                    clsOther.addColumn(pgrd, "算式", "payDisct_forVal", 100, Nothing, True, True, -1, Nothing, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "payDisct_formula", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "", "payDisct_val", Nothing, Nothing, False, True)
                Case "en"
                    clsOther.addColumn(pgrd, "Chi. Name", "payDisct_name_tc", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "Chi. Name", "payDisct_name_sc", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "Discount Name", "payDisct_name_en", 100, Nothing, True, True)
                    clsOther.addColumn(pgrd, "Formula", "payDisct_forVal", 100, Nothing, True, True, -1, Nothing, DataGridViewContentAlignment.MiddleRight)
                    clsOther.addColumn(pgrd, "", "payDisct_formula", Nothing, Nothing, False, True)
                    clsOther.addColumn(pgrd, "", "payDisct_val", Nothing, Nothing, False, True)
            End Select

            ' Each row's display text comes from its stored formula and value. For example,
            ' formula * with value 0.15 becomes 15.0%, and formula - with value 20 becomes -20.00.
            For i As Integer = 0 To dbPayDisct.DataView.Count - 1
                With dbPayDisct.DataView(i)
                    .Item("payDisct_forVal") = sConvertFormula(.Item("payDisct_formula").ToString, .Item("payDisct_val").ToString, True)
                End With
            Next

            ' Accepting changes right after writing payDisct_forVal stops these display-only edits
            ' from counting in bHasChange and from being written by savePayment. It accepts the
            ' whole DataSet of this clsDB, so it must run before any real edits are staged.
            dbPayDisct.DataSet.AcceptChanges()
            dbPayDisct.DataView.Sort = "payDisct_order"
            pgrd.DataSource = dbPayDisct.DataView
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates the transfer table on first use and empties it on later calls. bTransferPatient adds
    ''' rows to it, so this has to run before the first transfer; reloadPayment calls it.
    ''' </summary>
    Public Sub refreshTransferPat()
        Try
            If dtTransferPat Is Nothing Then
                dtTransferPat = New DataTable("TransferPat")
                dtTransferPat.Columns.Add("payGrp_id")
                dtTransferPat.Columns.Add("trans_id")
            Else
                dtTransferPat.Rows.Clear()
            End If
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Filters both the item and discount views to one group. The ID goes into the expression
    ''' unquoted, so it must be numeric; an empty or non-numeric ID makes the expression throw, and
    ''' the error is only logged. Later delete indexes for items and discounts are positions in
    ''' these filtered views.
    ''' </summary>
    Public Sub filterPayGrp(ByVal psID As String)
        Try
            dbPayItem.DataView.RowFilter = "payGrp_id = " & psID & ""
            dbPayDisct.DataView.RowFilter = "payGrp_id = " & psID & ""
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes the discount, item and group data through updateDataSet and empties the pending
    ''' transfers; the method table is not reloaded here. The discount display text is then rebuilt
    ''' and the changes accepted, in the same way as fetchPayDisc.
    ''' </summary>
    Public Sub reloadPayment()
        dbPayDisct.updateDataSet()
        dbPayItem.updateDataSet()
        dbPayGrp.updateDataSet()
        refreshTransferPat()

        ' Every row is filled, not only those of the group the grid is filtered to.
        For i As Integer = 0 To dbPayDisct.DataTable.Rows.Count - 1
            With dbPayDisct.DataTable.Rows(i)
                .Item("payDisct_forVal") = sConvertFormula(.Item("payDisct_formula").ToString, .Item("payDisct_val").ToString, True)
            End With
        Next
        dbPayDisct.DataSet.AcceptChanges()
    End Sub

    ''' <summary>
    ''' Validates and stages an add, edit or delete of a payment group; psMode is ADD, EDIT or DEL.
    ''' Both name inputs must be non-blank even for DEL, because that check comes first. The Chinese
    ''' input fills both the traditional and the simplified name through TSTrans. A name clash with
    ''' another group in any of the three columns rejects the change with a message. Returns True
    ''' when the change was staged.
    ''' </summary>
    Public Function modifyPayGrp(ByVal piRowIndex As Integer, ByVal psItem_tc As String, ByVal psItem_en As String, ByVal pdv As DataView, ByVal psMode As String) As Boolean

        Dim sCriteria As String = ""

        Try
            If psItem_tc.Trim <> "" AndAlso psItem_en.Trim <> "" Then

                If bEditMode Then
                    ' In edit mode the row's own ID is excluded, so saving a group under its
                    ' unchanged names is not reported as a duplicate.
                    sCriteria = " AND payGrp_id <> " & pdv.Item(piRowIndex).Item("payGrp_id") & ""
                End If


                If psMode = "DEL" Then  'delete no validation and return
                    ' Deletes by index in dbPayGrp.DataView rather than pdv, so piRowIndex must be
                    ' a position in that sorted view. delPayGrp also removes the group's items and
                    ' discounts.
                    delPayGrp(piRowIndex, dbPayGrp.DataView)
                    Return True
                End If

                ' Each name is compared in its own column after the same conversion used when
                ' storing it, with single quotes doubled for the Select expression; for example,
                ' input A'B is searched as 'A''B'. All three lookups must find nothing.
                If dbPayGrp.DataTable.Select("payGrp_item_name_tc = '" & TSTrans(psItem_tc, "tc").Replace("'", "''") & "' " & sCriteria).Length = 0 AndAlso dbPayGrp.DataTable.Select("payGrp_item_name_sc = '" & TSTrans(psItem_tc, "sc").Replace("'", "''") & "' " & sCriteria).Length = 0 AndAlso dbPayGrp.DataTable.Select("payGrp_item_name_en = '" & psItem_en.Replace("'", "''") & "' " & sCriteria).Length = 0 Then
                    Select Case psMode
                        Case "ADD"
                            ' Only ADD returns the add result; EDIT reports True once the
                            ' duplicate check passes.
                            Return addPayGrp(psItem_tc, psItem_en, dbPayGrp.DataTable)
                        Case "EDIT"
                            editPayGrp(piRowIndex, psItem_tc, psItem_en, pdv)
                    End Select
                    Return True
                Else

                    Select Case msLang
                        Case "tc"
                            MsgBox("類別重複", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("类别重複", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Duplicated Payment Group", MsgBoxStyle.Exclamation, "Error")
                        Case Else
                            MsgBox("類別重複", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If
            Else

                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入類別", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入类别", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Payment Group", MsgBoxStyle.Exclamation, "Error")
                    Case Else
                        MsgBox("請輸入類別", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Follows the same flow as modifyPayGrp for payment methods. Here quotes are doubled before
    ''' TSTrans rather than after, and a delete indexes into dbPayMethod.DataView.
    ''' </summary>
    Public Function modifyPayMethod(ByVal piRowIndex As Integer, ByVal psItem_tc As String, ByVal psItem_en As String, ByVal pdv As DataView, ByVal psMode As String) As Boolean

        Dim sCriteria As String = ""

        Try
            If psItem_tc.Trim <> "" AndAlso psItem_en.Trim <> "" Then


                If bEditMode Then
                    sCriteria = " AND payMethod_id <> " & pdv.Item(piRowIndex).Item("payMethod_id") & ""
                End If

                If psMode = "DEL" Then  'delete no validation and return
                    delPayMethod(piRowIndex, dbPayMethod.DataView)
                    Return True
                End If

                If dbPayMethod.DataTable.Select("payMethod_name_tc = '" & TSTrans(psItem_tc.Replace("'", "''"), "tc") & "' " & sCriteria).Length = 0 AndAlso dbPayMethod.DataTable.Select("payMethod_name_sc = '" & TSTrans(psItem_tc.Replace("'", "''"), "sc") & "' " & sCriteria).Length = 0 AndAlso dbPayMethod.DataTable.Select("payMethod_name_en = '" & psItem_en.Replace("'", "''") & "' " & sCriteria).Length = 0 Then
                    Select Case psMode
                        Case "ADD"
                            Return addPayMethod(psItem_tc, psItem_en, dbPayMethod.DataTable)
                        Case "EDIT"
                            editPayMethod(piRowIndex, psItem_tc, psItem_en, pdv)
                    End Select
                    Return True
                Else

                    Select Case msLang
                        Case "tc"
                            MsgBox("方法重複", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("方法重复", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Duplicated Payment Method", MsgBoxStyle.Exclamation, "Error")
                        Case Else
                            MsgBox("方法重複", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If
            Else

                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入方法", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入方法", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Payment Method", MsgBoxStyle.Exclamation, "Error")
                    Case Else
                        MsgBox("請輸入方法", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Validates and stages a payment item change in group psPayGrpID. sID stays 0 when no row is
    ''' selected (piRowIndex -1, as for ADD). Otherwise it is the selected row's ID, which the
    ''' validator excludes in EDIT mode. DEL skips validation entirely.
    ''' </summary>
    Public Function modifyPayItem(ByVal piRowIndex As Integer, ByVal pdv As DataView, ByVal psPayGrpID As String, ByVal psMode As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal pbDefault As Boolean, ByVal pbShow As Boolean, ByVal psType As String, ByVal psHerb As String, ByVal psHerbDays As String, ByVal psPrice As String, ByVal pbDefaultPrepaid As Boolean, ByVal pdPrepaidAmt As Double, Optional ByVal psItem_en As String = "") As Boolean

        Dim sID As String = "0"

        Try
            If piRowIndex > -1 Then
                sID = pdv.Item(piRowIndex).Item("payItem_id").ToString
            End If

            ' psHerb, psHerbDays and psPrice are passed ByRef. The validator blanks the fields
            ' that do not apply to the chosen type, and those blanked values are what addPayItem
            ' and editPayItem then store as DBNull.
            If psMode <> "DEL" AndAlso Not bValidationPayItem(psMode, psPayGrpID, sID, psItem_tc, psItem_sc, psItem_en, psType, psHerb, psHerbDays, psPrice) Then
                Return False
            End If

            Select Case psMode
                Case "ADD"
                    Return addPayItem(psPayGrpID, psItem_tc, psItem_sc, psType, psHerb, psHerbDays, psPrice, dbPayItem.DataTable, pbDefault, pbShow, psItem_en, pbDefaultPrepaid, pdPrepaidAmt)
                Case "EDIT"
                    editPayItem(piRowIndex, psItem_tc, psItem_sc, psType, psHerb, psHerbDays, psPrice, pdv, pbDefault, pbShow, psItem_en, pbDefaultPrepaid, pdPrepaidAmt)
                Case "DEL"
                    ' Items and discounts share delPayItem; the first argument is the prefix of
                    ' the order column it renumbers.
                    delPayItem("payItem", piRowIndex, dbPayItem.DataView)
            End Select

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Mirrors modifyPayItem for discounts. bValidationPayDisc checks the formula and value, and
    ''' addPayDisc or editPayDisc converts them.
    ''' </summary>
    Public Function modifyPayDisc(ByVal piRowIndex As Integer, ByVal pdv As DataView, ByVal psPayGrpID As String, ByVal psMode As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psFormula As String, ByVal psValue As String, Optional ByVal psItem_en As String = "") As Boolean

        Dim sID As String = "0"

        Try
            If piRowIndex > -1 Then
                sID = pdv.Item(piRowIndex).Item("paydisct_id").ToString
            End If

            If psMode <> "DEL" AndAlso Not bValidationPayDisc(psMode, psPayGrpID, sID, psItem_tc, psItem_sc, psItem_en, psFormula, psValue) Then
                Return False
            End If

            Select Case psMode
                Case "ADD"
                    Return addPayDisc(psPayGrpID, psItem_tc, psItem_sc, dbPayDisct.DataTable, psFormula, psValue, psItem_en)
                Case "EDIT"
                    editPayDisc(piRowIndex, psItem_tc, psItem_sc, pdv, psFormula, psValue, psItem_en)
                Case "DEL"
                    delPayItem("payDisct", piRowIndex, dbPayDisct.DataView)
            End Select

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Decides whether group psID can be removed and, if patients are assigned to it, records where
    ''' they go. With no patients it returns True at once. With more than one group loaded, a
    ''' frmSelectGrp dialog picks the target and its gsMoveID is recorded; cancelling returns False.
    ''' With exactly one group, the row is recorded and trans_id is set to the text NULL.
    ''' dtTransferPat must already exist, so refreshTransferPat has to run first.
    ''' </summary>
    Public Function bTransferPatient(ByVal psID As String, ByVal pvPayGrp As DataView) As Boolean


        Dim sPayGrpName As String = ""
        Dim sPayGrpID As String = ""

        Try
            ' sExReader returns the count as text and CDbl converts it, so a non-numeric result
            ' throws, is logged, and makes the method return False.
            If CDbl(dbPayGrp.sExReader(clsSQL.countPaymentGroupPatient(psID), "COUNTPAT")) = 0 Then
                Return True
            End If

            ' The count includes psID's own group, so more than one means another target exists.
            If dbPayGrp.DataView.Count > 1 Then

                For i As Integer = 0 To dbPayGrp.DataView.Count - 1
                    If dbPayGrp.DataView(i).Item("payGrp_id").ToString() <> psID Then
                        sPayGrpID = dbPayGrp.DataView(i).Item("payGrp_id").ToString()
                        sPayGrpName = dbPayGrp.DataView(i).Item("payGrp_item_name_" + msLang).ToString()
                        Exit For
                    End If
                Next

                Dim frm As New frmSelectGrp(msLang, miGuard, psID, pvPayGrp)
                If frm.ShowDialog() = DialogResult.OK Then
                    dtTransferPat.Rows.Add(psID, frm.gsMoveID)
                    Return True
                Else
                    Return False
                End If
            ElseIf dbPayGrp.DataView.Count = 1 Then
                dtTransferPat.Rows.Add(psID, dbPayGrp.DataView(0).Item("payGrp_id").ToString())
                ' With a single group there is no other target, so the trans_id of every recorded
                ' row is set to the text NULL before returning.
                For i As Integer = 0 To dtTransferPat.Rows.Count - 1
                    dtTransferPat.Rows(i).Item("trans_id") = "NULL"
                Next

                Return True
            End If
            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes all staged changes inside a transaction begun on dbPayGrp with psStaff. The order is
    ''' groups, then methods (only when psType is True), then items, discounts, and finally tax
    ''' rates from pdtTax, with the commit last. Any failed statement shows a localized message and
    ''' returns False at that point. pdtItem and pdtPresPaymethod are only passed to the item SQL
    ''' builders. The return type is undeclared, so the Boolean results come back as Object.
    ''' </summary>
    Public Function savePayment(ByVal psStaff As String, ByVal pdtItem As DataTable, ByVal pdtPresPaymethod As DataTable, ByVal pdtTax As DataTable, Optional ByVal psType As Boolean = True)

        Try

            dbPayGrp.beginTransaction(True, psStaff)
            ' New group IDs are shifted past the database's current maximum before GetChanges
            ' copies the rows. The shift also rewrites payGrp_id on the group's items and
            ' discounts, which has to happen before those tables are renumbered below.
            validatePayGrpID()

            ' GetChanges returns a copy holding only the added, modified and deleted rows, or
            ' Nothing when there are none. In that case an empty table makes the loop run zero
            ' times. IIf evaluates both arms, so GetChanges is called twice.
            Dim dtChanged = IIf(dbPayGrp.DataTable.GetChanges Is Nothing, New DataTable, dbPayGrp.DataTable.GetChanges)

            For i As Integer = 0 To dtChanged.Rows.Count - 1
                Select Case dtChanged.Rows(i).RowState
                    Case DataRowState.Added
                        If Not dbPayGrp.bExNonQuery(clsSQL.insertPaymentGroup(dtChanged.Rows(i), psStaff, , ), True) Then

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
                    Case DataRowState.Modified
                        If Not dbPayGrp.bExNonQuery(clsSQL.updatePaymentGroup(dtChanged.Rows(i), psStaff, , ), True) Then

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
                    Case DataRowState.Deleted

                        ' A deleted row's values cannot be read, so RejectChanges restores them on
                        ' this copy to get payGrp_id. The source table keeps its deletion.
                        dtChanged.Rows(i).RejectChanges()
                        ' Each pending transfer recorded by bTransferPatient is written as a
                        ' patient update before the group's own statement.
                        For j As Integer = 0 To dtTransferPat.Rows.Count - 1
                            If Not dbPayGrp.bExNonQuery(clsSQL.updatePatient(dtTransferPat.Rows(j).Item("payGrp_id").ToString, dtTransferPat.Rows(j).Item("trans_id").ToString), True) Then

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
                        Next

                        ' The group row is handled by the updatePaymentGroupStatus statement
                        ' rather than a delete statement.
                        If Not dbPayGrp.bExNonQuery(clsSQL.updatePaymentGroupStatus(dtChanged.Rows(i).Item("payGrp_id").ToString), True) Then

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

            dtChanged = Nothing

            If psType Then
                ' validatePayMethodID applies the same shift as for groups but touches only the
                ' method table.
                validatePayMethodID()

                dtChanged = IIf(dbPayMethod.DataTable.GetChanges Is Nothing, New DataTable, dbPayMethod.DataTable.GetChanges)

                For i As Integer = 0 To dtChanged.Rows.Count - 1
                    Select Case dtChanged.Rows(i).RowState
                        Case DataRowState.Added
                            ' Method statements run through dbPayMethod's own clsDB rather than
                            ' dbPayGrp.
                            If Not dbPayMethod.bExNonQuery(clsSQL.insertPaymentMethod(dtChanged.Rows(i), psStaff, ""), True) Then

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
                        Case DataRowState.Modified
                            If Not dbPayMethod.bExNonQuery(clsSQL.updatePaymentMethod(dtChanged.Rows(i), psStaff, ""), True) Then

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
                        Case DataRowState.Deleted
                            dtChanged.Rows(i).RejectChanges()
                            If Not dbPayMethod.bExNonQuery(clsSQL.deletePaymentMethod(dtChanged.Rows(i).Item("payMethod_id").ToString), True) Then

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

                dtChanged = Nothing

            End If

            ' Item and discount IDs are numbered per group, so they are shifted against each
            ' group's database maximum. From here on, every statement goes through dbPayGrp.
            validatePayItemDisctID(dbPayItem.DataTable, "payment_item", "payItem_id")

            dtChanged = IIf(dbPayItem.DataTable.GetChanges Is Nothing, New DataTable, dbPayItem.DataTable.GetChanges)

            For i As Integer = 0 To dtChanged.Rows.Count - 1
                Select Case dtChanged.Rows(i).RowState
                    Case DataRowState.Added
                        If Not dbPayGrp.bExNonQuery(clsSQL.insertPaymentItem(dtChanged.Rows(i), psStaff, pdtItem, pdtPresPaymethod, , ), True) Then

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
                    Case DataRowState.Modified
                        If Not dbPayGrp.bExNonQuery(clsSQL.updatePaymentItem(dtChanged.Rows(i), psStaff, pdtItem, pdtPresPaymethod, , ), True) Then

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
                    Case DataRowState.Deleted
                        dtChanged.Rows(i).RejectChanges()
                        If Not dbPayGrp.bExNonQuery(clsSQL.deletePaymentItem(dtChanged.Rows(i).Item("payItem_id").ToString, dtChanged.Rows(i).Item("payGrp_id").ToString), True) Then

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

            dtChanged = Nothing

            validatePayItemDisctID(dbPayDisct.DataTable, "payment_discount", "payDisct_id")

            dtChanged = IIf(dbPayDisct.DataTable.GetChanges Is Nothing, New DataTable, dbPayDisct.DataTable.GetChanges)

            For i As Integer = 0 To dtChanged.Rows.Count - 1
                Select Case dtChanged.Rows(i).RowState
                    Case DataRowState.Added
                        If Not dbPayGrp.bExNonQuery(clsSQL.insertPaymentDiscount(dtChanged.Rows(i), psStaff, , ), True) Then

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
                    Case DataRowState.Modified
                        If Not dbPayGrp.bExNonQuery(clsSQL.updatePaymentDiscount(dtChanged.Rows(i), psStaff, , ), True) Then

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
                    Case DataRowState.Deleted
                        dtChanged.Rows(i).RejectChanges()
                        If Not dbPayGrp.bExNonQuery(clsSQL.deletePaymentDiscount(dtChanged.Rows(i).Item("payDisct_id").ToString, dtChanged.Rows(i).Item("payGrp_id").ToString), True) Then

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
            dtChanged = Nothing

            ' Tax rows are only inserted or updated; a deleted tax row produces no statement.
            dtChanged = IIf(pdtTax.GetChanges Is Nothing, New DataTable, pdtTax.GetChanges)

            For i As Integer = 0 To dtChanged.Rows.Count - 1
                Select Case dtChanged.Rows(i).RowState
                    Case DataRowState.Added
                        If Not dbPayGrp.bExNonQuery(clsSQL.insertTaxRate(dtChanged.Rows(i)), True) Then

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
                    Case DataRowState.Modified
                        If Not dbPayGrp.bExNonQuery(clsSQL.updateTaxRate(dtChanged.Rows(i)), True) Then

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

            dtChanged = Nothing

            ' Nothing in this method calls AcceptChanges, so after a successful commit the local
            ' tables still show their changes through bHasChange.
            If Not dbPayGrp.bCommitTransaction(True) Then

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

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            ' A throw leaves the transaction open; it is rolled back and its connection released.
            dbPayGrp.closeTransaction()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Or evaluates every operand. With psType False only groups, items and discounts count.
    ''' Otherwise methods count too, and pdtTax counts when it is given and has changes. An
    ''' exception is logged and reported as no change.
    ''' </summary>
    Public Function bHasChange(Optional ByVal pdtTax As DataTable = Nothing, Optional ByVal psType As Boolean = True) As Boolean
        Try
            If psType = False Then
                Return dbPayGrp.DataSet.HasChanges Or dbPayItem.DataSet.HasChanges Or dbPayDisct.DataSet.HasChanges
            Else
                Return dbPayGrp.DataSet.HasChanges Or dbPayItem.DataSet.HasChanges Or dbPayDisct.DataSet.HasChanges Or dbPayMethod.DataSet.HasChanges Or (pdtTax IsNot Nothing AndAlso pdtTax.GetChanges IsNot Nothing)
            End If
        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Turns a stored formula and value into display text. Formula - gives a minus sign and the
    ''' amount, so 20 gives -20.00. Any other formula is a percentage. Database values are fractions
    ''' and are multiplied by 100 (0.15 gives 15.0%), while typed values are already percents (15
    ''' gives 15.0%). A value CDbl cannot convert, such as an empty string, yields an empty string.
    ''' </summary>
    Private Function sConvertFormula(ByVal psFormula As String, ByVal psValue As String, ByVal pbFromDB As Boolean) As String
        Try
            If psFormula = "-" Then
                Return psFormula & Format(CDbl(psValue), "0.0\0")
            Else
                Return Format(IIf(pbFromDB = False, CDbl(psValue), CDbl(psValue) * 100), "0.0\%")
            End If

        Catch ex As Exception
            EL.errLog(ex)
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Adds a group row with the next ID and order from clsDM. An empty ID from sMaxItemID is
    ''' treated as failure and shown as a message. Names are trimmed, and both Chinese columns come
    ''' from the one Chinese input through TSTrans.
    ''' </summary>
    Private Function addPayGrp(ByVal psItem_tc As String, ByVal psItem_en As String, ByVal pdt As DataTable) As Boolean
        Dim sNewID As String = ""
        Dim dr As DataRow = Nothing

        Try

            sNewID = clsDM.sMaxItemID(dbPayGrp.DataTable, "payGrp_id")

            If sNewID <> "" Then

                dr = pdt.NewRow
                dr.Item("payGrp_id") = sNewID
                dr.Item("payGrp_order") = clsDM.iMaxItemOrder(dbPayGrp.DataTable, "payGrp_order")
                dr.Item("payGrp_item_name_tc") = TSTrans(psItem_tc.Trim, "tc")
                dr.Item("payGrp_item_name_sc") = TSTrans(psItem_tc.Trim, "sc")
                dr.Item("payGrp_item_name_en") = psItem_en.Trim
                pdt.Rows.Add(dr)

                Return True
            Else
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
            End If

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the three names of the view row at piRowIndex and ends the edit so the values are
    ''' committed to the row that savePayment later reads.
    ''' </summary>
    Private Sub editPayGrp(ByVal piRowIndex As Integer, ByVal psItem_tc As String, ByVal psItem_en As String, ByVal pdv As DataView)
        Try
            pdv.Item(piRowIndex).Item("payGrp_item_name_tc") = TSTrans(psItem_tc.Trim, "tc")
            pdv.Item(piRowIndex).Item("payGrp_item_name_sc") = TSTrans(psItem_tc.Trim, "sc")
            pdv.Item(piRowIndex).Item("payGrp_item_name_en") = psItem_en.Trim
            pdv.Item(piRowIndex).EndEdit()
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a group together with every item and discount that carries its payGrp_id, then
    ''' renumbers the order of the remaining groups.
    ''' </summary>
    Private Sub delPayGrp(ByVal piRowIndex As Integer, ByVal pdv As DataView)
        Try
            ' The table's DefaultView is borrowed here and its filter cleared afterwards, because
            ' sMaxPayItemDisctID and the ID shifting methods use the same view.
            Dim dvTmpItem As DataView = dbPayItem.DataTable.DefaultView
            dvTmpItem.RowFilter = "payGrp_id = " & pdv.Item(piRowIndex).Item("payGrp_id").ToString

            ' Deleting from a filtered view removes the row from it, so walking from the last
            ' index down keeps the earlier indexes valid. With rows at 0, 1 and 2, deleting 2,
            ' then 1, then 0 reaches each row once.
            For i As Integer = dvTmpItem.Count - 1 To 0 Step -1
                dvTmpItem.Delete(i)
            Next

            dvTmpItem.RowFilter = ""
            dvTmpItem = Nothing

            Dim dvTmpDisct As DataView = dbPayDisct.DataTable.DefaultView
            dvTmpDisct.RowFilter = "payGrp_id = " & pdv.Item(piRowIndex).Item("payGrp_id").ToString

            For i As Integer = dvTmpDisct.Count - 1 To 0 Step -1
                dvTmpDisct.Delete(i)
            Next

            dvTmpDisct.RowFilter = ""
            dvTmpDisct = Nothing

            ' After the delete the view no longer lists the row, so orders become 0 to Count-1 in
            ' view order. For example, orders 0, 1, 2 with the middle one deleted become 0, 1.
            pdv.Delete(piRowIndex)
            For i As Integer = 0 To pdv.Count - 1
                pdv.Item(i).Item("payGrp_order") = i
                pdv.Item(i).EndEdit()
            Next
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by items and discounts. When pdv has been filtered to one group by filterPayGrp, only
    ''' that group's rows get their order reset to 0, 1, 2 and so on.
    ''' </summary>
    Private Sub delPayItem(ByVal psTableAbbr As String, ByVal piRowIndex As Integer, ByVal pdv As DataView)
        Try
            pdv.Delete(piRowIndex)
            For i As Integer = 0 To pdv.Count - 1
                pdv.Item(i).Item(psTableAbbr & "_order") = i
                pdv.Item(i).EndEdit()
            Next
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub


    ''' <summary>
    ''' Validates item input and normalizes the fields that depend on the item type. Names fail only
    ''' when both the traditional Chinese and the English name are blank. A name equal to another
    ''' item's name in the same group, checked per language column, counts as a duplicate, with the
    ''' item's own ID excluded in EDIT mode. psHerb, psHerbDays and psPrice are ByRef and may be
    ''' blanked here.
    ''' </summary>
    Private Function bValidationPayItem(ByVal psMode As String, ByVal psPayGrpID As String, ByVal psID As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psItem_en As String, ByVal psType As String, ByRef psHerb As String, ByRef psHerbDays As String, ByRef psPrice As String) As Boolean

        Dim sCriteria As String = ""

        Try

            If psItem_tc.Trim = "" AndAlso psItem_en.Trim = "" Then
                Select Case msLang
                    Case "sc"
                        MsgBox("请输入名称", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Payment Item", MsgBoxStyle.Exclamation, "Error")
                    Case Else
                        MsgBox("請輸入名稱", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            If psMode = "EDIT" Then
                ' psID is the row's numeric ID placed unquoted in the expression; for ADD it is
                ' not used.
                sCriteria = " AND payItem_id <> " & psID & ""
            End If

            If (dbPayItem.DataTable.Select("payItem_name_tc = '" & psItem_tc.Replace("'", "''") & "' AND payGrp_id = " & psPayGrpID & sCriteria).Length > 0) OrElse (dbPayItem.DataTable.Select("payItem_name_sc = '" & psItem_sc.Replace("'", "''") & "' AND payGrp_id = " & psPayGrpID & sCriteria).Length > 0) OrElse (dbPayItem.DataTable.Select("payItem_name_en = '" & psItem_en.Replace("'", "''") & "' AND payGrp_id = " & psPayGrpID & sCriteria).Length > 0) Then
                Select Case msLang
                    Case "sc"
                        MsgBox("名称重复", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Duplicated Payment Item", MsgBoxStyle.Exclamation, "Error")
                    Case Else
                        MsgBox("名稱重複", MsgBoxStyle.Exclamation, "提示")
                End Select

                Return False
            End If

            ' Type names are matched in traditional Chinese, simplified Chinese or English. For
            ' prescription fees the default days are cleared. When the herb setting is dispensing
            ' cost, the price is cleared too and validation ends; otherwise the price is checked
            ' below.
            If psType = "藥費" Or psType = "药费" Or psType = "Pres. Fee" Then
                If psHerb <> "配藥價" And psHerb <> "配药价" And psHerb <> "Dispensing cost" Then
                    psHerbDays = ""
                Else
                    psHerbDays = ""
                    psPrice = ""
                    Return True
                End If
            ElseIf psType = "額外藥費" Or psType = "额外药费" Or psType = "Extra Prescription" Then
                psHerbDays = ""
                If psHerb <> "配藥價" And psHerb <> "配药价" And psHerb <> "Dispensing cost" Then

                Else
                    psPrice = ""
                    Return True
                End If
            ElseIf psType = "診金連藥費" Or psType = "诊金连药费" Or psType = "Consult. & Pres." Then
                ' Only this type keeps its default days, which must parse as an integer above
                ' zero. For example, 0 and 2.5 fail and 3 passes. The herb setting is kept and the
                ' price is checked below.
                If Not (Integer.TryParse(psHerbDays, 0) AndAlso CInt(psHerbDays) > 0) Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("預設天數不是數字或不可小於零", MsgBoxStyle.Information, "提示")
                        Case "sc"
                            MsgBox("预设天数不是数字或不可小於零", MsgBoxStyle.Information, "提示")
                        Case "en"
                            MsgBox("Default Days is not numberic and cannot be smaller than zero", MsgBoxStyle.Information, "Information")
                        Case Else
                            MsgBox("預設天數不是數字或不可小於零", MsgBoxStyle.Information, "提示")
                    End Select
                    Return False
                End If
            Else
                ' Expensive items carry no herb setting, days or price. Additional prescription
                ' fees keep only the herb setting. Every other type keeps only the price, which is
                ' then checked.
                If psType = "名貴藥材" Or psType = "名贵药材" Or psType = "Expensive Items" Then
                    psHerb = ""
                    psHerbDays = ""
                    psPrice = ""
                    Return True
                ElseIf psType = "附加藥費" Or psType = "附加药费" Or psType = "Additional Pres. Fee" Then
                    psHerbDays = ""
                    psPrice = ""
                    Return True
                Else
                    psHerb = ""
                    psHerbDays = ""
                End If
            End If

            ' The price must parse as a Double and be zero or more. An empty price fails here, so
            ' it reaches storage as DBNull only for the types that returned early.
            If Not (Double.TryParse(psPrice, 0) AndAlso CDbl(psPrice) >= 0) Then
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

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a new item row for group psPayGrpID. The ID comes from sMaxPayItemDisctID, so IDs
    ''' restart within each group, and the order comes from clsDM limited to the same group. A blank
    ''' herb setting, days value or price is stored as DBNull; the price is tested without trimming.
    ''' </summary>
    Private Function addPayItem(ByVal psPayGrpID As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psType As String, ByVal psHerb As String, ByVal psHerbDays As String, ByVal psPrice As String, ByVal pdt As DataTable, ByVal pbDefault As Boolean, ByVal pbShow As Boolean, ByVal psItem_en As String, ByVal pbDefaultPrepaid As Boolean, ByVal pdPrepaidAmt As Double) As Boolean
        Dim sNewID As String = ""
        Dim dr As DataRow = Nothing

        Try

            sNewID = sMaxPayItemDisctID(dbPayItem.DataTable, psPayGrpID, "payItem")

            If sNewID <> "" Then
                dr = pdt.NewRow
                With dr
                    .Item("payItem_id") = sNewID
                    .Item("payGrp_id") = psPayGrpID
                    .Item("payItem_order") = clsDM.iMaxItemOrder(dbPayItem.DataTable, "payItem_order", "payGrp_id", psPayGrpID)
                    .Item("payItem_name_tc") = psItem_tc.Trim
                    .Item("payItem_name_sc") = psItem_sc.Trim
                    .Item("payItem_name_en") = psItem_en.Trim
                    .Item("payItem_type") = psType.Trim
                    .Item("payItem_herb_cost_setting") = IIf(psHerb.Trim = "", DBNull.Value, psHerb.Trim)
                    .Item("payItem_herb_day") = IIf(psHerbDays.Trim = "", DBNull.Value, psHerbDays)
                    .Item("payItem_cost") = IIf(psPrice = "", DBNull.Value, psPrice)
                    .Item("payItem_default") = pbDefault
                    .Item("payItem_display") = pbShow
                    .Item("payItem_default_prepaid") = pbDefaultPrepaid
                    .Item("payItem_prepaid_amt") = pdPrepaidAmt
                End With
                pdt.Rows.Add(dr)

                Return True
            Else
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
            End If

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Returns one more than the highest ID with the given prefix among the group's current rows,
    ''' or 0 when the group has none; for example, IDs 1, 2 and 4 give 5. An exception returns an
    ''' empty string, which callers treat as failure. Because it uses the table's DefaultView, the
    ''' row filter is cleared in Finally, while the descending sort stays set.
    ''' </summary>
    Private Function sMaxPayItemDisctID(ByVal pdt As DataTable, ByVal psPayGrpID As String, ByVal psTableAbbr As String) As String
        Try
            Dim dv As DataView = pdt.DefaultView
            dv.RowFilter = "payGrp_id = " & psPayGrpID & ""
            If dv.Count > 0 Then
                dv.Sort = psTableAbbr & "_id DESC"
                ' Item(0) holds the highest ID after the descending sort. Adding 1 relies on late
                ' binding to convert the stored value, and the result becomes a string on return.
                Return pdt.DefaultView.Item(0).Item(psTableAbbr & "_id") + 1
            Else
                Return 0
            End If
        Catch ex As Exception
            EL.errLog(ex)
            Return ""
        Finally
            pdt.DefaultView.RowFilter = ""
        End Try

    End Function

    ''' <summary>
    ''' Writes the edited values into the selected view row, stores a blank herb setting, days value
    ''' or price as DBNull like addPayItem, and ends the edit.
    ''' </summary>
    Private Sub editPayItem(ByVal piRowIndex As Integer, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psType As String, ByVal psHerb As String, ByVal psHerbDays As String, ByVal psPrice As String, ByVal pdv As DataView, ByVal pbDefault As Boolean, ByVal pbShow As Boolean, ByVal psItem_en As String, ByVal pbDefaultPrepaid As Boolean, ByVal pdPrepaidAmt As Double)
        Try
            With pdv.Item(piRowIndex)
                .Item("payItem_name_tc") = psItem_tc.Trim
                .Item("payItem_name_sc") = psItem_sc.Trim
                .Item("payItem_name_en") = psItem_en.Trim
                .Item("payItem_type") = psType.Trim
                .Item("payItem_herb_cost_setting") = IIf(psHerb.Trim = "", DBNull.Value, psHerb.Trim)
                .Item("payItem_herb_day") = IIf(psHerbDays.Trim = "", DBNull.Value, psHerbDays)
                .Item("payItem_cost") = IIf(psPrice = "", DBNull.Value, psPrice)
                .Item("payItem_default") = pbDefault
                .Item("payItem_display") = pbShow
                .Item("payItem_default_prepaid") = pbDefaultPrepaid
                .Item("payItem_prepaid_amt") = pdPrepaidAmt
                .EndEdit()
            End With
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Validates discount input with the same blank-name and per-group duplicate rules as
    ''' bValidationPayItem. Formula - takes an amount of zero or more. Any other formula takes a
    ''' percentage from 0 to 100 inclusive, so 100 passes and 100.5 fails.
    ''' </summary>
    Private Function bValidationPayDisc(ByVal psMode As String, ByVal psPayGrpID As String, ByVal psID As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal psItem_en As String, ByVal psFormula As String, ByVal psValue As String) As Boolean

        Dim sCriteria As String = ""

        Try

            If psItem_tc.Trim = "" AndAlso psItem_en.Trim = "" Then
                Select Case msLang
                    Case "sc"
                        MsgBox("请输入名称", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Pay Discount item", MsgBoxStyle.Exclamation, "Error")
                    Case Else
                        MsgBox("請輸入名稱", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            If psMode = "EDIT" Then
                sCriteria = " AND payDisct_id <> " & psID & ""
            End If

            If (dbPayDisct.DataTable.Select("payDisct_name_tc = '" & psItem_tc.Replace("'", "''") & "' AND payGrp_id = " & psPayGrpID & sCriteria).Length > 0) OrElse (dbPayDisct.DataTable.Select("payDisct_name_sc = '" & psItem_sc.Replace("'", "''") & "' AND payGrp_id = " & psPayGrpID & sCriteria).Length > 0) OrElse (dbPayDisct.DataTable.Select("payDisct_name_en = '" & psItem_en.Replace("'", "''") & "' AND payGrp_id = " & psPayGrpID & sCriteria).Length > 0) Then
                Select Case msLang
                    Case "sc"
                        MsgBox("名称重复", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Duplicated name", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("名稱重複", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

            If psFormula = "-" Then
                If Not (Double.TryParse(psValue, 0) AndAlso CDbl(psValue) >= 0) Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("算式數值不是數字或不可小於零", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("算式数值不是数字或不可小於零", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Formula is not numeric and cannot be smaller than zero ", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("算式數值不是數字或不可小於零", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If
            Else
                If Not (Double.TryParse(psValue, 0) AndAlso (CDbl(psValue) >= 0 And CDbl(psValue) <= 100)) Then
                    Select Case msLang
                        Case "tc"
                            MsgBox("算式數值不是數字或不可超出範圍(0 ~ 100)", MsgBoxStyle.Exclamation, "提示")
                        Case "sc"
                            MsgBox("算式数值不是数字或不可超出范围(0 ~ 100)", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Formula is not numeric and must fall within the range (0 ~ 100)", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("算式數值不是數字或不可超出範圍(0 ~ 100)", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds a new discount row, numbered within its group like addPayItem. Formula - is stored as
    ''' is with the raw amount. Anything else is stored as * with the value divided by 100, so 15
    ''' becomes 0.15. The display text is built from the typed value, so it matches the 15.0% that
    ''' fetchPayDisc later produces from 0.15.
    ''' </summary>
    Private Function addPayDisc(ByVal psPayGrpID As String, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal pdt As DataTable, ByVal psFormula As String, ByVal psValue As String, ByVal psItem_en As String) As Boolean
        Dim sNewID As String = ""
        Dim dr As DataRow = Nothing

        Try

            sNewID = sMaxPayItemDisctID(dbPayDisct.DataTable, psPayGrpID, "payDisct")

            If sNewID <> "" Then
                dr = pdt.NewRow
                dr.Item("payDisct_id") = sNewID
                dr.Item("payGrp_id") = psPayGrpID
                dr.Item("payDisct_order") = clsDM.iMaxItemOrder(dbPayDisct.DataTable, "payDisct_order", "payGrp_id", psPayGrpID)
                dr.Item("payDisct_name_tc") = psItem_tc.Trim
                dr.Item("payDisct_name_sc") = psItem_sc.Trim
                dr.Item("payDisct_name_en") = psItem_en.Trim
                dr.Item("payDisct_forVal") = sConvertFormula(psFormula, psValue, False)
                dr.Item("payDisct_formula") = IIf(psFormula = "-", psFormula, "*")
                ' IIf evaluates both arms, so CDbl(psValue) also runs for formula -, where the
                ' validator has already required a number.
                dr.Item("payDisct_val") = IIf(psFormula = "-", psValue, CDbl(psValue) / 100)
                pdt.Rows.Add(dr)

                Return True
            Else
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
            End If

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Applies the same formula, value and display conversions as addPayDisc to the selected view
    ''' row, then ends the edit.
    ''' </summary>
    Private Sub editPayDisc(ByVal piRowIndex As Integer, ByVal psItem_tc As String, ByVal psItem_sc As String, ByVal pdv As DataView, ByVal psFormula As String, ByVal psValue As String, ByVal psItem_en As String)
        Try
            With pdv.Item(piRowIndex)
                .Item("payDisct_name_tc") = psItem_tc.Trim
                .Item("payDisct_name_sc") = psItem_sc.Trim
                .Item("payDisct_name_en") = psItem_en.Trim
                .Item("payDisct_forVal") = sConvertFormula(psFormula, psValue, False)
                .Item("payDisct_formula") = IIf(psFormula = "-", psFormula, "*")
                .Item("payDisct_val") = IIf(psFormula = "-", psValue, CDbl(psValue) / 100)
                .EndEdit()
            End With
        Catch ex As Exception

        End Try
    End Sub


    ''' <summary>
    ''' Moves locally added group IDs above the database's current maximum before they are inserted.
    ''' Only Added rows are considered. If the smallest new ID is not above the database maximum,
    ''' every new ID is raised by (max - smallest + 1), which keeps the gaps between them. For
    ''' example, database max 7 and new IDs 5 and 6 give an offset of 3, so they become 8 and 9.
    ''' </summary>
    Private Sub validatePayGrpID()
        Dim dr() As DataRow = Nothing
        Dim dbID As New DLL_Connection.clsDB
        Dim sMaxID As String = ""
        Dim sNewID As String = ""

        Try
            dbPayGrp.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbPayGrp.DataTable.DefaultView.Count = 0 Then
                Exit Sub
            End If

            ' sExReader returns the maximum as text. If it or the smallest new ID does not parse
            ' as an integer, no renumbering happens.
            sMaxID = dbID.sExReader(clsSQL.fetchMaxID("payment_group", "payGrp_id"), "ID")
            With dbPayGrp.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "payGrp_id"

                If .Count = 0 Then Exit Sub
                sNewID = .Item(0).Item("payGrp_id").ToString
            End With

            If Integer.TryParse(sMaxID, 0) And Integer.TryParse(sNewID, 0) AndAlso CInt(sMaxID) >= CInt(sNewID) Then

                With dbPayGrp.DataTable.DefaultView
                    .RowStateFilter = DataViewRowState.Added
                    ' Going highest first keeps each row's index stable while its sort key grows,
                    ' and stops child rows from being shifted twice. With database max 5 and new
                    ' IDs 5 and 6, the offset is 1, so group 6 and its rows move to 7 before group
                    ' 5 moves to 6. Ascending order would move 5 to 6 and then pick up those rows
                    ' again as group 6.
                    .Sort = "payGrp_id DESC"
                    For i As Integer = 0 To .Count - 1

                        ' The group's items and discounts are updated before the group itself,
                        ' because the lookup uses the group's old ID.
                        dr = dbPayItem.DataTable.Select("payGrp_id = " & .Item(i).Item("payGrp_id").ToString)

                        For j As Integer = 0 To dr.Length - 1
                            dr(j).Item("payGrp_id") = CInt(.Item(i).Item("payGrp_id")) + (CInt(sMaxID) - CInt(sNewID)) + 1
                        Next

                        dr = dbPayDisct.DataTable.Select("payGrp_id = " & .Item(i).Item("payGrp_id").ToString)

                        For j As Integer = 0 To dr.Length - 1
                            dr(j).Item("payGrp_id") = CInt(.Item(i).Item("payGrp_id")) + (CInt(sMaxID) - CInt(sNewID)) + 1
                        Next
                        .Item(i).Item("payGrp_id") = CInt(.Item(i).Item("payGrp_id")) + (CInt(sMaxID) - CInt(sNewID)) + 1
                    Next
                End With
            End If
        Catch ex As Exception
            EL.errLog(ex)
        Finally
            ' The DefaultView is shared, so its state filter, row filter and sort are restored
            ' even after an error.
            dbPayGrp.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbPayGrp.DataTable.DefaultView.RowFilter = ""
            dbPayGrp.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    Private Sub validatePayMethodID()
        Dim dbID As New DLL_Connection.clsDB
        Dim sMaxID As String = ""
        Dim sNewID As String = ""

        Try
            dbPayMethod.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbPayMethod.DataTable.DefaultView.Count = 0 Then
                Exit Sub
            End If

            sMaxID = dbID.sExReader(clsSQL.fetchMaxID("payment_method", "payMethod_id"), "ID")
            With dbPayMethod.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "payMethod_id"

                If .Count = 0 Then Exit Sub
                sNewID = .Item(0).Item("payMethod_id").ToString
            End With

            If Integer.TryParse(sMaxID, 0) And Integer.TryParse(sNewID, 0) AndAlso CInt(sMaxID) >= CInt(sNewID) Then
                With dbPayMethod.DataTable.DefaultView
                    ' Highest ID first, as in validatePayGrpID.
                    .Sort = "payMethod_id DESC"
                    For i As Integer = 0 To .Count - 1
                        ' For example, database max 4 and new IDs 3 and 4 give an offset of 2, so
                        ' 4 becomes 6 and then 3 becomes 5.
                        .Item(i).Item("payMethod_id") = CInt(.Item(i).Item("payMethod_id")) + (CInt(sMaxID) - CInt(sNewID)) + 1
                    Next
                End With
            End If
        Catch ex As Exception
            EL.errLog(ex)
        Finally
            dbPayMethod.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbPayMethod.DataTable.DefaultView.RowFilter = ""
            dbPayMethod.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Shifts new item or discount IDs group by group, because their IDs are numbered within a
    ''' group. For each group that has added rows, the database maximum under that group's condition
    ''' is compared with the smallest new ID, as in validatePayGrpID. It must run after
    ''' validatePayGrpID so the group IDs match those that will be inserted.
    ''' </summary>
    Private Sub validatePayItemDisctID(ByVal pdt As DataTable, ByVal psTableName As String, ByVal psIDColName As String)
        Dim dtTmp As DataTable = Nothing
        Dim dbID As New DLL_Connection.clsDB
        Dim sMaxID As String = ""
        Dim sNewID As String = ""

        Try
            pdt.DefaultView.RowStateFilter = DataViewRowState.Added
            If pdt.DefaultView.Count = 0 Then
                Exit Sub
            End If

            ' ToTable with True keeps one row per distinct group ID. The view is still limited to
            ' Added rows at this point.
            dtTmp = pdt.DefaultView.ToTable(True, "payGrp_id")

            For i As Integer = 0 To dtTmp.Rows.Count - 1

                ' The same dbID serves every query, and the condition places the group ID
                ' unquoted.
                sMaxID = dbID.sExReader(clsSQL.fetchMaxID(psTableName, psIDColName, "payGrp_id = " & dtTmp.Rows(i).Item("payGrp_id").ToString & ""), "ID")
                With pdt.DefaultView
                    .RowStateFilter = DataViewRowState.Added
                    .RowFilter = "payGrp_id = " & dtTmp.Rows(i).Item("payGrp_id").ToString
                    .Sort = psIDColName

                    If .Count = 0 Then Exit Sub
                    sNewID = .Item(0).Item(psIDColName).ToString
                End With

                If Integer.TryParse(sMaxID, 0) And Integer.TryParse(sNewID, 0) AndAlso CInt(sMaxID) >= CInt(sNewID) Then

                    With pdt.DefaultView
                        .RowStateFilter = DataViewRowState.Added
                        .RowFilter = "payGrp_id = " & dtTmp.Rows(i).Item("payGrp_id").ToString
                        ' Descending order keeps each row's index stable while its ID grows, as in
                        ' validatePayGrpID.
                        .Sort = psIDColName & " DESC"

                        For j As Integer = 0 To .Count - 1
                            .Item(j).Item(psIDColName) = CInt(.Item(j).Item(psIDColName)) + (CInt(sMaxID) - CInt(sNewID)) + 1
                        Next
                    End With
                End If
            Next

        Catch ex As Exception
            EL.errLog(ex)
        Finally
            pdt.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            pdt.DefaultView.RowFilter = ""
            pdt.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Adds a method row the same way addPayGrp adds a group: next ID and order from clsDM, with
    ''' both Chinese names derived from the one Chinese input.
    ''' </summary>
    Private Function addPayMethod(ByVal psItem_tc As String, ByVal psItem_en As String, ByVal pdt As DataTable) As Boolean
        Dim sNewID As String = ""
        Dim dr As DataRow = Nothing

        Try

            sNewID = clsDM.sMaxItemID(dbPayMethod.DataTable, "payMethod_id")

            If sNewID <> "" Then

                dr = pdt.NewRow
                dr.Item("payMethod_id") = sNewID
                dr.Item("payMethod_order") = clsDM.iMaxItemOrder(dbPayMethod.DataTable, "payMethod_order")
                dr.Item("payMethod_name_tc") = TSTrans(psItem_tc.Trim, "tc")
                dr.Item("payMethod_name_sc") = TSTrans(psItem_tc.Trim, "sc")
                dr.Item("payMethod_name_en") = psItem_en.Trim
                pdt.Rows.Add(dr)

                Return True
            Else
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
            End If

        Catch ex As Exception
            EL.errLog(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Overwrites the method's names at piRowIndex, converting the Chinese input in both scripts,
    ''' and ends the edit.
    ''' </summary>
    Private Sub editPayMethod(ByVal piRowIndex As Integer, ByVal psItem_tc As String, ByVal psItem_en As String, ByVal pdv As DataView)
        Try
            pdv.Item(piRowIndex).Item("payMethod_name_tc") = TSTrans(psItem_tc.Trim, "tc")
            pdv.Item(piRowIndex).Item("payMethod_name_sc") = TSTrans(psItem_tc.Trim, "sc")
            pdv.Item(piRowIndex).Item("payMethod_name_en") = psItem_en.Trim
            pdv.Item(piRowIndex).EndEdit()
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the method at its position in the view and renumbers every remaining method's order
    ''' from 0.
    ''' </summary>
    Private Sub delPayMethod(ByVal piRowIndex As Integer, ByVal pdv As DataView)
        Try
            pdv.Delete(piRowIndex)
            For i As Integer = 0 To pdv.Count - 1
                pdv.Item(i).Item("payMethod_order") = i
                pdv.Item(i).EndEdit()
            Next
        Catch ex As Exception
            EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Converts Chinese text with StrConv, to traditional for tc or simplified for sc, passing a
    ''' fixed locale ID; any other language returns the input unchanged. Groups and methods use it
    ''' to store matching traditional and simplified names from one input, and the duplicate checks
    ''' apply it the same way.
    ''' </summary>
    Public Function TSTrans(ByVal psStr As String, ByVal psLang As String) As String
        Select Case psLang
            Case "tc"
                TSTrans = StrConv(psStr, vbTraditionalChinese, 2052)
            Case "sc"
                TSTrans = StrConv(psStr, vbSimplifiedChinese, 2052)
            Case Else
                TSTrans = psStr
        End Select
    End Function

#End Region

End Class
