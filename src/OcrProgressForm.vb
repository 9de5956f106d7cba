''' <summary>Modal progress dialog: runs <see cref="Work"/> on the UI thread (await-driven, so the
''' UI pumps and the button reacts to clicks) and reports what is happening.</summary>
Public Class OcrProgressForm
    Inherits Form

    Private ReadOnly lblStatus As New Label()
    Private ReadOnly bar As New ProgressBar()
    Private ReadOnly btnCancel As New Button()
    ''' <summary>
    ''' Stays False until RunWork finishes, so OnFormClosing turns every earlier close attempt into
    ''' a cancel request.
    ''' </summary>
    Private _allowClose As Boolean = False

    '''<summary>Sets the given font (keeps the caller's size) and auto-fits the window around
    '''the content; controls scale proportionally from the font height.</summary>
    Public Sub New(title As String, Optional baseFont As Font = Nothing)
        If baseFont IsNot Nothing Then Me.Font = baseFont  '  keeps the caller's size
        Me.Text = title
        ' Spacing unit scales with the font: a font height of 15 gives 5, and small fonts never go
        ' below 4.
        Dim pad As Integer = Math.Max(4, Me.Font.Height \ 3)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowInTaskbar = False
        Me.ShowIcon = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.BackColor = Color.White
        Me.AutoSize = True
        Me.AutoSizeMode = AutoSizeMode.GrowAndShrink

        ' The width of 48 "x" characters sets a common width for the label and the bar.
        Dim w As Integer = TextRenderer.MeasureText(New String("x"c, 48), Me.Font).Width

        lblStatus.AutoSize = False
        lblStatus.Size = New Size(w, Me.Font.Height + pad)
        lblStatus.Text = Localization.Tr("Preparing...")
        lblStatus.Margin = New Padding(0, 0, 0, pad * 2)

        bar.Size = New Size(w, Me.Font.Height + pad)
        bar.Minimum = 0
        bar.Maximum = 100
        bar.Margin = New Padding(0, 0, 0, pad * 3)

        btnCancel.Text = Localization.Tr("Cancel")
        btnCancel.AutoSize = False
        btnCancel.Size = New Size(TextRenderer.MeasureText(Localization.Tr("Cancel"), Me.Font).Width + pad * 8,
                                  Me.Font.Height + pad * 3)
        btnCancel.FlatStyle = FlatStyle.Flat
        btnCancel.BackColor = Color.White
        btnCancel.FlatAppearance.BorderColor = Color.FromArgb(180, 180, 180)
        ' Inside the single auto-sized column, this anchor pushes the button to the right edge.
        btnCancel.Anchor = AnchorStyles.Right
        btnCancel.Margin = Padding.Empty
        AddHandler btnCancel.Click, AddressOf RequestCancel

        Dim tlp As New TableLayoutPanel() With {
            .ColumnCount = 1, .RowCount = 3, .AutoSize = True, .AutoSizeMode = AutoSizeMode.GrowAndShrink,
            .Padding = New Padding(pad * 4), .Margin = Padding.Empty, .BackColor = Color.White}
        tlp.ColumnStyles.Add(New ColumnStyle(SizeType.AutoSize))
        For i = 1 To 3 : tlp.RowStyles.Add(New RowStyle(SizeType.AutoSize)) : Next
        tlp.Controls.Add(lblStatus, 0, 0)
        tlp.Controls.Add(bar, 0, 1)
        tlp.Controls.Add(btnCancel, 0, 2)
        Me.Controls.Add(tlp)
    End Sub

    Public Property Work As Func(Of Task) = Nothing

    Private _cancelRequested As Boolean = False

    Public ReadOnly Property CancelRequested As Boolean
        Get
            Return _cancelRequested
        End Get
    End Property
    Public Property Failure As Exception = Nothing

    Public Sub SetProgress(done As Integer, total As Integer, status As String)
        ' Once cancel is requested, the label keeps showing "Stopping..." whatever status Work
        ' reports.
        lblStatus.Text = If(_cancelRequested, Localization.Tr("Stopping..."), status)
        ' The Long multiply avoids overflow before dividing: done=3, total=7 gives 300\7 = 42. The
        ' result is clamped to 0..100, and a total of zero or less leaves the bar unchanged.
        If total > 0 Then bar.Value = Math.Max(0, Math.Min(100, CInt(done * 100L \ total)))
    End Sub

    ''' <summary>Number of pages Work goes through; ReportPageDone counts against it.</summary>
    Public Property PageCount As Integer = 0
    Private _pagesDone As Integer = 0

    ''' <summary>Counts one more finished page. Work may call it from another thread.</summary>
    Public Sub ReportPageDone()
        If InvokeRequired Then
            ' Re-queues the call on the UI thread without waiting, so a worker thread can report
            ' without blocking.
            BeginInvoke(New Action(AddressOf ReportPageDone))
            Return
        End If
        _pagesDone += 1
        ' With PageCount=5, the second call shows "Recognizing page 3 of 5" and the fifth shows
        ' "Done.".
        SetProgress(_pagesDone, PageCount, If(_pagesDone < PageCount,
            Localization.Tr("Recognizing page ") & (_pagesDone + 1).ToString() & Localization.Tr(" of ") & PageCount.ToString(),
            Localization.Tr("Done.")))
    End Sub

    ''' <summary>
    ''' Only sets a flag; Work must check CancelRequested itself in order to stop.
    ''' </summary>
    Private Sub RequestCancel()
        _cancelRequested = True
        btnCancel.Enabled = False
        lblStatus.Text = Localization.Tr("Stopping...")
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        ' Starting here means the dialog is already visible and pumping messages before the work
        ' begins.
        RunWork()
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        If Not _allowClose Then
            e.Cancel = True
            RequestCancel()
        End If
        MyBase.OnFormClosing(e)
    End Sub

    Private Async Sub RunWork()
        Try
            ' If Work is Nothing, the dialog closes as soon as it is shown.
            If Work IsNot Nothing Then Await Work.Invoke()
        Catch ex As Exception
            ' The exception is kept rather than rethrown, because an Async Sub has no caller to
            ' receive it; the code that opened the dialog reads Failure after it closes.
            Failure = ex
        End Try
        _allowClose = True
        ' Because _allowClose is now set, this close is the one OnFormClosing lets through.
        Me.Close()
    End Sub
End Class
