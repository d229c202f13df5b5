Public Class UpdateInfo
    Public Property ProductId As String = String.Empty
    Public Property CurrentVersion As String = String.Empty
    Public Property LatestVersion As String = String.Empty
    Public Property Channel As String = "Stable"
    Public Property DownloadUrl As String = String.Empty
    Public Property ReleaseNotesUrl As String = String.Empty
    Public Property PublishedUtc As DateTime?
    Public Property IsMandatory As Boolean

    Public ReadOnly Property UpdateAvailable As Boolean
        Get
            Dim current As Version = Nothing
            Dim latest As Version = Nothing

            ' Either string missing or unparsable means no update is reported.
            If Not Version.TryParse(CurrentVersion, current) Then
                Return False
            End If

            If Not Version.TryParse(LatestVersion, latest) Then
                Return False
            End If

            ' Version leaves an omitted Build and Revision at -1, so "1.2" would sort below
            ' "1.2.0"; clamping them to 0 makes the two compare equal.
            current = New Version(current.Major, current.Minor, Math.Max(0, current.Build), Math.Max(0, current.Revision))
            latest = New Version(latest.Major, latest.Minor, Math.Max(0, latest.Build), Math.Max(0, latest.Revision))

            Return latest > current
        End Get
    End Property
End Class
