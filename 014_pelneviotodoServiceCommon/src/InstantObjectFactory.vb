Imports pelnevio.todoService.Definition

''' <summary>
''' Lets scripts (JS type TodoFactory) make object definitions on the fly: an InstantObject names
''' an object and its fields, and ToDefinition turns it into a DefinitionObject from which
''' DataModelProvider.CreateInstantServiceObject builds a service object.
''' </summary>
Public Class InstantObjectFactory

    Public Shared Function NewObject(id As String, label As String) As InstantObject
        Return New InstantObject(id, label)
    End Function

    Public Class InstantObject

        Private ReadOnly _Fields As New List(Of DefinitionFieldBase)

        Public Sub New(id As String, label As String)
            Me.ID = id
            Me.Label = label
        End Sub

        Public Property ID As String
        Public Property Label As String

        Public ReadOnly Property Fields As IEnumerable(Of DefinitionFieldBase)
            Get
                Return _Fields
            End Get
        End Property

        Private Function Add(field As DefinitionFieldBase, id As String, label As String) As InstantObject
            field.ID = id
            field.Label = label
            _Fields.Add(field)
            Return Me
        End Function

        Public Function AddText(id As String, label As String) As InstantObject
            Return Add(New DefinitionText, id, label)
        End Function

        Public Function AddInteger(id As String, label As String) As InstantObject
            Return Add(New DefinitionInteger, id, label)
        End Function

        Public Function AddFloat(id As String, label As String) As InstantObject
            Return Add(New DefinitionFloat, id, label)
        End Function

        Public Function AddDate(id As String, label As String) As InstantObject
            Return Add(New DefinitionDateTime, id, label)
        End Function

        ''' <summary>
        ''' A new definition each call, its fields joined to it as a loaded definition's are.
        ''' </summary>
        Public Function ToDefinition() As DefinitionObject
            Dim result As New DefinitionObject With {.ID = ID, .Label = Label}
            For Each f In _Fields
                result.Items.Add(f)
            Next
            result.Initialize().GetAwaiter().GetResult()
            Return result
        End Function

    End Class

End Class
