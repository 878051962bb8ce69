''' <summary>
''' Carries view context and mode for selection; CustomTemplate compares only ViewContext.
''' </summary>
Public Class CustomTemplateSelectorContext
    Public Property ViewContext As Enumerations.ViewContexts
    Public Property ViewMode As Enumerations.ViewModes
End Class
