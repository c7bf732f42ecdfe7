''' <summary>
''' Where and how a KHData connects: the database type, server, port, database and the OLE DB
''' connection string.
''' </summary>
Public Class ConnectionInfo
    Public Property DBType As String = ""
    Public Property Server As String = ""
    Public Property Port As String = ""
    Public Property Database As String = ""
    Public Property ConnectionString As String = ""
End Class
