' Stands in for Windows.Media.Ocr (WinRT): OcrEngine recognizes text with Debian's tesseract
' command (TSV output) and returns its words, grouped into lines, with boxes in image pixels.
' The recognizer languages are the tesseract language packs installed (tesseract --list-langs).
Imports System.Diagnostics
Imports System.Globalization
Imports System.IO
Imports Windows.Foundation
Imports Windows.Globalization
Imports Windows.Graphics.Imaging

Namespace Windows.Media.Ocr

    Public NotInheritable Class OcrEngine

        Private ReadOnly _code As String

        Private Sub New(language As Language, code As String)
            RecognizerLanguage = language
            _code = code
        End Sub

        Public ReadOnly Property RecognizerLanguage As Language

        Public Shared ReadOnly Property MaxImageDimension As UInteger = 10000UI

        Public Shared ReadOnly Property AvailableRecognizerLanguages As IReadOnlyList(Of Language)
            Get
                ' Each read starts the tesseract command, and if it is not installed Process.Start
                ' throws, whereas WinRT only lists the installed OCR languages.
                Return InstalledLanguages().Select(Function(l) l.Item2).ToList()
            End Get
        End Property

        Public Shared Function TryCreateFromLanguage(language As Language) As OcrEngine
            If language Is Nothing Then Return Nothing
            Dim match = InstalledLanguages().FirstOrDefault(Function(l) String.Equals(l.Item2.LanguageTag, language.LanguageTag, StringComparison.OrdinalIgnoreCase))
            If match Is Nothing Then Return Nothing
            Return New OcrEngine(match.Item2, match.Item1)
        End Function

        Public Shared Function TryCreateFromUserProfileLanguages() As OcrEngine
            ' Only the current UI culture's language is tried, while WinRT goes through the user's
            ' whole list of profile languages and takes the first one it can recognize.
            Dim code = CultureInfo.CurrentUICulture.ThreeLetterISOLanguageName
            Dim match = InstalledLanguages().FirstOrDefault(Function(l) l.Item1 = code)
            If match Is Nothing Then Return Nothing
            Return New OcrEngine(match.Item2, match.Item1)
        End Function

        Public Function RecognizeAsync(bitmap As SoftwareBitmap) As IAsyncOperation(Of OcrResult)
            Return New TaskAsyncOperation(Of OcrResult)(Task.Run(Function() Recognize(bitmap.Bitmap)))
        End Function

        Private Function Recognize(image As System.Drawing.Bitmap) As OcrResult
            Dim png = Path.Combine(Path.GetTempPath(), "ocr-" & Guid.NewGuid().ToString("N") & ".png")
            Try
                image.Save(png, System.Drawing.Imaging.ImageFormat.Png)
                Dim tsv = RunTesseract(png, "stdout", "-l", _code, "tsv")
                Return ParseTsv(tsv)
            Finally
                File.Delete(png)
            End Try
        End Function

        ''' <summary>
        ''' TSV columns: level page_num block_num par_num line_num word_num left top width height
        ''' conf text. Level 5 rows are words; a line is a (block, paragraph, line) number triple.
        ''' </summary>
        Private Shared Function ParseTsv(tsv As String) As OcrResult
            Dim lines As New List(Of OcrLine)()
            Dim lineKey As String = Nothing
            For Each row In tsv.Split({ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Skip(1)
                Dim f = row.TrimEnd(ControlChars.Cr).Split(ControlChars.Tab)
                If f.Length < 12 OrElse f(0) <> "5" OrElse String.IsNullOrWhiteSpace(f(11)) Then Continue For
                Dim key = f(2) & "." & f(3) & "." & f(4)
                If key <> lineKey Then
                    lines.Add(New OcrLine())
                    lineKey = key
                End If
                Dim n = Function(i As Integer) Double.Parse(f(i), CultureInfo.InvariantCulture)
                lines(lines.Count - 1).WordList.Add(New OcrWord(f(11), New Rect(n(6), n(7), n(8), n(9))))
            Next
            Return New OcrResult(lines)
        End Function

        ''' <summary>Installed tesseract language codes (eng, nld, ...) with their language (en-US, nl-NL, ...).</summary>
        Private Shared Function InstalledLanguages() As List(Of Tuple(Of String, Language))
            Dim result As New List(Of Tuple(Of String, Language))()
            ' The first line is the heading "List of available languages in ...".
            For Each code In RunTesseract("--list-langs").Split({ControlChars.Lf, ControlChars.Cr}, StringSplitOptions.RemoveEmptyEntries).Skip(1)
                Dim neutral = CultureInfo.GetCultures(CultureTypes.NeutralCultures).FirstOrDefault(Function(c) c.Name <> "" AndAlso c.ThreeLetterISOLanguageName = code.Trim())
                ' Scripts and helpers such as osd and equ are no languages.
                If neutral Is Nothing Then Continue For
                result.Add(Tuple.Create(code.Trim(), New Language(CultureInfo.CreateSpecificCulture(neutral.Name).Name)))
            Next
            Return result
        End Function

        Private Shared Function RunTesseract(ParamArray arguments As String()) As String
            Dim info As New ProcessStartInfo("tesseract", String.Join(" ", arguments.Select(Function(a) """" & a & """"))) With {
                .UseShellExecute = False,
                .RedirectStandardOutput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True
            }
            Using p = Process.Start(info)
                Dim errorText = p.StandardError.ReadToEndAsync()
                Dim output = p.StandardOutput.ReadToEnd()
                p.WaitForExit()
                If p.ExitCode <> 0 Then Throw New InvalidOperationException("tesseract: " & errorText.Result.Trim())
                Return output
            End Using
        End Function

    End Class

    Public NotInheritable Class OcrResult
        Friend Sub New(lines As List(Of OcrLine))
            Me.Lines = lines
        End Sub

        Public ReadOnly Property Lines As IReadOnlyList(Of OcrLine)
    End Class

    Public NotInheritable Class OcrLine
        Friend ReadOnly WordList As New List(Of OcrWord)()

        Public ReadOnly Property Words As IReadOnlyList(Of OcrWord)
            Get
                Return WordList
            End Get
        End Property
    End Class

    Public NotInheritable Class OcrWord
        Friend Sub New(text As String, boundingRect As Rect)
            Me.Text = text
            Me.BoundingRect = boundingRect
        End Sub

        Public ReadOnly Property Text As String
        Public ReadOnly Property BoundingRect As Rect
    End Class

End Namespace
