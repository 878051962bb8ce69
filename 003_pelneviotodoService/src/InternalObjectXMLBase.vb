''' <summary>
''' Adds a raw XML body to the common stored-object base.
''' </summary>
Public MustInherit Class InternalObjectXMLBase
    Inherits InternalObjectBase

    <System.ComponentModel.Browsable(False)>
    Public Property XMLBody As String = ""

End Class
