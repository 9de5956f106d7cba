Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Manages the trial period and license keys.
'''
''' Trial rules:
'''   - The application can be used without any restriction for 14 days after it was
'''     first run on this computer; after that it can only be viewed.
'''   - A valid license key, once entered, removes all trial restrictions permanently.
'''
''' The trial start date is kept in two places (a file in %LOCALAPPDATA%\TorteNix and a
''' value under HKCU\Software\TorteNix). It is a soft deterrent only: each copy carries a
''' small checksum, the earliest first-run date and the latest observed date of either copy
''' are used, so moving the clock backwards or trivially removing one copy does not restart
''' the trial. A determined user can still defeat this with low-level tampering.
''' </summary>
Friend Module LicenseManager

    ''' <summary>Overall licensing state of the currently running application.</summary>
    Public Enum LicenseState
        ''' <summary>Trial is still running - full editing allowed.</summary>
        Trial = 0
        ''' <summary>Trial has expired and no license is activated - view only.</summary>
        TrialExpired = 1
        ''' <summary>A valid license is activated - full version.</summary>
        Licensed = 2
    End Enum

    Private Const TrialDays As Integer = 14
    Private Const Salt As String = "TorteNix-trial-7Q3M"
    Private Const RegistryPath As String = "Software\TorteNix"
    Private Const RegistryValue As String = "S"

    ''' <summary>
    ''' P-256 (ECDsa) public key, base64 encoded. Only the public half is embedded in the app.
    ''' </summary>
    Private Const PublicKey As String = "vYCMcls9jQXRcabcWFWjT7VlaTbRf1svU7T7WcniYEw6+r9velWJGUfkjcuQlGA7XYB4aKpN4xr5fnBv02yLrg=="

    ''' <summary>
    ''' Filled once per process by EnsureInitialized. Only TryActivate changes these afterwards, so
    ''' edits to the stored file or registry take effect on the next start.
    ''' </summary>
    Private _initialized As Boolean = False
    Private _licensedName As String = ""
    Private _licensedEmail As String = ""
    Private _isLicensed As Boolean = False
    Private _firstRun As Date = Date.Today
    Private _lastSeen As Date = Date.Today

    Private ReadOnly Property DataFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TorteNix")
        End Get
    End Property

    Private ReadOnly Property LicenseFile As String
        Get
            Return Path.Combine(DataFolder, "license.txt")
        End Get
    End Property

    Private ReadOnly Property TrialFile As String
        Get
            Return Path.Combine(DataFolder, "state.dat")
        End Get
    End Property

    ''' <summary>Name in whose name the installed license is issued, or an empty string.</summary>
    Public ReadOnly Property LicensedName As String
        Get
            ' Store builds answer from StoreLicense without reading local state.
            If StoreLicense.IsStoreVersion Then Return "Microsoft Store"
            EnsureInitialized()
            Return _licensedName
        End Get
    End Property

    ''' <summary>E-mail address in whose name the installed license is issued, or an empty string.</summary>
    Public ReadOnly Property LicensedEmail As String
        Get
            EnsureInitialized()
            Return _licensedEmail
        End Get
    End Property

    ''' <summary>Overall licensing state of the app.</summary>
    Public ReadOnly Property State As LicenseState
        Get
            If StoreLicense.IsStoreVersion Then Return StoreLicense.State
            EnsureInitialized()
            If _isLicensed Then Return LicenseState.Licensed
            ' Any day left counts as trial. On the fourteenth day after first run, 0 remain and
            ' the trial is over.
            If TrialDaysLeft > 0 Then Return LicenseState.Trial
            Return LicenseState.TrialExpired
        End Get
    End Property

    ''' <summary>True unless the trial is over and no license is activated.</summary>
    Public ReadOnly Property CanEdit As Boolean
        Get
            Return Not (State = LicenseState.TrialExpired)
        End Get
    End Property

    ''' <summary>Number of days of the trial period that remain (0 = expired).</summary>
    Public ReadOnly Property TrialDaysLeft As Integer
        Get
            If StoreLicense.IsStoreVersion Then Return StoreLicense.TrialDaysLeft
            EnsureInitialized()
            'Never trust a clock that has gone backwards between runs
            Dim effectiveLast As Date = If(Date.Today < _lastSeen, _lastSeen, Date.Today)
            ' Example: first run on day 0 and today day 9 gives 5 days left. If the clock now
            ' reads day 6 but day 9 was last seen, day 9 is used. _lastSeen only advances at
            ' startup.
            Dim daysUsed As Integer = (effectiveLast - _firstRun.Date).Days
            Return Math.Max(0, TrialDays - daysUsed)
        End Get
    End Property

    ''' <summary>True when a verification key has been configured in the application.</summary>
    Public ReadOnly Property IsKeyConfigured As Boolean
        Get
            Return Not String.IsNullOrWhiteSpace(PublicKey)
        End Get
    End Property

    ''' <summary>
    ''' Text appended to the application title to show the licensing state.
    ''' </summary>
    Public Function TitleSuffix() As String
        Select Case State
            Case LicenseState.Trial
                Dim days As Integer = TrialDaysLeft
                ' Exactly one day uses the singular text.
                Return Localization.Tr("  [Trial - ") & days.ToString(Globalization.CultureInfo.InvariantCulture) &
                       If(days = 1, Localization.Tr(" day left]"), Localization.Tr(" days left]"))
            Case LicenseState.Licensed
                Return ""
            Case Else
                Return Localization.Tr("  [View only - trial ended]")
        End Select
    End Function

    ''' <summary>
    ''' Validates the supplied credentials and, if they are authentic, stores the license.
    ''' Returns True on success; otherwise message explains why nothing was activated.
    ''' </summary>
    Public Function TryActivate(name As String, email As String, key As String, ByRef message As String) As Boolean
        EnsureInitialized()
        message = ""
        ' Checked on the raw input; VerifyKey applies its own normalisation afterwards.
        If String.IsNullOrWhiteSpace(name) OrElse String.IsNullOrWhiteSpace(email) OrElse String.IsNullOrWhiteSpace(key) Then
            message = Localization.Tr("Please enter your name, e-mail address and license key exactly as they appear in your purchase e-mail.")
            Return False
        End If
        If Not IsKeyConfigured Then
            message = Localization.Tr("License activation is not available in this build.")
            Return False
        End If
        If Not LicenseKeyFormat.VerifyKey(GetPublicKey(), name, email, key) Then
            message = Localization.Tr("This license key is not valid for the name and e-mail address entered.") & Environment.NewLine &
                      Environment.NewLine & Localization.Tr("Please check that the name and e-mail address are exactly the same as in your purchase e-mail.")
            Return False
        End If
        Try
            Directory.CreateDirectory(DataFolder)
            File.WriteAllLines(LicenseFile, {name.Trim(), email.Trim(), key.Trim()}, Encoding.UTF8)
        Catch ex As Exception
            message = Localization.Tr("The license key is valid, but could not be saved:") & Environment.NewLine & ex.Message
            Return False
        End Try
        ' State changes only after the file is written, so a save failure leaves the app
        ' unlicensed even though the key was valid.
        _isLicensed = True
        _licensedName = name.Trim()
        _licensedEmail = email.Trim()
        message = Localization.Tr("Thank you! Mesurio PDF is now licensed to ") & _licensedName & "."
        Return True
    End Function

