''' <summary>
''' Names the generator and script-view-model strings a custom template supplies.
''' </summary>
Public Interface ICustomTemplate

    Property AsyncGenerator As String
    Property DataContextGenerator As String


    Property ScriptViewModel As String

End Interface
