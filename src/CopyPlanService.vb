' Plans a copy of a source folder tree to one or more destinations without copying anything.
' BuildPlan walks the tree into case-insensitive path sets and optionally prunes the _retail_
' AddOns and WTF subtrees. It turns what remains into sorted relative paths and sized file items,
' then EvaluateDestinations counts, per destination, what would be copied or skipped. A reparse
' point anywhere in the source aborts the whole plan with an exception.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO

Public NotInheritable Class CopyPlanService

    Private Sub New()
    End Sub

    Public Shared Function BuildPlan(sourcePath As String,
                                     copyAddOns As Boolean,
                                     copyWtf As Boolean,
                                     entireSource As Boolean,
                                     destinations As List(Of CopyDestination),
                                     overwriteExisting As Boolean) As CopyPlan

        ' Destinations and the overwrite flag are stored first, so even the early return below
        ' yields a plan that names its targets.
        Dim plan As New CopyPlan() With {
            .SourcePath = sourcePath,
            .DestinationCount = destinations.Count,
            .OverwriteExisting = overwriteExisting
        }
        plan.Destinations.AddRange(destinations)

        ' A blank or missing source returns the plan with no files or directories added.
        If String.IsNullOrWhiteSpace(sourcePath) OrElse Not Directory.Exists(sourcePath) Then
            Return plan
        End If

        ' OrdinalIgnoreCase sets keep each path once even if letter case differs, matching the
        ' case-insensitive pruning below.
        Dim files As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim directories As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        AddSourceTree(sourcePath, files, directories)
        ' entireSource overrides both copyAddOns and copyWtf; pruning removes a subtree's files,
        ' the folder itself and all its subfolders.
        If Not entireSource Then
            Dim addOnsPath As String = Path.Combine(sourcePath, "_retail_", "Interface", "AddOns")
            Dim wtfPath As String = Path.Combine(sourcePath, "_retail_", "WTF")

            If Not copyAddOns Then
                RemoveDirectoryFiles(addOnsPath, files)
                RemoveDirectories(addOnsPath, directories)
            End If
            If Not copyWtf Then
                RemoveDirectoryFiles(wtfPath, files)
                RemoveDirectories(wtfPath, directories)
            End If
        End If

        For Each directoryPath As String In directories
            plan.Directories.Add(GetRelativePath(sourcePath, directoryPath))
        Next
        ' A path that is a prefix of another sorts first, so every parent directory precedes its
        ' children, for example "_retail_" before "_retail_\WTF".
        plan.Directories.Sort(StringComparer.OrdinalIgnoreCase)

        For Each filePath As String In files
            Dim sourceFile As New FileInfo(filePath)
            Dim item As New CopyPlanItem() With {
                .SourcePath = sourceFile.FullName,
                .RelativePath = GetRelativePath(sourcePath, sourceFile.FullName),
                .Size = sourceFile.Length
            }
            plan.Files.Add(item)
            plan.FileCount += 1
            plan.TotalBytes += item.Size
        Next

        plan.Files.Sort(Function(firstItem, secondItem) StringComparer.OrdinalIgnoreCase.Compare(firstItem.RelativePath, secondItem.RelativePath))

        EvaluateDestinations(plan)

        Return plan
    End Function

    ''' <summary>
    ''' Counts file-destination pairs, not files. With 3 files and 2 destinations, where one file
    ''' already exists in one destination and overwriting is off, FilesSkipped becomes 1 and
    ''' FilesToCopy 5, and BytesToCopy sums the sizes of those 5 pairs.
    ''' </summary>
    Private Shared Sub EvaluateDestinations(plan As CopyPlan)
        For Each destination As CopyDestination In plan.Destinations
            For Each item As CopyPlanItem In plan.Files
                Dim exists As Boolean = File.Exists(Path.Combine(destination.TargetPath, item.RelativePath))

                If exists AndAlso Not plan.OverwriteExisting Then
                    plan.FilesSkipped += 1
                Else
                    plan.FilesToCopy += 1
                    plan.BytesToCopy += item.Size
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' The part of a path below the source folder, for example "_retail_\Wow.exe".
    ''' </summary>
    Private Shared Function GetRelativePath(sourcePath As String, fullPath As String) As String
        ' Trimming and then re-adding the separator gives the same prefix whether or not
        ' sourcePath ends with one; fullPath is expected to lie under sourcePath.
        Dim sourcePrefix As String = Path.GetFullPath(sourcePath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Return Path.GetFullPath(fullPath).Substring(sourcePrefix.Length)
    End Function

    Private Shared Sub AddFile(filePath As String, files As HashSet(Of String))
        ' The set ignores duplicates, and a path that is not an existing file is not added.
        If File.Exists(filePath) Then files.Add(filePath)
    End Sub

    Private Shared Sub AddSourceTree(directoryPath As String, files As HashSet(Of String), directories As HashSet(Of String))
        If Not Directory.Exists(directoryPath) Then
            Return
        End If

        ' Recursion is done by hand so each entry's attributes are checked before descending.
        ' One level is listed at a time, hidden and system entries included. An inaccessible
        ' entry throws rather than being silently left out.
        For Each entryPath As String In Directory.EnumerateFileSystemEntries(directoryPath)
            Dim attributes As FileAttributes = File.GetAttributes(entryPath)
            If (attributes And FileAttributes.ReparsePoint) <> 0 Then
                ' Failing here means the walk never follows a link outside the source or into a
                ' loop.
                Throw New InvalidOperationException($"The source contains a junction, symbolic link, or other reparse point:{Environment.NewLine}{entryPath}")
            End If

            If (attributes And FileAttributes.Directory) <> 0 Then
                ' Directories are recorded before descending, so empty folders still appear in the
                ' plan.
                directories.Add(entryPath)
                AddSourceTree(entryPath, files, directories)
            Else
                files.Add(entryPath)
            End If
        Next
    End Sub

    Private Shared Sub RemoveDirectoryFiles(directoryPath As String, files As HashSet(Of String))
        If Not Directory.Exists(directoryPath) Then
            Return
        End If

        ' The trailing separator keeps a sibling such as "AddOnsOld" from matching the "AddOns"
        ' prefix.
        Dim directoryPrefix As String = Path.GetFullPath(directoryPath).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        files.RemoveWhere(Function(filePath) Path.GetFullPath(filePath).StartsWith(directoryPrefix, StringComparison.OrdinalIgnoreCase))
    End Sub

    Private Shared Sub RemoveDirectories(directoryPath As String, directories As HashSet(Of String))
        If String.IsNullOrWhiteSpace(directoryPath) Then
            Return
        End If

        ' This runs whether or not the folder exists. It removes the folder itself by equality and
        ' its descendants by the separator-terminated prefix.
        Dim fullPath As String = Path.GetFullPath(directoryPath).TrimEnd(Path.DirectorySeparatorChar)
        directories.RemoveWhere(Function(existingDirectory)
                                    Dim existingPath As String = Path.GetFullPath(existingDirectory).TrimEnd(Path.DirectorySeparatorChar)
                                    Return String.Equals(existingPath, fullPath, StringComparison.OrdinalIgnoreCase) OrElse
                                           existingPath.StartsWith(fullPath & Path.DirectorySeparatorChar, StringComparison.OrdinalIgnoreCase)
                                End Function)
    End Sub

End Class
