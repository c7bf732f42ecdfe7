' Defines what an authentication handler supplies: status and error reporting, each optionally
' with an exception.
Option Explicit On
Option Strict On
Public Interface IKHAuthenticationHandler
Sub ReportStatus(ByVal sAction As String)
Sub ReportStatus(ByVal sAction As String, ByVal oEx As Exception)
Sub ReportError(ByVal sAction As String)
Sub ReportError(ByVal sAction As String, ByVal oEx As Exception)

''' <summary>
''' It also supplies Azure lookups that return connection details and a handler code through ByRef
''' arguments, matching KHData's delegate signatures.
''' </summary>
Sub AzureAuthentication(ByVal sAzureMaster As String, ByVal sAzureProvider As String, ByRef sAzureServer As String, ByRef sAzurePort As String, ByRef sAzureDatabase As String, _
	ByRef sAzureUsername As String, ByRef sAzurePassword As String, ByRef sAzureEmailAddress As String)
Sub AzureHandler(ByVal sAzureEmailAddress As String, ByRef sAzureHandler As String)
End Interface
