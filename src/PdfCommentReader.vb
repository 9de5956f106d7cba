' Reads every page annotation of a PDF file with iTextSharp and turns each into a
' PdfAnnotationComment keyed by zero-based page index and annotation index. ReadComments first
' walks all pages, recording each annotation, its object number, and any reply (IRT) or popup
' (Parent) link. It then keeps as top-level results only the annotations that are neither replies
' nor popups. Replies are folded into their thread root's Replies list through FindRoot, and popup
' keys are added to the RelatedKeys of their parent's root. GetText, ToByte and ParsePdfDate
' normalise text, colour components and PDF date strings along the way.
Imports System.Text
Imports iTextSharp.text.pdf

''' <summary>
''' String fields default to empty and Created defaults to Date.MinValue, so absent PDF entries
''' never leave Nothing; Replies and RelatedKeys are filled only on top-level comments.
''' </summary>
Public Class PdfAnnotationComment
    ''' <summary>
    ''' Built by MakeKey from the page index and annotation index, and also used as the dictionary
    ''' key in ReadComments.
    ''' </summary>
    Public Property Key As String = ""
    Public Property PageIndex As Integer
    Public Property AnnotationIndex As Integer
    Public Property Subtype As String = ""
    Public Property Author As String = ""
    Public Property Created As Date = Date.MinValue
    Public Property Contents As String = ""
    ''' <summary>
    ''' Stored in PDF units with X and Y at the smaller corner and non-negative sizes; it stays
    ''' empty when Rect is missing or has fewer than four entries.
    ''' </summary>
    Public Property PdfRect As RectangleF
    Public Property Replies As New List(Of CommentReply)
    Public Property RelatedKeys As New List(Of String)
    ''' <summary>
    ''' Set when the annotation has the VBPDFNOTE entry, has flag bit 2 set, or has a subtype listed
    ''' in HiddenSubtypes.
    ''' </summary>
    Public Property IsInternal As Boolean
    Public Property NoteColor As Color = Color.Empty
    Public Property IconName As String = ""
    ''' <summary>
    ''' Raw QuadPoints values in file order; non-numeric entries are skipped, so the count need not
    ''' be a multiple of eight.
    ''' </summary>
    Public Property QuadPoints As New List(Of Single)
    ''' <summary>
    ''' The three JSON strings are copied unparsed from custom dictionary entries and stay empty
    ''' when those entries are absent.
    ''' </summary>
    Public Property QuataviaStampJson As String = ""
    Public Property QuataviaDimensionJson As String = ""
    Public Property QuataviaMeasureJson As String = ""
End Class

