' Keeps one OleDb connection per instance and runs commands over it. EvlavelConnection returns the
' cached connection while it is open. Otherwise it opens a new one from the shared connection
' string, runs a blocker-removal procedure, looks up a handler code by email and checks once per
' process whether the server is Azure. RunSQLCommand builds its commands on that connection, and
' FillDataTable goes through FillDataSet. The connection string, database type, Azure flag,
' handler, email and the details parsed from failed logins are Shared, so every instance sees
' them; the connection, timeout, error text and exception list belong to each instance. Each risky
' step records an error through SetKHError first and calls ClearKHError only on success, so after
' a failure the recorded error names the step that failed.
Imports GalvoNix.KHData.KHErrorCodes
Partial Public Class KHData
    Implements IDisposable

#Region "CLASS FIELDS"
    ''' <summary>
    ''' Copied onto CommandTimeout of every command this file creates, both the blocker removal and
    ''' RunSQLCommand.
    ''' </summary>
    Private mnCommandTimeout As Integer
    Private msError As String
    Private moConn As OleDb.OleDbConnection
    ''' <summary>
    ''' Nothing in this file clears the list, so the failure message built in EvlavelConnection also
    ''' lists exceptions from earlier calls.
    ''' </summary>
    Private moExceptionList As List(Of Exception)
    Private Shared msConnectionString As String
    ''' <summary>
    ''' Three states: 0 means not yet checked, 1 means not Azure or the check failed, 2 means the
    ''' engine edition is 5. Because the field is Shared, the check runs at most once per process.
    ''' </summary>
    Private Shared mnIsAzure As Integer
    Private Shared msDBType As String
    Private Shared msAzureHandler As String
    Private Shared msAzureEmailAddress As String
    ''' <summary>
    ''' Set only when a failed open yields a client IP, so callers can tell a firewall refusal from
    ''' other connection failures.
    ''' </summary>
    Private Shared msAzureError As String
    Private Shared msAzureIP As String

#End Region

