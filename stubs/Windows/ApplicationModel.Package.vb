' Stands in for Windows.ApplicationModel.Package (WinRT). This program never runs from an MSIX
' package here, so Package.Current throws, as it does on Windows for an unpackaged process.
Namespace Windows.ApplicationModel

    Public Enum PackageSignatureKind
        Store = 3
    End Enum

    Public NotInheritable Class Package

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property Current As Package
            Get
                Throw New InvalidOperationException("The process has no package identity.")
            End Get
        End Property

        Public ReadOnly Property SignatureKind As PackageSignatureKind
        Public ReadOnly Property Id As New PackageId()

    End Class

    Public NotInheritable Class PackageId
        Public ReadOnly Property Name As String = ""
    End Class

End Namespace
