''' <summary>
''' Covers VelbedorAccountStore and SupporterEntitlementVerifier. Store tests round-trip a session
''' through account.dat in a fresh folder and then damage the file on purpose. Verifier tests check
''' that bad input returns False rather than throwing, and that a signature from any other key is
''' refused.
''' </summary>
Public Class AccountStoreAndVerifierTests
    ''' <summary>
    ''' Uses the unpadded URL-safe alphabet that TryValidate decodes.
    ''' </summary>
    Private Shared Function Base64Url(bytes As Byte()) As String
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    ''' <summary>
    ''' The token is 64 hex characters and the connection id is 32, matching the sizes the website
    ''' issues.
    ''' </summary>
    Private Shared Function SignedSession() As VelbedorAccountSession
        Return New VelbedorAccountSession With {
            .AccessToken = New String("a"c, 64),
            .AccountId = "0f8fad5b-d9cb-469f-a165-70867728950e",
            .DisplayName = "Ada",
            .ConnectionId = New String("b"c, 32),
            .AccessTokenExpiresAtUtc = New DateTimeOffset(2027, 1, 1, 0, 0, 0, TimeSpan.Zero),
            .LastSeenUtc = New DateTimeOffset(2026, 12, 1, 0, 0, 0, TimeSpan.Zero)
        }
    End Function

    <Fact>
    Public Sub SavedAccountLoadsAgainAndClearSignsOut()
        Dim store As New VelbedorAccountStore(NewFolder())
        store.Save(SignedSession())

        Dim loaded = store.Load()
        Assert.Equal(New String("a"c, 64), loaded.AccessToken)
        Assert.Equal("Ada", loaded.DisplayName)
        Assert.Equal(SignedSession().AccessTokenExpiresAtUtc, loaded.AccessTokenExpiresAtUtc)

        store.Save(SignedSession())
        store.Clear()
        Assert.Equal(String.Empty, store.Load().AccessToken)
    End Sub

    <Fact>
    Public Sub DamagedAccountFileReadsAsSignedOut()
        Dim folder = NewFolder()
        Dim store As New VelbedorAccountStore(folder)
        store.Save(SignedSession())
        Dim bytes = File.ReadAllBytes(Path.Combine(folder, "account.dat"))
        ' XOR with FF flips every bit of the middle byte. Load must then report a signed-out
        ' session rather than throw.
        bytes(bytes.Length \ 2) = bytes(bytes.Length \ 2) Xor CByte(&HFF)
        File.WriteAllBytes(Path.Combine(folder, "account.dat"), bytes)

        Assert.Equal(String.Empty, store.Load().AccessToken)
        ' Save refuses a token that is not hex with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() store.Save(New VelbedorAccountSession With {.AccessToken = "not hex"}))
    End Sub

    ''' <summary>
    ''' The rows cover null, empty, no dot, two dots, and two parts that are not base64.
    ''' </summary>
    <Theory>
    <InlineData(Nothing)>
    <InlineData("")>
    <InlineData("only-one-part")>
    <InlineData("a.b.c")>
    <InlineData("%%%.***")>
    Public Sub MalformedEntitlementIsRefused(signedEntitlement As String)
        Dim expires As DateTimeOffset
        Assert.False(SupporterEntitlementVerifier.TryValidate(signedEntitlement, "account", "connection", DateTimeOffset.UtcNow, expires))
    End Sub

    <Fact>
    Public Sub EntitlementSignedWithAnotherKeyIsRefused()
        ' Every field matches the arguments passed below, so only the signature can cause the
        ' refusal.
        Dim payload = Base64Url(Encoding.UTF8.GetBytes("{""product_key"":""velbedor-wow-mover"",""account_id"":""account"",""connection_id"":""connection"",""expires_at"":4102444800}"))
        Dim signature As Byte()
        ' A freshly generated 2048-bit key, which cannot match the verifier's built-in public key.
        Using otherKey As New RSACryptoServiceProvider(2048)
            signature = otherKey.SignData(Encoding.ASCII.GetBytes(payload), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
        End Using
        Dim expires As DateTimeOffset

        Assert.False(SupporterEntitlementVerifier.TryValidate(payload & "." & Base64Url(signature), "account", "connection", DateTimeOffset.UtcNow, expires))
        ' The output value is left at MinValue whenever validation fails.
        Assert.Equal(DateTimeOffset.MinValue, expires)
    End Sub
End Class
