' Renders text as a QR code bitmap with QRCoder, using error correction level Q and a resolution
' in pixels per module. The short overload draws black on white.
Imports System.Drawing
Imports QRCoder

Public Class QRGenerator

    Public Shared Function GetBitmapFromString(text As String, Optional resolution As Integer = 20) As Bitmap
        Return GetBitmapFromString(text, Color.Black, Color.White, resolution)
    End Function

    Public Shared Function GetBitmapFromString(text As String, dark_color As Color, light_color As Color, Optional resolution As Integer = 20) As Bitmap
        Dim bmp As Bitmap
        Using qrGenerator As New QRCodeGenerator()
            Dim qrCodeData As QRCodeData = qrGenerator.CreateQrCode(text, QRCodeGenerator.ECCLevel.Q)

            Using qrCode As New QRCode(qrCodeData)
                ' The final True draws the quiet zone. The bitmap outlives the disposed generator
                ' objects, and the caller must dispose it.
                bmp = qrCode.GetGraphic(resolution, dark_color, light_color, True)

            End Using
        End Using

        Return bmp

    End Function

End Class
