' Database document for internal objects, with a static lookup from type name to type over the
' assemblies listed in TypeAssemblies. CreateNewObject uses that lookup to make an empty instance.
' The factories wrap this instance, set the identity from the incoming document and then call
' SetDoc to fill it. Each factory's Default property gives one lazily created instance.
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.DBItemMessages

Public Class InternalDBDocument
    Inherits GenericDBDocumentBase(Of InternalObjectBase)
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger())

    Public Shared TypeAssemblies As New List(Of Reflection.Assembly)

    ''' <summary>
    '''     Find a type within the Internal Object Base Hierarchy by its typename. If not, return null.
    ''' </summary>
    ''' <param name="typeName"></param>
    ''' <returns></returns>
    Public Shared Function FindTypeByTypeName(typeName As String) As Type

        Dim rType As Type = Nothing
        ' Handled before the assembly search, because Data is the nested type of EmailTemplate.
        If typeName = "#GENERIC#EmailTemplate" Then Return GetType(EmailTemplate.Data)
        If typeName = "pelnevio.todoService.UserSettings" Then typeName = "pelnevio.todoService.CustomSettings"
        ' Assemblies are searched in list order and the first match wins; an empty list yields
        ' Nothing.
        For Each a As Reflection.Assembly In TypeAssemblies
            rType = a.GetType(typeName)
            If rType IsNot Nothing Then Exit For
        Next

        Return rType

    End Function

    Public Sub New(wrappedObject As InternalObjectBase)
        MyBase.New(wrappedObject)
    End Sub

    Public Shared Function CreateNewObject(definitionID As String) As InternalObjectBase
        Dim objectType = FindTypeByTypeName(definitionID)
        If objectType IsNot Nothing Then
            ' Needs a parameterless constructor; a type outside the InternalObjectBase hierarchy
            ' makes DirectCast throw.
            Return DirectCast(Activator.CreateInstance(objectType), InternalObjectBase)
        Else
            Return Nothing
        End If

    End Function

    Public Overrides Function ToString() As String
        If WrappedObject IsNot Nothing Then
            Return WrappedObject.ToString()
        Else
            Return ""
        End If
    End Function

    Public Class Factory
        Inherits DBItemFactory(Of InternalDBDocument)

        Protected Overrides Function _FactoryFunction(doc As DBItemMessages.DocumentInfo) As InternalDBDocument
            ' CurrentID is set before SetDoc, which then assigns it again from the same document.
            Dim newObj As New InternalDBDocument(CreateNewObject(doc.CurrentID.DefinitionID)) With {.CurrentID = doc.CurrentID}
            newObj.SetDoc(doc)

            Return newObj

        End Function

        Public Overrides Function CreateFaultyItem(info As FaultInformation) As InternalDBDocument
            Throw New NotImplementedException()
        End Function

        Public Shared ReadOnly Property [Default] As Factory
            Get
                If _Default Is Nothing Then _Default = New Factory
                Return _Default
            End Get
        End Property

        Private Shared _Default As Factory
    End Class

    Public Class Factory(Of T As InternalDBDocument)
        Inherits DBItemFactory(Of T)

        Protected Overrides Function _FactoryFunction(doc As DBItemMessages.DocumentInfo) As T
            ' T needs a constructor that takes one InternalObjectBase.
            Dim newObj As T = Activator.CreateInstance(GetType(T), CreateNewObject(doc.CurrentID.DefinitionID))
            newObj.CurrentID = doc.CurrentID
            newObj.SetDoc(doc)

            Return newObj

        End Function

        Public Overrides Function CreateFaultyItem(info As FaultInformation) As T
            Throw New NotImplementedException()
        End Function

        Public Shared ReadOnly Property [Default] As Factory(Of T)
            Get
                ' One instance per closed type T.
                If _Default Is Nothing Then _Default = New Factory(Of T)
                Return _Default
            End Get
        End Property

        Private Shared _Default As Factory(Of T)
    End Class

End Class
