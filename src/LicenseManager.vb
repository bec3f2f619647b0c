Imports System.Globalization
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports Microsoft.Win32

''' <summary>
''' Client-side license handling for Best Link Manager.
''' The app asks the license server to prove that this computer has an
''' active activation. The server answers with a signed token, and the app
''' verifies that signature with the server's embedded public key. Revoking
''' an activation on the server therefore removes it locally on the next check.
''' </summary>
Public NotInheritable Class LicenseManager

    ' The public half of the server's RSA signing key. Tokens from the
    ' server are verified against this value.
    Private Const SigningPublicKeyXml As String = "<RSAKeyValue><Modulus>ylWmhrqUKEsevfzIIA6L3LP7NyauatMoXB3A7dPUMMVHDGawJmeNfWPpOqgG+jm46Vs5EH3dlX5ozO2akqa1Y9O7RrG+qtwFAhxEVo0ZK+eM2GEtB+BLrtL1cKxFbwtf9/sFI1/AmAFLZiL6/QfrQQ1Dfl9mHs+HoNthR2tZl721kEVtLgMxcbSC+hUuEt/Dvify0PWjGJuBXha5EEP+yqmsvi/VY0yeozm+ckIOrxOvWQQYRSDrxMX5ulKZujIvbokByA3T+GnBG5DvUb3MZSDYZVn8HIt72Dt/hVvSSKnISql/BRv4J5jcdQPtqAhHw1YIMX0tyONjkQ6ZYGbXMQ==</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"

    Private Const Product As String = "best-link-manager"
    Private Const RegistryPath As String = "Software\BestLinkManager\License"
    Private Const ClientApiKey As String = "YOUR_CLIENT_API_KEY"
    Public Const PurchaseUrl As String = "https://product.example/pricing"

    ''' <summary>
    ''' The environment variable overrides the server. The trailing slash is trimmed because
    ''' PostAsync inserts "/" before the action.
    ''' </summary>
    Private Shared ReadOnly ApiBaseUrl As String = If(Environment.GetEnvironmentVariable("BESTLINKMANAGER_API_URL"), "https://product.example/api/v1").TrimEnd("/"c)
    Private Shared ReadOnly CheckInterval As TimeSpan = TimeSpan.FromDays(30)
    Private Shared ReadOnly RetryInterval As TimeSpan = TimeSpan.FromDays(1)

    Private Shared ReadOnly Http As HttpClient = CreateHttpClient()
    ' Cached result of the last verification so the dialog does not have to
    ' verify the signature again on every access.
    Private Shared _cachedLicensed As Boolean? = Nothing
    Private Shared _machineId As String

    Private Sub New()
    End Sub


    ' Checks the local activation state (token and signature). This does
    ' not contact the server, so the dialog opens even without an internet
    ' connection.
    Public Shared Function IsLicensed() As Boolean
        ' ClearActivation and ActivateAsync reset this to Nothing rather than False, so the
        ' next call verifies the stored token again.
        If Not _cachedLicensed.HasValue Then
            _cachedLicensed = StoredActivationIsValid()
        End If
        Return _cachedLicensed.Value
    End Function

    ' Returns the activated license key, or Nothing when not licensed.
    Public Shared Function LicensedKey() As String
        ' The key is returned only while the stored token verifies.
        Return If(IsLicensed(), ReadValue("LicenseKey"), Nothing)
    End Function

    ' Verifies the stored activation and shows the license dialog when
    ' invalid. Returns whether the app may continue running.
    Public Shared Function EnsureLicensed() As Boolean
        If IsLicensed() Then
            Return True
        End If

        Using dialog As New LicenseForm()
            dialog.ShowDialog()
        End Using
        ' Activation in the dialog resets the cache, so this reads the new state.
        Return IsLicensed()
    End Function

    ' Reads the stored notice, for example that the activation was revoked.
    Public Shared Function TakeNotice() As String
        Dim notice = ReadValue("Notice")
        ' The notice is deleted once read, so it is shown only once.
        If notice IsNot Nothing Then
            DeleteValue("Notice")
        End If
        Return notice
    End Function

    Private Shared Function StoredActivationIsValid() As Boolean
        Try
            Dim key = ReadValue("LicenseKey")
            Dim token = ReadValue("Token")
            If String.IsNullOrEmpty(key) OrElse String.IsNullOrEmpty(token) Then
                Return False
            End If

            ' All four claims must match. A token stored with a different key, or taken from
            ' another computer, fails. The "activation" type keeps status tokens out.
            Using document = VerifyToken(token)
                Return document IsNot Nothing _
                    AndAlso GetString(document, "type") = "activation" _
                    AndAlso GetString(document, "product") = Product _
                    AndAlso GetString(document, "license_key") = key _
                    AndAlso GetString(document, "machine") = MachineId()
            End Using
        Catch ex As Exception
            ' Any failure, such as the registry, base64 or JSON, counts as not licensed.
            Return False
        End Try
    End Function

    ' Removes the stored activation together with its check timestamps.
    Private Shared Sub ClearActivation()
        DeleteValue("Token")
        DeleteValue("LicenseKey")
        DeleteValue("LastCheckUtc")
        DeleteValue("LastAttemptUtc")
        _cachedLicensed = Nothing
    End Sub

    ' Periodically double checks the activation in the background. Revokes
    ' the activation locally when the server reports it as no longer active.
    Public Shared Sub CheckInBackground()
        ' Only activations that are currently valid and due for a check are sent to the
        ' server.
        If Not IsLicensed() OrElse Not CheckIsDue() Then
            Return
        End If

        ' This call is not awaited. Its outcome shows only through the registry values and the
        ' cache reset.
        Task.Run(AddressOf CheckWithServerAsync)
    End Sub

    Private Shared Function CheckIsDue() As Boolean
        Dim now = DateTime.UtcNow
        Dim lastCheck = ReadDate("LastCheckUtc")
        Dim lastAttempt = ReadDate("LastAttemptUtc")
        ' LastAttemptUtc is written before every server call, so a failed check waits at least
        ' a day. For example, a last check 31 days ago with an attempt 5 hours ago is not due
        ' yet.
        If lastAttempt.HasValue AndAlso now - lastAttempt.Value < RetryInterval Then
            Return False
        End If

        ' A missing or unreadable LastCheckUtc counts as never checked, so the check is due.
        Return Not lastCheck.HasValue OrElse now - lastCheck.Value >= CheckInterval
    End Function

    ' A stable, anonymous fingerprint for this installation. Prefer the
    ' Windows MachineGuid. Fall back to a local random GUID in the current
    ' user's registry when that value is not accessible.
    Public Shared Function MachineId() As String
        If _machineId IsNot Nothing Then
            Return _machineId
        End If

        Dim machineGuid As String = Nothing
        Try
            ' The 64-bit view keeps a 32-bit process from being redirected to WOW6432Node,
            ' where MachineGuid may be absent.
            Using baseKey = RegistryKey.OpenBaseKey(Microsoft.Win32.RegistryHive.LocalMachine, RegistryView.Registry64)
                Using machineKey = baseKey.OpenSubKey("SOFTWARE\Microsoft\Cryptography")
                    machineGuid = TryCast(machineKey?.GetValue("MachineGuid"), String)
                End Using
            End Using
        Catch ex As Exception
            ' Fall through to the fallback install id below.
        End Try

        If Not String.IsNullOrWhiteSpace(machineGuid) Then
            ' Changing the trim, the lowercasing or the suffix changes this id, so every
            ' stored token's "machine" claim stops matching and the activation is lost. The
            ' result is "mg2:" followed by 64 lowercase hex characters.
            _machineId = "mg2:" & Sha256Hex(machineGuid.Trim().ToLowerInvariant() & "|best-link-manager")
        Else
            Dim installId = ReadValue("InstallId")
            If String.IsNullOrEmpty(installId) Then
                installId = Guid.NewGuid().ToString()
                WriteValue("InstallId", installId)
            End If
            ' This value lives under the current user's key, so each user gets a different id.
            ' Deleting InstallId creates a new id and invalidates that user's activation.
            _machineId = "id2:" & Sha256Hex(installId & "|best-link-manager")
        End If

        Return _machineId
    End Function

    Private Shared Function Sha256Hex(text As String) As String
        Using sha = SHA256.Create()
            ' BitConverter gives "AB-CD-..." text. Removing the dashes and lowercasing turns
            ' the 32 hash bytes into 64 hex characters.
            Return BitConverter.ToString(sha.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    ' Merges the token and its signature into the "payload.signature" form
    ' the server signs.
    Private Shared Function ReadToken(root As JsonElement) As String
        Dim container As JsonElement
        If root.ValueKind <> JsonValueKind.Object OrElse Not root.TryGetProperty("token", container) OrElse container.ValueKind <> JsonValueKind.Object Then
            Return Nothing
        End If

        Dim payload = GetString(container, "payload")
        Dim signature = GetString(container, "signature")
        If String.IsNullOrEmpty(payload) OrElse String.IsNullOrEmpty(signature) Then
            Return Nothing
        End If

        ' The dot must match the separator that VerifyToken splits on.
        Return payload & "." & signature
    End Function

    ' Verifies the token signature and parses the signed payload. Returns
    ' Nothing for an invalid token.
    Private Shared Function VerifyToken(token As String) As JsonDocument
        Try
            ' Base64 text never contains a dot, so a valid token splits into exactly two
            ' parts. Any extra dot is rejected.
            Dim parts = token.Split("."c)
            If parts.Length <> 2 Then
                Return Nothing
            End If

            Dim payloadBytes = Convert.FromBase64String(parts(0))
            Dim signatureBytes = Convert.FromBase64String(parts(1))

            Using rsa As New RSACryptoServiceProvider()
                ' This keeps the imported public key out of the machine's key container store.
                rsa.PersistKeyInCsp = False
                rsa.FromXmlString(SigningPublicKeyXml)
                ' The signature covers the decoded payload bytes, not their base64 text, and
                ' it is checked before anything is parsed.
                If Not rsa.VerifyData(payloadBytes, signatureBytes, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
                    Return Nothing
                End If
            End Using

            ' The caller owns the returned document and must dispose it.
            Dim document = JsonDocument.Parse(payloadBytes)
            If document.RootElement.ValueKind <> JsonValueKind.Object Then
                document.Dispose()
                Return Nothing
            End If
            Return document
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function GetString(element As JsonElement, name As String) As String
        Dim value As JsonElement
        ' Non-string values read as Nothing, so a numeric claim never equals an expected
        ' string.
        If element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(name, value) AndAlso value.ValueKind = JsonValueKind.String Then
            Return value.GetString()
        End If
        Return Nothing
    End Function

    Private Shared Function GetString(document As JsonDocument, name As String) As String
        Return GetString(document.RootElement, name)
    End Function

    Private Shared Function GetBool(element As JsonElement, name As String) As Boolean
        Dim value As JsonElement
        ' Only a JSON true counts. The string "true" or the number 1 reads as False.
        Return element.ValueKind = JsonValueKind.Object AndAlso element.TryGetProperty(name, value) AndAlso value.ValueKind = JsonValueKind.True
    End Function

    Private Shared Function CreateHttpClient() As HttpClient
        ' The Or adds TLS 1.2 while keeping the protocols already enabled. It runs once,
        ' before the first request.
        ServicePointManager.SecurityProtocol = ServicePointManager.SecurityProtocol Or SecurityProtocolType.Tls12
        Dim client As New HttpClient With {
            .Timeout = TimeSpan.FromSeconds(20)
        }
        client.DefaultRequestHeaders.Add("X-API-Key", ClientApiKey)
        Return client
    End Function

    Private Class ApiResponse
        Public Json As JsonDocument
        Public ErrorMessage As String

        Public ReadOnly Property Failed As Boolean
            Get
                ' ErrorMessage is set only when Json is Nothing.
                Return Json Is Nothing
            End Get
        End Property

        Public Function AsResult() As LicenseResult
            Return New LicenseResult(False, ErrorMessage)
        End Function
    End Class

    ' Calls the server and activates this computer with the given key.
    Public Shared Async Function ActivateAsync(licenseKey As String) As Task(Of LicenseResult)
        Dim reply = Await PostAsync("licenses/activate", licenseKey)
        If reply.Failed Then
            Return reply.AsResult()
        End If

        Using doc = reply.Json
            Dim root = reply.Json.RootElement
            If Not GetBool(root, "success") Then
                Return New LicenseResult(False, If(GetString(root, "error"), "Activation failed."))
            End If

            Dim token = ReadToken(root)
            ' Using accepts Nothing, so a missing token falls through to the check below.
            Using payload = If(token Is Nothing, Nothing, VerifyToken(token))
                If payload Is Nothing Then
                    Return New LicenseResult(False, "The activation response could not be verified. Please try again or contact support.")
                End If

                ' Check that the token belongs to this key and this machine.
                If GetString(payload, "type") <> "activation" _
                   OrElse GetString(payload, "license_key") <> licenseKey _
                   OrElse GetString(payload, "machine") <> MachineId() Then
                    Return New LicenseResult(False, "The activation response did not match this computer. Please contact support.")
                End If
            End Using

            ' State is written only after the token matched this key and machine. Setting
            ' LastCheckUtc defers the next background check by 30 days.
            WriteValue("LicenseKey", licenseKey)
            WriteValue("Token", token)
            WriteValue("LastCheckUtc", DateTime.UtcNow.ToString("o"))
            DeleteValue("Notice")
            ' The cache is reset so that IsLicensed verifies the newly stored token.
            _cachedLicensed = Nothing
        End Using

        Return New LicenseResult(True, "Best Link Manager is activated on this computer.")
    End Function

    ' Calls the server and deactivates this computer, freeing the activation
    ' slot.
    Public Shared Async Function DeactivateAsync() As Task(Of LicenseResult)
        Dim licenseKey = ReadValue("LicenseKey")
        If String.IsNullOrEmpty(licenseKey) Then
            ' Without a stored key, leftover values are cleared and no server call is made.
            ClearActivation()
            Return New LicenseResult(True, "This computer is not activated.")
        End If

        Dim reply = Await PostAsync("licenses/deactivate", licenseKey)
        If reply.Failed Then
            ' On failure the local activation is kept, so the user can retry the deactivation.
            Return reply.AsResult()
        End If

        Using doc = reply.Json
            If Not GetBool(reply.Json.RootElement, "success") Then
                Return New LicenseResult(False, If(GetString(reply.Json.RootElement, "error"), "Deactivation failed."))
            End If
        End Using

        ' The activation is cleared locally only after the server confirmed the deactivation.
        ClearActivation()
        Return New LicenseResult(True, "This computer has been deactivated. You can now activate your license on another computer.")
    End Function

    ' Asks whether this computer's activation is still active. Does nothing
    ' on network errors so an activation is never revoked accidentally.
    Private Shared Async Function CheckWithServerAsync() As Task
        Try
            ' This is recorded before contacting the server so that a failed or crashed check
            ' still throttles retries.
            WriteValue("LastAttemptUtc", DateTime.UtcNow.ToString("o"))
            Dim licenseKey = ReadValue("LicenseKey")
            Dim reply = Await PostAsync("licenses/validate", licenseKey)
            If reply.Failed Then
                ' Network and parse failures leave the activation untouched. LastAttemptUtc
                ' delays the next try by a day.
                Return
            End If

            Using doc = reply.Json
                Dim token = ReadToken(reply.Json.RootElement)
                Using payload = If(token Is Nothing, Nothing, VerifyToken(token))
                    ' Only a "status" token is accepted here, and an activation token is not.
                    ' Any mismatch ends the check without changing local state.
                    If payload Is Nothing OrElse GetString(payload, "type") <> "status" _
                       OrElse GetString(payload, "license_key") <> licenseKey _
                       OrElse GetString(payload, "machine") <> MachineId() Then
                        Return
                    End If

                    ' The check time is advanced only after a verified, matching answer. Any
                    ' status other than "revoked" keeps the activation.
                    WriteValue("LastCheckUtc", DateTime.UtcNow.ToString("o"))

                    ' The activation was revoked on the server.
                    If GetString(payload, "status") = "revoked" Then
                        ClearActivation()
                        WriteValue("Notice", "Best Link Manager is no longer activated on this computer. If you think this is a mistake, please contact support.")
                    End If
                End Using
            End Using
        Catch ex As Exception
            ' Never surface background check errors.
        End Try
    End Function

    Private Shared Async Function PostAsync(action As String, licenseKey As String) As Task(Of ApiResponse)
        Try
            Dim body = JsonSerializer.Serialize(New Dictionary(Of String, String) From {
                {"license_key", licenseKey},
                {"machine_fingerprint", MachineId()},
                {"machine_name", Environment.MachineName}
            })
            Using request = New StringContent(body, Encoding.UTF8, "application/json")
                ' A non-success HTTP status is not treated as an error here. The body is
                ' parsed anyway, and callers read its "success" field.
                Using response = Await Http.PostAsync(ApiBaseUrl & "/" & action, request).ConfigureAwait(False)
                    Dim json = Await response.Content.ReadAsStringAsync().ConfigureAwait(False)
                    Try
                        Return New ApiResponse With {.Json = JsonDocument.Parse(json)}
                    Catch ex As JsonException
                        Return New ApiResponse With {.ErrorMessage = $"The license server returned an unexpected response ({CInt(response.StatusCode)}). Please try again later."}
                    End Try
                End Using
            End Using
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is TaskCanceledException
            Return New ApiResponse With {.ErrorMessage = "Could not reach the license server. Check your internet connection and try again."}
        End Try
    End Function

    Private Shared Function ReadValue(name As String) As String
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RegistryPath)
                Return TryCast(key?.GetValue(name), String)
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Shared Function ReadDate(name As String) As DateTime?
        Dim value As DateTime
        ' RoundtripKind keeps the UTC marker written by the "o" format.
        If DateTime.TryParse(ReadValue(name), Nothing, DateTimeStyles.RoundtripKind, value) Then
            Return value.ToUniversalTime()
        End If
        Return Nothing
    End Function

    Private Shared Sub WriteValue(name As String, value As String)
        ' CreateSubKey creates the path when missing. Unlike reads and deletes, write errors
        ' propagate to the caller.
        Using key = Registry.CurrentUser.CreateSubKey(RegistryPath)
            key.SetValue(name, value)
        End Using
    End Sub

    Private Shared Sub DeleteValue(name As String)
        Try
            Using key = Registry.CurrentUser.OpenSubKey(RegistryPath, True)
                ' Passing False means a value that is already absent is not an error.
                key?.DeleteValue(name, False)
            End Using
        Catch ex As Exception
            ' Ignore missing values / access errors.
        End Try
    End Sub

End Class
