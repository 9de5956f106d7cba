Imports System.Globalization
Imports System.Text

''' <summary>
''' Word-level diff utilities used by the Compare Tool.
''' Extraction turns the per-character stream that pdfium returns into a list
''' of words (text + bounding rect); Compare diffs two word sequences
''' with Myers diff; GroupChanges collapses the raw diff steps into "change
''' items" (runs of deletions and insertions between equal words).
''' </summary>
Public Module TextDiff

    '''<summary>Cap for the Myers O((n+m)^2) diff over a range; beyond it we degrade to replace-all.</summary>
    Private Const MaxEditDistance As Integer = 4000

    ''' <summary>
    ''' Walk the per-character stream for each page and produce words: consecutive
    ''' visible characters form a word, whitespace and other break characters
    ''' end it and are skipped. U+0002 and U+00AD mark a pending hyphen, so a
    ''' following line break joins the two halves instead of ending the word.
    ''' With ignoreCase the Key is lower-cased; the displayed Text keeps its case.
    ''' </summary>
    Public Function ExtractWords(ByVal renderer As PdfiumRenderer, ByVal ignoreCase As Boolean) As List(Of DiffWord)

        Dim result As New List(Of DiffWord)()

        For pageIndex As Integer = 0 To renderer.PageCount - 1
            Dim chars As List(Of PdfTextChar) = renderer.GetPageCharacters(pageIndex)
            Dim cur As New System.Text.StringBuilder()
            Dim box As RectangleF = RectangleF.Empty
            Dim pendingHyphen As Boolean = False

            ' Flushing at every break and again at page end keeps each word on one page, so
            ' PageIndex and Box always describe a single page.
            Dim flush As Action =
                Sub()
                    If cur.Length > 0 Then
                        Dim text As String = cur.ToString()
                        result.Add(New DiffWord() With {.Text = text, .Key = If(ignoreCase, text.ToLower(CultureInfo.CurrentCulture), text), .PageIndex = pageIndex, .Box = box})
                    End If
                    cur.Clear()
                    box = RectangleF.Empty
                End Sub

            For Each ci As PdfTextChar In chars
                Dim u As UInteger = ci.Code
                ' The hyphen marker itself is never appended; the flag only keeps the next line
                ' break from ending the word.
                If u = &HAD OrElse u = &H2 Then
                    pendingHyphen = True
                    Continue For
                End If
                ' A line break after a pending hyphen leaves the flag set, so several breaks in a
                ' row still join: "exam", U+00AD, CR, LF, "ple" yields one word "example".
                If u = &HD OrElse u = &HA Then
                    If Not pendingHyphen Then
                        flush()
                    End If
                    Continue For
                End If
                Select Case u
                    ' A space after a hyphen marker clears the flag and ends the word, so the two
                    ' halves stay separate.
                    Case &H0, &H20, &H9, &HA0, &H2002, &H2003, &H2009
                        pendingHyphen = False
                        flush()
                        Continue For
                End Select

                ' Cleared even when the character's text turns out empty below.
                pendingHyphen = False

                Dim t As String = ci.Text
                If t.Length = 0 Then
                    Continue For
                End If
                cur.Append(t)
                ' Zero-size boxes are skipped. The first real box replaces Empty instead of being
                ' unioned with it, since a union with the empty rectangle would stretch the box to
                ' the origin. A word whose characters all have zero size keeps an empty Box.
                If ci.Box.Width > 0 OrElse ci.Box.Height > 0 Then
                    box = If(box.IsEmpty, ci.Box, RectangleF.Union(box, ci.Box))
                End If
            Next

            flush()
        Next

        Return result

    End Function

    ''' <summary>Compare two word sequences. LCS via Myers (shortest edit script). Steps come out oldIndex-major.</summary>
    Public Function Compare(ByVal oldWords As List(Of DiffWord), ByVal newWords As List(Of DiffWord)) As List(Of DiffStep)

        ' A single shared key table makes token equality plain integer equality
        Dim keyId As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim tokenize As Func(Of List(Of DiffWord), Integer()) =
            Function(list As List(Of DiffWord)) As Integer()
                ' An empty list gives a zero-length array here, because the upper bound is -1.
                Dim arr(list.Count - 1) As Integer
                For i As Integer = 0 To list.Count - 1
                    Dim id As Integer
                    If Not keyId.TryGetValue(list(i).Key, id) Then
                        ' Ids are dense and handed out in first-seen order across both lists, so
                        ' equal keys in old and new text map to the same id.
                        id = keyId.Count
                        keyId(list(i).Key) = id
                    End If
                    arr(i) = id
                Next
                Return arr
            End Function

        Dim a As Integer() = tokenize(oldWords)
        Dim b As Integer() = tokenize(newWords)

        ' Strip the common prefix/suffix first so the cap below measures
        ' the changed region rather than tripping on a couple of edits deep inside
        ' a large document.
        Dim wholeResult As List(Of DiffStep) = DiffRange(a, 0, a.Length, b, 0, b.Length)
        If wholeResult IsNot Nothing Then
            Return wholeResult
        End If

        ' The whole document blew the cap: diff page by page instead, where only
        ' pages that individually blow the cap degrade to replace-all.
        Dim steps As New List(Of DiffStep)

        ' Assumes both lists are ordered by PageIndex, as ExtractWords produces them. Trailing
        ' pages with no words on either side are not visited.
        Dim pageCount As Integer = Math.Max(If(oldWords.Count = 0, 0, oldWords(oldWords.Count - 1).PageIndex + 1), If(newWords.Count = 0, 0, newWords(newWords.Count - 1).PageIndex + 1))
        Dim oi As Integer = 0
        Dim ni As Integer = 0

        For page As Integer = 0 To pageCount - 1
            Dim [on] As Integer = oi
            ' Each page covers the half-open slice [oi, on) of old words. An empty slice on one
            ' side turns the page into pure inserts or pure deletes.
            While [on] < oldWords.Count AndAlso oldWords([on]).PageIndex <= page
                [on] += 1
            End While
            Dim nn As Integer = ni
            While nn < newWords.Count AndAlso newWords(nn).PageIndex <= page
                nn += 1
            End While

            Dim pageResult As List(Of DiffStep) = DiffRange(a, oi, [on], b, ni, nn)
            If pageResult Is Nothing Then
                ' Replace-all puts every delete before every insert, which GroupChanges folds into
                ' a single change for the page.
                For i As Integer = oi To [on] - 1
                    steps.Add(New DiffStep() With {.Op = DiffOp.Delete, .OldIndex = i, .NewIndex = -1})
                Next
                For i As Integer = ni To nn - 1
                    steps.Add(New DiffStep() With {.Op = DiffOp.Insert, .OldIndex = -1, .NewIndex = i})
                Next
            Else
                ' Pages are visited in order and DiffRange returns indices into the whole arrays,
                ' so the combined steps stay ascending.
                steps.AddRange(pageResult)
            End If

            oi = [on]
            ni = nn
        Next

        Return steps
    End Function

    ''' <summary>Strip the common prefix/suffix of a range and run Myers only on the middle. Returns Nothing if the middle exceeds the edit-distance cap.</summary>
    Private Function DiffRange(ByVal a As Integer(), ByVal aStart As Integer, ByVal aEnd As Integer, ByVal b As Integer(), ByVal bStart As Integer, ByVal bEnd As Integer) As List(Of DiffStep)
        Dim steps As New List(Of DiffStep)

        Dim prefix As Integer = 0
        While aStart + prefix < aEnd AndAlso bStart + prefix < bEnd AndAlso a(aStart + prefix) = b(bStart + prefix)
            prefix += 1
        End While
        Dim suffix As Integer = 0
        ' Bounded by the prefix end so prefix and suffix never overlap. For example, old [1,2,3]
        ' and new [1,3] give prefix 1, suffix 1 and a middle of one deletion.
        While aEnd - suffix - 1 >= aStart + prefix AndAlso bEnd - suffix - 1 >= bStart + prefix AndAlso a(aEnd - suffix - 1) = b(bEnd - suffix - 1)
            suffix += 1
        End While

        For i As Integer = 0 To prefix - 1
            steps.Add(New DiffStep() With {.Op = DiffOp.Equal, .OldIndex = aStart + i, .NewIndex = bStart + i})
        Next

        Dim middle As List(Of DiffStep) = Myers(a, aStart + prefix, aEnd - suffix, b, bStart + prefix, bEnd - suffix)
        If middle Is Nothing Then
            Return Nothing
        End If
        steps.AddRange(middle)

        ' Emitted from the lowest index up so the output stays ascending.
        For i As Integer = suffix To 1 Step -1
            steps.Add(New DiffStep() With {.Op = DiffOp.Equal, .OldIndex = aEnd - i, .NewIndex = bEnd - i})
        Next

        Return steps
    End Function

    ''' <summary>Myers' shortest-edit-script backtrace over the half-open sub-ranges. Nothing if the edit distance exceeds the cap</summary>
    Private Function Myers(ByVal a As Integer(), ByVal aStart As Integer, ByVal aEnd As Integer, ByVal b As Integer(), ByVal bStart As Integer, ByVal bEnd As Integer) As List(Of DiffStep)
        Dim n As Integer = aEnd - aStart
        Dim m As Integer = bEnd - bStart
        Dim steps As New List(Of DiffStep)
        ' An empty middle returns an empty list, not Nothing, so identical ranges count as a
        ' success.
        If n = 0 AndAlso m = 0 Then
            Return steps
        End If

        Dim max As Integer = n + m
        ' k runs from -max-1 to max+1, so offset max+1 maps the lowest diagonal to index 0. v
        ' holds the furthest x reached on each diagonal.
        Dim offset As Integer = max + 1
        Dim v(2 * max + 3) As Integer
        Dim trace As New List(Of Integer())

        For d As Integer = 0 To max
            ' d counts inserts plus deletes. Checking it each round bounds the work at roughly
            ' (n+m)·MaxEditDistance.
            If d > MaxEditDistance Then
                Return Nothing
            End If

            ' This snapshot is taken before the round updates v. trace(d) therefore holds round
            ' d-1's endpoints for diagonals -d-1..d+1 at index k+d+1, which Backtrack reads with
            ' offset -d-1.
            Dim step1(2 * d + 2) As Integer
            Array.Copy(v, offset - d - 1, step1, 0, step1.Length)
            trace.Add(step1)

            For k As Integer = -d To d Step 2
                Dim x As Integer
                ' Move down (an insertion) from diagonal k+1, or right (a deletion) from k-1. On a
                ' tie the deletion is taken.
                If k = -d OrElse (k <> d AndAlso v(offset + k - 1) < v(offset + k + 1)) Then
                    x = v(offset + k + 1)
                Else
                    x = v(offset + k - 1) + 1
                End If
                Dim y As Integer = x - k
                While x < n AndAlso y < m AndAlso a(aStart + x) = b(bStart + y)
                    x += 1
                    y += 1
                End While
                v(offset + k) = x

                If x >= n AndAlso y >= m Then
                    Return Backtrack(trace, n, m, aStart, bStart)
                End If
            Next
        Next

        Return Nothing

    End Function

    Private Function Backtrack(ByVal trace As List(Of Integer()), ByVal n As Integer, ByVal m As Integer, ByVal aStart As Integer, ByVal bStart As Integer) As List(Of DiffStep)

        Dim steps As New List(Of DiffStep)
        Dim x As Integer = n
        Dim y As Integer = m

        ' Walks from (n, m) back to the origin, one edit per round, collecting steps in reverse.
        For d As Integer = trace.Count - 1 To 0 Step -1
            Dim v As Integer() = trace(d)
            Dim offset As Integer = -d - 1
            Dim k As Integer = x - y
            Dim prevK As Integer
            If k = -d OrElse (k <> d AndAlso v(k - 1 - offset) < v(k + 1 - offset)) Then
                prevK = k + 1
            Else
                prevK = k - 1
            End If
            ' At d = 0 the snapshot is all zeros, giving the virtual start (0, -1). The loop below
            ' then emits the leading diagonal without adding an edit.
            Dim prevX As Integer = v(prevK - offset)
            Dim prevY As Integer = prevX - prevK

            While x > prevX AndAlso y > prevY
                x -= 1
                y -= 1
                steps.Add(New DiffStep() With {.Op = DiffOp.Equal, .OldIndex = aStart + x, .NewIndex = bStart + y})
            End While

            If d > 0 Then
                ' An unchanged x means this step came down from diagonal k+1.
                If x = prevX Then
                    ' insertion at new index
                    steps.Add(New DiffStep() With {.Op = DiffOp.Insert, .OldIndex = -1, .NewIndex = bStart + y - 1})
                Else
                    ' deletion at old index
                    steps.Add(New DiffStep() With {.Op = DiffOp.Delete, .OldIndex = aStart + x - 1, .NewIndex = -1})
                End If
            End If

            x = prevX
            y = prevY
        Next

        ' Reversed so steps come out in ascending old/new order.
        steps.Reverse()
        Return steps

    End Function

    ''' <summary>
    ''' Collapse the raw steps into change items: consecutive Delete and Insert
    ''' steps between two Equal steps form one change. A pure deletion gets the
    ''' new word of the following Equal step (or, at the end, the last new word
    ''' seen) as its Anchor.
    ''' </summary>
    Public Function GroupChanges(ByVal steps As List(Of DiffStep), ByVal oldWords As List(Of DiffWord), ByVal newWords As List(Of DiffWord)) As List(Of TextChange)

        Dim result As New List(Of TextChange)()
        Dim cur As TextChange = Nothing
        Dim lastNew As Integer = -1

        For Each st As DiffStep In steps
            ' Relies on ascending steps. Any mix of Deletes and Inserts between two Equal steps
            ' lands in one change.
            If st.Op = DiffOp.Equal Then
                If cur IsNot Nothing Then
                    If cur.NewWords.Count = 0 Then
                        ' A pure deletion has no new word of its own, so it is anchored to the
                        ' first equal word after it in the new text.
                        cur.Anchor = newWords(st.NewIndex)
                    End If
                    result.Add(cur)
                    cur = Nothing
                End If
                lastNew = st.NewIndex
            Else
                If cur Is Nothing Then
                    cur = New TextChange()
                End If
                If st.Op = DiffOp.Delete Then
                    cur.OldWords.Add(oldWords(st.OldIndex))
                Else
                    cur.NewWords.Add(newWords(st.NewIndex))
                    ' Also tracked on inserts, so a trailing deletion can still anchor to the last
                    ' new word.
                    lastNew = st.NewIndex
                End If
            End If
        Next

        If cur IsNot Nothing Then
            ' With no new words at all, lastNew stays -1 and the trailing deletion gets no Anchor.
            If cur.NewWords.Count = 0 AndAlso lastNew >= 0 Then
                cur.Anchor = newWords(lastNew)
            End If
            result.Add(cur)
        End If

        Return result
    End Function

End Module
