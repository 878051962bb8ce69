Namespace ViewModel
Public MustInherit Class ViewTabWrapper

  Protected _ContentData As Object
  Public Sub New(contentData As Object, Label As String, order As Integer)
    _ContentData = contentData
    _Label = Label
    _Order = order
  End Sub

  Private _ContentAsync As pelnevio.Common.Utilities.AsyncValue
  ''' <summary>
  ''' Returns an AsyncValue which will be Set when the ModelAsync has finished loading
  ''' </summary>
  Public ReadOnly Property ContentAsync As pelnevio.Common.Utilities.AsyncValue
    Get
      ' Created on first read and reused afterwards, so GetModelAsync is handed to only one
      ' AsyncValue.
      If _ContentAsync Is Nothing Then
        _ContentAsync = New pelnevio.Common.Utilities.AsyncValue(AddressOf GetModelAsync)
      End If
      Return _ContentAsync
    End Get
  End Property

  Private _Label As String
  Public ReadOnly Property Label As String 'So das man es in der @class angeben kann
    Get
      Return _Label
    End Get
  End Property

  Protected _Order As Integer = 0
  ''' <summary>
  ''' Used by the Instance to order the TabWrappers
  ''' Default 0
  ''' </summary>
  Public ReadOnly Property Order As Integer
    Get
      Return _Order
    End Get
  End Property

  ''' <summary>
  ''' Subclasses override this to load their content. The base version returns the object given to
  ''' the constructor.
  ''' </summary>
  Protected Overridable Async Function GetModelAsync() As Task(Of Object)
    ' Because of the delay, the content always arrives asynchronously and never synchronously.
    Await Task.Delay(10)
    Return _ContentData
  End Function

End Class
End Namespace
