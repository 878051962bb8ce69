Imports System.Configuration
Imports System.Reflection
Imports pelnevio.Common.Logging

''' <summary>
''' Applies the licence keys of the licensed third-party components (Xceed Toolkit Plus and
''' Xceed DataGrid) that this installation is configured with: the appSettings named in
''' Components. Each key goes to the component's own Licenser.LicenseKey. No key is made here:
''' when a key is not configured, or a component takes none, Init returns False and startup stops.
''' </summary>
Public NotInheritable Class Licenser

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' appSetting holding the key → the component's licenser type (assembly-qualified).
    ''' </summary>
    Private Shared ReadOnly Components As IReadOnlyDictionary(Of String, String) = New Dictionary(Of String, String) From {
        {"XceedToolkitLicenseKey", "Xceed.Wpf.Toolkit.Licenser, Xceed.Wpf.Toolkit"},
        {"XceedDataGridLicenseKey", "Xceed.Wpf.DataGrid.Licenser, Xceed.Wpf.DataGrid"}
    }

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True when every component got its configured key.
    ''' </summary>
    Public Shared Function Init() As Boolean
        Dim allApplied As Boolean = True
        For Each component In Components
            Dim key As String = ConfigurationManager.AppSettings(component.Key)
            If String.IsNullOrWhiteSpace(key) Then
                log.Warn("No licence key configured in appSetting {0}", Function() {component.Key})
                allApplied = False
                Continue For
            End If
            Try
                Dim licenserType As Type = Type.GetType(component.Value, False)
                Dim keyProperty As PropertyInfo = licenserType?.GetProperty("LicenseKey", BindingFlags.Public Or BindingFlags.Static)
                If keyProperty Is Nothing Then
                    log.Warn("{0} takes no licence key", Function() {component.Value})
                    allApplied = False
                Else
                    keyProperty.SetValue(Nothing, key)
                End If
            Catch ex As Exception
                log.Error(ex, "Could not apply licence key of " & component.Value)
                allApplied = False
            End Try
        Next
        Return allApplied
    End Function

End Class
