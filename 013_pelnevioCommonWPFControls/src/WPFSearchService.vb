Imports System.Windows
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports NLog
''' <summary>
''' Attached properties that pair an ISearchService with an ISearchable. Either side can be attached
''' to the other, and both directions end in ISearchService.Register.
''' </summary>
Public Class WPFSearchService
    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Set on an element that is itself an ISearchService; the attached ISearchable is registered
    ''' with that element. Coercion is used only as a hook.
    ''' </summary>
    Public Shared ReadOnly SearchTargetProperty As DependencyProperty = _
                    DependencyProperty.RegisterAttached("SearchTarget", _
                    GetType(ISearchable), _
                    GetType(WPFSearchService), _
                    New PropertyMetadata(Nothing, Nothing, _
                    New CoerceValueCallback(AddressOf SearchTargetChanged)))

    ''' <summary>
    ''' Set on an element that is itself an ISearchable; that element registers with the attached
    ''' provider.
    ''' </summary>
    Public Shared ReadOnly SearchProviderProperty As DependencyProperty = _
                    DependencyProperty.RegisterAttached("SearchProvider", _
                    GetType(ISearchService), _
                    GetType(WPFSearchService), _
                    New PropertyMetadata(Nothing, Nothing, _
                    New CoerceValueCallback(AddressOf SearchProviderChanged)))

    ''' <summary>
    ''' Only stored; nothing here reads it or reacts to changes.
    ''' </summary>
    Public Shared ReadOnly OptionsStringProperty As DependencyProperty = _
                    DependencyProperty.RegisterAttached("OptionsString", _
                    GetType(String), _
                    GetType(WPFSearchService), _
                    New PropertyMetadata(""))

    ''' <summary>
    ''' Helper getter, um den identifier für dieBindung ("SearchTarget") abzufragen.
    '''  Pendant für SetSearchTarget
    ''' </summary>
    Public Shared Function GetSearchTarget(ByVal element As DependencyObject) As ISearchable
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return DirectCast(element.GetValue(SearchTargetProperty), ISearchable)
    End Function

    ''' <summary>
    ''' Helper setter, um den identifier für die Bindung ("SearchTarget") zu setzen.
    '''  Pendant für GetSearchTarget
    ''' </summary>
    Public Shared Sub SetSearchTarget(ByVal element As DependencyObject, ByVal value As ISearchable)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(SearchTargetProperty, value)
    End Sub

    '---------------------------------------------------------------------

    ''' <summary>
    ''' Helper getter, um den SearchService (= identifier für die Bindung) abzufragen.
    ''' Pendant für SetSearchProvider
    ''' </summary>
    Public Shared Function GetSearchProvider(ByVal element As DependencyObject) As ISearchService
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return DirectCast(element.GetValue(SearchProviderProperty), ISearchService)
    End Function

    ''' <summary>
    ''' Helper setter, um den SearchService (= identifier fpr die Bindung) zu setzen.
    ''' Pendant für GetSearchProvider
    ''' </summary>
    Public Shared Sub SetSearchProvider(ByVal element As DependencyObject, ByVal value As ISearchService)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(SearchProviderProperty, value)
    End Sub

    ''' <summary>
    ''' Setze neuen SearchService und registriert ihn ggf. aug boundVM (Wert von SearchTargetProperty)
    ''' </summary>
    ''' <param name="d">belegt SearchTargetProperty (= hostVM)</param>
    ''' <param name="baseValue">der SearchService um zu Registrieren</param>
    Private Shared Function SearchProviderChanged(d As DependencyObject, baseValue As Object) As Object
        Try
            ' Null values and elements of the wrong type are skipped without any log entry.
            If (TypeOf baseValue Is ISearchService AndAlso TypeOf d Is ISearchable) Then
                DirectCast(baseValue, ISearchService).Register(DirectCast(d, ISearchable))
            End If
        Catch ex As Exception
            ' Failures are logged and swallowed, so the property still takes the value even though
            ' nothing was registered.
            log.Warn(ex, "Could not register SearchService", Nothing)
        End Try
        ' Returned unchanged: coercion never alters what was set.
        Return baseValue
    End Function



    ''' <summary>
    ''' Setze neues SearchTarget und registiere senderGrid.datacontext bei diesem
    ''' </summary>
    ''' <param name="d">belegt SearchToarget (boundVM)</param>
    ''' <param name="baseValue">das SearchTarget (= view)</param>
    Private Shared Function SearchTargetChanged(d As DependencyObject, baseValue As Object) As Object
        Try
            If (TypeOf baseValue Is ISearchable AndAlso TypeOf d Is ISearchService) Then
                DirectCast(d, ISearchService).Register(DirectCast(baseValue, ISearchable))
            End If
        Catch ex As Exception
            log.Warn(ex, "Could not reverse-register SearchService", Nothing)
        End Try
        Return baseValue
    End Function


    Public Shared Function GetOptionsString(ByVal element As DependencyObject) As String
        If element Is Nothing Then Throw New ArgumentNullException("element")
        Return CStr(element.GetValue(OptionsStringProperty))
    End Function

    Public Shared Sub SetOptionsString(ByVal element As DependencyObject, ByVal value As String)
        If element Is Nothing Then Throw New ArgumentNullException("element")
        element.SetValue(OptionsStringProperty, value)
    End Sub
End Class
