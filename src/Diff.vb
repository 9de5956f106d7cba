''' <summary>
''' Models a word-level comparison: DiffWord holds a word's text, key, page and box, and TextChange
''' pairs old words with new ones. Without new words, the Anchor word supplies the page and
''' highlight, and -1 means no page.
''' </summary>
Public Class DiffWord

    Public Property Text As String = ""
    Public Property Key As String = ""
    Public Property PageIndex As Integer
    Public Property Box As RectangleF

End Class

Public Class TextChange

    Public Property OldWords As New List(Of DiffWord)
    Public Property NewWords As New List(Of DiffWord)
    Public Property Anchor As DiffWord = Nothing
    Public Property TextStart As Integer
    Public Property TextLength As Integer

    Public ReadOnly Property PageIndex As Integer
        Get
            If NewWords.Count > 0 Then
                Return NewWords(0).PageIndex
            ElseIf Anchor IsNot Nothing Then
                Return Anchor.PageIndex
            End If
            Return -1
        End Get
    End Property

    Public ReadOnly Property OldPageIndex As Integer
        Get
            If OldWords.Count > 0 Then Return OldWords(0).PageIndex
            Return -1
        End Get
    End Property

    Public ReadOnly Property OldText As String
        Get
            Return String.Join(" ", OldWords.Select(Function(w) w.Text))
        End Get
    End Property

    Public ReadOnly Property NewText As String
        Get
            Return String.Join(" ", NewWords.Select(Function(w) w.Text))
        End Get
    End Property

    Public Function HighlightRects() As List(Of RectangleF)
        Dim pageIdx As Integer = Me.PageIndex
        ' Only new words on the first new word's page are highlighted; wrapping Anchor in an array
        ' and filtering Nothing yields an empty sequence when there is no anchor.
        Dim Words = If(NewWords.Count > 0, NewWords.Where(Function(w) w.PageIndex = pageIdx), {Anchor}.Where(Function(w) w IsNot Nothing))
        ' Boxes with neither a positive width nor a positive height are dropped.
        Return Words.Select(Function(w) w.Box).Where(Function(r) r.Width > 0 OrElse r.Height > 0).ToList()
    End Function

End Class
