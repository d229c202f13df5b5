''' <summary>
''' Opens the main window on its own thread and drives it through its controls, as a user would. The
''' tests cover a copy to one destination, the Free Edition limits on rows and profile controls, and
''' saving the window's settings on close so they fill it again on the next open. Each test waits
''' for the first message the form records before checking the files and labels.
''' </summary>
Public Class MainFormTests
    Public Sub New()
        ' Runs before every test, since xUnit builds a new instance for each one.
        UseTestAppData()
    End Sub

    <Fact>
    Public Sub StartCopyCopiesTheSourceToTheChosenDestination()
        TestMainForm.OnWindowThread(
            Sub()
                Dim source = NewGameFolder()
                Dim destination = NewFolder()
                Using form = TestMainForm.Open()
                    form.txtSource.Text = source
                    form.chkCopyWtf.Checked = True
                    ' The copy goes into a World of Warcraft folder created under the chosen
                    ' destination, as the path built below shows.
                    form.chkCreateWorldOfWarcraftFolder.Checked = True
                    form.txtDestinations(0).Text = destination
                    form.chkSkipDestinations(0).Checked = False
                    form.btnStartCopy.PerformClick()
                    ' The first message marks the end of the copy, so the checks after it see the
                    ' finished files.
                    TestMainForm.WaitFor(Function() form.Messages.Count > 0)

                    Dim target = Path.Combine(destination, "World of Warcraft", "_retail_")
                    Assert.True(File.Exists(Path.Combine(target, "Wow.exe")))
                    Assert.True(File.Exists(Path.Combine(target, "WTF", "Config.wtf")))
                    ' The AddOns box was never checked, so that folder is not copied.
                    Assert.False(Directory.Exists(Path.Combine(target, "Interface", "AddOns")))
                    Assert.Equal("Completed", form.lblDestinationStates(0).Text)
                    Assert.Contains("Copied: 2, skipped: 0, failed: 0.", form.Messages(0))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub FreeEditionDisablesTheRowsPastTwoAndNeverCopiesToThem()
        TestMainForm.OnWindowThread(
            Sub()
                Dim source = NewGameFolder()
                Dim destination = NewFolder()
                Using form = TestMainForm.Open()
                    Assert.Equal("Free Edition", form.lblEdition.Text)
                    Assert.True(form.txtDestinations(1).Enabled)
                    Assert.False(form.txtDestinations(2).Enabled)
                    Assert.False(form.btnSaveProfile.Enabled)
                    Assert.False(form.cmbProfiles.Enabled)
                    Assert.False(form.btnAdvancedOptions.Enabled)
                    form.txtSource.Text = source
                    ' Filling in a disabled third row and unticking its skip box must still copy
                    ' nothing there.
                    form.txtDestinations(2).Text = destination
                    form.chkSkipDestinations(2).Checked = False
                    form.btnStartCopy.PerformClick()
                    TestMainForm.WaitFor(Function() form.Messages.Count > 0)

                    Assert.Empty(Directory.GetFileSystemEntries(destination))
                    Assert.Contains("no files or destinations", form.Messages(0))
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingSavesTheWindowAndOpeningFillsItAgain()
        TestMainForm.OnWindowThread(
            Sub()
                Using form = TestMainForm.Open()
                    form.txtSource.Text = "source folder"
                    form.chkOverwriteExisting.Checked = True
                    form.txtDestinations(3).Text = "fourth"
                    form.chkSkipDestinations(3).Checked = False
                    form.Close()
                End Using
                ' Opens again without clearing the saved settings, so the values saved on close
                ' come back.
                Using form = TestMainForm.Open(keepSavedSettings:=True)
                    Assert.Equal("source folder", form.txtSource.Text)
                    Assert.True(form.chkOverwriteExisting.Checked)
                    Assert.Equal("fourth", form.txtDestinations(3).Text)
                    Assert.False(form.chkSkipDestinations(3).Checked)
                    ' The fifth row was never touched, so it keeps its skip box checked.
                    Assert.True(form.chkSkipDestinations(4).Checked)
                End Using
            End Sub)
    End Sub
End Class
