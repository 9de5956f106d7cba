' Manages the comments sidebar of the main PDF form and declares the form's shared state for its
' other tools. SetupComments docks a CommentsPanel and a drag splitter on the right of the scroll
' container, and keeps panel visibility, width and author name in AppSettings. Document changes
' and undo/redo state changes restart a 300 ms timer, which delays reacting until events stop
' arriving. RefreshCommentsPanel rereads the file's own annotations, cached by path and write
' time, and BuildCommentItems merges them with the editor's objects into one list ordered by page
' and position. Each editor object's thread lives in documentComments, created on first use by
' GetOrCreateComment. SetupComments hooks viewer and undo/redo events only if continuousViewer and
' undoRedoManager are already assigned when it runs.
Option Strict On
Option Explicit On

Imports System.IO

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    Private commentsPanel As CommentsPanel = Nothing
    Private commentsSplitter As Panel = Nothing
    Private mnuComments As ToolStripMenuItem = Nothing
    ''' <summary>
    ''' Comment threads for editor objects, keyed by the object's Id. GetOrCreateComment adds an
    ''' entry the first time an object is listed, so later rebuilds show the same author, date and
    ''' replies.
    ''' </summary>
    Private documentComments As New Dictionary(Of Guid, DocumentComment)()
    ' Comments and replies read from the original PDF document.
    Private pdfOnlyComments As New List(Of PdfAnnotationComment)()
    ''' <summary>
    ''' Cache key for pdfOnlyComments, built from the file path and its last write time. An empty
    ''' value forces the next reload to read the file.
    ''' </summary>
    Private pdfOnlyCommentsKey As String = ""
    Private commentsRefreshTimer As Timer = Nothing
    ''' <summary>
    ''' X screen position where a splitter drag started. A value of -1 means no drag is in progress,
    ''' and MouseMove and MouseUp ignore the mouse.
    ''' </summary>
    Private commentsSplitterDragX As Integer = -1
    Private commentsSplitterStartWidth As Integer = 0

    Private textCompareWindow As TextCompareForm = Nothing
    Private btnToolDimension As Button = Nothing

    ''' <summary>DPI/DPI-modus-onafhankelijke schalingsfactor voor dialogen.</summary>
    Private _uiScale As Double = 0

    ' AcroForm fields of the document.
    Private formFields As New List(Of PdfFormField)()
    Private formWidgetsByPage As New Dictionary(Of Integer, List(Of PdfFormWidget))()
    ' On-screen values of AcroForm fields (name -> value).
    Private pendingFormValues As New Dictionary(Of String, String)(StringComparer.Ordinal)
    Private formFieldsKey As String = ""
    Private mnuHighlightFormFields As ToolStripMenuItem = Nothing

    Private documentHeaderFooter As HeaderFooterSettings = Nothing
    Private selectedInk As InkObject = Nothing
    ' State of the tool to draw ink.
    Private currentInkIsHighlighter As Boolean = False

    Private currentPenColor As Color = Color.FromArgb(0, 70, 200)
    Private currentPenWidth As Single = 2.0F
    Private currentHighlighterColor As Color = Color.FromArgb(255, 230, 0)
    Private currentHighlighterWidth As Single = 12.0F

    Private btnToolPen As Button = Nothing
    Private btnToolHighlighter As Button = Nothing
    Private btnToolHighlightText As Button = Nothing
    Private btnToolUnderlineText As Button = Nothing
    Private btnToolStrikeText As Button = Nothing
    Private ReadOnly _pendingMarkupRemovalKeys As New List(Of String)()
    Private btnToolMeasureLength As Button = Nothing
    Private btnToolMeasureArea As Button = Nothing
    Private btnToolMeasureRadius As Button = Nothing
    Private btnToolMeasureDiameter As Button = Nothing
    Private btnToolMeasureAngle As Button = Nothing
    Private btnToolMeasureCount As Button = Nothing

    Private btnToolCircle As Button = Nothing

    ' Snap-index per page.
    Private snapIndexCache As New Dictionary(Of Integer, SnapIndex)()
    Private snapIndexOwner As Object = Nothing

    Private documentMenuItems As New List(Of ToolStripMenuItem)()

    ' Eigen mouse zoom for the continuous viewer.
    Private wheelZoomAccumulator As Integer = 0
    Private zoomAnimationTimer As Timer = Nothing
    Private zoomAnimationTargetPercent As Integer = 0
    Private zoomAnimationTarget As Single = 0
    Private zoomAnimationPoint As Point = Point.Empty

    Private navigationPanel As NavigationPanel = Nothing
    Private navigationSplitter As Panel = Nothing
    Private mnuLayers As ToolStripMenuItem = Nothing
    Private mnuBookmarks As ToolStripMenuItem = Nothing
    Private navigationRefreshTimer As Timer = Nothing
    Private layerApplyTimer As Timer = Nothing
    Private pendingLayerStates As Dictionary(Of Integer, Boolean) = Nothing
    Private navigationLoadedKey As String = ""
    ''' <summary>
    ''' Layer keys are compared ordinally, so their case must match exactly.
    ''' </summary>
    Private hiddenLayerKeys As New HashSet(Of String)(StringComparer.Ordinal)
    Private navigationSplitterDragX As Integer = -1
    Private navigationSplitterStartWidth As Integer = 0
    Private pendingBookmarkPage As Integer = -1
    Private pendingBookmarkTop As Single = 0
    Private untitledDocument As Boolean = False
    Private openingUntitled As Boolean = False
    Private startScreen As StartPanel = Nothing
    Private propertiesSeparatorBaseLeft As Integer = -1
    Private propertiesTitleAreaRight As Integer = -1
    Private ReadOnly propertiesShiftedControls As New Dictionary(Of Control, (Left As Integer, Top As Integer))()
    Private recoveryTimer As Timer = Nothing
    ''' <summary>
    ''' Generated once per form instance as 32 hex digits with no hyphens, so each open window has
    ''' its own identifier.
    ''' </summary>
    Private ReadOnly recoveryId As String = Guid.NewGuid().ToString("N")
    Private savingRecovery As Boolean = False
    Private untitledSuggestedFolder As String = ""

    ' Redactions waiting to be applied.
    Private btnToolRedact As Button = Nothing
    Private redactionMarks As New Dictionary(Of Integer, List(Of RectangleF))()
    Private applyingRedactions As Boolean = False

    ' Search.
    Private pnlSearch As Panel = Nothing
    Private txtSearch As TextBox = Nothing
    Private chkSearchMatchCase As CheckBox = Nothing
    Private lblSearchResult As Label = Nothing
    Private searchHits As New List(Of SearchHit)()
    Private currentSearchHit As Integer = -1
    Private lastSearchQuery As String = Nothing
    Private lastSearchMatchCase As Boolean = False
    Private searchTextCache As New Dictionary(Of Integer, List(Of PdfTextChar))()
    Private searchDelayTimer As Timer = Nothing
    Private documentSecurity As PdfSecurityState = Nothing
    ' Tool for drawing shapes: False = rectangle, True = ellipse.
    Private currentShapeIsEllipse As Boolean = False
    Private btnToolEllipse As Button = Nothing
    Private btnToolSignature As Button = Nothing

    ' Stamp properties.
    Private btnToolStamp As Button = Nothing
    Private currentStampText As String = "APPROVED"
    Private currentStampColor As Color = Color.FromArgb(0, 140, 60)
    Private btnToolSticky As Button = Nothing
    Private btnToolTextSelect As Button = Nothing
    Private thumbnailPanel As PageThumbnailPanel = Nothing
    Private thumbnailSplitter As Panel = Nothing
    Private mnuThumbnails As ToolStripMenuItem = Nothing
    Private ReadOnly toolGroups As New List(Of ToolGroup)()
    Private ReadOnly toolButtonSelected As New Dictionary(Of Button, Boolean)()
    Private ReadOnly toolGroupByButton As New Dictionary(Of Button, ToolGroup)()
    ' Enige PDF-viewer.
    Private continuousViewer As ContinuousPdfViewer = Nothing

    ' Enige editor manager.
    Private editorManager As EditorDocumentManager = Nothing

    Private currentFilePath As String = ""
    Private workingPdfPath As String = ""
    Private structuralDocumentModified As Boolean = False

    ' Enige PDF renderer instance.
    Private pdfRenderer As IPdfRenderer = Nothing
    ' Enige metadata store.
    Private metadataStore As EditorMetadataStore = Nothing
    Private selectedNote As NoteObject = Nothing

    Private selectedLine As LineObject = Nothing

    Private selectedFreeArrow As FreeArrowObject = Nothing

    Private selectedRectangle As RectangleObject = Nothing
    Private currentPageIndex As Integer = 0

    Private undoRedoManager As UndoRedoManager = Nothing
    Private undoRedoToolTip As ToolTip = Nothing

    Private currentLineColor As Color = Color.Black
    Private currentLineWidth As Single = 2.0F
    Private updatingLineProperties As Boolean = False

    Private currentFreeArrowColor As Color = Color.Black
    Private currentFreeArrowWidth As Single = 2.0F
    Private currentFreeArrowHeadLength As Single = 12.0F
    Private currentFreeArrowHeadWidth As Single = 7.0F
    Private updatingProperties As Boolean = False

    Private currentRectangleColor As Color = Color.Black
    Private currentRectangleWidth As Single = 2.0F
    Private currentRectangleFillColor As Color = Color.LightYellow
    Private currentRectangleFillEnabled As Boolean = False
    Private currentRectangleFillOpacity As Integer = 25

    Private selectedText As TextObject = Nothing
    Private pendingImageData As Byte() = Nothing
    Private pendingImageMaxWidth As Single = 200.0F
    Private pendingImageMaxHeight As Single = 150.0F
    Private pendingImageCentered As Boolean = False

    Private selectedImage As ImageObject = Nothing

    Private currentEditorTool As EditorTool = EditorTool.Select
    Private currentFreeArrowHeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow
    Private currentFreeArrowHasStartHead As Boolean = False
    Private currentFreeArrowStartHeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow
    Private lblArrowHeadStyle As Label = Nothing
    Private lblArrowStartHead As Label = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Uses the icon embedded in the running executable as the window icon. Any failure is
    ''' swallowed, and the form keeps whatever icon it already had.
    ''' </summary>
    Private Sub Form1_Load_Branding(sender As Object, e As EventArgs) Handles Me.Load
        Try
            Dim appIcon As Icon = Drawing.Icon.ExtractAssociatedIcon(Application.ExecutablePath)
            If appIcon IsNot Nothing Then
                Me.Icon = appIcon
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Each release step has its own Try. A failure while unloading the viewer therefore still lets
    ''' the renderer be disposed. The renderer field is cleared after Dispose so it is never used
    ''' again after disposal.
    ''' </summary>
    Private Sub Form1_FormClosed_Cleanup(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        Try
            UnloadViewerEngine()
        Catch
        End Try
        Try
            If pdfRenderer IsNot Nothing Then
                pdfRenderer.Dispose()
                pdfRenderer = Nothing
            End If
        Catch
        End Try
        ' Temporary files are cleaned up last, after the viewer and renderer have been released.
        ' This step has no Try of its own.
        QuataviaTemp.CleanupCurrentSession()
    End Sub

    Private Sub SetupComments()
        ' The saved width is used as the starting width of the panel.
        commentsPanel = New CommentsPanel() With {.Dock = DockStyle.Right, .Width = GetSavedCommentsWidth(), .Font = Me.Font}
        commentsSplitter = New Panel() With {.Dock = DockStyle.Right, .Width = Math.Max(3, Ui(5)), .BackColor = Color.FromArgb(215, 215, 215), .Cursor = Cursors.VSplit}
        AddHandler commentsSplitter.MouseDown, AddressOf CommentsSplitter_MouseDown
        AddHandler commentsSplitter.MouseMove, AddressOf CommentsSplitter_MouseMove
        AddHandler commentsSplitter.MouseUp, AddressOf CommentsSplitter_MouseUp
        ' The splitter is added before the panel. WinForms docks controls from the back of the
        ' z-order, so the panel takes the far right edge and the splitter sits just to its left.
        pnlScrollContainer.Controls.Add(commentsSplitter)
        pnlScrollContainer.Controls.Add(commentsPanel)
        ' Bringing the viewer to the front means it is laid out after both right-docked controls,
        ' so it takes the remaining space instead of being overlapped.
        continuousViewer.BringToFront()
        AddHandler commentsPanel.ItemClicked, AddressOf CommentsPanel_ItemClicked
        AddHandler commentsPanel.ReplyPosted, AddressOf CommentsPanel_ReplyPosted
        AddHandler commentsPanel.CommentTextEdited, AddressOf CommentsPanel_CommentTextEdited
        AddHandler commentsPanel.ReplyDeleted, AddressOf CommentsPanel_ReplyDeleted
        AddHandler commentsPanel.SetAuthorRequested, AddressOf AskCommentAuthor
        ' Closing from the panel hides it and also stores the hidden state, the same as toggling
        ' it off from the menu.
        AddHandler commentsPanel.CloseRequested, Sub() ApplyCommentsVisible(True, False)
        commentsRefreshTimer = New Timer() With {.Interval = 300}
        AddHandler commentsRefreshTimer.Tick, AddressOf CommentsRefreshTimerTick
        If continuousViewer IsNot Nothing Then
            ' These handlers only schedule a refresh. Bursts of edits therefore lead to one
            ' rebuild after 300 ms of quiet instead of one rebuild per event.
            AddHandler continuousViewer.DocumentChanged, Sub() ScheduleCommentsRefresh()
        End If
        If undoRedoManager IsNot Nothing Then
            AddHandler undoRedoManager.StateChanged, Sub() ScheduleCommentsRefresh()
        End If
        ' Applies the stored visibility without writing it back. Startup therefore never changes
        ' the saved setting.
        ApplyCommentsVisible(False, AppSettings.GetBoolean("ShowComments", False))
    End Sub

    Private Function CreateCommentsMenuItem() As ToolStripMenuItem
        ' Reads the panel's current visibility for the check mark. If the menu is built before
        ' SetupComments, the mark starts cleared, and ApplyCommentsVisible sets it later.
        mnuComments = CreateMenuItem(Localization.Tr("&Comments"), "F6", Sub() ToggleComments(), False)
        mnuComments.Checked = commentsPanel IsNot Nothing AndAlso commentsPanel.Visible
        Return mnuComments
    End Function

    Private Sub ToggleComments()
        If commentsPanel IsNot Nothing Then
            ApplyCommentsVisible(True, Not commentsPanel.Visible)
        End If
    End Sub

    ''' <summary>
    ''' remember decides whether the choice is saved to AppSettings. show sets the visibility of
    ''' both the panel and its splitter. The panel is refreshed only when it becomes visible,
    ''' because hidden panels are never rebuilt.
    ''' </summary>
    Private Sub ApplyCommentsVisible(remember As Boolean, show As Boolean)
        If commentsPanel IsNot Nothing Then
            commentsPanel.Visible = show
            commentsSplitter.Visible = show
            If mnuComments IsNot Nothing Then
                mnuComments.Checked = show
            End If
            If remember Then
                AppSettings.SetBoolean("ShowComments", show)
            End If
            If show Then
                RefreshCommentsPanel()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored width only if it parses as an integer greater than 100. Otherwise, for
    ''' example when no value is stored or the value is 80, it falls back to Ui(340).
    ''' </summary>
    Private Function GetSavedCommentsWidth() As Integer
        Dim savedWidth As Integer = 0
        If Integer.TryParse(AppSettings.GetString("CommentsWidth", ""), savedWidth) AndAlso savedWidth > 100 Then
            Return savedWidth
        End If
        Return Ui(340)
    End Function

    ''' <summary>
    ''' Records the start of a left-button drag in screen coordinates and captures the mouse, so
    ''' MouseMove keeps firing even when the cursor leaves the thin splitter.
    ''' </summary>
    Private Sub CommentsSplitter_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            commentsSplitterDragX = Cursor.Position.X
            commentsSplitterStartWidth = commentsPanel.Width
            commentsSplitter.Capture = True
        End If
    End Sub

    Private Sub CommentsSplitter_MouseMove(sender As Object, e As MouseEventArgs)
        If commentsSplitterDragX >= 0 Then
            ' The panel is docked on the right, so moving the cursor left makes it wider. For
            ' example, a start width of 340 with a drag from X 1000 to X 950 gives 390.
            Dim newWidth As Integer = commentsSplitterStartWidth + (commentsSplitterDragX - Cursor.Position.X)
            ' The width is kept between Ui(200) and half the container's client width. If half the
            ' container is smaller than Ui(200), the upper limit is raised to Ui(200) so the range
            ' stays valid.
            Dim maxWidth As Integer = Math.Max(Ui(200), pnlScrollContainer.ClientSize.Width \ 2)
            commentsPanel.Width = Math.Max(Ui(200), Math.Min(maxWidth, newWidth))
        End If
    End Sub

    Private Sub CommentsSplitter_MouseUp(sender As Object, e As MouseEventArgs)
        If commentsSplitterDragX >= 0 Then
            commentsSplitterDragX = -1
            commentsSplitter.Capture = False
            ' The width is saved only when the drag ends, not on every mouse move.
            AppSettings.SetString("CommentsWidth", commentsPanel.Width.ToString())
        End If
    End Sub

    ''' <summary>
    ''' A missing or blank saved name falls back to the Windows user name. Comments therefore always
    ''' get a non-blank author.
    ''' </summary>
    Private Function GetCommentAuthor() As String
        Dim author As String = AppSettings.GetString("CommentAuthor", "")
        If String.IsNullOrWhiteSpace(author) Then
            author = Environment.UserName
        End If
        Return author
    End Function

    Private Sub AskCommentAuthor()
        ' InputBox returns an empty string on Cancel, so cancelling or entering only spaces leaves
        ' the saved name unchanged. Other input is saved trimmed.
        Dim author As String = InputBox(Localization.Tr("Name shown with your comments and replies:"), Localization.Tr("Author Name"), GetCommentAuthor())
        If Not String.IsNullOrWhiteSpace(author) Then
            AppSettings.SetString("CommentAuthor", author.Trim())
        End If
    End Sub

    ''' <summary>
    ''' Restarting the timer postpones its tick. Each call pushes the refresh another 300 ms into
    ''' the future. Nothing happens after the form is disposed or before SetupComments has created
    ''' the timer.
    ''' </summary>
    Private Sub ScheduleCommentsRefresh()
        If commentsRefreshTimer IsNot Nothing AndAlso Not IsDisposed Then
            commentsRefreshTimer.Stop()
            commentsRefreshTimer.Start()
        End If
    End Sub

    ''' <summary>
    ''' Does nothing while the panel is hidden. Any exception while reading or building is
    ''' swallowed, so the panel keeps showing its previous items.
    ''' </summary>
    Private Sub RefreshCommentsPanel()
        If commentsPanel IsNot Nothing AndAlso commentsPanel.Visible Then
            Try
                ReloadPdfOnlyComments()
                commentsPanel.SetItems(BuildCommentItems())
            Catch ex As Exception
            End Try
        End If
    End Sub

    Private Sub ReloadPdfOnlyComments()
        ' With no open document or no current file, the cache is cleared. The next valid call
        ' therefore always reads the file again.
        If pdfRenderer Is Nothing OrElse Not pdfRenderer.IsOpen OrElse String.IsNullOrWhiteSpace(currentFilePath) Then
            pdfOnlyComments = New List(Of PdfAnnotationComment)()
            pdfOnlyCommentsKey = ""
            Return
        End If
        Dim pdfPath As String = GetActivePdfPath()
        Dim key As String
        Try
            ' Including the write time in the key means a file saved again under the same path is
            ' read again. If the time cannot be read, the key is the bare path, and later changes
            ' are not noticed until the key changes.
            key = pdfPath & "|" & File.GetLastWriteTimeUtc(pdfPath).Ticks.ToString()
        Catch
            key = pdfPath
        End Try
        If key <> pdfOnlyCommentsKey Then
            Try
                ' Annotations marked internal are dropped, so only the file's own comments remain.
                ' A read failure gives an empty list, and the key is still stored, so the same
                ' file is not retried until it changes.
                pdfOnlyComments = PdfCommentReader.ReadComments(pdfPath).Values.Where(Function(c) Not c.IsInternal).ToList()
            Catch
                pdfOnlyComments = New List(Of PdfAnnotationComment)()
            End Try
            pdfOnlyCommentsKey = key
        End If
    End Sub

    ''' <summary>
    ''' Editor objects come first, page by page, and then the annotations read from the file. The
    ''' final sort by page index, then visual Y, then X decides the order shown.
    ''' </summary>
    Private Function BuildCommentItems() As List(Of CommentPanelItem)
        Dim items As New List(Of CommentPanelItem)()
        If editorManager Is Nothing OrElse editorManager.Document Is Nothing OrElse pdfRenderer Is Nothing OrElse Not pdfRenderer.IsOpen Then
            Return items
        End If
        For Each page As EditorPage In editorManager.Document.Pages
            Dim visualHeight As Single = GetVisualPageHeight(page.PageIndex)
            For Each obj As EditorObject In page.Objects
                Dim objectItem As CommentPanelItem = CreateCommentItem(obj, page.PageIndex, visualHeight)
                If objectItem IsNot Nothing Then
                    items.Add(objectItem)
                End If
            Next
        Next
        Dim pdfium As PdfiumRenderer = TryCast(pdfRenderer, PdfiumRenderer)
        For Each pdfComment As PdfAnnotationComment In pdfOnlyComments
            ' Annotations whose page index is outside the open document's page range are skipped.
            If pdfComment.PageIndex >= 0 AndAlso pdfComment.PageIndex < pdfRenderer.PageCount Then
                Dim visualRect As RectangleF = RectangleF.Empty
                ' The visual rectangle stays Empty when the renderer is not a PdfiumRenderer or
                ' the conversion throws. Such items then sort to the start of their page.
                If pdfium IsNot Nothing Then
                    Try
                        visualRect = pdfium.PageRectToVisual(pdfComment.PageIndex, pdfComment.PdfRect.Left, pdfComment.PdfRect.Top, pdfComment.PdfRect.Right, pdfComment.PdfRect.Bottom)
                    Catch
                    End Try
                End If
                ' The "pdf:" prefix keeps these keys apart from editor item keys, which are object
                ' GUIDs in 32-digit form. File annotations are read-only here, with no reply and
                ' no text editing.
                Dim pdfItem As New CommentPanelItem() With {
                    .Key = "pdf:" & pdfComment.Key,
                    .PageIndex = pdfComment.PageIndex,
                    .VisualRect = visualRect,
                    .Kind = KindForSubtype(pdfComment.Subtype),
                    .TypeName = Localization.Tr(NameForSubtype(pdfComment.Subtype)),
                    .Author = pdfComment.Author,
                    .Created = pdfComment.Created,
                    .Text = pdfComment.Contents,
                    .CanReply = False,
                    .CanEditText = False
                }
                pdfItem.Replies.AddRange(pdfComment.Replies)
                items.Add(pdfItem)
            End If
        Next
        Return items.OrderBy(Function(i) i.PageIndex).ThenBy(Function(i) i.VisualRect.Y).ThenBy(Function(i) i.VisualRect.X).ToList()
    End Function

    ''' <summary>
    ''' Returns the renderer's height for the page. If that lookup throws, 792 is returned, so the
    ''' coordinate flips still have a value.
    ''' </summary>
    Private Function GetVisualPageHeight(pageIndex As Integer) As Single
        Try
            Return pdfRenderer.GetPageSize(pageIndex).Height
        Catch
            Return 792.0F
        End Try
    End Function

    ''' <summary>
    ''' Creates the thread lazily with the current author and the local time as both created and
    ''' modified time. The thread is stored right away, so its author and date stay fixed on later
    ''' rebuilds.
    ''' </summary>
    Private Function GetOrCreateComment(objectId As Guid) As DocumentComment
        Dim comment As DocumentComment = Nothing
        If Not documentComments.TryGetValue(objectId, comment) Then
            comment = New DocumentComment() With {.ObjectId = objectId, .Author = GetCommentAuthor(), .Created = DateTime.Now, .Modified = DateTime.Now}
            documentComments(objectId) = comment
        End If
        Return comment
    End Function

    ''' <summary>
    ''' Maps one editor object to a panel item with a kind string, a display name, optional body
    ''' text and a rectangle in visual coordinates. The casts are checked in order and the first
    ''' match wins, so a type that also matches a later cast is handled by the earlier branch.
    ''' Objects of any other type return Nothing and are left out of the list.
    ''' </summary>
    Private Function CreateCommentItem(obj As EditorObject, pageIndex As Integer, visualHeight As Single) As CommentPanelItem
        Dim kind As String
        Dim typeName As String
        Dim bodyText As String = Nothing
        Dim rect As RectangleF
        Dim note As NoteObject = TryCast(obj, NoteObject)
        Dim textObj As TextObject = TryCast(obj, TextObject)
        Dim rectObj As RectangleObject = TryCast(obj, RectangleObject)
        Dim lineObj As LineObject = TryCast(obj, LineObject)
        Dim arrowObj As FreeArrowObject = TryCast(obj, FreeArrowObject)
        Dim inkObj As InkObject = TryCast(obj, InkObject)
        Dim imageObj As ImageObject = TryCast(obj, ImageObject)
        Dim sticky As StickyNoteObject = TryCast(obj, StickyNoteObject)
        Dim markup As TextMarkupObject = TryCast(obj, TextMarkupObject)
        Dim stamp As StampObject = TryCast(obj, StampObject)
        Dim dimension As DimensionObject = TryCast(obj, DimensionObject)
        Dim measure As MeasureObject = TryCast(obj, MeasureObject)

        ' Measurements use the line kind. The label depends on the measurement kind, and any
        ' unlisted kind, including length, is labelled as length. The label is followed by the
        ' object's own display text.
        If measure IsNot Nothing Then
            kind = "line"
            Select Case measure.Kind
                Case "Area"
                    typeName = Localization.Pick("Area: ", "Oppervlakte: ")
                Case "Radius"
                    typeName = Localization.Pick("Radius: ", "Straal: ")
                Case "Diameter"
                    typeName = Localization.Pick("Diameter: ", "Diameter: ")
                Case "Angle"
                    typeName = Localization.Pick("Angle: ", "Hoek: ")
                Case "Count"
                    typeName = Localization.Pick("Count: ", "Telling: ")
                Case Else
                    typeName = Localization.Pick("Length: ", "Lengte: ")
            End Select
            typeName &= measure.DisplayText()
            rect = measure.GetRectangle()
        ElseIf dimension IsNot Nothing Then
            kind = "line"
            typeName = Localization.Tr("Dimension: ") & dimension.DisplayText()
            rect = dimension.GetRectangle()
        ElseIf stamp IsNot Nothing Then
            kind = "stamp"
            typeName = Localization.Tr("Stamp: ") & stamp.StampText
            rect = New RectangleF(stamp.X, stamp.Y, stamp.Width, stamp.Height)
        ElseIf markup IsNot Nothing Then
            ' Underline and Squiggly share the underline kind. Every other markup kind, not only
            ' highlight, uses the highlighter kind.
            Select Case markup.Kind
                Case "Underline", "Squiggly"
                    kind = "underline"
                Case "StrikeOut"
                    kind = "strikeout"
                Case Else
                    kind = "highlighter"
            End Select
            typeName = TextMarkupObject.DisplayName(markup.Kind)
            ' Line breaks become spaces and the text is trimmed. It is then cut to 80 characters
            ' plus "...", so a 100-character selection shows its first 80 characters. The text is
            ' wrapped in typographic double quotes only when something is left.
            Dim marked As String = If(markup.MarkedText, "").Replace(vbCr, " ").Replace(vbLf, " ").Trim()
            If marked.Length > 80 Then
                marked = marked.Substring(0, 80) & "..."
            End If
            If marked <> "" Then
                typeName = typeName & ": " & ChrW(&H201C) & marked & ChrW(&H201D)
            End If
            rect = New RectangleF(markup.X, markup.Y, markup.Width, markup.Height)
        ElseIf sticky IsNot Nothing Then
            kind = "sticky"
            typeName = Localization.Tr("Sticky Note")
            ' A missing sticky text becomes an empty string. The body text is therefore never
            ' Nothing for sticky notes, and the item shows that text instead of a separate
            ' comment.
            bodyText = If(sticky.Text, "")
            ' Sticky notes use a fixed 20 by 20 box at their position instead of a stored size.
            rect = New RectangleF(sticky.X, sticky.Y, 20.0F, 20.0F)
        ElseIf note IsNot Nothing Then
            kind = "note"
            typeName = Localization.Tr("Note")
            ' A non-blank title is placed on its own line above the note text. Otherwise only the
            ' text is shown.
            bodyText = If(String.IsNullOrWhiteSpace(note.Title), note.Text, note.Title & Environment.NewLine & note.Text)
            rect = New RectangleF(note.X, note.Y, note.Width, note.Height)
        ElseIf textObj IsNot Nothing Then
            kind = "text"
            typeName = Localization.Tr("Text Box")
            bodyText = textObj.Text
            rect = New RectangleF(textObj.X, textObj.Y, textObj.Width, textObj.Height)
        ElseIf rectObj IsNot Nothing Then
            kind = If(rectObj.IsEllipse, "ellipse", "rect")
            typeName = If(rectObj.IsEllipse, Localization.Tr("Ellipse"), Localization.Tr("Rectangle"))
            ' Rectangle Y is measured upward, so it is flipped against the page height. For
            ' example, Y 100 and height 50 on a 792-high page give a top of 642.
            rect = New RectangleF(rectObj.X, visualHeight - rectObj.Y - rectObj.Height, rectObj.Width, rectObj.Height)
        ElseIf lineObj IsNot Nothing Then
            kind = "line"
            typeName = Localization.Tr("Line")
            rect = BoundsYUp(lineObj.StartX, lineObj.StartY, lineObj.EndX, lineObj.EndY, visualHeight)
        ElseIf arrowObj IsNot Nothing Then
            kind = "arrow"
            typeName = Localization.Tr("Arrow")
            rect = BoundsYUp(arrowObj.StartX, arrowObj.StartY, arrowObj.EndX, arrowObj.EndY, visualHeight)
        ElseIf inkObj IsNot Nothing Then
            ' Ink is flipped the same way as rectangles, using its computed bounds.
            kind = If(inkObj.IsHighlighter, "highlighter", "pen")
            typeName = If(inkObj.IsHighlighter, Localization.Tr("Highlighter"), Localization.Tr("Pen"))
            Dim inkBounds As RectangleF = inkObj.GetBounds()
            rect = New RectangleF(inkBounds.X, visualHeight - inkBounds.Y - inkBounds.Height, inkBounds.Width, inkBounds.Height)
        ElseIf imageObj IsNot Nothing Then
            kind = "image"
            typeName = Localization.Tr("Image")
            rect = New RectangleF(imageObj.X, imageObj.Y, imageObj.Width, imageObj.Height)
        Else
            Return Nothing
        End If

        ' Every listed object gets a stored thread here, even if nobody has commented on it yet.
        Dim comment As DocumentComment = GetOrCreateComment(obj.Id)
        Dim item As New CommentPanelItem() With {
            .Key = obj.Id.ToString("N"),
            .ObjectId = obj.Id,
            .PageIndex = pageIndex,
            .VisualRect = rect,
            .Kind = kind,
            .TypeName = typeName,
            .Author = comment.Author,
            .Created = comment.Created
        }
        ' Objects with their own body text show that text. Others show the separate comment text.
        ' A text box whose Text is Nothing falls back to the comment text.
        item.Text = If(bodyText, comment.CommentText)
        item.CanReply = True
        ' Text is editable when the object has no body text of its own, or for sticky notes, where
        ' editing changes the note's text.
        item.CanEditText = bodyText Is Nothing OrElse sticky IsNot Nothing
        item.Replies.AddRange(comment.Replies)
        Return item
    End Function

    ''' <summary>
    ''' Builds a box from two points whose Y grows upward, and flips it into visual coordinates. For
    ''' example, (10,700) and (60,650) with height 792 give left 10, top 92, width 50 and height 50.
    ''' </summary>
    Private Shared Function BoundsYUp(x1 As Single, y1 As Single, x2 As Single, y2 As Single, visualHeight As Single) As RectangleF
        Dim left As Single = Math.Min(x1, x2)
        Dim top As Single = Math.Max(y1, y2)
        Return New RectangleF(left, visualHeight - top, Math.Abs(x2 - x1), Math.Abs(y2 - y1))
    End Function

End Class
