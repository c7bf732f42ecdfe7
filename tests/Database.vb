''' <summary>
''' The MariaDB that stubs/mariadb.sh starts.
''' </summary>
Public Module Database
    Public Const CK As String = "TestCK"
    Public Const OleDbString As String = "Provider=MSOLEDBSQL;Data Source=tcp:127.0.0.1,3306;Initial Catalog=evlavel;User ID=evlavel;Password=evlavel"

    ''' <summary>
    ''' Every field except ConnectionString is fixed, so a test can pass a broken connection string
    ''' while server, port and database still read as the working ones.
    ''' </summary>
    Public Function Info(Optional ByVal sConnectionString As String = OleDbString) As ConnectionInfo
        Return New ConnectionInfo() With {.DBType = "SQL", .Server = "127.0.0.1", .Port = "3306", .Database = "evlavel", .ConnectionString = sConnectionString}
    End Function
End Module
