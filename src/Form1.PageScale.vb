' Handles page scale calibration and measurements for the document open in the form.
' ApplyPageScale swaps the scale object on one page or on all pages and can also rescale existing
' dimensions and measures. Redo and undo both run one shared replace routine, fed the after-state
' or the before-state. GetPageScale reads a page's scale. CreateExportMeasures copies measures
' with enough points for PDF export. CreateImportedMeasures rebuilds measures from JSON metadata
' held in PDF annotations, turns their text and replies into document comments, and records the
' source annotation keys in _pendingMarkupRemovalKeys.
Imports System.Text.Json

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    Private Sub ApplyPageScale(pageIndex As Integer, newScale As Single, newUnit As String, applyToExisting As Boolean, allPages As Boolean)

        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return
        End If

        Dim pages = editorManager.Document.Pages.ToList()
        ' A bad page index or a scale of zero or less returns before EnsureCanEdit runs, so
        ' nothing changes.
        If pageIndex < 0 OrElse pageIndex >= pages.Count OrElse newScale <= 0 Then
            Return
        End If

        If Not EnsureCanEdit("Changing dimensions") Then
            Return
        End If

        Dim targetPages As List(Of EditorPage)
        If allPages Then
            targetPages = pages
        Else
            targetPages = New List(Of EditorPage) From {pages(pageIndex)}
        End If

        Dim before As New List(Of PageScaleObject)()
        Dim beforeDimensions As New List(Of DimensionObject)()
        Dim beforeMeasures As New List(Of MeasureObject)()

        For Each page In targetPages
            ' Scale objects are cloned now because apply removes them. Dimensions and measures are
            ' kept as live references so the loops below can change them in place.
            before.AddRange(page.Objects.OfType(Of PageScaleObject)().Select(Function(x) x.Clone()))
            If applyToExisting Then
                beforeDimensions.AddRange(page.Objects.OfType(Of DimensionObject)())
                beforeMeasures.AddRange(page.Objects.OfType(Of MeasureObject)())
            End If
        Next

        Dim after As New List(Of PageScaleObject)()
        For Each page In targetPages
            ' Only the first scale object on a page lends its Id to the new one; pages without one
            ' get a fresh Guid.
            Dim existing = page.Objects.OfType(Of PageScaleObject)().FirstOrDefault()
            after.Add(New PageScaleObject() With {
                .Id = If(existing IsNot Nothing, existing.Id, Guid.NewGuid()),
                .PageIndex = page.PageIndex,
                .ScaleFactor = newScale,
                .Unit = newUnit
            })
        Next

        ' These clones must come before the loops below change the same objects, or the undo state
        ' would already carry the new scale and unit.
        Dim beforeDimensionsClone = beforeDimensions.Select(Function(x) x.Clone()).ToList()
        Dim beforeMeasuresClone = beforeMeasures.Select(Function(x) x.Clone()).ToList()

        For Each dimensionObj In beforeDimensions
            dimensionObj.ScaleFactor = newScale
            dimensionObj.Unit = newUnit
            dimensionObj.UpdateBounds()
        Next

        For Each measureObj In beforeMeasures
            measureObj.ScaleFactor = newScale
            measureObj.Unit = newUnit
            measureObj.UpdateBounds()
        Next

        ' Cloned after the change, these form the redo state; apply swaps the live objects for
        ' copies by Id.
        Dim afterDimensionsClone = beforeDimensions.Select(Function(x) x.Clone()).ToList()
        Dim afterMeasuresClone = beforeMeasures.Select(Function(x) x.Clone()).ToList()
        Dim pageIndexes = targetPages.Select(Function(x) x.PageIndex).ToList()

        Dim apply As Action(Of List(Of PageScaleObject), List(Of DimensionObject), List(Of MeasureObject)) = Sub(scaleState, dimensionState, measureState)
                ' Only the target pages lose their scale, and only the dimensions and measures the
                ' state holds are replaced; every other object stays.
                For Each page In editorManager.Document.Pages.Where(Function(x) pageIndexes.Contains(x.PageIndex))
                    ' Matching by Id removes whichever copy is on the page, whether it is the live
                    ' object or a clone from an earlier apply.
                    page.Objects.RemoveAll(Function(x) TypeOf x Is PageScaleObject OrElse dimensionState.Any(Function(d) d.Id = x.Id) OrElse measureState.Any(Function(m) m.Id = x.Id))
                Next
                For Each item In scaleState
                    ' Items whose page index no longer resolves to a page are skipped.
                    Dim page = editorManager.Document.GetPage(item.PageIndex)
                    If page IsNot Nothing Then
                        page.Objects.Add(item.Clone())
                    End If
                Next
                For Each item In dimensionState
                    Dim page = editorManager.Document.GetPage(item.PageIndex)
                    If page IsNot Nothing Then
                        page.Objects.Add(item.Clone())
                    End If
                Next
                For Each item In measureState
                    Dim page = editorManager.Document.GetPage(item.PageIndex)
                    If page IsNot Nothing Then
                        page.Objects.Add(item.Clone())
                    End If
                Next
                For Each index In pageIndexes
                    continuousViewer?.RefreshEditorObjects(index)
                Next
            End Sub

        ' The new state goes onto the pages here; the command below captures both states for undo
        ' and redo.
        apply(after, afterDimensionsClone, afterMeasuresClone)

        undoRedoManager?.Push(
            New DelegateEditorCommand(
                Localization.Pick("Calibrate scale", "Schaal kalibreren"),
                Sub()
                    apply(after, afterDimensionsClone, afterMeasuresClone)
                End Sub,
                Sub()
                    ' If a page had no scale object, before holds nothing for it, so undo leaves
                    ' that page unscaled instead of restoring a default.
                    apply(before, beforeDimensionsClone, beforeMeasuresClone)
                End Sub))

    End Sub

    Private Function GetPageScale(pageIndex As Integer) As PageScaleObject
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return Nothing
        End If
        Dim pages = editorManager.Document.Pages.ToList()
        If pageIndex < 0 OrElse pageIndex >= pages.Count Then
            Return Nothing
        End If
        ' Returns Nothing both for an invalid index and for a page with no scale object.
        Return pages(pageIndex).Objects.OfType(Of PageScaleObject)().FirstOrDefault()
    End Function

    Private Function CreateExportMeasures() As List(Of PdfExportMeasure)
        Dim measures As New List(Of PdfExportMeasure)()
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return measures
        End If

        For Each page In editorManager.Document.Pages
            For Each measureObj In page.Objects.OfType(Of MeasureObject)()
                ' A count measure needs one point; any other needs two. So a length measure with a
                ' single point is left out of the export.
                If measureObj.Points.Count >= If(measureObj.IsCount, 1, 2) Then
                    measures.Add(New PdfExportMeasure() With {
                        .PageIndex = measureObj.PageIndex,
                        .ObjectId = measureObj.Id,
                        .Measure = measureObj.Clone()
                    })
                End If
            Next
        Next
        Return measures
    End Function

    Private Function CreateImportedMeasures(annotationComments As Dictionary(Of String, PdfAnnotationComment)) As List(Of MeasureObject)
        Dim measures As New List(Of MeasureObject)()
        If annotationComments Is Nothing Then
            Return measures
        End If

        For Each ann In annotationComments.Values
            ' Internal annotations, and annotations without measure JSON, are not treated as
            ' measures.
            If ann.IsInternal OrElse String.IsNullOrEmpty(ann.QuataviaMeasureJson) Then Continue For

            Dim metadata As MeasureMetadata = Nothing
            Try
                ' Malformed JSON is caught and leaves metadata Nothing, so that annotation is
                ' skipped.
                metadata = JsonSerializer.Deserialize(Of MeasureMetadata)(ann.QuataviaMeasureJson)
            Catch ex As Exception
                metadata = Nothing
            End Try

            If metadata Is Nothing Then Continue For

            Dim measureObj As New MeasureObject() With {
                .PageIndex = ann.PageIndex
            }
            metadata.ApplyTo(measureObj)

            ' Uses the same point rule as the export, so a measure exported with too few points
            ' would not come back.
            If measureObj.Points.Count < If(measureObj.IsCount, 1, 2) Then Continue For

            ' When the annotation text equals the measure's own display text, it is the exported
            ' label and not a user comment. The comment is then left empty so the label is not
            ' stored twice.
            Dim commentText As String = If(String.Equals(ann.Contents, measureObj.DisplayText(), StringComparison.Ordinal), "", ann.Contents)

            Dim comment As New DocumentComment() With {
                .ObjectId = measureObj.Id,
                .Author = ann.Author,
                .Created = If(ann.Created = Nothing, DateTime.Now, ann.Created),
                .Modified = DateTime.Now,
                .CommentText = commentText
            }
            comment.Replies.AddRange(ann.Replies)
            ' Any comment already stored under this measure Id is overwritten.
            documentComments(measureObj.Id) = comment

            ' The annotation key and its related keys are stored in _pendingMarkupRemovalKeys, so
            ' the PDF markup is tracked apart from the rebuilt measure.
            _pendingMarkupRemovalKeys.Add(ann.Key)
            _pendingMarkupRemovalKeys.AddRange(ann.RelatedKeys)

            measures.Add(measureObj)
        Next

        Return measures
    End Function

End Class
