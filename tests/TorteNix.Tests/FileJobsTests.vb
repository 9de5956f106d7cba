Imports System.Windows.Forms

' Faults found by using the File menu jobs under Mono. Needs a screen (Xvfb under Mono).
Public Class FileJobsTests

    <Fact>
    Public Sub CleanupKeepsTheSessionFolderOfARunningInstance()
        ' Another process reads a running instance's start time a little differently; here the
        ' running instance is this process, seen one millisecond off.
        Dim self = Diagnostics.Process.GetCurrentProcess()
        Dim folder = Path.Combine(Path.GetTempPath(), "TorteNix", self.Id.ToString() & "_" & (self.StartTime.Ticks + TimeSpan.TicksPerMillisecond).ToString())
        Directory.CreateDirectory(folder)
        Try
            QuataviaTemp.CleanupOldSessions()
            Assert.True(Directory.Exists(folder))
        Finally
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub PrintAndPageDialogsFitOnTheScreen()
        For Each dialog As Form In New Form() {New PrintOptionsForm(17, 1),
                                                New PageSelectionForm("Export Pages as Images", "Export...", 17, 1, Nothing, True),
                                                New SplitPdfForm(17), New InsertPagesForm(17, 1)}
            Using dialog
                dialog.Show()
                Application.DoEvents()
                Assert.InRange(dialog.Height, 100, 600)
                Assert.InRange(dialog.Width, 250, 800)
            End Using
        Next
    End Sub

End Class
