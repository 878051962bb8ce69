''' <summary>
''' Wraps a ProjectAccessPoint as editable XML text through the base text wrapper, and keeps the
''' typed source available as Definition.
''' </summary>
Public Class AccessPointTextWrapper
    Inherits XMLServiceObjectTextWrapper

    Private _Definition As ProjectAccessPoint
    Private target As InternalObjectXMLBase

    Public ReadOnly Property Definition As ProjectAccessPoint
        Get
            Return _Definition
        End Get
    End Property

    Public Sub New(source As ProjectAccessPoint)
        MyBase.New(source)
        _Definition = source
    End Sub
End Class
