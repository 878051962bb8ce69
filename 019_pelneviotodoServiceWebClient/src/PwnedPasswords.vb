Imports System.Configuration
Imports System.Net.Http
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Asks the breached-password range service (k-anonymity: only the first five hex characters of the
''' password's SHA-1 leave the machine) whether a password is known from a breach.
''' </summary>
Public Class PwnedPasswords

	Private Const DefaultRangeUri As String = "https://api.pwnedpasswords.com/range/"

	''' <summary>
	''' The range service's address: the appSetting "PwnedPasswordsRangeUri" (or the environment
	''' variable TODO_PWNED_PASSWORDS_RANGE_URI), else the public service. The prefix is appended.
	''' </summary>
	Public Shared ReadOnly Property RangeUri As String
		Get
			Return If(ConfigurationManager.AppSettings("PwnedPasswordsRangeUri"),
					  If(Environment.GetEnvironmentVariable("TODO_PWNED_PASSWORDS_RANGE_URI"), DefaultRangeUri))
		End Get
	End Property

	''' <summary>
	''' True when the range service lists the password's hash. The request goes through the proxy
	''' of the given settings (for web use) when they are given.
	''' </summary>
	Public Shared Async Function IsPasswordPwned(password As SecureString, proxy As ProxySettings) As Task(Of Boolean)
		Dim hash = Sha1Hex(password)
		Dim handler = If(proxy Is Nothing, New HttpClientHandler, proxy.GetHandler(ProxySettings.ProxyUses.Web))
		Using client As New HttpClient(handler)
			Dim body = Await client.GetStringAsync(RangeUri & hash.Substring(0, 5))
			Dim suffix = hash.Substring(5)
			' Each line is "SUFFIX:COUNT"; a listed suffix with a count above zero is a breached password.
			For Each line In body.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
				Dim parts = line.Split(":"c)
				If parts.Length = 2 AndAlso String.Equals(parts(0).Trim, suffix, StringComparison.OrdinalIgnoreCase) Then
					Return Long.Parse(parts(1).Trim) > 0
				End If
			Next
		End Using
		Return False
	End Function

	Private Shared Function Sha1Hex(password As SecureString) As String
		Dim ptr = Marshal.SecureStringToGlobalAllocUnicode(password)
		Dim bytes As Byte() = Nothing
		Try
			bytes = Encoding.UTF8.GetBytes(Marshal.PtrToStringUni(ptr))
			Using sha = SHA1.Create()
				Return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", "")
			End Using
		Finally
			If bytes IsNot Nothing Then Array.Clear(bytes, 0, bytes.Length)
			Marshal.ZeroFreeGlobalAllocUnicode(ptr)
		End Try
	End Function

End Class
