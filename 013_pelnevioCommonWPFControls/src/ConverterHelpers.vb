Namespace Global.pelnevio.Common.Resources

    ''' <summary>
    ''' Turns an image name into the Uri that image sources load. The images that ship with this
    ''' library lie in its Resources/Images folder.
    ''' </summary>
    Public NotInheritable Class ConverterHelpers

        Private Const IMAGE_FOLDER As String = "pack://application:,,,/galroZa;component/Resources/Images/"

        Private Sub New()
        End Sub

        ''' <summary>
        ''' An absolute Uri (pack, file or web) is taken as it is. A bare name is an image of this
        ''' library; without an extension it is a PNG. For example "drop" gives
        ''' pack://application:,,,/galroZa;component/Resources/Images/drop.png.
        ''' </summary>
        Public Shared Function StringToImageUriSource(value As String) As Uri
            Dim absolute As Uri = Nothing
            If Uri.TryCreate(value, UriKind.Absolute, absolute) Then
                Return absolute
            End If
            Dim name = value.TrimStart("/"c)
            If IO.Path.GetExtension(name) = "" Then
                name &= ".png"
            End If
            Return New Uri(IMAGE_FOLDER & name, UriKind.Absolute)
        End Function
    End Class
End Namespace
