' Stores a signed-in account's access token with its UTC expiry, its identifiers and display name,
' a signed entitlement string and a last-seen time, versioned from 1.
Imports System

Public Class VelbedorAccountSession
    Public Property Version As Integer = 1

    Public Property AccessToken As String = String.Empty

    Public Property AccountId As String = String.Empty

    Public Property DisplayName As String = String.Empty

    Public Property ConnectionId As String = String.Empty

    Public Property AccessTokenExpiresAtUtc As DateTimeOffset

    Public Property SignedEntitlement As String = String.Empty

    Public Property LastSeenUtc As DateTimeOffset

End Class
