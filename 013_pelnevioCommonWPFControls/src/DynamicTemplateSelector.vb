' Chooses a data template by asking each DynamicTemplateBase rule in a ResourceDictionary how well
' it matches the item. Rules come from InternalTemplates when set, and otherwise from the
' container's inherited Templates attached property. The inherited SelectorContext is handed to
' every rule, and the inherited FallbackTemplate is the starting result.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup
Imports pelnevio.Common.Logging

Public Class DynamicTemplateSelector
    Inherits DataTemplateSelector

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Sub New()
        ' Nothing means the container's attached Templates property supplies the rules.
        InternalTemplates = Nothing
    End Sub

    Public Property InternalTemplates() As ResourceDictionary


    Public Shared ReadOnly TemplatesProperty As DependencyProperty = DependencyProperty.RegisterAttached("Templates", GetType(ResourceDictionary), GetType(DynamicTemplateSelector), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetTemplates(element As UIElement) As ResourceDictionary
        ' When no value is found, a new empty dictionary is stored on the element as a local
        ' value. Later reads there and in inheriting descendants then share that instance.
        Dim templates As ResourceDictionary = DirectCast(element.GetValue(TemplatesProperty), ResourceDictionary)
        If templates Is Nothing Then
            templates = New ResourceDictionary()
            element.SetValue(TemplatesProperty, templates)
        End If
        Return templates
    End Function

    Public Shared Sub SetTemplates(element As UIElement, collection As ResourceDictionary)
        element.SetValue(TemplatesProperty, collection)
    End Sub

    ''' <summary>
    ''' This value inherits down the tree and is passed unchanged to each rule's TryMatchItem, so a
    ''' rule can take into account a value set on an ancestor.
    ''' </summary>
    Public Shared ReadOnly SelectorContextProperty As DependencyProperty = DependencyProperty.RegisterAttached("SelectorContext", GetType(Object), GetType(DynamicTemplateSelector), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetSelectorContext(element As DependencyObject) As Object
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return element.GetValue(SelectorContextProperty)
    End Function

    Public Shared Sub SetSelectorContext(element As DependencyObject, value As Object)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(SelectorContextProperty, value)
    End Sub

    ' Fallback Template
    Public Shared ReadOnly FallbackTemplateProperty As DependencyProperty = DependencyProperty.RegisterAttached("FallbackTemplate", GetType(DataTemplate), GetType(DynamicTemplateSelector), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetFallbackTemplate(element As DependencyObject) As DataTemplate
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return DirectCast(element.GetValue(FallbackTemplateProperty), DataTemplate)
    End Function

    Public Shared Sub SetFallbackTemplate(element As DependencyObject, value As DataTemplate)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(FallbackTemplateProperty, value)
    End Sub

    ' Template Name
    Public Shared ReadOnly TemplateNameProperty As DependencyProperty = DependencyProperty.RegisterAttached("TemplateName", GetType(String), GetType(DynamicTemplateSelector), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetTemplateName(element As UIElement) As String
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CStr(element.GetValue(TemplateNameProperty))
    End Function

    Public Shared Sub SetTemplateName(element As UIElement, value As String)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(TemplateNameProperty, value)
    End Sub


    Public Overrides Function SelectTemplate(item As Object, container As DependencyObject) As DataTemplate
        ' A null item skips the scan and receives this empty DataTemplate; on the UIElement path
        ' it is replaced before use.
        Dim defaultTemplate As DataTemplate = New DataTemplate()
        If item IsNot Nothing Then
            If Not TypeOf container Is UIElement Then
                Return MyBase.SelectTemplate(item, container)
            End If
            Dim myTemplates As ResourceDictionary = InternalTemplates
            ' The attached value is read directly rather than through GetTemplates, so nothing is
            ' created on the container when it is unset.
            If myTemplates Is Nothing Then
                ' Get ResourceDictionary from Element
                myTemplates = DirectCast(container.GetValue(TemplatesProperty), ResourceDictionary)
            End If
            ' This is Nothing when no ancestor sets FallbackTemplate, and that is what lets
            ' IsFallback rules fill in below.
            defaultTemplate = GetFallbackTemplate(TryCast(container, UIElement))
            Dim selectorContext = GetSelectorContext(TryCast(container, UIElement))

            If myTemplates Is Nothing OrElse myTemplates.Count = 0 Then
                Return defaultTemplate
            End If
            For Each value In myTemplates.Values
                Dim dt As DynamicTemplateBase = TryCast(value, DynamicTemplateBase)

                If dt IsNot Nothing Then
                    ' A direct match wins and stops the scan. A secondary match overwrites the
                    ' candidate, so the last one in enumeration order counts.
                    If dt.TryMatchItem(item, container, selectorContext) = DynamicTemplate.Matches.DirectlyMatching Then
                        defaultTemplate = dt.MyTemplate
                        Exit For
                    ElseIf dt.TryMatchItem(item, container, selectorContext) = DynamicTemplate.Matches.SecondaryMatching Then
                        defaultTemplate = dt.MyTemplate
                    End If
                    ' Suppose there is no FallbackTemplate and the rules are A (IsFallback, no
                    ' match) then B (secondary). A fills the empty candidate and B then replaces
                    ' it; if B came first, A would leave B's template in place.
                    If dt.IsFallback AndAlso defaultTemplate Is Nothing Then defaultTemplate = dt.MyTemplate


                End If

            Next
        End If

        Return defaultTemplate
    End Function
End Class
