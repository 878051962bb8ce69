Namespace My.Resources

    ''' <summary>
    ''' The texts in Resources/Strings.resx (search result counts, search box watermark), read by
    ''' LocalizationProvider.
    ''' </summary>
    Friend Module Strings

        Private _ResourceManager As Global.System.Resources.ResourceManager

        Friend ReadOnly Property ResourceManager As Global.System.Resources.ResourceManager
            Get
                If _ResourceManager Is Nothing Then
                    _ResourceManager = New Global.System.Resources.ResourceManager("pelnevio.Common.WPFControls.Strings", GetType(Strings).Assembly)
                End If
                Return _ResourceManager
            End Get
        End Property
    End Module
End Namespace
