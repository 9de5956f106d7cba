' Runs Windows OCR on a GDI+ bitmap by saving it as an in-memory BMP, decoding that into a WinRT
' SoftwareBitmap and passing it to the supplied engine.
Option Strict On
Option Explicit On

Imports Windows.Media.Ocr
Imports Windows.Graphics.Imaging
Imports System.IO
Imports System.Buffers.Binary
Imports System.Security.Cryptography
Imports System.Text
Imports Microsoft.Win32.SafeHandles
Imports Windows.Storage.Streams
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class Form1
    Inherits Form

    Implements IMessageFilter


#Region "OCR snap bands"

    Private Shared Async Function RecognizeBitmapAsync(engine As OcrEngine, source As System.Drawing.Bitmap) As Task(Of OcrResult)
        Using mem As New MemoryStream()
            source.Save(mem, ImageFormat.Bmp)
            ' Rewinds after saving, since the decoder reads from the current position, which would
            ' otherwise be the stream's end.
            mem.Position = 0
            Dim decoder = Await BitmapDecoder.CreateAsync(mem.AsRandomAccessStream()).AsTask()
            ' Asks for 32-bit BGRA with premultiplied alpha, whatever pixel layout the saved BMP
            ' uses.
            Using bmp = Await decoder.GetSoftwareBitmapAsync(
                                BitmapPixelFormat.Bgra8,
                                BitmapAlphaMode.Premultiplied).AsTask()
                ' Recognition is awaited inside both Using blocks, so the stream and
                ' SoftwareBitmap are disposed only after OCR completes.
                Return Await engine.RecognizeAsync(bmp).AsTask()
            End Using
        End Using
    End Function

#End Region

End Class
