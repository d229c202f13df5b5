' Plain data shape for a release manifest, with Channel defaulting to "Stable" and text fields to
' empty strings rather than Nothing.
Imports System.Text.Json.Serialization

Public Class UpdateManifest
    Public Property ProductId As String = String.Empty
    Public Property Version As String = String.Empty
    Public Property Channel As String = "Stable"
    Public Property DownloadUrl As String = String.Empty
    Public Property ReleaseNotesUrl As String = String.Empty
    Public Property PublishedUtc As DateTime?
    Public Property IsMandatory As Boolean
End Class
