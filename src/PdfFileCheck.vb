Imports iTextSharp.text.pdf

Module PdfFileCheck

    ' Returnerar tom sträng om filen gick att öppna, en hel felmeddelande-text om den
    ' inte gick att öppna, eller en varning i warning-ref (utan fel) om filen öppnas
    ' men är skyddad/skadad. PDF-relaterade dialogtexter hålls på nybörjarnivå.
    Public Function GetOpenProblem(filePath As String, ByRef warning As String) As String
        warning = ""

        If String.IsNullOrWhiteSpace(filePath) OrElse Not IO.File.Exists(filePath) Then
            Return Localization.Tr("The file could not be found:") & Environment.NewLine & filePath
        End If

        Try
            ' Tomma filer är ett vanligt fel och ger ett begripligare besked.
            If New IO.FileInfo(filePath).Length = 0 Then
                Return Localization.Tr("The file is empty and cannot be opened:") & Environment.NewLine & IO.Path.GetFileName(filePath)
            End If
        Catch ex As Exception
            Return Localization.Tr("The file cannot be read:") & Environment.NewLine & ex.Message
        End Try

        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(filePath)
            If reader.IsEncrypted() Then
                warning = Localization.Tr("This PDF is protected by its author (security settings).") _
                        & Environment.NewLine & Environment.NewLine _
                        & Localization.Tr("You can view it, but saving changes may not be possible.")
            End If
        Catch ex As Exception
            ' Only password errors block opening. Any other reader failure becomes a warning, and
            ' the function still returns "".
            If IsPasswordException(ex) Then
                ' Lösenordsskyddade filer visas inte alls i Torvador PDF:
                Return Localization.Tr("This PDF is protected with a password and cannot be opened in Torvador PDF:") _
                     & Environment.NewLine & IO.Path.GetFileName(filePath)
            End If
            ' Annars: försök ändå visa filen, men varna att det kan glappa.
            warning = Localization.Tr("This PDF appears to be damaged or uses an unusual format.") _
                    & Environment.NewLine & Environment.NewLine _
                    & Localization.Tr("Torvador PDF will try to show it, but saving changes may not be possible.") _
                    & Environment.NewLine & Environment.NewLine _
                    & Localization.Tr("Details: ") & ex.Message
        Finally
            If reader IsNot Nothing Then
                ' A failure while closing is ignored so it cannot replace the result already
                ' decided.
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return ""
    End Function

    ' Beskriver ett PDFium-laddningsfel.
    Public Function DescribePdfiumError(errorCode As Long) As String
        ' Every code not listed here, including 0, gives the unknown-error text, so call this only
        ' after a failed load.
        Select Case errorCode
            Case 2
                Return Localization.Tr("The file could not be opened. It may be in use by another program.")
            Case 3
                Return Localization.Tr("The file is not a valid PDF or is damaged.")
            Case 4
                Return Localization.Tr("The PDF is protected with a password.")
            Case 5
                Return Localization.Tr("The PDF uses a security scheme that is not supported.")
            Case Else
                Return Localization.Tr("The PDF could not be opened (unknown error).")
        End Select
    End Function

    ''' <summary>
    ''' The match is a plain substring, so any exception in the chain whose type name or message
    ''' contains "password" counts.
    ''' </summary>
    Private Function IsPasswordException(ex As Exception) As Boolean
        ' Ett lösenordsfel känns igen på typnamnet eller på ordet "password"
        ' i meddelandet, genom hela undantagskedjan (InnerException).
        Dim current As Exception = ex
        Do While current IsNot Nothing
            If current.GetType().Name.IndexOf("Password", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
            Dim Message As String = current.Message
            If Message IsNot Nothing AndAlso Message.IndexOf("password", StringComparison.OrdinalIgnoreCase) >= 0 Then
                Return True
            End If
            current = current.InnerException
        Loop
        Return False
    End Function

End Module
