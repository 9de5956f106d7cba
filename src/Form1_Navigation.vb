' Zooms the continuous viewer with Ctrl+mouse wheel, and manages the right-docked navigation panel
' that lists a PDF's optional content layers and bookmarks. An application-wide message filter
' turns wheel notches into a target zoom percentage, and a timer moves the viewer toward that
' target around the cursor point. For navigation, DocumentChanged restarts a debounce timer, and
' LoadNavigation reads the active file with iTextSharp through ReadLayers/ReadLayerOrder and
' ReadBookmarks/ReadOutlineLevel/ResolveBookmarkDestination, then hands the results and the set of
' hidden layer names onward. Layer toggles from the panel are held in pendingLayerStates until
' ApplyPendingLayerStates writes them back through RewriteActivePdf and WriteLayerStates. Panel
' visibility, tab and width persist in AppSettings.
Imports System.IO
Imports iTextSharp.text.pdf
Imports TorteNix.PdfNames

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter

    ' ───────────────────────── Muiswiel-zoom ─────────────────────────

    Private Sub ZoomAnimationTimer_Tick(sender As Object, e As EventArgs)
        ' The timer can still tick after the viewer has gone, so the animation ends here instead
        ' of touching a disposed control.
        If continuousViewer Is Nothing OrElse continuousViewer.IsDisposed Then
            zoomAnimationTimer.Stop()
            Return
        End If
        ' Clamped to 0.01 so that Math.Log below never receives zero or a negative value.
        Dim current = Math.Max(0.01, CDbl(continuousViewer.ZoomFactor))
        Dim target = zoomAnimationTarget
        ' Logaritmisch naar het doel toe schuiven, zodat elke stap even groot aanvoelt.
        Dim nextZoom = Math.Exp(Math.Log(current) + (Math.Log(target) - Math.Log(current)) * ZOOM_ANIMATION_FRACTION)
        ' Within 2% of the target, the slow geometric tail is skipped and the zoom lands exactly
        ' on the target. For example, target 2.0 and next 1.97 gives a ratio of 0.985, which is
        ' 1.5% off, so the zoom becomes 2.0. Without this, each step only covers a fraction of the
        ' remaining distance and the zoom would never arrive.
        If Math.Abs(nextZoom / target - 1.0) < 0.02 Then
            nextZoom = target
        End If
        ' zoomAnimationPoint is in viewer client coordinates, taken when the wheel message
        ' arrived, so the content under the mouse stays in place while zooming.
        continuousViewer.ZoomAtPoint(CSng(nextZoom), zoomAnimationPoint)
        UpdateZoomDisplay()
        ' Only stops once the target is reached, which after the snap above is exact.
        If Math.Abs(nextZoom - target) < 0.00001 Then
            zoomAnimationTimer.Stop()
        End If
    End Sub

    Private Sub Form1_Shown_MouseZoom(sender As Object, e As EventArgs) Handles Me.Shown
        ' Registers the form as a process-wide filter so PreFilterMessage sees wheel messages
        ' before the control under the cursor does. It is paired with the removal on FormClosed.
        Application.AddMessageFilter(Me)
    End Sub

    Private Sub Form1_FormClosed_MouseZoom(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        ' Without removal the application would keep calling into a closed form for every message.
        Application.RemoveMessageFilter(Me)
        ' The timer is disposed and set to Nothing. PreFilterMessage checks for Nothing before
        ' reading Enabled.
        If zoomAnimationTimer IsNot Nothing Then
            zoomAnimationTimer.Stop()
            zoomAnimationTimer.Dispose()
            zoomAnimationTimer = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Vangt Ctrl+muiswiel boven de viewer af en zet het om in een
    ''' geanimeerde zoomstap rond de muispositie.
    ''' </summary>
    Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
        ' Returning False lets every other message be dispatched normally.
        If m.Msg <> WM_MOUSEWHEEL Then
            Return False
        End If
        If (ModifierKeys And Keys.Control) <> Keys.Control Then
            Return False
        End If
        ' Filters see messages for every form of the application, so a Ctrl+wheel over another
        ' window must not be consumed here.
        If ActiveForm IsNot Me Then
            Return False
        End If
        If continuousViewer Is Nothing OrElse Not continuousViewer.IsHandleCreated OrElse Not continuousViewer.Visible Then
            Return False
        End If
        ' Cursor.Position is in screen coordinates. Converting it makes both the hit test and the
        ' zoom anchor relative to the viewer.
        Dim clientPoint = continuousViewer.PointToClient(Cursor.Position)
        If Not continuousViewer.ClientRectangle.Contains(clientPoint) Then
            Return False
        End If
        ' The wheel delta is the signed high word of WParam. Masking 16 bits and subtracting 65536
        ' above 32767 sign-extends it, so 65416 becomes -120, one notch toward the user.
        Dim delta = CInt((m.WParam.ToInt64() >> 16) And 65535L)
        If delta > 32767 Then
            delta -= 65536
        End If
        ' Accumulating lets high-resolution wheels that send small deltas add up. Three messages
        ' of 40 make one 120 step, and any remainder is kept for later.
        wheelZoomAccumulator += delta
        ' Integer division truncates toward zero. An accumulator of -130 gives -1 step and keeps
        ' -10.
        Dim steps = wheelZoomAccumulator \ 120
        If steps = 0 Then
            ' Partial notches are still swallowed, so the viewer does not scroll while Ctrl is
            ' held.
            Return True
        End If
        wheelZoomAccumulator -= steps * 120
        ' While an animation runs, new notches build on its pending target rather than the
        ' intermediate zoom. Two quick notches therefore end two steps away from where the first
        ' began.
        Dim basePercent = If(zoomAnimationTimer IsNot Nothing AndAlso zoomAnimationTimer.Enabled, zoomAnimationTargetPercent, GetZoomPercent())
        Dim newPercent = StepZoomPercent(basePercent, steps)
        ' An animation starts when the new factor differs from the current one. It also starts
        ' when an animation is already running, so that animation takes the new target and anchor
        ' point.
        If Math.Abs(ZoomPercentToFactor(newPercent) - continuousViewer.ZoomFactor) > 0.0001F OrElse (zoomAnimationTimer IsNot Nothing AndAlso zoomAnimationTimer.Enabled) Then
            StartZoomAnimation(newPercent, clientPoint)
        End If
        ' Consuming the message keeps the viewer from also scrolling on Ctrl+wheel.
        Return True
    End Function

    ' ═══════════════════════════════════════════════════════════════════════
    '  Layer- en bladwijzerpaneel (navigatie)
    '
    '  Het navigatiepaneel toont de OCG-lagen en de bladwijzers van een PDF.
    '  Zichtbaarheid wordt in de PDF zelf opgeslagen (in de D-dictionary van
    '  OCProperties), kort na de laatste wijziging, en alleen voor het bestand
    '  dat op dat moment open is.
    ' ═══════════════════════════════════════════════════════════════════════

    ''' <summary>
    ''' Bouwt het navigatiepaneel, de bijbehorende splitter en de debounce-timers,
    ''' en laadt de opgeslagen breedte en de standaardzichtbaarheid van het
    ''' paneel.
    ''' </summary>
    Private Sub SetupNavigation()
        ' Created hidden. ApplyNavigationVisible at the end of this method decides visibility from
        ' the stored setting.
        navigationPanel = New NavigationPanel() With {
            .Dock = DockStyle.Right,
            .Width = GetSavedNavigationWidth(),
            .Font = Me.Font,
            .Visible = False
        }
        ' At least 3 px wide regardless of how Ui scales the value.
        navigationSplitter = New Panel() With {
            .Dock = DockStyle.Right,
            .Width = Math.Max(3, Ui(5)),
            .BackColor = Color.FromArgb(215, 215, 215),
            .Cursor = Cursors.VSplit,
            .Visible = False
        }
        ' The drag is handled by hand on a plain Panel, using the fields set in these handlers.
        AddHandler navigationSplitter.MouseDown, AddressOf NavigationSplitter_MouseDown
        AddHandler navigationSplitter.MouseMove, AddressOf NavigationSplitter_MouseMove
        AddHandler navigationSplitter.MouseUp, AddressOf NavigationSplitter_MouseUp
        ' WinForms docks controls from the back of the z-order forward. Adding the splitter and
        ' then the panel places the panel against the right edge with the splitter to its left.
        ' BringToFront puts the viewer at the front, so it is laid out after both.
        pnlScrollContainer.Controls.Add(navigationSplitter)
        pnlScrollContainer.Controls.Add(navigationPanel)
        continuousViewer.BringToFront()

        ' The panel calls this before any bookmark edit, and EnsureCanEdit receives the action
        ' label.
        navigationPanel.CanEditBookmarks = Function() EnsureCanEdit("Editing bookmarks")
        navigationPanel.CreateBookmarkAtView = AddressOf CreateBookmarkAtCurrentView
        PdfPageView.PageContextMenuRequested = AddressOf ShowPageContextMenu
        ' Closing from the panel itself passes remember True, so the hidden state is stored in
        ' settings.
        AddHandler navigationPanel.CloseRequested, Sub() ApplyNavigationVisible(True, False)
        AddHandler navigationPanel.LayersChanged, AddressOf NavigationPanel_LayersChanged
        AddHandler navigationPanel.BookmarkActivated, AddressOf NavigationPanel_BookmarkActivated
        AddHandler navigationPanel.BookmarksEdited, AddressOf NavigationPanel_BookmarksEdited
        ' UpdateNavigationMenuChecks also stores the selected tab, so every tab switch is
        ' persisted.
        AddHandler navigationPanel.TabChanged, Sub() UpdateNavigationMenuChecks()

        ' Both timers act as debouncers. ScheduleNavigationRefresh and
        ' NavigationPanel_LayersChanged restart them, so a burst of changes produces one tick 250
        ' or 400 ms after the last change.
        navigationRefreshTimer = New Timer With {.Interval = 250}
        AddHandler navigationRefreshTimer.Tick, AddressOf NavigationRefreshTimer_Tick
        layerApplyTimer = New Timer With {.Interval = 400}
        AddHandler layerApplyTimer.Tick, AddressOf LayerApplyTimer_Tick
        If continuousViewer IsNot Nothing Then
            AddHandler continuousViewer.DocumentChanged, AddressOf ScheduleNavigationRefresh
        End If
        ' The tab is set before visibility so the first load shows the remembered tab. Any stored
        ' value other than "Bookmarks" means the layers tab.
        navigationPanel.ShowBookmarksTab = AppSettings.GetString("NavigationTab", "Layers") = "Bookmarks"
        ' remember False applies the stored setting at startup without writing it back.
        ApplyNavigationVisible(False, AppSettings.GetBoolean("ShowNavigation", False))
    End Sub

    Private Function CreateLayersMenuItem() As ToolStripMenuItem
        ' F7 and F8 both go through ToggleNavigation, and the Boolean selects the bookmarks tab.
        mnuLayers = CreateMenuItem(Localization.Pick("&Layers", "&Lagen"), "F7", Sub() ToggleNavigation(False), False)
        Return mnuLayers
    End Function

    Private Function CreateBookmarksMenuItem() As ToolStripMenuItem
        mnuBookmarks = CreateMenuItem(Localization.Pick("&Bookmarks", "&Bladwijzers"), "F8", Sub() ToggleNavigation(True), False)
        Return mnuBookmarks
    End Function

    ''' <summary>
    ''' Schakelt tussen paneel uit en paneel met de opgevraagde tab. Een
    ''' herhaling van dezelfde opdracht sluit het paneel (actie-toggle).
    ''' </summary>
    Private Sub ToggleNavigation(bookmarks As Boolean)
        If navigationPanel Is Nothing Then
            Return
        End If
        ' Pressing the key of the tab already shown hides the panel. For example, F7 while the
        ' layers tab is visible closes it, while F8 switches to bookmarks and stays open.
        If navigationPanel.Visible AndAlso navigationPanel.ShowBookmarksTab = bookmarks Then
            ApplyNavigationVisible(True, False)
        Else
            navigationPanel.ShowBookmarksTab = bookmarks
            ApplyNavigationVisible(True, True)
        End If
    End Sub

    ''' <summary>
    ''' Toont of verbergt het navigatiepaneel plus zijn splitter en werkt de
    ''' checkmarks op de menu-items Layers en Bookmarks bij. Bij <paramref
    ''' name="remember"/> = True wordt de zichtbaarheid in de instellingen
    ''' vastgelegd.
    ''' </summary>
    Private Sub ApplyNavigationVisible(remember As Boolean, showPanel As Boolean)
        If navigationPanel Is Nothing Then
            Return
        End If
        ' The splitter follows the panel so no handle is left without a panel beside it.
        navigationPanel.Visible = showPanel
        navigationSplitter.Visible = showPanel
        UpdateNavigationMenuChecks()
        If remember Then
            AppSettings.SetBoolean("ShowNavigation", showPanel)
        End If
        If showPanel Then
            ' LoadNavigation(False) returns early when the same file version is already loaded, so
            ' reopening the panel is cheap.
            LoadNavigation(False)
        End If
    End Sub

    Private Sub UpdateNavigationMenuChecks()
        Dim panelVisible = navigationPanel IsNot Nothing AndAlso navigationPanel.Visible
        Dim bookmarks = navigationPanel IsNot Nothing AndAlso navigationPanel.ShowBookmarksTab
        If mnuLayers IsNot Nothing Then
            mnuLayers.Checked = panelVisible AndAlso Not bookmarks
        End If
        If mnuBookmarks IsNot Nothing Then
            mnuBookmarks.Checked = panelVisible AndAlso bookmarks
        End If
        If navigationPanel IsNot Nothing Then
            ' Runs on every visibility change and tab switch, but only when the panel exists.
            AppSettings.SetString("NavigationTab", If(bookmarks, "Bookmarks", "Layers"))
        End If
    End Sub

    ' ───────────────────── Breedte en paneel-splitter ─────────────────────

    Private Function IsNavigationPanelFocused() As Boolean
        ' Lets keyboard handling elsewhere tell whether input belongs to the panel instead of the
        ' viewer.
        Return navigationPanel IsNot Nothing AndAlso navigationPanel.Visible AndAlso navigationPanel.ContainsFocus
    End Function

    Private Function GetSavedNavigationWidth() As Integer
        Dim saved = 0
        ' An unparsable width, or one of 100 or less, falls back to the scaled default of 280.
        If Integer.TryParse(AppSettings.GetString("NavigationWidth", ""), saved) AndAlso saved > 100 Then
            Return saved
        End If
        Return Ui(280)
    End Function

    Private Sub NavigationSplitter_MouseDown(sender As Object, e As MouseEventArgs)
        If e.Button = MouseButtons.Left Then
            ' Screen coordinates are used rather than e.X because the splitter moves during the
            ' drag, which would shift its own client coordinates.
            navigationSplitterDragX = Cursor.Position.X
            navigationSplitterStartWidth = navigationPanel.Width
            ' Capturing the mouse keeps MouseMove and MouseUp arriving after the cursor leaves the
            ' thin splitter.
            navigationSplitter.Capture = True
        End If
    End Sub

    Private Sub NavigationSplitter_MouseMove(sender As Object, e As MouseEventArgs)
        ' A negative value means no drag is in progress, and MouseUp resets it to -1.
        If navigationSplitterDragX < 0 Then
            Return
        End If
        ' Het paneel zit aan de rechterkant: naar links slepen maakt het breder.
        Dim newWidth = navigationSplitterStartWidth + (navigationSplitterDragX - Cursor.Position.X)
        ' The width is clamped between a scaled 180 and half the container. For a 1000 px
        ' container the range is 180 to 500, so dragging 50 px left from 280 gives 330. If the
        ' container is narrower than 360, the maximum becomes 180.
        Dim maxWidth = Math.Max(Ui(180), pnlScrollContainer.ClientSize.Width \ 2)
        navigationPanel.Width = Math.Max(Ui(180), Math.Min(maxWidth, newWidth))
    End Sub

    Private Sub NavigationSplitter_MouseUp(sender As Object, e As MouseEventArgs)
        If navigationSplitterDragX < 0 Then
            Return
        End If
        navigationSplitterDragX = -1
        navigationSplitter.Capture = False
        ' The width is stored only when the drag ends, not on every move.
        AppSettings.SetString("NavigationWidth", navigationPanel.Width.ToString())
    End Sub

    ' ───────────────────────── Actualiseren ─────────────────────────

    Private Sub ScheduleNavigationRefresh()
        If navigationRefreshTimer Is Nothing OrElse IsDisposed Then
            Return
        End If
        ' Stop followed by Start restarts the interval, so the refresh comes 250 ms after the last
        ' DocumentChanged.
        navigationRefreshTimer.Stop()
        navigationRefreshTimer.Start()
    End Sub

    Private Function GetNavigationFileKey(pdfPath As String) As String
        Try
            Dim info As New FileInfo(pdfPath)
            ' The key combines path, UTC last-write ticks and length, so a file rewritten at the
            ' same path counts as new. If FileInfo throws, the bare path is used as the key.
            Return pdfPath & "|" & info.LastWriteTimeUtc.Ticks.ToString() & "|" & info.Length.ToString()
        Catch
            Return pdfPath
        End Try
    End Function

    ''' <summary>
    ''' Laadt de lagen en bladwijzers van het zojuist geopende/veranderde PDF-bestand.
    ''' <paramref name="force"/> = True herlaadt altijd (bijv. als een herschrijving
    ''' niet doorging), en negeert dan de "al geladen"-controle.
    ''' </summary>
    Private Sub LoadNavigation(force As Boolean)
        If navigationPanel Is Nothing Then
            Return
        End If
        ' With no document open, everything is cleared and the loaded key emptied, so the next
        ' document is always read.
        If Not IsDocumentOpen() Then
            navigationLoadedKey = ""
            documentHeaderFooter = Nothing
            SetHiddenLayerKeys(New HashSet(Of String)(StringComparer.Ordinal))
            navigationPanel.SetLayers(Nothing)
            navigationPanel.SetBookmarks(Nothing)
            Return
        End If
        Dim pdfPath = GetActivePdfPath()
        ' A missing file leaves the panel's previous content and the loaded key unchanged.
        If String.IsNullOrWhiteSpace(pdfPath) OrElse Not File.Exists(pdfPath) Then
            Return
        End If
        Dim key = GetNavigationFileKey(pdfPath)
        ' force bypasses this check. ApplyPendingLayerStates needs that because an unchanged file
        ' keeps the same key.
        If Not force AndAlso key = navigationLoadedKey Then
            Return
        End If

        Dim layers As New List(Of LayerItem)()
        Dim bookmarks As New List(Of BookmarkItem)()
        ' The Finally block closes the reader when it was created, otherwise only the raw file
        ' access. This releases the file handle whichever step failed.
        Dim reader As PdfReader = Nothing
        Dim raf As RandomAccessFileOrArray = Nothing
        Dim sw = Stopwatch.StartNew()
        Try
            raf = New RandomAccessFileOrArray(pdfPath)
            reader = New PdfReader(raf, Nothing)
            layers = ReadLayers(reader)
            bookmarks = ReadBookmarks(reader)
            documentHeaderFooter = ReadDocumentHeaderFooter(reader)
        Catch ex As Exception
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            ElseIf raf IsNot Nothing Then
                Try
                    raf.Close()
                Catch
                End Try
            End If
        End Try
        ' The key is recorded after the read attempt, including when it threw, so the same file
        ' version is not read again without force.
        navigationLoadedKey = key
        ' Only reads that take at least 100 ms are logged.
        If sw.ElapsedMilliseconds >= 100 Then
            BusyIndicator.LogLine("    " & sw.ElapsedMilliseconds.ToString().PadLeft(7) & " ms  Lagen/bladwijzers lezen (" & layers.Count.ToString() & " / " & bookmarks.Count.ToString() & "): " & Path.GetFileName(currentFilePath))
        End If
        ' De verborgen lagen onthouden.
        Dim hidden = New HashSet(Of String)(StringComparer.Ordinal)
        ' Hidden layers are kept by normalized name, not object number, and replace the previous
        ' set.
        CollectHiddenLayerNames(layers, hidden)
        SetHiddenLayerKeys(hidden)
        navigationPanel.SetLayers(layers)
        navigationPanel.SetBookmarks(bookmarks)
    End Sub

    ' ─────────────────────── Verborgen lagen ───────────────────────

    Private Sub SetHiddenLayerKeys(hidden As HashSet(Of String))
        ' The set is replaced only when its contents differ, so the snap cache is cleared only on
        ' a real change.
        If Not hidden.SetEquals(hiddenLayerKeys) Then
            hiddenLayerKeys = hidden
            ClearSnapCache()
        End If
    End Sub

    ''' <summary>
    ''' Returns Nothing for an empty set, so callers can treat Nothing as meaning every layer is
    ''' shown.
    ''' </summary>
    Private Function GetHiddenLayerKeys() As HashSet(Of String)
        If hiddenLayerKeys Is Nothing OrElse hiddenLayerKeys.Count = 0 Then
            Return Nothing
        End If
        Return hiddenLayerKeys
    End Function

    Private Shared Sub CollectHiddenLayerNames(items As List(Of LayerItem), result As HashSet(Of String))
        For Each item In items
            ' Labels are group headings without an OCG and are never added. Children are still
            ' visited, so a hidden layer inside a group or under another layer is found.
            If Not item.IsLabel AndAlso Not item.Visible Then
                ' Names go through PdfiumRenderer.NormalizeLayerName, the same normalization used
                ' by the renderer's layer names.
                result.Add(PdfiumRenderer.NormalizeLayerName(item.Name))
            End If
            CollectHiddenLayerNames(item.Children, result)
        Next
    End Sub

    ' ─────────────────────────── Lagen lezen ───────────────────────────

    ''' <summary>
    ''' Leest de lagen uit de OCProperties-structuur. De D-dictionary bepaalt
    ''' de toestand van de lagen.
    ''' </summary>
    Private Function ReadLayers(reader As PdfReader) As List(Of LayerItem)
        Dim result As New List(Of LayerItem)()
        Dim catalog = reader.Catalog
        Dim ocProperties = catalog.GetAsDict(NameOCProperties)
        If ocProperties Is Nothing Then
            Return result
        End If
        Dim ocgs = ocProperties.GetAsArray(NameOCGs)
        If ocgs Is Nothing OrElse ocgs.Size = 0 Then
            Return result
        End If
        ' D is the default configuration. When it is missing, baseOff stays False and every layer
        ' counts as visible.
        Dim config = ocProperties.GetAsDict(NameD)

        Dim baseOff = False
        Dim onSet As New HashSet(Of Integer)()
        Dim offSet As New HashSet(Of Integer)()
        If config IsNot Nothing Then
            Dim baseState = config.GetAsName(NameBaseState)
            ' The base state counts as on unless it is explicitly /OFF.
            baseOff = baseState IsNot Nothing AndAlso baseState.Equals(NameOff)
            CollectReferenceNumbers(config.GetAsArray(NameOn), onSet)
            CollectReferenceNumbers(config.GetAsArray(NameOff), offSet)
        End If

        Dim byNumber As New Dictionary(Of Integer, LayerItem)()
        Dim all As New List(Of Integer)()
        For i = 0 To ocgs.Size - 1
            Dim ref = ocgs.GetAsIndirectObject(i)
            Dim ocg = ocgs.GetAsDict(i)
            ' Entries that are not references to dictionaries are skipped. For a duplicated
            ' reference, only the first occurrence becomes a layer.
            If ref Is Nothing OrElse ocg Is Nothing OrElse byNumber.ContainsKey(ref.Number) Then
                Continue For
            End If
            Dim isVisible As Boolean
            ' Off takes precedence over On. Object 12 listed in both is hidden, and one in neither
            ' list follows BaseState.
            If offSet.Contains(ref.Number) Then
                isVisible = False
            ElseIf onSet.Contains(ref.Number) Then
                isVisible = True
            Else
                isVisible = Not baseOff
            End If
            byNumber(ref.Number) = New LayerItem() With {
                .Key = ref.Number,
                .Name = PdfText(ocg.GetAsString(NameName)),
                .Visible = isVisible
            }
            all.Add(ref.Number)
        Next

        ' used records layers already placed by Order, so each layer appears once in the tree.
        Dim used As New HashSet(Of Integer)()
        If config IsNot Nothing Then
            Dim order = config.GetAsArray(NameOrder)
            If order IsNot Nothing Then
                ReadLayerOrder(order, result, byNumber, used, 0)
            End If
        End If
        ' Lagen die niet in de Order-array staan: in de volgorde van OCGs.
        For Each number In all
            If Not used.Contains(number) Then
                result.Add(byNumber(number))
            End If
        Next
        Return result
    End Function

    Private Shared Sub ReadLayerOrder(order As PdfArray, target As List(Of LayerItem), byNumber As Dictionary(Of Integer, LayerItem), used As HashSet(Of Integer), depth As Integer)
        ' The depth cap of 16 stops recursion on deeply or cyclically nested Order arrays.
        If depth > 16 Then
            Return
        End If
        Dim lastLeaf As LayerItem = Nothing
        For i = 0 To order.Size - 1
            Dim leafRef = order.GetAsIndirectObject(i)
            Dim subArray = order.GetAsArray(i)
            ' An element counts as nested when it resolves to an array and is not a reference to a
            ' dictionary, which would be an OCG leaf.
            If subArray IsNot Nothing AndAlso (leafRef Is Nothing OrElse order.GetAsDict(i) Is Nothing) Then
                ' Een geneste array: een tekst als eerste element is een label.
                Dim label = If(subArray.Size > 0, subArray.GetAsString(0), Nothing)
                If label IsNot Nothing Then
                    Dim group As New LayerItem() With {
                        .Key = 0,
                        .Name = PdfText(label)
                    }
                    ' The remaining elements are copied into a new array so the recursion does not
                    ' see the label again.
                    Dim rest As New PdfArray()
                    For n = 1 To subArray.Size - 1
                        rest.Add(subArray(n))
                    Next
                    ReadLayerOrder(rest, group.Children, byNumber, used, depth + 1)
                    ' A group in which no layer could be placed is dropped.
                    If group.Children.Count > 0 Then
                        target.Add(group)
                    End If
                ElseIf lastLeaf IsNot Nothing Then
                    ' Een subset zonder label: kinderen van de laatste laag.
                    ReadLayerOrder(subArray, lastLeaf.Children, byNumber, used, depth + 1)
                Else
                    ' A nested array with no layer before it is flattened into the current level.
                    ReadLayerOrder(subArray, target, byNumber, used, depth + 1)
                End If
            ElseIf leafRef IsNot Nothing Then
                Dim layer As LayerItem = Nothing
                ' Unknown references and layers already placed are skipped. lastLeaf only moves on
                ' success, so a following unlabelled array attaches to the last layer actually
                ' placed.
                If byNumber.TryGetValue(leafRef.Number, layer) AndAlso Not used.Contains(leafRef.Number) Then
                    used.Add(leafRef.Number)
                    target.Add(layer)
                    lastLeaf = layer
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Array entries that are not indirect references are ignored, since OCGs are matched by object
    ''' number.
    ''' </summary>
    Private Shared Sub CollectReferenceNumbers(array As PdfArray, target As HashSet(Of Integer))
        If array Is Nothing Then
            Return
        End If
        For i = 0 To array.Size - 1
            Dim ref = array.GetAsIndirectObject(i)
            If ref IsNot Nothing Then
                target.Add(ref.Number)
            End If
        Next
    End Sub

    Private Shared Function PdfText(value As PdfString) As String
        If value Is Nothing Then
            Return ""
        End If
        ' A missing string gives "". NUL characters and surrounding whitespace are removed from
        ' the decoded text.
        Return value.ToUnicodeString().Replace(ChrW(0), "").Trim()
    End Function

    ' ─────────────────────── Lagen schrijven ───────────────────────

    ''' <summary>
    ''' Onthoudt de gewijzigde zichtbaarheden en start de timer die ze
    ''' daarna in de PDF verwerkt.
    ''' </summary>
    Private Sub NavigationPanel_LayersChanged(states As Dictionary(Of Integer, Boolean))
        ' Only the latest dictionary is kept, and a pending one not yet applied is replaced.
        pendingLayerStates = states
        ' Restarting delays the write until 400 ms after the last toggle.
        layerApplyTimer.Stop()
        layerApplyTimer.Start()
    End Sub

    Private Sub ApplyPendingLayerStates()
        ' The batch is taken and cleared first, so changes arriving during the rewrite form a new
        ' batch.
        Dim states = pendingLayerStates
        pendingLayerStates = Nothing
        If states Is Nothing OrElse states.Count = 0 OrElse Not IsDocumentOpen() Then
            Return
        End If
        ' A True result ends the method here. Otherwise the forced reload below puts the panel
        ' back on what the file actually contains.
        If RewriteActivePdf(Sub(reader, stamper) WriteLayerStates(reader, states)) Then
            Return
        End If
        ' Geen herschrijving uitgevoerd: zet het paneel terug op de werkelijke toestand.
        LoadNavigation(True)
    End Sub

    ''' <summary>
    ''' Schrijft de gewenste zichtbaarheden naar de D-dictionary van de
    ''' OCProperties.
    ''' </summary>
    Private Shared Sub WriteLayerStates(reader As PdfReader, states As Dictionary(Of Integer, Boolean))
        Dim catalog = reader.Catalog
        Dim ocProperties = catalog.GetAsDict(NameOCProperties)
        If ocProperties Is Nothing Then
            Return
        End If
        Dim ocgs = ocProperties.GetAsArray(NameOCGs)
        If ocgs Is Nothing Then
            Return
        End If
        Dim config = ocProperties.GetAsDict(NameD)
        ' A missing D is created so the states have somewhere to be stored.
        If config Is Nothing Then
            config = New PdfDictionary()
            ocProperties.Put(NameD, config)
        End If
        Dim onArray As New PdfArray()
        Dim offArray As New PdfArray()
        Dim offSet As New HashSet(Of Integer)()
        For i = 0 To ocgs.Size - 1
            Dim ref = ocgs.GetAsIndirectObject(i)
            If ref Is Nothing Then
                Continue For
            End If
            Dim isVisible = True
            ' TryGetValue sets isVisible to False when the key is missing, so it is reset: a layer
            ' absent from states is written as visible.
            If Not states.TryGetValue(ref.Number, isVisible) Then
                isVisible = True
            End If
            If isVisible Then
                onArray.Add(ref)
            Else
                offArray.Add(ref)
                offSet.Add(ref.Number)
            End If
            ' Maak de Usage-toestand binnen de OCG-dictionary consistent.
            Dim ocg = ocgs.GetAsDict(i)
            ' ViewState is only updated where it already exists, and no Usage structure is
            ' created.
            Dim usage = If(ocg Is Nothing, Nothing, ocg.GetAsDict(NameUsage))
            Dim view = If(usage Is Nothing, Nothing, usage.GetAsDict(NameView))
            If view IsNot Nothing AndAlso view.Contains(NameViewState) Then
                view.Put(NameViewState, If(isVisible, NameOn, NameOff))
            End If
        Next
        ' BaseState is ON and every OCG is listed explicitly in On or Off. Reading back with
        ' ReadLayers therefore gives the same states whatever the old base state was.
        config.Put(NameBaseState, NameOn)
        config.Put(NameOn, onArray)
        config.Put(NameOff, offArray)
        ' AS-items met Event /View verwijderen; de overige blijven staan.
        Dim asArray = config.GetAsArray(NameAS)
        ' Entries whose Event is View are dropped, leaving On and Off as the state for viewing.
        ' Other entries keep their order, and an emptied AS array is removed entirely.
        If asArray IsNot Nothing Then
            Dim newAs As New PdfArray()
            For i = 0 To asArray.Size - 1
                Dim entry = asArray.GetAsDict(i)
                Dim eventName = If(entry Is Nothing, Nothing, entry.GetAsName(NameEvent))
                If eventName Is Nothing OrElse Not eventName.Equals(NameView) Then
                    newAs.Add(asArray(i))
                End If
            Next
            If newAs.Size = 0 Then
                config.Remove(NameAS)
            Else
                config.Put(NameAS, newAs)
            End If
        End If
    End Sub

    ' ─────────────────────────── Bladwijzers lezen ───────────────────────────

    Private Function ReadBookmarks(reader As PdfReader) As List(Of BookmarkItem)
        Dim result As New List(Of BookmarkItem)()
        Dim catalog = reader.Catalog
        Dim outlines = catalog.GetAsDict(NameOutlines)
        If outlines Is Nothing Then
            Return result
        End If
        ' Een pagina-lookup één keer bouwen, in plaats van per bladwijzer
        ' de paginaboom te doorzoeken.
        Dim pageNumbers As New Dictionary(Of Integer, Integer)()
        ' Maps page object numbers to zero-based indices. The first page wins when two pages share
        ' a reference.
        For i = 1 To reader.NumberOfPages
            Dim pageRef = reader.GetPageOrigRef(i)
            If pageRef IsNot Nothing AndAlso Not pageNumbers.ContainsKey(pageRef.Number) Then
                pageNumbers(pageRef.Number) = i - 1
            End If
        Next
        ' Tegen lussen in de outline-tree.
        Dim visited As New HashSet(Of Integer)()
        ' visited is shared across the whole tree, so each outline node is read at most once even
        ' if it is linked from several places.
        ReadOutlineLevel(reader, outlines.GetAsIndirectObject(NameFirst), result, pageNumbers, visited, 0)
        Return result
    End Function

    Private Sub ReadOutlineLevel(reader As PdfReader, firstRef As PdfIndirectReference, target As List(Of BookmarkItem), pageNumbers As Dictionary(Of Integer, Integer), visited As HashSet(Of Integer), depth As Integer)
        ' The depth limit of 32 bounds the recursion through First links.
        If depth > 32 Then
            Return
        End If
        Dim current = firstRef
        ' visited.Add returns False for a node already seen, which ends the loop on a cycle. The
        ' count cap limits the total to 20000 nodes.
        While current IsNot Nothing AndAlso visited.Add(current.Number) AndAlso visited.Count < 20000
            Dim node = TryCast(PdfReader.GetPdfObject(current), PdfDictionary)
            If node Is Nothing Then
                Exit While
            End If
            Dim item As New BookmarkItem() With {
                .Title = PdfText(node.GetAsString(NameTitle)),
                .SourceNumber = current.Number
            }
            Dim count = node.GetAsNumber(NameCount)
            ' A positive Count marks the entry as expanded. Zero, negative or missing means
            ' collapsed.
            item.IsOpen = count IsNot Nothing AndAlso count.IntValue > 0
            ResolveBookmarkDestination(reader, node, pageNumbers, item)
            ' Children are read before the item is added to target, following the node's First
            ' link one level deeper.
            ReadOutlineLevel(reader, node.GetAsIndirectObject(NameFirst), item.Children, pageNumbers, visited, depth + 1)
            target.Add(item)
            current = node.GetAsIndirectObject(NameNext)
        End While
    End Sub

    ''' <summary>
    ''' Bepaalt op welke pagina een bladwijzer uitkomt en – indien gegeven –
    ''' op welke verticale positie. Die positie wordt uitgedrukt als afstand
    ''' tot de bovenrand van de cropbox, en alleen bepaald voor pagina's
    ''' zonder rotatie.
    ''' </summary>
    Private Sub ResolveBookmarkDestination(reader As PdfReader, node As PdfDictionary, pageNumbers As Dictionary(Of Integer, Integer), item As BookmarkItem)
        ' Dest takes precedence. The D of a GoTo action is only used when Dest is absent.
        Dim destObject = node.GetDirectObject(NameDest)
        If destObject Is Nothing Then
            Dim action = node.GetAsDict(NameA)
            If action IsNot Nothing Then
                Dim actionName = action.GetAsName(NameS)
                If actionName IsNot Nothing AndAlso actionName.Equals(NameGoTo) Then
                    destObject = action.GetDirectObject(NameD)
                End If
            End If
        End If
        ' Named destinations are resolved first: names through the catalog's Dests dictionary,
        ' strings through the Names tree.
        If destObject IsNot Nothing AndAlso (destObject.IsName() OrElse destObject.IsString()) Then
            destObject = LookupNamedDestination(reader, destObject)
        End If
        Dim wrapper = TryCast(destObject, PdfDictionary)
        ' A named destination may resolve to a dictionary whose D entry holds the actual array.
        If wrapper IsNot Nothing Then
            destObject = wrapper.GetDirectObject(NameD)
        End If
        Dim destArray = TryCast(destObject, PdfArray)
        If destArray Is Nothing OrElse destArray.Size = 0 Then
            Return
        End If
        ' The first element is normally a page reference. A plain number there is taken directly
        ' as a zero-based index.
        Dim pageRef = destArray.GetAsIndirectObject(0)
        Dim pageIndex = -1
        If pageRef IsNot Nothing Then
            If Not pageNumbers.TryGetValue(pageRef.Number, pageIndex) Then
                pageIndex = -1
            End If
        Else
            Dim pageNumber = destArray.GetAsNumber(0)
            If pageNumber IsNot Nothing Then
                pageIndex = pageNumber.IntValue
            End If
        End If
        ' Unresolved or out-of-range pages leave PageIndex unchanged and skip the vertical
        ' position.
        If pageIndex < 0 OrElse pageIndex >= reader.NumberOfPages Then
            Return
        End If
        item.PageIndex = pageIndex
        ' Only XYZ (top at index 3) and FitH or FitBH (top at index 2) carry a top coordinate.
        Dim fit = If(destArray.Size > 1, destArray.GetAsName(1), Nothing)
        Dim topValue As PdfNumber = Nothing
        If fit IsNot Nothing Then
            If fit.Equals(NameXYZ) AndAlso destArray.Size > 3 Then
                topValue = destArray.GetAsNumber(3)
            ElseIf fit.Equals(NameFitH) OrElse fit.Equals(NameFitBH) Then
                If destArray.Size > 2 Then
                    topValue = destArray.GetAsNumber(2)
                End If
            End If
        End If
        ' iTextSharp page numbers are one-based, hence the +1.
        If topValue IsNot Nothing AndAlso reader.GetPageRotation(pageIndex + 1) = 0 Then
            Dim cropBox = reader.GetCropBox(pageIndex + 1)
            If cropBox IsNot Nothing Then
                ' Converts from bottom-up PDF space to a distance from the crop box top. A crop
                ' box top of 792 and a destination top of 700 give 92, and a top above the crop
                ' box clamps to 0.
                item.VisualTop = Math.Max(0.0F, cropBox.Top - topValue.FloatValue)
            End If
        End If
    End Sub

    Private Shared Function LookupNamedDestination(reader As PdfReader, nameObject As PdfObject) As PdfObject
        Dim catalog = reader.Catalog
        ' PDF names are looked up in the catalog's Dests dictionary, and strings in the Dests name
        ' tree under Names.
        If nameObject.IsName() Then
            Dim dests = catalog.GetAsDict(NameDests)
            If dests IsNot Nothing Then
                Return dests.GetDirectObject(DirectCast(nameObject, PdfName))
            End If
            Return Nothing
        End If
        Dim names = catalog.GetAsDict(NameNames)
        Dim namesTree = If(names Is Nothing, Nothing, names.GetAsDict(NameDests))
        If namesTree Is Nothing Then
            Return Nothing
        End If
        ' The string is decoded to Unicode before FindInNameTree searches the tree from depth 0.
        Dim key = DirectCast(nameObject, PdfString).ToUnicodeString()
        Return FindInNameTree(namesTree, key, 0)
    End Function

End Class
