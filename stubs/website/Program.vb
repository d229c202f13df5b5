' Stands in for the vendor's website, which is a sign-in service and cannot be had here. It does
' the work of each endpoint that the program calls, holding its state in memory: the browser
' sign-in with its one-time code, the token exchange, the account status (always Free: it has no
' key to sign a Supporter entitlement), sign-out and the update manifest.
' Usage: VelbedorWebsite.exe PORT DISPLAY_NAME VERSION
Module Program
    Private Const ClientId As String = "velbedor-wow-mover"
    Private Const ProductKey As String = "velbedor-wow-mover"

    Private displayName As String
    Private latestVersion As String
    Private ReadOnly accountId As String = Guid.NewGuid().ToString("D")
    ''' <summary>
    ''' One-time codes waiting for their exchange, each with its challenge and redirect URI.
    ''' </summary>
    Private ReadOnly codes As New Dictionary(Of String, Tuple(Of String, String))
    ''' <summary>
    ''' Access tokens that are not revoked, each with its connection id.
    ''' </summary>
    Private ReadOnly tokens As New Dictionary(Of String, String)

    Sub Main(args As String())
        If args.Length <> 3 Then
            Console.Error.WriteLine("Usage: VelbedorWebsite.exe PORT DISPLAY_NAME VERSION")
            Environment.Exit(2)
        End If
        displayName = args(1)
        latestVersion = args(2)
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{Integer.Parse(args(0))}/")
        listener.Start()
        Console.WriteLine($"Website stand-in on http://127.0.0.1:{args(0)}")
        While True
            Dim context = listener.GetContext()
            Try
                Handle(context.Request, context.Response)
                Console.WriteLine($"{context.Request.HttpMethod} {context.Request.Url.AbsolutePath} {context.Response.StatusCode}")
                context.Response.Close()
            Catch ex As Exception
                ' A request that the listener has already answered, or a client that went away.
                Console.Error.WriteLine($"{context.Request.HttpMethod} {context.Request.Url.AbsolutePath}: {ex.Message}")
                context.Response.Abort()
            End Try
        End While
    End Sub

    Private Sub Handle(request As HttpListenerRequest, response As HttpListenerResponse)
        Dim path = request.Url.AbsolutePath
        Dim segments = path.Trim("/"c).Split("/"c)
        If request.HttpMethod = "GET" AndAlso path = "/account/connect/" Then
            Connect(request.QueryString, response)
        ElseIf request.HttpMethod = "POST" AndAlso path = "/api/desktop/token/" Then
            Using reader As New IO.StreamReader(request.InputStream)
                ExchangeCode(HttpUtility.ParseQueryString(reader.ReadToEnd()), response)
            End Using
        ElseIf request.HttpMethod = "POST" AndAlso path = "/api/desktop/entitlements/" Then
            Dim token = BearerToken(request)
            If token Is Nothing Then
                response.StatusCode = 401
            Else
                WriteJson(response, New With {
                    .product_key = ProductKey,
                    .connection_id = tokens(token),
                    .status = "free",
                    .account = New With {.public_id = accountId, .display_name = displayName}
                })
            End If
        ElseIf request.HttpMethod = "POST" AndAlso path = "/api/desktop/logout/" Then
            Dim token = BearerToken(request)
            If token IsNot Nothing Then tokens.Remove(token)
            response.StatusCode = 204
        ElseIf request.HttpMethod = "GET" AndAlso segments.Length = 4 AndAlso path.StartsWith("/api/updates/", StringComparison.Ordinal) Then
            If Uri.UnescapeDataString(segments(2)) <> ProductKey Then
                response.StatusCode = 404
                Return
            End If
            WriteJson(response, New With {
                .productId = ProductKey,
                .version = latestVersion,
                .channel = Uri.UnescapeDataString(segments(3)),
                .downloadUrl = $"https://www.vendor.example/downloads/wow-mover/{latestVersion}/",
                .releaseNotesUrl = $"https://www.vendor.example/wow-mover/releases/{latestVersion}/",
                .publishedUtc = DateTime.UtcNow,
                .isMandatory = False
            })
        Else
            response.StatusCode = 404
        End If
    End Sub

    ''' <summary>
    ''' Acts as if the user signed in and approved: redirects to the program's loopback listener
    ''' with the state and a new one-time code.
    ''' </summary>
    Private Sub Connect(query As Specialized.NameValueCollection, response As HttpListenerResponse)
        Dim redirectUri As Uri = Nothing
        If query("client_id") <> ClientId OrElse query("response_type") <> "code" OrElse query("code_challenge_method") <> "S256" OrElse
           String.IsNullOrEmpty(query("state")) OrElse String.IsNullOrEmpty(query("code_challenge")) OrElse
           Not Uri.TryCreate(query("redirect_uri"), UriKind.Absolute, redirectUri) OrElse redirectUri.Scheme <> Uri.UriSchemeHttp OrElse Not redirectUri.IsLoopback Then
            response.StatusCode = 400
            Return
        End If
        Dim code = RandomHex(32)
        codes(code) = Tuple.Create(query("code_challenge"), query("redirect_uri"))
        response.Redirect($"{query("redirect_uri")}?code={code}&state={Uri.EscapeDataString(query("state"))}")
    End Sub

    Private Sub ExchangeCode(form As Specialized.NameValueCollection, response As HttpListenerResponse)
        Dim code = If(form("code"), String.Empty)
        Dim waiting As Tuple(Of String, String) = Nothing
        ' The code is used up by the first exchange, whether or not the rest is right.
        Dim known = codes.TryGetValue(code, waiting)
        codes.Remove(code)
        If Not known OrElse form("grant_type") <> "authorization_code" OrElse form("client_id") <> ClientId OrElse
           form("redirect_uri") <> waiting.Item2 OrElse Challenge(If(form("code_verifier"), String.Empty)) <> waiting.Item1 Then
            response.StatusCode = 400
            Return
        End If
        Dim token = RandomHex(32)
        tokens(token) = RandomHex(16)
        WriteJson(response, New With {
            .access_token = token,
            .token_type = "Bearer",
            .expires_in = 2592000,
            .connection_id = tokens(token),
            .account = New With {.public_id = accountId, .display_name = displayName}
        })
    End Sub

    ''' <summary>
    ''' The request's token when it is known and not revoked, else Nothing.
    ''' </summary>
    Private Function BearerToken(request As HttpListenerRequest) As String
        Dim header = If(request.Headers("Authorization"), String.Empty)
        If Not header.StartsWith("Bearer ", StringComparison.Ordinal) Then Return Nothing
        Dim token = header.Substring(7)
        Return If(tokens.ContainsKey(token), token, Nothing)
    End Function

    Private Function Challenge(verifier As String) As String
        Using sha = SHA256.Create()
            Return Convert.ToBase64String(sha.ComputeHash(Encoding.ASCII.GetBytes(verifier))).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Using
    End Function

    Private Function RandomHex(byteCount As Integer) As String
        Dim bytes(byteCount - 1) As Byte
        Using generator = RandomNumberGenerator.Create()
            generator.GetBytes(bytes)
        End Using
        Return BitConverter.ToString(bytes).Replace("-", "").ToLowerInvariant()
    End Function

    Private Sub WriteJson(response As HttpListenerResponse, value As Object)
        Dim body = JsonSerializer.SerializeToUtf8Bytes(value)
        response.ContentType = "application/json"
        response.ContentLength64 = body.Length
        response.OutputStream.Write(body, 0, body.Length)
    End Sub
End Module
