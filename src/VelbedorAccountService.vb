' Keeps the desktop account session and reports whether supporter access is available. It loads
' the saved session once, answers status questions from memory, and changes the session by signing
' in through the browser, refreshing entitlements from the website, checkpointing the clock or
' signing out. After construction, every session change happens while the single-permit semaphore
' is held, so these operations never overlap. The unavailable flag and the notice text feed
' GetStatus, and StatusChanged tells listeners to read it again.
Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Threading

Public NotInheritable Class VelbedorAccountService
    ' VELBEDOR_WEBSITE, when set, points this at another website, such as a local stand-in.
    Private Shared ReadOnly Website As String = If(Environment.GetEnvironmentVariable("VELBEDOR_WEBSITE"), "https://www.vendor.example")

    Private ReadOnly store As VelbedorAccountStore
    Private ReadOnly http As HttpClient
    Private ReadOnly clock As Func(Of DateTimeOffset)
    ''' <summary>
    ''' One permit serializes all session changes; CheckpointClock uses Wait(0), so it skips its
    ''' work rather than block behind a network call.
    ''' </summary>
    Private ReadOnly gate As New SemaphoreSlim(1, 1)
    ''' <summary>
    ''' An empty access token means no account is connected; each change swaps in a new object
    ''' instead of editing this one.
    ''' </summary>
    Private session As VelbedorAccountSession
    ''' <summary>
    ''' Set when a refresh fails on the network or on the response; cleared by sign-in, a successful
    ''' refresh or sign-out.
    ''' </summary>
    Private unavailable As Boolean
    ''' <summary>
    ''' When it is empty, GetStatus uses its default wording.
    ''' </summary>
    Private notice As String = String.Empty

    Public Event StatusChanged As EventHandler

    Friend Sub New(accountStore As VelbedorAccountStore, client As HttpClient, utcClock As Func(Of DateTimeOffset))
        store = accountStore
        http = client
        clock = utcClock
        ' The session is loaded only here; later changes come from the methods below.
        session = store.Load()
    End Sub

    ''' <summary>
    ''' Reads the in-memory session without the gate or the network, checking in order: no token,
    ''' clock turned back, token expired, then entitlement.
    ''' </summary>
    Public Function GetStatus() As VelbedorAccountStatus
        Dim status As New VelbedorAccountStatus With {
            .IsConnected = Not String.IsNullOrEmpty(session.AccessToken),
            .DisplayName = session.DisplayName
        }
        If Not status.IsConnected Then
            status.Message = If(notice = "", "No account connected. Free features are active.", notice)
            Return status
        End If

        Dim now = clock()
        ' A last-seen time more than two minutes past now means the clock went backwards. For
        ' example, last seen at 12:10 and now 12:05 gives 12:10 > 12:07, so supporter access is
        ' withheld, because the entitlement below is checked against this clock.
        If session.LastSeenUtc > now.AddMinutes(2) Then
            status.Message = "Check your PC's date and time, then refresh your account status. Free features are active."
            Return status
        End If
        ' An expiry equal to now already counts as expired.
        If now >= session.AccessTokenExpiresAtUtc Then
            status.Message = "Your account connection expired. Sign out, then sign in again. Free features are active."
            Return status
        End If

        Dim expires As DateTimeOffset
        ' Validated on every call against the stored account and connection ids and the current
        ' time, rather than trusting a saved flag.
        status.IsSupporter = SupporterEntitlementVerifier.TryValidate(session.SignedEntitlement, session.AccountId, session.ConnectionId, now, expires)
        If status.IsSupporter Then
            status.ExpiresAtUtc = expires
            Dim local = expires.ToLocalTime().ToString("g")
            ' While the website is unreachable, an entitlement that still validates keeps
            ' supporter access until its own expiry.
            status.Message = If(unavailable, "Website unavailable. Supporter access is available until " & local & ".", "Supporter access verified until " & local & ".")
        Else
            status.Message = If(unavailable, "Website unavailable. No current verified Supporter access is available. Free features are active.", If(notice = "", "Connected. Free features are active. Refresh to check product support.", notice))
        End If
        Return status
    End Function

    ''' <summary>
    ''' Moves the saved last-seen time forward so that a later clock rollback can be detected.
    ''' </summary>
    Public Sub CheckpointClock()
        If Not gate.Wait(0) Then Return
        Try
            If session.AccessToken = "" Then Return
            ' The saved time never decreases, and an unchanged clock causes no write.
            If clock() <= session.LastSeenUtc Then Return
            Dim [next] = CloneSession(session)
            [next].LastSeenUtc = clock()
            ' The copy is saved before it is swapped in, so a failed save leaves the in-memory
            ' session as it was.
            store.Save([next])
            session = [next]
        Finally
            gate.Release()
        End Try
    End Sub

    Private Sub MarkUnavailable()
        ' The session and entitlement are kept; only the status message changes.
        unavailable = True
        RaiseEvent StatusChanged(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' GetProperty throws KeyNotFoundException for a missing property, and GetString throws
    ''' InvalidOperationException for a wrong JSON kind; RefreshCoreAsync treats both as a bad
    ''' response.
    ''' </summary>
    Friend Shared Function ParseEntitlementResponse(root As JsonElement, current As VelbedorAccountSession, utcNow As DateTimeOffset) As VelbedorAccountSession
        Dim account = root.GetProperty("account")
        If root.GetProperty("product_key").GetString() <> "velbedor-wow-mover" OrElse account.GetProperty("public_id").GetString() <> current.AccountId OrElse root.GetProperty("connection_id").GetString() <> current.ConnectionId Then
            Throw New InvalidDataException("The website returned a different account connection.")
        End If

        Dim [next] = CloneSession(current)
        [next].DisplayName = account.GetProperty("display_name").GetString()
        If [next].DisplayName Is Nothing OrElse [next].DisplayName.Length > 200 Then Throw New InvalidDataException("Invalid account name.")
        Dim status = root.GetProperty("status").GetString()
        ' A free status drops any stored entitlement, so supporter access ends at once.
        If status = "free" Then
            [next].SignedEntitlement = String.Empty
        ElseIf status = "supporter" Then
            Dim signed = root.GetProperty("signed_entitlement").GetString()
            Dim expires As DateTimeOffset
            ' A rejected entitlement throws, so the caller keeps the old session rather than
            ' storing it.
            If Not SupporterEntitlementVerifier.TryValidate(signed, current.AccountId, current.ConnectionId, utcNow, expires) Then Throw New InvalidDataException("The website entitlement could not be verified.")
            [next].SignedEntitlement = signed
        Else
            Throw New InvalidDataException("Unknown support status.")
        End If

        ' GetStatus uses this time for rollback detection.
        [next].LastSeenUtc = utcNow
        Return [next]
    End Function

    ''' <summary>
    ''' Any new session field must be copied here, or every update silently drops it.
    ''' </summary>
    Private Shared Function CloneSession(value As VelbedorAccountSession) As VelbedorAccountSession
        Return New VelbedorAccountSession With {
            .AccessToken = value.AccessToken,
            .AccountId = value.AccountId,
            .DisplayName = value.DisplayName,
            .ConnectionId = value.ConnectionId,
            .AccessTokenExpiresAtUtc = value.AccessTokenExpiresAtUtc,
            .SignedEntitlement = value.SignedEntitlement,
            .LastSeenUtc = value.LastSeenUtc
        }
    End Function

    Public Async Function SignInAsync(cancellationToken As Threading.CancellationToken) As Task
        ' The wait sits outside the Try, so a cancelled wait never releases a permit it did not
        ' take.
        Await gate.WaitAsync(cancellationToken)
        Try
            Dim [next] = Await VelbedorBrowserSignInService.SignInAsync(cancellationToken)
            ' If sign-in or the save fails, the old session stays and the exception reaches the
            ' caller.
            store.Save([next])
            session = [next]
            unavailable = False
            notice = "Connected. Checking WoW Mover support."
            ' Raised before the refresh so listeners can show the connected state while the check
            ' runs.
            RaiseEvent StatusChanged(Me, EventArgs.Empty)
            Await RefreshCoreAsync(cancellationToken)
        Finally
            gate.Release()
        End Try
    End Function

    Public Async Function RefreshAsync(cancellationToken As Threading.CancellationToken) As Task
        Await gate.WaitAsync(cancellationToken)
        Try : Await RefreshCoreAsync(cancellationToken) : Finally : gate.Release() : End Try
    End Function

    ''' <summary>
    ''' Callers must hold the gate. A 401 drops the session, any other non-200 or an unusable body
    ''' marks the website unavailable and keeps the session, and a 200 replaces the session.
    ''' </summary>
    Private Async Function RefreshCoreAsync(cancellationToken As Threading.CancellationToken) As Task
        If session.AccessToken = "" Then
            ' With no token there is nothing to check, but listeners are still notified.
            RaiseEvent StatusChanged(Me, EventArgs.Empty)
            Return
        End If

        Dim invalid = False
        Dim nextSession As VelbedorAccountSession = Nothing
        Try
            Using request As New HttpRequestMessage(HttpMethod.Post, Website & "/api/desktop/entitlements/")
                request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", session.AccessToken)
                Using response = Await http.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, cancellationToken)
                    If response.StatusCode = HttpStatusCode.Unauthorized Then
                        invalid = True
                    ElseIf response.StatusCode <> HttpStatusCode.OK Then
                        Throw New HttpRequestException("Website unavailable.")
                    Else
                        Dim content = Await VelbedorBrowserSignInService.ReadLimitedResponseAsync(response, cancellationToken)
                        Using document = JsonDocument.Parse(content)
                            nextSession = ParseEntitlementResponse(document.RootElement, session, clock())
                        End Using
                    End If
                End Using
            End Using
        Catch ex As OperationCanceledException When Not cancellationToken.IsCancellationRequested
            MarkUnavailable()
            Return
        Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is InvalidDataException OrElse TypeOf ex Is JsonException OrElse TypeOf ex Is InvalidOperationException OrElse TypeOf ex Is KeyNotFoundException
            MarkUnavailable()
            Return
        End Try

        If invalid Then
            ' A 401 clears the session in memory and, through the save below, in the store.
            session = New VelbedorAccountSession()
            notice = "Your account connection is no longer valid. Sign in again."
        Else
            session = nextSession
            ' An empty notice lets GetStatus build the message from the entitlement.
            notice = If(session.SignedEntitlement = "", "This account does not currently have WoW Mover support. Free features are active.", "")
        End If
        unavailable = False
        Try
            store.Save(session)
        Finally
            ' Listeners are notified even if the save throws, because the in-memory session has
            ' already changed; the save error still propagates.
            RaiseEvent StatusChanged(Me, EventArgs.Empty)
        End Try
    End Function

    ''' <summary>
    ''' Signs out locally before contacting the website, so this PC is signed out even when
    ''' revocation fails.
    ''' </summary>
    Public Async Function SignOutAsync() As Task
        Await gate.WaitAsync()
        Try
            Dim revokedToken = session.AccessToken
            session = New VelbedorAccountSession()
            unavailable = False
            notice = "Signed out on this PC. Free features are active."
            Dim clearError As Exception = Nothing
            ' A clear failure is kept until after revocation, so the token is still revoked.
            Try : store.Clear() : Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is CryptographicException
                clearError = ex
            End Try
            RaiseEvent StatusChanged(Me, EventArgs.Empty)
            If revokedToken = "" Then
                If clearError IsNot Nothing Then Throw New IOException("Signed out of this running app, but the saved account could not be cleared. Check file access before restarting.", clearError)
                Return
            End If

            ' Revocation gets its own ten-second limit, because the method takes no cancellation
            ' token.
            Using revokeTimeout As New CancellationTokenSource(TimeSpan.FromSeconds(10))
                Try
                    Using request As New HttpRequestMessage(HttpMethod.Post, Website & "/api/desktop/logout/")
                        request.Headers.Authorization = New AuthenticationHeaderValue("Bearer", revokedToken)
                        ' The response is disposed unread; any status code, like the network
                        ' errors below, is ignored.
                        Using response = Await http.SendAsync(request, HttpCompletionOption.ResponseHeadersRead, revokeTimeout.Token)
                        End Using
                    End Using
                Catch ex As Exception When TypeOf ex Is HttpRequestException OrElse TypeOf ex Is OperationCanceledException OrElse TypeOf ex Is IOException
                End Try
            End Using

            ' Raised only after revocation has been attempted.
            If clearError IsNot Nothing Then Throw New IOException("Signed out of this running app, but the saved account could not be cleared. Check file access before restarting.", clearError)
        Finally
            gate.Release()
        End Try
    End Function
End Class
