''' <summary>
''' What an ICopySource hands to the clipboard; an IPasteTarget takes it back through Content.
''' </summary>
Public MustInherit Class ClipboardContent

    ''' <summary>
    ''' The operations a copy source offers.
    ''' </summary>
    <Flags>
    Public Enum ClipboardOptions
        None = 0
        Copy = 1
        Cut = 2
        Both = 3
    End Enum

    Public ReadOnly Property Content As Object
        Get
            Return _GetContentObject()
        End Get
    End Property

    Protected MustOverride Function _GetContentObject() As Object

End Class

''' <summary>
''' Content of type T, read from the source when the content is made (loadNow) or when it is first
''' asked for, and kept from then on.
''' </summary>
Public MustInherit Class ClipboardContent(Of T)
    Inherits ClipboardContent

    Private _Content As T
    Private _Loaded As Boolean

    Public Sub New(loadNow As Boolean)
        If loadNow Then Load()
    End Sub

    Private Sub Load()
        _Content = _GetContent()
        _Loaded = True
    End Sub

    Protected MustOverride Function _GetContent() As T

    Public Overloads ReadOnly Property Content As T
        Get
            If Not _Loaded Then Load()
            Return _Content
        End Get
    End Property

    Protected Overrides Function _GetContentObject() As Object
        Return Content
    End Function

End Class

Public Class ClipboardOperation

    Public Enum OperationModes
        Copy
        Cut
    End Enum

End Class
