''' <summary>
''' Checks CopyPlanService.BuildPlan on sample game folders. The tests cover which files and folders
''' the AddOns, WTF and entire-source flags add, the byte and file totals, skip counts for files
''' already present across several destinations, and the refusal of a symbolic link inside the
''' source. Paths are compared with forward slashes so the expected lists read the same on every
''' platform.
''' </summary>
Public Class CopyPlanServiceTests
    ''' <summary>
    ''' Without destinations, the plan targets one new empty folder.
    ''' </summary>
    Private Shared Function Plan(source As String, copyAddOns As Boolean, copyWtf As Boolean, entireSource As Boolean, Optional overwrite As Boolean = False, Optional destinations As String() = Nothing) As CopyPlan
        Dim targets = (If(destinations, {NewFolder()})).Select(Function(folder) New CopyDestination With {.TargetPath = folder}).ToList()
        Return CopyPlanService.BuildPlan(source, copyAddOns, copyWtf, entireSource, targets, overwrite)
    End Function

    ''' <summary>
    ''' Replaces the platform separator with "/" so the expected arrays can be written once.
    ''' </summary>
    Private Shared Function RelativeFiles(copyPlan As CopyPlan) As String()
        Return copyPlan.Files.Select(Function(item) item.RelativePath.Replace(Path.DirectorySeparatorChar, "/"c)).ToArray()
    End Function

    <Fact>
    Public Sub AddOnsAndWtfAreLeftOutUnlessChosen()
        Dim source = NewGameFolder()
        ' A folder whose name only starts with AddOns is not excluded; only AddOns itself is.
        WriteFile(source, Path.Combine("_retail_", "Interface", "AddOnsOld", "Old.lua"))

        Assert.Equal({"_retail_/Interface/AddOnsOld/Old.lua", "_retail_/Wow.exe"}, RelativeFiles(Plan(source, False, False, False)))
        Dim withAddOns = Plan(source, True, False, False)
        Assert.Equal({"_retail_/Interface/AddOns/Bags/Bags.lua", "_retail_/Interface/AddOnsOld/Old.lua", "_retail_/Wow.exe"}, RelativeFiles(withAddOns))
        Assert.Contains(Path.Combine("_retail_", "Interface", "AddOns", "Bags"), withAddOns.Directories)
        Dim withWtf = Plan(source, False, True, False)
        Assert.Contains("_retail_/WTF/Config.wtf", RelativeFiles(withWtf))
        Assert.DoesNotContain(Path.Combine("_retail_", "Interface", "AddOns"), withWtf.Directories)
    End Sub

    <Fact>
    Public Sub EntireSourceTakesEverythingWhateverTheFlags()
        Dim source = NewGameFolder()
        ' Adds a five-byte file at the root, so four files and 5 + 3 × 4 bytes are expected.
        WriteFile(source, "Launcher.exe", "12345")

        Dim copyPlan = Plan(source, False, False, True)

        Assert.Equal(4, copyPlan.FileCount)
        Assert.Equal(5 + 3 * 4, copyPlan.TotalBytes)
        Assert.Contains(Path.Combine("_retail_", "WTF"), copyPlan.Directories)
    End Sub

    <Fact>
    Public Sub ExistingFilesAreCountedAsSkippedUnlessOverwriteIsOn()
        Dim source = NewGameFolder()
        Dim first = NewFolder()
        Dim second = NewFolder()
        ' Wow.exe exists only in the first destination. With two destinations of three files each,
        ' six copies are planned; one is skipped, leaving five files of four bytes.
        WriteFile(first, Path.Combine("_retail_", "Wow.exe"), "older")

        Dim keep = Plan(source, True, True, False, False, {first, second})
        Assert.Equal(1, keep.FilesSkipped)
        Assert.Equal(5, keep.FilesToCopy)
        Assert.Equal(5 * 4, keep.BytesToCopy)
        Dim overwrite = Plan(source, True, True, False, True, {first, second})
        Assert.Equal(0, overwrite.FilesSkipped)
        Assert.Equal(6, overwrite.FilesToCopy)
    End Sub

    <Fact>
    Public Sub LinkInsideTheSourceIsRefused()
        Dim source = NewGameFolder()
        ' Makes a symbolic link to _retail_ inside the source with the ln command.
        Using link = Process.Start(New ProcessStartInfo("ln", $"-s ""{Path.Combine(source, "_retail_")}"" ""{Path.Combine(source, "Linked")}""") With {.UseShellExecute = False})
            link.WaitForExit()
        End Using

        Dim refused = Assert.Throws(Of InvalidOperationException)(Function() Plan(source, True, True, True))
        ' The error names the link's path.
        Assert.Contains(Path.Combine(source, "Linked"), refused.Message)
    End Sub
End Class
