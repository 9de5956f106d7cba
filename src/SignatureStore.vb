' Keeps signatures as PNG files in a per-user local application data folder, and turns raw images
' into transparent, trimmed signature bitmaps. Every file operation works from the Folder path.
' GetAll lists the saved files, Save writes a new one under a free name, and Delete removes one.
' RemoveBackground makes light pixels transparent. CropToContent trims by alpha, so it depends on
' transparency such as RemoveBackground produces, and ToPng encodes a bitmap into the bytes that
' Save accepts.
Imports System.IO

''' Een opgeslagen handtekening.
Public Class SavedSignature
    Public Property Name As String = ""
    Public Property FilePath As String = ""
End Class

''' <summary>
''' Opgeslagen handtekeningen in %localappdata%\TorteNix\Signatures.
''' Eén handtekening = één PNG-bestand.
''' </summary>
Public Module SignatureStore

    Public ReadOnly Property Folder As String
        Get
            ' The path is only computed here; Save creates the folder when it is missing.
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                "TorteNix", "Signatures")
        End Get
    End Property

    Public Function GetAll() As List(Of SavedSignature)
        Dim list As New List(Of SavedSignature)()
        ' Any IO error returns whatever was collected so far instead of throwing.
        Try
            If Not Directory.Exists(Folder) Then Return list
            ' Files are ordered oldest first by creation time. The display name is the file name,
            ' including any " (2)" suffix added by Save.
            For Each f In Directory.GetFiles(Folder, "*.png").OrderBy(Function(x) File.GetCreationTimeUtc(x))
                list.Add(New SavedSignature With {
                    .Name = Path.GetFileNameWithoutExtension(f),
                    .FilePath = f})
            Next
        Catch
        End Try
        Return list
    End Function

    ''' Bewaar PNG-bytes onder de opgegeven naam, retourneert het pad.
    Public Function Save(name As String, pngBytes() As Byte) As String
        Directory.CreateDirectory(Folder)
        Dim safe = MakeSafeName(name)
        Dim target = Path.Combine(Folder, safe & ".png")
        ' Existing files are never overwritten: if "Anna.png" exists, "Anna (2).png" is tried,
        ' then "Anna (3).png", and so on.
        Dim i = 2
        While File.Exists(target)
            target = Path.Combine(Folder, safe & " (" & i.ToString() & ").png")
            i += 1
        End While
        ' Write errors reach the caller, unlike in GetAll and Delete.
        File.WriteAllBytes(target, pngBytes)
        Return target
    End Function

    Public Sub Delete(signature As SavedSignature)
        Try
            ' A null signature or a missing file does nothing, and delete errors are swallowed.
            If signature IsNot Nothing AndAlso File.Exists(signature.FilePath) Then File.Delete(signature.FilePath)
        Catch
        End Try
    End Sub

    Private Function MakeSafeName(name As String) As String
        Dim s = If(name, "").Trim()
        For Each ch In Path.GetInvalidFileNameChars()
            s = s.Replace(ch, "_"c)
        Next
        ' If nothing is left after trimming, a default name from Localization.Pick is used.
        If s.Length = 0 Then s = Localization.Pick("Signature", "Handtekening")
        ' The 60-character cap applies after replacement, so the suffix Save adds comes on top of
        ' it.
        If s.Length > 60 Then s = s.Substring(0, 60)
        Return s
    End Function

    ''' Snij een bitmap bij tot het opaque gedeelte.
    Public Function CropToContent(source As Bitmap, Optional margin As Integer = 6) As Bitmap
        Dim w = source.Width, h = source.Height
        Dim rect = New Rectangle(0, 0, w, h)
        ' Locking as 32bppArgb gives a B, G, R, A byte order per pixel, so offset x*4+3 is alpha.
        ' Rows are addressed by stride because they may be padded.
        Dim data = source.LockBits(rect, Drawing.Imaging.ImageLockMode.ReadOnly,
                                   Drawing.Imaging.PixelFormat.Format32bppArgb)
        ' The minimums start past the maximums, so the first opaque pixel sets all four.
        Dim minX = w, minY = h, maxX = -1, maxY = -1
        Try
            Dim stride = data.Stride
            Dim buf(stride * h - 1) As Byte
            System.Runtime.InteropServices.Marshal.Copy(data.Scan0, buf, 0, buf.Length)
            For y = 0 To h - 1
                For x = 0 To w - 1
                    Dim a = buf(y * stride + x * 4 + 3)
                    ' Pixels with alpha of 16 or less count as background.
                    If a > 16 Then
                        If x < minX Then minX = x
                        If x > maxX Then maxX = x
                        If y < minY Then minY = y
                        If y > maxY Then maxY = y
                    End If
                Next
            Next
        Finally
            source.UnlockBits(data)
        End Try
        ' A fully transparent image yields Nothing, which callers must handle.
        If maxX < 0 Then Return Nothing
        ' With content at x 10..50, a margin of 6 and a width of 100, the crop spans x 4 up to 57
        ' (exclusive), clamped to the bitmap.
        Dim r = Rectangle.FromLTRB(Math.Max(0, minX - margin), Math.Max(0, minY - margin),
                                   Math.Min(w, maxX + margin + 1), Math.Min(h, maxY + margin + 1))
        Return source.Clone(r, Drawing.Imaging.PixelFormat.Format32bppArgb)
    End Function

    ''' Verwijder de lichte achtergrond en maak die transparant. We werken in een
    ''' kleinere schaal om het snel te houden. Drempel: luminantie waaronder pixels
    ''' donker genoeg zijn om tot de handtekening te behoren.
    Public Function RemoveBackground(source As Image, threshold As Integer) As Bitmap
        Const maxSide As Integer = 1600
        ' A 3200x1200 image gets scale 0.5 and becomes 1600x600. Smaller images keep scale 1.
        Dim scale = Math.Min(1.0, CDbl(maxSide) / Math.Max(1, CDbl(Math.Max(source.Width, source.Height))))
        Dim nw = Math.Max(1, CInt(source.Width * scale))
        Dim nh = Math.Max(1, CInt(source.Height * scale))

        Dim small As New Bitmap(nw, nh, Drawing.Imaging.PixelFormat.Format32bppArgb)
        Dim locked As Drawing.Imaging.BitmapData
        Using g = Drawing.Graphics.FromImage(small)
            ' The white fill turns transparent source areas into background, so they end up with
            ' alpha 0.
            g.Clear(Color.White)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            g.DrawImage(source, 0, 0, nw, nh)
        End Using

        locked = small.LockBits(New Rectangle(0, 0, nw, nh), Drawing.Imaging.ImageLockMode.ReadWrite,
                                Drawing.Imaging.PixelFormat.Format32bppArgb)
        Try
            Dim stride = locked.Stride
            Dim buf(stride * nh - 1) As Byte
            System.Runtime.InteropServices.Marshal.Copy(locked.Scan0, buf, 0, buf.Length)
            ' The threshold is clamped to 20..250.
            Dim thr = Math.Max(20, Math.Min(250, threshold))
            Dim feather = 40
            For i = 0 To buf.Length - 4 Step 4
                Dim b = CInt(buf(i))
                Dim g = CInt(buf(i + 1))
                Dim rr = CInt(buf(i + 2))
                ' The luminance uses integer weights 0.299, 0.587 and 0.114.
                Dim l = (rr * 299 + g * 587 + b * 114) \ 1000
                Dim alpha As Integer
                If l >= thr Then
                    alpha = 0
                ElseIf l <= thr - feather Then
                    alpha = 255
                Else
                    ' With thr 200, a luminance of 180 gives 255*20/40 = 127.5, which CInt rounds
                    ' to 128. A luminance of 160 or less is fully opaque.
                    alpha = CInt(255 * CDbl(thr - l) / CDbl(feather))
                End If
                ' Only alpha is rewritten; the colour channels stay as drawn.
                buf(i + 3) = CByte(alpha)
            Next
            ' The buffer must be copied back before UnlockBits, or the changes are lost.
            System.Runtime.InteropServices.Marshal.Copy(buf, 0, locked.Scan0, buf.Length)
        Finally
            small.UnlockBits(locked)
        End Try
        Return small
    End Function

    ''' Bewaar een bitmap als PNG-bytes.
    Public Function ToPng(bmp As Bitmap) As Byte()
        Using ms As New MemoryStream()
            ' The caller still owns and disposes bmp.
            bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
            Return ms.ToArray()
        End Using
    End Function

End Module