Friend Module PdfCommentReader
    Private ReadOnly NameIRT As New PdfName("IRT")
    Private ReadOnly NameRT As New PdfName("RT")
    Private ReadOnly NameGroup As New PdfName("Group")
    Private ReadOnly NameT As New PdfName("T")
    Private ReadOnly NameM As New PdfName("M")
    Private ReadOnly NameCreationDate As New PdfName("CreationDate")
    Private ReadOnly NameContents As New PdfName("Contents")
    Private ReadOnly NameSubtype As New PdfName("Subtype")
    Private ReadOnly NameParent As New PdfName("Parent")
    Private ReadOnly NameAnnots As New PdfName("Annots")
    Private ReadOnly NameRect As New PdfName("Rect")
    Private ReadOnly NameF As New PdfName("F")
    Private ReadOnly NameQuataviaMetadata As New PdfName("VBPDFNOTE")
    Private ReadOnly NameC As New PdfName("C")
    Private ReadOnly NameName As New PdfName("Name")
    Private ReadOnly NameQuadPoints As New PdfName("QuadPoints")
    Private ReadOnly NameQuataviaStamp As New PdfName("QuataViaStamp")
    Private ReadOnly NameQuataviaDim As New PdfName("QuataViaDim")
    Private ReadOnly NameQuataviaMeas As New PdfName("QuataViaMeas")
    ''' <summary>
    ''' Compared ordinally after the leading slash is stripped, so the case must match exactly.
    ''' </summary>
    Private ReadOnly HiddenSubtypes As New HashSet(Of String)(StringComparer.Ordinal) From {
        "Link", "Widget", "Popup", "PrinterMark", "TrapNet", "Watermark", "3D", "Screen",
        "Movie", "Sound", "RichMedia", "Redact"}

    ''' <summary>
    ''' Invariant formatting keeps keys such as 2|15 identical under any thread culture, so they
    ''' match when looked up later.
    ''' </summary>
    Public Function MakeKey(pageIndex As Integer, annotationIndex As Integer) As String
        Return pageIndex.ToString(Globalization.CultureInfo.InvariantCulture) & "|" &
               annotationIndex.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Public Function ReadComments(pdfPath As String) As Dictionary(Of String, PdfAnnotationComment)
        Dim result As New Dictionary(Of String, PdfAnnotationComment)(StringComparer.Ordinal)
        Dim reader As PdfReader = Nothing
        Try
            reader = New PdfReader(pdfPath)
            ' IRT and Parent name their targets by object number, and this map turns those numbers
            ' back into keys; annotations stored inline in the array get no entry, so nothing can
            ' point at them.
            Dim refToKey As New Dictionary(Of Integer, String)
            Dim allComments As New Dictionary(Of String, PdfAnnotationComment)(StringComparer.Ordinal)
            ' Appearing in either of these two maps is what keeps an annotation out of the
            ' top-level result.
            Dim replyParentRef As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            Dim popupParentRef As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            ' Keeps page-then-array order, so results and replies are added in document order.
            Dim keysInOrder As New List(Of String)
            Dim pageCount = reader.NumberOfPages
            ' iTextSharp pages are 1-based while keys are 0-based, so the annotations on page 1
            ' get keys 0|n.
            For pageNumber = 1 To pageCount
                Dim page = reader.GetPageN(pageNumber)
                Dim annots = page.GetAsArray(NameAnnots)
                If annots Is Nothing Then Continue For
                For index = 0 To annots.Size - 1
                    Dim entry = annots(index)
                    ' GetPdfObject resolves both indirect and inline entries; non-dictionaries are
                    ' skipped, but keys still use the raw array position.
                    Dim dict = TryCast(PdfReader.GetPdfObject(entry), PdfDictionary)
                    If dict Is Nothing Then Continue For
                    Dim key = MakeKey(pageNumber - 1, index)
                    Dim reference = TryCast(entry, PdfIndirectReference)
                    If reference IsNot Nothing Then refToKey(reference.Number) = key
                    Dim subtypeName = dict.GetAsName(NameSubtype)
                    ' Subtype names print with a leading slash, which is trimmed so they compare
                    ' with plain strings such as Popup; the modification date M is tried first.
                    Dim comment As New PdfAnnotationComment With {
                        .Key = key,
                        .PageIndex = pageNumber - 1,
                        .AnnotationIndex = index,
                        .Subtype = If(subtypeName Is Nothing, "", subtypeName.ToString().TrimStart("/"c)),
                        .Author = GetText(dict, NameT),
                        .Contents = GetText(dict, NameContents),
                        .Created = ParsePdfDate(GetText(dict, NameM))
                    }
                    ' ParsePdfDate returns MinValue both when M is missing and when it cannot be
                    ' parsed, so either case falls back to CreationDate.
                    If comment.Created = Date.MinValue Then comment.Created = ParsePdfDate(GetText(dict, NameCreationDate))
                    Dim flags = dict.GetAsNumber(NameF)
                    ' For example, F = 6 gives 6 And 2 = 2, so the annotation counts as internal.
                    comment.IsInternal = dict.Get(NameQuataviaMetadata) IsNot Nothing OrElse
                                         (flags IsNot Nothing AndAlso (flags.IntValue And 2) <> 0) OrElse
                                         HiddenSubtypes.Contains(comment.Subtype)
                    Dim colorArray = dict.GetAsArray(NameC)
                    ' Only the first three components are read; if a conversion throws, the empty
                    ' Catch leaves NoteColor as Color.Empty.
                    If colorArray IsNot Nothing AndAlso colorArray.Size >= 3 Then
                        Try
                            comment.NoteColor = Color.FromArgb(
                                ToByte(colorArray.GetAsNumber(0)),
                                ToByte(colorArray.GetAsNumber(1)),
                                ToByte(colorArray.GetAsNumber(2)))
                        Catch
                        End Try
                    End If
                    Dim stampJson = dict.GetAsString(NameQuataviaStamp)
                    If stampJson IsNot Nothing Then comment.QuataviaStampJson = stampJson.ToUnicodeString()
                    Dim dimJson = dict.GetAsString(NameQuataviaDim)
                    If dimJson IsNot Nothing Then comment.QuataviaDimensionJson = dimJson.ToUnicodeString()
                    Dim measJson = dict.GetAsString(NameQuataviaMeas)
                    If measJson IsNot Nothing Then comment.QuataviaMeasureJson = measJson.ToUnicodeString()
                    Dim quadArray = dict.GetAsArray(NameQuadPoints)
                    If quadArray IsNot Nothing Then
                        For quadIndex = 0 To quadArray.Size - 1
                            Dim quadNumber = quadArray.GetAsNumber(quadIndex)
                            If quadNumber IsNot Nothing Then comment.QuadPoints.Add(quadNumber.FloatValue)
                        Next
                    End If
                    Dim nameToken = dict.GetAsName(NameName)
                    If nameToken IsNot Nothing Then comment.IconName = nameToken.ToString().TrimStart("/"c)
                    Dim rectArray = dict.GetAsArray(NameRect)
                    If rectArray IsNot Nothing AndAlso rectArray.Size >= 4 Then
                        Dim x1 = rectArray.GetAsNumber(0).FloatValue
                        Dim y1 = rectArray.GetAsNumber(1).FloatValue
                        Dim x2 = rectArray.GetAsNumber(2).FloatValue
                        Dim y2 = rectArray.GetAsNumber(3).FloatValue
                        ' Rect corners may come in any order. For example, [100 200 50 150] gives
                        ' X=50, Y=150, W=50, H=50.
                        comment.PdfRect = New RectangleF(
                            Math.Min(x1, x2),
                            Math.Min(y1, y2),
                            Math.Abs(x2 - x1),
                            Math.Abs(y2 - y1))
                    End If
                    ' Only an indirect IRT counts, because the target is resolved by object
                    ' number. An RT of Group keeps the annotation top-level rather than treating
                    ' it as a reply.
                    Dim replyToReference = TryCast(dict.Get(NameIRT), PdfIndirectReference)
                    Dim replyRelation = dict.GetAsName(NameRT)
                    If replyToReference IsNot Nothing Then
                        If replyRelation Is Nothing OrElse Not NameGroup.Equals(replyRelation) Then
                            replyParentRef(key) = replyToReference.Number
                        End If
                    End If
                    ' Popups are tracked by their Parent so they can be excluded from the result
                    ' and listed on the owning thread's RelatedKeys.
                    If comment.Subtype = "Popup" Then
                        Dim popupParent = TryCast(dict.Get(NameParent), PdfIndirectReference)
                        If popupParent IsNot Nothing Then popupParentRef(key) = popupParent.Number
                    End If
                    allComments(key) = comment
                    keysInOrder.Add(key)
                Next
            Next
            For Each key In keysInOrder
                If Not replyParentRef.ContainsKey(key) AndAlso Not popupParentRef.ContainsKey(key) Then result(key) = allComments(key)
            Next
            ' A reply whose chain breaks, or ends at an annotation missing from result (a popup,
            ' for example), is dropped silently.
            For Each key In keysInOrder
                If Not replyParentRef.ContainsKey(key) Then Continue For
                Dim rootKey = FindRoot(key, replyParentRef, refToKey)
                Dim rootComment As PdfAnnotationComment = Nothing
                If rootKey Is Nothing OrElse Not result.TryGetValue(rootKey, rootComment) Then Continue For
                Dim sourceComment = allComments(key)
                ' A reply with no date takes its root's date, so it sorts beside the root instead
                ' of at MinValue.
                rootComment.Replies.Add(New CommentReply With {
                    .Author = sourceComment.Author,
                    .Created = If(sourceComment.Created = Date.MinValue, rootComment.Created, sourceComment.Created),
                    .Text = sourceComment.Contents
                })
                ' Nested replies are collected here as well, so RelatedKeys names every raw
                ' annotation in the thread.
                rootComment.RelatedKeys.Add(key)
            Next
            For Each c In result.Values
                ' Replies are ordered by time rather than by file position; List.Sort is unstable,
                ' so replies with equal times may swap.
                c.Replies.Sort(Function(a, b) a.Created.CompareTo(b.Created))
            Next
            ' A popup whose parent is itself a reply is attached to that reply's thread root; a
            ' parent that cannot be resolved is skipped.
            For Each popupEntry In popupParentRef
                Dim parentKey As String = Nothing
                If Not refToKey.TryGetValue(popupEntry.Value, parentKey) Then Continue For
                Dim parentRoot = parentKey
                If replyParentRef.ContainsKey(parentKey) Then parentRoot = FindRoot(parentKey, replyParentRef, refToKey)
                Dim target As PdfAnnotationComment = Nothing
                If parentRoot IsNot Nothing AndAlso result.TryGetValue(parentRoot, target) Then target.RelatedKeys.Add(popupEntry.Key)
            Next
        Finally
            If reader IsNot Nothing Then
                Try
                    ' Errors from Close are swallowed so they neither hide an exception from the
                    ' Try body nor discard a finished result.
                    reader.Close()
                Catch
                End Try
            End If
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Follows IRT links from key until it reaches an annotation that is not a reply and returns
    ''' that key, or Nothing if a link names an object with no key. The guard stops a cycle after
    ''' 100 steps; the key it then returns is still a reply, so it is not found in result.
    ''' </summary>
    Private Function FindRoot(key As String, replyParentRef As Dictionary(Of String, Integer), keyByRef As Dictionary(Of Integer, String)) As String
        Dim current = key
        Dim guard = 0
        While replyParentRef.ContainsKey(current) AndAlso guard < 100
            Dim parent As String = Nothing
            If Not keyByRef.TryGetValue(replyParentRef(current), parent) Then Return Nothing
            current = parent
            guard += 1
        End While
        Return current
    End Function

    ''' <summary>
    ''' Clamps to 0–1 before scaling. For example, 0.5 gives CInt(127.5) = 128 under banker's
    ''' rounding, 1.2 gives 255, and a missing number gives 0.
    ''' </summary>
    Private Function ToByte(number As PdfNumber) As Integer
        If number Is Nothing Then Return 0
        Return CInt(Math.Max(0.0F, Math.Min(1.0F, number.FloatValue)) * 255.0F)
    End Function

    Private Function GetText(dict As PdfDictionary, name As PdfName) As String
        ' Indirect values are resolved before the cast, and non-string values give empty. CRLF and
        ' bare CR are first collapsed to LF and only then expanded to Environment.NewLine, so CRLF
        ' is not doubled.
        Dim text = TryCast(PdfReader.GetPdfObject(dict.Get(name)), PdfString)
        If text Is Nothing Then Return ""
        Return text.ToUnicodeString().Replace(vbCrLf, vbLf).Replace(vbCr, vbLf).Replace(vbLf, Environment.NewLine)
    End Function

    ''' <summary>
    ''' Accepts an optional D: prefix, up to 14 digits, and an optional Z or signed offset; fewer
    ''' than four leading digits, or any invalid field, gives Date.MinValue.
    ''' </summary>
    Public Function ParsePdfDate(text As String) As Date
        If String.IsNullOrWhiteSpace(text) Then Return Date.MinValue
        Dim trimmed = text.Trim()
        If trimmed.StartsWith("D:", StringComparison.Ordinal) Then trimmed = trimmed.Substring(2)
        Dim digits = New StringBuilder()
        Dim position = 0
        ' When the loop ends, position points at the first character after the digits, which the
        ' offset check below reads.
        While position < trimmed.Length AndAlso Char.IsDigit(trimmed(position)) AndAlso digits.Length < 14
            digits.Append(trimmed(position))
            position += 1
        End While
        If digits.Length < 4 Then Return Date.MinValue
        ' Missing fields are zero-padded, so a four-digit year alone gets ten zeros; month and day
        ' are then raised from 0 to 1, while hour, minute and second stay 0.
        Dim value = digits.ToString().PadRight(14, "0"c)
        Try
            Dim year = Integer.Parse(value.Substring(0, 4), Globalization.CultureInfo.InvariantCulture)
            Dim month = Math.Max(1, Integer.Parse(value.Substring(4, 2), Globalization.CultureInfo.InvariantCulture))
            Dim day = Math.Max(1, Integer.Parse(value.Substring(6, 2), Globalization.CultureInfo.InvariantCulture))
            Dim hour = Integer.Parse(value.Substring(8, 2), Globalization.CultureInfo.InvariantCulture)
            Dim minute = Integer.Parse(value.Substring(10, 2), Globalization.CultureInfo.InvariantCulture)
            Dim second = Integer.Parse(value.Substring(12, 2), Globalization.CultureInfo.InvariantCulture)
            ' Seconds are capped at 59, so a value of 60 still parses; an invalid month or day,
            ' such as 13, throws and is caught below.
            Dim localTime As New Date(year, month, day, hour, minute, Math.Min(59, second), DateTimeKind.Unspecified)
            Dim offset = TimeSpan.Zero
            Dim hasOffset = False
            If position < trimmed.Length Then
                Select Case trimmed(position)
                    Case "Z"c : hasOffset = True
                    Case "+"c, "-"c
                        ' All digits after the sign are gathered regardless of separators, so
                        ' +05'30' yields 0530, giving 5 hours 30 minutes.
                        Dim offsetText As String = New String(trimmed.Substring(position + 1).Where(Function(c) Char.IsDigit(c)).ToArray())
                        If offsetText.Length >= 2 Then
                            Dim offsetHours = Integer.Parse(offsetText.Substring(0, 2),
                                                            Globalization.CultureInfo.InvariantCulture)
                            Dim offsetMinutes = If(offsetText.Length >= 4,
                               Integer.Parse(offsetText.Substring(2, 2),
                                             Globalization.CultureInfo.InvariantCulture), 0)
                            ' Offsets outside the range DateTimeOffset accepts make the
                            ' constructor below throw, which the Catch turns into MinValue.
                            offset = New TimeSpan(offsetHours, offsetMinutes, 0)
                            If trimmed(position) = "-"c Then offset = offset.Negate()
                            hasOffset = True
                        End If
                End Select
            End If
            ' With Z or an offset, the time is converted to the machine's local time; without one,
            ' it is returned as written with Kind Unspecified.
            If hasOffset Then Return New DateTimeOffset(localTime, offset).LocalDateTime
            Return localTime
        Catch
            Return Date.MinValue
        End Try
    End Function
End Module
