' Handles mouse-driven text selection on a page view, plus the menu and painting that go with it.
' The mouse-down handler sets the selection anchor and caret as character boundary indices and
' captures the mouse. The mouse-move handler moves the caret while a drag is active, and the
' mouse-up handler ends the drag and raises TextSelectionChanged. A double-click instead selects a
' whole word. The rectangles rebuilt by UpdateTextSelectionRects are what DrawTextSelection
' paints.
Option Strict On
Option Explicit On
Imports PDFiumCore
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text.Json.Nodes
Imports System.Drawing.Text

Partial Public Class PdfPageView
    Inherits Control

    ' ============================================================
    '  TEXT SELECTION  (copy-text support)
    ' ============================================================

    Private Function HandleTextSelectMouseDown(e As MouseEventArgs) As Boolean
        ' Each handler returns False only when text-select mode is off. Every other case returns
        ' True, including clicks with ignored buttons.
        If Not TextSelectMode Then Return False
        If e.Button = MouseButtons.Right Then
            ShowTextSelectionMenu(e.Location)
            Return True
        End If
        If e.Button <> MouseButtons.Left Then Return True
        Dim boundary = GetTextBoundaryAt(e.Location)

        ' A negative boundary means the click landed where GetTextBoundaryAt found no text, so any
        ' existing selection is dropped.
        If boundary < 0 Then
            ClearTextSelection()
            Return True
        End If

        If e.Clicks >= 2 Then
            SelectWordAt(boundary)
            Return True
        End If

        ' Checked before the anchor and caret collapse. This way TextSelectionChanged fires with
        ' False only if a selection actually disappeared.
        Dim hadSelection = HasTextSelection
        _textSelAnchor = boundary
        _textSelCaret = boundary
        _isSelectingText = True
        ' Capture keeps move and up events arriving while the drag leaves the control.
        Capture = True
        UpdateTextSelectionRects()
        If hadSelection Then RaiseEvent TextSelectionChanged(_pageIndex, False)
        Return True
    End Function

    Private Function HandleTextSelectMouseMove(e As MouseEventArgs) As Boolean
        If Not TextSelectMode Then Return False
        If Cursor IsNot Cursors.IBeam Then Cursor = Cursors.IBeam
        If _isSelectingText Then
            Dim boundary = GetTextBoundaryAt(e.Location)
            ' Negative boundaries are ignored, so dragging over empty space keeps the last valid
            ' caret.
            If boundary >= 0 AndAlso boundary <> _textSelCaret Then
                _textSelCaret = boundary
                UpdateTextSelectionRects()
            End If
        End If
        Return True
    End Function

    Private Function HandleTextSelectMouseUp(e As MouseEventArgs) As Boolean
        If Not TextSelectMode Then Return False
        If _isSelectingText Then
            _isSelectingText = False
            Capture = False
            RaiseEvent TextSelectionChanged(_pageIndex, HasTextSelection)

            ' Markup is applied automatically only after a drag; a double-click word selection
            ' skips this step.
            If MarkupOnSelectKind <> "" Then
                ApplyMarkupOnSelection(MarkupOnSelectKind)
            End If

        End If
        Return True
    End Function

    ''' <summary>Select the word that boundary index sits in (or adjacent to).</summary>
    Private Sub SelectWordAt(boundary As Integer)
        Dim chars = GetVisualChars()
        If chars Is Nothing OrElse chars.Count = 0 Then Return
        ' The boundary can be chars.Count, just past the last character, so it is clamped to a
        ' valid index.
        Dim idx = System.Math.Max(0, System.Math.Min(boundary, chars.Count - 1))

        Dim IsWord = Function(i As Integer) i >= 0 AndAlso i < chars.Count AndAlso Char.IsLetterOrDigit(chars(i).Text(0))
        ' If we landed on a non-word char, try the char just before
        If Not Char.IsLetterOrDigit(chars(idx).Text(0)) AndAlso idx > 0 AndAlso Char.IsLetterOrDigit(chars(idx - 1).Text(0)) Then
            idx -= 1
        End If

        ' Example with "ab cd" and boundary 2, the space: idx steps back to 1, s extends to 0, and
        ' e stays at 1. The anchor becomes 0 and the caret 2, which selects "ab".
        Dim s = idx, e = idx
        While s > 0 AndAlso IsWord(s - 1) : s -= 1 : End While
        While e < chars.Count - 1 AndAlso IsWord(e + 1) : e += 1 : End While

        _textSelAnchor = s
        ' The caret is an exclusive boundary, hence one past the last word character.
        _textSelCaret = e + 1
        _isSelectingText = False
        UpdateTextSelectionRects()
        RaiseEvent TextSelectionChanged(_pageIndex, True)
    End Sub

    Private Sub ShowTextSelectionMenu(location As Point)
        Dim menu As New ContextMenuStrip()

        ' Copy
        Dim copyItem As New ToolStripMenuItem(Localization.Tr("Copy")) With {.ShortcutKeyDisplayString = "Ctrl+C", .Enabled = HasTextSelection}
        AddHandler copyItem.Click, Sub() CopySelectedText()
        menu.Items.Add(copyItem)

        ' Select all
        Dim selAllItem As New ToolStripMenuItem(Localization.Tr("Select All Text on Page")) With {.ShortcutKeyDisplayString = "Ctrl+A"}
        AddHandler selAllItem.Click, Sub() SelectAllText()
        menu.Items.Add(selAllItem)

        menu.Items.Add(New ToolStripSeparator())

        ' Markup actions
        For Each mkind In {"Highlight", "Underline", "StrikeOut"}
            ' Each click handler gets its own local copy of the markup kind.
            Dim m = mkind
            Dim item As New ToolStripMenuItem(TextMarkupObject.ActionName(m)) With {.Enabled = HasTextSelection}
            AddHandler item.Click, Sub() ApplyMarkupOnSelection(m)
            menu.Items.Add(item)
        Next

        menu.Items.Add(New ToolStripSeparator())

        ' Redact (permanently remove; text and annotation are purged at save time)
        Dim rdItem As New ToolStripMenuItem(Localization.Pick("&Redact (black out)", "&Zwartlakken")) With {.Enabled = HasTextSelection}
        AddHandler rdItem.Click, Sub() RedactTextSelection()
        menu.Items.Add(rdItem)

        ' A new menu is built on every right-click, so it is disposed once it closes.
        AddHandler menu.Closed, Sub(s As Object, ev As ToolStripDropDownClosedEventArgs)
                                    menu.Dispose()
                                End Sub
        menu.Show(PointToScreen(location))
    End Sub

    Private Sub DrawTextSelection(g As Graphics)
        If _textSelRects.Count = 0 Then Return
        ' Selection rectangles are in unzoomed page units. They are scaled by the zoom, which has
        ' a floor of 0.1, and padded by one pixel on each side.
        Dim zoom = Math.Max(0.1F, _zoomFactor)
        Using brush As New SolidBrush(Color.FromArgb(90, 0, 120, 215))
            For Each r In _textSelRects
                g.FillRectangle(brush,
                    r.X * zoom - 1, r.Y * zoom - 1,
                    r.Width * zoom + 2, r.Height * zoom + 2)
            Next
        End Using
    End Sub
End Class
