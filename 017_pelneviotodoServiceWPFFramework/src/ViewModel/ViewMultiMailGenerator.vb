' Generates mails for several view objects. Each item and the user object are preloaded before
' generation. A non-null origin object is added to AdditionalObjects under the key _o.
Imports pelnevio.Common.Utilities
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.OutlookIntegration
Imports pelnevio.todoService.Common.ViewModel

Namespace ViewModel
    Public Class ViewMultiMailGenerator
        Inherits ViewMultiMailGenerator(Of ViewServiceObject)

        Public Sub New(ByVal sourceItems As IEnumerable(Of ViewServiceObject), ByVal originObject As Object)
            MyBase.New(sourceItems)
            If originObject IsNot Nothing Then Me.AdditionalObjects.Item("_o") = originObject
        End Sub

        Protected Overrides Async Function _PrepareItem(item As ViewServiceObject) As Task(Of Boolean)
            Dim f = Await item.PreloadAsync(False)

            ' An item counts as prepared only when its preload returns a count above zero; zero or
            ' less marks it as not prepared.
            Return f > 0
        End Function

        Protected Overrides Async Function _PrepareGeneral() As Task(Of Boolean)
            If _UserObject IsNot Nothing Then
                Await _UserObject.PreloadAsync(False)

            End If
            ' General preparation always succeeds. The user object is preloaded only when it is
            ' set.
            Return True
        End Function

    End Class
End Namespace
