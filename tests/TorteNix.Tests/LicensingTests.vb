Imports TorteNix
Imports Windows.Services.Store

''' <summary>
''' Each test makes its own key pair, so neither test depends on the key pair embedded in the
''' program.
''' </summary>
Public Class LicensingTests

    <Fact>
    Public Sub KeyFromOwnKeyPairVerifiesAndChangesAreRefused()
        Dim privateKey As Byte() = Nothing
        Dim publicKey As Byte() = Nothing
        ' CreateKeyPair fills both ByRef arrays. The private half goes to CreateKey and the public
        ' half to VerifyKey.
        LicenseKeyFormat.CreateKeyPair(privateKey, publicKey)
        Dim key = LicenseKeyFormat.CreateKey(privateKey, "Jan de Vries", "jan@example.org", 42UI, New Date(2026, 3, 1))

        ' Stray and doubled spaces, a different case in the name and email, and a lower-cased key
        ' are all accepted. A different name or email is refused.
        Assert.True(LicenseKeyFormat.VerifyKey(publicKey, " jan  DE vries ", "JAN@example.org", key.ToLowerInvariant()))
        Assert.False(LicenseKeyFormat.VerifyKey(publicKey, "Piet de Vries", "jan@example.org", key))
        Assert.False(LicenseKeyFormat.VerifyKey(publicKey, "Jan de Vries", "piet@example.org", key))
        ' Swaps the next-to-last character between "A" and "B" and keeps the length and the last
        ' character, so only the signed content changes.
        Dim last = key(key.Length - 2)
        Dim tampered = key.Substring(0, key.Length - 2) & If(last = "A"c, "B"c, "A"c) & key.Substring(key.Length - 1)
        Assert.False(LicenseKeyFormat.VerifyKey(publicKey, "Jan de Vries", "jan@example.org", tampered))
    End Sub

    <Fact>
    Public Async Function UnpaidStoreAndForeignKeyLeaveTheTrialInForce() As Task
        ' The test expects to run unpackaged and unpaid. The app is not the Store build, its Store
        ' licence is neither active nor a trial, and PurchaseAsync with a zero window handle
        ' returns a non-empty string.
        Assert.False(StoreLicense.IsStoreVersion)
        Dim license = Await StoreContext.GetDefault().GetAppLicenseAsync()
        Assert.False(license.IsActive OrElse license.IsTrial)
        Assert.NotEqual("", Await StoreLicense.PurchaseAsync(IntPtr.Zero))

        ' A key signed with a key pair other than the embedded one is refused.
        Dim privateKey As Byte() = Nothing
        Dim publicKey As Byte() = Nothing
        LicenseKeyFormat.CreateKeyPair(privateKey, publicKey)
        Dim message As String = ""
        Dim key = LicenseKeyFormat.CreateKey(privateKey, "Jan de Vries", "jan@example.org", 1UI, Date.Today)
        ' Activation with a key from a fresh key pair fails, and TryActivate fills in a message.
        Assert.False(LicenseManager.TryActivate("Jan de Vries", "jan@example.org", key, message))
        Assert.NotEqual("", message)

        Assert.NotEqual(LicenseManager.LicenseState.Licensed, LicenseManager.State)
        ' Licensed is ruled out above. State is Trial exactly when trial days remain, and editing
        ' is allowed exactly in Trial.
        Assert.Equal(LicenseManager.TrialDaysLeft > 0, LicenseManager.State = LicenseManager.LicenseState.Trial)
        Assert.Equal(LicenseManager.State = LicenseManager.LicenseState.Trial, LicenseManager.CanEdit)
    End Function

End Class
