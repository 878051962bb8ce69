' Selects and preloads ViewServiceObject items for a Word document generator base and attaches
' each generated file to its subject; it also matches such objects to a string by ID. Option
' Compare Text makes the = in _MatchSingleValue case-insensitive.
Option Compare Text

Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Definition.Enumerations
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports NLog

Namespace ViewModel
Public Class WordTemplateCreator
    Inherits ViewWordDocumentGeneratorBase(Of ViewServiceObject)

    Private Shared ReadOnly log As New LogService(LogManager.GetCurrentClassLogger)

    Public Overrides Async Function AttachFile(subject As ViewServiceObject, filepath As String) As Task
        Dim a = Await subject.Attachments.AttachAsync(filepath)
        log.Debug("Attached {0}", Function() New Object() {a.OriginalFilename})
    End Function

    Public Sub New(sourceItems As IEnumerable(Of ViewServiceObject), originObject As ViewServiceObject)
        Me.New(sourceItems)
        ' The origin object is kept under the key "_o" next to the items.
        AdditionalObjects("_o") = originObject
    End Sub

    Public Sub New(sourceItems As IEnumerable(Of ViewServiceObject))
        MyBase.New(sourceItems)

        For Each item In ItemsSource
            item.IsSelected = True
        Next
    End Sub

    Protected Overrides Function Subjects() As IEnumerable(Of ViewServiceObject)
        ' Where is deferred, so selection changes made after construction, where every item starts
        ' selected, count each time Subjects is enumerated.
        Return ItemsSource.Where(Function(Item) Item.IsSelected)
    End Function

    Protected Overrides Async Function _PrepareItem(item As ViewServiceObject) As Task(Of Boolean)
        Dim i As Integer = Await item.PreloadAsync(False)
        ' An item is ready only if its preload reports a positive count; zero gives False.
        Return i > 0
    End Function

    Protected Overrides Async Function _PrepareGeneral() As Task(Of Boolean)
        ' The user object is optional and its preload result is ignored, so general preparation
        ' always returns True.
        If _UserObject IsNot Nothing Then
            Await _UserObject.PreloadAsync(False)
        End If

        Return True
    End Function
End Class
End Namespace

Namespace ViewModel.AutoFilters.Wrappers
Public Class ReferenceWrapper
    Inherits EnumerableWrapper(Of ViewServiceObject)

    Public Sub New(v As IEnumerable(Of ViewServiceObject))
        MyBase.New(v)
    End Sub

    Friend Overrides Function _MatchSingleValue(x As ViewServiceObject, c As String) As Boolean
        Return x.ID = c
    End Function
End Class
End Namespace
