Namespace My
    
    Partial Friend Class MyApplication
        Private Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            ' Remove leftover recovery folders from earlier sessions.
            QuataviaTemp.CleanupOldSessions()

            ' Catch exceptions on background threads, which Visual Basic's
            ' UnhandledException event does not see.
            AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
        End Sub

        ''' <summary>
        ''' Not raised when an unhandled exception ends the application, so that session's folder
        ''' stays for recovery.
        ''' </summary>
        Private Sub MyApplication_Shutdown(sender As Object, e As System.EventArgs) Handles Me.Shutdown
            ' Normal shutdown: remove this session's recovery folder.
            QuataviaTemp.CleanupCurrentSession()
        End Sub

        Private Sub MyApplication_UnhandledException(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.UnhandledExceptionEventArgs) Handles Me.UnhandledException
            ' GUI-thread exception. The application keeps running; the user is told.
            Dim logPath As String = ErrorLog.Write(e.Exception, "Unhandled exception (UI)")

            ' Save a recovery copy of the user's work right away: Mesurio PDF might
            ' stop after this (uncertain state), and we want to be able to restore it
            ' at the next start. Best effort.
            Dim recoverySaved As Boolean = False
            ' A failing recovery save must not stop the message or the reset of ExitApplication
            ' below.
            Try
                ' MainForm can be Nothing if the error happens before the form exists; then no
                ' recovery copy is attempted.
                Dim mainForm = TryCast(Me.MainForm, Form1)
                If mainForm IsNot Nothing Then
                    recoverySaved = mainForm.TrySaveRecoveryAfterError()
                End If
            Catch
            End Try

            ' e.Exception can be Nothing; a placeholder text is shown instead.
            Dim message As String = Localization.Tr("An unexpected error occurred:") & Environment.NewLine & Environment.NewLine &
                (If(e.Exception IsNot Nothing, e.Exception.Message, Localization.Tr("(unknown error)"))) & Environment.NewLine & Environment.NewLine &
                Localization.Tr("Mesurio PDF will try to continue. To be safe, save your work ") &
                Localization.Tr("with File > Save As under a new name.")
            If recoverySaved Then
                message &= Environment.NewLine & Environment.NewLine &
                    Localization.Pick("A recovery copy of your work was also saved; if Mesurio PDF stops, you are offered to restore it at the next start.",
                                      "Er is ook een herstelkopie van uw werk bewaard; stopt Mesurio PDF, dan krijgt u bij de volgende start de vraag om die te herstellen.")
            End If
            ' An empty result means logging failed, so no path is offered.
            If Not String.IsNullOrEmpty(logPath) Then
                message &= Environment.NewLine & Environment.NewLine & Localization.Tr("Details were written to:") & Environment.NewLine & logPath
            End If
            ' Showing the message can fail too; it is swallowed so ExitApplication is still
            ' reached.
            Try
                MessageBox.Show(message, Localization.Tr("Mesurio PDF - Unexpected error"), MessageBoxButtons.OK, MessageBoxIcon.Error)
            Catch
            End Try

            ' Without this the Visual Basic framework ends the application once this handler
            ' returns; set it last so the steps above run first.
            e.ExitApplication = False
        End Sub

        Private Sub CurrentDomain_UnhandledException(sender As Object, e As System.UnhandledExceptionEventArgs)
            ' Background thread - mostly invisible. Log only, best effort in case
            ' the host terminates the process afterwards.
            ErrorLog.Write(TryCast(e.ExceptionObject, Exception), "Unhandled exception (background)")
        End Sub
    End Class

End Namespace
