' Presents an arbitrary customer object, whose data is a JSON tree, as a view model with one
' bindable DynamicValue per field listed in LibraryDescriptor. The field map is built on the first
' Value lookup and dropped by OnRevisit, so the next lookup rebuilds it. Each DynamicValue reads
' and writes the wrapped object at its field's path and type, or computes its value by script, and
' a successful write calls RefreshJSON. The raw JSON text is cached for editing, and SaveJson runs
' the inherited SaveCommand.
Imports Xceed.Wpf.DataGrid
Imports pelnevio.todoService.ViewModel
Imports pelnevio.Common
Imports pelnevio.Common.Logging
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.Common
Imports System.Globalization
Imports NLog
Imports pelnevio.Common.Utilities

Namespace ViewModel
    Partial Public Class ViewArbitraryCustomerObject
        Inherits ViewGenericObjectBase(Of ArbitraryCustomerObject.ArbitraryCustomerData, ArbitraryCustomerObject)
        Implements IJsonEditable
#Region "Logging"
        Private Shared ReadOnly log As LogService = New LogService(LogManager.GetCurrentClassLogger())
#End Region

        Property LibraryDescriptor As ArbitraryCustomerObjectLibrary.Descriptor

        Public Sub New(modelObject As ArbitraryCustomerObject, displayContext As WorkspaceContext, desc As ViewModelDescriptorBase)
            MyBase.New(modelObject, displayContext, desc)

        End Sub

        Protected Overrides Function _GetDisplayName() As Task(Of String)

            Return Task.FromResult(Target.WrappedObject.Label)

        End Function

        Protected Overrides Sub OnRevisit()
            _Properties = Nothing

        End Sub

        ''' <summary>
        ''' Default indexer: resolves path as a JSON path on the raw data and returns the token as a
        ''' plain object, bypassing the field definitions.
        ''' </summary>
        Default Public ReadOnly Property V(path As String) As Object
            Get
                Return Target.WrappedObject.Data.SelectToken(path).ToObject(Of Object)
            End Get
        End Property

        ''' <summary>
        ''' Keys the map by FieldID, so a duplicate FieldID keeps the later field. Missing field
        ''' lists give an empty map and True; any exception leaves the map null, logs a warning and
        ''' returns False.
        ''' </summary>
        Private Function TryAddFields() As Boolean
            Try
                Dim descriptor = LibraryDescriptor
                _Properties = New Dictionary(Of String, DynamicValue)
                Dim index As Integer = 0
                If descriptor.Fields IsNot Nothing Then
                    If descriptor.Fields.Fields IsNot Nothing Then
                        For Each field In descriptor.Fields.Fields.Select(Function(F) CType(F, JSONFieldBase))
                            _Properties(field.FieldID) = New DynamicValue(field, Me)
                            index += 1
                        Next
                    End If
                End If
                Return True
            Catch ex As Exception
                _Properties = Nothing
                log.Warn(ex, "Could not Add JSONFields")
            End Try
            Return False
        End Function

        Private _Properties As Dictionary(Of String, DynamicValue)

        Public ReadOnly Property Value(path As String) As DynamicValue
            Get
                ' Null means the map is not built yet; if building fails the lookup returns
                ' Nothing, and a path that is not a FieldID throws KeyNotFoundException.
                If _Properties Is Nothing Then
                    If Not TryAddFields() Then Return Nothing
                End If
                Return _Properties(path)

            End Get
        End Property

        Public Function GetValueAsync(path As String) As Task(Of Object)
            Return Value(path).GetValueAsync
        End Function

        ''' <summary>
        ''' Passes only if every field with a non-empty QuickFilter formats to a value equal to that
        ''' text; unfiltered fields are skipped, so an empty list passes. Example: filter "Open"
        ''' keeps a row formatted "Open" and drops one formatted "Closed".
        ''' </summary>
        Public Function QuickFilter(fields As IEnumerable(Of JSONFieldBase)) As Boolean
            For Each f In fields
                If f.QuickFilter <> "" Then
                    If Value(f.FieldID).FormattedValue <> f.QuickFilter Then Return False
                End If
            Next
            Return True
        End Function

