Imports Windows.Media.Ocr

Public Class OcrTests

    <Fact>
    Public Async Function RecognizesTwoDrawnLinesWithTheirBoxes() As Task
        ' An English OCR language must be installed on the machine, otherwise the test stops at
        ' NotNull.
        Dim english = OcrEngine.AvailableRecognizerLanguages.FirstOrDefault(Function(l) l.LanguageTag.StartsWith("en"))
        Assert.NotNull(english)
        Dim engine = OcrEngine.TryCreateFromLanguage(english)

        Dim drawn As New List(Of RectangleF)()
        ' Two lines of 48-pixel text are drawn on white at known points. Each line's box comes
        ' from MeasureString, whose padding makes the box a little larger than the ink.
        Using page As New Bitmap(1400, 500)
            Using g = Graphics.FromImage(page), font As New Font(FontFamily.GenericSansSerif, 48, FontStyle.Regular, GraphicsUnit.Pixel)
                g.Clear(Color.White)
                For Each item In {Tuple.Create("HELLO WORLD", New PointF(60, 80)), Tuple.Create("GOOD MORNING", New PointF(300, 300))}
                    g.DrawString(item.Item1, font, Brushes.Black, item.Item2)
                    drawn.Add(New RectangleF(item.Item2, g.MeasureString(item.Item1, font)))
                Next
            End Using

            ' The main window hands a page image to the engine through RecognizeBitmapAsync.
            Dim result = Await DirectCast(Run(Nothing, "RecognizeBitmapAsync", engine, page), Task(Of OcrResult))

            Assert.Equal(2, result.Lines.Count)
            Assert.Equal({"HELLO", "WORLD"}, result.Lines(0).Words.Select(Function(w) w.Text))
            Assert.Equal({"GOOD", "MORNING"}, result.Lines(1).Words.Select(Function(w) w.Text))
            For i = 0 To 1
                For Each word In result.Lines(i).Words
                    ' Each word's box is in the bitmap's pixels. Its centre must fall inside the
                    ' box of the line at the same index, so the result's line order must match the
                    ' drawing order.
                    Dim centre As New PointF(CSng(word.BoundingRect.X + word.BoundingRect.Width / 2), CSng(word.BoundingRect.Y + word.BoundingRect.Height / 2))
                    Assert.True(drawn(i).Contains(centre), word.Text & " at " & centre.ToString())
                Next
            Next
            ' The first word lies to the left of the second, so words come in reading order.
            Assert.True(result.Lines(0).Words(0).BoundingRect.X < result.Lines(0).Words(1).BoundingRect.X)
        End Using
    End Function

End Class
