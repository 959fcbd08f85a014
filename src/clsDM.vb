' Helpers for grid-based maintenance screens. They set up/down button state from the selected row
' and swap the order values of neighbouring rows in a grid's bound data. They also pick the next
' ID and next order number from a DataTable, and derive stroke counts and pinyin initials for
' Chinese text through the PinYinConverter library. sMaxItemID and iMaxItemOrder work on the
' table's DefaultView and leave its sort changed, so anything bound to that view sees the new
' sort. Most failures are logged through the error-log class and turned into a fallback value
' instead of being thrown.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports DLL_Error_Log.clsErrorLog
Imports DLL_SQL.clsSQL
Imports DLL_Others.clsOther
Imports DLL_Connection.clsDB
Imports Microsoft.International.Converters.PinYinConverter

Public Class clsDM
    Dim EL As New DLL_Error_Log.clsErrorLog
    Dim clsOther As New DLL_Others.clsOther
    Dim clsSQL As New DLL_SQL.clsSQL
    Dim msLang As String = "tc"
    Dim miGuard As String = 0

    Public Sub New(ByVal psLang As String, ByVal piGuard As Integer)
        msLang = psLang
        miGuard = piGuard
    End Sub

    ''' <summary>
    ''' Enables the buttons from the row's position. An index of -1 means no selection, and a single
    ''' row cannot move, so both buttons are off. With five rows, row 0 allows only down, row 4 only
    ''' up, and rows 1 to 3 both. An index past the last row falls to the final branch and disables
    ''' both.
    ''' </summary>
    Public Sub selectRowEffect(ByVal piRowIndex As Integer, _
                            ByVal piMaxRow As Integer, _
                            ByVal btnUp As Button, ByVal btnDown As Button)
        Try
            If piRowIndex = -1 Or piMaxRow = 1 Then
                btnUp.Enabled = False
                btnDown.Enabled = False
            ElseIf piRowIndex = 0 Then
                btnUp.Enabled = False
                btnDown.Enabled = True
            ElseIf piRowIndex = piMaxRow - 1 Then
                btnUp.Enabled = True
                btnDown.Enabled = False
            ElseIf piRowIndex > 0 And piRowIndex < piMaxRow - 1 Then
                btnUp.Enabled = True
                btnDown.Enabled = True
            Else
                btnUp.Enabled = False
                btnDown.Enabled = False
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Moves the current row by adding or subtracting one on the order column of it and its
    ''' neighbour, so orders 3 and 4 trade places. The data source is late-bound and must expose
    ''' Count and an indexed Item whose rows take a column name, as a DataView does. A current cell
    ''' is required, since its row index is read before the Try.
    ''' </summary>
    Public Sub changeOrder(ByVal pgrd As System.Windows.Forms.DataGridView, _
                         ByVal psTableAbbr As String, ByVal pbUp As Boolean)
        Dim iSrcRow As Integer = pgrd.CurrentCell.RowIndex

        Try
            Dim dt As Object = pgrd.DataSource
            If pbUp = True Then
                If iSrcRow > 0 Then
                    With dt
                        ' Both rows are taken before either order changes, since a view sorted
                        ' by order moves the first row as soon as its order is written.
                        Dim drSrc As Object = .Item(iSrcRow), drDest As Object = .Item(iSrcRow - 1)
                        drSrc.Item(psTableAbbr & "_order") = drSrc.Item(psTableAbbr & "_order") - 1
                        drDest.Item(psTableAbbr & "_order") = drDest.Item(psTableAbbr & "_order") + 1
                    End With
                    pgrd.Refresh()
                    pgrd.Focus()
                    ' After a sort on order, the moved item sits at iSrcRow - 1, so the selection
                    ' follows it. The first visible column is chosen because a hidden cell cannot
                    ' be made current.
                    For J As Integer = 0 To pgrd.ColumnCount - 1
                        If pgrd.Columns(J).Visible = True Then
                            pgrd.CurrentCell = pgrd(J, iSrcRow - 1)
                            Exit For
                        End If
                    Next
                End If
            Else
                ' A down move needs a row below, and the branch mirrors the up branch.
                If iSrcRow < dt.Count - 1 Then
                    With dt
                        ' Both rows are taken before either order changes, since a view sorted
                        ' by order moves the first row as soon as its order is written.
                        Dim drSrc As Object = .Item(iSrcRow), drDest As Object = .Item(iSrcRow + 1)
                        drSrc.Item(psTableAbbr & "_order") = drSrc.Item(psTableAbbr & "_order") + 1
                        drDest.Item(psTableAbbr & "_order") = drDest.Item(psTableAbbr & "_order") - 1
                    End With
                    pgrd.Refresh()
                    pgrd.Focus()
                    For J As Integer = 0 To pgrd.ColumnCount - 1
                        If pgrd.Columns(J).Visible = True Then
                            pgrd.CurrentCell = pgrd(J, iSrcRow + 1)
                            Exit For
                        End If
                    Next
                End If
            End If
            dt = Nothing
        Catch ex As Exception
            EL.errLog(ex, "")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the next ID as text, one above the highest ID among original and current rows.
    ''' OriginalRows covers unchanged, modified and deleted rows but not added ones, and CurrentRows
    ''' covers added rows but not deleted ones, so neither a deleted nor a newly added ID is reused.
    ''' For example, an original max of 7 and a current max of 5 gives 8, while an added row 9 gives
    ''' 10. An empty table gives 1 and an error an empty string.
    ''' </summary>
    Public Function sMaxItemID(ByVal pdt As DataTable, _
                               ByVal psIDColName As String) As String
        Dim sReturn As String = ""

        Try
            If pdt.Rows.Count > 0 Then
                pdt.DefaultView.RowStateFilter = DataViewRowState.OriginalRows
                pdt.DefaultView.Sort = psIDColName & " DESC"

                If pdt.DefaultView.Count > 0 Then
                    sReturn = CInt(pdt.DefaultView(0)(psIDColName)) + 1
                Else
                    sReturn = "1"
                End If

                ' The view is left sorted by ID descending, with the normal current-row filter
                ' restored.
                pdt.DefaultView.RowStateFilter = DataViewRowState.CurrentRows
                If pdt.DefaultView.Count > 0 Then
                    If CInt(sReturn) > CInt(pdt.DefaultView(0)(psIDColName)) Then
                    Else
                        sReturn = CInt(pdt.DefaultView(0)(psIDColName)) + 1
                    End If
                End If
                Return sReturn
            Else
                Return "1"
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns one above the highest order value, either over the whole default view or, when an ID
    ''' column is named, over the rows matching psID. A table with no rows, a matching group with no
    ''' rows, or an error gives 0.
    ''' </summary>
    Public Function iMaxItemOrder(ByVal pdt As DataTable, _
                                  ByVal psOrderColName As String, _
                                  Optional ByVal psIDColName As String = "", _
                                  Optional ByVal psID As String = "") As Integer
        Const iStartPos As Integer = 0

        Try
            If pdt.Rows.Count = 0 Then Return iStartPos

            Dim dv As DataView = pdt.DefaultView

            If Not psIDColName = "" Then
                Dim num As Integer = 0
                ' A numeric ID goes into the filter bare and anything else is quoted with embedded
                ' quotes doubled, so O'Neil becomes 'O''Neil'.
                dv.RowFilter = psIDColName & " = " & _
                    IIf(Integer.TryParse(psID, num) = True, _
                            psID, "'" & Replace(psID, "'", "''") & "'")
            Else
                dv.Sort = psOrderColName & " DESC"
                Return dv.Item(0).Item(psOrderColName) + 1
            End If

            If dv.Count > 0 Then
                dv.Sort = psOrderColName & " DESC"
                Return dv.Item(0).Item(psOrderColName) + 1
            Else
                Return iStartPos
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return iStartPos
        Finally
            ' Runs on every exit, including the early return for an empty table, so the view is
            ' left unfiltered while the descending sort stays in place.
            pdt.DefaultView.RowFilter = ""
        End Try
    End Function

    ''' <summary>
    ''' Gives the stroke count of the first character of psItem. A non-Chinese first character gives
    ''' 1, and an empty string also ends with 1.
    ''' </summary>
    Public Function iItemStroke(ByVal psItem As String) As Integer
        Dim [char] As ChineseChar = Nothing

        Try
            If ChineseChar.IsValidChar(CChar(psItem)) Then
                [char] = New ChineseChar(CChar(psItem))
                Return [char].StrokeNumber
            Else
                Return 1
            End If
        Catch ex As Exception
            EL.errLog(ex, "")
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Runs the SQL built by clsSQL.GetSetting for the named setting through clsDB. Unlike the
    ''' other methods, a failure here is not logged and yields an empty table.
    ''' </summary>
    Public Function getSetting(ByVal name As String) As DataTable
        Try
            Return New DLL_Connection.clsDB(clsSQL.GetSetting(name)).DataTable
        Catch ex As Exception
            Return New DataTable
        End Try
    End Function

    ''' <summary>
    ''' Builds initials by appending the first letter of each Chinese character's first listed
    ''' pinyin reading. Every other character, such as a Latin letter, digit or space, is skipped,
    ''' so two Chinese characters followed by a digit give two letters.
    ''' </summary>
    Public Function sItemPinyin(ByVal psItem As String) As String
        Dim [char] As ChineseChar = Nothing
        Dim chars() As Char = psItem.ToCharArray()
        Dim sReturn As String = ""

        Try
            For I As Integer = 0 To chars.Length - 1
                If ChineseChar.IsValidChar(chars(I)) Then
                    [char] = New ChineseChar(chars(I))
                    sReturn &= [char].Pinyins(0).Substring(0, 1)
                End If
            Next
            Return sReturn
        Catch ex As Exception
            EL.errLog(ex, "")
            Return ""
        End Try
    End Function

End Class
