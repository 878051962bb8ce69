Public Interface ICopySource
  ''' <summary>
  ''' The operation mode is passed in so the source can build content that fits it.
  ''' </summary>
  Function GetContent(operation As ClipboardOperation.OperationModes) As ClipboardContent
  ReadOnly Property ClipboardOption As ClipboardContent.ClipboardOptions
End Interface

Public Interface IPasteTarget
  ''' <summary>
  ''' Returns whether this target can take the given content.
  ''' </summary>
  Function AcceptContent(content As ClipboardContent) As Boolean
  ''' <summary>
  ''' Sets the content to this
  ''' </summary>
  ''' <param name="content">Content to set</param>
  ''' <returns>Mark if the original content shall be cleared</returns>
  Function SetContent(content As ClipboardContent) As Boolean
End Interface
