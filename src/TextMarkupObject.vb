Imports System.Drawing

''' <summary>
''' Visual (non-destructive) text markup: one or more rectangles that
''' approximate a run of selected text. Whether it renders as a yellow
''' highlight, an underline, a strikethrough or a squiggly underline is
''' determined by <see cref="Kind"/>.
''' </summary>
Public Class TextMarkupObject
    Inherits EditorObject

    ' "Highlight" | "Underline" | "StrikeOut" | "Squiggly"
    Public Property Kind As String = "Highlight"

    Public Property MarkupColor As Color = Color.FromArgb(255, 230, 0)

    ' One rect per line.
    Public Property Rects As New List(Of RectangleF)

    ''' <summary>
    ''' An unknown Kind string falls through to Case Else in the shared helpers below. It is drawn
    ''' with Highlight colour and names.
    ''' </summary>
    Public Property MarkedText As String = ""

    ''' <summary>Label text of the markup, cleared by the label filter.</summary>
    Public Property Comment As String = ""

    ''' <summary>Recomputes X/Y/Width/Height to span all rects.</summary>
    Public Sub UpdateBounds()
        If Rects.Count = 0 Then Return
        Dim u = Rects(0)
        For i As Integer = 1 To Rects.Count - 1
            u = RectangleF.Union(u, Rects(i))
        Next
        X = u.X : Y = u.Y : Width = u.Width : Height = u.Height
    End Sub

    Public Shared Function DefaultColor(kind As String) As Color
        Select Case kind
            Case "Underline" : Return Color.FromArgb(0, 160, 60)
            Case "StrikeOut" : Return Color.FromArgb(220, 30, 30)
            Case "Squiggly" : Return Color.FromArgb(0, 120, 220)
            Case Else : Return Color.FromArgb(255, 230, 0)
        End Select
    End Function

    ''' <summary>
    ''' A new array is built on each read, so the names follow the current language. Only Yellow and
    ''' Red equal a Kind default.
    ''' </summary>
    Public Shared ReadOnly Property Palette As (Name As String, Value As Color)()
        Get
            Return {(Localization.Tr("Yellow"), Color.FromArgb(255, 230, 0)),
                    (Localization.Tr("Green"), Color.FromArgb(0, 200, 80)),
                    (Localization.Tr("Blue"), Color.FromArgb(60, 150, 255)),
                    (Localization.Tr("Pink"), Color.FromArgb(255, 110, 180)),
                    (Localization.Tr("Orange"), Color.FromArgb(255, 150, 0)),
                    (Localization.Tr("Red"), Color.FromArgb(220, 30, 30)),
                    (Localization.Tr("Purple"), Color.FromArgb(150, 80, 220)),
                    (Localization.Tr("Black"), Color.Black)}
        End Get
    End Property

    Public Shared Function DisplayName(kind As String) As String
        Select Case kind
            Case "Underline" : Return Localization.Pick("Underline", "Onderstreping")
            Case "StrikeOut" : Return Localization.Pick("Strikethrough", "Doorhaling")
            Case "Squiggly" : Return Localization.Pick("Squiggly Underline", "Golvende onderstreping")
            Case Else : Return Localization.Pick("Highlight", "Markering")
        End Select
    End Function

    Public Shared Function ActionName(kind As String) As String
        Select Case kind
            Case "Underline" : Return Localization.Pick("Underline Text", "Tekst onderstrepen")
            Case "StrikeOut" : Return Localization.Pick("Strikethrough Text", "Tekst doorhalen")
            Case "Squiggly" : Return Localization.Pick("Squiggly Underline Text", "Tekst golvend onderstrepen")
            Case Else : Return Localization.Pick("Highlight Text", "Tekst markeren")
        End Select
    End Function

End Class
