''' <summary>
''' Undoable edit commands for text and rectangle objects, each holding the target's Guid plus a
''' before and after snapshot of the properties it edits. Undo writes the before values back and
''' Redo writes the after values, so the caller must read the old values from the object and supply
''' the new ones when it builds the command. The text commands find their target by scanning the
''' stored page's Objects for a TextObject with a matching Id, while the rectangle command asks the
''' manager's FindObject. If the target cannot be found, every command returns without writing
''' anything or calling the refresh callback; otherwise the optional refresh Action runs after the
''' properties are set.
''' </summary>
Public Class EditTextStyleCommand
    Implements IEditorCommand

    ''' <summary>
    ''' The target is looked up through the manager's current Document on every Undo and Redo rather
    ''' than held directly.
    ''' </summary>
    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _textId As Guid
    ''' <summary>
    ''' Only this page is searched, so if the object now lives on another page, the lookup returns
    ''' Nothing and Undo and Redo do nothing.
    ''' </summary>
    Private ReadOnly _pageIndex As Integer

    ''' <summary>
    ''' Snapshot written by Undo; the nine old fields pair one to one with the nine new fields
    ''' below.
    ''' </summary>
    Private ReadOnly _oldFontFamily As String
    Private ReadOnly _oldFontSize As Single
    Private ReadOnly _oldTextColor As Color
    Private ReadOnly _oldBold As Boolean
    Private ReadOnly _oldItalic As Boolean
    Private ReadOnly _oldUnderline As Boolean
    Private ReadOnly _oldBorderEnabled As Boolean
    Private ReadOnly _oldBorderColor As Color
    Private ReadOnly _oldBorderWidth As Single

    ''' <summary>
    ''' Snapshot written by Redo; no comparison with current values is made, so a repeated Redo just
    ''' rewrites the same values.
    ''' </summary>
    Private ReadOnly _newFontFamily As String
    Private ReadOnly _newFontSize As Single
    Private ReadOnly _newTextColor As Color
    Private ReadOnly _newBold As Boolean
    Private ReadOnly _newItalic As Boolean
    Private ReadOnly _newUnderline As Boolean
    Private ReadOnly _newBorderEnabled As Boolean
    Private ReadOnly _newBorderColor As Color
    Private ReadOnly _newBorderWidth As Single

    ''' <summary>
    ''' Optional; Nothing skips the redraw step.
    ''' </summary>
    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager, textId As Guid, pageIndex As Integer,
                   oldFontFamily As String, oldFontSize As Single, oldTextColor As Color,
                   oldBold As Boolean, oldItalic As Boolean, oldUnderline As Boolean,
                   oldBorderEnabled As Boolean, oldBorderColor As Color, oldBorderWidth As Single,
                   newFontFamily As String, newFontSize As Single, newTextColor As Color,
                   newBold As Boolean, newItalic As Boolean, newUnderline As Boolean,
                   newBorderEnabled As Boolean, newBorderColor As Color, newBorderWidth As Single,
                   refreshAction As Action)

        If editorManager Is Nothing Then
            Throw New ArgumentNullException(NameOf(editorManager))
        End If

        _editorManager = editorManager
        _textId = textId
        _pageIndex = pageIndex

        ' Values are stored exactly as given with no range checks, so a Nothing font family is
        ' written back as Nothing.
        _oldFontFamily = oldFontFamily
        _oldFontSize = oldFontSize
        _oldTextColor = oldTextColor
        _oldBold = oldBold
        _oldItalic = oldItalic
        _oldUnderline = oldUnderline
        _oldBorderEnabled = oldBorderEnabled
        _oldBorderColor = oldBorderColor
        _oldBorderWidth = oldBorderWidth

        _newFontFamily = newFontFamily
        _newFontSize = newFontSize
        _newTextColor = newTextColor
        _newBold = newBold
        _newItalic = newItalic
        _newUnderline = newUnderline
        _newBorderEnabled = newBorderEnabled
        _newBorderColor = newBorderColor
        _newBorderWidth = newBorderWidth

        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return "Text style"
        End Get
    End Property

    ''' <summary>
    ''' Nothing records which snapshot is current, so calling Undo twice simply writes the old
    ''' values again.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        ApplyStyle(_oldFontFamily, _oldFontSize, _oldTextColor,
                   _oldBold, _oldItalic, _oldUnderline,
                   _oldBorderEnabled, _oldBorderColor, _oldBorderWidth)
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        ApplyStyle(_newFontFamily, _newFontSize, _newTextColor,
                   _newBold, _newItalic, _newUnderline,
                   _newBorderEnabled, _newBorderColor, _newBorderWidth)
    End Sub

    ''' <summary>
    ''' All nine properties are written in one pass, so an edit that only toggled Bold still
    ''' rewrites the other eight with their snapshot values, which match unless the object changed
    ''' in between.
    ''' </summary>
    Private Sub ApplyStyle(fontFamily As String, fontSize As Single, textColor As Color,
                           bold As Boolean, italic As Boolean, underline As Boolean,
                           borderEnabled As Boolean, borderColor As Color, borderWidth As Single)

        ' The object is resolved afresh on each call, so a replacement instance carrying the same
        ' Id is still found.
        Dim text = FindCurrentText()
        If text Is Nothing Then Return

        text.FontFamily = fontFamily
        text.FontSize = fontSize
        text.TextColor = textColor
        text.Bold = bold
        text.Italic = italic
        text.Underline = underline
        text.BorderEnabled = borderEnabled
        text.BorderColor = borderColor
        text.BorderWidth = borderWidth

        ' Refresh runs only after every property is set, so the redraw sees the complete style.
        If _refreshAction IsNot Nothing Then
            _refreshAction.Invoke()
        End If
    End Sub

    ''' <summary>
    ''' Returns the first TextObject on the page whose Id matches; TryCast skips objects of other
    ''' types even if they share the Id.
    ''' </summary>
    Private Function FindCurrentText() As TextObject
        ' A missing manager or document yields Nothing, which both callers treat as nothing to do.
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return Nothing
        End If

        ' A Nothing page for this index ends the search with Nothing.
        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then
            Return Nothing
        End If

        For Each obj In page.Objects
            Dim text = TryCast(obj, TextObject)
            If text IsNot Nothing AndAlso text.Id = _textId Then
                Return text
            End If
        Next

        Return Nothing
    End Function
End Class

''' <summary>
''' Undo and redo for a text object's content string, using the same page-and-Id lookup as the style
''' command.
''' </summary>
Public Class EditTextCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _textId As Guid
    Private ReadOnly _pageIndex As Integer
    Private ReadOnly _oldText As String
    Private ReadOnly _newText As String
    Private ReadOnly _refreshAction As Action
    Public Sub New(editorManager As EditorDocumentManager, textId As Guid, pageIndex As Integer,
                   oldText As String, newText As String, refreshAction As Action)

        If editorManager Is Nothing Then
            Throw New ArgumentNullException(NameOf(editorManager))
        End If

        _editorManager = editorManager
        _textId = textId
        _pageIndex = pageIndex
        ' Nothing becomes an empty string, so Text is never set to Nothing; for example, oldText
        ' Nothing makes Undo clear the text to an empty string.
        _oldText = If(oldText, String.Empty)
        _newText = If(newText, String.Empty)
        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return Localization.Tr("Edit text")
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        Dim text = FindCurrentText()
        If text Is Nothing Then Return

        ' The text is set before refresh, so the redraw shows the restored content.
        text.Text = _oldText
        If _refreshAction IsNot Nothing Then _refreshAction.Invoke()
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        Dim text = FindCurrentText()
        If text Is Nothing Then Return

        text.Text = _newText
        If _refreshAction IsNot Nothing Then _refreshAction.Invoke()
    End Sub

    ''' <summary>
    ''' Duplicates the lookup in EditTextStyleCommand; a change to the matching rules in one should
    ''' be made in the other.
    ''' </summary>
    Private Function FindCurrentText() As TextObject
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return Nothing
        End If

        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then
            Return Nothing
        End If

        For Each obj In page.Objects
            Dim text = TryCast(obj, TextObject)
            If text IsNot Nothing AndAlso text.Id = _textId Then
                Return text
            End If
        Next

        Return Nothing
    End Function
End Class
''' <summary>
''' Undo and redo for a rectangle's outline and fill, with five properties in each snapshot.
''' </summary>
Public Class EditRectangleStyleCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    ''' <summary>
    ''' Resolved through the manager's FindObject, not by a page scan.
    ''' </summary>
    Private ReadOnly _rectangleId As Guid
    Private ReadOnly _pageIndex As Integer

    Private ReadOnly _oldLineColor As Color
    Private ReadOnly _oldLineWidth As Single
    Private ReadOnly _oldFillColor As Color
    Private ReadOnly _oldFillEnabled As Boolean
    ''' <summary>
    ''' Stored as given; no range is enforced here for the opacity value.
    ''' </summary>
    Private ReadOnly _oldFillOpacity As Integer

    Private ReadOnly _newLineColor As Color
    Private ReadOnly _newLineWidth As Single
    Private ReadOnly _newFillColor As Color
    Private ReadOnly _newFillEnabled As Boolean
    Private ReadOnly _newFillOpacity As Integer

    Private ReadOnly _refreshAction As Action

    Public Sub New(editorManager As EditorDocumentManager, rectangleId As Guid, pageIndex As Integer,
                   oldLineColor As Color, oldLineWidth As Single,
                   oldFillColor As Color, oldFillEnabled As Boolean, oldFillOpacity As Integer,
                   newLineColor As Color, newLineWidth As Single,
                   newFillColor As Color, newFillEnabled As Boolean, newFillOpacity As Integer,
                   refreshAction As Action)

        _editorManager = editorManager
        _rectangleId = rectangleId
        _pageIndex = pageIndex

        _oldLineColor = oldLineColor
        _oldLineWidth = oldLineWidth
        _oldFillColor = oldFillColor
        _oldFillEnabled = oldFillEnabled
        _oldFillOpacity = oldFillOpacity

        _newLineColor = newLineColor
        _newLineWidth = newLineWidth
        _newFillColor = newFillColor
        _newFillEnabled = newFillEnabled
        _newFillOpacity = newFillOpacity

        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return Localization.Tr("Edit rectangle style")
        End Get
    End Property

    Public Sub Undo() Implements IEditorCommand.Undo
        ApplyStyle(_oldLineColor, _oldLineWidth, _oldFillColor, _oldFillEnabled, _oldFillOpacity)
    End Sub

    Public Sub Redo() Implements IEditorCommand.Redo
        ApplyStyle(_newLineColor, _newLineWidth, _newFillColor, _newFillEnabled, _newFillOpacity)
    End Sub

    Private Sub ApplyStyle(lineColor As Color, lineWidth As Single,
                           fillColor As Color, fillEnabled As Boolean, fillOpacity As Integer)
        ' If either the manager or its document is Nothing, Undo and Redo become no-ops.
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then
            Return
        End If

        ' TryCast yields Nothing when the Id matches no object or a non-rectangle; then nothing is
        ' written, IsModified is left unchanged and refresh is skipped.
        Dim rect = TryCast(_editorManager.FindObject(_rectangleId), RectangleObject)
        If rect IsNot Nothing Then
            rect.LineColor = lineColor
            rect.LineWidth = lineWidth
            rect.FillColor = fillColor
            rect.FillEnabled = fillEnabled
            rect.FillOpacity = fillOpacity

            ' The document is marked modified on both Undo and Redo, since either one changes its
            ' content.
            _editorManager.Document.IsModified = True

            If _refreshAction IsNot Nothing Then
                _refreshAction.Invoke()
            End If
        End If
    End Sub

End Class
