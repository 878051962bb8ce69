Imports pelnevio.Common.DBAccess
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Interfaces
Imports pelnevio.todoService.ViewModel
Imports System.ComponentModel
Imports System.Dynamic
Imports System.Globalization
Imports Newtonsoft.Json
Imports System.Xml.Serialization
Imports pelnevio.Common.Utilities.Interfaces
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common.ModelFactory

Namespace ViewModel

''' <summary>
''' View model whose display name and pane template come from its Descriptor; the template is looked
''' up by name among the client environment's template resources.
''' </summary>
Public Class ViewCustom
    Inherits ConfirmableViewModelBase(Of IUniqueModel)

    Private _PaneTemplate As CustomTemplate

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' Uses the descriptor's label; if reading it throws, the exception is swallowed and the base
    ''' class's display name is returned instead.
    ''' </summary>
    Protected Overrides Function _GetDisplayName() As Task(Of String)
        Try
            Return Task.FromResult(MyDescriptor.Label)
        Catch ex As Exception
        End Try
        Return MyBase._GetDisplayName()
    End Function

    Protected Overrides Function _GetDisplayIcon() As String
        Return "calendar-text"
    End Function

    Public Sub New(modelObject As Object, displayContext As WorkspaceContext, desc As pelnevio.todoService.ViewModel.ViewModelDescriptorBase)
        MyBase.New(modelObject, displayContext, desc)
    End Sub

    ''' <summary>
    ''' Typed access to the descriptor this view model was built from, used for its label and
    ''' template name.
    ''' </summary>
    Private ReadOnly Property MyDescriptor As Descriptor
        Get
            Return FromDescriptor
        End Get
    End Property

    ''' <summary>
    ''' Resolved once and cached; a lookup that throws is logged as a warning with the template name
    ''' and replaced by an empty CustomTemplate, so the view still gets a template object.
    ''' </summary>
    Public ReadOnly Property Template As CustomTemplate
        Get
            If _PaneTemplate Is Nothing Then
                Try
                    _PaneTemplate = WPFServiceLocator.ClientEnvironment.Templates.Resource.GetResource(Of CustomTemplate)(MyDescriptor.Template)
                Catch ex As Exception
                    log.Warn(ex, "Error searching for UserTemplate:{0}", Function() New Object() {MyDescriptor.Template})
                    _PaneTemplate = New CustomTemplate
                End Try
            End If

            Return _PaneTemplate
        End Get
    End Property


    ''' <summary>
    ''' Descriptor serialized as XML element "Custom"; it names the template and carries JSON data,
    ''' the script generator names and watcher behaviors for a ViewCustom.
    ''' </summary>
    <XmlType("Custom")>
    Public Class Descriptor
        Inherits ViewModelDescriptorBase(Of ViewCustom)
        Implements ICustomTemplate


        ''' <summary>
        ''' Optional object passed to the model factory in place of the descriptor itself; see
        ''' GetInjectedObject.
        ''' </summary>
        Private _InjectedHostObject As Object = Nothing

        Public Sub New()
        End Sub

        Public Sub New(injected As Object)
            _InjectedHostObject = injected
        End Sub

        <XmlAttribute>
        Public Property Template As String

        <XmlElement("Data")>
        Public Property JsonData As String

        <XmlAttribute("Script")>
        Public Property DataContextGenerator As String Implements ICustomTemplate.DataContextGenerator

        <XmlAttribute("AsyncGenerator")>
        Public Property AsyncGenerator As String Implements ICustomTemplate.AsyncGenerator

        Public Property ScriptViewModel As String Implements ICustomTemplate.ScriptViewModel

        ''' <summary>
        ''' Model creation is handed to the service locator together with this descriptor and the
        ''' object returned by GetInjectedObject.
        ''' </summary>
        Public Overrides Function GetModelAsync(context As WorkspaceContext) As Task(Of Object)
            Return WPFServiceLocator.GetModelFromCustomTemplate(Me, GetInjectedObject())
        End Function


        ''' <summary>
        ''' Falls back to the descriptor itself when no host object was injected, so the factory
        ''' always receives a non-null object.
        ''' </summary>
        Private Function GetInjectedObject() As Object
            If _InjectedHostObject Is Nothing Then Return Me
            Return _InjectedHostObject
        End Function

        ''' <summary>
        ''' Only Watcher elements are deserialized into this list, and both the Watcher and Library
        ''' lookups search it by key.
        ''' </summary>
        <XmlElement("Watcher", GetType(Watcher))>
        Public Property Behaviors As List(Of BehaviorBase)

        Default Public ReadOnly Property Watcher(key As String) As Watcher
            Get
                Return GetBehavior(Of Watcher)(key)
            End Get
        End Property

        Public ReadOnly Property Library(key As String) As ViewSubObjectLibrary.Descriptor
            Get
                Return GetBehavior(Of ViewSubObjectLibrary.Descriptor)(key)
            End Get
        End Property


        ''' <summary>
        ''' Takes the first behavior whose Key equals key and resolves it to T; any exception, such
        ''' as a missing key or a Nothing list, is logged as a warning and Nothing is returned
        ''' instead of an exception.
        ''' </summary>
        Private Function GetBehavior(Of T As BehaviorBase)(key As String) As T
            Try
                Return Behaviors.First(Function(x) x.Key = key).Resolve(Of T)
            Catch ex As Exception
                log.Warn(ex, $"Could not Find or Resolve Behavior {key} ", Nothing)
                Return Nothing
            End Try
        End Function

    End Class
End Class

End Namespace
