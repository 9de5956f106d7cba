' Stands in for Windows.Globalization.Language (WinRT): a BCP-47 language tag and its display name.
Imports System.Globalization

Namespace Windows.Globalization

    Public NotInheritable Class Language

        Public Sub New(languageTag As String)
            Me.LanguageTag = languageTag
        End Sub

        Public ReadOnly Property LanguageTag As String

        Public ReadOnly Property DisplayName As String
            Get
                Return CultureInfo.GetCultureInfo(LanguageTag).DisplayName
            End Get
        End Property

    End Class

End Namespace
