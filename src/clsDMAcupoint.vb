' Keeps the meridians (acupoint groups) and acupoints of a Windows Forms editor in memory, binds
' them to two grids, and writes every pending change to the database in one save. fetchAcupGrp and
' fetchAcupMain load each table into its own connection object and bind the sorted view to a grid.
' The labels follow msLang. modifyAcupGrp and modifyAcupMain check input and duplicate names, then
' add, edit or delete rows through the private helpers; none of this touches the database yet.
' saveAcup first moves the ids of new rows past the highest stored ids, then sends insert, update
' and delete statements for meridians and then acupoints in one transaction. Both fetch methods
' must run before any modify, filter or save call, because those calls work on the objects the
' fetches create.
Imports DLL_CHN_Char_Info.clsCharHandling

Public Class clsDMAcupoint

    ''' <summary>
    ''' Every exception caught in this class goes to EL. Functions then return False, "" or 1, and
    ''' subs just stop, so no exception reaches the caller.
    ''' </summary>
    Private EL As New DLL_Error_Log.clsErrorLog
    Private clsOther As New DLL_Others.clsOther
    Private clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Created in the constructor with the language and guard value. Supplies the order numbers for
    ''' new rows and the pinyin and stroke counts derived from traditional Chinese names.
    ''' </summary>
    Private clsDM As DLL_DataManagement.clsDM
    ''' <summary>
    ''' dbAcupGrp and dbAcupMain are replaced on each fetch, and later methods read and edit the
    ''' tables and views of those objects. saveAcup sends the statements for both tables through
    ''' dbAcupGrp.
    ''' </summary>
    Private dbAcupGrp As New DLL_Connection.clsDB
    Private dbAcupMain As New DLL_Connection.clsDB
    ''' <summary>
    ''' While True, both modify methods leave the selected row out of the duplicate-name check, so a
    ''' row can keep its own names when it is edited.
    ''' </summary>
    Private bEditMode As Boolean
    ''' <summary>
    ''' Expected values are "tc", "sc" and "en". It picks the message language and the name column
    ''' set up for display. Any other value gets traditional Chinese messages, and the fetch methods
    ''' add no name columns for it.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As String = 0

    ''' <summary>
    ''' psLang replaces the default "tc". piGuard is passed straight to clsDM.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
        clsDM = New clsDM(msLang, piGuard)
    End Sub

    ''' <summary>
    ''' Each modify call reads this at call time. While it is True, piRowIndex must point at a row
    ''' of the pdv passed in; otherwise the id lookup throws and the call returns False.
    ''' </summary>
    Public Property EditMode() As Boolean
        Get
            Return bEditMode
        End Get
        Set(ByVal Value As Boolean)
            bEditMode = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the meridian query into a new dbAcupGrp and lays out the id, the three names and the
    ''' order column, then binds the view. pbType chooses between two layouts that differ only in
    ''' the English name column. With True, that column gets width 100 and True in every language,
    ''' beside the current language's Chinese column. With False it gets width 0 and False unless
    ''' msLang is "en".
    ''' </summary>
    Public Sub fetchAcupGrp(ByVal pgrd As System.Windows.Forms.DataGridView, _
                            Optional ByVal pbType As Boolean = False)
        Try
            dbAcupGrp = New DLL_Connection.clsDB(clsSQL.fetchAcupointGroup(False))
            ' The grid is unbound before its columns are defined. The new view is attached last,
            ' after its sort is set.
            pgrd.DataSource = Nothing
            clsOther.addColumn(pgrd, "", "acupGrp_id", 0, DataGridViewContentAlignment.NotSet, _
                               False, True)
            If pbType = False Then
                Select Case msLang
                    Case "tc"
                        clsOther.addColumn(pgrd, "經絡", "acupGrp_name_tc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "经络", "acupGrp_name_sc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "經絡(英)", "acupGrp_name_en", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                    Case "sc"
                        clsOther.addColumn(pgrd, "經絡", "acupGrp_name_tc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "经络", "acupGrp_name_sc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "經絡(英)", "acupGrp_name_en", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                    Case "en"
                        clsOther.addColumn(pgrd, "Chi. Name", "acupGrp_name_tc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "Chi. Name", "acupGrp_name_sc", 100, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "Eng. Name", "acupGrp_name_en", 0, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                End Select
            Else
                Select Case msLang
                    Case "tc"
                        clsOther.addColumn(pgrd, "經絡", "acupGrp_name_tc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "经络", "acupGrp_name_sc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "經絡(英)", "acupGrp_name_en", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                    Case "sc"
                        clsOther.addColumn(pgrd, "經絡", "acupGrp_name_tc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "经络", "acupGrp_name_sc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "經絡(英)", "acupGrp_name_en", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                    Case "en"
                        clsOther.addColumn(pgrd, "Chi. Name", "acupGrp_name_tc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "Chi. Name", "acupGrp_name_sc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "Eng. Name", "acupGrp_name_en", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                End Select
            End If
            clsOther.addColumn(pgrd, "", "acupGrp_order", 0, DataGridViewContentAlignment.NotSet, _
                               False, True)
            ' Sorting by order makes the grid list rows in their stored sequence. The row indexes
            ' later passed to modifyAcupGrp, and the renumbering in delAcupGrp, refer to this
            ' order.
            dbAcupGrp.DataView.Sort = "acupGrp_order"
            pgrd.DataSource = dbAcupGrp.DataView
        Catch ex As Exception
            ' On a failure the grid may be left unbound, or bound to an earlier view.
            Call EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Works like fetchAcupGrp but on acupoints. It adds the meridian id, pinyin, stroke and order
    ''' columns with width 0 beside the name columns, and applies the same pbType rule to the
    ''' English column. filterAcupMain later narrows the view bound here.
    ''' </summary>
    Public Sub fetchAcupMain(ByVal pgrd As System.Windows.Forms.DataGridView, _
                             Optional ByVal pbType As Boolean = False)
        Try
            dbAcupMain = New DLL_Connection.clsDB(clsSQL.fetchAcupointMain(False))
            pgrd.DataSource = Nothing
            clsOther.addColumn(pgrd, "", "acupMain_id", 0, DataGridViewContentAlignment.NotSet, _
                               False, True)
            clsOther.addColumn(pgrd, "", "acupGrp_id", 0, DataGridViewContentAlignment.NotSet, _
                               False, True)
            If pbType = False Then
                Select Case msLang
                    Case "tc"
                        clsOther.addColumn(pgrd, "穴位(中)", "acupMain_name_tc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "穴位(中)", "acupMain_name_sc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "穴位(英)", "acupMain_name_en", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                    Case "sc"
                        clsOther.addColumn(pgrd, "穴位(中)", "acupMain_name_tc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "穴位(中)", "acupMain_name_sc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "穴位(英)", "acupMain_name_en", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                    Case "en"
                        clsOther.addColumn(pgrd, "Chi. Name", "acupMain_name_tc", 100, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "Chi. Name", "acupMain_name_sc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "Eng. Name", "acupMain_name_en", 0, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                End Select
            Else
                Select Case msLang
                    Case "tc"
                        clsOther.addColumn(pgrd, "穴位(中)", "acupMain_name_tc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "穴位(中)", "acupMain_name_sc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "穴位(英)", "acupMain_name_en", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                    Case "sc"
                        clsOther.addColumn(pgrd, "穴位(中)", "acupMain_name_tc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "穴位(中)", "acupMain_name_sc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "穴位(英)", "acupMain_name_en", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                    Case "en"
                        clsOther.addColumn(pgrd, "Chi. Name", "acupMain_name_tc", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                        clsOther.addColumn(pgrd, "Chi. Name", "acupMain_name_sc", 0, _
                                           DataGridViewContentAlignment.NotSet, False, True)
                        clsOther.addColumn(pgrd, "Eng. Name", "acupMain_name_en", 100, _
                                           DataGridViewContentAlignment.NotSet, True, True)
                End Select
            End If
            clsOther.addColumn(pgrd, "", "acupMain_pinyin", 0, _
                               DataGridViewContentAlignment.NotSet, False, True)
            clsOther.addColumn(pgrd, "", "acupMain_stk_no", 0, _
                               DataGridViewContentAlignment.NotSet, False, True)
            clsOther.addColumn(pgrd, "", "acupMain_order", 0, _
                               DataGridViewContentAlignment.NotSet, False, True)
            ' Points are listed by their order value. delAcupItem assigns that value again after
            ' each delete.
            dbAcupMain.DataView.Sort = "acupMain_order"
            pgrd.DataSource = dbAcupMain.DataView
        Catch ex As Exception
            Call EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Calls updateDataSet on the objects from the last two fetches, acupoints first. The grids
    ''' stay bound to the views they already have.
    ''' </summary>
    Public Sub reloadAcupoint()
        dbAcupMain.updateDataSet()
        dbAcupGrp.updateDataSet()
    End Sub

    ''' <summary>
    ''' The acupoint grid is bound to this view, so it then shows only this meridian's points. The
    ''' filter stays in place and also limits delAcupItem's renumbering and the row indexes used for
    ''' acupoint deletes. An id that matches no meridian empties the view.
    ''' </summary>
    Public Sub filterAcupMain(ByVal psAcupGrpID As String)
        Try
            dbAcupMain.DataView.RowFilter = "acupGrp_id = '" & psAcupGrpID & "'"
        Catch ex As Exception
            Call EL.errLog(ex)
        End Try
    End Sub

    '''' <summary>
    '''' Modify Acupoint Meridian
    '''' </summary>
    '''' <param name="piRowIndex">Datagrid Selected Row Index</param>
    '''' <param name="psItem_tc">Input of textbox</param>
    '''' <param name="pdv">Acupoint DataView</param>
    '''' <param name="psMode">ADD/DEL/EDIT</param>
    '''' <param name="psEngItem">Input of textbox ENG version</param>
    '''' <returns>Boolean</returns>
    Public Function modifyAcupGrp(ByVal piRowIndex As Integer, _
                                  ByVal psItem_tc As String, _
                                  ByVal psItem_sc As String, _
                                  ByVal pdv As DataView, _
                                  ByVal psMode As String, _
                                  Optional ByVal psEngItem As String = "") As Boolean

        ' Delete runs before any input check, so it needs no text. It acts on dbAcupGrp.DataView
        ' rather than pdv, removes the meridian's acupoints too, and returns True even if
        ' delAcupGrp logged an error.
        If psMode = "DEL" Then
            Call delAcupGrp(piRowIndex, dbAcupGrp.DataView)
            Return True
        End If

        ' Extra clause appended to each duplicate query below. It stays empty outside edit mode.
        Dim sPara As String = ""

        Try

            ' The traditional Chinese and English names are required; the simplified name is not
            ' checked, so it may be blank. Because psEngItem defaults to "", a call that omits it
            ' always gets the prompt message.
            If psItem_tc.Trim <> "" AndAlso psEngItem.Trim <> "" Then

                If bEditMode = True Then
                    ' For example, editing ZZ002 without changing its name adds " AND acupGrp_id
                    ' <> 'ZZ002'", so the row cannot clash with itself.
                    sPara = " AND acupGrp_id <> '" & pdv.Item(piRowIndex)("acupGrp_id") & "'"
                End If

                If psMode = "DEL" Then
                    Call delAcupGrp(piRowIndex, dbAcupGrp.DataView)
                    Return True
                End If

                ' A clash in any one of the three languages rejects the input. Single quotes are
                ' doubled so a name with an apostrophe stays a valid filter literal. Select looks
                ' only at current rows, so names of rows already marked deleted are free again.
                If dbAcupGrp.DataTable.Select("acupGrp_name_tc = '" & psItem_tc.Replace("'", "''") & "'" & sPara).Length = 0 _
                        AndAlso dbAcupGrp.DataTable.Select("acupGrp_name_sc = '" & psItem_sc.Replace("'", "''") & "'" & sPara).Length = 0 _
                        AndAlso dbAcupGrp.DataTable.Select("acupGrp_name_en = '" & psEngItem.Replace("'", "''") & "'" & sPara).Length = 0 Then

                    ' Only ADD and EDIT change data. Any other mode falls through and returns True
                    ' with nothing changed. EDIT returns True even if editAcupItem logged an
                    ' error.
                    Select Case psMode
                        Case "ADD"
                            Return addAcupGrp(psItem_tc, dbAcupGrp.DataTable, psEngItem, psItem_sc)
                        Case "EDIT"
                            Call editAcupItem(piRowIndex, psItem_tc, pdv, "acupGrp", psEngItem, psItem_sc)
                    End Select
                    Return True
                Else

                    Select Case msLang
                        Case "sc"
                            MsgBox("经络重复", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Duplicated meridian", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("經絡重複", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

            Else

                Select Case msLang
                    Case "sc"
                        MsgBox("请输入经络", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input meridian", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入經絡", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

        Catch ex As Exception
            Call EL.errLog(ex)
            Return False
        End Try
    End Function

    '''' <summary>
    '''' Modify Acupoint
    '''' </summary>
    '''' <param name="piRowIndex">Datagrid Selected Row Index</param>
    '''' <param name="psAcupGrpID">Acupoint Meridian</param>
    '''' <param name="psItem_tc">Input of textbox</param>
    '''' <param name="pdv">Acupoint DataView</param>
    '''' <param name="psMode">ADD/DEL/EDIT</param>
    '''' <param name="psEngItem">Input of textbox ENG version</param>
    '''' <returns>Boolean</returns>
    Public Function modifyAcupMain(ByVal piRowIndex As Integer, _
                                   ByVal psAcupGrpID As String, _
                                   ByVal psItem_tc As String, _
                                   ByVal psItem_sc As String, _
                                   ByVal pdv As DataView, _
                                   ByVal psMode As String, _
                                   Optional ByVal psEngItem As String = "") As Boolean

        ' Same early delete as for meridians, but on dbAcupMain.DataView. When filterAcupMain has
        ' narrowed that view, piRowIndex counts only the selected meridian's points.
        If psMode = "DEL" Then
            Call delAcupItem(piRowIndex, dbAcupMain.DataView)
            Return True
        End If

        ' Extra clause for the duplicate queries below; it is filled only in edit mode.
        Dim sPara As String = ""

        Try

            ' As with meridians, the traditional Chinese and English names must be non-blank, and
            ' the simplified name may be empty.
            If psItem_tc.Trim <> "" AndAlso psEngItem.Trim <> "" Then

                If bEditMode = True Then
                    sPara = " AND acupMain_id <> '" & pdv.Item(piRowIndex)("acupMain_id") & "'"
                End If

                If psMode = "DEL" Then
                    Call delAcupItem(piRowIndex, dbAcupMain.DataView)
                    Return True
                End If

                ' The three duplicate checks are limited to one meridian, so two meridians may
                ' each hold a point with the same name.
                If dbAcupMain.DataTable.Select("acupMain_name_tc = '" & psItem_tc.Replace("'", "''") & "' AND acupGrp_id = '" & psAcupGrpID & "'" & sPara).Length = 0 _
                        AndAlso dbAcupMain.DataTable.Select("acupMain_name_sc = '" & psItem_sc.Replace("'", "''") & "' AND acupGrp_id = '" & psAcupGrpID & "'" & sPara).Length = 0 _
                        AndAlso dbAcupMain.DataTable.Select("acupMain_name_en = '" & psEngItem.Replace("'", "''") & "' AND acupGrp_id = '" & psAcupGrpID & "'" & sPara).Length = 0 Then

                    Select Case psMode
                        Case "ADD"
                            Return addAcupMain(psAcupGrpID, psItem_tc, dbAcupMain.DataTable, psEngItem, psItem_sc)
                        Case "EDIT"
                            ' Passing "acupMain" makes editAcupItem also recompute the pinyin and
                            ' stroke count from the new traditional name.
                            Call editAcupItem(piRowIndex, psItem_tc, pdv, "acupMain", psEngItem, psItem_sc)
                    End Select
                    Return True
                Else
                    Select Case msLang
                        Case "sc"
                            MsgBox("穴位重复", MsgBoxStyle.Exclamation, "提示")
                        Case "en"
                            MsgBox("Duplicated acupoint", MsgBoxStyle.Exclamation, "Information")
                        Case Else
                            MsgBox("穴位重複", MsgBoxStyle.Exclamation, "提示")
                    End Select
                    Return False
                End If

            Else
                Select Case msLang
                    Case "sc"
                        MsgBox("请输入穴位", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input acupoint", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入穴位", MsgBoxStyle.Exclamation, "提示")
                End Select
                Return False
            End If

        Catch ex As Exception
            Call EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Pushes every pending meridian and acupoint change to the database. A failed statement shows
    ''' a message and returns False at once, before the commit is reached. pbType is passed on to
    ''' validateAcupMainID.
    ''' </summary>
    Public Function saveAcup(ByVal psStaff As String, _
                             Optional ByVal pbType As Boolean = False) As Boolean
        Try
            ' The transaction is opened on dbAcupGrp, and every statement below, including the
            ' acupoint ones, runs through that object. One commit therefore covers both tables.
            dbAcupGrp.beginTransaction(True, psStaff)
            ' This must run before GetChanges. It rewrites acupGrp_id on new meridian rows and
            ' their acupoints, so the change copies taken next carry the final ids.
            validateAcupGrpID()

            ' GetChanges gives Nothing when nothing is pending; the empty DataTable then makes the
            ' loop run zero times. Declaring it as Object means Rows and RowState are resolved at
            ' run time.
            Dim dtAcupGrpChanges As Object = IIf(dbAcupGrp.DataTable.GetChanges Is Nothing, _
                                                 New DataTable, _
                                                 dbAcupGrp.DataTable.GetChanges)

            For intRow As Integer = 0 To dtAcupGrpChanges.Rows.Count - 1
                Select Case dtAcupGrpChanges.Rows(intRow).RowState
                    Case DataRowState.Added
                        If Not dbAcupGrp.bExNonQuery(clsSQL.insertAcupointGroup(dtAcupGrpChanges.Rows(intRow), psStaff), _
                                                     True) Then
                            Select Case msLang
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
                        If Not dbAcupGrp.bExNonQuery(clsSQL.updateAcupointGroup(dtAcupGrpChanges.Rows(intRow), psStaff), _
                                                     True) Then
                            Select Case msLang
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        End If
                    ' A row marked deleted cannot be read in its current version. RejectChanges on
                    ' the copy from GetChanges brings its values back so acupGrp_id can be read.
                    ' The meridian's stored acupoints are deleted before the meridian itself.
                    Case DataRowState.Deleted
                        dtAcupGrpChanges.Rows(intRow).RejectChanges()
                        If Not dbAcupGrp.bExNonQuery(clsSQL.deleteAcupointGroupMain(dtAcupGrpChanges.Rows(intRow).Item("acupGrp_id").ToString), _
                                                     True) Then
                            Select Case msLang
                                Case "sc"
                                    MsgBox("储存失败", MsgBoxStyle.Critical, "錯誤")
                                Case "en"
                                    MsgBox("Save failed", MsgBoxStyle.Critical, "Error")
                                Case Else
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                            End Select
                            Return False
                        ElseIf Not dbAcupGrp.bExNonQuery(clsSQL.deleteAcupointGroup(dtAcupGrpChanges.Rows(intRow).Item("acupGrp_id").ToString), _
                                                         True) Then
                            Select Case msLang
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

            ' The change copy for meridians is no longer needed once every one of its rows has
            ' been sent.
            dtAcupGrpChanges = Nothing

            ' Runs only after the meridian ids are final, so acupoint ids are worked out under the
            ' ids the meridian inserts used. pbType picks the SQL dialect of the max-suffix query.
            validateAcupMainID(pbType)

            ' Same Nothing-to-empty-table step as for meridians; the copy is taken after the
            ' acupoint renumbering.
            Dim dtAcupMainChanges As Object = IIf(dbAcupMain.DataTable.GetChanges Is Nothing, _
                                                  New DataTable, _
                                                  dbAcupMain.DataTable.GetChanges)

            ' Points removed through delAcupGrp show up here as Deleted as well, so their own
            ' delete statement runs after the meridian-level delete.
            For intRow As Integer = 0 To dtAcupMainChanges.Rows.Count - 1
                Select Case dtAcupMainChanges.Rows(intRow).RowState
                    Case DataRowState.Added
                        If Not dbAcupGrp.bExNonQuery(clsSQL.insertAcupointMain(dtAcupMainChanges.Rows(intRow), psStaff), _
                                                     True) Then
                            Select Case msLang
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
                        If Not dbAcupGrp.bExNonQuery(clsSQL.updateAcupointMain(dtAcupMainChanges.Rows(intRow), psStaff), _
                                                     True) Then
                            Select Case msLang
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
                        ' Restores the deleted copy's values so acupMain_id can be read, as in the
                        ' meridian loop.
                        dtAcupMainChanges.Rows(intRow).RejectChanges()
                        If Not dbAcupGrp.bExNonQuery(clsSQL.deleteAcupointMain(dtAcupMainChanges.Rows(intRow).Item("acupMain_id").ToString), _
                                                     True) Then
                            Select Case msLang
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

            dtAcupMainChanges = Nothing

            ' True is returned only when the commit succeeds. This method does not call
            ' AcceptChanges on the in-memory tables.
            If dbAcupGrp.bCommitTransaction(True) Then
                Return True
            Else
                Select Case msLang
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
            Call EL.errLog(ex)
            Return False
        End Try
    End Function

    '''' <summary>
    '''' Check is there any changes in the dataset of the class.
    '''' </summary>
    '''' <returns>True/False</returns>
    Public Function bHasChange() As Boolean
        ' Or evaluates both sides, so both data sets are always checked. The result is True when
        ' either one holds a pending change, and False after a logged exception.
        Try
            Return dbAcupGrp.DataSet.HasChanges Or dbAcupMain.DataSet.HasChanges
        Catch ex As Exception
            Call EL.errLog(ex)
            Return False
        End Try
    End Function

#Region "Private Sub"
    ''' <summary>
    ''' Builds a new meridian row only in memory; saveAcup later inserts it as an Added row. An
    ''' empty id from sNewAcupGrpID means generation failed and was logged, so a message is shown
    ''' and False is returned.
    ''' </summary>
    Private Function addAcupGrp(ByVal psItem_tc As String, _
                                ByVal pdt As DataTable, _
                                ByVal psEngItem As String, _
                                ByVal psItem_sc As String) As Boolean
        Dim sItemID As String = ""
        Dim drAcupGrp As DataRow = Nothing

        Try
            ' The id is computed on dbAcupGrp.DataTable while the row goes into pdt. modifyAcupGrp
            ' passes that same table as pdt.
            sItemID = sNewAcupGrpID(dbAcupGrp.DataTable)
            If sItemID <> "" Then
                drAcupGrp = pdt.NewRow
                drAcupGrp("acupGrp_id") = sItemID
                drAcupGrp("acupGrp_name_tc") = psItem_tc.Trim
                drAcupGrp("acupGrp_name_sc") = psItem_sc.Trim
                drAcupGrp("acupGrp_name_en") = psEngItem.Trim
                ' Gives the new meridian an order value from clsDM.iMaxItemOrder over every
                ' meridian's order column.
                drAcupGrp("acupGrp_order") = clsDM.iMaxItemOrder(dbAcupGrp.DataTable, "acupGrp_order")
                pdt.Rows.Add(drAcupGrp)
                Return True
            Else
                Select Case msLang
                    Case "sc"
                        MsgBox("无法加入", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Invalid Input", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("無法加入", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If
        Catch ex As Exception
            Call EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks a meridian and all its acupoints as deleted in memory, then numbers the remaining
    ''' meridians 0, 1, 2 and so on in the view's order.
    ''' </summary>
    Private Sub delAcupGrp(ByVal piRowIndex As Integer, _
                           ByVal pdv As DataView)
        Try
            ' Filtering the table's DefaultView changes a view that sNewAcupMainID and the
            ' validate methods also use, so the filter is cleared right after the deletes.
            Dim dvAcupMain As DataView = dbAcupMain.DataTable.DefaultView
            dvAcupMain.RowFilter = "acupGrp_id = '" & pdv.Item(piRowIndex)("acupGrp_id").ToString & "'"
            ' Deleted rows leave a view of current rows, so going backwards keeps the remaining
            ' indexes valid. With three points at 0, 1 and 2, deleting in the order 2, 1, 0
            ' reaches each of them; going forwards would skip one.
            For intRow As Integer = dvAcupMain.Count - 1 To 0 Step -1
                dvAcupMain.Delete(intRow)
            Next
            dvAcupMain.RowFilter = ""
            dvAcupMain = Nothing
            pdv.Delete(piRowIndex)
            ' For example, orders 0, 1, 2 and 3 with index 1 deleted become 0, 1 and 2. Values are
            ' assigned in the view's current order, so a view sorted by order keeps its rows in
            ' place while the loop runs.
            For intRow As Integer = 0 To pdv.Count - 1
                pdv.Item(intRow)("acupGrp_order") = intRow
                pdv.Item(intRow).EndEdit()
            Next
        Catch ex As Exception
            Call EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a new acupoint row only in memory. The id comes from sNewAcupMainID within the
    ''' meridian; pinyin and stroke count come from the trimmed traditional name.
    ''' </summary>
    Private Function addAcupMain(ByVal psAcupGrpID As String, _
                                 ByVal psItem_tc As String, _
                                 ByVal pdt As DataTable, _
                                 ByVal psEngItem As String, _
                                 ByVal psItem_sc As String) As Boolean
        Dim sItemID As String = ""
        Dim drAcupMain As DataRow = Nothing

        Try
            sItemID = sNewAcupMainID(dbAcupMain.DataTable, psAcupGrpID)
            If sItemID <> "" Then
                drAcupMain = pdt.NewRow
                drAcupMain("acupMain_id") = sItemID
                drAcupMain("acupGrp_id") = psAcupGrpID
                drAcupMain("acupMain_name_tc") = psItem_tc.Trim
                drAcupMain("acupMain_name_sc") = psItem_sc.Trim
                drAcupMain("acupMain_name_en") = psEngItem.Trim
                drAcupMain("acupMain_pinyin") = clsDM.sItemPinyin(psItem_tc.Trim)
                drAcupMain("acupMain_stk_no") = clsDM.iItemStroke(psItem_tc.Trim)
                ' The order value is taken from clsDM.iMaxItemOrder, limited to rows of the same
                ' meridian, so each meridian keeps its own sequence.
                drAcupMain("acupMain_order") = clsDM.iMaxItemOrder(dbAcupMain.DataTable, "acupMain_order", "acupGrp_id", psAcupGrpID)
                pdt.Rows.Add(drAcupMain)
                Return True
            Else
                Select Case msLang
                    Case "sc"
                        MsgBox("无法加入", MsgBoxStyle.Critical, "错误")
                    Case "en"
                        MsgBox("Invalid Input", MsgBoxStyle.Critical, "Error")
                    Case Else
                        MsgBox("無法加入", MsgBoxStyle.Critical, "錯誤")
                End Select
                Return False
            End If
        Catch ex As Exception
            Call EL.errLog(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' psTableAbbr is "acupGrp" or "acupMain" and forms the column names. Pinyin and stroke count
    ''' exist only for acupoints and always follow the traditional name.
    ''' </summary>
    Private Sub editAcupItem(ByVal piRowIndex As Integer, _
                             ByVal psItem As String, _
                             ByVal pdv As DataView, _
                             ByVal psTableAbbr As String, _
                             ByVal psEngItem As String, _
                             ByVal psItem_sc As String)
        Try
            pdv.Item(piRowIndex)(psTableAbbr & "_name_tc") = psItem.Trim
            pdv.Item(piRowIndex)(psTableAbbr & "_name_sc") = psItem_sc.Trim
            pdv.Item(piRowIndex)(psTableAbbr & "_name_en") = psEngItem.Trim
            If psTableAbbr = "acupMain" Then
                pdv.Item(piRowIndex)(psTableAbbr & "_pinyin") = clsDM.sItemPinyin(psItem.Trim)
                pdv.Item(piRowIndex)(psTableAbbr & "_stk_no") = clsDM.iItemStroke(psItem.Trim)
            End If
            ' EndEdit commits the DataRowView edit. An edited stored row then becomes Modified, a
            ' new row stays Added, and saveAcup picks up either one.
            pdv.Item(piRowIndex).EndEdit()
        Catch ex As Exception
            Call EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' pdv is dbAcupMain.DataView, which filterAcupMain may have narrowed to one meridian. Only the
    ''' rows in view are renumbered from 0. For example, orders 0 to 3 with index 0 deleted become
    ''' 0, 1 and 2.
    ''' </summary>
    Private Sub delAcupItem(ByVal piRowIndex As Integer, _
                            ByVal pdv As DataView)
        Try
            pdv.Delete(piRowIndex)
            For intRow As Integer = 0 To pdv.Count - 1
                pdv.Item(intRow)("acupMain_order") = intRow
                pdv.Item(intRow).EndEdit()
            Next
        Catch ex As Exception
            Call EL.errLog(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Meridian ids are "ZZ" followed by at least three digits. The result is one above the highest
    ''' ZZ id, whether stored or added in this session.
    ''' </summary>
    Private Function sNewAcupGrpID(ByVal pdt As DataTable) As String
        Dim sID As String = ""
        Try
            If pdt.Rows.Count = 0 Then Return "ZZ001"

            With pdt.DefaultView
                ' OriginalRows lists rows as loaded, including ones since deleted or modified, and
                ' leaves out new rows. The highest stored id is therefore not handed out again,
                ' even if its row was deleted.
                .RowStateFilter = DataViewRowState.OriginalRows
                .RowFilter = "acupGrp_id LIKE 'ZZ%'"
                .Sort = "acupGrp_id DESC"

                If .Count > 0 Then
                    sID = CInt(.Item(0)("acupGrp_id").ToString.Replace("ZZ", "")) + 1
                Else
                    sID = 1
                End If

                ' Switching to CurrentRows keeps the filter and sort but brings in rows added this
                ' session. For example, with ZZ005 stored and ZZ006 added, the first pass gives 6
                ' and this check raises it to 7, so the result is ZZ007.
                .RowStateFilter = DataViewRowState.CurrentRows
                If .Count > 0 Then
                    If CInt(sID) <= CInt(.Item(0)("acupGrp_id").ToString.Replace("ZZ", "")) Then
                        sID = CInt(.Item(0)("acupGrp_id").ToString.Replace("ZZ", "")) + 1
                    End If
                End If

                If sID <> "" Then
                    ' PadLeft gives 7 as "ZZ007"; from 1000 up the id simply grows longer.
                    Return "ZZ" & sID.PadLeft(3, "0")
                Else
                    Return "ZZ001"
                End If
            End With
        Catch ex As Exception
            Call EL.errLog(ex)
            ' An empty result tells addAcupGrp that no id could be made.
            Return ""
        Finally
            pdt.DefaultView.RowFilter = ""
        End Try
    End Function

    ''' <summary>
    ''' Acupoint ids are the meridian id, a hyphen and a number. The number is the first free one
    ''' checked in the loop below.
    ''' </summary>
    Private Function sNewAcupMainID(ByVal pdt As DataTable, ByVal psAcupGrpID As String) As String
        Dim sID As String = ""

        Try
            With pdt.DefaultView
                ' The filter only serves to count the meridian's points; pdt.Select below ignores
                ' it. Select sees current rows only, so the suffix of a point marked deleted
                ' counts as free.
                .RowFilter = "acupGrp_id = '" & psAcupGrpID & "'"
                For intID As Integer = 1 To If(.Count = 0, 0, .Count + 1)
                    ' & binds looser than +, so intID + 1 is worked out first. Candidates start at
                    ' suffix 2 and the first one not in use is kept; one more candidate than there
                    ' are points means one is always free. Example: meridian ZZ003 holding ZZ003-1
                    ' and ZZ003-2 tries ZZ003-2, then takes ZZ003-3.
                    sID = psAcupGrpID & "-" & intID + 1
                    If pdt.Select("acupGrp_id = '" & psAcupGrpID & "' AND acupMain_id = '" & sID & "'").Length = 0 Then
                        Exit For
                    End If
                Next
                ' With no points in the meridian the loop does not run and sID stays empty, so for
                ' example ZZ004 gets ZZ004-1.
                Return IIf(sID = "", psAcupGrpID & "-1", sID)
            End With
        Catch ex As Exception
            Call EL.errLog(ex)
            Return ""
        Finally
            pdt.DefaultView.RowFilter = ""
        End Try
    End Function

    ''' <summary>
    ''' Validate correct order for newly added Acup Meridian, i.e. All the new added Acupoint Meridian will be
    ''' listed after the existing Acupoint Meridian, need to force update is because when "FETCHED" has different user log in
    ''' and all new added one will base on such time, update as last steps will take as foundation.
    ''' </summary>
    Private Sub validateAcupGrpID()
        ' Working variables for the stored max id, the lowest new id and the renamed id; db is a
        ' separate clsDB used only for the max-id query.
        Dim arrAcupMainRows() As System.Data.DataRow = Nothing
        Dim db As New DLL_Connection.clsDB
        Dim sGrpLastID As String = ""
        Dim sNewAddLast As String = ""
        Dim sNewFirst As String = ""

        Try
            ' Only meridians added since loading are renumbered. If there are none, nothing else
            ' runs.
            dbAcupGrp.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbAcupGrp.DataTable.DefaultView.Count = 0 Then Exit Sub

            ' The highest stored meridian id is read through db. If the reply contains no "ZZ",
            ' nothing is renamed.
            sGrpLastID = db.sExReader(clsSQL.fetchMaxID("acupoint_group", "acupGrp_id", ""), "ID")
            If sGrpLastID.LastIndexOf("ZZ") = -1 Then Exit Sub

            With dbAcupGrp.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "acupGrp_id"
                If .Count = 0 Then Exit Sub
                ' The lowest new id is found by text order. Three-digit padding makes that match
                ' numeric order up to ZZ999.
                sNewFirst = .Item(0)("acupGrp_id").ToString
            End With

            Dim iInt As Integer = 0
            If Int32.TryParse(iCalculateAcupGrpID(sGrpLastID), iInt) And Int32.TryParse(iCalculateAcupGrpID(sNewFirst), iInt) Then
                ' New ids are shifted only when the store has caught up with them. For example,
                ' with a stored max of ZZ007 and new rows ZZ006 and ZZ007, the offset is 7 - 6 + 1
                ' = 2, giving ZZ008 and ZZ009.
                If iCalculateAcupGrpID(sGrpLastID) >= iCalculateAcupGrpID(sNewFirst) Then
                    With dbAcupGrp.DataTable.DefaultView
                        .RowStateFilter = DataViewRowState.Added
                        ' The shift is the same for every row, so under a descending sort a
                        ' renamed row stays at or ahead of index i. The rows still to visit keep
                        ' their positions.
                        .Sort = "acupGrp_id DESC"

                        For i As Integer = 0 To .Count - 1
                            ' Child points are found by the old meridian id, so they must be
                            ' collected before the meridian row itself is renamed.
                            arrAcupMainRows = dbAcupMain.DataTable.Select("acupGrp_id = '" & .Item(i)("acupGrp_id").ToString & "'")

                            For j As Integer = 0 To arrAcupMainRows.Length - 1
                                sNewAddLast = .Item(i)("acupGrp_id")
                                sNewAddLast = "ZZ" & (iCalculateAcupGrpID(sNewAddLast) + (iCalculateAcupGrpID(sGrpLastID) - iCalculateAcupGrpID(sNewFirst)) + 1).ToString.PadLeft(3, "0")
                                arrAcupMainRows(j)("acupGrp_id") = sNewAddLast
                                ' The part from the last "-" is kept, so ZZ006-3 becomes ZZ008-3.
                                arrAcupMainRows(j)("acupMain_id") = sNewAddLast & arrAcupMainRows(j)("acupMain_id").ToString.Substring(arrAcupMainRows(j)("acupMain_id").ToString.LastIndexOf("-"))
                            Next

                            sNewAddLast = .Item(i)("acupGrp_id")
                            sNewAddLast = "ZZ" & (iCalculateAcupGrpID(sNewAddLast) + (iCalculateAcupGrpID(sGrpLastID) - iCalculateAcupGrpID(sNewFirst)) + 1).ToString.PadLeft(3, "0")
                            .Item(i)("acupGrp_id") = sNewAddLast
                        Next
                    End With
                End If
            End If
        Catch ex As Exception
            Call EL.errLog(ex)
        Finally
            ' The default view's filters and sort are reset even after an early exit or an error,
            ' because other code reads the same view.
            dbAcupGrp.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbAcupGrp.DataTable.DefaultView.RowFilter = ""
            dbAcupGrp.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Validate correct order for newly added Acup Points (included MeridianID), i.e. All the new added Acupoint Points will be
    ''' listed after the existing Acupoint Points, need to force update is because when "FETCHED" has different user log in
    ''' and all new added one will base on such time, update as last steps will take as foundation.
    ''' </summary>
    Private Sub validateAcupMainID(ByVal pbType As Boolean)
        ' Working variables for the distinct meridian ids, the stored max suffix, the lowest new
        ' suffix and the renamed id; db is used only for the max query.
        Dim dtAcupGrp As DataTable = Nothing
        Dim db As New DLL_Connection.clsDB
        Dim sMainLastID As String = ""
        Dim sNewAddLast As String = ""
        Dim sNewFirst As String = ""

        Try
            ' Only acupoints added since loading are renumbered.
            dbAcupMain.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbAcupMain.DataTable.DefaultView.Count = 0 Then Exit Sub

            ' ToTable(True, ...) takes distinct meridian ids from the view's Added rows only, so
            ' each meridian with new points is handled once.
            dtAcupGrp = dbAcupMain.DataTable.DefaultView.ToTable(True, New String() {"acupGrp_id"})

            For i As Integer = 0 To dtAcupGrp.Rows.Count - 1
                ' For each meridian, asks for the highest numeric suffix after the hyphen among
                ' stored points. pbType picks between two SQL dialects' string and conversion
                ' functions.
                sMainLastID = db.sExReader(clsSQL.fetchMaxID("acupoint_main", _
                                                             IIf(pbType = False, "CINT(RIGHT(acupMain_id,LEN(acupMain_id)-INSTR(acupMain_id,'-')))", "CONVERT(RIGHT(acupMain_id,LENGTH(acupMain_id)-INSTR(acupMain_id,'-')),SIGNED)"), _
                                                             "acupGrp_id = '" & dtAcupGrp.Rows(i)("acupGrp_id").ToString & "'"), _
                                           "ID")

                With dbAcupMain.DataTable.DefaultView
                    .RowStateFilter = DataViewRowState.Added
                    .RowFilter = "acupGrp_id = '" & dtAcupGrp.Rows(i)("acupGrp_id").ToString & "'"
                    .Sort = "acupMain_id"
                    If .Count = 0 Then Exit Sub
                    ' The lowest new suffix by number: "ZZ009-10" sorts before "ZZ009-9" as text.
                    sNewFirst = .Cast(Of DataRowView).Min(Function(drv) iCalculateAcupMainID(drv("acupMain_id").ToString)).ToString
                End With

                Dim iInt As Integer = 0
                ' sNewFirst holds a bare number such as "4", and sMainLastID holds one as well.
                ' With no "-" in them, iCalculateAcupMainID reads the whole string. If the stored
                ' value is not an integer, this meridian's new points keep their ids.
                If Int32.TryParse(sMainLastID, iInt) And Int32.TryParse(iCalculateAcupMainID(sNewFirst), iInt) Then
                    ' For example, with a stored max suffix of 5 and new points ZZ003-4 and
                    ' ZZ003-5, the offset is 5 - 4 + 1 = 2, giving ZZ003-6 and ZZ003-7. When the
                    ' stored max is below the lowest new suffix, nothing changes.
                    If CInt(sMainLastID) >= iCalculateAcupMainID(sNewFirst) Then
                        With dbAcupMain.DataTable.DefaultView
                            .RowStateFilter = DataViewRowState.Added
                            .RowFilter = "acupGrp_id = '" & dtAcupGrp.Rows(i)("acupGrp_id").ToString & "'"

                            ' The rows are listed before any rename, since a renamed row moves
                            ' within the view sorted by acupMain_id.
                            For Each drMain As DataRow In .Cast(Of DataRowView).Select(Function(drv) drv.Row).ToList()
                                sNewAddLast = drMain("acupMain_id").ToString
                                ' The prefix up to the last "-" is kept, so the meridian part
                                ' stays the same. Since & binds looser than +, the new suffix is
                                ' summed before it is joined.
                                sNewAddLast = sNewAddLast.Substring(0, sNewAddLast.LastIndexOf("-")) & "-" & _
                                    iCalculateAcupMainID(sNewAddLast) + (iCalculateAcupMainID(sMainLastID) - iCalculateAcupMainID(sNewFirst)) + 1
                                drMain("acupMain_id") = sNewAddLast
                            Next
                        End With
                    End If
                End If
            Next
        Catch ex As Exception
            Call EL.errLog(ex)
        Finally
            ' The default view is restored even after an exit or an error, because other code
            ' reads the same view.
            dbAcupMain.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbAcupMain.DataTable.DefaultView.RowFilter = ""
            dbAcupMain.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Calculate ID for Meridian ID
    ''' </summary>
    Private Function iCalculateAcupGrpID(ByVal psID As String) As Integer
        Try
            ' Reads the number after the last "Z", so "ZZ012" gives 12. Text that is not a number
            ' is logged and gives 1.
            Return CInt(psID.Substring(psID.LastIndexOf("Z") + 1))
        Catch ex As Exception
            Call EL.errLog(ex)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Calculate ID for Acupoint ID
    ''' </summary>
    Private Function iCalculateAcupMainID(ByVal psID As String) As Integer
        Try
            ' Reads the number after the last "-", so "ZZ003-12" gives 12. A string with no hyphen
            ' is read whole, so "7" gives 7. Text that is not a number is logged and gives 1.
            Return CInt(psID.Substring(psID.LastIndexOf("-") + 1))
        Catch ex As Exception
            Call EL.errLog(ex)
            Return 1
        End Try
    End Function
#End Region

End Class
