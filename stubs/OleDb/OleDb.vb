' Stand-in for Windows' OLE DB provider and the SQL Server behind it, which this machine lacks.
' It hands the work to MySqlConnector and a MariaDB server: the product's OLE DB connection
' string is read for host, port, database, user and password, and a stored procedure runs as
' CALL name(?, ...). Only the members that the project calls are here.
Namespace System.Data.OleDb

    Public Enum OleDbType
        VarChar = 200
    End Enum

    Public Class OleDbConnection
        Implements IDisposable

        Friend ReadOnly Connection As New MySqlConnection()
        Private msConnectionString As String = ""

        ' Provider=...;Data Source=[tcp:]host[,port];Initial Catalog=db;User ID=...;Password=...
        Public Property ConnectionString As String
            Get
                Return msConnectionString
            End Get
            Set(value As String)
                msConnectionString = value
                Dim oOleDb As New DbConnectionStringBuilder() With {.ConnectionString = value}
                Dim oMySql As New MySqlConnectionStringBuilder() With {.SslMode = MySqlSslMode.None}
                Dim oValue As Object = Nothing
                If oOleDb.TryGetValue("Data Source", oValue) Then
                    Dim aSource() As String = CStr(oValue).Replace("tcp:", "").Split(","c)
                    oMySql.Server = aSource(0)
                    If aSource.Length > 1 Then oMySql.Port = CUInt(aSource(1))
                End If
                If oOleDb.TryGetValue("Initial Catalog", oValue) Then oMySql.Database = CStr(oValue)
                If oOleDb.TryGetValue("User ID", oValue) Then oMySql.UserID = CStr(oValue)
                If oOleDb.TryGetValue("Password", oValue) Then oMySql.Password = CStr(oValue)
                Connection.ConnectionString = oMySql.ConnectionString
            End Set
        End Property

        Public ReadOnly Property State As ConnectionState
            Get
                Return Connection.State
            End Get
        End Property

        Public Sub Open()
            Connection.Open()
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub

        Public Function BeginTransaction(ByVal isolationLevel As IsolationLevel) As OleDbTransaction
            Return New OleDbTransaction(Connection.BeginTransaction(isolationLevel))
        End Function

        ' Closes only, so that the same object can be opened again.
        Public Sub Dispose() Implements IDisposable.Dispose
            Connection.Close()
        End Sub
    End Class

    Public Class OleDbTransaction
        Implements IDisposable

        Friend ReadOnly Transaction As MySqlTransaction

        Friend Sub New(ByVal oTransaction As MySqlTransaction)
            Transaction = oTransaction
        End Sub

        Public Sub Commit()
            Transaction.Commit()
        End Sub

        Public Sub Rollback()
            Transaction.Rollback()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Transaction.Dispose()
        End Sub
    End Class

    Public Class OleDbParameter
        Public Property ParameterName As String
        Public Property Value As Object

        ''' <summary>
        ''' The data type and size are ignored here, whereas the real OleDbParameter keeps them in
        ''' its OleDbType and Size properties; only the name is stored, and ToMySql passes on just
        ''' the value.
        ''' </summary>
        Public Sub New(ByVal name As String, ByVal dataType As OleDbType, ByVal size As Integer)
            ParameterName = name
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Inherits List(Of OleDbParameter)
    End Class

    Public Class OleDbCommand
        Implements IDisposable

        Public Property CommandText As String
        Public Property CommandType As CommandType = CommandType.Text
        Public Property CommandTimeout As Integer = 30
        Public Property Connection As OleDbConnection
        Public Property Transaction As OleDbTransaction
        Public ReadOnly Property Parameters As New OleDbParameterCollection()

        Public Sub New(ByVal cmdText As String, ByVal oConnection As OleDbConnection)
            CommandText = cmdText
            Connection = oConnection
        End Sub

        Public Function ExecuteNonQuery() As Integer
            Using oCommand As MySqlCommand = ToMySql()
                Return oCommand.ExecuteNonQuery()
            End Using
        End Function

        Public Function ExecuteScalar() As Object
            Using oCommand As MySqlCommand = ToMySql()
                Return oCommand.ExecuteScalar()
            End Using
        End Function

        ' [dbo].[name] becomes CALL name(?, ...); OLE DB parameters are positional.
        Friend Function ToMySql() As MySqlCommand
            Dim sText As String = CommandText
            If CommandType = CommandType.StoredProcedure Then
                Dim sName As String = sText.Substring(sText.LastIndexOf("."c) + 1).Trim("["c, "]"c)
                sText = "CALL " & sName & "(" & String.Join(", ", Enumerable.Repeat("?", Parameters.Count)) & ")"
            End If
            Dim oCommand As New MySqlCommand(sText, Connection.Connection, Transaction?.Transaction)
            oCommand.CommandTimeout = CommandTimeout
            For Each oParameter As OleDbParameter In Parameters
                oCommand.Parameters.Add(New MySqlParameter() With {.Value = If(oParameter.Value, DBNull.Value)})
            Next
            Return oCommand
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class OleDbDataAdapter
        Implements IDisposable

        Public Property SelectCommand As OleDbCommand
        Public Property MissingSchemaAction As MissingSchemaAction = MissingSchemaAction.Add
        Public Property MissingMappingAction As MissingMappingAction = MissingMappingAction.Passthrough

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Using oAdapter As MySqlDataAdapter = ToMySql()
                Return oAdapter.Fill(dataSet)
            End Using
        End Function

        Public Function Fill(ByVal dataTable As DataTable) As Integer
            Using oAdapter As MySqlDataAdapter = ToMySql()
                Return oAdapter.Fill(dataTable)
            End Using
        End Function

        Private Function ToMySql() As MySqlDataAdapter
            Return New MySqlDataAdapter(SelectCommand.ToMySql()) With {
                .MissingSchemaAction = MissingSchemaAction, .MissingMappingAction = MissingMappingAction}
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
