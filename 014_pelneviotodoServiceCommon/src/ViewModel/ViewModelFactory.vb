Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.todoService
Imports pelnevio.todoService.ViewModel

Namespace ViewModel

    ''' <summary>
    ''' creates Viewmodels and keeps a cache of all recently created Viewmodels
    ''' </summary>
    Public Class ViewModelFactory

        Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

        Private _Context As WorkspaceContext
        Private _Register As DefaultViewModelRegister

        '---------------------------------------------------
        ' statistics
        Private _Count As Long
        Private _CountCached As Long
        '---------------------------------------------------

        ''' <summary>
        ''' Register for ModelType to find the correct ViewModel to create
        ''' </summary>
        Public Class DefaultViewModelRegister

            ''' <summary>
            ''' Viewmodel to be used when no mapped viewmodel was found for model. You can set this to a Viewmodel that logs the error, notifies the UI, or something else.
            ''' </summary>
            ''' <remarks></remarks>
            Public Property FallbackViewModelType As Type
                Get
                    ' An unset or Nothing fallback resolves to FailsafeViewModelBase, so assigning
                    ' Nothing restores the default.
                    If _FallbackViewModelType Is Nothing Then _FallbackViewModelType = GetType(FailsafeViewModelBase)
                    Return _FallbackViewModelType
                End Get
                Set(ByVal value As Type)
                    _FallbackViewModelType = value
                End Set
            End Property
            Private _FallbackViewModelType As Type

            Public Function CreateNewAsync(factory As ViewModelFactory, model As Object) As Task(Of ViewModelBase)
                ' The descriptor already carries its register item, so the factory does not look
                ' it up a second time.
                Return factory.CreateNewAsync(GetDescriptor(model))
            End Function

            Private Function GetDescriptor(forModel As Object) As DefaultViewModelDescriptor
                Dim VMType = GetViewModelTypeFromModel(forModel)
                Return New DefaultViewModelDescriptor(VMType.TargetType, forModel) With {
                    .RegisterItem = VMType}
            End Function

            Private Class DefaultViewModelDescriptor
                Inherits ViewModelDescriptorBase
                Public Sub New()
                    MyBase.New(GetType(ViewModelBase))
                End Sub
                Public Sub New(sourceType As Type, model As Object)
                    MyBase.New(sourceType)
                    _Model = model
                End Sub

                Private _Model As Object

                Public Overrides Function GetModelAsync(context As WorkspaceContext) As Task(Of Object)
                    Return Task.FromResult(_Model)
                End Function

            End Class

            ''' <summary>
            ''' Maps ModelTypes to Viewmodels
            ''' </summary>
            ''' <typeparam name="ModelType">Type of model</typeparam>
            ''' <param name="targetType">ViewModel that should be created</param>
            ''' <param name="cacheStrategy">Define a strategy to remove items from cache.</param>
            ''' <param name="keyExtractor">Define a cache key for Model to prevent mutliple copies of the same ViewModel in cache. This Key should be unique for each ModelType in workspace, but multiple copies of the same model (different instances) should have the same key.</param>
            Public Sub Register(Of ModelType)(targetType As Type, cacheStrategy As FactoryCacheBase.PurgePolicies, keyExtractor As Func(Of ModelType, String))
                ' A Nothing targetType is silently ignored. Registering the same ModelType again
                ' replaces the earlier entry.
                If GetType(ModelType) IsNot Nothing AndAlso targetType IsNot Nothing Then
                    Dim VMType As New ViewModelRegisterItem() With {
                        .TargetType = targetType,
                        .CacheStratregy = cacheStrategy,
                        .KeyExtractor = New ViewModelRegisterItem.KeyExtractorDelegate(Function(m) keyExtractor(m))}
                    TypeRegister(GetType(ModelType)) = VMType
                End If
            End Sub

            Private ReadOnly Property TypeRegister As Dictionary(Of Type, ViewModelRegisterItem)
                Get
                    If _TypeRegister Is Nothing Then
                        _TypeRegister = New Dictionary(Of Type, ViewModelRegisterItem)
                    End If
                    Return _TypeRegister
                End Get
            End Property
            Private _TypeRegister As Dictionary(Of Type, ViewModelRegisterItem)

            ''' <summary>
            ''' Gets ViewModel Type from given Model type
            ''' </summary>
            ''' <param name="forModel">Type of Model</param>
            Public Function GetViewModelTypeFromModel(forModel As Object) As ViewModelRegisterItem

                ' A Nothing forModel gets the fallback view model with DoNotCache, like unregistered types.
                If forModel Is Nothing Then
                    Return New ViewModelRegisterItem() With {
                        .TargetType = FallbackViewModelType,
                        .CacheStratregy = FactoryCacheBase.PurgePolicies.DoNotCache}
                End If
                Dim ModelType As Type = forModel.GetType

                If ModelType Is Nothing Then Throw New ArgumentException("ModelType is nothing")
                Dim Item As ViewModelRegisterItem = Nothing

                ' An exact type match is used first. Derived types are resolved once and then
                ' stored here as exact matches.
                If TypeRegister.ContainsKey(ModelType) Then
                    Item = TypeRegister(ModelType)
                Else

                    ' The keys are copied to an array because the loop writes to the dictionary.
                    ' Changing a Dictionary while enumerating its Keys throws
                    ' InvalidOperationException.
                    Dim KnownTypes = TypeRegister.Keys.ToArray

                    ' The first assignable type in dictionary order wins, which is not necessarily
                    ' the closest base type. If both a base class and an interface are registered,
                    ' the order in which they were added decides.
                    For Each KnownType In KnownTypes
                        If KnownType.IsAssignableFrom(ModelType) Then
                            'cache the match for better performance
                            Item = TypeRegister(KnownType)
                            ' A copy is stored under the derived type so that the next lookup for
                            ' it takes the exact-match path.
                            TypeRegister(ModelType) = New ViewModelRegisterItem() With {
                                .TargetType = Item.TargetType,
                                .CacheStratregy = Item.CacheStratregy,
                                .KeyExtractor = Item.KeyExtractor
                            }
                            Exit For
                        End If
                    Next
                End If

                ' Unregistered types get the fallback view model with DoNotCache, so they are never
                ' cached.
                If Item Is Nothing Then
                    Return New ViewModelRegisterItem() With {
                        .TargetType = FallbackViewModelType,
                        .CacheStratregy = FactoryCacheBase.PurgePolicies.DoNotCache}
                Else
                    Return Item
                End If
            End Function

            ''' <summary>
            ''' The constructors match the two Activator.CreateInstance calls in CreateNewAsync:
            ''' (model, context, descriptor) and (descriptor) alone.
            ''' </summary>
            Public Class FailsafeViewModelBase
                Inherits ViewModelBase(Of IUniqueModel)

                Public Sub New(modelObject As IUniqueModel, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
                    MyBase.New(modelObject, displayContext, desc)
                End Sub
                Public Sub New(desc As ViewModelDescriptorBase)
                    MyBase.New(Nothing, Nothing, desc)
                End Sub
                Public Sub New(modelObject As Object, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
                    MyBase.New(TryCast(modelObject, IUniqueModel), displayContext, desc)
                    If modelObject IsNot Nothing Then OriginalType = modelObject.GetType
                End Sub
                Public Property OriginalType As Type
                Public ReadOnly Property FailedObject As Object
                    Get
                        ' Returns the model when one is present, otherwise OriginalType.
                        If Target IsNot Nothing Then Return Target
                        Return OriginalType
                    End Get
                End Property

                ''' <summary>
                ''' Confirmation requests are ignored and the callback is never invoked.
                ''' </summary>
                Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
                End Sub
            End Class

        End Class

        Sub New(context As WorkspaceContext, register As DefaultViewModelRegister)
            _Context = context
            _Register = register
        End Sub

        ''' <summary>
        ''' One dictionary holds the keys for all model types, so key extractors of different types
        ''' must not produce the same string.
        ''' </summary>
        Private _ViewModelCache As Dictionary(Of String, ViewModelBase) = New Dictionary(Of String, ViewModelBase)

        Public Function CreateNewAsync(model As Object) As Task(Of ViewModelBase)
            Return _Register.CreateNewAsync(Me, model)
        End Function

        ''' <summary>
        ''' Create ViewModel for a given Model and puts in in cache (if desired)
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="model">fully databinded Model object for Viewmodel to assign</param>
        ''' <remarks></remarks>
        Public Async Function CreateNewAsync(Of T As ViewModelBase)(model As Object) As Task(Of T)
            ' The result is converted to T on return. If the register created a view model of
            ' another type, this throws InvalidCastException.
            Return Await _Register.CreateNewAsync(Me, model)
        End Function

        Public Sub RemoveFromCache(key As String)
            ' A missing key is ignored, but the debug message is logged either way.
            If _ViewModelCache.ContainsKey(key) Then
                _ViewModelCache.Remove(key)
            End If
            log.Debug($"ViewModel with key {key} was removed from Cache")
        End Sub

        ''' <summary>
        ''' Create ViewModel for a given Model and puts in in cache (if desired)
        ''' </summary>
        Public Async Function CreateNewAsync(descriptor As ViewModelDescriptorBase) As Task(Of ViewModelBase)

            ' The model is resolved first because both the register lookup and the cache key
            ' depend on it.
            Dim T = Await descriptor.GetModelAsync(_Context)
            If descriptor.RegisterItem Is Nothing Then
                ' This lookup only runs for descriptors that carry no register item. Those built
                ' by the register already have one.
                descriptor.RegisterItem = _Register.GetViewModelTypeFromModel(T)
            End If
            Dim Key As String = descriptor.RegisterItem.GetKey(T)
            ' DoNotCache always builds a new instance, even when the key is cached, and leaves the
            ' cached entry untouched.
            If Not (_ViewModelCache.ContainsKey(Key)) OrElse descriptor.RegisterItem.CacheStratregy = FactoryCacheBase.PurgePolicies.DoNotCache Then

                'ViewModel not found, create new viewmodel
                Dim R As ViewModelBase
                If T IsNot Nothing Then
                    ' The target type needs a constructor taking (model, context, descriptor),
                    ' otherwise CreateInstance throws MissingMethodException.
                    R = CType(Activator.CreateInstance(descriptor.SourceType, T, _Context, descriptor), ViewModelBase)
                Else
                    'Try create ViewModel without Model
                    R = CType(Activator.CreateInstance(descriptor.SourceType, descriptor), ViewModelBase)
                    'set context later
                    R.WorkspaceContext = _Context
                End If
                R.DesiredWidth = descriptor.DesiredWidth

                ' A DoNotCache instance is returned without a cache entry and without a dispose
                ' hook.
                If descriptor.RegisterItem.CacheStratregy = FactoryCacheBase.PurgePolicies.DoNotCache Then
                    Return R
                Else
                    ' Disposing the view model removes its key, so a later request for the same
                    ' model builds a fresh instance.
                    _ViewModelCache(Key) = R
                    R.DisposeActions.Add(Sub() RemoveFromCache(Key))
                End If

            End If

            'return the cached ViewModel
            Return _ViewModelCache(Key)
        End Function

    End Class

End Namespace
