' Plays a desktop program: logs its user on with the application name (and, optionally, an
' Evlavel 365 email address) given on the command line, and prints what it got.
Module Program
    Sub Main(ByVal aArguments() As String)
        Dim sEmail As String = If(aArguments.Length > 1, aArguments(1), "")
        Console.WriteLine("Logon: " & LogonHandler.LogonToEvlavel(aArguments(0), "", sEmail))
        Console.WriteLine("Handler: " & LogonHandler.sHandler)
        Console.WriteLine("Privileges: " & LogonHandler.nPrivileges)
        Console.WriteLine("DBType: " & LogonHandler.DBType)
        Console.WriteLine("Server: " & LogonHandler.Server)
        Console.WriteLine("Port: " & LogonHandler.Port)
        Console.WriteLine("Database: " & LogonHandler.Database)
    End Sub
End Module
