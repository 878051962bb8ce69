Imports System.IO
Imports System.Reflection

Namespace My.Resources

    ''' <summary>
    ''' The text resources of this part: name lists, one name a line, embedded from Resources\*.txt.
    ''' </summary>
    Friend Module Resources

        ''' <summary>
        ''' Reads the whole embedded file on every call; nothing is cached. The name must match
        ''' exactly, or no stream comes back and building the reader throws.
        ''' </summary>
        Private Function ReadText(name As String) As String
            Using stream = GetType(Resources).Assembly.GetManifestResourceStream($"pelnevio.todoService.Common.{name}.txt"),
                  reader As New StreamReader(stream)
                Return reader.ReadToEnd()
            End Using
        End Function

        Friend ReadOnly Property family_names As String
            Get
                Return ReadText(NameOf(family_names))
            End Get
        End Property

        Friend ReadOnly Property given_names_m As String
            Get
                Return ReadText(NameOf(given_names_m))
            End Get
        End Property

        Friend ReadOnly Property given_names_f As String
            Get
                Return ReadText(NameOf(given_names_f))
            End Get
        End Property

    End Module

End Namespace
