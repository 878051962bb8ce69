' Describes how a view model is produced and shown. Template names, width, flags and recycle
' strategy come from XML attributes, and the model is fetched through GetModelAsync. The
' non-generic base wraps a synchronous _GetModel in a completed task. The one-argument class
' records the view model type plus a register item marked DoNotCache. The two-argument class swaps
' in an awaited, typed _GetModelAsync and clears the register item.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.ViewModelDescriptor

Imports System.Threading.Tasks
Imports pelnevio.todoservice.Behaviors
Imports Newtonsoft.Json

Namespace ViewModel

Public MustInherit Class ViewModelDescriptorBase
    Inherits LabeledBehaviorBase


    Public Enum RecycleStrategies
        NeverRecycle
        TryToRecycle
        AlwaysRecycle
    End Enum

    <Xml.Serialization.XmlIgnore>
    Public Property RegisterItem As ViewModelRegisterItem

    Protected Sub New(sourceType As Type)
        _SourceType = sourceType
    End Sub

    <Xml.Serialization.XmlAttribute>
    Public Property Flags As ViewModelDescriptorFlags = ViewModelDescriptorFlags.None
    <Xml.Serialization.XmlAttribute>
    Public Property DesiredWidth As Integer = 600
    Public ReadOnly Property SourceType As Type
        Get
            Return _SourceType
        End Get
    End Property


    <Xml.Serialization.XmlAttribute>
    Public Property Recycle As RecycleStrategies

    Public Overridable Function [GetModelAsync](context As WorkspaceContext) As Task(Of Object)
        Return Task.FromResult(_GetModel(context))
    End Function

    Protected Overridable Function _GetModel(context As WorkspaceContext) As Object
        Return Nothing
    End Function

    Private _SourceType As Type

    <Xml.Serialization.XmlAttribute("CustomTemplate")>
    Public Property CustomTemplateName As String

    <Xml.Serialization.XmlAttribute("ItemTemplate")>
    Public Property ItemTemplateName As String

    <Xml.Serialization.XmlAttribute("GroupTemplate")>
    Public Property GroupTemplateName As String
        Get
            ' VB treats Nothing as equal to an empty string, so both unset and blank names fall
            ' back to the default grouping template.
            If _GroupTemplateName = "" Then Return "_DefaultGroupingTemplate"
            Return _GroupTemplateName
        End Get
        Set(value As String)
            _GroupTemplateName = value
        End Set
    End Property
    Private _GroupTemplateName As String = ""

    <Xml.Serialization.XmlAttribute("EditTemplate")>
    Public Property EditTemplateName As String

    <Xml.Serialization.XmlAttribute("ViewTemplate")>
    Public Property ViewTemplateName As String

    ''' <summary>
    ''' Returns the Path of the attached associated property of type T. It returns an empty string
    ''' when no such property is found or when the lookup throws.
    ''' </summary>
    Public Function GetPropertyPath(Of T As AssociatedPropertyPathBase)() As String
        Try
            Dim ap As T = GetProperty(Of T)()
            If ap Is Nothing Then Return ""
            Return ap.Path
        Catch ex As Exception
            Return ""
        End Try

    End Function

End Class

Public MustInherit Class ViewModelDescriptorBase(Of TViewModel)
    Inherits ViewModelDescriptorBase

    Public Sub New()
        MyBase.New(GetType(TViewModel))
        RegisterItem = New ViewModelRegisterItem With {
            .CacheStratregy = FactoryCacheBase.PurgePolicies.DoNotCache,
            .TargetType = GetType(TViewModel)
        }
    End Sub

End Class

Public MustInherit Class ViewModelDescriptorBase(Of TViewModel, TModel)
    Inherits ViewModelDescriptorBase(Of TViewModel)

    Protected MustOverride Function _GetModelAsync(context As WorkspaceContext) As Task(Of TModel)

    ''' <summary>
    ''' Sealed so that subclasses supply only the typed fetch. The awaited result is boxed to
    ''' Object.
    ''' </summary>
    Public NotOverridable Overrides Async Function [GetModelAsync](context As WorkspaceContext) As Task(Of Object)
        Return Await _GetModelAsync(context)
    End Function

    Public Sub New()
        ' Runs after the base constructor has set RegisterItem, so descriptors with a model type
        ' end up with no register item.
        RegisterItem = Nothing
    End Sub

End Class
End Namespace
