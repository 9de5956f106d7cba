' Builds the form's menu bar in code and wires each command to a method of Form1 through a lambda.
' Each top-level menu is filled item by item with CreateMenuItem, which gets a caption, a shortcut
' text, an action and a Boolean flag. Captions come from Tr, which takes one string, or from Pick,
' which takes an English and a Dutch string. Every top-level menu and every group submenu made by
' the local helper hooks MainMenu_DropDownOpening. The Recent and Stamp submenus are filled by
' their own opening handlers instead. After the menus are built, UpdateMainMenuState sets their
' starting state.
Imports TorteNix.Localization
Imports TorteNix.Licensing
Imports TorteNix.DrawingTools
Imports TorteNix.FormFields
Imports TorteNix.PdfSecurity
Imports TorteNix.DigitalSignatures
Imports TorteNix.QuantitySurveying
Imports TorteNix.FormDesigner


Imports PDFtoImage
Imports System.Runtime.InteropServices.WindowsRuntime
Imports DuoVia.FuzzyStrings
Imports iTextSharp.text.pdf
Imports Windows.Win32.System.RestartManager
Imports Windows.Win32.System.Ole
Imports Windows.System.Threading
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Drawing.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports Windows.Win32.Web.MsHtml

Partial Public Class Form1
    Inherits Form

