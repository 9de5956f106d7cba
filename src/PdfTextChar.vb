''' Eén glyph uit de pagina-tekst, met positie en stijl.
Public Class PdfTextChar
    Public Property Code As UInteger
    Public Property Box As RectangleF
    Public Property FontSize As Single
    Public Property FontWeight As Integer
    Public Property OriginX As Single
    Public Property BaselineY As Single
    Public Property TextColor As Color = Color.Black
    Public Property Italic As Boolean
    Public Property FontName As String = "Arial"

    ''' <summary>
    ''' Empty text stands for any code that has no valid character, so callers can concatenate it
    ''' without checks.
    ''' </summary>
    Public ReadOnly Property Text As String
        Get
            ' Zero and anything above U+10FFFF, the highest Unicode code point, give empty text.
            If Code = 0UI OrElse Code > &H10FFFFUI Then Return ""
            Try
                ' Surrogate code points U+D800 to U+DFFF make ConvertFromUtf32 throw, and the
                ' catch turns them into empty text as well.
                Return Char.ConvertFromUtf32(CInt(Code))
            Catch
                Return ""
            End Try
        End Get
    End Property
End Class
