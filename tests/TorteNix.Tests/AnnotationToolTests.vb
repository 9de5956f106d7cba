Imports System.Windows.Forms

' Annotation and measure jobs of the main window, run by use. Needs a screen (Xvfb under Mono).
Public Class AnnotationToolTests

    <Fact>
    Public Sub UndoOfAnAddedMeasureRemovesItAndRedoBringsItBack()
        Dim form = MainWindowToolTests.OpenWindow()
        Try
            Dim manager = DirectCast(GetValue(form, "editorManager"), EditorDocumentManager)

            ' The measure is a two-point length on page 0. Asserting exactly one MeasureObject
            ' makes each undo and redo show up as the count going 1, then 0, then 1.
            Run(form, "CreateMeasure", 0, "Length", New List(Of PointF) From {New PointF(10, 10), New PointF(110, 10)})
            Assert.Single(manager.Document.Pages(0).Objects.OfType(Of MeasureObject)())

            form.tsbUndo.PerformClick()
            Assert.Empty(manager.Document.Pages(0).Objects.OfType(Of MeasureObject)())
            form.tsbRedo.PerformClick()
            Assert.Single(manager.Document.Pages(0).Objects.OfType(Of MeasureObject)())
        Finally
            ' Disposing in Finally closes the window even when an assertion fails, so the next
            ' test, which also opens a window, starts clean.
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub CalibratingOnePageKeepsTheMeasuresOfOtherPages()
        Dim form = MainWindowToolTests.OpenWindow()
        Try
            Dim manager = DirectCast(GetValue(form, "editorManager"), EditorDocumentManager)
            ' A second page is added so that the measure (page 0) and the calibration (page 1) lie
            ' on different pages.
            manager.Document.Pages.Add(New EditorPage With {.PageIndex = 1, .Width = 595, .Height = 842})
            Run(form, "CreateMeasure", 0, "Length", New List(Of PointF) From {New PointF(10, 10), New PointF(110, 10)})

            ' Calibrating page 1 must add one PageScaleObject there and leave page 0's length
            ' measure in place, not remove or replace it.
            Run(form, "ApplyPageScale", 1, 30.0F, "mm", False, False)
            Assert.Single(manager.Document.Pages(0).Objects.OfType(Of MeasureObject)())
            Assert.Single(manager.Document.Pages(1).Objects.OfType(Of PageScaleObject)())
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ANotePlacedRightOfThePageMiddleEndsThirtyPointsLeftOfTheClick()
        Dim form = ViewPageHelpTests.OpenWindow(ViewPageHelpTests.MakePdf())
        Try
            Run(form, "ClickToolButton", form.btnToolNote)
            ' The click is given in viewer pixels, so page points are scaled by the viewer's zoom
            ' factor.
            Dim zoom = DirectCast(GetValue(form, "continuousViewer"), ContinuousPdfViewer).ZoomFactor
            ' A click at about x = 450 pt on the 595 pt wide page; the note dialog is answered OK.
            Dim click As New Point(CInt(450 * zoom), CInt(300 * zoom))
            MainWindowShellTests.Answering(DialogResult.OK, Sub() Run(form, "ContinuousViewer_PagePointClicked", 0, click))
            Dim note = DirectCast(GetValue(form, "editorManager"), EditorDocumentManager).Document.Pages(0).Objects.OfType(Of NoteObject)().Single()
            ' The note's right edge must lie on the page and at least 30 pt left of the click.
            ' click.X / zoom turns the rounded pixel click back into points, so CInt rounding
            ' cannot fail the test. At zoom 1 the click is x = 450 and the right edge must be at
            ' most 420.01.
            Assert.InRange(note.X + note.Width, 0F, click.X / zoom - 30 + 0.01F)
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub ASecondCountNameGetsItsOwnPaletteColour()
        Dim form = MainWindowToolTests.OpenWindow()
        Try
            Dim page = DirectCast(GetValue(form, "editorManager"), EditorDocumentManager).Document.Pages(0)
            ' A first count "Door", with the style the count tool gives it.
            Dim door = DirectCast(Run(form, "GetMeasureDefaults", "Count"), MeasureObject)
            door.Description = "Door"
            door.Points.Add(New PointF(10, 10))
            page.Objects.Add(door)
            ' The count dialog is answered with a new name.
            Using timer As New Timer With {.Interval = 100}
                AddHandler timer.Tick, Sub()
                                           ' The open forms are copied with ToList because closing
                                           ' a dialog while enumerating could change
                                           ' Application.OpenForms.
                                           For Each dlg In Application.OpenForms.OfType(Of CountNameForm)().ToList()
                                               dlg.ActiveControl.Text = "Window"
                                               dlg.DialogResult = DialogResult.OK
                                           Next
                                       End Sub
                timer.Start()
                Run(form, "CreateMeasure", 0, "Count", New List(Of PointF) From {New PointF(50, 50)})
            End Using
            ' Single also checks that exactly one count named Window was created.
            Dim window = page.Objects.OfType(Of MeasureObject)().Single(Function(m) m.Description = "Window")
            Assert.NotEqual(door.LineColor, window.LineColor)
        Finally
            form.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub SimplifyingALabelTextRemovesTheMeasuresAndMarkupsThatCarryIt()
        Dim form = MainWindowToolTests.OpenWindow()
        Try
            Dim manager = DirectCast(GetValue(form, "editorManager"), EditorDocumentManager)
            Dim page = manager.Document.Pages(0)
            Dim wall As New MeasureObject With {.PageIndex = 0, .Description = "Wall"}
            Dim door As New MeasureObject With {.PageIndex = 0, .Description = "Door"}
            Dim marked As New TextMarkupObject With {.PageIndex = 0, .Kind = "Highlight", .Comment = "Wall"}
            page.Objects.AddRange(New EditorObject() {wall, door, marked})
            ' The nested FilterState type is built by reflection for the document and page 0,
            ' because Form1 does not expose it.
            Dim state = Activator.CreateInstance(GetType(Form1).GetNestedType("FilterState", Flags), manager.Document, 0)

            ' The measure text " wall" and the markup text "Wall " have stray spaces and a
            ' different case, yet the Wall measure and the markup commented Wall must both go.
            ' Only the Door measure may be left.
            Run(form, "SimplifyMeasures", state, page.Objects.OfType(Of MeasureObject)().ToList(), " wall")
            Run(form, "SimplifyTexts", state, page.Objects.OfType(Of TextMarkupObject)().ToList(), "Wall ")
            Assert.Same(door, page.Objects.Single())
            form.tsbUndo.PerformClick()
            ' Two undos restore all three objects, so each simplify call must be one undo step of
            ' its own.
            form.tsbUndo.PerformClick()
            Assert.Equal(3, page.Objects.Count)
        Finally
            form.Dispose()
        End Try
    End Sub

End Class
