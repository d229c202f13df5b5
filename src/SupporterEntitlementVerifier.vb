''' <summary>
''' Checks a Supporter entitlement that the website signed: base64url(payload JSON) & "." &
''' base64url(signature), the signature being RSA PKCS#1 v1.5 with SHA-256 over the first part.
''' </summary>
Public NotInheritable Class SupporterEntitlementVerifier
    ''' <summary>
    ''' The modulus of the website's RSA public key (2048 bits, exponent 65537). This key pair was
    ''' made for this project and its private half was not kept, so no entitlement verifies here
    ''' and the program runs as Free Edition.
    ''' </summary>
    Private Const PublicKeyModulus As String = "9qQrQUno0aZfG18rsbuhO6LjXXV0OFwlISHGz0I4nJerZspD0UnK93n0MRRTMPHw2gsHa2niPJ2cbLcQ8vKhXGbk0thQOKhtshFbi9P2EyeYjHtnjLS4ShwHNsD6Gd8ZiOnowuUuBTcSSCYI9BPvJSpkZLtZvLqylcGym3GN9MgTxXC4IhqNePqNaOpCq7hBvTVhKD6+yDLm1Gw0fF55bAQgquWRYJzwFyq678+QFuog5QA4B/IXq4bduKl88r/GSbucLPf34nP163uPz6IribkB9GfUCiTXezbnw6ujPqBOqkqEdq4tEQnXh80Re3pm98yzEldHKHS33AOpd9lDzw=="

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True only when the signature verifies, the payload names this product, the account and the
    ''' connection, and utcNow is before expires_at (Unix seconds). Malformed input returns False.
    ''' </summary>
    Public Shared Function TryValidate(signedEntitlement As String, accountId As String, connectionId As String, utcNow As DateTimeOffset, ByRef expiresAtUtc As DateTimeOffset) As Boolean
        expiresAtUtc = DateTimeOffset.MinValue
        Try
            Dim parts = If(signedEntitlement, String.Empty).Split("."c)
            If parts.Length <> 2 Then Return False
            Using rsa As New RSACryptoServiceProvider()
                rsa.ImportParameters(New RSAParameters With {.Modulus = Convert.FromBase64String(PublicKeyModulus), .Exponent = {1, 0, 1}})
                If Not rsa.VerifyData(Encoding.ASCII.GetBytes(parts(0)), FromBase64Url(parts(1)), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then Return False
            End Using

            Using document = JsonDocument.Parse(FromBase64Url(parts(0)))
                Dim root = document.RootElement
                Dim expires = DateTimeOffset.FromUnixTimeSeconds(root.GetProperty("expires_at").GetInt64())
                If Not String.Equals(root.GetProperty("product_key").GetString(), "velbedor-wow-mover", StringComparison.Ordinal) OrElse
                   Not String.Equals(root.GetProperty("account_id").GetString(), accountId, StringComparison.Ordinal) OrElse
                   Not String.Equals(root.GetProperty("connection_id").GetString(), connectionId, StringComparison.Ordinal) OrElse
                   utcNow >= expires Then
                    Return False
                End If
                expiresAtUtc = expires
                Return True
            End Using
        Catch ex As Exception
            ' Bad base64, JSON, property kinds or dates all mean an entitlement that is not valid.
            Return False
        End Try
    End Function

    Private Shared Function FromBase64Url(text As String) As Byte()
        Dim base64 = text.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Return Convert.FromBase64String(base64.PadRight(base64.Length + (4 - base64.Length Mod 4) Mod 4, "="c))
    End Function
End Class
