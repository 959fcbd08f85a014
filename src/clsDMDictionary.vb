' Keeps a five-level dictionary of sets, tabs and three category levels, plus disease-group links
' that tie a group name in a tab to Category 1 items, in tables that Windows Forms grids and combo
' boxes bind to. The fetch methods load each level into its own clsDB holder and bind a sorted
' view, the filter methods narrow child views to the selected parent, and the modify methods
' reject blank or duplicate text before they add, edit or delete rows in memory, with deletes
' cascading down through the lower levels. saveDict then writes every pending change in one
' transaction begun and committed through dbDict1, parent levels first, and writes each deleted
' row's child deletes before its own. Before a level is written, a validate method moves the ids
' of added rows above the database maximum and carries the new ids into child rows, while sRelTxt
' derives each row's relation text from its tab. Captions and messages follow the language code
' given to the constructor.
Imports System.Windows.Forms

Public Class clsDMDictionary
    Private EL As New DLL_Error_Log.clsErrorLog
    ''' <summary>
    ''' Used in this class only by the fetch methods, to add the grid columns.
    ''' </summary>
    Private clsOther As New DLL_Others.clsOther
    ''' <summary>
    ''' Supplies every SQL text the class runs: the fetch queries, the insert, update and delete
    ''' statements in the Save methods, the rel-text updates, and the max-id queries in the validate
    ''' methods.
    ''' </summary>
    Private clsSQL As New DLL_SQL.clsSQL
    ''' <summary>
    ''' Built by the constructor with the same language and guard values. The add and edit methods
    ''' take from it the values written into the id, order, pinyin and stroke-count columns of new
    ''' or renamed rows.
    ''' </summary>
    Private clsDM As clsDM
    ''' <summary>
    ''' Each level has its own clsDB holder. The fetch methods replace these instances with newly
    ''' loaded ones, and the in-memory edits, the validate methods and the Save methods all reach
    ''' the tables through these fields, so they act on whichever instance was fetched last.
    ''' </summary>
    Private dbDictSet As New DLL_Connection.clsDB
    Private dbDictTab As New DLL_Connection.clsDB
    ''' <summary>
    ''' Link table with one row per disease group and linked Category 1 item, repeating the group's
    ''' tab id, content and order on every row. A group has no single key here: the ill-group
    ''' methods find its rows by tab id plus content text.
    ''' </summary>
    Private dbDictIllGrp As New DLL_Connection.clsDB
    ''' <summary>
    ''' Distinct tab, content and order rows taken from the link table, so each group shows once in
    ''' the grid. A group added through modifyDictIllGrp exists only here until a Category 1 item is
    ''' linked to it, and reloadDictIllGrp rebuilds this table from the link table alone.
    ''' </summary>
    Private dtDictIllGrp As DataTable    ' *** Add on 13 @ Aug @ 2006 ***
    ''' <summary>
    ''' Order-sorted view over dtDictIllGrp that fetchDictIllGrp binds to the group grid.
    ''' reloadDictIllGrp replaces it with a new DataView object rather than refreshing this one.
    ''' </summary>
    Private dvDictIllGrp As DataView    ' *** Add on 13 @ Aug @ 2006 ***
    Private dbDict1 As New DLL_Connection.clsDB
    Private dbDict2 As New DLL_Connection.clsDB
    Private dbDict3 As New DLL_Connection.clsDB
    ''' <summary>
    ''' Read on each call to the modify methods. When True, their duplicate checks leave out the row
    ''' at piRowIndex, so keeping an item's own unchanged name is not reported as a duplicate.
    ''' </summary>
    Private bEditMode As Boolean
    ''' <summary>
    ''' Language code. tc, sc and en choose the captions and messages; the fetch methods add no
    ''' columns for any other code, while messages, GetdReltxt and sRelTxt fall back to the tc text.
    ''' </summary>
    Private msLang As String = "tc"
    Private miGuard As String = 0

    ''' <summary>
    ''' The language is stored before clsDM is built, and clsDM receives the same language and
    ''' piGuard. Nothing in this class assigns msLang afterwards, so both objects keep one language
    ''' for the life of the instance.
    ''' </summary>
    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
        clsDM = New clsDM(msLang, piGuard)
    End Sub

   
    ''' <summary>
    ''' Relation texts in three columns, one row per relation, holding its tc, sc and en forms.
    ''' GetdReltxt filters on these column names, so BuildReltxt has to run before the first
    ''' GetdReltxt call.
    ''' </summary>
    Public dtRelTxt As New DataTable
    ''' <summary>
    ''' Fills dtRelTxt with its three columns and eleven rows. A second call would throw, because
    ''' DataColumnCollection.Add rejects a column name that already exists. Several relations share
    ''' the same tc and sc form, such as 病名, so a match on either column finds the same row.
    ''' </summary>
    Public Sub BuildReltxt()
        dtRelTxt.Columns.Add("Rel_chi_txt")
        dtRelTxt.Columns.Add("Rel_sc_txt")
        dtRelTxt.Columns.Add("Rel_eng_txt")
        dtRelTxt.Rows.Add("現病史", "现病史", "Complaint")
        dtRelTxt.Rows.Add("脈診", "脉诊", "Pulse")
        dtRelTxt.Rows.Add("舌診", "舌诊", "Tongue")
        dtRelTxt.Rows.Add("病名", "病名", "Diagnosis")
        dtRelTxt.Rows.Add("證型", "证型", "Syndrome")
        dtRelTxt.Rows.Add("治則治法", "治则治法", "Treatment")
        dtRelTxt.Rows.Add("用法", "用法", "Dosage")
        dtRelTxt.Rows.Add("禁忌", "禁忌", "Caution")
        dtRelTxt.Rows.Add("推拿", "推拿", "Massage")
        dtRelTxt.Rows.Add("備註", "备注", "Remark")
        dtRelTxt.Rows.Add("任何", "任何", "Any")
    End Sub
    ''' <summary>
    ''' Translates a relation text written in any of the three languages into the current one. The
    ''' first row where any column equals psReltxt is taken and its column for msLang is returned.
    ''' Example: with msLang sc, an input of Pulse matches the 脈診 row and 脉诊 comes back. Text that
    ''' matches no row is returned unchanged, and an unknown language code gets the tc column. Each
    ''' branch runs the same Select twice, once to test for a match and once to read it.
    ''' </summary>
    Public Function GetdReltxt(ByVal psReltxt As String) As String
        Select Case msLang
            Case "tc"
                If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "'  OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                    Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "'  OR Rel_eng_txt = '" & psReltxt & "'")(0).Item("Rel_chi_txt")
                Else
                    Return psReltxt
                End If
            Case "sc"
                If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "'  OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then

                    Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "'  OR Rel_eng_txt = '" & psReltxt & "'")(0).Item("Rel_sc_txt")
                Else
                    Return psReltxt
                End If
            Case "en"
                If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "'  OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                    Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "'  OR Rel_eng_txt = '" & psReltxt & "'")(0).Item("Rel_eng_txt")
                Else
                    Return psReltxt
                End If
            Case Else
                If dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "'  OR Rel_eng_txt = '" & psReltxt & "'").Length > 0 Then
                    Return dtRelTxt.Select("Rel_chi_txt = '" & psReltxt & "' OR Rel_sc_txt = '" & psReltxt & "'  OR Rel_eng_txt = '" & psReltxt & "'")(0).Item("Rel_chi_txt")
                Else
                    Return psReltxt
                End If
        End Select
    End Function
    ''' <summary>
    ''' Set it before calling the modify methods, since each call reads bEditMode to decide whether
    ''' its duplicate check skips the row being edited.
    ''' </summary>
    Public Property EditMode() As Boolean
        Set(ByVal value As Boolean)
            bEditMode = value
        End Set
        Get
            Return bEditMode
        End Get
    End Property

    ''' <summary>
    ''' Loads the whole set table into a new dbDictSet and binds its view to the grid, sorted by
    ''' dictSet_order. The old data source is dropped first, and the new view is bound only after
    ''' the columns exist. Only dictSet_content gets a caption, in the current language; the id and
    ''' order columns are added with an empty caption. Unlike fetchDictIllGrp, this method does not
    ''' clear existing grid columns. Any exception goes to EL.errLog; if it comes after the data
    ''' source was cleared, the grid stays unbound.
    ''' </summary>
    Public Sub fetchDictSet(ByVal pgrd As DataGridView)
        Try
            dbDictSet = New DLL_Connection.clsDB(clsSQL.fetchDictSet(False))

            pgrd.DataSource = Nothing

            'grdView
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "dictSet_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictSet_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "字庫集", "dictSet_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "dictSet_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictSet_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "字库集", "dictSet_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "dictSet_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictSet_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Set", "dictSet_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select
            ' The delete methods renumber rows by their position in the bound view, so this sort
            ' by order is what lets them close up the numbers while keeping the old relative
            ' order.
            dbDictSet.DataView.Sort = "dictSet_order"
            pgrd.DataSource = dbDictSet.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as fetchDictSet for tabs. Tabs of every set are loaded together, and
    ''' filterDictTab later narrows the bound view to one set through dictSet_id. dictTab_rel_txt
    ''' stays in the underlying rows, where setRelCmb and sRelTxt read it.
    ''' </summary>
    Public Sub fetchDictTab(ByVal pgrd As DataGridView)
        Try
            dbDictTab = New DLL_Connection.clsDB(clsSQL.fetchDictTab(False))

            pgrd.DataSource = Nothing

            'grdView
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "dictTab_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictSet_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "主目錄", "dictTab_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "dictTab_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictSet_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "主目錄", "dictTab_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "dictTab_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictSet_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Tab", "dictTab_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select
            dbDictTab.DataView.Sort = "dictTab_order"
            pgrd.DataSource = dbDictTab.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Reloads the tab table and binds it to a combo box that shows dictTab_content and returns
    ''' dictTab_id as its value. It replaces dbDictTab, the same field fetchDictTab fills, so
    ''' afterwards tab edits, sRelTxt lookups and saveDict all act on this newly loaded table; rows
    ''' changed through the earlier instance are no longer seen by them.
    ''' </summary>
    Public Sub fetchCmbDictTab(ByVal pcmb As ComboBox)
        Try
            dbDictTab = New DLL_Connection.clsDB(clsSQL.fetchDictTab(False))

            pcmb.DataSource = Nothing
            ' The display and value members are set while the data source is Nothing, so the
            ' binding below uses them from the start.
            pcmb.DisplayMember = "dictTab_content"
            pcmb.ValueMember = "dictTab_id"
            pcmb.DataSource = dbDictTab.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads the link table and shows each disease group once. The link table repeats a group on
    ''' every Category 1 link, so the grid is bound to dvDictIllGrp over a distinct copy of just tab
    ''' id, content and order, not to the link table itself. Edits made through that grid therefore
    ''' reach the link rows only through methods that copy them across, such as editDictIllGrp,
    ''' delDictIllGrp and addDictIllGrpDict1.
    ''' </summary>
    Public Sub fetchDictIllGrp(ByVal pgrd As DataGridView)
        Try
            dbDictIllGrp = New DLL_Connection.clsDB(clsSQL.fetchDictIllGrp(False))

            pgrd.DataSource = Nothing
            ' Columns.Clear runs in this fetch method only, so each call here starts the grid from
            ' an empty column list.
            pgrd.Columns.Clear()
            'grdView
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "病名分類", "dictIllGrp_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictIllGrp_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictIllGrp_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "病名分类", "dictIllGrp_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictIllGrp_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictIllGrp_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "Disease Group", "dictIllGrp_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictIllGrp_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictIllGrp_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select
            ' ToTable with distinct set to True keeps one row per tab, content and order
            ' combination. Example: link rows (tab 5, group A, order 0, Category 1 id 12) and (tab
            ' 5, group A, order 0, Category 1 id 15) give a single grid row. Link rows of one
            ' group that disagree on order would produce two grid rows for it.
            dtDictIllGrp = dbDictIllGrp.DataView.ToTable(True, "dictTab_id", "dictIllGrp_content", "dictIllGrp_order")
            dvDictIllGrp = New DataView(dtDictIllGrp)
            dvDictIllGrp.Sort = "dictIllGrp_order"
            pgrd.DataSource = dvDictIllGrp
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Loads every Category 1 row of every tab and binds it sorted by dictCat1_order; filterDict or
    ''' filterDictIll narrows the view afterwards. The rel text, pinyin and stroke-count columns get
    ''' no caption. addDict1 and editDictItem fill pinyin and stroke count, and the rel text written
    ''' to the database comes from sRelTxt in the Save methods.
    ''' </summary>
    Public Sub fetchDict1(ByVal pgrd As DataGridView)
        Try
            dbDict1 = New DLL_Connection.clsDB(clsSQL.fetchDict1(False))

            pgrd.DataSource = Nothing

            'grdView
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "dictCat1_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "分類一", "dictCat1_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_pinyin", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_stk_no", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "dictCat1_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "分类一", "dictCat1_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_pinyin", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_stk_no", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "dictCat1_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictTab_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Content", "dictCat1_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_pinyin", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_stk_no", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select
            dbDict1.DataView.Sort = "dictCat1_order"
            pgrd.DataSource = dbDict1.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Same as fetchDict1 one level down. Category 2 rows of every parent are loaded, and each is
    ''' tied to its parent through dictCat1_id, which filterDict matches when the caller passes
    ''' dictCat1 as the table abbreviation.
    ''' </summary>
    Public Sub fetchDict2(ByVal pgrd As DataGridView)
        Try
            dbDict2 = New DLL_Connection.clsDB(clsSQL.fetchDict2(False))

            pgrd.DataSource = Nothing

            'grdView
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "dictCat2_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "分類二", "dictCat2_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_pinyin", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_stk_no", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "dictCat2_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "分类二", "dictCat2_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_pinyin", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_stk_no", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "dictCat2_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat1_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Content", "dictCat2_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_pinyin", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_stk_no", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select
            dbDict2.DataView.Sort = "dictCat2_order"
            pgrd.DataSource = dbDict2.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern for Category 3, whose parent key is dictCat2_id. This is the lowest level, so
    ''' no delete or id shift in this class cascades below it.
    ''' </summary>
    Public Sub fetchDict3(ByVal pgrd As DataGridView)
        Try
            dbDict3 = New DLL_Connection.clsDB(clsSQL.fetchDict3(False))

            pgrd.DataSource = Nothing

            'grdView
            Select Case msLang
                Case "tc"
                    clsOther.addColumn(pgrd, "", "dictCat3_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "分類三", "dictCat3_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_pinyin", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_stk_no", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "sc"
                    clsOther.addColumn(pgrd, "", "dictCat3_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "分类三", "dictCat3_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_pinyin", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_stk_no", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                Case "en"
                    clsOther.addColumn(pgrd, "", "dictCat3_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat2_id", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_order", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "Content", "dictCat3_content", 100, 0, True, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_rel_txt", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_pinyin", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
                    clsOther.addColumn(pgrd, "", "dictCat3_stk_no", 0, 0, False, True, 0, Nothing, DataGridViewContentAlignment.MiddleLeft, Nothing)
            End Select
            dbDict3.DataView.Sort = "dictCat3_order"
            pgrd.DataSource = dbDict3.DataView
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Calls updateDataSet on each holder, Category 3 first and Category 1 last, then rebuilds the
    ''' disease-group table and view. The set and tab holders are included only when pbType is True,
    ''' the same scope pbType gives in saveDict and bHasChange. reloadDictIllGrp creates a new
    ''' dvDictIllGrp, so a grid still bound to the old view object keeps showing that object until
    ''' it is rebound.
    ''' </summary>
    Public Sub reloadDictionary(Optional ByVal pbType As Boolean = False)
        If pbType Then
            dbDictSet.updateDataSet()
            dbDictTab.updateDataSet()
        End If

        dbDict3.updateDataSet()
        dbDict2.updateDataSet()
        dbDict1.updateDataSet()
        reloadDictIllGrp()   ' *** Add on 13 @ Aug @ 2006 ***
    End Sub

    ''' <summary>
    ''' psID is placed unquoted in the filter, so it has to be numeric id text; for example 3 gives
    ''' dictSet_id = 3. An empty or non-numeric value makes an invalid filter expression, and the
    ''' resulting exception goes to EL.errLog.
    ''' </summary>
    Public Sub filterDictTab(ByVal psID As String, ByVal pdv As DataView)
        Try
            pdv.RowFilter = "dictSet_id = " & psID & ""
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Narrows a group view to one tab. It acts on whatever view is passed, normally dvDictIllGrp,
    ''' whose rows carry dictTab_id; the id goes in unquoted as in filterDictTab.
    ''' </summary>
    Public Sub filterDictIllGrp(ByVal psID As String, ByVal pdv As DataView)
        Try
            pdv.RowFilter = "dictTab_id = " & psID & ""
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shows the Category 1 items linked to one disease group. The group's link rows are found by
    ''' tab id and trimmed content, with single quotes doubled for the filter literal, and each adds
    ''' its dictCat1_id to the list. Example: links to ids 12 and 15 give the filter dictCat1_id IN
    ''' (12,15). With no links the filter becomes dictCat1_id = 0 instead of an IN with an empty
    ''' list.
    ''' </summary>
    Public Sub filterDictIll(ByVal psID As String, ByVal psItem As String, ByVal pdv As DataView)   ' *** Add on 13 @ Aug @ 2006 ***
        Dim alDict1ID As New ArrayList

        Try
            Dim drDictIllGrp As DataRow()
            drDictIllGrp = dbDictIllGrp.DataTable.Select("dictTab_id = " & psID & " AND dictIllGrp_content = '" & psItem.Trim.Replace("'", "''") & "'")
            For Each drItem As DataRow In drDictIllGrp
                alDict1ID.Add(drItem("dictCat1_id").ToString.Trim)
            Next
            If alDict1ID.Count = 0 Then
                pdv.RowFilter = "dictCat1_id = 0"
            Else
                pdv.RowFilter = "dictCat1_id IN (" & Join(alDict1ID.ToArray, ",") & ")"
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Generic parent filter in which psTableAbbr names the parent level, not the level being
    ''' viewed. Example: psID 7, the Category 2 view and the abbreviation dictCat1 set dictCat1_id =
    ''' 7, showing the Category 2 children of Category 1 item 7. The id goes in unquoted, as in
    ''' filterDictTab.
    ''' </summary>
    Public Sub filterDict(ByVal psID As String, ByVal pdv As DataView, ByVal psTableAbbr As String)
        Try
            pdv.RowFilter = psTableAbbr & "_id = " & psID & ""
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Selects the combo item whose text equals the rel text of the first row in the view. Example:
    ''' with abbreviation dictTab and a first row holding 病名, the item 病名 is selected. An empty view
    ''' clears the selection, and a rel text that matches no item leaves the current selection as it
    ''' was. Only row 0 is read; other rows in the view do not affect the choice.
    ''' </summary>
    Public Sub setRelCmb(ByVal pcmb As ComboBox, ByVal pdv As DataView, ByVal psTableAbbr As String)
        Try
            If pdv.Count = 0 Then
                pcmb.SelectedIndex = -1
                Exit Sub
            End If

            For iLoop As Integer = 0 To pcmb.Items.Count - 1
                ' The stored rel text is compared untrimmed with each item through late binding,
                ' and the loop stops at the first equal item.
                If pdv(0)(psTableAbbr & "_rel_txt").ToString = pcmb.Items(iLoop) Then
                    pcmb.SelectedIndex = iLoop
                    Exit For
                End If
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Moves a disease group one step up or down within its tab by exchanging order numbers with
    ''' the neighbouring group in the link table. Every link row of both groups changes, because
    ''' each link row carries its group's order. Example: group A at order 2 moving up in tab 5: the
    ''' link rows at order 1 in tab 5 become 2, then A's rows become 1. The neighbour rows are
    ''' selected before A's rows change, so the two sets never overlap. The grid's distinct table is
    ''' not touched here.
    ''' </summary>
    Public Sub changeDictIllGrpOrder(ByVal piRowIndex As Integer, ByVal pbUp As Boolean, ByVal pdv As DataView)   ' *** Add on 13 @ Aug @ 2006 ***
        Dim sOrder As String = ""
        Dim drDictIllGrp As DataRow()
        Dim drDictIllGrpOrder As DataRow()

        Try
            ' The group is located through the tab id and content of grid row piRowIndex, and its
            ' order is read from the first matching link row, which relies on all link rows of one
            ' group sharing the same order.
            drDictIllGrp = dbDictIllGrp.DataTable.Select("dictTab_id = " & pdv(piRowIndex)("dictTab_id").ToString.Trim & " AND dictIllGrp_content = '" & pdv(piRowIndex)("dictIllGrp_content").ToString.Trim.Replace("'", "''") & "'")
            If drDictIllGrp.Length > 0 Then
                sOrder = drDictIllGrp(0).Item("dictIllGrp_order").ToString.Trim
                ' At order 0, moving up matches no neighbour, yet the group's own rows still drop
                ' to -1; moving down from the last position likewise raises them past the last
                ' number. autoUpdateDictOrder, run with a parent column, leaves -1 rows without a
                ' number.
                If pbUp Then
                    ' & binds more loosely than -, so CInt(sOrder) - 1 is computed before it is
                    ' joined to the text; for order 2 the filter ends in dictIllGrp_order = 1.
                    drDictIllGrpOrder = dbDictIllGrp.DataTable.Select("dictTab_id = " & pdv(piRowIndex)("dictTab_id").ToString.Trim & " AND dictIllGrp_order = " & CInt(sOrder) - 1 & "")
                    For Each drItem As DataRow In drDictIllGrpOrder
                        drItem.Item("dictIllGrp_order") += 1
                        drItem.EndEdit()
                    Next
                    For Each drItem As DataRow In drDictIllGrp
                        drItem.Item("dictIllGrp_order") -= 1
                        drItem.EndEdit()
                    Next
                Else
                    drDictIllGrpOrder = dbDictIllGrp.DataTable.Select("dictTab_id = " & pdv(piRowIndex)("dictTab_id").ToString.Trim & " AND dictIllGrp_order = " & CInt(sOrder) + 1 & "")
                    For Each drItem As DataRow In drDictIllGrpOrder
                        drItem.Item("dictIllGrp_order") -= 1
                        drItem.EndEdit()
                    Next
                    For Each drItem As DataRow In drDictIllGrp
                        drItem.Item("dictIllGrp_order") += 1
                        drItem.EndEdit()
                    Next
                End If
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Single entry point for adding, renaming and deleting a set, chosen by psMode ADD, EDIT or
    ''' DEL. The blank check comes first for every mode, so even a delete needs non-empty psItem. A
    ''' delete skips the duplicate check. ADD returns addDictSet's result, EDIT renames and returns
    ''' True once the duplicate check passes, and any other mode returns True without changing
    ''' anything. Duplicates are matched against psItem as given, while addDictSet and
    ''' editDictSetTab store the text trimmed.
    ''' </summary>
    Public Function modifyDictSet(ByVal piRowIndex As Integer, ByVal psItem As String, ByVal pdv As DataView, ByVal psMode As String) As Boolean
        Dim sEditModeFilter As String = ""

        Try
            If psItem.Trim <> "" Then
                ' The edited row's id is left out of the duplicate check. Whenever EditMode is
                ' True, pdv(piRowIndex) is read here for every mode, ADD and DEL included, so the
                ' index has to be valid for pdv at that time.
                If bEditMode Then sEditModeFilter = " AND dictSet_id <> " & pdv(piRowIndex)("dictSet_id") & ""
                If psMode = "DEL" Then
                    ' The delete uses dbDictSet.DataView rather than pdv, so piRowIndex is taken
                    ' as a position in that view, the one fetchDictSet binds to the grid.
                    delDictSet(piRowIndex, dbDictSet.DataView)
                    modifyDictSet = True
                    Exit Function
                Else
                    ' DataTable.Select with a filter only returns current rows, so a name whose
                    ' row was deleted in memory but not yet saved does not count as a duplicate
                    ' and can be added again.
                    If dbDictSet.DataTable.Select("dictSet_content = '" & psItem.Replace("'", "''") & "'" & sEditModeFilter).Length = 0 Then
                        Select Case psMode
                            Case "ADD"
                                modifyDictSet = addDictSet(psItem, dbDictSet.DataTable)
                                Exit Function
                            Case "EDIT"
                                editDictSetTab(piRowIndex, psItem, pdv, "dictSet")
                        End Select
                        modifyDictSet = True
                        Exit Function
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("字庫集重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("字库集重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Dictionary Set", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("字庫集重複", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        modifyDictSet = False
                        Exit Function
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入字庫集", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入字库集", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Dictionary Set item", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入字庫集", MsgBoxStyle.Exclamation, "提示")
                End Select
                modifyDictSet = False
                Exit Function
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            modifyDictSet = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Same flow as modifyDictSet for tabs, with duplicates scoped to one set, so the same name may
    ''' exist in two sets. psSetID is inserted unquoted into the filter and must be numeric id text.
    ''' psRelTxt goes into the new row on ADD and into editDictSetTab on EDIT; a changed tab rel
    ''' text later drives the rel-text updates in SaveDictTab.
    ''' </summary>
    Public Function modifyDictTab(ByVal piRowIndex As Integer, ByVal psSetID As String, ByVal psRelTxt As String, ByVal psItem As String, ByVal pdv As DataView, ByVal psMode As String) As Boolean
        Dim sEditModeFilter As String = ""

        Try
            If psItem.Trim <> "" Then
                If bEditMode Then sEditModeFilter = " AND dictTab_id <> " & pdv(piRowIndex)("dictTab_id") & ""
                If psMode = "DEL" Then
                    ' As in modifyDictSet, a delete takes piRowIndex as a position in
                    ' dbDictTab.DataView, while the edit-mode filter and EDIT read pdv.
                    delDictTab(piRowIndex, dbDictTab.DataView)
                    modifyDictTab = True
                    Exit Function
                Else
                    If dbDictTab.DataTable.Select("dictTab_content = '" & psItem.Replace("'", "''") & "' AND dictSet_id = " & psSetID & "" & sEditModeFilter).Length = 0 Then
                        Select Case psMode
                            Case "ADD"
                                modifyDictTab = addDictTab(psSetID, psRelTxt, psItem, dbDictTab.DataTable)
                                Exit Function
                            Case "EDIT"
                                editDictSetTab(piRowIndex, psItem, pdv, "dictTab", psRelTxt)
                        End Select
                        modifyDictTab = True
                        Exit Function
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("主目錄重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("主目录重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Dictionary Tab", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("主目錄重複", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        modifyDictTab = False
                        Exit Function
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入主目錄", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入主目录", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please Input Dictionary Tab", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入主目錄", MsgBoxStyle.Exclamation, "提示")
                End Select
                modifyDictTab = False
                Exit Function
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            modifyDictTab = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Same flow for disease groups, with these differences: the duplicate check covers the link
    ''' rows of every tab, not just psTabID; ADD writes to dtDictIllGrp, the grid's distinct table,
    ''' not to the link table; and DEL and EDIT both work from pdv, the group grid's view. There is
    ''' no early exit, so each path sets the result and falls through to the end of the Try.
    ''' </summary>
    Public Function modifyDictIllGrp(ByVal piRowIndex As Integer, ByVal psTabID As String, ByVal psItem As String, ByVal pdv As DataView, ByVal psMode As String) As Boolean   ' *** Add on 13 @ Aug @ 2006 ***
        Dim sEditModeFilter As String = ""

        Try
            If psItem.Trim <> "" Then
                ' In edit mode, the link rows of the edited group are left out of the duplicate
                ' check.
                If bEditMode Then sEditModeFilter = " AND (dictTab_id <> " & pdv(piRowIndex)("dictTab_id") & " OR dictIllGrp_content <> '" & pdv(piRowIndex)("dictIllGrp_content").ToString.Replace("'", "''") & "')"
                If psMode = "DEL" Then
                    delDictIllGrp(piRowIndex, pdv)
                    modifyDictIllGrp = True
                Else
                    If dbDictIllGrp.DataTable.Select("dictIllGrp_content = '" & psItem.Replace("'", "''") & "'" & sEditModeFilter).Length = 0 Then
                        Select Case psMode
                            Case "ADD"
                                ' The new group gets no link row here. One is created when a
                                ' Category 1 item is added through modifyDict1 with pbIllGrp True,
                                ' which copies this grid row into the link table.
                                modifyDictIllGrp = addDictIllGrp(psTabID, psItem, dtDictIllGrp)
                                Exit Function
                            Case "EDIT"
                                editDictIllGrp(piRowIndex, psItem, pdv)
                        End Select
                        modifyDictIllGrp = True
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("病名分類重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("病名分類重複", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Dupliated Ill Group", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("病名分類重複", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        modifyDictIllGrp = False
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入病名分類", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入病名分类", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please input Ill Group", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入病名分類", MsgBoxStyle.Exclamation, "提示")
                End Select
                modifyDictIllGrp = False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            modifyDictIllGrp = False
        End Try
    End Function

    ''' <summary>
    ''' Same flow for Category 1 items, with duplicates scoped to the tab psTabID. The three
    ''' optional arguments matter only for ADD: when pbIllGrp is True, addDict1 also links the new
    ''' item to the group at piDictIllGrpRowIndex in pdvDictIllGrp. EDIT goes through editDictItem,
    ''' which also recomputes pinyin and stroke count from the new text.
    ''' </summary>
    Public Function modifyDict1(ByVal piRowIndex As Integer, ByVal psTabID As String, ByVal psItem As String, ByVal pdv As DataView, ByVal psMode As String, Optional ByVal piDictIllGrpRowIndex As Integer = -1, Optional ByVal pdvDictIllGrp As DataView = Nothing, Optional ByVal pbIllGrp As Boolean = False) As Boolean
        Dim sEditModeFilter As String = ""

        Try
            If psItem.Trim <> "" Then
                If bEditMode Then sEditModeFilter = " AND dictCat1_id <> " & pdv(piRowIndex)("dictCat1_id") & ""
                If psMode = "DEL" Then
                    ' The delete cascades in memory through delDict1 to the item's disease-group
                    ' links, its Category 2 children and their Category 3 rows.
                    delDict1(piRowIndex, dbDict1.DataView)
                    modifyDict1 = True
                    Exit Function
                Else
                    If dbDict1.DataTable.Select("dictCat1_content = '" & psItem.Replace("'", "''") & "' AND dictTab_id = " & psTabID & "" & sEditModeFilter).Length = 0 Then
                        Select Case psMode
                            Case "ADD"
                                modifyDict1 = addDict1(psTabID, psItem, dbDict1.DataTable, piDictIllGrpRowIndex, pdvDictIllGrp, pbIllGrp)
                                Exit Function
                            Case "EDIT"
                                editDictItem(piRowIndex, psItem, pdv, "dictCat1")
                        End Select
                        modifyDict1 = True
                        Exit Function
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("分類一重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("分类一重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Dictionary Category 1", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("分類一重複", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        modifyDict1 = False
                        Exit Function
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入分類一", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入分类一", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please Input Dictionary Category 1", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入分類一", MsgBoxStyle.Exclamation, "提示")
                End Select
                modifyDict1 = False
                Exit Function
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            modifyDict1 = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Category 2 version of the same flow. Duplicates are scoped to the parent Category 1 id
    ''' psDict1ID, which goes into the filter unquoted, and a delete also removes the Category 3
    ''' rows under the item through delDict2.
    ''' </summary>
    Public Function modifyDict2(ByVal piRowIndex As Integer, ByVal psDict1ID As String, ByVal psItem As String, ByVal pdv As DataView, ByVal psMode As String) As Boolean
        Dim sEditModeFilter As String = ""

        Try
            If psItem.Trim <> "" Then
                If bEditMode Then sEditModeFilter = " AND dictCat2_id <> " & pdv(piRowIndex)("dictCat2_id") & ""
                If psMode = "DEL" Then
                    delDict2(piRowIndex, dbDict2.DataView)
                    modifyDict2 = True
                    Exit Function
                Else
                    If dbDict2.DataTable.Select("dictCat2_content = '" & psItem.Replace("'", "''") & "' AND dictCat1_id = " & psDict1ID & "" & sEditModeFilter).Length = 0 Then
                        Select Case psMode
                            Case "ADD"
                                modifyDict2 = addDict2(psDict1ID, psItem, dbDict2.DataTable)
                                Exit Function
                            Case "EDIT"
                                editDictItem(piRowIndex, psItem, pdv, "dictCat2")
                        End Select
                        modifyDict2 = True
                        Exit Function
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("分類二重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("分类二重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Dictionary Category 2", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("分類二重複", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        modifyDict2 = False
                        Exit Function
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入分類二", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入分类二", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please Input Dictionary Category 2", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入分類二", MsgBoxStyle.Exclamation, "提示")
                End Select
                modifyDict2 = False
                Exit Function
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            modifyDict2 = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Category 3 version, with duplicates scoped to the parent Category 2 id psDict2ID. A delete
    ''' affects only the row itself, since no level lies below it.
    ''' </summary>
    Public Function modifyDict3(ByVal piRowIndex As Integer, ByVal psDict2ID As String, ByVal psItem As String, ByVal pdv As DataView, ByVal psMode As String) As Boolean
        Dim sEditModeFilter As String = ""

        Try
            If psItem.Trim <> "" Then
                If bEditMode Then sEditModeFilter = " AND dictCat3_id <> " & pdv(piRowIndex)("dictCat3_id") & ""
                If psMode = "DEL" Then
                    delDict3(piRowIndex, dbDict3.DataView)
                    modifyDict3 = True
                    Exit Function
                Else
                    If dbDict3.DataTable.Select("dictCat3_content = '" & psItem.Replace("'", "''") & "' AND dictCat2_id = " & psDict2ID & "" & sEditModeFilter).Length = 0 Then
                        Select Case psMode
                            Case "ADD"
                                modifyDict3 = addDict3(psDict2ID, psItem, dbDict3.DataTable)
                                Exit Function
                            Case "EDIT"
                                editDictItem(piRowIndex, psItem, pdv, "dictCat3")
                        End Select
                        modifyDict3 = True
                        Exit Function
                    Else
                        Select Case msLang
                            Case "tc"
                                MsgBox("分類三重複", MsgBoxStyle.Exclamation, "提示")
                            Case "sc"
                                MsgBox("分类三重复", MsgBoxStyle.Exclamation, "提示")
                            Case "en"
                                MsgBox("Duplicated Dictionary Category 3", MsgBoxStyle.Exclamation, "Information")
                            Case Else
                                MsgBox("分類三重複", MsgBoxStyle.Exclamation, "提示")
                        End Select
                        modifyDict3 = False
                        Exit Function
                    End If
                End If
            Else
                Select Case msLang
                    Case "tc"
                        MsgBox("請輸入分類三", MsgBoxStyle.Exclamation, "提示")
                    Case "sc"
                        MsgBox("请输入分类三", MsgBoxStyle.Exclamation, "提示")
                    Case "en"
                        MsgBox("Please Input Dictionary Category 3", MsgBoxStyle.Exclamation, "Information")
                    Case Else
                        MsgBox("請輸入分類三", MsgBoxStyle.Exclamation, "提示")
                End Select
                modifyDict3 = False
                Exit Function
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            modifyDict3 = False
            Exit Function
        End Try
    End Function

    ''' <summary>
    ''' Writes every pending change in one transaction begun on dbDict1. With pbType True the set
    ''' and tab levels are written first; Category 1, 2 and 3 are written on every call. Each Save
    ''' method first shifts its added ids, then walks a GetChanges copy of its table, inserting
    ''' added rows, updating modified ones and writing each deleted row's child deletes before its
    ''' own delete. The first failing statement shows a message and returns False, so the later
    ''' levels are not written and the commit is not reached.
    ''' </summary>
    Public Function saveDict(ByVal psRel1 As String, ByVal psRel2 As String, ByVal psRel3 As String, ByVal psStaff As String, Optional ByVal pbType As Boolean = False) As Boolean
        Dim dbTabRelTxt As New DLL_Connection.clsDB
        Dim alDictTabID As New ArrayList

        Try
            ' Tab rel texts are compared with the database before the transaction begins, through
            ' the separate dbTabRelTxt object. Only modified tabs are collected, and
            ' validateDictTabID renumbers added rows only, so the ids gathered here still match
            ' when SaveDictTab checks them.
            If pbType Then
                ' Delete Dictionary Tab and Dictionary 1,2,3 must delete together, Delete Cascade Must be disabled
                With IIf(dbDictTab.DataTable.GetChanges Is Nothing, New DataTable, dbDictTab.DataTable.GetChanges)
                    For iLoop As Integer = 0 To .Rows.Count - 1
                        Select Case .Rows(iLoop).RowState
                            Case DataRowState.Modified
                                ' Example: a tab saved with 備註 and now holding 病名 is collected, so
                                ' SaveDictTab also rewrites the rel text of its Category 2 and
                                ' Category 3 rows.
                                If dbTabRelTxt.sExReader(clsSQL.DictTabRelTxt(.Rows(iLoop).Item("dictTab_id").ToString.Trim), "dictTab_rel_txt").ToString.Trim <> .Rows(iLoop).Item("dictTab_rel_txt").ToString.Trim Then
                                    alDictTabID.Add(.Rows(iLoop).Item("dictTab_id").ToString.Trim) ' store changed tab_id that 1,2,3 tab Rel_txt same as tab
                                End If
                        End Select
                    Next
                End With

            End If
            ' Every statement below runs through dbDict1, the object this transaction is begun on
            ' and later committed through; psStaff is passed in here as well.
            dbDict1.beginTransaction(True, psStaff)

            If pbType Then
                ' Set ids are shifted before GetChanges copies the table, so inserts use the
                ' shifted ids, and validateDictSetID has already moved the tab rows that point at
                ' those sets.
                validateDictSetID()

                ' save DictionarySet table
                With IIf(dbDictSet.DataTable.GetChanges Is Nothing, New DataTable, dbDictSet.DataTable.GetChanges)
                    For iLoop As Integer = 0 To .Rows.Count - 1
                        Select Case .Rows(iLoop).RowState
                            Case DataRowState.Added
                                If dbDict1.bExNonQuery(clsSQL.insertDictSet(.Rows(iLoop), psStaff, "", ""), True, "", "tcma") = False Then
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
                                If dbDict1.bExNonQuery(clsSQL.updateDictSet(.Rows(iLoop), psStaff, "", ""), True, "", "tcma") = False Then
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
                                ' RejectChanges on the copy returns the deleted row to its
                                ' original values so dictSet_id can be read, since a deleted row's
                                ' current values cannot be read. The source table keeps its
                                ' pending delete, because GetChanges returned a copy.
                                .Rows(iLoop).RejectChanges()
                                ' Tab changes are written before this set's own delete, so the
                                ' tabs marked deleted with the set are removed first in the same
                                ' transaction. This call issues every pending tab delete, not only
                                ' this set's; the other tab changes are written afterwards.
                                If SaveDictTab(psStaff, alDictTabID, True) = False Then Return False   ' cascade delete level 1 chanined table
                                If dbDict1.bExNonQuery(clsSQL.deleteDictSet(.Rows(iLoop).Item("dictSet_id").ToString), True, "", "tcma") = False Then
                                    MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                    Return False
                                End If             ' delete its own row
                        End Select
                    Next
                End With


                ' save DictionaryTab table
                If SaveDictTab(psStaff, alDictTabID) = False Then Return False
            End If

            ' save DictionaryCat1 table
            If SaveDict1(psStaff) = False Then Return False

            ' save DictionaryCat2 table
            If SaveDict2(psStaff) = False Then Return False

            ' save DictionaryCat3 table
            If SaveDict3(psStaff) = False Then Return False

            ' transaction --> if commit ok --> return true; else return false and give error msg
            If dbDict1.bCommitTransaction(True) Then
                ' Reached only when the commit reports success, after every level returned True.
                Return True
            Else
                MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                Return False
            End If
        Catch ex As Exception
            ' An exception from any level goes to EL.errLog and the save reports False.
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes all pending tab rows. It runs once from saveDict, and for each deleted set with
    ''' pbDeletesOnly, which writes only the pending tab deletes. arrDictTabID holds the tab ids
    ''' whose rel text differs from the database. The first failing statement shows a message and returns False.
    ''' </summary>
    Private Function SaveDictTab(ByVal psStaff As String, ByVal arrDictTabID As ArrayList, Optional ByVal pbDeletesOnly As Boolean = False)
        Try
            ' Runs before the GetChanges copy is taken, so added tabs are inserted with their
            ' shifted ids and their Category 1 rows and links carry the same ids. It also runs on
            ' each deletes-only call from saveDict.
            validateDictTabID()

            ' save DictionaryTab table
            With IIf(dbDictTab.DataTable.GetChanges Is Nothing, New DataTable, dbDictTab.DataTable.GetChanges)
                For iLoop As Integer = 0 To .Rows.Count - 1
                    ' With pbDeletesOnly, added and modified tabs are passed over here and written
                    ' by the full call from saveDict.
                    If pbDeletesOnly AndAlso .Rows(iLoop).RowState <> DataRowState.Deleted Then Continue For
                    Select Case .Rows(iLoop).RowState
                        Case DataRowState.Added
                            If dbDict1.bExNonQuery(clsSQL.insertDictTab(.Rows(iLoop), psStaff, "", ""), True, "", "tcma") = False Then
                                MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Return False
                            End If
                        Case DataRowState.Modified
                            If dbDict1.bExNonQuery(clsSQL.updateDictTab(.Rows(iLoop), psStaff, "", ""), True, "", "tcma") = False Then
                                MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Return False
                            End If
                            ' For every modified tab, its Category 1 rows get the tab's current
                            ' rel text whether or not it changed; the Category 2 and 3 rewrite
                            ' below runs only for tabs in arrDictTabID.
                            If dbDict1.bExNonQuery(clsSQL.updateDict1RelTxt(.Rows(iLoop).Item("dictTab_id").ToString.Trim, .Rows(iLoop).Item("dictTab_rel_txt").ToString.Trim), True, "", "tcma") = False Then
                                MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Return False
                            End If

                            ' Category 2 and 3 rows are rewritten only for tabs in arrDictTabID,
                            ' with the rel text sRelTxt gives their level. Their ids are found
                            ' through the loaded Category 1 and Category 2 tables.
                            If arrDictTabID.IndexOf(.Rows(iLoop).Item("dictTab_id").ToString.Trim) > -1 Then               ' *** Add on 14 @ Aug @ 2006 ***
                                ' Example: a tab changed to Diagnosis with msLang en: for each
                                ' Category 2 item under it, its Category 3 rows are set to
                                ' Treatment, and then the Category 2 rows of each Category 1 item
                                ' are set to Syndrome. sRelTxt reads the tab's new rel text from
                                ' the in-memory table.
                                For Each drItem As DataRow In dbDict1.DataTable.Select("dictTab_id = " & .Rows(iLoop).Item("dictTab_id").ToString.Trim & "")
                                    For Each drItem2 As DataRow In dbDict2.DataTable.Select("dictCat1_id = " & drItem.Item("dictCat1_id").ToString.Trim & "")
                                        If dbDict1.bExNonQuery(clsSQL.updateDict3RelTxt(drItem2.Item("dictCat2_id").ToString.Trim, sRelTxt(drItem2.Item("dictCat2_id").ToString.Trim, 2)), True, "", "tcma") = False Then
                                            MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                            Return False
                                        End If
                                    Next
                                    If dbDict1.bExNonQuery(clsSQL.updateDict2RelTxt(drItem.Item("dictCat1_id").ToString.Trim, sRelTxt(drItem.Item("dictCat1_id").ToString.Trim, 1)), True, "", "tcma") = False Then
                                        MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                        Return False
                                    End If
                                Next
                                ' update rel_txt from tab table to dictcat1 to dictcat2 to dictcat3
                            End If
                        Case DataRowState.Deleted
                            ' The copy's deleted row is restored only to read dictTab_id.
                            ' SaveDict1 with deletes only then writes every pending Category 1
                            ' delete, including those delDictTab marked under this tab, so they
                            ' are written before the tab's own delete.
                            .Rows(iLoop).RejectChanges()
                            If SaveDict1(psStaff, True) = False Then Return False   ' cascade delete level 1 chanined table
                            If dbDict1.bExNonQuery(clsSQL.deleteDictTab(.Rows(iLoop).Item("dictTab_id").ToString), True, "", "tcma") = False Then
                                MsgBox("儲存失敗", MsgBoxStyle.Critical, "錯誤")
                                Return False
                            End If             ' delete its own row
                    End Select
                Next
            End With

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the pending link rows: inserts, updates and deletes, or deletes only when
    ''' pbDeletesOnly is True. SaveDict1 calls it with deletes only before each Category 1 delete,
    ''' and once more after its loop. Each call walks all pending changes of the link table, so a
    ''' pending delete is issued again by every call that reaches it.
    ''' </summary>
    Private Function SaveDictIllGrp(ByVal psStaff As String, Optional ByVal pbDeletesOnly As Boolean = False)
        Try
            ' save DictionaryIllGrp table
            With IIf(dbDictIllGrp.DataTable.GetChanges Is Nothing, New DataTable, dbDictIllGrp.DataTable.GetChanges)
                For Each drItem As DataRow In .Rows
                    If pbDeletesOnly AndAlso drItem.RowState <> DataRowState.Deleted Then Continue For
                    Select Case drItem.RowState
                        Case DataRowState.Added
                            If dbDict1.bExNonQuery(clsSQL.insertDictIllGrp(drItem, psStaff, "", ""), True, "", "tcma") = False Then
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
                            If dbDict1.bExNonQuery(clsSQL.updateDictIllGrp(drItem, psStaff, "", ""), True, "", "tcma") = False Then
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
                            ' As in the other Save methods, the copy's deleted row is restored so
                            ' that its dictIllGrp_id can be read for the delete statement.
                            drItem.RejectChanges()
                            If dbDict1.bExNonQuery(clsSQL.deleteDictIllGrp(drItem.Item("dictIllGrp_id").ToString.Trim), True, "", "tcma") = False Then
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
            End With

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes Category 1 changes after validateDict1ID has shifted the added ids and moved the
    ''' Category 2 rows and disease-group links that point at them. Inserts and updates take their
    ''' rel text from sRelTxt at level 0, which returns the parent tab's stored rel text unchanged,
    ''' even under a diagnosis tab. A failing statement shows the save-failed message in the current
    ''' language and returns False.
    ''' </summary>
    Private Function SaveDict1(ByVal psStaff As String, Optional ByVal pbDeletesOnly As Boolean = False)
        Try
            validateDict1ID()

            With IIf(dbDict1.DataTable.GetChanges Is Nothing, New DataTable, dbDict1.DataTable.GetChanges)
                For iLoop As Integer = 0 To .Rows.Count - 1
                    If pbDeletesOnly AndAlso .Rows(iLoop).RowState <> DataRowState.Deleted Then Continue For
                    Select Case .Rows(iLoop).RowState
                        Case DataRowState.Added
                            ' Example: a new item under a tab holding 舌診 is inserted with the rel
                            ' text 舌診.
                            If dbDict1.bExNonQuery(clsSQL.insertDict1(.Rows(iLoop), sRelTxt(.Rows(iLoop).Item("dictTab_id").ToString.Trim, 0), psStaff, "", ""), True, "", "tcma") = False Then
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
                            If dbDict1.bExNonQuery(clsSQL.updateDict1(.Rows(iLoop), sRelTxt(.Rows(iLoop).Item("dictTab_id").ToString.Trim, 0), psStaff, "", ""), True, "", "tcma") = False Then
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
                            .Rows(iLoop).RejectChanges()
                            ' Before a Category 1 row is deleted, the pending group link deletes are
                            ' written, then those of Category 2 and 3. By the time its own delete
                            ' runs, nothing written in this transaction still names it.
                            If SaveDictIllGrp(psStaff, True) = False Then Return False    ' *** Add on 13 @ Aug @ 2006 ***
                            If SaveDict2(psStaff, True) = False Then Return False   ' cascade delete level 1 chanined table
                            If dbDict1.bExNonQuery(clsSQL.deleteDict1(.Rows(iLoop).Item("dictCat1_id").ToString), True, "", "tcma") = False Then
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
                            End If             ' delete its own row
                    End Select
                Next
            End With

            ' Runs after the loop, so link inserts follow the Category 1 inserts they point to.
            ' When this call is itself a deletes-only cascade, the flag is passed on and only link
            ' deletes are written here too.
            If SaveDictIllGrp(psStaff, pbDeletesOnly) = False Then Return False    ' *** Add on 13 @ Aug @ 2006 ***

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Category 2 version. Inserts and updates take their rel text from sRelTxt at level 1, which
    ''' gives the syndrome text under a diagnosis tab and otherwise repeats the tab's rel text.
    ''' Example: msLang tc and a parent Category 1 item under a tab holding 病名: the row is written
    ''' with 證型. validateDict2ID first shifts added ids and moves their Category 3 rows.
    ''' </summary>
    Private Function SaveDict2(ByVal psStaff As String, Optional ByVal pbDeletesOnly As Boolean = False)
        Try
            validateDict2ID()

            With IIf(dbDict2.DataTable.GetChanges Is Nothing, New DataTable, dbDict2.DataTable.GetChanges)
                For iLoop As Integer = 0 To .Rows.Count - 1
                    If pbDeletesOnly AndAlso .Rows(iLoop).RowState <> DataRowState.Deleted Then Continue For
                    Select Case .Rows(iLoop).RowState
                        Case DataRowState.Added
                            If dbDict1.bExNonQuery(clsSQL.insertDict2(.Rows(iLoop), sRelTxt(.Rows(iLoop).Item("dictCat1_id").ToString.Trim, 1), psStaff, "", ""), True, "", "tcma") = False Then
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
                            If dbDict1.bExNonQuery(clsSQL.updateDict2(.Rows(iLoop), sRelTxt(.Rows(iLoop).Item("dictCat1_id").ToString.Trim, 1), psStaff, "", ""), True, "", "tcma") = False Then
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
                            .Rows(iLoop).RejectChanges()
                            ' Category 3 deletes, including those cascaded from this row, are
                            ' written before this Category 2 row is deleted.
                            If SaveDict3(psStaff, True) = False Then Return False   ' cascade delete level 1 chanined table
                            If dbDict1.bExNonQuery(clsSQL.deleteDict2(.Rows(iLoop).Item("dictCat2_id").ToString), True, "", "tcma") = False Then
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
                            End If             ' delete its own row
                    End Select
                Next
            End With

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lowest level. After validateDict3ID, inserts and updates use sRelTxt at level 2, which gives
    ''' the treatment text under a diagnosis tab, and a delete needs no cascade. It is called in
    ''' full from saveDict and with deletes only from SaveDict2 before each Category 2 delete.
    ''' </summary>
    Private Function SaveDict3(ByVal psStaff As String, Optional ByVal pbDeletesOnly As Boolean = False)
        Try
            validateDict3ID()

            With IIf(dbDict3.DataTable.GetChanges Is Nothing, New DataTable, dbDict3.DataTable.GetChanges)
                For iLoop As Integer = 0 To .Rows.Count - 1
                    If pbDeletesOnly AndAlso .Rows(iLoop).RowState <> DataRowState.Deleted Then Continue For
                    Select Case .Rows(iLoop).RowState
                        Case DataRowState.Added
                            If dbDict1.bExNonQuery(clsSQL.insertDict3(.Rows(iLoop), sRelTxt(.Rows(iLoop).Item("dictCat2_id").ToString.Trim, 2), psStaff, "", ""), True, "", "tcma") = False Then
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
                            If dbDict1.bExNonQuery(clsSQL.updateDict3(.Rows(iLoop), sRelTxt(.Rows(iLoop).Item("dictCat2_id").ToString.Trim, 2), psStaff, "", ""), True, "", "tcma") = False Then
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
                            .Rows(iLoop).RejectChanges()
                            If dbDict1.bExNonQuery(clsSQL.deleteDict3(.Rows(iLoop).Item("dictCat3_id").ToString), True, "", "tcma") = False Then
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
                            End If             ' delete its own row
                    End Select
                Next
            End With

            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reports whether any holder has pending in-memory changes. By default the disease-group and
    ''' three category levels are checked; pbType True adds the set and tab levels, the same scope
    ''' as in saveDict and reloadDictionary. Or evaluates every operand, so each DataSet is read. An
    ''' exception goes to EL.errLog and False is returned, the same result as no changes.
    ''' </summary>
    Public Function bHasChange(Optional ByVal pbType As Boolean = False) As Boolean

        Try
            If pbType = False Then
                Return (dbDictIllGrp.DataSet.HasChanges Or dbDict1.DataSet.HasChanges Or dbDict2.DataSet.HasChanges Or dbDict3.DataSet.HasChanges)   '*** Add dbDictIllGrp changes on 13 @ Aug @ 2006 ***
            Else
                Return (dbDictSet.DataSet.HasChanges Or dbDictTab.DataSet.HasChanges Or dbDictIllGrp.DataSet.HasChanges Or dbDict1.DataSet.HasChanges Or dbDict2.DataSet.HasChanges Or dbDict3.DataSet.HasChanges)   '*** Add dbDictIllGrp changes on 13 @ Aug @ 2006 ***
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        End Try
    End Function
#Region "Process : Dict Set"
    ''' <summary>
    ''' Adds a set row in memory. The id comes from clsDM.sMaxItemID over the loaded table and the
    ''' order from clsDM.iMaxItemOrder with no parent column, so the order is taken over all sets.
    ''' An empty id shows a cannot-add message and returns False with nothing added. At save time
    ''' validateDictSetID compares the id with the database maximum and moves it up when needed.
    ''' </summary>
    Private Function addDictSet(ByVal psItem As String, ByVal pdt As DataTable) As Boolean
        Dim sID As String = ""
        Dim dtrRow As DataRow = Nothing

        Try
            sID = clsDM.sMaxItemID(pdt, "dictSet_id")
            If sID <> "" Then
                dtrRow = pdt.NewRow
                dtrRow("dictSet_id") = sID
                dtrRow("dictSet_order") = clsDM.iMaxItemOrder(pdt, "dictSet_order", "", "")
                dtrRow("dictSet_content") = psItem.Trim
                pdt.Rows.Add(dtrRow)
                addDictSet = True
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
                addDictSet = False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            addDictSet = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a set and its whole subtree in memory. Its tabs are found by filtering the tab
    ''' table's DefaultView; each is passed to delDictTab by id, so its Category 1, 2 and 3 rows and
    ''' links are deleted first, and then the tab row itself. The loop runs backwards because a
    ''' deleted row leaves the filtered view, which would shift the positions still to be visited.
    ''' Finally the set row is deleted and the rest renumbered.
    ''' </summary>
    Private Sub delDictSet(ByVal piRowIndex As Integer, ByVal pdv As DataView)
        Try
            With dbDictTab.DataTable.DefaultView
                .RowFilter = "dictSet_id = " & pdv(piRowIndex)("dictSet_id").ToString
                For iLoop As Integer = .Count - 1 To 0 Step -1
                    delDictTab(0, Nothing, .Item(iLoop)("dictTab_id").ToString)
                    .Delete(iLoop)
                Next
                ' The filter is cleared so the tab table's DefaultView is left unfiltered for the
                ' next method that filters it.
                .RowFilter = ""
            End With
            pdv.Delete(piRowIndex)
            ' Example: orders 0, 1, 2, 3 with the row at position 1 deleted become 0, 1, 2. The
            ' numbers follow view position, so the view's sort decides the new order.
            For iLoop As Integer = 0 To pdv.Count - 1
                pdv(iLoop)("dictSet_order") = iLoop
                pdv(iLoop).EndEdit()
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Adds a tab in memory under psSetID, with its order computed by iMaxItemOrder among that
    ''' set's tabs and the trimmed rel text stored on the row. sRelTxt later reads this rel text for
    ''' the tab's Category 1, 2 and 3 rows. An empty id shows the cannot-add message and returns
    ''' False.
    ''' </summary>
    Private Function addDictTab(ByVal psSetID As String, ByVal psRelTxt As String, ByVal psItem As String, ByVal pdt As DataTable) As Boolean
        Dim sID As String = ""
        Dim dtrRow As DataRow = Nothing

        Try
            sID = clsDM.sMaxItemID(pdt, "dictTab_id")
            If sID <> "" Then
                dtrRow = pdt.NewRow
                dtrRow("dictTab_id") = sID
                dtrRow("dictSet_id") = psSetID
                dtrRow("dictTab_order") = clsDM.iMaxItemOrder(pdt, "dictTab_order", "dictSet_id", psSetID)
                dtrRow("dictTab_content") = psItem.Trim
                dtrRow("dictTab_rel_txt") = psRelTxt.Trim
                pdt.Rows.Add(dtrRow)
                addDictTab = True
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
                addDictTab = False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            addDictTab = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes a tab's Category 1 rows, and through delDict1 their lower levels and links, then the
    ''' tab itself. It is called two ways: from the grid with pdv and a row index, which also
    ''' deletes and renumbers the tab row; or from delDictSet with pdv Nothing and psDictTabID, in
    ''' which case delDictSet deletes the tab row and nothing is renumbered here.
    ''' </summary>
    Private Sub delDictTab(ByVal piRowIndex As Integer, ByVal pdv As DataView, Optional ByVal psDictTabID As String = "")
        Try
            With dbDict1.DataTable.DefaultView
                If psDictTabID = "" Then
                    .RowFilter = "dictTab_id = " & pdv(piRowIndex)("dictTab_id").ToString
                Else
                    .RowFilter = "dictTab_id = " & psDictTabID
                End If
                For iLoop As Integer = .Count - 1 To 0 Step -1
                    delDict1(0, Nothing, .Item(iLoop)("dictCat1_id").ToString)
                    .Delete(iLoop)
                Next
                .RowFilter = ""
            End With
            If pdv IsNot Nothing Then
                pdv.Delete(piRowIndex)
                For iLoop As Integer = 0 To pdv.Count - 1
                    pdv(iLoop)("dictTab_order") = iLoop
                    pdv(iLoop).EndEdit()
                Next
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Shared rename for sets and tabs: psTableAbbr picks the content column, and for dictTab the
    ''' rel text is replaced as well, both trimmed. EndEdit commits the DataRowView edit, so the row
    ''' is Modified when GetChanges runs at save time.
    ''' </summary>
    Private Sub editDictSetTab(ByVal piRowIndex As Integer, ByVal psItem As String, ByVal pdv As DataView, ByVal psTableAbbr As String, Optional ByVal psRelTxt As String = "")
        Try
            pdv(piRowIndex)(psTableAbbr & "_content") = psItem.Trim
            If psTableAbbr = "dictTab" Then pdv(piRowIndex)("dictTab_rel_txt") = psRelTxt.Trim
            pdv(piRowIndex).EndEdit()
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Adds a group to the grid's distinct table only, ordered after the tab's existing groups by
    ''' iMaxItemOrder; no Category 1 link is created. An exception goes to EL.errLog and returns
    ''' False.
    ''' </summary>
    Private Function addDictIllGrp(ByVal psTabID As String, ByVal psItem As String, ByVal pdt As DataTable) As Boolean
        Dim drItem As DataRow = Nothing

        Try
            drItem = pdt.NewRow
            drItem("dictTab_id") = psTabID
            drItem("dictIllGrp_order") = clsDM.iMaxItemOrder(pdt, "dictIllGrp_order", "dictTab_id", psTabID)
            drItem("dictIllGrp_content") = psItem.Trim
            pdt.Rows.Add(drItem)
            addDictIllGrp = True
        Catch ex As Exception
            EL.errLog(ex, "")
            addDictIllGrp = False
        End Try
    End Function

    ''' <summary>
    ''' Renames a group. Every link row whose tab and old content match the grid row takes the new
    ''' trimmed text, then the grid row itself does. The link rows are selected before the grid row
    ''' changes, because the match uses the old content.
    ''' </summary>
    Private Sub editDictIllGrp(ByVal piRowIndex As Integer, ByVal psItem As String, ByVal pdv As DataView)
        Dim drIllGrp(), dr As DataRow

        Try
            drIllGrp = dbDictIllGrp.DataTable.Select("dictTab_id = " & pdv(piRowIndex)("dictTab_id").ToString.Trim & " AND dictIllGrp_content = '" & pdv(piRowIndex)("dictIllGrp_content").ToString.Trim.Replace("'", "''") & "'")
            For Each dr In drIllGrp
                dr("dictIllGrp_content") = psItem.Trim
                dr.EndEdit()
            Next
            pdv(piRowIndex)("dictIllGrp_content") = psItem.Trim
            pdv(piRowIndex).EndEdit()
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a group together with the Category 1 items linked to it. The link view is filtered
    ''' to the group; for each link, the Category 1 row with that id is cascaded through delDict1,
    ''' which also deletes that item's links, and then deleted. After the grid row is removed, the
    ''' remaining groups are renumbered by grid position and each new order is copied to every link
    ''' row of its group.
    ''' </summary>
    Private Sub delDictIllGrp(ByVal piRowIndex As Integer, ByVal pdv As DataView)
        Dim drIllGrp(), dr As DataRow

        Try
            dbDictIllGrp.DataView.RowFilter = "dictTab_id = " & pdv(piRowIndex)("dictTab_id").ToString.Trim & " AND dictIllGrp_content = '" & pdv(piRowIndex)("dictIllGrp_content").ToString.Trim.Replace("'", "''") & "'"

            ' Deleting a link row removes it from views that show current rows, so walking
            ' backwards keeps the positions not yet visited in place.
            For iLoop As Integer = dbDictIllGrp.DataView.Count - 1 To 0 Step -1
                With dbDict1.DataTable.DefaultView
                    .RowFilter = "dictCat1_id = " & dbDictIllGrp.DataView(iLoop)("dictCat1_id").ToString.Trim
                    For iLoopDict1 As Integer = .Count - 1 To 0 Step -1
                        delDict1(0, Nothing, .Item(iLoopDict1)("dictCat1_id").ToString)
                        .Delete(iLoopDict1)
                    Next
                    .RowFilter = ""
                End With
            Next
            dbDictIllGrp.DataView.RowFilter = ""
            pdv.Delete(piRowIndex)

            For iLoop As Integer = 0 To pdv.Count - 1
                pdv(iLoop)("dictIllGrp_order") = iLoop
                pdv(iLoop).EndEdit()
                ' Link rows are matched on tab and content, which renumbering leaves unchanged.
                ' Example: groups at 0, 1, 2 with the middle one deleted: the last becomes 1 in
                ' the grid, and its link rows are set to 1 as well.
                drIllGrp = dbDictIllGrp.DataTable.Select("dictTab_id = " & pdv(iLoop)("dictTab_id").ToString.Trim & " AND dictIllGrp_content = '" & pdv(iLoop)("dictIllGrp_content").ToString.Trim.Replace("'", "''") & "'")
                For Each dr In drIllGrp
                    dr("dictIllGrp_order") = pdv(iLoop)("dictIllGrp_order").ToString.Trim
                    dr.EndEdit()
                Next
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

#Region "Process : Dict 1"
    ''' <summary>
    ''' Adds a Category 1 item in memory under psTabID, with id, order, pinyin and stroke count from
    ''' clsDM. When pbIllGrp is True it then adds a link row to the group at piDictIllGrpRowIndex of
    ''' pdvDictIllGrp, carrying the new id. At save time SaveDict1 writes the link after its
    ''' Category 1 inserts. An empty id shows the cannot-add message and returns False.
    ''' </summary>
    Private Function addDict1(ByVal psTabID As String, ByVal psItem As String, ByVal pdt As DataTable, ByVal piDictIllGrpRowIndex As Integer, ByVal pdvDictIllGrp As DataView, Optional ByVal pbIllGrp As Boolean = False) As Boolean
        Dim sID As String = ""
        Dim dtrRow As DataRow = Nothing

        Try
            sID = clsDM.sMaxItemID(dbDict1.DataTable, "dictCat1_id")
            If sID <> "" Then
                dtrRow = pdt.NewRow
                dtrRow("dictCat1_id") = sID
                dtrRow("dictTab_id") = psTabID
                dtrRow("dictCat1_order") = clsDM.iMaxItemOrder(dbDict1.DataTable, "dictCat1_order", "dictTab_id", psTabID)
                dtrRow("dictCat1_content") = psItem.Trim
                dtrRow("dictCat1_pinyin") = clsDM.sItemPinyin(psItem.Trim)
                dtrRow("dictCat1_stk_no") = clsDM.iItemStroke(psItem.Trim)
                pdt.Rows.Add(dtrRow)

                If pbIllGrp Then addDictIllGrpDict1(piDictIllGrpRowIndex, sID, pdvDictIllGrp)

                addDict1 = True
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
                addDict1 = False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            addDict1 = False
        End Try
    End Function

    ''' <summary>
    ''' Creates one link row by copying tab id, order and content from the group's grid row and
    ''' setting dictCat1_id to the new item. This is the path by which a group added only to the
    ''' grid table first reaches the link table.
    ''' </summary>
    Private Sub addDictIllGrpDict1(ByVal piRowIndex As Integer, ByVal psDictID As String, ByVal pdv As DataView)
        Dim drItem As DataRow = Nothing

        Try
            With pdv
                drItem = dbDictIllGrp.DataTable.NewRow
                drItem("dictTab_id") = .Item(piRowIndex)("dictTab_id").ToString.Trim
                drItem("dictIllGrp_order") = .Item(piRowIndex)("dictIllGrp_order").ToString.Trim
                drItem("dictIllGrp_content") = .Item(piRowIndex)("dictIllGrp_content").ToString.Trim
                drItem("dictCat1_id") = psDictID
                dbDictIllGrp.DataTable.Rows.Add(drItem)
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Cascades one Category 1 item: its disease-group links are deleted, then each Category 2
    ''' child through delDict2, which removes that child's Category 3 rows, followed by the Category
    ''' 2 row itself. With pdv given, the item row is then deleted and the remaining items
    ''' renumbered; with psDict1ID, the caller deletes the item row.
    ''' </summary>
    Private Sub delDict1(ByVal piRowIndex As Integer, ByVal pdv As DataView, Optional ByVal psDict1ID As String = "")
        Try
            With dbDict2.DataTable.DefaultView
                If psDict1ID = "" Then
                    .RowFilter = "dictCat1_id = " & pdv(piRowIndex)("dictCat1_id").ToString
                    delDictIllGrpDict1(pdv(piRowIndex)("dictCat1_id").ToString)  ' *** Add on 13 @ Aug @ 2006 ***
                Else
                    .RowFilter = "dictCat1_id = " & psDict1ID

                    delDictIllGrpDict1(psDict1ID)  ' *** Add on 13 @ Aug @ 2006 ***
                End If
                For iLoop As Integer = .Count - 1 To 0 Step -1
                    delDict2(0, Nothing, .Item(iLoop)("dictCat2_id").ToString)
                    .Delete(iLoop)
                Next
                .RowFilter = ""
            End With
            If pdv IsNot Nothing Then
                pdv.Delete(piRowIndex)
                For iLoop As Integer = 0 To pdv.Count - 1
                    pdv(iLoop)("dictCat1_order") = iLoop
                    pdv(iLoop).EndEdit()
                Next
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes every link row naming this Category 1 id, whichever group it belongs to, walking the
    ''' filtered DefaultView backwards, and clears the filter afterwards.
    ''' </summary>
    Private Sub delDictIllGrpDict1(ByVal psDictID As String)   ' *** Add on 13 @ Aug @ 2006 ***
        Try
            With dbDictIllGrp.DataTable.DefaultView
                .RowFilter = "dictCat1_id = " & psDictID & ""

                For iLoop As Integer = .Count - 1 To 0 Step -1
                    .Delete(iLoop)
                Next
                .RowFilter = ""
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
#End Region

#Region "Process : Dict 2"
    ''' <summary>
    ''' Adds a Category 2 item under psDict1ID. Id and order come from the loaded Category 2 table,
    ''' with the order counted among the children of that parent, and pinyin and stroke count from
    ''' clsDM.
    ''' </summary>
    Private Function addDict2(ByVal psDict1ID As String, ByVal psItem As String, ByVal pdt As DataTable) As Boolean
        Dim sID As String = ""
        Dim dtrRow As DataRow = Nothing

        Try
            sID = clsDM.sMaxItemID(dbDict2.DataTable, "dictCat2_id")
            If sID <> "" Then
                dtrRow = pdt.NewRow
                dtrRow("dictCat2_id") = sID
                dtrRow("dictCat1_id") = psDict1ID
                dtrRow("dictCat2_order") = clsDM.iMaxItemOrder(dbDict2.DataTable, "dictCat2_order", "dictCat1_id", psDict1ID)
                dtrRow("dictCat2_content") = psItem.Trim
                dtrRow("dictCat2_pinyin") = clsDM.sItemPinyin(psItem.Trim)
                dtrRow("dictCat2_stk_no") = clsDM.iItemStroke(psItem.Trim)
                pdt.Rows.Add(dtrRow)
                addDict2 = True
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
                addDict2 = False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            addDict2 = False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the Category 3 rows under one Category 2 item, then, with pdv given, the item itself
    ''' followed by a renumber. delDict1 calls it with psDict2ID and pdv Nothing, and deletes the
    ''' Category 2 row itself.
    ''' </summary>
    Private Sub delDict2(ByVal piRowIndex As Integer, ByVal pdv As DataView, Optional ByVal psDict2ID As String = "")
        Try
            With dbDict3.DataTable.DefaultView
                If psDict2ID = "" Then
                    .RowFilter = "dictCat2_id = " & pdv(piRowIndex)("dictCat2_id").ToString
                Else
                    .RowFilter = "dictCat2_id = " & psDict2ID
                End If
                For iLoop As Integer = .Count - 1 To 0 Step -1
                    .Delete(iLoop)
                Next
                .RowFilter = ""
            End With
            If pdv IsNot Nothing Then
                pdv.Delete(piRowIndex)
                For iLoop As Integer = 0 To pdv.Count - 1
                    pdv(iLoop)("dictCat2_order") = iLoop
                    pdv(iLoop).EndEdit()
                Next
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
#End Region

#Region "Process : Dict 3"
    ''' <summary>
    ''' Adds a Category 3 item under psDict2ID in the same way, with the order counted among that
    ''' parent's children.
    ''' </summary>
    Private Function addDict3(ByVal psDict2ID As String, ByVal psItem As String, ByVal pdt As DataTable) As Boolean
        Dim sID As String = ""
        Dim dtrRow As DataRow = Nothing

        Try
            sID = clsDM.sMaxItemID(dbDict3.DataTable, "dictCat3_id")
            If sID <> "" Then
                dtrRow = pdt.NewRow
                dtrRow("dictCat3_id") = sID
                dtrRow("dictCat2_id") = psDict2ID
                dtrRow("dictCat3_order") = clsDM.iMaxItemOrder(dbDict3.DataTable, "dictCat3_order", "dictCat2_id", psDict2ID)
                dtrRow("dictCat3_content") = psItem.Trim
                dtrRow("dictCat3_pinyin") = clsDM.sItemPinyin(psItem.Trim)
                dtrRow("dictCat3_stk_no") = clsDM.iItemStroke(psItem.Trim)
                pdt.Rows.Add(dtrRow)
                addDict3 = True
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
                addDict3 = False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            addDict3 = False
        End Try
    End Function

    ''' <summary>
    ''' Shared rename for the three category levels: content, pinyin and stroke count are all
    ''' rewritten from the trimmed text, so pinyin and stroke count follow the current content, and
    ''' EndEdit makes the row Modified.
    ''' </summary>
    Private Sub editDictItem(ByVal piRowIndex As Integer, ByVal psItem As String, ByVal pdv As DataView, ByVal psTableAbbr As String)
        Try
            pdv(piRowIndex)(psTableAbbr & "_content") = psItem.Trim
            pdv(piRowIndex)(psTableAbbr & "_pinyin") = clsDM.sItemPinyin(psItem.Trim)
            pdv(piRowIndex)(psTableAbbr & "_stk_no") = clsDM.iItemStroke(psItem.Trim)
            pdv(piRowIndex).EndEdit()
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Deletes one Category 3 row from the grid view and renumbers the rest by position; nothing
    ''' lies below it to cascade.
    ''' </summary>
    Private Sub delDict3(ByVal piRowIndex As Integer, ByVal pdv As DataView)
        Try
            pdv.Delete(piRowIndex)
            For iLoop As Integer = 0 To pdv.Count - 1
                pdv(iLoop)("dictCat3_order") = iLoop
                pdv(iLoop).EndEdit()
            Next
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
#End Region

#Region "Validate ID : Dictionary Set Tab - 1 : 2 : 3"
    ''' <summary>
    ''' Before set rows are inserted, moves the ids of added sets above the largest id in the
    ''' database while keeping their spacing. Example: database maximum 40 and added ids 38 and 39
    ''' give an offset of 40 - 38 + 1 = 3, so they become 41 and 42. Tabs pointing at an added set
    ''' move with it. Nothing moves when there are no added rows, when the maximum is below the
    ''' smallest added id, or when either value fails to parse as an integer.
    ''' </summary>
    Private Sub validateDictSetID()
        Dim drD1() As DataRow = Nothing
        Dim dbMaxID As New DLL_Connection.clsDB
        Dim sFetchData_MaxID As String = ""
        Dim sFetchData_FirstRowsID As String = ""

        Try
            dbDictSet.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            ' Exit Sub inside the Try still runs the Finally block, which resets this view.
            If dbDictSet.DataTable.DefaultView.Count = 0 Then Exit Sub

            ' The maximum is read through a fresh local clsDB, not dbDict1, using the table and id
            ' column names passed to clsSQL.fetchMaxID.
            sFetchData_MaxID = dbMaxID.sExReader(clsSQL.fetchMaxID("dictionary_set", "dictSet_id", ""), "ID")

            With dbDictSet.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "dictSet_id"
                If .Count = 0 Then Exit Sub
                sFetchData_FirstRowsID = .Item(0)("dictSet_id").ToString
            End With

            ' And evaluates both TryParse calls. The literal 0 is passed ByRef, so the parsed
            ' value is discarded and CInt parses the texts again below.
            If Integer.TryParse(sFetchData_MaxID, 0) And Integer.TryParse(sFetchData_FirstRowsID, 0) Then
                If CInt(sFetchData_MaxID) < CInt(sFetchData_FirstRowsID) Then Exit Sub
            Else
                Exit Sub
            End If

            With dbDictSet.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                ' The highest id moves first, and each shifted id lands above every id not yet
                ' shifted, so no two added rows share an id at any step. Shifted rows also stay at
                ' the top of the re-sorted view, so index iLoop still reaches the next unshifted
                ' row.
                .Sort = "dictSet_id DESC"
                For iLoop As Integer = 0 To .Count - 1
                    ' Child rows are matched on the set's old id, so they are moved before the
                    ' set's own id changes; in the other order the Select would no longer find
                    ' them.
                    drD1 = dbDictTab.DataTable.Select("dictSet_id = " & .Item(iLoop)("dictSet_id").ToString)
                    For iLoop2 As Integer = 0 To drD1.Length - 1
                        drD1(iLoop2)("dictSet_id") = CInt(.Item(iLoop)("dictSet_id")) + (CInt(sFetchData_MaxID) - CInt(sFetchData_FirstRowsID)) + 1
                    Next
                    .Item(iLoop)("dictSet_id") = CInt(.Item(iLoop)("dictSet_id")) + (CInt(sFetchData_MaxID) - CInt(sFetchData_FirstRowsID)) + 1
                Next
            End With

        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            ' The Finally returns the DefaultView to all current rows with no filter or sort,
            ' whatever it held before the call.
            dbDictSet.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbDictSet.DataTable.DefaultView.RowFilter = ""
            dbDictSet.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Same shift for added tabs, run from SaveDictTab before each GetChanges copy. Because
    ''' validateDictSetID runs first in saveDict, tabs of new sets already carry their set's final
    ''' id when this runs.
    ''' </summary>
    Private Sub validateDictTabID()
        Dim drD1() As DataRow = Nothing
        Dim dbMaxID As New DLL_Connection.clsDB
        Dim sFetchData_MaxID As String = ""
        Dim sFetchData_FirstRowsID As String = ""

        Try
            dbDictTab.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbDictTab.DataTable.DefaultView.Count = 0 Then Exit Sub

            sFetchData_MaxID = dbMaxID.sExReader(clsSQL.fetchMaxID("dictionary_tab", "dictTab_id", ""), "ID")

            With dbDictTab.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "dictTab_id"
                If .Count = 0 Then Exit Sub
                sFetchData_FirstRowsID = .Item(0)("dictTab_id").ToString
            End With

            If Integer.TryParse(sFetchData_MaxID, 0) And Integer.TryParse(sFetchData_FirstRowsID, 0) Then
                If CInt(sFetchData_MaxID) < CInt(sFetchData_FirstRowsID) Then Exit Sub
            Else
                Exit Sub
            End If

            With dbDictTab.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "dictTab_id DESC"
                For iLoop As Integer = 0 To .Count - 1
                    ' Category 1 rows and the disease-group links move with the tab.
                    drD1 = dbDict1.DataTable.Select("dictTab_id = " & .Item(iLoop)("dictTab_id").ToString).Concat(dbDictIllGrp.DataTable.Select("dictTab_id = " & .Item(iLoop)("dictTab_id").ToString)).ToArray
                    For iLoop2 As Integer = 0 To drD1.Length - 1
                        drD1(iLoop2)("dictTab_id") = CInt(.Item(iLoop)("dictTab_id")) + (CInt(sFetchData_MaxID) - CInt(sFetchData_FirstRowsID)) + 1
                    Next
                    .Item(iLoop)("dictTab_id") = CInt(.Item(iLoop)("dictTab_id")) + (CInt(sFetchData_MaxID) - CInt(sFetchData_FirstRowsID)) + 1
                Next
            End With

        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            dbDictTab.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbDictTab.DataTable.DefaultView.RowFilter = ""
            dbDictTab.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Same shift for added Category 1 items, run from SaveDict1 before its GetChanges copy.
    ''' Example: database maximum 100 and added ids 95 and 97 give an offset of 6, so they become
    ''' 101 and 103, and their Category 2 rows and links follow.
    ''' </summary>
    Private Sub validateDict1ID()
        Dim drD1() As DataRow = Nothing
        Dim dbMaxID As New DLL_Connection.clsDB
        Dim sFetchData_MaxID As String = ""
        Dim sFetchData_FirstRowsID As String = ""

        Try
            dbDict1.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbDict1.DataTable.DefaultView.Count = 0 Then Exit Sub

            sFetchData_MaxID = dbMaxID.sExReader(clsSQL.fetchMaxID("dictionary_catagory_1", "dictCat1_id", ""), "ID")

            With dbDict1.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "dictCat1_id"
                If .Count = 0 Then Exit Sub
                sFetchData_FirstRowsID = .Item(0)("dictCat1_id").ToString
            End With

            If Integer.TryParse(sFetchData_MaxID, 0) And Integer.TryParse(sFetchData_FirstRowsID, 0) Then
                If CInt(sFetchData_MaxID) < CInt(sFetchData_FirstRowsID) Then Exit Sub
            Else
                Exit Sub
            End If

            With dbDict1.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "dictCat1_id DESC"
                For iLoop As Integer = 0 To .Count - 1
                    ' Category 2 rows and disease-group links still carry the old Category 1 id
                    ' here. They are matched and moved before the parent id changes; in the other
                    ' order the Select would no longer find them.
                    drD1 = dbDict2.DataTable.Select("dictCat1_id = " & .Item(iLoop)("dictCat1_id").ToString).Concat(dbDictIllGrp.DataTable.Select("dictCat1_id = " & .Item(iLoop)("dictCat1_id").ToString)).ToArray
                    For iLoop2 As Integer = 0 To drD1.Length - 1
                        drD1(iLoop2)("dictCat1_id") = CInt(.Item(iLoop)("dictCat1_id")) + (CInt(sFetchData_MaxID) - CInt(sFetchData_FirstRowsID)) + 1
                    Next
                    .Item(iLoop)("dictCat1_id") = CInt(.Item(iLoop)("dictCat1_id")) + (CInt(sFetchData_MaxID) - CInt(sFetchData_FirstRowsID)) + 1
                Next
            End With

        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            dbDict1.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbDict1.DataTable.DefaultView.RowFilter = ""
            dbDict1.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Same shift for added Category 2 items, run from SaveDict2; Category 3 rows under each
    ''' shifted item are given the new id first.
    ''' </summary>
    Private Sub validateDict2ID()
        Dim drD2() As DataRow = Nothing
        Dim dbMaxID As New DLL_Connection.clsDB
        Dim sFetchData_MaxID As String = ""
        Dim sFetchData_FirstRowsID As String = ""

        Try
            dbDict2.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbDict2.DataTable.DefaultView.Count = 0 Then Exit Sub

            sFetchData_MaxID = dbMaxID.sExReader(clsSQL.fetchMaxID("dictionary_catagory_2", "dictCat2_id", ""), "ID")

            With dbDict2.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "dictCat2_id"
                If .Count = 0 Then Exit Sub
                sFetchData_FirstRowsID = .Item(0)("dictCat2_id").ToString
            End With

            If Integer.TryParse(sFetchData_MaxID, 0) And Integer.TryParse(sFetchData_FirstRowsID, 0) Then
                If CInt(sFetchData_MaxID) < CInt(sFetchData_FirstRowsID) Then Exit Sub
            Else
                Exit Sub
            End If

            With dbDict2.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "dictCat2_id DESC"
                For iLoop As Integer = 0 To .Count - 1
                    drD2 = dbDict3.DataTable.Select("dictCat2_id = " & .Item(iLoop)("dictCat2_id").ToString)
                    For iLoop2 As Integer = 0 To drD2.Length - 1
                        drD2(iLoop2)("dictCat2_id") = CInt(.Item(iLoop)("dictCat2_id")) + (CInt(sFetchData_MaxID) - CInt(sFetchData_FirstRowsID)) + 1
                    Next
                    .Item(iLoop)("dictCat2_id") = CInt(.Item(iLoop)("dictCat2_id")) + (CInt(sFetchData_MaxID) - CInt(sFetchData_FirstRowsID)) + 1
                Next
            End With
        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            dbDict2.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbDict2.DataTable.DefaultView.RowFilter = ""
            dbDict2.DataTable.DefaultView.Sort = ""
        End Try
    End Sub

    ''' <summary>
    ''' Same shift for added Category 3 items. There is no lower level, so only the added rows' own
    ''' ids change.
    ''' </summary>
    Private Sub validateDict3ID()
        Dim dbMaxID As New DLL_Connection.clsDB
        Dim sFetchData_MaxID As String = ""
        Dim sFetchData_FirstRowsID As String = ""

        Try
            dbDict3.DataTable.DefaultView.RowStateFilter = DataViewRowState.Added
            If dbDict3.DataTable.DefaultView.Count = 0 Then Exit Sub

            sFetchData_MaxID = dbMaxID.sExReader(clsSQL.fetchMaxID("dictionary_catagory_3", "dictCat3_id", ""), "ID")

            With dbDict3.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "dictCat3_id"
                If .Count = 0 Then Exit Sub
                sFetchData_FirstRowsID = .Item(0)("dictCat3_id").ToString
            End With

            If Integer.TryParse(sFetchData_MaxID, 0) And Integer.TryParse(sFetchData_FirstRowsID, 0) Then
                If CInt(sFetchData_MaxID) < CInt(sFetchData_FirstRowsID) Then Exit Sub
            Else
                Exit Sub
            End If

            With dbDict3.DataTable.DefaultView
                .RowStateFilter = DataViewRowState.Added
                .Sort = "dictCat3_id DESC"
                For iLoop As Integer = 0 To .Count - 1
                    .Item(iLoop)("dictCat3_id") = CInt(.Item(iLoop)("dictCat3_id")) + (CInt(sFetchData_MaxID) - CInt(sFetchData_FirstRowsID)) + 1
                Next
            End With

        Catch ex As Exception
            EL.errLog(ex, "")
        Finally
            dbDict3.DataTable.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
            dbDict3.DataTable.DefaultView.RowFilter = ""
            dbDict3.DataTable.DefaultView.Sort = ""
        End Try
    End Sub
#End Region

    ''' <summary>
    ''' Derives the rel text stored on a row from its tab. piDict 0 reads psID as a tab id, 1 as a
    ''' Category 1 id and 2 as a Category 2 id, walking up to the tab through the loaded tables.
    ''' Under a tab whose rel text is 病名 or Diagnosis, level 0 keeps it, level 1 gives the syndrome
    ''' text and level 2 the treatment text in the current language; any other tab's text is
    ''' returned as stored. Example: msLang en and a Category 2 id whose tab holds Diagnosis return
    ''' Treatment.
    ''' </summary>
    Private Function sRelTxt(ByVal psID As String, ByVal piDict As Integer) As String
        Dim drD1(), drDT(), drD2() As DataRow
        Dim sTabRelTxt As String = ""

        Try
            Select Case piDict
                Case 0
                    drDT = dbDictTab.DataTable.Select("dictTab_id = " & psID & "")
                Case 1
                    drD1 = dbDict1.DataTable.Select("dictCat1_id = " & psID & "")
                    If drD1.Length > 0 Then
                        drDT = dbDictTab.DataTable.Select("dictTab_id = " & drD1(0)("dictTab_id").ToString.Trim & "")
                    Else
                        ' When the parent row is not found, the lookup uses the tab row with
                        ' dictTab_id 9; if that row is absent as well, the result is 備註.
                        drDT = dbDictTab.DataTable.Select("dictTab_id = 9")
                    End If
                Case 2
                    drD2 = dbDict2.DataTable.Select("dictCat2_id = " & psID & "")
                    If drD2.Length > 0 Then
                        drD1 = dbDict1.DataTable.Select("dictCat1_id = " & drD2(0)("dictCat1_id").ToString.Trim & "")
                        If drD1.Length > 0 Then
                            drDT = dbDictTab.DataTable.Select("dictTab_id = " & drD1(0)("dictTab_id").ToString.Trim & "")
                        Else
                            drDT = dbDictTab.DataTable.Select("dictTab_id = 9")
                        End If
                    Else
                        drDT = dbDictTab.DataTable.Select("dictTab_id = 9")
                    End If

            End Select

            ' For a piDict other than 0, 1 or 2, drDT is never assigned, so reading Length throws
            ' and the Catch returns 備註.
            If drDT.Length > 0 Then
                sTabRelTxt = drDT(0).Item("dictTab_rel_txt").ToString.Trim
                ' The tab's trimmed rel text is compared as stored, so only the form 病名, shared by
                ' tc and sc, and the en form Diagnosis switch the lower levels.
                If sTabRelTxt = "病名" Or sTabRelTxt = "Diagnosis" Then
                    Select Case piDict
                        Case 0
                            Return sTabRelTxt
                        Case 1
                            Select Case msLang
                                Case "tc"
                                    Return "證型"
                                Case "sc"
                                    Return "证型"
                                Case "en"
                                    Return "Syndrome"
                                Case Else
                                    Return "證型"
                            End Select
                        Case 2
                            Select Case msLang
                                Case "tc"
                                    Return "治則治法"
                                Case "sc"
                                    Return "治则治法"
                                Case "en"
                                    Return "Treatment"
                                Case Else
                                    Return "治則治法"
                            End Select
                        Case Else
                            Return sTabRelTxt
                    End Select
                Else
                    Return sTabRelTxt
                End If
            Else
                Return "備註"
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return "備註"
        End Try
    End Function

    ''' <summary>
    ''' Calls updateDataSet on the link holder, then rebuilds the distinct group table and a new
    ''' order-sorted view, as fetchDictIllGrp does. A group that exists only in dtDictIllGrp, with
    ''' no link row, is not carried into the rebuilt table.
    ''' </summary>
    Private Sub reloadDictIllGrp()   ' *** Add on 13 @ Aug @ 2006 ***
        Try
            dbDictIllGrp.updateDataSet()

            dtDictIllGrp = dbDictIllGrp.DataView.ToTable(True, "dictTab_id", "dictIllGrp_content", "dictIllGrp_order")
            dvDictIllGrp = New DataView(dtDictIllGrp)
            dvDictIllGrp.Sort = "dictIllGrp_order"
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub
    ''' <summary>
    ''' Renumbers psOrderCol from 0 within each parent value, following the existing order. Rows
    ''' holding -1 keep it and take no number. Example: orders 4, -1, 9 under one parent become 0,
    ''' -1, 1. Without a parent column every row is numbered in table order, -1 rows included and
    ''' deleted rows passed over. It works on pdv.Table, so the view's filter is ignored.
    ''' </summary>
    Public Sub autoUpdateDictOrder(ByVal pdv As DataView, ByVal psParentCol As String, ByVal psOrderCol As String)
        Dim iOrderStart As Integer = 0
        If Not String.IsNullOrEmpty(psParentCol) Then
            ' Distinct parent values come from a copy's DefaultView, which leaves out deleted
            ' rows, and are sorted by the parent column.
            Dim dtParentCol As DataTable = pdv.Table.Copy.DefaultView.ToTable(True, psParentCol)
            Dim drParentCol() As DataRow = dtParentCol.Select("1=1", psParentCol)
            For Each drR As DataRow In drParentCol
                iOrderStart = 0
                ' Select returns no deleted rows and sorts the parent's rows by the current order
                ' column, so renumbering keeps their relative order.
                For Each drRow As DataRow In pdv.Table.Select(psParentCol & " = '" & drR(psParentCol) & "'", psOrderCol)
                    ' The order value is compared with the text -1 through late binding, so a
                    ' numeric -1 in the column also matches.
                    If drRow(psOrderCol) = "-1" Then
                        Continue For
                    End If
                    drRow(psOrderCol) = iOrderStart
                    iOrderStart += 1
                Next
            Next
        Else
            For Each drRow As DataRow In pdv.Table.Rows
                If drRow.RowState = DataRowState.Deleted Then Continue For
                drRow(psOrderCol) = iOrderStart
                iOrderStart += 1
            Next
        End If
    End Sub
End Class
