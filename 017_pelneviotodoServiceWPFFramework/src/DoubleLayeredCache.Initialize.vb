Imports pelnevio.Common.Utilities

''' <summary>
''' IOfflineCache.InitializeAsync of DoubleLayeredCache.
''' </summary>
Partial Public Class DoubleLayeredCache

    ''' <summary>
    ''' With a disk layer (Modes.Both) its file is opened now, so a cache that cannot be opened
    ''' is reported here (False, logged) and not at the first lookup. The other modes need nothing.
    ''' </summary>
    Public Function InitializeAsync() As Task(Of Boolean) Implements IOfflineCache(Of String).InitializeAsync
        If Mode <> Modes.Both Then Return Task.FromResult(True)
        Try
            Return Task.FromResult(DiskCache IsNot Nothing)
        Catch ex As Exception
            log.Warn(ex, "Could not open the local cache at " & _FilePath)
            Return Task.FromResult(False)
        End Try
    End Function

End Class
