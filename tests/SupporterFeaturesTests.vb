''' <summary>
''' Drives supporter-only features through the main window, with the test form answering message
''' boxes and dialogs. Each test sets the next dialog's answer before clicking the button that opens
''' it. It then checks both the window's controls and what the services saved. Every test runs on
''' the shared window thread, and each form opens with supporter entitlements so the profile and
''' advanced option buttons can be used.
''' </summary>
Public Class SupporterFeaturesTests
    Public Sub New()
        UseTestAppData()
    End Sub

    ''' <summary>
    ''' Entitlements are applied after the window opens with default settings, giving it the
    ''' supporter limits.
    ''' </summary>
    Private Shared Function OpenAsSupporter() As TestMainForm
        Dim form = TestMainForm.Open()
        form.ApplyEntitlements(New ProductEntitlements With {.IsSupporter = True})
        Return form
    End Function

    <Fact>
    Public Sub ProfilesAreSavedLoadedRenamedAndDeletedThroughTheWindow()
        TestMainForm.OnWindowThread(
            Sub()
                Dim name = "Main " & Guid.NewGuid().ToString("N").Substring(0, 8)
                Using form = OpenAsSupporter()
                    form.txtSource.Text = "game"
                    form.chkCopyWtf.Checked = True
                    ' Index 5 is destination number 6, as the check on the saved profile below
                    ' shows.
                    form.txtDestinations(5).Text = "sixth"
                    form.chkSkipDestinations(5).Checked = False
                    ' The answer is set before the click because the dialog runs it once shown,
                    ' while ShowDialogBox is still blocking.
                    form.AnswerDialog = TestMainForm.TypeProfileName(name, "Save")
                    form.btnSaveProfile.PerformClick()
                    Assert.Equal(name, form.cmbProfiles.SelectedItem)
                    Assert.Equal("sixth", ProfileService.Load(name).Destinations.Single(Function(row) row.DestinationNumber = 6).DestinationPath)

                    ' Every saved field is changed, so loading the profile must visibly restore
                    ' each one.
                    form.txtSource.Text = "changed"
                    form.chkCopyWtf.Checked = False
                    form.txtDestinations(5).Text = String.Empty
                    form.chkSkipDestinations(5).Checked = True
                    form.btnLoadProfile.PerformClick()
                    Assert.Equal("game", form.txtSource.Text)
                    Assert.True(form.chkCopyWtf.Checked)
                    Assert.Equal("sixth", form.txtDestinations(5).Text)
                    Assert.False(form.chkSkipDestinations(5).Checked)

                    form.AnswerDialog = TestMainForm.TypeProfileName(name & " renamed", "Rename")
                    form.btnRenameProfile.PerformClick()
                    Assert.Equal(name & " renamed", form.cmbProfiles.SelectedItem)
                    Assert.DoesNotContain(name, ProfileService.GetProfileNames())

                    ' Yes answers the delete confirmation; the last check allows only that
                    ' message, so no error was shown.
                    form.Answer = DialogResult.Yes
                    form.btnDeleteProfile.PerformClick()
                    Assert.DoesNotContain(name & " renamed", ProfileService.GetProfileNames())
                    Assert.DoesNotContain(name & " renamed", form.cmbProfiles.Items.Cast(Of String)())
                    Assert.Empty(form.Messages.Where(Function(message) Not message.StartsWith("Delete")))
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' Three failures must each reach the user as a message: loading with nothing selected,
    ''' renaming onto a taken name, and loading a profile file that no longer parses.
    ''' </summary>
    <Fact>
    Public Sub ProfileProblemsReachTheUserAsMessages()
        TestMainForm.OnWindowThread(
            Sub()
                Dim name = "Taken " & Guid.NewGuid().ToString("N").Substring(0, 8)
                ProfileService.Save(New MoverProfile With {.Name = name})
                ProfileService.Save(New MoverProfile With {.Name = name & " too"})
                Using form = OpenAsSupporter()
                    form.cmbProfiles.SelectedItem = Nothing
                    form.btnLoadProfile.PerformClick()
                    form.cmbProfiles.SelectedItem = name
                    form.AnswerDialog = TestMainForm.TypeProfileName(name & " too", "Rename")
                    form.btnRenameProfile.PerformClick()
                    ' Overwrites the profile's file in the Profiles folder under the settings
                    ' directory with broken JSON.
                    File.WriteAllText(Path.Combine(AppSettingsService.SettingsDirectory, "Profiles", name & ".json"), "{ broken")
                    form.btnLoadProfile.PerformClick()

                    ' The third message's text is not checked, only that the broken file was
                    ' reported as a message.
                    Assert.Equal(3, form.Messages.Count)
                    Assert.Equal("Choose a profile first.", form.Messages(0))
                    Assert.Contains("already exists", form.Messages(1))
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' Options saved from the dialog must be used by the copy and kept, while changes made in a
    ''' cancelled dialog must be dropped.
    ''' </summary>
    <Fact>
    Public Sub AdvancedOptionsChosenInTheDialogReachTheCopy()
        TestMainForm.OnWindowThread(
            Sub()
                Dim source = NewGameFolder()
                Dim sourceFile = Path.Combine(source, "_retail_", "Wow.exe")
                ' A fixed UTC time that a plain copy would not carry, so the check at the end
                ' shows that timestamps were preserved.
                Dim written = New DateTime(2020, 5, 4, 3, 2, 1, DateTimeKind.Utc)
                File.SetLastWriteTimeUtc(sourceFile, written)
                Dim destination = NewFolder()
                Using form = OpenAsSupporter()
                    form.txtSource.Text = source
                    form.txtDestinations(0).Text = destination
                    form.chkSkipDestinations(0).Checked = False
                    form.AnswerDialog = Sub(dialog)
                                            TestMainForm.Find(Of CheckBox)(dialog, "Preserve file timestamps").Checked = True
                                            TestMainForm.Find(Of CheckBox)(dialog, "Verify copied files after writing (increases copy time)").Checked = True
                                            TestMainForm.Find(Of Button)(dialog, "Save").PerformClick()
                                        End Sub
                    form.btnAdvancedOptions.PerformClick()
                    ' This dialog ticks the attributes option but cancels, so PreserveAttributes
                    ' must stay false.
                    form.AnswerDialog = Sub(dialog)
                                            TestMainForm.Find(Of CheckBox)(dialog, "Preserve file attributes").Checked = True
                                            TestMainForm.Find(Of Button)(dialog, "Cancel").PerformClick()
                                        End Sub
                    form.btnAdvancedOptions.PerformClick()
                    form.btnStartCopy.PerformClick()
                    ' The copy runs asynchronously and is treated as finished once it shows a
                    ' message.
                    TestMainForm.WaitFor(Function() form.Messages.Count > 0)
                    form.Close()
                End Using

                Assert.Equal(written, File.GetLastWriteTimeUtc(Path.Combine(destination, "_retail_", "Wow.exe")))
                ' Read back from disk, which shows the options were saved and not only held by the
                ' window.
                Dim saved = AppSettingsService.Load()
                Assert.True(saved.PreserveTimestamps)
                Assert.True(saved.VerifyCopiedFiles)
                Assert.False(saved.PreserveAttributes)
            End Sub)
    End Sub
End Class
