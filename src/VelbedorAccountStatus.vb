' Summarises account state for display: connection and supporter flags, name, message, and an
' optional expiry.
Imports System

Public Class VelbedorAccountStatus
    Public Property IsConnected As Boolean

    Public Property IsSupporter As Boolean

    Public Property DisplayName As String = String.Empty

    Public Property Message As String = String.Empty

    Public Property ExpiresAtUtc As DateTimeOffset?
End Class
