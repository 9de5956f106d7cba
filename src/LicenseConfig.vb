''' <summary>
''' These are Consts, so each value is compiled into the code that uses it.
''' </summary>
Module LicenseConfig

    ' -----------------------------------------------------------------------
    '  commerciele settings. Pas dit aan wanneer je een echt launch makereert
    ' -----------------------------------------------------------------------

    ' Aantal dagen dat ik mijn software wil laten in bundeling met een trial licensie
    Public Const TrialDays As Integer = 14

    ' Website url om de licensie te vekoopen, redirect naar deze url.
    Public Const BuyLicenseUrl As String = ""

    ' Ondersteuning e-mailadres voor gebruik in licentieberichten.
    Public Const SupportEmail As String = ""

End Module
