' Signs a desktop user in through the system browser with an authorization-code flow that uses an
' S256 code challenge, then turns the returned code into an account session. SignInAsync makes the
' verifier, challenge and state, opens a loopback listener on a free port, and opens the browser
' at the website's connect page with that listener as the redirect target. WaitForCodeAsync takes
' connections one at a time, reads each with ReadHeadersAsync, checks it with TryParseCallback and
' answers with ReplyAsync until a valid callback arrives. ExchangeCodeAsync then posts the code
' and verifier to the token endpoint, reads a size-capped reply through ReadLimitedResponseAsync
' and validates it in ParseTokenResponse. The same redirect URI goes into both the browser URL and
' the token request, and the same state is checked on the callback.
Imports System.Globalization
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions
Imports System.Threading

Public NotInheritable Class VelbedorBrowserSignInService
    ' VELBEDOR_WEBSITE, when set, points this at another website, such as a local stand-in.
    Private Shared ReadOnly Website As String = If(Environment.GetEnvironmentVariable("VELBEDOR_WEBSITE"), "https://wowmover.example")
    ''' <summary>
    ''' Sent as client_id both in the browser URL and in the token request form.
    ''' </summary>
    Private Const ClientId As String = "velbedor-wow-mover"

    ''' <summary>
    ''' Every member is shared, so the private constructor keeps the class from being instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the whole sign-in: browser launch, callback wait and token exchange share one token
    ''' that ends at caller cancellation or after ten minutes.
    ''' </summary>
    Public Shared Async Function SignInAsync(cancellationToken As CancellationToken) As Task(Of VelbedorAccountSession)
        ' Base64 of 32 bytes is 44 characters ending in one '=', so Base64Url yields a
        ' 43-character verifier.
        Dim verifier = Base64Url(RandomBytes(32))
        ' The challenge is the base64url SHA-256 of the ASCII verifier, which matches
        ' code_challenge_method=S256; only the verifier is sent later, in the token request.
        Dim challenge = Base64Url(SHA256.Create().ComputeHash(Encoding.ASCII.GetBytes(verifier)))
        ' A fresh random state per sign-in; TryParseCallback accepts a callback only if it returns
        ' this exact value.
        Dim expectedState = Base64Url(RandomBytes(32))
        ' Port 0 lets the operating system choose a free port, and binding to loopback keeps the
        ' listener off other network interfaces.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        Using timeoutSource = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
            timeoutSource.CancelAfter(TimeSpan.FromMinutes(10))
            Try
                listener.Start(5)
                ' The real port is known only after Start has bound the socket.
                Dim port = CType(listener.LocalEndpoint, IPEndPoint).Port
                Dim redirectUri = $"http://127.0.0.1:{port}/velbedor/callback"
                Dim browserUrl = $"{Website}/account/connect/?client_id={ClientId}&response_type=code&redirect_uri={Uri.EscapeDataString(redirectUri)}&state={Uri.EscapeDataString(expectedState)}&code_challenge={Uri.EscapeDataString(challenge)}&code_challenge_method=S256"
                ' Mono cannot open a URL through the shell, so on Unix xdg-open is started with it.
                Process.Start(If(Environment.OSVersion.Platform = PlatformID.Unix, New ProcessStartInfo("xdg-open", browserUrl) With {.UseShellExecute = False}, New ProcessStartInfo(browserUrl) With {.UseShellExecute = True}))

                Dim code = Await WaitForCodeAsync(listener, port, expectedState, timeoutSource.Token)
                ' Stopping as soon as a code arrives refuses further connections during the token
                ' exchange; the Finally stops it again on every other path, including cancellation
                ' and errors.
                listener.Stop()
                Return Await ExchangeCodeAsync(code, verifier, redirectUri, timeoutSource.Token)
            Finally
                listener.Stop()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns True either with a code and denied False, or with denied True and code Nothing; any
    ''' other request, including an error value other than access_denied, returns False.
    ''' </summary>
    Friend Shared Function TryParseCallback(request As String, port As Integer, expectedState As String, ByRef code As String, ByRef denied As Boolean) As Boolean
        code = Nothing
        denied = False
        ' The 8192 cap matches ReadHeadersAsync, which hands over Nothing when it gives up
        ' reading.
        If String.IsNullOrEmpty(request) OrElse request.Length > 8192 Then Return False

        ' The text holds no trailing blank line, so the first line is the request line and the
        ' rest are headers.
        Dim lines = request.Split({vbCrLf}, StringSplitOptions.None)
        Dim parts = lines(0).Split({" "c}, StringSplitOptions.None)
        ' Only GET over HTTP/1.0 or 1.1 whose target starts with the callback path plus '?' is
        ' accepted; the bare path or any other path fails.
        If parts.Length <> 3 OrElse parts(0) <> "GET" OrElse (parts(2) <> "HTTP/1.1" AndAlso parts(2) <> "HTTP/1.0") OrElse Not parts(1).StartsWith("/velbedor/callback?", StringComparison.Ordinal) Then Return False

        Dim hostCount = 0
        For lineIndex = 1 To lines.Length - 1
            If lines(lineIndex).StartsWith("Host:", StringComparison.OrdinalIgnoreCase) Then
                hostCount += 1
                If Not String.Equals(lines(lineIndex).Substring(5).Trim(), $"127.0.0.1:{port}", StringComparison.Ordinal) Then Return False
            End If
        Next
        If hostCount <> 1 Then Return False

        Dim values As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Try
            ' An empty pair, as from "&&" or a trailing '&', has no '=' and is rejected below.
            For Each pair In parts(1).Substring("/velbedor/callback?".Length).Split({"&"c}, StringSplitOptions.None)
                Dim separator = pair.IndexOf("="c)
                ' IndexOf gives -1 when '=' is absent and 0 for an empty key such as "=x"; both
                ' reject the request.
                If separator < 1 Then Return False
                ' '+' becomes a space before unescaping, so "a+b" reads as "a b" while "%2B" stays
                ' a literal plus.
                Dim key = Uri.UnescapeDataString(pair.Substring(0, separator).Replace("+", " "))
                Dim value = Uri.UnescapeDataString(pair.Substring(separator + 1).Replace("+", " "))
                ' A repeated key, as in "state=a&state=b", rejects the whole request rather than
                ' picking one.
                If values.ContainsKey(key) Then Return False
                values.Add(key, value)
            Next
        Catch ex As UriFormatException
            Return False
        End Try

        Dim returnedState As String = Nothing
        ' Exactly two parameters are allowed: state plus either error or code, so
        ' "state=…&code=…&x=1" fails on the count.
        If values.Count <> 2 OrElse Not values.TryGetValue("state", returnedState) OrElse Not String.Equals(returnedState, expectedState, StringComparison.Ordinal) Then Return False
        Dim callbackError As String = Nothing
        ' Only access_denied counts as a denial; other error values return False so the loop keeps
        ' waiting for a valid callback.
        If values.TryGetValue("error", callbackError) Then
            denied = callbackError = "access_denied"
            Return denied
        End If
        ' The code must be exactly 64 lowercase hex characters; code is cleared so the caller
        ' never receives a rejected value.
        If Not values.TryGetValue("code", code) OrElse Not Regex.IsMatch(code, "\A[a-f0-9]{64}\z") Then
            code = Nothing
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Loops over connections until one carries a valid callback; bad requests get a 400 page and
    ''' slow or broken ones are dropped, and the loop continues in both cases.
    ''' </summary>
    Friend Shared Async Function WaitForCodeAsync(listener As TcpListener, port As Integer, expectedState As String, cancellationToken As CancellationToken) As Task(Of String)
        While True
            cancellationToken.ThrowIfCancellationRequested()
            ' net48 has no cancellable accept: the wait ends when the token is cancelled, and the
            ' pending accept ends when SignInAsync stops the listener.
            Dim acceptTask = listener.AcceptTcpClientAsync()
            Await Task.WhenAny(acceptTask, Task.Delay(Timeout.Infinite, cancellationToken))
            ' If the token won the race, this throws before the still-pending accept is awaited.
            cancellationToken.ThrowIfCancellationRequested()
            Using client = Await acceptTask
                Using stream = client.GetStream()
                    Using requestDeadline = CancellationTokenSource.CreateLinkedTokenSource(cancellationToken)
                        ' Each connection gets five seconds to send its headers and take the
                        ' reply, so one silent client delays the next accept only briefly rather
                        ' than until the ten-minute limit.
                        requestDeadline.CancelAfter(TimeSpan.FromSeconds(5))
                        Dim request As String = Nothing
                        Try
                            request = Await ReadHeadersAsync(stream, requestDeadline.Token)
                        Catch ex As OperationCanceledException When Not cancellationToken.IsCancellationRequested
                            Continue While
                        Catch ex As IOException
                            Continue While
                        End Try
                        Dim callbackCode As String = Nothing
                        Dim denied As Boolean
                        ' A Nothing request from ReadHeadersAsync fails here too and gets the 400
                        ' page.
                        If Not TryParseCallback(request, port, expectedState, callbackCode, denied) Then
                            Try
                                ' A failure to deliver the 400 page is ignored; the connection is
                                ' disposed and waiting resumes.
                                Await ReplyAsync(stream, False, requestDeadline.Token)
                            Catch ex As IOException
                            Catch ex As OperationCanceledException When Not cancellationToken.IsCancellationRequested
                            End Try
                            Continue While
                        End If

                        Try
                            ' A denial also gets the 200 page before the exception below is
                            ' thrown.
                            Await ReplyAsync(stream, True, requestDeadline.Token)
                        Catch ex As IOException
                        Catch ex As OperationCanceledException When Not cancellationToken.IsCancellationRequested
                        End Try
                        ' A denial surfaces as a cancellation, so SignInAsync ends without
                        ' attempting a token exchange.
                        If denied Then Throw New OperationCanceledException("Sign-in was cancelled on the website.", cancellationToken)
                        Return callbackCode
                    End Using
                End Using
            End Using
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads 256-byte chunks as ASCII until a blank line, returning the text before it; a closed
    ''' connection or headers past 8192 characters give Nothing. One chunk may push the buffer past
    ''' 8192 before the size check, but a blank line found beyond index 8192, such as at 9000, still
    ''' yields Nothing.
    ''' </summary>
    Private Shared Async Function ReadHeadersAsync(stream As NetworkStream, cancellationToken As CancellationToken) As Task(Of String)
        Dim buffer(255) As Byte
        Dim headers = New StringBuilder()
        While headers.Length <= 8192
            Dim bytesRead = Await stream.ReadAsync(buffer, 0, buffer.Length, cancellationToken)
            If bytesRead = 0 Then Return Nothing
            headers.Append(Encoding.ASCII.GetString(buffer, 0, bytesRead))
            Dim terminator = headers.ToString().IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
            ' Any bytes after the blank line are dropped, since only the request line and headers
            ' are parsed.
            If terminator >= 0 Then Return If(terminator <= 8192, headers.ToString(0, terminator), Nothing)
        End While
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes a fixed HTML page, with status 200 when accepted and 400 otherwise, and nothing taken
    ''' from the request.
    ''' </summary>
    Private Shared Async Function ReplyAsync(stream As NetworkStream, accepted As Boolean, cancellationToken As CancellationToken) As Task
        Dim title = If(accepted, "Return to WoW Mover", "Connection not accepted")
        Dim message = If(accepted, "Your browser step is complete. Return to Velbedor WoW Mover to view your account status.", "Return to Velbedor WoW Mover and select Sign In to start again.")
        Dim html = "<!doctype html><html lang=""en""><head><meta charset=""utf-8""><meta name=""viewport"" content=""width=device-width, initial-scale=1""><title>Velbedor WoW Mover</title><style>" &
            "*{box-sizing:border-box}body{margin:0;min-height:100vh;display:grid;place-items:center;padding:24px;background:#101419;color:#edf3f7;font-family:Segoe UI,Arial,sans-serif}" &
            "main{width:100%;max-width:540px;padding:42px 36px;background:#1b222a;border:1px solid #33404b;border-top:4px solid #36c5e9;border-radius:16px;box-shadow:0 20px 60px rgba(0,0,0,.3)}" &
            ".brand{margin:0 0 28px;color:#36c5e9;font-size:13px;font-weight:700;letter-spacing:2px}h1{margin:0 0 18px;font-size:30px;line-height:1.2}" &
            ".message{margin:0;color:#c7d2dc;font-size:17px;line-height:1.7}footer{margin-top:30px;padding-top:20px;border-top:1px solid #33404b;color:#94a5b4;font-size:14px}" &
            "@media(max-width:480px){main{padding:30px 24px}h1{font-size:26px}}</style></head><body><main aria-labelledby=""heading""><p class=""brand"">VELBEDOR TECHNOLOGIES</p><h1 id=""heading"">" &
            title & "</h1><p class=""message"">" & message & "</p><footer>You can close this browser tab.</footer></main></body></html>"
        ' Content-Length must count the UTF-8 bytes of the body, not the characters of the string.
        Dim body = Encoding.UTF8.GetBytes(html)
        Dim status = If(accepted, "200 OK", "400 Bad Request")
        ' Connection: close matches the caller disposing each connection after this single reply.
        Dim headers = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf &
                                              "Content-Type: text/html; charset=utf-8" & vbCrLf &
                                              "Cache-Control: no-store" & vbCrLf &
                                              "Referrer-Policy: no-referrer" & vbCrLf &
                                              "Content-Security-Policy: default-src 'none'; style-src 'unsafe-inline'; base-uri 'none'; frame-ancestors 'none'; form-action 'none'" & vbCrLf &
                                              "X-Content-Type-Options: nosniff" & vbCrLf &
                                              "Connection: close" & vbCrLf &
                                              "Content-Length: " & body.Length.ToString(CultureInfo.InvariantCulture) & vbCrLf & vbCrLf)
        Await stream.WriteAsync(headers, 0, headers.Length, cancellationToken)
        Await stream.WriteAsync(body, 0, body.Length, cancellationToken)
    End Function

    Private Shared Async Function ExchangeCodeAsync(code As String, verifier As String, redirectUri As String, cancellationToken As CancellationToken) As Task(Of VelbedorAccountSession)
        ' Redirects are not followed; a 3xx reply is not a success status, so it throws below.
        Using handler As New HttpClientHandler() With {.AllowAutoRedirect = False}
            Using client As New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(30)}
                Dim fields As New Dictionary(Of String, String) From {
                    {"grant_type", "authorization_code"},
                    {"code", code},
                    {"code_verifier", verifier},
                    {"client_id", ClientId},
                    {"redirect_uri", redirectUri}
                }
                Using content As New FormUrlEncodedContent(fields)
                    Using request As New HttpRequestMessage(HttpMethod.Post, $"{Website}/api/desktop/token/") With {.Content = content}
                        ' Headers-only completion leaves the body unbuffered, so
                        ' ReadLimitedResponseAsync can enforce its size cap while streaming.
                        Using response = Await client.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                            ' The message omits the server's reply body, so nothing from a failed
                            ' response reaches the user.
                            If Not response.IsSuccessStatusCode Then Throw New HttpRequestException("Website sign-in could not be completed. Start Sign In again.")
                            Dim json = Await ReadLimitedResponseAsync(response, cancellationToken)
                            Using document = JsonDocument.Parse(json)
                                ' The current time is taken after the body is read and becomes
                                ' both LastSeenUtc and the base for the expiry.
                                Return ParseTokenResponse(document.RootElement, DateTimeOffset.UtcNow)
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' A missing property makes GetProperty throw, while a JSON null string becomes Nothing and
    ''' fails the checks below; every failed check becomes one InvalidDataException.
    ''' </summary>
    Friend Shared Function ParseTokenResponse(root As JsonElement, utcNow As DateTimeOffset) As VelbedorAccountSession
        Dim account = root.GetProperty("account")
        Dim session As New VelbedorAccountSession With {
            .AccessToken = root.GetProperty("access_token").GetString(),
            .AccountId = account.GetProperty("public_id").GetString(),
            .DisplayName = account.GetProperty("display_name").GetString(),
            .ConnectionId = root.GetProperty("connection_id").GetString(),
            .LastSeenUtc = utcNow
        }
        Dim tokenType = root.GetProperty("token_type").GetString()
        Dim expiresInSeconds As Integer
        Dim accountId As Guid
        ' expires_in must fit in an Int32 and lie in 1 through 2592000, the token and connection
        ' id must be lowercase hex of 64 and 32 characters, and the account id must be a
        ' hyphenated GUID.
        If tokenType <> "Bearer" OrElse Not root.GetProperty("expires_in").TryGetInt32(expiresInSeconds) OrElse
           expiresInSeconds <= 0 OrElse expiresInSeconds > 2592000 OrElse
           session.AccessToken Is Nothing OrElse Not Regex.IsMatch(session.AccessToken, "\A[a-f0-9]{64}\z") OrElse
           Not Guid.TryParseExact(session.AccountId, "D", accountId) OrElse
           session.ConnectionId Is Nothing OrElse Not Regex.IsMatch(session.ConnectionId, "\A[a-f0-9]{32}\z") OrElse
           session.DisplayName Is Nothing OrElse session.DisplayName.Length > 200 Then
            Throw New InvalidDataException("The website returned an invalid account connection.")
        End If
        ' For example expires_in 3600 puts the expiry one hour after utcNow.
        session.AccessTokenExpiresAtUtc = utcNow.AddSeconds(expiresInSeconds)
        Return session
    End Function

    ''' <summary>
    ''' Reads at most 16384 bytes in 1024-byte chunks: a body of exactly 16384 bytes passes, but any
    ''' read past that throws before the bytes are kept.
    ''' </summary>
    Friend Shared Async Function ReadLimitedResponseAsync(response As HttpResponseMessage, cancellationToken As CancellationToken) As Task(Of String)
        Using stream = Await response.Content.ReadAsStreamAsync()
            Using memory As New MemoryStream()
                Dim buffer(1023) As Byte
                While True
                    Dim bytesRead = Await stream.ReadAsync(buffer, 0, buffer.Length, cancellationToken)
                    If bytesRead = 0 Then Exit While
                    If memory.Length + bytesRead > 16384 Then Throw New InvalidDataException("The website response was too large.")
                    memory.Write(buffer, 0, bytesRead)
                End While
                ' The body is decoded as UTF-8 whatever charset the response declares.
                Return Encoding.UTF8.GetString(memory.ToArray())
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Uses the cryptographic random generator, since these bytes become the verifier and the
    ''' state.
    ''' </summary>
    Private Shared Function RandomBytes(count As Integer) As Byte()
        Dim bytes(count - 1) As Byte
        Using generator = RandomNumberGenerator.Create()
            generator.GetBytes(bytes)
        End Using
        Return bytes
    End Function

    Private Shared Function Base64Url(bytes As Byte()) As String
        ' Maps '+' to '-' and '/' to '_' and drops '=' padding, so the value needs no escaping in
        ' a URL query.
        Return Convert.ToBase64String(bytes).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function
End Class
