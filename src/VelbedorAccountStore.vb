' Keeps one account session per Windows user in an account.dat file, as JSON protected with DPAPI.
' Load reads the file, unprotects it under CurrentUser scope with the shared entropy, then
' deserializes and validates it. On any expected failure, Load returns a new empty session. Save
' validates first, then protects the data and writes it to a uniquely named temporary file, which
' replaces or becomes the target. Both directions use IsWellFormed, so only sessions it accepts
' are stored or returned.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text
Imports System.Text.Json
Imports System.Text.RegularExpressions

Public NotInheritable Class VelbedorAccountStore
    ''' <summary>
    ''' Passed to both Protect and Unprotect. Changing it makes existing files fail to decrypt, and
    ''' Load turns that failure into an empty session.
    ''' </summary>
    Private Shared ReadOnly Entropy As Byte() = Encoding.UTF8.GetBytes("PelnoRix.Account.v1")

    Private ReadOnly accountFilePath As String

    ''' <summary>
    ''' Nothing selects a folder under local application data. The file name is account.dat in every
    ''' case.
    ''' </summary>
    Public Sub New(Optional storageDirectory As String = Nothing)
        If storageDirectory Is Nothing Then
            storageDirectory = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "Velbedor Technologies",
                "Velbedor WoW Mover")
        End If

        accountFilePath = Path.Combine(storageDirectory, "account.dat")
    End Sub

    Public Function Load() As VelbedorAccountSession
        Try
            If Not File.Exists(accountFilePath) Then
                Return New VelbedorAccountSession()
            End If

            ' Files over 65536 bytes are refused before reading them.
            If New FileInfo(accountFilePath).Length > 65536 Then
                Return New VelbedorAccountSession()
            End If

            Dim encryptedBytes = File.ReadAllBytes(accountFilePath)
            ' This succeeds only for the same user account and entropy. Otherwise it throws
            ' CryptographicException, which is caught below.
            Dim plainBytes = ProtectedData.Unprotect(encryptedBytes, Entropy, DataProtectionScope.CurrentUser)

            Try
                Dim session = JsonSerializer.Deserialize(Of VelbedorAccountSession)(plainBytes)
                If session Is Nothing OrElse Not IsWellFormed(session) Then
                    Return New VelbedorAccountSession()
                End If

                Return session
            Finally
                ' Zeroes the decrypted JSON whether deserialization returns or throws.
                Array.Clear(plainBytes, 0, plainBytes.Length)
            End Try
        Catch ex As IOException
            Return New VelbedorAccountSession()
        Catch ex As UnauthorizedAccessException
            Return New VelbedorAccountSession()
        Catch ex As CryptographicException
            Return New VelbedorAccountSession()
        Catch ex As JsonException
            Return New VelbedorAccountSession()
        Catch ex As ArgumentException
            Return New VelbedorAccountSession()
        End Try
    End Function

    Public Sub Save(session As VelbedorAccountSession)
        If session Is Nothing OrElse Not IsWellFormed(session) Then
            Throw New ArgumentException("The account session is invalid.", NameOf(session))
        End If

        Dim plainBytes = JsonSerializer.SerializeToUtf8Bytes(session)
        Dim encryptedBytes As Byte()
        Try
            encryptedBytes = ProtectedData.Protect(plainBytes, Entropy, DataProtectionScope.CurrentUser)
        Finally
            ' Clears the plaintext even if Protect throws.
            Array.Clear(plainBytes, 0, plainBytes.Length)
        End Try

        Directory.CreateDirectory(Path.GetDirectoryName(accountFilePath))
        ' The "N" format gives 32 hex digits, so concurrent saves get distinct names. CreateNew
        ' fails rather than overwrite an existing file.
        Dim temporaryFilePath = accountFilePath & "." & Guid.NewGuid().ToString("N") & ".tmp"

        Try
            Using stream As New FileStream(temporaryFilePath, FileMode.CreateNew, FileAccess.Write, FileShare.None, 4096, FileOptions.WriteThrough)
                stream.Write(encryptedBytes, 0, encryptedBytes.Length)
                ' Flush(True) writes the bytes to disk before the swap.
                stream.Flush(True)
            End Using

            ' File.Replace needs an existing destination, so the first save uses Move instead.
            If File.Exists(accountFilePath) Then File.Replace(temporaryFilePath, accountFilePath, Nothing) Else File.Move(temporaryFilePath, accountFilePath)
        Finally
            ' After a successful swap the temporary file is gone. Cleanup errors are swallowed so
            ' they cannot hide the original exception.
            Try
                If File.Exists(temporaryFilePath) Then
                    File.Delete(temporaryFilePath)
                End If
            Catch ex As IOException
            Catch ex As UnauthorizedAccessException
            End Try
        End Try
    End Sub

    Public Sub Clear()
        Save(New VelbedorAccountSession())
    End Sub

    Private Shared Function IsWellFormed(session As VelbedorAccountSession) As Boolean
        If session.Version <> 1 OrElse
           session.AccessToken Is Nothing OrElse
           session.AccountId Is Nothing OrElse
           session.DisplayName Is Nothing OrElse
           session.ConnectionId Is Nothing OrElse
           session.SignedEntitlement Is Nothing OrElse
           session.DisplayName.Length > 200 OrElse
           session.SignedEntitlement.Length > 8192 Then
            Return False
        End If

        ' An empty token marks the signed-out state, which is valid only when every other string
        ' is empty too.
        If session.AccessToken = String.Empty Then
            Return session.AccountId = String.Empty AndAlso
                   session.DisplayName = String.Empty AndAlso
                   session.ConnectionId = String.Empty AndAlso
                   session.SignedEntitlement = String.Empty
        End If

        Dim parsedAccountId As Guid
        ' Requires lowercase hex of exact length, a hyphenated Guid and a 32-digit lowercase hex
        ' connection id. A token containing "A" or having 63 characters fails.
        Return Regex.IsMatch(session.AccessToken, "\A[a-f0-9]{64}\z") AndAlso
               Guid.TryParseExact(session.AccountId, "D", parsedAccountId) AndAlso
               Regex.IsMatch(session.ConnectionId, "\A[a-f0-9]{32}\z")
    End Function
End Class
