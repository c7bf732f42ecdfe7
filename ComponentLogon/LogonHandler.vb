Imports GalvoNix
Imports System.Diagnostics
Imports System.Linq
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Logs a handler on to the system by opening a database connection, resolving which handler is
''' logging on and checking that handler against stored, hashed records. The three-argument
''' LogonToEvlavel does the work, and the shorter overloads feed it empty strings. A CK value read
''' from the database keys every HMAC comparison, so logon fails whenever it is missing. The handler
''' code comes from the Azure data or an email lookup when one is available, otherwise from a
''' cascade of per-user registry keys returned by GetAppRegistryKey. Results are left in shared
''' state (sHandler, nPrivileges, oConnectionInfo) that later calls and the read-only properties
''' expose.
''' </summary>
Public Class LogonHandler

#Region "Properties"
    ''' <summary>
    ''' Set from the BitWiseID column of the handler's record, and reset to 0 only when the handler
    ''' lookup returns no row; other failures keep the previous value.
    ''' </summary>
    Public Shared Property nPrivileges As Long = 0
    ''' <summary>
    ''' Shared across calls and never cleared, so a handler code left by an earlier logon makes the
    ''' registry lookups below skip themselves.
    ''' </summary>
    Public Shared Property sHandler As String = ""
    ''' <summary>
    ''' Set by the caller before logon; it counts as a launcher token only if it equals the
    ''' encrypted string built in LogonToEvlavel for the current day.
    ''' </summary>
    Public Shared Property sLauncher As String = String.Empty
    ''' <summary>
    ''' Null until the first LogonToEvlavel call copies it from DBCode; until then each property
    ''' below returns the literal "nothing".
    ''' </summary>
    Private Shared oConnectionInfo As ConnectionInfo

    Public Shared ReadOnly Property DBType As String
        Get
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.DBType
        End Get
    End Property

    Public Shared ReadOnly Property Server As String
        Get
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.Server
        End Get
    End Property

    Public Shared ReadOnly Property Port As String
        Get
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.Port
        End Get
    End Property

    Public Shared ReadOnly Property Database As String
        Get
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.Database
        End Get
    End Property

    Public Shared ReadOnly Property ConnectionString As String
        Get
            If oConnectionInfo Is Nothing Then Return "nothing"
            Return oConnectionInfo.ConnectionString

        End Get
    End Property


