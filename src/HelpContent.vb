''' <summary>
''' The topics of the user guide, each a title and an HTML body, in the current language.
''' </summary>
Friend Module HelpContent

    ''' <summary>
    ''' Serves both as the title of the shortcuts topic and as the heading inside its body, so the
    ''' list entry and the page heading always agree in the current language.
    ''' </summary>
    Public ReadOnly Property TopicShortcuts As String
        Get
            Return Localization.Pick("Keyboard Shortcuts", "Sneltoetsen")
        End Get
    End Property

    ''' <summary>
    ''' Builds the topics again on each call, so every string is picked in the language in force at
    ''' that moment. The result is an ordered list of title and HTML body pairs: Getting Started
    ''' first, then the shortcuts table.
    ''' </summary>
    Public Function GetTopics() As List(Of KeyValuePair(Of String, String))
        ' Pick takes the English text first and the Dutch second. The bodies are HTML, so "File >
        ' Open" has to be written as &gt; here.
        Dim gettingStarted As String = Localization.Pick(
            "<h1>Getting started</h1>" &
            "<ul><li>Open a PDF with <b>File &gt; Open</b>, from the start screen, or by dropping it on the window.</li>" &
            "<li>Pick a tool on the left (note, text, line, arrow, shapes, pen, measuring) and click or drag on the page.</li>" &
            "<li><b>File &gt; Save</b> keeps your additions editable; <b>File &gt; Export</b> adds them as standard PDF annotations that other PDF readers show.</li>" &
            "<li>Unsaved work is copied aside now and then. After a crash it is offered again at the next start.</li></ul>",
            "<h1>Aan de slag</h1>" &
            "<ul><li>Open een PDF met <b>Bestand &gt; Openen</b>, vanuit het startscherm, of door hem op het venster te slepen.</li>" &
            "<li>Kies links een gereedschap (notitie, tekst, lijn, pijl, vormen, pen, meten) en klik of sleep op de pagina.</li>" &
            "<li><b>Bestand &gt; Opslaan</b> houdt uw toevoegingen bewerkbaar; <b>Bestand &gt; Exporteren</b> voegt ze toe als standaard PDF-annotaties die andere PDF-lezers tonen.</li>" &
            "<li>Niet-opgeslagen werk wordt af en toe apart bewaard. Na een crash wordt het bij de volgende start weer aangeboden.</li></ul>")

        ' Column 0 is the key, column 1 the English text and column 2 the Dutch text. An empty key
        ' marks a group heading: {"", "File", "Bestand"} becomes a heading row that spans both
        ' columns.
        Dim rows As String(,) = {
            {"", "File", "Bestand"},
            {"Alt+O", "Open", "Openen"},
            {"Alt+N", "New PDF", "Nieuwe PDF"},
            {"Alt+S", "Save", "Opslaan"},
            {"Ctrl+Shift+S", "Save As", "Opslaan als"},
            {"Ctrl+Shift+P", "Save pages as editable PDF", "Pagina's opslaan als bewerkbare PDF"},
            {"Alt+E", "Export", "Exporteren"},
            {"Ctrl+Shift+E", "Export pages", "Pagina's exporteren"},
            {"Alt+P", "Print", "Afdrukken"},
            {"Alt+W", "Close", "Sluiten"},
            {"", "Edit", "Bewerken"},
            {"Alt+Z", "Undo", "Ongedaan maken"},
            {"Alt+Y, Ctrl+Shift+Z", "Redo", "Opnieuw"},
            {"Del", "Delete the selected object", "Geselecteerd object verwijderen"},
            {"Esc", "Clear the selection and the tool", "Selectie en gereedschap opheffen"},
            {"Ctrl+C", "Copy the selected text", "Geselecteerde tekst kopiëren"},
            {"Ctrl+A", "Select all text on the page (Select Text tool)", "Alle tekst op de pagina selecteren (tekstselectie)"},
            {"Ctrl+Shift+R", "Rotate the selected image", "Geselecteerde afbeelding draaien"},
            {"", "View", "Beeld"},
            {"Alt++, Alt+-", "Zoom in, zoom out", "Inzoomen, uitzoomen"},
            {"Ctrl+wheel", "Zoom at the mouse", "Zoomen bij de muis"},
            {"Alt+0", "Fit page", "Hele pagina"},
            {"Alt+1", "100%", "100%"},
            {"F4", "Page thumbnails", "Paginaminiaturen"},
            {"F6", "Comments", "Opmerkingen"},
            {"F7", "Layers", "Lagen"},
            {"F8", "Bookmarks", "Bladwijzers"},
            {"", "Find", "Zoeken"},
            {"Ctrl+F", "Find", "Zoeken"},
            {"F3, Shift+F3", "Next, previous result", "Volgende, vorige resultaat"},
            {"Esc", "Close the search bar (in the search box)", "Zoekbalk sluiten (in het zoekvak)"},
            {"", "Pages", "Pagina's"},
            {"Alt+R", "Rotate the page", "Pagina draaien"},
            {"Ctrl+Shift+I", "Insert pages", "Pagina's invoegen"},
            {"Ctrl+Shift+D", "Delete pages", "Pagina's verwijderen"},
            {"Ctrl+B", "Add a bookmark", "Bladwijzer toevoegen"},
            {"", "Measuring", "Meten"},
            {"Enter", "Finish the measurement or dimension chain", "Meting of maatketting afronden"},
            {"Backspace", "Remove the last measuring point", "Laatste meetpunt weghalen"},
            {"", "Help", "Help"},
            {"F1", "User guide", "Handleiding"}}
        Dim shortcuts As New System.Text.StringBuilder("<h1>" & TopicShortcuts & "</h1><table>")
        ' GetLength(0) is the row count, and rows are appended in array order, so the table
        ' follows the array from top to bottom.
        For i = 0 To rows.GetLength(0) - 1
            Dim text As String = Localization.Pick(rows(i, 1), rows(i, 2))
            ' In VB a Nothing string also compares equal to "", so a Nothing key would be treated
            ' as a heading as well.
            If rows(i, 0) = "" Then
                shortcuts.Append("<tr><th colspan='2'>" & text & "</th></tr>")
            Else
                ' Key and text are inserted as they stand, with no HTML escaping, so any entry
                ' containing < or & must already be written escaped.
                shortcuts.Append("<tr><td>" & rows(i, 0) & "</td><td>" & text & "</td></tr>")
            End If
        Next
        shortcuts.Append("</table>")

        ' Topics are shown in this list order. A list is used rather than a dictionary, so nothing
        ' here rejects two topics with the same title.
        Return New List(Of KeyValuePair(Of String, String)) From {
            New KeyValuePair(Of String, String)(Localization.Pick("Getting Started", "Aan de slag"), gettingStarted),
            New KeyValuePair(Of String, String)(TopicShortcuts, shortcuts.ToString())}
    End Function

End Module
