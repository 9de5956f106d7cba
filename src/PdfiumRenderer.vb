Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports PDFiumCore

''' <summary>
''' IPdfRenderer over the native pdfium library. The document is read into memory on Open, so a
''' later overwrite of the file does not disturb it. Coordinates handed out are in editor space:
''' top-left origin, +Y down, points, page rotation applied (see PageGeometry).
''' </summary>
Public Class PdfiumRenderer
    Implements IPdfRenderer

    ' pdfium is not thread-safe, not even across documents: every native call of every instance
    ' runs under this one lock (the viewer renders on a worker thread while others use pdfium).
    Private Shared ReadOnly PdfiumLock As New Object()
    Private Shared _libraryReady As Boolean

    Private _document As IntPtr = IntPtr.Zero
    ' The file's bytes, pinned for as long as pdfium reads from them.
    Private _data As GCHandle
    Private _pageCount As Integer
    Private _lastErrorCode As Long
    ' Form fields (widgets) are not drawn by FPDF_RenderPageBitmap; FPDF_FFLDraw draws them through
    ' this form environment. Its FPDF_FORMFILLINFO (version 1, no callbacks) is zeroed memory
    ' that lives as long as the environment.
    Private _form As IntPtr = IntPtr.Zero
    Private _formInfo As IntPtr = IntPtr.Zero

    Public Function Open(filePath As String) As Boolean Implements IPdfRenderer.Open
        SyncLock PdfiumLock
            CloseDocument()
            _document = LoadDocument(filePath, Nothing, _data, _lastErrorCode)
            If _document = IntPtr.Zero Then Return False
            _pageCount = fpdfview.FPDF_GetPageCount(_document)
            _formInfo = Marshal.AllocHGlobal(512)
            Marshal.Copy(New Byte(511) {}, 0, _formInfo, 512)
            Marshal.WriteInt32(_formInfo, 0, 1)
            _form = fpdf_formfill.FPDFDOC_InitFormFillEnvironment(_document, _formInfo)
            Return True
        End SyncLock
    End Function

    Public Sub Close() Implements IPdfRenderer.Close
        SyncLock PdfiumLock
            CloseDocument()
        End SyncLock
    End Sub

    Public ReadOnly Property IsOpen As Boolean Implements IPdfRenderer.IsOpen
        Get
            Return _document <> IntPtr.Zero
        End Get
    End Property

    Public ReadOnly Property PageCount As Integer Implements IPdfRenderer.PageCount
        Get
            Return _pageCount
        End Get
    End Property

    ''' <summary>pdfium's error code (2 file, 3 format, 4 password, 5 security) of the last failed Open.</summary>
    Public ReadOnly Property LastErrorCode As Long
        Get
            Return _lastErrorCode
        End Get
    End Property

    Public Function GetPageSize(pageIndex As Integer) As SizeF Implements IPdfRenderer.GetPageSize
        SyncLock PdfiumLock
            RequireOpen()
            Dim size As FS_SIZEF
            If Not fpdfview.FPDF_GetPageSizeByIndexF(_document, pageIndex, size) Then Throw New ArgumentOutOfRangeException(NameOf(pageIndex))
            Return New SizeF(size.Width, size.Height)
        End SyncLock
    End Function

    Public Function RenderPage(pageIndex As Integer, zoomFactor As Single) As Bitmap Implements IPdfRenderer.RenderPage
        Dim full = PagePixels(pageIndex, zoomFactor)
        Return Render(pageIndex, full, full.Size, fpdfview.FPDF_ANNOT, False)
    End Function

    ''' <summary>One tile: region is in pixels of the page at zoom, clipped to the page edge.</summary>
    Public Function RenderPageRegion(pageIndex As Integer, zoom As Single, region As Rectangle) As Bitmap
        Dim full = PagePixels(pageIndex, zoom)
        Dim area = Rectangle.Intersect(region, full)
        If area.Width <= 0 OrElse area.Height <= 0 Then Return Nothing
        Return Render(pageIndex, area, full.Size, fpdfview.FPDF_ANNOT, False)
    End Function

    ''' <summary>The page graphics without text objects and annotations; the document stays unchanged.</summary>
    Public Function RenderPageWithoutText(pageIndex As Integer, zoom As Single) As Bitmap
        Dim full = PagePixels(pageIndex, zoom)
        Return Render(pageIndex, full, full.Size, 0, True)
    End Function

    Public Function GetPageCharacters(pageIndex As Integer) As List(Of PdfTextChar)
        Dim result As New List(Of PdfTextChar)()
        SyncLock PdfiumLock
            Dim page = LoadPage(pageIndex)
            Dim textPage = fpdf_text.FPDFText_LoadPage(page)
            Try
                Dim box As FS_RECTF, rotation As Integer
                ReadPageFrame(page, box, rotation)
                Dim nameBuffer(255) As Byte
                For i As Integer = 0 To fpdf_text.FPDFText_CountChars(textPage) - 1
                    Dim ch As New PdfTextChar() With {
                        .Code = fpdf_text.FPDFText_GetUnicode(textPage, i),
                        .FontSize = CSng(fpdf_text.FPDFText_GetFontSize(textPage, i)),
                        .FontWeight = fpdf_text.FPDFText_GetFontWeight(textPage, i)}
                    Dim r As FS_RECTF
                    If fpdf_text.FPDFText_GetLooseCharBox(textPage, i, r) Then
                        ch.Box = ToEditorRect(box, rotation, r.Left, r.Bottom, r.Right, r.Top)
                    End If
                    Dim x, y As Double
                    If fpdf_text.FPDFText_GetCharOrigin(textPage, i, x, y) Then
                        Dim origin = ToEditorPoint(box, rotation, CSng(x), CSng(y))
                        ch.OriginX = origin.X
                        ch.BaselineY = origin.Y
                    End If
                    Dim cr, cg, cb, ca As UInteger
                    If fpdf_text.FPDFText_GetFillColor(textPage, i, cr, cg, cb, ca) Then
                        ch.TextColor = Color.FromArgb(CInt(ca), CInt(cr), CInt(cg), CInt(cb))
                    End If
                    Dim flags As Integer
                    Dim length = CInt(fpdf_text.FPDFText_GetFontInfo(textPage, i, nameBuffer, CULng(nameBuffer.Length), flags))
                    If length > 1 AndAlso length <= nameBuffer.Length Then
                        Dim name = System.Text.Encoding.UTF8.GetString(nameBuffer, 0, length - 1)
                        ' A subset font is named "ABCDEF+Name"; the tag is no part of the font name.
                        If name.Length > 7 AndAlso name(6) = "+"c Then name = name.Substring(7)
                        ch.FontName = name
                        ch.Italic = (flags And &H40) <> 0
                    End If
                    result.Add(ch)
                Next
            Finally
                If textPage <> IntPtr.Zero Then fpdf_text.FPDFText_ClosePage(textPage)
                fpdfview.FPDF_ClosePage(page)
            End Try
        End SyncLock
        Return result
    End Function

    ''' <summary>
    ''' Vector segments of the page in editor space for SnapIndex: {x1, y1, x2, y2} for a straight
    ''' segment, {x1, y1, x2, y2, four points on the curve} for a Bézier curve. Paths in an
    ''' optional-content layer whose NormalizeLayerName key is in hiddenLayerKeys are skipped.
    ''' </summary>
    Public Function GetPageLineSegments(pageIndex As Integer, maxSegments As Integer, hiddenLayerKeys As HashSet(Of String)) As List(Of Single())
        Dim result As New List(Of Single())()
        SyncLock PdfiumLock
            Dim page = LoadPage(pageIndex)
            Try
                Dim box As FS_RECTF, rotation As Integer
                ReadPageFrame(page, box, rotation)
                Dim identity As New FS_MATRIX With {.A = 1, .D = 1}
                Dim objects As New List(Of IntPtr)()
                For i As Integer = 0 To fpdf_edit.FPDFPage_CountObjects(page) - 1
                    objects.Add(fpdf_edit.FPDFPage_GetObject(page, i))
                Next
                CollectSegments(objects, identity, box, rotation, maxSegments, hiddenLayerKeys, result)
            Finally
                fpdfview.FPDF_ClosePage(page)
            End Try
        End SyncLock
        Return result
    End Function

    ''' <summary>The key by which layer names from iText and from pdfium are matched.</summary>
    Public Shared Function NormalizeLayerName(name As String) As String
        If name Is Nothing Then Return ""
        Return String.Join(" ", name.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries))
    End Function

    ''' <summary>A PDF user-space rectangle of the page to an editor rectangle (crop box origin and rotation applied).</summary>
    Public Function PageRectToVisual(pageIndex As Integer, left As Single, bottom As Single, right As Single, top As Single) As RectangleF
        SyncLock PdfiumLock
            Dim page = LoadPage(pageIndex)
            Try
                Dim box As FS_RECTF, rotation As Integer
                ReadPageFrame(page, box, rotation)
                Return ToEditorRect(box, rotation, left, bottom, right, top)
            Finally
                fpdfview.FPDF_ClosePage(page)
            End Try
        End SyncLock
    End Function

    ''' <summary>The same conversion as PageRectToVisual; PdfFormReader passes (minX, minY, maxX, maxY).</summary>
    Public Function PageToViewRect(pageIndex As Integer, left As Single, top As Single, height As Single, width As Single) As RectangleF
        Return PageRectToVisual(pageIndex, left, top, height, width)
    End Function

    ''' <summary>
    ''' Opens and closes the file with password (Nothing = none). False: errorCode holds pdfium's
    ''' error (4 = password needed). True: permissions (4294967295 with the owner password),
    ''' userPermissions (the /P bits) and revision (-1 when not encrypted).
    ''' </summary>
    Public Shared Function ProbeSecurity(path As String, password As String, ByRef permissions As Long, ByRef userPermissions As Long, ByRef revision As Integer, ByRef errorCode As Long) As Boolean
        SyncLock PdfiumLock
            Dim data As GCHandle
            Dim document = LoadDocument(path, password, data, errorCode)
            If document = IntPtr.Zero Then Return False
            ' pdfium clears the two reserved low bits of a standard handler's permissions, also
            ' when the owner password unlocked them all; callers know full access as 4294967295.
            Dim granted = fpdfview.FPDF_GetDocPermissions(document)
            permissions = If(granted = &HFFFFFFFCUL, 4294967295L, CLng(granted))
            userPermissions = CLng(fpdfview.FPDF_GetDocUserPermissions(document))
            revision = fpdfview.FPDF_GetSecurityHandlerRevision(document)
            fpdfview.FPDF_CloseDocument(document)
            data.Free()
            Return True
        End SyncLock
    End Function

    ''' <summary>Writes target as a copy of source without its encryption.</summary>
    Public Shared Function SaveDecryptedCopy(source As String, password As String, target As String, ByRef errorCode As Long) As Boolean
        SyncLock PdfiumLock
            Dim data As GCHandle
            Dim document = LoadDocument(source, password, data, errorCode)
            If document = IntPtr.Zero Then Return False
            Try
                Using output As New IO.FileStream(target, IO.FileMode.Create, IO.FileAccess.Write)
                    Dim buffer(0) As Byte
                    Dim writer As New FPDF_FILEWRITE With {.Version = 1}
                    writer.WriteBlock = Function(self As IntPtr, block As IntPtr, size As ULong) As Integer
                                            ' No exception may cross back into pdfium.
                                            Try
                                                If buffer.Length < CLng(size) Then ReDim buffer(CInt(size) - 1)
                                                Marshal.Copy(block, buffer, 0, CInt(size))
                                                output.Write(buffer, 0, CInt(size))
                                                Return 1
                                            Catch
                                                Return 0
                                            End Try
                                        End Function
                    Dim saved = fpdf_save.FPDF_SaveAsCopy(document, writer, fpdf_save.FPDF_REMOVE_SECURITY)
                    GC.KeepAlive(writer.WriteBlock)
                    If saved Then Return True
                    errorCode = 1 ' FPDF_ERR_UNKNOWN
                    Return False
                End Using
            Finally
                fpdfview.FPDF_CloseDocument(document)
                data.Free()
            End Try
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Close()
    End Sub

    ' ───────────────────────── under PdfiumLock ─────────────────────────

    ''' <summary>Reads the file into a pinned array and loads it; Zero with errorCode on failure.</summary>
    Private Shared Function LoadDocument(path As String, password As String, ByRef data As GCHandle, ByRef errorCode As Long) As IntPtr
        If Not _libraryReady Then
            fpdfview.FPDF_InitLibrary()
            _libraryReady = True
        End If
        Dim bytes As Byte()
        Try
            bytes = IO.File.ReadAllBytes(path)
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
            errorCode = 2 ' FPDF_ERR_FILE
            Return IntPtr.Zero
        End Try
        data = GCHandle.Alloc(bytes, GCHandleType.Pinned)
        Dim document = fpdfview.FPDF_LoadMemDocument64(data.AddrOfPinnedObject(), New UIntPtr(CULng(bytes.LongLength)), password)
        If document = IntPtr.Zero Then
            errorCode = CLng(fpdfview.FPDF_GetLastError())
            data.Free()
        Else
            errorCode = 0
        End If
        Return document
    End Function

    Private Sub CloseDocument()
        If _form <> IntPtr.Zero Then fpdf_formfill.FPDFDOC_ExitFormFillEnvironment(_form)
        _form = IntPtr.Zero
        If _formInfo <> IntPtr.Zero Then Marshal.FreeHGlobal(_formInfo)
        _formInfo = IntPtr.Zero
        If _document <> IntPtr.Zero Then fpdfview.FPDF_CloseDocument(_document)
        _document = IntPtr.Zero
        _pageCount = 0
        If _data.IsAllocated Then _data.Free()
    End Sub

    Private Sub RequireOpen()
        If _document = IntPtr.Zero Then Throw New InvalidOperationException("No PDF document is open.")
    End Sub

    Private Function LoadPage(pageIndex As Integer) As IntPtr
        RequireOpen()
        Dim page = fpdfview.FPDF_LoadPage(_document, pageIndex)
        If page = IntPtr.Zero Then Throw New ArgumentOutOfRangeException(NameOf(pageIndex))
        Return page
    End Function

    ''' <summary>The whole page at zoom in pixels, rounded as ContinuousPdfViewer does.</summary>
    Private Function PagePixels(pageIndex As Integer, zoom As Single) As Rectangle
        Dim size = GetPageSize(pageIndex)
        Return New Rectangle(0, 0, Math.Max(1, CInt(size.Width * zoom)), Math.Max(1, CInt(size.Height * zoom)))
    End Function

    ''' <summary>Renders area (pixels of the page drawn at pageSize) on white into a new bitmap.</summary>
    Private Function Render(pageIndex As Integer, area As Rectangle, pageSize As Size, flags As Integer, withoutText As Boolean) As Bitmap
        SyncLock PdfiumLock
            Dim page = LoadPage(pageIndex)
            Try
                ' Removed objects live only in this loaded page; it is closed without regenerating
                ' its content, so the document stays as it was.
                If withoutText Then RemoveTextObjects(page, False)
                Dim bmp As New Bitmap(area.Width, area.Height, PixelFormat.Format32bppArgb)
                Dim bits = bmp.LockBits(New Rectangle(0, 0, area.Width, area.Height), ImageLockMode.ReadWrite, PixelFormat.Format32bppArgb)
                Try
                    Dim target = fpdfview.FPDFBitmap_CreateEx(area.Width, area.Height, fpdfview.FPDFBitmap_BGRA, bits.Scan0, bits.Stride)
                    fpdfview.FPDFBitmap_FillRect(target, 0, 0, area.Width, area.Height, &HFFFFFFFFUL)
                    fpdfview.FPDF_RenderPageBitmap(target, page, -area.X, -area.Y, pageSize.Width, pageSize.Height, 0, flags)
                    If _form <> IntPtr.Zero AndAlso (flags And fpdfview.FPDF_ANNOT) <> 0 Then
                        fpdf_formfill.FORM_OnAfterLoadPage(page, _form)
                        fpdf_formfill.FPDF_FFLDraw(_form, target, page, -area.X, -area.Y, pageSize.Width, pageSize.Height, 0, flags)
                        fpdf_formfill.FORM_OnBeforeClosePage(page, _form)
                    End If
                    fpdfview.FPDFBitmap_Destroy(target)
                Finally
                    bmp.UnlockBits(bits)
                End Try
                Return bmp
            Finally
                fpdfview.FPDF_ClosePage(page)
            End Try
        End SyncLock
    End Function

    ''' <summary>Removes (and frees) every text object of a page or form object, form objects included.</summary>
    Private Shared Sub RemoveTextObjects(container As IntPtr, isForm As Boolean)
        Dim count = If(isForm, fpdf_edit.FPDFFormObj_CountObjects(container), fpdf_edit.FPDFPage_CountObjects(container))
        For i As Integer = count - 1 To 0 Step -1
            Dim obj = If(isForm, fpdf_edit.FPDFFormObj_GetObject(container, CULng(i)), fpdf_edit.FPDFPage_GetObject(container, i))
            Select Case fpdf_edit.FPDFPageObj_GetType(obj)
                Case fpdf_edit.FPDF_PAGEOBJ_TEXT
                    If If(isForm, fpdf_edit.FPDFFormObj_RemoveObject(container, obj), fpdf_edit.FPDFPage_RemoveObject(container, obj)) Then
                        fpdf_edit.FPDFPageObj_Destroy(obj)
                    End If
                Case fpdf_edit.FPDF_PAGEOBJ_FORM
                    RemoveTextObjects(obj, True)
            End Select
        Next
    End Sub

    Private Shared Sub ReadPageFrame(page As IntPtr, ByRef box As FS_RECTF, ByRef rotation As Integer)
        ' The bounding box is the crop box within the media box: the area pdfium renders.
        fpdfview.FPDF_GetPageBoundingBox(page, box)
        rotation = fpdf_edit.FPDFPage_GetRotation(page) * 90
    End Sub

    Private Shared Function ToEditorRect(box As FS_RECTF, rotation As Integer, left As Single, bottom As Single, right As Single, top As Single) As RectangleF
        Return PageGeometry.PdfRectToEditorRect(left - box.Left, bottom - box.Bottom, right - box.Left, top - box.Bottom,
                                                rotation, box.Right - box.Left, box.Top - box.Bottom)
    End Function

    Private Shared Function ToEditorPoint(box As FS_RECTF, rotation As Integer, x As Single, y As Single) As PointF
        Dim width = box.Right - box.Left, height = box.Top - box.Bottom
        Dim visual = PageGeometry.PdfToVisual(x - box.Left, y - box.Bottom, rotation, width, height)
        Return New PointF(visual.X, PageGeometry.VisualYToEditorY(visual.Y, width, height, rotation))
    End Function

    Private Shared Sub CollectSegments(objects As List(Of IntPtr), parent As FS_MATRIX, box As FS_RECTF, rotation As Integer,
                                       maxSegments As Integer, hiddenLayerKeys As HashSet(Of String), result As List(Of Single()))
        For Each obj In objects
            If result.Count >= maxSegments Then Return
            Dim kind = fpdf_edit.FPDFPageObj_GetType(obj)
            If kind <> fpdf_edit.FPDF_PAGEOBJ_PATH AndAlso kind <> fpdf_edit.FPDF_PAGEOBJ_FORM Then Continue For
            If hiddenLayerKeys IsNot Nothing AndAlso IsInHiddenLayer(obj, hiddenLayerKeys) Then Continue For
            Dim own As FS_MATRIX
            If Not fpdf_edit.FPDFPageObj_GetMatrix(obj, own) Then Continue For
            Dim m = Multiply(own, parent)
            If kind = fpdf_edit.FPDF_PAGEOBJ_FORM Then
                Dim children As New List(Of IntPtr)()
                For i As Integer = 0 To fpdf_edit.FPDFFormObj_CountObjects(obj) - 1
                    children.Add(fpdf_edit.FPDFFormObj_GetObject(obj, CULng(i)))
                Next
                CollectSegments(children, m, box, rotation, maxSegments, hiddenLayerKeys, result)
                Continue For
            End If

            Dim current, start As PointF
            Dim i2 As Integer = 0
            Dim count = fpdf_edit.FPDFPath_CountSegments(obj)
            Dim toEditor = Function(p As PointF) ToEditorPoint(box, rotation, m.A * p.X + m.C * p.Y + m.E, m.B * p.X + m.D * p.Y + m.F)
            While i2 < count AndAlso result.Count < maxSegments
                Dim segment = fpdf_edit.FPDFPath_GetPathSegment(obj, i2)
                Dim p = SegmentPoint(segment)
                Select Case fpdf_edit.FPDFPathSegment_GetType(segment)
                    Case fpdf_edit.FPDF_SEGMENT_MOVETO
                        current = p : start = p
                    Case fpdf_edit.FPDF_SEGMENT_LINETO
                        AddLine(result, toEditor(current), toEditor(p))
                        current = p
                    Case fpdf_edit.FPDF_SEGMENT_BEZIERTO
                        ' A curve is three BEZIERTO segments: two control points and the end point.
                        If i2 + 2 >= count Then Exit While
                        Dim c2 = SegmentPoint(fpdf_edit.FPDFPath_GetPathSegment(obj, i2 + 1))
                        segment = fpdf_edit.FPDFPath_GetPathSegment(obj, i2 + 2)
                        Dim e = SegmentPoint(segment)
                        Dim a = toEditor(current), b = toEditor(e)
                        Dim s As New List(Of Single) From {a.X, a.Y, b.X, b.Y}
                        For k As Integer = 1 To 4
                            Dim t = k / 5.0F, u = 1 - t
                            Dim q As New PointF(u * u * u * current.X + 3 * u * u * t * p.X + 3 * u * t * t * c2.X + t * t * t * e.X,
                                                u * u * u * current.Y + 3 * u * u * t * p.Y + 3 * u * t * t * c2.Y + t * t * t * e.Y)
                            Dim v = toEditor(q)
                            s.Add(v.X) : s.Add(v.Y)
                        Next
                        result.Add(s.ToArray())
                        current = e
                        i2 += 2
                End Select
                If fpdf_edit.FPDFPathSegment_GetClose(segment) Then
                    If current <> start Then AddLine(result, toEditor(current), toEditor(start))
                    current = start
                End If
                i2 += 1
            End While
        Next
    End Sub

    Private Shared Function SegmentPoint(segment As IntPtr) As PointF
        Dim x, y As Single
        fpdf_edit.FPDFPathSegment_GetPoint(segment, x, y)
        Return New PointF(x, y)
    End Function

    Private Shared Sub AddLine(result As List(Of Single()), a As PointF, b As PointF)
        If a <> b Then result.Add(New Single() {a.X, a.Y, b.X, b.Y})
    End Sub

    ''' <summary>m1 then m2: the matrix of an object inside a form, followed by the form's own.</summary>
    Private Shared Function Multiply(m1 As FS_MATRIX, m2 As FS_MATRIX) As FS_MATRIX
        Return New FS_MATRIX With {
            .A = m1.A * m2.A + m1.B * m2.C, .B = m1.A * m2.B + m1.B * m2.D,
            .C = m1.C * m2.A + m1.D * m2.C, .D = m1.C * m2.B + m1.D * m2.D,
            .E = m1.E * m2.A + m1.F * m2.C + m2.E, .F = m1.E * m2.B + m1.F * m2.D + m2.F}
    End Function

    ''' <summary>True when a marked-content /OC mark of the object names a hidden layer.</summary>
    Private Shared Function IsInHiddenLayer(obj As IntPtr, hiddenLayerKeys As HashSet(Of String)) As Boolean
        Dim buffer(511) As Byte
        For i As Integer = 0 To fpdf_edit.FPDFPageObj_CountMarks(obj) - 1
            Dim mark = fpdf_edit.FPDFPageObj_GetMark(obj, CULng(i))
            Dim length As ULong
            If Not fpdf_edit.FPDFPageObjMark_GetName(mark, buffer, CULng(buffer.Length), length) Then Continue For
            If Utf16(buffer, length) <> "OC" Then Continue For
            If Not fpdf_edit.FPDFPageObjMark_GetParamStringValue(mark, "Name", buffer, CULng(buffer.Length), length) Then Continue For
            If hiddenLayerKeys.Contains(NormalizeLayerName(Utf16(buffer, length))) Then Return True
        Next
        Return False
    End Function

    ''' <summary>A UTF-16LE string of length bytes with its closing NUL.</summary>
    Private Shared Function Utf16(buffer As Byte(), length As ULong) As String
        Dim n = CInt(Math.Min(CULng(buffer.Length), length))
        Return System.Text.Encoding.Unicode.GetString(buffer, 0, n).TrimEnd(ChrW(0))
    End Function
End Class
