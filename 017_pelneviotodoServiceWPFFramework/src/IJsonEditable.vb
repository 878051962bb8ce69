''' <summary>
''' Exposes an object's JSON source and accepts replacement JSON, reporting success.
''' </summary>
Public Interface IJsonEditable

    Property JsonSource As String
    Function SaveJson(newJSON As String) As Boolean

End Interface
