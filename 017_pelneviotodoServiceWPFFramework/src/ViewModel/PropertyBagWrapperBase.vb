' A view-model base that wraps a ViewServiceObject, optionally narrowed to one of its sub-objects,
' and turns path strings into observable values for bindings, filters, SQL scalars and scripts.
' GetValue(PathInfo) is the central dispatcher: it routes script functions, root properties,
' sub-object properties, back-reference queries and user-property fields to their sources, and V,
' Value, ValueOf and the expression provider GetValue all funnel through it. Function fields are
' evaluated per language by EvaluateFunction. SQL scalar values, their cloned watcher expressions
' and script function wrappers are cached per instance, so repeated lookups return the same
' observable object. SourceViewObject must be set before most members are used, and SubObject must
' be set before sub-object paths are used.
Imports pelnevio.Common
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.WPFControls
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.ViewModel
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel


    Partial Public MustInherit Class PropertyBagWrapperBase
        Inherits ConfirmableViewModelBase
        Implements JSUserEngine.Scripting.UserEngine.IEngineProvider
        Implements Syrenia.Expressions.IBoolMatchable
        Implements pelnevio.Common.Utilities.IValueGetter
        Implements Syrenia.Expressions.IValueProvider


        ''' <summary>
        ''' The engine is read from the service locator's client environment on every access rather
        ''' than held by this instance.
        ''' </summary>
        Public ReadOnly Property Engine As JSUserEngine.Scripting.UserEngine Implements JSUserEngine.Scripting.UserEngine.IEngineProvider.Engine
            Get
                Return WPFServiceLocator.ClientEnvironment.Script.Resource.Engine
            End Get

        End Property

#Region "Fields"
        Private _SourceViewObject As ViewServiceObject
        ''' <summary>
        ''' Created lazily in Func and keyed by function name, so each function gets one script
        ''' result wrapper per view model.
        ''' </summary>
        Private _FunctionWrappers As Dictionary(Of String, JSUserEngine.Scripting.AsyncScriptResult(Of PropertyBagWrapperBase))
        Private _SubObject As ViewServiceSubObject
        ''' <summary>
        ''' Per-field clones of each field's watcher expression, keyed by FieldID, each bound to
        ''' this instance as its value provider.
        ''' </summary>
        Private _ScalarExpressions As New Dictionary(Of String, Syrenia.Expressions.RootExpression)
        ''' <summary>
        ''' SQL scalar observables keyed by FieldID, so each field's query object is built only once
        ''' per wrapper.
        ''' </summary>
        Private _ScalarValues As New Dictionary(Of String, ObservableValueBase)
        Private Shared log As pelnevio.Common.Logging.LogService = New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

#End Region


#Region "Properties"
        Dim _DisplayLabel As ObservableValueBase(Of String)
        ''' <summary>
        ''' The live label is created only once a definition exists and is then cached. Until then a
        ''' new static placeholder is returned on each access and nothing is stored, so the first
        ''' call after a definition appears creates the real label.
        ''' </summary>
        Public ReadOnly Property DisplayLabel As ObservableValueBase(Of String)
            Get
                If _DisplayLabel Is Nothing Then
                    If Me.SourceViewObject IsNot Nothing AndAlso Me.SourceViewObject.Definition IsNot Nothing Then
                        _DisplayLabel = New ObservableValueLambda(Of String)(AddressOf _GetDisplayLabel)
                    Else
                        Return StaticValue.From("Nicht bereit")
                    End If
                End If
                Return _DisplayLabel
            End Get


        End Property
        ''' <summary>
        ''' Joins the root and sub-object labels with a slash. For example, root "Order" and
        ''' sub-object "Item" give "Order/Item"; without a sub-object only "Order" is returned.
        ''' </summary>
        Private Function _GetDisplayLabel() As String


            Dim sRes As String = Me.SourceViewObject.Definition.Label
            If Me.SubObject IsNot Nothing Then
                sRes = sRes & "/" & Me.SubObject.Definition.Label
            End If
            Return sRes

        End Function
        Public Property SourceViewObject As ViewServiceObject
            Get
                Return _SourceViewObject
            End Get
            Set(value As ViewServiceObject)
                _SourceViewObject = value

            End Set
        End Property


        ''' <summary>
        ''' Represents the subobject that is addressed by the instance of the current viewmodel wrapper class.
        ''' </summary>
        Public Property SubObject As ViewServiceSubObject
            Get
                Return _SubObject
            End Get
            Set(value As ViewServiceSubObject)

                _SubObject = value


            End Set
        End Property
        ''' <summary>
        ''' Dirty state lives entirely on the source object, so SourceViewObject must be non-null
        ''' before this is read or written.
        ''' </summary>
        Public Overrides Property IsDirty As Boolean
            Get
                Return Me.SourceViewObject.IsDirty
            End Get
            Set(value As Boolean)
                Me.SourceViewObject.IsDirty = value

            End Set
        End Property
