' Stands in for the PDFiumCore NuGet package (class fpdf_text: pdfium's public/fpdf_text.h), which
' no registry serves here. Own P/Invoke declarations into libpdfium.so, only the functions
' PdfiumRenderer calls.
Imports System.Runtime.InteropServices

Namespace PDFiumCore

    Public NotInheritable Class fpdf_text
        Private Const PdfiumLib As String = "pdfium"

        Private Sub New()
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFText_LoadPage(page As IntPtr) As IntPtr
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FPDFText_ClosePage(textPage As IntPtr)
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFText_CountChars(textPage As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFText_GetUnicode(textPage As IntPtr, index As Integer) As UInteger
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFText_GetFontSize(textPage As IntPtr, index As Integer) As Double
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFText_GetFontWeight(textPage As IntPtr, index As Integer) As Integer
        End Function

        ''' <summary>Writes the font name as UTF-8 with a closing NUL; returns the bytes needed.</summary>
        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFText_GetFontInfo(textPage As IntPtr, index As Integer, buffer As Byte(), buflen As ULong, ByRef flags As Integer) As ULong
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFText_GetFillColor(textPage As IntPtr, index As Integer, ByRef r As UInteger, ByRef g As UInteger, ByRef b As UInteger, ByRef a As UInteger) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFText_GetLooseCharBox(textPage As IntPtr, index As Integer, ByRef rect As FS_RECTF) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFText_GetCharOrigin(textPage As IntPtr, index As Integer, ByRef x As Double, ByRef y As Double) As Boolean
        End Function
    End Class

End Namespace
