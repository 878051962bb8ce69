' Decides whether a template applies to an item by comparing the selector context's view context
' with its own and the item's definition ID with a comma-separated list, and returns a graded
' match for the base template logic to rank. ViewContext and DefinitionIDs are dependency
' properties, so they can be set or bound in XAML. The ContentProperty attribute sends nested XAML
' content to MyTemplate. The remaining string properties are only stored here for other code to
' read.
Imports System.Windows
Imports GongSolutions.Wpf.DragDrop
Imports pelnevio.Common.WPFControls
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.Common

<System.Windows.Markup.ContentProperty("MyTemplate")> Public Class CustomTemplate
    Inherits DynamicTemplateBase
    Implements ICustomTemplate, IGroupMember

    Public Overloads Property GroupsList As String = "" Implements IGroupMember.GroupsList
    Public Property AsTabFor As String
    ''' <summary>
    ''' The definition ID of the records that show this template as a card (ViewServiceObject.AdditionalCards).
    ''' </summary>
    Public Property AsCardFor As String
    Public Overloads Property Label As String
    Public Property Index As Integer

    Public Property DataContextGenerator As String = "" Implements ICustomTemplate.DataContextGenerator
    Public Property AsyncGenerator As String = "" Implements ICustomTemplate.AsyncGenerator
    Public Property ScriptViewModel As String = "" Implements ICustomTemplate.ScriptViewModel

    Public Property ViewContext As Enumerations.ViewContexts
        Get
            Return GetValue(ViewContextProperty)
        End Get
        Set
            SetValue(ViewContextProperty, Value)
        End Set
    End Property

    ''' <summary>
    ''' The default is General, so a template that never sets ViewContext only applies when the
    ''' selector context is also General.
    ''' </summary>
    Public Shared ReadOnly ViewContextProperty As DependencyProperty = DependencyProperty.Register("ViewContext", GetType(Enumerations.ViewContexts), GetType(CustomTemplate), New PropertyMetadata(Enumerations.ViewContexts.General))

    Public Property DefinitionIDs As String
        Get
            Return GetValue(DefinitionIDsProperty)
        End Get
        Set
            SetValue(DefinitionIDsProperty, Value)
        End Set
    End Property

    Public Shared ReadOnly DefinitionIDsProperty As DependencyProperty = DependencyProperty.Register("DefinitionIDs", GetType(String), GetType(CustomTemplate), New PropertyMetadata(""))

    ''' <summary>
    ''' An empty DefinitionIDs gives NotMatching for every item.
    ''' </summary>
    Protected Overrides Function _TryMatchItem(item As Object, container As DependencyObject, selectorContext As Object) As Matches
        If DefinitionIDs <> "" Then
            Dim ourContext As CustomTemplateSelectorContext = TryCast(selectorContext, CustomTemplateSelectorContext)
            ' Entries are trimmed after splitting, so "Task, Note" yields "Task" and "Note" and
            ' matches IDs without surrounding spaces.
            Dim dfns As IEnumerable(Of String) = StringExtensions.SplitAndTrim(DefinitionIDs, ",")
            ' In a matching view context, an item whose definition ID is in the comma-separated
            ' list scores DirectlyMatching. Any other item scores SecondaryMatching. A different view
            ' context gives NotMatching.
            If ourContext.ViewContext = Me.ViewContext Then
                ' The check is an exact, case-sensitive string match against the definition's ID.
                ' For example, with DefinitionIDs "Task, Note", an item whose ID is "Note" scores
                ' DirectlyMatching, while an item with ID "Bug" scores SecondaryMatching.
                If dfns.Contains(CType(TryCast(item, IDefinitionProvider).Definition, ResourceBase).ID) Then
                    Return Matches.DirectlyMatching
                Else
                    Return Matches.SecondaryMatching
                End If
            End If
        End If

        Return Matches.NotMatching
    End Function
End Class
