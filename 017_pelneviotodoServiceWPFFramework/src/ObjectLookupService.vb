' Converts between a stored object ID in JSON and a view model of that object, acting as a custom
' JSON field formatter. On read, JSONValueToViewValueAsync turns the ID into a string and Lookup
' fetches the object through WPFServiceLocator.CustomerObjects. MakeViewObject then wraps the
' object with the view-model factory. A path of "." yields the whole view object; any other path
' yields one property value. On write, the view value is returned unchanged.
Imports pelnevio.Common.Logging
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ServiceModel

Public Class ObjectLookupService
    Implements FieldDefinitions.ICustomJSONFieldFormatter

    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    Public Function ViewValueToJSONValue(field As FieldDefinitions.JSONFieldBase, viewValue As Object) As Object Implements FieldDefinitions.ICustomJSONFieldFormatter.ViewValueToJSONValue
        Return viewValue
    End Function

    Public Async Function Lookup(documentID As String) As Task(Of ViewModel.ViewServiceObject)
        ' The fetch is passed as a lambda so it runs inside MakeViewObject's Try, where its
        ' exceptions are logged.
        Return Await MakeViewObject(Function() WPFServiceLocator.CustomerObjects.GetItemAsync(documentID))
    End Function

    ''' <summary>
    ''' Any exception from the getter or view-model creation is logged and swallowed. Callers see Nothing
    ''' both for missing and for failing lookups.
    ''' </summary>
    Private Async Function MakeViewObject(getter As Func(Of Task(Of ServiceModel.ServiceObject))) As Task(Of ViewModel.ViewServiceObject)
        Try
            Dim foundObject As ServiceModel.ServiceObject = Nothing
            foundObject = Await getter()

            ' If the fetch returns Nothing, no view model is built and control falls through to
            ' Return Nothing.
            If foundObject IsNot Nothing Then
                Return Await Common.TodoServiceLocator.ViewModelFactory.CreateNewAsync(Of ViewModel.ViewServiceObject)(foundObject)
            End If
        Catch ex As Exception
            log.Warn("Could not lookup Object: " & ex.ToString)
        End Try

        Return Nothing
    End Function

    Public Async Function JSONValueToViewValueAsync(field As FieldDefinitions.JSONFieldBase, jsonValue As Object) As Task(Of Object) Implements FieldDefinitions.ICustomJSONFieldFormatter.JSONValueToViewValueAsync
        If jsonValue IsNot Nothing Then
            Dim objectId = jsonValue.ToString

            Dim viewObject = Await Lookup(objectId)
            If viewObject IsNot Nothing Then
                ' The path "." selects the object itself rather than one of its properties.
                If field.PathToValue = "." Then
                    Return viewObject
                End If

                ' Any other path is read through the view object's property accessor, and the
                ' result is passed through the field's CastValue.
                Dim newValue = Await viewObject.PropertyValue(field.PathToValue).GetValueAsync()
                Return field.CastValue(newValue)
            End If
        End If


        ' This is reached both for Nothing input and when the lookup gives Nothing, so the warning
        ' does not say which case happened.
        log.Warn("Could not lookup Object")
        Return Nothing
    End Function

    Public Async Function ToFormattedStringAsync(field As FieldDefinitions.JSONFieldBase, value As Object) As Task(Of String) Implements FieldDefinitions.ICustomJSONFieldFormatter.ToFormattedStringAsync
        If field.PathToValue = "." Then
            ' A "." field is expected to hold the view object that JSONValueToViewValueAsync
            ' returned. Any other type, including Nothing, gets a marker string instead.
            Dim viewObject = TryCast(value, ViewModel.ViewServiceObject)
            If viewObject IsNot Nothing Then
                Return Await viewObject.GetDisplayNameAsync()
            Else
                Return "#NotAnViewServiceObject"
            End If
        Else
            ' Convert.ToString turns Nothing into an empty string.
            Return Convert.ToString(value)
        End If
    End Function

End Class
