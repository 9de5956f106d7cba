' Stands in for the PDFiumCore NuGet package (class fpdf_formfill: pdfium's public/fpdf_formfill.h),
' which no registry serves here. Own P/Invoke declarations into libpdfium.so, only what
' PdfiumRenderer calls. The FPDF_FORMFILLINFO is passed as a pointer to memory the caller owns.
Imports System.Runtime.InteropServices

Namespace PDFiumCore

    Public NotInheritable Class fpdf_formfill
        Private Const PdfiumLib As String = "pdfium"

        Private Sub New()
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFDOC_InitFormFillEnvironment(document As IntPtr, formInfo As IntPtr) As IntPtr
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FPDFDOC_ExitFormFillEnvironment(form As IntPtr)
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FORM_OnAfterLoadPage(page As IntPtr, form As IntPtr)
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FORM_OnBeforeClosePage(page As IntPtr, form As IntPtr)
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FPDF_FFLDraw(form As IntPtr, bitmap As IntPtr, page As IntPtr, startX As Integer, startY As Integer, sizeX As Integer, sizeY As Integer, rotate As Integer, flags As Integer)
        End Sub
    End Class

End Namespace
