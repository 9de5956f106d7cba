Imports System.Windows.Forms
Imports iTextSharp.text.pdf
Imports PdfDocument = iTextSharp.text.Document

' View, Page, forms, comments and Help jobs on an open PDF, reached the way the main window
' reaches them. Needs a screen (Xvfb under Mono).
Public Class ViewPageHelpTests

    ' The window with path open; every message box on the way (a recovery offer) is cancelled.
    Friend Shared Function OpenWindow(path As String) As Form1
        Dim form As New Form1()
        ' Answering cancels any message box raised while the window is shown and the file is
        ' opened.
        MainWindowShellTests.Answering(DialogResult.Cancel, Sub()
                                                                form.Show()
                                                                ' Messages are pumped after showing and after
                                                                ' opening, so layout and queued work finish before
                                                                ' the test inspects the window.
                                                                Application.DoEvents()
                                                                Run(form, "OpenPdfFileCore", path)
                                                                Application.DoEvents()
                                                            End Sub)
        Return form
    End Function

    ' A one-page PDF; extra writes more onto it through the writer (fields, annotations).
    Friend Shared Function MakePdf(Optional extra As Action(Of PdfWriter) = Nothing) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "tortenix_v3_" & Guid.NewGuid().ToString("N") & ".pdf")
        Using stream As New FileStream(path, FileMode.Create)
            Dim doc As New PdfDocument(iTextSharp.text.PageSize.A4)
            Dim writer = PdfWriter.GetInstance(doc, stream)
            doc.Open()
            doc.Add(New iTextSharp.text.Paragraph("Page one"))
            ' extra runs while the document is still open, after the paragraph, so its fields and
            ' annotations land on page one. With Nothing, no extra content is written.
            extra?.Invoke(writer)
            doc.Close()
        End Using
        Return path
    End Function

    <Fact>
    Public Sub UndoOfRotatePageTurnsThePageBack()
        Dim form = OpenWindow(MakePdf())
        Try
            ' The rotation is checked on the file at the active path, so it must be written there
            ' and not only shown. Each reader is disposed before the next step so the file is not
            ' held open.
            form.tsbRotate.PerformClick()
            Using reader As New PdfReader(CStr(Run(form, "GetActivePdfPath")))
                Assert.Equal(90, reader.GetPageRotation(1))
            End Using
            form.tsbUndo.PerformClick()
            Using reader As New PdfReader(CStr(Run(form, "GetActivePdfPath")))
                ' Undo turns page one back from 90 to 0 degrees.
                Assert.Equal(0, reader.GetPageRotation(1))
            End Using
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub UndoAfterAnInsertedPageLeavesTheShiftedPagesAlone()
        Dim form = OpenWindow(MakePdf())
        Try
            form.tsbRotate.PerformClick()
            ' A blank page inserted before the rotated one shifts it to page two.
            Run(form, "InsertBlankPageInternal", 0, 0)
            ' Before the undo the file holds the blank page at 0 and the rotated page at 90. The
            ' checks require the undo to leave the shifted page at 90 and not to turn the new
            ' first page.
            form.tsbUndo.PerformClick()
            Using reader As New PdfReader(CStr(Run(form, "GetActivePdfPath")))
                Assert.Equal(0, reader.GetPageRotation(1))
                Assert.Equal(90, reader.GetPageRotation(2))
            End Using
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub EditedHeaderReplacesTheOldOneAndIsReadBackAfterReopening()
        Dim form = OpenWindow(MakePdf())
        Try
            ' The dialog opens with the document's own settings, here set just before.
            For Each header In {"ACME Report", "ACME Final"}
                ' The field is set before each run because the dialog starts from it. Answering OK
                ' writes first one header and then the other.
                GetType(Form1).GetField("documentHeaderFooter", Flags).SetValue(form, New HeaderFooterSettings With {.HeaderCenter = header})
                MainWindowShellTests.Answering(DialogResult.OK, Sub() Run(form, "AddHeaderFooter"))
            Next
            Dim saved = IO.Path.Combine(IO.Path.GetTempPath(), "tortenix_v3_" & Guid.NewGuid().ToString("N") & ".pdf")
            ' A copy is taken so that reopening reads a separate file.
            IO.File.Copy(CStr(Run(form, "GetActivePdfPath")), saved)
            Using reader As New PdfReader(saved)
                ' Page content holds strings in PDF literal form, in parentheses. The new header
                ' must appear and the old one must be gone.
                Dim content = Text.Encoding.ASCII.GetString(reader.GetPageContent(1))
                Assert.Contains("(ACME Final)", content)
                Assert.DoesNotContain("(ACME Report)", content)
            End Using
            Run(form, "OpenPdfFileCore", saved)
            ' Reopening and loading navigation must read the header settings back from the file
            ' into the field.
            Run(form, "LoadNavigation", False)
            Assert.Equal("ACME Final", DirectCast(GetValue(form, "documentHeaderFooter"), HeaderFooterSettings).HeaderCenter)
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub PdfWithACommentOpens()
        Dim path = MakePdf(Sub(writer)
                               ' A text annotation at 100..120 x 700..720 on page one.
                               Dim note = PdfAnnotation.CreateText(writer, New iTextSharp.text.Rectangle(100, 700, 120, 720), "Alice", "Check this", False, "Comment")
                               writer.AddAnnotation(note)
                           End Sub)
        Dim form = OpenWindow(path)
        Try
            ' The viewer shows the single page and the title starts with the file name, so the
            ' comment did not stop the opening.
            Assert.Equal(1, DirectCast(GetValue(form, "continuousViewer"), ContinuousPdfViewer).PageCount)
            Assert.StartsWith(IO.Path.GetFileName(path), form.Text)
        Finally
            form.Dispose()
        End Try
    End Sub

    ' A shown comments panel: comment a has no author and editable text, comment b is by Bob.
    Private Shared Function ShowComments(form As Form) As FlowLayoutPanel
        Dim panel As New CommentsPanel With {.Dock = DockStyle.Fill}
        form.Controls.Add(panel)
        form.Show()
        panel.SetItems(New List(Of CommentPanelItem) From {
            New CommentPanelItem With {.Key = "a", .Author = Nothing, .Text = "one", .CanEditText = True},
            New CommentPanelItem With {.Key = "b", .Author = "Bob", .Text = "two"}})
        ' The comment cards sit in the comments panel's one FlowLayoutPanel; Single fails if there
        ' are none or several.
        Return panel.Controls.OfType(Of FlowLayoutPanel)().Single()
    End Function

    <Fact>
    Public Sub SearchingCommentsPassesOverOneWithoutAuthor()
        Using form As New Form()
            Dim cards = ShowComments(form)
            Dim panel = DirectCast(cards.Parent, CommentsPanel)
            ' Setting the filter text applies it. "bob" must match Bob regardless of case, and
            ' comment a, whose author is Nothing, must be passed over without error.
            DirectCast(GetType(CommentsPanel).GetField("txtFilter", Flags).GetValue(panel), TextBox).Text = "bob"
            ' Only Bob's card stays.
            Assert.Single(cards.Controls.OfType(Of Panel)())
        End Using
    End Sub

    <Fact>
    Public Sub ReplyOnAnotherCommentMovesTheOpenEditorThere()
        Using form As New Form()
            Dim cards = ShowComments(form)
            ' Opens a text editor on card a, the first card.
            DirectCast(cards.Parent, CommentsPanel).BeginEditText("a")
            ' Reply is the first item of b's card menu (b's text is not editable).
            cards.Controls(1).ContextMenuStrip.Items(0).PerformClick()
            Application.DoEvents()
            ' Card a's editor is closed and the reply editor now sits on card b.
            Assert.Empty(cards.Controls(0).Controls.OfType(Of TextBox)())
            Assert.Single(cards.Controls(1).Controls.OfType(Of TextBox)())
        End Using
    End Sub

    <Fact>
    Public Sub FilledFormFieldIsDrawnOnThePage()
        Dim path = MakePdf(Sub(writer)
                               ' The field spans 100..300 x 700..730 in PDF space and carries the
                               ' value "WWWW" at 20 points.
                               Dim field As New TextField(writer, New iTextSharp.text.Rectangle(100, 700, 300, 730), "name") With {.Text = "WWWW", .FontSize = 20}
                               writer.AddAnnotation(field.GetTextField())
                           End Sub)
        Using renderer As New PdfiumRenderer()
            Assert.True(renderer.Open(path))
            Using page = renderer.RenderPage(0, 1.0F)
                ' The field spans x 100..300 and, from the top, y 112..142.
                Dim dark = 0
                ' Counts dark pixels over the field's 200 by 30 pixel area at zoom 1. More than 50
                ' means the value was drawn.
                For x = 100 To 299
                    For y = 112 To 141
                        If page.GetPixel(x, y).GetBrightness() < 0.5F Then dark += 1
                    Next
                Next
                Assert.True(dark > 50, "field value not drawn")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ChooseImageOpensTheFileDialog()
        Dim seen As New HashSet(Of Form)
        Using dlg As New SignatureForm()
            dlg.Show()
            ' The third tab holds the image choice.
            DirectCast(GetType(SignatureForm).GetField("tabs", Flags).GetValue(dlg), TabControl).SelectedIndex = 2
            Application.DoEvents()
            Dim choose = DirectCast(GetType(SignatureForm).GetField("btnLoad", Flags).GetValue(dlg), Button)
            ' Cancel closes the file dialog, and seen gathers the forms met while answering.
            MainWindowShellTests.Answering(DialogResult.Cancel, Sub() choose.PerformClick(), seen)
        End Using
        ' Exactly one form, the file dialog, was shown.
        Assert.Single(seen)
    End Sub

    <Fact>
    Public Sub PageSelectionDialogFitsItsContent()
        Using dlg As New PageSelectionForm("Delete Pages", "Delete", 3, 1, Nothing, False, "Language", {"English", "Dutch"}, 0)
            dlg.Show()
            Application.DoEvents()
            ' The height goes into the message so that a failure reports it.
            Assert.True(dlg.Height < 500, "dialog height " & dlg.Height)
        End Using
    End Sub

End Class
