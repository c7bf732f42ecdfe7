<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' xUnit makes a new instance for each test, so New and Dispose run around every test. The
''' assembly-wide setting above turns off parallel runs because all tests share one database, one
''' registry hive and shared fields.
''' </summary>
Public Class KHDataTests
    Implements IDisposable

    Private ReadOnly moData As KHData

    ' Returns the CK rows, then fails the first time a session calls it, as a read that drops would.
    Private Const FailsOnce As String = "CREATE OR REPLACE PROCEDURE ky_TestFailsOnce() BEGIN SELECT CK FROM Settings; " &
        "CREATE TEMPORARY TABLE IF NOT EXISTS Tries (Try INT); INSERT INTO Tries VALUES (1); " &
        "IF (SELECT COUNT(*) FROM Tries) = 1 THEN SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Failed once'; END IF; END"

    ' Every test starts with one CK row, made through KHData.
    Public Sub New()
        moData = New KHData(Database.Info())
        moData.ExecuteStatement("INSERT INTO Settings (CK) VALUES ('" & CK & "')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Cleanup goes through its own KHData, so it does not depend on the connection a test left
        ' in moData. Deleting every Settings row also removes rows a test added.
        Using oData As New KHData(Database.Info())
            oData.ExecuteStatement("DELETE FROM Settings")
            oData.ExecuteStatement("DROP PROCEDURE IF EXISTS ky_TestFailsOnce")
        End Using
        moData.Dispose()
    End Sub

    Private Shared Function FirstCK(ByVal oTable As DataTable) As String
        ' Throws if the table has no rows or the first CK is null, so an empty result fails the
        ' test instead of comparing as Nothing.
        Return CStr(oTable.Rows(0)("CK"))
    End Function

    <Fact>
    Public Sub ConnectionIsKeptWhileOpenAndRenewedAfterClose()
        ' The first connection of a process comes back closed by the failed edition check.
        moData.EvlavelConnection()
        Dim oFirst As Object = moData.EvlavelConnection()
        Assert.Equal(ConnectionState.Open, oFirst.State)
        Assert.Same(oFirst, moData.EvlavelConnection())
        moData.CloseConnection()
        ' After CloseConnection a different object is expected, not the old one reopened.
        Dim oSecond As Object = moData.EvlavelConnection()
        Assert.NotNull(oSecond)
        Assert.NotSame(oFirst, oSecond)

        ' A failed handler lookup still leaves an open connection, set up at once.
        KHData.AzureEmailAddress = "nobody@example.com"
        moData.ExecuteStatement("RENAME TABLE Handlers TO HandlersAway")
        Try
            moData.CloseConnection()
            Dim oWatch As Stopwatch = Stopwatch.StartNew()
            Assert.Equal(ConnectionState.Open, moData.EvlavelConnection().State)
            Assert.True(oWatch.Elapsed.TotalSeconds < 10)
        Finally
            KHData.AzureEmailAddress = Nothing
            moData.ExecuteStatement("RENAME TABLE HandlersAway TO Handlers")
        End Try
    End Sub

    <Fact>
    Public Sub ProcedureRowsInATransaction()
        ' If KHData sends this as a stored procedure, the stub keeps the text after the last dot,
        ' "[ky_NETGetCK]", trims the brackets and, with no parameters, runs CALL ky_NETGetCK().
        Assert.Equal(CK, FirstCK(moData.FillDataSet("[dbo].[ky_NETGetCK]").Tables(0)))
        Assert.Equal(CK, FirstCK(moData.FillDataTable("[dbo].[ky_NETGetCK]")))
    End Sub

    <Fact>
    Public Sub ProcedureRowsWithoutATransaction()
        Assert.Equal(CK, FirstCK(moData.FillDataSetWithoutTransaction("[dbo].[ky_NETGetCK]").Tables(0)))
        Assert.Equal(CK, FirstCK(moData.FillDataSetWithoutTransaction("[dbo].[ky_NETGetCK]", Nothing, True, 30).Tables(0)))
        Assert.Equal(CK, FirstCK(moData.FillDataTableWithoutTransaction("[dbo].[ky_NETGetCK]")))
        Assert.Equal(CK, FirstCK(moData.FillDataTableWithoutTransactionOLD("[dbo].[ky_NETGetCK]", Nothing, False)))
    End Sub

    <Fact>
    Public Sub StatementRows()
        Assert.Equal(CK, FirstCK(moData.FillDataSetFromStatementWithoutTransaction("SELECT CK FROM Settings").Tables(0)))
        Assert.Equal(CK, FirstCK(moData.FillDataSetFromStatementWithTransaction("SELECT CK FROM Settings").Tables(0)))

        moData.ExecuteStatement(FailsOnce)
        ' The first CALL in a session selects and then signals. Getting one row back means the
        ' call was tried again in the same session, where Tries now holds two rows and the signal
        ' is skipped. A new session would start without the temporary table and fail again.
        Assert.Equal(1, moData.FillDataSetFromStatementWithoutTransaction("CALL ky_TestFailsOnce()").Tables(0).Rows.Count)
    End Sub

    <Fact>
    Public Sub ChangingDataReturnsItsCounts()
        ' Counts: the insert adds 1 row, the update then changes both TestCK and Second, and the
        ' delete removes those 2 rows.
        Assert.Equal(1, moData.ExecuteStatement("INSERT INTO Settings (CK) VALUES ('Second')"))
        Assert.True(moData.RunSQLCommand("UPDATE Settings SET CK = 'Changed'"))
        Assert.Equal(2, moData.ExecuteStatement("DELETE FROM Settings WHERE CK = 'Changed'"))
        Assert.Equal(0, moData.ExecuteNonQuery("[dbo].[ky_NETSPRemoveBlockers]"))
    End Sub

    <Fact>
    Public Sub OneValue()
        Assert.Equal(CK, moData.ExecuteScalar("[dbo].[ky_NETGetCK]"))
    End Sub

    <Fact>
    Public Sub FailingStatementIsTriedTwiceLoggedAndThrown()
        Const sStatement As String = "UPDATE NoSuchTable SET Missing = 1"
        ' The statement holds no quote of its own, so it can sit inside the quoted literal as is.
        Const sLogged As String = "FROM ErrorLog WHERE Details = '" & sStatement & "'"
        Try
            Assert.ThrowsAny(Of Exception)(Function() moData.ExecuteStatement(sStatement))
            Dim oLog As DataTable = moData.FillDataSetFromStatementWithoutTransaction("SELECT Message " & sLogged).Tables(0)
            ' Two rows means each of the two tries logged its own error.
            Assert.Equal(2, oLog.Rows.Count)
            Assert.Contains("NoSuchTable", CStr(oLog.Rows(0)("Message")))
        Finally
            ' Removing the log rows keeps the count at 2 on the next run.
            moData.ExecuteStatement("DELETE " & sLogged)
        End Try
    End Sub

    <Theory>
    <InlineData("", False)>
    <InlineData("Provider=MSOLEDBSQL;Data Source=tcp:;Initial Catalog=evlavel", False)>
    <InlineData("Provider=MSOLEDBSQL;Data Source=tcp:127.0.0.1,1;Initial Catalog=evlavel;User ID=evlavel;Password=evlavel", True)>
    Public Sub NoConnectionAnswersAsTheCodeSays(ByVal sConnectionString As String, ByVal bTried As Boolean)
        ' The cases are an empty string, a Data Source of only tcp: with no user, and a reachable
        ' host on port 1. Only the last one is expected to record an exception.
        Using oData As New KHData(Database.Info(sConnectionString))
            Assert.Null(oData.EvlavelConnection())
            Assert.Null(oData.FillDataSet("[dbo].[ky_NETGetCK]"))
            Assert.Null(oData.ExecuteScalar("[dbo].[ky_NETGetCK]"))
            Assert.Equal(-1, oData.ExecuteStatement("DELETE FROM Settings"))
            Assert.False(oData.RunSQLCommand("DELETE FROM Settings"))
            Assert.Equal(bTried, oData.ExceptionList().Count > 0)
        End Using
    End Sub

End Class
