' Defines two attached Brush properties, HighlightBrush and ActivationBrush, which any element can
' carry for styles and templates to read. Each property has a static getter and setter pair built
' on GetValue and SetValue.
Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Attached properties for visual decoration in applications. This is basically a container
''' class for global definitions.
''' </summary>
Public Class Decoration

    ''' <summary>
    ''' Defaults to Nothing and has no change callback, so setting it only stores the value for
    ''' whatever reads or binds to it.
    ''' </summary>
    Public Shared ReadOnly HighlightBrushProperty As DependencyProperty = DependencyProperty.RegisterAttached("HighlightBrush", GetType(System.Windows.Media.Brush), GetType(Decoration), New PropertyMetadata(Nothing))

    Public Shared Function GetHighlightBrush(element As DependencyObject) As Brush
        ' The accessors of both properties reject a null element with an ArgumentNullException
        ' that names the parameter.
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CType(element.GetValue(HighlightBrushProperty), Brush)
    End Function

    Public Shared Sub SetHighlightBrush(element As DependencyObject, value As Brush)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(HighlightBrushProperty, value)
    End Sub


    Public Shared ReadOnly ActivationBrushProperty As DependencyProperty = DependencyProperty.RegisterAttached("ActivationBrush", GetType(System.Windows.Media.Brush), GetType(Decoration), New PropertyMetadata(Nothing))

    Public Shared Function GetActivationBrush(element As DependencyObject) As Brush
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CType(element.GetValue(ActivationBrushProperty), Brush)
    End Function

    Public Shared Sub SetActivationBrush(element As DependencyObject, value As Brush)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(ActivationBrushProperty, value)
    End Sub
End Class
