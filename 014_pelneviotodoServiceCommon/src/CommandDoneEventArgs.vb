''' <summary>
''' Event arguments that carry one CommandResults value to handlers.
''' </summary>
Public Class CommandDoneEventArgs : Inherits EventArgs
    Public Property CommandResult As CommandResults
End Class
