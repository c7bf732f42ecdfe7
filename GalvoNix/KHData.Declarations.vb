' Holds the callback signatures, enums and a debug helper of the partial KHData class, which
' implements IDisposable. The delegates pass Azure connection details, a handler code for an email
' address, or the current handler code back through ByRef arguments. The enums name INI file
' locations, internal error codes and the outcomes of setting an INI file, while DebugProc echoes
' an OleDb command's SQL and parameters to the console.
Option Explicit On
Option Strict On
Imports System.Data.OleDb

Partial Public Class KHData
	Implements IDisposable

#Region "Declarations"
	''' <summary>
	''' Inputs are the master and provider values; the subscriber writes server, port, database,
	''' credentials and email back through the ByRef arguments.
	''' </summary>
	Public Delegate Sub AzureAuthenticationEventHandler(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, _
		ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)
	Public Delegate Sub AzureHandlerEventHandler(ByVal sAzureEmailAddress As String, ByRef sAzureHandler As String)
	Public Delegate Sub GetCurrentHandlerEventHandler(ByRef sHandlerCode As String)
#End Region

#Region "Public Types"
	Public Enum INIFileLocations
		ExePath = 0
		ConsolePath = 1
		AbsolutePath = 2
	End Enum
#End Region
#Region "Private Enums"
	Friend Enum KHErrorCodes
		NoSamOnExePath = 1
		NoSamOnConsoleExePath = 2
		NoConsole = 3
		NoConnectionInfo = 4
		UnableToBuildConnectionString = 5
		ConnectionFailure = 6
		DataError = 7
		CommandFailure = 8
	End Enum
#End Region
#Region "Public Enums"
	Public Enum SetIniErrors
		Success = 0
		SAMIniNotSet = 1
		CannotDetermineIniFileOnSAMPath = 2
		ConsoleIniNotSet = 3
		CannotDetermineIniFileOnConsolePath = 4
		IniFileDoesNotExist = 5
		CannotDetermineIniFileExistence = 6
		WriteFailureFalse = 7
		WriteFailureCatch = 8
	End Enum
#End Region

#Region "Shared Functions"
	''' <summary>
	''' Prints nothing unless a debugger is attached and both the command and its text exist.
	''' </summary>
	Private Shared Sub DebugProc(ByRef oCommand As OleDbCommand)
		Dim sMsgText As String
		Dim i As Integer
		If System.Diagnostics.Debugger.IsAttached _
			AndAlso oCommand IsNot Nothing _
			AndAlso oCommand.CommandText IsNot Nothing Then
			sMsgText = Date.Now.ToString("yyyy/MM/dd hh:mm:ss.fff") & " - SQL CALL: " & oCommand.CommandText
			If Not IsNothing(oCommand.Parameters) AndAlso oCommand.Parameters.Count > 0 Then

				i = 0
				For Each par As OleDbParameter In oCommand.Parameters
					sMsgText &= vbCrLf & i.ToString & " - "
					' An unnamed parameter yields just its index and a colon, e.g. "1 - :42".
					If par.ParameterName IsNot Nothing AndAlso Not String.IsNullOrEmpty(par.ParameterName) Then sMsgText &= par.ParameterName
					sMsgText &= ":"
					If par.Value IsNot Nothing Then
						sMsgText &= par.Value.ToString
					Else
						sMsgText &= "Nothing!"
					End If
					i += 1
				Next
			End If
			Console.WriteLine(sMsgText)
		End If
	End Sub
#End Region

End Class
