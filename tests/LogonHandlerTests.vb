''' <summary>
''' Runs LogonHandler.LogonToEvlavel against the test MariaDB and the current user's registry hive.
''' The constructor inserts a CK row and an active handler row, and each test writes connection
''' settings plus a handler with its confirmation under Software\Evlavel\&lt;application&gt;. Each
''' test then checks either the shared fields that LogonHandler fills or a False result. The
''' confirmation is keyed by this machine's domain, machine and Windows user names, so it matches
''' only for the account that wrote it. Dispose removes the rows and both registry trees, and resets
''' the shared fields of LogonHandler and DBCode, which would otherwise carry into the next test.
''' </summary>
Public Class LogonHandlerTests
    Implements IDisposable

    Private Const App As String = "GalvoNixTests"
    Private Const OtherApp As String = "GalvoNixTestsOther"
    Private Const Handler As String = "TST"
    Private Const Password As String = "secret"
    Private Const Email As String = "tst@example.com"
    Private ReadOnly moData As New KHData(Database.Info())

    ' A handler with a CK, made through KHData; the registry values come per test.
    Public Sub New()
        moData.ExecuteStatement("INSERT INTO Settings (CK) VALUES ('" & CK & "')")
        ' DesktopLogon expects BitWiseID 5 back as nPrivileges. The plain password matches the one
        ' WriteHandler builds the confirmation from by default.
        moData.ExecuteStatement("INSERT INTO Handlers (HandlerCode, Password, Active, Supervisor, BitWiseID, EmailAddress) " &
                                "VALUES ('" & Handler & "', '" & Password & "', 'Yes', 'N', 5, '" & Email & "')")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        moData.ExecuteStatement("DELETE FROM Settings")
        moData.ExecuteStatement("DELETE FROM Handlers")
        moData.Dispose()
        For Each sApp As String In {App, OtherApp}
            ' Passing False lets a missing tree pass without an exception, since most tests write
            ' only one of the two names.
            Registry.CurrentUser.DeleteSubKeyTree("Software\Evlavel\" & sApp, False)
        Next
        LogonHandler.sHandler = ""
        LogonHandler.nPrivileges = 0
        LogonHandler.sLauncher = ""
        DBCode.msAzureEmailAddress = Nothing
    End Sub

    Private Shared Function Key(ByVal sPath As String) As RegistryKey
        Return Registry.CurrentUser.CreateSubKey("Software\Evlavel\" & sPath)
    End Function

    Private Shared Sub WriteSettings(ByVal oKey As RegistryKey, Optional ByVal sPort As String = "3306", Optional ByVal sDBType As String = "SQL")
        oKey.SetValue("Server", "127.0.0.1")
        oKey.SetValue("Port", sPort)
        oKey.SetValue("Database", "evlavel")
        oKey.SetValue("DBType", sDBType)
        oKey.SetValue("Username", "evlavel")
        oKey.SetValue("Password", "evlavel")
    End Sub

    ' LogonHandler's hash: HMAC-SHA512 of the text, keyed by the prefix and CK, all in UTF-32.
    Private Shared Function Hash(ByVal sText As String, ByVal sPrefix As String) As String
        Using oHmac As New HMACSHA512(Encoding.UTF32.GetBytes(sPrefix & CK))
            ' Example: Hash("No", "TST") is keyed by the 9 characters of TSTTestCK, which is 36
            ' bytes in UTF-32, and the 64-byte digest comes out as 88 Base64 characters.
            Return Convert.ToBase64String(oHmac.ComputeHash(Encoding.UTF32.GetBytes(sText)))
        End Using
    End Function

    ' The confirmation that the console stores for this machine's user.
    Private Shared Function Confirmation(ByVal sPassword As String) As String
        Return Hash(sPassword, Environment.UserDomainName & "-" & Environment.MachineName & WindowsIdentity.GetCurrent().Name)
    End Function

    Private Shared Sub WriteHandler(ByVal oKey As RegistryKey, ByVal sHandler As String, Optional ByVal sPassword As String = Password)
        oKey.SetValue("KHDesktopHandler", sHandler)
        oKey.SetValue("KHDesktopConfirmation", Confirmation(sPassword))
    End Sub

    Private Shared Function Logon(ByVal ParamArray aArguments() As String) As Boolean
        LogonHandler.sHandler = ""
        ' One, two or three strings pick the matching overload; with more than three, only the
        ' first three are passed.
        If aArguments.Length = 1 Then Return LogonHandler.LogonToEvlavel(aArguments(0))
        If aArguments.Length = 2 Then Return LogonHandler.LogonToEvlavel(aArguments(0), aArguments(1))
        Return LogonHandler.LogonToEvlavel(aArguments(0), aArguments(1), aArguments(2))
    End Function

    <Fact>
    Public Sub DesktopLogon()
        WriteSettings(Key(App))
        WriteHandler(Key(App), Handler)
        Assert.True(Logon(App))
        Assert.Equal(Handler, LogonHandler.sHandler)
        Assert.Equal(5L, LogonHandler.nPrivileges)
        Assert.Equal("SQL", LogonHandler.DBType)
        Assert.Equal("127.0.0.1", LogonHandler.Server)
        Assert.Equal("3306", LogonHandler.Port)
        Assert.Equal("evlavel", LogonHandler.Database)
        Assert.Equal("Provider=MSOLEDBSQL;Data Source=tcp:127.0.0.1,3306;Initial Catalog=evlavel;User ID=evlavel;Password=evlavel", LogonHandler.ConnectionString)
    End Sub

    <Fact>
    Public Sub LogonIsRefused()
        WriteSettings(Key(App))
        WriteHandler(Key(App), Handler, "wrong")
        Assert.False(Logon(App))

        WriteHandler(Key(App), Handler)
        ' An Active value equal to the handler-keyed hash of No must also refuse logon.
        moData.ExecuteStatement("UPDATE Handlers SET Active = '" & Hash("No", Handler) & "'")
        Assert.False(Logon(App))

        Registry.CurrentUser.DeleteSubKeyTree("Software\Evlavel\" & App)
        WriteSettings(Key(App))
        Assert.False(Logon(App))

        moData.ExecuteStatement("UPDATE Handlers SET Active = 'Yes'")
        WriteHandler(Key(App), Handler)
        WriteSettings(Key(App), "1")
        Assert.False(Logon(App))
        ' With nothing on port 1, logon fails and Database is expected to read "nothing" rather
        ' than the registry value.
        Assert.Equal("nothing", LogonHandler.Database)

        ' An application name that the registry cannot hold as a key.
        Assert.False(Logon(New String("x"c, 300)))
    End Sub

    <Fact>
    Public Sub CloudLogonIsRefusedWithoutTheHandlersRow()
        WriteSettings(Key(App), sDBType:="DTValue=AzureSQL")
        WriteHandler(Key(App & "\127.0.0.1\evlavel"), "NONE")
        Assert.False(Logon(App))

        WriteHandler(Key(App & "\127.0.0.1\evlavel"), Handler)
        ' With Handlers renamed, the cloud logon must fail. The Finally block restores the table
        ' for the last check and for later tests.
        moData.ExecuteStatement("RENAME TABLE Handlers TO HandlersAway")
        Try
            Assert.False(Logon(App))
        Finally
            moData.ExecuteStatement("RENAME TABLE HandlersAway TO Handlers")
        End Try
        Assert.True(Logon(App))
    End Sub

    <Fact>
    Public Sub HandlerIsReadFromDatabaseThenServerThenApplicationKey()
        WriteSettings(Key(App))
        WriteHandler(Key(App), "NONE")
        WriteHandler(Key(App & "\127.0.0.1"), Handler)
        Assert.True(Logon(App))
        Dim oDatabaseKey As RegistryKey = Key(App & "\127.0.0.1\evlavel")
        ' The successful logon is expected to copy the handler from the server key down to the
        ' database key.
        Assert.Equal(Handler, oDatabaseKey.GetValue("KHDesktopHandler"))

        WriteHandler(Key(App & "\127.0.0.1"), "NONE")
        ' The second logon finds the handler at the database level, even though both keys above
        ' now say NONE.
        Assert.True(Logon(App))
        Assert.Equal(Handler, LogonHandler.sHandler)
    End Sub

    <Fact>
    Public Sub AnotherApplicationsSettingsAndAnEmailAddress()
        WriteSettings(Key(OtherApp))
        WriteHandler(Key(App), Handler)
        Assert.True(Logon(App, OtherApp))
        Assert.Equal(Handler, LogonHandler.sHandler)

        WriteSettings(Key(OtherApp), sDBType:="DTValue=AzureSQL")
        ' No key of OtherApp holds a handler, so TST is expected to be found through the email
        ' address, which matches the row's EmailAddress.
        Assert.True(Logon(OtherApp, "", Email))
        Assert.Equal(Handler, LogonHandler.sHandler)
    End Sub

    <Fact>
    Public Sub LauncherReadsTheCurrentlyRunningSettings()
        WriteSettings(Key(App), "1")
        WriteSettings(Key(App & "\CURRENTLYRUNNING"))
        WriteHandler(Key(App), Handler)
        Assert.False(Logon(App))
        ' The token joins LCH, today's date as yyyyMMdd and the database name. With it set, logon
        ' is expected to use the CURRENTLYRUNNING settings on port 3306 instead of port 1.
        LogonHandler.sLauncher = Encryption.Encrypt("LCH" & Date.Today.ToString("yyyyMMdd") & "evlavel")
        Assert.True(Logon(App))
    End Sub

End Class
