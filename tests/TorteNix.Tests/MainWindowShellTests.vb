Imports System.Reflection
Imports System.Windows.Forms

' The main window as the program starts it: loading, opening a PDF, crash recovery and the
' language menu. Needs a screen (Xvfb under Mono).
Public Class MainWindowShellTests

    ' The language is decided once per process; Nothing makes the next read decide it again, as at a start.
    Private Shared Sub SetLanguageCache(language As String)
        GetType(Localization).GetField("_language", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, language)
    End Sub

    Private Shared Function MenuItem(form As Form1, ParamArray path As String()) As ToolStripMenuItem
        Dim items = DirectCast(GetValue(form, "mnuMain"), MenuStrip).Items
        Dim item As ToolStripMenuItem = Nothing
        For Each caption As String In path
            item = items.OfType(Of ToolStripMenuItem)().First(Function(i) i.Text = caption)
            items = item.DropDownItems
        Next
        Return item
    End Function

    Private Shared Function TempPdf(pages As Integer) As String
        Dim path = IO.Path.Combine(IO.Path.GetTempPath(), "tortenix_" & Guid.NewGuid().ToString("N") & ".pdf")
        PdfBuilder.Build(New NewPdfSettings With {.PageCount = pages}, path)
        Return path
    End Function

    ' Shows the window and lets it run until done() holds; every message box it shows on the way
    ' is answered with answer.
    Private Shared Function ShowWindow(answer As DialogResult, Optional done As Func(Of Form1, Boolean) = Nothing) As Form1
        Dim form As New Form1()
        Answering(answer, Sub()
                              form.Show()
                              Dim until = Date.Now.AddSeconds(15)
                              Do
                                  Application.DoEvents()
                              Loop While done IsNot Nothing AndAlso Not done(form) AndAlso Date.Now < until
                          End Sub)
        Return form
    End Function

    Friend Shared Sub Answering(answer As DialogResult, action As Action, Optional seen As HashSet(Of Form) = Nothing)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each box In Application.OpenForms.OfType(Of Form)().Where(Function(f) f.Modal AndAlso Not TypeOf f Is Form1).ToList()
                                           seen?.Add(box)
                                           box.DialogResult = answer
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
    End Sub

    <Fact>
    Public Sub MainWindowLoadsWithStartScreenAndMenus()
        SetLanguageCache("en")
        Using form = ShowWindow(DialogResult.Cancel)
            Assert.True(DirectCast(GetValue(form, "startScreen"), StartPanel).Visible)
            Dim menus = DirectCast(GetValue(form, "mnuMain"), MenuStrip).Items.OfType(Of ToolStripMenuItem)().Select(Function(i) i.Text)
            Assert.Equal({"&File", "&Edit", "&View", "&Page", "&Tools", "&Help"}, menus)
            Assert.StartsWith("Mesurio PDF", form.Text)
        End Using
    End Sub

    <Fact>
    Public Sub OpeningAPdfShowsItsPages()
        SetLanguageCache("en")
        Dim path = TempPdf(3)
        Using form = ShowWindow(DialogResult.Cancel)
            ' File > Open goes here with the file chosen in its dialog.
            Run(form, "OpenPdfFileCore", path)
            Assert.Equal(3, DirectCast(GetValue(form, "continuousViewer"), ContinuousPdfViewer).PageCount)
            Assert.False(DirectCast(GetValue(form, "startScreen"), StartPanel).Visible)
            Assert.StartsWith(IO.Path.GetFileName(path), form.Text)
        End Using
    End Sub

    <Fact>
    Public Sub UnsavedWorkIsCopiedAsideAndRestoredAtTheNextStart()
        SetLanguageCache("en")
        Dim path = TempPdf(2)
        Dim crashed = ShowWindow(DialogResult.Cancel)
        Dim recoveryPdf = CStr(GetValue(crashed, "RecoveryPdfPath"))
        Dim recoveryInfo = CStr(GetValue(crashed, "RecoveryInfoPath"))
        Dim restored As Form1 = Nothing
        Try
            Run(crashed, "OpenPdfFileCore", path)
            Dim pageMenu = MenuItem(crashed, "&Page")
            pageMenu.ShowDropDown()
            MenuItem(crashed, "&Page", "&Rotate Page (90°)").PerformClick()
            pageMenu.HideDropDown()
            Assert.True(crashed.TrySaveRecoveryAfterError())
            Assert.True(File.Exists(recoveryPdf))

            ' The window goes away without closing, as in a crash, and the process that wrote the
            ' copy has ended by the next start.
            Dim endedId As Integer
            Using ended = Process.Start("true")
                ended.WaitForExit()
                endedId = ended.Id
            End Using
            File.WriteAllText(recoveryInfo, File.ReadAllText(recoveryInfo).Replace("""ProcessId"":" & Process.GetCurrentProcess().Id, """ProcessId"":" & endedId))
            crashed.Dispose()

            ' Asked whether to restore: Yes.
            restored = ShowWindow(DialogResult.Yes, Function(f) f.Text.Contains(IO.Path.GetFileName(path)))
            Assert.Equal(2, DirectCast(GetValue(restored, "continuousViewer"), ContinuousPdfViewer).PageCount)
            Assert.StartsWith(IO.Path.GetFileName(path) & " *", restored.Text)
            Assert.False(File.Exists(recoveryPdf))
        Finally
            restored?.Dispose()
            crashed.Dispose()
            For Each leftover In {recoveryPdf, recoveryInfo}
                If File.Exists(leftover) Then File.Delete(leftover)
            Next
        End Try
    End Sub

    <Fact>
    Public Sub ChosenLanguageShowsInTheMenusAfterTheRestart()
        SetLanguageCache("en")
        Dim saved = AppSettings.GetString("Language", "")
        Try
            Using form = ShowWindow(DialogResult.Cancel)
                ' Asked whether to restart now: No.
                Answering(DialogResult.No, Sub() MenuItem(form, "&Help", "&Language / Taal", "Nederlands").PerformClick())
            End Using
            SetLanguageCache(Nothing)
            Using form = ShowWindow(DialogResult.Cancel)
                Assert.NotNull(MenuItem(form, "&Bestand"))
            End Using
        Finally
            AppSettings.SetString("Language", saved)
            SetLanguageCache("en")
        End Try
    End Sub

    <Fact>
    Public Sub ExpiredTrialShowsTheLicenceDialogOnceAndEditingStaysRefused()
        SetLanguageCache("en")
        Dim path = TempPdf(2)
        Dim firstRun = GetType(LicenseManager).GetField("_firstRun", BindingFlags.NonPublic Or BindingFlags.Static)
        ' The stored trial state is loaded first, so that the first run set here is not read over.
        LicenseManager.EnsureInitialized()
        Dim savedFirstRun = firstRun.GetValue(Nothing)
        firstRun.SetValue(Nothing, Date.Today.AddDays(-20))
        Dim shown As New HashSet(Of Form)
        Dim form As New Form1()
        Try
            Answering(DialogResult.Cancel, Sub()
                                               form.Show()
                                               Dim until = Date.Now.AddSeconds(1)
                                               Do : Application.DoEvents() : Loop While Date.Now < until
                                               Run(form, "OpenPdfFileCore", path)
                                           End Sub, shown)
            Assert.Equal(1, shown.OfType(Of LicenseForm)().Count())
            Dim note = [Enum].Parse(GetType(Form1).GetNestedType("EditorTool", Flags), "Note")
            Answering(DialogResult.Cancel, Sub() Run(form, "SetEditorTool", note, True))
            Assert.Equal("Select", GetValue(form, "currentEditorTool").ToString())
        Finally
            form.Dispose()
            firstRun.SetValue(Nothing, savedFirstRun)
        End Try
    End Sub

End Class
