' Keeps configuration values bound to the UI, grouped by scope, and saves them to an XML file. An
' inheritable attached Scope property names the section for an element and everything below it.
' ConfigProxy objects registered through GetProxy hold the live values. The disk configuration is
' loaded from FileName on first access. GetValue uses a live proxy value first, then the disk
' value, then the caller's default. Save merges every proxy's current value into the loaded
' structure and writes it out, but refuses to overwrite the current file if that file failed to
' load.
Imports System.Windows
Imports pelnevio.Common.Utilities

Public Class Conf

    ''' <summary>
    ''' Inherits lets a scope set on a window or container reach every descendant, which is how a
    ''' proxy finds its section from its own target element.
    ''' </summary>
    Public Shared ReadOnly ScopeProperty As DependencyProperty = DependencyProperty.RegisterAttached("Scope",
                                                  GetType(String), GetType(Conf), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.Inherits, New PropertyChangedCallback(AddressOf ScopePropertyChanged)))

    Shared Function GetScope(ByVal element As DependencyObject) As String
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CStr(element.GetValue(ScopeProperty))
    End Function

    Shared Sub SetScope(ByVal element As DependencyObject, ByVal value As String)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(ScopeProperty, value)
    End Sub

    Private Shared Sub ScopePropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)


    End Sub


    Public Shared FileName As String = ""
    Private Shared _ConfigStore As New List(Of ConfigProxy)

    Public Shared Function GetValue(ContextID As String, key As String, DefaultValue As Object) As Object
        Dim cp As ConfigProxy = Nothing
        For Each proxy In _ConfigStore
            ' The loop does not stop at a match, so when several proxies share a scope and key,
            ' the last one registered wins.
            If proxy.Key = key AndAlso proxy.Scope = ContextID Then
                cp = proxy
            End If
        Next

        If cp IsNot Nothing Then
            Return cp.CurrentValue
        End If

        Dim DiskValue = DiskConfiguration.GetValue(ContextID, key)
        If DiskValue IsNot Nothing Then
            Return DiskValue
        End If

        Return DefaultValue
    End Function

    Private Shared _DiskConfiguration As Configuration
    Private Shared _LoadFailed As Boolean
    Friend Shared ReadOnly Property DiskConfiguration As Configuration
        Get
            If _DiskConfiguration Is Nothing Then
                ' Load returns an empty Configuration on any error or when FileName is empty, so
                ' once read this property is never Nothing.
                _DiskConfiguration = Load()
            End If
            Return _DiskConfiguration
        End Get
    End Property

    Public Shared Sub Save()
        Save(FileName)
    End Sub

    Public Shared Function Load() As Configuration
        Try
            If FileName <> "" Then
                Return Load(FileName)
            End If
        Catch ex As Exception
        End Try
        Return New Configuration
    End Function

    Public Shared Sub Save(sFileName As String)
        Dim ConfigurationStructure = DiskConfiguration
        ' Reading DiskConfiguration first forces a load, so _LoadFailed reflects the current file
        ' before this check. Saving to a different path is still allowed.
        If _LoadFailed AndAlso String.Equals(sFileName, FileName, StringComparison.OrdinalIgnoreCase) Then
            Throw New System.IO.IOException("The configuration file could not be read and will not be overwritten.")
        End If

        For Each proxy In _ConfigStore
            Dim e = proxy.GetEntry
            ' AddEntry overwrites an existing key in its section, so proxy values replace what was
            ' read from disk while unrelated entries are kept.
            ConfigurationStructure.AddEntry(e.Scope, e.Key, e.Value)
            e = Nothing
        Next

        XMLHelper.SaveToFile(Of Configuration)(ConfigurationStructure, sFileName)
    End Sub

    Public Shared Function Load(sFileName As String) As Configuration
        ' A missing file is not treated as a failure, and FileName and _LoadFailed stay unchanged.
        If Not FileIO.FileSystem.FileExists(sFileName) Then Return New Configuration

        Try
            ' FileName is set before parsing, so later Save calls target this file even if parsing
            ' fails; the failure flag is what guards Save against overwriting it.
            FileName = sFileName
            Dim loaded = XMLHelper.LoadFromFile(Of Configuration)(sFileName)
            _LoadFailed = False
            Return loaded
        Catch ex As Exception
            _LoadFailed = True
        End Try
        Return New Configuration
    End Function

    Friend Shared Function GetProxy(TargetObject As DependencyObject, DefaultValue As String, key As String, Serializer As ConfigProxy.SerializeToStringDelegate) As ConfigProxy
        Dim cp As New ConfigProxy(TargetObject, DefaultValue, key) With {.Serializer = Serializer}
        ' Every proxy stays in the store for the life of the process, and each one is written by
        ' every Save.
        _ConfigStore.Add(cp)
        Return cp
    End Function

End Class