#End Region
#Region "Logon & Helper Functions Handler"
    ''' <summary>
    ''' Uses the calling application's own name for the connection and no Azure email override.
    ''' </summary>
    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String) As Boolean
        Return LogonToEvlavel(sApplicationName, String.Empty, String.Empty)
    End Function

    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String, ByVal sSetApplicationName As String) As Boolean
        Return LogonToEvlavel(sApplicationName, sSetApplicationName, String.Empty)
    End Function

    ''' <summary>
    ''' Returns True only if a handler code and a CK are found, the connection info exists, the
    ''' handler row exists and is not marked inactive, and, for non-AzureSQL data, the stored
    ''' confirmation matches the password hash.
    ''' </summary>
    Public Shared Function LogonToEvlavel(ByVal sApplicationName As String, ByVal sSetApplicationName As String, ByVal sSetAzureEmailAddress As String) As Boolean
        Dim oKHApp As Microsoft.Win32.RegistryKey = GetAppRegistryKey(sApplicationName)
        Dim bLauncher As Boolean = False
        Dim sPassword As String = ""
        Dim sActive As String = ""
        Dim oDataSet As DataSet = Nothing
        Dim oDataRow As DataRow = Nothing
        Dim oKHEnv As Microsoft.Win32.RegistryKey
        Dim oKHEnvConsole As Microsoft.Win32.RegistryKey
        Dim oKHEnvConsoleDatabase As Microsoft.Win32.RegistryKey
        Dim CK As String = ""

        ' The token is date-bound because the encrypted text contains today's date in yyyyMMdd
        ' form, so a token made on one day no longer matches on the next.
        If sLauncher = Encryption.Encrypt("LCH" & Date.Today.ToString("yyyyMMdd") & "evlavel") Then bLauncher = True

        ' if application is specified use that for logon, else use the default from the calling application
        Dim oApp As KHData = Nothing
        ' An explicit application name picks the database connection, but registry keys always
        ' come from sApplicationName.
        If Not String.IsNullOrEmpty(sSetApplicationName) Then

            '----------------------------------
            DBCode.OpenDBConnection(sSetApplicationName, oApp, bLauncher)
            '----------------------------------
        Else
            '----------------------------------
            DBCode.OpenDBConnection(sApplicationName, oApp, bLauncher)
            '----------------------------------
        End If

        ' Captured whether or not the open succeeded; the Nothing check below and the later
        ' ConnectionInfo test both depend on it.
        oConnectionInfo = DBCode.ConnectionInfo

        If oConnectionInfo IsNot Nothing Then
            Try
                ' Exceptions are swallowed here, which leaves CK empty, and the sHandler/CK test
                ' below then fails the logon.
                If Not oApp Is Nothing Then oDataSet = oApp.FillDataSetWithoutTransaction("[dbo].[ky_NETGetCK]", True)
                If Not oDataSet Is Nothing Then oDataRow = oDataSet.Tables(0).Rows.Item(0)
            Catch ex As Exception
            End Try
        End If

        Try
            If Not oDataRow Is Nothing Then
                CK = CStr(oDataRow.Item("CK"))
                oDataRow = Nothing
            End If
        Catch ex As Exception
        End Try

        Try
            If Not oDataSet Is Nothing Then
                oDataSet.Dispose()
                oDataSet = Nothing
            End If
        Catch ex As Exception
        End Try

        oKHEnv = Nothing
        oKHEnvConsole = Nothing
        oKHEnvConsoleDatabase = Nothing

        '------------------------------------------------------------------------------------------------------
        If Not String.IsNullOrEmpty(sSetAzureEmailAddress) Then
            ' The explicit argument takes priority over KHData's Azure address; if neither is set,
            ' the shared address is left as it was.
            DBCode.msAzureEmailAddress = sSetAzureEmailAddress
        ElseIf Not String.IsNullOrEmpty(KHData.AzureEmailAddress) Then
            DBCode.msAzureEmailAddress = KHData.AzureEmailAddress
        End If
        If Not String.IsNullOrEmpty(KHData.AzureHandlerCode) Then
            ' A non-empty Azure handler code fills sHandler first, so the registry cascade below
            ' is skipped for it.
            sHandler = KHData.AzureHandlerCode
        End If
        '------------------------------------------------------------------------------------------------------

        If String.IsNullOrEmpty(DBCode.msAzureEmailAddress) Then

            'Get Console Running Info
            'Note: If console is not running or non-launcher app is being used ‘CURRENTLYRUNNING’ will not exist

            Dim oConsole As Process
            ' The console counts as running only if a process with that name is in the same
            ' Windows session as this one.
            Dim bConsoleRunning As Boolean = False
            oConsole = Process.GetCurrentProcess()

            Dim consoleList As Process() = Process.GetProcessesByName("KHFramework")

            For Each p In consoleList

                If p.SessionId = oConsole.SessionId Then
                    bConsoleRunning = True
                    Exit For
                End If
            Next

            ' The alternate process name is tried only when no process of the main name exists in
            ' any session.
            If consoleList.Count() = 0 Then

                ' Maybe having a debugger open changes name of the process to "KHFramework.vshost"
                consoleList = Process.GetProcessesByName("KHFramework.vshost")

                For Each p In consoleList

                    If p.SessionId = oConsole.SessionId Then
                        bConsoleRunning = True
                        Exit For
                    End If
                Next

            End If

            If bConsoleRunning Then
                Try
                    ' CURRENTLYRUNNING is read only while the console runs, so oKHEnv stays
                    ' Nothing otherwise and the launcher value is never consulted.
                    oKHEnv = oKHApp.OpenSubKey("CURRENTLYRUNNING", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch
                End Try
            End If

            Try
                ' Failures, including a null oApp, are swallowed and leave these keys Nothing,
                ' which later disables the database-level lookups.
                oKHEnvConsole = oKHApp.OpenSubKey(oApp.EvlavelServer(), RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try
            If oKHEnvConsole Is Nothing Then
                Try
                    oKHEnvConsole = oKHApp.CreateSubKey(oApp.EvlavelServer(), RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch
                End Try
            End If

            Try
                oKHEnvConsoleDatabase = oKHEnvConsole.OpenSubKey(oApp.GalvoNixbase(), RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch
            End Try
            If oKHEnvConsoleDatabase Is Nothing Then
                Try
                    oKHEnvConsoleDatabase = oKHEnvConsole.CreateSubKey(oApp.GalvoNixbase(), RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch
                End Try
            End If

            'first check if we are in launcher, if we are use that setting as default from now on
            If String.IsNullOrEmpty(sHandler) AndAlso oKHEnv IsNot Nothing Then
                ' The launcher's value wins over the per-server and per-database settings.
                sHandler = CStr(oKHEnv.GetValue("KHDesktopHandler", ""))
            End If

            If oKHEnvConsoleDatabase IsNot Nothing AndAlso sHandler = "" Then
                ' Searches the database key, then the server key, then the application key, and
                ' copies the first value found down into the database key. Example: server key
                ' holds "ABC" and database key is empty, so sHandler becomes "ABC" and the
                ' database key gains "ABC" for the next logon.
                sHandler = CStr(oKHEnvConsoleDatabase.GetValue("KHDesktopHandler", ""))
                If sHandler = "" Then
                    sHandler = CStr(oKHEnvConsole.GetValue("KHDesktopHandler", ""))
                    If sHandler = "" Then
                        sHandler = CStr(oKHApp.GetValue("KHDesktopHandler", ""))
                        If sHandler <> "" Then oKHEnvConsoleDatabase.SetValue("KHDesktopHandler", sHandler)
                    Else
                        oKHEnvConsoleDatabase.SetValue("KHDesktopHandler", sHandler)
                    End If
                End If
            End If

        Else

            ' On this path the registry keys stay Nothing, so both cascades are skipped.
            Dim sHandlerFromEmail As String = String.Empty
            oDataSet = Nothing

            Dim emailParam As New OleDbParameter("email", OleDbType.VarChar, 100)
            emailParam.Value = DBCode.msAzureEmailAddress
            Dim lstParams As OleDbParameter() = New OleDbParameter() {emailParam}

            Try
                ' A failed call leaves oDataSet Nothing, so sHandler keeps whatever value it
                ' already had.
                oDataSet = oApp.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetHandlerFromEmailAddress]", lstParams, False)
            Catch ex As Exception
            End Try

            If oDataSet IsNot Nothing Then
                If oDataSet.Tables IsNot Nothing AndAlso oDataSet.Tables.Count > 0 AndAlso oDataSet.Tables(0).Rows IsNot Nothing AndAlso oDataSet.Tables(0).Rows.Count > 0 Then
                    sHandlerFromEmail = CStr(oDataSet.Tables(0).Rows(0).Item("HandlerCode"))
                End If
                Try
                    oDataSet.Dispose()
                Catch ex As Exception
                End Try
                oDataSet = Nothing

                ' A result set with no rows still overwrites sHandler, here with an empty string,
                ' and that fails the logon below.
                sHandler = sHandlerFromEmail
            End If

        End If
        '------------------------------------------------------------------------------------------------------

        If sHandler = "" OrElse CK = "" Then
            ' Reached when either value is missing; the connection wrapper is disposed so it is
            ' not left open.
            LogonToEvlavel = False
            If Not IsNothing(oDataSet) Then
                Try : oDataSet.Dispose() : Catch : End Try
            End If
            oDataSet = Nothing
            If Not IsNothing(oApp) Then
                Try : oApp.Dispose() : Catch : End Try
            End If
            oApp = Nothing
        ElseIf DBCode.ConnectionInfo Is Nothing Then
            ' not found console
            If Not IsNothing(oApp) Then
                ' The connection info read after opening is gone, so the logon fails after the
                ' wrapper is released.
                Try : oApp.Dispose() : Catch : End Try
                oApp = Nothing
            End If

            LogonToEvlavel = False
        Else
            Try
                oDataSet = Nothing
                ' The handler code is passed as a VarChar(10) parameter.
                Dim handlerParam As New OleDbParameter("Handler", OleDbType.VarChar, 10)
                handlerParam.Value = sHandler
                Dim lstParams As OleDbParameter() = New OleDbParameter() {handlerParam}

                'Get Handler information
                oDataSet = oApp.FillDataSetWithoutTransaction("[dbo].[ky_NETGetHandlerLogon]", lstParams, True)

                ' Exit Function inside this Try still runs the Finally block, so oApp is disposed
                ' on every early return.
                If oDataSet Is Nothing Then
                    LogonToEvlavel = False
                    Exit Function
                End If
                If oDataSet.Tables.Count = 0 Then
                    oDataSet.Dispose()
                    oDataSet = Nothing
                    LogonToEvlavel = False
                    Exit Function
                ElseIf oDataSet.Tables(0).Rows.Count = 0 Then

                    sPassword = ""
                    sActive = ""
                    nPrivileges = 0
                    LogonToEvlavel = False
                    Exit Function
                Else
                    ' A DBNull in any of these columns makes CStr or CLng throw, and the Catch
                    ' then returns False.
                    sPassword = CStr(oDataSet.Tables(0).Rows.Item(0).Item("Password"))
                    sActive = CStr(oDataSet.Tables(0).Rows.Item(0).Item("Active"))
                    Dim supervisor = CStr(oDataSet.Tables(0).Rows.Item(0).Item("Supervisor"))
                    nPrivileges = CLng(oDataSet.Tables(0).Rows.Item(0).Item("BitWiseID"))
                End If
            Catch ex As Exception
                LogonToEvlavel = False
                Exit Function
            Finally
                ' Runs on success, failure and every Exit Function, so oApp is no longer usable
                ' after this block.
                If Not oDataSet Is Nothing Then
                    Try : oDataSet.Dispose() : Catch : End Try
                    oDataSet = Nothing
                End If
                If Not oApp Is Nothing Then oApp.Dispose()
                oApp = Nothing
            End Try

            ' The Active column holds an HMAC, not plain text; the handler is refused when it
            ' equals the hash of "No" keyed by handler code plus CK.
            If sActive = HashString("No", sHandler, CK) Then
                LogonToEvlavel = False
                Exit Function
            End If

            'Check if confirm message has to show or not
            sActive = ""
            ' Same launcher, database, server, application cascade as the handler code, reusing
            ' sActive to hold the stored confirmation hash.
            If oKHEnv IsNot Nothing Then sActive = CStr(oKHEnv.GetValue("KHDesktopConfirmation", ""))

            If oKHEnvConsoleDatabase IsNot Nothing AndAlso sActive = "" Then
                sActive = CStr(oKHEnvConsoleDatabase.GetValue("KHDesktopConfirmation", ""))
                If sActive = "" Then
                    sActive = CStr(oKHEnvConsole.GetValue("KHDesktopConfirmation", ""))
                    If sActive = "" Then
                        sActive = CStr(oKHApp.GetValue("KHDesktopConfirmation", ""))
                        If sActive <> "" Then oKHEnvConsoleDatabase.SetValue("KHDesktopConfirmation", sActive)
                    Else
                        oKHEnvConsoleDatabase.SetValue("KHDesktopConfirmation", sActive)
                    End If
                End If
            End If

            ' When the value looked up for the connection's DBType is "AzureSQL", the password
            ' confirmation check is skipped.
            If KHData.GetDataValue("DTValue", oConnectionInfo.DBType) <> "AzureSQL" Then
                ' The stored confirmation must equal the password hashed with a key of
                ' domain-machine, the Windows account name and CK. On the email path no registry
                ' keys are open, so sActive stays empty and never matches the 88-character hash.
                If sActive <> HashString(sPassword, CKName() & System.Security.Principal.WindowsIdentity.GetCurrent().Name, CK) Then
                    LogonToEvlavel = False
                    Exit Function
                End If
            End If

            LogonToEvlavel = True
        End If


    End Function

    ''' <summary>
    ''' Safely opens or creates the Evlavel/[Application] key in
    ''' HKEY_CURRENT_USER/Software
    ''' </summary>
    ''' <param name="sApplicationName">
    ''' Application to open key for e.g. Console/Designer etc
    ''' </param>
    ''' <returns>
    ''' Evlavel/[Application] or Nothing if key is not available.
    ''' </returns>
    ''' <remarks>
    ''' This function will attempt to create Keys within the registry
    ''' as necessary.
    ''' </remarks>
    Friend Shared Function GetAppRegistryKey(sApplicationName As String) As Microsoft.Win32.RegistryKey
        ' The caller owns the returned key; the parent Software and vendor keys are closed before
        ' returning.
        Dim oSoftware As Microsoft.Win32.RegistryKey = Nothing

        'UAC can cause an exception attempting to access the KH key in softwares registry. If this happens the key either:
        'does not exist, or user doesn't have permission to access the key. If exception is caught check if it ‘KHEnv’&’KHEnvConsole’ keys exist:
        '[a] - Keys exist - user does not have permissions to access existing key(s).
        '[b] - Keys do not exist - attempt to create keys.
        'The key cannot be accessed by the non-existent subkey method like above. Instead, an attempt to open/create the key needs to be tried.

        Try
            ' If opening throws, for example because access is denied, the code tries to create
            ' the key instead of giving up.
            oSoftware = Registry.CurrentUser.OpenSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oSoftware Is Nothing Then
            Try
                oSoftware = Registry.CurrentUser.CreateSubKey("Software", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                ' Any failure to create a level returns Nothing, so the caller must handle a
                ' missing key.
                Return Nothing
            End Try
        End If
        If oSoftware Is Nothing Then Return Nothing

        Dim oEvlavel As Microsoft.Win32.RegistryKey = Nothing
        Try
            oEvlavel = oSoftware.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oEvlavel Is Nothing Then
            Try
                oEvlavel = oSoftware.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        If oEvlavel Is Nothing Then Return Nothing

        ' Now we have the evlavel key, get the '[Application Key] e.g. designer/console...
        Dim oKHApp As Microsoft.Win32.RegistryKey = Nothing
        Try
            ' The application name is used directly as the subkey name beneath the vendor key.
            oKHApp = oEvlavel.OpenSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
        End Try
        If oKHApp Is Nothing Then
            Try
                oKHApp = oEvlavel.CreateSubKey(sApplicationName, RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Return Nothing
            End Try
        End If
        oEvlavel.Close()
        oSoftware.Close()
        If oKHApp Is Nothing Then
            Return Nothing
        Else
            Return oKHApp
        End If
    End Function

    ''' <summary>
    ''' HMAC-SHA512 keyed by the UTF-32 bytes of prefix followed by CK, applied to the UTF-32 bytes
    ''' of the input. Each character takes 4 bytes, so "No" hashes 8 bytes, and the 64-byte digest
    ''' always comes out as 88 Base64 characters.
    ''' </summary>
    Private Shared Function HashString(ByVal StringToHash As String, ByVal sPrefix As String, ByVal CK As String) As String
        Dim encDigest As New UTF32Encoding
        Dim bKeyToUse() As Byte
        Dim bBytesToHash() As Byte


        bKeyToUse = encDigest.GetBytes(sPrefix & CK)
        bBytesToHash = encDigest.GetBytes(StringToHash)

        Dim hashAlgorithm As New System.Security.Cryptography.HMACSHA512(bKeyToUse)
        HashString = System.Convert.ToBase64String(hashAlgorithm.ComputeHash(bBytesToHash))

    End Function

    ''' <summary>
    ''' Yields a value such as "DOMAIN-MACHINE", which ties the confirmation hash to this user's
    ''' domain and computer.
    ''' </summary>
    Private Shared Function CKName() As String
        CKName = System.Environment.UserDomainName & "-" & System.Environment.MachineName
    End Function

#End Region
End Class
