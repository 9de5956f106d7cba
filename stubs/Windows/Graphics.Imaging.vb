' Stands in for Windows.Graphics.Imaging (WinRT): BitmapDecoder reads an image stream with
' System.Drawing (libgdiplus) and SoftwareBitmap holds the decoded pixels.
Imports Windows.Foundation
Imports Windows.Storage.Streams

Namespace Windows.Graphics.Imaging

    Public Enum BitmapPixelFormat
        Bgra8 = 87
    End Enum

    Public Enum BitmapAlphaMode
        Premultiplied = 0
    End Enum

    Public NotInheritable Class BitmapDecoder

        Private ReadOnly _stream As Global.System.IO.Stream

        Private Sub New(stream As Global.System.IO.Stream)
            _stream = stream
        End Sub

        Public Shared Function CreateAsync(stream As IRandomAccessStream) As IAsyncOperation(Of BitmapDecoder)
            Dim source = DirectCast(stream, StreamRandomAccessStream).Stream
            Return New TaskAsyncOperation(Of BitmapDecoder)(Task.FromResult(New BitmapDecoder(source)))
        End Function

        ''' <summary>Decodes the image into 32-bit BGRA pixels with premultiplied alpha.</summary>
        Public Function GetSoftwareBitmapAsync(pixelFormat As BitmapPixelFormat, alphaMode As BitmapAlphaMode) As IAsyncOperation(Of SoftwareBitmap)
            ' The pixelFormat and alphaMode arguments are ignored: this stub always gives
            ' premultiplied 32-bit pixels, while WinRT converts the image to the pixel format and
            ' alpha mode asked for.
            Return New TaskAsyncOperation(Of SoftwareBitmap)(Task.Run(
                Function()
                    Using decoded As New Global.System.Drawing.Bitmap(_stream)
                        Dim pixels As New Global.System.Drawing.Bitmap(decoded.Width, decoded.Height, Global.System.Drawing.Imaging.PixelFormat.Format32bppPArgb)
                        Using g = Global.System.Drawing.Graphics.FromImage(pixels)
                            g.DrawImage(decoded, New Global.System.Drawing.Rectangle(0, 0, decoded.Width, decoded.Height))
                        End Using
                        Return New SoftwareBitmap(pixels)
                    End Using
                End Function))
        End Function

    End Class

    Public NotInheritable Class SoftwareBitmap
        Implements IDisposable

        Friend ReadOnly Bitmap As Global.System.Drawing.Bitmap

        Friend Sub New(bitmap As Global.System.Drawing.Bitmap)
            Me.Bitmap = bitmap
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Bitmap.Dispose()
        End Sub

    End Class

End Namespace
