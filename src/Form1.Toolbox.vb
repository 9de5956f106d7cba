' Styles and lays out the editor's left tool panel, and sets up the form when it loads. Form1_Load
' sizes the panel, creates the viewer, undo manager and tooltip, then calls ApplyToolboxStyle.
' ApplyToolboxStyle styles every tool button, builds the grouped slots through BuildToolboxButtons
' and AddToolGroup, stacks the slots vertically and assigns tooltips. Tools that replace each
' other sit behind one group button; UpdateToolGroupIcon draws that button's icon from the group's
' current tool. ShowToolGroupMenu lists the members and fires the chosen one through
' ClickToolButton. UpdateToolGroupButtons keeps each group's current tool, its saved setting and
' its highlight in step with the toolButtonSelected map.
Option Strict On
Imports System.Drawing.Drawing2D
Imports System.Reflection

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' ===== EDITOR TOOLBOX STYLE =====

    Private Sub ApplyToolboxButtonStyle(button As Button)
        ' A missing button is skipped, so callers can pass every tool field without checking each
        ' one first.
        If button Is Nothing Then
            Return
        End If

        ' Read the icon from the Tag (saved the first time) so that
        ' the style can be applied multiple times without losing the icon.
        button.Size = New Size(Ui(64), Ui(64))
        ' Buttons without an image get only the size and colours below. BuildToolboxButtons relies
        ' on this when it clears a group button's image before restyling it.
        If button.Image IsNot Nothing Then
            If button.Tag Is Nothing Then button.Tag = button.Image
            Dim icon As Image = DirectCast(button.Tag, Image)
            ' The icon is always rescaled from the original kept in Tag, never from the already
            ' scaled Image, so repeated calls do not compound the scaling. The target is Ui of the
            ' icon's larger side; a 24x32 icon, for example, is fitted into Ui(32).
            button.Image = ScaleImageToFit(icon, Ui(Math.Max(icon.Width, icon.Height)))
        End If

        button.Margin = New Padding(1, 2, 1, 2)
        button.FlatStyle = FlatStyle.Flat
        ' With a zero border, the flat button is told apart from the panel only by the hover and
        ' press shades below, which are slightly darker than the F5 background.
        button.FlatAppearance.BorderSize = 0
        button.FlatAppearance.MouseOverBackColor = Color.FromArgb(&HE8, &HE8, &HE8)
        button.FlatAppearance.MouseDownBackColor = Color.FromArgb(&HDA, &HDA, &HDA)
        ' This matches the pnlToolbox colour set in ApplyToolboxStyle and Form1_Load, so idle
        ' buttons blend into the panel.
        button.BackColor = Color.FromArgb(&HF5, &HF5, &HF5)
        button.ForeColor = Color.FromArgb(&H20, &H20, &H20)
        button.Font = New Font("Segoe UI", 9.0F, FontStyle.Regular)
        ' In WinForms, BackColor and the flat colours are shown only when the visual-style
        ' background is turned off.
        button.UseVisualStyleBackColor = False
    End Sub

    Private Sub ApplyToolboxStyle()
        ' === Tools that replace each other are shown as a
        '     group that can be expanded with a little triangle. ===
        ' Mark text, markers and drawing all appear in their own group.
        CreateExtraToolButtons()

        pnlToolbox.BackColor = Color.FromArgb(&HF5, &HF5, &HF5)

        ' Members are styled before BuildToolboxButtons runs. UpdateToolGroupIcon then draws the
        ' group icons from member images that are already scaled.
        ApplyToolboxButtonStyle(btnToolSelect)
        ApplyToolboxButtonStyle(btnToolPan)
        ApplyToolboxButtonStyle(btnToolNote)
        ApplyToolboxButtonStyle(btnToolText)
        ApplyToolboxButtonStyle(btnToolLine)
        ApplyToolboxButtonStyle(btnToolArrow)
        ApplyToolboxButtonStyle(btnToolRectangle)
        ApplyToolboxButtonStyle(btnToolEllipse)
        ApplyToolboxButtonStyle(btnToolTextSelect)
        ApplyToolboxButtonStyle(btnToolSticky)
        ApplyToolboxButtonStyle(btnToolHighlightText)
        ApplyToolboxButtonStyle(btnToolUnderlineText)
        ApplyToolboxButtonStyle(btnToolStrikeText)
        ApplyToolboxButtonStyle(btnToolStamp)
        ApplyToolboxButtonStyle(btnToolDimension)
        ApplyToolboxButtonStyle(btnToolMeasureLength)
        ApplyToolboxButtonStyle(btnToolMeasureArea)
        ApplyToolboxButtonStyle(btnToolMeasureRadius)
        ApplyToolboxButtonStyle(btnToolMeasureDiameter)
        ApplyToolboxButtonStyle(btnToolMeasureAngle)
        ApplyToolboxButtonStyle(btnToolMeasureCount)
        ApplyToolboxButtonStyle(btnToolCircle)
        ApplyToolboxButtonStyle(btnToolPen)
        ApplyToolboxButtonStyle(btnToolHighlighter)
        ApplyToolboxButtonStyle(btnToolImage)
        ApplyToolboxButtonStyle(btnToolSignature)
        ApplyToolboxButtonStyle(btnToolRedact)

        ' Stack the buttons at the top of the toolbox panel, centered horizontally.
        Dim buttons = BuildToolboxButtons()
        ' The first slot starts Ui(21) below the top of the panel, and every following slot is
        ' placed directly under the previous one.
        Dim top As Integer = Ui(21)
        For Each btn In buttons
            ' Centers each button horizontally. With a client width of 84 and a 64-wide button,
            ' Left is (84 - 64) \ 2 = 10. When the panel is narrower than the button, Math.Max
            ' clamps the result to 0.
            btn.Left = Math.Max(0, (pnlToolbox.ClientSize.Width - btn.Width) \ 2)
            btn.Top = top
            top += btn.Height
        Next
        ' Form1_Load turns AutoScroll off. It is switched on only after all positions are set, so
        ' the panel can scroll when the stack is taller than the panel.
        pnlToolbox.AutoScroll = True
        ' Syncs each group's icon and highlight with whichever tool is currently selected.
        UpdateToolGroupButtons()

        ' Form1_Load creates the tooltip before calling this method, so the skip only applies when
        ' it does not exist yet. Hidden group members get tooltips too; group buttons get theirs
        ' in UpdateToolGroupIcon.
        If undoRedoToolTip IsNot Nothing Then
            undoRedoToolTip.SetToolTip(btnToolSelect, Localization.Tr("Select"))
            undoRedoToolTip.SetToolTip(btnToolPan, Localization.Tr("Pan document"))
            undoRedoToolTip.SetToolTip(btnToolNote, Localization.Tr("Add note"))
            undoRedoToolTip.SetToolTip(btnToolText, Localization.Tr("Add text"))
            undoRedoToolTip.SetToolTip(btnToolLine, Localization.Tr("Draw line"))
            undoRedoToolTip.SetToolTip(btnToolArrow, Localization.Tr("Draw arrow"))
            undoRedoToolTip.SetToolTip(btnToolRectangle, Localization.Tr("Draw rectangle"))
            undoRedoToolTip.SetToolTip(btnToolEllipse, Localization.Tr("Draw ellipse / circle (hold Shift for a circle)"))
            undoRedoToolTip.SetToolTip(btnToolPen, Localization.Tr("Pen (draw freehand)"))
            undoRedoToolTip.SetToolTip(btnToolTextSelect, Localization.Tr("Select text to copy (Ctrl+C)") & Environment.NewLine & Localization.Pick("Right-click the selection for highlight, underline, strikethrough or redact.", "Rechtsklik op de selectie voor markeren, onderstrepen, doorhalen of zwartlakken."))
            undoRedoToolTip.SetToolTip(btnToolSticky, Localization.Tr("Add sticky note (comment)"))
            undoRedoToolTip.SetToolTip(btnToolDimension, Localization.Pick("Dimension: click two points, move the mouse for the distance, click to place.", "Maatlijn: klik twee punten, beweeg de muis voor de afstand, klik om te plaatsen.") & Environment.NewLine & Localization.Tr("Shift = horizontal / vertical. Esc = stop."))
            undoRedoToolTip.SetToolTip(btnToolStamp, Localization.Tr("Add stamp (Approved, Draft, ...)"))
            undoRedoToolTip.SetToolTip(btnToolHighlightText, Localization.Pick("Highlight text: every text you select is highlighted at once.", "Tekst markeren: elke tekst die je selecteert wordt meteen gemarkeerd."))
            undoRedoToolTip.SetToolTip(btnToolUnderlineText, Localization.Pick("Underline text: every text you select is underlined at once.", "Tekst onderstrepen: elke tekst die je selecteert wordt meteen onderstreept."))
            undoRedoToolTip.SetToolTip(btnToolStrikeText, Localization.Pick("Strikethrough text: every text you select is struck through at once.", "Tekst doorhalen: elke tekst die je selecteert wordt meteen doorgehaald."))
            undoRedoToolTip.SetToolTip(btnToolHighlighter, Localization.Tr("Highlighter"))
            undoRedoToolTip.SetToolTip(btnToolImage, Localization.Tr("Add image"))
            undoRedoToolTip.SetToolTip(btnToolMeasureLength, Localization.Pick("Measure length: click the points, double-click or Enter to finish. Backspace = remove last point.", "Lengte meten: klik de punten aan, dubbelklik of Enter om af te ronden. Backspace = laatste punt weg."))
            undoRedoToolTip.SetToolTip(btnToolMeasureRadius, Localization.Pick("Radius: click two opposite points on the circle, then click where the text should go.", "Straal: klik twee punten tegenover elkaar op de cirkel, en daarna waar de tekst moet komen."))
            undoRedoToolTip.SetToolTip(btnToolMeasureDiameter, Localization.Pick("Diameter: click two opposite points on the circle, then click where the text should go.", "Diameter: klik twee punten tegenover elkaar op de cirkel, en daarna waar de tekst moet komen."))
            undoRedoToolTip.SetToolTip(btnToolCircle, Localization.Pick("Draw circle: click the center, then a point on the circle (snaps to the drawing).", "Cirkel tekenen: klik het middelpunt en daarna een punt op de cirkel (klikt vast op de tekening)."))
            undoRedoToolTip.SetToolTip(btnToolRedact, Localization.Pick("Redact: drag over what must be blacked out, then right-click > Apply All Redactions.", "Zwartlakken: sleep over wat zwart moet, daarna rechtsklik > Alle zwartlakkingen toepassen."))
            undoRedoToolTip.SetToolTip(btnToolSignature, Localization.Pick("Signature: choose or make a signature, then click where it should go.", "Handtekening: kies of maak een handtekening en klik waar hij moet komen."))
            undoRedoToolTip.SetToolTip(btnToolMeasureCount, Localization.Pick("Count: click every symbol you want to count (each gets a number). Press Enter or right-click when done, then type what you counted.", "Tellen: klik op elk symbool dat u wilt tellen (elk krijgt een nummer). Druk op Enter of klik met rechts als u klaar bent en typ wat u telde."))
            undoRedoToolTip.SetToolTip(btnToolMeasureAngle, Localization.Pick("Angle: click the first line and the second line, then click where the arc should go.", "Hoek: klik op de eerste lijn en op de tweede lijn, en daarna waar de boog moet komen."))
            undoRedoToolTip.SetToolTip(btnToolMeasureArea, Localization.Pick("Measure area: click the corners, double-click, Enter or click the first point to finish.", "Oppervlakte meten: klik de hoekpunten aan, dubbelklik, Enter of klik op het eerste punt om af te ronden."))
        End If
    End Sub

    ' Toolbar button: exports the PDF.
    Private Sub tsbExport_Click(sender As Object, e As EventArgs) Handles tsbExport.Click
        ExportPdf()
    End Sub

    Private Sub ClickToolButton(button As Button)
        ' Disabled buttons are ignored, just as a real mouse click on them would be.
        If button Is Nothing OrElse Not button.Enabled Then Return
        ' Group members are hidden, so the user cannot click them. Calling the protected
        ' Control.OnClick raises their Click handlers directly, whereas Button.PerformClick does
        ' nothing for a control that cannot be selected.
        Dim onClick = GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic)
        ' The null-conditional call turns a failed method lookup into a no-op instead of an
        ' exception.
        onClick?.Invoke(button, New Object() {EventArgs.Empty})
    End Sub

    ' Tools that overlap are grouped in one slot with a
    ' little triangle. Each group shows one icon; click it (or
    ' right-click) to choose the tool you want. The others stay
    ' hidden but keep working.
    Private Function BuildToolboxButtons() As List(Of Button)
        ' First create the groups, after that reuse the existing ones.
        If toolGroups.Count = 0 Then
            ' Groups are created only on the first call; later calls just restyle the existing
            ' ones. Each labels array is matched to its members array by index. The keys here must
            ' match the GroupButtonFor calls below.
            AddToolGroup("markup", Localization.Pick("Mark text", "Tekst markeren"),
                         New Button() {btnToolHighlightText, btnToolUnderlineText, btnToolStrikeText},
                         New String() {Localization.Pick("Highlight", "Markeren"), Localization.Pick("Underline", "Onderstrepen"), Localization.Pick("Strikethrough", "Doorhalen")})
            AddToolGroup("notes", Localization.Pick("Notes", "Notities"),
                         New Button() {btnToolNote, btnToolSticky},
                         New String() {Localization.Pick("Note with arrow", "Notitie met pijl"), Localization.Pick("Sticky note", "Sticky note")})
            AddToolGroup("measure", Localization.Pick("Measure", "Meten"),
                         New Button() {btnToolDimension, btnToolMeasureLength, btnToolMeasureArea, btnToolMeasureRadius, btnToolMeasureDiameter, btnToolMeasureAngle, btnToolMeasureCount},
                         New String() {Localization.Pick("Dimension", "Maatlijn"), Localization.Pick("Length", "Lengte"), Localization.Pick("Area", "Oppervlakte"), Localization.Pick("Radius", "Straal"), Localization.Pick("Diameter", "Diameter"), Localization.Pick("Angle", "Hoek"), Localization.Pick("Count", "Tellen")})
            AddToolGroup("shapes", Localization.Pick("Shapes", "Vormen"),
                         New Button() {btnToolLine, btnToolArrow, btnToolRectangle, btnToolEllipse, btnToolCircle},
                         New String() {Localization.Pick("Line", "Lijn"), Localization.Pick("Arrow", "Pijl"), Localization.Pick("Rectangle", "Rechthoek"), Localization.Pick("Ellipse", "Ellips"), Localization.Pick("Circle", "Cirkel")})
            AddToolGroup("draw", Localization.Pick("Draw", "Tekenen"),
                         New Button() {btnToolPen, btnToolHighlighter},
                         New String() {Localization.Pick("Pen", "Pen"), Localization.Pick("Highlighter", "Markeerstift")})
        End If

        ' Reset each group button's image and tag, restyle it
        ' and redraw its icon.
        For Each group In toolGroups
            ' The old image is detached before it is disposed, so the button never points at a
            ' disposed bitmap.
            Dim oldImage = group.GroupButton.Image
            group.GroupButton.Image = Nothing
            ' Tag is cleared so ApplyToolboxButtonStyle cannot restore the previous (now disposed)
            ' group icon from Tag. With no image left, the button only gets restyled.
            group.GroupButton.Tag = Nothing
            If oldImage IsNot Nothing Then oldImage.Dispose()
            ' Styling comes before drawing so the button already has its Ui(64) width when
            ' UpdateToolGroupIcon sizes the bitmap from it.
            ApplyToolboxButtonStyle(group.GroupButton)
            UpdateToolGroupIcon(group)
        Next

        ' Sets the fixed top-to-bottom order of the slots, with group slots placed between the
        ' single tools.
        Dim result As New List(Of Button)
        result.Add(btnToolSelect)
        result.Add(btnToolPan)
        result.Add(btnToolTextSelect)
        result.Add(GroupButtonFor("markup"))
        result.Add(GroupButtonFor("notes"))
        result.Add(btnToolText)
        result.Add(GroupButtonFor("measure"))
        result.Add(GroupButtonFor("shapes"))
        result.Add(GroupButtonFor("draw"))
        result.Add(btnToolImage)
        result.Add(btnToolStamp)
        result.Add(btnToolSignature)
        result.Add(btnToolRedact)
        ' Drops Nothing entries. For example, GroupButtonFor returns Nothing for a group whose
        ' members were all Nothing, since AddToolGroup never registers such a group.
        Return result.Where(Function(b) b IsNot Nothing).ToList()
    End Function

    ''' <summary>
    ''' Returns Nothing when no group has the key, including a group that AddToolGroup skipped.
    ''' </summary>
    Private Function GroupButtonFor(key As String) As Button
        Dim group = toolGroups.FirstOrDefault(Function(g) g.Key = key)
        Return If(group Is Nothing, Nothing, group.GroupButton)
    End Function

    ' Creates the button that represents a group and moves the members out of
    ' the layout. Members keep working because their Click event is called
    ' from outside.
    Private Sub AddToolGroup(key As String, title As String, members As Button(), labels As String())
        Dim group As New ToolGroup With {.Key = key, .Title = title}
        For i = 0 To members.Length - 1
            ' Nothing members are skipped together with their label, so Members and Labels stay
            ' aligned by index. The labels array must have an entry for every index of members.
            If members(i) Is Nothing Then Continue For
            group.Members.Add(members(i))
            group.Labels.Add(labels(i))
            ' Members are hidden from the layout; only the group button is added to the panel
            ' below.
            members(i).Visible = False
        Next
        ' A group with no existing members gets no button and is not registered.
        If group.Members.Count = 0 Then Return

        ' The tool last used in this group is shown first;
        ' otherwise the first member.
        Dim lastTool As String = AppSettings.GetString("ToolGroup_" & key, "")
        ' The saved value is a button Name, written by UpdateToolGroupButtons. If no member has
        ' that name, the first member becomes current.
        group.Current = If(group.Members.FirstOrDefault(Function(b) b.Name = lastTool), group.Members(0))

        group.GroupButton = New Button With {.Name = "btnToolGroup_" & key}
        group.GroupButton.UseVisualStyleBackColor = True
        group.GroupButton.TabIndex = btnToolRectangle.TabIndex
        ApplyToolboxButtonStyle(group.GroupButton)
        ' Both handlers are shared by every group button. They can find their group through the
        ' toolGroupByButton entry added below.
        AddHandler group.GroupButton.MouseUp, AddressOf ToolGroupButton_MouseUp
        AddHandler group.GroupButton.Click, AddressOf ToolGroupButton_Click
        pnlToolbox.Controls.Add(group.GroupButton)
        toolGroups.Add(group)
        ' Maps the group button back to its group, so a handler given only the sender can find it.
        toolGroupByButton(group.GroupButton) = group
    End Sub

    ' Opens a context menu next to the group button to choose
    ' the active tool for the next click.
    Private Sub ShowToolGroupMenu(group As ToolGroup)
        ' A new menu is built each time it opens, so labels and bold marking reflect the current
        ' selection.
        Dim menu As New ContextMenuStrip With {.ImageScalingSize = New Size(Ui(24), Ui(24))}
        menu.ShowCheckMargin = False
        ' Derived from the form's Font and shared by the title and the selected member's item. It
        ' is disposed together with the menu.
        Dim boldFont As New Font(Font, FontStyle.Bold)
        menu.Items.Add(New ToolStripLabel(group.Title) With {.Font = boldFont})
        menu.Items.Add(New ToolStripSeparator())
        For i = 0 To group.Members.Count - 1
            Dim member = group.Members(i)
            Dim memberSelected As Boolean = False
            ' TryGetValue leaves memberSelected False when the member has no entry in the map.
            toolButtonSelected.TryGetValue(member, memberSelected)
            Dim item As New ToolStripMenuItem(group.Labels(i)) With {
                .Image = member.Image,
                .Font = If(memberSelected, boldFont, Font)}
            ' The loop declares member inside its body, so each lambda captures its own button
            ' rather than the last one.
            AddHandler item.Click, Sub() ClickToolButton(member)
            menu.Items.Add(item)
        Next
        ' After the menu closes, the group buttons are refreshed so the picked tool becomes the
        ' group's icon and is remembered. The menu and its bold font are released once the
        ' close has finished.
        AddHandler menu.Closed, Sub()
                                    ' The refresh runs on every close, including when nothing was
                                    ' picked. In that case the icon stays the same but the
                                    ' highlight is recomputed.
                                    UpdateToolGroupButtons()
                                    ' Disposal is posted to the message queue instead of run
                                    ' inside Closed, so the menu and font are not destroyed while
                                    ' the strip is still handling its own close.
                                    BeginInvoke(New Action(Sub()
                                                               menu.Dispose()
                                                               boldFont.Dispose()
                                                           End Sub))
                                End Sub
        ' Opens at the button's right edge, aligned with its top, so the menu appears beside the
        ' narrow toolbox.
        menu.Show(group.GroupButton, New Point(group.GroupButton.Width, 0))
    End Sub

    ' Draws the current tool's icon with a small triangle in the corner
    ' and sets the group's tooltip.
    Private Sub UpdateToolGroupIcon(group As ToolGroup)
        ' Nothing is drawn for a group without a button or a current tool.
        If group.GroupButton Is Nothing OrElse group.Current Is Nothing Then Return
        Dim source = group.Current.Image
        ' For example, a 64-wide button with a 6-pixel margin gives a 58x58 bitmap. The size never
        ' drops below 16.
        Dim size As Integer = Math.Max(16, group.GroupButton.Width - Ui(6))
        Dim bitmap As New Bitmap(size, size)
        Using g = Graphics.FromImage(bitmap)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            If source IsNot Nothing Then
                ' The source is drawn centered at its own size, without scaling. A source larger
                ' than the bitmap gets negative offsets and is clipped on all sides.
                g.DrawImage(source, (size - source.Width) \ 2, (size - source.Height) \ 2, source.Width, source.Height)
            End If
            ' The triangle's legs are 13% of the bitmap, at least 5. For 58, that is 7.54.
            Dim m As Single = Math.Max(5.0F, size * 0.13F)
            Using brush As New SolidBrush(Color.FromArgb(&H46, &H46, &H46))
                ' A right triangle whose right angle sits at the bottom-right corner, 2 pixels in
                ' from both edges.
                g.FillPolygon(brush, {New PointF(size - 2.0F, size - 2.0F - m), New PointF(size - 2.0F, size - 2.0F), New PointF(size - 2.0F - m, size - 2.0F)})
            End Using
        End Using
        ' The new bitmap is assigned before the old one is disposed, so the button never shows a
        ' disposed image.
        Dim oldImage = group.GroupButton.Image
        group.GroupButton.Image = bitmap
        If oldImage IsNot Nothing Then oldImage.Dispose()
        ' The index finds the matching label. If the current tool is not a member, the index is -1
        ' and no tooltip is set.
        Dim currentIndex As Integer = group.Members.IndexOf(group.Current)
        If undoRedoToolTip IsNot Nothing AndAlso currentIndex >= 0 Then
            undoRedoToolTip.SetToolTip(group.GroupButton, group.Title & ": " & group.Labels(currentIndex) & Environment.NewLine & Localization.Pick("Click again, click the small triangle or right-click for the other tools.", "Klik nogmaals, op het driehoekje of met rechts voor de andere gereedschappen."))
        End If
    End Sub

    ' Shows the active tool of each group on its group button, remembers it,
    ' and highlights the group button while one of its tools is active.
    Private Sub UpdateToolGroupButtons()
        For Each group In toolGroups
            ' The first member marked True in toolButtonSelected becomes the selected one. If no
            ' member is marked, selected stays Nothing.
            Dim selected As Button = Nothing
            For Each member In group.Members
                Dim isSelected As Boolean = False
                If toolButtonSelected.TryGetValue(member, isSelected) Then
                    If isSelected Then
                        selected = member
                        Exit For
                    End If
                End If
            Next
            ' Show the active tool on the group button.
            If selected IsNot Nothing AndAlso selected IsNot group.Current Then
                group.Current = selected
                UpdateToolGroupIcon(group)
            End If
            ' Saved under the same key that AddToolGroup reads, so the group reopens on this tool
            ' next time. When no member is selected, the stored value is left unchanged.
            If selected IsNot Nothing Then AppSettings.SetString("ToolGroup_" & group.Key, selected.Name)
            If group.GroupButton IsNot Nothing Then
                ' Highlight the group button while one of its tools is active.
                ApplyToolButtonState(group.GroupButton, selected IsNot Nothing)
            End If
        Next
    End Sub


    Private Sub ContinuousViewer_ActivePageChanged(pageIndex As Integer)
        ' Keeps the page index reported by the viewer for the rest of the form to use.
        currentPageIndex = pageIndex
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        pnlToolbox.Dock = DockStyle.Left
        pnlToolbox.Width = Ui(90)
        ' AutoScroll stays off until ApplyToolboxStyle has positioned the buttons; that method
        ' turns it back on.
        pnlToolbox.AutoScroll = False
        pnlToolbox.Padding = New Padding(Ui(6))
        pnlToolbox.BackColor = Color.FromArgb(&HF5, &HF5, &HF5)
        pnlScrollContainer.BackColor = Color.FromArgb(&H52, &H52, &H52)
        ' With KeyPreview on, the form receives key events before the focused control does, so
        ' form-level shortcuts work wherever the focus is.
        Me.KeyPreview = True
        BuildMainMenu()
        ApplyMainToolStripStyle()
        UpdateZoomDisplay()
        editorManager = New EditorDocumentManager()
        metadataStore = New EditorMetadataStore()
        ' The container does not scroll itself; the viewer docked to Fill inside it covers the
        ' whole area.
        pnlScrollContainer.AutoScroll = False
        pnlScrollContainer.AutoScrollMinSize = Size.Empty

        continuousViewer = New ContinuousPdfViewer()
        continuousViewer.Dock = DockStyle.Fill
        continuousViewer.ZoomFactor = BASE_ZOOM
        pnlScrollContainer.Controls.Add(continuousViewer)

        undoRedoManager = New UndoRedoManager()
        ' The tooltip has to exist before ApplyToolboxStyle runs, because that method and
        ' UpdateToolGroupIcon only assign tooltips when it is present. The delays are in
        ' milliseconds: 300 ms before showing, 5000 ms on screen.
        undoRedoToolTip = New ToolTip()
        undoRedoToolTip.ShowAlways = True
        undoRedoToolTip.InitialDelay = 300
        undoRedoToolTip.ReshowDelay = 100
        undoRedoToolTip.AutoPopDelay = 5000
        ApplyMainToolStripStyle()
        ' The toolbox is built before SetEditorTool, so the selection state that
        ' UpdateToolGroupButtons reads applies to buttons and groups that already exist.
        ApplyToolboxStyle()
        LoadFontFamilies()
        SetEditorTool(EditorTool.Select, True)
        AddHandler undoRedoManager.StateChanged, AddressOf UndoRedoManager_StateChanged
        ' Called once directly after subscribing, so the undo/redo display reflects the initial
        ' state without waiting for a change.
        UndoRedoManager_StateChanged()
        UpdateZoomDisplay()

        ' Viewer events are subscribed only after the toolbox, tools and undo manager exist.
        AddHandler continuousViewer.ActivePageChanged, AddressOf ContinuousViewer_ActivePageChanged
        AddHandler continuousViewer.PagePointClicked, AddressOf ContinuousViewer_PagePointClicked
        AddHandler continuousViewer.NoteSelected, AddressOf ContinuousViewer_NoteSelected
        AddHandler continuousViewer.NoteDoubleClicked, AddressOf ContinuousViewer_NoteDoubleClicked
        AddHandler continuousViewer.DeleteNoteRequested, AddressOf ContinuousViewer_DeleteNoteRequested
        AddHandler continuousViewer.NoteChanged, AddressOf ContinuousViewer_NoteChanged
        AddHandler continuousViewer.ArrowChanged, AddressOf ContinuousViewer_ArrowChanged
        AddHandler continuousViewer.NoteMoved, AddressOf ContinuousViewer_NoteMoved
        AddHandler continuousViewer.NoteResized, AddressOf ContinuousViewer_NoteResized
        AddHandler continuousViewer.ArrowTargetMoved, AddressOf ContinuousViewer_ArrowTargetMoved
        AddHandler continuousViewer.LineDrawCompleted, AddressOf ContinuousViewer_LineDrawCompleted
        AddHandler continuousViewer.LineChanged, AddressOf ContinuousViewer_LineChanged
        AddHandler continuousViewer.LineSelected, AddressOf ContinuousViewer_LineSelected
        AddHandler continuousViewer.FreeArrowDrawCompleted, AddressOf ContinuousViewer_FreeArrowDrawCompleted
        AddHandler continuousViewer.FreeArrowChanged, AddressOf ContinuousViewer_FreeArrowChanged
        AddHandler continuousViewer.FreeArrowSelected, AddressOf ContinuousViewer_FreeArrowSelected
        AddHandler continuousViewer.SelectionCleared, AddressOf ContinuousViewer_SelectionCleared
        AddHandler continuousViewer.RectangleDrawCompleted, AddressOf ContinuousViewer_RectangleDrawCompleted
        AddHandler continuousViewer.RectangleSelected, AddressOf ContinuousViewer_RectangleSelected
        AddHandler continuousViewer.RectangleChanged, AddressOf ContinuousViewer_RectangleChanged
        AddHandler continuousViewer.TextSelected, AddressOf ContinuousViewer_TextSelected
        AddHandler continuousViewer.TextMoved, AddressOf ContinuousViewer_TextMoved
        AddHandler continuousViewer.TextDoubleClicked, AddressOf ContinuousViewer_TextDoubleClicked
        AddHandler continuousViewer.TextResized, AddressOf ContinuousViewer_TextResized
        AddHandler continuousViewer.ImageSelected, AddressOf ContinuousViewer_ImageSelected
        AddHandler continuousViewer.ImageMoved, AddressOf ContinuousViewer_ImageMoved
        AddHandler continuousViewer.ImageResized, AddressOf ContinuousViewer_ImageResized
        AddHandler continuousViewer.ImageContextMenuRequested, AddressOf ContinuousViewer_ImageContextMenuRequested
        AddHandler continuousViewer.LineContextMenuRequested, AddressOf ContinuousViewer_LineContextMenuRequested
        AddHandler continuousViewer.FreeArrowContextMenuRequested, AddressOf ContinuousViewer_FreeArrowContextMenuRequested
        AddHandler continuousViewer.RectangleContextMenuRequested, AddressOf ContinuousViewer_RectangleContextMenuRequested
        AddHandler continuousViewer.TextContextMenuRequested, AddressOf ContinuousViewer_TextContextMenuRequested

        ' The remaining feature setups run last, once the viewer, managers and toolbox are in
        ' place.
        WireInkViewerEvents()
        SetupThumbnailsAndSearch()
        SetupTextSelect()
        SetupForms()
        SetupComments()
        SetupNavigation()
        SetupStickyNotes()
        SetupTextMarkup()
        SetupStamps()
        SetupDimensions()
        SetupRedaction()
        SetupRecovery()
        SetupStartScreen()
        SetupMeasures()
    End Sub

End Class
