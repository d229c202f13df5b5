' Mirrors the application settings as a named, saveable profile. It has the same source path and
' copy flags, plus a Name and a ProfileVersion starting at 1. Its destinations are held as
' ProfileDestination entries, shaped like DestinationSettings.
Imports System.Collections.Generic

Public Class MoverProfile
    Public Property ProfileVersion As Integer = 1

    Public Property Name As String = String.Empty

    Public Property SourcePath As String = String.Empty

    Public Property CopyAddOns As Boolean

    Public Property CopyWtf As Boolean

    Public Property EntireSource As Boolean

    Public Property CreateWorldOfWarcraftFolder As Boolean

    Public Property OverwriteExisting As Boolean

    Public Property PreserveTimestamps As Boolean

    Public Property PreserveAttributes As Boolean

    Public Property VerifyCopiedFiles As Boolean

    Public Property Destinations As New List(Of ProfileDestination)
End Class

Public Class ProfileDestination
    Public Property DestinationNumber As Integer

    Public Property DestinationPath As String = String.Empty

    ''' <summary>
    ''' Defaults to True, so a new destination entry starts out skipped.
    ''' </summary>
    Public Property SkipDestination As Boolean = True
End Class
