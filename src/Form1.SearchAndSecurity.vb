' Provides the form's in-document text search and its handling of password-protected and
' permission-restricted PDFs. Ctrl+F or F3 builds a search bar once and shows it. Typing is
' debounced by a timer before RunSearch runs. RunSearch extracts each page's characters through
' the renderer, caches them by page index, and collects hits that carry highlight rectangles.
' SearchStep then cycles through those hits and ShowCurrentSearchHit hands them to the viewer. On
' the security side, PrepareSecuredOpen probes a file before it is opened, asks for a password
' when needed, and records a PdfSecurityState in documentSecurity. The permission checks, unlock
' and protect commands later read and change that state, and ApplySecurityToStamper writes it back
' out on save.
Imports iTextSharp.text.pdf

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' Bovenste balk voor tekst zoeken

    ' ===== gecodeerd/beveiligd-PDF's en de doorlopende paginaweergave =====
    ' de beveiligingsstand van het openstaande document; Nothing = niet beveiligd
    ' de doorlopende paginaweergave
    ' het bestandspad van het openstaande document
    ' alle rechten: geen rechten weggenomen
    Private Shared ReadOnly ALL_PDF_PERMISSIONS As Integer = PdfWriter.ALLOW_PRINTING Or PdfWriter.ALLOW_MODIFY_CONTENTS Or PdfWriter.ALLOW_COPY Or PdfWriter.ALLOW_MODIFY_ANNOTATIONS Or
        PdfWriter.ALLOW_FILL_IN Or PdfWriter.ALLOW_SCREENREADERS Or PdfWriter.ALLOW_ASSEMBLY Or PdfWriter.ALLOW_DEGRADED_PRINTING


