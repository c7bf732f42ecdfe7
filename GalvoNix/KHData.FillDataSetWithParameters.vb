' Runs database queries over an OLE DB connection from EvlavelConnection and returns their results
' as DataSets, using an OleDbDataAdapter whose select command is either a stored procedure with
' parameters or a plain SQL text statement. The stored-procedure path fills inside a transaction
' at moIsolationLevel. If anything in that block throws, it calls CloseConnection, gets a new
' connection and repeats the whole command setup and fill once. Failures are recorded with
' SetKHError, logged with LogError and rethrown. Parameters are removed from the command before it
' is disposed so the caller's OleDbParameter objects can be attached again, and
' bKeepConnectionOpen decides whether the connection is closed and disposed afterwards.
#Region "Imports"

Imports System.Data.OleDb

#End Region ' Imports

Partial Public Class KHData
    Implements IDisposable

#Region "Private Data"

#End Region 'Private Data

#Region "Public Methods"

    ''' <Description>
    ''' Calls a stored procedure with parameters. Returns a dataset as output (may be empty)
    ''' </Description>
    ''' <param name="procedureName">Name of the stored procedure to call</param>
    ''' <param name="parameters">Stored procedure parameters (may be null)</param>
    ''' <param name="bKeepConnectionOpen">Whether to keep the database connection open after the transaction completes</param>
    ''' <return>Dataset containing output from the stored procedure (may be empty)</return>
    Public Function FillDataSet(ByVal procedureName As String, ByVal parameters() As OleDbParameter, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet

        ' Stays Nothing until the fill starts, so the failure handlers can tell whether there is a
        ' DataSet to dispose.
        Dim ds As DataSet = Nothing
        Dim con As OleDbConnection = EvlavelConnection()
        ' With no connection available the method returns Nothing without recording an error or
        ' throwing.
        If con Is Nothing Then Return Nothing

        Dim com As OleDbCommand = Nothing
        Try
            com = New OleDbCommand(procedureName, con)
            com.CommandType = CommandType.StoredProcedure
            ' This timeout is replaced by a fixed 120 seconds before the fill runs.
            com.CommandTimeout = Me.mnCommandTimeout
        Catch ex1 As Exception
            Try
                com.Dispose()
            Catch ex2 As Exception
                Try
                    LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() + vbCrLf + ex2.Message)
            End Try
            ' The original construction exception is what reaches the caller; the logging above
            ' only runs if disposing the command also fails.
            Throw ex1
        End Try
        ' A null parameters array runs the procedure with no arguments. An OleDbParameter can
        ' belong to only one parameter collection at a time, so every exit path below empties
        ' com.Parameters before com is dropped.
        If parameters IsNot Nothing Then com.Parameters.AddRange(parameters)

        Dim da As OleDbDataAdapter = Nothing
        Try
            da = New OleDbDataAdapter()
            da.SelectCommand = com
        Catch ex As Exception
            Try
                LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
            Catch
            End Try
            ' Adapter setup failed: the parameters are detached, the command and adapter are
            ' disposed, and the error is rethrown without a retry.
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString() + vbCrLf + ex.Message)
            Try
                If com IsNot Nothing AndAlso com.Parameters IsNot Nothing Then
                    ' Removes index 0 until the collection is empty, which detaches each
                    ' caller-supplied parameter.
                    While com.Parameters.Count > 0
                        com.Parameters.RemoveAt(0)
                    End While
                End If
            Catch
            End Try
            Try
                com.Dispose()
            Catch ex2 As Exception
            End Try
            com = Nothing
            Try
                da.Dispose()
            Catch ex3 As Exception
            End Try
            Throw ex
        End Try

        If con.State <> ConnectionState.Open Then
            ' Opens only a connection that is not already open, passing the command and adapter
            ' along with the connection.
            OpenReleasingParameters(con, com, da)
        End If

        Try
            ' Any exception from here to the Return, including one from BeginTransaction itself,
            ' is caught by the outer Catch, which runs the single retry. Using disposes the
            ' transaction on every exit.
            Using trans As OleDbTransaction = con.BeginTransaction(moIsolationLevel)
                Try
                    ' An OLE DB command run on a connection with a pending local transaction must
                    ' be enlisted in that transaction, or execution throws.
                    da.SelectCommand.Transaction = trans
                    da.SelectCommand.CommandTimeout = 120
                    ' AddWithKey copies primary-key and constraint information into each filled
                    ' table. Passthrough keeps source column names unchanged as table and column
                    ' names.
                    da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    da.MissingMappingAction = MissingMappingAction.Passthrough
                    ds = New DataSet()

                    DebugProc(com)
                    ' Each result set returned by the procedure becomes a separate DataTable in
                    ' ds.
                    da.Fill(ds)
                    trans.Commit()
                Catch ex As Exception
                    ' Fill or commit failed: rollback errors are ignored, the procedure name and
                    ' parameter list are logged, and the DataSet, command, adapter and connection
                    ' are all disposed. The rethrow passes through Finally and then into the outer
                    ' Catch below, which retries.
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString() + vbCrLf + ex.Message)
                    Try
                        trans.Rollback()
                    Catch
                    End Try
                    Try
                        LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    Try
                        ds.Dispose()
                    Catch
                    End Try
                    ds = Nothing
                    Try
                        If com IsNot Nothing AndAlso com.Parameters IsNot Nothing Then
                            While com.Parameters.Count > 0
                                com.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                    End Try
                    Try
                        com.Dispose()
                    Catch ex2 As Exception
                    End Try
                    com = Nothing
                    Try
                        da.Dispose()
                    Catch ex1 As Exception
                    End Try
                    Try
                        con.Dispose()
                    Catch ex1 As Exception
                    End Try
                    ' Before this exception reaches the outer Catch, the Finally block below still
                    ' runs.
                    Throw ex
                Finally

                    ' Finally runs on success and on failure. The connection is closed here only
                    ' when the caller did not ask to keep it open.
                    If Not bKeepConnectionOpen Then
                        Try
                            If con.State = ConnectionState.Open Then
                                con.Close()
                            End If
                        Catch
                        End Try
                    End If

                    ' Parameters are detached on success too, so the caller can pass the same
                    ' array in a later call.
                    Try
                        If com IsNot Nothing AndAlso com.Parameters IsNot Nothing Then
                            While com.Parameters.Count > 0
                                com.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch

                    End Try

                    Try
                        com.Dispose()
                    Catch
                    End Try
                    ' Setting com to Nothing tells the outer Catch that its parameters are already
                    ' detached.
                    com = Nothing

                    Try
                        da.Dispose()
                    Catch
                    End Try

                    ' The connection is disposed only when the caller does not keep it. Otherwise
                    ' it stays open for later calls.
                    If Not bKeepConnectionOpen Then
                        Try
                            con.Dispose()
                        Catch
                        End Try
                    End If

                End Try
                ' Returning from inside the Using and Try still runs Finally first. Finally
                ' disposes the adapter and command but not ds.
                Return ds
            End Using
        Catch
            ' Retry path: the connection is reset through CloseConnection, then a new one is
            ' requested. Errors from closing are ignored.
            Try
                CloseConnection()
            Catch
            End Try
            con = EvlavelConnection()
            'takes a few tries, sometimes, for the connection to go through
            If con Is Nothing Then
                ' If no new connection can be obtained, the method returns Nothing instead of
                ' throwing. Any earlier fill error stays recorded through SetKHError.
                Return Nothing
            Else
                ' com is still set only when the failure happened before the inner Catch or
                ' Finally ran, for example in BeginTransaction. Its parameters must be detached
                ' before the same objects are added again at the AddRange below.
                If com IsNot Nothing AndAlso com.Parameters IsNot Nothing Then
                    While com.Parameters.Count > 0
                        com.Parameters.RemoveAt(0)
                    End While
                End If
                com = Nothing
                Try
                    ' The second attempt repeats the first one's setup. Any exception from here on
                    ' reaches the caller, because there is no further retry.
                    com = New OleDbCommand(procedureName, con)
                    com.CommandType = CommandType.StoredProcedure
                    com.CommandTimeout = Me.mnCommandTimeout
                Catch ex1 As Exception
                    Try
                        com.Dispose()
                    Catch ex2 As Exception
                        Try
                            LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                        Catch
                        End Try
                        SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() + vbCrLf + ex2.Message)
                    End Try
                    Throw ex1
                End Try
                If parameters IsNot Nothing Then com.Parameters.AddRange(parameters)

                da = Nothing
                Try
                    da = New OleDbDataAdapter()
                    da.SelectCommand = com
                Catch ex2 As Exception
                    Try
                        LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                    End Try
                    SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() + vbCrLf + ex2.Message)
                    Try
                        If com IsNot Nothing AndAlso com.Parameters IsNot Nothing Then
                            While com.Parameters.Count > 0
                                com.Parameters.RemoveAt(0)
                            End While
                        End If
                    Catch
                    End Try
                    Try
                        com.Dispose()
                    Catch ex3 As Exception
                    End Try
                    com = Nothing
                    Try
                        da.Dispose()
                    Catch ex3 As Exception
                    End Try
                    Throw ex2
                End Try

                If con.State <> ConnectionState.Open Then
                    OpenReleasingParameters(con, com, da)
                End If

                ' Second transaction attempt. It matches the first but does not call DebugProc
                ' before the fill.
                Using trans As OleDbTransaction = con.BeginTransaction(moIsolationLevel)
                    Try
                        da.SelectCommand.Transaction = trans
                        da.SelectCommand.CommandTimeout = 120
                        da.MissingSchemaAction = MissingSchemaAction.AddWithKey
                        da.MissingMappingAction = MissingMappingAction.Passthrough
                        ds = New DataSet()

                        da.Fill(ds)

                        trans.Commit()
                    Catch ex2 As Exception
                        ' Same cleanup as the first attempt, except that the rethrow now leaves
                        ' the method.
                        SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() + vbCrLf + ex2.Message)
                        Try
                            trans.Rollback()
                        Catch
                        End Try
                        Try
                            LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                        Catch
                        End Try
                        Try
                            ds.Dispose()
                        Catch
                        End Try
                        ds = Nothing
                        Try
                            If com IsNot Nothing AndAlso com.Parameters IsNot Nothing Then
                                While com.Parameters.Count > 0
                                    com.Parameters.RemoveAt(0)
                                End While
                            End If
                        Catch
                        End Try
                        Try
                            com.Dispose()
                        Catch ex3 As Exception
                        End Try
                        com = Nothing
                        Try
                            da.Dispose()
                        Catch ex3 As Exception
                        End Try
                        Try
                            con.Dispose()
                        Catch ex4 As Exception
                        End Try
                        Throw ex2
                    Finally

                        ' As on the first attempt, the connection is closed and disposed only when
                        ' bKeepConnectionOpen is False.
                        If Not bKeepConnectionOpen Then
                            Try
                                If con.State = ConnectionState.Open Then
                                    con.Close()
                                End If
                            Catch
                            End Try
                        End If

                        ' Parameters are detached on every exit, keeping the caller's array
                        ' reusable.
                        Try
                            If com IsNot Nothing AndAlso com.Parameters IsNot Nothing Then
                                While com.Parameters.Count > 0
                                    com.Parameters.RemoveAt(0)
                                End While
                            End If
                        Catch

                        End Try

                        Try
                            com.Dispose()
                        Catch
                        End Try
                        com = Nothing

                        Try
                            da.Dispose()
                        Catch
                        End Try

                        If Not bKeepConnectionOpen Then
                            Try
                                con.Dispose()
                            Catch
                            End Try
                        End If

                    End Try
                    ' A successful retry returns its DataSet through the same Finally cleanup.
                    Return ds
                End Using
            End If
        End Try
    End Function

    ''' <Description>
    ''' Converts a SQL select statement to a DataSet
    ''' Does not use transactions
    ''' </Description>
    ''' <param name="sSQL">SQL select statement</param>
    ''' <param name="bKeepConnectionOpen">Whether to keep the database connection open after the transaction completes</param>
    ''' <return>DataSet equivalent of the result of the select statement</return>
    Public Function FillDataSetFromStatementWithoutTransaction(ByVal sSQL As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet
        ' Runs sSQL as a text command with no transaction and no parameters. If the first fill
        ' throws, it tries once more after reopening the connection; otherwise it follows the same
        ' cleanup and keep-open rules as FillDataSet.
        Dim ds As DataSet = Nothing

        Dim con As OleDbConnection = EvlavelConnection()
        If con Is Nothing Then Return Nothing

        Dim com As OleDbCommand = Nothing
        Try
            com = New OleDbCommand(sSQL, con)
            com.CommandType = CommandType.Text
            ' This timeout is replaced by 120 seconds before the fill runs.
            com.CommandTimeout = Me.mnCommandTimeout
        Catch ex1 As Exception
            Try
                com.Dispose()
            Catch ex2 As Exception
                Try
                    LogError(ex2, sSQL)
                Catch
                End Try
                SetKHError(KHErrorCodes.CommandFailure, ex2.ToString() + vbCrLf + ex2.Message)
            End Try
            Throw ex1
        End Try

        Dim da As OleDbDataAdapter = Nothing
        Try
            da = New OleDbDataAdapter()
            da.SelectCommand = com
        Catch ex As Exception
            Try
                LogError(ex, sSQL)
            Catch
            End Try
            ' Adapter setup failed: the command and adapter are disposed and the error is
            ' rethrown. The connection is left as it is.
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString() + vbCrLf + ex.Message)
            Try
                com.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                da.Dispose()
            Catch ex3 As Exception
            End Try
            Throw ex
        End Try

        If con.State <> ConnectionState.Open Then
            ' Unlike FillDataSet, a failure to open here is not caught, logged or recorded by this
            ' method.
            con.Open()
        End If

        Try
            da.SelectCommand.CommandTimeout = 120
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            da.MissingMappingAction = MissingMappingAction.Passthrough
            ds = New DataSet()
            Try
                ' The first fill failure is swallowed and the fill is run once more.
                da.Fill(ds)
            Catch
                Try
                    ' Errors from reopening are ignored, for example when the connection is
                    ' already open.
                    con.Open()
                Catch
                End Try
                ' An exception from this second Fill goes to the outer Catch, where it is logged,
                ' recorded and rethrown. Rows from the failed first Fill are cleared first.
                ds.Clear()
                da.Fill(ds)
            End Try
        Catch ex As Exception
            ' Reached when the second fill or the setup above throws. The connection is disposed
            ' here even when bKeepConnectionOpen is True, and then the error is rethrown.
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString() + vbCrLf + ex.Message)
            Try
                LogError(ex, sSQL)
            Catch
            End Try
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
            Try
                com.Dispose()
            Catch ex2 As Exception
            End Try
            Try
                da.Dispose()
            Catch ex3 As Exception
            End Try
            Try
                con.Dispose()
            Catch ex4 As Exception
            End Try
            Throw ex
        Finally

            ' As in FillDataSet, the connection is closed only when the caller did not ask to keep
            ' it open.
            If Not bKeepConnectionOpen Then
                Try
                    If con.State = ConnectionState.Open Then
                        con.Close()
                    End If
                Catch
                End Try
            End If

            ' The command and adapter are disposed on every exit. This command never had
            ' parameters to detach.
            Try
                com.Dispose()
            Catch
            End Try
            Try
                da.Dispose()
            Catch
            End Try
            If Not bKeepConnectionOpen Then
                Try
                    con.Dispose()
                Catch
                End Try
            End If
        End Try

        ' Only a successful fill reaches this line. Failures throw instead, so Nothing comes back
        ' only when no connection was available.
        Return ds
    End Function


#End Region 'Public Methods

End Class
