' View model with no model whose confirmation hook does nothing, so the callback is never invoked.
Namespace ViewModel

    Public Class EmptyViewModel
        Inherits ViewModelBase

        Public Sub New()
            MyBase.New(Nothing)
        End Sub

        Public Overrides Sub _GetConfirmation(subject As Object, callback As IConfirmer.ConfirmationCallback)
        End Sub
    End Class

End Namespace
