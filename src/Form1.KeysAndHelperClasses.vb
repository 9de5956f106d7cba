Imports System.ComponentModel
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Security.Principal
Imports System.Text
Imports System.Text.Json

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter


    ' Standaardafmeting voor nieuwe notes
    Private Const DEFAULT_NOTE_WIDTH As Single = 180.0F
    ''' <summary>
    ''' Used only as the starting height of a note placed with the Note tool, which is also flagged
    ''' AutoSizeToText. The width constant is reused for new text boxes and for the left-side note
    ''' offset.
    ''' </summary>
    Private Const DEFAULT_NOTE_HEIGHT As Single = 60.0F

    ''' <summary>
    ''' Declared WithEvents so handlers can attach to these combo boxes through Handles clauses.
    ''' </summary>
    Private WithEvents cboArrowHeadStyle As ComboBox
    Private WithEvents cboArrowStartHead As ComboBox

    ''' <summary>
    ''' Keeps the toolbar and the document's dirty flag in step with the undo history, and returns
    ''' early when there is no undo manager. Each button gets its own null check, so a missing Undo
    ''' button does not stop the Redo button from updating.
    ''' </summary>
    Private Sub UndoRedoManager_StateChanged()
        If undoRedoManager Is Nothing Then
            Return
        End If
        If tsbUndo IsNot Nothing Then
            tsbUndo.Enabled = undoRedoManager.CanUndo
        End If

        If tsbRedo IsNot Nothing Then
            tsbRedo.Enabled = undoRedoManager.CanRedo
        End If

        If tsbUndo IsNot Nothing Then
            If undoRedoManager.CanUndo Then
                ' The tooltip names the pending action, such as "Undo: " plus the manager's
                ' description, and ends with the shortcut keys that ProcessCmdKey routes to the
                ' same manager.
                tsbUndo.ToolTipText = Localization.Tr("Undo: ") &
                                      undoRedoManager.UndoDescription &
                                      " (Ctrl+Z)"
            Else
                tsbUndo.ToolTipText = Localization.Tr("Undo")
            End If
        End If

        If tsbRedo IsNot Nothing Then
            If undoRedoManager.CanRedo Then
                tsbRedo.ToolTipText = Localization.Tr("Redo: ") &
                                      undoRedoManager.RedoDescription &
                                      " (Ctrl+Y / Ctrl+Shift+Z)"
            Else
                tsbRedo.ToolTipText = Localization.Tr("Redo")
            End If
        End If
        ' The document counts as modified if the undo manager reports changes or if
        ' structuralDocumentModified is set. A structural change therefore keeps the document
        ' dirty even after every undoable edit has been undone.
        If editorManager IsNot Nothing AndAlso editorManager.Document IsNot Nothing Then
            editorManager.Document.IsModified = undoRedoManager.IsModified OrElse structuralDocumentModified
        End If
        ' Runs after the modified flag is set, so the title reflects the flag just computed.
        UpdateFormTitle()

    End Sub
    ''' <summary>
    ''' Places a new object at a click, based on the active tool. pagePoint is in zoomed page
    ''' pixels. Each tool branch exits when it finishes, so at most one object type is created per
    ''' click. currentPageIndex is updated before any branch, so it changes even when no tool acts.
    ''' </summary>
    Private Sub ContinuousViewer_PagePointClicked(pageIndex As Integer, pagePoint As Point)
        currentPageIndex = pageIndex
        If currentEditorTool = EditorTool.StickyNote Then
            PlaceStickyNote(pageIndex, pagePoint)
            Exit Sub
        End If

        If currentEditorTool = EditorTool.Stamp Then
            PlaceStamp(pageIndex, pagePoint)
            Exit Sub
        End If

        If currentEditorTool = EditorTool.Image Then
            If pdfRenderer IsNot Nothing AndAlso pdfRenderer.IsOpen Then
                ' With no pending image bytes, the tool silently reverts to Select and no message
                ' is shown.
                If pendingImageData Is Nothing OrElse pendingImageData.Length = 0 Then

                    SetEditorTool(EditorTool.Select, True)
                    Exit Sub
                End If
                Try
                    ' Afmetingen van het afbeelding vaststellen
                    Dim imgWidth As Single, imgHeight As Single
                    ' The image is decoded only to read its pixel size. The temporary stream and
                    ' image are disposed right away, and the stored bytes are the original array,
                    ' not a re-encoding.
                    Using msSize As New MemoryStream(pendingImageData)
                        Using tmpImage As Image = Image.FromStream(msSize)
                            imgWidth = tmpImage.Width
                            imgHeight = tmpImage.Height
                        End Using
                    End Using
                    If imgWidth <= 0 OrElse imgHeight <= 0 Then
                        Throw New InvalidOperationException(Localization.Tr("The image has invalid dimensions."))
                    End If

                    ' Omzetting van schermcoördinaten (pixels) naar PDF-punten
                    Dim pdfX As Single = pagePoint.X / continuousViewer.ZoomFactor
                    ' Dividing by ZoomFactor turns screen pixels into page points. For example, at
                    ' zoom 2 a click at (300, 200) becomes (150, 100).
                    Dim pdfY As Single = pagePoint.Y / continuousViewer.ZoomFactor

                    ' Schaalfactor berekenen zodat niet groter dan max dimensies
                    Dim maxW As Single = pendingImageMaxWidth
                    Dim maxH As Single = pendingImageMaxHeight
                    ' The scale fits the image inside the pending maximum box while keeping its
                    ' aspect ratio. For example, 800x300 inside 200x150 gives Min(0.25, 0.5) =
                    ' 0.25, so the image becomes 200x75. A 100x50 image gives Min(2, 3) = 2, which
                    ' the next line clamps to 1, so it keeps its size.
                    Dim scale As Single = Math.Min(maxW / imgWidth, maxH / imgHeight)
                    If scale > 1.0F Then scale = 1.0F ' niet upscalen
                    Dim newWidth As Single = imgWidth * scale
                    Dim newHeight As Single = imgHeight * scale
                    ' Maak een nieuw ImageObject aan
                    Dim imgObj As New ImageObject()
                    imgObj.PageIndex = pageIndex
                    imgObj.X = pdfX
                    imgObj.Y = pdfY
                    imgObj.Width = newWidth
                    imgObj.Height = newHeight
                    ' The object gets its own copy of the array, so resetting pendingImageData in
                    ' Finally does not touch it.
                    imgObj.ImageData = CType(pendingImageData.Clone(), Byte())
                    imgObj.Rotation = 0
                    ' When centered placement is requested, the click point becomes the image's
                    ' centre instead of its top-left corner.
                    If pendingImageCentered Then
                        imgObj.X -= newWidth / 2
                        imgObj.Y -= newHeight / 2
                    End If

                    ' Begrens positie zodat het binnen de pagina valt
                    Dim pageSize As SizeF = pdfRenderer.GetPageSize(pageIndex)
                    ' Clamps the image so it fits on the page. For example, with a 595-wide page
                    ' and a 200-wide image, X = 500 is pulled back to 395. If the image is wider
                    ' than the page, maxX is 0 and X is pinned to the left edge.
                    Dim maxX As Single = Math.Max(0, pageSize.Width - imgObj.Width)
                    Dim maxY As Single = Math.Max(0, pageSize.Height - imgObj.Height)
                    imgObj.X = Math.Max(0, Math.Min(imgObj.X, maxX))
                    imgObj.Y = Math.Max(0, Math.Min(imgObj.Y, maxY))

                    ' The object is added to the document directly, and only afterwards is an
                    ' AddImageCommand pushed. refreshAction gives the command a way to redraw the
                    ' same page later.
                    editorManager.AddObject(imgObj)

                    Dim refreshAction As Action = Sub()
                                                      continuousViewer.RefreshEditorObjects(pageIndex)
                                                  End Sub
                    If undoRedoManager IsNot Nothing Then
                        Dim cmd As New AddImageCommand(editorManager, imgObj, refreshAction)
                        undoRedoManager.Push(cmd)
                    End If


                    editorManager.Document.IsModified = True
                    continuousViewer.RefreshEditorObjects(pageIndex)
                Catch ex As Exception
                    MessageBox.Show(
                        Localization.Tr("The image could not be placed.") &
                        Environment.NewLine & Environment.NewLine &
                        ex.Message,
                        Localization.Tr("Image"),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Error)
                Finally
                    ' Finally always resets the pending image state to its defaults (no data,
                    ' 200x150 maximum, not centered) and returns to Select. This happens on
                    ' success and on failure alike, so a failed image is not tried again on the
                    ' next click.
                    pendingImageData = Nothing
                    pendingImageMaxWidth = 200
                    pendingImageMaxHeight = 150
                    pendingImageCentered = False

                    SetEditorTool(EditorTool.Select, True)
                End Try
            End If
            Exit Sub
        End If
        ' The Text tool drops a default text box: "Text" in 12 pt black Segoe UI, the note width,
        ' and a fixed height of 40. It then clamps the box to the page the same way images are
        ' clamped.
        If currentEditorTool = EditorTool.Text Then
            If pdfRenderer IsNot Nothing AndAlso pdfRenderer.IsOpen Then
                Dim pdfX As Single = pagePoint.X / continuousViewer.ZoomFactor
                Dim pdfY As Single = pagePoint.Y / continuousViewer.ZoomFactor

                Dim newTextObj As New TextObject()
                newTextObj.PageIndex = pageIndex
                newTextObj.X = pdfX
                newTextObj.Y = pdfY
                newTextObj.Width = DEFAULT_NOTE_WIDTH
                newTextObj.Height = 40.0F ' Een standaard tekstvak hoogte
                newTextObj.Text = Localization.Tr("Text")
                newTextObj.FontFamily = "Segoe UI"
                newTextObj.FontSize = 12.0F
                newTextObj.TextColor = Color.Black
                newTextObj.Bold = False
                newTextObj.Italic = False

                ' Begrens de positie binnen de paginagrenzen
                Dim pageSize As SizeF = pdfRenderer.GetPageSize(pageIndex)
                ' If the box would cross the right or bottom edge, it is pulled back inside. A
                ' page narrower than the box pins X to 0.
                Dim maxX As Single = Math.Max(0, pageSize.Width - newTextObj.Width)
                Dim maxY As Single = Math.Max(0, pageSize.Height - newTextObj.Height)
                newTextObj.X = Math.Max(0, Math.Min(newTextObj.X, maxX))
                newTextObj.Y = Math.Max(0, Math.Min(newTextObj.Y, maxY))

                editorManager.AddObject(newTextObj)

                Dim refreshAction As Action = Sub()
                                                  continuousViewer.RefreshEditorObjects(pageIndex)
                                              End Sub
                If undoRedoManager IsNot Nothing Then
                    Dim cmd As New AddTextCommand(editorManager, newTextObj, refreshAction)
                    undoRedoManager.Push(cmd)
                End If

                editorManager.Document.IsModified = True
                continuousViewer.RefreshEditorObjects(pageIndex)

                ' Returns to Select after one placement. If no document is open, this branch does
                ' nothing and the Text tool stays active.
                SetEditorTool(EditorTool.Select, True)
            End If
            Exit Sub
        End If

        ' The rest of the method handles only the Note tool, which needs an open document.
        If currentEditorTool <> EditorTool.Note Then
            Return
        End If

        If pdfRenderer Is Nothing OrElse Not pdfRenderer.IsOpen Then
            Return
        End If

        Dim pdfX2 As Single = pagePoint.X / continuousViewer.ZoomFactor
        Dim pdfY2 As Single = pagePoint.Y / continuousViewer.ZoomFactor
        Dim pageSize2 As SizeF = pdfRenderer.GetPageSize(pageIndex)
        ' The arrow's end uses a bottom-up Y, found by subtracting from the page height, while the
        ' note keeps the top-down Y. For example, on an 842-high page a click at Y 100 gives an
        ' arrow end Y of 742.
        Dim arrowEndYPdf As Single = pageSize2.Height - pdfY2

        Using dialog As New FormNoteEditor()
            dialog.PrepareNewNote()

            Dim result As DialogResult = dialog.ShowDialog(Me)

            ' The tool returns to Select before the result is checked, so cancelling the dialog
            ' also leaves Note mode.
            SetEditorTool(EditorTool.Select, True)

            If result <> DialogResult.OK Then
                Return
            End If

            ' ========== Note object aanmaken ==========
            Dim newNote As New NoteObject()
            newNote.PageIndex = pageIndex
            newNote.Title = dialog.NoteTitle
            newNote.Text = dialog.NoteText
            newNote.FontSize = dialog.FontSizeValue
            newNote.BackgroundColor = dialog.BackgroundColorValue
            newNote.ForeColor = dialog.TextColorValue
            newNote.BorderColor = dialog.BorderColorValue
            newNote.AutoSizeToText = True
            ' 1. Bepaal of de klik rechts of links van het midden is
            If pdfX2 < pageSize2.Width / 2 Then
                newNote.X = pdfX2 + 30
            Else
                newNote.X = pdfX2 - DEFAULT_NOTE_WIDTH - 30
            End If

            ' 2. Begrens de X-as om er zeker van te zijn dat hij niet verdwijnt
            newNote.X = Math.Max(5, newNote.X)

            ' Unlike images and text boxes, the note's X and Y are only held at least 5 points
            ' from the top-left. Nothing here limits them against the right or bottom edge.
            newNote.Y = Math.Max(5, pdfY2 - 50)  ' 50 = iets omhoog (naar waar de pijl naartoe wijst)

            newNote.Width = DEFAULT_NOTE_WIDTH
            newNote.Height = DEFAULT_NOTE_HEIGHT

            ' ========== Verbindende arrow aanmaken ==========
            Dim arrow As New ArrowObject()
            ' Only the arrow's end point, at the click, and its style values from the dialog are
            ' assigned here. No start point is set in this method.
            arrow.PageIndex = pageIndex
            arrow.EndX = pdfX2
            arrow.EndY = arrowEndYPdf
            arrow.HeadLength = dialog.ArrowLength
            arrow.HeadWidth = dialog.ArrowWidth
            arrow.LineWidth = dialog.ArrowLineWidth
            arrow.LineColor = dialog.ArrowColorValue
            arrow.HeadStyle = dialog.ArrowHeadStyleValue
            ' The note and its arrow are added together in one call, and the page is redrawn
            ' before the undo command is recorded.
            editorManager.AddNoteWithArrow(newNote, arrow)
            editorManager.Document.IsModified = True
            continuousViewer.RefreshEditorObjects(pageIndex)

            Dim refreshAction2 As Action = Sub()
                                               continuousViewer.RefreshEditorObjects(pageIndex)
                                           End Sub
            If undoRedoManager IsNot Nothing Then
                ' The snapshot is taken after both objects were added. AddNoteCommand therefore
                ' captures the pair exactly as placed, including any values AddNoteWithArrow
                ' assigned.
                Dim snap = NoteArrowSnapshot.FromObjects(newNote, arrow)
                Dim cmd As New AddNoteCommand(editorManager, snap, refreshAction2)
                undoRedoManager.Push(cmd)

            End If

        End Using

    End Sub


    ''' <summary>
    ''' Intercepts keys before focused controls see them, testing in a fixed order: form editor,
    ''' navigation tree, search, text selection, measure and dimension modes, panel toggles, then
    ''' the Ctrl+Shift and Alt groups. Returning True consumes the key. Anything unmatched goes to
    ''' MyBase.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, keyData As Keys) As Boolean



        ' ----------------------------------------------------------------------
        ' Forms need to commit before shortcuts, such as Ctrl+S, run. The form
        ' editor normally commits on focus loss, but a shortcut pressed while the
        ' text box still has focus would otherwise be handled before LostFocus.
        ' ----------------------------------------------------------------------
        If PdfPageView.IsFormEditorActive Then
            ' After committing, Ctrl+S is not consumed here. It continues through the checks
            ' below, matches none of them, and reaches MyBase, so base shortcut handling runs only
            ' after the form value is stored.
            If keyData = (Keys.Control Or Keys.S) Then
                PdfPageView.CommitActiveFormEditor()

            Else
                ' Every other key while the form editor is open goes straight to the base,
                ' skipping all the shortcuts below.
                Return MyBase.ProcessCmdKey(msg, keyData)
            End If
        End If

        '----------------------------------------------------------------------
        ' Navigation-tree keyboard handling:
        '   - Shortcuts with modifiers (Ctrl+…, Alt+…) still run so Ctrl+S,
        '     Ctrl+O, etc. work while focus is in the tree.
        '   - Bare-key printing characters (letters, digits, etc.) are
        '     suppressed so TreeView's incremental-search first-letter jump
        '     doesn't hijack editor tool shortcuts.
        '   - F1..F12 always run so app-wide function keys work from Nav.
        '----------------------------------------------------------------------
        If IsNavigationPanelFocused() _
       AndAlso (keyData And (Keys.Control Or Keys.Alt)) = Keys.None Then
            ' F1 to F12 form one contiguous range in the Keys enumeration, so this range test lets
            ' only bare function keys continue. Other unmodified keys go to the base.
            Dim bareKey As Keys = keyData And Keys.KeyCode
            If bareKey < Keys.F1 OrElse bareKey > Keys.F12 Then
                Return MyBase.ProcessCmdKey(msg, keyData)
            End If
        End If

        Dim searchResult As Boolean
        ' TryHandleSearchKeys reports whether it claimed the key, and it passes back the value to
        ' return through searchResult.
        If TryHandleSearchKeys(msg, keyData, searchResult) Then
            Return searchResult
        End If

        If TryHandleTextSelectKeys(keyData) Then
            Return True

        End If

        ' In measure mode, Enter and Backspace are consumed only when the viewer reports that it
        ' finished a measurement or removed a point. Otherwise they fall through to later
        ' handling.
        If Not String.IsNullOrEmpty(PdfPageView.MeasureMode) AndAlso continuousViewer IsNot Nothing Then
            If keyData = Keys.Enter AndAlso continuousViewer.FinishMeasureCreation() Then
                Return True
            End If
            If keyData = Keys.Back AndAlso continuousViewer.RemoveLastMeasurePoint() Then
                Return True
            End If
        End If

        ' Enter in Dimension mode: rondt de huidige ketting af. Een nieuwe
        ' dimensie begint altijd met één klik.
        If PdfPageView.DimensionMode AndAlso keyData = Keys.Enter _
            AndAlso continuousViewer IsNot Nothing Then
            ' Enter is consumed only if a chain was actually ended, so it is otherwise free for
            ' later checks.
            If continuousViewer.EndDimensionChain() Then
                Return True
            End If
        End If
        ' 1) Handige shortcuts voor dit form: 
        '   F4 = Thumbnails, F6 = Comments, F7/F8 = Navigatie, Ctrl+B = Bookmark
        If keyData = Keys.F4 Then
            ' F4, F6, F7 and F8 are matched without modifiers, so Shift+F4 and similar
            ' combinations skip these toggles.
            ToggleThumbnails()
            Return True
        End If
        If keyData = Keys.F6 Then
            ToggleComments()
            Return True

        End If
        If keyData = Keys.F7 Then
            ToggleNavigation(False)
            Return True
        End If

        If keyData = Keys.F8 Then
            ToggleNavigation(True)
            Return True
        End If

        ' When no document is open, Ctrl+B is not consumed and continues to the base.
        If keyData = (Keys.Control Or Keys.B) AndAlso IsDocumentOpen() Then
            AddBookmarkFromShortcut()
            Return True
        End If

        ' 2) Standaard WinForms shortcuts afhandelen

        Dim keyCode As Keys = keyData And Keys.KeyCode            ' bv. Keys.S
        ' Masking splits the combined value. For example, Ctrl+Shift+S gives keyCode S and
        ' modifiers Control|Shift. The group tests below compare modifiers exactly, so adding Alt
        ' to a Ctrl+Shift shortcut matches neither group.
        Dim modifiers As Keys = keyData And Keys.Modifiers        ' bv. Keys.Control

        ' Help
        If keyData = Keys.F1 Then

            ShowUserGuide("")
            Return True
        End If
        If keyData = (Keys.Control Or Keys.Shift Or Keys.I) Then
            InsertPages()
            Return True
        End If
        If keyData = (Keys.Control Or Keys.Shift Or Keys.D) Then
            DeletePages()
            Return True
        End If
        '----------------------------------------------------------------------
        ' ALLE shortcuts met Ctrl+Shift 
        '----------------------------------------------------------------------
        If modifiers = (Keys.Control Or Keys.Shift) Then
            Select Case keyCode
                Case Keys.S
                    ' Ctrl+Shift+S  Save
                    SaveDocument(True)    ' jouw bestaande SaveDocument-routine
                    Return True
                Case Keys.P
                    ' Ctrl+Shift+P  Export Pages As Editable PDF
                    SavePagesAsEditablePdf()
                    Return True
                Case Keys.E
                    ExportPages()
                    Return True
                ' Ctrl+Shift+R is consumed only when an image is selected. Otherwise it leaves the
                ' Select block and falls through to the base.
                Case Keys.R
                    ' Ctrl+Shift+R  Rotate image clockwise
                    If selectedImage IsNot Nothing Then
                        RotateSelectedImageClockwise()
                        Return True
                    End If

                ' Ctrl+Shift+Z is consumed even without an undo manager, so it never reaches the
                ' base handler.
                Case Keys.Z
                    ' Ctrl+Shift+Z  Redo
                    If undoRedoManager IsNot Nothing Then
                        undoRedoManager.Redo()
                    End If

                    Return True


            End Select

        End If
        '----------------------------------------------------------------------
        ' ALLE shortcuts met ALT 
        '----------------------------------------------------------------------
        If modifiers = Keys.Alt Then
            ' The Alt group maps letters to file, print, page and undo actions, and digits or
            ' plus/minus to zoom. Every case listed returns True.
            Select Case keyCode
                Case Keys.E
                    ExportPdf()

                    Return True
                Case Keys.P
                    ' Alt+P  Printen
                    PrintPdf()    ' jouw bestaande Print-methode
                    Return True
                Case Keys.R
                    ' Alt+R  Rotate current page
                    RotateCurrentPage()    ' jouw bestaande RotatePage-methode
                    Return True
                Case Keys.O
                    ' Alt+O  Open
                    OpenPdfDocument()

                    Return True
                Case Keys.N
                    ' Alt+N  New
                    CreateNewPdf()

                    Return True
                Case Keys.W
                    ' Alt+W  Close
                    CloseDocument()
                    Return True
                Case Keys.S
                    ' Alt+S  Save As  (binnen dit form)
                    SaveDocument(False)    ' jouw bestaande SaveAs-methode
                    Return True
                Case Keys.Z
                    ' Alt+Z  Undo
                    If undoRedoManager IsNot Nothing Then
                        undoRedoManager.Undo()
                    End If
                    Return True

                ' Both the numeric keypad and the main-row key match, so Alt plus either plus key
                ' zooms in.
                Case Keys.Add, Keys.Oemplus
                    ' Alt+ (plus / num-plus)  zoom in
                    ZoomInView()    ' of wat je hebt voor zoom in
                    Return True

                Case Keys.Subtract, Keys.OemMinus
                    ' Alt+- (minus / num-minus)  zoom out
                    ZoomOutView()   ' of wat je hebt voor zoom out
                    Return True

                Case Keys.D0, Keys.NumPad0
                    ' Alt+0  zoom = fit page
                    FitPageView()   ' of FitPage / jouw "fit" functie
                    Return True

                Case Keys.D1, Keys.NumPad1
                    ' Alt+1  zoom 100 %
                    SetZoomPercent(100)
                    Return True
                ' Alt+Y is a second redo key alongside Ctrl+Shift+Z, paired with Alt+Z for undo.
                Case Keys.Y
                    ' Alt+Y  Redo
                    If undoRedoManager IsNot Nothing Then
                        undoRedoManager.Redo()
                    End If
                    Return True
            End Select
        End If

        ' Alles wat ik hier niet expliciet afhandel, 
        ' geef terug aan de standaard WinForms routine:
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function
    ''' <summary>
    ''' Handles Escape and Delete only when no search box, navigation tree or form field editor owns
    ''' the keyboard. These early returns leave those keys to the focused control.
    ''' </summary>
    Private Sub Form1_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown

        ' While the search box is focused, box-specific keys are handled by
        ' TryHandleSearchKeys or by the TextBox. Do not let Esc or Delete fall
        ' through to app-wide behavior.
        If IsSearchBoxFocused() Then
            Return

        End If

        ' A focused tree node makes Enter/Esc/Delete belong to the navigation
        ' panel, so they must also stay away from selection tools and object
        ' deletion.
        If IsNavigationPanelFocused() Then
            Return
        End If

        ' The open form field editor handles its own Esc/Enter/Tab.
        If PdfPageView.IsFormEditorActive Then
            Return
        End If

        ' Escape: clear all selections and measuring/tool modes.
        If e.KeyCode = Keys.Escape Then
            ' Escape is always marked handled and suppressed, even when nothing was selected.
            ClearSelectionAndTool()
            e.Handled = True
            e.SuppressKeyPress = True
            Return
        End If

        ' Delete: remove the selected object; only a handled Delete is suppressed.
        If e.KeyCode = Keys.Delete Then
            ' Delete is suppressed only when DeleteSelectedObject reports that it removed
            ' something. An unhandled Delete keeps its normal key press.
            If DeleteSelectedObject() Then
                e.Handled = True
                e.SuppressKeyPress = True
            End If
        End If
    End Sub
    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' If the user cancels the save-or-discard prompt, the close is cancelled and the recovery
        ' data is kept.
        If Not ConfirmDiscardOrSaveChanges() Then
            e.Cancel = True
            Return
        End If

        ' Recovery data is removed only once closing goes ahead.
        DeleteRecovery()
    End Sub

    ''' <summary>
    ''' One recognised OCR word: its text, which defaults to empty rather than Nothing, and its
    ''' bounding rectangle.
    ''' </summary>
    Private NotInheritable Class OcrWordBox
        Public Text As String = ""
        Public Box As RectangleF
    End Class

    Private NotInheritable Class OcrLineBox
        ''' <summary>
        ''' The list reference is ReadOnly, but its contents are not, so callers add words rather
        ''' than replace the list.
        ''' </summary>
        Public ReadOnly Words As New List(Of OcrWordBox)()
    End Class

    ''' <summary>
    ''' The constructor creates an empty Runs list, where each entry pairs a text run with a
    ''' Boolean, and sets FontSize to 11.
    ''' </summary>
    Private Class WordParagraph
        Public Sub New()
            Runs = New List(Of KeyValuePair(Of String, Boolean))()
            FontSize = 11.0F
        End Sub

        Public Property Runs As List(Of KeyValuePair(Of String, Boolean))
        Public Property FontSize As Single
        ' The paragraph's text with one bold flag per character, and whether it is a heading.
        Public Property Text As StringBuilder
        Public Property Bold As List(Of Boolean)
        Public Property IsHeading As Boolean
    End Class

    ''' <summary>
    ''' The list fields are ReadOnly references that callers append to. Box starts as
    ''' RectangleF.Empty.
    ''' </summary>
    Private Class WordLine
        Public ReadOnly Text As New StringBuilder()
        Public ReadOnly Bold As New List(Of Boolean)()
        Public ReadOnly Sizes As New List(Of Single)()
        Public Box As RectangleF = RectangleF.Empty
    End Class

    ''' <summary>
    ''' Collects text together with per-entry lists of sizes, bases, colours and font names. The
    ''' counters start at 0 and Box starts empty.
    ''' </summary>
    Private Class LayoutSegment
        Public ReadOnly Text As New StringBuilder()
        Public ReadOnly Sizes As New List(Of Single)()
        Public ReadOnly Bases As New List(Of Single)()
        Public ReadOnly Colors As New List(Of Color)()
        Public ReadOnly Fonts As New List(Of String)()
        Public BoldCount As Integer = 0
        Public ItalicCount As Integer = 0
        Public CharCount As Integer = 0
        Public Box As RectangleF = RectangleF.Empty
    End Class

    Private Class ImportedSourceObjects
        Public ReadOnly Property Objects As New List(Of EditorObject)()
        Public ReadOnly Property Notes As New List(Of ImportedNote)()

        ''' <summary>
        ''' True only when both the object list and the note list are empty.
        ''' </summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return Objects.Count = 0 AndAlso Notes.Count = 0
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One row of quantity data for a page. Values are shown with 2 decimals unless set otherwise,
    ''' and a row counts as summable only when Summable is set explicitly.
    ''' </summary>
    Private Class QuantityRow
        Public PageNumber As Integer
        Public KindName As String = ""
        Public Description As String = ""
        Public Value As Double
        Public UnitName As String = ""
        Public Decimals As Integer = 2
        Public LabelText As String = ""
        Public Summable As Boolean = False
    End Class

    Partial Private Class RecoveryInfo
        ''' <summary>
        ''' Defaults describe a record with no original path, not untitled, with zero process ID and
        ''' page count, stamped with the local time at construction.
        ''' </summary>
        Public Sub New()
            OriginalPath = ""
            Untitled = False
            SavedAt = DateTime.Now
            ProcessId = 0
            PageCount = 0
        End Sub

        Public Property OriginalPath As String
        Public Property Untitled As Boolean
        Public Property SavedAt As DateTime
    End Class

End Class
