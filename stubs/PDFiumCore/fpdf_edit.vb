' Stands in for the PDFiumCore NuGet package (class fpdf_edit: pdfium's public/fpdf_edit.h), which
' no registry serves here. Own P/Invoke declarations into libpdfium.so, only the functions
' PdfiumRenderer calls. pdfium's "unsigned long" is 64-bit on Linux, hence ULong.
Imports System.Runtime.InteropServices

Namespace PDFiumCore

    Public NotInheritable Class fpdf_edit
        Private Const PdfiumLib As String = "pdfium"

        ''' <summary>
        ''' Only the text, path and form object types get constants here; FPDFPageObj_GetType can
        ''' also return pdfium's unknown (0), image (3) and shading (4) types, which this stub
        ''' leaves unnamed.
        ''' </summary>
        Public Const FPDF_PAGEOBJ_TEXT As Integer = 1
        Public Const FPDF_PAGEOBJ_PATH As Integer = 2
        Public Const FPDF_PAGEOBJ_FORM As Integer = 5
        ''' <summary>
        ''' pdfium also defines FPDF_SEGMENT_UNKNOWN as -1, which FPDFPathSegment_GetType returns
        ''' for a null segment; this stub declares no constant for it.
        ''' </summary>
        Public Const FPDF_SEGMENT_LINETO As Integer = 0
        Public Const FPDF_SEGMENT_BEZIERTO As Integer = 1
        Public Const FPDF_SEGMENT_MOVETO As Integer = 2

        Private Sub New()
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPage_GetRotation(page As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPage_CountObjects(page As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPage_GetObject(page As IntPtr, index As Integer) As IntPtr
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPage_RemoveObject(page As IntPtr, pageObject As IntPtr) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Sub FPDFPageObj_Destroy(pageObject As IntPtr)
        End Sub

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPageObj_GetType(pageObject As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPageObj_GetMatrix(pageObject As IntPtr, ByRef matrix As FS_MATRIX) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPageObj_CountMarks(pageObject As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPageObj_GetMark(pageObject As IntPtr, index As ULong) As IntPtr
        End Function

        ''' <summary>buffer receives UTF-16LE with a closing NUL; buflen and outBuflen are in bytes.</summary>
        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPageObjMark_GetName(mark As IntPtr, buffer As Byte(), buflen As ULong, ByRef outBuflen As ULong) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPageObjMark_GetParamStringValue(mark As IntPtr, <MarshalAs(UnmanagedType.LPStr)> key As String, buffer As Byte(), buflen As ULong, ByRef outBuflen As ULong) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPath_CountSegments(path As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPath_GetPathSegment(path As IntPtr, index As Integer) As IntPtr
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPathSegment_GetPoint(segment As IntPtr, ByRef x As Single, ByRef y As Single) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPathSegment_GetType(segment As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFPathSegment_GetClose(segment As IntPtr) As Boolean
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFFormObj_CountObjects(formObject As IntPtr) As Integer
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFFormObj_GetObject(formObject As IntPtr, index As ULong) As IntPtr
        End Function

        <DllImport(PdfiumLib, CallingConvention:=CallingConvention.Cdecl)>
        Public Shared Function FPDFFormObj_RemoveObject(formObject As IntPtr, pageObject As IntPtr) As Boolean
        End Function
    End Class

End Namespace
