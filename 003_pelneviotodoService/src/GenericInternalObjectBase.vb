''' <summary>
''' Abstract base that uses each concrete subclass's full type name as its definition ID.
''' </summary>
Public MustInherit Class GenericInternalObjectBase
    Inherits GenericObjectBase

    Protected Sub New()
        MyBase.New()

    End Sub

    Friend Overrides Function GetDefinitionID() As String
        ' GetType returns the runtime subclass, so derived types never share this base's name.
        Return Me.GetType().FullName
    End Function

End Class
