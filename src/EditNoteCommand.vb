' Records a note's title, text, font size and three colors, together with its arrow's head length,
' head width, line width, color and head style, before and after an edit, and writes one set back
' on Undo or Redo. Undo and Redo each look up the note and the arrow separately by their Ids on
' the same page. They change the objects only when both are found, so the pair is never left half
' updated. After writing, they run the optional refresh callback. The caller supplies the arrow
' Id, and the command never reads or changes the link stored on the note.
Imports System.Drawing
Imports TorteNix.Localization

''' <summary>
''' Command for editing a note and its associated arrow.
''' </summary>
Public Class EditNoteCommand
    Implements IEditorCommand

    Private ReadOnly _editorManager As EditorDocumentManager
    Private ReadOnly _noteId As Guid
    ''' <summary>
    ''' Id of the ArrowObject updated along with the note. It is looked up independently of the
    ''' note, so it must name an arrow on the page at _pageIndex.
    ''' </summary>
    Private ReadOnly _arrowId As Guid
    ''' <summary>
    ''' Both lookups use this one page index.
    ''' </summary>
    Private ReadOnly _pageIndex As Integer

    ' Note properties (old)
    Private ReadOnly _oldTitle As String
    Private ReadOnly _oldText As String
    Private ReadOnly _oldFontSize As Single
    Private ReadOnly _oldBackgroundColor As Color
    Private ReadOnly _oldForeColor As Color
    Private ReadOnly _oldBorderColor As Color

    ' Arrow properties (old)
    Private ReadOnly _oldArrowHeadLength As Single
    Private ReadOnly _oldArrowHeadWidth As Single
    Private ReadOnly _oldArrowLineWidth As Single
    Private ReadOnly _oldArrowColor As Color
    ''' <summary>
    ''' Comes from an optional constructor parameter that defaults to ClosedArrow. A caller that
    ''' omits it gets ClosedArrow written on Undo, whatever style the arrow had before.
    ''' </summary>
    Private ReadOnly _oldArrowHeadStyle As ArrowHeadStyle

    ' Note properties (new)
    Private ReadOnly _newTitle As String
    Private ReadOnly _newText As String
    Private ReadOnly _newFontSize As Single
    Private ReadOnly _newBackgroundColor As Color
    Private ReadOnly _newForeColor As Color
    Private ReadOnly _newBorderColor As Color

    ' Arrow properties (new)
    Private ReadOnly _newArrowHeadLength As Single
    Private ReadOnly _newArrowHeadWidth As Single
    Private ReadOnly _newArrowLineWidth As Single
    Private ReadOnly _newArrowColor As Color
    Private ReadOnly _newArrowHeadStyle As ArrowHeadStyle

    ''' <summary>
    ''' Optional callback, run only after both objects were found and updated.
    ''' </summary>
    Private ReadOnly _refreshAction As Action

    ''' <summary>
    ''' Arguments follow the order old note values, old arrow values, new note values, new arrow
    ''' values, then the callback. The two head styles come last as optional arguments. Values are
    ''' only stored here; the objects are not touched.
    ''' </summary>
    Public Sub New(ByVal editorManager As EditorDocumentManager,
                   ByVal noteId As Guid,
                   ByVal arrowId As Guid,
                   ByVal pageIndex As Integer,
                   ByVal oldTitle As String,
                   ByVal oldText As String,
                   ByVal oldFontSize As Single,
                   ByVal oldBackgroundColor As Color,
                   ByVal oldForeColor As Color,
                   ByVal oldBorderColor As Color,
                   ByVal oldArrowHeadLength As Single,
                   ByVal oldArrowHeadWidth As Single,
                   ByVal oldArrowLineWidth As Single,
                   ByVal oldArrowColor As Color,
                   ByVal newTitle As String,
                   ByVal newText As String,
                   ByVal newFontSize As Single,
                   ByVal newBackgroundColor As Color,
                   ByVal newForeColor As Color,
                   ByVal newBorderColor As Color,
                   ByVal newArrowHeadLength As Single,
                   ByVal newArrowHeadWidth As Single,
                   ByVal newArrowLineWidth As Single,
                   ByVal newArrowColor As Color,
                   ByVal refreshAction As Action,
                   Optional ByVal oldArrowHeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow,
                   Optional ByVal newArrowHeadStyle As ArrowHeadStyle = ArrowHeadStyle.ClosedArrow)
        _editorManager = editorManager
        _noteId = noteId
        _arrowId = arrowId
        _pageIndex = pageIndex

        _oldTitle = oldTitle
        _oldText = oldText
        _oldFontSize = oldFontSize
        _oldBackgroundColor = oldBackgroundColor
        _oldForeColor = oldForeColor
        _oldBorderColor = oldBorderColor

        _oldArrowHeadLength = oldArrowHeadLength
        _oldArrowHeadWidth = oldArrowHeadWidth
        _oldArrowLineWidth = oldArrowLineWidth
        _oldArrowColor = oldArrowColor
        _oldArrowHeadStyle = oldArrowHeadStyle

        _newTitle = newTitle
        _newText = newText
        _newFontSize = newFontSize
        _newBackgroundColor = newBackgroundColor
        _newForeColor = newForeColor
        _newBorderColor = newBorderColor

        _newArrowHeadLength = newArrowHeadLength
        _newArrowHeadWidth = newArrowHeadWidth
        _newArrowLineWidth = newArrowLineWidth
        _newArrowColor = newArrowColor
        _newArrowHeadStyle = newArrowHeadStyle

        _refreshAction = refreshAction
    End Sub

    Public ReadOnly Property Description As String Implements IEditorCommand.Description
        Get
            Return Tr("Edit note")
        End Get
    End Property

    ''' <summary>
    ''' The note and the arrow must both be found. If one is removed while the other remains, Undo
    ''' does nothing at all, including the callback.
    ''' </summary>
    Public Sub Undo() Implements IEditorCommand.Undo
        Dim note = FindCurrentNote()
        Dim arrow = FindCurrentArrow()
        If note IsNot Nothing AndAlso arrow IsNot Nothing Then
            ' Note properties
            note.Title = _oldTitle
            note.Text = _oldText
            note.FontSize = _oldFontSize
            note.BackgroundColor = _oldBackgroundColor
            note.ForeColor = _oldForeColor
            note.BorderColor = _oldBorderColor
            ' Arrow properties
            arrow.HeadLength = _oldArrowHeadLength
            arrow.HeadWidth = _oldArrowHeadWidth
            arrow.LineWidth = _oldArrowLineWidth
            arrow.LineColor = _oldArrowColor
            arrow.HeadStyle = _oldArrowHeadStyle
            If _refreshAction IsNot Nothing Then _refreshAction()
        End If
    End Sub

    ''' <summary>
    ''' Follows the same all-or-nothing rule as Undo, writing the new values. For example, with an
    ''' old font size of 10 and a new one of 12, Redo sets 12 and a following Undo sets 10 again.
    ''' </summary>
    Public Sub Redo() Implements IEditorCommand.Redo
        Dim note = FindCurrentNote()
        Dim arrow = FindCurrentArrow()
        If note IsNot Nothing AndAlso arrow IsNot Nothing Then
            ' Note properties
            note.Title = _newTitle
            note.Text = _newText
            note.FontSize = _newFontSize
            note.BackgroundColor = _newBackgroundColor
            note.ForeColor = _newForeColor
            note.BorderColor = _newBorderColor
            ' Arrow properties
            arrow.HeadLength = _newArrowHeadLength
            arrow.HeadWidth = _newArrowHeadWidth
            arrow.LineWidth = _newArrowLineWidth
            arrow.LineColor = _newArrowColor
            arrow.HeadStyle = _newArrowHeadStyle
            If _refreshAction IsNot Nothing Then _refreshAction()
        End If
    End Sub

    ''' <summary>
    ''' Returns the first NoteObject on the page at _pageIndex whose Id matches. A missing manager,
    ''' document or page gives Nothing.
    ''' </summary>
    Private Function FindCurrentNote() As NoteObject
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return Nothing
        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then Return Nothing
        For Each obj In page.Objects
            Dim note = TryCast(obj, NoteObject)
            If note IsNot Nothing AndAlso note.Id = _noteId Then Return note
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Matches an ArrowObject by Id on _pageIndex only, so an arrow with this Id on a different
    ''' page is not found.
    ''' </summary>
    Private Function FindCurrentArrow() As ArrowObject
        If _editorManager Is Nothing OrElse _editorManager.Document Is Nothing Then Return Nothing
        Dim page = _editorManager.Document.GetPage(_pageIndex)
        If page Is Nothing Then Return Nothing
        For Each obj In page.Objects
            Dim arrow = TryCast(obj, ArrowObject)
            If arrow IsNot Nothing AndAlso arrow.Id = _arrowId Then Return arrow
        Next
        Return Nothing
    End Function
End Class
