' Persisted proxy configuration built from typed config entries with defaults. Everything defaults
' to off or empty, and only the username and password entries are flagged Encrypted. Saving writes
' the whole object as XML to the base class's FullPath.
Imports GalaSoft
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Utilities

<Serializable>
Public Class WindowsProxySettings
    Inherits pelnevio.Common.Utilities.ConfigFileBase


    Public Property UseGateWayConnectionMode As New ConfigEntryBoolean With {.DefaultValue = False}
    Public Property UseCustomProxySettings As New ConfigEntryBoolean With {.DefaultValue = False}
    Public Property UseSystemDefaultProxy As New ConfigEntryBoolean With {.DefaultValue = False}
    Public Property ProxyURL As New ConfigEntryString With {.DefaultValue = ""}
    ''' <summary>
    ''' User name and password entries are marked Encrypted, unlike the flags and URL above.
    ''' </summary>
    Public Property ProxyUsername As New ConfigEntryString With {.DefaultValue = "", .Type = ConfigEntryBase.ConfigEntryTypes.Encrypted}
    Public Property ProxyPassword As New ConfigEntryString With {.DefaultValue = "", .Type = ConfigEntryBase.ConfigEntryTypes.Encrypted}

    Public Sub New()
        ' The parameterless form hands an empty path to the base, while the other constructor
        ' supplies the file location that _Save writes to.
        MyBase.New("")
    End Sub

    Public Sub New(ByVal fullPath As String)
        MyBase.New(fullPath)
    End Sub


    Public Overrides Sub _Save()
        ' Serializes this entire object, every entry included, to FullPath through XMLHelper.
        XMLHelper.SaveAsXMLFile(Me, FullPath)
    End Sub


End Class
