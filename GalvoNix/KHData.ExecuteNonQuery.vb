' Runs either SQL text or a stored procedure as a non-query inside a transaction at
' moIsolationLevel, and returns the affected-row count, or -1 when EvlavelConnection yields no
' connection. All three methods take the same path: get a connection, build a command with
' mnCommandTimeout, open the connection if needed, begin a transaction, pass the command to
' DebugProc, execute, and commit. On a failure inside that block, the error is recorded through
' SetKHError and LogError and the transaction is rolled back. The outer handler then calls
' CloseConnection, takes a fresh connection and repeats the sequence once, and any failure in that
' second attempt reaches the caller. bKeepConnectionOpen decides whether the connection is closed
' and disposed after each attempt.
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.OleDb

Partial Public Class KHData
   Implements IDisposable

#Region " Private Data "
#End Region 'Private Data

#Region " Public Interface "
   ''' <summary>
   ''' Executes sStatement as plain command text, with the default CommandType. It returns the
   ''' provider's row count, so statements that change nothing give 0. Statements the provider does
   ''' not count may give -1, the same value this method returns when no connection is available.
   ''' </summary>
   Public Function ExecuteStatement(ByVal sStatement As String,
                                    Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer

      Dim oConn As OleDbConnection
      Dim oCmd As OleDbCommand
      Dim nRows As Integer

      ' A missing connection is reported as -1 rather than as an exception, so callers have to
      ' check the return value.
      oConn = EvlavelConnection()
      If oConn Is Nothing Then
         Return -1
      End If

      oCmd = Nothing

      ' A failure while building the command is rethrown after cleanup is attempted. It happens
      ' before any transaction and outside the retry block, so it is not retried.
      Try
         oCmd = New OleDbCommand(sStatement, oConn)
         ' The same timeout also applies to the retry command. A statement that times out
         ' therefore counts as a failure, triggers one retry, and can take up to twice the limit
         ' in total.
         oCmd.CommandTimeout = mnCommandTimeout
      Catch ex As Exception
         Try
            oCmd.Dispose()
         Catch ex1 As Exception
            Try
               LogError(ex1, sStatement)
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbNewLine & ex1.Message)
         End Try
         Throw ex
      End Try

      ' The connection may already be open. An exception from Open here is outside the retry block
      ' and goes straight to the caller.
      If oConn.State <> ConnectionState.Open Then
         oConn.Open()
      End If

      ' Anything thrown inside this block goes to the retry handler below, including a failed
      ' BeginTransaction or a rethrow from the inner handler.
      Try
         ' The Using disposes the transaction whether the block commits or throws.
         Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
            Try
               ' OleDb requires a command on a connection with a pending transaction to carry that
               ' transaction, so it is attached before execution.
               oCmd.Transaction = oTrans
               ' DebugProc receives the fully prepared command, with its transaction set, just
               ' before it runs.
               DebugProc(oCmd)
               nRows = oCmd.ExecuteNonQuery()
               ' Commit comes only after ExecuteNonQuery returns, so a statement that throws
               ' leaves nothing committed.
               oTrans.Commit()
            Catch ex As Exception
               ' The error is recorded before the rollback is tried, so a rollback failure cannot
               ' prevent it from being recorded.
               SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)
               Try
                  oTrans.Rollback()
               Catch
               End Try
               Try
                  LogError(ex, sStatement)
               Catch
               End Try
               Try
                  ' The command and connection are disposed here before the rethrow. The Finally
                  ' block may try to close and dispose them again, and each of those calls is
                  ' wrapped so that it cannot replace the exception being rethrown.
                  oCmd.Dispose()
               Catch ex1 As Exception
               End Try
               Try
                  oConn.Dispose()
               Catch ex2 As Exception
               End Try
               ' Rethrowing sends control to the outer handler, which runs the statement again. A
               ' statement that fails at the database is therefore attempted twice.
               Throw ex
            Finally
               ' With bKeepConnectionOpen False, the connection is closed and disposed after each
               ' attempt, whether it succeeded or not. With True it is left alone on success, but
               ' the error path above has already disposed it on failure.
               If Not bKeepConnectionOpen Then
                  Try
                     If (oConn.State = ConnectionState.Open) Then
                        oConn.Close()
                     End If
                  Catch
                  End Try
               End If
               Try
                  ' The command is disposed on every exit from the attempt; it is created anew for
                  ' each attempt, and the connection is what may outlive the call.
                  oCmd.Dispose()
               Catch
               End Try
               If Not bKeepConnectionOpen Then
                  Try
                     oConn.Dispose()
                  Catch
                  End Try
               End If
            End Try
         End Using
      Catch ex As Exception
         Try
            ' CloseConnection runs first, so the retry asks EvlavelConnection for a connection
            ' only after the failed one has been closed.
            CloseConnection()
         Catch
         End Try
         ' The retry repeats the first attempt step by step on a fresh connection. There is no
         ' further handler, so a second failure goes to the caller after being logged again.
         oConn = EvlavelConnection()
         If oConn Is Nothing Then
            Return -1
         End If
         oCmd = Nothing
         Try
            oCmd = New OleDbCommand(sStatement, oConn)
            oCmd.CommandTimeout = mnCommandTimeout
         Catch ex1 As Exception
            Try
               oCmd.Dispose()
            Catch ex2 As Exception
               Try
                  LogError(ex2, sStatement)
               Catch
               End Try
               SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbNewLine & ex2.Message)
            End Try
            Throw ex1
         End Try
         If oConn.State <> ConnectionState.Open Then
            oConn.Open()
         End If
         Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
            Try
               oCmd.Transaction = oTrans
               DebugProc(oCmd)
               nRows = oCmd.ExecuteNonQuery()
               oTrans.Commit()
            Catch ex1 As Exception
               SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbNewLine & ex1.Message)
               Try
                  oTrans.Rollback()
               Catch
               End Try
               Try
                  LogError(ex1, sStatement)
               Catch
               End Try
               Try
                  oCmd.Dispose()
               Catch ex2 As Exception
               End Try
               Try
                  oConn.Dispose()
               Catch ex3 As Exception
               End Try
               Throw ex1
            Finally
               If Not bKeepConnectionOpen Then
                  Try
                     If (oConn.State = ConnectionState.Open) Then
                        oConn.Close()
                     End If
                  Catch
                  End Try
               End If
               Try
                  oCmd.Dispose()
               Catch
               End Try
               If Not bKeepConnectionOpen Then
                  Try
                     oConn.Dispose()
                  Catch
                  End Try
               End If
            End Try
         End Using
      End Try

      ' nRows holds the count from whichever attempt committed. Each failed attempt throws instead
      ' of reaching this point.
      Return nRows
   End Function

   ''' <summary>
   ''' Runs procedureName as a stored procedure with no parameters, using the same two-attempt flow
   ''' as ExecuteStatement. Here the count is returned from inside the Try on the first attempt, or
   ''' at the end of the handler after a successful retry.
   ''' </summary>
   Public Function ExecuteNonQuery(ByVal procedureName As String,
                                   Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer

      Dim oConn As OleDbConnection
      Dim oCmd As OleDbCommand
      Dim nRows As Integer

      oConn = EvlavelConnection()
      If oConn Is Nothing Then
         Return -1
      End If

      oCmd = Nothing

      Try
         oCmd = New OleDbCommand(procedureName, oConn)
         ' StoredProcedure makes the provider treat procedureName as the name of a procedure to
         ' call rather than as SQL text.
         oCmd.CommandType = CommandType.StoredProcedure
         oCmd.CommandTimeout = mnCommandTimeout
      Catch ex As Exception
         Try
            oCmd.Dispose()
         Catch ex1 As Exception
            Try
               LogError(ex1, procedureName)
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbNewLine & ex1.Message)
         End Try
         Throw ex
      End Try

      If oConn.State <> ConnectionState.Open Then
         oConn.Open()
      End If

      Try
         Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
            Try
               oCmd.Transaction = oTrans
               DebugProc(oCmd)
               ' A procedure with SET NOCOUNT ON or no data changes may report 0 or -1 here,
               ' depending on the provider, even when it succeeds.
               nRows = oCmd.ExecuteNonQuery()
               oTrans.Commit()
            Catch ex As Exception
               SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)
               Try
                  oTrans.Rollback()
               Catch
               End Try
               Try
                  LogError(ex, procedureName)
               Catch
               End Try
               Try
                  oCmd.Dispose()
               Catch ex1 As Exception
               End Try
               Try
                  oConn.Dispose()
               Catch ex1 As Exception
               End Try
               Throw ex
            Finally
               If Not bKeepConnectionOpen Then
                  Try
                     If (oConn.State = ConnectionState.Open) Then
                        oConn.Close()
                     End If
                  Catch
                  End Try
               End If
               Try
                  oCmd.Dispose()
               Catch
               End Try
               If Not bKeepConnectionOpen Then
                  Try
                     oConn.Dispose()
                  Catch
                  End Try
               End If
            End Try
         End Using

         Return nRows
      Catch ex As Exception
         ' As in ExecuteStatement, the failed connection is closed before a new one is requested
         ' for the retry.
         Try
            CloseConnection()
         Catch
         End Try
         oConn = EvlavelConnection()
         If oConn Is Nothing Then
            Return -1
         End If
         oCmd = Nothing
         Try
            oCmd = New OleDbCommand(procedureName, oConn)
            oCmd.CommandType = CommandType.StoredProcedure
            oCmd.CommandTimeout = mnCommandTimeout
         Catch ex1 As Exception
            Try
               oCmd.Dispose()
            Catch ex2 As Exception
               Try
                  LogError(ex2, procedureName)
               Catch
               End Try
               SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbNewLine & ex2.Message)
            End Try
            Throw ex1
         End Try
         If oConn.State <> ConnectionState.Open Then
            oConn.Open()
         End If
         Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
            Try
               oCmd.Transaction = oTrans
               DebugProc(oCmd)
               nRows = oCmd.ExecuteNonQuery()
               oTrans.Commit()
            Catch ex1 As Exception
               SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbNewLine & ex1.Message)
               Try
                  oTrans.Rollback()
               Catch
               End Try
               Try
                  LogError(ex1, procedureName)
               Catch
               End Try
               Try
                  oCmd.Dispose()
               Catch ex2 As Exception
               End Try
               Try
                  oConn.Dispose()
               Catch ex4 As Exception
               End Try
               Throw ex1
            Finally
               If Not bKeepConnectionOpen Then
                  Try
                     If (oConn.State = ConnectionState.Open) Then
                        oConn.Close()
                     End If
                  Catch
                  End Try
               End If
               Try
                  oCmd.Dispose()
               Catch
               End Try
               If Not bKeepConnectionOpen Then
                  Try
                     oConn.Dispose()
                  Catch
                  End Try
               End If
            End Try
         End Using

         ' Reached only when the retry commits; a retry failure is rethrown from the inner handler
         ' above.
         Return nRows
      End Try
   End Function

   ''' <summary>
   ''' Runs procedureName as a stored procedure with the caller's OleDbParameter array. Output and
   ''' return values therefore come back through the caller's own parameter objects. Passing Nothing
   ''' for parameters skips AddRange, so the call behaves like the overload without parameters
   ''' except in how failures are logged.
   ''' </summary>
   Public Function ExecuteNonQuery(ByVal procedureName As String,
                                   ByVal parameters() As OleDbParameter,
                                   Optional ByVal bKeepConnectionOpen As Boolean = True) As Integer

      Dim oConn As OleDbConnection
      Dim oCmd As OleDbCommand
      Dim nRows As Integer

      oConn = EvlavelConnection()
      If oConn Is Nothing Then
         Return -1
      End If

      oCmd = Nothing

      Try
         oCmd = New OleDbCommand(procedureName, oConn)
         oCmd.CommandType = CommandType.StoredProcedure
         oCmd.CommandTimeout = mnCommandTimeout
      Catch ex As Exception
         Try
            oCmd.Dispose()
         Catch ex1 As Exception
            Try
               ' Failures of spInsertErrorLog are not passed to LogError, so a failing call to
               ' that procedure does not lead to another LogError call. Other procedures are
               ' logged with ListParameters' text in parentheses after the name.
               If procedureName <> "spInsertErrorLog" Then
                  LogError(ex1, procedureName + "(" + ListParameters(parameters) + ")")
               End If
            Catch
            End Try
            SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbNewLine & ex1.Message)
         End Try
         Throw ex
      End Try

      If oConn.State <> ConnectionState.Open Then
         oConn.Open()
      End If

      Try
         Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
            Try
               If parameters IsNot Nothing Then
                  ' Parameters are added inside the transaction's Try. An AddRange failure is
                  ' therefore rolled back, logged and retried like an execution error.
                  oCmd.Parameters.AddRange(parameters)
               End If
               oCmd.Transaction = oTrans
               DebugProc(oCmd)
               nRows = oCmd.ExecuteNonQuery()
               oTrans.Commit()
            Catch ex As Exception
               SetKHError(KHErrorCodes.CommandFailure, ex.ToString & vbNewLine & ex.Message)
               Try
                  oTrans.Rollback()
               Catch
               End Try
               Try
                  If procedureName <> "spInsertErrorLog" Then
                     LogError(ex, procedureName + "(" + ListParameters(parameters) + ")")
                  End If
               Catch
               End Try
               Try
                  ' An OleDbParameter can belong to only one parameter collection at a time. The
                  ' caller's parameters are detached from this command before it is dropped;
                  ' otherwise adding the same array to the retry command, or reusing it in a later
                  ' call, would throw.
                  If (oCmd IsNot Nothing) AndAlso (oCmd.Parameters IsNot Nothing) Then
                     Do While oCmd.Parameters.Count > 0
                        oCmd.Parameters.RemoveAt(0)
                     Loop
                  End If
               Catch
               End Try
               Try
                  oCmd.Dispose()
               Catch ex1 As Exception
               End Try
               ' Clearing oCmd makes the Finally block's parameter loop see Nothing, so it skips
               ' the detachment already done here.
               oCmd = Nothing
               Try
                  oConn.Dispose()
               Catch ex1 As Exception
               End Try
               Throw ex
            Finally
               If Not bKeepConnectionOpen Then
                  Try
                     If (oConn.State = ConnectionState.Open) Then
                        oConn.Close()
                     End If
                  Catch
                  End Try
               End If
               Try
                  If (oCmd IsNot Nothing) AndAlso (oCmd.Parameters IsNot Nothing) Then
                     Do While oCmd.Parameters.Count > 0
                        oCmd.Parameters.RemoveAt(0)
                     Loop
                  End If
               Catch
               End Try
               Try
                  oCmd.Dispose()
               Catch
               End Try
               ' oCmd is cleared after each attempt so that the retry handler's Nothing check
               ' skips a command whose parameters have already been released.
               oCmd = Nothing
               If Not bKeepConnectionOpen Then
                  Try
                     oConn.Dispose()
                  Catch
                  End Try
               End If
            End Try
         End Using
      Catch ex As Exception
         Try
            CloseConnection()
         Catch
         End Try
         oConn = EvlavelConnection()
         If oConn Is Nothing Then
            Return -1
         End If
         ' Detaches any parameters still held by the first command, for example when
         ' BeginTransaction threw before the Finally could clear oCmd. Only then can the same
         ' array be added to the new command.
         If (oCmd IsNot Nothing) AndAlso (oCmd.Parameters IsNot Nothing) Then
            Do While oCmd.Parameters.Count > 0
               oCmd.Parameters.RemoveAt(0)
            Loop
         End If
         oCmd = Nothing
         Try
            oCmd = New OleDbCommand(procedureName, oConn)
            oCmd.CommandType = CommandType.StoredProcedure
            oCmd.CommandTimeout = mnCommandTimeout
         Catch ex1 As Exception
            Try
               oCmd.Dispose()
            Catch ex2 As Exception
               Try
                  If procedureName <> "spInsertErrorLog" Then
                     LogError(ex2, procedureName + "(" + ListParameters(parameters) + ")")
                  End If
               Catch
               End Try
               SetKHError(KHErrorCodes.CommandFailure, ex2.ToString & vbNewLine & ex2.Message)
            End Try
            Throw ex1
         End Try
         If oConn.State <> ConnectionState.Open Then
            oConn.Open()
         End If
         Using oTrans As OleDbTransaction = oConn.BeginTransaction(moIsolationLevel)
            Try
               If parameters IsNot Nothing Then
                  ' The same parameter objects are added to the retry command, which works only
                  ' because the first command released them above.
                  oCmd.Parameters.AddRange(parameters)
               End If
               oCmd.Transaction = oTrans
               DebugProc(oCmd)
               nRows = oCmd.ExecuteNonQuery()
               oTrans.Commit()
            Catch ex1 As Exception
               SetKHError(KHErrorCodes.CommandFailure, ex1.ToString & vbNewLine & ex1.Message)
               Try
                  oTrans.Rollback()
               Catch
               End Try
               Try
                  If procedureName <> "spInsertErrorLog" Then
                     LogError(ex1, procedureName + "(" + ListParameters(parameters) + ")")
                  End If
               Catch
               End Try
               Try
                  ' This detachment matters less here because no third attempt follows, but it
                  ' still frees the caller's parameters for reuse in a later call.
                  If (oCmd IsNot Nothing) AndAlso (oCmd.Parameters IsNot Nothing) Then
                     Do While oCmd.Parameters.Count > 0
                        oCmd.Parameters.RemoveAt(0)
                     Loop
                  End If
               Catch
               End Try
               Try
                  oCmd.Dispose()
               Catch ex2 As Exception
               End Try
               oCmd = Nothing
               Try
                  oConn.Dispose()
               Catch ex4 As Exception
               End Try
               Throw ex1
            Finally
               If Not bKeepConnectionOpen Then
                  Try
                     If (oConn.State = ConnectionState.Open) Then
                        oConn.Close()
                     End If
                  Catch
                  End Try
               End If
               Try
                  If (oCmd IsNot Nothing) AndAlso (oCmd.Parameters IsNot Nothing) Then
                     Do While oCmd.Parameters.Count > 0
                        oCmd.Parameters.RemoveAt(0)
                     Loop
                  End If
               Catch
               End Try
               Try
                  oCmd.Dispose()
               Catch
               End Try
               oCmd = Nothing
               If Not bKeepConnectionOpen Then
                  Try
                     oConn.Dispose()
                  Catch
                  End Try
               End If
            End Try
         End Using
      End Try

      ' Returns the count from whichever attempt committed. As with the other methods, -1 here can
      ' mean either no connection or a count the provider did not report.
      Return nRows
   End Function

#End Region 'Public Interface

End Class
