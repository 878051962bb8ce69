Imports pelnevio.todoService.FieldDefinitions

Namespace Global.pelnevio.todoService.Common
    ''' <summary>
    ''' What a path of a library row or grid column names, and how the row reads it (PropertyBagWrapperBase.GetValue)
    ''' and the grid builds its column (TodoDataGridItemProperty.FromPathInfo). Paths are written as
    ''' a field ID ("Name", a field of the record), "-Name" (a field of the row's sub-entry),
    ''' "path@Definition" (a back reference), or as a property path of the row
    ''' (Value[..], SubValue[..], Func[..], BackRefQuery[..], FieldValue[..]); the FieldID of a
    ''' built-in column names that column. Two PathInfos with the same type and path are equal.
    ''' </summary>
    Public Class PathInfo
        Implements IEquatable(Of PathInfo)

        ''' <summary>
        ''' Kinds of path. The row reads them under one name and the grid builds its columns under
        ''' another, so the names of one kind share a value.
        ''' </summary>
        Public Enum FieldTypes
            Prop = 0
            Source = 0
            FieldDescription = 0
            SubProp = 1
            [Sub] = 1
            ObjectProperty = 1
            Func = 2
            FunctionDescription = 2
            BackRef = 3
            ReverseReference = 3
            UserProp = 4
            FleeFunctionDescription = 4
            ReadOnlyDate = 5
            Internal = 6
        End Enum

        Public Class InternalEntry
            Public Property Hidden As Boolean
            Public Property PathInfo As PathInfo
        End Class

        Private Shared _Internals As Dictionary(Of String, InternalEntry)
        ''' <summary>
        ''' The built-in columns (category, display name, ID, last change, author) by FieldID;
        ''' those not included by default are Hidden.
        ''' </summary>
        Public Shared ReadOnly Property Internals As Dictionary(Of String, InternalEntry)
            Get
                If _Internals Is Nothing Then
                    Dim d As New Dictionary(Of String, InternalEntry)
                    For Each fd As InternalFieldDescriptionBase In {New DefinitionLabelDescription(), New DisplayNameDescription(), New IDDescription(), New CreatedDescription(), New CreatorDescription()}
                        Dim type = If(TypeOf fd Is CreatedDescription, FieldTypes.ReadOnlyDate, FieldTypes.Internal)
                        d(fd.FieldID) = New InternalEntry With {.Hidden = Not fd.IncludeByDefault, .PathInfo = New PathInfo(type, fd.FieldID, fd)}
                    Next
                    _Internals = d
                End If
                Return _Internals
            End Get
        End Property

        Public Sub New(fieldType As FieldTypes, path As String, fieldDescription As FieldDescriptionBase)
            _FieldType = fieldType
            _Path = If(path, "")
            _FieldDescription = fieldDescription
        End Sub

        Public ReadOnly Property FieldType As FieldTypes
        Public ReadOnly Property Path As String
        Public ReadOnly Property FieldDescription As FieldDescriptionBase

        Public Shared Function GetPathInfo(path As String) As PathInfo
            path = If(path, "").Trim()
            Dim internal As InternalEntry = Nothing
            If Internals.TryGetValue(path, internal) Then Return internal.PathInfo
            Dim inner As String = Nothing
            If Bracketed(path, "SubValue", inner) Then Return ForSub(inner)
            If Bracketed(path, "Value", inner) Then Return ForProp(inner)
            If Bracketed(path, "Func", inner) Then Return New PathInfo(FieldTypes.Func, inner, New FunctionDescription With {.FunctionName = inner, .FieldID = inner})
            If Bracketed(path, "BackRefQuery", inner) Then Return ForBackRef(inner)
            If Bracketed(path, "FieldValue", inner) Then Return New PathInfo(FieldTypes.UserProp, inner, New FunctionFieldDescription With {.Path = inner})
            If path.StartsWith("-") Then Return ForSub(path.Substring(1))
            If path.Contains("@") Then Return ForBackRef(path)
            Return ForProp(path)
        End Function

        Public Shared Function GetPathInfo(field As FieldDescriptionBase) As PathInfo
            Select Case True
                Case TypeOf field Is InternalFieldDescriptionBase
                    Dim internal As InternalEntry = Nothing
                    If Internals.TryGetValue(field.FieldID, internal) Then Return internal.PathInfo
                    Return New PathInfo(FieldTypes.Internal, field.FieldID, field)
                Case TypeOf field Is BackReferenceDescription
                    Return New PathInfo(FieldTypes.BackRef, DirectCast(field, BackReferenceDescription).FullPath(), field)
                Case TypeOf field Is FunctionDescription
                    Return New PathInfo(FieldTypes.Func, DirectCast(field, FunctionDescription).FunctionName, field)
                Case TypeOf field Is FunctionFieldDescription
                    Return New PathInfo(FieldTypes.UserProp, DirectCast(field, FunctionFieldDescription).Path, field)
                Case TypeOf field Is SubFieldDescription
                    Return New PathInfo(FieldTypes.SubProp, DirectCast(field, SubFieldDescription).Path, field)
                Case TypeOf field Is FieldDescription
                    Return New PathInfo(FieldTypes.Prop, DirectCast(field, FieldDescription).Path, field)
                Case Else
                    Return New PathInfo(FieldTypes.Internal, field.FieldID, field)
            End Select
        End Function

        Private Shared Function ForProp(path As String) As PathInfo
            Return New PathInfo(FieldTypes.Prop, path, New FieldDescription With {.Path = path})
        End Function

        Private Shared Function ForSub(path As String) As PathInfo
            Return New PathInfo(FieldTypes.SubProp, path, New SubFieldDescription With {.Path = path})
        End Function

        Private Shared Function ForBackRef(fullPath As String) As PathInfo
            Dim at = fullPath.LastIndexOf("@"c)
            Dim desc = New BackReferenceDescription With {.SearchPath = If(at < 0, fullPath, fullPath.Substring(0, at)), .SourceDefinition = If(at < 0, "", fullPath.Substring(at + 1))}
            Return New PathInfo(FieldTypes.BackRef, fullPath, desc)
        End Function

        Private Shared Function Bracketed(path As String, name As String, ByRef inner As String) As Boolean
            If path.StartsWith(name & "[") AndAlso path.EndsWith("]") Then
                inner = path.Substring(name.Length + 1, path.Length - name.Length - 2)
                Return True
            End If
            Return False
        End Function

        Public Overloads Function Equals(other As PathInfo) As Boolean Implements IEquatable(Of PathInfo).Equals
            Return other IsNot Nothing AndAlso other.FieldType = FieldType AndAlso other.Path = Path
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Return Equals(TryCast(obj, PathInfo))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return CInt(FieldType) * 397 Xor Path.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return Path
        End Function
    End Class
End Namespace
