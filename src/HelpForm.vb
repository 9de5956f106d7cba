''' <summary>
''' Sidebar-style help dialog. A flat topic list on the left drives an embedded
''' WebBrowser control on the right that renders a styled HTML body. Navigation
''' away from the generated page is suppressed.
''' </summary>
Public Class HelpForm

    ''' <summary>
    ''' Topic pairs from HelpContent.GetTopics: the key is the list caption and the value is the
    ''' HTML body, matched to list rows by index.
    ''' </summary>
    Private ReadOnly _topics As List(Of KeyValuePair(Of String, String))
    ' Mono's WebBrowser has no engine to draw with; there the topics are shown as plain text.
    Private Shared ReadOnly OnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing
    ''' <summary>
    ''' Only added to the form on Mono; elsewhere it is built but never shown.
    ''' </summary>
    Private ReadOnly plainText As New TextBox With {.Dock = DockStyle.Fill, .Multiline = True, .ReadOnly = True,
                                                   .ScrollBars = ScrollBars.Vertical, .BackColor = Color.White, .TabStop = False}

    ''' <summary>
    ''' An empty or unmatched startTopic opens the first topic.
    ''' </summary>
    Public Sub New(Optional startTopic As String = "", Optional baseFont As Font = Nothing)
        If baseFont IsNot Nothing Then Me.Font = baseFont
        _topics = HelpContent.GetTopics()
        Me.Text = Localization.Tr("Mesurio PDF - User Guide")
        BuildLayout()

        For Each topic In _topics
            lstTopics.Items.Add(topic.Key)
        Next

        Dim initial As Integer = 0
        ' The loop does not stop at a match, so the last case-insensitive match wins.
        For i As Integer = 0 To _topics.Count - 1
            If String.Equals(_topics(i).Key, startTopic, StringComparison.OrdinalIgnoreCase) Then initial = i
        Next
        ' Setting SelectedIndex raises SelectedIndexChanged, which renders the first page.
        ' BuildLayout must run first because it attaches that handler.
        If lstTopics.Items.Count > 0 Then lstTopics.SelectedIndex = initial
    End Sub

    Private Sub BuildLayout()
        ' Spacing scales with the font but is never below 4 px; a 15 px font gives 5.
        Dim pad As Integer = Math.Max(4, Me.Font.Height \ 3)
        Me.StartPosition = FormStartPosition.CenterParent
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        Me.MinimizeBox = False
        Me.BackColor = Color.White
        Me.KeyPreview = True
        ' Wide enough for a comfortably readable document body (~110 average
        ' characters per line), tall enough to show the whole topic without
        ' scrolling on typical screens.
        Me.ClientSize = New Size(TextRenderer.MeasureText(New String("x"c, 110), Me.Font).Width, Me.Font.Height * 26)
        ' Taken after ClientSize is set, so the limit is half of the full window size, borders
        ' included.
        Me.MinimumSize = New Size(Me.Width \ 2, Me.Height \ 2)

        lstTopics.Dock = DockStyle.Fill
        lstTopics.BorderStyle = BorderStyle.None
        lstTopics.BackColor = Color.FromArgb(243, 243, 243)
        lstTopics.IntegralHeight = False
        lstTopics.DrawMode = DrawMode.OwnerDrawFixed
        ' Row height is the font height plus padding on both sides: a 15 px font with pad 5 gives
        ' 25.
        lstTopics.ItemHeight = Me.Font.Height + (pad * 2)
        AddHandler lstTopics.DrawItem, AddressOf lstTopics_DrawItem
        AddHandler lstTopics.SelectedIndexChanged, AddressOf lstTopics_SelectedIndexChanged

        Dim sidebar As New Panel With {
            .Dock = DockStyle.Left,
            .Width = TextRenderer.MeasureText(New String("x"c, 24), Me.Font).Width,
            .Padding = New Padding(0, pad * 2, 0, 0),
            .BackColor = Color.FromArgb(243, 243, 243)
        }
        sidebar.Controls.Add(lstTopics)

        browser.Dock = DockStyle.Fill
        browser.AllowWebBrowserDrop = False
        browser.IsWebBrowserContextMenuEnabled = False
        browser.WebBrowserShortcutsEnabled = True
        browser.ScriptErrorsSuppressed = True
        AddHandler browser.Navigating, AddressOf browser_Navigating

        Dim btnClose As New Button()
        btnClose.Text = Localization.Tr("Close")
        btnClose.AutoSize = False
        btnClose.Size = New Size(TextRenderer.MeasureText(Localization.Tr("Close"), Me.Font).Width + pad * 8, Me.Font.Height + pad * 3)
        btnClose.FlatStyle = FlatStyle.Flat
        btnClose.BackColor = Color.White
        btnClose.DialogResult = DialogResult.Cancel
        btnClose.Cursor = Cursors.Hand
        With btnClose
            .FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        End With

        Dim footer As New FlowLayoutPanel With {
            .Dock = DockStyle.Bottom,
            .FlowDirection = FlowDirection.RightToLeft,
            .Height = btnClose.Height + pad * 6,
            .Padding = New Padding(pad * 3),
            .BackColor = Color.FromArgb(243, 243, 243)
        }
        footer.Controls.Add(btnClose)

        ' The Fill control is added before the sidebar and footer, so it gets only the space they
        ' leave. Only one of the text box or the browser is ever added.
        Me.Controls.Add(If(OnMono, CType(plainText, Control), browser))
        Me.Controls.Add(sidebar)
        Me.Controls.Add(footer)

        ' Escape triggers btnClose, and its Cancel DialogResult closes the dialog.
        Me.CancelButton = btnClose
    End Sub

    Private Sub lstTopics_DrawItem(sender As Object, e As DrawItemEventArgs)
        ' The list can ask for index -1, for example when it is empty; there is nothing to draw
        ' then.
        If e.Index < 0 Then Return
        Dim selected As Boolean = (e.State And DrawItemState.Selected) = DrawItemState.Selected
        Using brush As New SolidBrush(If(selected, Color.FromArgb(0, 103, 192), Color.FromArgb(243, 243, 243)))
            e.Graphics.FillRectangle(brush, e.Bounds)
        End Using
        ' The caption is inset from the left by half the font height, and its width shrinks by the
        ' same amount so the ellipsis stays inside the row.
        Dim textRect As New Rectangle(e.Bounds.X + Me.Font.Height \ 2, e.Bounds.Y, e.Bounds.Width - (Me.Font.Height \ 2), e.Bounds.Height)
        TextRenderer.DrawText(e.Graphics, lstTopics.Items(e.Index).ToString(), Me.Font, textRect,
                              If(selected, Color.White, Color.FromArgb(32, 32, 32)),
                              TextFormatFlags.Left Or TextFormatFlags.VerticalCenter Or TextFormatFlags.EndEllipsis)
    End Sub

    Private Sub lstTopics_SelectedIndexChanged(sender As Object, e As EventArgs)
        Dim idx As Integer = lstTopics.SelectedIndex
        ' Guards against a cleared selection (-1) and against rows that have no matching topic.
        If idx < 0 OrElse idx >= _topics.Count Then Return
        If OnMono Then
            plainText.Text = HtmlToPlainText(_topics(idx).Value)
        Else
            ' Assigning DocumentText loads through an about: URL, which browser_Navigating lets
            ' through.
            browser.DocumentText = WrapHtml(_topics(idx).Value)
        End If
    End Sub

    Private Sub browser_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs)
        ' Every navigation other than about: is cancelled, so clicked links go nowhere. A Nothing
        ' Url is allowed.
        If e.Url IsNot Nothing AndAlso Not e.Url.ToString().StartsWith("about:", StringComparison.OrdinalIgnoreCase) Then
            e.Cancel = True
        End If
    End Sub

    Private Shared Function HtmlToPlainText(body As String) As String
        ' Closing h1, h2, li, tr and p tags and br tags become line breaks. This runs before tags
        ' are stripped so the structure survives.
        Dim plain = System.Text.RegularExpressions.Regex.Replace(body, "</(h1|h2|li|tr|p)>|<br\s*/?>", vbCrLf)
        ' Cell ends become tabs: "<tr><td>Ctrl+O</td><td>Open</td></tr>" ends up as "Ctrl+O", tab,
        ' "Open", tab, line break.
        plain = System.Text.RegularExpressions.Regex.Replace(plain, "</t[dh]>", vbTab)
        ' Remaining tags are removed before entities are decoded, so a decoded "&lt;" is not
        ' stripped as a tag.
        Return Net.WebUtility.HtmlDecode(System.Text.RegularExpressions.Regex.Replace(plain, "<[^>]+>", ""))
    End Function

    Private Function WrapHtml(body As String) As String
        ' IE=edge asks the embedded engine for its newest document mode instead of a legacy
        ' compatibility mode.
        Dim ieMode As String = "<!DOCTYPE html><html><head><meta http-equiv='X-UA-Compatible' content='IE=edge'/><meta charset='utf-8'/>"
        Dim styles As String = "<style>body{font-family:'Segoe UI',Arial,sans-serif;font-size:10pt;color:#202020;margin:18px 24px;line-height:1.45;}" &
                               "h1{font-size:16pt;font-weight:600;color:#0067c0;margin:0 0 10px 0;}" &
                               "h2{font-size:12pt;font-weight:600;margin:18px 0 6px 0;}" &
                               "li{margin:3px 0;}code{font-family:Consolas,monospace;background:#f3f3f3;padding:1px 4px;}" &
                               "table{border-collapse:collapse;}td,th{padding:4px 14px 4px 0;text-align:left;vertical-align:top;}th{padding-top:12px;color:#0067c0;}td:first-child{font-family:Consolas,monospace;white-space:nowrap;}" &
                               "</style></head><body>"
        ' The topic body is inserted as raw HTML, so its markup is rendered and styled by the
        ' sheet above.
        Return ieMode & styles & body & "</body></html>"
    End Function
End Class
