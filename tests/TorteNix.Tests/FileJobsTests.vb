Imports System.Reflection
Imports iTextSharp.text.pdf

' Faults found by using the File menu jobs under Mono.
Public Class FileJobsTests

    <Fact>
    Public Sub CleanupKeepsTheSessionFolderOfARunningInstance()
        ' Another process reads a running instance's start time a little differently; here the
        ' running instance is this process, seen one millisecond off.
        Dim self = Diagnostics.Process.GetCurrentProcess()
        ' The folder name is the process id, an underscore and the start time in ticks. One
        ' millisecond is 10,000 ticks, so the name's time is 10,000 ticks after this process's
        ' real start, and cleanup must still count it as a running instance.
        Dim folder = Path.Combine(Path.GetTempPath(), "TorteNix", self.Id.ToString() & "_" & (self.StartTime.Ticks + TimeSpan.TicksPerMillisecond).ToString())
        Directory.CreateDirectory(folder)
        Try
            QuataviaTemp.CleanupOldSessions()
            Assert.True(Directory.Exists(folder))
        Finally
            ' The folder is removed here in any case, so a failing test leaves nothing in the temp
            ' folder.
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub PasswordProtectionKeepsEveryPermission()
        ' Protect with Password: one password for opening and for the permissions, nothing taken away.
        Dim folder = Path.Combine(Path.GetTempPath(), "tortenix_filejobs_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Try
            Dim source = Path.Combine(folder, "source.pdf")
            PdfBuilder.Build(New NewPdfSettings With {.PageCount = 1}, source)
            Using form As New Form1()
                ' The nested PdfSecurityState type is not public, so it is created by reflection,
                ' and True allows its non-public constructor. The result is typed Object, so the
                ' password assignments below are late-bound.
                Dim security = Activator.CreateInstance(GetType(Form1).GetNestedType("PdfSecurityState", BindingFlags.NonPublic), True)
                security.UserPassword = "pw"
                security.OwnerPassword = "pw"
                GetType(Form1).GetField("documentSecurity", Flags).SetValue(form, security)
                Dim reader As New PdfReader(source)
                Using output As New FileStream(Path.Combine(folder, "protected.pdf"), FileMode.Create)
                    Dim stamper As New PdfStamper(reader, output)
                    Run(form, "ApplySecurityToStamper", stamper)
                    stamper.Close()
                End Using
                reader.Close()
            End Using
            ' The file opens only with the password, given as ASCII bytes of "pw".
            Dim protectedReader As New PdfReader(Path.Combine(folder, "protected.pdf"), Text.Encoding.ASCII.GetBytes("pw"))
            Assert.True(protectedReader.IsEncrypted())
            ' The permissions are masked to printing, copying and content changes, and all three
            ' bits must still be set after protection.
            Assert.Equal(PdfWriter.ALLOW_PRINTING Or PdfWriter.ALLOW_COPY Or PdfWriter.ALLOW_MODIFY_CONTENTS,
                         protectedReader.Permissions And (PdfWriter.ALLOW_PRINTING Or PdfWriter.ALLOW_COPY Or PdfWriter.ALLOW_MODIFY_CONTENTS))
            protectedReader.Close()
        Finally
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub RecentFilesShortenLongPathsWithTheSystemSeparator()
        Dim longPath = Path.Combine(Path.GetTempPath(), New String("a"c, 50), "Reports", "quarterly.pdf")
        ' ShortenPath is called with no instance, and the path starts with 50 a's so that it is
        ' long enough to be shortened.
        Dim shown = Run(Nothing, "ShortenPath", longPath)
        ' The directories between the root and Reports become "...", and the system separator is
        ' used in every place. Under Mono on Linux the expected text is therefore
        ' "/.../Reports/quarterly.pdf".
        Assert.Equal(Path.GetPathRoot(longPath) & "..." & Path.DirectorySeparatorChar & "Reports" & Path.DirectorySeparatorChar & "quarterly.pdf", shown)
    End Sub

End Class
