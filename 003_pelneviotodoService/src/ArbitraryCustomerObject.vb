' Wraps a free-form JSON object (ArbitraryCustomerData.Data) as a database document and reads or
' writes values inside it by JSON path. GetValue and SetValue choose a type at run time and call
' the generic _GetValue or _SetValue by reflection. Those two helpers must therefore stay public
' and keep their names. Loading runs through the base SetDoc into _SetDoc, which swaps in the
' deserialized data and then restores its definition name. Lookups that fail return Nothing or
' False instead of throwing.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class ArbitraryCustomerObject
    Inherits GenericDBDocumentBase(Of ArbitraryCustomerObject.ArbitraryCustomerData)

    Public Property DefinitionID As String

    Sub New(definitionID As String)
        ' The data object gets its definition first because the base constructor reads its
        ' definition ID to build CurrentID.
        MyBase.New(New ArbitraryCustomerData(definitionID))
        Me.DefinitionID = definitionID
    End Sub

    Protected Overrides Sub _SetDoc(docInfo As pelnevio.Common.Utilities.DBItemMessages.DocumentInfo)
        SetObject(DirectCast(docInfo.Data, JToken).ToObject(Of ArbitraryCustomerData))
        ' Must follow SetObject, because the object made by ToObject has no definition name until
        ' this call.
        WrappedObject.SetDefinitionID(DefinitionID)
    End Sub

    Public ReadOnly Property Size As Integer
        Get
            ' Counts the characters of the compact JSON text, so {"a":1} gives 7.
            Return DirectCast(WrappedObject.Data, JToken).ToString(Formatting.None).Length
        End Get
    End Property

    Public Function GetValue(dataType As Type, path As String)
        Return GetType(ArbitraryCustomerObject).GetMethod("_GetValue").MakeGenericMethod(dataType).Invoke(Me, New Object() {path})
    End Function

    Function _GetValue(Of T)(path As String) As T
        Try
            Dim retVal = DirectCast(WrappedObject.Data, JToken).SelectToken(path)
            If retVal Is Nothing Then
                ' A path that matches nothing yields the default of T, for example 0 for Integer.
                Return Nothing
            Else
                Return retVal.Value(Of T)
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function SetValue(dataType As Type, path As String, newValue As Object) As Boolean
        If newValue Is Nothing Then Return False
        Return CBool(GetType(ArbitraryCustomerObject).GetMethod("_SetValue").MakeGenericMethod(dataType).Invoke(Me, New Object() {path, newValue}))
    End Function

    Function _SetValue(Of T)(path As String, newValue As T) As Boolean
        Try
            ' Only replaces a token that already exists. A path that matches nothing leaves
            ' SelectToken null, the call throws, and the result is False.
            DirectCast(WrappedObject.Data, JToken).SelectToken(path).Replace(JToken.FromObject(newValue))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Default Public ReadOnly Property [Property](path As String) As String
        Get
            Try
                ' A missing path throws here and is reported as Nothing.
                Return DirectCast(WrappedObject.Data, JToken).SelectToken(path).ToString()
            Catch ex As Exception
                Return Nothing
            End Try
        End Get

    End Property

    Public Class ArbitraryCustomerData
        Inherits GenericCustomerObjectBase

        Public Sub SetDefinitionID(def As String)
            ' Strips the prefix, so "#GENERIC#Invoice" and "Invoice" both store "Invoice".
            ' GetDefinitionID adds the prefix back.
            If def.StartsWith(PREFIX) Then
                _DefinitionID = def.Substring(PREFIX.Length)
                Return
            End If
            _DefinitionID = def
        End Sub

        Private _DefinitionID As String

        Private _Data As JObject
        Public Property Data As JObject
            Get
                Return _Data
            End Get
            Set(value As JObject)
                [Set](Of JObject)(Function() Me.Data, _Data, value)
            End Set
        End Property

        Friend Sub New(definitionID As String)
            MyBase.New()
            SetDefinitionID(definitionID)
            Data = New JObject
        End Sub

        ''' <summary>
        ''' Public parameterless constructor for deserialization in _SetDoc; _DefinitionID stays
        ''' unset until SetDefinitionID runs.
        ''' </summary>
        Public Sub New()
        End Sub

        Overrides Function GetDefinitionName() As String
            Return _DefinitionID
        End Function

    End Class
End Class
