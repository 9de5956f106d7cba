Imports System.Text
Imports Org.BouncyCastle.Asn1.X9
Imports Org.BouncyCastle.Crypto
Imports Org.BouncyCastle.Crypto.Generators
Imports Org.BouncyCastle.Crypto.Parameters
Imports Org.BouncyCastle.Math
Imports Org.BouncyCastle.Security

''' <summary>
''' Shared license key format used by both the generator tool and the app.
''' A key signs a canonical payload ("TorteNix|1|NAME|EMAIL|LicenseId|IssueDayNumber")
''' with a NIST P-256 (ECDSA SHA-256) private key and is rendered as dash-grouped
''' Crockford Base32 so it survives e-mail and is re-typeable. The numeric license
''' id is encoded into the key so the generator can assign unique, sequential ids
''' without the app keeping a local counter.
''' </summary>
Friend Module LicenseKeyFormat

    Public Const KeyPrefix As String = "QUATAVIA1"

    Private Const KeyVersion As Byte = 1
    ''' <summary>
    ''' The plain ECDSA signature form is r|s, 32 bytes each for P-256, so every signature is
    ''' exactly 64 bytes.
    ''' </summary>
    Private Const SignatureLength As Integer = 64
    ''' <summary>ECDSA over SHA-256 with the plain r|s signature form.</summary>
    Private Const SignatureAlgorithm As String = "SHA-256withPLAIN-ECDSA"
    ''' <summary>
    ''' Layout is 1 version byte, a 4-byte big-endian license id, a 2-byte issue day, then the
    ''' signature. 71 bytes are 568 bits, which encode to 114 Base32 characters, shown as 19 groups
    ''' of six.
    ''' </summary>
    Private Const DataLength As Integer = 1 + 4 + 2 + SignatureLength   '71 bytes

    ''' <summary>
    ''' Zero point used to compress the issue date to two bytes (days since
    ''' 2020-01-01, which covers 2020 through about 2199).
    ''' </summary>
    Private ReadOnly DayZero As Date = New Date(2020, 1, 1)

    ''' <summary>The NIST P-256 curve (secp256r1).</summary>
    Private ReadOnly Curve As New ECDomainParameters(ECNamedCurveTable.GetByName("P-256"))

    ''' <summary>
    ''' 32 symbols, so each character carries five bits. I, L, O and U are left out, and CleanKey
    ''' maps typed look-alikes onto the remaining symbols.
    ''' </summary>
    Private Const Alphabet As String = "0123456789ABCDEFGHJKMNPQRSTVWXYZ"

    ''' <summary>
    ''' Normalises the licensee name for hashing and comparison: trims whitespace, collapses
    ''' internal whitespace runs to a single space, and converts to upper case so a name keeps
    ''' working if its casing or spacing happen to change.
    ''' </summary>
    Public Function NormalizeName(name As String) As String
        If name Is Nothing Then Return ""
        ' Only space, tab, CR and LF split words; other whitespace stays inside a word. Example: "
        ' a \t b " becomes "A B".
        Dim parts = name.Split({" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
        Return String.Join(" ", parts).ToUpperInvariant()
    End Function

    ''' <summary>
    ''' Normalises the e-mail address for hashing and comparison: trims whitespace and converts
    ''' to lower case, so the address is not tied to a particular casing.
    ''' </summary>
    Public Function NormalizeEmail(email As String) As String
        If email Is Nothing Then Return ""
        Return email.Trim().ToLowerInvariant()
    End Function

    Private Function BuildPayload(name As String, email As String, licenseId As UInteger, issueDay As UShort) As Byte()
        ' The license id and issue day are read back from the key itself, so changing either in a
        ' key invalidates its signature. Invariant formatting keeps the bytes identical under
        ' every culture.
        Dim text As String = "TorteNix|1|" & NormalizeName(name) & "|" & NormalizeEmail(email) & "|" & licenseId.ToString(Globalization.CultureInfo.InvariantCulture) & "|" & issueDay.ToString(Globalization.CultureInfo.InvariantCulture)
        Return Encoding.UTF8.GetBytes(text)
    End Function

    ''' <summary>
    ''' Creates a license key valid for the given owner, license id and issue date,
    ''' signing with the P-256 private key.
    ''' </summary>
    Public Function CreateKey(privateKey As Byte(), name As String, email As String, licenseId As UInteger, issueDate As Date) As String
        ' Clamped to 0..65535, so a date before DayZero encodes as 0 and a far-future date
        ' saturates instead of overflowing the UShort. Example: 31 days after DayZero gives 31.
        Dim issueDay As UShort = CUShort(Math.Max(0, Math.Min(65535, (issueDate.Date - DayZero).Days)))
        Dim payload As Byte() = BuildPayload(name, email, licenseId, issueDay)
        Dim signer As ISigner = SignerUtilities.GetSigner(SignatureAlgorithm)
        signer.Init(True, CreateFromPrivateKey(privateKey))
        signer.BlockUpdate(payload, 0, payload.Length)
        Dim signature As Byte() = signer.GenerateSignature()
        If signature.Length <> SignatureLength Then
            Throw New InvalidOperationException("Unexpected signature length.")
        End If

        Dim data(DataLength - 1) As Byte
        data(0) = KeyVersion
        ' Big-endian. For example, id 258 is stored as 00 00 01 02.
        data(1) = CByte((licenseId >> 24) And &HFFUI)
        data(2) = CByte((licenseId >> 16) And &HFFUI)
        data(3) = CByte((licenseId >> 8) And &HFFUI)
        data(4) = CByte(licenseId And &HFFUI)
        data(5) = CByte((issueDay >> 8) And &HFFUS)
        data(6) = CByte(issueDay And &HFFUS)
        Array.Copy(signature, 0, data, 7, SignatureLength)

        Return FormatKey(Base32Encode(data))
    End Function

    ''' <summary>
    ''' Validates a license key against the supplied name, e-mail address and public key.
    ''' </summary>
    Public Function VerifyKey(publicKey As Byte(), name As String, email As String, key As String) As Boolean
        Try
            ' A public key is X|Y, 32 bytes each, so its valid length also equals SignatureLength.
            If publicKey Is Nothing OrElse publicKey.Length <> SignatureLength Then
                Return False
            End If
            If String.IsNullOrWhiteSpace(NormalizeName(name)) OrElse String.IsNullOrWhiteSpace(NormalizeEmail(email)) Then
                Return False
            End If

            Dim data As Byte() = Base32Decode(CleanKey(key))
            ' Decoding 114 characters yields 71 bytes, with the two leftover bits dropped. A key
            ' with a group missing or added gives another length and fails here.
            If data Is Nothing OrElse data.Length <> DataLength OrElse data(0) <> KeyVersion Then
                Return False
            End If

            Dim licenseId As UInteger = (CUInt(data(1)) << 24) Or (CUInt(data(2)) << 16) Or (CUInt(data(3)) << 8) Or data(4)
            Dim issueDay As UShort = CUShort((CUInt(data(5)) << 8) Or data(6))
            Dim signature(SignatureLength - 1) As Byte
            Array.Copy(data, 7, signature, 0, SignatureLength)

            Dim payload As Byte() = BuildPayload(name, email, licenseId, issueDay)
            Dim verifier As ISigner = SignerUtilities.GetSigner(SignatureAlgorithm)
            verifier.Init(False, CreateFromPublicKey(publicKey))
            verifier.BlockUpdate(payload, 0, payload.Length)
            Return verifier.VerifySignature(signature)
        Catch
            Return False
        End Try
    End Function

    Private Function FormatKey(body As String) As String
        Dim sb As New StringBuilder(KeyPrefix)
        For i As Integer = 0 To body.Length - 1 Step 6
            sb.Append("-"c)
            sb.Append(body.Substring(i, Math.Min(6, body.Length - i)))
        Next
        Return sb.ToString()
    End Function

    Private Function CleanKey(key As String) As String
        If key Is Nothing Then Return ""
        Dim sb As New StringBuilder()
        ' Upper-casing and keeping only letters and digits makes dashes, spaces and case
        ' irrelevant. Letters outside the alphabet later make Base32Decode return Nothing.
        For Each c As Char In key.ToUpperInvariant()
            If Char.IsLetterOrDigit(c) Then sb.Append(c)
        Next
        Dim result As String = sb.ToString()
        If result.StartsWith(KeyPrefix, StringComparison.Ordinal) Then
            result = result.Substring(KeyPrefix.Length)
        End If
        'Common Base32 look-alike corrections
        Return result.Replace("O"c, "0"c).Replace("I"c, "1"c).Replace("L"c, "1"c).Replace("U"c, "V"c)
    End Function

    Private Function Base32Encode(data As Byte()) As String
        Dim sb As New StringBuilder()
        Dim buffer As Integer = 0
        Dim bitsLeft As Integer = 0
        For Each b As Byte In data
            ' The buffer is masked after each byte, so it never holds more than 12 bits.
            buffer = (buffer << 8) Or b
            bitsLeft += 8
            While bitsLeft >= 5
                sb.Append(Alphabet((buffer >> (bitsLeft - 5)) And &H1F))
                bitsLeft -= 5
            End While
            buffer = buffer And ((1 << bitsLeft) - 1)
        Next
        ' Leftover bits are zero-padded on the right. 568 bits leave 3, which form the last
        ' character.
        If bitsLeft > 0 Then
            sb.Append(Alphabet((buffer << (5 - bitsLeft)) And &H1F))
        End If
        Return sb.ToString()
    End Function

    Private Function Base32Decode(text As String) As Byte()
        Dim out As New List(Of Byte)()
        Dim buffer As Integer = 0
        Dim bitsLeft As Integer = 0
        For Each c As Char In text
            Dim value As Integer = Alphabet.IndexOf(c)
            If value < 0 Then Return Nothing
            buffer = (buffer << 5) Or value
            bitsLeft += 5
            If bitsLeft >= 8 Then
                out.Add(CByte((buffer >> (bitsLeft - 8)) And &HFF))
                bitsLeft -= 8
            End If
            buffer = buffer And ((1 << bitsLeft) - 1)
        Next
        Return out.ToArray()
    End Function

    ''' <summary>
    ''' Creates a new P-256 key pair. The private key (D|X|Y) must be kept secret and
    ''' belongs in the generator only; the public key (X|Y) is embedded in the app.
    ''' </summary>
    Public Sub CreateKeyPair(ByRef privateKey As Byte(), ByRef publicKey As Byte())
        Dim generator As New ECKeyPairGenerator()
        generator.Init(New ECKeyGenerationParameters(Curve, New SecureRandom()))
        Dim pair As AsymmetricCipherKeyPair = generator.GenerateKeyPair()
        Dim d As Byte() = DirectCast(pair.Private, ECPrivateKeyParameters).D.ToByteArrayUnsigned()
        Dim q = DirectCast(pair.Public, ECPublicKeyParameters).Q.Normalize()
        Dim x As Byte() = q.AffineXCoord.ToBigInteger().ToByteArrayUnsigned()
        Dim y As Byte() = q.AffineYCoord.ToBigInteger().ToByteArrayUnsigned()
        ' PadTo32 left-pads with zeros so each part sits at a fixed offset: D at 0, X at 32, Y
        ' at 64. That is 96 bytes in all, the length CreateFromPrivateKey requires.
        privateKey = Concat(PadTo32(d), PadTo32(x), PadTo32(y))
        publicKey = Concat(PadTo32(x), PadTo32(y))
    End Sub

    Private Function CreateFromPublicKey(publicKey As Byte()) As ECPublicKeyParameters
        ' ValidatePoint throws for a point that is not on the curve.
        Dim q = Curve.Curve.ValidatePoint(New BigInteger(1, Slice(publicKey, 0, 32)), New BigInteger(1, Slice(publicKey, 32, 32)))
        Return New ECPublicKeyParameters(q, Curve)
    End Function

    Private Function CreateFromPrivateKey(privateKey As Byte()) As ECPrivateKeyParameters
        If privateKey Is Nothing OrElse privateKey.Length <> 96 Then
            Throw New ArgumentException("Invalid private key.")
        End If
        Return New ECPrivateKeyParameters(New BigInteger(1, Slice(privateKey, 0, 32)), Curve)
    End Function

    Private Function PadTo32(value As Byte()) As Byte()
        If value.Length = 32 Then Return value
        Dim result(31) As Byte
        Array.Copy(value, 0, result, 32 - value.Length, value.Length)
        Return result
    End Function

    Private Function Slice(data As Byte(), start As Integer, length As Integer) As Byte()
        Dim result(length - 1) As Byte
        Array.Copy(data, start, result, 0, length)
        Return result
    End Function

    Private Function Concat(ParamArray parts As Byte()()) As Byte()
        Dim list As New List(Of Byte)()
        For Each part As Byte() In parts
            list.AddRange(part)
        Next
        Return list.ToArray()
    End Function

End Module
