Imports System.Configuration

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What the tests share: SQL on this machine's tcma, grids that bind as on a screen, and a timer
''' that closes the dialogs MsgBox and ShowDialog open, keeping their texts.
''' </summary>
Public Module Helpers

    Public Sub Exec(ByVal psSQL As String, ByVal ParamArray pValues() As Object)
        Using conn As New MySqlConnection(ConfigurationManager.ConnectionStrings("tcma").ConnectionString)
            conn.Open()
            For Each sStatement As String In psSQL.Split(";"c)
                If sStatement.Trim = "" Then Continue For
                Using cmd As New MySqlCommand(sStatement, conn)
                    For i As Integer = 0 To pValues.Length - 1
                        cmd.Parameters.AddWithValue("@p" & i, pValues(i))
                    Next
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The first column of each row, joined with "|": "a|b|c".
    ''' </summary>
    Public Function Column(ByVal psSQL As String) As String
        Dim values As New List(Of String)
        Using conn As New MySqlConnection(ConfigurationManager.ConnectionStrings("tcma").ConnectionString)
            conn.Open()
            Using reader As MySqlDataReader = New MySqlCommand(psSQL, conn).ExecuteReader()
                While reader.Read()
                    values.Add(reader(0).ToString)
                End While
            End Using
        End Using
        Return String.Join("|", values)
    End Function

    ''' <summary>
    ''' Empties the tables, so each test starts from the rows it inserts itself.
    ''' </summary>
    Public Sub Clear(ByVal ParamArray psTables() As String)
        For Each sTable As String In psTables
            Exec("DELETE FROM " & sTable)
        Next
    End Sub

    ''' <summary>
    ''' A grid with a binding context, so that it gets rows as in a shown form; rows are added
    ''' through the modify calls, as on the screens, not in the grid.
    ''' </summary>
    Public Function NewGrid() As DataGridView
        Return New DataGridView With {.BindingContext = New BindingContext, .AllowUserToAddRows = False}
    End Function

    ''' <summary>
    ''' The values of one column in the view's order, joined with "|".
    ''' </summary>
    Public Function Values(ByVal pdv As DataView, ByVal psColumn As String) As String
        Return String.Join("|", pdv.Cast(Of DataRowView).Select(Function(r) r(psColumn).ToString))
    End Function

    ''' <summary>
    ''' Runs pAction and closes each dialog it opens, or hands it to pOnDialog; returns the texts
    ''' the dialogs showed (title and message).
    ''' </summary>
    Public Function Dialogs(ByVal pAction As Action, Optional ByVal pOnDialog As Action(Of Form) = Nothing) As List(Of String)
        Dim texts As New List(Of String)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   For Each frm As Form In Application.OpenForms.Cast(Of Form).ToList()
                                       If Not frm.Modal Then Continue For
                                       texts.Add(sDialogText(frm))
                                       If pOnDialog Is Nothing Then frm.Close() Else pOnDialog(frm)
                                   Next
                               End Sub
        timer.Start()
        Try
            pAction()
        Finally
            timer.Stop()
            timer.Dispose()
        End Try
        Return texts
    End Function

    ''' <summary>
    ''' A message box draws its message itself, so it is read from the form's own text fields.
    ''' </summary>
    Private Function sDialogText(ByVal frm As Form) As String
        Dim parts As New List(Of String) From {frm.Text}
        For Each field In frm.GetType().GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.DeclaredOnly)
            If field.FieldType Is GetType(String) Then parts.Add(CStr(field.GetValue(frm)))
        Next
        Return String.Join(" ", parts)
    End Function

End Module
