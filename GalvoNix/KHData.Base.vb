Partial Public Class KHData
    Implements IDisposable

    Private mnKHError As KHErrorCodes
    Private moConnectionInfo As ConnectionInfo

    Public Sub New(ByVal oConnectionInfo As ConnectionInfo)
        moConnectionInfo = oConnectionInfo
        msConnectionString = oConnectionInfo.ConnectionString
        msDBType = oConnectionInfo.DBType
        moExceptionList = New List(Of Exception)
        moIsolationLevel = IsolationLevel.ReadCommitted
    End Sub

    ''' <summary>
    ''' The address that an Evlavel 365 program names as signed in; EvlavelConnection looks up
    ''' its handler.
    ''' </summary>
    Public Shared Property AzureEmailAddress As String
        Get
            Return msAzureEmailAddress
        End Get
        Set(value As String)
            msAzureEmailAddress = value
        End Set
    End Property

    Public Shared ReadOnly Property AzureHandlerCode As String
        Get
            Return msAzureHandler
        End Get
    End Property

    Public Function EvlavelServer() As String
        Return moConnectionInfo.Server
    End Function

    Public Function GalvoNixbase() As String
        Return moConnectionInfo.Database
    End Function

    ''' <summary>
    ''' The value stored under sKey in a "key=value;..." string; "" when there is none.
    ''' </summary>
    Public Shared Function GetDataValue(ByVal sKey As String, ByVal sData As String) As String
        For Each sPair As String In If(sData, "").Split(";"c)
            Dim nEquals As Integer = sPair.IndexOf("="c)
            If nEquals > 0 AndAlso sPair.Substring(0, nEquals).Trim() = sKey Then Return sPair.Substring(nEquals + 1).Trim()
        Next
        Return ""
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        CloseConnection()
    End Sub

    Private Sub SetKHError(ByVal nError As KHErrorCodes, Optional ByVal sError As String = "")
        mnKHError = nError
        msError = sError
    End Sub

    Private Sub ClearKHError()
        mnKHError = 0
        msError = ""
    End Sub

    ''' <summary>
    ''' Writes a failure to the database's error log.
    ''' </summary>
    Private Sub LogError(ByVal oException As Exception, ByVal sText As String)
        ' While EvlavelConnection sets up a connection, moConn is not yet assigned and logging
        ' would set up another one; such a failure is not logged.
        If moConn Is Nothing Then Return
        Dim oMessage As New OleDb.OleDbParameter("message", OleDb.OleDbType.VarChar, 4000)
        oMessage.Value = oException.Message
        Dim oText As New OleDb.OleDbParameter("text", OleDb.OleDbType.VarChar, 4000)
        oText.Value = sText
        ExecuteNonQuery("spInsertErrorLog", New OleDb.OleDbParameter() {oMessage, oText})
    End Sub

    ''' <summary>
    ''' Opens the connection of a command that holds the caller's parameters. If the open fails,
    ''' the parameters are released, so that the caller can pass them again, and the command and
    ''' adapter are disposed before the error is rethrown.
    ''' </summary>
    Private Sub OpenReleasingParameters(ByVal oConnection As OleDb.OleDbConnection, ByVal oCommand As OleDb.OleDbCommand, ByVal oAdapter As OleDb.OleDbDataAdapter)
        Try
            oConnection.Open()
        Catch
            oCommand.Parameters.Clear()
            oCommand.Dispose()
            oAdapter.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' The parameters' names and values as text, for the error log.
    ''' </summary>
    Private Function ListParameters(ByVal parameters() As OleDb.OleDbParameter) As String
        If parameters Is Nothing Then Return ""
        Return String.Join(", ", parameters.Select(Function(p) p.ParameterName & "=" & Convert.ToString(p.Value)))
    End Function

End Class
