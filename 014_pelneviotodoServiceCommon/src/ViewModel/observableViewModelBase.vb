' Base for view models that wrap a model raising PropertyChanged. A subclass calls Observe from
' its setup; the first call subscribes to the current Target, and from then on every model
' property change reaches _OnPropertyChanged. It also answers model-type searches for the subtree
' by overriding the base hook.
Imports pelnevio.Common.Utilities
Imports System.Runtime.Remoting.Messaging
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.DefinitionBase
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel

Namespace ViewModel
Public MustInherit Class ObservableViewModelBase(Of TModel As {Interfaces.IUniqueModel, ComponentModel.INotifyPropertyChanged})
    Inherits ViewModelBase
    Implements IModelWrapper
    Implements IViewModel(Of TModel)

    Private _Target As TModel

    Public Sub New(modelObject As TModel, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
        MyBase.New(desc)
        Me.WorkspaceContext = displayContext
        _Target = modelObject
    End Sub

    Public Property Target As TModel
        Get
            Return _Target
        End Get
        Set(value As TModel)
            _Target = value
        End Set
    End Property

    Public ReadOnly Property Model As Object Implements IModelWrapper.Model
        Get
            Return Target
        End Get
    End Property

    Private _WatchedProperties As List(Of String)
    ''' <summary>
    ''' The handler is attached on the first access only. If Observe is never called, model changes
    ''' are not forwarded at all.
    ''' </summary>
    Private ReadOnly Property WatchedProperties As List(Of String)
        Get
            If _WatchedProperties Is Nothing Then
                _WatchedProperties = New List(Of String)
                AddHandler Target.PropertyChanged, AddressOf HandlePropertyChanged
            End If
            Return _WatchedProperties
        End Get
    End Property

    Private ReadOnly Property IViewModel_Model As TModel Implements IViewModel(Of TModel).Model
        Get
            Return Target
        End Get
    End Property

    ''' <summary>
    ''' The handler forwards every property name it receives; the list built by Observe is not
    ''' consulted here.
    ''' </summary>
    Private Sub HandlePropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        _OnPropertyChanged(e.PropertyName)
    End Sub

    Protected Sub Observe(ParamArray propertyNames() As String)
        For Each propertyName In propertyNames
            WatchedProperties.Add(propertyName)
        Next
    End Sub

    Public Overridable Sub _OnPropertyChanged(propertyName As String)
    End Sub

    ''' <summary>
    ''' The match needs exact type equality between TModel and TModelType, so asking for a base type
    ''' or an interface of TModel does not match this node. Children are searched through their
    ''' public method, which throws for any child that keeps the base hook.
    ''' </summary>
    Protected Overrides Function _FindFirstChildByModelPredicate(Of TModelType)(predicate As Func(Of Object, Boolean)) As ViewModelBase
        If GetType(TModel) Is GetType(TModelType) AndAlso predicate(Target) = True Then Return Me
        For Each child In CurrentChildren
            Dim result = child.FindFirstChildByModelPredicate(Of TModelType)(predicate)
            If Not result Is Nothing Then Return result
        Next
        Return Nothing
    End Function

End Class
End Namespace
