' Base for template rules consulted by DynamicTemplateSelector and UserTemplateService. The
' non-generic class holds the Matches ranking, the IsFallback flag and the template, which is
' stored in an attached Template property that MyTemplate wraps; its public TryMatchItem forwards
' to a protected hook. The generic subclass implements that hook by rejecting null items and items
' not of TExpectedItemType, then asks _MatchItem, and it turns any exception into a logged
' non-match.
Imports System.Windows
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

Public MustInherit Class DynamicTemplateBase
    Inherits FrameworkElement
    ''' <summary>
    ''' The selectors only compare these values for equality, and NotMatching is the enum's zero
    ''' value.
    ''' </summary>
    Public Enum Matches
        NotMatching
        DirectlyMatching
        SecondaryMatching
    End Enum

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Sub New()
    End Sub

    Public Shared ReadOnly IsFallbackProperty As DependencyProperty = DependencyProperty.Register("IsFallback", GetType(Boolean), GetType(DynamicTemplateBase), New PropertyMetadata(False))

    ' gets or sets a value whether this is a fallback rule, which is only considered when no other direct match is found
    Public Property IsFallback() As Boolean
        Get
            Return CBool(GetValue(IsFallbackProperty))
        End Get
        Set(value As Boolean)
            SetValue(IsFallbackProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' The property is attached so a template can be set on any element, and MyTemplate reads and
    ''' writes this same property on the rule itself.
    ''' </summary>
    Public Shared ReadOnly TemplateProperty As DependencyProperty = DependencyProperty.RegisterAttached("Template", GetType(DataTemplate), GetType(DynamicTemplateBase), New PropertyMetadata(Nothing))

    Public Shared Function GetTemplate(element As DependencyObject) As DataTemplate
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return DirectCast(element.GetValue(DynamicTemplateBase.TemplateProperty), DataTemplate)
    End Function

    Public Shared Sub SetTemplate(element As DependencyObject, value As DataTemplate)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(DynamicTemplateBase.TemplateProperty, value)
    End Sub


    Public Property MyTemplate() As DataTemplate
        Get
            Return GetTemplate(Me)
        End Get
        Set(value As DataTemplate)
            SetTemplate(Me, value)
        End Set
    End Property

    Public Function TryMatchItem(item As Object, container As DependencyObject, selectorContext As Object) As Matches
        Return _TryMatchItem(item, container, selectorContext)
    End Function

    Protected MustOverride Function _TryMatchItem(item As Object, container As DependencyObject, selectorContext As Object) As Matches
End Class

Public MustInherit Class DynamicTemplateBase(Of TExpectedItemType As Class)
    Inherits DynamicTemplateBase
    ''' <summary>
    ''' Shared fields in a generic class exist once per closed type, so each TExpectedItemType gets
    ''' its own logger.
    ''' </summary>
    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Sub New()
    End Sub

    ' return Matches.NotMatching, if this Template cannot handle the item
    ' return Matches.DirectlyMatching, if this Template can handle the item,
    ' return Matches.SecondaryMatching, if the item does not match, but may be handled with no better match
    Protected Overrides Function _TryMatchItem(item As Object, container As DependencyObject, selectorContext As Object) As Matches
        Try
            If item Is Nothing Then Return Matches.NotMatching
            ' TryCast yields Nothing for items of other types, and that counts as no match rather
            ' than an error.
            Dim convertedItem As TExpectedItemType = TryCast(item, TExpectedItemType)
            If convertedItem Is Nothing Then Return Matches.NotMatching
            Return _MatchItem(convertedItem, container, selectorContext)
        Catch ex As Exception
            ' The log entry records the rule's Name with the exception, and the selector then
            ' moves on to its remaining rules.
            DynamicTemplateBase(Of TExpectedItemType).log.Warn(ex, "Error while matching Template {0}", Function() New Object() {Name})
            Return Matches.NotMatching
        End Try
    End Function

    Protected MustOverride Function _MatchItem(item As TExpectedItemType, container As DependencyObject, selectorContext As Object) As Matches

End Class
