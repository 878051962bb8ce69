Imports System.Net
Imports System.Net.Http

''' <summary>
''' The proxy the program uses for its web service requests and for the Cosmos DB connector. Saved
''' as XML with the client connection settings (XMLHelper.SaveAsXMLFile / LoadFromFile).
''' </summary>
Public Class ProxySettings

	<Flags>
	Public Enum ProxyUses
		None = 0
		Web = 1
		Connector = 2
		All = Web Or Connector
	End Enum

	''' <summary>
	''' The uses this proxy applies to; None keeps every handler at its defaults.
	''' </summary>
	Public Property UseProxyFor As ProxyUses = ProxyUses.None

	''' <summary>
	''' The proxy address (e.g. http://proxy:8080). Empty takes the system's proxy.
	''' </summary>
	Public Property ProxyAddress As String = ""

	''' <summary>
	''' Without a user name, the proxy gets the logged-on user's credentials when this is set.
	''' </summary>
	Public Property UseDefaultCredentials As Boolean = True
	Public Property UserName As String = ""
	Public Property Password As String = ""
	Public Property Domain As String = ""

	Public Sub New()
	End Sub

	''' <summary>
	''' A new handler for the given use: with the proxy and its credentials when UseProxyFor covers
	''' that use, otherwise with the framework's defaults.
	''' </summary>
	Public Function GetHandler(use As ProxyUses) As HttpClientHandler
		Dim handler As New HttpClientHandler
		If (UseProxyFor And use) = ProxyUses.None Then Return handler

		Dim proxy As IWebProxy = If(String.IsNullOrWhiteSpace(ProxyAddress), WebRequest.GetSystemWebProxy(), New WebProxy(ProxyAddress))
		If Not String.IsNullOrEmpty(UserName) Then
			proxy.Credentials = New NetworkCredential(UserName, Password, Domain)
		ElseIf UseDefaultCredentials Then
			proxy.Credentials = CredentialCache.DefaultCredentials
		End If
		handler.Proxy = proxy
		handler.UseProxy = True
		Return handler
	End Function

End Class
