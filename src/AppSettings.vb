' Holds the user's copy options: a source folder, flags choosing what to copy and how to copy it,
' and a list of destination entries, each with a number, a path and a skip flag.
Imports System.Collections.Generic
Imports System.Text.Json.Serialization

Public Class AppSettings
    Public Property SettingsVersion As Integer = 1

    Public Property SourcePath As String = String.Empty

    Public Property CopyAddOns As Boolean

    Public Property CopyWtf As Boolean

    Public Property EntireSource As Boolean

    Public Property CreateWorldOfWarcraftFolder As Boolean

    Public Property OverwriteExisting As Boolean

    Public Property PreserveTimestamps As Boolean

    Public Property PreserveAttributes As Boolean

    Public Property VerifyCopiedFiles As Boolean

    ''' <summary>
    ''' Starts as an empty list rather than Nothing, so callers can add or loop without a null
    ''' check.
    ''' </summary>
    Public Property Destinations As New List(Of DestinationSettings)
End Class
