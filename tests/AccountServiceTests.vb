''' <summary>
''' Drives VelbedorAccountService through a fake HTTP handler, an account store in a fresh folder
''' and a fixed clock. Each test saves a session, builds the service with SignedInService, then
''' calls RefreshAsync, SignOutAsync, GetStatus or CheckpointClock. The tests check the status the
''' service reports, the requests it sends and what the store holds afterwards. The shared helpers
''' make an accepted answer and a healthy session, and each test changes one thing away from them.
''' </summary>
Public Class AccountServiceTests
    Private Const Token As String = "0123456789abcdef0123456789abcdef0123456789abcdef0123456789abcdef"
    Private Const AccountId As String = "0f8fad5b-d9cb-469f-a165-70867728950e"
    Private Const ConnectionId As String = "00112233445566778899aabbccddeeff"
    ''' <summary>
    ''' A fixed clock, passed to the service as Function() Now, so every time check gives the same
    ''' result on each run.
    ''' </summary>
    Private Shared ReadOnly Now As New DateTimeOffset(2026, 12, 16, 12, 0, 0, TimeSpan.Zero)

    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own store folder and its
    ''' own fake website.
    ''' </summary>
    Private ReadOnly store As New VelbedorAccountStore(NewFolder())
    Private ReadOnly website As New FakeWebsiteHandler()

    ''' <summary>
    ''' With the defaults, the answer matches the session that Session builds, so it is accepted.
    ''' Each optional argument lets one field differ, which the theory at the end uses.
    ''' </summary>
    Private Shared Function FreeAnswer(Optional product As String = "velbedor-wow-mover", Optional account As String = AccountId, Optional connection As String = ConnectionId, Optional status As String = "free") As String
        Return $"{{""product_key"":""{product}"",""connection_id"":""{connection}"",""status"":""{status}"",""signed_entitlement"":""e30.e30"",""account"":{{""public_id"":""{account}"",""display_name"":""Ada""}}}}"
    End Function

    ''' <summary>
    ''' By default the token expires thirty days after Now and was last seen an hour before it, so
    ''' neither the expiry check nor the clock check trips.
    ''' </summary>
    Private Shared Function Session(Optional lastSeen As DateTimeOffset? = Nothing, Optional expires As DateTimeOffset? = Nothing) As VelbedorAccountSession
        Return New VelbedorAccountSession With {
            .AccessToken = Token, .AccountId = AccountId, .DisplayName = "Ada", .ConnectionId = ConnectionId,
            .AccessTokenExpiresAtUtc = If(expires, Now.AddDays(30)), .LastSeenUtc = If(lastSeen, Now.AddHours(-1))
        }
    End Function

    ''' <summary>
    ''' The session is saved before the service is built, so GetStatus reflects it straight away, as
    ''' the clock test shows.
    ''' </summary>
    Private Function SignedInService(Optional stored As VelbedorAccountSession = Nothing) As VelbedorAccountService
        store.Save(If(stored, Session()))
        Return New VelbedorAccountService(store, New HttpClient(website), Function() Now)
    End Function

    Private Shared Function Answer(status As HttpStatusCode, Optional body As String = "") As HttpResponseMessage
        Return New HttpResponseMessage(status) With {.Content = New StringContent(body)}
    End Function

    <Fact>
    Public Async Function RefreshOfAFreeAccountKeepsItConnectedWithFreeFeatures() As Task
        website.Respond = Function(sent) Answer(HttpStatusCode.OK, FreeAnswer())
        Dim service = SignedInService()

        Await service.RefreshAsync(CancellationToken.None)

        Dim status = service.GetStatus()
        Assert.True(status.IsConnected)
        Assert.False(status.IsSupporter)
        Assert.Equal("This account does not currently have WoW Mover support. Free features are active.", status.Message)
        Dim request = Assert.Single(website.Requests)
        Assert.EndsWith("/api/desktop/entitlements/", request.RequestUri.AbsolutePath)
        Assert.Equal(Token, request.Headers.Authorization.Parameter)
        ' A successful refresh records the clock's Now as the last-seen time; the stored value was
        ' an hour earlier.
        Assert.Equal(Now, store.Load().LastSeenUtc)
    End Function

    <Fact>
    Public Async Function UnauthorizedAnswerSignsOutWithItsNotice() As Task
        website.Respond = Function(sent) Answer(HttpStatusCode.Unauthorized)
        Dim service = SignedInService()

        Await service.RefreshAsync(CancellationToken.None)

        Assert.False(service.GetStatus().IsConnected)
        Assert.Equal("Your account connection is no longer valid. Sign in again.", service.GetStatus().Message)
        ' A 401 answer clears the saved token, not just the status shown.
        Assert.Equal(String.Empty, store.Load().AccessToken)
    End Function

    <Fact>
    Public Async Function OutageMarksTheWebsiteUnavailableAndKeepsTheAccount() As Task
        website.Respond = Function(sent) Answer(HttpStatusCode.ServiceUnavailable)
        Dim service = SignedInService()
        Dim changes = 0
        AddHandler service.StatusChanged, Sub(sender, e) changes += 1

        Await service.RefreshAsync(CancellationToken.None)

        ' A 503 answer raises StatusChanged exactly once. It keeps the account connected and its
        ' token saved.
        Assert.Equal(1, changes)
        Assert.True(service.GetStatus().IsConnected)
        Assert.StartsWith("Website unavailable.", service.GetStatus().Message)
        Assert.Equal(Token, store.Load().AccessToken)
    End Function

    <Fact>
    Public Async Function SignOutRevokesTheTokenAndClearsTheSavedAccount() As Task
        website.Respond = Function(sent) Answer(HttpStatusCode.NoContent)
        Dim service = SignedInService()

        Await service.SignOutAsync()

        Dim request = Assert.Single(website.Requests)
        Assert.EndsWith("/api/desktop/logout/", request.RequestUri.AbsolutePath)
        Assert.Equal(Token, request.Headers.Authorization.Parameter)
        Assert.Equal(String.Empty, store.Load().AccessToken)
        Assert.Equal("Signed out on this PC. Free features are active.", service.GetStatus().Message)
    End Function

    <Fact>
    Public Sub ClockSetBackAndExpiredConnectionGiveFreeFeatures()
        ' A last-seen time five minutes after Now means the clock was set back, which gives free
        ' features.
        Dim setBack = SignedInService(Session(lastSeen:=Now.AddMinutes(5)))
        Assert.StartsWith("Check your PC's date and time", setBack.GetStatus().Message)
        Assert.False(setBack.GetStatus().IsSupporter)

        ' An expiry equal to Now already counts as expired.
        Dim expired = SignedInService(Session(expires:=Now))
        Assert.StartsWith("Your account connection expired.", expired.GetStatus().Message)

        ' The checkpoint only moves the last-seen time forward.
        expired.CheckpointClock()
        Assert.Equal(Now, store.Load().LastSeenUtc)
    End Sub

    ''' <summary>
    ''' Each row changes one field of an otherwise accepted answer: product, account, connection, or
    ''' an unknown or "supporter" status. Each must throw InvalidDataException.
    ''' </summary>
    <Theory>
    <InlineData("other-product", AccountId, ConnectionId, "free")>
    <InlineData("velbedor-wow-mover", "1f8fad5b-d9cb-469f-a165-70867728950e", ConnectionId, "free")>
    <InlineData("velbedor-wow-mover", AccountId, "ffffffffffffffffffffffffffffffff", "free")>
    <InlineData("velbedor-wow-mover", AccountId, ConnectionId, "gold")>
    <InlineData("velbedor-wow-mover", AccountId, ConnectionId, "supporter")>
    Public Sub EntitlementAnswersThatDoNotFitAreRefused(product As String, account As String, connection As String, status As String)
        Using document = JsonDocument.Parse(FreeAnswer(product, account, connection, status))
            Assert.Throws(Of InvalidDataException)(Function() VelbedorAccountService.ParseEntitlementResponse(document.RootElement, Session(), Now))
        End Using
    End Sub
End Class