#Region "Menu"


    ''' <summary>
    ''' Must run once while the form is set up, because it creates mnuMain and adds it to Controls;
    ''' a second call would add a second menu strip. The fields mnuUndo, mnuRedo, mnuDelete,
    ''' mnuRotateImage and mnuThumbnails are assigned here, so code that reads them before this runs
    ''' finds Nothing.
    ''' </summary>
    Private Sub BuildMainMenu()
        '
        'mnuMain
        '


        mnuMain = New MenuStrip With {
            .Name = "mnuMain",
            .Dock = DockStyle.Top,
            .BackColor = Color.FromArgb(245, 245, 245)
        }


        '
        'mnuFile
        '
        Dim mnuFile As New ToolStripMenuItem(Tr("&File"))
        ' The last CreateMenuItem argument is False for New, Open, Combine and Exit, and True for
        ' Save, Export and Print, which work on an open document; give a new item the same flag as
        ' its neighbours of the same kind.
        mnuFile.DropDownItems.Add(CreateMenuItem(Pick("&New PDF...", "&Nieuwe PDF..."), "Ctrl+N", Sub() CreateNewPdf(), False))
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("&Open..."), "Ctrl+O", Sub() OpenPdfDocument(), False))
        ' The placeholder entry gives the submenu at least one item, so it shows as a submenu and
        ' its DropDownOpening event can fire; RecentMenu_DropDownOpening fills in the real list
        ' when it opens.
        Dim mnuOpenRecent As New ToolStripMenuItem(Tr("Open &Recent"))
        mnuOpenRecent.DropDownItems.Add(Tr("(no recent files)"))
        ' Recent uses its own handler rather than MainMenu_DropDownOpening, so the generic refresh
        ' does not cover this submenu's items.
        AddHandler mnuOpenRecent.DropDownOpening, AddressOf RecentMenu_DropDownOpening
        mnuFile.DropDownItems.Add(mnuOpenRecent)
        mnuFile.DropDownItems.Add(New ToolStripSeparator)
        ' Save and Save As share SaveDocument, and only the Boolean tells them apart: False for a
        ' plain save, True for Save As.
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("&Save"), "Ctrl+S", Sub() SaveDocument(False), True))
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("Save &As..."), "Ctrl+Shift+S", Sub() SaveDocument(True), True))
        mnuFile.DropDownItems.Add(CreateMenuItem(Pick("&Close", "&Sluiten"), "Ctrl+W", Sub() CloseDocument(), True))
        mnuFile.DropDownItems.Add(CreateMenuItem(Pick("Reduce File Si&ze...", "PDF &verkleinen..."), "", Sub() CompressPdf(), True))
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("Save Pages as &Editable PDF..."), "Ctrl+Shift+P", Sub() SavePagesAsEditablePdf(), True))
        mnuFile.DropDownItems.Add(New ToolStripSeparator)
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("&Export..."), "Ctrl+E", Sub() ExportPdf(), True))
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("Export &Pages..."), "Ctrl+Shift+E", Sub() ExportPages(), True))
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("Export Pages as &Images..."), "", Sub() ExportPagesAsImages(), True))
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("Export to &Word..."), "", Sub() ExportToWord(), True))
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("Export to Po&werPoint..."), "", Sub() ExportToPowerPoint(), True))
        mnuFile.DropDownItems.Add(New ToolStripSeparator)
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("&Combine PDFs..."), "", Sub() CombinePdfs(), False))
        mnuFile.DropDownItems.Add(New ToolStripSeparator)
        mnuFile.DropDownItems.Add(CreateSecurityMenu())
        mnuFile.DropDownItems.Add(New ToolStripSeparator)
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("&Print..."), "Ctrl+P", Sub() PrintPdf(), True))
        mnuFile.DropDownItems.Add(New ToolStripSeparator)
        ' Close() is the form's own close, so exiting from the menu raises the form's usual
        ' closing events, just as closing the window does.
        mnuFile.DropDownItems.Add(CreateMenuItem(Tr("E&xit"), "Alt+F4", Sub() Close(), False))
        ' The same handler is attached to every top-level menu and group submenu, so state is
        ' refreshed each time any of them opens; a new top-level menu needs this line too.
        AddHandler mnuFile.DropDownOpening, AddressOf MainMenu_DropDownOpening

        '
        'mnuEdit
        '
        Dim mnuEdit As New ToolStripMenuItem(Tr("&Edit"))
        ' The null-conditional call makes Undo and Redo do nothing while undoRedoManager is
        ' Nothing, rather than throw.
        mnuUndo = CreateMenuItem(Tr("&Undo"), "Ctrl+Z", Sub() undoRedoManager?.Undo(), False)
        mnuRedo = CreateMenuItem(Tr("&Redo"), "Ctrl+Y", Sub() undoRedoManager?.Redo(), False)
        ' These four items are kept in fields rather than locals so that other code, such as the
        ' state update, can reach them after this method returns.
        mnuDelete = CreateMenuItem(Tr("&Delete"), "Del", Sub() DeleteSelectedObject(), False)
        mnuRotateImage = CreateMenuItem(Tr("R&otate Image (90°)"), "Ctrl+Shift+R", Sub() RotateSelectedImageClockwise(), False)
        mnuEdit.DropDownItems.Add(mnuUndo)
        mnuEdit.DropDownItems.Add(mnuRedo)
        mnuEdit.DropDownItems.Add(New ToolStripSeparator)
        mnuEdit.DropDownItems.Add(mnuDelete)
        mnuEdit.DropDownItems.Add(mnuRotateImage)
        mnuEdit.DropDownItems.Add(New ToolStripSeparator)
        mnuEdit.DropDownItems.Add(CreateMenuItem(Tr("&Clear Selection"), "Esc", Sub() ClearSelectionAndTool(), False))
        mnuEdit.DropDownItems.Add(New ToolStripSeparator)
        ' Copy Text and the Find commands pass True while Undo, Delete and Clear Selection pass
        ' False, so the flag is not simply whether an item edits the document.
        mnuEdit.DropDownItems.Add(CreateMenuItem(Tr("&Copy Text"), "Ctrl+C", Sub() CopySelectedTextFromMenu(), True))
        ' Finden
        mnuEdit.DropDownItems.Add(CreateMenuItem(Tr("&Find..."), "Ctrl+F", Sub() ShowSearch(), True))
        ' SearchStep's argument gives the direction: 1 moves to the next match and -1 to the
        ' previous one.
        mnuEdit.DropDownItems.Add(CreateMenuItem(Tr("Find &Next"), "F3", Sub() SearchStep(1), True))
        mnuEdit.DropDownItems.Add(CreateMenuItem(Tr("Find &Previous"), "Shift+F3", Sub() SearchStep(-1), True))
        AddHandler mnuEdit.DropDownOpening, AddressOf MainMenu_DropDownOpening

        '
        'mnuView
        '
        Dim mnuView As New ToolStripMenuItem(Tr("&View"))
        mnuView.DropDownItems.Add(CreateMenuItem(Tr("Zoom &In"), "Ctrl++", Sub() ZoomInView(), True))
        mnuView.DropDownItems.Add(CreateMenuItem(Tr("Zoom &Out"), "Ctrl+-", Sub() ZoomOutView(), True))
        mnuView.DropDownItems.Add(New ToolStripSeparator)
        mnuView.DropDownItems.Add(CreateMenuItem(Tr("&Fit Page"), "Ctrl+0", Sub() FitPageView(), True))
        ' Default Size sets zoom straight to 100 percent through SetZoomPercent instead of
        ' stepping like Zoom In and Zoom Out.
        mnuView.DropDownItems.Add(CreateMenuItem(Tr("&Default Size (100%)"), "Ctrl+1", Sub() SetZoomPercent(100), True))
        mnuView.DropDownItems.Add(New ToolStripSeparator)
        ' Thumbnails – Hotkey F4
        mnuThumbnails = CreateMenuItem(Tr("Page &Thumbnails"), "F4", Sub() ToggleThumbnails(), False)
        ' The check mark starts from the saved ShowThumbnails setting, which is True when the
        ' setting is absent, so the menu matches the panel before it is first toggled.
        mnuThumbnails.Checked = AppSettings.GetBoolean("ShowThumbnails", True)
        mnuView.DropDownItems.Add(mnuThumbnails)
        ' Comments, Layers and Bookmarks items come from their own builder methods, which keep
        ' their creation and any state of their own apart from this method.
        mnuView.DropDownItems.Add(CreateCommentsMenuItem())
        mnuView.DropDownItems.Add(CreateLayersMenuItem())
        mnuView.DropDownItems.Add(CreateBookmarksMenuItem())
        AddHandler mnuView.DropDownOpening, AddressOf MainMenu_DropDownOpening

        '
        'mnuPage
        '
        Dim mnuPage As New ToolStripMenuItem(Tr("&Page"))
        mnuPage.DropDownItems.Add(CreateMenuItem(Tr("&Rotate Page (90°)"), "Ctrl+R", Sub() RotateCurrentPage(), True))
        mnuPage.DropDownItems.Add(CreateMenuItem(Tr("&Insert Pages..."), "Ctrl+Shift+I", Sub() InsertPages(), True))
        mnuPage.DropDownItems.Add(CreateMenuItem(Tr("&Delete Pages..."), "Ctrl+Shift+D", Sub() DeletePages(), True))
        mnuPage.DropDownItems.Add(New ToolStripSeparator)
        mnuPage.DropDownItems.Add(CreateMenuItem(Pick("&Header, Footer and Page Numbers (add / edit)...", "&Kop- en voettekst en paginanummers (toevoegen / wijzigen)..."), "", Sub() AddHeaderFooter(), True))
        mnuPage.DropDownItems.Add(CreateMenuItem(Pick("Remove Header and &Footer", "Kop- en voettekst &verwijderen"), "", Sub() RemoveHeaderFooter(), True))
        mnuPage.DropDownItems.Add(New ToolStripSeparator)
        mnuPage.DropDownItems.Add(CreateMenuItem(Tr("&Split Document..."), "", Sub() SplitDocument(), True))
        AddHandler mnuPage.DropDownOpening, AddressOf MainMenu_DropDownOpening

        '
        'mnuTools
        '
        Dim mnuTools As New ToolStripMenuItem(Tr("&Tools"))
        ' Local helper to build group submenus inline
        Dim group As Func(Of String, ToolStripItem(), ToolStripMenuItem) =
            Function(caption As String, items As ToolStripItem()) As ToolStripMenuItem
                ' The group helper builds a captioned submenu from a ready array of items; hooking
                ' MainMenu_DropDownOpening here gives nested submenus the same refresh as
                ' top-level menus.
                Dim m As New ToolStripMenuItem(caption)
                m.DropDownItems.AddRange(items)
                AddHandler m.DropDownOpening, AddressOf MainMenu_DropDownOpening
                Return m
            End Function

        ' --- Interaction ---
        mnuTools.DropDownItems.Add(CreateMenuItem(Tr("&Select"), "", Sub() ClickToolButton(btnToolSelect), False))
        ' Tools that have a toolbar button are chosen by ClickToolButton on that button, while
        ' tools with no button (Circle, Redact, Dimension, Measure) call SetEditorTool directly.
        mnuTools.DropDownItems.Add(CreateMenuItem(Pick("&Hand (Pan)", "&Hand (schuiven)"), "", Sub() ClickToolButton(btnToolPan), False))
        mnuTools.DropDownItems.Add(CreateMenuItem(Tr("Select Te&xt"), "", Sub() ClickToolButton(btnToolTextSelect), True))
        mnuTools.DropDownItems.Add(New ToolStripSeparator)

        ' --- Annotate ---
        mnuTools.DropDownItems.Add(group.Invoke(Pick("Mar&k Text", "Tekst mar&keren"), {
            CreateMenuItem(Tr("Highli&ght Text"), "", Sub() SetMarkupTool("Highlight"), True),
            CreateMenuItem(Tr("&Underline Text"), "", Sub() SetMarkupTool("Underline"), True),
            CreateMenuItem(Tr("Stri&kethrough Text"), "", Sub() SetMarkupTool("StrikeOut"), True)
        }))
        mnuTools.DropDownItems.Add(group.Invoke(Pick("&Notes", "&Notities"), {
            CreateMenuItem(Tr("&Note"), "", Sub() ClickToolButton(btnToolNote), True),
            CreateMenuItem(Tr("Stic&ky Note"), "", Sub() ClickToolButton(btnToolSticky), True)
        }))
        mnuTools.DropDownItems.Add(CreateMenuItem(Tr("&Text"), "", Sub() ClickToolButton(btnToolText), True))
        ' Inside Shapes, Circle (center + radius) is a separate tool from Ellipse / Circle.
        ' ShowShapeSettings(False) opens the rectangle settings and ShowShapeSettings(True) the
        ' ellipse ones, while circles have their own ShowCircleSettings.
        mnuTools.DropDownItems.Add(group.Invoke(Pick("Sha&pes", "&Vormen"), {
            CreateMenuItem(Tr("&Line"), "", Sub() ClickToolButton(btnToolLine), True),
            CreateMenuItem(Tr("&Arrow"), "", Sub() ClickToolButton(btnToolArrow), True),
            CreateMenuItem(Tr("&Rectangle"), "", Sub() ClickToolButton(btnToolRectangle), True),
            CreateMenuItem(Tr("&Ellipse / Circle"), "", Sub() ClickToolButton(btnToolEllipse), True),
            CreateMenuItem(Pick("Ci&rcle (center + radius)", "Cirk&el (middelpunt + straal)"), "", Sub() SetEditorTool(EditorTool.Circle, True), True),
            New ToolStripSeparator(),
            CreateMenuItem(Pick("Rectangle Settings...", "Rechthoekinstellingen..."), "", Sub() ShowShapeSettings(False), False),
            CreateMenuItem(Pick("Ellipse Settings...", "Ellipsinstellingen..."), "", Sub() ShowShapeSettings(True), False),
            CreateMenuItem(Pick("Circle Settings...", "Cirkelinstellingen..."), "", Sub() ShowCircleSettings(), False)
        }))
        ' Pen and Highlighter are both freehand drawing tools chosen through their toolbar
        ' buttons.
        mnuTools.DropDownItems.Add(group.Invoke(Pick("&Draw", "Tek&enen"), {
            CreateMenuItem(Tr("&Pen"), "", Sub() ClickToolButton(btnToolPen), True),
            CreateMenuItem(Pick("&Highlighter", "&Markeerstift"), "", Sub() ClickToolButton(btnToolHighlighter), True)
        }))
        mnuTools.DropDownItems.Add(CreateMenuItem(Tr("&Image..."), "", Sub() ClickToolButton(btnToolImage), True))
        ' Like Recent, the Stamp submenu gets a placeholder so it opens as a submenu, and
        ' PopulateStampMenu fills the real stamps when it opens.
        Dim mnuStamp As New ToolStripMenuItem(Tr("St&amp"))
        AddHandler mnuStamp.DropDownOpening, AddressOf PopulateStampMenu
        mnuStamp.DropDownItems.Add(Tr("(stamps)"))
        mnuTools.DropDownItems.Add(mnuStamp)
        mnuTools.DropDownItems.Add(CreateSignatureMainMenuItem())
        ' Redaction is split into three steps: marking areas sets a tool, Apply All runs
        ' ApplyRedactions, and Remove All Marks calls ClearRedactionMarks(True) to drop the marks.
        mnuTools.DropDownItems.Add(group.Invoke(Pick("&Redact", "&Zwartlakken"), {
            CreateMenuItem(Pick("&Mark Areas", "Gebieden &markeren"), "", Sub() SetEditorTool(EditorTool.Redact, True), True),
            CreateMenuItem(Pick("&Apply All Redactions...", "Alle zwartlakkingen &toepassen..."), "", Sub() ApplyRedactions(), True),
            CreateMenuItem(Pick("Remove All Ma&rks", "Alle markeringen &weghalen"), "", Sub() ClearRedactionMarks(True), True)
        }))
        ' The Dimensions group below mixes a tool item, a type submenu from
        ' CreateDimensionTypeMenu and a settings dialog.
        mnuTools.DropDownItems.Add(New ToolStripSeparator())

        ' --- Measure ---
        mnuTools.DropDownItems.Add(group.Invoke(Pick("D&imensions", "&Maatlijnen"), {
            CreateMenuItem(Tr("&Dimension"), "", Sub() SetEditorTool(EditorTool.Dimension, True), True),
            CreateDimensionTypeMenu(),
            New ToolStripSeparator(),
            CreateMenuItem(Tr("Dimension &Settings..."), "", Sub() ShowDimensionSettings(), False)
        }))
        ' Four settings dialogs share ShowMeasureSettings, keyed by a string. Area shares the
        ' "Length" dialog and Diameter shares "Radius", as the captions Length / Area and Radius /
        ' Diameter show.
        Dim mnuMeasureSettings As New ToolStripMenuItem(Pick("Measurement &Settings", "Meet&instellingen"))
        mnuMeasureSettings.DropDownItems.Add(CreateMenuItem(Pick("Length / Area...", "Lengte / oppervlakte..."), "", Sub() ShowMeasureSettings("Length"), False))
        mnuMeasureSettings.DropDownItems.Add(CreateMenuItem(Pick("Radius / Diameter...", "Straal / diameter..."), "", Sub() ShowMeasureSettings("Radius"), False))
        mnuMeasureSettings.DropDownItems.Add(CreateMenuItem(Pick("Angle...", "Hoek..."), "", Sub() ShowMeasureSettings("Angle"), False))
        mnuMeasureSettings.DropDownItems.Add(CreateMenuItem(Pick("Count...", "Tellen..."), "", Sub() ShowMeasureSettings("Count"), False))
        ' Each measure tool is chosen with SetEditorTool and the EditorTool value that matches it.
        ' The group also holds calibration, drawing-scale presets, the snap item from
        ' CreateSnapMenuItem and the Excel export of quantities.
        mnuTools.DropDownItems.Add(group.Invoke(Pick("Mea&sure", "Me&ten"), {
            CreateMenuItem(Pick("&Length", "&Lengte"), "", Sub() SetEditorTool(EditorTool.MeasureLength, True), True),
            CreateMenuItem(Pick("&Area", "&Oppervlakte"), "", Sub() SetEditorTool(EditorTool.MeasureArea, True), True),
            CreateMenuItem(Pick("&Radius", "St&raal"), "", Sub() SetEditorTool(EditorTool.MeasureRadius, True), True),
            CreateMenuItem(Pick("D&iameter", "D&iameter"), "", Sub() SetEditorTool(EditorTool.MeasureDiameter, True), True),
            CreateMenuItem(Pick("An&gle", "&Hoek"), "", Sub() SetEditorTool(EditorTool.MeasureAngle, True), True),
            CreateMenuItem(Pick("C&ount", "&Tellen"), "", Sub() SetEditorTool(EditorTool.MeasureCount, True), True),
            New ToolStripSeparator(),
            mnuMeasureSettings,
            New ToolStripSeparator(),
            CreateMenuItem(Pick("&Calibrate Scale...", "Schaal &kalibreren..."), "", Sub() StartCalibration(), True),
            CreateMenuItem(Pick("Set &Drawing Scale (1:50, 1:100...)...", "Tekening&schaal instellen (1:50, 1:100...)..."), "", Sub() ShowScalePresetDialog(), True),
            CreateSnapMenuItem(),
            New ToolStripSeparator(),
            CreateMenuItem(Pick("Export &Quantities (Excel)...", "&Hoeveelheden exporteren (Excel)..."), "", Sub() ExportQuantities(), True)
        }))

        ' Two ways to compare with another version: CompareWithOtherVersion compares the drawing
        ' visually and CompareTextWithOtherVersion compares the text word by word.
        mnuTools.DropDownItems.Add(group.Invoke(Pick("Com&pare with Other Version", "&Vergelijken met andere versie"), {
            CreateMenuItem(Pick("&Drawing (visual)...", "&Tekening (visueel)..."), "", Sub() CompareWithOtherVersion(), True),
            CreateMenuItem(Pick("&Text (word by word)...", "Te&kst (woord voor woord)..."), "", Sub() CompareTextWithOtherVersion(), True)
        }))

        mnuTools.DropDownItems.Add(New ToolStripSeparator())

        ' OCR is a single command that hands straight off to RecognizeTextOcr.
        mnuTools.DropDownItems.Add(CreateMenuItem(Tr("Recognize Text (&OCR)..."), "", Sub() RecognizeTextOcr(), True))
        mnuTools.DropDownItems.Add(New ToolStripSeparator())

        ' CreateFormMenuItems returns an array, so AddRange places all its items at the end of
        ' Tools, after this separator.
        mnuTools.DropDownItems.AddRange(CreateFormMenuItems())
        AddHandler mnuTools.DropDownOpening, AddressOf MainMenu_DropDownOpening

        ' Pick gets the same word in both languages here, so the caption reads Help either way.
        Dim mnuHelp As New ToolStripMenuItem(Pick("&Help", "&Help"))
        mnuHelp.DropDownItems.Add(CreateMenuItem(Tr("&User Guide"), "F1", Sub() ShowUserGuide(""), False))
        mnuHelp.DropDownItems.Add(CreateMenuItem(Tr("&Keyboard Shortcuts"), "", Sub() ShowShortcutOverview(), False))
        mnuHelp.DropDownItems.Add(CreateLanguageMenu())
        mnuHelp.DropDownItems.Add(New ToolStripSeparator)
        mnuHelp.DropDownItems.Add(CreateMenuItem(Tr("&Buy License..."), "", Sub() OpenBuyLicensePage(), False))
        ' Both branches call ShowLicenseDialog with an empty string; only the caption differs,
        ' License Status for the store build and Enter License Key otherwise.
        If StoreLicense.IsStoreVersion Then
            mnuHelp.DropDownItems.Add(CreateMenuItem(Pick("&License Status...", "&Licentiestatus..."), "", Sub() ShowLicenseDialog(""), False))
        Else
            mnuHelp.DropDownItems.Add(CreateMenuItem(Tr("Enter &License Key..."), "", Sub() ShowLicenseDialog(""), False))
        End If
        mnuHelp.DropDownItems.Add(New ToolStripSeparator)
        mnuHelp.DropDownItems.Add(CreateMenuItem(Tr("&About Mesurio PDF..."), "", Sub() ShowAboutBox(), False))
        ' The order of this array is the left-to-right order of the menu bar.
        mnuMain.Items.AddRange({mnuFile, mnuEdit, mnuView, mnuPage, mnuTools, mnuHelp})
        Controls.Add(mnuMain)
        ' Setting MainMenuStrip makes this strip the form's main menu in WinForms, which is
        ' separate from merely adding it to Controls.
        MainMenuStrip = mnuMain
        ' Docked controls are laid out from the back of the z-order, so sending the strip to the
        ' back makes it take the top edge before any other control docked to the top.
        mnuMain.SendToBack()

        ' Called once all items exist, so enabled and checked states are set before any menu is
        ' first opened.
        UpdateMainMenuState()

    End Sub


#End Region


End Class
