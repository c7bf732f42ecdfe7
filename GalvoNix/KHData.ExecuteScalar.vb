' Runs stored procedures over an OleDb connection obtained from EvlavelConnection. It either fills
' a DataSet through a data adapter with no transaction, or returns a single value from
' ExecuteScalar inside a transaction at moIsolationLevel. Each method builds a stored-procedure
' command on that connection, opens the connection if needed, and executes. On failure it records
' the error with SetKHError, logs it through LogError, disposes what it created and rethrows. The
' ExecuteScalar overloads make exactly one second attempt on a fresh connection after
' CloseConnection, while the DataSet fill retries Fill once on the same connection.
' bKeepConnectionOpen decides whether a successful call leaves the connection open for later
' calls, and parameters are detached from each command before disposal so the same OleDbParameter
' objects can be attached to another command.
Imports System.Data.OleDb

Partial Public Class KHData : Implements IDisposable

#Region "Database Commands"           '  5.8.1.16.31d

    '  no transaction
    '  apparently, the propper way to fill a dataset is to create a new dataadapter object and use its fill function
    Public Function FillDataSetWithoutTransaction(ByVal procedureName As String, ByVal parameters() As OleDbParameter,
                                      ByVal bKeepConnectionOpen As Boolean, ByVal nTimeout As Integer) As DataSet


        Dim oDataSet As DataSet = Nothing
        ' When EvlavelConnection yields Nothing, the method returns Nothing without raising or
        ' recording any error, so callers must handle a Nothing result.
        Dim oConnection As OleDbConnection = EvlavelConnection()

        If oConnection Is Nothing Then Return Nothing

        Dim oCommand As OleDbCommand = Nothing


        Try

            oCommand = New OleDbCommand(procedureName, oConnection)

            '  New Stuff
            oCommand.CommandType = CommandType.StoredProcedure
            ' nTimeout is in seconds, as OleDbCommand.CommandTimeout defines it; 0 means wait
            ' without limit, and a negative value throws here and lands in the Catch below.
            oCommand.CommandTimeout = nTimeout

        Catch ex As Exception

            '  new stuff 
            Try
                ' If the command constructor threw, oCommand is still Nothing and this Dispose
                ' raises its own exception. Logging and SetKHError run only in that inner Catch
                ' and describe that second exception, and the original ex is rethrown either way.
                oCommand.Dispose()
            Catch ex1 As Exception
                Try
                    LogError(ex1, procedureName + "(" + ListParameters(parameters) + ")")
                Catch
                    '  we don't want to replace the actual error if this logging message causes an error
                End Try

                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString + vbCrLf + ex1.Message)
            End Try

            Throw ex
        End Try

        ' A Nothing array means the procedure is called with no parameters. An OleDbParameter can
        ' sit in only one command's collection at a time, so AddRange throws if any of these is
        ' still attached elsewhere.
        If parameters IsNot Nothing Then
            oCommand.Parameters.AddRange(parameters)
        End If

        '  New DataAdapter
        Dim oda As OleDbDataAdapter = Nothing

        Try

            ' The adapter takes the prepared command as its SelectCommand, and Fill later runs
            ' that command.
            oda = New OleDbDataAdapter()
            oda.SelectCommand = oCommand

        Catch ex As Exception

            Try
                LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
            Catch
                '  we don't want to replace the actual error if this logging message causes an error
            End Try

            SetKHError(KHErrorCodes.CommandFailure, ex.ToString + vbCrLf + ex.Message)

            '  0203.1
            Try
                ' Removing the parameters one by one detaches each from this command's collection
                ' before disposal, so the caller's array can be added to another command
                ' afterwards.
                If oCommand IsNot Nothing Then
                    If oCommand.Parameters IsNot Nothing Then
                        While oCommand.Parameters.Count > 0
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch
            End Try

            Try
                oCommand.Dispose()
            Catch ex1 As Exception
            End Try

            oCommand = Nothing

            Try
                oda.Dispose()
            Catch ex0 As Exception
            End Try

            Throw ex

        End Try

        ' An already open connection, for example one left open by an earlier call with
        ' bKeepConnectionOpen True, is reused as it is.
        If oConnection.State <> ConnectionState.Open Then
            OpenReleasingParameters(oConnection, oCommand, oda)
        End If

        Try

            oda.SelectCommand.CommandTimeout = nTimeout

            ' AddWithKey makes Fill add primary-key information to the tables it creates.
            ' Passthrough adds unmapped source tables and columns under their own names.
            oda.MissingSchemaAction = MissingSchemaAction.AddWithKey
            oda.MissingMappingAction = MissingMappingAction.Passthrough

            oDataSet = New DataSet()

            Try
                ' If the first Fill fails, the connection is reopened and Fill is tried exactly
                ' once more. A failure of that second Fill escapes to the outer Catch.
                oda.Fill(oDataSet)
            Catch
                Try
                    ' Open throws when the connection is already open, and that error is ignored
                    ' so the refill still happens.
                    oConnection.Open()   '  retry fill after connection reset
                Catch
                End Try

                ' Clearing drops any rows the failed first Fill had already loaded, so the second
                ' Fill does not append duplicates to the same tables.
                oDataSet.Clear()
                oda.Fill(oDataSet)
            End Try

        Catch ex As Exception
            ' Reached for any failure after the adapter exists, including the second Fill. The
            ' connection is disposed here even when bKeepConnectionOpen is True, and the Finally
            ' below still runs before ex leaves the method.
            SetKHError(KHErrorCodes.CommandFailure, ex.ToString + vbCrLf + ex.Message)

            Try
                LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
            Catch
                '  we don't want to replace the actual error if this logging message causes an error
            End Try

            Try
                ' oDataSet can still be Nothing if the failure happened before it was created; the
                ' guarded Dispose ignores that case.
                oDataSet.Dispose()
            Catch
            End Try

            oDataSet = Nothing

            '  0203.1
            Try
                If oCommand IsNot Nothing Then
                    If oCommand.Parameters IsNot Nothing Then
                        While oCommand.Parameters.Count > 0
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch
            End Try

            Try
                oCommand.Dispose()
            Catch ex1 As Exception
            End Try

            oCommand = Nothing

            Try
                oda.Dispose()
            Catch ex0 As Exception
            End Try

            Try
                oConnection.Dispose()
            Catch cx As Exception
            End Try

            Throw ex

        Finally

            ' The Finally runs on success and after the Catch. On the failure path it repeats
            ' cleanup on objects already disposed or set to Nothing, and each step is wrapped so
            ' those repeats raise nothing.
            If Not bKeepConnectionOpen Then
                Try
                    If oConnection.State = ConnectionState.Open Then
                        oConnection.Close()
                    End If
                Catch
                End Try
            End If


            '  0203.1
            Try
                If oCommand IsNot Nothing Then
                    If oCommand.Parameters IsNot Nothing Then
                        While oCommand.Parameters.Count > 0
                            oCommand.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch
            End Try

            Try
                oCommand.Dispose()
            Catch
            End Try

            oCommand = Nothing


            Try
                oda.Dispose()
            Catch
            End Try

            ' With bKeepConnectionOpen True the connection is neither closed nor disposed on
            ' success, so a later call can reuse it open.
            If Not bKeepConnectionOpen Then
                Try
                    oConnection.Dispose()
                Catch
                End Try
            End If

        End Try


        ' Only a successful Fill reaches here, because every failure path rethrows. The DataSet
        ' holds one table per result set, named by Fill's defaults: Table, Table1 and so on.
        FillDataSetWithoutTransaction = oDataSet

    End Function

    ''' <summary>
    ''' Runs a parameterless stored procedure and returns its single value. Its timeout comes from
    ''' the shared mnCommandTimeout, and any failure inside the transaction block triggers one
    ''' complete retry on a fresh connection.
    ''' </summary>
    Function ExecuteScalar(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As Object

        Dim oConnection As OleDbConnection = EvlavelConnection()

        If oConnection Is Nothing Then Return Nothing


        Dim cmd As OleDbCommand = Nothing


        Try
            cmd = New OleDbCommand(procedureName, oConnection)

            '  New Stuff
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout

        Catch ex As Exception
            '  new stuff 
            Try
                ' As in the fill method, this Dispose fails when the constructor threw, and only
                ' that failure is logged and recorded before the original ex is rethrown.
                cmd.Dispose()
            Catch ex1 As Exception
                Try
                    LogError(ex1, procedureName)
                Catch
                    '  we don't want to replace the actual error if this logging message causes an error
                End Try

                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString + vbCrLf + ex1.Message)
            End Try
            Throw ex
        End Try

        ' Open sits outside the Try that drives the retry, so a failure to open propagates
        ' straight to the caller with no second attempt.
        If oConnection.State <> ConnectionState.Open Then
            oConnection.Open()
        End If

        Dim rslt As Object
        Try

            '  09.22.09  added transaction
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    cmd.Transaction = oTransaction
                    DebugProc(cmd)
                    rslt = cmd.ExecuteScalar()
                    ' Commit happens only after the value has been read, so a failure while
                    ' executing leaves the work to the Rollback below.
                    oTransaction.Commit()

                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString + vbCrLf + ex.Message)
                    Try
                        ' Rollback is guarded because the transaction may already be unusable
                        ' after the failure.
                        oTransaction.Rollback()
                    Catch
                    End Try

                    Try
                        LogError(ex, procedureName)
                    Catch
                        '  we don't want to replace the actual error if this logging message causes an error
                    End Try

                    Try
                        cmd.Dispose()
                    Catch ex1 As Exception
                    End Try

                    Try
                        ' A failed attempt disposes the connection whatever bKeepConnectionOpen
                        ' says. The rethrown ex then passes through the Finally and the Using
                        ' disposal before reaching the outer Catch, which starts the retry.
                        oConnection.Dispose()
                    Catch cx As Exception
                    End Try

                    Throw ex

                Finally

                    ' On success with bKeepConnectionOpen True only the command is disposed, and
                    ' the open connection stays available for the next call.
                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                    End If

                    Try
                        cmd.Dispose()
                    Catch
                    End Try

                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If

                End Try
            End Using

            ' The Finally and the Using disposal of the transaction both complete before this
            ' value reaches the caller.
            Return rslt

        Catch ex As Exception

            Try
                ' The outer Catch handles any failure of the first attempt, including
                ' BeginTransaction. It resets through CloseConnection and asks EvlavelConnection
                ' for a new connection before building a fresh command.
                CloseConnection()  '  probably not necessary
            Catch
            End Try

            oConnection = EvlavelConnection()

            ' If no new connection is available, the method returns Nothing and the first
            ' attempt's exception is dropped. Any SetKHError already recorded for it remains.
            If oConnection Is Nothing Then Return Nothing

            '  Try again after opening new connection
            cmd = Nothing


            Try
                cmd = New OleDbCommand(procedureName, oConnection)

                '  New Stuff
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = mnCommandTimeout

            Catch ex0 As Exception
                '  new stuff 
                Try
                    cmd.Dispose()
                Catch ex1 As Exception
                    Try
                        LogError(ex1, procedureName)
                    Catch
                        '  we don't want to replace the actual error if this logging message causes an error
                    End Try

                    SetKHError(KHErrorCodes.CommandFailure, ex1.ToString + vbCrLf + ex1.Message)
                End Try
                Throw ex0
            End Try

            If oConnection.State <> ConnectionState.Open Then
                oConnection.Open()
            End If

            ' The second attempt repeats the first step for step, but a failure here is rethrown
            ' to the caller with no third try.
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    cmd.Transaction = oTransaction
                    DebugProc(cmd)
                    rslt = cmd.ExecuteScalar()
                    oTransaction.Commit()

                Catch ex1 As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex1.ToString + vbCrLf + ex1.Message)
                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try

                    Try
                        LogError(ex1, procedureName)
                    Catch
                        '  we don't want to replace the actual error if this logging message causes an error
                    End Try

                    Try
                        cmd.Dispose()
                    Catch ex2 As Exception
                    End Try

                    Try
                        oConnection.Dispose()
                    Catch cx As Exception
                    End Try

                    Throw ex1

                Finally

                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                    End If

                    Try
                        cmd.Dispose()
                    Catch
                    End Try

                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If

                End Try
            End Using
            ' Reached only when the retry succeeded. Cleanup follows the same bKeepConnectionOpen
            ' rules as the first attempt.
            Return rslt

        End Try

    End Function

    ''' <summary>
    ''' Parameterized overload. It differs mainly in attaching parameters inside the transaction
    ''' block and detaching them before each disposal, so the same array can be reattached on the
    ''' retry.
    ''' </summary>
    Function ExecuteScalar(ByVal procedureName As String, ByVal parameters() As OleDbParameter,
                           Optional ByVal bKeepConnectionOpen As Boolean = True) As Object

        Dim oConnection As OleDbConnection = EvlavelConnection()

        If oConnection Is Nothing Then Return Nothing

        Dim cmd As OleDbCommand = Nothing


        Try
            cmd = New OleDbCommand(procedureName, oConnection)

            '  New Stuff
            cmd.CommandType = CommandType.StoredProcedure
            cmd.CommandTimeout = mnCommandTimeout

        Catch ex As Exception
            '  new stuff 
            Try
                cmd.Dispose()
            Catch ex1 As Exception
                Try
                    ' The log text is the procedure name followed by ListParameters' rendering of
                    ' the array in parentheses.
                    LogError(ex1, procedureName + "(" + ListParameters(parameters) + ")")
                Catch
                    '  we don't want to replace the actual error if this logging message causes an error
                End Try

                SetKHError(KHErrorCodes.CommandFailure, ex1.ToString + vbCrLf + ex1.Message)
            End Try
            Throw ex
        End Try

        If oConnection.State <> ConnectionState.Open Then
            oConnection.Open()
        End If

        Dim rslt As Object
        Try

            '  09.22.09  added transaction
            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    If parameters IsNot Nothing Then
                        ' Adding the parameters inside this Try means a failing AddRange, such as
                        ' a parameter still owned by another command, also rolls back and triggers
                        ' the retry.
                        cmd.Parameters.AddRange(parameters)
                    End If

                    cmd.Transaction = oTransaction
                    DebugProc(cmd)
                    rslt = cmd.ExecuteScalar()
                    oTransaction.Commit()

                Catch ex As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex.ToString + vbCrLf + ex.Message)
                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try

                    Try
                        LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                        '  we don't want to replace the actual error if this logging message causes an error
                    End Try

                    '  0203.1
                    Try
                        ' Detaching the parameters before Dispose is what lets the retry below
                        ' call AddRange with the same array. A parameter left attached here would
                        ' make that AddRange throw.
                        If cmd IsNot Nothing Then
                            If cmd.Parameters IsNot Nothing Then
                                While cmd.Parameters.Count > 0
                                    cmd.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try

                    Try
                        cmd.Dispose()
                    Catch ex1 As Exception
                    End Try
                    ' Setting cmd to Nothing makes the Finally and the outer Catch skip their own
                    ' detach steps for this command.
                    cmd = Nothing

                    Try
                        oConnection.Dispose()
                    Catch cx As Exception
                    End Try

                    Throw ex

                Finally

                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                    End If

                    '  0203.1
                    Try
                        ' On success this releases the caller's parameters, so the caller can pass
                        ' the same array to a later call.
                        If cmd IsNot Nothing Then
                            If cmd.Parameters IsNot Nothing Then
                                While cmd.Parameters.Count > 0
                                    cmd.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try

                    Try
                        cmd.Dispose()
                    Catch
                    End Try
                    cmd = Nothing

                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If

                End Try
            End Using

            Return rslt

        Catch ex As Exception

            Try
                CloseConnection()  '  probably not necessary
            Catch
            End Try

            oConnection = EvlavelConnection()

            If oConnection Is Nothing Then Return Nothing

            '  0203.1
            If cmd IsNot Nothing Then
                If cmd.Parameters IsNot Nothing Then
                    While cmd.Parameters.Count > 0
                        cmd.Parameters.RemoveAt(0)
                    End While
                End If
            End If

            '  Try again after opening new connection
            cmd = Nothing

            Try
                ' A brand-new command is needed because the old one was disposed and was bound to
                ' the connection that failed.
                cmd = New OleDbCommand(procedureName, oConnection)

                '  New Stuff
                cmd.CommandType = CommandType.StoredProcedure
                cmd.CommandTimeout = mnCommandTimeout

            Catch ex0 As Exception
                '  new stuff 
                Try
                    cmd.Dispose()
                Catch ex1 As Exception
                    Try
                        LogError(ex1, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                        '  we don't want to replace the actual error if this logging message causes an error
                    End Try

                    SetKHError(KHErrorCodes.CommandFailure, ex1.ToString + vbCrLf + ex1.Message)
                End Try
                Throw ex0
            End Try

            If oConnection.State <> ConnectionState.Open Then
                oConnection.Open()
            End If

            Using oTransaction As OleDbTransaction = oConnection.BeginTransaction(moIsolationLevel)
                Try
                    If parameters IsNot Nothing Then
                        ' Reattaching the same array works only because the first command released
                        ' these parameters in its Catch or Finally.
                        cmd.Parameters.AddRange(parameters)
                    End If

                    cmd.Transaction = oTransaction
                    DebugProc(cmd)
                    rslt = cmd.ExecuteScalar()
                    oTransaction.Commit()

                Catch ex1 As Exception
                    SetKHError(KHErrorCodes.CommandFailure, ex1.ToString + vbCrLf + ex1.Message)
                    Try
                        oTransaction.Rollback()
                    Catch
                    End Try

                    Try
                        LogError(ex1, procedureName + "(" + ListParameters(parameters) + ")")
                    Catch
                        '  we don't want to replace the actual error if this logging message causes an error
                    End Try

                    '  0203.1
                    Try
                        If cmd IsNot Nothing Then
                            If cmd.Parameters IsNot Nothing Then
                                While cmd.Parameters.Count > 0
                                    cmd.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try

                    Try
                        cmd.Dispose()
                    Catch ex2 As Exception
                    End Try
                    cmd = Nothing

                    Try
                        oConnection.Dispose()
                    Catch cx As Exception
                    End Try

                    ' A failure on the second attempt is final. The error is recorded, the
                    ' transaction is rolled back, the parameters are detached, and the command and
                    ' connection are disposed before this rethrow.
                    Throw ex1

                Finally

                    If Not bKeepConnectionOpen Then
                        Try
                            If oConnection.State = ConnectionState.Open Then
                                oConnection.Close()
                            End If
                        Catch
                        End Try
                    End If

                    '  0203.1
                    Try
                        If cmd IsNot Nothing Then
                            If cmd.Parameters IsNot Nothing Then
                                While cmd.Parameters.Count > 0
                                    cmd.Parameters.RemoveAt(0)
                                End While
                            End If
                        End If
                    Catch
                    End Try

                    Try
                        cmd.Dispose()
                    Catch
                    End Try
                    cmd = Nothing

                    If Not bKeepConnectionOpen Then
                        Try
                            oConnection.Dispose()
                        Catch
                        End Try
                    End If

                End Try
            End Using
            ' The retry's Finally has already detached the parameters and disposed the command,
            ' and with bKeepConnectionOpen True it has left the new connection open.
            Return rslt

        End Try

    End Function

#End Region

End Class