#End Region


        ''' <summary>
        ''' Scriban and JavaScript fields with an empty expression short-circuit to
        ''' StaticValue.Null. A language that matches no case leaves res as Nothing, and Nothing is
        ''' returned. Any exception is logged with the language and expression and yields
        ''' StaticValue.Null.
        ''' </summary>
        Public Function EvaluateFunction(field As FunctionFieldDescription) As ObservableValueBase

            Try

                Dim res As ObservableValueBase = Nothing
                Select Case field.Language
                    Case Todoservice.Enumerations.Languages.Scriban
                        If field.ExpressionValue = "" Then
                            Return StaticValue.Null
                        End If
                        res = EvaluateScriban(field)
                    Case Todoservice.Enumerations.Languages.JavaScript
                        If field.ExpressionValue = "" Then
                            Return StaticValue.Null
                        End If
                        res = EvaluateJavaScript(field)
                    Case Todoservice.Enumerations.Languages.SQL
                        ' SQL skips the empty-expression check because its query is driven by the
                        ' field's watcher expression, not by ExpressionValue.
                        res = EvaluateSQLScalar(field)
                End Select
                Return res

            Catch ex As Exception
                log.Error(ex, $"{field.Language}: {field.ExpressionValue}", Nothing)
            End Try
            Return StaticValue.Null
        End Function

        ''' <summary>
        ''' The watcher expression is cloned through XML serialization so that each wrapper owns an
        ''' instance whose ValueProvider can point at itself without changing the shared field
        ''' definition. Only the first call per FieldID clones; later calls return the stored clone.
        ''' </summary>
        Private ReadOnly Property ScalarExpression(field As FunctionFieldDescription) As Syrenia.Expressions.RootExpression
            Get
                Dim res As Syrenia.Expressions.RootExpression
                If Not _ScalarExpressions.ContainsKey(field.FieldID) Then
                    _ScalarExpressions(field.FieldID) = XMLHelper.CloneViaXMLSerializer(Of Syrenia.Expressions.RootExpression)(field.WatcherExpression)
                    ' Binding the clone to Me makes its parameters resolve through the
                    ' IValueProvider GetValue at the end of this class.
                    _ScalarExpressions(field.FieldID).ValueProvider = Me
                End If
                res = _ScalarExpressions(field.FieldID)
                Return res
            End Get
        End Property


        Public Function EvaluateSQLScalar(field As FunctionFieldDescription) As ObservableValueBase

            If _ScalarValues Is Nothing Then
                _ScalarValues = New Dictionary(Of String, ObservableValueBase)
            End If
            Dim res As ObservableValueBase

            If Not _ScalarValues.ContainsKey(field.FieldID) Then
                ' The result type follows DataType: IntType gives Long, RealType gives Double,
                ' TextType gives String, and every other type, dates included, gives DateTime.
                Select Case field.DataType
                    Case Enumerations.FrameworkDataTypes.IntType
                        _ScalarValues(field.FieldID) = New ScalarDatabaseValue(Of Long)(TodoServiceLocator.CustomerDB, Me.ScalarExpression(field))
                    Case Enumerations.FrameworkDataTypes.RealType
                        _ScalarValues(field.FieldID) = New ScalarDatabaseValue(Of Double)(TodoServiceLocator.CustomerDB, Me.ScalarExpression(field))
                    Case Enumerations.FrameworkDataTypes.TextType
                        _ScalarValues(field.FieldID) = New ScalarDatabaseValue(Of String)(TodoServiceLocator.CustomerDB, Me.ScalarExpression(field))
                    Case Else
                        _ScalarValues(field.FieldID) = New ScalarDatabaseValue(Of DateTime)(TodoServiceLocator.CustomerDB, Me.ScalarExpression(field))
                End Select
            End If
            res = _ScalarValues(field.FieldID)
            Return res
        End Function

        ''' <summary>
        ''' A new script observable is created on every call; unlike the SQL path, nothing is cached
        ''' here.
        ''' </summary>
        Public Function EvaluateJavaScript(field As FunctionFieldDescription) As ObservableValueBase
            Return New Scripting.ViewServiceObjectScript(field.ExpressionValue, Me)
        End Function

        ''' <summary>
        ''' The converter turns the rendered text into T. The Scriban value is built over the source
        ''' object rather than over this wrapper.
        ''' </summary>
        Public Function EvaluateScriban(Of T)(expression As String, converter As Func(Of String, T), bNumeric As Boolean) As ObservableScribanValue(Of T)
            Return New ObservableScribanValue(Of T)(expression, Me.SourceViewObject, converter, bNumeric, Nothing)
        End Function

        ''' <summary>
        ''' Long and Double are parsed with the invariant culture, so "1.5" reads as 1.5 whatever
        ''' the UI locale. Date.Parse uses the current culture, and an unlisted data type yields
        ''' StaticValue.Null.
        ''' </summary>
        Private Function EvaluateScriban(field As FunctionFieldDescription) As ObservableValueBase
            Dim res As ObservableValueBase

            Select Case field.DataType
                Case Enumerations.FrameworkDataTypes.IntType
                    res = EvaluateScriban(Of Long)(field.ExpressionValue, Function(s As String) Long.Parse(s, System.Globalization.CultureInfo.InvariantCulture), field.IsNumeric)
                Case Enumerations.FrameworkDataTypes.RealType
                    res = EvaluateScriban(Of Double)(field.ExpressionValue, Function(s As String) Double.Parse(s, System.Globalization.CultureInfo.InvariantCulture), field.IsNumeric)
                Case Enumerations.FrameworkDataTypes.TextType
                    res = EvaluateScriban(Of String)(field.ExpressionValue, Function(s As String) s, field.IsNumeric)
                Case Enumerations.FrameworkDataTypes.DateType
                    res = EvaluateScriban(Of Date)(field.ExpressionValue, Function(s As String) Date.Parse(s), field.IsNumeric)

                Case Else
                    res = StaticValue.Null
            End Select

            Return res
        End Function

        ''' <summary>
        ''' An empty filter passes everything. Evaluation errors, including a result that CBool
        ''' cannot convert, are logged and count as no match.
        ''' </summary>
        Public Function TryFilterExpression(expression As String) As Boolean
            Try
                If expression = "" Then
                    Return True
                End If
                Return CBool(New ExpressionEvaluator(New ExpressionEvaluator.ObjectWrapper(Me), expression).Value)
            Catch ex As Exception
                log.Error(ex, $"CustomFilterExpression {expression}", Nothing)
            End Try
            Return False
        End Function

        ''' <summary>
        ''' An empty expression returns Nothing, while an evaluation failure returns
        ''' StaticValue.Null, so callers may see either for "no value".
        ''' </summary>
        Public Function TryFleeExpression(expression As String) As ObservableValueBase
            Try
                If expression = "" Then
                    Return Nothing
                End If
                Return New ExpressionEvaluator(New ExpressionEvaluator.ObjectWrapper(Me), expression)
            Catch ex As Exception
                log.Error(ex, $"FleeExpression {expression}", Nothing)
            End Try
            Return StaticValue.Null
        End Function

        Public ReadOnly Property FieldValue(path As String) As ObservableValueBase
            Get
                Return _GetFieldValue(path)
            End Get
        End Property

        ''' <summary>
        ''' Expressions are evaluated against an ObjectWrapper, which exposes the wrapped view model
        ''' as Source plus three helper functions.
        ''' </summary>
        Public Class ExpressionEvaluator
            Inherits DynamicExpression(Of ObjectWrapper)

            Shared log As pelnevio.Common.Logging.LogService = New pelnevio.Common.Logging.LogService(NLog.LogManager.GetCurrentClassLogger())

            Public Class ObjectWrapper
                Private _Source As PropertyBagWrapperBase

                Public Sub New(source As PropertyBagWrapperBase)
                    _Source = source
                End Sub

                Public ReadOnly Property Source As PropertyBagWrapperBase
                    Get
                        Return _Source
                    End Get
                End Property
                ''' <summary>
                ''' Compares the creator stamp's user ID with the session user's object ID. Any
                ''' failure, such as missing metadata or no session user, is logged and counts as
                ''' False.
                ''' </summary>
                Public Function MadeByCurrentUser() As Boolean
                    Try
                        Return Me.Source.SourceViewObject.Target.MetaInfo.Stamp.UserID = TodoServiceLocator.SessionContext.User.ObjectID
                    Catch ex As Exception
                        log.Error(ex, "In MadeByCurrentUser", Nothing)
                    End Try
                    Return False
                End Function
                ''' <summary>
                ''' Reads the model-level value through Source.M. A Nothing result or an exception
                ''' yields an empty ComparableValueWrapper, so the expression always receives a
                ''' wrapper object rather than Nothing.
                ''' </summary>
                Public Function ModelValueOf(path As String) As ComparableValueWrapper
                    Try
                        Dim res = Me.Source.M(path)
                        If res IsNot Nothing Then
                            Return New ComparableValueWrapper(res)
                        End If
                    Catch ex As Exception
                        log.Error(ex, $"Path {path}", Nothing)
                    End Try
                    Return New ComparableValueWrapper
                End Function


                ''' <summary>
                ''' Follows the same pattern, but resolves the view-level observable through path
                ''' dispatch and unwraps its Value. An unresolved path also yields an empty wrapper.
                ''' </summary>
                Public Function ValueOf(path As String) As ComparableValueWrapper
                    Try
                        Dim res = Me.Source.GetValue(path)
                        If res IsNot Nothing Then
                            Return New ComparableValueWrapper(res.Value)
                        End If
                    Catch ex As Exception
                        log.Error(ex, $"Path {path}", Nothing)
                    End Try
                    Return New ComparableValueWrapper
                End Function
            End Class
            Public Sub New(owner As ObjectWrapper, expression As String)
                MyBase.New(owner, expression, Nothing, "")
            End Sub

        End Class

