' Copies a planned set of files and directories from one source tree into each of several
' destination folders, one destination at a time, and returns a tally of copied, skipped and
' failed files with their error messages. ExecuteAsync drives the work: for each destination it
' creates the planned directories and hands every file to CopyFileAsync. CopyFileAsync streams the
' file into a temporary file beside the target, can check it with VerifyFileAsync, and then moves
' it into place. After a destination's files are done, directory timestamps and attributes are
' copied when requested. ReportProgress builds reports from the shared CopyResult counters, so
' those counters are updated before each report, and cancellation ends the whole run with the
' partial result.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Threading

Public NotInheritable Class CopyEngine
    ''' <summary>
    ''' Private constructor; every member is Shared, so the class is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Async Function ExecuteAsync(
        plan As CopyPlan,
        progress As IProgress(Of CopyProgressInfo),
        cancellationToken As CancellationToken,
        Optional destinationProgress As IProgress(Of DestinationCopyStatus) = Nothing,
        Optional preserveTimestamps As Boolean = False,
        Optional preserveAttributes As Boolean = False,
        Optional verifyCopiedFiles As Boolean = False
    ) As Task(Of CopyResult)
        ' Problems are recorded in the returned result rather than thrown, and a missing or empty
        ' plan returns at once with a single error.
        Dim result As New CopyResult()

        If plan Is Nothing Then
            result.Errors.Add("The copy plan is missing.")
            Return result
        End If

        If plan.Files.Count = 0 OrElse plan.Destinations.Count = 0 Then
            result.Errors.Add("The copy plan contains no files or destinations.")
            Return result
        End If

        ' Destinations are handled one after another, and the counters in result accumulate across
        ' all of them, so a file copied to three destinations adds three to FilesCopied.
        For Each destination As CopyDestination In plan.Destinations
            ' Checked only between destinations here; inside a destination,
            ' ThrowIfCancellationRequested raises OperationCanceledException, which the Catch
            ' below turns into a Cancelled status.
            If cancellationToken.IsCancellationRequested Then
                result.WasCancelled = True
                Return result
            End If
            If destinationProgress IsNot Nothing Then
                destinationProgress.Report(New DestinationCopyStatus With {
                    .TargetPath = destination.TargetPath,
                    .State = DestinationCopyState.Copying
                })
            End If

            ' Set when any single file fails, so the destination ends as Warning instead of
            ' Completed while its remaining files are still copied.
            Dim destinationHasWarning As Boolean = False

            Try
                ' Directories are created up front so empty directories in the plan also appear at
                ' the destination; CreateDirectory does nothing for one that already exists.
                For Each relativeDirectory As String In plan.Directories
                    cancellationToken.ThrowIfCancellationRequested()
                    Directory.CreateDirectory(Path.Combine(destination.TargetPath, relativeDirectory))
                Next

                For Each planItem As CopyPlanItem In plan.Files
                    cancellationToken.ThrowIfCancellationRequested()

                    Dim targetPath As String = Path.Combine(destination.TargetPath, planItem.RelativePath)

                    ' An existing target is counted as skipped and still reported, so
                    ' FilesCompleted keeps advancing toward TotalFiles.
                    If File.Exists(targetPath) AndAlso Not plan.OverwriteExisting Then
                        result.FilesSkipped += 1
                        ReportProgress(plan, result, planItem.RelativePath, progress)
                        Continue For
                    End If

                    Try
                        ' The lambda passes the bytes written so far for this file, which
                        ' ReportProgress adds to the completed bytes so progress moves during a
                        ' large file.
                        Await CopyFileAsync(planItem.SourcePath, targetPath, plan.OverwriteExisting, Sub(bytesCopiedForFile) ReportProgress(plan, result, planItem.RelativePath, progress, bytesCopiedForFile), cancellationToken, preserveTimestamps, verifyCopiedFiles, preserveAttributes).ConfigureAwait(False)
                        result.FilesCopied += 1
                        ' BytesCopied grows by the planned size, not by the bytes actually read,
                        ' so a file that changed after planning is still counted at its planned
                        ' size.
                        result.BytesCopied += planItem.Size
                        ReportProgress(plan, result, planItem.RelativePath, progress)
                    Catch ex As OperationCanceledException
                        Throw
                    Catch ex As Exception
                        destinationHasWarning = True
                        result.FilesFailed += 1
                        result.BytesFailed += planItem.Size
                        result.Errors.Add($"{destination.TargetPath} - {planItem.RelativePath}: {ex.Message}")
                        ReportProgress(plan, result, planItem.RelativePath, progress)
                    End Try
                Next

                ' Runs after every file is in place, because moving a file into a directory
                ' changes that directory's last-write time.
                If preserveTimestamps Then
                    PreserveDirectoryTimestamps(plan, destination.TargetPath, cancellationToken)
                End If

                If preserveAttributes Then
                    PreserveDirectoryAttributes(plan, destination.TargetPath, cancellationToken)
                End If

                If destinationHasWarning Then
                    If destinationProgress IsNot Nothing Then
                        destinationProgress.Report(New DestinationCopyStatus With {
                            .TargetPath = destination.TargetPath,
                            .State = DestinationCopyState.Warning
                        })
                    End If
                ElseIf destinationProgress IsNot Nothing Then
                    destinationProgress.Report(New DestinationCopyStatus With {
                        .TargetPath = destination.TargetPath,
                        .State = DestinationCopyState.Completed
                    })
                End If
            Catch ex As OperationCanceledException
                If destinationProgress IsNot Nothing Then
                    destinationProgress.Report(New DestinationCopyStatus With {
                        .TargetPath = destination.TargetPath,
                        .State = DestinationCopyState.Cancelled
                    })
                End If

                result.WasCancelled = True
                Return result
            Catch ex As Exception
                If destinationProgress IsNot Nothing Then
                    destinationProgress.Report(New DestinationCopyStatus With {
                        .TargetPath = destination.TargetPath,
                        .State = DestinationCopyState.Failed
                    })
                End If

                result.Errors.Add($"{destination.TargetPath}: {ex.Message}")
            End Try
        Next

        Return result
    End Function

    Private Shared Sub PreserveDirectoryTimestamps(plan As CopyPlan, destinationRoot As String, cancellationToken As CancellationToken)
        Dim directoriesToProcess As New List(Of String)(plan.Directories)
        ' Sorting by descending length puts a nested path before its parent, e.g. "a\b\c" (5
        ' chars) before "a\b" (3) before "a" (1); the destination root itself is handled last,
        ' after the loop.
        directoriesToProcess.Sort(Function(firstDirectory, secondDirectory) secondDirectory.Length.CompareTo(firstDirectory.Length))

        For Each relativeDirectory As String In directoriesToProcess
            cancellationToken.ThrowIfCancellationRequested()

            Dim sourceDirectory As String = Path.Combine(plan.SourcePath, relativeDirectory)
            Dim destinationDirectory As String = Path.Combine(destinationRoot, relativeDirectory)
            ' Directories missing on either side are skipped without raising.
            If Directory.Exists(sourceDirectory) AndAlso Directory.Exists(destinationDirectory) Then
                Dim creationTimeUtc As DateTime = Directory.GetCreationTimeUtc(sourceDirectory)
                Dim lastAccessTimeUtc As DateTime = Directory.GetLastAccessTimeUtc(sourceDirectory)
                Dim lastWriteTimeUtc As DateTime = Directory.GetLastWriteTimeUtc(sourceDirectory)
                Directory.SetCreationTimeUtc(destinationDirectory, creationTimeUtc)
                Directory.SetLastAccessTimeUtc(destinationDirectory, lastAccessTimeUtc)
                Directory.SetLastWriteTimeUtc(destinationDirectory, lastWriteTimeUtc)
            End If
        Next

        ' The source root maps to the destination root, which is not among plan.Directories, so it
        ' is handled separately.
        If Directory.Exists(plan.SourcePath) AndAlso Directory.Exists(destinationRoot) Then
            Dim creationTimeUtc As DateTime = Directory.GetCreationTimeUtc(plan.SourcePath)
            Dim lastAccessTimeUtc As DateTime = Directory.GetLastAccessTimeUtc(plan.SourcePath)
            Dim lastWriteTimeUtc As DateTime = Directory.GetLastWriteTimeUtc(plan.SourcePath)
            Directory.SetCreationTimeUtc(destinationRoot, creationTimeUtc)
            Directory.SetLastAccessTimeUtc(destinationRoot, lastAccessTimeUtc)
            Directory.SetLastWriteTimeUtc(destinationRoot, lastWriteTimeUtc)
        End If
    End Sub

    Private Shared Sub PreserveDirectoryAttributes(plan As CopyPlan, destinationRoot As String, cancellationToken As CancellationToken)
        For Each relativeDirectory As String In plan.Directories
            cancellationToken.ThrowIfCancellationRequested()

            Dim sourceDirectory As String = Path.Combine(plan.SourcePath, relativeDirectory)
            Dim destinationDirectory As String = Path.Combine(destinationRoot, relativeDirectory)
            If Directory.Exists(sourceDirectory) AndAlso Directory.Exists(destinationDirectory) Then
                ' File.GetAttributes and SetAttributes also work on directory paths; the whole
                ' flag set is copied, so a hidden or read-only source directory gives a hidden or
                ' read-only copy.
                Dim attributes As FileAttributes = File.GetAttributes(sourceDirectory)
                File.SetAttributes(destinationDirectory, attributes)
            End If
        Next

        If Directory.Exists(plan.SourcePath) AndAlso Directory.Exists(destinationRoot) Then
            Dim attributes As FileAttributes = File.GetAttributes(plan.SourcePath)
            File.SetAttributes(destinationRoot, attributes)
        End If
    End Sub

    ''' <summary>
    ''' FilesCompleted counts copied, skipped and failed files alike, and BytesCompleted includes
    ''' failed bytes, so both reach their totals even when files fail; currentFileBytes is passed
    ''' only for in-file reports from CopyFileAsync.
    ''' </summary>
    Private Shared Sub ReportProgress(plan As CopyPlan, result As CopyResult, currentFile As String, progress As IProgress(Of CopyProgressInfo), Optional currentFileBytes As Long = 0)
        If progress Is Nothing Then
            Return
        End If

        progress.Report(New CopyProgressInfo With {
            .CurrentFile = currentFile,
            .FilesCompleted = result.FilesCopied + result.FilesSkipped + result.FilesFailed,
            .TotalFiles = plan.FilesToCopy + plan.FilesSkipped,
            .BytesCompleted = result.BytesCopied + result.BytesFailed + currentFileBytes,
            .TotalBytes = plan.BytesToCopy
        })
    End Sub

    Private Shared Async Function CopyFileAsync(
        sourceFile As String,
        destinationFile As String,
        overwrite As Boolean,
        progressCallback As Action(Of Long),
        cancellationToken As CancellationToken,
        preserveTimestamps As Boolean,
        verifyCopiedFile As Boolean,
        preserveAttributes As Boolean
    ) As Task
        ' Placeholders; the values are used only when preserveTimestamps is true, which is also
        ' the only case that fills them.
        Dim sourceCreationTimeUtc As DateTime = DateTime.MinValue
        Dim sourceLastAccessTimeUtc As DateTime = DateTime.MinValue
        Dim sourceLastWriteTimeUtc As DateTime = DateTime.MinValue

        ' Read before the source is opened, so the copy's own reads cannot change the captured
        ' access time.
        If preserveTimestamps Then
            sourceCreationTimeUtc = File.GetCreationTimeUtc(sourceFile)
            sourceLastWriteTimeUtc = File.GetLastWriteTimeUtc(sourceFile)
            sourceLastAccessTimeUtc = File.GetLastAccessTimeUtc(sourceFile)
        End If

        Dim destinationDirectory As String = Path.GetDirectoryName(destinationFile)
        If Not String.IsNullOrWhiteSpace(destinationDirectory) Then
            Directory.CreateDirectory(destinationDirectory)
        End If

        ' Writing to a uniquely named temporary file in the target's own directory means a partial
        ' copy never sits under the real name, and it keeps the later Move or Replace on the same
        ' volume.
        Dim temporaryFile As String = Path.Combine(destinationDirectory, ".velbedor-" & Guid.NewGuid().ToString("N") & ".copying")

        Try
            Using sourceStream As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read, 1048576, FileOptions.SequentialScan Or FileOptions.Asynchronous)
                ' CreateNew fails rather than overwriting if the name already exists, and
                ' FileShare.None keeps other handles off the half-written file.
                Using destinationStream As New FileStream(temporaryFile, FileMode.CreateNew, FileAccess.Write, FileShare.None, 1048576, FileOptions.SequentialScan Or FileOptions.Asynchronous)
                    ' VB array bounds are inclusive, so this is a 1048576-byte buffer, matching
                    ' the stream buffer size.
                    Dim buffer(1048575) As Byte
                    Dim totalBytesRead As Long = 0
                    Dim lastProgressTick As Long = Environment.TickCount

                    While True
                        Dim bytesRead As Integer = Await sourceStream.ReadAsync(buffer, 0, buffer.Length, cancellationToken).ConfigureAwait(False)
                        If bytesRead = 0 Then
                            Exit While
                        End If

                        Await destinationStream.WriteAsync(buffer, 0, bytesRead, cancellationToken).ConfigureAwait(False)
                        totalBytesRead += bytesRead

                        Dim currentTick As Long = Environment.TickCount
                        ' Throttles progress to at most one report per 100 ms; with 1 MiB chunks
                        ' at about 500 MB/s, roughly 50 chunks pass between reports.
                        If currentTick - lastProgressTick >= 100 Then
                            If progressCallback IsNot Nothing Then
                                progressCallback(totalBytesRead)
                            End If

                            lastProgressTick = currentTick
                        End If
                    End While

                    ' One final report with the full byte count, since the last chunk may have
                    ' fallen inside the 100 ms window.
                    If progressCallback IsNot Nothing Then
                        progressCallback(totalBytesRead)
                    End If
                End Using
            End Using

            ' Both streams are closed by here, which the verification reads and the Move or
            ' Replace need; a cancel requested during the last write stops before anything touches
            ' the target.
            cancellationToken.ThrowIfCancellationRequested()

            If verifyCopiedFile Then
                Dim verificationPassed As Boolean = Await VerifyFileAsync(sourceFile, temporaryFile, cancellationToken).ConfigureAwait(False)
                If Not verificationPassed Then
                    Throw New IOException($"Verification failed for '{Path.GetFileName(destinationFile)}'. The copied file does not match the source.")
                End If
            End If

            ' Checked again because the target may have appeared since ExecuteAsync looked;
            ' without overwrite the temporary copy is dropped and the method returns without
            ' raising.
            If File.Exists(destinationFile) Then
                If overwrite Then
                    ' Replace puts the temporary file in place under the existing name; passing
                    ' Nothing keeps no backup of the old target.
                    File.Replace(temporaryFile, destinationFile, Nothing)
                Else
                    File.Delete(temporaryFile)
                    Return
                End If
            Else
                File.Move(temporaryFile, destinationFile)
            End If

            ' Applied after the move, because the temporary file carried its own creation and
            ' write times.
            If preserveTimestamps Then
                File.SetCreationTimeUtc(destinationFile, sourceCreationTimeUtc)
                File.SetLastAccessTimeUtc(destinationFile, sourceLastAccessTimeUtc)
                File.SetLastWriteTimeUtc(destinationFile, sourceLastWriteTimeUtc)
            End If

            If preserveAttributes Then
                File.SetAttributes(destinationFile, File.GetAttributes(sourceFile))
            End If
        Finally
            ' Reached on verification failure, cancellation or any I/O error; delete failures are
            ' swallowed so the original exception is the one that propagates.
            If File.Exists(temporaryFile) Then
                Try
                    File.Delete(temporaryFile)
                Catch
                End Try
            End If
        End Try
    End Function

    Private Shared Async Function VerifyFileAsync(sourceFile As String, destinationFile As String, cancellationToken As CancellationToken) As Task(Of Boolean)
        Dim sourceInfo As New FileInfo(sourceFile)
        Dim destinationInfo As New FileInfo(destinationFile)
        ' Unequal lengths fail at once without reading either file.
        If sourceInfo.Length <> destinationInfo.Length Then
            Return False
        End If

        Using sourceStream As New FileStream(sourceFile, FileMode.Open, FileAccess.Read, FileShare.Read, 1048576, FileOptions.SequentialScan Or FileOptions.Asynchronous)
            Using destinationStream As New FileStream(destinationFile, FileMode.Open, FileAccess.Read, FileShare.Read, 1048576, FileOptions.SequentialScan Or FileOptions.Asynchronous)
                ' Each file is hashed with SHA-256 on its own, so the comparison does not depend
                ' on both reads returning chunks of the same size.
                Using sourceHasher As IncrementalHash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
                    Using destinationHasher As IncrementalHash = IncrementalHash.CreateHash(HashAlgorithmName.SHA256)
                        Dim sourceBuffer(1048575) As Byte
                        Dim destinationBuffer(1048575) As Byte

                        While True
                            cancellationToken.ThrowIfCancellationRequested()

                            Dim sourceBytesRead As Integer = Await sourceStream.ReadAsync(sourceBuffer, 0, sourceBuffer.Length, cancellationToken).ConfigureAwait(False)
                            Dim destinationBytesRead As Integer = Await destinationStream.ReadAsync(destinationBuffer, 0, destinationBuffer.Length, cancellationToken).ConfigureAwait(False)

                            ' A read may return fewer bytes than asked, so the two chunks may
                            ' differ in size. The digests see the same bytes either way.
                            If sourceBytesRead = 0 AndAlso destinationBytesRead = 0 Then
                                ' Reached only when both reads return 0 in the same pass; a stream
                                ' already at its end keeps returning 0 and appends nothing, and
                                ' GetHashAndReset yields the digest of everything appended.
                                Dim sourceHash() As Byte = sourceHasher.GetHashAndReset()
                                Dim destinationHash() As Byte = destinationHasher.GetHashAndReset()
                                Return sourceHash.SequenceEqual(destinationHash)
                            End If

                            sourceHasher.AppendData(sourceBuffer, 0, sourceBytesRead)
                            destinationHasher.AppendData(destinationBuffer, 0, destinationBytesRead)
                        End While
                    End Using
                End Using
            End Using
        End Using
    End Function
End Class
