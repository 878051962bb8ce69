''' <summary>
''' Text wrapper for the XML of a ProjectDefinition that keeps the typed definition at hand.
''' </summary>
Public Class DefinitionTextWrapper
    Inherits XMLServiceObjectTextWrapper

    Private _Definition As ProjectDefinition
    Private target As InternalObjectXMLBase

    Public ReadOnly Property Definition As ProjectDefinition
        Get
            Return _Definition
        End Get
    End Property

    Public Sub New(source As ProjectDefinition)
        MyBase.New(source)
        ' The same object is given to the base, so Update writes into this definition.
        _Definition = source
    End Sub
End Class
