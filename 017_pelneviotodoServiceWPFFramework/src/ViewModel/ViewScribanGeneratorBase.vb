' Base view model that renders text from a list of scriptable items through Scriban templates. The
' constructor copies the items and puts a user script object under the "_u" key of a shared
' variable dictionary, which GetOptions passes to rendering. The shared Init must finish first for
' that object to be the loaded user rather than an empty ScriptObject. Subclasses supply
' _PrepareTemplate and may override the general and per-item preparation hooks. PrepareItems runs
' those hooks in sequence, and ItemPreloader runs them in the background while reporting progress.
Imports GalaSoft.MvvmLight
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.ViewModel
Imports Scriban
Imports Scriban.Runtime

Namespace ViewModel
Partial Public MustInherit Class ViewScribanGeneratorBase(Of T As {ITextScriptable})
    Inherits ConfirmableViewModelBase

    Private Shared ReadOnly log As LogService = New LogService(NLog.LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Prepends the init script as a Scriban code block so its variables and functions exist before
    ''' the template body runs. For example, InitScript "x = 1" and template "{{x}}" give "{{x =
    ''' 1}}{{x}}". The doubled braces in the interpolated string produce a literal "{{" and "}}". An
    ''' empty init script leaves the template unchanged.
    ''' </summary>
    Protected Function ExtendByScript(templateToRender As String) As String
        If (InitScript <> "")
            Return $"{{{{{InitScript}}}}}{templateToRender}"
        Else
            Return templateToRender
        End If

    End Function

    Private _AdditionalObjects As Dictionary(Of String, Object)
    ''' <summary>
    ''' Created on first read. The same instance is later passed to every ScriptOptions, so entries
    ''' added after construction are still seen by rendering.
    ''' </summary>
    Public ReadOnly Property AdditionalObjects As Dictionary(Of String, Object)
        Get
            If _AdditionalObjects Is Nothing Then
                _AdditionalObjects = New Dictionary(Of String, Object)
            End If
            Return _AdditionalObjects
        End Get
    End Property

    ''' <summary>
    ''' The default hooks report success without doing any work; an override returns False to signal
    ''' that an item was not prepared.
    ''' </summary>
    Protected Overridable Function _PrepareGeneral() As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function

    Protected Overridable Function _PrepareItem(item As T) As Task(Of Boolean)
        Return Task.FromResult(True)
    End Function

    Public Sub New(sourceItems As IEnumerable(Of T))
        MyBase.New(Nothing)
        _ItemsSource = New ObservableCollectionEx(Of T)(sourceItems)

        ' _UserObject is shared across instances and set by Init. If Init has not completed or
        ' produced no user, "_u" gets an empty ScriptObject, so templates that reference it still
        ' resolve.
        If _UserObject IsNot Nothing Then
            AdditionalObjects("_u") = _UserObject
        Else
            Dim newScrObj As New ScriptObject
            AdditionalObjects("_u") = newScrObj
        End If
    End Sub

    Private _ItemsSource As ObservableCollectionEx(Of T)
    Public ReadOnly Property ItemsSource As ObservableCollectionEx(Of T)
        Get
            Return _ItemsSource
        End Get
    End Property

    Protected Function GetOptions(escape As Boolean) As ScriptOptions
        Return New ScriptOptions With {
                    .EscapeForXML = escape,
                    .AdditionalVariables = AdditionalObjects
               }
    End Function

    ''' <summary>
    ''' These are the items that rendering iterates. Overriding lets a subclass narrow or reorder
    ''' them without touching ItemsSource.
    ''' </summary>
    Protected Overridable Function Subjects() As IEnumerable(Of T)
        Return ItemsSource
    End Function

    Private _InitScript As String = ""
    ''' <summary>
    ''' This is initialization script for this template;
    ''' it can include variables and functions for other scripts
    ''' </summary>
    Public Property InitScript As String
        Get
            Return _InitScript
        End Get
        Set(value As String)
            [Set](Function() InitScript, _InitScript, value)
        End Set
    End Property

    Private _UserCanChooseTemplate As Boolean
    Public Property UserCanChooseTemplate As Boolean
        Get
            Return _UserCanChooseTemplate
        End Get
        Set(value As Boolean)
            [Set](Function() UserCanChooseTemplate, _UserCanChooseTemplate, value)
        End Set
    End Property

    Private _IsAdjustable As Boolean
    Public Property IsAdjustable As Boolean
        Get
            Return _IsAdjustable
        End Get
        Set(value As Boolean)
            [Set](Function() IsAdjustable, _IsAdjustable, value)
        End Set
    End Property

    Protected MustOverride Sub _PrepareTemplate()


    Protected Function TryPrepareTemplate() As Boolean
        ' Only a failed attempt clears TemplateReady here; on success the flag is left for
        ' _PrepareTemplate to set.
        Dim res = BooleanExceptionWrapper.IsSuccess(Of ScribanScriptingException)(AddressOf _PrepareTemplate, "", Nothing)
        If Not res Then
            TemplateReady = False
        End If
        Return res
    End Function

    Private _TemplateReady As Boolean
    Public Property TemplateReady As Boolean
        Get
            Return _TemplateReady
        End Get
        Set(value As Boolean)
            [Set](Function() TemplateReady, _TemplateReady, value)
        End Set
    End Property

    Private _Preloader As ItemPreloader
    Public ReadOnly Property Preloader As ItemPreloader
        Get
            If _Preloader Is Nothing Then
                _Preloader = New ItemPreloader(Me)
            End If
            Return _Preloader
        End Get
    End Property

    Public Class ItemPreloader
        Inherits ObservableObject

        Public Sub New(source As ViewScribanGeneratorBase(Of T))
            _Source = source
        End Sub

        Private _Source As ViewScribanGeneratorBase(Of T)
        Public ReadOnly Property MaxCount As Integer
            Get
                Return _Source.ItemsSource.Count
            End Get
        End Property

        ''' <summary>
        ''' A value of -1 means preloading has not started. The first read of Progress switches it
        ''' to 0 and starts StartPreloading without awaiting it, so binding to Progress is what
        ''' triggers the work.
        ''' </summary>
        Private _Progress As Integer = -1
        Public ReadOnly Property Progress As Integer
            Get
                If _Progress = -1 Then
                    _Progress = 0
                    StartPreloading()
                End If

                Return _Progress
            End Get
        End Property

        Private _Done As Boolean
        Public ReadOnly Property Done As Boolean
            Get
                ' Compares against the live item count. With no items this is False until Progress
                ' is first read, then True. _Done is not consulted.
                Return _Progress = MaxCount
            End Get
        End Property

        ''' <summary>
        ''' Failures in the general or per-item hooks are logged and the loop continues. Progress
        ''' therefore still reaches MaxCount, and Done becomes True even when some items failed.
        ''' </summary>
        Private Async Function StartPreloading() As Task
            Try
                Await _Source._PrepareGeneral()
            Catch ex As Exception
                log.Error(ex, "While preparing the generator", Nothing)
            End Try
            For Each item As T In _Source.ItemsSource
                Try
                    Await _Source._PrepareItem(item)
                Catch ex As Exception
                    log.Error(ex, "While preparing an item", Nothing)
                End Try
                ' Progress goes up by one per item, so three items report 1, 2, 3. Done is
                ' re-raised each time because it depends on Progress.
                If [Set](Function() Progress, _Progress, _Progress + 1) Then
                    RaisePropertyChanged(Function() Done)
                End If
            Next
        End Function

    End Class

    Public Shared Async Function Init() As Task(Of Boolean)
        Try
            ' Any failure, including one in the service lookups, makes Init return False. A
            ' Nothing user still returns True and leaves "_u" as an empty object for later
            ' generators.
            _UserObject = Await TodoServiceLocator.ViewModelFactory.CreateNewAsync(Of ViewServiceObject)(Await WPFServiceLocator.CustomerObjects.GetUser())
            If _UserObject IsNot Nothing Then
                Await _UserObject.PreloadAsync(False)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the preloader, this method lets exceptions from _PrepareItem propagate, which stops
    ''' the loop. The result counts only the items whose hook returned True.
    ''' </summary>
    Public Async Function PrepareItems() As Task(Of Integer)
        Dim counter = 0
        For Each item As T In ItemsSource
            If Await _PrepareItem(item) Then
                counter += 1
            End If
        Next
        Return counter
    End Function

End Class
End Namespace
