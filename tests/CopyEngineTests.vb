''' <summary>
''' Runs CopyEngine.ExecuteAsync against real folders, each plan coming from
''' CopyPlanService.BuildPlan with all three copy flags set and one destination. The tests cover
''' skipping versus replacing existing files, a verified copy, cancellation and a source file that
''' vanishes after planning. They check the returned counts, the files on disk and the sequence of
''' destination states passed to the progress recorder.
''' </summary>
Public Class CopyEngineTests
    Private Shared Function PlanFor(source As String, destination As String, overwrite As Boolean) As CopyPlan
        ' All three flags are on, so every file in the source is planned.
        Return CopyPlanService.BuildPlan(source, True, True, True, New List(Of CopyDestination) From {New CopyDestination With {.TargetPath = destination}}, overwrite)
    End Function

    <Fact>
    Public Async Function ExistingFilesAreSkippedOrReplacedAsOverwriteSays() As Task
        Dim source = NewGameFolder()
        Dim destination = NewFolder()
        Dim existing = WriteFile(destination, Path.Combine("_retail_", "Wow.exe"), "older")

        ' With overwrite off, the file already there is counted as skipped and keeps its old
        ' content; the other two files are copied.
        Dim kept = Await CopyEngine.ExecuteAsync(PlanFor(source, destination, False), Nothing, CancellationToken.None)
        Assert.Equal(1, kept.FilesSkipped)
        Assert.Equal(2, kept.FilesCopied)
        Assert.Equal("older", File.ReadAllText(existing))

        ' The same destination again with overwrite on: all three files are copied, including the
        ' two written by the first run.
        Dim replaced = Await CopyEngine.ExecuteAsync(PlanFor(source, destination, True), Nothing, CancellationToken.None)
        Assert.Equal(3, replaced.FilesCopied)
        Assert.Equal("data", File.ReadAllText(existing))
        ' The replacement leaves nothing else beside the file in its folder.
        Assert.Single(Directory.GetFiles(Path.GetDirectoryName(existing)))
    End Function

    <Fact>
    Public Async Function VerifiedCopyCompletes() As Task
        Dim source = NewFolder()
        Dim content = New String("x"c, 3000000)
        WriteFile(source, "Data.bin", content)
        Dim destination = NewFolder()
        Dim states As New ProgressRecorder(Of DestinationCopyStatus)

        Dim result = Await CopyEngine.ExecuteAsync(PlanFor(source, destination, False), Nothing, CancellationToken.None, states, verifyCopiedFiles:=True)

        Assert.True(result.Succeeded)
        Assert.Equal(content, File.ReadAllText(Path.Combine(destination, "Data.bin")))
        ' A verified copy reports exactly two states, Copying then Completed.
        Assert.Equal(New DestinationCopyState() {DestinationCopyState.Copying, DestinationCopyState.Completed}, states.Reports.Select(Function(status) status.State).ToArray())
    End Function

    <Fact>
    Public Async Function CancelStopsTheCopyAndMarksTheDestinationCancelled() As Task
        Dim source = NewGameFolder()
        Dim destination = NewFolder()
        Using cancellation As New CancellationTokenSource()
            ' Cancels on the first progress report, so the cancel arrives just as the destination
            ' starts.
            Dim states As New ProgressRecorder(Of DestinationCopyStatus) With {.OnReport = Sub(status) cancellation.Cancel()}

            Dim result = Await CopyEngine.ExecuteAsync(PlanFor(source, destination, False), Nothing, cancellation.Token, states)

            Assert.True(result.WasCancelled)
            Assert.Equal(0, result.FilesCopied)
            Assert.Equal(DestinationCopyState.Cancelled, states.Reports.Last().State)
            ' A cancelled copy leaves no files at all in the destination.
            Assert.Empty(Directory.GetFiles(destination, "*", SearchOption.AllDirectories))

            ' A cancel that comes before a destination is started returns the counts too.
            Dim notStarted = Await CopyEngine.ExecuteAsync(PlanFor(source, destination, False), Nothing, cancellation.Token)
            Assert.True(notStarted.WasCancelled)
        End Using
    End Function

    <Fact>
    Public Async Function FailingFileGivesWarningAndTheRestIsCopied() As Task
        Dim source = NewGameFolder()
        Dim destination = NewFolder()
        Dim plan = PlanFor(source, destination, False)
        ' Deleting the file after the plan is built makes one planned copy fail while the others
        ' still run.
        File.Delete(Path.Combine(source, "_retail_", "WTF", "Config.wtf"))
        Dim states As New ProgressRecorder(Of DestinationCopyStatus)

        Dim result = Await CopyEngine.ExecuteAsync(plan, Nothing, CancellationToken.None, states)

        Assert.Equal(1, result.FilesFailed)
        Assert.Equal(2, result.FilesCopied)
        Assert.Contains("Config.wtf", Assert.Single(result.Errors))
        ' One failed file turns the destination's final state into Warning, not a failure.
        Assert.Equal(DestinationCopyState.Warning, states.Reports.Last().State)
    End Function
End Class
