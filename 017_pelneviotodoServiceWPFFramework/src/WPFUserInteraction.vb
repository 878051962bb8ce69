Imports pelnevio.Common.Utilities
Imports pelnevio.Common.Utilities.FileHelper
Imports pelnevio.Common.Logging
Imports Scriban
Imports pelnevio.todoService.Common
Imports pelnevio.todoService.ServiceModel
Imports pelnevio.todoService.Common.FavoriteVerb
Imports pelnevio.todoService.Common.Tools
Imports pelnevio.todoService.Common.PackageProcessingBase
Imports pelnevio.todoService.FieldDefinitions
Imports pelnevio.todoService.WPFFramework.ViewModel
Imports pelnevio.todoService.Common.FieldDefValues
Imports pelnevio.todoService.Common.FieldDefinitions
Imports pelnevio.todoService.Common.CurrentApp

''' <summary>
''' Prompts are not supported here: every call throws NotImplementedException, so the callback
''' is never invoked.
''' </summary>
Public Class WPFUserInteraction
    Implements Common.IUserInteraction

    ''' <summary>
    ''' Any caller that relays a Question through the IUserInteraction interface gets the exception
    ''' at once, during the call itself, so such callers must catch NotImplementedException or use
    ''' another implementation.
    ''' </summary>
    Public Sub RelayUserMessage(message As Common.IUserInteraction.Question, callback As Common.IUserInteraction.InteractionCallbackDelegate) Implements Common.IUserInteraction.RelayUserMessage
        ' Neither argument is read before throwing, so a Nothing message or callback ends in this
        ' same exception, not an ArgumentNullException.
        Throw New NotImplementedException()
    End Sub
End Class
