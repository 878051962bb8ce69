' Renders the bound text as a QR code image for WPF. QRGenerator.GetBitmapFromString produces a
' System.Drawing bitmap, which CreateBitmapSourceFromBitmap encodes as PNG into a memory stream
' and decodes into a frozen WriteableBitmap. The GDI bitmap is disposed once the WPF copy exists,
' so nothing returned depends on it.
Imports System.Globalization
Imports System.Windows.Data
Imports pelnevio.todoService.Common

<ValueConversion(GetType(String), GetType(System.Windows.Media.Imaging.BitmapSource))>
Public Class StringToQRCodeConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim resultImage As Drawing.Bitmap
        Try
            ' Any failure in generation yields no image instead of an exception.
            resultImage = QRGenerator.GetBitmapFromString(CStr(value), 20)
        Catch ex As Exception
            Return Nothing
        End Try

        ' Using disposes the GDI bitmap after the conversion, which is possible because the
        ' returned image holds its own decoded pixels.
        Using resultImage
            Return CreateBitmapSourceFromBitmap(resultImage)
        End Using
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Convert System.Drawing.Bitmap to System.Windows.Media.Imaging.BitmapSource
    ''' </summary>
    Private Function ConvertBitmap(bitmap As Drawing.Bitmap) As System.Windows.Media.Imaging.BitmapSource
        ' LockBits exposes the pixel buffer so that BitmapSource.Create can copy stride × height
        ' bytes from Scan0. UnlockBits must follow only after that copy has been made.
        Dim data As System.Drawing.Imaging.BitmapData =
            bitmap.LockBits(New Drawing.Rectangle(0, 0, bitmap.Width, bitmap.Height),
                            System.Drawing.Imaging.ImageLockMode.ReadOnly,
                            bitmap.PixelFormat)

        Dim result As System.Windows.Media.Imaging.BitmapSource = System.Windows.Media.Imaging.BitmapSource.Create(
            data.Width,
            data.Height,
            bitmap.HorizontalResolution,
            bitmap.VerticalResolution,
            System.Windows.Media.PixelFormats.Bgr24, Nothing,
            data.Scan0,
            data.Stride * data.Height,
            data.Stride)

        bitmap.UnlockBits(data)
        Return result
    End Function

    Public Shared Function CreateBitmapSourceFromBitmap(bitmap As Drawing.Bitmap) As System.Windows.Media.Imaging.BitmapSource
        If bitmap Is Nothing Then
            Throw New ArgumentNullException("bitmap")
        End If

        ' The PNG route runs only when the application has a dispatcher; otherwise the result is
        ' Nothing.
        If System.Windows.Application.Current.Dispatcher Is Nothing Then
            Return Nothing
        Else
            Try
                ' Encoding as PNG and decoding again moves the pixels into WPF through a standard
                ' file format.
                Using stream = New IO.MemoryStream()
                    bitmap.Save(stream, Drawing.Imaging.ImageFormat.Png)

                    ' The stream must be rewound to 0 after saving, or the decoder would start
                    ' reading at its end.
                    stream.Seek(0, IO.SeekOrigin.[Begin])

                    Return CreateBitmapSourceFromBitmap(stream)
                End Using
            Catch ex As Exception
                ' Any save or decode failure gives no image rather than an exception.
                Return Nothing
            End Try
        End If

    End Function

    Private Shared Function CreateBitmapSourceFromBitmap(stream As IO.Stream) As System.Windows.Media.Imaging.BitmapSource
        ' OnLoad reads the whole image immediately. This is required because the caller's Using
        ' block disposes the stream as soon as this method returns.
        Dim decoder = System.Windows.Media.Imaging.BitmapDecoder.Create(stream,
            System.Windows.Media.Imaging.BitmapCreateOptions.PreservePixelFormat,
            System.Windows.Media.Imaging.BitmapCacheOption.OnLoad)

        Dim wb As New System.Windows.Media.Imaging.WriteableBitmap(
            decoder.Frames.Single())
        ' Freezing makes the bitmap read-only so it can be used from threads other than the one
        ' that created it.
        wb.Freeze()

        Return wb
    End Function

End Class
