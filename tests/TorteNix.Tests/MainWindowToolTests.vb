Imports System.Windows.Forms

' Toolbox buttons, property controls and object menus of the main window, reached the way the
' window reaches them. Needs a screen (Xvfb under Mono).
Public Class MainWindowToolTests

    ' The window as Form1_Load builds it, with one empty page of its own.
    Friend Shared Function OpenWindow() As Form1
        Dim form As New Form1()
        form.Show()
        Application.DoEvents()
        DirectCast(GetValue(form, "editorManager"), EditorDocumentManager).Document.Pages.Add(New EditorPage With {.PageIndex = 0, .Width = 595, .Height = 842})
        Return form
    End Function

    Private Shared Sub AddObject(form As Form1, obj As EditorObject)
        DirectCast(GetValue(form, "editorManager"), EditorDocumentManager).AddObject(obj)
    End Sub

    <Fact>
    Public Sub ToolboxMeasureButtonAndItsGroupSelectTheMeasureTool()
        Dim form = OpenWindow()
        Try
            ' The measure buttons are hidden in the Measure group; its list clicks them like this.
            Run(form, "ClickToolButton", GetValue(form, "btnToolMeasureArea"))
            Assert.Equal("MeasureArea", GetValue(form, "currentEditorTool").ToString())
            Assert.Equal("Area", PdfPageView.MeasureMode)

            ' The group button now shows that tool and picks it again.
            form.btnToolSelect.PerformClick()
            Assert.Equal("", PdfPageView.MeasureMode)
            DirectCast(Run(form, "GroupButtonFor", "measure"), Button).PerformClick()
            Assert.Equal("MeasureArea", GetValue(form, "currentEditorTool").ToString())
        Finally
            ' The measure mode is shared by every page view in the process; Select clears it for
            ' the tests that follow.
            form.btnToolSelect.PerformClick()
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub LineWidthChangesTheSelectedLineThroughUndoAndOtherwiseTheToolDefault()
        Dim form = OpenWindow()
        Try
            Dim line As New LineObject With {.PageIndex = 0, .StartX = 10, .StartY = 10, .EndX = 200, .EndY = 100, .LineWidth = 2.0F, .LineColor = Color.Black}
            AddObject(form, line)
            Run(form, "ContinuousViewer_LineSelected", line)

            form.nudLineWidth.Value = 5D
            Assert.Equal(5.0F, line.LineWidth)
            form.tsbUndo.PerformClick()
            Assert.Equal(2.0F, line.LineWidth)

            ' With nothing selected the line tool's default changes and the line stays.
            Run(form, "ContinuousViewer_SelectionCleared")
            Run(form, "ClickToolButton", form.btnToolLine)
            form.nudLineWidth.Value = 4D
            Assert.Equal(4.0F, CSng(GetValue(form, "currentLineWidth")))
            Assert.Equal(2.0F, line.LineWidth)
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ClickOnEmptySpaceDeselectsTheImage()
        Dim form = OpenWindow()
        Try
            Dim image As New ImageObject With {.PageIndex = 0, .X = 10, .Y = 10}
            AddObject(form, image)
            Run(form, "ContinuousViewer_ImageSelected", image)
            Run(form, "ContinuousViewer_SelectionCleared")
            Assert.Null(GetValue(form, "selectedImage"))
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ArrowHeadControlsChangeTheSelectedArrow()
        Dim form = OpenWindow()
        Try
            Dim arrow As New FreeArrowObject With {.PageIndex = 0, .StartX = 10, .StartY = 10, .EndX = 200, .EndY = 100, .LineWidth = 2.0F, .HeadLength = 12.0F, .HeadWidth = 7.0F}
            AddObject(form, arrow)
            Run(form, "ContinuousViewer_FreeArrowSelected", arrow)

            form.nudArrowHeadLength.Value = 20D
            form.nudArrowHeadWidth.Value = 10D
            Assert.Equal(20.0F, arrow.HeadLength)
            Assert.Equal(10.0F, arrow.HeadWidth)

            ' The head style box finds the arrow in the document and redraws its page.
            DirectCast(GetValue(form, "cboArrowHeadStyle"), ComboBox).SelectedIndex = 1
            Assert.Equal(ArrowHeadStyle.OpenArrow, arrow.HeadStyle)

            form.tsbUndo.PerformClick()
            Assert.Equal(ArrowHeadStyle.ClosedArrow, arrow.HeadStyle)
            form.tsbUndo.PerformClick()
            Assert.Equal(7.0F, arrow.HeadWidth)
            Assert.Equal(20.0F, arrow.HeadLength)
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub StampMenuFillsWithThePresetsEachTimeItOpens()
        Dim form = OpenWindow()
        Try
            Dim tools = DirectCast(form.MainMenuStrip.Items(4), ToolStripMenuItem)
            Dim stamp = tools.DropDownItems.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = Localization.Tr("St&amp"))
            For pass = 1 To 2
                stamp.ShowDropDown()
                Dim texts = stamp.DropDownItems.OfType(Of ToolStripMenuItem)().Select(Function(i) i.Text).ToList()
                Assert.Equal(StampPreset.All.Select(Function(p) p.Text), texts.Take(StampPreset.All.Count))
                ' The presets, Custom Stamp and the subtitle switch, each once.
                Assert.Equal(StampPreset.All.Count + 2, texts.Count)
                stamp.HideDropDown()
            Next
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub DeletingTheSelectedLineFromItsMenuIsUndone()
        Dim form = OpenWindow()
        Try
            Dim manager = DirectCast(GetValue(form, "editorManager"), EditorDocumentManager)
            Dim line As New LineObject With {.PageIndex = 0, .StartX = 10, .StartY = 10, .EndX = 200, .EndY = 100, .LineWidth = 2.0F}
            AddObject(form, line)
            Run(form, "ContinuousViewer_LineSelected", line)

            ' Answers Yes to the delete confirmation.
            MainWindowShellTests.Answering(DialogResult.Yes, Sub() Run(form, "LineDeleteItem_Click", Nothing, EventArgs.Empty))
            Assert.Null(manager.FindObject(line.Id))

            form.tsbUndo.PerformClick()
            Assert.NotNull(manager.FindObject(line.Id))
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub RotatingAPageKeepsMarkupRectanglesUpright()
        ' A quarter turn swaps which corner is top-left; the markup rectangle must still have a
        ' positive size.
        Dim markup As New TextMarkupObject With {.PageIndex = 0, .Kind = "Highlight"}
        markup.Rects.Add(RectangleF.FromLTRB(10, 20, 110, 50))
        Run(Nothing, "RotateNewerObject90", markup, True, 595.0F, 842.0F)
        Assert.Equal(New RectangleF(20, 485, 30, 100), markup.Rects(0))
    End Sub

End Class
