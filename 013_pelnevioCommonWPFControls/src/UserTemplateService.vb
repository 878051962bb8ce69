' Serves templates and other resources from one ResourceDictionary supplied at construction. As a
' template selector it reads the inherited TemplateName attached value from the container and
' looks that key up through GetTemplate, which accepts plain DataTemplates or DynamicTemplateBase
' rules. It defers to the base selector when no template results. GetResources and GetResource
' scan the same dictionary by type and predicate or by key.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

Public Class UserTemplateService
    Inherits DataTemplateSelector

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Private _TemplateLibrary As ResourceDictionary
    Public ReadOnly Property Dictionary() As ResourceDictionary
        Get
            Return _TemplateLibrary
        End Get
    End Property

    Sub New(templateLibrary As ResourceDictionary)
        _TemplateLibrary = templateLibrary
    End Sub

    Public Function GetResources(Of T As Class)(predicate As Func(Of T, Boolean)) As List(Of T)

        Dim result As New List(Of T)
        For Each item In _TemplateLibrary
            Dim dictItem As DictionaryEntry = DirectCast(item, DictionaryEntry)
            ' Entries of other types are skipped before the predicate sees them, so the predicate
            ' is never handed Nothing.
            Dim it As T = TryCast(dictItem.Value, T)
            If it IsNot Nothing AndAlso predicate.Invoke(it) Then result.Add(it)
        Next

        Return result
    End Function
    Public Function GetResource(Of T As Class)(key As String) As T
        Dim result As T = Nothing
        For Each item In _TemplateLibrary
            Dim dictItem As DictionaryEntry = DirectCast(item, DictionaryEntry)
            ' This is a linear scan on each key's ToString. The first equal key ends the search,
            ' and if its value is not a T the result is Nothing.
            If dictItem.Key.ToString = key Then
                result = TryCast(dictItem.Value, T)
                Return result
            End If
        Next
        Return result
    End Function

    ' get DataTemplate by Template Library Key
    Public Function GetTemplate(key As String) As DataTemplate
        If Not key.IsNullOrEmpty Then
            Try
                Dim retVal = _TemplateLibrary(key)
                If retVal IsNot Nothing Then
                    If TypeOf retVal Is DataTemplate Then
                        Return DirectCast(retVal, DataTemplate)
                    Else
                        ' A value that is neither DataTemplate nor DynamicTemplateBase makes
                        ' DirectCast throw; the catch logs the exception and the method returns
                        ' Nothing.
                        Return DirectCast(retVal, DynamicTemplateBase).MyTemplate
                    End If
                End If
            Catch ex As Exception
                log.[Error](ex, "Could not find Template by Key")
            End Try
        End If
        Return Nothing
    End Function

    ' find a Name Key for the Template in the Library
    Public Shared ReadOnly TemplateNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("TemplateName", GetType(String), GetType(UserTemplateService), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetTemplateName(element As DependencyObject) As String
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CStr(element.GetValue(TemplateNameProperty))
    End Function

    Public Shared Sub SetTemplateName(element As DependencyObject, value As String)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(TemplateNameProperty, value)
    End Sub


    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        Try
            ' A container that is not a UIElement becomes Nothing here, so GetTemplateName throws
            ' ArgumentNullException, and the catch logs it before the base fallback.
            Dim templateKey As String = UserTemplateService.GetTemplateName(TryCast(container, UIElement))
            ' In VB, a Nothing string compares equal to an empty one, so an unset name also skips
            ' the lookup.
            If templateKey <> "" Then
                Dim dt As DataTemplate = GetTemplate(templateKey)
                If dt IsNot Nothing Then Return dt
            End If
        Catch ex As Exception
            log.[Error](ex, "Error while getting Template from Service")
        End Try
        Return MyBase.SelectTemplate(item, container)
    End Function

End Class
