' Checks at startup that a signed license file is installed and valid, offers a file picker once
' if it is not, and shuts down if the second check also fails. A license file holds a 'SIG:' line
' with a Base64 RSA signature, followed by JSON text. Reading, signature verification against the
' embedded public key, JSON parsing and field checks run in that order, and each step returns a
' reason when it fails. Only a payload that passes every step is stored in CurrentLicense, which
' the About window reads.
Option Strict On
Option Explicit On

Imports System.IO
Imports System.Text
Imports System.Text.Json
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Windows

Public Class App
    Inherits Application

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Shape of the signed JSON. Property names match regardless of case through CachedJsonOptions,
    ''' and dates without an offset are treated as local time when later passed to ToUniversalTime.
    ''' </summary>
    Public Class LicensePayload
        Public Property Product As String
        Public Property LicenseUser As String
        Public Property Organisation As String
        Public Property IssuedUtc As DateTime
        Public Property ExpiresUtc As DateTime
    End Class

    ''' <summary>
    ''' Embedded PEM used to verify signatures. LoadPublicRsa chooses how to parse it from its BEGIN
    ''' header, and Convert.FromBase64String ignores the indentation spaces inside the lines.
    ''' </summary>
    Private Const PublicKeyPem As String = "" &
        "-----BEGIN PUBLIC KEY-----" & vbLf &
        "MIIBIjANBgkqhkiG9w0BAQEFAAOCAQ8AMIIBCgKCAQEAvopA7ii6WnuKaLcO4OTe" & vbLf &
        "        4zpAQIHT/lZEGpFHdT3KaE87Dfjn4xN3xv1TBvbnsXmT0CsQzaYpGeYk/eyun7BC" & vbLf &
        "        7m1GWaK1vuuwKMRdNMA+2uXQaCzWS/6QfwK7xzs/aEjZb/StOufU3Z62h2espWCd" & vbLf &
        "        MoURRZtoXNhwwHnokn/KIJ2bX+9s1XTr/ueJJoPx8fjHzZOLX3YhyuKnmFBaaNGq" & vbLf &
        "        /epwzIz0NHVLn4G+EqKolkeRjKsqnWsGdyhtdg0hFlL0rmHfYGVHWd8aM1lFX/YV" & vbLf &
        "        zNVOLbwIKpkKGx3eLI7nhwpA+EFGfArUqJz2tG40WL6dvl9up/ouDtlR2/Y2C/xo" & vbLf &
        "        CQIDAQAB" & vbLf &
        "-----END PUBLIC KEY-----"

    ''' <summary>
    ''' License folder under the user's roaming application-data directory; ReplaceLicenseViaDialog
    ''' creates it when needed.
    ''' </summary>
    Public Shared ReadOnly AppDataDir As String =
        Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData),
                     "Batch-A",
                     "DVRecipe")

    Public Shared ReadOnly LicensePath As String =
        Path.Combine(AppDataDir, "license.txt")

    ''' <summary>
    ''' Built once and reused for every payload deserialization.
    ''' </summary>
    Private Shared ReadOnly CachedJsonOptions As New JsonSerializerOptions With {
        .PropertyNameCaseInsensitive = True
    }

    ''' <summary>
    ''' Stays Nothing until EnsureLicenseValid succeeds, and is cleared at the start of each check,
    ''' so it is Nothing again after any failed check.
    ''' </summary>
    Public Property CurrentLicense As LicensePayload

    Private Sub OnStartupOfApp(sender As Object, e As StartupEventArgs)
        Dim err As String = Nothing

        ' The first check uses any file installed earlier. On failure the user gets one chance to
        ' pick a file, and then the check runs again. The reason from the second check takes
        ' priority; the dialog's message is shown only when that reason is blank.
        If Not EnsureLicenseValid(err) Then
            Dim msg = ReplaceLicenseViaDialog()
            If Not EnsureLicenseValid(err) Then
                MessageBox.Show("DVRecipe is not licensed:" & Environment.NewLine & If(String.IsNullOrWhiteSpace(err), msg, err), "License", MessageBoxButton.OK, MessageBoxImage.Error)
                Shutdown()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick a license file, copies it over LicensePath and validates it. Outcomes,
    ''' including copy failures, are returned as a message rather than thrown.
    ''' </summary>
    Public Function ReplaceLicenseViaDialog() As String

        Dim ofd As New Microsoft.Win32.OpenFileDialog() With {
            .Title = "Select DVRecipe License",
            .Filter = "License files (*.txt;*.lic)|*.txt;*.lic|All files (*.*)|*.*",
            .CheckFileExists = True
        }

        Dim result As String

        If Not ofd.ShowDialog() Then
            result = "License selection cancelled."

        Else
            Try
                Directory.CreateDirectory(AppDataDir)
                ' The copy happens before validation, so the previous license file is replaced
                ' even if the new one then fails the check.
                File.Copy(ofd.FileName, LicensePath, overwrite:=True)

            Catch ex As Exception
                Return "Failed to install license: " & ex.Message
            End Try

            Dim err As String = Nothing
            ' A successful check sets CurrentLicense, which the message below reads.
            If EnsureLicenseValid(err) Then
                result = $"License installed for {CurrentLicense.LicenseUser} - {CurrentLicense.Organisation}, expires {CurrentLicense.ExpiresUtc:dd-MMM-yyyy}."
            Else
                result = "Installed license is invalid: " & err
            End If
        End If

        Return result

    End Function

    ''' <summary>
    ''' Runs the read, verify and validate steps in order and stops at the first failure with its
    ''' reason. Exceptions such as file I/O errors become 'License error' reasons instead of
    ''' escaping.
    ''' </summary>
    Private Function EnsureLicenseValid(ByRef reason As String) As Boolean

        Try
            CurrentLicense = Nothing

            If Not File.Exists(LicensePath) Then
                reason = "No license installed."
                Return False
            End If

            Dim sigB64 As String = Nothing
            Dim jsonText As String = Nothing
            If Not TryReadDetachedLicense(LicensePath, sigB64, jsonText, reason) Then Return False

            Dim payload As LicensePayload = Nothing
            If Not VerifyAndValidate(jsonText, sigB64, payload, reason) Then Return False

            CurrentLicense = payload
            Return True

        Catch ex As Exception
            reason = "License error: " & ex.Message
            Return False

        End Try

    End Function

    Private Function TryReadDetachedLicense(path As String,
                                            ByRef sigBase64 As String,
                                            ByRef jsonText As String,
                                            ByRef err As String) As Boolean

        ' ReadAllLines drops the line terminators, including a trailing one at the end of the
        ' file.
        Dim lines = File.ReadAllLines(path, New UTF8Encoding(False))
        If lines.Length = 0 Then
            err = "License file is empty."
            Return False
        End If

        Dim sigLine = lines(0).Trim()
        If Not sigLine.StartsWith("SIG:", StringComparison.OrdinalIgnoreCase) Then
            err = "License file missing 'SIG:' header."
            Return False
        End If

        ' Whatever follows 'SIG:', matched in any case, is trimmed to give the signature. For
        ' 'SIG: abc=' this yields 'abc='.
        sigBase64 = sigLine.Substring(4).Trim()

        ' The signature is checked over this rejoined text, not over the raw file bytes, so the
        ' signed text must use Environment.NewLine between lines. For the lines 'SIG:x', '{' and
        ' '}' on Windows, the signed text is '{', CR LF, '}'.
        jsonText = String.Join(Environment.NewLine, lines.Skip(1))

        If String.IsNullOrWhiteSpace(jsonText) Then
            err = "License payload is empty."
            Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Builds an RSA key from PublicKeyPem. A public-key block is imported as SubjectPublicKeyInfo,
    ''' a certificate block has its RSA key extracted, and any other type throws. Stripping the
    ''' header, footer and line breaks leaves the Base64 body. The caller disposes the key and
    ''' reports exceptions as signature errors.
    ''' </summary>
    Private Function LoadPublicRsa() As RSA
        Dim pem As String = App.PublicKeyPem
        If pem.Contains("BEGIN PUBLIC KEY") Then
            Dim der = Convert.FromBase64String(pem.
                        Replace("-----BEGIN PUBLIC KEY-----", "").
                        Replace("-----END PUBLIC KEY-----", "").
                        Replace(vbCr, "").Replace(vbLf, ""))
            Dim rsaKey = RSA.Create()
            rsaKey.ImportSubjectPublicKeyInfo(der, Nothing)
            Return rsaKey

        ElseIf pem.Contains("BEGIN CERTIFICATE") Then
            Dim der = Convert.FromBase64String(pem.
                        Replace("-----BEGIN CERTIFICATE-----", "").
                        Replace("-----END CERTIFICATE-----", "").
                        Replace(vbCr, "").Replace(vbLf, ""))
            Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2(der)
            Dim pub = cert.GetRSAPublicKey()
            ' A certificate whose key is not RSA yields Nothing here.
            If pub Is Nothing Then
                Throw New System.Security.Cryptography.CryptographicException("Certificate has no RSA public key.")
            End If

            Return pub

        Else
            Throw New System.Security.Cryptography.CryptographicException("Unsupported PEM type. Use BEGIN PUBLIC KEY or BEGIN CERTIFICATE.")

        End If

    End Function

    ''' <summary>
    ''' Verifies the signature before parsing, so JSON is deserialized only when the signature
    ''' matches the exact UTF-8 bytes of jsonText. Each failure sets err and returns False. Payload
    ''' can already be set when a later field check fails, but EnsureLicenseValid then discards it.
    ''' </summary>
    Private Function VerifyAndValidate(jsonText As String,
                                       sigBase64 As String,
                                       ByRef payload As LicensePayload,
                                       ByRef err As String) As Boolean
        Dim jsonUtf8 = Encoding.UTF8.GetBytes(jsonText)

        Dim sig As Byte()
        Try
            sig = Convert.FromBase64String(sigBase64)
        Catch
            err = "License signature is not valid Base64."
            Return False
        End Try

        Try
            Using rsaKey = LoadPublicRsa()
                ' Checks a PKCS#1 v1.5 RSA signature over the SHA-256 hash of the payload bytes;
                ' the Using block disposes the key on every path.
                If Not rsaKey.VerifyData(jsonUtf8, sig, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
                    err = "Signature check failed."
                    Return False
                End If
            End Using

        Catch ex As Exception
            err = "Signature error: " & ex.Message
            Return False

        End Try

        Try
            payload = JsonSerializer.Deserialize(Of LicensePayload)(jsonText, CachedJsonOptions)

        Catch ex As Exception
            err = "Invalid license JSON: " & ex.Message
            Return False

        End Try

        If payload Is Nothing Then
            err = "Invalid license payload."
            Return False
        End If

        If String.IsNullOrWhiteSpace(payload.LicenseUser) Then
            err = "License does not identify a licensed user."
            Return False
        End If

        If String.IsNullOrWhiteSpace(payload.Organisation) Then
            err = "License does not identify an organisation."
            Return False
        End If

        ' The comparison is ordinal, so the product name must match exactly, including case.
        If Not String.Equals(payload.Product, "DVRecipe", StringComparison.Ordinal) Then
            err = "License is not for DVRecipe."
            Return False
        End If

        Dim nowUtc = DateTime.UtcNow
        ' A license stays usable for 7 days after ExpiresUtc. If it expires at midnight UTC on day
        ' 10, it passes until midnight on day 17 and fails after that.
        Dim expiresUtc = payload.ExpiresUtc.ToUniversalTime()
        If nowUtc > expiresUtc.AddDays(7) Then
            err = "License expired (grace period exceeded)."
            Return False
        End If

        Return True

    End Function

End Class
