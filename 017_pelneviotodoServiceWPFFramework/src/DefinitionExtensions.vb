Imports System.Windows
Imports pelnevio.todoService.Definition
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Linq

''' <summary>
''' Lets any DependencyObject, usually a XAML element, carry either one DefinitionBase or a sequence
''' of them, with this class as the registered owner of both attached properties.
''' </summary>
Public Class DefinitionExtensions

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' The Get/Set pairs below follow the attached-property naming pattern that XAML needs. The
    ''' default value is Nothing.
    ''' </summary>
    Public Shared ReadOnly DefinitionProperty As DependencyProperty = DependencyProperty.RegisterAttached("Definition", GetType(DefinitionBase), GetType(DefinitionExtensions), New PropertyMetadata())

    ''' <summary>
    ''' The type is IEnumerable(Of DefinitionBase), so arrays, lists or LINQ queries are all
    ''' accepted, and no change callback is registered.
    ''' </summary>
    Public Shared ReadOnly DefinitionsProperty As DependencyProperty = DependencyProperty.RegisterAttached("Definitions", GetType(IEnumerable(Of DefinitionBase)), GetType(DefinitionExtensions), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' A null element throws ArgumentNullException. A null value is stored as is.
    ''' </summary>
    Public Shared Function GetDefinition(element As DependencyObject) As DefinitionBase
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        ' GetValue returns Object, and the conversion to DefinitionBase happens on return.
        Return element.GetValue(DefinitionProperty)
    End Function

    Public Shared Sub SetDefinition(element As DependencyObject, value As DefinitionBase)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        ' WPF checks the value against the registered DefinitionBase type, and SetValue must run
        ' on the thread that owns the element.
        element.SetValue(DefinitionProperty, value)
    End Sub

    Public Shared Function GetDefinitions(element As DependencyObject) As IEnumerable(Of DefinitionBase)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        ' Returns Nothing when nothing was set, so callers must check before enumerating.
        Return element.GetValue(DefinitionsProperty)
    End Function

    Public Shared Sub SetDefinitions(element As DependencyObject, value As IEnumerable(Of DefinitionBase))
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If

        ' A lazy LINQ query stored here runs again each time a reader enumerates it.
        element.SetValue(DefinitionsProperty, value)
    End Sub
End Class
