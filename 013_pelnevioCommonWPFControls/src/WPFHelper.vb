' Shared WPF helpers: turning XAML into a resource dictionary without throwing, returning a prefix
' of a cached text resource, saving a rendered visual as a PNG file, and an inheritable attached
' Boolean property. The string overload of the XAML parser passes into the stream overload, and
' the text cache is filled on first use.
Imports System.IO
Imports System.Windows
Imports System.Windows.Markup
Imports pelnevio.Common.Logging
Imports pelnevio.Common.Utilities

Public Class WPFHelper
    Private Shared ReadOnly log As New LogService(NLog.LogManager.GetCurrentClassLogger)

    ''' <summary>
    ''' The loaded object is converted to ResourceDictionary inside the Try, so a parse error and a
    ''' root of another type both give an empty dictionary with the error in caughtException. On
    ''' success caughtException is NoException, so callers can always test it.
    ''' </summary>
    Public Shared Function TryGetResourceDictionary(stream As Stream, Optional ByRef caughtException As FrameworkException = Nothing) As ResourceDictionary
        Try
            TryGetResourceDictionary = XamlReader.Load(stream)
            caughtException = FrameworkException.NoException
        Catch ex As Exception
            caughtException = New FrameworkException("Error while parsing XAML Dictionary", ex)
            TryGetResourceDictionary = New ResourceDictionary()
        End Try
    End Function

    Public Shared Function TryGetResourceDictionary(rawXAML As String, Optional ByRef caughtException As FrameworkException = Nothing) As ResourceDictionary
        Return TryGetResourceDictionary(rawXAML.GenerateStreamFromString, caughtException)
    End Function

    ''' <summary>
    ''' An empty string means not loaded yet, so an empty resource is read again on every call.
    ''' </summary>
    Private Shared _LoremIpsum As String = ""
    ''' <summary>
    ''' Returns the first characters of the text, or all of it when more are asked for; 0 gives an
    ''' empty string.
    ''' </summary>
    Public Shared Function LoremIpsum(characters As Integer) As String
        If _LoremIpsum = "" Then
            _LoadLoremIpsum()
        End If
        If characters > _LoremIpsum.Length Then
            LoremIpsum = _LoremIpsum
        Else
            LoremIpsum = Left(_LoremIpsum, characters)
        End If
    End Function
    Private Shared Sub _LoadLoremIpsum()
        Dim streamInfo As System.Windows.Resources.StreamResourceInfo
        streamInfo = Application.GetResourceStream(New Uri("pack://application:,,,/galroZa;component/lorem_ipsum.txt"))
        Using sr As StreamReader = New StreamReader(streamInfo.Stream)
            _LoremIpsum = sr.ReadToEnd
        End Using
    End Sub

    ''' <summary>
    ''' At 96 DPI, width and height are both pixels and device-independent units. Errors, including
    ''' file errors, are logged rather than thrown, and an existing file at path is overwritten.
    ''' </summary>
    Public Shared Sub ExportVisual(vis As System.Windows.Media.Visual, path As String, width As Integer, height As Integer)
        Try
            Dim bmp As New System.Windows.Media.Imaging.RenderTargetBitmap(width, height, 96, 96, System.Windows.Media.PixelFormats.Pbgra32)
            bmp.Render(vis)
            Dim png As New System.Windows.Media.Imaging.PngBitmapEncoder()
            png.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(bmp))
            Using stream As Stream = File.Create(path)
                png.Save(stream)
            End Using
        Catch ex As Exception
            log.Error(ex, "Error while Saving Visual")
        End Try
    End Sub

    ''' <summary>
    ''' With Inherits, a value set on a container reaches its descendants in the element tree unless
    ''' they set their own. The default is False.
    ''' </summary>
    Public Shared ReadOnly MakeReadOnlyProperty As DependencyProperty = DependencyProperty.RegisterAttached(
      "MakeReadOnly",
      GetType(Boolean),
      GetType(WPFHelper),
      New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.Inherits))

    Public Shared Function GetMakeReadOnly(element As DependencyObject) As Boolean
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        Return CBool(element.GetValue(MakeReadOnlyProperty))
    End Function

    Public Shared Sub SetMakeReadOnly(element As DependencyObject,
                                      value As Boolean)
        If element Is Nothing Then
            Throw New ArgumentNullException("element")
        End If
        element.SetValue(MakeReadOnlyProperty, value)
    End Sub


End Class
