' Tracks the Microsoft Store license of the app and keeps it across runs. IsStoreVersion decides
' once whether Store calls apply at all. State and TrialDaysLeft read a cache that is lazily
' loaded from AppSettings as "state|days". RefreshAsync asks the Store for the current license,
' classifies it as licensed, trial or expired, and saves it back. PurchaseAsync runs the Store
' purchase, refreshes the cache and turns the purchase status into a localized message.
Imports Windows.Services.Store

Partial Module StoreLicense

    Private Const TestIdentityName As String = "TorteNix.Test"
    Private Const SettingName As String = "StoreLicenseState"

    'Determined once: is this a Store package (excluding the Store test build)?
    Private _checked As Boolean = False
    Private _isStoreVersion As Boolean = False

    'Cached entitlement state (hydrated from AppSettings and refreshed live).
    Private _state As LicenseManager.LicenseState = LicenseManager.LicenseState.Trial
    ''' <summary>
    ''' Matches the defaults that LoadCache restores before parsing.
    ''' </summary>
    Private _trialDaysLeft As Integer = 1
    Private _loadedCache As Boolean = False

    Private _context As StoreContext = Nothing

    ''' <summary>
    ''' True when running from a Microsoft Store signed package, false for the
    ''' Store test build and for plain (unpackaged) runs.
    ''' </summary>
    Public ReadOnly Property IsStoreVersion As Boolean
        Get
            If Not _checked Then
                _checked = True
                Try
                    ' Reading Package.Current fails for unpackaged runs; the Catch below then
                    ' reports a non-Store version, and _checked stays set so the check never
                    ' repeats.
                    Dim pkg = Windows.ApplicationModel.Package.Current
                    'The official Store build is signed by the Store (SignatureKind.Store).
                    'We additionally exclude packages with the TorteNix.Test identity.
                    _isStoreVersion = (pkg.SignatureKind = Windows.ApplicationModel.PackageSignatureKind.Store) AndAlso
                                      Not String.Equals(pkg.Id.Name, TestIdentityName, StringComparison.OrdinalIgnoreCase)
                Catch
                    _isStoreVersion = False
                End Try
            End If
            Return _isStoreVersion
        End Get
    End Property

    ''' <summary>Cached Store entitlement state.</summary>
    Public ReadOnly Property State As LicenseManager.LicenseState
        Get
            LoadCache()
            Return _state
        End Get
    End Property

    ''' <summary>Days left of the trial.</summary>
    Public ReadOnly Property TrialDaysLeft As Integer
        Get
            LoadCache()
            Return _trialDaysLeft
        End Get
    End Property

    Private Sub LoadCache()
        If _loadedCache Then Return
        ' Set before parsing so that a missing or malformed setting is not parsed again; the
        ' defaults of Trial and 1 day then stand.
        _loadedCache = True
        _state = LicenseManager.LicenseState.Trial
        _trialDaysLeft = 1
        Try
            Dim stored = AppSettings.GetString(SettingName, "").Split("|"c)
            Dim s As Integer
            Dim d As Integer
            ' All checks must pass, or the defaults are kept: exactly two parts, both
            ' invariant-culture integers, and a state defined in the enum. For example, "x|7"
            ' fails the parse and leaves Trial with 1 day.
            If stored.Length = 2 AndAlso
               Integer.TryParse(stored(0), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, s) AndAlso
               Integer.TryParse(stored(1), Globalization.NumberStyles.Integer, Globalization.CultureInfo.InvariantCulture, d) AndAlso
               [Enum].IsDefined(GetType(LicenseManager.LicenseState), s) Then
                _state = CType(s, LicenseManager.LicenseState)
                ' A negative stored day count is clamped to 0.
                _trialDaysLeft = Math.Max(0, d)
            End If
        Catch
        End Try
    End Sub

    Private Sub SaveCache()
        Try
            ' Writes the same "state|days" format that LoadCache reads; a failed write is ignored
            ' and the in-memory values stay.
            AppSettings.SetString(SettingName, CInt(_state).ToString(Globalization.CultureInfo.InvariantCulture) & "|" & _trialDaysLeft.ToString(Globalization.CultureInfo.InvariantCulture))
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Queries the Microsoft Store for the current entitlement level and caches it.
    ''' </summary>
    Public Async Function RefreshAsync(ownerHandle As IntPtr) As Task
        If Not IsStoreVersion Then Return
        ' Loading first matters: otherwise a later State read would run LoadCache and overwrite
        ' the refreshed values with older stored ones.
        LoadCache()
        Try
            Dim license = Await GetContext(ownerHandle).GetAppLicenseAsync()
            ' A null license leaves both the in-memory state and the saved setting unchanged.
            If license Is Nothing Then Return
            If license.IsActive AndAlso Not license.IsTrial Then
                _state = LicenseManager.LicenseState.Licensed
                _trialDaysLeft = 0
            ElseIf license.IsActive AndAlso license.IsTrial Then
                Dim remaining = license.TrialTimeRemaining
                ' Long trials are capped at 3650 days, and partial days round up: 2.1 days gives
                ' 3. A negative remaining time becomes 0, and the Max below raises it to 1, so an
                ' active trial always reports at least one day.
                Dim days = If(remaining.TotalDays > 3650, 3650, CInt(Math.Ceiling(Math.Max(0, remaining.TotalDays))))
                _trialDaysLeft = Math.Max(1, days)
                _state = LicenseManager.LicenseState.Trial
            Else
                _trialDaysLeft = 0
                _state = LicenseManager.LicenseState.TrialExpired
            End If
            ' Saving happens only after a license was classified; any exception skips it and keeps
            ' the previous state.
            SaveCache()
        Catch
        End Try
    End Function

    ''' <summary>
    ''' Starts the Store purchase of the full license. Returns an empty string on
    ''' success or when already purchased, otherwise a user-readable error message.
    ''' </summary>
    Public Async Function PurchaseAsync(ownerHandle As IntPtr) As Task(Of String)
        Try
            Dim product = Await GetContext(ownerHandle).GetStoreProductForCurrentAppAsync()
            If product Is Nothing OrElse product.Product Is Nothing Then Return Localization.Pick("The Microsoft Store could not be reached. Please try again later.", "De Microsoft Store is niet bereikbaar. Probeer het later opnieuw.")
            Dim result = Await product.Product.RequestPurchaseAsync()
            ' Refreshes whatever the status, so the cache reflects the outcome before the message
            ' is chosen; outside a Store version this does nothing.
            Await RefreshAsync(ownerHandle)
            Select Case result.Status
                Case StorePurchaseStatus.Succeeded, StorePurchaseStatus.AlreadyPurchased
                    Return ""
                Case StorePurchaseStatus.NotPurchased
                    Return Localization.Pick("The purchase was not completed.", "De aankoop is niet afgerond.")
                Case StorePurchaseStatus.NetworkError
                    Return Localization.Pick("No connection to the Microsoft Store. Please check your internet connection.", "Geen verbinding met de Microsoft Store. Controleer uw internetverbinding.")
                Case Else
                    Return Localization.Pick("The Microsoft Store reported a problem. Please try again later.", "De Microsoft Store meldde een probleem. Probeer het later opnieuw.")
            End Select
        Catch ex As Exception
            Return Localization.Pick("The purchase could not be started: ", "De aankoop kon niet worden gestart: ") & ex.Message
        End Try
    End Function

End Module
