' Abstract base for object definitions whose ToString puts "Objekt: " before the inherited text.
imports System.Xml.Serialization

Namespace Definition
Public MustInherit Class DefinitionObjectBase
    Inherits DefinitionWithItems

    Public Overrides Function ToString() As String
        Return "Objekt: " + MyBase.ToString
    End Function

End Class
End Namespace
