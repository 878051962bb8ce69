Imports pelnevio.todoService.Common

Namespace ViewModel
    ' Members of Partial classes that their other parts use.

    Partial Public Class ViewSubObjectLibrary
        ''' <summary>
        ''' The grid properties (GetDataGridProperties) and the library's paths (LibraryPaths), built
        ''' on first read and cleared when the behaviours change.
        ''' </summary>
        Private _NewPaths As List(Of TodoDataGridItemProperty)
        Private _LibraryPaths As HashSet(Of PathInfo)
    End Class

    Partial Public MustInherit Class ViewScribanGeneratorBase(Of T As {ITextScriptable})
        ''' <summary>
        ''' The signed-in user's record, "_u" in the templates (filled by Init).
        ''' </summary>
        Protected Shared _UserObject As ViewServiceObject
    End Class

    Partial Public Class ViewArbitraryCustomerObject
        ''' <summary>
        ''' Drops the JSON text shown, so JsonSource reads the saved data again.
        ''' </summary>
        Public Sub RefreshJSON()
            _Json = ""
            RaisePropertyChanged(NameOf(JsonSource))
        End Sub
    End Class

    Partial Public Class ViewAttachment
        ''' <summary>
        ''' Fetches the attachment's local copy (DownloadCommand).
        ''' </summary>
        Private Function DownloadAsync() As Task
            Return Target.Fetch()
        End Function

        Private _Image As ImageSource

        ''' <summary>
        ''' The picture in the attachment's file (ImagePropertyViewer), read by ReadImage once
        ''' AttachmentLoadingInfoBase has fetched the file. Nothing until then, and when the file
        ''' holds no picture.
        ''' </summary>
        Public ReadOnly Property Image As ImageSource
            Get
                Return _Image
            End Get
        End Property

        Public ReadOnly Property ImageAvailable As Boolean
            Get
                Return Image IsNot Nothing
            End Get
        End Property

        Friend Sub ReadImage(fetchedPath As String)
            Try
                Dim picture As New BitmapImage
                picture.BeginInit()
                ' OnLoad reads the file at once and does not keep it open.
                picture.CacheOption = BitmapCacheOption.OnLoad
                picture.UriSource = New Uri(fetchedPath)
                picture.EndInit()
                picture.Freeze()
                _Image = picture
            Catch ex As Exception
                ' A file that is no picture leaves Image Nothing.
            End Try
            RaisePropertyChanged(NameOf(Image))
            RaisePropertyChanged(NameOf(ImageAvailable))
        End Sub
    End Class

    Partial Public Class WeightedChoiceList
        ''' <summary>
        ''' One entry per value choice of the field, without a weight; entries are compared by
        ''' value.
        ''' </summary>
        Private Sub New(definition As pelnevio.todoService.Definition.DefinitionIntegerMultiWeighted)
            MyBase.New(Function(c, v) c.Value = v)
            _Definition = definition
            For Each choice In DirectCast(definition, pelnevio.todoService.Definition.DefinitionFieldBase).Choices.Entries
                Add(New ViewSingleWeightedChoice(Me, choice, Nothing))
            Next
        End Sub
    End Class

    Partial Public Class ViewHistory
        ''' <summary>
        ''' The record whose earlier versions are listed.
        ''' </summary>
        Public Property Subject As ViewServiceObject
    End Class

    Partial Public Class ViewMultiMailGenerator(Of T As ITextScriptable)
        ''' <summary>
        ''' Logs the outcome of one sent mail and counts the mails that went out.
        ''' </summary>
        Private Sub SentEmailFeedback(fb As pelnevio.Common.WPFControls.ViewMultiMail(Of T).MailWrapper.MailSendFeedback)
            MailLog.Add(fb)
            If fb.Status = pelnevio.Common.WPFControls.ViewMultiMail(Of T).SendStati.Success Then
                _SentCount += 1
                RaisePropertyChanged(NameOf(SentCount))
            End If
        End Sub
    End Class
End Namespace