#Region "Classes"

        Public Class DynamicValue
            Inherits ObservableValueBase(Of Object)


            Public Sub New(field As JSONFieldBase, viewsource As ViewArbitraryCustomerObject)
                ' The base receives True exactly when the field names a script, the case in which
                ' _GetValueAsync returns a value rather than Empty.
                MyBase.New(field.ScriptFunction <> "" OrElse field.AsyncScriptFunction <> "", Nothing)
                _Field = field
                ' The ObjectLookupService formatter is assigned to the field definition itself, so
                ' it holds for every view model that shares that field object.
                If _Field.PathToValue <> "" Then
                    _Field.Formatter = Common.TodoServiceLocator.GetService(Of ObjectLookupService)()
                End If
                _ViewSource = viewsource
                _Source = viewsource.Target
            End Sub

            Public ReadOnly Property FieldDef As JSONFieldBase
                Get
                    Return _Field
                End Get
            End Property

            Private _Field As JSONFieldBase

            Private _Source As ArbitraryCustomerObject
            Private _ViewSource As ViewArbitraryCustomerObject

            Protected Overrides Function _GetValue() As Result(Of Object)
                ' With a PathToValue the stored value is read as a string from Path; otherwise it
                ' is read with the field's data type.
                If _Field.PathToValue <> "" Then
                    Value = _Source._GetValue(Of String)(_Field.Path)
                Else
                    Value = _Source.GetValue(_Field.GetDataType, _Field.Path)
                End If
                Return Result(Of Object).FromValue(Value)
            End Function

            Protected Overrides Function _SetValue(ByRef newvalue As Result(Of Object)) As Boolean

                Dim converted = _Field._ConvertBack(newvalue.Value)

                ' RefreshJSON runs only after a successful write; the return value tells the base
                ' whether the change was stored.
                Dim saved = _Source.SetValue(_Field.GetDataType, _Field.Path, converted)
                If saved Then
                    _ViewSource.RefreshJSON()
                End If

                Return saved
            End Function

            Class DynamicValueGroupDescription
                Inherits DataGridGroupDescription
                Public Sub New(propertyName As String)
                    MyBase.New(propertyName)

                End Sub

                ''' <summary>
                ''' When the grouped property holds a DynamicValue, groups by its formatted text, so
                ''' values that display the same share one group; other values group as the base
                ''' does.
                ''' </summary>
                Public Overrides Function GroupNameFromItem(item As Object, level As Integer, culture As CultureInfo) As Object
                    Dim groupName = MyBase.GroupNameFromItem(item, level, culture)
                    If TypeOf groupName Is DynamicValue Then
                        Return CType(groupName, DynamicValue).FormattedValue
                    Else
                        Return groupName
                    End If
                End Function
            End Class

            Protected Overrides Async Function _GetValueAsync() As Task(Of Result(Of Object))
                Dim scriptResult As Object
                ' ScriptFunction wins when both are set; RunAsync gets this view model then the
                ' script, CallAsync the function name then the view model, and either result goes
                ' through _ConvertAsync.
                If _Field.ScriptFunction <> "" Then
                    scriptResult = Await WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.RunAsync(_ViewSource, _Field.ScriptFunction)
                ElseIf _Field.AsyncScriptFunction <> "" Then
                    scriptResult = Await WPFServiceLocator.ClientEnvironment.Script.Resource.Engine.CallAsync(_Field.AsyncScriptFunction, _ViewSource)
                Else
                    Return Result(Of Object).Empty
                End If
                Return Result(Of Object).FromValue(Await _Field._ConvertAsync(scriptResult))
            End Function

        End Class
#End Region
        Private _Json As String = ""

        Public Function SaveJson(newJSON As String) As Boolean Implements IJsonEditable.SaveJson
            JsonSource = newJSON
            ' The save behind SaveCommand finishes asynchronously, so True is returned before and
            ' regardless of its outcome.
            SaveCommand.Execute(Nothing)
            Return True
        End Function

        Public Property JsonSource As String Implements IJsonEditable.JsonSource
            Get
                ' Read from the data once and cached; later changes to the data do not show here
                ' while _Json is non-empty.
                If _Json = "" Then
                    _Json = Target.WrappedObject.Data.ToString
                End If
                Return _Json
            End Get
            Set(value As String)

            End Set
        End Property


    End Class

End Namespace
