''' <summary>
''' Looks up the newest release of a product on a channel. LocalUpdateService answers offline and
''' HttpUpdateService asks the website.
''' </summary>
Public Interface IUpdateService
    Function CheckForUpdatesAsync(productId As String, currentVersion As String, channel As String, cancellationToken As Threading.CancellationToken) As Task(Of UpdateInfo)
End Interface
