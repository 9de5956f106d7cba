' Reads the interactive form fields of a PDF with iTextSharp. ReadFields opens the file, visits
' each page's Annots array in order, skips non-widget and hidden annotations, and hands each
' widget to ReadWidget. ReadWidget climbs the Parent chain to collect inherited name, type, flags,
' value, appearance string and options. It builds one PdfFormField per dotted full name, shared
' through the byName dictionary, and adds a PdfFormWidget whose rectangle the caller's toVisual
' delegate converts. The other helpers turn PDF objects and #-escaped names into strings and take
' the font size out of the DA string.
Imports System.Globalization
Imports System.Text
Imports System.Text.RegularExpressions
Imports iTextSharp.text.pdf

Module PdfFormReader

    ''' <summary>
    ''' These are field-flag (Ff) bit masks as 1-based PDF bit positions: 1 is bit 1, 4096 is bit
    ''' 13, 8192 is bit 14, 32768 is bit 16, 65536 is bit 17 and 131072 is bit 18. ANNOT_HIDDEN is
    ''' bit 2 of the annotation F entry.
    ''' </summary>
    Private Const FF_READ_ONLY As Integer = 1
    Private Const FF_MULTILINE As Integer = 4096
    Private Const FF_PASSWORD As Integer = 8192
    Private Const FF_RADIO As Integer = 32768
    Private Const FF_PUSHBUTTON As Integer = 65536
    Private Const FF_COMBO As Integer = 131072
    Private Const ANNOT_HIDDEN As Integer = 2

    Private ReadOnly NameAcroForm As New PdfName("AcroForm")
    Private ReadOnly NameAnnots As New PdfName("Annots")
    Private ReadOnly NameSubtype As New PdfName("Subtype")
    Private ReadOnly NameWidget As New PdfName("Widget")
    Private ReadOnly NameF As New PdfName("F")
    Private ReadOnly NameT As New PdfName("T")
    Private ReadOnly NameFT As New PdfName("FT")
    Private ReadOnly NameFf As New PdfName("Ff")
    Private ReadOnly NameV As New PdfName("V")
    Private ReadOnly NameDA As New PdfName("DA")
    Private ReadOnly NameOpt As New PdfName("Opt")
    Private ReadOnly NameMaxLen As New PdfName("MaxLen")
    Private ReadOnly NameQ As New PdfName("Q")
    Private ReadOnly NameParent As New PdfName("Parent")
    Private ReadOnly NameRect As New PdfName("Rect")
    Private ReadOnly NameAP As New PdfName("AP")
    Private ReadOnly NameN As New PdfName("N")
    Private ReadOnly NameAS As New PdfName("AS")
    Private ReadOnly NameTx As New PdfName("Tx")
    Private ReadOnly NameBtn As New PdfName("Btn")
    Private ReadOnly NameCh As New PdfName("Ch")

    ''' <summary>
    ''' Returns an empty list when the catalog has no AcroForm. Errors from opening the file are not
    ''' caught and reach the caller. toVisual receives the zero-based page index and the PDF
    ''' rectangle as minX, minY, maxX, maxY.
    ''' </summary>
    Public Function ReadFields(pdfPath As String, toVisual As Func(Of Integer, Single, Single, Single, Single, RectangleF)) As List(Of PdfFormField)
        Dim result As New List(Of PdfFormField)()
        ' Keys are compared ordinally and kept across all pages, so widgets with the same full
        ' name on any page merge into one field.
        Dim byName As New Dictionary(Of String, PdfFormField)(StringComparer.Ordinal)
        Dim reader As PdfReader = Nothing

        Try
            reader = New PdfReader(pdfPath)
            Dim catalog As PdfDictionary = reader.Catalog
            If catalog Is Nothing OrElse catalog.GetAsDict(NameAcroForm) Is Nothing Then
                Return result
            End If

            ' Counts widgets in page order, then Annots order. A widget that ReadWidget skips by
            ' returning early still uses a number, so tab indexes can have gaps.
            Dim tabIndex As Integer = 0
            For pageNumber As Integer = 1 To reader.NumberOfPages
                Dim annots As PdfArray = reader.GetPageN(pageNumber).GetAsArray(NameAnnots)
                If annots Is Nothing Then Continue For

                For index As Integer = 0 To annots.Size - 1
                    ' GetPdfObject resolves indirect references. Entries that are not dictionaries
                    ' are ignored.
                    Dim widget As PdfDictionary = TryCast(PdfReader.GetPdfObject(annots(index)), PdfDictionary)
                    If widget Is Nothing Then Continue For
                    If Not NameWidget.Equals(widget.GetAsName(NameSubtype)) Then Continue For

                    Dim flags As PdfNumber = widget.GetAsNumber(NameF)
                    If flags IsNot Nothing AndAlso (flags.IntValue And ANNOT_HIDDEN) <> 0 Then Continue For

                    Try
                        ReadWidget(widget, pageNumber - 1, toVisual, byName, result, tabIndex)
                        ' Only reached when ReadWidget did not throw, so a failing widget takes no
                        ' tab index.
                        tabIndex += 1
                    Catch
                        ' Ett skadat fält ska inte hindra läsningen av de andra.
                    End Try
                Next
            Next
        Finally
            If reader IsNot Nothing Then
                Try
                    reader.Close()
                Catch
                End Try
            End If
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Adds or extends a field in result for one widget. A field can be added even when its widget
    ''' is later dropped for a missing or tiny rectangle.
    ''' </summary>
    Private Sub ReadWidget(widget As PdfDictionary,
                           pageIndex As Integer,
                           toVisual As Func(Of Integer, Single, Single, Single, Single, RectangleF),
                           byName As Dictionary(Of String, PdfFormField),
                           result As List(Of PdfFormField),
                           tabIndex As Integer)

        Dim nameParts As New List(Of String)()
        Dim fieldTypeName As PdfName = Nothing
        Dim fieldFlags As PdfNumber = Nothing
        Dim valueObject As PdfObject = Nothing
        Dim defaultAppearance As PdfString = Nothing
        Dim optionArray As PdfArray = Nothing
        Dim maxLenObject As PdfNumber = Nothing
        Dim quadding As PdfNumber = Nothing

        ' Fältnamn, typ och flaggor ärvs nedåt i fältträdet.
        Dim current As PdfDictionary = widget
        ' The 64-level limit stops the walk on a cyclic Parent chain, which would otherwise loop
        ' forever.
        Dim depth As Integer = 0
        Do While current IsNot Nothing AndAlso depth < 64
            Dim partialName As PdfString = current.GetAsString(NameT)
            ' Inserting at the front puts ancestor names first. For example, widget T "a" under a
            ' parent with T "group" gives "group.a".
            If partialName IsNot Nothing Then nameParts.Insert(0, partialName.ToUnicodeString())
            ' Each inherited entry is taken from the nearest dictionary that has it, so the
            ' widget's own value wins over an ancestor's.
            If fieldTypeName Is Nothing Then fieldTypeName = current.GetAsName(NameFT)
            If fieldFlags Is Nothing Then fieldFlags = current.GetAsNumber(NameFf)
            If valueObject Is Nothing Then valueObject = PdfReader.GetPdfObject(current.Get(NameV))
            If defaultAppearance Is Nothing Then defaultAppearance = current.GetAsString(NameDA)
            If optionArray Is Nothing Then optionArray = current.GetAsArray(NameOpt)
            If maxLenObject Is Nothing Then maxLenObject = current.GetAsNumber(NameMaxLen)
            If quadding Is Nothing Then quadding = current.GetAsNumber(NameQ)
            current = current.GetAsDict(NameParent)
            depth += 1
        Loop

        If nameParts.Count = 0 OrElse fieldTypeName Is Nothing Then Return

        Dim flags As Integer = If(fieldFlags Is Nothing, 0, fieldFlags.IntValue)
        Dim type As PdfFormFieldType
        If NameTx.Equals(fieldTypeName) Then
            type = PdfFormFieldType.Text
        ElseIf NameBtn.Equals(fieldTypeName) Then
            ' Push buttons hold no value and are not returned.
            If (flags And FF_PUSHBUTTON) <> 0 Then Return
            type = If((flags And FF_RADIO) <> 0, PdfFormFieldType.Radio, PdfFormFieldType.CheckBox)
        ElseIf NameCh.Equals(fieldTypeName) Then
            type = If((flags And FF_COMBO) <> 0, PdfFormFieldType.Combo, PdfFormFieldType.List)
        Else
            Return
        End If

        Dim fullName As String = String.Join(".", nameParts)

        Dim field As PdfFormField = Nothing
        ' Only the first widget seen for a name sets type, flags, value and options; later widgets
        ' with that name just add another PdfFormWidget. MaxLength is clamped to at least 0 and
        ' Alignment to 0..2, so Q=5 gives 2. FontSize is 0 when DA has no size.
        If Not byName.TryGetValue(fullName, field) Then
            field = New PdfFormField() With {
                .Name = fullName,
                .FieldType = type,
                .IsReadOnly = (flags And FF_READ_ONLY) <> 0,
                .IsMultiline = type = PdfFormFieldType.Text AndAlso (flags And FF_MULTILINE) <> 0,
                .IsPassword = type = PdfFormFieldType.Text AndAlso (flags And FF_PASSWORD) <> 0,
                .MaxLength = If(maxLenObject Is Nothing, 0, Math.Max(0, maxLenObject.IntValue)),
                .FontSize = ParseFontSize(defaultAppearance),
                .Alignment = If(quadding Is Nothing, 0, Math.Max(0, Math.Min(2, quadding.IntValue)))
            }

            Dim value As String = ObjectToValue(valueObject)
            ' En kryssruta eller radioknapp utan värde behandlas som "Off".
            If type = PdfFormFieldType.CheckBox OrElse type = PdfFormFieldType.Radio Then
                If value = "" Then value = "Off"
            End If
            field.Value = value
            ' Value and OriginalValue start equal.
            field.OriginalValue = value

            If optionArray IsNot Nothing Then ReadOptions(optionArray, field)

            byName(fullName) = field
            result.Add(field)
        End If

        ' Varje widget är ett fält i sig eller en del av en grupp.
        Dim rect As PdfArray = widget.GetAsArray(NameRect)
        If rect Is Nothing OrElse rect.Size < 4 Then Return
        Dim x1 As Single = rect.GetAsNumber(0).FloatValue
        Dim y1 As Single = rect.GetAsNumber(1).FloatValue
        Dim x2 As Single = rect.GetAsNumber(2).FloatValue
        Dim y2 As Single = rect.GetAsNumber(3).FloatValue
        ' Corners are normalized before conversion. For example, Rect [200 700 100 650] is passed
        ' as 100, 650, 200, 700.
        Dim rectVisual As RectangleF = toVisual(pageIndex, Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(x1, x2), Math.Max(y1, y2))
        ' En osynlig widget kan ibland ha en noll-rektangel.
        If rectVisual.Width < 1.0! OrElse rectVisual.Height < 1.0! Then Return

        Dim item As New PdfFormWidget() With {
            .Field = field,
            .PageIndex = pageIndex,
            .VisualRect = rectVisual,
            .TabIndex = tabIndex
        }
        Dim appearance As PdfDictionary = widget.GetAsDict(NameAP)
        ' True only when AP exists and has a normal (N) entry.
        item.HasAppearance = appearance IsNot Nothing AndAlso appearance.Get(NameN) IsNot Nothing
        If type = PdfFormFieldType.CheckBox OrElse type = PdfFormFieldType.Radio Then
            item.OnState = GetOnState(appearance)
            ' Falls back to "Yes" when AP gives no on-state name.
            If item.OnState = "" Then item.OnState = "Yes"
            ' Om en kryssruta saknar värde men widgetens synliga läge (AS) är på-läget,
            ' används det läget som fältets värde.
            If field.Value = "Off" Then
                Dim state As PdfName = widget.GetAsName(NameAS)
                ' Only check boxes take their value from AS; radio buttons stay "Off". For
                ' example, with no V, AS /Yes and OnState "Yes", Value becomes "Yes".
                If state IsNot Nothing AndAlso DecodeName(state) = item.OnState AndAlso type = PdfFormFieldType.CheckBox Then
                    field.Value = item.OnState
                    field.OriginalValue = item.OnState
                End If
            End If
        End If
        ' A widget is added even when the field already existed, so one field can have several
        ' widgets.
        field.Widgets.Add(item)
    End Sub

    ' Hämtar namnet på på-läget ur appearance-dictionaryts N-post.
    Private Function GetOnState(appearance As PdfDictionary) As String
        ' Returns "" when there is no AP or N is a stream.
        If appearance Is Nothing Then Return ""
        Dim normal As PdfDictionary = TryCast(PdfReader.GetPdfObject(appearance.Get(NameN)), PdfDictionary)
        ' Ett kryssrutefält ska ha ett N-dictionary med flera tillstånd (Off och On).
        ' En N-ström (stream) gäller hela fältet och anger inga tillstånd.
        If normal Is Nothing OrElse TypeOf normal Is PdfStream Then Return ""
        ' Returns the first non-"Off" key the enumeration yields; if N has several on-states, only
        ' one is used.
        For Each state As PdfName In normal.Keys
            Dim text As String = DecodeName(state)
            If Not String.Equals(text, "Off", StringComparison.Ordinal) Then Return text
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Each Opt entry is either an [export, display] array or a single value used as both. For
    ''' example, [(a) (Apple)] gives "a"/"Apple", and (Pear) gives "Pear"/"Pear".
    ''' </summary>
    Private Sub ReadOptions(optionArray As PdfArray, field As PdfFormField)
        For index As Integer = 0 To optionArray.Size - 1
            Dim optionObject As PdfObject = PdfReader.GetPdfObject(optionArray(index))
            Dim pair As PdfArray = TryCast(optionObject, PdfArray)
            If pair IsNot Nothing AndAlso pair.Size >= 2 Then
                field.Options.Add(New PdfFormOption() With {
                    .ExportValue = ObjectToValue(PdfReader.GetPdfObject(pair(0))),
                    .DisplayText = ObjectToValue(PdfReader.GetPdfObject(pair(1)))
                })
            Else
                Dim text As String = ObjectToValue(optionObject)
                field.Options.Add(New PdfFormOption() With {.ExportValue = text, .DisplayText = text})
            End If
        Next
    End Sub

    ''' <summary>
    ''' Strings are decoded as Unicode and names through DecodeName. For arrays only the first
    ''' element counts, so a multi-valued V yields its first value. An empty array gives "", and
    ''' anything else, such as a number, uses ToString.
    ''' </summary>
    Private Function ObjectToValue(value As PdfObject) As String
        If value Is Nothing Then Return ""
        Dim text As PdfString = TryCast(value, PdfString)
        If text IsNot Nothing Then Return text.ToUnicodeString()
        Dim nameValue As PdfName = TryCast(value, PdfName)
        If nameValue IsNot Nothing Then Return DecodeName(nameValue)
        Dim first As PdfArray = TryCast(value, PdfArray)
        If first IsNot Nothing Then
            If first.Size = 0 Then Return ""
            Return ObjectToValue(PdfReader.GetPdfObject(first(0)))
        End If
        Return value.ToString()
    End Function

    ''' <summary>
    ''' Strips the leading slash and turns #xx hex escapes into bytes. For example, "/Caf#C3#A9"
    ''' gives bytes 43 61 66 C3 A9, which read as "Café".
    ''' </summary>
    Public Function DecodeName(name As PdfName) As String
        Dim raw As String = name.ToString()
        If raw.StartsWith("/", StringComparison.Ordinal) Then raw = raw.Substring(1)
        If raw.IndexOf("#"c) < 0 Then Return raw

        Dim bytes As New List(Of Byte)()
        Dim index As Integer = 0
        Do While index < raw.Length
            Dim number As Integer
            ' A '#' needs two following characters that parse as hex. Otherwise, as in a trailing
            ' "#4" or in "#zz", the '#' is kept as a literal byte.
            If raw(index) = "#"c AndAlso index + 2 <= raw.Length - 1 AndAlso Integer.TryParse(raw.Substring(index + 1, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture, number) Then
                bytes.Add(CByte(number))
                index += 3
            Else
                ' Characters above 255 keep only their low 8 bits.
                bytes.Add(CByte(AscW(raw(index)) And 255))
                index += 1
            End If
        Loop

        Dim data As Byte() = bytes.ToArray()
        Try
            ' throwOnInvalidBytes is True, so bytes that are not valid UTF-8 throw and fall back
            ' to ISO-8859-1 (code page 28591), which maps every byte.
            Return New UTF8Encoding(False, True).GetString(data)
        Catch
            Return Encoding.GetEncoding(28591).GetString(data)
        End Try
    End Function

    ''' <summary>
    ''' Takes the first number directly followed by Tf. For example, "/Helv 12 Tf 0 g" gives 12. It
    ''' returns 0 when DA is missing or has no match. The regex has no sign, so "-3 Tf" matches as
    ''' 3.
    ''' </summary>
    Private Function ParseFontSize(defaultAppearance As PdfString) As Single
        If defaultAppearance Is Nothing Then Return 0.0!
        Dim match As Match = Regex.Match(defaultAppearance.ToUnicodeString(), "([0-9]*\.?[0-9]+)\s+Tf")
        If Not match.Success Then Return 0.0!
        Dim value As Single
        If Single.TryParse(match.Groups(1).Value, NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Return Math.Max(0.0!, value)
        End If
        Return 0.0!
    End Function

End Module
