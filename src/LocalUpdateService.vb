' Answers an update check locally without any network call: the result reports the current version
' as the latest, with empty URLs and a non-mandatory flag.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Threading

Public Class LocalUpdateService
    Implements IUpdateService

    Public Function CheckForUpdatesAsync(productId As String, currentVersion As String, channel As String, cancellationToken As CancellationToken) As Task(Of UpdateInfo) Implements IUpdateService.CheckForUpdatesAsync
        ' Cancellation is honoured only at entry, since the result is built synchronously.
        cancellationToken.ThrowIfCancellationRequested()

        Return Task.FromResult(New UpdateInfo() With {
            .ProductId = productId,
            .CurrentVersion = currentVersion,
            .LatestVersion = currentVersion,
            .Channel = channel,
            .DownloadUrl = String.Empty,
            .ReleaseNotesUrl = String.Empty,
            .PublishedUtc = DateTime.UtcNow,
            .IsMandatory = False
        })
    End Function

End Class
