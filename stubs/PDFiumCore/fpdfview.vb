' Stands in for the PDFiumCore NuGet package (class fpdfview: pdfium's public/fpdfview.h), which
' no registry serves here. Own P/Invoke declarations into the native libpdfium.so
' (bblanchon.PDFium.Linux), only the functions PdfiumRenderer calls. pdfium's "unsigned long"
' is 64-bit on Linux, hence ULong. pdfium is not thread-safe: callers hold one lock.
Imports System.Runtime.InteropServices

Namespace PDFiumCore

    <StructLayout(LayoutKind.Sequential)>
    Public Structure FS_SIZEF
        Public Width As Single
        Public Height As Single
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure FS_RECTF
        Public Left As Single
        Public Top As Single
        Public Right As Single
        Public Bottom As Single
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure FS_MATRIX
        Public A As Single
        Public B As Single
        Public C As Single
        Public D As Single
        Public E As Single
        Public F As Single
    End Structure

    Public NotInheritable Class fpdfview
        Private Const PdfiumLib As String = "pdfium"

        ''' <summary>
        ''' FPDF_ANNOT is the only render flag this stub names; pdfium's others, such as
        ''' FPDF_LCD_TEXT (&amp;H2), FPDF_GRAYSCALE (&amp;H8) and FPDF_PRINTING (&amp;H800), have to
        ''' be passed as raw numbers.
        ''' </summary>
        Public Const FPDF_ANNOT As Integer = &H1
        ''' <summary>
        ''' Of pdfium's bitmap formats only BGRA (4) is named here; gray (1), BGR (2) and BGRx (3)
        ''' have no constants in this stub.
        ''' </summary>
        Public Const FPDFBitmap_BGRA As Integer = 4

        Private Sub New()
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FPDF_InitLibrary()
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_LoadMemDocument64(dataBuf As IntPtr, size As UIntPtr, <MarshalAs(UnmanagedType.LPStr)> password As String) As IntPtr
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FPDF_CloseDocument(document As IntPtr)
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_GetLastError() As ULong
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_GetDocPermissions(document As IntPtr) As ULong
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_GetDocUserPermissions(document As IntPtr) As ULong
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_GetSecurityHandlerRevision(document As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_GetPageCount(document As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_GetPageSizeByIndexF(document As IntPtr, pageIndex As Integer, ByRef size As FS_SIZEF) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_LoadPage(document As IntPtr, pageIndex As Integer) As IntPtr
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FPDF_ClosePage(page As IntPtr)
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDF_GetPageBoundingBox(page As IntPtr, ByRef rect As FS_RECTF) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFBitmap_CreateEx(width As Integer, height As Integer, format As Integer, firstScan As IntPtr, stride As Integer) As IntPtr
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFBitmap_FillRect(bitmap As IntPtr, left As Integer, top As Integer, width As Integer, height As Integer, color As ULong) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FPDFBitmap_Destroy(bitmap As IntPtr)
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FPDF_RenderPageBitmap(bitmap As IntPtr, page As IntPtr, startX As Integer, startY As Integer, sizeX As Integer, sizeY As Integer, rotate As Integer, flags As Integer)
        End Sub
    End Class

End Namespace
