' Caches ServiceObject documents built by a factory bound to the given DataModelProvider, and
' exposes the current session user as a lazily created asynchronous value. Loading the user takes
' two awaited steps: first resolving the user's document identity, then fetching that document
' through the cache.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Syrenia.Expressions
Imports pelnevio.todoService.ServiceModel

Public Class ServiceObjectCache
    Inherits DBItemCacheBase(Of ServiceModel.ServiceObject)

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Sub New(ByVal database As DBAccess.CustomerDB, ByVal dmp As DataModelProvider)
        MyBase.New(database, New ServiceModel.ServiceObject.Factory(dmp), RootExpression.FromDefinitions(TodoServiceLocator.PreloadDefinitions))
    End Sub

    Protected Overrides Function _AssertDefinition(def As String) As Boolean
        Try
            ' Accepts definitions that GenericCustomerObjectBase does not assert itself and that
            ' the model provider's definition contains; any exception is logged as a warning and
            ' counts as a rejection.
            Return Not GenericCustomerObjectBase.AssertDefinition(def) AndAlso TodoServiceLocator.ModelProvider.Definition.Contains(def)
        Catch ex As Exception
            log.Warn(ex, $"Error Asserting Definition {def}")
            Return False
        End Try
    End Function

    Private _User As AsyncValue(Of ServiceObject)

    Public ReadOnly Property User As AsyncValue(Of ServiceObject)
        Get
            If _User Is Nothing Then _User = New AsyncValue(Of ServiceObject)(AddressOf GetUser, Nothing, True, Nothing)
            Return _User
        End Get
    End Property

    Public Overrides Sub _OnAddedToCache(addedItem As ServiceObject)
        MyBase._OnAddedToCache(addedItem)
    End Sub

    Public Async Function GetUserID() As Task(Of DatabaseObjectIdentity)
        Try
            Dim docInfo = Await _Database.LoadUserItem(TodoServiceLocator.SessionContext.User, TodoServiceLocator.ModelProvider.Definition)
            Return docInfo.CurrentID
        Catch
            ' Any load failure yields Undefined instead of an exception, and GetUser likewise
            ' returns Nothing on failure, so callers must check both results.
            Return DatabaseObjectIdentity.Undefined
        End Try
    End Function

    Public Async Function GetUser() As Task(Of ServiceObject)
        Try
            Dim uID = Await GetUserID()
            Return Await GetItemAsync(uID.DocumentID)
        Catch
            Return Nothing
        End Try

    End Function

End Class
