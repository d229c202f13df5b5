' Data shapes for one copy run. A CopyPlan collects the source files, directories and resolved
' destinations, along with precomputed counts and byte totals. CopyProgressInfo reports running
' totals against those figures while copying. CopyResult tallies the outcome of the run.
' DestinationCopyStatus tags each target path with a DestinationCopyState.
Imports System.Collections.Generic

Public Class CopyDestination
    Public Property SelectedPath As String = String.Empty

    ''' <summary>
    ''' Kept separate from SelectedPath, so the folder the user picked and the folder actually
    ''' written to can differ, as when a World of Warcraft folder is added.
    ''' </summary>
    Public Property TargetPath As String = String.Empty

    Public Property CreateWorldOfWarcraftFolder As Boolean
End Class

Public Class CopyPlan
    Public Property Files As New List(Of CopyPlanItem)

    Public Property Directories As New List(Of String)

    Public Property Destinations As New List(Of CopyDestination)

    Public Property FileCount As Long

    Public Property TotalBytes As Long

    Public Property FilesToCopy As Long

    Public Property FilesSkipped As Long

    Public Property BytesToCopy As Long

    Public Property DestinationCount As Integer

    Public Property SourcePath As String = String.Empty

    Public Property OverwriteExisting As Boolean
End Class

Public Class CopyPlanItem
    Public Property SourcePath As String = String.Empty

    ''' <summary>
    ''' Stored alongside the full source path, so the same item can be placed under each
    ''' destination's target path.
    ''' </summary>
    Public Property RelativePath As String = String.Empty

    Public Property Size As Long
End Class

Public Class DestinationSettings
    Public Property DestinationNumber As Integer

    Public Property DestinationPath As String = String.Empty

    ''' <summary>
    ''' Defaults to True, so a newly created entry is skipped until something clears the flag.
    ''' </summary>
    Public Property SkipDestination As Boolean = True
End Class

Public Class CopyProgressInfo
    Public Property CurrentFile As String = String.Empty

    Public Property FilesCompleted As Long

    Public Property TotalFiles As Long

    Public Property BytesCompleted As Long

    Public Property TotalBytes As Long
End Class

Public Class CopyResult
    Public Property FilesCopied As Long

    Public Property FilesSkipped As Long

    Public Property FilesFailed As Long

    Public Property BytesFailed As Long

    Public Property BytesCopied As Long

    Public Property Errors As New List(Of String)

    Public Property WasCancelled As Boolean

    ''' <summary>
    ''' True only when the run was not cancelled and the Errors list is empty. FilesFailed and
    ''' BytesFailed are not consulted.
    ''' </summary>
    Public ReadOnly Property Succeeded As Boolean
        Get
            Return Not WasCancelled AndAlso Errors.Count = 0
        End Get
    End Property
End Class

Public Class DestinationCopyStatus
    Public Property TargetPath As String = String.Empty

    Public Property State As DestinationCopyState
End Class

Public Enum DestinationCopyState
    Copying
    Completed
    Warning
    Failed
    Cancelled
End Enum
