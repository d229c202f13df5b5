' Fetches release metadata for a product and channel from an HTTP update endpoint and returns it
' as UpdateInfo. The constructor fixes the base URL and one HttpClient shared by every call.
' CheckForUpdatesAsync builds the request URL and maps a 404 and any other failure status to
' exceptions. It then checks the JSON manifest field by field, throwing on the first problem,
' before copying it into the result.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Threading

Public Class HttpUpdateService
    Implements IUpdateService

    Private ReadOnly httpClient As HttpClient
    Private ReadOnly baseUrl As String

    Public Sub New(baseUrl As String)
        If String.IsNullOrWhiteSpace(baseUrl) Then
            Throw New ArgumentException("Update service base URL is required.", NameOf(baseUrl))
        End If

        ' Trailing slashes are trimmed so the endpoint built below has exactly one slash before
        ' "api", whether or not the configured URL ends with "/".
        Me.baseUrl = baseUrl.TrimEnd("/"c)
        Me.httpClient = New HttpClient()
    End Sub

    Public Async Function CheckForUpdatesAsync(productId As String, currentVersion As String, channel As String, cancellationToken As CancellationToken) As Task(Of UpdateInfo) Implements IUpdateService.CheckForUpdatesAsync
        ' Escaping keeps each value a single path segment; a channel of "beta 1" becomes
        ' "beta%201".
        Dim endpoint As String = $"{Me.baseUrl}/api/updates/{Uri.EscapeDataString(productId)}/{Uri.EscapeDataString(channel)}"
        Using response As HttpResponseMessage = Await Me.httpClient.GetAsync(endpoint, cancellationToken)
            ' A 404 is checked before the general success test, so a missing product or channel
            ' gets its own message instead of the generic HTTP error.
            If response.StatusCode = HttpStatusCode.NotFound Then
                Throw New InvalidOperationException($"No update information was found for product '{productId}' on the '{channel}' channel.")
            End If

            If Not response.IsSuccessStatusCode Then
                Throw New HttpRequestException($"The update service returned HTTP {CInt(response.StatusCode)} ({response.ReasonPhrase}).")
            End If

            ' A JSON body of null deserializes to Nothing, which the next check rejects.
            Dim manifest As UpdateManifest = Await response.Content.ReadFromJsonAsync(Of UpdateManifest)(cancellationToken)
            If manifest Is Nothing Then
                Throw New InvalidOperationException("The update service returned an empty response.")
            End If

            If String.IsNullOrWhiteSpace(manifest.ProductId) Then
                Throw New InvalidOperationException("The update manifest does not contain a product ID.")
            End If
            ' Product and channel must match what was asked for, ignoring case; the manifest's own
            ' spelling is what goes into the result.
            If Not String.Equals(manifest.ProductId, productId, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException($"The update manifest is for product '{manifest.ProductId}', not '{productId}'.")
            End If

            If String.IsNullOrWhiteSpace(manifest.Channel) Then
                Throw New InvalidOperationException("The update manifest does not contain a release channel.")
            End If
            If Not String.Equals(manifest.Channel, channel, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException($"The update manifest is for the '{manifest.Channel}' channel, not '{channel}'.")
            End If

            If String.IsNullOrWhiteSpace(manifest.Version) Then
                Throw New InvalidOperationException("The update manifest does not contain a version.")
            End If

            Dim parsedVersion As Version = Nothing
            ' Version.TryParse needs two to four numeric parts, so "1.2" passes while "1" or
            ' "1.2-beta" fails. The parsed value only serves as a check, and LatestVersion keeps
            ' the manifest string.
            If Not Version.TryParse(manifest.Version, parsedVersion) Then
                Throw New InvalidOperationException($"The update manifest contains an invalid version: '{manifest.Version}'.")
            End If

            ' Both URLs are optional: an empty value passes through as is, while a present one
            ' must be absolute and use https.
            If Not String.IsNullOrWhiteSpace(manifest.DownloadUrl) Then
                Dim downloadUri As Uri = Nothing
                If Not Uri.TryCreate(manifest.DownloadUrl, UriKind.Absolute, downloadUri) Then
                    Throw New InvalidOperationException($"The update manifest contains an invalid download URL: '{manifest.DownloadUrl}'.")
                End If

                If downloadUri.Scheme <> Uri.UriSchemeHttps Then
                    Throw New InvalidOperationException("The update download URL must use HTTPS.")
                End If
            End If

            If Not String.IsNullOrWhiteSpace(manifest.ReleaseNotesUrl) Then
                Dim releaseNotesUri As Uri = Nothing
                If Not Uri.TryCreate(manifest.ReleaseNotesUrl, UriKind.Absolute, releaseNotesUri) Then
                    Throw New InvalidOperationException($"The update manifest contains an invalid release notes URL: '{manifest.ReleaseNotesUrl}'.")
                End If

                If releaseNotesUri.Scheme <> Uri.UriSchemeHttps Then
                    Throw New InvalidOperationException("The release notes URL must use HTTPS.")
                End If
            End If

            ' No version comparison happens here; currentVersion is echoed back unchanged for the
            ' caller to compare with LatestVersion.
            Return New UpdateInfo() With {
                .ProductId = manifest.ProductId,
                .CurrentVersion = currentVersion,
                .LatestVersion = manifest.Version,
                .Channel = manifest.Channel,
                .DownloadUrl = manifest.DownloadUrl,
                .ReleaseNotesUrl = manifest.ReleaseNotesUrl,
                .PublishedUtc = manifest.PublishedUtc,
                .IsMandatory = manifest.IsMandatory
            }
        End Using
    End Function

End Class
