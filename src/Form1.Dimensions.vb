' Connects dimension annotations (measured lines between two points) in the page view to the
' form's editor model. SetupDimensions hands PdfPageView delegates for creating, selecting,
' editing, deleting, changing and commenting, and the view calls back into the handlers here. The
' default style is stored in AppSettings as DimensionMetadata JSON and read again by
' GetDimensionDefaults each time a dimension or the settings dialog needs it. Adds and removes go
' through AddDimensionInternal and RemoveDimensionInternal, and undo and redo replay through those
' same methods or ApplyDimensionState. Export clones every dimension and import rebuilds them from
' JSON held in annotation comments; the helpers scale sizes to the form font and images to a box.
Imports System.Text.Json
Imports System.Drawing.Drawing2D

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    Friend WithEvents btnTextColor As Button
    Friend WithEvents lblTextColor As Label
    Friend WithEvents chkTextBorder As CheckBox
    Friend WithEvents btnTextBorderColor As Button
    Friend WithEvents lblTextBorderColor As Label
    Friend WithEvents nudTextBorderWidth As NumericUpDown
    Friend WithEvents lblTextBorderWidth As Label
    Friend WithEvents pnlPropertiesSeparator5 As Panel
    Friend WithEvents pnlPropertiesSeparator4 As Panel
    Friend WithEvents pnlPropertiesSeparator3 As Panel
    Friend WithEvents chkUnderline As CheckBox

#Region "DIMENSIONS"
#Region "Toolbox"
#End Region

#Region "Shared"
    ''' <summary>
    ''' Reference font height that UiScale divides the form's actual Font.Height by to get the
    ''' layout scale factor.
    ''' </summary>
    Private Const DesignFontHeight As Double = 41.0

    ''' <summary>
    ''' Returns a new object on every call, so callers can change the result freely. With no stored
    ''' setting, or JSON that fails to parse, the result is a plain new DimensionObject.
    ''' </summary>
    Private Function GetDimensionDefaults() As DimensionObject
        Dim defaults As New DimensionObject
        ' The empty Catch swallows deserialization errors, so a damaged setting falls back to
        ' defaults instead of blocking dimension creation.
        Try
            Dim json As String = AppSettings.GetString("DimensionDefaults", "")
            If json <> "" Then
                Dim meta As DimensionMetadata = JsonSerializer.Deserialize(Of DimensionMetadata)(json)
                If meta IsNot Nothing Then
                    Dim tmp As New DimensionObject
                    meta.ApplyTo(tmp)
                    ' The metadata is applied to a temporary object and only what CopyStyleFrom
                    ' takes from it reaches the result.
                    defaults.CopyStyleFrom(tmp)
                End If
            End If
        Catch
        End Try
        Return defaults
    End Function
#End Region

#Region "Design"
    ''' <summary>
    ''' Builds the toolbox button once; later calls return at the guard. Size and tab index are
    ''' taken from the rectangle tool button so the new button matches the toolbox layout.
    ''' </summary>
    Private Sub CreateDimensionToolButton()
        If btnToolDimension IsNot Nothing Then Exit Sub

        Dim button As New Button

        button.Name = "btnToolDimension"
        button.Size = btnToolRectangle.Size
        button.Image = CreateToolIcon("dimension")
        button.UseVisualStyleBackColor = True
        button.TabIndex = btnToolRectangle.TabIndex

        btnToolDimension = button

        AddHandler btnToolDimension.Click, Sub() DimensionToolButtonClick()
        pnlToolbox.Controls.Add(btnToolDimension)
    End Sub
#End Region

