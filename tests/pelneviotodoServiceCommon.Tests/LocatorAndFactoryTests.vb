Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel

''' <summary>
''' Services registered and resolved through TodoServiceLocator as 017's WPFServiceLocator does,
''' and the view-model factory it hands out.
''' </summary>
Public Class LocatorAndFactoryTests

    ''' <summary>
    ''' UniqueModelKey returns Key unchanged, so two Note instances built with equal Key report the
    ''' same unique key, and the factory's cache test relies on that.
    ''' </summary>
    Public Class Note
        Implements IUniqueModel
        Public Property Key As String
        Public ReadOnly Property UniqueModelKey As String Implements IUniqueModel.UniqueModelKey
            Get
                Return Key
            End Get
        End Property
    End Class

    ''' <summary>
    ''' NoteView is the view model the register maps Note to. Its constructor passes model, context
    ''' and descriptor straight to the base. _GetConfirmation has an empty body, so it never calls
    ''' the callback.
    ''' </summary>
    Public Class NoteView
        Inherits ViewModelBase(Of Note)
        Public Sub New(model As Note, context As WorkspaceContext, desc As ViewModelDescriptorBase)
            MyBase.New(model, context, desc)
        End Sub
        Public Overrides Sub _GetConfirmation(subject As Object, callback As pelnevio.todoService.Common.IConfirmer.ConfirmationCallback)
        End Sub
    End Class

    ''' <summary>
    ''' Each call builds a fresh register that maps Note to NoteView with purge policy Never and the
    ''' note's Key as the cache key. The locator test hands the function itself to the locator, and
    ''' the cache test calls it directly.
    ''' </summary>
    Private Shared Function NoteRegister() As ViewModelFactory.DefaultViewModelRegister
        Dim register As New ViewModelFactory.DefaultViewModelRegister
        register.Register(Of Note)(GetType(NoteView), FactoryCacheBase.PurgePolicies.Never, Function(n) n.Key)
        Return register
    End Function

    <Fact>
    Public Sub RegisteredTypesAreBuiltWithRegisteredServices()
        ' As 017 registers them: the register by a factory, the view-model factory by its type only.
        Dim context As New WorkspaceContext(False)
        TodoServiceLocator._Register(Of WorkspaceContext)(Function() context)
        TodoServiceLocator._Register(Of ViewModelFactory.DefaultViewModelRegister)(AddressOf NoteRegister)
        TodoServiceLocator._Register(Of ViewModelFactory)()

        Dim factory = TodoServiceLocator.ViewModelFactory
        Assert.NotNull(factory)
        ' The convenience property and GetService must give back the same object, so the factory
        ' is one shared instance and is not rebuilt per request.
        Assert.Same(factory, TodoServiceLocator.GetService(Of ViewModelFactory)())
        ' .Result blocks on the task because this Fact is synchronous.
        Dim view = factory.CreateNewAsync(New Note With {.Key = "n1"}).Result
        ' Assert.IsType checks the concrete type and also returns the value cast to it, so
        ' WorkspaceContext can be read from NoteView.
        Assert.Same(context, Assert.IsType(Of NoteView)(view).WorkspaceContext)
        ' What nobody registered is Nothing, not an error.
        Assert.Null(TodoServiceLocator.GetService(Of LocatorAndFactoryTests)())
    End Sub

    <Fact>
    Public Sub ProgramServicesAreRegistered()
        ' A fresh salt is used each run. The same text with the same salt must hash equal, and
        ' different text with that salt must not.
        Dim salt = Guid.NewGuid()
        Dim hash = TodoServiceLocator.Hasher.GetHash(ToSecure("secret"), salt)
        Assert.Equal(hash, TodoServiceLocator.Hasher.GetHash(ToSecure("secret"), salt))
        Assert.NotEqual(hash, TodoServiceLocator.Hasher.GetHash(ToSecure("other"), salt))
        ' GetFirstNode splits a dotted path at its first dot: "address.city.zip" gives Head
        ' "address" and Tail "city.zip".
        Dim headTail = TodoServiceLocator.PathHelper.GetFirstNode("address.city.zip")
        Assert.Equal("address", headTail.Head)
        Assert.Equal("city.zip", headTail.Tail)
        ' The service model's shared PathHelper must be the very instance the locator hands out,
        ' not an equal copy.
        Assert.Same(TodoServiceLocator.PathHelper, pelnevio.todoService.ServiceModel.ServiceModelBase.PathHelper)
    End Sub

    ''' <summary>
    ''' SecureString has no constructor that takes a String, so the text is appended one character
    ''' at a time. Empty text yields an empty SecureString.
    ''' </summary>
    Private Shared Function ToSecure(text As String) As Security.SecureString
        Dim s As New Security.SecureString
        For Each c In text
            s.AppendChar(c)
        Next
        Return s
    End Function

    <Fact>
    Public Async Function FactoryCachesAViewModelUntilItIsDisposed() As Task
        ' This factory is built directly, outside the locator, with its own context and register,
        ' so its cache is separate from the locator's factory.
        Dim factory As New ViewModelFactory(New WorkspaceContext(False), NoteRegister())
        Dim note As New Note With {.Key = "n2"}

        Dim first = Await factory.CreateNewAsync(note)
        Assert.Same(note, DirectCast(first, NoteView).Target)
        ' Another instance of the same model has the same key: the cached view model comes back.
        Assert.Same(first, Await factory.CreateNewAsync(New Note With {.Key = "n2"}))

        ' Disposing the cached view model must remove it from the cache, so the next request for
        ' key "n2" yields a new instance.
        first.Dispose()
        Dim second = Await factory.CreateNewAsync(note)
        Assert.NotSame(first, second)
    End Function

End Class
