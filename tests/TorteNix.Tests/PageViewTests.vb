Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports TorteNix

Public Class PageViewTests
    <Fact>
    Public Sub ViewerShowsPagesZoomsReloadsAndSelectsAnObject()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
        PdfBuilder.Build(New NewPdfSettings With {.PageSizeName = "A4", .PageCount = 2}, path)
        Dim failures As New List(Of Exception)
        ' Exceptions raised on the UI thread while DoEvents pumps messages go to
        ' Application.ThreadException instead of failing the test. They are gathered here and must
        ' be empty at the end.
        Dim onThreadException As ThreadExceptionEventHandler = Sub(s, e) failures.Add(e.Exception)
        AddHandler Application.ThreadException, onThreadException
        Try
            Using renderer As New PdfiumRenderer(), form As New Form With {.ClientSize = New Size(900, 700)}
                Assert.True(renderer.Open(path))
                Dim manager As New EditorDocumentManager()
                manager.NewDocument(path, renderer)
                Dim viewer As New ContinuousPdfViewer With {.Dock = DockStyle.Fill}
                form.Controls.Add(viewer)
                form.Show()
                viewer.LoadDocument(renderer, manager)
                Application.DoEvents()

                ' Each page of the two-page document gets its own PdfPageView child of the viewer.
                Dim pages = viewer.Controls.OfType(Of PdfPageView)().ToList()
                Assert.Equal(2, pages.Count)
                Dim z = viewer.ZoomFactor
                ' A page view is the A4 page in points times the zoom, rounded up. At zoom 1 that
                ' is 596 by 842 pixels, and the check allows one pixel either way.
                Dim a4 As New Size(CInt(Math.Ceiling(595.28F * z)), CInt(Math.Ceiling(841.89F * z)))
                Assert.True(pages.All(Function(p) Math.Abs(p.Width - a4.Width) <= 1 AndAlso Math.Abs(p.Height - a4.Height) <= 1))

                ' Doubling the zoom around a point on the first page must also resize the second
                ' page. Rounding up at each zoom lets the doubled size drift by two pixels.
                viewer.ZoomAtPoint(z * 2, New Point(pages(0).Left + 20, pages(0).Top + 20))
                Application.DoEvents()
                Assert.InRange(pages(1).Width, a4.Width * 2 - 2, a4.Width * 2 + 2)
                Assert.InRange(pages(1).Height, a4.Height * 2 - 2, a4.Height * 2 + 2)
                ' The reload is begun before it is refreshed. The page views taken before the
                ' reload are still used below, so the click further down only works if they
                ' survive it.
                viewer.BeginDocumentReload()
                viewer.RefreshAfterDocumentReload(1)
                Application.DoEvents()

                ' A filled rectangle on the second page, clicked at its centre through that page's window.
                Dim rect As New RectangleObject With {.PageIndex = 1, .X = 100, .Y = 100, .Width = 200, .Height = 100, .FillEnabled = True}
                manager.AddObject(rect)
                Dim selected As RectangleObject = Nothing
                AddHandler viewer.RectangleSelected, Sub(r) selected = r
                z = viewer.ZoomFactor
                ' The rectangle's centre is at x 100 + 200 / 2 = 200 and y 100 + 100 / 2 = 150
                ' from the page bottom. Flipped to a top-left origin that is 841.89 - 150 =
                ' 691.89, and both are scaled by the zoom, e.g. (400, 1384) at zoom 2.
                Dim onPage As New Point(CInt(200 * z), CInt((841.89F - 150) * z))
                ' The page view's window covers only the visible part of the page, from its view offset on.
                Dim offset = CType(GetType(PdfPageView).GetField("_viewOffset", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(pages(1)), Point)
                Dim inWindow As New Point(onPage.X - offset.X, onPage.Y - offset.Y)
                ' OnMouseDown is not public, so a left click at the window-relative point is
                ' delivered through reflection.
                GetType(PdfPageView).GetMethod("OnMouseDown", BindingFlags.Instance Or BindingFlags.NonPublic).
                    Invoke(pages(1), {New MouseEventArgs(MouseButtons.Left, 1, inWindow.X, inWindow.Y, 0)})
                Assert.Same(rect, selected)
                Assert.Empty(failures)
            End Using
        Finally
            RemoveHandler Application.ThreadException, onThreadException
            ' The file is deleted only after the Using block has disposed the renderer.
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub ThumbnailOfAFarActivePageIsRenderedOnceTheRenderingWentIdle()
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pdf")
        ' Forty pages in a 400-pixel-high panel leave the last page far outside the visible
        ' thumbnails.
        PdfBuilder.Build(New NewPdfSettings With {.PageSizeName = "A4", .PageCount = 40}, path)
        Try
            Using renderer As New PdfiumRenderer(), form As New Form With {.ClientSize = New Size(200, 400)}
                Dim panel As New PageThumbnailPanel With {.Dock = DockStyle.Fill}
                form.Controls.Add(panel)
                form.Show()
                Assert.True(renderer.Open(path))
                Dim field = Function(name As String) GetType(PageThumbnailPanel).GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(panel)
                Dim timer = CType(field("_renderTimer"), System.Windows.Forms.Timer)
                ' Pumps messages until the render timer stops, giving up after 20 seconds so a
                ' timer that never stops cannot hang the test.
                Dim untilIdle = Sub()
                                    Dim deadline = Date.Now.AddSeconds(20)
                                    Do : Application.DoEvents() : Loop While timer.Enabled AndAlso Date.Now < deadline
                                End Sub
                panel.SetDocument(renderer)
                untilIdle()
                ' Index 39 is the last of the forty zero-based pages.
                panel.ActivePage = 39
                untilIdle()
                ' A bitmap stored under key 39 shows the far page was rendered after the first
                ' pass went idle.
                Assert.True(CType(field("_thumbnails"), Dictionary(Of Integer, Bitmap)).ContainsKey(39))
            End Using
        Finally
            IO.File.Delete(path)
        End Try
    End Sub

    <Fact>
    Public Sub UncheckingALayerUnchecksItsLabelAfterARebuild()
        Using form As New Form()
            Dim panel As New NavigationPanel With {.Dock = DockStyle.Fill}
            form.Controls.Add(panel)
            form.Show()
            ' The group has no key of its own; its two children and the top-level layer C carry
            ' keys 1 to 3.
            Dim group As New LayerItem With {.Name = "Group", .Children = New List(Of LayerItem) From {
                New LayerItem With {.Key = 1, .Name = "A"}, New LayerItem With {.Key = 2, .Name = "B"}}}
            Dim layers As New List(Of LayerItem) From {group, New LayerItem With {.Key = 3, .Name = "C"}}
            panel.SetLayers(layers)
            ' The rebuild frees the label's bold font, not the tree's own font that plain layers show.
            panel.SetLayers(layers)
            Dim tree = CType(GetType(NavigationPanel).GetField("layerTree", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(panel), TreeView)
            ' Unchecking child A while B stays checked must leave the group's node unchecked.
            tree.Nodes(0).Nodes(0).Checked = False
            Assert.False(tree.Nodes(0).Checked)
            ' The form's font must still be usable after the rebuild, showing the font the tree
            ' shares was not disposed.
            Assert.True(form.Font.Height > 0)
        End Using
    End Sub
End Class
