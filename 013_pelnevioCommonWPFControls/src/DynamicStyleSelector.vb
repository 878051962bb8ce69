' Picks a container style by matching each item against DynamicStyle rules held in a
' ResourceDictionary. DynamicStyle matches by runtime type and DynamicGroupStyle by
' CollectionViewGroup name, and both use the Matches ranking from DynamicTemplateBase. SelectStyle
' returns the first direct match, otherwise the last secondary match, otherwise the container's
' inherited FallbackStyle.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Markup


Public Class DynamicStyle
    Inherits DependencyObject
    Public Property Style() As Style

    Public Property ItemType() As Type

    ' this function works just like the same function in the DynamicTemplateBase class
    Public Overridable Function TryMatchItem(item As Object, container As DependencyObject) As DynamicTemplateBase.Matches
        ' Null items are rejected here. Otherwise an exact ItemType gives a direct match, and a
        ' base type or interface gives a secondary one.
        If item Is Nothing Then Return DynamicTemplateBase.Matches.NotMatching
        Return DynamicTemplate.GetTypeMatch(Me.ItemType, item)
    End Function

End Class

Public Class DynamicGroupStyle
    Inherits DynamicStyle


    ''' <summary>
    ''' This is compared with the group's Name after ToString, and the value * makes the rule a
    ''' catch-all.
    ''' </summary>
    Public Property GroupName() As String


    Public Overrides Function TryMatchItem(item As Object, container As DependencyObject) As DynamicTemplateBase.Matches
        Dim group As System.Windows.Data.CollectionViewGroup = TryCast(item, System.Windows.Data.CollectionViewGroup)
        If group Is Nothing Then Return DynamicTemplateBase.Matches.NotMatching
        ' For example, GroupName Open matches a group named Open directly, while * matches every
        ' group but only as a secondary candidate.
        If GroupName = group.Name.ToString() Then
            Return DynamicTemplateBase.Matches.DirectlyMatching
        ElseIf GroupName = "*" Then
            Return DynamicTemplateBase.Matches.SecondaryMatching
        End If
        Return DynamicTemplateBase.Matches.NotMatching
    End Function

End Class


Public Class DynamicStyleSelector
    Inherits StyleSelector


    ''' <summary>
    ''' SelectStyle scans this dictionary, and Nothing or an empty dictionary makes it return the
    ''' fallback style.
    ''' </summary>
    Public Property Styles() As ResourceDictionary


    ''' <summary>
    ''' This value inherits down the element tree. Its default is one Style instance created at
    ''' registration, shared by every element that never sets it.
    ''' </summary>
    Public Shared ReadOnly FallbackStyleProperty As DependencyProperty = DependencyProperty.RegisterAttached("FallbackStyle", GetType(Style), GetType(DynamicStyleSelector), New FrameworkPropertyMetadata(New Style(), FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetFallbackStyle(element As DependencyObject) As Style
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return DirectCast(element.GetValue(FallbackStyleProperty), Style)
    End Function

    Public Shared Sub SetFallbackStyle(element As DependencyObject, value As Style)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(FallbackStyleProperty, value)
    End Sub
    Public Shared ReadOnly StylesProperty As DependencyProperty = DependencyProperty.RegisterAttached("Styles", GetType(ResourceDictionary), GetType(DynamicStyleSelector), New FrameworkPropertyMetadata(New ResourceDictionary(), FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetStyles(element As DependencyObject) As ResourceDictionary
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        Return DirectCast(element.GetValue(StylesProperty), ResourceDictionary)
    End Function

    Public Shared Sub SetStyles(element As DependencyObject, value As ResourceDictionary)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        element.SetValue(StylesProperty, value)
    End Sub

    Public Overrides Function SelectStyle(item As Object, container As DependencyObject) As Style
        ' A null item skips the scan and receives this empty Style.
        Dim defaultStyle As Style = New Style()

        If item IsNot Nothing Then
            If Not TypeOf container Is UIElement Then
                Return MyBase.SelectStyle(item, container)
            End If

            Dim myStyles As ResourceDictionary = Styles
            ' The value is read on the container, so it may come from an ancestor through
            ' inheritance.
            defaultStyle = GetFallbackStyle(TryCast(container, UIElement))

            If myStyles Is Nothing OrElse myStyles.Count = 0 Then
                Return defaultStyle
            End If

            For Each value In myStyles.Values
                Dim ds As DynamicStyle = TryCast(value, DynamicStyle)

                If ds IsNot Nothing Then
                    ' A rule may be asked twice. A direct match ends the scan at once, while a
                    ' secondary match only replaces the candidate, so the last secondary rule in
                    ' the dictionary's enumeration order wins.
                    If ds.TryMatchItem(item, container) = DynamicTemplate.Matches.DirectlyMatching Then
                        Return ds.Style
                    ElseIf ds.TryMatchItem(item, container) = DynamicTemplate.Matches.SecondaryMatching Then
                        defaultStyle = ds.Style
                    End If

                End If

            Next

        End If

        Return defaultStyle

    End Function

End Class
