' Removes labelled measurements and text markups in bulk, changes markup colors, swaps page label
' layers and toggles line snapping, recording every edit except the snap toggle on the undo/redo
' manager. Each editing method builds DelegateCommand pairs whose undo and redo lambdas capture
' the affected objects. The bulk removals wrap one command per matched object into a single
' compound command, so one undo reverts the whole batch. Afterwards the form title and the
' comments list are refreshed. ChangeLabelFilter applies its new state right after pushing,
' whereas ChangeTextMarkupColor only pushes the command.
Partial Public Class Form1
    Inherits Form

#Region "Measurement labels"

    ''' <summary>
    ''' Removes the measures whose trimmed description equals the trimmed text, ignoring case.
    ''' Matches on the current page take priority; only when the given list has none on that page
    ''' does the match extend to every page.
    ''' </summary>
    Private Sub SimplifyMeasures(state As FilterState, measures As IEnumerable(Of MeasureObject), text As String)
        If text <> "" Then
            text = text.Trim
        End If

        ' Current-page match. The text <> "" guard means an empty or blank-to-empty search never
        ' matches anything.
        Dim predA As Func(Of MeasureObject, Boolean) =
            Function(c)
                Return c.PageIndex = state.CurrentPage AndAlso text <> "" AndAlso String.Equals(If(c.Description, "").Trim, text, StringComparison.OrdinalIgnoreCase)
            End Function

        ' Any-page match with the same empty-text guard.
        Dim predB As Func(Of MeasureObject, Boolean) =
            Function(c)
                Return text <> "" AndAlso String.Equals(If(c.Description, "").Trim, text, StringComparison.OrdinalIgnoreCase)
            End Function

        ' Example: with text "Wall" and matching measures on pages 2 and 5 while page 5 is
        ' current, check becomes True and only the page 5 measure is matched.
        Dim check As Boolean = False
        If text <> "" Then
            check = measures.Any(predA)
        End If

        Dim cmds As New List(Of DelegateCommand)
        ' The matched list is materialized here, before any removal or description change, so
        ' later steps can still refer to the same objects.
        Dim matched = measures.Where(If(check, predA, predB)).ToList()
        For Each cmt In matched
            Dim redoAction As DelegateCommand.ExecuteDelegate =
                Sub()
                    RemoveMeasureInternal(cmt)
                End Sub

            Dim undoAction As DelegateCommand.ExecuteDelegate =
                Sub()
                    AddMeasureInternal(cmt)
                End Sub

            cmds.Add(New DelegateCommand(undoAction, redoAction))
        Next

        If cmds.Any Then
            ' The live removal queries the filter state rather than the measures argument,
            ' choosing current-page or all-document scope in the same way.
            If state.Measures.OfType(Of MeasureObject).Any(predA) Then
                For Each measureObject In state.Measures.OfType(Of MeasureObject).Where(predA)
                    RemoveMeasureInternal(measureObject)
                Next
            Else
                ' GetDocumentValues yields one list per document state, and SelectMany flattens
                ' them into a single sequence to remove.
                For Each measureObject In state.GetDocumentValues(Function(s) s.Measures.OfType(Of MeasureObject).Where(predB).ToList()).SelectMany(Function(k) k)
                    RemoveMeasureInternal(measureObject)
                Next
            End If

            ' The descriptions are cleared only now, as the removal above matches on them.
            For Each cmt In matched
                cmt.Description = ""
            Next
            ' Nothing is pushed when nothing matched, so an empty search leaves the undo history
            ' unchanged.
            undoRedoManager?.Push(New DelegateCommand(cmds))
        End If

        Me.UpdateFormTitle()
        Me.ScheduleCommentsRefresh()
    End Sub

#End Region

    ''' <summary>
    ''' Undo and redo each set the color and refresh only that markup's page.
    ''' </summary>
    Private Sub ChangeTextMarkupColor(markup As TextMarkupObject, newColor As Color)
        Dim oldColor = markup.MarkupColor

        Dim redoAction As DelegateCommand.ExecuteDelegate =
            Sub()
                markup.MarkupColor = newColor
                Me.continuousViewer?.RefreshEditorObjects(markup.PageIndex)
            End Sub

        Dim undoAction As DelegateCommand.ExecuteDelegate =
            Sub()
                markup.MarkupColor = oldColor
                Me.continuousViewer?.RefreshEditorObjects(markup.PageIndex)
            End Sub

        Me.undoRedoManager?.Push(New DelegateCommand(undoAction, redoAction))
    End Sub

    ''' <summary>
    ''' Mirrors SimplifyMeasures for text markups, but the predicates have no empty-text guard. With
    ''' empty text, check stays False and predB matches every markup whose comment is null or
    ''' whitespace.
    ''' </summary>
    Private Sub SimplifyTexts(state As FilterState, texts As IEnumerable(Of TextMarkupObject), text As String)
        If text <> "" Then
            text = text.Trim
        End If

        ' Current-page match on the trimmed comment, ignoring case.
        Dim predA As Func(Of TextMarkupObject, Boolean) =
            Function(c)
                Return c.PageIndex = state.CurrentPage AndAlso String.Equals(If(c.Comment, "").Trim, text, StringComparison.OrdinalIgnoreCase)
            End Function

        Dim predB As Func(Of TextMarkupObject, Boolean) =
            Function(c)
                Return String.Equals(If(c.Comment, "").Trim, text, StringComparison.OrdinalIgnoreCase)
            End Function

        Dim check As Boolean = False
        If text <> "" Then
            check = texts.Any(predA)
        End If

        Dim cmds As New List(Of DelegateCommand)
        Dim matched = texts.Where(If(check, predA, predB)).ToList()
        For Each cmt In matched
            Dim redoAction As DelegateCommand.ExecuteDelegate =
                Sub()
                    RemoveMarkupInternal(cmt)
                End Sub

            Dim undoAction As DelegateCommand.ExecuteDelegate =
                Sub()
                    AddMarkupInternal(cmt)
                End Sub

            cmds.Add(New DelegateCommand(undoAction, redoAction))
        Next

        If cmds.Any Then
            If state.TextMarkups.Any(predA) Then
                For Each textMarkupObject In state.TextMarkups.Where(predA)
                    RemoveMarkupInternal(textMarkupObject)
                Next
            Else
                For Each textMarkupObject In state.GetDocumentValues(Function(s) s.TextMarkups.Where(predB).ToList()).SelectMany(Function(k) k)
                    RemoveMarkupInternal(textMarkupObject)
                Next
            End If
            ' The comments are cleared only now, as the removal above matches on them.
            For Each cmt In matched
                cmt.Comment = ""
            Next
            undoRedoManager?.Push(New DelegateCommand(cmds))
        End If

        Me.UpdateFormTitle()
        Me.ScheduleCommentsRefresh()
    End Sub

#Region "Page label layers"

    ''' <summary>
    ''' The old and new state lists are snapshots. Dimensions and measures are restored by position,
    ''' so dimStates(i) and measureStates(m) must line up with dimensions(i) and measures(m) and be
    ''' at least as long as those lists.
    ''' </summary>
    Private Sub ChangeLabelFilter(pageIndexes As List(Of Integer),
                                  dimensions As List(Of DimensionObject),
                                  measures As List(Of MeasureObject),
                                  newScaleStates As List(Of PageScaleObject),
                                  newDimStates As List(Of DimensionObject),
                                  newMeasureStates As List(Of MeasureObject),
                                  oldScaleStates As List(Of PageScaleObject),
                                  oldDimStates As List(Of DimensionObject),
                                  oldMeasureStates As List(Of MeasureObject))

        Dim modifyStates As Action(Of List(Of PageScaleObject), List(Of DimensionObject), List(Of MeasureObject)) =
            Sub(scaleStates, dimStates, measureStates)
                For Each page In pageIndexes
                    ' ToList takes a copy so that removing objects does not alter the sequence
                    ' being enumerated.
                    For Each label In Me.editorManager.Document.Pages(page).Objects.OfType(Of PageScaleObject)().ToList()
                        Me.editorManager.RemoveObject(label.Id)
                    Next
                Next

                ' Each snapshot is inserted as a clone, never as the stored instance itself, so
                ' the snapshot lists are not placed into the document.
                For Each state As PageScaleObject In scaleStates
                    Me.editorManager.AddObject(state.Clone())
                Next

                ' CopyFrom updates the existing objects in place, so other references to them stay
                ' valid.
                For i = 0 To dimensions.Count - 1
                    dimensions(i).CopyFrom(dimStates(i))
                Next

                For m = 0 To measures.Count - 1
                    measures(m).CopyFrom(measureStates(m))
                Next

                For Each page In pageIndexes
                    Me.continuousViewer?.RefreshEditorObjects(page)
                Next

                Me.UpdateFormTitle()
                Me.ScheduleCommentsRefresh()
            End Sub

        Dim redoAction As DelegateCommand.ExecuteDelegate =
            Sub()
                modifyStates(newScaleStates, newDimStates, newMeasureStates)
            End Sub

        Dim undoAction As DelegateCommand.ExecuteDelegate =
            Sub()
                modifyStates(oldScaleStates, oldDimStates, oldMeasureStates)
            End Sub

        ' The command is pushed first and then the new state is applied directly, because pushing
        ' does not run the redo action here.
        Me.undoRedoManager?.Push(New DelegateCommand(undoAction, redoAction))
        modifyStates(newScaleStates, newDimStates, newMeasureStates)
    End Sub

#End Region

    ''' <summary>
    ''' Flips the shared snap flag, mirrors it in the menu check mark and stores it as "1" or "0".
    ''' The sender must be a ToolStripMenuItem, or the DirectCast throws.
    ''' </summary>
    Private Sub Pv_SnapClicked(sender As Object, ev As EventArgs)
        PdfPageView.SnapEnabled = Not PdfPageView.SnapEnabled
        DirectCast(sender, ToolStripMenuItem).Checked = PdfPageView.SnapEnabled
        AppSettings.SetString("SnapToLines", If(PdfPageView.SnapEnabled, "1", "0"))
    End Sub
End Class
