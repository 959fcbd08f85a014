Imports System.Configuration

''' <summary>
''' One query's rows in memory, and the transaction that writes changes back. The connection string
''' is the setting "tcma" in the host program's App.config.
''' </summary>
Public Class clsDB
    Private EL As New DLL_Error_Log.clsErrorLog
    Private mCommand As MySqlCommand
    Private mDataSet As System.Data.DataSet
    Private mDataView As System.Data.DataView
    ' The open save transaction belongs to the connection, not to one object: a statement run with
    ' True joins it whichever clsDB runs it.
    Private Shared mConnection As MySqlConnection
    Private Shared mTransaction As MySqlTransaction

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Runs pQuery, a SQL string or a command from clsSQL, into a new DataSet. A failing query
    ''' throws to the caller.
    ''' </summary>
    Public Sub New(ByVal pQuery As Object)
        mCommand = toCommand(pQuery)
        mDataSet = New System.Data.DataSet
        mDataSet.Tables.Add(New System.Data.DataTable)
        fill()
        ' The grids are bound to this view, apart from DefaultView, which the callers filter and
        ' sort for their ID lookups.
        mDataView = New System.Data.DataView(DataTable)
    End Sub

    Public ReadOnly Property DataSet As System.Data.DataSet
        Get
            Return mDataSet
        End Get
    End Property

    Public ReadOnly Property DataTable As System.Data.DataTable
        Get
            Return mDataSet.Tables(0)
        End Get
    End Property

    Public ReadOnly Property DataView As System.Data.DataView
        Get
            Return mDataView
        End Get
    End Property

    ''' <summary>
    ''' Runs the same query again into the same table, so views bound to it keep their sort and
    ''' filter. Pending changes are dropped.
    ''' </summary>
    Public Sub updateDataSet()
        If mCommand Is Nothing Then Exit Sub
        DataTable.Clear()
        fill()
    End Sub

    ''' <summary>
    ''' The column psColumn of the first row as text, "" when there is no row or the value is NULL.
    ''' </summary>
    Public Function sExReader(ByVal pQuery As Object, ByVal psColumn As String) As String
        Using conn As New MySqlConnection(sConnectionString())
            Dim cmd As MySqlCommand = toCommand(pQuery)
            cmd.Connection = conn
            conn.Open()
            Using reader As MySqlDataReader = cmd.ExecuteReader()
                If reader.Read() Then Return reader(psColumn).ToString
            End Using
        End Using
        Return ""
    End Function

    Public Sub beginTransaction(ByVal pbTrans As Boolean, ByVal psStaff As String)
        closeTransaction()
        mConnection = New MySqlConnection(sConnectionString())
        mConnection.Open()
        mTransaction = mConnection.BeginTransaction()
    End Sub

    ''' <summary>
    ''' Runs the command in the open transaction, or on its own when none is open. A
    ''' failing statement is logged, rolls the transaction back and returns False.
    ''' </summary>
    Public Function bExNonQuery(ByVal pCommand As Object, ByVal pbTrans As Boolean, Optional ByVal psMessage As String = "", Optional ByVal psDatabase As String = "") As Boolean
        Dim cmd As MySqlCommand = toCommand(pCommand)
        Try
            If mTransaction Is Nothing Then
                Using conn As New MySqlConnection(sConnectionString())
                    conn.Open()
                    cmd.Connection = conn
                    cmd.ExecuteNonQuery()
                End Using
            Else
                cmd.Connection = mConnection
                cmd.Transaction = mTransaction
                cmd.ExecuteNonQuery()
            End If
            Return True
        Catch ex As Exception
            EL.errLog(ex, cmd.CommandText)
            closeTransaction()
            Return False
        End Try
    End Function

    Public Function bCommitTransaction(ByVal pbTrans As Boolean) As Boolean
        Try
            mTransaction.Commit()
            Return True
        Catch ex As Exception
            EL.errLog(ex, "")
            Return False
        Finally
            closeTransaction()
        End Try
    End Function

    ''' <summary>
    ''' Rolls back whatever is still open and releases the connection.
    ''' </summary>
    Public Sub closeTransaction()
        If mTransaction IsNot Nothing AndAlso mTransaction.Connection IsNot Nothing Then mTransaction.Rollback()
        mTransaction = Nothing
        If mConnection IsNot Nothing Then mConnection.Dispose()
        mConnection = Nothing
    End Sub

    Private Sub fill()
        Using conn As New MySqlConnection(sConnectionString())
            mCommand.Connection = conn
            Using adapter As New MySqlDataAdapter(mCommand)
                adapter.Fill(DataTable)
            End Using
        End Using
    End Sub

    Private Shared Function toCommand(ByVal pQuery As Object) As MySqlCommand
        If TypeOf pQuery Is MySqlCommand Then Return pQuery
        Return New MySqlCommand(CStr(pQuery))
    End Function

    Private Shared Function sConnectionString() As String
        Return ConfigurationManager.ConnectionStrings("tcma").ConnectionString
    End Function

End Class
