' Finds and loads a native UI DLL once per process. The constructor asks GetDLLDir for an install
' directory. GetDLLDir first tries registry paths named in an OEM.ini beside the executable, then
' four fixed HKLM keys. From the first key that opens, it takes the target directory that matches
' the process bitness. The handle lives in a shared field, so later instances reuse it and
' subclasses can resolve exports through GetProcAddress. When no directory is found, the handle
' stays zero.
Imports System.IO
Imports System.Text
Imports Microsoft.Win32


Namespace Cybele.Thinfinity
Public Class VirtualUILibrary

    Private Declare Function LoadLibrary Lib "kernel32.dll" Alias "LoadLibrary" (ByVal dllToLoad As String) As IntPtr
    Protected Declare Function GetProcAddress Lib "kernel32.dll" (ByVal hModule As IntPtr, ByVal procedureName As String) As IntPtr
    Private Declare Function FreeLibrary Lib "kernel32.dll" Alias "FreeLibrary" (hModule As IntPtr) As Boolean
    Private Declare Function GetPrivateProfileString Lib "kernel32.dll" (lpAppName As String, lpKeyName As String, lpDefault As String, lpReturnedString As StringBuilder, nSize As Integer, lpFileName As String) As Integer

    ''' <summary>
    ''' Shared across all instances, and zero means not loaded. A construction while the handle is
    ''' still zero, including after a failed load, tries again.
    ''' </summary>
    Protected Shared LibHandle As IntPtr = IntPtr.Zero

    Sub New()

        If IntPtr.Zero = LibHandle Then
            Dim DLLDir As String = GetDLLDir()
            If DLLDir IsNot Nothing Then
                ' LoadLibrary reports failure by returning zero rather than throwing, so a bad
                ' path simply leaves the handle at zero.
                LibHandle = LoadLibrary(DLLDir + "\Thinfinity.VirtualUI.DLL")

                If LibHandle <> IntPtr.Zero Then

                End If
            End If
        End If
    End Sub
    Private Shared Function GetDLLDir() As String
        ' Holds the first registry key that opens successfully. Each later lookup runs only while
        ' this is still Nothing, which fixes the order of precedence.
        Dim vuiSubkey As RegistryKey = Nothing


        Dim INIPath = AppDomain.CurrentDomain.BaseDirectory & "\OEM.ini"
        If File.Exists(INIPath) Then
            Dim value32 As New StringBuilder(1024)
            Dim value64 As New StringBuilder(1024)
            ' The empty default turns a missing Key32 or Key64 entry in the PATHS section into an
            ' empty string, which the checks below treat as absent.
            Dim retVal32 As Integer = GetPrivateProfileString("PATHS", "Key32", "", value32, value32.Capacity, INIPath)
            Dim retVal64 As Integer = GetPrivateProfileString("PATHS", "Key64", "", value64, value64.Capacity, INIPath)
            ' Key32 wins; Key64 is consulted only when Key32 is empty or its key could not be
            ' opened.
            If value32.ToString <> "" AndAlso vuiSubkey Is Nothing Then
                Dim subSubKey As String = value32.ToString
                ' OpenSubKey works relative to HKLM, so a leading backslash is dropped. For
                ' example, "\SOFTWARE\X" becomes "SOFTWARE\X".
                If subSubKey.StartsWith("\") Then
                    subSubKey = subSubKey.Substring(1)
                End If
                vuiSubkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subSubKey, False)
            End If
            If value64.ToString <> "" AndAlso vuiSubkey Is Nothing Then
                Dim subSubKey As String = value64.ToString
                If subSubKey.StartsWith("\") Then
                    subSubKey = subSubKey.Substring(1)
                End If
                vuiSubkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(subSubKey, False)
            End If

        End If

        ' Fallback order: the Dev keys come before the plain keys, and the Wow6432Node path before
        ' the native path. A developer setup therefore takes precedence over a regular one.
        If vuiSubkey Is Nothing Then
            vuiSubkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Cybele Software\Setups\Thinfinity\VirtualUI\Dev", False)
        End If
        If vuiSubkey Is Nothing Then
            vuiSubkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Cybele Software\Setups\Thinfinity\VirtualUI\Dev", False)
        End If


        If vuiSubkey Is Nothing Then
            vuiSubkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Wow6432Node\Cybele Software\Setups\Thinfinity\VirtualUI", False)
        End If
        If vuiSubkey Is Nothing Then
            vuiSubkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Cybele Software\Setups\Thinfinity\VirtualUI", False)
        End If

        If vuiSubkey IsNot Nothing Then

            ' IntPtr.Size is 8 in a 64-bit process, which selects TargetDir_x64; otherwise
            ' TargetDir_x86 is used. A missing value yields Nothing, and the constructor then
            ' skips loading.
            If IntPtr.Size = 8 Then
                GetDLLDir = DirectCast(vuiSubkey.GetValue("TargetDir_x64", Nothing), String)
            Else
                GetDLLDir = DirectCast(vuiSubkey.GetValue("TargetDir_x86", Nothing), String)
            End If
            ' The result is returned by assigning to the function name, so the key can still be
            ' closed after the value is read.
            vuiSubkey.Close()
        Else
            GetDLLDir = Nothing
        End If
    End Function

End Class
End Namespace
