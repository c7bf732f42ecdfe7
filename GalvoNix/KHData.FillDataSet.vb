#Region "Option Statements"
Option Strict On
Option Explicit On
Imports System.Data.Common
Imports System.Data.OleDb
#End Region

Partial Public Class KHData
    Implements IDisposable


    Private moIsolationLevel As IsolationLevel

#Region "KH Data Methods"

#Region "FillDataSet()"

    ''' <summary>
    ''' Runs procedureName as a stored procedure inside a transaction and returns the filled
    ''' DataSet. A failure in the transactional part gets exactly one retry on a new connection.
    ''' Returns Nothing if no connection can be obtained.
    ''' </summary>
    Public Function FillDataSet(ByVal procedureName As String, Optional ByVal bKeepConnectionOpen As Boolean = True) As DataSet

        Dim ds As DataSet = Nothing
        Dim con As OleDbConnection = EvlavelConnection()
        ' No error code is recorded when the first connection is missing, unlike the retry path,
        ' which records ConnectionFailure.
        If con Is Nothing Then Return Nothing

        Dim com As OleDbCommand = Nothing

        Try
            'Instantiate but DON'T open the connection, and add it to the command
            com = New OleDbCommand(procedureName, con)
            com.CommandType = CommandType.StoredProcedure
            com.CommandTimeout = mnCommandTimeout

        Catch ex As Exception
            Try
                If com IsNot Nothing Then com.Dispose()
            Catch exCleanup As Exception
                Try
                    Call LogError(exCleanup, procedureName)
                Catch
                End Try
                ' A failed cleanup is logged and recorded, but the original exception is still the
                ' one thrown.
                Call SetKHError(KHErrorCodes.CommandFailure, exCleanup.ToString & vbCrLf & exCleanup.Message)
            End Try

            Throw ex
        End Try

        Dim sqlDataAdapter As OleDbDataAdapter = Nothing

        Try
            sqlDataAdapter = New OleDbDataAdapter()
            sqlDataAdapter.SelectCommand = com

        Catch ex As Exception
            Try
                ' Logging is wrapped so that a failure while logging cannot replace the exception
                ' being reported.
                Call LogError(ex, procedureName)
            Catch
            End Try
            Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
            Try
                com.Dispose()
            Catch exCleanup As Exception

            End Try
            Try
                sqlDataAdapter.Dispose()
            Catch exCleanup As Exception

            End Try

            Throw ex
        End Try

        ' The connection may already be open from an earlier call that kept it open. This open
        ' sits outside the retry Try, so an open failure goes straight to the caller.
        If con.State <> ConnectionState.Open Then
            con.Open()
        End If
        Try
            ' BeginTransaction needs an open connection. The command must also carry this
            ' transaction, or OLE DB refuses to execute it while a local transaction is pending.
            Using oTrans As OleDbTransaction = con.BeginTransaction(moIsolationLevel)
                'Recall ... this unsophisticated, nonetheless effective pattern:
                'basically does a .Fill to the data adapter and which in turn 
                'after the SP runs fills itself from the DB with the DS, Where
                'the table passed is filled by the DB in the data adapter and Command.

                'Created a new DataSet
                'inside of the Adapter and Command connection must also be Opened
                '(like this routine)
                'called the Fill method with the DS in paramater
                'and you are rewarded with a DS filled with your command actually being
                'executed.
                Try
                    'Finally assign Transaction to the real Com
                    sqlDataAdapter.SelectCommand.Transaction = oTrans

                    ' This replaces the mnCommandTimeout value set when the command was created,
                    ' so Fill always gets 120 seconds.
                    sqlDataAdapter.SelectCommand.CommandTimeout = 120
                    ' AddWithKey loads key information, so the filled tables get their primary
                    ' keys. Passthrough keeps the source column names.
                    sqlDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    sqlDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough

                    ds = New DataSet()
                    Call DebugProc(com)
                    'With transaction passed to real sqlDataAdapter.Fill()
                    sqlDataAdapter.Fill(ds)

                    ' The commit happens only after Fill has read every result set. Any failure
                    ' before it rolls back.
                    oTrans.Commit()
                Catch ex As Exception
                    ' The error is recorded first, then the rollback, logging and disposal run.
                    ' Disposal here includes the connection, whatever bKeepConnectionOpen says.
                    ' The rethrow reaches the outer Catch, which starts the single retry.
                    Call SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbCrLf & ex.Message)
                    Try
                        oTrans.Rollback()
                    Catch
                    End Try

                    Try
                        Call LogError(ex, procedureName)
                    Catch
                    End Try

                    Try
                        ds.Dispose()
                    Catch

                    End Try
                    ds = Nothing

                    Try
                        com.Dispose()
                    Catch exCleanup As Exception

                    End Try
                    Try
                        sqlDataAdapter.Dispose()
                    Catch exCleanup As Exception

                    End Try
                    Try
                        con.Dispose()
                    Catch exCleanup As Exception

                    End Try
                    Throw ex
                Finally
                    ' Finally also runs before Return ds. With bKeepConnectionOpen True, a
                    ' successful call leaves the connection open for reuse.
                    If bKeepConnectionOpen = False Then
                        Try
                            If con.State = ConnectionState.Open Then
                                con.Close()
                            End If
                        Catch

                        End Try
                    End If

                    ' The command and adapter are disposed on every path. The returned DataSet
                    ' does not depend on them.
                    Try
                        com.Dispose()
                    Catch

                    End Try
                    Try
                        sqlDataAdapter.Dispose()
                    Catch

                    End Try
                    If bKeepConnectionOpen = False Then
                        Try
                            con.Dispose()
                        Catch

                        End Try
                    End If
                End Try

                ' The Using block disposes the committed transaction as the method returns.
                Return ds
            End Using

        Catch ex As Exception
            ' Retry path: the old connection is dropped and a new one is requested before
            ' everything is rebuilt from scratch.
            Try
                Call CloseConnection()
            Catch
            End Try

            con = EvlavelConnection()
            If con Is Nothing Then
                Try
                    Call SetKHError(KHErrorCodes.ConnectionFailure)
                Catch

                End Try
                ' Here the first exception is swallowed, and the caller sees only Nothing plus the
                ' ConnectionFailure code.
                Return Nothing
            End If

            com = Nothing
            Try
                'Instantiate but DON'T open the connection, and add it to the command
                com = New OleDbCommand(procedureName, con)
                com.CommandType = CommandType.StoredProcedure
                com.CommandTimeout = mnCommandTimeout

            Catch exLvl1 As Exception
                Try
                    If com IsNot Nothing Then com.Dispose()
                Catch exLvl2 As Exception
                    Try
                        Call LogError(exLvl2, procedureName)
                    Catch
                    End Try
                    Call SetKHError(KHErrorCodes.CommandFailure, exLvl2.ToString & vbCrLf & exLvl2.Message)
                End Try

                Throw exLvl1
            End Try

            sqlDataAdapter = Nothing
            Try
                sqlDataAdapter = New OleDbDataAdapter()
                sqlDataAdapter.SelectCommand = com

            Catch exLvl1 As Exception
                Try
                    Call LogError(exLvl1, procedureName)
                Catch
                End Try
                Call SetKHError(KHErrorCodes.CommandFailure, exLvl1.ToString & vbCrLf & exLvl1.Message)
                Try
                    com.Dispose()
                Catch exLvl2 As Exception

                End Try
                Try
                    sqlDataAdapter.Dispose()
                Catch exLvl2 As Exception

                End Try

                Throw exLvl1
            End Try

            ' On this second attempt, every failure, including this open, goes to the caller with
            ' no further retry.
            If con.State <> ConnectionState.Open Then
                con.Open()
            End If

            Using oTrans As OleDbTransaction = con.BeginTransaction(moIsolationLevel)
                'Recall ... this unsophisticated, nonetheless effective pattern:
                'basically does a .Fill to the data adapter and which in turn 
                'after the SP runs fills itself from the DB with the DS, Where
                'the table passed is filled by the DB in the data adapter and Command.

                'Created a new DataSet
                'inside of the Adapter and Command connection must also be Opened
                '(like this routine)
                'called the Fill method with the DS in paramater
                'and you are rewarded with a DS filled with your command actually being
                'executed.
                Try
                    'Finally assign Transaction to the real Com
                    sqlDataAdapter.SelectCommand.Transaction = oTrans

                    sqlDataAdapter.SelectCommand.CommandTimeout = 120
                    sqlDataAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    sqlDataAdapter.MissingMappingAction = MissingMappingAction.Passthrough
                    ds = New DataSet()
                    Call DebugProc(com)
                    'With transaction passed to real sqlDataAdapter.Fill()
                    sqlDataAdapter.Fill(ds)

                    oTrans.Commit()
                Catch exLvl2 As Exception
                    Call SetKHError(KHErrorCodes.CommandFailure, exLvl2.ToString & vbCrLf & exLvl2.Message)
                    Try
                        oTrans.Rollback()
                    Catch
                    End Try

                    Try
                        Call LogError(exLvl2, procedureName)
                    Catch
                    End Try

                    Try
                        ds.Dispose()
                    Catch

                    End Try
                    ds = Nothing

                    Try
                        com.Dispose()
                    Catch exLvl3 As Exception

                    End Try
                    Try
                        sqlDataAdapter.Dispose()
                    Catch exLvl3 As Exception

                    End Try
                    Try
                        con.Dispose()
                    Catch exLvl3 As Exception

                    End Try

                    ' This is the final failure, so it leaves the method.
                    Throw exLvl2
                Finally
                    If bKeepConnectionOpen = False Then
                        Try
                            If con.State = ConnectionState.Open Then con.Close()
                        Catch

                        End Try
                    End If

                    Try
                        com.Dispose()
                    Catch

                    End Try
                    Try
                        sqlDataAdapter.Dispose()
                    Catch

                    End Try
                    If bKeepConnectionOpen = False Then
                        Try
                            con.Dispose()
                        Catch

                        End Try
                    End If
                End Try

                Return ds
            End Using
        End Try
    End Function

#End Region


#End Region


End Class
