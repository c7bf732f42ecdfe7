' Runs a stored procedure over OLE DB and returns its result rows as a DataTable, with a choice of
' leaving the connection open afterward. The public FillDataTableWithoutTransaction overloads
' default that choice to True and hand the work to FillDataSetWithoutTransaction, keeping only its
' first table. FillDataTableWithoutTransactionOLD does the work itself. It builds a command and
' adapter on the connection from EvlavelConnection and fills once, retrying the fill after
' reopening. If that whole attempt fails, it closes the connection through CloseConnection,
' fetches a new one and repeats the same sequence once more. On failure it logs through LogError,
' detaches the caller's parameters from the command and disposes what it created before
' rethrowing.
Imports System.Data.OleDb

Partial Public Class KHData
		Implements IDisposable


    ''' <summary>
    ''' Builds the command, adapter and table directly instead of going through a DataSet. It makes
    ''' at most two full attempts, each with an inner fill retry.
    ''' </summary>
    Public Function FillDataTableWithoutTransactionOLD(ByVal procedureName As String, ByVal parameters() As System.Data.OleDb.OleDbParameter, ByVal bKeepConnectionOpen As Boolean) As System.Data.DataTable
        Dim datTable As System.Data.DataTable = Nothing
        ' A Nothing connection ends the call with Nothing, and no error is raised or recorded.
        Dim oDBConn As OleDbConnection = Me.EvlavelConnection()
        If oDBConn Is Nothing Then
            Return Nothing
        End If
        Dim oDBCmmd As OleDbCommand = Nothing
        Try
            oDBCmmd = New OleDbCommand(procedureName, oDBConn)
            oDBCmmd.CommandType = CommandType.StoredProcedure
            ' This timeout does not last. It is replaced by 120 seconds when the adapter's
            ' SelectCommand, which is this same command object, is configured below.
            oDBCmmd.CommandTimeout = Me.mnCommandTimeout
        Catch ex As Exception
            ' If the constructor itself threw, oDBCmmd is still Nothing, so this Dispose raises
            ' and its catch records that error with SetKHError. The original exception is logged
            ' and rethrown either way.
            Try
                oDBCmmd.Dispose()
            Catch xxx As Exception
                Me.SetKHError(KHErrorCodes.CommandFailure, xxx.ToString & vbNewLine & xxx.Message)
            End Try
            Try
                Me.LogError(ex, procedureName + "(" + Me.ListParameters(parameters) + ")")
            Catch

            End Try
            Throw ex
        End Try

        ' A Nothing array adds no parameters. AddRange throws if a parameter still belongs to
        ' another command's collection, which is why every cleanup path below removes them.
        If Not parameters Is Nothing Then
            oDBCmmd.Parameters.AddRange(parameters)
        End If

        Dim adapter As OleDbDataAdapter = Nothing

        Try
            adapter = New OleDbDataAdapter
            adapter.SelectCommand = oDBCmmd
        Catch ex As Exception
            Try
                Me.LogError(ex, procedureName + "(" + Me.ListParameters(parameters) + ")")
            Catch
            End Try
            Me.SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)
            Try
                If oDBCmmd IsNot Nothing Then
                    If oDBCmmd.Parameters IsNot Nothing Then
                        ' An OLE DB parameter can sit in only one parameter collection at a time.
                        ' Removing them one by one frees the caller's objects so they can be added
                        ' to a later command, such as the second attempt below.
                        While oDBCmmd.Parameters.Count > 0
                            oDBCmmd.Parameters.RemoveAt(0)
                        End While
                    End If
                End If
            Catch

            End Try
            Try
                oDBCmmd.Dispose()
            Catch xx As Exception

            End Try
            oDBCmmd = Nothing
            Try
                adapter.Dispose()
            Catch xx As Exception

            End Try
            Throw ex
        End Try
        ' OpenReleasingParameters is given the command and adapter along with the connection. It
        ' is called only when the connection is not already open, and it sits outside the Try that
        ' leads to the second attempt.
        If oDBConn.State <> ConnectionState.Open Then
            OpenReleasingParameters(oDBConn, oDBCmmd, adapter)
        End If
        Try
            Try
                With adapter
                    Try
                        ' The 120 seconds overrides the mnCommandTimeout value set earlier,
                        ' because SelectCommand is oDBCmmd.
                        .SelectCommand.CommandTimeout = 120
                        ' AddWithKey copies primary-key information from the source into the new
                        ' table's schema. Passthrough keeps source column names as they are, with
                        ' no table mapping.
                        .MissingSchemaAction = MissingSchemaAction.AddWithKey
                        .MissingMappingAction = MissingMappingAction.Passthrough
                        datTable = New DataTable
                        Try
                            ' A failed first fill is retried once. The connection is opened with
                            ' any error ignored, rows left by the first attempt are cleared, and
                            ' the fill runs again. An adapter leaves an already open connection
                            ' open, so after this retry closing is left to the Finally block.
                            .Fill(datTable)
                        Catch
                            Try
                                oDBConn.Open()
                            Catch

                            End Try
                            datTable.Clear()
                            .Fill(datTable)
                        End Try
                    Catch ex As Exception
                        ' Only a failure of the retried fill lands here. The error is recorded and
                        ' logged, the table discarded, parameters detached, and command, adapter
                        ' and connection disposed. Then the exception passes through the Finally
                        ' block to the outer handler.
                        Me.SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)
                        Try
                            Me.LogError(ex, procedureName + "(" + Me.ListParameters(parameters) + ")")
                        Catch
                        End Try
                        Try
                            datTable.Dispose()
                        Catch

                        End Try
                        datTable = Nothing
                        Try
                            If oDBCmmd IsNot Nothing Then
                                If oDBCmmd.Parameters IsNot Nothing Then
                                    While oDBCmmd.Parameters.Count > 0
                                        oDBCmmd.Parameters.RemoveAt(0)
                                    End While
                                End If
                            End If
                        Catch

                        End Try
                        Try
                            oDBCmmd.Dispose()
                        Catch xxx As Exception

                        End Try
                        oDBCmmd = Nothing
                        Try
                            adapter.Dispose()
                        Catch ex2 As Exception

                        End Try
                        Try
                            ' Here the connection is disposed even when bKeepConnectionOpen is
                            ' True.
                            oDBConn.Dispose()
                        Catch ex2 As Exception

                        End Try
                        Throw ex
                    End Try
                End With

                ' The Finally block below runs before control returns but never touches datTable,
                ' so the caller receives the filled table.
                Return datTable
            Finally
                ' With bKeepConnectionOpen True the connection is neither closed nor disposed by
                ' this block.
                If Not bKeepConnectionOpen Then
                    Try
                        If oDBConn.State = ConnectionState.Open Then
                            oDBConn.Close()
                        End If
                    Catch

                    End Try
                End If
                Try
                    If oDBCmmd IsNot Nothing Then
                        If oDBCmmd.Parameters IsNot Nothing Then
                            While oDBCmmd.Parameters.Count > 0
                                oDBCmmd.Parameters.RemoveAt(0)
                            End While
                        End If
                    End If
                Catch

                End Try
                Try
                    oDBCmmd.Dispose()
                Catch x As Exception

                End Try
                ' Clearing oDBCmmd here means the outer handler finds no command left to strip
                ' when it runs after this block.
                oDBCmmd = Nothing
                Try
                    adapter.Dispose()
                Catch x As Exception

                End Try
                If Not bKeepConnectionOpen Then
                    Try
                        oDBConn.Dispose()
                    Catch x As Exception

                    End Try
                End If
            End Try
        Catch ex As Exception
            Try
                ' Reached when anything inside the first fill attempt threw, after its Finally has
                ' already cleaned up. The connection is closed, a new one requested, and the whole
                ' build-and-fill sequence runs a second time. An exception there propagates to the
                ' caller.
                Me.CloseConnection()
            Catch

            End Try
            oDBConn = Me.EvlavelConnection()
            ' A Nothing connection here returns Nothing, and the first attempt's exception is not
            ' rethrown.
            If oDBConn Is Nothing Then
                Return Nothing
            End If
            If oDBCmmd IsNot Nothing Then
                If oDBCmmd.Parameters IsNot Nothing Then
                    While oDBCmmd.Parameters.Count > 0
                        oDBCmmd.Parameters.RemoveAt(0)
                    End While
                End If
            End If
            oDBCmmd = Nothing
            Try
                oDBCmmd = New OleDbCommand(procedureName, oDBConn)
                oDBCmmd.CommandType = CommandType.StoredProcedure
                oDBCmmd.CommandTimeout = Me.mnCommandTimeout
            Catch exCmd As Exception
                Try
                    oDBCmmd.Dispose()
                Catch xxx As Exception
                    Me.SetKHError(KHErrorCodes.CommandFailure, xxx.ToString & vbNewLine & xxx.Message)
                End Try
                Try
                    Me.LogError(exCmd, procedureName + "(" + Me.ListParameters(parameters) + ")")
                Catch

                End Try
                Throw exCmd
            End Try

            ' The first attempt's cleanup removed these parameters from its command, so adding
            ' them to the new command does not clash.
            If Not parameters Is Nothing Then
                oDBCmmd.Parameters.AddRange(parameters)
            End If

            adapter = Nothing

            Try
                adapter = New OleDbDataAdapter
                adapter.SelectCommand = oDBCmmd
            Catch exAdapt As Exception
                Try
                    Me.LogError(exAdapt, procedureName + "(" + Me.ListParameters(parameters) + ")")
                Catch
                End Try
                Me.SetKHError(KHErrorCodes.CommandFailure, exAdapt.ToString & vbNewLine & exAdapt.Message)
                Try
                    If oDBCmmd IsNot Nothing Then
                        If oDBCmmd.Parameters IsNot Nothing Then
                            While oDBCmmd.Parameters.Count > 0
                                oDBCmmd.Parameters.RemoveAt(0)
                            End While
                        End If
                    End If
                Catch

                End Try
                Try
                    oDBCmmd.Dispose()
                Catch xxx As Exception

                End Try
                oDBCmmd = Nothing
                Try
                    adapter.Dispose()
                Catch x As Exception

                End Try
                Throw exAdapt
            End Try
            If oDBConn.State <> ConnectionState.Open Then
                OpenReleasingParameters(oDBConn, oDBCmmd, adapter)
            End If
            ' This repeats the first attempt's fill, retry and cleanup. No further fallback
            ' follows, so a failure here leaves the method.
            Try
                With adapter
                    Try
                        .SelectCommand.CommandTimeout = 120
                        .MissingSchemaAction = MissingSchemaAction.AddWithKey
                        .MissingMappingAction = MissingMappingAction.Passthrough
                        datTable = New DataTable
                        Try
                            .Fill(datTable)
                        Catch
                            Try
                                oDBConn.Open()
                            Catch

                            End Try
                            datTable.Clear()
                            .Fill(datTable)
                        End Try
                    Catch ex2 As Exception
                        Me.SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbNewLine & ex2.Message)
                        Try
                            Me.LogError(ex2, procedureName + "(" + Me.ListParameters(parameters) + ")")
                        Catch
                        End Try
                        Try
                            datTable.Dispose()
                        Catch

                        End Try
                        datTable = Nothing
                        Try
                            If oDBCmmd IsNot Nothing Then
                                If oDBCmmd.Parameters IsNot Nothing Then
                                    While oDBCmmd.Parameters.Count > 0
                                        oDBCmmd.Parameters.RemoveAt(0)
                                    End While
                                End If
                            End If
                        Catch

                        End Try
                        Try
                            oDBCmmd.Dispose()
                        Catch xxx As Exception

                        End Try
                        oDBCmmd = Nothing
                        Try
                            adapter.Dispose()
                        Catch x As Exception

                        End Try
                        Try
                            ' The connection is disposed before rethrowing, whatever
                            ' bKeepConnectionOpen says.
                            oDBConn.Dispose()
                        Catch ex33 As Exception

                        End Try
                        Throw ex2
                    End Try
                End With

                Return datTable
            Finally
                If Not bKeepConnectionOpen Then
                    Try
                        If oDBConn.State = ConnectionState.Open Then
                            oDBConn.Close()
                        End If
                    Catch

                    End Try
                End If
                Try
                    If oDBCmmd IsNot Nothing Then
                        If oDBCmmd.Parameters IsNot Nothing Then
                            While oDBCmmd.Parameters.Count > 0
                                oDBCmmd.Parameters.RemoveAt(0)
                            End While
                        End If
                    End If
                Catch

                End Try
                Try
                    oDBCmmd.Dispose()
                Catch x As Exception

                End Try
                oDBCmmd = Nothing
                Try
                    adapter.Dispose()
                Catch x As Exception

                End Try
                ' The kept-open case leaves the connection from the second EvlavelConnection call
                ' open for the caller's next use.
                If Not bKeepConnectionOpen Then
                    Try
                        oDBConn.Dispose()
                    Catch x As Exception

                    End Try
                End If
            End Try


        End Try
    End Function


    ''' <summary>
    ''' Delegates to FillDataSetWithoutTransaction and returns that DataSet's first table object
    ''' itself. Nothing comes back for a missing DataSet, an empty Tables collection or any
    ''' exception, so a caller cannot tell a failure from an empty result.
    ''' </summary>
    Public Function FillDataTableWithoutTransaction(ByVal procedureName As String, ByVal parameters() As System.Data.OleDb.OleDbParameter, ByVal bKeepConnectionOpen As Boolean) As System.Data.DataTable
        Dim ds As System.Data.DataSet = Nothing
        Try

            ds = Me.FillDataSetWithoutTransaction(procedureName, parameters, bKeepConnectionOpen)
            If ds IsNot Nothing AndAlso ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                Return ds.Tables(0)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        Finally
            ' The DataSet is disposed on every path, including after the Return above, while its
            ' first table is still handed to the caller.
            If ds IsNot Nothing Then
                ds.Dispose()
            End If
        End Try
    End Function

    Public Function FillDataTableWithoutTransaction(ByVal procedureName As String, ByVal parameters() As System.Data.OleDb.OleDbParameter) As System.Data.DataTable
        ' Leaving out bKeepConnectionOpen keeps the connection open after the call.
        Return FillDataTableWithoutTransaction(procedureName, parameters, True)
    End Function

    Public Function FillDataTableWithoutTransaction(ByVal procedureName As String) As System.Data.DataTable
        ' Runs the procedure with no parameters and keeps the connection open.
        Return FillDataTableWithoutTransaction(procedureName, Nothing, True)
    End Function

End Class
