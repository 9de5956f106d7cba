' Connects the form's measuring tools (length, area, radius, diameter, angle, count, circle
' drawing and scale calibration) to the page view by assigning callbacks, then creates, edits and
' deletes the resulting measure objects. A new measure starts from a style stored as JSON in the
' app settings for its category, or from the dimension defaults; a page scale, when one exists,
' replaces its scale and unit. Each add, change or delete goes through AddMeasureInternal,
' RemoveMeasureInternal or ApplyMeasureState and pushes an undo command whose lambdas act on that
' same object instance. SetupMeasures must run before the tools are used, because the page view
' reaches all of this code only through the delegates it assigns. Snap-line indexes are cached per
' page and tied to the renderer that built them.
Imports System.Text.Json

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    ''' <summary>
    ''' Palette for new count names. The index is the number of distinct trimmed, lower-cased names
    ''' among existing counts, wrapped by the palette length. For example, counts named "Door",
    ''' "door " and "Window" give 2, so the new name gets Green; a count with a blank name also adds
    ''' one distinct name.
    ''' </summary>
    Private Shared ReadOnly CountColors As Color() = {Color.FromArgb(200, 40, 40), Color.Blue, Color.Green, Color.DarkOrange, Color.Purple, Color.Teal}

    ''' <summary>
    ''' The null check on the first button makes repeated calls harmless, so no duplicate buttons or
    ''' handlers are added. Every button copies its size and tab index from the rectangle tool
    ''' button. The circle button goes into the panel before the measure buttons, which sets its
    ''' order in the panel's control collection.
    ''' </summary>
    Private Sub CreateMeasureToolButtons()
        If btnToolMeasureLength Is Nothing Then
            btnToolMeasureLength = New Button() With {
                .Name = "btnToolMeasureLength",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("measurelength"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }

            btnToolMeasureArea = New Button() With {
                .Name = "btnToolMeasureArea",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("measurearea"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }

            btnToolMeasureRadius = New Button() With {
                .Name = "btnToolMeasureRadius",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("measureradius"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }

            btnToolMeasureDiameter = New Button() With {
                .Name = "btnToolMeasureDiameter",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("measurediameter"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }

            btnToolMeasureAngle = New Button() With {
                .Name = "btnToolMeasureAngle",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("measureangle"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }
            AddHandler btnToolMeasureAngle.Click, AddressOf btnToolMeasureAngle_Click

            btnToolMeasureCount = New Button() With {
                .Name = "btnToolMeasureCount",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("measurecount"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }
            AddHandler btnToolMeasureCount.Click, AddressOf btnToolMeasureCount_Click

            btnToolCircle = New Button() With {
                .Name = "btnToolCircle",
                .Size = btnToolRectangle.Size,
                .Image = CreateToolIcon("circle"),
                .UseVisualStyleBackColor = True,
                .TabIndex = btnToolRectangle.TabIndex
            }
            AddHandler btnToolCircle.Click, AddressOf btnToolCircle_Click
            pnlToolbox.Controls.Add(btnToolCircle)

            AddHandler btnToolMeasureLength.Click, AddressOf btnToolMeasureLength_Click
            AddHandler btnToolMeasureArea.Click, AddressOf btnToolMeasureArea_Click
            AddHandler btnToolMeasureRadius.Click, AddressOf btnToolMeasureRadius_Click
            AddHandler btnToolMeasureDiameter.Click, AddressOf btnToolMeasureDiameter_Click

            pnlToolbox.Controls.Add(btnToolMeasureLength)
            pnlToolbox.Controls.Add(btnToolMeasureArea)
            pnlToolbox.Controls.Add(btnToolMeasureRadius)
            pnlToolbox.Controls.Add(btnToolMeasureDiameter)
            pnlToolbox.Controls.Add(btnToolMeasureAngle)
            pnlToolbox.Controls.Add(btnToolMeasureCount)
        End If
    End Sub

    ''' <summary>
    ''' Any stored snap value other than "0" turns snapping on, and a missing setting counts as "1",
    ''' so snapping is on by default.
    ''' </summary>
    Private Sub SetupMeasures()
        PdfPageView.MeasureDefaults = AddressOf GetMeasureDefaults
        PdfPageView.MeasureCreated = AddressOf CreateMeasure
        PdfPageView.CalibrationPicked = AddressOf OnCalibrationPicked
        PdfPageView.MeasureSelected = AddressOf OnMeasureSelected
        PdfPageView.MeasureEditRequested = AddressOf EditMeasure
        PdfPageView.MeasureDeleteRequested = AddressOf DeleteMeasure
        PdfPageView.MeasureOpenCommentRequested = AddressOf OpenMeasureComment
        PdfPageView.MeasureChanged = AddressOf OnMeasureChanged
        PdfPageView.CircleDrawn = AddressOf OnCircleDrawn
        PdfPageView.SnapEnabled = AppSettings.GetString("SnapToLines", "1") <> "0"
        PdfPageView.SnapIndexProvider = AddressOf GetSnapIndex
        PdfPageView.PageScaleProvider = AddressOf GetPageScale
    End Sub

    ''' <summary>
    ''' Returns Nothing when no Pdfium renderer is open. The cache is valid only for the renderer
    ''' recorded in snapIndexOwner; a different renderer instance, such as after opening another
    ''' file, empties the cache. A page's index is built once and then reused.
    ''' </summary>
    Private Function GetSnapIndex(pageIndex As Integer) As SnapIndex
        Dim renderer = TryCast(continuousViewer?.Renderer, PdfiumRenderer)
        If renderer Is Nothing OrElse Not renderer.IsOpen Then Return Nothing
        If snapIndexOwner IsNot renderer Then
            snapIndexCache.Clear()
            snapIndexOwner = renderer
        End If

        Dim index As SnapIndex = Nothing
        If snapIndexCache.TryGetValue(pageIndex, index) Then Return index

        ' Extraction is capped at 250000 segments and skips hidden layers as they are at build
        ' time. Later layer changes are only picked up after ClearSnapCache. If extraction fails,
        ' an empty index is cached so the page is not retried on every snap query.
        Try
            index = New SnapIndex(renderer.GetPageLineSegments(pageIndex, 250000, GetHiddenLayerKeys()))
        Catch
            index = New SnapIndex(Nothing)
        End Try

        snapIndexCache(pageIndex) = index
        Return index
    End Function

    ''' <summary>
    ''' The owner is reset too, so the next GetSnapIndex call binds the cache to whatever renderer
    ''' is current then.
    ''' </summary>
    Private Sub ClearSnapCache()
        snapIndexCache.Clear()
        snapIndexOwner = Nothing
    End Sub

    Private Function CreateSnapMenuItem() As ToolStripMenuItem
        ' The menu is built before SetupMeasures loads the setting, so the mark reads it the same way.
        Dim item As New ToolStripMenuItem(Localization.Pick("Snap to &Drawing Lines", "&Vastklikken op lijnen")) With {
            .Checked = AppSettings.GetString("SnapToLines", "1") <> "0"}
        ' Flips the shared flag, mirrors it in the check mark and stores it as "1" or "0", which
        ' is the format SetupMeasures reads.
        AddHandler item.Click, Sub()
                                   PdfPageView.SnapEnabled = Not PdfPageView.SnapEnabled
                                   item.Checked = PdfPageView.SnapEnabled
                                   AppSettings.SetString("SnapToLines", If(PdfPageView.SnapEnabled, "1", "0"))
                               End Sub
        Return item
    End Function

    ''' <summary>
    ''' Any tool that is not a measuring tool maps to an empty string.
    ''' </summary>
    Private Shared Function MeasureModeForTool(tool As EditorTool) As String
        Select Case tool
            Case EditorTool.MeasureLength : Return "Length"
            Case EditorTool.MeasureArea : Return "Area"
            Case EditorTool.MeasureRadius : Return "Radius"
            Case EditorTool.MeasureDiameter : Return "Diameter"
            Case EditorTool.MeasureAngle : Return "Angle"
            Case EditorTool.MeasureCount : Return "Count"
            Case EditorTool.Circle : Return "CircleDraw"
            Case EditorTool.Calibrate : Return "Calibrate"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' The kind is normalized first and stays on the result, because stored styles reach it only
    ''' through CopyStyleFrom. A parse or apply failure is swallowed and handled like a missing
    ''' setting.
    ''' </summary>
    Private Function GetMeasureDefaults(kind As String) As MeasureObject
        Dim m = New MeasureObject() With {.Kind = MeasureObject.NormalizeKind(kind)}
        Dim loaded As Boolean = False
        Dim settingName As String = MeasureSettingName(m)
        Try
            Dim json = AppSettings.GetString(settingName, "")
            If json <> "" Then
                Dim meta = System.Text.Json.JsonSerializer.Deserialize(Of MeasureMetadata)(json)
                If meta IsNot Nothing Then
                    Dim style As New MeasureObject()
                    meta.ApplyTo(style)
                    m.CopyStyleFrom(style)
                    loaded = True
                End If
            End If
        Catch
            ' fall back to the shared dimension defaults below
        End Try
        If loaded Then Return m

        ' Fallback: scale and unit always come from the dimension defaults. Counts get a fixed
        ' red, 1.5 line width and font size 10. Four-point kinds also take line, font, arrow and
        ' decimal settings from the dimensions, and other kinds keep the MeasureObject constructor
        ' values for those.
        Dim d As DimensionObject = GetDimensionDefaults()
        m.ScaleFactor = d.ScaleFactor
        m.Unit = d.Unit

        If m.IsCount Then
            m.LineColor = Color.FromArgb(200, 40, 40)
            m.LineWidth = 1.5F
            m.FontSize = 10F
        End If

        If m.UsesFourPoints Then
            m.LineColor = d.LineColor
            m.LineWidth = d.LineWidth
            m.FontSize = d.FontSize
            m.ArrowLength = d.ArrowLength
            m.ArrowWidth = d.ArrowWidth
            m.Decimals = d.Decimals
        End If

        Return m
    End Function

    ''' <summary>
    ''' Only style fields are copied into a fresh object before serializing, so the measure's
    ''' points, page and description stay out of the stored defaults.
    ''' </summary>
    Private Sub SaveMeasureDefaults(source As MeasureObject)
        Dim style As New MeasureObject()
        style.CopyStyleFrom(source)
        AppSettings.SetString(MeasureSettingName(source),
            System.Text.Json.JsonSerializer.Serialize(MeasureMetadata.FromObject(style)))
    End Sub

    ''' <summary>
    ''' Order matters for objects that satisfy several checks: circle wins over angle, and angle
    ''' over count. Every other kind shares the single "MeasureDefaults" entry.
    ''' </summary>
    Private Shared Function MeasureSettingName(m As MeasureObject) As String
        If m.IsCircle Then Return "CircleMeasureDefaults"
        If m.IsAngle Then Return "AngleMeasureDefaults"
        If m.IsCount Then Return "CountMeasureDefaults"
        Return "MeasureDefaults"
    End Function

    ''' <summary>Configures default measures and their scale.</summary>
    Private Sub ShowMeasureSettings(kind As String)
        ' The defaults are saved only when the dialog closes with OK; a cancel leaves the stored
        ' JSON untouched.
        Dim model = GetMeasureDefaults(kind)
        Using frm As New MeasureForm(model, Font, True)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return
            frm.ApplyTo(model)
        End Using
        SaveMeasureDefaults(model)
    End Sub

    ''' <summary>
    ''' Returns Nothing when nothing is selected, when no document is loaded, or when the selected
    ''' id belongs to an object that is not a MeasureObject.
    ''' </summary>
    Private Function GetSelectedMeasure() As MeasureObject
        Dim selectedId = PdfPageView.SelectedMeasureId
        If selectedId = Guid.Empty OrElse editorManager Is Nothing OrElse
           editorManager.Document Is Nothing Then Return Nothing
        Return TryCast(editorManager.FindObject(selectedId), MeasureObject)
    End Function

    ''' <summary>
    ''' Called by the page view when a drawing gesture ends. Counts take a separate path because
    ''' they ask for a name and may merge into an existing count.
    ''' </summary>
    Private Sub CreateMeasure(pageIndex As Integer, kind As String, points As List(Of PointF))
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return
        If Not EnsureCanEdit("Adding dimensions") Then Return
        If kind = "Count" Then
            CreateCount(pageIndex, points)
            Return
        End If
        Dim measure As MeasureObject = GetMeasureDefaults(kind)
        measure.PageIndex = pageIndex
        ' The points are copied, so later changes to the caller's list do not move the stored
        ' measure.
        measure.Points = New List(Of PointF)(points)
        ' A calibrated page scale overrides the scale and unit from the stored defaults, so a
        ' measure on a calibrated page always reports in that page's units.
        Dim pageScale As PageScaleObject = GetPageScale(pageIndex)
        If pageScale IsNot Nothing Then
            measure.ScaleFactor = pageScale.ScaleFactor
            measure.Unit = pageScale.Unit
        End If
        measure.UpdateBounds()
        ' The object is added before the undo command is pushed. Redo calls AddMeasureInternal
        ' again on the same instance, and its FindObject check keeps that from adding a duplicate.
        AddMeasureInternal(measure)
        GetOrCreateComment(measure.Id)

        undoRedoManager?.Push(New DelegateEditorCommand(
            Localization.Pick("Add measurement", "Meting toevoegen"),
            Sub() AddMeasureInternal(measure),
            Sub() RemoveMeasureInternal(measure)))
    End Sub

    ''' <summary>
    ''' Scans every page, not just the current one, and returns an empty list when no document is
    ''' open.
    ''' </summary>
    Private Function GetAllCounts() As List(Of MeasureObject)
        Dim counts As New List(Of MeasureObject)
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return counts
        For Each page As EditorPage In editorManager.Document.Pages
            For Each measure As MeasureObject In page.Objects.OfType(Of MeasureObject)()
                If measure.IsCount Then counts.Add(measure)
            Next
        Next
        Return counts
    End Function

    ''' <summary>
    ''' An empty or missing point list ends the count silently, before any dialog is shown.
    ''' </summary>
    Private Sub CreateCount(pageIndex As Integer, points As List(Of PointF))
        If points Is Nothing OrElse points.Count = 0 Then Return
        ' All countings are scanned so every name stays findable, regardless of page.
        Dim existing = GetAllCounts()
        ' Suggested names: the last used name comes first, followed by every other distinct
        ' non-blank name. The check ignores case, so "Door" and "door" appear once.
        Dim knownNames As New List(Of String)
        Dim lastName As String = AppSettings.GetString("LastCountName", "")
        If lastName <> "" Then knownNames.Add(lastName)
        For Each count As MeasureObject In existing
            Dim name = If(count.Description, "").Trim()
            If name <> "" AndAlso Not knownNames.Contains(name, StringComparer.OrdinalIgnoreCase) Then
                knownNames.Add(name)
            End If
        Next
        ' Point count per count name on this page.
        Dim existingCounts As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
        For Each count As MeasureObject In existing
            Dim name = If(count.Description, "").Trim()
            If count.PageIndex = pageIndex AndAlso name <> "" AndAlso Not existingCounts.ContainsKey(name) Then
                existingCounts(name) = count.Points.Count
            End If
        Next
        Dim countName As String
        Dim mergeWithExisting As Boolean
        Using dlg As New CountNameForm(points.Count, knownNames, existingCounts, Font)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Return
            countName = dlg.CountName
            mergeWithExisting = dlg.MergeWithExisting
        End Using
        ' A blank name is not stored, so the previous suggestion survives.
        If countName <> "" Then AppSettings.SetString("LastCountName", countName)

        ' When merging, the points join the count of the same name on this page.
        Dim target As MeasureObject = existing.FirstOrDefault(
            Function(count As MeasureObject) _
                mergeWithExisting AndAlso
                count.PageIndex = pageIndex AndAlso
                If(count.Description, "").Trim().Equals(countName, StringComparison.OrdinalIgnoreCase))
        If target IsNot Nothing Then
            ' A snapshot is taken before appending, so OnMeasureChanged can record an undo step
            ' that restores the previous point list.
            Dim before = target.Clone()
            target.Points.AddRange(points)
            target.UpdateBounds()
            OnMeasureChanged(target, before)
            Return
        End If
        Dim measure As MeasureObject = GetMeasureDefaults("Count")
        measure.PageIndex = pageIndex
        measure.Points = New List(Of PointF)(points)
        measure.Description = countName
        ' Reuse the style of a count with the same name.
        Dim model As MeasureObject = existing _
            .FirstOrDefault(Function(c As MeasureObject) _
                                c.Description IsNot Nothing AndAlso
                                c.Description.Trim().Equals(countName, StringComparison.OrdinalIgnoreCase))
        If model IsNot Nothing Then
            measure.LineColor = model.LineColor
            measure.LineWidth = model.LineWidth
            measure.FontSize = model.FontSize
        ElseIf existing.Count > 0 Then
            ' New name: pick the next palette color for a distinct look.
            Dim index As Integer = existing.
                Select(Function(c As MeasureObject) _
                           If(c.Description, "").Trim().ToLowerInvariant()).
                Distinct().Count()
            measure.LineColor = CountColors(index Mod CountColors.Length)
        End If
        measure.UpdateBounds()
        AddMeasureInternal(measure)
        GetOrCreateComment(measure.Id)

        undoRedoManager?.Push(New DelegateEditorCommand(
            Localization.Pick("Add count", "Telling toevoegen"),
            Sub() AddMeasureInternal(measure),
            Sub() RemoveMeasureInternal(measure)))
    End Sub

    ''' <summary>
    ''' The FindObject guard makes this idempotent, which lets the same routine serve the first add,
    ''' redo of an add and undo of a delete.
    ''' </summary>
    Private Sub AddMeasureInternal(measure As MeasureObject)
        If editorManager.FindObject(measure.Id) Is Nothing Then editorManager.AddObject(measure)
        continuousViewer?.RefreshEditorObjects(measure.PageIndex)
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    Private Sub RemoveMeasureInternal(measure As MeasureObject)
        ' The selection is cleared before removal, so the view does not keep pointing at an object
        ' that is no longer in the document.
        If PdfPageView.SelectedMeasureId = measure.Id Then PdfPageView.ClearMeasureSelectionGlobal()
        editorManager.RemoveObject(measure.Id)
        continuousViewer?.RefreshEditorObjects(measure.PageIndex)
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    ''' <summary>
    ''' Clears every other kind of selection, both in this form and in the page view, so only the
    ''' measure stays selected. It also makes the measure's page the current page.
    ''' </summary>
    Private Sub OnMeasureSelected(measure As MeasureObject)
        selectedInk = Nothing
        selectedNote = Nothing
        selectedLine = Nothing
        selectedFreeArrow = Nothing
        selectedRectangle = Nothing
        selectedText = Nothing
        selectedImage = Nothing
        PdfPageView.ClearStickySelectionGlobal()
        PdfPageView.ClearMarkupSelectionGlobal()
        PdfPageView.ClearStampSelectionGlobal()
        PdfPageView.ClearDimensionSelectionGlobal()
        continuousViewer?.ClearSelection()
        currentPageIndex = measure.PageIndex
        If commentsPanel IsNot Nothing AndAlso commentsPanel.Visible Then
            ' Comment items are keyed by the object id in "N" format, which is 32 hex digits
            ' without hyphens; OpenMeasureComment uses the same key.
            commentsPanel.ShowItem(measure.Id.ToString("N"))
        End If
    End Sub

    ''' <summary>
    ''' The caller has already changed the measure and passes a snapshot of its earlier state. The
    ''' after-snapshot is taken before the permission check, and if editing is refused the measure
    ''' is reverted to that earlier state.
    ''' </summary>
    Private Sub OnMeasureChanged(measure As MeasureObject, before As MeasureObject)
        Dim after As MeasureObject = measure.Clone()
        If Not EnsureCanEdit("Changing dimensions") Then
            ApplyMeasureState(measure, before)
            Return
        End If
        ' Undo and redo copy a snapshot into the existing instance instead of swapping objects, so
        ' references held by the page view and the comments stay valid.
        undoRedoManager?.Push(New DelegateEditorCommand(
            Localization.Pick("Change measurement", "Meting wijzigen"),
            Sub() ApplyMeasureState(measure, after),
            Sub() ApplyMeasureState(measure, before)))

        continuousViewer?.RefreshEditorObjects(measure.PageIndex)
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    ''' <summary>
    ''' CopyFrom overwrites the measure with the snapshot, and only the measure's page is redrawn.
    ''' </summary>
    Private Sub ApplyMeasureState(measure As MeasureObject, state As MeasureObject)
        measure.CopyFrom(state)
        continuousViewer?.RefreshEditorObjects(measure.PageIndex)
        ScheduleCommentsRefresh()
    End Sub

    ''' <summary>
    ''' A cancelled dialog returns before anything is applied, so the before-clone is simply
    ''' discarded.
    ''' </summary>
    Private Sub EditMeasure(measure As MeasureObject)
        If measure Is Nothing OrElse Not EnsureCanEdit("Changing dimensions") Then Return
        Dim before As MeasureObject = measure.Clone()
        Dim useAsDefault As Boolean
        Using frm As New MeasureForm(measure, Font, False)
            If frm.ShowDialog(Me) <> DialogResult.OK Then Return
            frm.ApplyTo(measure)
            useAsDefault = frm.UseAsDefault
        End Using
        ' If the page has its own calibrated scale, the saved default keeps the scale and unit
        ' from the stored defaults instead, so a page calibration does not become the global
        ' default for every page.
        If useAsDefault Then
            Dim style As MeasureObject = measure.Clone()
            If GetPageScale(measure.PageIndex) IsNot Nothing Then
                Dim pageDefaults As MeasureObject = GetMeasureDefaults(measure.Kind)
                style.ScaleFactor = pageDefaults.ScaleFactor
                style.Unit = pageDefaults.Unit
            End If
            SaveMeasureDefaults(style)
        End If
        ' Records the dialog edit as one undoable change. This runs the edit permission check a
        ' second time.
        OnMeasureChanged(measure, before)
    End Sub

    Private Sub OpenMeasureComment(measure As MeasureObject)
        If measure Is Nothing OrElse commentsPanel Is Nothing Then Return
        ' The panel is shown and refreshed before editing begins, so the comment item for this id
        ' exists when BeginEditText looks it up.
        If Not commentsPanel.Visible Then ApplyCommentsVisible(True, True)
        RefreshCommentsPanel()

        commentsPanel.BeginEditText(measure.Id.ToString("N"))
    End Sub

    ''' <summary>
    ''' The undo label depends on whether a count or another measure is deleted. Undo re-adds the
    ''' same instance through AddMeasureInternal.
    ''' </summary>
    Private Sub DeleteMeasure(measure As MeasureObject)
        If measure Is Nothing OrElse Not EnsureCanEdit("Deleting dimensions") Then Return
        RemoveMeasureInternal(measure)

        undoRedoManager?.Push(New DelegateEditorCommand(
            If(measure.IsCount, Localization.Pick("Delete count", "Telling verwijderen"), Localization.Pick("Delete measurement", "Meting verwijderen")),
            Sub() RemoveMeasureInternal(measure),
            Sub() AddMeasureInternal(measure)))
    End Sub

    ''' <summary>
    ''' Returns True whenever a measure was selected, even if DeleteMeasure then declines because
    ''' editing is not allowed.
    ''' </summary>
    Private Function TryDeleteSelectedMeasure() As Boolean
        Dim measure = GetSelectedMeasure()
        If measure Is Nothing Then Return False
        DeleteMeasure(measure)
        Return True
    End Function

    ''' <summary>Starts scale calibration after an explanation.</summary>
    Private Sub StartCalibration()
        ' The tool switches to Calibrate only after the user confirms the explanation; Cancel
        ' leaves the current tool active.
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return
        Dim message = Localization.Pick(
            "Click the start point and the end point of a distance whose real length you know " +
            "(for example a dimensioned wall). Hold Shift for a horizontal or vertical line." +
            Environment.NewLine + Environment.NewLine +
            "Then enter the real length; Mesurio PDF calculates the scale.",
            "Klik het begin- en eindpunt aan van een afstand waarvan u de echte lengte weet (bijvoorbeeld een gemaatvoerde wand). Houd Shift ingedrukt voor een horizontale of verticale lijn." +
            Environment.NewLine + Environment.NewLine +
            "Vul daarna de echte lengte in; Mesurio PDF berekent de schaal.")
        If MessageBox.Show(Me, message,
                           Localization.Pick("Calibrate Scale", "Schaal kalibreren"), MessageBoxButtons.OKCancel, MessageBoxIcon.Information) = DialogResult.OK Then
            SetEditorTool(EditorTool.Calibrate, True)
        End If
    End Sub

    ''' <summary>
    ''' BeginInvoke defers the modal dialog until the current mouse event has finished instead of
    ''' opening it inside the page view's handler.
    ''' </summary>
    Private Sub OnCalibrationPicked(pageIndex As Integer, p1 As PointF, p2 As PointF)
        ' Opens the calibration dialog after the current input event.
        BeginInvoke(Sub() FinishCalibration(pageIndex, p1, p2))
    End Sub

    Private Sub FinishCalibration(pageIndex As Integer, p1 As PointF, p2 As PointF)
        ' The tool returns to Select first, so it is reset on every path, including cancel and the
        ' early returns below.
        SetEditorTool(EditorTool.Select, True)
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return
        Dim pages = editorManager.Document.Pages.ToList()
        If pageIndex < 0 OrElse pageIndex >= pages.Count Then Return
        ' The distance is in page coordinates, and doubles avoid single-precision rounding. For
        ' example, (100,100) to (400,500) gives sqrt(300²+400²) = 500; anything under 1, such as
        ' two clicks on one spot, is ignored.
        Dim distance = Math.Sqrt((CDbl(p2.X) - CDbl(p1.X)) ^ 2 + (CDbl(p2.Y) - CDbl(p1.Y)) ^ 2)
        If distance < 1 Then Return
        Dim currentScale As Single
        Dim currentUnit As String
        ' The dialog starts from the page's own scale, or else from the Length defaults.
        Dim pageScale = GetPageScale(pageIndex)
        If pageScale IsNot Nothing Then
            currentScale = pageScale.ScaleFactor
            currentUnit = pageScale.Unit
        Else
            Dim defaults As MeasureObject = GetMeasureDefaults("Length")
            currentScale = defaults.ScaleFactor
            currentUnit = defaults.Unit
        End If
        Dim scaleFactor As Single
        Dim unit As String
        Dim applyExisting As Boolean
        Dim allPages As Boolean
        ' The option for all pages is offered only when the document has more than one page.
        Using dialog As New CalibrateForm(distance, currentUnit, currentScale, pages.Count > 1, Font)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            scaleFactor = dialog.ScaleFactor
            unit = dialog.SelectedUnit
            applyExisting = dialog.ApplyToExisting
            allPages = dialog.AllPages
        End Using
        ApplyPageScale(pageIndex, scaleFactor, unit, applyExisting, allPages)
    End Sub

    ''' <summary>Sets the default scale for existing and new measures.</summary>
    Private Sub ShowScalePresetDialog()
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return
        ' The page index is clamped into range. With 3 pages, a current index of 7 becomes 2 and a
        ' negative index becomes 0. With no pages, Min gives -1 and Max then gives 0.
        Dim pageIndex = Math.Max(0, Math.Min(currentPageIndex, editorManager.Document.Pages.Count - 1))
        Dim currentScale As Single
        Dim currentUnit As String
        Dim pageScale = GetPageScale(pageIndex)
        If pageScale IsNot Nothing Then
            currentScale = pageScale.ScaleFactor
            currentUnit = pageScale.Unit
        Else
            Dim defaults As MeasureObject = GetMeasureDefaults("Length")
            currentScale = defaults.ScaleFactor
            currentUnit = defaults.Unit
        End If
        Dim scaleFactor As Single
        Dim unit As String
        Dim applyExisting As Boolean
        Dim allPages As Boolean
        Using dialog As New ScalePresetForm(currentScale, currentUnit,
                                            editorManager.Document.Pages.Count > 1, Font)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            scaleFactor = dialog.ScaleFactor
            unit = dialog.SelectedUnit
            applyExisting = dialog.ApplyToExisting
            allPages = dialog.AllPages
        End Using
        ' Applies the result through the same ApplyPageScale routine as calibration, with the same
        ' choices for existing measures and for all pages.
        ApplyPageScale(pageIndex, scaleFactor, unit, applyExisting, allPages)
    End Sub

End Class