#Region "Initialization"

    Public Sub EnsureInitialized()
        If _initialized Then Return
        ' Set before loading, so loading runs at most once per process even if part of it fails.
        _initialized = True
        LoadTrialState()
        LoadLicense()
    End Sub

    Private Function GetPublicKey() As Byte()
        Try
            Return Convert.FromBase64String(PublicKey)
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub LoadLicense()
        Try
            If Not File.Exists(LicenseFile) OrElse Not IsKeyConfigured Then Return
            Dim lines As String() = File.ReadAllLines(LicenseFile, Encoding.UTF8)
            ' Extra lines are ignored; fewer than three leave the trial state in force.
            If lines.Length < 3 Then Return
            If LicenseKeyFormat.VerifyKey(GetPublicKey(), lines(0), lines(1), lines(2)) Then
                _isLicensed = True
                _licensedName = lines(0).Trim()
                _licensedEmail = lines(1).Trim()
            End If
        Catch
            'Ignore - an unreadable license simply means the trial continues.
        End Try
    End Sub

#End Region

#Region "Trial state storage"

    Private Sub LoadTrialState()
        Dim today As Date = Date.Today
        ' A copy that is missing, unreadable or fails its checksum is treated as absent.
        Dim fromFile = ParseState(ReadFileState())
        Dim fromRegistry = ParseState(ReadRegistryState())

        'Take the earliest first-run date and the latest observed date
        Dim firstRun As Date = today
        Dim lastSeen As Date = today
        ' Example: if the file says first run day 0 and the registry says day 3, day 0 wins. With
        ' both copies absent, today becomes the first run.
        For Each entry In {fromFile, fromRegistry}
            If entry IsNot Nothing Then
                If entry.Item1 < firstRun Then firstRun = entry.Item1
                If entry.Item2 > lastSeen Then lastSeen = entry.Item2
            End If
        Next

        _firstRun = firstRun
        ' lastSeen never falls before today, and a stored date later than today is kept.
        _lastSeen = If(today > lastSeen, today, lastSeen)

        'Persist the consolidated state back to both places
        Dim stateText As String = BuildState(_firstRun, _lastSeen)
        ' Written back on every start, so a deleted copy is recreated from the other. Write
        ' failures are ignored and leave the in-memory state in force.
        WriteFileState(stateText)
        WriteRegistryState(stateText)
    End Sub

    Private Function BuildState(firstRun As Date, lastSeen As Date) As String
        ' A fixed invariant format, so ParseExact reads it back under any culture.
        Dim body As String = firstRun.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "|" &
                             lastSeen.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
        ' The stored text is Base64 of "first|last|checksum".
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(body & "|" & Checksum(body)))
    End Function

    Private Function ParseState(stateText As String) As Tuple(Of Date, Date)
        Try
            If String.IsNullOrWhiteSpace(stateText) Then Return Nothing
            Dim decoded As String = Encoding.UTF8.GetString(Convert.FromBase64String(stateText.Trim()))
            Dim parts As String() = decoded.Split({"|"c}, StringSplitOptions.None)
            If parts.Length <> 3 Then Return Nothing
            Dim body As String = parts(0) & "|" & parts(1)
            If parts(2) <> Checksum(body) Then Return Nothing
            Dim firstRun As Date = Date.ParseExact(parts(0), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
            Dim lastSeen As Date = Date.ParseExact(parts(1), "yyyyMMdd", Globalization.CultureInfo.InvariantCulture)
            Return Tuple.Create(firstRun, lastSeen)
        Catch
            Return Nothing
        End Try
    End Function

    Private Function Checksum(body As String) As String
        Using sha As SHA256 = SHA256.Create()
            Dim bytes As Byte() = sha.ComputeHash(Encoding.UTF8.GetBytes(Salt & body))
            ' The first six hash bytes, as 12 upper-case hex digits.
            Return BitConverter.ToString(bytes, 0, 6).Replace("-", "")
        End Using
    End Function

    Private Function ReadFileState() As String
        Try
            If File.Exists(TrialFile) Then Return File.ReadAllText(TrialFile, Encoding.UTF8)
        Catch
        End Try
        Return ""
    End Function

    Private Sub WriteFileState(stateText As String)
        Try
            Directory.CreateDirectory(DataFolder)
            File.WriteAllText(TrialFile, stateText, Encoding.UTF8)
        Catch
        End Try
    End Sub

    Private Function ReadRegistryState() As String
        Try
            Using key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(RegistryPath)
                ' A value of another type yields Nothing, which ParseState treats as absent.
                Return If(key Is Nothing, "", TryCast(key.GetValue(RegistryValue), String))
            End Using
        Catch
            Return ""
        End Try
    End Function

    Private Sub WriteRegistryState(stateText As String)
        Try
            ' CreateSubKey opens the key if it exists, otherwise creates it.
            Using key = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(RegistryPath)
                If key IsNot Nothing Then key.SetValue(RegistryValue, stateText)
            End Using
        Catch
        End Try
    End Sub

#End Region

End Module
