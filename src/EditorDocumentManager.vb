Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports TorteNix.Localization

''' <summary>
''' Manages the editor document and allows operation on pages and objects.
''' </summary>
Public Class EditorDocumentManager
    ''' <summary>
    ''' Gets the current document.
    ''' </summary>
    Public ReadOnly Property Document As EditorDocument

    ''' <summary>
    ''' Initializes a new instance of the <see cref="EditorDocumentManager"/> class.
    ''' </summary>
    Public Sub New()
        ' Document is created once here and cannot be replaced. NewDocument and ClearAllObjects
        ' reuse this instance, so commands holding the manager always see the current pages.
        Document = New EditorDocument()
    End Sub

    ''' <summary>
    ''' Creates a new editor document based on the page dimensions
    ''' obtained from the specified renderer.
    ''' </summary>
    ''' <param name="filePath">PDF file path.</param>
    ''' <param name="renderer">Renderer used to determine page sizes.</param>
    Public Sub NewDocument(ByVal filePath As String, ByVal renderer As IPdfRenderer)
        If renderer Is Nothing Then
            Throw New ArgumentNullException(NameOf(renderer))
        End If

        ' Clearing first discards every page and object of the previous file before the renderer
        ' is read.
        Document.Clear()
        Document.FilePath = filePath

        Dim pageCount As Integer = renderer.PageCount
        Dim i As Integer = 0
        While i < pageCount
            Dim size As Drawing.SizeF = renderer.GetPageSize(i)

            Dim page As New EditorPage()
            ' Each page's PageIndex equals its position in Pages, which is what GetPage indexes
            ' by. Rotation always starts at 0 here.
            page.PageIndex = i
            page.Width = size.Width
            page.Height = size.Height
            page.Rotation = 0

            Document.Pages.Add(page)
            i = i + 1
        End While

        ' Building the page list is not an edit, so the new document starts unmodified.
        Document.IsModified = False
    End Sub

    ''' <summary>
    ''' Adds a vector object to the corresponding page.
    ''' </summary>
    ''' <param name="editorObject">Vector object to add.</param>
    Public Sub AddObject(ByVal editorObject As EditorObject)
        If editorObject Is Nothing Then
            Throw New ArgumentNullException(NameOf(editorObject))
        End If

        ' The object's own PageIndex chooses the page. An index with no page throws instead of
        ' adding the object nowhere. No duplicate check is made here.
        Dim page As EditorPage = Document.GetPage(editorObject.PageIndex)
        If page Is Nothing Then
            Throw New InvalidOperationException(Tr("The page for this object does not exist."))
        End If

        page.Objects.Add(editorObject)
        Document.IsModified = True
    End Sub

    ''' <summary>
    ''' Removes a vector object from the current document.
    ''' </summary>
    ''' <param name="objectId">Unique object identifier.</param>
    Public Sub RemoveObject(ByVal objectId As Guid)
        Dim page As EditorPage
        Dim obj As EditorObject

        ' Stops at the first object with the Id. If none is found, the modified flag is left
        ' unchanged.
        For Each page In Document.Pages
            obj = page.Objects.FirstOrDefault(Function(o) o.Id = objectId)
            If obj IsNot Nothing Then
                page.Objects.Remove(obj)
                Document.IsModified = True
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Searches for an object with the specified identifier in all pages.
    ''' </summary>
    ''' <param name="objectId">Unique object identifier.</param>
    ''' <returns>The found <see cref="EditorObject"/> or Nothing if it does not exist.</returns>
    Public Function FindObject(ByVal objectId As Guid) As EditorObject
        Dim page As EditorPage
        Dim obj As EditorObject

        ' Pages are searched in order, and the first match is returned.
        For Each page In Document.Pages
            obj = page.Objects.FirstOrDefault(Function(o) o.Id = objectId)
            If obj IsNot Nothing Then
                Return obj
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Marks the document as saved (without unsaved changes).
    ''' </summary>
    Public Sub MarkSaved()
        Document.IsModified = False
    End Sub

    ''' <summary>
    ''' Finds the arrow associated with the specified note.
    ''' 1) If the note has <see cref="NoteObject.ArrowId"/> assigned and the arrow exists, it is returned.
    ''' 2) If not, searches on the same page the arrow that has OwnerObjectId equal to the note's Id,
    '''    links them (ArrowId / OwnerObjectId) and returns the arrow.
    ''' </summary>
    ''' <param name="note">Note to evaluate.</param>
    ''' <returns>The associated <see cref="ArrowObject"/> or Nothing if it does not exist.</returns>
    Public Function FindArrowForNote(ByVal note As NoteObject) As ArrowObject
        If note Is Nothing Then
            Return Nothing
        End If

        If Document Is Nothing Then
            Return Nothing
        End If

        ' Both lookup steps search only the note's own page. Finding a link also writes the other
        ' side of it, so this lookup can change both objects without setting IsModified.
        Dim page As EditorPage = Document.GetPage(note.PageIndex)
        If page Is Nothing Then
            Return Nothing
        End If

        ' 1) Search by ArrowId if assigned
        If note.ArrowId.HasValue Then
            For Each obj In page.Objects
                Dim arrow As ArrowObject = TryCast(obj, ArrowObject)
                If arrow IsNot Nothing AndAlso arrow.Id = note.ArrowId.Value Then
                    ' Ensure OwnerObjectId is filled in
                    arrow.OwnerObjectId = note.Id
                    Return arrow
                End If
            Next
        End If

        ' 2) Search by OwnerObjectId (compatibility with legacy data)
        For Each obj In page.Objects
            Dim arrow As ArrowObject = TryCast(obj, ArrowObject)
            ' Reached also when ArrowId is set but that arrow is gone from the page. A match here
            ' overwrites the note's ArrowId.
            If arrow IsNot Nothing AndAlso arrow.OwnerObjectId.HasValue AndAlso arrow.OwnerObjectId.Value = note.Id Then
                ' Complete the bidirectional link
                note.ArrowId = arrow.Id
                Return arrow
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Adds a note and its associated arrow to the document,
    ''' ensuring that both objects are linked (note.ArrowId / arrow.OwnerObjectId)
    ''' and that the arrow is on the same page as the note.
    ''' </summary>
    ''' <param name="note">Note to add.</param>
    ''' <param name="arrow">Arrow associated with the note.</param>
    Public Sub AddNoteWithArrow(ByVal note As NoteObject, ByVal arrow As ArrowObject)
        If note Is Nothing Then
            Throw New ArgumentNullException(NameOf(note))
        End If

        If arrow Is Nothing Then
            Throw New ArgumentNullException(NameOf(arrow))
        End If

        If Document Is Nothing Then
            Return
        End If

        ' Ensure the arrow is on the same page as the note
        arrow.PageIndex = note.PageIndex

        ' Create bidirectional link
        note.ArrowId = arrow.Id
        arrow.OwnerObjectId = note.Id

        ' Page index and links are already written at this point, so a missing page leaves the two
        ' objects linked to each other but added nowhere.
        Dim page As EditorPage = Document.GetPage(note.PageIndex)
        If page Is Nothing Then
            Return
        End If

        ' Avoid duplicating objects if they already exist
        Dim hasNote = False
        ' Compared by Id. If an object with the same Id is already on the page, that existing
        ' instance is kept and the passed one is not added.
        Dim hasArrow = False

        For Each obj In page.Objects
            If obj.Id = note.Id Then hasNote = True
            If obj.Id = arrow.Id Then hasArrow = True
        Next

        If Not hasNote Then
            page.Objects.Add(note)
        End If

        If Not hasArrow Then
            page.Objects.Add(arrow)
        End If

        ' Set even when both objects were already present.
        Document.IsModified = True
    End Sub

    ''' <summary>
    ''' Removes all objects from the document for all pages.
    ''' </summary>
    Public Sub ClearAllObjects()
        ' Pages themselves are kept and only their objects are removed. The document ends marked
        ' unmodified.
        For Each page In Document.Pages
            page.Objects.Clear()
        Next
        Document.IsModified = False
    End Sub

    ''' <summary>
    ''' Checks if an object with the specified identifier exists.
    ''' </summary>
    Public Function ContainsObject(ByVal objectId As Guid) As Boolean
        Return FindObject(objectId) IsNot Nothing
    End Function
End Class