#Region "Constructors"

        Public Sub New(sourceViewObject As ViewServiceObject)
            MyBase.New(Nothing)

            Me.SourceViewObject = sourceViewObject

        End Sub

        ''' <summary>
        ''' The root object becomes SourceViewObject and the sub-object is then stored, so Prop
        ''' paths still read the root while SubProp paths read the sub-object. sourceSubObject must
        ''' not be Nothing.
        ''' </summary>
        Public Sub New(sourceSubObject As ViewServiceSubObject)

            Me.New(sourceSubObject.RootObject)
            Me.SubObject = sourceSubObject

        End Sub
#End Region

        ''' <summary>
        ''' Requires SubObject to be set. A wrapper built from a root object alone has none.
        ''' </summary>
        Public ReadOnly Property SubValue(path As String) As ObservableValueBase
            Get

                Return Me.SubObject.PropertyValue(path)
            End Get

        End Property

        Public ReadOnly Property ObjectID As String
            Get
                Return Me.SourceViewObject.ID
            End Get
        End Property

        ''' <summary>
        ''' Reads the same creator stamp that MadeByCurrentUser compares against the session user.
        ''' </summary>
        Public ReadOnly Property CreatorID As String
            Get
                Return Me.SourceViewObject.Target.MetaInfo.Stamp.UserID

            End Get
        End Property


        Public ReadOnly Property Value(path As String) As ObservableValueBase
            Get
                Return Me.GetValue(path)
            End Get


        End Property
        ''' <summary>
        ''' The result of GetValue is dereferenced without a check, so the path must resolve to a
        ''' field type handled there.
        ''' </summary>
        Public Function ValueOf(path As String) As Object Implements pelnevio.Common.Utilities.IValueGetter.ValueOf
            Return Me.GetValue(path).Value
        End Function

        Public Function GetValue(path As String) As ObservableValueBase
            Return GetValue(PathInfo.GetPathInfo(path))

        End Function
        ''' <summary>
        ''' SubProp paths require SubObject. A field type matched by no case returns Nothing, which
        ''' V and the nested ValueOf treat as "no value".
        ''' </summary>
        Public Function GetValue(info As PathInfo) As ObservableValueBase

            Select Case info.FieldType
                Case PathInfo.FieldTypes.Func
                    Return Me.Func(info.Path)
                Case PathInfo.FieldTypes.Prop
                    Return Me.SourceViewObject.PropertyValue(info.Path)
                Case PathInfo.FieldTypes.SubProp
                    Return Me.SubObject.PropertyValue(info.Path)
                Case PathInfo.FieldTypes.BackRef
                    Return Me.BackRefQuery(info.Path)
                Case PathInfo.FieldTypes.UserProp
                    Return Me.FieldValue(info.Path)
            End Select
            Return Nothing
        End Function

        ''' <summary>
        ''' Retrieves the current value of the property specified by <paramref name="path"/>.
        ''' </summary>
        ''' <param name="path">Dotted colon-separated Path to property to look up</param>
        Public Property V(path As String) As Object
            Get
                ' An unresolved path reads as Nothing instead of raising an error.
                Dim res As ObservableValueBase = Me.Value(path)
                If res IsNot Nothing Then

                    Return res.Value


                End If

                Return Nothing

            End Get
            Set(value As Object)
                ' The setter writes through to the resolved observable. An unresolved path is
                ' ignored without any error.
                Dim res As ObservableValueBase = Me.Value(path)
                If res IsNot Nothing Then

                    res.Value = value
                End If
            End Set
        End Property
        ''' <summary>
        ''' Unlike the ObjectWrapper version, this always wraps M's result, even when it is Nothing.
        ''' </summary>
        Public Function ModelValueOf(path As String) As ComparableValueWrapper
            Return New ComparableValueWrapper(Me.M(path))

        End Function

        ''' <summary>
        ''' Retrieves the current model value of the property specified by <paramref name="path"/>.
        ''' </summary>
        ''' <param name="path">Dotted colon-separated Path to property to look up</param>
        Public ReadOnly Property M(path As String) As Object
            Get
                Try
                    ' A leading "-" addresses the sub-object's model. For example, "-Amount" reads
                    ' Amount from SubObject and "Amount" reads it from the root. Errors, including
                    ' a missing SubObject, are logged and give Nothing.
                    If path.StartsWith("-") Then
                        Return Me.SubObject.Property(path.Substring(1)).GetModelValueGeneric.Value
                    End If
                    Return Me.SourceViewObject.Property(path).GetModelValueGeneric.Value
                Catch ex As Exception
                    log.Error(ex, "on getting M()", Nothing)
                End Try
                Return Nothing
            End Get

        End Property


        ''' <summary>
        ''' Builds call text from the name followed by "($);" and passes it, with this wrapper, to
        ''' ScriptFunctionFactory. For example, "Total" becomes "Total($);". The result is cached
        ''' per name, so one wrapper exists per function.
        ''' </summary>
        Public ReadOnly Property Func(functionName As String) As JSUserEngine.Scripting.AsyncScriptResult(Of PropertyBagWrapperBase)
            Get
                If _FunctionWrappers Is Nothing Then
                    _FunctionWrappers = New Dictionary(Of String, JSUserEngine.Scripting.AsyncScriptResult(Of PropertyBagWrapperBase))
                End If
                If Not _FunctionWrappers.ContainsKey(functionName) Then
                    _FunctionWrappers(functionName) = ScriptFunctionFactory(functionName & "($);", Me)


                End If
                Return _FunctionWrappers(functionName)
            End Get

        End Property

        ''' <summary>
        ''' Delegates entirely to the source object, so back-reference queries always run against
        ''' the root, never the sub-object.
        ''' </summary>
        Public ReadOnly Property BackRefQuery(query As String) As ObservableValueBase
            Get
                Return Me.SourceViewObject.BackRefQuery(query)
            End Get


        End Property
        ''' <summary>
        ''' No parameters are supplied up front; expression parameters are resolved one at a time
        ''' through GetValue below.
        ''' </summary>
        Public Function GetParameters() As List(Of Object) Implements Syrenia.Expressions.IValueProvider.GetParameters
            Return New List(Of Object)
        End Function

        Public Function GetValue(source As Syrenia.Expressions.IResolvableValue, localValue As Object) As Object Implements Syrenia.Expressions.IValueProvider.GetValue
            ' _ID and _SUBID are reserved names for the root and sub-object IDs. _SUBID needs
            ' SubObject to be set. Any other non-empty name goes through the path dispatch of
            ' Value, and an empty name returns localValue unchanged.
            If source.ParameterName = "_ID" Then
                Return Me.SourceViewObject.ID
            ElseIf source.ParameterName = "_SUBID" Then
                Return Me.SubObject.ID
            ElseIf source.ParameterName <> "" Then
                Return Me.Value(source.ParameterName).Value
            End If
            Return localValue
        End Function

        ''' <summary>
        ''' Added parameters are discarded, so values reach expressions only through GetValue.
        ''' </summary>
        Public Sub AddParameter(name As String, value As Object) Implements Syrenia.Expressions.IValueProvider.AddParameter

        End Sub
    End Class
End Namespace
