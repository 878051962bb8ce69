' Bridges one field value between its stored model form and the form shown for editing, on top of
' an observable value that loads either synchronously or asynchronously. A read goes through
' GetModelValue, maps an empty model value to GetEmptyValueResult, and otherwise converts with the
' sync or async translator. A write converts back and stores through the property's root object at
' the property's path. An error during a read is kept as a format override, so the formatted text
' that follows shows the error instead of a value.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common.ViewModel
Imports pelnevio.todoService.Definition

Namespace ViewModel
Public MustInherit Class ViewServiceValueBase(Of TModelValue, TViewValue, TDefinition As DefinitionFieldBase)
    Inherits Common.ObservableValueBase(Of TViewValue)
    Implements IPreloadable

    Protected _SourceViewProperty As ViewServiceProperty
    ''' <summary>
    ''' Holds the error text from the last failed read; it is cleared at the start of each read and,
    ''' when set, _GetFormattedValue returns it instead of normal formatting.
    ''' </summary>
    Protected _FormatOverride As String = ""
    Protected _Unset As Boolean = True

    Protected Sub New(SourceViewProperty As ViewServiceProperty, isAsync As Boolean, fallbackValue As TViewValue)
        MyBase.New(isAsync, fallbackValue)
        _SourceViewProperty = SourceViewProperty
    End Sub

    Protected Overrides Function _IsNumeric() As Boolean
        Return _SourceViewProperty.Definition.IsNumeric
    End Function

    Public ReadOnly Property Definition As TDefinition
        Get
            Return _SourceViewProperty.Definition
        End Get
    End Property

    Public ReadOnly Property ViewProperty As ViewServiceProperty
        Get
            Return _SourceViewProperty
        End Get
    End Property

    ''' <summary>
    ''' Synchronous subclasses override this, and asynchronous ones override
    ''' GetViewValueFromModelValueAsync instead; whichever translator is left alone throws if
    ''' called.
    ''' </summary>
    Public Overridable Function GetViewValueFromModelValue(modelValue As TModelValue) As TViewValue
        Throw New NotImplementedException("GetViewValueFromModelValue must be overridden for synchronous value types")
    End Function

    ''' <summary>
    ''' Translates a value shown for editing back into the value stored in the model.
    ''' </summary>
    Public MustOverride Function GetModelValueFromViewValue(viewValue As TViewValue) As TModelValue

    Public Overridable Function GetViewValueFromModelValueAsync(modelValue As TModelValue) As Task(Of TViewValue)
        Throw New NotImplementedException("GetViewValueFromModelValueAsync must be overridden for async value types")
    End Function

    Public Overridable Function GetFormattedValueFromViewValue(viewValue As TViewValue) As String
        Return _SourceViewProperty.Definition.FormatValue(Value)
    End Function

    Protected Overridable Function GetModelValue() As Result(Of TModelValue)
        Return _SourceViewProperty.GetModelValue(Of TModelValue)()
    End Function

    Protected Overridable Function GetEmptyValueResult() As Result(Of TViewValue)
        Return Result(Of TViewValue).Empty
    End Function

    ''' <summary>
    ''' Records the failure as the format override, so a value that fails to read formats as
    ''' "#ValueError: " plus the exception message, not as an empty string.
    ''' </summary>
    Private Function ToResult(ex As Exception) As Pelnevio.Common.Utilities.Result(Of TViewValue)
        _FormatOverride = "#ValueError: " & ex.Message
        Return Result(Of TViewValue).Faulty(ex)
    End Function

    ' called when getting the value synchronously. Call GetViewValueFromModelValue to translate the ModelValue to the ViewValue
    Protected Overrides Function _GetValue() As Result(Of TViewValue)
        _FormatOverride = ""
        Try
            Dim ModelValue = GetModelValue()
            ' An empty model value is never passed to a translator; subclasses decide what empty
            ' looks like through GetEmptyValueResult.
            If ModelValue.IsEmpty Then
                Return GetEmptyValueResult()
            End If

            Return Result(Of TViewValue).FromValue(GetViewValueFromModelValue(ModelValue.Value))
        Catch ex As Exception
            Return ToResult(ex)
        End Try
    End Function

    ' called when getting the value asynchronously. Call GetViewValueFromModelValueAsync to translate the ModelValue to the ViewValue
    Protected Overrides Async Function _GetValueAsync() As Task(Of Result(Of TViewValue))
        _FormatOverride = ""
        Try
            Dim ModelValue = GetModelValue()
            If ModelValue.IsEmpty Then
                Return GetEmptyValueResult()
            End If

            Return Result(Of TViewValue).FromValue(Await GetViewValueFromModelValueAsync(ModelValue.Value))
        Catch ex As Exception
            Return ToResult(ex)
        End Try
    End Function

    Protected Overrides Function _GetFormattedValue(value As Result(Of TViewValue)) As String
        Try
            ' The override is checked first because after a failed read the result is faulty, and
            ' the stored error text is what gets displayed.
            If _FormatOverride <> "" Then Return _FormatOverride

            If value.IsEmpty Then
                Return ""
            Else
                Return GetFormattedValueFromViewValue(value.Value)
            End If
        Catch ex As Exception
            Return "#FormatError: " & ex.Message
        End Try
    End Function

    Protected Overrides Function _SetValue(ByRef newvalue As Result(Of TViewValue)) As Boolean
        Dim changed As Boolean = False
        ' An empty view value erases the stored value, and reports a change only when something
        ' was stored before.
        If newvalue.IsEmpty Then
            ' empty value - set it to nothing if it is something
            If _SourceViewProperty.ServiceValue.IsEmpty = False Then
                _SourceViewProperty.EraseValue()
                changed = True
            End If
        Else
            Dim modelValue = GetModelValueFromViewValue(newvalue.Value)
            ' The write goes through the root object rather than the property itself, and the
            ' root's return value decides whether a change is reported.
            changed = _SourceViewProperty.RootObject.SetModelValue(Of TModelValue)(_SourceViewProperty.Path, modelValue)
        End If
        Return changed
    End Function

    Protected Overrides Function HandleDirty() As Boolean
        _SourceViewProperty.RootObject.SetDirty()
        Return True
    End Function

    Protected Overrides Sub HandleValueUpdated()
        ' The root's child view is refreshed only when the root asks for reevaluation.
        If ViewProperty.RootObject.Reevaluate Then
            ViewProperty.RootObject.ChildView.View.Refresh()
        End If
    End Sub

    Public Overridable Async Function PreloadAsync(Optional force As Boolean = False) As Task(Of Integer) Implements IPreloadable.PreloadAsync
        ' Synchronous values need no preloading, while asynchronous ones are fetched once here;
        ' the count returned is always 1.
        If IsAsync Then Await GetValueAsync()
        Return 1
    End Function


End Class
End Namespace
