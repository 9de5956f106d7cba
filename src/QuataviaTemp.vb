Imports System.IO
Imports System.Globalization

''' <summary>
''' Helper class to manage per-session temporary folder.
''' Each application instance uses its own subfolder under Path.GetTempPath()/TorteNix
''' with name "{pid}_{startTicks}" so orphaned files from crashed sessions can be cleaned.
''' </summary>
Friend Module QuataviaTemp
    ''' <summary>
    ''' Each running instance gets its own subfolder under this root, so one instance's cleanup can
    ''' tell its own files from another's.
    ''' </summary>
    Private ReadOnly Property RootFolder As String
        Get
            Return Path.Combine(Path.GetTempPath(), "TorteNix")
        End Get
    End Property

    Private _sessionFolder As String = Nothing
    Private ReadOnly _lock As New Object()

    Public ReadOnly Property SessionFolder As String
        Get
            SyncLock _lock
                If String.IsNullOrEmpty(_sessionFolder) Then
                    Dim currentProcess As Process = Process.GetCurrentProcess()
                    ' Process start ticks are part of the name because the OS can reuse a pid.
                    ' IsSessionStillRunning parses both parts back with the same invariant culture
                    ' to tell a new process with an old pid apart.
                    Dim name As String = $"{currentProcess.Id.ToString(CultureInfo.InvariantCulture)}_{currentProcess.StartTime.Ticks.ToString(CultureInfo.InvariantCulture)}"
                    _sessionFolder = Path.Combine(RootFolder, name)
                End If
                ' This is checked on every read, not only the first, so a folder deleted while the
                ' app runs is created again on next access.
                If Not Directory.Exists(_sessionFolder) Then
                    Directory.CreateDirectory(_sessionFolder)
                End If
                Return _sessionFolder
            End SyncLock
        End Get
    End Property

    ''' <summary>Delete current session folder (best-effort).</summary>
    Public Sub CleanupCurrentSession()
        Try
            ' If SessionFolder was never read, no folder was created and this returns without
            ' touching the disk.
            If String.IsNullOrEmpty(_sessionFolder) OrElse Not Directory.Exists(_sessionFolder) Then Return
            ' Each file is deleted on its own so one locked file does not stop the rest from
            ' going.
            For Each f In Directory.GetFiles(_sessionFolder)
                Try : File.Delete(f) : Catch : End Try
            Next
            Try : Directory.Delete(_sessionFolder, True) : Catch : End Try
        Catch
        End Try
    End Sub

    ''' <summary>Best-effort cleanup of orphaned session folders from dead processes.</summary>
    Public Sub CleanupOldSessions()
        Try
            If Not Directory.Exists(RootFolder) Then Return
            ' The current session's folder matches this process's pid and start ticks, so
            ' IsSessionStillRunning keeps it.
            For Each dir As String In Directory.GetDirectories(RootFolder)
                ' Always try to delete folders from dead processes
                If Not IsSessionStillRunning(Path.GetFileName(dir)) Then
                    Try : Directory.Delete(dir, True) : Catch : End Try
                End If
            Next
        Catch
            ' Best-effort
        End Try

        ' Remove stale temporary PDFs older than one day
        Try
            ' Both sides are local time. Run at noon, a file last written before noon the day
            ' before is removed.
            Dim cutoff As DateTime = DateTime.Now.AddDays(-1)
            ' Only the top level of the system temp folder is scanned, not the session folders.
            For Each tempFile In Directory.GetFiles(Path.GetTempPath(), "quatavia_*.pdf")
                Try
                    If File.GetLastWriteTime(tempFile) < cutoff Then
                        File.Delete(tempFile)
                    End If
                Catch
                End Try
            Next
        Catch
        End Try
    End Sub

    Private Function IsSessionStillRunning(folderName As String) As Boolean
        ' A name that does not split into exactly two numeric parts is never deleted.
        Dim parts As String() = folderName.Split("_"c)
        If parts.Length <> 2 Then Return True ' unknown format — keep
        Dim pid As Integer
        Dim ticks As Long
        If Not Integer.TryParse(parts(0), NumberStyles.Integer, CultureInfo.InvariantCulture, pid) OrElse
           Not Long.TryParse(parts(1), NumberStyles.Integer, CultureInfo.InvariantCulture, ticks) Then
            Return True
        End If
        Try
            Using proc = Process.GetProcessById(pid)
                Try
                    ' If the pid now belongs to a different process, its start ticks differ and
                    ' the folder counts as dead. Within a second counts as the same start: Mono
                    ' gives each process a slightly different start time for the same process.
                    Return Math.Abs(proc.StartTime.Ticks - ticks) < TimeSpan.TicksPerSecond
                Catch
                    ' StartTime may be unavailable — assume still running
                    Return True
                End Try
            End Using
        Catch
            ' Process not found or access denied — consider it dead
            Return False
        End Try
    End Function
End Module
