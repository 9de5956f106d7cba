''' <summary>
''' Writes diagnostic information for unexpected errors to a persistent log file.
'''
''' The log lives in the per-user (non-roaming) application data folder:
''' <c>%LOCALAPPDATA%\TorteNix\Logs</c>.
''' </summary>
Friend Module ErrorLog

    ''' <summary>Folder where error log files are stored (created on demand).</summary>
    Public ReadOnly Property LogFolder As String
        Get
            Return System.IO.Path.Combine(
                System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData),
                "TorteNix", "Logs")
        End Get
    End Property

    ''' <summary>
    ''' Appends a timestamped entry for <paramref name="ex"/> to the current
    ''' day's log file and returns the file path.
    ''' </summary>
    ''' <param name="ex">The exception to log.</param>
    ''' <param name="context">Where it was caught (e.g. "UI thread").</param>
    Public Function Write(ex As System.Exception, context As String) As String
        ' Any failure, including an unwritable folder, is swallowed and returned as an empty path.
        ' Logging from an error handler therefore never raises a second exception.
        Try
            System.IO.Directory.CreateDirectory(LogFolder)
            ' There is one file per local calendar day, named errors_ plus the date as yyyyMMdd.
            ' All entries from that day are appended to the same file.
            Dim path = System.IO.Path.Combine(LogFolder,
                "errors_" & System.DateTime.Now.ToString("yyyyMMdd") & ".log")

            Dim sb = New System.Text.StringBuilder()
            sb.AppendLine("============================================================")
            sb.AppendLine(System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & "  " & context)
            ' If the assembly has no version, this line reads just "Version: ".
            sb.AppendLine("Version: " & GetType(ErrorLog).Assembly.GetName().Version?.ToString())
            If ex Is Nothing Then
                sb.AppendLine("(no exception details)")
            Else
                sb.AppendLine(ex.ToString())
            End If
            sb.AppendLine()

            System.IO.File.AppendAllText(path, sb.ToString(), System.Text.Encoding.UTF8)
            Return path
        Catch
            Return ""
        End Try
    End Function

End Module
