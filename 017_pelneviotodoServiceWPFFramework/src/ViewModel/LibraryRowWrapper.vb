' Wraps one library row (a view service object, sometimes paired with a sub object) so that the
' WPF list, timeline and scripting layers can read and write its values. Most members delegate to
' the source object held by PropertyBagWrapperBase. The host library's descriptor supplies the
' property paths for timeline dates, durations and function fields. Context commands are built
' lazily from the behavior resources and keyed by object definition ID; both command caches are
' cleared when a client update message arrives. Equality and hashing combine the source and sub
' object, and a small aggregator at the end sums integer values.
Imports pelnevio.Annotations
Imports pelnevio.Common.Scripting
Imports pelnevio.Common.Utilities
Imports pelnevio.Contracts
Imports pelnevio.Services.Environment.Systems
Imports pelnevio.todoService.Behaviors
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.ViewModelDescriptor
Imports pelnevio.todoService.WPFFramework.Scripting
Imports JSUserEngine.Scripting
Imports NLog
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlTypes
Imports System.Dynamic
Imports Akavache
Imports pelnevio.Common.Logging

Namespace ViewModel
Public Class LibraryRowWrapper
    Inherits PropertyBagWrapperBase
    Implements IEquatable(Of LibraryRowWrapper), IValueSetter, ITimelineItem, IModelWrapper, IDefinitionProvider, IViewModel(Of ServiceModel.ServiceObject)

    ''' <summary>
    ''' The row's model is its record's service object.
    ''' </summary>
    Private ReadOnly Property IViewModel_Model As ServiceModel.ServiceObject Implements IViewModel(Of ServiceModel.ServiceObject).Model
        Get
            ' Exposes the service object behind the view object, not the view object that Model
            ' returns.
            Return SourceViewObject.Target
        End Get
    End Property

    ''' <summary>
    ''' Shared by all rows, so command and field failures from every row go to the same class
    ''' logger.
    ''' </summary>
    Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())

    ''' <summary>
    ''' Row built from a whole view object; the read-only flag and host library are kept for later
    ''' descriptor lookups.
    ''' </summary>
    Public Sub New(sourceViewObject As ViewServiceObject, [readOnly] As Boolean, library As ViewModelBase)
        MyBase.New(sourceViewObject)
        _IsReadOnly = [readOnly]
        _HostLibrary = library
    End Sub

    ''' <summary>
    ''' Row built from a sub object, with the same flag and library handling as the other
    ''' constructor.
    ''' </summary>
    Public Sub New(sourceSubObject As ViewServiceSubObject, [readOnly] As Boolean, library As ViewModelBase)
        MyBase.New(sourceSubObject)
        _IsReadOnly = [readOnly]
        _HostLibrary = library
    End Sub

    ''' <summary>
    ''' The lambda reads SourceViewObject.ID when it is evaluated, not when the row is constructed.
    ''' </summary>
    Private _AsyncObjectID As ObservableValueLambda(Of String) = New ObservableValueLambda(Of String)(Function() SourceViewObject.ID)


    Public ReadOnly Property AsyncObjectID As ObservableValueLambda(Of String)
        Get
            Return _AsyncObjectID
        End Get
    End Property


    ''' <summary>
    ''' Its FromDescriptor gives BeginDate and EndDate their property paths, so timeline members
    ''' need a library set.
    ''' </summary>
    Private _HostLibrary As ViewModelBase

    Public ReadOnly Property Library As ViewModelBase
        Get
            Return _HostLibrary
        End Get
    End Property


    Private Property _ContextCommandRegister As Dictionary(Of String, List(Of CommandCollection))

    Private ReadOnly Property ContextCommandRegister As Dictionary(Of String, List(Of CommandCollection))
        Get
            'register self as command change receiver
            WPFServiceLocator.Messenger.Register(Of ClientUpdateMessage)(Me, AddressOf ResetCommands, False)

            ' The map from definition ID to command collections is built once and then reused
            ' until ResetCommands clears it. A collection listed for several definitions is added
            ' under each of those IDs.
            If _ContextCommandRegister Is Nothing Then
                _ContextCommandRegister = New Dictionary(Of String, List(Of CommandCollection))()
                For Each collection As CommandCollection In WPFServiceLocator.ClientEnvironment.Behavior.Resource.Items.Where(Function(I) TypeOf I Is CommandCollection)
                    For Each objectDefinition In collection.AssociatedObjectDefinitions
                        If Not _ContextCommandRegister.ContainsKey(objectDefinition) Then
                            _ContextCommandRegister(objectDefinition) = New List(Of CommandCollection)
                        End If
                        _ContextCommandRegister(objectDefinition).Add(collection)
                    Next
                Next
            End If
            Return _ContextCommandRegister
        End Get
    End Property

    Private Sub ResetCommands(obj As ClientUpdateMessage)
        ' Clearing both caches makes the next ContextCommands read rebuild the register and the
        ' command list from the current behavior resources.
        _ContextCommandRegister = Nothing
        _ContextCommands = Nothing
    End Sub


    Private _ContextCommands As ObservableCollection(Of WPFCustomCommandBase)

    Public ReadOnly Property ContextCommands As ICollection(Of WPFCustomCommandBase)
        Get
            If _ContextCommands Is Nothing Then
                ' The edit command always comes first; it runs the source object's open-and-edit
                ' command with True.
                _ContextCommands = New ObservableCollection(Of WPFCustomCommandBase)(
                    {New WPFInstantCommand("im Bearbeitungsmodus öffnen",
                                           "pencil",
                                           Sub()
                                               SourceViewObject.OpenAndEditCommand.Execute(True)
                                           End Sub)})

                Try
                    If ContextCommandRegister.ContainsKey(SourceViewObject.Definition.ID) Then
                        For Each collection As CommandCollection In ContextCommandRegister(SourceViewObject.Definition.ID)
                            For Each item As CommandDescriptionBase In collection.Items
                                If TodoServiceLocator.Accessible(item) Then
                                    _ContextCommands.Add(New WPFScriptCommand(Me, item))
                                End If
                            Next
                        Next
                    End If
                Catch ex As Exception
                    ' A failure is logged, and the list keeps the edit command plus any script
                    ' commands added before the exception.
                    log.Error(ex, "Collection ContextCommands")
                End Try
            End If
            Return _ContextCommands
        End Get
    End Property

    Protected Overrides Function Match(pattern As SearchPattern) As Double
        ' A sub object hit with a score above zero counts as a full match (1); otherwise the
        ' source object's own score is used.
        If SubObject IsNot Nothing AndAlso SubObject.Matches(pattern) > 0 Then Return 1
        If SourceViewObject IsNot Nothing Then
            Return SourceViewObject.Matches(pattern)
        Else
            Return 0
        End If
    End Function

    Protected Overrides Function _GetDisplayName() As Task(Of String)
        ' Waits for the display name's async value and converts the result to a string.
        Return SourceViewObject.DisplayName.GetValueAsync().ContinueWith(Function(t) CStr(t.Result))
    End Function

    Public ReadOnly Property Definition As DefinitionBase Implements IDefinitionProvider.Definition
        Get
            Return SourceViewObject.Definition
        End Get
    End Property

    Public ReadOnly Property Model As Object Implements IModelWrapper.Model
        Get
            Return SourceViewObject
        End Get
    End Property

    Public Property BeginDate As Date Implements ITimelineItem.BeginDate
        Get
            ' An empty path means the descriptor has no TimelineLow property. In that case, and
            ' when the stored value is Nothing, the getter returns the default Date.
            Dim path As String = _HostLibrary.FromDescriptor.GetPropertyPath(Of TimelineLow)()
            If path = "" Then Return Nothing
            Dim result = GetValue(path).Value
            If result Is Nothing Then Return Nothing
            Return CDate(result)
        End Get
        Set(value As Date)
            Dim path As String = _HostLibrary.FromDescriptor.GetPropertyPath(Of TimelineLow)()
            ' With no mapped path the assignment is silently ignored.
            If path = "" Then Exit Property
            GetValue(path).Value = value
        End Set
    End Property

    Public Property EndDate As Date Implements ITimelineItem.EndDate
        Get
            Dim path As String = _HostLibrary.FromDescriptor.GetPropertyPath(Of TimelineHigh)()
            ' When no TimelineHigh path exists, the end is derived from the Duration descriptor.
            ' The duration is read from its path, and if it is missing or zero the descriptor's
            ' DefaultValue is used. The unit then picks the Add method. For example, a 10:00 begin
            ' with a 0 stored value, DefaultValue 30 and Unit Minutes gives 10:30.
            If path = "" Then
                Dim durationInfo As Duration = _HostLibrary.FromDescriptor.GetProperty(Of Duration)()
                If durationInfo Is Nothing Then Return Nothing
                Dim durationpath As String = durationInfo.Path
                Dim durationTick As Double = 0
                If durationpath <> "" Then
                    Dim result = GetValue(durationpath).Value
                    If result IsNot Nothing Then durationTick = CDbl(result)
                End If
                If durationTick = 0 Then durationTick = durationInfo.DefaultValue
                Select Case durationInfo.Unit
                    Case ViewModelDescriptor.Duration.Units.Seconds
                        Return BeginDate.AddSeconds(durationTick)
                    Case ViewModelDescriptor.Duration.Units.Minutes
                        Return BeginDate.AddMinutes(durationTick)
                    Case ViewModelDescriptor.Duration.Units.Hours
                        Return BeginDate.AddHours(durationTick)
                    Case Else
                        ' Any unit other than seconds, minutes or hours yields the default Date.
                        Return Nothing
                End Select
            End If
            Dim result1 = GetValue(path).Value
            If result1 Is Nothing Then Return Nothing
            Return CDate(result1)
        End Get
        Set(value As Date)
            Dim path As String = _HostLibrary.FromDescriptor.GetPropertyPath(Of TimelineHigh)()
            If path = "" Then Exit Property
            GetValue(path).Value = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' With a sub object the text is "sourceID - subID"; otherwise it is the source ID alone.
        If SubObject Is Nothing Then Return SourceViewObject.ID
        Return $"{SourceViewObject.ID} - {SubObject.ID}"
    End Function

    Public Function SetValue(path As String, value As Object) As String Implements IValueSetter.SetValue
        ' The path's field type decides whether the sub object or the source object receives the
        ' value. The method returns the ID of the object written, or an empty string when the type
        ' is neither.
        Dim info = PathInfo.GetPathInfo(path)
        Select Case info.FieldType
            Case PathInfo.FieldTypes.[Sub]
                SubObject.PropertyValue(info.Path).Value = value
                Return SubObject.ID
            Case PathInfo.FieldTypes.Source
                SourceViewObject.PropertyValue(info.Path).Value = value
                Return SourceViewObject.ID
            Case Else
                info = Nothing
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Rows are equal when their source objects are equal and either both lack a sub object or
    ''' their sub objects are equal.
    ''' </summary>
    Public Overloads Function Equals2(other As LibraryRowWrapper) As Boolean
        If other Is Nothing Then Return False
        If Not SourceViewObject.Equals(other.SourceViewObject) Then Return False
        If SubObject Is Nothing Then Return other.SubObject Is Nothing
        Return other.SubObject IsNot Nothing AndAlso SubObject.Equals(other.SubObject)
    End Function

    Private Overloads Function Equals(other As LibraryRowWrapper) As Boolean Implements IEquatable(Of LibraryRowWrapper).Equals
        Return Equals2(other)
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Kept consistent with Equals2: rows without a sub object hash like their source, and
        ' paired rows XOR both hashes.
        If SubObject Is Nothing Then
            Return SourceViewObject.GetHashCode()
        Else
            Return SubObject.GetHashCode() Xor SourceViewObject.GetHashCode()
        End If
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Try
            ' TryCast yields Nothing for non-row arguments, so Equals2 returns False for them.
            Return Equals2(TryCast(obj, LibraryRowWrapper))
        Catch ex As Exception
            Return False
        End Try
    End Function

    Protected Overrides Function ScriptFunctionFactory(script As String, source As PropertyBagWrapperBase) As AsyncScriptResult(Of PropertyBagWrapperBase)
        ' Scripts always run against this row through a ViewServiceObjectScript, whatever source
        ' is passed in.
        Return New ViewServiceObjectScript(script, Me)
    End Function

    Public Overrides Function MatchID(id As Object) As Boolean
        If id Is Nothing Then Return False
        ' Only a DatabaseObjectIdentity whose DocumentID equals the source ID matches; every other
        ' id type returns False.
        Dim dbid = TryCast(id, DatabaseObjectIdentity)
        Return dbid IsNot Nothing AndAlso dbid.DocumentID = SourceViewObject.ID
    End Function


    Private _DynamicData As DynamicPassthrough

    Public Sub SetDynamic(o As System.Dynamic.DynamicObject)
        _DynamicData = New DynamicPassthrough(o)
        ' Raising the change lets bindings to DynamicData pick up the new wrapper.
        RaisePropertyChanged(Function() DynamicData)
    End Sub

    Public ReadOnly Property DynamicData As DynamicPassthrough
        Get
            Return _DynamicData
        End Get
    End Property

    Protected Overrides Function _GetFieldValue(path As String) As ObservableValueBase
        Try
            ' Assumes the host library is a ViewSubObjectLibrary whose descriptor implements
            ' ILibraryDescriptor. First throws when no field has this ID; that exception is logged
            ' below.
            Dim f As FieldDescriptionBase = DirectCast(DirectCast(Library, ViewSubObjectLibrary).FromDescriptor, ILibraryDescriptor).Fields.Fields.First(Function(p) p.FieldID = path)
            If TypeOf f Is FunctionFieldDescription Then
                Return EvaluateFunction(DirectCast(f, FunctionFieldDescription))
            End If
        Catch ex As Exception
            log.Error(ex, $"Getting Dynamic Field Value {path}")
        End Try
        ' Non-function fields and failed lookups both end here with the null static value.
        Return StaticValue.Null
    End Function

    Protected Overrides Function _UndoChanges() As Boolean
        Return SourceViewObject.UndoChanges()
    End Function

    Protected Overrides Function _PreloadAsync() As Task(Of Integer)
        Return SourceViewObject.PreloadAsync(False)
    End Function


End Class
''' <summary>
''' Aggregates row values as integers, starting from 0.
''' </summary>
Public Class SumSubPropertyRowConverter
    Inherits LibraryAggregatorBase(Of Integer)

    Public Sub New()
        MyBase.New(0)
    End Sub

    Protected Overrides Function AggregateValues(items As List(Of Integer)) As Integer
        ' An empty list sums to 0.
        Return items.Sum()
    End Function
End Class

End Namespace
