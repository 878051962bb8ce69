' Base for tabs that show one service object. The definition comes from the root object. Content
' is handed out through a lazily created AsyncValue, and the tab's label and sort order are fixed
' at construction.
Imports pelnevio.Common.Utilities

Namespace ViewModel
Public MustInherit Class ViewTabWrapper
    Inherits ViewServiceModelBase

    Private WithEvents _ContentAsync As AsyncValue
    Public ReadOnly Property ContentAsync As AsyncValue
        Get
            ' The AsyncValue is created on first access, so the content load starts only when
            ' something binds to it.
            If _ContentAsync Is Nothing Then _ContentAsync = New AsyncValue(AddressOf GetModelAsync)
            Return _ContentAsync
        End Get
    End Property

    Protected Overridable Async Function GetModelAsync() As Task(Of Object)
        ' After a 10 ms delay, the stored object is returned unchanged; subclasses may override
        ' this to supply other content.
        Await Task.Delay(10)
        Return _ContentData
    End Function

    Public Overrides Function _GetDefinition() As Definition.DefinitionBase
        Return RootObject.Definition
    End Function

    Protected Overrides Function _PathSegment() As String
        Return "" 'ignore the display in ui for this element.
    End Function

    Protected _ContentData As ViewServiceObject

    ''' <summary>
    ''' The wrapped object is passed to the base as its first argument and also kept in _ContentData
    ''' for GetModelAsync.
    ''' </summary>
    Public Sub New(contentData As ViewServiceObject, Label As String, order As Integer)
        MyBase.New(contentData, Nothing)
        Me._ContentData = contentData
        Me._Label = Label
        Me._Order = order
    End Sub

    Private _Label As String
    Public ReadOnly Property Label As String
        Get
            Return _Label
        End Get
    End Property

    Protected _Order As Integer = 0
    Public ReadOnly Property Order As Integer
        Get
            Return _Order
        End Get
    End Property

    ''' <summary>
    ''' Does nothing, so the callback is never invoked for tabs.
    ''' </summary>
    Public Overrides Sub _GetConfirmation(subject As Object, callback As Common.IConfirmer.ConfirmationCallback)
        'no subordinates to confirm on
    End Sub

End Class
End Namespace
