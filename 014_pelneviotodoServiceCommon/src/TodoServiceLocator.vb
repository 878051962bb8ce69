Imports System.Reflection
Imports GalaSoft.MvvmLight.Ioc
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.DBAccess

''' <summary>
''' The program's service locator over MvvmLight's SimpleIoc.Default (so services registered here are
''' the ones every part fetches from SimpleIoc). 017's WPFServiceLocator inherits it and registers the
''' program's services; what the program needs and registers nowhere else gets a default here, which a
''' later registration of the same type replaces.
''' </summary>
Public Class TodoServiceLocator

    Private Shared ReadOnly _SessionContext As New SessionContext
    Private Shared _ApplicationAssembly As Assembly
    Private Shared _SerializationAssemblies As IEnumerable(Of Assembly)

    Protected Shared _Branch As Enumerations.Branches = Enumerations.Branches.Undefined

    Shared Sub New()
        ' XMLHelper must know the serialization assemblies before any type registers with it.
        _SerializationAssemblies = ModelAssemblies(Nothing, Nothing)
        XMLHelper.Init(_SerializationAssemblies)

        ' The program's unhandled-exception service; its IExceptionHandler is the one the program
        ' registers (017 registers the application), looked up when the service is first fetched.
        _Register(Of ErrorHandlingService)(Function() New ErrorHandlingService(GetService(Of ErrorHandlingService.IExceptionHandler)()))
        _Register(Of GalaSoft.MvvmLight.Messaging.IMessenger)(Function() GalaSoft.MvvmLight.Messaging.Messenger.Default)
        _Register(Of IHashService, SpicyHashService)()
        _Register(Of IPasswordChecker, EscalatingPasswordChecker)()
        _Register(Of SyreniaPathService)()
        ' The stores, built from the ServiceDB.Config and CustomerDB.Config the program registers.
        _Register(Of ServiceDB)()
        _Register(Of CustomerDB)()

        ' Service objects, models and definitions find their paths through this helper.
        Dim paths = PathHelper
        Global.pelnevio.Common.Utilities.DataModel.ModelBase.PathHelper = paths
        Global.pelnevio.todoService.ServiceModel.ServiceModelBase.PathHelper = paths
        Definition.DefinitionBase.Init(paths)
    End Sub

#Region "Registration"

    ''' <summary>
    ''' Nothing when no service of this type is registered.
    ''' </summary>
    Public Shared Function GetService(Of T)() As T
        If SimpleIoc.Default.IsRegistered(Of T)() Then Return SimpleIoc.Default.GetInstance(Of T)()
        Return Nothing
    End Function

    Private Shared Function GetService(serviceType As Type) As Object
        If IsRegistered(serviceType) Then Return SimpleIoc.Default.GetService(serviceType)
        Return Nothing
    End Function

    Private Shared Function IsRegistered(serviceType As Type) As Boolean
        Return CBool(GetType(SimpleIoc).GetMethod("IsRegistered", Type.EmptyTypes).MakeGenericMethod(serviceType).Invoke(SimpleIoc.Default, Nothing))
    End Function

    ''' <summary>
    ''' Registers T, built on first use by its constructor with the registered services as arguments.
    ''' </summary>
    Public Shared Sub _Register(Of T As Class)()
        _Register(Of T)(Function() Construct(Of T)(GetType(T)))
    End Sub

    ''' <summary>
    ''' Registers TClass as the service for TInterface, built on first use like _Register(Of T)().
    ''' </summary>
    Public Shared Sub _Register(Of TInterface As Class, TClass As {Class, TInterface})()
        _Register(Of TInterface)(Function() Construct(Of TInterface)(GetType(TClass)))
    End Sub

    ''' <summary>
    ''' Registers a factory for T; it runs once, on first use. A type registered before is replaced.
    ''' </summary>
    Public Shared Sub _Register(Of T As Class)(factory As Func(Of T))
        If SimpleIoc.Default.IsRegistered(Of T)() Then SimpleIoc.Default.Unregister(Of T)()
        SimpleIoc.Default.Register(Of T)(factory)
    End Sub

    ''' <summary>
    ''' Takes the constructor marked PreferredConstructor, else the one with most parameters that
    ''' the registered services can all fill; optional parameters left open get their defaults.
    ''' </summary>
    Private Shared Function Construct(Of T)(classType As Type) As T
        Dim ctors = classType.GetConstructors()
        Dim preferred = ctors.Where(Function(c) c.GetCustomAttributes(GetType(PreferredConstructorAttribute), False).Any).ToArray
        If preferred.Any Then ctors = preferred
        For Each ctor In ctors.OrderByDescending(Function(c) c.GetParameters.Length)
            Dim ps = ctor.GetParameters()
            Dim args(ps.Length - 1) As Object
            Dim complete = True
            For i = 0 To ps.Length - 1
                If IsRegistered(ps(i).ParameterType) Then
                    args(i) = GetService(ps(i).ParameterType)
                ElseIf ps(i).IsOptional Then
                    args(i) = ps(i).DefaultValue
                Else
                    complete = False
                    Exit For
                End If
            Next
            If complete Then Return CType(ctor.Invoke(args), T)
        Next
        Throw New InvalidOperationException($"No constructor of {classType.FullName} can be served by the registered services")
    End Function

    ''' <summary>
    ''' entry is the program (its dictionaries are found relative to it), framework the WPF framework.
    ''' Both and the model assemblies serialize definitions and settings.
    ''' </summary>
    Public Shared Sub SetAssemblies(entry As Assembly, framework As Assembly)
        _ApplicationAssembly = If(entry, framework)
        _SerializationAssemblies = ModelAssemblies(entry, framework)
        XMLHelper.Init(_SerializationAssemblies)
    End Sub

    Private Shared Function ModelAssemblies(entry As Assembly, framework As Assembly) As Assembly()
        Return {entry, framework, GetType(TodoServiceLocator).Assembly, GetType(Definition.DefinitionBase).Assembly, GetType(XMLHelper).Assembly}.
            Where(Function(a) a IsNot Nothing).Distinct.ToArray
    End Function

    Public Shared ReadOnly Property ApplicationAssembly As Assembly
        Get
            Return _ApplicationAssembly
        End Get
    End Property

    Public Shared ReadOnly Property SerializationAssemblies As IEnumerable(Of Assembly)
        Get
            Return _SerializationAssemblies
        End Get
    End Property

#End Region

#Region "Data"

    Public Shared ReadOnly Property CustomerDB As CustomerDB
        Get
            Return GetService(Of CustomerDB)()
        End Get
    End Property

    Public Shared ReadOnly Property ServiceDB As ServiceDB
        Get
            Return GetService(Of ServiceDB)()
        End Get
    End Property

    Public Shared ReadOnly Property CustomerObjects As ServiceObjectCache
        Get
            Return GetService(Of ServiceObjectCache)()
        End Get
    End Property

    Public Shared ReadOnly Property ModelProvider As DataModelProvider
        Get
            Return GetService(Of DataModelProvider)()
        End Get
    End Property

    Public Shared ReadOnly Property ViewModelFactory As ViewModelFactory
        Get
            Return GetService(Of ViewModelFactory)()
        End Get
    End Property

    Public Shared ReadOnly Property ResourceProvider As IResourceProvider
        Get
            Return GetService(Of IResourceProvider)()
        End Get
    End Property

    Public Shared Property LoadedResourcePackage As ProjectResources

    ''' <summary>
    ''' Definitions whose objects the customer object cache preloads.
    ''' </summary>
    Public Shared Property PreloadDefinitions As String = ""

    ''' <summary>
    ''' When set, every collection the item caches hand out is built anew.
    ''' </summary>
    Public Shared NoCollectionCaching As Boolean = False

#End Region

#Region "Session"

    Public Shared ReadOnly Property SessionContext As SessionContext
        Get
            Return _SessionContext
        End Get
    End Property

    Public Shared Sub SetCurrentUser(user As FrameworkUser)
        SessionContext.User = user
    End Sub

    Public Shared ReadOnly Property Branch As Enumerations.Branches
        Get
            Return _Branch
        End Get
    End Property

#End Region

#Region "Security"

    ''' <summary>
    ''' An object that names access rights or roles is accessible only to a signed-in user holding
    ''' one of those roles (with some access); anything else is accessible.
    ''' </summary>
    Public Shared Function Accessible(obj As Object) As Boolean
        Dim roles As IEnumerable(Of String)
        Dim rights = TryCast(obj, IRightsProvider)
        If rights IsNot Nothing AndAlso rights.Rights IsNot Nothing AndAlso rights.Rights.Any Then
            roles = rights.Rights.Where(Function(r) r.Access <> AccessRight.AccessTypes.None).SelectMany(Function(r) SplitRoles(r.Roles)).ToArray
        ElseIf TypeOf obj Is IRoleProvider AndAlso SplitRoles(CType(obj, IRoleProvider).Roles).Any Then
            roles = SplitRoles(CType(obj, IRoleProvider).Roles)
        Else
            Return True
        End If
        Dim user = SessionContext.User
        If user Is Nothing OrElse user.Roles Is Nothing Then Return False
        Return roles.Any(Function(r) user.CheckRole(r))
    End Function

    Private Shared Function SplitRoles(roles As String) As IEnumerable(Of String)
        If roles Is Nothing Then Return Enumerable.Empty(Of String)
        Return roles.Split(","c).Select(Function(r) r.Trim).Where(Function(r) r <> "")
    End Function

    Public Shared ReadOnly Property PasswordMatcher As IPasswordChecker
        Get
            Return GetService(Of IPasswordChecker)()
        End Get
    End Property

    Public Shared ReadOnly Property Hasher As IHashService
        Get
            Return GetService(Of IHashService)()
        End Get
    End Property

#End Region

#Region "Helpers"

    Public Shared ReadOnly Property PathHelper As SyreniaPathService
        Get
            Return GetService(Of SyreniaPathService)()
        End Get
    End Property

    Public Shared ReadOnly Property JsonHelper As JsonHelper
        Get
            Return GetService(Of JsonHelper)()
        End Get
    End Property

#End Region

End Class
