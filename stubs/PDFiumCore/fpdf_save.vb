' Stands in for the PDFiumCore NuGet package (class fpdf_save: pdfium's public/fpdf_save.h), which
' no registry serves here. Own P/Invoke declarations into libpdfium.so, only what PdfiumRenderer
' calls. pdfium's "unsigned long" is 64-bit on Linux, hence ULong.
Imports System.Runtime.InteropServices

Namespace PDFiumCore

    ''' <summary>int WriteBlock(FPDF_FILEWRITE* self, const void* data, unsigned long size): nonzero = written.</summary>
    <UnmanagedFunctionPointer(CallingConvention.Cdecl)>
    Public Delegate Function FPDF_WriteBlock(self As IntPtr, data As IntPtr, size As ULong) As Integer

    <StructLayout(LayoutKind.Sequential)>
    Public Structure FPDF_FILEWRITE
        Public Version As Integer
        Public WriteBlock As FPDF_WriteBlock
    End Structure

    Public NotInheritable Class fpdf_save
        Private Const PdfiumLib As String = "pdfium"

        Public Const FPDF_REMOVE_SECURITY As ULong = 4UL

        Private Sub New()
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_SaveAsCopy(document As IntPtr, ByRef fileWrite As FPDF_FILEWRITE, flags As ULong) As Boolean
        End Function
    End Class

End Namespace