#Region "Handling"
    ''' <summary>
    ''' Routes every dimension event of the page view to the handlers in this class and restores the
    ''' last chosen type and chain mode.
    ''' </summary>
    Private Sub SetupDimensions()
        PdfPageView.DimensionDefaults = AddressOf GetDimensionDefaults
        PdfPageView.DimensionCreated = AddressOf CreateDimension
        PdfPageView.DimensionSelected = AddressOf OnDimensionSelected
        PdfPageView.DimensionEditRequested = AddressOf EditDimension
        PdfPageView.DimensionDeleteRequested = AddressOf DeleteDimension
        PdfPageView.DimensionOpenCommentRequested = AddressOf OpenDimensionComment
        PdfPageView.DimensionChanged = AddressOf OnDimensionChanged

        ' Any stored type other than "Aligned", including a missing or unknown value, selects
        ' linear mode.
        PdfPageView.DimensionLinear = (AppSettings.GetString("DimensionType", "Linear") <> "Aligned")
        Dim dimChain As String = AppSettings.GetString("DimensionChain", "")
        ' Values other than "Chain" and "Baseline" become "", the single-dimension mode, so a
        ' stray setting cannot reach the view.
        PdfPageView.DimensionChainMode = If(dimChain = "Chain" OrElse dimChain = "Baseline", dimChain, "")
    End Sub

    Private Sub SaveDimensionDefaults(source As DimensionObject)
        Dim metadata = DimensionMetadata.FromObject(source)
        ' The label text is cleared so one dimension's text does not show up on every new
        ' dimension built from these defaults.
        metadata.Text = ""
        AppSettings.SetString("DimensionDefaults", JsonSerializer.Serialize(metadata))
        continuousViewer?.InvalidateFormFields()
    End Sub

    Private Sub ShowDimensionSettings()
        Dim defaults = GetDimensionDefaults()
        defaults.P2X = 100

        ' Cancelling returns before anything is saved; the dialog is disposed at the end of the
        ' Using block, before the defaults are written.
        Using dialog As New DimensionForm(defaults, True, Font)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            dialog.ApplyTo(defaults)
        End Using

        SaveDimensionDefaults(defaults)
    End Sub

    ''' <summary>
    ''' Builds two radio-style groups, type and chain mode. Each click writes AppSettings, updates
    ''' the view, then recomputes all checks from the stored values, so exactly one item per group
    ''' ends up checked.
    ''' </summary>
    Private Function CreateDimensionTypeMenu() As ToolStripMenuItem
        Dim menu As New ToolStripMenuItem(Localization.Pick("Dimension T&ype", "Soort &maatlijn"))
        Dim item1 As New ToolStripMenuItem(Localization.Pick("Linear (horizontal / vertical)", "Lineair (horizontaal / verticaal)"))
        Dim item2 As New ToolStripMenuItem(Localization.Pick("Aligned (along the two points)", "Uitgelijnd (langs de twee punten)"))
        Dim item3 As New ToolStripMenuItem(Localization.Pick("Single Dimension", "Losse maatlijn"))
        Dim item4 As New ToolStripMenuItem(Localization.Pick("Chain (continue from the last point)", "Maatketting (doorgaan vanaf het laatste punt)"))
        Dim item5 As New ToolStripMenuItem(Localization.Pick("Baseline (all from the first point)", "Basislijn (alle vanaf het eerste punt)"))
        Dim updateChecks As New Action(
            Sub()
                item1.Checked = (AppSettings.GetString("DimensionType", "Linear") <> "Aligned")
                item2.Checked = (AppSettings.GetString("DimensionType", "Linear") = "Aligned")
                Dim chainValue As String = AppSettings.GetString("DimensionChain", "")
                item3.Checked = (chainValue = "")
                item4.Checked = (chainValue = "Chain")
                item5.Checked = (chainValue = "Baseline")
            End Sub)
        Dim setChain As New Action(Of String)(
            Sub(value)
                AppSettings.SetString("DimensionChain", value)
                ' Applies the same normalization as SetupDimensions, so the view and the menu
                ' agree on the mode.
                PdfPageView.DimensionChainMode = If(value = "Chain" OrElse value = "Baseline", value, "")
                updateChecks()
            End Sub)

        AddHandler item3.Click, Sub() setChain("")
        AddHandler item4.Click, Sub() setChain("Chain")
        AddHandler item5.Click, Sub() setChain("Baseline")
        AddHandler item1.Click, Sub()
                                    AppSettings.SetString("DimensionType", "Linear")
                                    PdfPageView.DimensionLinear = True
                                    updateChecks()
                                End Sub

        AddHandler item2.Click, Sub()
                                    AppSettings.SetString("DimensionType", "Aligned")
                                    PdfPageView.DimensionLinear = False
                                    updateChecks()
                                End Sub

        ' Sets the initial checks from the stored settings before the menu is first shown.
        updateChecks()

        menu.DropDownItems.Add(item1)
        menu.DropDownItems.Add(item2)
        menu.DropDownItems.Add(New ToolStripSeparator)
        menu.DropDownItems.Add(item3)
        menu.DropDownItems.Add(item4)
        menu.DropDownItems.Add(item5)

        Return menu
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing is selected, no document is open, or the selected id belongs to
    ''' an object that is not a DimensionObject.
    ''' </summary>
    Private Function GetSelectedDimension() As DimensionObject
        Dim dimensionId = PdfPageView.SelectedDimensionId

        If dimensionId = Guid.Empty OrElse editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return Nothing
        End If

        Return TryCast(editorManager.FindObject(dimensionId), DimensionObject)
    End Function

    ''' <summary>
    ''' Starts from the saved default style, then overrides scale factor and unit with the page's
    ''' calibration when the page has one, so the measured value uses that page's scale. A missing
    ''' orientation becomes "Aligned".
    ''' </summary>
    Private Sub CreateDimension(pageIndex As Integer, p1 As PointF, p2 As PointF, offsetValue As Single, orientationValue As String)
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then Return
        If Not EnsureCanEdit("Adding dimensions") Then Return

        Dim dimension As DimensionObject = GetDimensionDefaults()
        dimension.PageIndex = pageIndex

        Dim pageScale = GetPageScale(pageIndex)

        If pageScale IsNot Nothing Then
            dimension.ScaleFactor = pageScale.ScaleFactor
            dimension.Unit = pageScale.Unit
        End If

        dimension.P1X = p1.X
        dimension.P1Y = p1.Y
        dimension.P2X = p2.X
        dimension.P2Y = p2.Y
        dimension.Offset = offsetValue
        dimension.Orientation = If(orientationValue, "Aligned")

        dimension.UpdateBounds()
        ' The object is added at once and only afterwards is the undo command pushed; its redo
        ' action re-adds the same instance, which AddDimensionInternal tolerates.
        AddDimensionInternal(dimension)
        ' Gives the new dimension its comment entry keyed by its id.
        GetOrCreateComment(dimension.Id)

        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(Localization.Tr("Add dimension"), Sub() AddDimensionInternal(dimension), Sub() RemoveDimensionInternal(dimension)))
        End If
    End Sub

    Private Sub AddDimensionInternal(dimension As DimensionObject)
        ' Skips the add when the id is already present, so a repeated redo cannot insert a
        ' duplicate.
        If editorManager.FindObject(dimension.Id) Is Nothing Then
            editorManager.AddObject(dimension)
        End If

        continuousViewer?.RefreshEditorObjects(dimension.PageIndex)
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    Private Sub RemoveDimensionInternal(dimension As DimensionObject)
        ' Clears the view's selection first so it does not keep pointing at an id that is about to
        ' leave the document.
        If PdfPageView.SelectedDimensionId = dimension.Id Then
            PdfPageView.ClearDimensionSelectionGlobal()
        End If
        editorManager.RemoveObject(dimension.Id)
        continuousViewer?.RefreshEditorObjects(dimension.PageIndex)
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    ''' <summary>
    ''' Keeps selection single across object kinds by clearing every other selection, then moves the
    ''' current page to the dimension's page.
    ''' </summary>
    Private Sub OnDimensionSelected(dimension As DimensionObject)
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
        PdfPageView.ClearMeasureSelectionGlobal()
        continuousViewer?.ClearSelection()
        currentPageIndex = dimension.PageIndex

        If commentsPanel IsNot Nothing AndAlso commentsPanel.Visible Then
            ' The "N" format (32 hex digits, no hyphens) is the same key OpenDimensionComment uses
            ' for the comments panel.
            commentsPanel.ShowItem(dimension.Id.ToString("N"))
        End If
    End Sub

    ''' <summary>
    ''' The view has already changed the object and passes a snapshot from before the change. The
    ''' state after the change is cloned on entry so redo restores it even if the object changes
    ''' again later. If editing is not allowed, the before state is copied back and no undo entry is
    ''' recorded.
    ''' </summary>
    Private Sub OnDimensionChanged(dimension As DimensionObject, before As DimensionObject)
        Dim after = dimension.Clone()

        If Not EnsureCanEdit("Changing dimensions") Then
            ApplyDimensionState(dimension, before)
            Return
        End If

        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(Localization.Tr("Change dimension"),
                                                           Sub() ApplyDimensionState(dimension, after),
                                                           Sub() ApplyDimensionState(dimension, before)))
        End If

        continuousViewer?.RefreshEditorObjects(dimension.PageIndex)
        UpdateFormTitle()
        ScheduleCommentsRefresh()
    End Sub

    ''' <summary>
    ''' Copies the snapshot into the live instance instead of swapping objects, so the id and the
    ''' references held by the editor and comments stay valid.
    ''' </summary>
    Private Sub ApplyDimensionState(dimension As DimensionObject, state As DimensionObject)
        dimension.CopyFrom(state)
        continuousViewer?.RefreshEditorObjects(dimension.PageIndex)
        ScheduleCommentsRefresh()
    End Sub

    Private Sub EditDimension(dimension As DimensionObject)
        If dimension Is Nothing OrElse Not EnsureCanEdit("Changing dimensions") Then Return

        ' The snapshot is taken before the dialog writes into the object, giving
        ' OnDimensionChanged the state to undo to.
        Dim before = dimension.Clone()
        Dim useAsDefault As Boolean

        Using dialog As New DimensionForm(dimension, False, Font)
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return

            dialog.ApplyTo(dimension)
            useAsDefault = dialog.UseAsDefault
        End Using

        ' When the page has its own scale, the saved default keeps the stored scale and unit
        ' instead of this page's calibration. Example: stored unit mm with factor 1 and a page
        ' scaled 1:50 in m gives a default of mm with factor 1.
        If useAsDefault Then
            Dim defaults = dimension.Clone()
            If GetPageScale(dimension.PageIndex) IsNot Nothing Then
                Dim templ = GetDimensionDefaults()
                defaults.ScaleFactor = templ.ScaleFactor
                defaults.Unit = templ.Unit
            End If
            SaveDimensionDefaults(defaults)
        End If

        ' Records the undo entry and refreshes the view; a cancelled dialog never gets here.
        OnDimensionChanged(dimension, before)
    End Sub

    Private Sub OpenDimensionComment(dimension As DimensionObject)
        If dimension Is Nothing OrElse commentsPanel Is Nothing Then
            Return
        End If

        ' Opens the panel first and refreshes it so the dimension's entry exists before text
        ' editing starts on it.
        If Not commentsPanel.Visible Then
            ApplyCommentsVisible(True, True)
        End If

        RefreshCommentsPanel()
        commentsPanel.BeginEditText(dimension.Id.ToString("N"))
    End Sub

    Private Sub DeleteDimension(dimension As DimensionObject)
        ' Removes first and then records undo, whose undo action re-adds the same instance.
        If dimension Is Nothing OrElse Not EnsureCanEdit("Deleting dimensions") Then Return
        RemoveDimensionInternal(dimension)
        If undoRedoManager IsNot Nothing Then
            undoRedoManager.Push(New DelegateEditorCommand(Localization.Tr("Delete dimension"), Sub() RemoveDimensionInternal(dimension), Sub() AddDimensionInternal(dimension)))
        End If
    End Sub

    ''' <summary>
    ''' Returns True whenever a dimension was selected, even if DeleteDimension returned early
    ''' because editing is not allowed.
    ''' </summary>
    Private Function TryDeleteSelectedDimension() As Boolean
        Dim dimension As DimensionObject = GetSelectedDimension()
        If dimension Is Nothing Then Return False

        DeleteDimension(dimension)
        Return True
    End Function

    ''' <summary>
    ''' Returns an empty list with no document. Each dimension is cloned so edits made during export
    ''' cannot change what is written; the page index comes from the object, not from the page loop.
    ''' </summary>
    Private Function CreateExportDimensions() As List(Of PdfExportDimension)
        Dim exportDimensions As New List(Of PdfExportDimension)

        If editorManager Is Nothing OrElse editorManager.Document Is Nothing Then
            Return exportDimensions
        End If

        For Each page In editorManager.Document.Pages
            For Each dimension In page.Objects.OfType(Of DimensionObject)()
                exportDimensions.Add(New PdfExportDimension With {
                    .PageIndex = dimension.PageIndex,
                    .ObjectId = dimension.Id,
                    .Dimension = dimension.Clone()
                })
            Next
        Next

        Return exportDimensions
    End Function

    Private Function CreateImportedDimensions(annotationComments As Dictionary(Of String, PdfAnnotationComment)) As List(Of DimensionObject)
        Dim dimensions As New List(Of DimensionObject)
        If annotationComments Is Nothing Then Return dimensions

        For Each annotationComment In annotationComments.Values
            ' Annotations marked internal or lacking dimension JSON are left alone; JSON that
            ' fails to parse is skipped without error.
            If annotationComment.IsInternal OrElse String.IsNullOrEmpty(annotationComment.QuataviaDimensionJson) Then Continue For

            Dim meta As DimensionMetadata = Nothing
            Try
                meta = JsonSerializer.Deserialize(Of DimensionMetadata)(annotationComment.QuataviaDimensionJson)
            Catch
                meta = Nothing
            End Try
            If meta Is Nothing Then Continue For

            Dim dimension As New DimensionObject With {
                .PageIndex = annotationComment.PageIndex
            }
            meta.ApplyTo(dimension)

            ' When the annotation contents equal the dimension's display text, the comment is
            ' stored empty so the generated label is not duplicated as user text.
            Dim commentText = If(String.Equals(annotationComment.Contents, dimension.DisplayText(), StringComparison.Ordinal), "", annotationComment.Contents)
            Dim documentComment As New DocumentComment With {
                .ObjectId = dimension.Id,
                .Author = annotationComment.Author,
                .Created = If(annotationComment.Created = DateTime.MinValue, DateTime.Now, annotationComment.Created),
                .Modified = DateTime.Now,
                .CommentText = commentText
            }
            documentComment.Replies.AddRange(annotationComment.Replies)

            ' Assignment by key replaces any comment already stored for this id.
            documentComments(dimension.Id) = documentComment
            _pendingMarkupRemovalKeys.Add(annotationComment.Key)
            _pendingMarkupRemovalKeys.AddRange(annotationComment.RelatedKeys)
            dimensions.Add(dimension)
        Next

        Return dimensions
    End Function
