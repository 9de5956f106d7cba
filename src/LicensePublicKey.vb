''' <summary>
''' A Const is compiled into every caller, so changing this value means rebuilding those callers.
''' </summary>
Module LicensePublicKey

    ' Base64-encoded 64-byte public key.
    Public Const PublicKeyBase64 As String = "vYCMcls9jQXRcabcWFWjT7VlaTbRf1svU7T7WcniYEw6+r9velWJGUfkjcuQlGA7XYB4aKpN4xr5fnBv02yLrg=="

End Module
