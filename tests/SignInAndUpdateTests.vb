''' <summary>
''' Tests the browser sign-in callback parsing, the loopback wait for the browser's request, the
''' token response checks and the update check against a local website. Each refusal case changes
''' one thing from an accepted input, so it pins down a single rule. The last test drives the update
''' check through the main window, which an environment variable points at the local website.
''' </summary>
Public Class SignInAndUpdateTests
    Private Const Code As String = "aaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaaa"
    ''' <summary>
    ''' Starts with a line break, so it can be appended straight after a request line as its Host
    ''' header.
    ''' </summary>
    Private Const Host As String = vbCrLf & "Host: 127.0.0.1:5000"

    <Fact>
    Public Sub CallbackWithCodeOrDenialIsTaken()
        Dim received As String = Nothing
        Dim denied As Boolean
        ' The state arrives percent-encoded as s%2B1 and must decode to the expected "s+1"; the
        ' port in the Host header must match the 5000 passed in.
        Assert.True(VelbedorBrowserSignInService.TryParseCallback("GET /velbedor/callback?code=" & Code & "&state=s%2B1 HTTP/1.1" & Host, 5000, "s+1", received, denied))
        Assert.Equal(Code, received)
        Assert.False(denied)
        ' An access_denied error still counts as a parsed callback, with denied set; HTTP/1.0 is
        ' accepted as well.
        Assert.True(VelbedorBrowserSignInService.TryParseCallback("GET /velbedor/callback?error=access_denied&state=s1 HTTP/1.0" & Host, 5000, "s1", received, denied))
        Assert.True(denied)
    End Sub

    ''' <summary>
    ''' Each case breaks one rule: the POST method, another path, a localhost Host, a repeated or
    ''' missing Host header, a wrong or repeated state, an extra parameter, a short code, an error
    ''' other than access_denied, and a code with no value.
    ''' </summary>
    <Theory>
    <InlineData("POST /velbedor/callback?code=" & Code & "&state=s1 HTTP/1.1" & Host)>
    <InlineData("GET /other?code=" & Code & "&state=s1 HTTP/1.1" & Host)>
    <InlineData("GET /velbedor/callback?code=" & Code & "&state=s1 HTTP/1.1" & vbCrLf & "Host: localhost:5000")>
    <InlineData("GET /velbedor/callback?code=" & Code & "&state=s1 HTTP/1.1" & Host & Host)>
    <InlineData("GET /velbedor/callback?code=" & Code & "&state=s1 HTTP/1.1")>
    <InlineData("GET /velbedor/callback?code=" & Code & "&state=s2 HTTP/1.1" & Host)>
    <InlineData("GET /velbedor/callback?code=" & Code & "&state=s1&state=s1 HTTP/1.1" & Host)>
    <InlineData("GET /velbedor/callback?code=" & Code & "&state=s1&extra=1 HTTP/1.1" & Host)>
    <InlineData("GET /velbedor/callback?code=ABC&state=s1 HTTP/1.1" & Host)>
    <InlineData("GET /velbedor/callback?error=server_error&state=s1 HTTP/1.1" & Host)>
    <InlineData("GET /velbedor/callback?code&state=s1 HTTP/1.1" & Host)>
    Public Sub CallbacksThatDoNotFitAreRefused(request As String)
        Dim received As String = Nothing
        Dim denied As Boolean
        Assert.False(VelbedorBrowserSignInService.TryParseCallback(request, 5000, "s1", received, denied))
        ' On refusal the code output is left as Nothing.
        Assert.Null(received)
    End Sub

    <Fact>
    Public Async Function WaitForTheBrowserGivesTheCodeAndEndsOnCancel() As Task
        ' Port 0 lets the system pick a free port, which is read back below for the connection and
        ' the Host header.
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Try
            Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
            ' The wait starts before the client connects; the listener is already started, so the
            ' connection waits until it is accepted.
            Dim waiting = VelbedorBrowserSignInService.WaitForCodeAsync(listener, port, "s1", CancellationToken.None)
            Using browser As New Sockets.TcpClient()
                Await browser.ConnectAsync(IPAddress.Loopback, port)
                Dim request = Encoding.ASCII.GetBytes($"GET /velbedor/callback?code={Code}&state=s1 HTTP/1.1{vbCrLf}Host: 127.0.0.1:{port}{vbCrLf}{vbCrLf}")
                Await browser.GetStream().WriteAsync(request, 0, request.Length)
                Assert.Equal(Code, Await waiting)
            End Using

            ' With no browser connecting, the wait must end through cancellation after 200 ms;
            ' ThrowsAny also accepts derived types such as TaskCanceledException.
            Using cancellation As New CancellationTokenSource(TimeSpan.FromMilliseconds(200))
                Await Assert.ThrowsAnyAsync(Of OperationCanceledException)(Function() VelbedorBrowserSignInService.WaitForCodeAsync(listener, port, "s1", cancellation.Token))
            End Using
        Finally
            listener.Stop()
        End Try
    End Function

    ''' <summary>
    ''' Builds a token response that passes every check, and each optional argument replaces one
    ''' field so a case can break just that field. expires_in is written without quotes, as a JSON
    ''' number.
    ''' </summary>
    Private Shared Function TokenAnswer(Optional tokenType As String = "Bearer", Optional expiresIn As String = "3600", Optional token As String = Code, Optional account As String = "0f8fad5b-d9cb-469f-a165-70867728950e", Optional connection As String = "00112233445566778899aabbccddeeff") As JsonDocument
        Return JsonDocument.Parse($"{{""access_token"":""{token}"",""token_type"":""{tokenType}"",""expires_in"":{expiresIn},""connection_id"":""{connection}"",""account"":{{""public_id"":""{account}"",""display_name"":""Ada""}}}}")
    End Function

    <Fact>
    Public Sub TokenAnswerGivesTheSessionWithItsExpiry()
        Dim now = DateTimeOffset.UtcNow
        Using document = TokenAnswer()
            Dim session = VelbedorBrowserSignInService.ParseTokenResponse(document.RootElement, now)
            Assert.Equal(Code, session.AccessToken)
            Assert.Equal("Ada", session.DisplayName)
            ' Passing the same now makes the result exact: 3600 seconds after now is now plus one
            ' hour.
            Assert.Equal(now.AddHours(1), session.AccessTokenExpiresAtUtc)
        End Using
    End Sub

    ''' <summary>
    ''' A lowercase token type, an expiry of 0 or of 2592001 seconds (30 days and one second), the
    ''' short token ABC, an account id that is not a GUID, and a connection id in uppercase hex are
    ''' each refused.
    ''' </summary>
    <Theory>
    <InlineData("bearer", "3600", Code, "0f8fad5b-d9cb-469f-a165-70867728950e", "00112233445566778899aabbccddeeff")>
    <InlineData("Bearer", "0", Code, "0f8fad5b-d9cb-469f-a165-70867728950e", "00112233445566778899aabbccddeeff")>
    <InlineData("Bearer", "2592001", Code, "0f8fad5b-d9cb-469f-a165-70867728950e", "00112233445566778899aabbccddeeff")>
    <InlineData("Bearer", "3600", "ABC", "0f8fad5b-d9cb-469f-a165-70867728950e", "00112233445566778899aabbccddeeff")>
    <InlineData("Bearer", "3600", Code, "not-a-guid", "00112233445566778899aabbccddeeff")>
    <InlineData("Bearer", "3600", Code, "0f8fad5b-d9cb-469f-a165-70867728950e", "00112233445566778899AABBCCDDEEFF")>
    Public Sub TokenAnswersThatDoNotFitAreRefused(tokenType As String, expiresIn As String, token As String, account As String, connection As String)
        Using document = TokenAnswer(tokenType, expiresIn, token, account, connection)
            Assert.Throws(Of InvalidDataException)(Function() VelbedorBrowserSignInService.ParseTokenResponse(document.RootElement, DateTimeOffset.UtcNow))
        End Using
    End Sub

    ''' <summary>
    ''' Each case must fail with a message naming its problem: a 404 or 500 status, a null body,
    ''' another product, another channel, an unparsable version or a plain HTTP download link.
    ''' </summary>
    <Theory>
    <InlineData(404, "{}", "No update information")>
    <InlineData(500, "{}", "HTTP 500")>
    <InlineData(200, "null", "empty response")>
    <InlineData(200, "{""productId"":""other"",""channel"":""Stable"",""version"":""2.0""}", "is for product 'other'")>
    <InlineData(200, "{""productId"":""velbedor-wow-mover"",""channel"":""Beta"",""version"":""2.0""}", "'Beta' channel")>
    <InlineData(200, "{""productId"":""velbedor-wow-mover"",""channel"":""Stable"",""version"":""2.0-beta""}", "invalid version")>
    <InlineData(200, "{""productId"":""velbedor-wow-mover"",""channel"":""Stable"",""version"":""2.0"",""downloadUrl"":""http://example.test/""}", "must use HTTPS")>
    Public Async Function UpdateManifestsThatDoNotFitAreRefused(status As Integer, body As String, message As String) As Task
        Using website As New LocalWebsite(status, body)
            ' The exception types differ between cases, so any exception is accepted and only its
            ' message is checked.
            Dim refused = Await Assert.ThrowsAnyAsync(Of Exception)(Function() New HttpUpdateService(website.Url).CheckForUpdatesAsync("velbedor-wow-mover", "1.0", "Stable", CancellationToken.None))
            Assert.Contains(message, refused.Message)
        End Using
    End Function

    <Fact>
    Public Sub CheckForUpdatesTellsTheUserOfTheNewerVersion()
        Dim manifest = "{""productId"":""velbedor-wow-mover"",""channel"":""Stable"",""version"":""9.1"",""downloadUrl"":""https://example.test/download/9.1""}"
        Using website As New LocalWebsite(200, manifest)
            TestMainForm.OnWindowThread(
                Sub()
                    ' Points the window's update check at the local website.
                    Environment.SetEnvironmentVariable("VELBEDOR_WEBSITE", website.Url)
                    Try
                        UseTestAppData()
                        Using form = TestMainForm.Open()
                            form.btnCheckForUpdates.PerformClick()
                            ' The check finishes asynchronously, so the message loop is pumped
                            ' until its result arrives as a message.
                            TestMainForm.WaitFor(Function() form.Messages.Count > 0)
                            Assert.Contains("Version 9.1 is available", form.Messages(0))
                            Assert.Contains("https://example.test/download/9.1", form.Messages(0))
                        End Using
                    Finally
                        ' Cleared in Finally so that later windows do not reach this website.
                        Environment.SetEnvironmentVariable("VELBEDOR_WEBSITE", Nothing)
                    End Try
                End Sub)
            ' The requested path is built from the product id and the channel.
            Assert.Equal("/api/updates/velbedor-wow-mover/Stable", website.RequestedPath)
        End Using
    End Sub
End Class
