' Translates the user interface between English and Dutch, with English as the source language and
' Dutch looked up in a fixed table. The language is resolved once, from a saved setting or else
' from the Windows UI culture, and is then cached for the rest of the run. Tr maps one English
' string to Dutch, and Pick chooses between two strings the caller supplies. TranslateControlTree
' and TranslateToolStripItems walk forms, menus and tool strips, replacing each caption that has a
' table entry. In English mode every entry point returns early or hands its input back, so the
' Dutch table is never built.
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Forms

''' <summary>
''' Module-level state is shared by the whole process. The language and the Dutch table are each
''' filled on first use and never cleared, so every caller sees the same language for the whole run.
''' </summary>
Friend Module Localization

    ''' <summary>
    ''' Holds Nothing until CurrentLanguage first runs. After that it holds exactly "nl" or "en",
    ''' because each branch of that getter assigns one of those two literals. Nothing in this module
    ''' resets it to Nothing.
    ''' </summary>
    Private _language As String

    ''' <summary>
    ''' Resolves the language lazily in three steps: a saved "nl" or "en" wins, otherwise a Dutch
    ''' Windows UI culture gives "nl", and anything else gives "en". For example, an empty setting
    ''' on a German UI culture ("de") resolves to "en".
    ''' </summary>
    Public ReadOnly Property CurrentLanguage As String
        Get
            ' The check only runs while nothing is cached. Later calls skip the settings read and
            ' the culture lookup entirely, so changing the setting or the UI culture mid-run has
            ' no effect on the returned value.
            If _language Is Nothing Then
                ' Starts as the empty string so that a missing setting, an unreadable setting and
                ' the default returned by GetString all fall through to the culture check below.
                Dim savedLanguage As String = ""

                ' Any failure while reading settings must not stop the language from being
                ' resolved. The catch discards the error and the culture fallback decides instead.
                Try
                    ' The second argument is the default passed to the settings store for a
                    ' missing key. The comparison below treats that empty default as "no choice
                    ' saved".
                    savedLanguage = AppSettings.GetString("Language", "")
                Catch
                    ' Resets to empty after an exception so that a partly assigned or unexpected
                    ' value cannot slip through. The culture fallback then applies as if nothing
                    ' were saved.
                    savedLanguage = ""
                End Try

                ' Only the two supported codes are honoured. Any other stored text, such as "de"
                ' or "NL " with a trailing space, fails this test and leaves the decision to the
                ' culture check.
                If savedLanguage = "nl" OrElse savedLanguage = "en" Then
                    ' Copies the saved code as is. This is safe for the invariant because the test
                    ' above has just shown it equals one of the two literals.
                    _language = savedLanguage
                ElseIf String.Equals(CultureInfo.CurrentUICulture.TwoLetterISOLanguageName, "nl", StringComparison.OrdinalIgnoreCase) Then
                    ' TwoLetterISOLanguageName is "nl" for both Dutch (Netherlands) and Dutch
                    ' (Belgium). Both therefore get Dutch when the user has not chosen a language.
                    _language = "nl"
                Else
                    ' Every other UI culture, including the invariant culture, falls back to
                    ' English, the language of the source strings. English needs no table.
                    _language = "en"
                End If
            End If

            ' After the block above this is never Nothing, so callers can compare the result with
            ' "nl" or "en" without a null check.
            Return _language
        End Get
    End Property

    ''' <summary>
    ''' Convenience test used by every translation entry point in this module. Its first call
    ''' triggers the one-time resolution in CurrentLanguage.
    ''' </summary>
    Public ReadOnly Property IsDutch As Boolean
        Get
            ' Compares against the cached code. The call is cheap after the first access, which
            ' matters because Tr and the tree walkers call it once per string.
            Return CurrentLanguage = "nl"
        End Get
    End Property

    ''' <summary>
    ''' Persists a language choice for later runs. The cached _language is not touched, so
    ''' CurrentLanguage keeps returning the value it resolved first until the process starts again
    ''' and rereads the setting.
    ''' </summary>
    Public Sub SaveLanguage(languageCode As String)
        ' The code is stored unchecked. On the next start, any value other than "nl" or "en" is
        ' ignored by CurrentLanguage and the UI culture decides instead.
        AppSettings.SetString("Language", languageCode)
    End Sub

    ''' <summary>
    ''' Translates one English string by exact lookup. Tr("Cancel") gives "Annuleren" in Dutch mode
    ''' and "Cancel" in English mode. An unknown key comes back unchanged, so missing entries show
    ''' English rather than failing.
    ''' </summary>
    Public Function Tr(english As String) As String
        ' Nothing is passed straight through, which also avoids calling TryGetValue with a null
        ' key; Dictionary throws for that. In English mode the table is not consulted at all.
        If english Is Nothing OrElse Not IsDutch Then
            ' English mode returns the very string passed in, including Nothing. Callers therefore
            ' get the same value they supplied whenever no translation is in effect.
            Return english
        End If

        ' Receives the Dutch text from TryGetValue. It stays Nothing when the key is missing and
        ' is only read on success.
        Dim dutchText As String = Nothing
        ' The lookup is ordinal and whole-string. "cancel" or "Cancel " does not match "Cancel",
        ' and "&File" differs from "File", so callers must pass exactly the text stored as the
        ' key, including ampersands and edge spaces.
        If Dutch.TryGetValue(english, dutchText) Then
            ' Returns the Dutch value as stored. Access-key ampersands move with the translation,
            ' so "&File" becomes "&Bestand" and its Alt shortcut changes from F to B.
            Return dutchText
        End If

        ' Falls back to the English original when the table has no entry. A caption added to a
        ' form without a matching key stays English in Dutch mode instead of going blank.
        Return english
    End Function

    ''' <summary>
    ''' Chooses between two strings the caller supplies, with no table lookup. This suits text built
    ''' at the call site, where a table key would not be practical.
    ''' </summary>
    Public Function Pick(english As String, dutchText As String) As String
        ' The decision rests only on IsDutch; the English argument is not examined, so
        ' Pick(Nothing, "x") returns Nothing in English mode.
        If Not IsDutch Then
            Return english
        End If

        ' Returned as given, even when it is Nothing or empty. Unlike Tr, there is no fallback to
        ' the English argument here.
        Return dutchText
    End Function

    ''' <summary>
    ''' Entry point for translating a whole form or container after its designer code has set the
    ''' English captions. Calling it in English mode does nothing, so it can be called
    ''' unconditionally.
    ''' </summary>
    Public Sub TranslateControlTree(root As Control)
        ' The Dutch check sits here and not in TranslateOneControl, so the recursion below never
        ' repeats it per control.
        If root Is Nothing OrElse Not IsDutch Then Return

        ' The root itself is translated too. Passing a form therefore changes its title bar text
        ' as well as every nested caption.
        TranslateOneControl(root)
    End Sub

    ''' <summary>
    ''' Depth-first walk over one control and its descendants. It translates the control's own
    ''' caption, the items of a tool strip, the attached context menu and then each child, in that
    ''' order.
    ''' </summary>
    Private Sub TranslateOneControl(c As Control)
        ' These three families show user data or a value in Text: typed input, a selected or typed
        ' option, or a spin-box number. Passing that through Tr could swap a user's entry such as
        ' "Open" for "Openen".
        If TypeOf c IsNot TextBoxBase AndAlso
                TypeOf c IsNot ComboBox AndAlso
                TypeOf c IsNot UpDownBase Then
            ' Read once into a local, so the getter runs once and the comparison below uses the
            ' same value that was looked up.
            Dim text As String = c.Text
            ' Empty captions are skipped. This also keeps Tr from ever receiving an empty string
            ' from this walker.
            If Not String.IsNullOrEmpty(text) Then
                ' A Dutch caption that happens to be an English key as well would be translated
                ' again on a second pass. Entries such as "Pen" to "Pen" map to themselves, so
                ' repeating the walk leaves them unchanged.
                Dim translated As String = Tr(text)
                ' Writes only when the text actually changes. Assigning Text raises TextChanged
                ' and can trigger a relayout, so untranslated and identical captions cause no
                ' events.
                If Not String.Equals(translated, text, StringComparison.Ordinal) Then
                    ' Replaces the caption in place. Any code that later compares this control's
                    ' Text with an English literal will no longer match in Dutch mode.
                    c.Text = translated
                End If
            End If
        End If

        ' MenuStrip, ToolStrip, StatusStrip and ContextMenuStrip all derive from ToolStrip. Their
        ' items are not in the Controls collection, so they need this separate walk.
        Dim strip = TryCast(c, ToolStrip)
        ' Plain controls yield Nothing from TryCast and skip the item walk. They still continue to
        ' their context menu and children below.
        If strip IsNot Nothing Then
            ' Hands the items to the public item walker, which checks IsDutch again. That repeat
            ' check is harmless here because the root call already confirmed Dutch mode.
            TranslateToolStripItems(strip.Items)
        End If

        ' A context menu is not a child control, so the Controls loop would never reach it. A menu
        ' shared by several controls is walked once per owner.
        If c.ContextMenuStrip IsNot Nothing Then
            ' Only the menu's items are translated, not the menu's own Text, which a context menu
            ' does not normally display.
            TranslateToolStripItems(c.ContextMenuStrip.Items)
        End If

        ' Walks every child regardless of the type checks above. Children nested inside a skipped
        ' control type, such as a ComboBox, are still visited.
        For Each child As Control In c.Controls
            ' Recursion depth equals the nesting depth of the control tree. The walk covers the
            ' Controls hierarchy, ToolStrip items and context menus, and nothing beyond them.
            TranslateOneControl(child)
        Next
    End Sub

    ''' <summary>
    ''' Public so that menus created or refilled at run time, such as recent-file lists or dynamic
    ''' drop-downs, can be translated after they are built without rerunning the whole control walk.
    ''' </summary>
    Public Sub TranslateToolStripItems(items As ToolStripItemCollection)
        ' Repeats the Dutch check because outside callers may call this directly. A Nothing
        ' collection, for example from a missing drop-down, is ignored.
        If items Is Nothing OrElse Not IsDutch Then Return

        ' Items are changed in place while the loop runs. Only their properties are set and the
        ' collection itself is never modified, so enumeration stays valid.
        For Each item As ToolStripItem In items
            ' Comboboxen bevatten opties in de eigen taal en tekst die
            ' de gebruiker typt; die worden niet vertaald.
            If TypeOf item IsNot ToolStripTextBox AndAlso
                    TypeOf item IsNot ToolStripComboBox AndAlso
                    Not String.IsNullOrEmpty(item.Text) Then
                ' Item text includes any access-key ampersand, so a key such as "&Open..." must be
                ' in the table with its ampersand for a menu item to be translated.
                Dim translated As String = Tr(item.Text)
                ' Same ordinal change test as for controls, so ToolStripItem.Text is only set when
                ' the lookup found a different string.
                If Not String.Equals(translated, item.Text, StringComparison.Ordinal) Then
                    ' Setting Text on an item can change its size and the strip's layout. That is
                    ' why only items whose caption really differs are assigned.
                    item.Text = translated
                End If
            End If

            ' Tooltips are translated for every item type, including the text boxes and combo
            ' boxes skipped above, because a tooltip is fixed help text and not user input.
            If Not String.IsNullOrEmpty(item.ToolTipText) Then
                ' Assigned without a change test. Tr hands back the same text when no entry
                ' exists, so an unmatched tooltip keeps its English wording.
                item.ToolTipText = Tr(item.ToolTipText)
            End If

            ' ToolStripMenuItem, ToolStripDropDownButton and ToolStripSplitButton all derive from
            ' ToolStripDropDownItem. Their submenus sit in DropDownItems rather than in the
            ' strip's own Items.
            Dim dropDownItem = TryCast(item, ToolStripDropDownItem)
            ' Leaf items such as buttons, labels and separators yield Nothing here and end the
            ' recursion for that branch.
            If dropDownItem IsNot Nothing Then
                ' Recurses into the submenu, so nesting of any depth is covered. A submenu shared
                ' by several owners would be walked once for each.
                TranslateToolStripItems(dropDownItem.DropDownItems)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Cache for the Dutch table. It stays Nothing for the whole run in English mode, because Tr
    ''' returns before touching Dutch.
    ''' </summary>
    Private _dutch As Dictionary(Of String, String)

    ''' <summary>
    ''' Builds the table on first access and returns the same instance afterwards. The first Tr call
    ''' in Dutch mode pays the one-time cost of filling several hundred entries.
    ''' </summary>
    Private ReadOnly Property Dutch As Dictionary(Of String, String)
        Get
            ' The first Dutch lookup triggers the build. If BuildDutch throws, _dutch stays
            ' Nothing and the next access tries again.
            If _dutch Is Nothing Then
                ' Assigned only after BuildDutch returns, so a half-built table is never cached.
                _dutch = BuildDutch()
            End If

            ' Returns the shared instance. Callers only read it through TryGetValue, and nothing
            ' in this module adds or removes entries after construction.
            Return _dutch
        End Get
    End Property

    ''' <summary>
    ''' Creates the English-to-Dutch table. Each key is the exact English text passed to Tr, and
    ''' each value is what Dutch mode shows in its place.
    ''' </summary>
    Private Function BuildDutch() As Dictionary(Of String, String)
        ' Ordinal comparison makes lookups case-sensitive and independent of the current culture.
        ' The initializer calls Add for each pair, so a repeated English key throws
        ' ArgumentException on first use and every key must stay unique. Many keys are fragments
        ' meant to be joined around a number; for example, Tr("Your ") & "30" & Tr("-day trial has
        ' ended.") gives "Uw proefperiode van 30 dagen is afgelopen." Singular and plural
        ' fragments such as " page" and " pages" are separate keys, and the caller picks between
        ' them. In file-dialog filters, only the descriptions change; the "|" separators and
        ' wildcard patterns must keep the same count and order.
        Return New Dictionary(Of String, String)(StringComparer.Ordinal) From {
            {"An unexpected error occurred:", "Er is een onverwachte fout opgetreden:"},
            {"(unknown error)", "(onbekende fout)"},
            {"Mesurio PDF will try to continue. To be safe, save your work ", "Mesurio PDF probeert door te gaan. Sla voor de zekerheid uw werk op "},
            {"with File > Save As under a new name.", "via Bestand > Opslaan als onder een nieuwe naam."},
            {"Details were written to:", "Details zijn opgeslagen in:"},
            {"Mesurio PDF - Unexpected error", "Mesurio PDF - Onverwachte fout"},
            {"Combine PDFs", "PDF's samenvoegen"},
            {"Move Down", "Omlaag"},
            {"Add...", "Toevoegen..."},
            {"Remove", "Verwijderen"},
            {"Move Up", "Omhoog"},
            {"The files are combined in this order into one new PDF.", "De bestanden worden in deze volgorde samengevoegd tot één nieuwe PDF."},
            {"Unsaved changes in the open document are not included.", "Niet-opgeslagen wijzigingen in het geopende document worden niet meegenomen."},
            {"Combine...", "Samenvoegen..."},
            {"Add PDF files", "PDF-bestanden toevoegen"},
            {"PDF Files (*.pdf)|*.pdf", "PDF-bestanden (*.pdf)|*.pdf"},
            {"Add at least two PDF files.", "Voeg minstens twee PDF-bestanden toe."},
            {"Cancel", "Annuleren"},
            {"Add line", "Lijn toevoegen"},
            {"Add note", "Notitie toevoegen"},
            {"Add rectangle", "Rechthoek toevoegen"},
            {"Add text", "Tekst toevoegen"},
            {"Delete line", "Lijn verwijderen"},
            {"Delete note", "Notitie verwijderen"},
            {"Delete text", "Tekst verwijderen"},
            {"Edit line", "Lijn bewerken"},
            {"Change line style", "Lijnstijl wijzigen"},
            {"Edit note", "Notitie bewerken"},
            {"Edit rectangle", "Rechthoek bewerken"},
            {"Edit rectangle style", "Rechthoekstijl wijzigen"},
            {"Edit text", "Tekst bewerken"},
            {"The page for this object does not exist.", "De pagina van dit object bestaat niet."},
            {"Highlight", "Markering"},
            {"Draw", "Tekening"},
            {"Delete highlight", "Markering verwijderen"},
            {"Delete drawing", "Tekening verwijderen"},
            {"  [Trial - ", "  [Proefversie - "},
            {" day left]", " dag over]"},
            {" days left]", " dagen over]"},
            {"  [View only - trial ended]", "  [Alleen bekijken - proefperiode afgelopen]"},
            {"Please enter your name, e-mail address and license key exactly as they appear in your purchase e-mail.", "Vul uw naam, e-mailadres en licentiesleutel precies zo in als in uw aankoopbevestiging."},
            {"License activation is not available in this build.", "Licentieactivatie is niet beschikbaar in deze versie."},
            {"This license key is not valid for the name and e-mail address entered.", "Deze licentiesleutel is niet geldig voor de ingevulde naam en het e-mailadres."},
            {"Please check that the name and e-mail address are exactly the same as in your purchase e-mail.", "Controleer of de naam en het e-mailadres precies hetzelfde zijn als in uw aankoopbevestiging."},
            {"The license key is valid, but could not be saved:", "De licentiesleutel is geldig, maar kon niet worden opgeslagen:"},
            {"Thank you! Mesurio PDF is now licensed to ", "Bedankt! Mesurio PDF is nu gelicentieerd op naam van "},
            {"The file could not be found:", "Het bestand is niet gevonden:"},
            {"The file is empty and cannot be opened:", "Het bestand is leeg en kan niet worden geopend:"},
            {"The file cannot be read:", "Het bestand kan niet worden gelezen:"},
            {"This PDF is protected by its author (security settings).", "Deze PDF is door de auteur beveiligd (beveiligingsinstellingen)."},
            {"You can view it, but saving changes may not be possible.", "U kunt de PDF bekijken, maar wijzigingen opslaan is mogelijk niet mogelijk."},
            {"This PDF is protected with a password and cannot be opened in Mesurio PDF:", "Deze PDF is met een wachtwoord beveiligd en kan niet in Mesurio PDF worden geopend:"},
            {"This PDF appears to be damaged or uses an unusual format.", "Deze PDF lijkt beschadigd of gebruikt een ongebruikelijk formaat."},
            {"Mesurio PDF will try to show it, but saving changes may not be possible.", "Mesurio PDF probeert de PDF te tonen, maar wijzigingen opslaan is mogelijk niet mogelijk."},
            {"Details: ", "Details: "},
            {"The file could not be opened. It may be in use by another program.", "Het bestand kon niet worden geopend. Mogelijk is het in gebruik door een ander programma."},
            {"The file is not a valid PDF or is damaged.", "Het bestand is geen geldige PDF of is beschadigd."},
            {"The PDF is protected with a password.", "De PDF is met een wachtwoord beveiligd."},
            {"The PDF uses a security scheme that is not supported.", "De PDF gebruikt een beveiligingsmethode die niet wordt ondersteund."},
            {"The PDF could not be opened (unknown error).", "De PDF kon niet worden geopend (onbekende fout)."},
            {"Rotate page", "Pagina draaien"},
            {"Dimension Settings (new dimensions)", "Maatlijninstellingen (nieuwe maatlijnen)"},
            {"Dimension Properties", "Eigenschappen maatlijn"},
            {"Above the line", "Boven de lijn"},
            {"Below the line", "Onder de lijn"},
            {"Measured: ", "Gemeten: "},
            {"   (empty text = this value; <> in the text = this value)", "   (lege tekst = deze waarde; <> in de tekst = deze waarde)"},
            {"Use these settings for new dimensions", "Deze instellingen gebruiken voor nieuwe maatlijnen"},
            {"Text:", "Tekst:"},
            {"Text position:", "Tekstpositie:"},
            {"Text size (pt):", "Tekstgrootte (pt):"},
            {"Color:", "Kleur:"},
            {"Line width (pt):", "Lijndikte (pt):"},
            {"Arrow length (pt):", "Pijllengte (pt):"},
            {"Arrow width (pt):", "Pijlbreedte (pt):"},
            {"Helper line gap (pt):", "Afstand hulplijn (pt):"},
            {"Helper line overrun (pt):", "Overstek hulplijn (pt):"},
            {"Scale:", "Schaal:"},
            {"Unit:", "Eenheid:"},
            {"Decimals:", "Decimalen:"},
            {"&Comments", "&Opmerkingen"},
            {"Name shown with your comments and replies:", "Naam die bij uw opmerkingen en reacties wordt getoond:"},
            {"Author Name", "Naam auteur"},
            {"Dimension: ", "Maatlijn: "},
            {"Stamp: ", "Stempel: "},
            {"Sticky Note", "Plaknotitie"},
            {"Note", "Notitie"},
            {"Text Box", "Tekstvak"},
            {"Ellipse", "Ellips"},
            {"Rectangle", "Rechthoek"},
            {"Line", "Lijn"},
            {"Arrow", "Pijl"},
            {"Highlighter", "Markeerstift"},
            {"Pen", "Pen"},
            {"Image", "Afbeelding"},
            {"Adding comments", "Opmerkingen toevoegen"},
            {"Deleting comments", "Opmerkingen verwijderen"},
            {"Text", "Tekst"},
            {"Deleting pages", "Pagina's verwijderen"},
            {"This document has only one page. A PDF must keep at least one page.", "Dit document heeft maar één pagina. Een PDF moet minstens één pagina houden."},
            {"Delete Pages", "Pagina's verwijderen"},
            {"Delete...", "Verwijderen..."},
            {"Invalid page selection", "Ongeldige paginaselectie"},
            {"You cannot delete all pages. A PDF must keep at least one page.", "U kunt niet alle pagina's verwijderen. Een PDF moet minstens één pagina houden."},
            {"Delete page ", "Verwijder pagina "},
            {"Delete ", "Verwijder "},
            {" pages?", " pagina's?"},
            {"Notes, text and other objects on these pages are deleted as well.", "Notities, tekst en andere objecten op deze pagina's worden ook verwijderd."},
            {"This cannot be undone with Undo. To go back, close the document without saving.", "Dit kan niet met Ongedaan maken worden teruggedraaid. Sluit het document zonder op te slaan om terug te gaan."},
            {"Deleting pages failed:", "Pagina's verwijderen is mislukt:"},
            {"Color", "Kleur"},
            {"Width", "Breedte"},
            {"Head Length", "Punt lengte"},
            {"Head Width", "Punt breedte"},
            {"Open", "Openen"},
            {"Save", "Opslaan"},
            {"Save As", "Opslaan als"},
            {"Export", "Exporteren"},
            {"Undo", "Ongedaan maken"},
            {"Redo", "Opnieuw"},
            {"Zoom Out", "Uitzoomen"},
            {"Zoom In", "Inzoomen"},
            {"Rotate", "Draaien"},
            {"Underline", "Onderstrepen"},
            {"Border width", "Randdikte"},
            {"Border color", "Randkleur"},
            {"Border", "Rand"},
            {"Text color", "Tekstkleur"},
            {"Italic", "Cursief"},
            {"Bold", "Vet"},
            {"Size", "Grootte"},
            {"Opacity", "Dekking"},
            {"No Fill", "Geen vulling"},
            {"Fill Color", "Vulkleur"},
            {"Adding dimensions", "Maatlijnen toevoegen"},
            {"Editing bookmarks", "Bladwijzers bewerken"},
            {"Redacting", "Zwartlakken"},
            {"Font", "Lettertype"},
            {"Polygon", "Veelhoek"},
            {"Stamp", "Stempel"},
            {"Ink", "Pen"},
            {"Caret", "Invoegteken"},
            {"Link", "Koppeling"},
            {"Squiggly", "Golflijn"},
            {"Adding header and footer", "Kop- en voettekst toevoegen"},
            {"Reducing file size", "PDF verkleinen"},
            {"Add dimension", "Maatlijn toevoegen"},
            {"Changing dimensions", "Maatlijnen wijzigen"},
            {"Change dimension", "Maatlijn wijzigen"},
            {"Deleting dimensions", "Maatlijnen verwijderen"},
            {"Delete dimension", "Maatlijn verwijderen"},
            {"Exporting", "Exporteren"},
            {"Please open a PDF file first.", "Open eerst een PDF-bestand."},
            {"Export as Images", "Exporteren als afbeeldingen"},
            {"Export Pages as Images", "Pagina's exporteren als afbeeldingen"},
            {"JPG image (*.jpg)|*.jpg", "JPG-afbeelding (*.jpg)|*.jpg"},
            {"PNG image (*.png)|*.png", "PNG-afbeelding (*.png)|*.png"},
            {"The following file already exists:", "Het volgende bestand bestaat al:"},
            {" of the image files already exist.", " van de afbeeldingsbestanden bestaan al."},
            {"Do you want to overwrite?", "Wilt u ze overschrijven?"},
            {"Overwrite", "Overschrijven"},
            {"The temporary PDF could not be opened.", "De tijdelijke PDF kon niet worden geopend."},
            {" page", " pagina"},
            {" pages", " pagina's"},
            {" exported as ", " geëxporteerd als "},
            {"The images could not be exported.", "De afbeeldingen konden niet worden geëxporteerd."},
            {"Export as", "Exporteren als"},
            {"The export may not overwrite the editable source file.", "De export mag het bewerkbare bronbestand niet overschrijven."},
            {"Please choose a different file name.", "Kies een andere bestandsnaam."},
            {"Do you want to overwrite the existing file?", "Wilt u het bestaande bestand overschrijven?"},
            {"Overwrite export", "Export overschrijven"},
            {"PDF exported successfully.", "PDF is geëxporteerd."},
            {"The Mesurio PDF objects were exported as regular PDF objects.", "De Mesurio PDF-objecten zijn als gewone PDF-objecten geëxporteerd."},
            {"Hidden Mesurio PDF metadata was not included.", "Verborgen Mesurio PDF-metadata is niet meegenomen."},
            {"The editable source file was not changed.", "Het bewerkbare bronbestand is niet gewijzigd."},
            {"Export failed:", "Exporteren is mislukt:"},
            {"Exporting pages", "Pagina's exporteren"},
            {"Export Pages", "Pagina's exporteren"},
            {"Export...", "Exporteren..."},
            {"No pages were selected.", "Er zijn geen pagina's geselecteerd."},
            {" page(s) exported successfully.", " pagina('s) geëxporteerd."},
            {"Pages exported", "Pagina's geëxporteerd"},
            {"The pages could not be exported.", "De pagina's konden niet worden geëxporteerd."},
            {"Printing", "Afdrukken"},
            {"Print", "Afdrukken"},
            {"The temporary print PDF could not be opened.", "De tijdelijke afdruk-PDF kon niet worden geopend."},
            {"Page ", "Pagina "},
            {" could not be rendered.", " kon niet worden weergegeven."},
            {"Print Preview", "Afdrukvoorbeeld"},
            {"Mesurio PDF - Print Preview", "Mesurio PDF - Afdrukvoorbeeld"},
            {"Printing failed:", "Afdrukken is mislukt:"},
            {"The temporary working file could not be found.", "Het tijdelijke werkbestand is niet gevonden."},
            {"Open PDF", "PDF openen"},
            {"Error opening PDF:", "Fout bij het openen van de PDF:"},
            {"Saving pages", "Pagina's opslaan"},
            {"Save Pages", "Pagina's opslaan"},
            {"Save Pages as Editable PDF", "Pagina's opslaan als bewerkbare PDF"},
            {"Save...", "Opslaan..."},
            {"Save Pages As Mesurio PDF", "Pagina's opslaan als Mesurio PDF"},
            {"The selected pages cannot be saved over the PDF file that is currently open.", "De geselecteerde pagina's kunnen niet over het geopende PDF-bestand worden opgeslagen."},
            {" page(s) saved as a separate editable Mesurio PDF PDF.", " pagina('s) opgeslagen als aparte bewerkbare Mesurio PDF-bestand."},
            {"Pages saved", "Pagina's opgeslagen"},
            {"The pages could not be saved.", "De pagina's konden niet worden opgeslagen."},
            {"Saving", "Opslaan"},
            {"The saved PDF file could not be reopened.", "Het opgeslagen PDF-bestand kon niet opnieuw worden geopend."},
            {"Save failed:", "Opslaan is mislukt:"},
            {"There are unsaved changes.", "Er zijn niet-opgeslagen wijzigingen."},
            {"Do you want to save the changes first?", "Wilt u de wijzigingen eerst opslaan?"},
            {"Save changes", "Wijzigingen opslaan"},
            {"No source file specified.", "Geen bronbestand opgegeven."},
            {"The source file does not exist.", "Het bronbestand bestaat niet."},
            {"Filling in forms", "Formulieren invullen"},
            {"Highlight &Form Fields", "&Formuliervelden markeren"},
            {"Fla&tten Form Fields...", "Formuliervelden &vastzetten..."},
            {"Flattening form fields", "Formuliervelden vastzetten"},
            {"This PDF has no form fields.", "Deze PDF heeft geen formuliervelden."},
            {"Flatten Form Fields", "Formuliervelden vastzetten"},
            {"The filled-in values become a fixed part of the pages.", "De ingevulde waarden worden een vast onderdeel van de pagina's."},
            {"The form fields can no longer be changed (also not in other programs).", "De formuliervelden kunnen daarna niet meer worden gewijzigd (ook niet in andere programma's)."},
            {"This cannot be undone with Undo. Continue?", "Dit kan niet met Ongedaan maken worden teruggedraaid. Doorgaan?"},
            {"Flattening the form fields failed:", "Formuliervelden vastzetten is mislukt:"},
            {"Change highlight", "Markering wijzigen"},
            {"Change drawing", "Tekening wijzigen"},
            {"Drawing", "Tekening"},
            {"Edit highlight", "Markering bewerken"},
            {"Edit drawing", "Tekening bewerken"},
            {" is not available in view-only mode.", " is niet beschikbaar in de modus Alleen bekijken."},
            {"Marking text", "Tekst markeren"},
            {"More Colors...", "Meer kleuren..."},
            {"Changing colors", "Kleuren wijzigen"},
            {"Change color", "Kleur wijzigen"},
            {"Deleting markings", "Markeringen verwijderen"},
            {"&File", "&Bestand"},
            {"&Open...", "&Openen..."},
            {"Open &Recent", "&Recent geopend"},
            {"(no recent files)", "(geen recente bestanden)"},
            {"&Save", "Op&slaan"},
            {"Save &As...", "Opslaan &als..."},
            {"Save Pages as &Editable PDF...", "Pagina's opslaan als &bewerkbare PDF..."},
            {"&Export...", "&Exporteren..."},
            {"Export &Pages...", "&Pagina's exporteren..."},
            {"Export Pages as &Images...", "Pagina's exporteren als a&fbeeldingen..."},
            {"Export to &Word...", "Exporteren naar &Word..."},
            {"Export to Po&werPoint...", "Exporteren naar Po&werPoint..."},
            {"&Combine PDFs...", "PDF's same&nvoegen..."},
            {"&Print...", "Af&drukken..."},
            {"E&xit", "A&fsluiten"},
            {"&Edit", "Be&werken"},
            {"&Undo", "&Ongedaan maken"},
            {"&Redo", "Opn&ieuw"},
            {"&Delete", "&Verwijderen"},
            {"R&otate Image (90°)", "Afbeelding &draaien (90°)"},
            {"&Clear Selection", "Selectie &opheffen"},
            {"&Copy Text", "Tekst &kopiëren"},
            {"&Find...", "&Zoeken..."},
            {"Find &Next", "V&olgende zoeken"},
            {"Find &Previous", "V&orige zoeken"},
            {"&View", "Beel&d"},
            {"Zoom &In", "&Inzoomen"},
            {"Zoom &Out", "&Uitzoomen"},
            {"&Fit Page", "&Hele pagina"},
            {"&Default Size (100%)", "&Standaardgrootte (100%)"},
            {"Page &Thumbnails", "Pagina&miniaturen"},
            {"&Page", "&Pagina"},
            {"&Rotate Page (90°)", "Pagina &draaien (90°)"},
            {"&Insert Pages...", "Pagina's &invoegen..."},
            {"&Delete Pages...", "Pagina's &verwijderen..."},
            {"&Split Document...", "Document &splitsen..."},
            {"&Tools", "&Gereedschap"},
            {"&Select", "&Selecteren"},
            {"Select Te&xt", "Te&kst selecteren"},
            {"&Note", "&Notitie"},
            {"&Text", "&Tekst"},
            {"Stic&ky Note", "&Plaknotitie"},
            {"St&amp", "St&empel"},
            {"(stamps)", "(stempels)"},
            {"&Dimension", "&Maatlijn"},
            {"Dimension &Settings...", "Maatlijnin&stellingen..."},
            {"Highli&ght Text", "Tekst mar&keren"},
            {"&Underline Text", "Tekst &onderstrepen"},
            {"Stri&kethrough Text", "Tekst door&halen"},
            {"&Line", "&Lijn"},
            {"&Arrow", "P&ijl"},
            {"&Rectangle", "&Rechthoek"},
            {"&Ellipse / Circle", "&Ellips / cirkel"},
            {"&Pen", "P&en"},
            {"&Image...", "&Afbeelding..."},
            {"Recognize Text (&OCR)...", "Tekst herkennen (&OCR)..."},
            {"&User Guide", "&Handleiding"},
            {"&Keyboard Shortcuts", "&Sneltoetsen"},
            {"&Buy License...", "Licentie &kopen..."},
            {"Enter &License Key...", "&Licentiesleutel invoeren..."},
            {"&About Mesurio PDF...", "&Over Mesurio PDF..."},
            {"Licensed to: ", "Gelicentieerd aan: "},
            {"Trial version - ", "Proefversie - "},
            {" day(s) left", " dag(en) over"},
            {"Trial ended - view-only mode", "Proefperiode afgelopen - alleen bekijken"},
            {"PDF editor by Jan Pieterse", "PDF-editor door Jan Pieterse"},
            {"Buy once, yours forever:", "Eenmalig kopen, voor altijd van u:"},
            {"  • no subscription, no account, no online activation", "  • geen abonnement, geen account, geen online activatie"},
            {"  • your license never expires", "  • uw licentie verloopt nooit"},
            {"Uses, among others:", "Gebruikt onder andere:"},
            {"See LICENSE.txt and THIRD-PARTY-NOTICES.md for license details.", "Zie LICENSE.txt en THIRD-PARTY-NOTICES.md voor licentiedetails."},
            {"About Mesurio PDF", "Over Mesurio PDF"},
            {"Combining PDFs", "PDF's samenvoegen"},
            {"Save combined PDF as", "Samengevoegde PDF opslaan als"},
            {"The combined PDF cannot replace one of the files being combined.", "De samengevoegde PDF mag niet een van de samen te voegen bestanden vervangen."},
            {"The PDFs could not be combined:", "De PDF's konden niet worden samengevoegd:"},
            {" files combined into one PDF (", " bestanden samengevoegd tot één PDF ("},
            {" pages):", " pagina's):"},
            {"Do you want to open it now?", "Wilt u het nu openen?"},
            {"Splitting documents", "Documenten splitsen"},
            {"This document has only one page.", "Dit document heeft maar één pagina."},
            {"Split Document", "Document splitsen"},
            {"Invalid page groups", "Ongeldige paginagroepen"},
            {"Split Document - choose folder and base name", "Document splitsen - kies map en basisnaam"},
            {"One of the new files would replace the open document.", "Een van de nieuwe bestanden zou het geopende document vervangen."},
            {"Please choose a different base name.", "Kies een andere basisnaam."},
            {" file already exists.", " bestand bestaat al."},
            {" files already exist.", " bestanden bestaan al."},
            {"The document was split into ", "Het document is gesplitst in "},
            {" PDF:", " PDF:"},
            {" PDFs:", " PDF's:"},
            {"The open document was not changed.", "Het geopende document is niet gewijzigd."},
            {"The document could not be split:", "Het document kon niet worden gesplitst:"},
            {"The arrow belonging to this note could not be found.", "De pijl van deze notitie is niet gevonden."},
            {"Are you sure you want to delete this note?", "Weet u zeker dat u deze notitie wilt verwijderen?"},
            {"Edit...", "Bewerken..."},
            {"Rotate 90° clockwise", "90° rechtsom draaien"},
            {"Are you sure you want to delete this image?", "Weet u zeker dat u deze afbeelding wilt verwijderen?"},
            {"Delete image", "Afbeelding verwijderen"},
            {"Are you sure you want to delete this text?", "Weet u zeker dat u deze tekst wilt verwijderen?"},
            {"Are you sure you want to delete this rectangle?", "Weet u zeker dat u deze rechthoek wilt verwijderen?"},
            {"Delete rectangle", "Rechthoek verwijderen"},
            {"Are you sure you want to delete this arrow?", "Weet u zeker dat u deze pijl wilt verwijderen?"},
            {"Delete arrow", "Pijl verwijderen"},
            {"Are you sure you want to delete this line?", "Weet u zeker dat u deze lijn wilt verwijderen?"},
            {"Text recognition failed:", "Tekstherkenning is mislukt:"},
            {"Recognize Text (OCR)", "Tekst herkennen (OCR)"},
            {"Recognizing text", "Tekst herkennen"},
            {"Text recognition is not available on this computer.", "Tekstherkenning is niet beschikbaar op deze computer."},
            {"No text recognition languages are installed in Windows.", "Er zijn geen talen voor tekstherkenning geïnstalleerd in Windows."},
            {"Add a language in Windows Settings > Time & language > Language & region ", "Voeg een taal toe via Windows-instellingen > Tijd en taal > Taal en regio "},
            {"Recognize", "Herkennen"},
            {"Language of the text", "Taal van de tekst"},
            {"Text recognition for ", "Tekstherkenning voor "},
            {" could not be started.", " kon niet worden gestart."},
            {"This page already contains text. Text recognition is only needed for scanned pages.", "Deze pagina bevat al tekst. Tekstherkenning is alleen nodig voor gescande pagina's."},
            {"These pages already contain text. Text recognition is only needed for scanned pages.", "Deze pagina's bevatten al tekst. Tekstherkenning is alleen nodig voor gescande pagina's."},
            {"Recognizing page ", "Pagina herkennen: "},
            {" of ", " van "},
            {"Done.", "Klaar."},
            {"No text was found on the selected pages.", "Er is geen tekst gevonden op de geselecteerde pagina's."},
            {"Text recognized on ", "Tekst herkend op "},
            {" words).", " woorden)."},
            {"You can now search, select and copy this text. Save the PDF to keep it.", "U kunt deze tekst nu zoeken, selecteren en kopiëren. Sla de PDF op om de tekst te bewaren."},
            {" page was", " pagina is"},
            {" pages were", " pagina's zijn"},
            {" skipped because it already contains text.", " overgeslagen omdat er al tekst op staat."},
            {"Recognition was stopped before all pages were done.", "De herkenning is gestopt voordat alle pagina's klaar waren."},
            {"Export to PowerPoint", "Exporteren naar PowerPoint"},
            {"PowerPoint presentation (*.pptx)|*.pptx", "PowerPoint-presentatie (*.pptx)|*.pptx"},
            {"Export to Word", "Exporteren naar Word"},
            {"Content", "Inhoud"},
            {"Keep layout: editable text in the same place, on top of the page graphics", "Opmaak behouden: bewerkbare tekst op dezelfde plek, boven op de paginagrafiek"},
            {"Flowing text: easy to edit, the layout is not kept", "Doorlopende tekst: makkelijk te bewerken, de opmaak blijft niet behouden"},
            {"Page pictures: looks exactly like the PDF, not editable", "Paginaafbeeldingen: ziet er precies uit als de PDF, niet bewerkbaar"},
            {"Word document (*.docx)|*.docx", "Word-document (*.docx)|*.docx"},
            {"The export failed:", "Het exporteren is mislukt:"},
            {"Export completed:", "Exporteren voltooid:"},
            {"The file could not be opened:", "Het bestand kon niet worden geopend:"},
            {"Open Recent", "Recent geopend"},
            {"&Clear Recent Files", "Recente bestanden &wissen"},
            {"Rotating pages", "Pagina's draaien"},
            {"The rotated PDF file could not be reopened.", "Het gedraaide PDF-bestand kon niet opnieuw worden geopend."},
            {"Rotation failed:", "Draaien is mislukt:"},
            {"Invalid page range: ", "Ongeldig paginabereik: "},
            {"Invalid page number: ", "Ongeldig paginanummer: "},
            {"A page number is outside the document.", "Een paginanummer valt buiten het document."},
            {"The first page number of a range may not be higher than the last.", "Het eerste paginanummer van een bereik mag niet hoger zijn dan het laatste."},
            {" does not exist.", " bestaat niet."},
            {"Inserting pages", "Pagina's invoegen"},
            {"Inserting pages failed:", "Pagina's invoegen is mislukt:"},
            {"Insert Pages", "Pagina's invoegen"},
            {"No source PDF has been selected.", "Er is geen bron-PDF geselecteerd."},
            {"The source PDF does not exist.", "De bron-PDF bestaat niet."},
            {"No source pages have been selected.", "Er zijn geen bronpagina's geselecteerd."},
            {"The new PDF could not be found.", "De nieuwe PDF is niet gevonden."},
            {"The modified temporary PDF file could not be reopened.", "Het gewijzigde tijdelijke PDF-bestand kon niet opnieuw worden geopend."},
            {"Properties", "Eigenschappen"},
            {"Start", "Begin"},
            {"None", "Geen"},
            {"Closed", "Gesloten"},
            {"End", "Eind"},
            {"Previous (Shift+Enter)", "Vorige (Shift+Enter)"},
            {"Next (Enter)", "Volgende (Enter)"},
            {"Close (Esc)", "Sluiten (Esc)"},
            {"Match case", "Hoofdlettergevoelig"},
            {"No results", "Geen resultaten"},
            {"Securit&y", "Be&veiliging"},
            {"&Protect with Password...", "Beveiligen met &wachtwoord..."},
            {"&Remove Password...", "Wachtwoord ve&rwijderen..."},
            {"Enter P&ermissions Password...", "&Machtigingswachtwoord invoeren..."},
            {"Password Required", "Wachtwoord vereist"},
            {"Enter the password to open it.", "Voer het wachtwoord in om de PDF te openen."},
            {"Incorrect password. Please try again.", "Onjuist wachtwoord. Probeer het opnieuw."},
            {"This protected PDF could not be prepared for viewing.", "Deze beveiligde PDF kon niet worden voorbereid om te bekijken."},
            {"The author of this PDF has restricted editing.", "De auteur van deze PDF heeft bewerken beperkt."},
            {"You can view and print it, but you cannot change it.", "U kunt de PDF bekijken en afdrukken, maar niet wijzigen."},
            {"You can view it, but you cannot change or print it.", "U kunt de PDF bekijken, maar niet wijzigen of afdrukken."},
            {"If you know the permissions password, use File > Security > Enter Permissions Password.", "Kent u het machtigingswachtwoord? Gebruik dan Bestand > Beveiliging > Machtigingswachtwoord invoeren."},
            {" is not allowed: the author of this PDF has restricted it.", " is niet toegestaan: de auteur van deze PDF heeft dit beperkt."},
            {"Do you want to enter the permissions password?", "Wilt u het machtigingswachtwoord invoeren?"},
            {"Protected PDF", "Beveiligde PDF"},
            {"This PDF is not protected.", "Deze PDF is niet beveiligd."},
            {"You already have full access to this PDF.", "U hebt al volledige toegang tot deze PDF."},
            {"Permissions Password", "Machtigingswachtwoord"},
            {"Enter the permissions password (owner password) of this PDF", "Voer het machtigingswachtwoord (eigenaarswachtwoord) van deze PDF in"},
            {"to remove the restrictions.", "om de beperkingen op te heffen."},
            {"The restrictions have been removed for this session.", "De beperkingen zijn voor deze sessie opgeheven."},
            {"This is not the permissions password. Please try again.", "Dit is niet het machtigingswachtwoord. Probeer het opnieuw."},
            {"Protecting with a password", "Beveiligen met een wachtwoord"},
            {"Protect with Password", "Beveiligen met wachtwoord"},
            {"Anyone who opens this PDF will need this password.", "Iedereen die deze PDF opent, heeft dit wachtwoord nodig."},
            {"Keep it safe: a forgotten password cannot be recovered.", "Bewaar het goed: een vergeten wachtwoord kan niet worden hersteld."},
            {"The password will be applied when the PDF is saved.", "Het wachtwoord wordt toegepast wanneer de PDF wordt opgeslagen."},
            {"This PDF is not protected with a password.", "Deze PDF is niet met een wachtwoord beveiligd."},
            {"Remove Password", "Wachtwoord verwijderen"},
            {"Removing the password", "Het wachtwoord verwijderen"},
            {"Remove the password protection from this PDF?", "De wachtwoordbeveiliging van deze PDF verwijderen?"},
            {"The protection will be removed when the PDF is saved.", "De beveiliging wordt verwijderd wanneer de PDF wordt opgeslagen."},
            {"Save the PDF now?", "De PDF nu opslaan?"},
            {"Security", "Beveiliging"},
            {" [protected, read-only]", " [beveiligd, alleen-lezen]"},
            {" [protected]", " [beveiligd]"},
            {"Custom Stamp...", "Eigen stempel..."},
            {"Show Name and Date on New Stamps", "Naam en datum tonen op nieuwe stempels"},
            {"Text of the stamp:", "Tekst van de stempel:"},
            {"Custom Stamp", "Eigen stempel"},
            {"Add stamp", "Stempel toevoegen"},
            {"Changing stamps", "Stempels wijzigen"},
            {"Change stamp", "Stempel wijzigen"},
            {"Deleting stamps", "Stempels verwijderen"},
            {"Delete stamp", "Stempel verwijderen"},
            {"1 reply", "1 reactie"},
            {" replies", " reacties"},
            {"Add sticky note", "Plaknotitie toevoegen"},
            {"Moving sticky notes", "Plaknotities verplaatsen"},
            {"Move sticky note", "Plaknotitie verplaatsen"},
            {"Deleting sticky notes", "Plaknotities verwijderen"},
            {"Delete sticky note", "Plaknotitie verwijderen"},
            {"No text is selected.", "Er is geen tekst geselecteerd."},
            {"Choose the Select Text tool (Tools > Select Text) and drag over the text you want to copy.", "Kies het gereedschap Tekst selecteren (Gereedschap > Tekst selecteren) en sleep over de tekst die u wilt kopiëren."},
            {"Copy", "Kopiëren"},
            {"Moving pages", "Pagina's verplaatsen"},
            {"Moving the page failed:", "Het verplaatsen van de pagina is mislukt:"},
            {"Move Page", "Pagina verplaatsen"},
            {"Adding notes, text, shapes and images", "Notities, tekst, vormen en afbeeldingen toevoegen"},
            {"Open PDF (Ctrl+O)", "PDF openen (Ctrl+O)"},
            {"Save (Ctrl+S)", "Opslaan (Ctrl+S)"},
            {"Save As (Ctrl+Shift+S)", "Opslaan als (Ctrl+Shift+S)"},
            {"Undo (Ctrl+Z)", "Ongedaan maken (Ctrl+Z)"},
            {"Redo (Ctrl+Y)", "Opnieuw (Ctrl+Y)"},
            {"Zoom out", "Uitzoomen"},
            {"Zoom in", "Inzoomen"},
            {"Export PDF (Ctrl+E)", "PDF exporteren (Ctrl+E)"},
            {"Rotate page (Ctrl+R)", "Pagina draaien (Ctrl+R)"},
            {"Adding images", "Afbeeldingen toevoegen"},
            {"Select image", "Afbeelding kiezen"},
            {"Images (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|", "Afbeeldingen (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|"},
            {"Bitmap (*.bmp)|*.bmp", "Bitmap (*.bmp)|*.bmp"},
            {"The image could not be opened.", "De afbeelding kon niet worden geopend."},
            {"Select", "Selecteren"},
            {"Pan document", "Document verschuiven"},
            {"Draw line", "Lijn tekenen"},
            {"Draw arrow", "Pijl tekenen"},
            {"Draw rectangle", "Rechthoek tekenen"},
            {"Draw ellipse / circle (hold Shift for a circle)", "Ellips / cirkel tekenen (houd Shift ingedrukt voor een cirkel)"},
            {"Pen (draw freehand)", "Pen (uit de vrije hand tekenen)"},
            {"Select text to copy (Ctrl+C)", "Tekst selecteren om te kopiëren (Ctrl+C)"},
            {"Add sticky note (comment)", "Plaknotitie toevoegen (opmerking)"},
            {"Shift = horizontal / vertical. Esc = stop.", "Shift = horizontaal / verticaal. Esc = stoppen."},
            {"Add stamp (Approved, Draft, ...)", "Stempel toevoegen (Goedgekeurd, Concept, ...)"},
            {"Underline / Strikethrough: Tools menu or right-click selected text.", "Onderstrepen / doorhalen: menu Gereedschap of rechtsklik op geselecteerde tekst."},
            {"Add image", "Afbeelding toevoegen"},
            {"Undo: ", "Ongedaan maken: "},
            {"Redo: ", "Opnieuw: "},
            {"Redo (Ctrl+Y / Ctrl+Shift+Z)", "Opnieuw (Ctrl+Y / Ctrl+Shift+Z)"},
            {"The image has invalid dimensions.", "De afbeelding heeft ongeldige afmetingen."},
            {"The image could not be placed.", "De afbeelding kon niet worden geplaatst."},
            {"Title", "Titel"},
            {"Arrow settings", "Pijlinstellingen"},
            {"Line width", "Lijndikte"},
            {"Arrow length", "Pijllengte"},
            {"Arrow width", "Pijlbreedte"},
            {"Font size (pt):", "Lettergrootte (pt):"},
            {"background color", "Achtergrondkleur"},
            {"Arrow color", "Pijlkleur"},
            {"Note Editor", "Notitie bewerken"},
            {"Title:", "Titel:"},
            {"Background:", "Achtergrond:"},
            {"Text color:", "Tekstkleur:"},
            {"Border color:", "Randkleur:"},
            {"Arrowhead:", "Pijlpunt:"},
            {"Head length:", "Lengte punt:"},
            {"Head width:", "Breedte punt:"},
            {"Line width:", "Lijndikte:"},
            {"Appearance", "Weergave"},
            {"Arrowhead", "Pijlpunt"},
            {"New note", "Nieuwe notitie"},
            {"Mesurio PDF - User Guide", "Mesurio PDF - Handleiding"},
            {"Close", "Sluiten"},
            {"Source", "Bron"},
            {"Pages from PDF", "Pagina's uit PDF"},
            {"Blank page", "Lege pagina"},
            {"PDF file:", "PDF-bestand:"},
            {"Browse ...", "Bladeren ..."},
            {"Pages:", "Pagina's:"},
            {"Insert position", "Invoegpositie"},
            {"Before current page", "Vóór huidige pagina"},
            {"After current page", "Na huidige pagina"},
            {"Before page:", "Vóór pagina:"},
            {"Insert", "Invoegen"},
            {"Pages from another PDF", "Pagina's uit een andere PDF"},
            {"Browse...", "Bladeren..."},
            {"Before the current page (page ", "Vóór de huidige pagina (pagina "},
            {"After the current page (page ", "Na de huidige pagina (pagina "},
            {"e.g. all, 1, 1,3,5 or 2-6", "bijv. all, 1, 1,3,5 of 2-6"},
            {"Select PDF", "PDF kiezen"},
            {"PDF files (*.pdf)|*.pdf|All files (*.*)|*.*", "PDF-bestanden (*.pdf)|*.pdf|Alle bestanden (*.*)|*.*"},
            {"Select a PDF file first.", "Kies eerst een PDF-bestand."},
            {"The selected PDF file does not exist.", "Het gekozen PDF-bestand bestaat niet."},
            {"Enter the pages to insert.", "Vul de pagina's in die u wilt invoegen."},
            {"Examples: all, 1, 1,3,5 or 2-6", "Voorbeelden: all, 1, 1,3,5 of 2-6"},
            {"Mesurio PDF License", "Mesurio PDF-licentie"},
            {"Name:", "Naam:"},
            {"E-mail:", "E-mail:"},
            {"License key:", "Licentiesleutel:"},
            {"Enter the name, e-mail address and key exactly as in your purchase e-mail.", "Vul naam, e-mailadres en sleutel precies zo in als in uw aankoopbevestiging."},
            {"Activate license", "Licentie activeren"},
            {"Buy license...", "Licentie kopen..."},
            {"Activate", "Activeren"},
            {"Thank you for your purchase!", "Bedankt voor uw aankoop!"},
            {" day left.", " dag over."},
            {" days left.", " dagen over."},
            {"All features are available during the trial.", "Alle functies zijn beschikbaar tijdens de proefperiode."},
            {"Your ", "Uw proefperiode van "},
            {"-day trial has ended.", " dagen is afgelopen."},
            {"Mesurio PDF now works in view-only mode: you can open and view PDF files, ", "Mesurio PDF werkt nu in de modus Alleen bekijken: u kunt PDF-bestanden openen en bekijken, "},
            {"but not edit, save, export or print them.", "maar niet bewerken, opslaan, exporteren of afdrukken."},
            {"Buy a license to unlock all features.", "Koop een licentie om alle functies te ontgrendelen."},
            {"The online store is not available yet.", "De webwinkel is nog niet beschikbaar."},
            {"Please contact ", "Neem contact op met "},
            {" to buy a license.", " om een licentie te kopen."},
            {"The web page could not be opened:", "De webpagina kon niet worden geopend:"},
            {"Yellow", "Geel"},
            {"Green", "Groen"},
            {"Blue", "Blauw"},
            {"Pink", "Roze"},
            {"Orange", "Oranje"},
            {"Red", "Rood"},
            {"Purple", "Paars"},
            {"Black", "Zwart"},
            {"Preparing...", "Voorbereiden..."},
            {"Stopping...", "Stoppen..."},
            {"Current page (page ", "Huidige pagina (pagina "},
            {"All pages (", "Alle pagina's ("},
            {" page)", " pagina)"},
            {" pages)", " pagina's)"},
            {"e.g. 2, 1,3,5, 2-6 or 1,3,5-8", "bijv. 2, 1,3,5, 2-6 of 1,3,5-8"},
            {"Pages", "Pagina's"},
            {"PNG (best quality)", "PNG (beste kwaliteit)"},
            {"JPG (smaller files)", "JPG (kleinere bestanden)"},
            {" (screen / e-mail)", " (scherm / e-mail)"},
            {" (print)", " (afdrukken)"},
            {"150 dpi (screen / e-mail)", "150 dpi (scherm / e-mail)"},
            {"Format:", "Formaat:"},
            {"Resolution:", "Resolutie:"},
            {"Enter the pages.", "Vul de pagina's in."},
            {"Examples: 2, 1,3,5, 2-6 or 1,3,5-8", "Voorbeelden: 2, 1,3,5, 2-6 of 1,3,5-8"},
            {"Show password", "Wachtwoord tonen"},
            {"New password:", "Nieuw wachtwoord:"},
            {"Password:", "Wachtwoord:"},
            {"Confirm password:", "Bevestig wachtwoord:"},
            {"Protect", "Beveiligen"},
            {"Please enter a password.", "Voer een wachtwoord in."},
            {"Use at least 4 characters.", "Gebruik minstens 4 tekens."},
            {"The passwords do not match.", "De wachtwoorden komen niet overeen."},
            {"Current page", "Huidige pagina"},
            {"All pages", "Alle pagina's"},
            {"Copies", "Exemplaren"},
            {"Number of copies:", "Aantal exemplaren:"},
            {"Preview", "Voorbeeld"},
            {"Preview...", "Voorbeeld..."},
            {"e.g. 2, 1,3,5 or 2-6", "bijv. 2, 1,3,5 of 2-6"},
            {"Current page (", "Huidige pagina ("},
            {"Enter the pages you want to print.", "Vul de pagina's in die u wilt afdrukken."},
            {"Examples: 2, 1,3,5 or 2-6", "Voorbeelden: 2, 1,3,5 of 2-6"},
            {"Every page as a separate PDF (", "Elke pagina als aparte PDF ("},
            {" files)", " bestanden)"},
            {"Every", "Elke"},
            {"Page groups:", "Paginagroepen:"},
            {"pages per PDF", "pagina's per PDF"},
            {"e.g. 1-3, 4-10, 11  (each group becomes one PDF;", "bijv. 1-3, 4-10, 11  (elke groep wordt één PDF;"},
            {"use ; to combine pages in one group: 1;3;5-7)", "gebruik ; om pagina's in één groep te combineren: 1;3;5-7)"},
            {"Split into", "Splitsen in"},
            {"Split...", "Splitsen..."},
            {"Enter the page groups, for example: 1-3, 4-10, 11", "Vul de paginagroepen in, bijvoorbeeld: 1-3, 4-10, 11"},
            {"Edit Stamp", "Stempel bewerken"},
            {"Show name and date under the text", "Naam en datum onder de tekst tonen"},
            {"Name / date:", "Naam / datum:"},
            {"degrees (clockwise)", "graden (rechtsom)"},
            {"Rotation:", "Rotatie:"},
            {"Please enter the text of the stamp.", "Vul de tekst van de stempel in."},
            {"Ok", "OK"},
            {"Ctrl+Enter = OK", "Ctrl+Enter = OK"},
            {"Comments", "Opmerkingen"},
            {"Filter ", "Filter "},
            {"Search comments", "Opmerkingen zoeken"},
            {"No comments in this document.", "Geen opmerkingen in dit document."},
            {"Comments ", "Opmerkingen "},
            {"Show All Comments", "Alle opmerkingen tonen"},
            {"Author", "Auteur"},
            {"Type", "Type"},
            {"Page", "Pagina"},
            {"No comments match your search or filter.", "Geen opmerkingen gevonden voor uw zoekopdracht of filter."},
            {"(unknown)", "(onbekend)"},
            {"   ·   Page ", "   ·   Pagina "},
            {"Delete Reply", "Reactie verwijderen"},
            {"Delete this reply?", "Deze reactie verwijderen?"},
            {"Reply", "Reageren"},
            {"Edit Comment Text", "Tekst van opmerking bewerken"},
            {"Go to Page ", "Ga naar pagina "},
            {"Post", "Plaatsen"},
            {"Set Author Name...", "Naam auteur instellen..."},
            {"Dimension Properties...", "Eigenschappen maatlijn..."},
            {"Text Above the Line", "Tekst boven de lijn"},
            {"Text Below the Line", "Tekst onder de lijn"},
            {"Open Comment", "Opmerking openen"},
            {"Delete Dimension", "Maatlijn verwijderen"},
            {"Edit Stamp...", "Stempel bewerken..."},
            {"Rotate Right (90", "Rechtsom draaien (90"},
            {"Rotate Left (90", "Linksom draaien (90"},
            {"Reset Rotation", "Rotatie herstellen"},
            {"Delete Stamp", "Stempel verwijderen"},
            {"Delete Sticky Note", "Plaknotitie verwijderen"},
            {"The author of this PDF does not allow copying text.", "De auteur van deze PDF staat het kopiëren van tekst niet toe."},
            {"Copy Text", "Tekst kopiëren"},
            {"Select All Text on Page", "Alle tekst op de pagina selecteren"},
            {"Edit", "Bewerken"},
            {"Delete", "Verwijderen"},
            {"Strikethrough", "Doorhalen"},
            {"Squiggly Underline", "Golvend onderstrepen"},
            {"Polyline", "Polylijn"},
            {"File Attachment", "Bijlage"},
            {"Annotation", "Annotatie"}
        }
    End Function

End Module
