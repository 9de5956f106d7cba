#If WINDOWS Then
Imports System.Text
Imports System.Threading

''' <summary>
''' Busy / progress indicator for (possibly long) operations.
''' While an operation runs, a small "please wait ..." window containing the
''' current step is shown. The window is only shown after a delay, so short
''' operations do not distract the user. Every registered step and the total time
''' are logged to 'open-times.log', which helps to find performance issues.
''' </summary>
Friend NotInheritable Class BusyIndicator
    Implements IDisposable

    Private ReadOnly _lock As New Object()
    Private ReadOnly _closedEvent As New ManualResetEventSlim(False)
    ''' <summary>
    ''' Started at construction, so TOTAL also covers the time before the first step.
    ''' </summary>
    Private ReadOnly _watch As Stopwatch = Stopwatch.StartNew()
    Private ReadOnly _timings As New StringBuilder()

    Private ReadOnly _title As String
    Private ReadOnly _detail As String
    Private ReadOnly _ownerBounds As Rectangle
    Private ReadOnly _font As Font

    Private _window As BusyWindow = Nothing
    Private _currentStep As String = ""
    Private _stepStart As Long = 0L
    Private _closed As Boolean = False

    ''' <summary>
    ''' Starts the indicator. The window will only be shown when the total
    ''' duration exceeds <paramref name="delayMs"/> milliseconds.
    ''' </summary>
    Public Sub New(ByVal owner As Form, ByVal title As String, ByVal detail As String,
                   Optional ByVal delayMs As Integer = 500)
        _title = title
        _detail = detail
        ' Without an owner, the window is centred on the primary screen's working area.
        _ownerBounds = If(owner IsNot Nothing, owner.Bounds, Screen.PrimaryScreen.WorkingArea)
        ' The window thread gets its own copy instead of sharing the owner's Font object.
        _font = CType(If(owner IsNot Nothing, owner.Font, Control.DefaultFont).Clone(), Font)

        ' The window runs on its own STA thread with its own message loop, so
        ' it cannot deadlock with the thread that performs the actual work.
        Dim ui As New Thread(Sub() RunWindow(delayMs))
        ' A background thread does not keep the process alive.
        ui.IsBackground = True
        ui.Name = "TorteNix busy window"
        ' Windows Forms requires an STA thread.
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
    End Sub

    ''' <summary>Registers the (start of the) next step.</summary>
    Public Sub SetStep(ByVal stepText As String)
        Dim w As BusyWindow = Nothing
        SyncLock _lock
            ' After Close, steps are neither shown nor timed.
            If _closed Then Return
            ' A step's time runs until the next SetStep or Close.
            RecordCurrentStep()
            _currentStep = stepText
            _stepStart = _watch.ElapsedMilliseconds
            w = _window
        End SyncLock

        ' BeginInvoke is called outside the lock, so the worker never holds it during a
        ' cross-thread call. It throws once the window handle is gone.
        If w IsNot Nothing Then
            Try
                w.BeginInvoke(New Action(Sub() w.SetStep(stepText)))
            Catch
                ' The window is being closed.
            End Try
        End If
    End Sub

    ' Writes the time of the current step to the internal log. Caller must hold _lock.
    Private Sub RecordCurrentStep()
        ' An empty step is not logged, so SetStep("") stops timing without writing a line.
        If _currentStep <> "" Then
            Dim elapsed As Long = _watch.ElapsedMilliseconds - _stepStart
            ' Four spaces, then the time right-aligned in 7 characters, then the step text.
            _timings.AppendLine("    " & elapsed.ToString().PadLeft(7) & " ms  " & _currentStep)
        End If
    End Sub

    ''' <summary>Closes the indicator and writes all step times + total to the log.</summary>
    Public Sub Close()
        Dim w As BusyWindow = Nothing
        Dim logText As String = ""

        SyncLock _lock
            ' Repeat calls, including Dispose after Close, do nothing.
            If _closed Then Return
            RecordCurrentStep()
            _closed = True
            _currentStep = ""
            w = _window
            _window = Nothing

            ' Built under the lock so no SetStep can append to the timings meanwhile.
            logText = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & _detail & Environment.NewLine &
                      _timings.ToString() &
                      "    " & _watch.ElapsedMilliseconds.ToString().PadLeft(7) & " ms  TOTAAL / TOTAL" & Environment.NewLine
        End SyncLock

        ' Signal the window thread, so a window that is not shown yet never appears.
        _closedEvent.Set()

        If w IsNot Nothing Then
            Try
                w.BeginInvoke(New Action(Sub() w.Close()))
            Catch
                ' The window is being closed.
            End Try
        End If

        ' File access happens outside the lock.
        WriteLog(logText)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ''' <summary>Appends text (markers etc.) to the log.</summary>
    Public Shared Sub LogLine(ByVal text As String)
        WriteLog(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & text & Environment.NewLine)
    End Sub

    Private Shared Sub WriteLog(ByVal text As String)
        Try
            Dim folder As String = ErrorLog.LogFolder
            IO.Directory.CreateDirectory(folder)
            Dim path As String = IO.Path.Combine(folder, "open-times.log")
            If IO.File.Exists(path) Then
                Dim info As New IO.FileInfo(path)
                ' Keep the log from growing indefinitely.
                If info.Length > 524288L Then
                    IO.File.Delete(path)
                End If
            End If
            IO.File.AppendAllText(path, text, Encoding.UTF8)
        Catch
            ' Never let logging break the application.
        End Try
    End Sub

    ' Runs on the dedicated UI thread.
    Private Sub RunWindow(ByVal delayMs As Integer)
        ' Wait returns True if Close came first. The clamp matters because a timeout of -1 would
        ' wait forever.
        If _closedEvent.Wait(Math.Max(0, delayMs)) Then Return ' Closed before the delay: nothing to show.

        Try
            Dim w As BusyWindow
            SyncLock _lock
                ' Close may have run between the timeout and taking the lock.
                If _closed Then Return
                ' Shows any step set during the delay.
                w = New BusyWindow(_title, _detail, _currentStep, _font, _ownerBounds)
                ' Reading Handle creates it, so BeginInvoke from SetStep and Close works before
                ' Application.Run shows the window.
                Dim h As IntPtr = w.Handle
                _window = w
            End SyncLock
            ' Runs the message loop on this thread until the window is closed.
            Application.Run(w)
        Catch
            ' Never let the indicator break the application.
        End Try
    End Sub

    ''' <summary>The small window showing the current step.</summary>
    Private NotInheritable Class BusyWindow
        Inherits Form

        Private ReadOnly lblTitle As New Label()
        Private ReadOnly lblStep As New Label()
        Private ReadOnly bar As New ProgressBar()

        Public Sub New(ByVal title As String, ByVal detail As String, ByVal stepText As String,
                       ByVal windowFont As Font, ByVal ownerBounds As Rectangle)
            Font = windowFont
            FormBorderStyle = FormBorderStyle.FixedSingle
            ' There is no close button, so only BusyIndicator.Close ends the window.
            ControlBox = False
            ShowInTaskbar = False
            TopMost = True
            StartPosition = FormStartPosition.Manual
            BackColor = Color.White
            Text = "Torvador PDF"

            ' Layout unit is the font height, at least 6 px. Font.Height 15 gives a 390 px wide
            ' window and 21 px labels.
            Dim p As Integer = Math.Max(6, windowFont.Height)

            lblTitle.AutoSize = False
            lblTitle.AutoEllipsis = True
            lblTitle.Font = New Font(windowFont, FontStyle.Bold)
            lblTitle.Text = title & ": " & detail

            lblStep.AutoSize = False
            lblStep.AutoEllipsis = True
            lblStep.ForeColor = Color.FromArgb(90, 90, 90)
            lblStep.Text = stepText

            bar.Style = ProgressBarStyle.Marquee
            bar.MarqueeAnimationSpeed = 30

            Dim windowWidth As Integer = p * 26

            lblTitle.SetBounds(p, p, windowWidth - p * 2, CInt(p * 1.4))
            lblStep.SetBounds(p, lblTitle.Bottom + p \ 3, windowWidth - p * 2, CInt(p * 1.4))
            bar.SetBounds(p, lblStep.Bottom + p \ 2, windowWidth - p * 2, CInt(p * 1.1))

            ClientSize = New Size(windowWidth, bar.Bottom + p)
            Controls.Add(lblTitle)
            Controls.Add(lblStep)
            Controls.Add(bar)

            ' Width and Height include the border here, so the whole window is centred over the
            ' owner.
            Location = New Point(ownerBounds.Left + (ownerBounds.Width - Width) \ 2,
                                 ownerBounds.Top + (ownerBounds.Height - Height) \ 2)
        End Sub

        Public Sub SetStep(ByVal stepText As String)
            lblStep.Text = stepText
        End Sub

        ' Never take the foreground away from the application.
        Protected Overrides ReadOnly Property ShowWithoutActivation As Boolean
            Get
                Return True
            End Get
        End Property
    End Class
End Class
#End If
