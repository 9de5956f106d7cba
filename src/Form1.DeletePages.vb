' Deletes a chosen set of pages from the open PDF and reloads the result. It takes a snapshot of
' the current document and uses iTextSharp to copy every page not in the set into a uniquely named
' temporary file in the session folder. That file then goes to ReplaceCurrentPdfAfterPageChange
' along with a page to show, and afterwards undo/redo history is cleared and the title refreshed.
' The Finally block removes both the temporary file and the snapshot whether or not the copy
' succeeds.
Imports iTextSharp.text
Imports iTextSharp.text.pdf

Partial Public Class Form1
    Inherits Form
    Implements IMessageFilter


    Private components As System.ComponentModel.IContainer

#Region "Page Management Functions (Rotate, Delete, Add from Clipboard)"

#Region "Delete Pages - Internal Helper"
    ''' <summary>
    ''' Internal method to actually delete pages (called by confirmation modal).
    ''' </summary>
    Private Sub DeletePagesInternal(pagesToDelete As List(Of Integer))
        ' Duplicate page numbers collapse here, so a page listed twice is skipped once and counted
        ' once in remainingPages.
        Dim pagesSet As New HashSet(Of Integer)(pagesToDelete)
        Dim editableBackupPath As String = Nothing
        ' The GUID in the name keeps repeated deletions in one session from overwriting each
        ' other's output.
        Dim tempOutputPath As String = System.IO.Path.Combine(QuataviaTemp.SessionFolder, "quatavia_temp_delete_" & Guid.NewGuid().ToString("N") & ".pdf")
        Dim tempReader As iTextSharp.text.pdf.PdfReader = Nothing
        Dim tempWriterStream As System.IO.FileStream = Nothing
        Dim tempDoc As iTextSharp.text.Document = Nothing
        Dim tempCopy As iTextSharp.text.pdf.PdfCopy = Nothing

        Try
            editableBackupPath = CreateEditableDocumentSnapshot()
            tempReader = New iTextSharp.text.pdf.PdfReader(editableBackupPath)
            tempWriterStream = New System.IO.FileStream(tempOutputPath, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None)
            tempDoc = New iTextSharp.text.Document()
            tempCopy = New iTextSharp.text.pdf.PdfCopy(tempDoc, tempWriterStream)
            tempDoc.Open()

            ' Integer.MaxValue stays as the value only if no page from the set lies between 1 and
            ' NumberOfPages.
            Dim firstDeletedPage As Integer = Integer.MaxValue

            For i As Integer = 1 To tempReader.NumberOfPages
                If pagesSet.Contains(i) Then
                    firstDeletedPage = Math.Min(firstDeletedPage, i)
                    Continue For
                End If

                tempCopy.AddPage(tempCopy.GetImportedPage(tempReader, i))
            Next

            Dim remainingPages As Integer = tempReader.NumberOfPages - pagesSet.Count

            ' Everything must be closed before the replace step reads the output file. Setting
            ' each to Nothing stops the Finally block from closing it a second time.
            tempDoc.Close()
            tempDoc = Nothing
            tempCopy = Nothing
            tempWriterStream.Close()
            tempWriterStream = Nothing
            tempReader.Close()
            tempReader = Nothing

            ' Example: 10 pages, deleting 4 and 5 gives Min(3, 7) = 3. Deleting 9 and 10 gives
            ' Min(8, 7) = 7. Max keeps the result from going below 0.
            Dim targetPage As Integer = Math.Max(0, Math.Min(firstDeletedPage - 1, remainingPages - 1))
            ReplaceCurrentPdfAfterPageChange(tempOutputPath, targetPage)

            ' Clearing the history means this deletion and any earlier steps cannot be undone.
            If undoRedoManager IsNot Nothing Then
                undoRedoManager.Clear()
            End If

            UpdateFormTitle()

        Finally
            ' Objects are still set here only if an exception skipped the normal close. Each close
            ' swallows its own error so the rest of the cleanup still runs.
            If tempDoc IsNot Nothing Then
                Try
                    tempDoc.Close()
                Catch
                End Try
            End If

            If tempWriterStream IsNot Nothing Then
                Try
                    tempWriterStream.Close()
                Catch
                End Try
            End If

            If tempReader IsNot Nothing Then
                Try
                    tempReader.Close()
                Catch
                End Try
            End If

            ' The output is deleted even on success, so the replace call must be finished with
            ' this path before it returns.
            If System.IO.File.Exists(tempOutputPath) Then
                Try
                    System.IO.File.Delete(tempOutputPath)
                Catch
                End Try
            End If

            If Not String.IsNullOrWhiteSpace(editableBackupPath) AndAlso System.IO.File.Exists(editableBackupPath) Then
                Try
                    System.IO.File.Delete(editableBackupPath)
                Catch
                End Try
            End If
        End Try
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Releases resources used by the <see cref="Form1"/> and optionally its managed resources.
    ''' </summary>
    ''' <remarks>If <paramref name="disposing"/> is <c>True</c>, this method also releases managed resources,
    ''' including any components.</remarks>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            ' Finally guarantees the base Form is disposed even if disposing the components
            ' throws.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub


End Class