#Region "CONNECTION CODE"
    ''' <summary>
    ''' Base connection procedure. All connections are now in the form
    ''' [moConn] and should be called as OleDbCommand object with the base
    ''' Connection property of [moConn]. This ensures the same copy of the
    ''' connection is used for all database transactions.
    ''' </summary>
    ''' <returns>The one and only connection for a Galvonix object</returns>
    Public Function EvlavelConnection() As OleDb.OleDbConnection
        ' An open cached connection is returned at once. A cached connection in any other state is
        ' closed, disposed and dropped, and a fresh one is built below.
        If moConn IsNot Nothing Then
            If moConn.State = Data.ConnectionState.Open Then
                Call ClearKHError()
                Return moConn
            Else
                ' Close and Dispose are wrapped separately so that a failure in Close still lets
                ' Dispose run and the field still gets cleared.
                Call SetKHError(ConnectionFailure, "Connection closed or broken")
                Try
                    moConn.Close()
                Catch expError As Exception
                    moExceptionList.Add(expError)
                End Try
                Try
                    moConn.Dispose()
                Catch expError As Exception
                    moExceptionList.Add(expError)
                End Try
                Try
                    moConn = Nothing
                Catch expError As Exception
                    moExceptionList.Add(expError)
                End Try
            End If

        ElseIf msDBType = "SQL" Then
            Call SetKHError(ConnectionFailure, "Invalid connection string")

        Else
            Call SetKHError(ConnectionFailure, "Unable to connect to the database. Have you logged in to Evlavel 365?")

        End If

        If String.IsNullOrEmpty(msConnectionString) = True Then
            Call SetKHError(ConnectionFailure, "Invalid connection string - Connection String is empty")
            Return Nothing
        End If

        ' A string containing "tcp:;" names no server after the protocol prefix, so it is rejected
        ' without trying to open.
        If msConnectionString.IndexOf("tcp:;") > -1 Then
            Call SetKHError(ConnectionFailure, "Invalid connection string - no connection is possible, empty tcp")
            Return Nothing
        End If

        Dim oCon As OleDb.OleDbConnection = Nothing

        Dim bErrorsOccured As Boolean = False
        Try
            ' The error is set before Open so that, if the exception escapes this method, the
            ' recorded error already describes the connection failure.
            If msDBType = "SQL" Then
                Call SetKHError(ConnectionFailure, "Invalid connection string")
            Else
                Call SetKHError(ConnectionFailure, "Unable to connect to the database. Have you logged in to Evlavel 365?")
            End If
            oCon = New OleDb.OleDbConnection()
            oCon.ConnectionString = msConnectionString
            oCon.Open()
        Catch exc As Exception

            If exc.Message IsNot Nothing Then
                ' The IP is the text between "IP address '" (12 characters, hence the +12) and the
                ' next quote. For example, "...IP address 'abc' is not allowed" gives "abc". Parse
                ' errors are ignored and leave the previous value.
                If exc.Message.IndexOf("IP address '") > -1 Then
                    Try
                        msAzureIP = exc.Message.Substring(exc.Message.IndexOf("IP address '") + 12)
                        msAzureIP = msAzureIP.Substring(0, msAzureIP.IndexOf("'"))
                    Catch
                    End Try
                End If
            End If
            If Not String.IsNullOrEmpty(msAzureIP) Then
                msAzureError = "Client is not authorised to access the database"
            End If

            moExceptionList.Add(exc)
            bErrorsOccured = True
        End Try
        ' A connection object that was created but failed to open is closed if needed and
        ' disposed, then set to Nothing, which sends control to the failure branch below.
        If bErrorsOccured = True Then
            Try
                If oCon IsNot Nothing Then
                    Try
                        If oCon.State = Data.ConnectionState.Open Then
                            oCon.Close()
                        End If
                    Catch
                    End Try
                    Try
                        oCon.Dispose()
                    Catch
                    End Try
                End If
            Catch exc As Exception
            End Try
            oCon = Nothing
        End If
        ' Builds one message from the connection string plus each stored exception message on its
        ' own line. It records that message and returns Nothing, leaving moConn as Nothing.
        If oCon Is Nothing Then
            If String.IsNullOrEmpty(msConnectionString) = True Then
                msConnectionString = String.Empty
            End If
            Dim sErrMessage As String = String.Empty
            sErrMessage = "Invalid connection string - no connection for connection string: " & msConnectionString
            If moExceptionList IsNot Nothing Then
                Try
                    Dim nCount As Integer = moExceptionList.Count
                    Dim nIndex As Integer
                    For nIndex = 0 To nCount - 1
                        Dim excError As Exception = Nothing
                        Try
                            excError = moExceptionList.Item(nIndex)
                            If excError IsNot Nothing Then
                                Try
                                    sErrMessage &= vbNewLine & excError.Message
                                Catch
                                End Try
                            End If
                        Catch
                        End Try
                    Next
                Catch
                End Try
            End If
            Call SetKHError(ConnectionFailure, sErrMessage)
            Return Nothing
        End If

        ' clear off any locks
        Try
            ' Runs ky_NETSPRemoveBlockers once per new connection. Any failure to build or run it
            ' is ignored, so a missing procedure does not stop the connection being handed out.
            If oCon.State = Data.ConnectionState.Open Then
                Dim oCmd As OleDb.OleDbCommand = Nothing
                Try
                    oCmd = New OleDb.OleDbCommand("[dbo].[ky_NETSPRemoveBlockers]", oCon)
                    oCmd.CommandType = CommandType.StoredProcedure
                    oCmd.CommandTimeout = mnCommandTimeout
                Catch exc As Exception
                    Try
                        oCmd.Dispose()
                        oCmd = Nothing
                    Catch expError As Exception
                    End Try
                End Try
                If oCmd IsNot Nothing Then
                    Try
                        DebugProc(oCmd)
                        oCmd.ExecuteNonQuery()
                    Catch
                    End Try
                    Try
                        oCmd.Dispose()
                    Catch
                    End Try
                    oCmd = Nothing
                End If
            End If

            ' The lookup runs only when an email is set and no handler is cached. If the procedure
            ' returns no rows, the handler is stored as empty, so the lookup repeats on the next
            ' new connection.
            If String.IsNullOrEmpty(msAzureEmailAddress) = False AndAlso String.IsNullOrEmpty(msAzureHandler) = True Then
                Dim sHandlerCode As String = String.Empty
                Dim oUserHandler As DataSet = Nothing
                Dim aParams(0) As OleDb.OleDbParameter
                Dim oUserParam As New OleDb.OleDbParameter("email", OleDb.OleDbType.VarChar, 100)
                oUserParam.Value = msAzureEmailAddress
                aParams(0) = oUserParam
                Try
                    oUserHandler = FillDataSetWithoutTransaction(oCon, "[dbo].[ky_NETSPGetHandlerFromEmailAddress]", aParams)
                Catch
                    ' The failed lookup has disposed oCon. It is opened again, so that the caller
                    ' does not get a closed connection that sets up another one and looks up again.
                    If oCon.State <> Data.ConnectionState.Open Then
                        oCon.ConnectionString = msConnectionString
                        oCon.Open()
                    End If
                End Try
                If oUserHandler IsNot Nothing Then
                    If oUserHandler.Tables IsNot Nothing AndAlso oUserHandler.Tables.Count > 0 _
            AndAlso oUserHandler.Tables(0).Rows IsNot Nothing _
            AndAlso oUserHandler.Tables(0).Rows.Count > 0 Then
                        ' Only the HandlerCode column of the first row of the first table is read;
                        ' any other rows are ignored.
                        sHandlerCode = CType(oUserHandler.Tables(0).Rows(0)("HandlerCode"), String)
                    End If
                    Try
                        oUserHandler.Dispose()
                    Catch
                    End Try
                    oUserHandler = Nothing
                    msAzureHandler = sHandlerCode
                End If
            End If
        Catch
        End Try

        ' All failure paths have returned by this point, so the error state from the open attempt
        ' is cleared.
        Call ClearKHError()

        ' The new connection replaces the cached one, so later calls return it while it stays
        ' open.
        moConn = oCon
        If oCon Is Nothing Then
            Call SetKHError(ConnectionFailure, "Invalid connection string (2) - no connection for connection string: " & msConnectionString)
        ElseIf mnIsAzure = 0 Then
            ' The query returns a single bit column, IsAzure, which is 1 only when
            ' SERVERPROPERTY('EngineEdition') is 5. Any failure to run or read it is counted as
            ' not Azure (1), so the check is not retried.
            Dim oData As DataSet = Nothing
            Try
                oData = FillDataSetFromStatementWithoutTransaction("SELECT ISNULL((SELECT CASE WHEN SERVERPROPERTY ('EngineEdition') = 5 THEN CONVERT(BIT, 1) ELSE CONVERT(BIT, 0) END), CONVERT(BIT, 0)) AS [IsAzure]", True)
                If CType(oData.Tables(0).Rows(0)("IsAzure"), Boolean) = True Then
                    mnIsAzure = 2
                Else
                    mnIsAzure = 1
                End If
            Catch
                mnIsAzure = 1
            Finally
                If oData IsNot Nothing Then
                    Try
                        oData.Dispose()
                    Catch
                    End Try
                    oData = Nothing
                End If
            End Try
        End If
        Return oCon
    End Function

    ''' <summary>
    ''' Procedure to run insert, update and delete SQL commands.
    ''' Will try up to 2 times to run the CMD against the Evlavel Database,
    ''' with an attempt to reopen a connection used if the SQL command fails.
    ''' </summary>
    ''' <param name="strSQL">The SQL command string to be executed.</param>
    ''' <returns>True if the command has run without failure.</returns>
    Public Function RunSQLCommand(ByVal strSQL As String) As Boolean
        ' If no connection is available, the method returns False without throwing. The recorded
        ' error comes from EvlavelConnection.
        Dim oDbCon As OleDb.OleDbConnection = EvlavelConnection()
        If oDbCon Is Nothing Then
            Return False
        End If
        ' Each SetKHError call names the step about to run, so an exception thrown past this
        ' method leaves the matching error recorded.
        Call SetKHError(CommandFailure, "Failed to create command object")
        Dim oCmd As OleDb.OleDbCommand
        Try
            oCmd = New OleDb.OleDbCommand(strSQL, oDbCon)
        Catch exc As Exception
            Try
                Call LogError(exc, strSQL)
            Catch
            End Try
            msError = msError & vbNewLine & exc.ToString & " - " & exc.Message
            oCmd = Nothing
            ' A failure to create the command is logged, appended to msError and rethrown, with no
            ' retry.
            Throw exc
        End Try
        Call SetKHError(CommandFailure, "Failed to execute command")
        Try
            oCmd.CommandTimeout = mnCommandTimeout
            If Debugger.IsAttached Then
                Trace.WriteLine(Date.Now.ToString("yyyy/MM/dd hh:mm:ss.fff") & " - SQL CALL: " & oCmd.CommandText)
            End If
            oCmd.ExecuteNonQuery()
        Catch exc As Exception
            ' The first execution failure is not logged. The cached connection is closed so that
            ' EvlavelConnection opens a fresh one, and the whole command is run once more.
            oCmd.Dispose()
            Try
                CloseConnection()
            Catch
            End Try
            ' now try again
            oDbCon = EvlavelConnection()
            If oDbCon Is Nothing Then
                Return False
            End If
            If oDbCon.State <> Data.ConnectionState.Open Then
                oDbCon.Open()
            End If
            Call SetKHError(CommandFailure, "Failed to create command object")
            Try
                oCmd = New OleDb.OleDbCommand(strSQL, oDbCon)
            Catch exc2 As Exception
                Try
                    Call LogError(exc2, strSQL)
                Catch
                End Try
                ' After a failure to create the retry command, the text of the first exception and
                ' the message of the second are both kept in msError.
                msError = msError & vbNewLine & exc.ToString & " - " & exc2.Message
                oCmd = Nothing
                Throw exc2
            End Try
            Try
                oCmd.CommandTimeout = mnCommandTimeout
                If Debugger.IsAttached Then
                    Trace.WriteLine(Date.Now.ToString("yyyy/MM/dd hh:mm:ss.fff") & " - SQL CALL: " & oCmd.CommandText)
                End If
                ' A second failure is logged, appended to msError and rethrown. A caller therefore
                ' sees False only when no connection could be obtained.
                oCmd.ExecuteNonQuery()
            Catch exc2 As Exception
                Try
                    Call LogError(exc2, strSQL)
                Catch
                End Try
                msError = msError & vbNewLine & exc2.ToString & " - " & exc2.Message
                oCmd.Dispose()
                oCmd = Nothing
                Throw exc2
            End Try
        End Try
        ' After success on either attempt, the command is disposed and the error state cleared
        ' before returning True.
        oCmd.Dispose()
        oCmd = Nothing
        Call ClearKHError()
        Return True
    End Function

    ''' <summary>
    ''' Close connection call
    ''' </summary>
    Public Sub CloseConnection()
        ' Clearing moConn makes the next EvlavelConnection open a new connection. Shared state
        ' such as mnIsAzure and the cached handler is left as is.
        If moConn IsNot Nothing Then
            Try
                moConn.Close()
            Catch exc As Exception
            End Try
            Try
                moConn.Dispose()
            Catch exc As Exception
            End Try
            moConn = Nothing
        End If

    End Sub

    ''' <summary>
    ''' All exceptions are added to this list; The "Handled" objects are 
    ''' not deleted, they purely represent an attempt to stop the software process faults!
    ''' </summary>
    ''' <returns>A list of all exceptions that have occured during program running</returns>
    Public Function ExceptionList() As List(Of Exception)
        ' An empty list is returned in place of Nothing so callers can enumerate without a null
        ' check. Items added to that list are not kept.
        If moExceptionList Is Nothing Then
            Return New List(Of Exception)
        End If
        Return moExceptionList
    End Function

    ''' <summary>
    ''' Fills a DataTable from a stored procedure
    ''' </summary>
    ''' <param name="procedureName">The stored procedure name</param>
    ''' <param name="bKeepConnectionOpen">keep connection open</param>
    ''' <returns>DataTable</returns>
    Public Function FillDataTable(procedureName As String, Optional bKeepConnectionOpen As Boolean = True) As DataTable
        ' Passes Nothing as the parameter array. Only the first result table is returned, and no
        ' tables or any exception gives Nothing rather than an error.
        Dim oDSet As DataSet = Nothing
        Try
            oDSet = FillDataSet(procedureName, Nothing, bKeepConnectionOpen)
            If oDSet IsNot Nothing AndAlso oDSet.Tables IsNot Nothing AndAlso oDSet.Tables.Count > 0 Then
                Return oDSet.Tables(0)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        Finally
            If oDSet IsNot Nothing Then oDSet.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fills a DataTable from a stored procedure
    ''' </summary>
    ''' <param name="procedureName">The stored procedure name</param>
    ''' <param name="parameters">An array of OleDbParameter</param>
    ''' <param name="bKeepConnectionOpen">keep connection open</param>
    ''' <returns>DataTable</returns>
    Public Function FillDataTable(procedureName As String,
                                  parameters() As OleDb.OleDbParameter,
                                  Optional bKeepConnectionOpen As Boolean = True) As DataTable
        Dim oDSet As DataSet = Nothing
        Try
            ' Same as the parameterless overload, but forwards the caller's parameter array to
            ' FillDataSet. Any exception is swallowed and turns into a Nothing result.
            oDSet = FillDataSet(procedureName, parameters, bKeepConnectionOpen)
            If oDSet IsNot Nothing AndAlso oDSet.Tables IsNot Nothing AndAlso oDSet.Tables.Count > 0 Then
                Return oDSet.Tables(0)
            Else
                Return Nothing
            End If
        Catch
            Return Nothing
        Finally
            If oDSet IsNot Nothing Then oDSet.Dispose()
        End Try
    End Function

#End Region
End Class
