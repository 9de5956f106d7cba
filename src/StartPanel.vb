''' <summary>
''' Startpagina die in het midden van het werkgebied wordt getoond wanneer er
''' nog geen document is geopend (zoals in LibreOffice of Word). Biedt de
''' gebruiker opties om een document te openen (via dialoog, nieuw bestand of
''' recente bestanden) en kondigt ook het slepen van een bestand belrecht aan,
''' maar de daadwerkelijke drag-en-drop gebeurt op formulierniveau.
''' </summary>
Partial Public Class StartPanel
    Inherits UserControl

    ' Routeringen die de formuliercode aanroept wanneer de gebruiker ergens
    ' een nieuwe actie tijdens het opstartscherm wil.
    Public Event OpenRequested()
    Public Event NewRequested()
    Public Event RecentRequested(filePath As String)

    ' Lettertypen die ApplySizes zelf heeft aangemaakt.
    Private ownedFonts As Font() = {}

    ''' <summary>
    ''' Construeerd ditw beginscherm met labels, buttons en 
    ''' event handlers waar nodig.
    ''' </summary>

    Public Sub New()
        MyBase.New()

        ' Content is repositioned on every Resize, so double buffering keeps the panel from
        ' flickering while the window is dragged.
        BackColor = Color.FromArgb(242, 243, 245)
        DoubleBuffered = True

        ' Content-panel: verticale stroom van alle elementen, centered.
        ' Diamaat wordt gezet in ApplySizes nadat de lettertypen bekend zijn.
        content.FlowDirection = FlowDirection.TopDown
        ' No wrapping plus GrowAndShrink makes the panel exactly as big as its children, which
        ' CenterContent relies on when it reads Width and Height.
        content.WrapContents = False
        content.AutoSize = True
        content.AutoSizeMode = AutoSizeMode.GrowAndShrink
        content.BackColor = Color.Transparent

        ' Titel en ondertitel
        ' Lettertypen worden gezet in ApplySizes nadat font geladen is.
        lblTitle.AutoSize = True
        lblTitle.Text = "Mesurio PDF"
        lblTitle.ForeColor = Color.FromArgb(0, 90, 170)

        lblSubtitle.AutoSize = True
        lblSubtitle.ForeColor = Color.FromArgb(90, 90, 90)
        lblSubtitle.Text = Localization.Pick("Edit, measure and comment PDF files", "PDF-bestanden bewerken, meten en van opmerkingen voorzien")

        ' Knop labels
        btnOpen.Text = Localization.Pick("Open PDF...", "PDF openen...")
        btnNew.Text = Localization.Pick("New PDF...", "Nieuwe PDF...")

        ' Buttons layout, kleurtjes etc
        For Each btn In New Button() {btnOpen, btnNew}
            btn.FlatStyle = FlatStyle.Flat
            btn.Cursor = Cursors.Hand
            btn.AutoSize = False
            btn.UseVisualStyleBackColor = False
        Next

        ' Accent-kleureen
        btnOpen.BackColor = Color.FromArgb(0, 103, 192)
        btnOpen.ForeColor = Color.White
        btnOpen.FlatAppearance.BorderSize = 0
        btnOpen.FlatAppearance.MouseOverBackColor = Color.FromArgb(0, 90, 170)

         ' Secondary-knop kleurtjes
        btnNew.BackColor = Color.White
        btnNew.ForeColor = Color.FromArgb(32, 32, 32)
        btnNew.FlatAppearance.BorderColor = Color.FromArgb(190, 190, 190)
        btnNew.FlatAppearance.MouseOverBackColor = Color.FromArgb(235, 235, 235)

        AddHandler btnOpen.Click, Sub() RaiseEvent OpenRequested()
        AddHandler btnNew.Click, Sub() RaiseEvent NewRequested()

        ' Horizontale knop flowlaayout
        With buttons
            .AutoSize = True
            .WrapContents = False
            .BackColor = Color.Transparent
            .Controls.Add(btnOpen)
            .Controls.Add(btnNew)
        End With

        ' Recente bestanden label en lijst; de zichtbaarheid wordt gezet in
        ' SetRecentFiles.
        lblRecent.AutoSize = True
        lblRecent.Text = Localization.Pick("Recent files", "Recente bestanden")
        lblRecent.ForeColor = Color.FromArgb(60, 60, 60)

        recentList.FlowDirection = FlowDirection.TopDown
        recentList.WrapContents = False
        recentList.AutoSize = True
        recentList.BackColor = Color.Transparent

        ' Tip label
        lblTip.AutoSize = True
        lblTip.ForeColor = Color.FromArgb(120, 120, 120)
        lblTip.Text = Localization.Pick("Tip: drag a PDF from Explorer onto this window to open it.", "Tip: sleep een PDF vanuit Verkenner naar dit venster om hem te openen.")

        ' The order of this array is the top-to-bottom order on screen.
        content.Controls.AddRange({lblTitle, lblSubtitle, buttons, lblRecent, recentList, lblTip})
        Controls.Add(content)

        ' Centreren van content
        AddHandler Me.Resize, Sub() CenterContent()

        ' OnFontChanged fires only when the font changes later, so the initial sizes are applied
        ' here.
        ApplySizes()
    End Sub

    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        ApplySizes()
    End Sub

    ''' <summary>
    ''' Stelt de lettertypes, afmetingen en marges in op basis van de
    ''' <see cref="Control.Font"/>-metriek. Zo schaalt het startscherm mee
    ''' wanneer de gebruiker de UI-grootte aanpast.
    ''' </summary>
    Private Sub ApplySizes()
        ' The spacing unit is a third of the font height, never below 4. For example, height 15
        ' gives 5, and height 9 gives 4.
        Dim unit = Math.Max(4, Me.Font.Height \ 3)

        ' Lettertypen
        lblTitle.Font = New Font("Segoe UI", Me.Font.SizeInPoints * 2.6F, FontStyle.Bold)
        lblSubtitle.Font = New Font(Me.Font.FontFamily, Me.Font.SizeInPoints * 1.15F)
        lblRecent.Font = New Font(Me.Font, FontStyle.Bold)

        ' Buttons
        Dim btnSize = New Size(Me.Font.Height * 11, Me.Font.Height * 3)
        btnOpen.Size = btnSize
        btnNew.Size = btnSize
        btnOpen.Font = New Font(Me.Font.FontFamily, Me.Font.SizeInPoints * 1.15F, FontStyle.Bold)
        btnNew.Font = btnOpen.Font
        For Each f In ownedFonts
            f.Dispose()
        Next
        ownedFonts = {lblTitle.Font, lblSubtitle.Font, lblRecent.Font, btnOpen.Font}

        ' Marges
        btnOpen.Margin = New Padding(0, 0, unit * 3, 0)
        btnNew.Margin = Padding.Empty
        lblTitle.Margin = New Padding(0, 0, 0, 0)
        lblSubtitle.Margin = New Padding(unit, 0, 0, unit * 6)
        buttons.Margin = New Padding(0, 0, 0, unit * 8)
        lblRecent.Margin = New Padding(0, 0, 0, unit * 2)
        recentList.Margin = New Padding(0, 0, 0, unit * 6)

        CenterContent()
    End Sub

    Private Sub CenterContent()
        ' Dit zorgt ervoor dat het inhoudsblok horizontaal en verticaal
        content.PerformLayout()

        ' gecentreerd in het paneel weergegeven, la visuele balans
        ' dezelfde als gebruikt door LibreOffice en Word. vooral voor esthetische redenen
        content.Location = New Point(
            Math.Max(Me.Font.Height, (ClientSize.Width - content.Width) \ 2),
            Math.Max(Me.Font.Height, (ClientSize.Height - content.Height) \ 3))
    End Sub

    ''' <summary>
    ''' Vervangt de lijst van recente bestanden die wordt weergegeven op het
    ''' startscherm door be-concidrng de opgegeven <paramref name="files"/>
    ''' (meest recente eerst). Het onderdeel toont alleen bestanden die nog
    ''' bestaan; aanklikken van een link genereert
    ''' <see cref="RecentRequested"/>.
    ''' </summary>
    Public Sub SetRecentFiles(files As List(Of String))
        recentList.SuspendLayout()
        ' The controls are copied first, because disposing them while enumerating Controls would
        ' change the collection. Clear removes them without disposing them.
        Dim previous = New List(Of Control)()
        For Each c As Control In recentList.Controls
            previous.Add(c)
        Next
        recentList.Controls.Clear()
        For Each c In previous
            c.Dispose()
        Next

        Dim shown = 0
        ' Nothing is handled like an empty list and hides the recent section.
        If files IsNot Nothing Then
            For Each recentPath In files
                ' At most 8 rows are shown. Missing files are skipped without counting, so a
                ' longer list can still fill all 8 rows.
                If shown >= 8 Then Exit For
                If Not System.IO.File.Exists(recentPath) Then Continue For

                ' Each link's handler keeps its own path, so clicking a row always raises that
                ' row's file.
                Dim capturedPath = recentPath
                Dim link As New LinkLabel() With {
                    .AutoSize = True,
                    .Text = System.IO.Path.GetFileName(recentPath),
                    .LinkColor = Color.FromArgb(0, 90, 170),
                    .ActiveLinkColor = Color.FromArgb(0, 60, 130),
                    .LinkBehavior = LinkBehavior.HoverUnderline,
                    .Margin = New Padding(0, 0, 0, Math.Max(2, Me.Font.Height \ 4))
                }
                Dim folder As New Label() With {
                    .AutoSize = True,
                    .ForeColor = Color.FromArgb(130, 130, 130),
                    .Text = "   " & System.IO.Path.GetDirectoryName(recentPath)
                }
                Dim row As New FlowLayoutPanel() With {
                    .AutoSize = True,
                    .WrapContents = False,
                    .Margin = Padding.Empty,
                    .BackColor = Color.Transparent
                }
                row.Controls.Add(link)
                row.Controls.Add(folder)
                AddHandler link.LinkClicked, Sub() RaiseEvent RecentRequested(capturedPath)
                recentList.Controls.Add(row)
                shown += 1
            Next
        End If

        ' The header and list disappear together when no existing file was found.
        lblRecent.Visible = shown > 0
        recentList.Visible = shown > 0
        recentList.ResumeLayout()
        ' The list height has changed, so the block is centred again.
        CenterContent()
    End Sub

End Class
