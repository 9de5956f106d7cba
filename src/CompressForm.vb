' Dialog in which the user picks one of three compression levels, exposing the matching limits to
' the caller. The constructor localises the texts and stacks a size label, the three radio buttons
' and a hint in a top-down panel. It then wraps that panel with the shared dialog layout helpers.
' Pressing the action button closes the form with DialogResult.OK. The caller then reads MaxPixels
' and JpegQuality, both derived from whichever radio button is checked.
Imports System.Windows.Forms

''' <summary>
''' Kwaliteitskeuze voor het verkleinen van het PDF-bestand: de gebruiker kiest
''' hoe sterk foto's en scans worden gecomprimeerd (tekst/vectoren blijven scherp).
''' </summary>
Public Class CompressForm

    ''' <summary>Grootste toegestane pixeldimensie van gecomprimeerde afbeeldingen.</summary>
    Public ReadOnly Property MaxPixels As Integer
        Get
            ' Medium is the fallback: with rbMedium checked, or none of the buttons checked, the
            ' limit is 1700 pixels.
            If rbHigh.Checked Then Return 2600
            If rbSmall.Checked Then Return 1100
            Return 1700
        End Get
    End Property

    ''' <summary>JPEG-kwaliteit (0..100) voor gecomprimeerde afbeeldingen.</summary>
    Public ReadOnly Property JpegQuality As Long
        Get
            ' Same three-way choice as MaxPixels. For example, rbSmall gives 55, while medium or
            ' no selection gives 70.
            If rbHigh.Checked Then Return 85
            If rbSmall.Checked Then Return 55
            Return 70
        End Get
    End Property

    Public Sub New(currentSize As Long, Optional baseFont As Font = Nothing)
        ' The font is replaced first so that the spacing and the hint width below are computed
        ' from the supplied font.
        If baseFont IsNot Nothing Then Font = baseFont
        Text = Localization.Pick("Reduce File Size", "PDF verkleinen")

        ' Spacing scales with the font. A font height of 15 gives 15 \ 3 = 5, while small fonts
        ' are held at a minimum of 4.
        Dim pad As Integer = Math.Max(4, Font.Height \ 3)

        DialogStyle.SetupDialogWindow(Me)

        ' --- Keuzeknoppen (hoge kwaliteit, gemiddeld, zo klein mogelijk) ---
        rbHigh.Text = Localization.Pick("High quality (printing)", "Hoge kwaliteit (afdrukken)")
        rbMedium.Text = Localization.Pick("Medium (screen and e-mail) - recommended", "Gemiddeld (scherm en e-mail) - aanbevolen")
        rbSmall.Text = Localization.Pick("Smallest file (images less sharp)", "Zo klein mogelijk (afbeeldingen minder scherp)")
        ' Medium is preselected, so confirming without a change yields 1700 pixels and quality 70.
        rbMedium.Checked = True

        Dim choices = New FlowLayoutPanel With {
            .FlowDirection = FlowDirection.TopDown,
            .AutoSize = True,
            .WrapContents = False
        }
        choices.Controls.Add(New Label With {
            .AutoSize = True, .Text = Localization.Pick("Current size: ", "Huidige grootte: ") & FormatSize(currentSize),
            .Margin = New Padding(0, 0, 0, pad * 2)
        })
        For Each rb In {rbHigh, rbMedium, rbSmall}
            rb.AutoSize = True
            rb.Margin = New Padding(0, 0, 0, pad)
            choices.Controls.Add(rb)
        Next
        ' MaximumSize caps the hint at 28 font heights wide. A height of 0 leaves the height free,
        ' so long text wraps instead of widening the dialog.
        choices.Controls.Add(New Label With {
            .AutoSize = True,
            .MaximumSize = New Drawing.Size(Font.Height * 28, 0),
            .ForeColor = Drawing.Color.FromArgb(100, 100, 100),
            .Text = Localization.Pick("Large photos and scans are made smaller; text and drawing lines stay sharp. The file on disk only changes when you save.", "Grote foto's en scans worden kleiner gemaakt; tekst en tekenlijnen blijven scherp. Het bestand verandert pas als u opslaat."),
            .Margin = New Padding(0, pad * 2, 0, 0)
        })

        btnAction.Text = Localization.Pick("Reduce", "Verkleinen")
        AddHandler btnAction.Click, Sub()
                                        DialogResult = DialogResult.OK
                                        Close()
                                    End Sub

        Controls.Add(DialogStyle.CreateRoot(DialogStyle.CreateContent(choices, pad),
                                            DialogStyle.CreateFooter(Me, btnAction, btnCancel, pad)))
        ' Enter triggers the action button and Escape the cancel button.
        AcceptButton = btnAction
        CancelButton = btnCancel
    End Sub

    ''' <summary>Toon een grootte in MB (vanaf ongeveer 1 MB) of kB.</summary>
    Public Shared Function FormatSize(bytes As Long) As String
        ' 1048576 bytes is one mebibyte. For example, 2621440 bytes is shown with one decimal as
        ' 2.5 MB.
        If bytes >= 1048576 Then
            Return (bytes / 1048576.0).ToString("0.0") & " MB"
        End If
        ' Integer division rounds down to whole kilobytes, and Math.Max shows anything under 1024
        ' bytes, including 0, as 1 kB. For example, 5000 bytes gives 5000 \ 1024 = 4 kB.
        Return Math.Max(1, bytes \ 1024).ToString() & " kB"
    End Function

End Class
