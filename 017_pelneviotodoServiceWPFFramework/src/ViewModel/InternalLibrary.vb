' Lists internal documents. It queries every document and keeps as roots only views whose target
' has an empty parent ID. Items are grouped by DisplayIcon and sorted by icon descending, then
' display name ascending. Models come from the internal document factory, and each view comes from
' the service locator's view model factory and is tied back to this library.
Imports System.Windows.Data
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common

Namespace ViewModel
Public Class InternalLibrary
    Inherits LibraryBase(Of InternalDBDocument, ViewInternalObjectBase)

    Private Shared _Singleton As InternalLibrary
    Public Shared ReadOnly Property Singleton As InternalLibrary
        Get
            ' Created on first read and reused after that; the constructor stays public, so
            ' further instances can still be made.
            If _Singleton Is Nothing Then
                _Singleton = New InternalLibrary
            End If

            Return _Singleton
        End Get
    End Property

    Public Sub New()
        ' The library passes no descriptor to the base.
        MyBase.New(Nothing)

        DefaultGroupDescriptions.Add(New PropertyGroupDescription("DisplayIcon"))

        ' The primary sort key matches the grouping property, so groups and their order line up.
        SortDescriptions.Add(New ComponentModel.SortDescription("DisplayIcon", ComponentModel.ListSortDirection.Descending))
        SortDescriptions.Add(New ComponentModel.SortDescription("DisplayName.Value", ComponentModel.ListSortDirection.Ascending))
    End Sub


    Public Overrides Function GetViewSource() As CollectionViewSource
        Return New InternalObjectCollectionViewSource
    End Function

    ''' <summary>
    ''' The direct cast means every item reaching this filter must be a ViewInternalObjectBase.
    ''' </summary>
    Protected Overrides Function _ObjectFilterAsnyc(o As Object) As Task(Of Boolean)

        'If these are being added manually, they just need to have no parent to
        'be discovered as a root

        'Just need to match the parent

        Return Task.FromResult((DirectCast(o, ViewInternalObjectBase).Target.ParentID.MatchesEmptyGUID))
    End Function

    Protected Overrides Function _GetExpression() As Syrenia.Expressions.RootExpression

        ' The query returns all documents, and _ObjectFilterAsnyc narrows them to roots.
        Return Syrenia.Expressions.RootExpression.MatchAll

    End Function

    ''' <summary>
    ''' Builds one view per model like _MakeViewsAsync, but leaves the view's Library unset.
    ''' </summary>
    Private Shared Async Function SingletonFactory(model As InternalDBDocument) As Task(Of IEnumerable(Of ViewInternalObjectBase))
        Dim view = DirectCast(Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(model.WrappedObject), ViewInternalObjectBase)

        Return {view}
    End Function

    ''' <summary>
    ''' The stored document as an internal document, through its factory.
    ''' </summary>
    Protected Overrides Function _ModelFactory(document As Microsoft.Azure.Documents.Document) As InternalDBDocument
        ' Waits synchronously on the async factory, because this override returns the model
        ' directly.
        Return InternalDBDocument.Factory.Default.CreateAsync(pelnevio.Common.DBAccess.CosmosDBAccessProvider.DocInfoFromDocument(document)).GetAwaiter().GetResult()
    End Function

    Protected Overrides Async Function _MakeViewsAsync(source As InternalDBDocument) As Task(Of IEnumerable(Of ViewInternalObjectBase))

        Dim view = DirectCast(Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(source.WrappedObject), ViewInternalObjectBase)

        ' Ties the view back to this library.
        view.Library = Me

        Return {view}
    End Function


End Class
End Namespace
