' Fills a DataSet from an OLE DB command: a SQL text statement run inside a transaction, or a
' stored procedure run without one, with or without a parameter array. Each method follows the
' same path: take a connection, build an OleDbCommand, wrap it in an OleDbDataAdapter, open the
' connection if it is not open, then Fill. If the first Fill throws, the method retries it once. A
' failed retry is recorded through SetKHError with CommandFailure and LogError, the objects are
' disposed and the exception is rethrown. The methods share only the class fields mnCommandTimeout
' and moIsolationLevel and the helpers EvlavelConnection, LogError, SetKHError, DebugProc,
' ListParameters and OpenReleasingParameters.
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports Microsoft.VisualBasic.CompilerServices
Imports System.Reflection

Partial Public Class KHData
    Implements IDisposable

    ''' <summary>
    ''' Runs sSQL as a text command inside a transaction opened at moIsolationLevel and returns
    ''' the filled DataSet. Returns Nothing, without setting an error code, when
    ''' EvlavelConnection gives no connection. A failure sets CommandFailure, logs the SQL and
    ''' is rethrown.
    ''' </summary>
    Public Function FillDataSetFromStatementWithTransaction(ByVal sSQL As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet

        Dim oDataSet As DataSet = Nothing
        Dim oCN As OleDbConnection = Me.EvlavelConnection()
        ' A missing connection is not an exception here, so callers must check for Nothing as well
        ' as catch errors.
        If oCN Is Nothing Then Return Nothing

        Dim oCommand As OleDbCommand = Nothing
        Try
            oCommand = New OleDbCommand(sSQL, oCN)
            oCommand.CommandType = CommandType.Text
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
                Try : LogError(ex2, sSQL) : Catch : End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
            End Try
            Throw ex
        End Try

        Dim oDataAdapter As OleDbDataAdapter = Nothing
        Try
            oDataAdapter = New OleDbDataAdapter
            oDataAdapter.SelectCommand = oCommand
        Catch ex As Exception
            Try : LogError(ex, sSQL) : Catch : End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

            Try : oCommand.Dispose() : Catch ex2 As Exception : End Try
            Try : oDataAdapter.Dispose() : Catch ex2 As Exception : End Try

            Throw ex
        End Try

        ' The connection is opened here and not left to Fill, because BeginTransaction below needs
        ' an open connection. Fill leaves a connection open if it was already open when Fill was
        ' called.
        If oCN.State <> ConnectionState.Open Then oCN.Open()

        ' The Using block disposes the transaction after the Finally below has run, whether the
        ' fill committed, rolled back or threw.
        Using _trans As OleDbTransaction = oCN.BeginTransaction(moIsolationLevel)

            Try
                ' The command must be enlisted in the transaction. OLE DB rejects a command run on
                ' a connection that has a pending transaction the command does not carry.
                oDataAdapter.SelectCommand.Transaction = _trans
                ' This replaces the mnCommandTimeout value set when the command was built. Every
                ' Fill in this file therefore runs with a 120-second timeout.
                oDataAdapter.SelectCommand.CommandTimeout = 120
                ' AddWithKey brings primary-key and constraint information into each created
                ' DataTable, not just the column names and types.
                oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                ' Passthrough keeps source column names and the default table names "Table",
                ' "Table1" and so on for each result set. Callers index the tables by those names
                ' or by position.
                oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

                oDataSet = New DataSet
                Try
                    DebugProc(oCommand)
                    oDataAdapter.Fill(oDataSet)
                    _trans.Commit()
                Catch
                    ' The Open is wrapped because it throws when the connection is already open.
                    ' In that case the retry simply runs on the existing connection.
                    Try : oCN.Open() : Catch : End Try
                    DebugProc(oCommand)
                    ' The retry fills the same DataSet and stays inside the same transaction.
                    ' Rows from a partial first attempt are cleared first.
                    oDataSet.Clear()
                    oDataAdapter.Fill(oDataSet)
                    _trans.Commit()

                End Try
            Catch ex As Exception
                ' Rollback is attempted even when Commit has already run or the transaction is
                ' broken, so its own failure is swallowed to keep the original exception.
                Try : _trans.Rollback() : Catch : End Try

                SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                Try : LogError(ex, sSQL) : Catch : End Try
                Try : oDataSet.Dispose() : Catch : End Try
                oDataSet = Nothing
                Try : oCommand.Dispose() : Catch ex2 As Exception : End Try
                Try : oDataAdapter.Dispose() : Catch ex2 As Exception : End Try
                ' On failure the connection is disposed whatever bKeepConnectionOpen says.
                Try : oCN.Dispose() : Catch ex2 As Exception : End Try

                Throw ex

            Finally
                ' With the default True, the connection from EvlavelConnection stays open after a
                ' successful fill. Passing False closes and disposes it once the data has been
                ' read.
                If bKeepConnectionOpen = False Then
                    Try : If oCN.State = ConnectionState.Open Then oCN.Close()
                    Catch : End Try
                End If

                Try : oCommand.Dispose() : Catch : End Try
                Try : oDataAdapter.Dispose() : Catch : End Try
                If bKeepConnectionOpen = False Then
                    Try : oCN.Dispose() : Catch : End Try
                End If

            End Try
        End Using
        ' The DataSet is detached from the connection and adapter, so it stays usable after both
        ' are disposed.
        Return oDataSet

    End Function
    ''' <summary>
    ''' Runs a stored procedure with no parameters and no transaction. Apart from the command type,
    ''' it follows the same steps as the transactional method, without BeginTransaction, Commit or
    ''' Rollback.
    ''' </summary>
    Public Function FillDataSetWithoutTransaction(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet

        Dim oDataSet As DataSet = Nothing
        Dim oCN As OleDbConnection = Me.EvlavelConnection()
        If oCN Is Nothing Then Return Nothing

        Dim oCommand As OleDbCommand = Nothing
        Try
            oCommand = New OleDbCommand(procedureName, oCN)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
                Try : LogError(ex2, procedureName) : Catch : End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
            End Try
            Throw ex
        End Try

        Dim oDataAdapter As OleDbDataAdapter = Nothing
        Try
            oDataAdapter = New OleDbDataAdapter
            oDataAdapter.SelectCommand = oCommand
        Catch ex As Exception
            Try : LogError(ex, procedureName) : Catch : End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

            Try : oCommand.Dispose() : Catch ex2 As Exception : End Try
            Try : oDataAdapter.Dispose() : Catch ex2 As Exception : End Try

            Throw ex
        End Try

        ' The connection is opened before Fill, so Fill does not close it afterwards. Whether it
        ' stays open then depends on bKeepConnectionOpen in the Finally.
        If oCN.State <> ConnectionState.Open Then oCN.Open()

        Try
            oDataAdapter.SelectCommand.CommandTimeout = 120
            oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

            oDataSet = New DataSet
            Try
                oDataAdapter.Fill(oDataSet)
            Catch
                ' The retry reopens the connection if the first failure closed it. Clear empties
                ' any tables the failed Fill had started so rows are not doubled, but the tables
                ' and their schema are kept.
                Try : oCN.Open() : Catch : End Try
                oDataSet.Clear()
                oDataAdapter.Fill(oDataSet)
            End Try
        Catch ex As Exception
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try : LogError(ex, procedureName) : Catch : End Try
            Try : oDataSet.Dispose() : Catch : End Try
            oDataSet = Nothing
            Try : oCommand.Dispose() : Catch ex2 As Exception : End Try
            Try : oDataAdapter.Dispose() : Catch ex2 As Exception : End Try
            Try : oCN.Dispose() : Catch ex2 As Exception : End Try

            Throw ex

        Finally
            ' The Finally runs after the catch above as well, so on the failure path the command,
            ' adapter and connection may be disposed a second time. Each dispose is wrapped to
            ' absorb that.
            If bKeepConnectionOpen = False Then
                Try : If oCN.State = ConnectionState.Open Then oCN.Close()
                Catch : End Try
            End If

            Try : oCommand.Dispose() : Catch : End Try
            Try : oDataAdapter.Dispose() : Catch : End Try
            If bKeepConnectionOpen = False Then
                Try : oCN.Dispose() : Catch : End Try
            End If
        End Try

        Return oDataSet

    End Function

    ''' <summary>
    ''' Works on a connection the caller owns and keeps. On success the connection is never closed
    ''' or disposed here, but on failure it is disposed before the rethrow. ListParameters formats
    ''' the parameters into the logged text, for example "proc(...)".
    ''' </summary>
    Friend Function FillDataSetWithoutTransaction(ByVal oConnection As OleDbConnection, ByVal procedureName As String, ByVal parameters() As OleDbParameter) As DataSet
        Dim oDataSet As DataSet = Nothing

        Dim oCommand As OleDbCommand = Nothing
        Try
            oCommand = New OleDbCommand(procedureName, oConnection)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
                Try : LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")") : Catch : End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
            End Try
            Throw ex
        End Try

        ' A Nothing array means the procedure runs with no parameters. AddRange attaches the
        ' caller's own OleDbParameter objects rather than copies.
        If parameters Is Nothing = False Then
            oCommand.Parameters.AddRange(parameters)
        End If

        Dim oDataAdapter As OleDbDataAdapter = Nothing
        Try
            oDataAdapter = New OleDbDataAdapter
            oDataAdapter.SelectCommand = oCommand
        Catch ex As Exception
            Try : LogError(ex, procedureName + "(" + ListParameters(parameters) + ")") : Catch : End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

            Try
                ' An OleDbParameter can belong to only one parameter collection at a time.
                ' Emptying the collection before disposing the command lets the caller add the
                ' same parameter objects to another command later.
                If oCommand Is Nothing = False AndAlso oCommand.Parameters Is Nothing = False Then
                    While oCommand.Parameters.Count > 0
                        oCommand.Parameters.RemoveAt(0)
                    End While
                End If
            Catch
            End Try

            Try : oCommand.Dispose() : Catch ex2 As Exception : End Try
            oCommand = Nothing
            Try : oDataAdapter.Dispose() : Catch ex2 As Exception : End Try

            Throw ex
        End Try

        ' Unlike the parameterless overload, opening goes through OpenReleasingParameters, which
        ' receives the command and adapter along with the connection.
        If oConnection.State <> ConnectionState.Open Then OpenReleasingParameters(oConnection, oCommand, oDataAdapter)

        Try
            oDataAdapter.SelectCommand.CommandTimeout = 120
            oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

            oDataSet = New DataSet
            Try
                oDataAdapter.Fill(oDataSet)
            Catch
                ' The retry reuses the parameters already on the command, so any values changed by
                ' the first attempt are sent as they now stand.
                Try : oConnection.Open() : Catch : End Try
                oDataSet.Clear()
                oDataAdapter.Fill(oDataSet)
            End Try
        Catch ex As Exception
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try : LogError(ex, procedureName + "(" + ListParameters(parameters) + ")") : Catch : End Try
            Try : oDataSet.Dispose() : Catch : End Try
            oDataSet = Nothing

            Try
                If oCommand Is Nothing = False AndAlso oCommand.Parameters Is Nothing = False Then
                    While oCommand.Parameters.Count > 0
                        oCommand.Parameters.RemoveAt(0)
                    End While
                End If
            Catch
            End Try
            Try : oCommand.Dispose() : Catch ex2 As Exception : End Try
            oCommand = Nothing
            Try : oDataAdapter.Dispose() : Catch ex2 As Exception : End Try
            ' The caller's connection is disposed only on this failure path. The caller must not
            ' reuse it after an exception from this method.
            Try : oConnection.Dispose() : Catch ex2 As Exception : End Try

            Throw ex

        Finally
            ' The parameters are removed again here so they are released on the success path too.
            ' On the failure path the command is already Nothing, so this check skips it.
            Try
                If oCommand Is Nothing = False AndAlso oCommand.Parameters Is Nothing = False Then
                    While oCommand.Parameters.Count > 0
                        oCommand.Parameters.RemoveAt(0)
                    End While
                End If
            Catch
            End Try
            Try : oCommand.Dispose() : Catch : End Try
            oCommand = Nothing
            Try : oDataAdapter.Dispose() : Catch : End Try
        End Try
        ' The caller gets the DataSet with the parameter objects detached, so their Value
        ' properties, including output values, can still be read.
        Return oDataSet
    End Function

    ''' <summary>
    ''' Runs a stored procedure with a parameter array on a connection from EvlavelConnection.
    ''' It combines the connection-flag handling of the parameterless overload with the
    ''' parameter release of the Friend overload.
    ''' </summary>
    Public Function FillDataSetWithoutTransaction(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet

        Dim oDataSet As DataSet = Nothing
        Dim oCN As OleDbConnection = Me.EvlavelConnection()
        If oCN Is Nothing Then Return Nothing

        Dim oCommand As OleDbCommand = Nothing
        Try
            oCommand = New OleDbCommand(procedureName, oCN)
            oCommand.CommandType = CommandType.StoredProcedure
            oCommand.CommandTimeout = mnCommandTimeout
        Catch ex As Exception
            Try
                oCommand.Dispose()
            Catch ex2 As Exception
                Try : LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")") : Catch : End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbCrLf & ex2.Message)
            End Try
            Throw ex
        End Try

        ' The parameters are attached before the adapter is built, so a failure in either later
        ' catch must detach them again before disposing the command.
        If parameters Is Nothing = False Then oCommand.Parameters.AddRange(parameters)

        Dim oDataAdapter As OleDbDataAdapter = Nothing
        Try
            oDataAdapter = New OleDbDataAdapter
            oDataAdapter.SelectCommand = oCommand
        Catch ex As Exception
            Try : LogError(ex, procedureName + "(" + ListParameters(parameters) + ")") : Catch : End Try
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)

            Try
                If oCommand Is Nothing = False AndAlso oCommand.Parameters Is Nothing = False Then
                    While oCommand.Parameters.Count > 0
                        oCommand.Parameters.RemoveAt(0)
                    End While
                End If
            Catch
            End Try
            Try : oCommand.Dispose() : Catch ex2 As Exception : End Try
            oCommand = Nothing
            Try : oDataAdapter.Dispose() : Catch ex2 As Exception : End Try

            Throw ex
        End Try

        ' The connection comes from EvlavelConnection, but it is opened the same way as the
        ' caller-supplied connection in the Friend overload.
        If oCN.State <> ConnectionState.Open Then OpenReleasingParameters(oCN, oCommand, oDataAdapter)

        Try
            oDataAdapter.SelectCommand.CommandTimeout = 120
            oDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

            oDataSet = New DataSet
            Try
                oDataAdapter.Fill(oDataSet)
            Catch
                Try : oCN.Open() : Catch : End Try
                oDataSet.Clear()
                oDataAdapter.Fill(oDataSet)
            End Try
        Catch ex As Exception
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try : LogError(ex, procedureName + "(" + ListParameters(parameters) + ")") : Catch : End Try
            Try : oDataSet.Dispose() : Catch : End Try
            oDataSet = Nothing

            Try
                If oCommand Is Nothing = False AndAlso oCommand.Parameters Is Nothing = False Then
                    While oCommand.Parameters.Count > 0
                        oCommand.Parameters.RemoveAt(0)
                    End While
                End If
            Catch
            End Try
            Try : oCommand.Dispose() : Catch ex2 As Exception : End Try
            oCommand = Nothing
            Try : oDataAdapter.Dispose() : Catch ex2 As Exception : End Try
            Try : oCN.Dispose() : Catch ex2 As Exception : End Try

            Throw ex

        Finally
            ' The connection is closed before the parameters are released. Closing does not touch
            ' the parameter collection, so their values stay readable afterwards.
            If bKeepConnectionOpen = False Then
                Try : If oCN.State = ConnectionState.Open Then oCN.Close()
                Catch : End Try
            End If

            Try
                If oCommand Is Nothing = False AndAlso oCommand.Parameters Is Nothing = False Then
                    While oCommand.Parameters.Count > 0
                        oCommand.Parameters.RemoveAt(0)
                    End While
                End If
            Catch
            End Try
            Try : oCommand.Dispose() : Catch : End Try
            oCommand = Nothing
            Try : oDataAdapter.Dispose() : Catch : End Try
            If bKeepConnectionOpen = False Then
                Try : oCN.Dispose() : Catch : End Try
            End If
        End Try

        ' The result is Nothing only when EvlavelConnection gave no connection. Every failure
        ' after that point rethrows instead of returning.
        Return oDataSet

    End Function

End Class
