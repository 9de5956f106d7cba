Imports iTextSharp.text.pdf

' WinForms, pdfium and the process-wide language cache are shared: run the tests one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class CoreJobsTests

    ''' <summary>
    ''' Every call gives a new name (a GUID in its 32-digit form), so tests never share or overwrite
    ''' a file in the temp folder.
    ''' </summary>
    Private Shared Function TempPdf() As String
        Return Path.Combine(Path.GetTempPath(), "tortenix_" & Guid.NewGuid().ToString("N") & ".pdf")
    End Function

    <Fact>
    Public Sub NewPdfHasThePagesAndSizeAskedFor()
        Dim target = TempPdf()
        ' A5 portrait is 420 x 595 pt. In landscape the width and height swap, so page 2 (iText
        ' pages count from 1) should be 595 wide and 420 high.
        PdfBuilder.Build(New NewPdfSettings With {.PageSizeName = "A5", .Landscape = True, .PageCount = 3}, target)
        Dim reader As New PdfReader(target)
        Assert.Equal(3, reader.NumberOfPages)
        Dim size = reader.GetPageSizeWithRotation(2)
        Assert.Equal(595, CInt(size.Width))
        Assert.Equal(420, CInt(size.Height))
        reader.Close()
    End Sub

    <Fact>
    Public Sub EditorObjectsWrittenIntoAPdfAreReadBack()
        Dim source = TempPdf(), saved = TempPdf()
        PdfBuilder.Build(New NewPdfSettings With {.PageCount = 2}, source)
        Dim manager As New EditorDocumentManager()
        For i = 0 To 1
            ' Both managers get two A4-sized pages (595 x 842 pt) so that an object on page index
            ' 1 has a page to belong to.
            manager.Document.Pages.Add(New EditorPage With {.PageIndex = i, .Width = 595, .Height = 842})
        Next
        Dim rect As New RectangleObject With {.Id = Guid.NewGuid(), .PageIndex = 1, .X = 50, .Y = 60, .Width = 120, .Height = 40, .LineColor = Color.Red, .IsEllipse = True}
        manager.AddObject(rect)

        Dim store As New EditorMetadataStore()
        Dim reader As New PdfReader(source)
        Using fs As New FileStream(saved, FileMode.Create)
            Dim stamper As New PdfStamper(reader, fs)
            ' The editor objects are written into the stamped copy, and LoadFromPdf later reads
            ' them back into a second, empty manager.
            store.AddMetadataToStamper(stamper, manager)
            stamper.Close()
        End Using
        reader.Close()

        Dim loaded As New EditorDocumentManager()
        For i = 0 To 1
            loaded.Document.Pages.Add(New EditorPage With {.PageIndex = i, .Width = 595, .Height = 842})
        Next
        Assert.True(store.LoadFromPdf(saved, loaded))
        Dim back = Assert.IsType(Of RectangleObject)(loaded.FindObject(rect.Id))
        Assert.Equal(1, back.PageIndex)
        Assert.Equal(New RectangleF(50, 60, 120, 40), New RectangleF(back.X, back.Y, back.Width, back.Height))
        Assert.True(back.IsEllipse)
        ' Colours are compared by ToArgb because Color.Red is a known colour and Color.Equals also
        ' compares that state, so a colour rebuilt from the same ARGB value would not be equal.
        Assert.Equal(Color.Red.ToArgb(), back.LineColor.ToArgb())
    End Sub

    <Fact>
    Public Sub UndoAndRedoOfAnAddedRectangle()
        Dim manager As New EditorDocumentManager()
        manager.Document.Pages.Add(New EditorPage With {.PageIndex = 0, .Width = 595, .Height = 842})
        Dim rect As New RectangleObject With {.Id = Guid.NewGuid(), .Width = 10, .Height = 10}
        manager.AddObject(rect)
        Dim history As New UndoRedoManager()
        ' The rectangle is added to the manager before the command is pushed, and MarkSaved makes
        ' this the saved state.
        history.Push(New AddRectangleCommand(manager, rect, Nothing))
        history.MarkSaved()

        history.Undo()
        Assert.Null(manager.FindObject(rect.Id))
        ' Undo moves away from the saved state, so the history counts as modified, and redo
        ' becomes possible.
        Assert.True(history.IsModified)
        Assert.True(history.CanRedo)

        history.Redo()
        Assert.Same(rect, manager.FindObject(rect.Id))
        ' Redo returns to the saved state, so IsModified is False again, and it brings back the
        ' same object instance.
        Assert.False(history.IsModified)
    End Sub

    <Fact>
    Public Sub SecondExtensionLineRunsPastTheDimensionLine()
        ' The dimension line lies at y 20, between P1 (0,0) and P2 (100,30): P2's extension line
        ' goes up to it and 3 pt beyond.
        Dim g = DimensionGeometry.Calculate(New DimensionObject With {.P2X = 100, .P2Y = 30, .Offset = 20, .Orientation = DimensionObject.OrientationHorizontal})
        ' Going from y 30 to 20 is upward, so running 3 pt beyond ends at 20 − 3 = 17.
        Assert.Equal(17.0F, g.Ext2End.Y)
    End Sub

    <Fact>
    Public Sub ImportedImageWithDoOnTheNextLineIsLeftOutOfTheCleanPdf()
        Dim source = TempPdf(), withImage = TempPdf()
        PdfBuilder.Build(New NewPdfSettings With {.PageCount = 1}, source)
        Dim reader As New PdfReader(source)
        Using fs As New FileStream(withImage, FileMode.Create)
            Dim stamper As New PdfStamper(reader, fs)
            Dim page = reader.GetPageN(1), xObjects As New PdfDictionary()
            ' A 2 x 2 image with 3 components of 8 bits needs 2 × 2 × 3 = 12 bytes, and New
            ' Byte(11) has indices 0 to 11.
            Dim image As New PdfImage(iTextSharp.text.Image.GetInstance(2, 2, 3, 8, New Byte(11) {}), "", Nothing)
            xObjects.Put(New PdfName("Im1"), stamper.Writer.AddToBody(image).IndirectReference)
            page.GetAsDict(PdfName.Resources).Put(PdfName.Xobject, xObjects)
            ' The operand /Im1 and the Do operator are split by a line feed instead of a space,
            ' and the cm matrix draws the image 100 x 40 at (30, 40).
            Dim stream As New PdfStream(Text.Encoding.ASCII.GetBytes("q 100 0 0 40 30 40 cm /Im1" & vbLf & "Do Q"))
            ' This replaces the page's contents, so the image drawing is the only content on the
            ' page.
            page.Put(PdfName.Contents, New PdfArray(stamper.Writer.AddToBody(stream).IndirectReference))
            stamper.Close()
        End Using
        reader.Close()

        Dim importer As New PdfAnnotationImporter()
        importer.ImportImages(withImage)
        ' The test expects CreatePdfWithoutImportedAnnotations to return 1 for the image imported
        ' just before.
        Assert.Equal(1, importer.CreatePdfWithoutImportedAnnotations(withImage, TempPdf()))
    End Sub

    Private Shared Function Words(text As String) As List(Of DiffWord)
        ' Each word's Key equals its Text, so the diff compares the words themselves.
        Return text.Split(" "c).Select(Function(w) New DiffWord With {.Text = w, .Key = w}).ToList()
    End Function

    <Fact>
    Public Sub WordDiffGroupsTheChangedWords()
        Dim oldWords = Words("the quick brown fox jumps")
        Dim newWords = Words("the slow brown fox jumps high")
        Dim changes = TextDiff.GroupChanges(TextDiff.Compare(oldWords, newWords), oldWords, newWords)
        ' Replacing quick with slow is one change. Appending high is a second change with empty
        ' OldText, because nothing in the old text stands against it.
        Assert.Equal(2, changes.Count)
        Assert.Equal("quick", changes(0).OldText)
        Assert.Equal("slow", changes(0).NewText)
        Assert.Equal("", changes(1).OldText)
        Assert.Equal("high", changes(1).NewText)
    End Sub

    <Fact>
    Public Sub TrTranslatesOnlyInDutch()
        ' The private shared field _language is set by reflection to force a language without
        ' changing the machine's culture.
        Dim cache = GetType(Localization).GetField("_language", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        Try
            cache.SetValue(Nothing, "en")
            Assert.Equal("Open Comment", Localization.Tr("Open Comment"))
            cache.SetValue(Nothing, "nl")
            Assert.NotEqual("Open Comment", Localization.Tr("Open Comment"))
            ' A text with no Dutch entry comes back unchanged.
            Assert.Equal("no such key", Localization.Tr("no such key"))
        Finally
            ' Resetting to English in Finally keeps the forced Dutch from leaking into later
            ' tests.
            cache.SetValue(Nothing, "en")
        End Try
    End Sub
End Class
