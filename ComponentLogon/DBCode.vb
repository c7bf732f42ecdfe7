''' <summary>
''' Opens an application's database with the connection settings kept in its registry key.
''' </summary>
Public Class DBCode
    Public Shared msAzureEmailAddress As String
    Public Shared Property ConnectionInfo As ConnectionInfo

    ''' <summary>
    ''' Reads Server, Port, Database, DBType, Username and Password from the application's key,
    ''' or from its CURRENTLYRUNNING subkey for a program started by the launcher, and hands back
    ''' a KHData on them, or leaves oApp Nothing when the key cannot be opened. ConnectionInfo is set
    ''' only when that KHData connects.
    ''' </summary>
    Public Shared Sub OpenDBConnection(ByVal sApplicationName As String, ByRef oApp As KHData, ByVal bLauncher As Boolean)
        Dim oKey As RegistryKey = LogonHandler.GetAppRegistryKey(sApplicationName)
        If oKey Is Nothing Then ConnectionInfo = Nothing : Return
        Dim oRunning As RegistryKey = If(bLauncher, oKey.OpenSubKey("CURRENTLYRUNNING"), Nothing)
        If oRunning IsNot Nothing Then oKey = oRunning

        Dim oInfo As New ConnectionInfo()
        oInfo.Server = CStr(oKey.GetValue("Server", ""))
        oInfo.Port = CStr(oKey.GetValue("Port", ""))
        oInfo.Database = CStr(oKey.GetValue("Database", ""))
        oInfo.DBType = CStr(oKey.GetValue("DBType", ""))
        oInfo.ConnectionString = "Provider=MSOLEDBSQL;Data Source=tcp:" & oInfo.Server & If(oInfo.Port = "", "", "," & oInfo.Port) &
            ";Initial Catalog=" & oInfo.Database & ";User ID=" & CStr(oKey.GetValue("Username", "")) & ";Password=" & CStr(oKey.GetValue("Password", ""))

        oApp = New KHData(oInfo)
        ConnectionInfo = If(oApp.EvlavelConnection() Is Nothing, Nothing, oInfo)
    End Sub
End Class
