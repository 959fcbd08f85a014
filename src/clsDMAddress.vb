' Manages a two-level address list of estates and the buildings under them, each estate tied to an
' area, by binding grids to in-memory tables, editing those tables locally and writing all pending
' changes back in one save. The fetch methods load dbArea, dbEstate and dbBuilding and bind them
' to grids. filterAddress narrows a view to one parent id. modifyAddrEstate and modifyAddrBuilding
' check input and pass it to the private add, edit and delete helpers, which change only the
' DataTables. saveAddress renumbers new ids so they follow the database maximum, sends estate and
' then building statements through dbEstate, and commits; the fetch methods must run first, since
' modify and save read the tables they load.
Imports System.Data.SqlClient
Imports DLL_Error_Log.clsErrorLog
Imports DLL_Others.clsOther
Imports DLL_SQL.clsSQL
Imports DLL_Connection.clsDB

Public Class clsDMAddress
    Dim EL As New DLL_Error_Log.clsErrorLog
    Dim clsOther As New DLL_Others.clsOther
    Dim clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Created in the constructor with the same language and guard values; it supplies the id and
    ''' the order number for each added row.
    ''' </summary>
    Dim clsDM As DLL_DataManagement.clsDM

    ''' <summary>
    ''' Each holder starts empty and is replaced by its fetch method; dbEstate and dbBuilding are
    ''' then shared by the modify, delete, validate and save methods, so those depend on the fetches
    ''' having run.
    ''' </summary>
    Dim dbArea As New DLL_Connection.clsDB
    Dim dbEstate As New DLL_Connection.clsDB
    Dim dbBuilding As New DLL_Connection.clsDB

    ''' <summary>
    ''' When True, both duplicate checks exclude the row at the given index, so that index must
    ''' point to a valid row in the view passed in.
    ''' </summary>
    Dim bEditMode As Boolean
    ''' <summary>
    ''' Picks header and message text; tc, sc and en are matched, other values get the Case Else
    ''' text in messages but no grid columns in the fetch methods.
    ''' </summary>
    Dim msLang As String = "tc"
    Dim miGuard As String = 0

    ''' <summary>
    ''' clsDM needs the language and guard values, so it is created here instead of at its
    ''' declaration like the other helpers.
    ''' </summary>
    Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
        clsDM = New DLL_DataManagement.clsDM(msLang, piGuard)
    End Sub

    ''' <summary>
    ''' Read by both modify methods to decide whether the duplicate check skips the row being
    ''' edited.
    ''' </summary>
    Property EditMode() As Boolean
        Get
            Return bEditMode
        End Get
        Set(ByVal value As Boolean)
            bEditMode = value
        End Set
    End Property

    ''' <summary>
    ''' Reloads the area table through a new clsDB and rebinds the grid; the column set differs
    ''' between languages only in header text.
    ''' </summary>
    Public Sub fetchAddrArea(ByVal pgrd As DataGridView)
        Try
            dbArea = New DLL_Connection.clsDB(clsSQL.fetchAddressArea)
            pgrd.DataSource = Nothing

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "addrArea_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "地區", "addrArea_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "addrArea_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "地区", "addrArea_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "addrArea_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Area", "addrArea_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            ' The sort is set before binding, so the grid opens already in id order.
            dbArea.DataView.Sort = "addrArea_id"
            pgrd.DataSource = dbArea.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Follows fetchAddrArea, but also carries the area id and order columns so rows can be
    ''' filtered by area and shown in user order.
    ''' </summary>
    Public Sub fetchAddrEstate(ByVal pgrd As DataGridView)
        Try
            dbEstate = New DLL_Connection.clsDB(clsSQL.fetchAddressEstate(False))
            pgrd.DataSource = Nothing

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "addrEstate_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrArea_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrEstate_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "屋苑", "addrEstate_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "addrEstate_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrArea_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrEstate_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "屋苑", "addrEstate_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "addrEstate_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrArea_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrEstate_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Estate", "addrEstate_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            ' Order, not id, decides display sequence; delAddrEstate keeps these numbers running
            ' from 0 within the rows it is given.
            dbEstate.DataView.Sort = "addrEstate_order"
            pgrd.DataSource = dbEstate.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for buildings, carrying the estate id so rows can be filtered per estate.
    ''' </summary>
    Public Sub fetchAddrBuilding(ByVal pgrd As DataGridView)
        Try
            dbBuilding = New DLL_Connection.clsDB(clsSQL.fetchAddressBuilding(False))
            pgrd.DataSource = Nothing

            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "addrBuilding_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrEstate_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrBuilding_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "樓宇", "addrBuilding_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "addrBuilding_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrEstate_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrBuilding_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "楼宇", "addrBuilding_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "addrBuilding_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrEstate_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "addrBuilding_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Building", "addrBuilding_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select

            ' addAddrBuilding counts order per estate and delAddrBuilding renumbers it, so this
            ' sort gives the user-defined sequence.
            dbBuilding.DataView.Sort = "addrBuilding_order"
            pgrd.DataSource = dbBuilding.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Refreshes only the estate and building holders; the area list is not re-read here.
    ''' </summary>
    Public Sub reloadAddress()
        dbEstate.updateDataSet()         'reflect database
        dbBuilding.updateDataSet()       'reflect database
    End Sub

    ''' <summary>
    ''' Builds a filter of the form prefix_id = id; psID 3 with psTableAbbr addrArea gives
    ''' addrArea_id = 3. The id goes in unquoted, so a non-numeric or empty id makes an invalid
    ''' expression, whose exception is logged.
    ''' </summary>
    Public Sub filterAddress(ByVal psID As String, ByVal psTableAbbr As String, ByVal pdv As DataView)
        Try
            pdv.RowFilter = psTableAbbr & "_id = " & psID & ""
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when the change was applied to the local tables, False after showing a message
    ''' or logging an error. The blank check comes first, so even DEL needs a non-blank psItem; DEL
    ''' then skips the duplicate check. A psMode other than ADD, EDIT or DEL passes the check and
    ''' returns True without changing anything.
    ''' </summary>
    Public Function modifyAddrEstate(ByVal piRowIndex As Integer, ByVal psAddrAreaID As String, ByVal psItem As String, ByVal pdv As DataView, ByVal psMode As String) As Boolean
        Dim sCheckDup As String = ""
        Try
            If psItem.Trim <> "" Then
                If bEditMode Then
                    ' Excluding the edited row lets it keep its own name; for id 5 the suffix is "
                    ' AND addrEstate_id <> 5". This reads pdv at piRowIndex for ADD and DEL too
                    ' whenever EditMode is set.
                    sCheckDup = " AND addrEstate_id <> " & pdv(piRowIndex).Item("addrEstate_id") & ""
                End If

                If psMode = "DEL" Then
                    ' Deletes through dbEstate.DataView rather than the pdv argument, so
                    ' piRowIndex is used as an index into that view.
                    delAddrEstate(piRowIndex, dbEstate.DataView)
                    Return True
                Else
                    ' A duplicate is the same content within the same area; single quotes are
                    ' doubled for the Select expression, so a'b is matched as 'a''b'. The area id
                    ' is unquoted and must be numeric.
                    If dbEstate.DataTable.Select("addrEstate_content = '" & psItem.Replace("'", "''") & "' AND addrArea_id = " & psAddrAreaID & sCheckDup).Length = 0 Then
                        Select Case psMode
                            Case "ADD"
                                Return addAddrEstate(psAddrAreaID, psItem, dbEstate.DataTable)
                            Case "EDIT"
                                ' EDIT writes through pdv, so here the index is taken in the
                                ' caller's view.
                                editAddrItem(piRowIndex, psItem, pdv, "addrEstate")
                        End Select
                        Return True
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("屋苑重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("屋苑重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Estate", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("屋苑重複", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        Return False
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入屋苑", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("請輸入屋苑", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Estate", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入屋苑", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same rules as modifyAddrEstate, applied to buildings within one estate: blank input is
    ''' rejected first, DEL skips the duplicate check, and duplicates are judged by content under
    ''' the same addrEstate_id.
    ''' </summary>
    Public Function modifyAddrBuilding(ByVal piRowIndex As Integer, ByVal psAddrEstateID As String, ByVal psItem As String, ByVal pdv As DataView, ByVal psMode As String) As Boolean
        Dim sCheckDup As String = ""
        Try
            If psItem.Trim <> "" Then
                If bEditMode Then
                    sCheckDup = " AND addrBuilding_id <> " & pdv(piRowIndex).Item("addrBuilding_id") & ""
                End If

                If psMode = "DEL" Then
                    ' Deletes through dbBuilding.DataView, so piRowIndex is an index into that
                    ' view.
                    delAddrBuilding(piRowIndex, dbBuilding.DataView)
                    Return True
                Else
                    If dbBuilding.DataTable.Select("addrBuilding_content = '" & psItem.Replace("'", "''") & "' AND addrEstate_id = " & psAddrEstateID & sCheckDup).Length = 0 Then
                        Select Case psMode
                            Case "ADD"
                                Return addAddrBuilding(psAddrEstateID, psItem, dbBuilding.DataTable)
                            Case "EDIT"
                                editAddrItem(piRowIndex, psItem, pdv, "addrBuilding")
                        End Select
                        Return True
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("樓宇重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("楼宇重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Building", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("樓宇重複", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        Return False
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入樓宇", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入楼宇", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input building", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入樓宇", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes every pending estate change and then every building change, returning False at the
    ''' first failed statement without processing the rows after it, and True only when the commit
    ''' succeeds.
    ''' </summary>
    Public Function saveAddress(ByVal psStaff As String) As Boolean
        Try
            ' The transaction is begun on dbEstate, and every statement below, building ones
            ' included, is sent through dbEstate.
            dbEstate.beginTransaction(True, psStaff)
            ' Must run before GetChanges: it can rewrite new estate ids and the addrEstate_id of
            ' their buildings, so the estate inserts and validateAddrBuildingID both see the final
            ' ids.
            validateAddrEstateID()

            ' GetChanges returns Nothing when nothing is pending, so an empty table is used
            ' instead and the loop runs zero times. IIf evaluates both branches, so GetChanges
            ' runs twice when changes exist. Its result is a copy, so work on its rows leaves
            ' dbEstate.DataTable as it is.
            Dim dtMain As Object = IIf(dbEstate.DataTable.GetChanges Is Nothing = True, New DataTable, dbEstate.DataTable.GetChanges)

            For i As Integer = 0 To dtMain.Rows.Count - 1
                Dim drMain As Object = dtMain.Rows(i)
                Dim RowState As Object = drMain.RowState

                ' RowState picks insert, update or delete; the copy holds only changed rows, so
                ' there is no Unchanged case to handle.
                If RowState = DataRowState.Added Then
                    ' Add
                    If dbEstate.bExNonQuery(clsSQL.insertAddressEstate(drMain, psStaff, "", ""), True, "", "tcma") = False Then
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
                ElseIf RowState = DataRowState.Modified Then
                    'Edit
                    If dbEstate.bExNonQuery(clsSQL.updateAddressEstate(drMain, psStaff, "", ""), True, "", "tcma") = False Then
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
                ElseIf RowState = DataRowState.Deleted Then
                    ' Delete
                    drMain.RejectChanges()
                    ' RejectChanges on the copied row just before restores its original values, so
                    ' addrEstate_id can be read; the fields of a row still marked Deleted cannot
                    ' be read this way.
                    If dbEstate.bExNonQuery(clsSQL.deleteAddressEstate(drMain.Item("addrEstate_id").ToString), True, "", "tcma") = False Then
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
            Next
            dtMain = Nothing

            ' Runs after the estate loop, once estate renumbering has set the final addrEstate_id
            ' on new buildings.
            validateAddrBuildingID()

            ' Same handling as for estates: an empty table when nothing is pending, and a copy of
            ' the changes otherwise.
            Dim dt As Object = IIf(dbBuilding.DataTable.GetChanges Is Nothing = True, New DataTable, dbBuilding.DataTable.GetChanges)

            For i As Integer = 0 To dt.Rows.Count - 1
                Dim dr As Object = dt.Rows(i)
                Dim RowState As Object = dr.RowState

                ' Building statements also go through dbEstate, the object the transaction was
                ' begun on, not dbBuilding.
                If RowState = DataRowState.Added Then
                    ' Add
                    If dbEstate.bExNonQuery(clsSQL.insertAddressBuilding(dr, psStaff, "", ""), True, "", "tcma") = False Then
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
                ElseIf RowState = DataRowState.Modified Then
                    'Edit
                    If dbEstate.bExNonQuery(clsSQL.updateAddressBuilding(dr, psStaff, "", ""), True, "", "tcma") = False Then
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
                ElseIf RowState = DataRowState.Deleted Then
                    ' Delete
                    dr.RejectChanges()
                    ' As with estates, RejectChanges on the copy restores the original values so
                    ' addrBuilding_id can be read.
                    If dbEstate.bExNonQuery(clsSQL.deleteAddressBuilding(dr.Item("addrBuilding_id").ToString), True, "", "tcma") = False Then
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
            Next
            dt = Nothing

            ' Reached only when every estate and building statement succeeded.
            If dbEstate.bCommitTransaction(True) = False Then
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
                Return True
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports pending local estate or building changes, the same ones saveAddress sends; area data
    ''' is not checked.
    ''' </summary>
    Public Function bHasChange() As Boolean
        Try
            Return (dbEstate.DataSet.HasChanges Or dbBuilding.DataSet.HasChanges)
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds a row in Added state with an id from clsDM.sMaxItemID and an order from
    ''' clsDM.iMaxItemOrder counted among rows of the same area. validateAddrEstateID may raise the
    ''' id at save time. An empty id means no row is added and an error message is shown.
    ''' </summary>
    Private Function addAddrEstate(ByVal psAddrAreaID As String, ByVal psItem As String, ByVal pdt As DataTable) As Boolean
        Dim sID As String = ""
        Dim dr As DataRow = Nothing

        Try
            sID = clsDM.sMaxItemID(pdt, "addrEstate_id")
            If sID <> "" Then
                dr = pdt.NewRow
                dr("addrEstate_id") = sID
                dr("addrArea_id") = psAddrAreaID
                dr("addrEstate_order") = clsDM.iMaxItemOrder(pdt, "addrEstate_order", "addrArea_id", psAddrAreaID)
                ' Content is stored trimmed.
                dr("addrEstate_content") = psItem.Trim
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
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the estate at piRowIndex in pdv together with every local building row under it,
    ''' then renumbers addrEstate_order of the rows still in pdv to 0, 1, 2 and so on. Only rows
    ''' visible in pdv are renumbered, so with a filter on one area only that area's order is
    ''' rewritten.
    ''' </summary>
    Private Sub delAddrEstate(ByVal piRowIndex As Integer, ByVal pdv As DataView)
        Try
            '--------delete related building data
            With dbBuilding.DataTable.DefaultView
                ' The filter goes on dbBuilding.DataTable.DefaultView and is cleared again after
                ' the loop.
                .RowFilter = "addrEstate_id = " & pdv(piRowIndex).Item("addrEstate_id").ToString
                Dim iFilterCount As Integer = .Count - 1
                ' Deleted rows leave the filtered view, so deleting from the last index down keeps
                ' the indexes not yet visited valid; counting up would skip every second row.
                For i As Integer = iFilterCount To 0 Step -1
                    .Delete(i)
                Next
                .RowFilter = ""
            End With
            '--------end

            pdv.Delete(piRowIndex)

            ' The estate row has already left the view, so only the rows that remain are
            ' renumbered; orders 0, 1, 2, 3 with index 1 deleted become 0, 1, 2. EndEdit commits
            ' each change to its row.
            For i As Integer = 0 To pdv.Count - 1
                pdv(i).Item("addrEstate_order") = i
                pdv(i).EndEdit()
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    Private Function addAddrBuilding(ByVal psAddrEstateID As String, ByVal psItem As String, ByVal pdt As DataTable) As Boolean
        Dim sID As String = ""
        Dim dr As DataRow = Nothing

        Try
            sID = clsDM.sMaxItemID(pdt, "addrBuilding_id")
            If sID <> "" Then
                dr = pdt.NewRow
                dr("addrBuilding_id") = sID
                dr("addrEstate_id") = psAddrEstateID
                dr("addrBuilding_order") = clsDM.iMaxItemOrder(pdt, "addrBuilding_order", "addrEstate_id", psAddrEstateID)
                dr("addrBuilding_content") = psItem.Trim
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
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same delete-and-renumber as delAddrEstate for one building, with no child rows to remove.
    ''' </summary>
    Private Sub delAddrBuilding(ByVal piRowIndex As Integer, ByVal pdv As DataView)
        Try
            pdv.Delete(piRowIndex)

            For i As Integer = 0 To pdv.Count - 1
                pdv(i).Item("addrBuilding_order") = i
                pdv(i).EndEdit()
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' The column name comes from the prefix, so addrEstate gives addrEstate_content; EndEdit
    ''' commits the trimmed text so the row counts as Modified for saveAddress.
    ''' </summary>
    Private Sub editAddrItem(ByVal piRowIndex As Integer, ByVal psItem As String, ByVal pdv As DataView, ByVal psTableAbbr As String)
        Try
            pdv(piRowIndex).Item(psTableAbbr & "_content") = psItem.Trim
            pdv(piRowIndex).EndEdit()
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Makes locally added estate ids follow the largest id in the address_estate table. If that
    ''' maximum is at or above the smallest new id, every new id is raised by max minus smallest new
    ''' plus 1, and any building row holding an old id moves with it: a maximum of 10 with new ids
    ''' 9, 10, 11 gives an offset of 2, so they become 11, 12, 13. Nothing changes when there are no
    ''' added rows, when either value does not parse as an Integer, or when the maximum is already
    ''' lower.
    ''' </summary>
    Private Sub validateAddrEstateID()
        Dim dr() As DataRow = Nothing
        Dim dbTemp As New DLL_Connection.clsDB

        Dim sMaxID As String = ""
        Dim sNewID As String = ""
        Dim iNewID As Integer = 0
        Dim iMaxID As Integer = 0

        Try
            ' Only Added rows need checking; the Finally block restores this view's filter and
            ' sort even after the early exits.
            dbEstate.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added

            If dbEstate.DataTable.DefaultView.Count = 0 Then
                Exit Sub
            End If

            ' The maximum is read through a separate, newly created clsDB, not dbEstate.
            sMaxID = dbTemp.sExReader(clsSQL.fetchMaxID("address_estate", "addrEstate_id", ""), "ID")

            With dbEstate.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                ' The ascending sort puts the smallest new id at index 0.
                .Sort = "addrEstate_id"

                If .Count = 0 Then
                    Exit Sub
                End If

                sNewID = .Item(0).Item("addrEstate_id").ToString
            End With

            If Integer.TryParse(sMaxID, iMaxID) And Integer.TryParse(sNewID, iNewID) Then
                If CInt(sMaxID) >= CInt(sNewID) Then
                    With dbEstate.DataTable.DefaultView
                        .RowStateFilter = DataViewRowState.Added
                        ' Descending order keeps the loop indexes stable, since each raised id
                        ' stays above every id not yet visited. A raised id also never equals an
                        ' old id handled later, so the building Select cannot pick up rows moved
                        ' in an earlier pass; in the example 11 becomes 13, then 10 becomes 12,
                        ' then 9 becomes 11.
                        .Sort = "addrEstate_id DESC"
                        For i As Integer = 0 To .Count - 1
                            ' Buildings are moved before the estate row itself, because the Select
                            ' matches on the estate's old id.
                            dr = dbBuilding.DataTable.Select("addrEstate_id = " & .Item(i).Item("addrEstate_id").ToString)

                            For t As Integer = 0 To dr.Length - 1
                                dr(t).Item("addrEstate_id") = (CInt(.Item(i).Item("addrEstate_id")) + (CInt(sMaxID) - CInt(sNewID)) + 1)
                            Next

                            .Item(i).Item("addrEstate_id") = (CInt(.Item(i).Item("addrEstate_id")) + (CInt(sMaxID) - CInt(sNewID)) + 1)
                        Next
                    End With
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            ' Puts the view back to all current rows with no filter or sort, so later users of
            ' this view see the full table.
            dbEstate.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbEstate.DataTable.DefaultView.RowFilter = ""
            dbEstate.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Same renumbering as validateAddrEstateID, for building ids against the address_building
    ''' table; only the building rows themselves are updated.
    ''' </summary>
    Private Sub validateAddrBuildingID()
        Dim dbTemp As New DLL_Connection.clsDB

        Dim sMaxID As String = ""
        Dim sNewID As String = ""
        Dim iNewID As Integer = 0
        Dim iMaxID As Integer = 0

        Try
            dbBuilding.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added

            If dbBuilding.DataTable.DefaultView.Count = 0 Then
                Exit Sub
            End If

            sMaxID = dbTemp.sExReader(clsSQL.fetchMaxID("address_building", "addrBuilding_id", ""), "ID")

            With dbBuilding.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                ' The ascending sort puts the smallest new building id at index 0 for the
                ' comparison below.
                .Sort = "addrBuilding_id"

                If .Count = 0 Then
                    Exit Sub
                End If

                sNewID = .Item(0).Item("addrBuilding_id").ToString
            End With

            If Integer.TryParse(sMaxID, iMaxID) And Integer.TryParse(sNewID, iNewID) Then
                If CInt(sMaxID) >= CInt(sNewID) Then
                    With dbBuilding.DataTable.DefaultView
                        .RowStateFilter = DataViewRowState.Added
                        ' Descending order keeps the row at index i in place after its id is
                        ' raised, as in validateAddrEstateID.
                        .Sort = "addrBuilding_id DESC"
                        For i As Integer = 0 To .Count - 1
                            .Item(i).Item("addrBuilding_id") = (CInt(.Item(i).Item("addrBuilding_id")) + (CInt(sMaxID) - CInt(sNewID)) + 1)
                        Next
                    End With
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            ' Restores the view to all current rows with no filter or sort, matching the state the
            ' other methods expect.
            dbBuilding.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbBuilding.DataTable.DefaultView.RowFilter = ""
            dbBuilding.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

End Class