#Region "Tekst zoeken"
    ''' <summary>
    ''' Builds the bar only on the first call, because later calls find pnlSearch set. Spacing
    ''' scales with the font: a font height of 15 gives pad 15\3 = 5, while a height of 9 gives 3,
    ''' which Math.Max raises to 4.
    ''' </summary>
    Private Sub CreateSearchBar()
        If pnlSearch Is Nothing Then
            Dim pad = Math.Max(4, Font.Height \ 3)
            pnlSearch = New Panel With {
            .BackColor = Color.White, .BorderStyle = BorderStyle.FixedSingle, .Visible = False, .Anchor = AnchorStyles.Top Or AnchorStyles.Right
        }
            Dim flow As New FlowLayoutPanel With {
                .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
                .WrapContents = False, .Padding = New Padding(pad), .Margin = Padding.Empty,
                .Location = Point.Empty
            }
            ' The box is sized to fit 24 "x" characters in the form font.
            txtSearch = New TextBox With {
                .Width = TextRenderer.MeasureText(New String("x"c, 24), Font).Width,
                .Margin = New Padding(0, pad \ 2, pad, 0)
            }
            Dim btnPrev = CreateSearchButton("▲", Localization.Tr("Previous (Shift+Enter)"))
            Dim btnNext = CreateSearchButton("▼", Localization.Tr("Next (Enter)"))
            chkSearchMatchCase = New CheckBox With {
                .Text = "Aa", .AutoSize = True,
                .Margin = New Padding(pad, pad \ 2 + 2, pad, 0)
            }
            ' The label has a fixed width that fits "9999 of 9999", so the bar keeps its size as
            ' the result count changes.
            lblSearchResult = New Label With {
                .AutoSize = False,
                .Width = TextRenderer.MeasureText("9999 of 9999", Font).Width + pad,
                .Height = Font.Height + pad,
                .TextAlign = ContentAlignment.MiddleLeft, .ForeColor = Color.FromArgb(90, 90, 90),
                .Margin = New Padding(pad, pad \ 2, pad, 0)
            }
            Dim btnClose = CreateSearchButton("✕", Localization.Tr("Close (Esc)"))
            flow.Controls.Add(txtSearch)
            flow.Controls.Add(btnPrev)
            flow.Controls.Add(btnNext)
            flow.Controls.Add(chkSearchMatchCase)
            flow.Controls.Add(lblSearchResult)
            flow.Controls.Add(btnClose)
            pnlSearch.Controls.Add(flow)
            Dim p = flow.GetPreferredSize(Size.Empty)
            ' The extra 2 pixels each way leave room for the panel's FixedSingle border around the
            ' flow panel.
            pnlSearch.Size = New Size(p.Width + 2, p.Height + 2)
            If undoRedoToolTip IsNot Nothing Then
                undoRedoToolTip.SetToolTip(chkSearchMatchCase, Localization.Tr("Match case"))
                undoRedoToolTip.SetToolTip(btnPrev, Localization.Tr("Previous (Shift+Enter)"))
                undoRedoToolTip.SetToolTip(btnNext, Localization.Tr("Next (Enter)"))
                undoRedoToolTip.SetToolTip(btnClose, Localization.Tr("Close (Esc)"))
            End If
            AddHandler btnPrev.Click, Sub() SearchStep(-1)
            AddHandler btnNext.Click, Sub() SearchStep(1)
            AddHandler btnClose.Click, Sub() CloseSearch()
            ' A change in the checkbox calls SearchStep(0). SearchStep then sees that the
            ' match-case setting differs from lastSearchMatchCase and runs a fresh search rather
            ' than stepping.
            AddHandler chkSearchMatchCase.CheckedChanged, Sub() SearchStep(0)
            ' Debounce: each keystroke stops and restarts the 400 ms timer. The search therefore
            ' runs only once typing has paused for 400 ms, and the Tick handler stops the timer so
            ' that it fires once.
            searchDelayTimer = New Timer With {.Interval = 400}
            AddHandler searchDelayTimer.Tick, Sub()
                                                  searchDelayTimer.Stop()
                                                  RunSearch()
                                              End Sub
            AddHandler txtSearch.TextChanged, Sub()
                                                  searchDelayTimer?.Stop()
                                                  searchDelayTimer?.Start()
                                              End Sub
            ' The panel is a child of the scroll container, which places it above the page view.
            ' The Resize handler keeps it pinned to the right edge.
            Me.pnlScrollContainer.Controls.Add(pnlSearch)
            PositionSearchBar()
            AddHandler pnlScrollContainer.Resize, AddressOf PositionSearchBar
        End If
    End Sub

    ' Bouwt een knop van de zoekbalk
    Private Function CreateSearchButton(ByVal caption As String, ByVal tip As String) As Button
        ' Uses the same padding rule as CreateSearchBar, so a font height of 15 gives square
        ' buttons of 15 + 2*5 = 25 pixels.
        Dim pad = Math.Max(4, Font.Height \ 3)
        Dim btnSize = Font.Height + pad * 2
        Dim b As New Button With {
            .Text = caption, .Size = New Size(btnSize, btnSize),
            .FlatStyle = FlatStyle.Flat, .Margin = New Padding(1, 0, 1, 0), .Cursor = Cursors.Hand,
            .UseVisualStyleBackColor = False, .BackColor = Color.White
        }
        b.FlatAppearance.BorderSize = 0
        b.FlatAppearance.MouseOverBackColor = Color.FromArgb(232, 232, 232)

        Return b
    End Function

    ' De bovenste balk
    Private Sub PositionSearchBar()
        If pnlSearch Is Nothing Then Exit Sub
        ' Right-aligns the bar 12 pixels clear of the vertical scrollbar's width and 8 pixels from
        ' the top. On a container narrower than the bar, Math.Max holds it at x = 0.
        pnlSearch.Location = New Point(Math.Max(0, pnlScrollContainer.ClientSize.Width - pnlSearch.Width - SystemInformation.VerticalScrollBarWidth - 12), 8)

        ' Raised again so that the viewer or other controls added later do not cover it.
        pnlSearch.BringToFront()
    End Sub

    Private Sub ShowSearch()
        ' Search needs an open document, so without one Ctrl+F does nothing.
        If pdfRenderer Is Nothing OrElse Not pdfRenderer.IsOpen Then Exit Sub

        CreateSearchBar()
        PositionSearchBar()
        pnlSearch.Visible = True
        pnlSearch.BringToFront()
        txtSearch.Focus()
        ' Selecting the previous query lets the user type over it straight away.
        txtSearch.SelectAll()
    End Sub

    Private Sub CloseSearch()
        If pnlSearch Is Nothing Then Exit Sub
        ' Stopping the timer keeps a pending debounced search from running after the bar has been
        ' closed.
        searchDelayTimer?.Stop()
        pnlSearch.Visible = False
        ClearSearchResults()
        continuousViewer?.Focus()
    End Sub

    Private Function IsSearchBoxFocused() As Boolean
        Return txtSearch IsNot Nothing AndAlso pnlSearch IsNot Nothing AndAlso pnlSearch.Visible AndAlso txtSearch.Focused
    End Function

    Private Sub ClearSearchResults()
        searchHits.Clear()
        currentSearchHit = -1
        lastSearchQuery = Nothing
        If lblSearchResult IsNot Nothing Then lblSearchResult.Text = ""
        ' Passing Nothing and -1 removes all highlights and the current-hit marker from the
        ' viewer.
        continuousViewer?.SetSearchHighlights(Nothing, -1, Nothing)
    End Sub

    ' Zet de zoekparameters terug bij het openen van een document
    Private Sub ResetSearchForNewDocument()
        ' The text cache is keyed only by page index, so it must be emptied when another document
        ' opens or old page text would be searched. This method does not touch the viewer's
        ' highlights.
        searchTextCache.Clear()
        ClearSnapCache()
        searchHits.Clear()
        currentSearchHit = -1
        lastSearchQuery = Nothing
        If lblSearchResult IsNot Nothing Then lblSearchResult.Text = ""
    End Sub


    ' =============================================================================
    '  TOETSENBORD IN DE ZOEKBALK (kort- en toetsaanslagen)
    ' =============================================================================

    ' Toetsenbord-sneltoetsen van Zoeken
    ' Het verwerkt de toetsaanslag.
    Private Function TryHandleSearchKeys(ByRef msg As Message, ByVal keyData As Keys, ByRef result As Boolean) As Boolean
        If keyData = (Keys.Control Or Keys.F) Then
            ShowSearch()
            result = True
            Return True
        End If
        If keyData = Keys.F3 Then
            ' With no search done yet, F3 opens the bar instead of stepping.
            If lastSearchQuery Is Nothing Then ShowSearch() Else SearchStep(1)
            result = True
            Return True
        End If
        If keyData = (Keys.Shift Or Keys.F3) Then
            SearchStep(-1)
            result = True
            Return True
        End If
        If Not IsSearchBoxFocused() Then Return False

        Select Case keyData
            Case Keys.Enter
                SearchStep(1)
                result = True
                Return True
            Case Keys.Shift Or Keys.Enter
                SearchStep(-1)
                result = True
                Return True
            Case Keys.Escape
                CloseSearch()
                result = True
                Return True
        End Select
        ' Control combinations other than the text-editing ones (Back, Delete, arrows, A, C, V, X,
        ' Y, Z) fall through with False, so the form's own shortcuts still fire while typing.
        ' Masking with Keys.KeyCode means Ctrl+Shift+Left counts as an editing key too.
        If (keyData And Keys.Control) = Keys.Control Then
            Dim k = keyData And Keys.KeyCode
            If Not (k = Keys.Back OrElse k = Keys.Delete OrElse k = Keys.Left OrElse k = Keys.Right _
           OrElse k = Keys.A OrElse k = Keys.C OrElse k = Keys.V OrElse k = Keys.X _
           OrElse k = Keys.Y OrElse k = Keys.Z) Then
                Return False
            End If
        End If

        ' Overige toetsaanslagen in de zoekbalk: standaardverwerking
        result = MyBase.ProcessCmdKey(msg, keyData)
        ' All other keys go to the base processing and are reported as handled, which keeps them
        ' inside the text box.
        Return True
    End Function


    ' =============================================================================
    '  TEKSTZOEKFUNCTIONALITEIT
    ' =============================================================================

    ' Zoektekst in een document.
    Private Sub SearchStep(ByVal direction As Integer)
        If txtSearch Is Nothing Then Exit Sub
        Dim query = txtSearch.Text

        ' A query or match-case setting that differs from the last search run, or no search yet,
        ' triggers a new search, and the step is not applied. The pending timer is stopped so the
        ' same search does not run twice.
        If lastSearchQuery Is Nothing OrElse Not String.Equals(query, lastSearchQuery, StringComparison.Ordinal) OrElse chkSearchMatchCase.Checked <> lastSearchMatchCase Then
            searchDelayTimer?.Stop()
            RunSearch()
            Return
        End If
        If searchHits.Count = 0 Then Exit Sub
        currentSearchHit = ((currentSearchHit + direction) + searchHits.Count) Mod searchHits.Count
        ShowCurrentSearchHit()
    End Sub

    ' Zoekt naar de tekst en vult 'searchHits' met de matches. Gaat door alle pagina's van het document.
    Private Sub RunSearch()
        If txtSearch Is Nothing OrElse continuousViewer Is Nothing Then Exit Sub

        Dim renderer = TryCast(continuousViewer.Renderer, PdfiumRenderer)
        Dim query = txtSearch.Text, matchCase As Boolean = chkSearchMatchCase.Checked
        searchHits.Clear()
        currentSearchHit = -1
        lastSearchQuery = query
        lastSearchMatchCase = matchCase
        If renderer Is Nothing OrElse Not renderer.IsOpen OrElse String.IsNullOrWhiteSpace(query) Then
            lblSearchResult.Text = ""
            continuousViewer.SetSearchHighlights(Nothing, -1, Nothing)
            Exit Sub
        End If

        ' Without match case both sides are lowercased with the invariant culture: the needle
        ' here, and the page text in FindInPage. An ordinal comparison can then find matches
        ' regardless of case.
        Dim needle As String = If(matchCase, query, query.ToLowerInvariant)
        Dim oldCursor = Me.Cursor
        Me.Cursor = Cursors.WaitCursor
        Try
            For pageIndex = 0 To continuousViewer.PageCount - 1
                Dim chars As List(Of PdfTextChar) = Nothing
                If Not searchTextCache.TryGetValue(pageIndex, chars) Then
                    ' A page whose text extraction throws is cached as an empty list, so it yields
                    ' no hits and is not retried until the cache is cleared.
                    Try : chars = renderer.GetPageCharacters(pageIndex) : Catch : chars = New List(Of PdfTextChar)() : End Try
                    searchTextCache(pageIndex) = chars
                End If
                FindInPage(pageIndex, chars, needle, matchCase)
            Next
        Finally
            ' The Finally restores the cursor even if a page search throws.
            Me.Cursor = oldCursor
        End Try

        If searchHits.Count = 0 Then
            lblSearchResult.Text = Localization.Tr("No results")
            continuousViewer.SetSearchHighlights(Nothing, -1, Nothing)
            Exit Sub
        End If

        ' Starts at the first hit on or after the active page. If every hit lies on an earlier
        ' page, the index stays 0 and the search wraps to the first hit in the document.
        Dim startPage = continuousViewer.ActivePageIndex
        currentSearchHit = 0
        For i = 0 To searchHits.Count - 1
            If searchHits(i).PageIndex >= startPage Then
                currentSearchHit = i
                Exit For
            End If
        Next
        ShowCurrentSearchHit()
    End Sub

    ' Zoekt de tekst op één pagina en voegt elke treffer als SearchHit toe aan 'searchHits'.
    Private Sub FindInPage(ByVal pageIndex As Integer, ByVal chars As List(Of PdfTextChar), ByVal needle As String, ByVal matchCase As Boolean)
        If chars Is Nothing OrElse chars.Count = 0 Then Exit Sub

        Dim sb As New System.Text.StringBuilder(), charIndexPerStrChar As New List(Of Integer)()   ' welke char hoort bij welke karakterpositie voor het resultaat
        For i = 0 To chars.Count - 1
            Dim txt As String = chars(i).Text
            ' Carriage returns are dropped. Line feeds, tabs and empty characters become a single
            ' space, so a phrase that wraps across a line break still matches a query with a space
            ' in it.
            If txt = ChrW(13) Then Continue For
            If txt = vbLf OrElse txt = vbTab OrElse txt.Length = 0 Then txt = " "
            If Not matchCase Then txt = txt.ToLowerInvariant()
            For Each ch As Char In txt
                sb.Append(ch)
                charIndexPerStrChar.Add(i)
            Next
        Next
        Dim hay As String = sb.ToString()

        Dim start = 0
        Do
            Dim pos = hay.IndexOf(needle, start, StringComparison.Ordinal) : If pos < 0 Then Exit Do
            Dim hit As New SearchHit With {.PageIndex = pageIndex}

            Dim lastIdx = -1
            For j = pos To pos + needle.Length - 1
                ' A source character that spans several string characters is boxed only once,
                ' because its later positions map to the same idx.
                Dim idx = charIndexPerStrChar(j) : If idx = lastIdx Then Continue For
                lastIdx = idx
                Dim b = chars(idx).Box : If b.Width <= 0 OrElse b.Height <= 0 Then Continue For
                If hit.Rects.Count > 0 Then
                    Dim prev As RectangleF = hit.Rects(hit.Rects.Count - 1)
                    Dim overlap = Math.Min(prev.Bottom, b.Bottom) - Math.Max(prev.Top, b.Top)
                    ' A box joins the previous rectangle when the two overlap vertically by more
                    ' than half the smaller height and the new box does not start more than 2
                    ' units to its left. For example, prev Top 100 Bottom 110 and b Top 101 Bottom
                    ' 111 overlap by 9, which is more than 5, so they merge. A match that
                    ' continues on the next line starts a new rectangle.
                    If overlap > Math.Min(prev.Height, b.Height) * 0.5F AndAlso b.Left >= prev.Left - 2.0F Then
                        hit.Rects(hit.Rects.Count - 1) = RectangleF.Union(prev, b)
                        Continue For
                    End If
                End If
                hit.Rects.Add(b)
            Next
            If hit.Rects.Count > 0 Then searchHits.Add(hit)
            ' The next search starts after the end of this match, so in "aaaa" the needle "aa"
            ' matches twice, not three times.
            start = pos + Math.Max(1, needle.Length)
        Loop While start < hay.Length
    End Sub

    ' Toon het huidige zoekresultaat.
    Private Sub ShowCurrentSearchHit()
        ' An out-of-range index, including the -1 left when there are no hits, does nothing.
        If currentSearchHit < 0 OrElse currentSearchHit >= searchHits.Count Then Exit Sub
        Dim hit = searchHits(currentSearchHit)
        lblSearchResult.Text = (currentSearchHit + 1).ToString() & Localization.Tr(" of ") & searchHits.Count.ToString()

        ' The rectangles of every hit are grouped by page so the viewer can draw all matches. The
        ' current hit's rectangles are passed separately so it can be marked.
        Dim all As New Dictionary(Of Integer, List(Of RectangleF))()
        For Each h In searchHits
            Dim lst As List(Of RectangleF) = Nothing
            If Not all.TryGetValue(h.PageIndex, lst) Then
                lst = New List(Of RectangleF)()
                all(h.PageIndex) = lst
            End If
            lst.AddRange(h.Rects)
        Next
        continuousViewer.SetSearchHighlights(all, hit.PageIndex, hit.Rects)

        ' Rects(0) always exists, because FindInPage adds only hits that have rectangles. The
        ' union of all the hit's rectangles is the area scrolled into view.
        Dim target = hit.Rects(0)
        For Each r In hit.Rects
            target = RectangleF.Union(target, r)
        Next
        continuousViewer.ScrollToPageRect(hit.PageIndex, target) : continuousViewer.SetActivePage(hit.PageIndex)
    End Sub


#End Region

#Region "PDF-beveiliging beheren (wachtwoord, rechten)"

    ' ===================================== Beveiliging  ====================================


    ' Bouwt File > Security van een PDF-document.
    Private Function CreateSecurityMenu() As ToolStripMenuItem
        Dim menu As New ToolStripMenuItem(Localization.Tr("Securit&y"))

        menu.DropDownItems.Add(CreateMenuItem(Localization.Tr("&Protect with Password..."), "", Sub() ProtectWithPassword(), True))
        menu.DropDownItems.Add(CreateMenuItem(Localization.Tr("&Remove Password..."), "", Sub() RemovePassword(), True))
        menu.DropDownItems.Add(New ToolStripSeparator())
        menu.DropDownItems.Add(CreateMenuItem(Localization.Tr("Enter P&ermissions Password..."), "", Sub() UnlockWithOwnerPassword(True), True))

        Return menu
    End Function

    ' Bereidt een te openen PDF-bestand voor.
    Private Function PrepareSecuredOpen(ByVal filePath As String, ByRef security As PdfSecurityState, ByRef decryptedPath As String) As Boolean
        security = Nothing
        decryptedPath = ""

        Dim pageCount As Long = 0, permissions As Long = 0, revision = -1, pdfiumError As Long = 0
        Dim pwd As String = Nothing

        If Not PdfiumRenderer.ProbeSecurity(filePath, Nothing, pageCount, permissions, revision, pdfiumError) Then
            ' Only probe error code 4 leads to the password prompt. Any other failure returns True
            ' so the normal open path deals with the file.
            If pdfiumError <> 4 Then Return True
            Dim savedPwd = ""

            Do
                Using dlg As New PasswordForm(Localization.Tr("Password Required"), """" & IO.Path.GetFileName(filePath) & """" & Localization.Pick(" is protected with a password.", " is met een wachtwoord beveiligd.") & Environment.NewLine &
                                              Localization.Tr("Enter the password to open it."), False, savedPwd, Font)
                    If dlg.ShowDialog(Me) <> DialogResult.OK Then Return False
                    pwd = dlg.Password
                End Using
                If PdfiumRenderer.ProbeSecurity(filePath, pwd, pageCount, permissions, revision, pdfiumError) Then Exit Do
                If pdfiumError <> 4 Then
                    MessageBox.Show(Me, PdfFileCheck.DescribePdfiumError(pdfiumError), Localization.Tr("Open PDF"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return False
                End If
                ' From the second attempt on, the dialog receives the retry message in place of an
                ' empty string.
                savedPwd = Localization.Tr("Incorrect password. Please try again.")
            Loop
        End If
        ' A negative revision after a successful probe is read as an unencrypted file, so no state
        ' and no working copy are created.
        If revision < 0 Then Return True
        ' Full access is taken when the probe's pageCount output equals 4294967295.
        ' UnlockWithOwnerPassword applies the same test.
        Dim full As Boolean = (pageCount = 4294967295L)
        security = New PdfSecurityState With {.Permissions = ToInt32Bits(permissions), .FullAccess = full, .UserPassword = If(pwd, ""), .OwnerPassword = ""}
        ' When the typed password gives full access, it is stored as the owner password, and
        ' iTextSharp is asked to recover the user password. This lets a later save re-encrypt with
        ' both passwords.
        If full AndAlso pwd IsNot Nothing Then
            security.OwnerPassword = pwd
            Dim recoveredUser = TryComputeUserPassword(filePath, pwd)
            If recoveredUser IsNot Nothing Then security.UserPassword = recoveredUser
        End If

        Try
            decryptedPath = CreateDecryptedWorkingCopy(filePath, If(pwd, ""))
        Catch ex As Exception
            security = Nothing
            decryptedPath = ""
            MessageBox.Show(Me, Localization.Tr("This protected PDF could not be prepared for viewing.") & Environment.NewLine & Environment.NewLine & ex.Message, Localization.Tr("Open PDF"), MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Return False
        End Try
        Return True
    End Function

    ' Geeft een melding bij het openen van een beveiligd bestand.
    Private Function GetSecurityOpenMessage() As String
        ' An unprotected or modifiable document produces an empty string.
        If documentSecurity Is Nothing OrElse documentSecurity.CanModify Then Return ""
        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine(Localization.Tr("The author of this PDF has restricted editing."))
        sb.AppendLine()
        If documentSecurity.CanPrint Then
            sb.AppendLine(Localization.Tr("You can view and print it, but you cannot change it."))
        Else
            sb.AppendLine(Localization.Tr("You can view it, but you cannot change or print it."))
        End If
        sb.AppendLine()
        sb.Append(Localization.Tr("If you know the permissions password, use File > Security > Enter Permissions Password."))
        Return sb.ToString()
    End Function

    Private Function CreateDecryptedWorkingCopy(ByVal sourcePath As String, ByVal password As String) As String
        ' The GUID in "N" format gives each working copy a unique name in the session folder. An
        ' empty password is passed to the renderer as Nothing.
        Dim path = IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_work_" & Guid.NewGuid().ToString("N") & ".pdf") : Dim errorCode As Long = 0
        ' The failure is thrown as an IOException, and PrepareSecuredOpen catches it and shows its
        ' message.
        If Not PdfiumRenderer.SaveDecryptedCopy(sourcePath, If(password = "", Nothing, password), path, errorCode) Then Throw New IO.IOException(PdfFileCheck.DescribePdfiumError(errorCode))
        Return path
    End Function

    ''' <summary>
    ''' Returns Nothing on any failure, or when the owner password does not give full permissions.
    ''' The reader is closed in Finally, and any error from Close is ignored.
    ''' </summary>
    Private Shared Function TryComputeUserPassword(ByVal filePath As String, ByVal ownerPassword As String) As String
        Dim r As iTextSharp.text.pdf.PdfReader = Nothing
        Try

            r = New iTextSharp.text.pdf.PdfReader(filePath, PasswordBytes(ownerPassword))
            If Not r.IsOpenedWithFullPermissions Then Return Nothing
            Dim upBytes = r.ComputeUserPassword()
            If upBytes Is Nothing Then Return Nothing
            ' Decodes with the same code page that PasswordBytes uses for encoding, so each byte
            ' maps back to one character.
            Return System.Text.Encoding.GetEncoding(28591).GetString(upBytes)
        Catch
            Return Nothing
        Finally
            If r IsNot Nothing Then
                Try
                    r.Close()
                Catch
                End Try
            End If
        End Try
    End Function

    Private Shared Function PasswordBytes(ByVal password As String) As Byte()
        Return System.Text.Encoding.GetEncoding(28591).GetBytes(If(password, ""))
    End Function

    ''' <summary>
    ''' Keeps the lowest 4 bytes of the Long as an Int32 bit pattern, so 4294967295 becomes -1
    ''' instead of overflowing.
    ''' </summary>
    Private Shared Function ToInt32Bits(ByVal value As Long) As Integer
        Return BitConverter.ToInt32(BitConverter.GetBytes(value), 0)
    End Function

    ' Zet de beveiliging op een PDF-bestand. geen beveiliging → niets.
    Private Sub ApplySecurityToStamper(ByVal stamper As iTextSharp.text.pdf.PdfStamper)
        If documentSecurity Is Nothing Then Exit Sub
        Dim ownerPwd = documentSecurity.OwnerPassword
        ' With no owner password known, a random GUID string is generated for this call only and
        ' used as the owner password.
        If ownerPwd = "" Then ownerPwd = Guid.NewGuid().ToString("N")
        stamper.SetEncryption(PasswordBytes(documentSecurity.UserPassword), PasswordBytes(ownerPwd), documentSecurity.Permissions, iTextSharp.text.pdf.PdfWriter.ENCRYPTION_AES_128)
    End Sub

    ' Controleer PDF-rechten

    Private Function EnsureSecurityAllows(ByVal actionName As String) As Boolean
        If documentSecurity Is Nothing Then Return True
        If IsSecurityActionAllowed(actionName) Then Return True
        If MessageBox.Show(Me, Localization.Tr(actionName) & Localization.Tr(" is not allowed: the author of this PDF has restricted it.") & Environment.NewLine & Environment.NewLine & Localization.Tr("Do you want to enter the permissions password?"),
            Localization.Tr("Protected PDF"), MessageBoxButtons.YesNo, MessageBoxIcon.Information) <> DialogResult.Yes Then Return False
        If Not UnlockWithOwnerPassword(False) Then Return False
        Return IsSecurityActionAllowed(actionName)
    End Function

    ''' <summary>
    ''' actionName must match the strings below exactly. Unmatched names that start with "Export"
    ''' (in any case) need both modify and copy rights, and all other names need modify rights.
    ''' Saving is also allowed when only the fill-in or annotation bit is set.
    ''' </summary>
    Private Function IsSecurityActionAllowed(ByVal actionName As String) As Boolean
        If documentSecurity Is Nothing Then Return True
        With documentSecurity
            Select Case actionName
                Case "Printing" : Return .CanPrint
                Case "Combining PDFs" : Return True
                Case "Filling in forms", "Saving" : Return .CanModify OrElse (.Permissions And (PdfWriter.ALLOW_FILL_IN Or PdfWriter.ALLOW_MODIFY_ANNOTATIONS)) <> 0
                Case "Saving pages", "Splitting documents" : Return .CanModify AndAlso .CanCopy
                Case Else : Return If(actionName.StartsWith("Export", StringComparison.OrdinalIgnoreCase), (.CanModify AndAlso .CanCopy), .CanModify)
            End Select
        End With
    End Function
    ''' <summary>
    ''' Substitutes GetActivePdfPath only when the file to combine is the open protected document,
    ''' compared as case-insensitive full paths, and both modify and copy are allowed. An invalid
    ''' path makes GetFullPath throw, which is ignored, and the original path is returned.
    ''' </summary>
    Private Function GetReadablePathForCombine(ByVal filePath As String) As String
        If documentSecurity Is Nothing OrElse String.IsNullOrWhiteSpace(currentFilePath) Then Return filePath
        Try
            If String.Equals(IO.Path.GetFullPath(filePath), IO.Path.GetFullPath(currentFilePath), StringComparison.OrdinalIgnoreCase) AndAlso documentSecurity.CanModify AndAlso documentSecurity.CanCopy Then Return GetActivePdfPath()
        Catch
        End Try
        Return filePath
    End Function

    ''' <summary>
    ''' Returns True when the document is unprotected or already has full access. The informational
    ''' message appears only when the call comes from the menu. Otherwise the password dialog loops
    ''' until the correct password is entered, which returns True, or the dialog is cancelled, which
    ''' returns False.
    ''' </summary>
    Private Function UnlockWithOwnerPassword(ByVal fromMenu As Boolean) As Boolean
        If String.IsNullOrWhiteSpace(currentFilePath) Then Return False
        If documentSecurity Is Nothing OrElse documentSecurity.FullAccess Then
            If fromMenu Then MessageBox.Show(Me, If(documentSecurity Is Nothing, Localization.Tr("This PDF is not protected."), Localization.Tr("You already have full access to this PDF.")), Localization.Tr("Permissions Password"), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return (documentSecurity Is Nothing OrElse documentSecurity.FullAccess)
        End If
        Dim savedPwd = ""

        Do
            Dim pwd As String
            Using dlg As New PasswordForm(Localization.Tr("Permissions Password"), Localization.Tr("Enter the permissions password (owner password) of this PDF") & Environment.NewLine &
                                              Localization.Tr("to remove the restrictions."), False, savedPwd, Font)
                If dlg.ShowDialog(Me) <> DialogResult.OK Then Return False
                pwd = dlg.Password
            End Using
            Dim p As Long = 0, u As Long = 0, pdfiumError As Long = 0

            Dim rev As Integer = -1
            ' Only a password that gives full access is accepted, so a user password that merely
            ' opens the file is rejected.
            If PdfiumRenderer.ProbeSecurity(currentFilePath, pwd, p, u, rev, pdfiumError) AndAlso p = 4294967295L Then
                documentSecurity.FullAccess = True
                documentSecurity.OwnerPassword = pwd
                ' A user password that is already known is kept, and only an empty one is
                ' recovered from the file.
                If documentSecurity.UserPassword = "" Then
                    Dim up = TryComputeUserPassword(currentFilePath, pwd)
                    If up IsNot Nothing Then documentSecurity.UserPassword = up
                End If
                UpdateSecurityUi()
                MessageBox.Show(Me, Localization.Tr("The restrictions have been removed for this session."), Localization.Tr("Permissions Password"), MessageBoxButtons.OK, MessageBoxIcon.Information)
                Return True
            End If
            savedPwd = Localization.Tr("This is not the permissions password. Please try again.")
        Loop

    End Function

    Private Sub ProtectWithPassword()
        If String.IsNullOrWhiteSpace(currentFilePath) OrElse Not EnsureCanEdit("Protecting with a password") Then Exit Sub
        ' A restricted document must be unlocked before new passwords can be set.
        If documentSecurity IsNot Nothing AndAlso Not documentSecurity.FullAccess Then
            If Not UnlockWithOwnerPassword(False) Then Exit Sub
        End If
        Dim pwd As String
        Using dlg As New PasswordForm(Localization.Tr("Protect with Password"), Localization.Tr("Anyone who opens this PDF will need this password.") & Environment.NewLine &
                                          Localization.Tr("Keep it safe: a forgotten password cannot be recovered."), True, "", Font)
            If dlg.ShowDialog(Me) <> DialogResult.OK Then Exit Sub
            pwd = dlg.Password
        End Using
        ' The same password becomes both the user and the owner password, with every permission
        ' granted. ApplySecurityToStamper encrypts with it when the file is saved.
        documentSecurity = New PdfSecurityState With {.UserPassword = pwd, .OwnerPassword = pwd, .Permissions = ALL_PDF_PERMISSIONS, .FullAccess = True}
        MarkSecurityChanged()
        AskSaveAfterSecurityChange(Localization.Tr("The password will be applied when the PDF is saved."))
    End Sub

#End Region

End Class