#End Region
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Computed lazily; a value of zero or less means not yet computed. Example: Font.Height 43
    ''' gives 43/41 ≈ 1.049, within 0.06 of 1, so it snaps to 1.0; Font.Height 52 gives ≈ 1.268. The
    ''' floor is 0.25, and later font changes are not picked up.
    ''' </summary>
    Private ReadOnly Property UiScale As Double
        Get
            If _uiScale <= 0 Then
                _uiScale = Font.Height / DesignFontHeight
                If Math.Abs(_uiScale - 1) < 0.06 Then _uiScale = 1.0
                _uiScale = Math.Max(0.25, _uiScale)
            End If

            Return _uiScale
        End Get
    End Property

    ''' <summary>
    ''' Example: Ui(10) at scale 1.268 gives 12.68, rounded to 13. Math.Round here rounds halves to
    ''' even, so 2.5 becomes 2.
    ''' </summary>
    Private Function Ui(value As Integer) As Integer
        Dim scaled As Double = value * UiScale

        Return CInt(Math.Round(scaled))
    End Function

    ''' <summary>
    ''' Returns the source object itself when it already fits or the size is not positive; otherwise
    ''' returns a new bitmap that the caller owns, and the source is not disposed.
    ''' </summary>
    Private Shared Function ScaleImageToFit(source As Image, size As Integer) As Image
        If source Is Nothing OrElse size <= 0 Then
            Return source
        End If

        If source.Width <= size AndAlso source.Height <= size Then
            Return source
        End If

        ' The smaller ratio keeps the aspect ratio: 64×32 into 16 gives scale 0.25, so 16×8.
        Dim scale As Double = Math.Min(size / source.Width, size / source.Height)
        ' The minimum of 1 stops thin images collapsing to zero: 1000×2 into 16 gives height
        ' 0.032, which becomes 1.
        Dim width As Integer = Math.Max(1, CInt(Math.Round(source.Width * scale)))
        Dim height As Integer = Math.Max(1, CInt(Math.Round(source.Height * scale)))

        Dim bitmap As New Bitmap(width, height)

        Using g As Graphics = Graphics.FromImage(bitmap)
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.PixelOffsetMode = PixelOffsetMode.HighQuality
            g.SmoothingMode = SmoothingMode.HighQuality
            g.DrawImage(source, 0, 0, width, height)
        End Using

        Return bitmap
    End Function
#End Region
End Class
