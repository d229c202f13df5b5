Imports System.ComponentModel

''' <summary>
''' The main window: a source folder, the copy options, six destination rows and the copy itself.
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' Fixes the length of all four per-row arrays and bounds every row loop; the edition's
    ''' MaximumDestinations can only narrow it, since StartCopyClicked loops to the smaller of the
    ''' two.
    ''' </summary>
    Private Const DestinationRowCount As Integer = 6

    Friend ReadOnly txtSource As New TextBox()
    Friend ReadOnly btnBrowseSource As New VelbedorButton()
    Friend ReadOnly chkCopyAddOns As New CheckBox()
    Friend ReadOnly chkCopyWtf As New CheckBox()
    Friend ReadOnly chkEntireSource As New CheckBox()
    Friend ReadOnly chkCreateWorldOfWarcraftFolder As New CheckBox()
    Friend ReadOnly chkOverwriteExisting As New CheckBox()
    ''' <summary>
    ''' The four arrays are sized here, but their elements stay Nothing until BuildInterface fills
    ''' them; the text box, browse button, skip box and state label at the same index make up one
    ''' destination row.
    ''' </summary>
    Friend ReadOnly txtDestinations(DestinationRowCount - 1) As TextBox
    Friend ReadOnly btnBrowseDestinations(DestinationRowCount - 1) As VelbedorButton
    Friend ReadOnly chkSkipDestinations(DestinationRowCount - 1) As CheckBox
    Friend ReadOnly lblDestinationStates(DestinationRowCount - 1) As Label
    Friend ReadOnly lblEdition As New Label()
    Friend ReadOnly lblPlan As New Label()
    Friend ReadOnly lblProgress As New Label()
    Friend ReadOnly progressBar As New VelbedorProgressBar()
    Friend ReadOnly btnStartCopy As New VelbedorButton()
    Friend ReadOnly btnCancelCopy As New VelbedorButton()
    Friend ReadOnly cmbProfiles As New ComboBox()
    Friend ReadOnly btnLoadProfile As New VelbedorButton()
    Friend ReadOnly btnSaveProfile As New VelbedorButton()
    Friend ReadOnly btnRenameProfile As New VelbedorButton()
    Friend ReadOnly btnDeleteProfile As New VelbedorButton()
    Friend ReadOnly btnAdvancedOptions As New VelbedorButton()
    Friend ReadOnly btnAccount As New VelbedorButton()
    Friend ReadOnly btnCheckForUpdates As New VelbedorButton()
    ''' <summary>
    ''' Holds every input, so one switch locks them all while a copy runs.
    ''' </summary>
    Private ReadOnly pnlInputs As New Panel()

    ''' <summary>
    ''' Its status decides the entitlements. BuildInterface subscribes to its StatusChanged event
    ''' and ties its clock checkpoint to clockTimer.
    ''' </summary>
    Private ReadOnly accountService As VelbedorAccountService
    Private ReadOnly updateService As IUpdateService
    ''' <summary>
    ''' Saves the account's last-seen time once a minute, so that a clock set back shows.
    ''' </summary>
    Private ReadOnly clockTimer As New Timer() With {.Interval = 60000}
    ''' <summary>
    ''' Starts as a default instance and is replaced by ApplyEntitlements; StartCopyClicked reads
    ''' its MaximumDestinations and AdvancedOptionsEnabled when a copy starts.
    ''' </summary>
    Private entitlements As New ProductEntitlements()
    ''' <summary>
    ''' The advanced options are kept from the settings and saved with them again.
    ''' </summary>
    Private preserveTimestamps As Boolean
    Private preserveAttributes As Boolean
    Private verifyCopiedFiles As Boolean
    ''' <summary>
    ''' Not Nothing only while a copy runs.
    ''' </summary>
    Private copyCancellation As Threading.CancellationTokenSource

    ''' <summary>
    ''' The order matters: the account service must exist before BuildInterface, which subscribes to
    ''' its StatusChanged event, and ApplyAccountEntitlements must run after BuildInterface, because
    ''' it writes to the controls and row arrays that BuildInterface fills.
    ''' </summary>
    Public Sub New()
        ' The clock is passed in as a function that returns the current UTC time, not read inside
        ' the service.
        accountService = New VelbedorAccountService(New VelbedorAccountStore(), New HttpClient(), Function() DateTimeOffset.UtcNow)
        ' VELBEDOR_WEBSITE, when set, names the website that answers the update check too.
        Dim website As String = Environment.GetEnvironmentVariable("VELBEDOR_WEBSITE")
        ' DirectCast gives both branches of If a common type, IUpdateService; neither concrete
        ' update service converts to the other.
        updateService = If(website Is Nothing, DirectCast(New LocalUpdateService(), IUpdateService), New HttpUpdateService(website))
        ' SuspendLayout and ResumeLayout(True) wrap the whole build, so pending layout runs once
        ' at the end instead of after every added control.
        SuspendLayout()
        Text = "Velbedor WoW Mover"
        StartPosition = FormStartPosition.CenterScreen
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        ClientSize = New Size(920, 700)
        BackColor = ThemeColors.WindowBackground
        ForeColor = ThemeColors.TextPrimary
        Font = New Font("Segoe UI", 9.5F)
        BuildInterface()
        ' The hard-coded coordinates in BuildInterface are written for 96 DPI; with Dpi scaling
        ' the form scales them to the screen's DPI.
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        ResumeLayout(True)
        ApplyAccountEntitlements()
    End Sub

    Private Sub BuildInterface()
        ' The title, edition label and the two top buttons are added to the form, not to
        ' pnlInputs, so SetCopying never disables them.
        Controls.Add(New Label() With {.Text = "Velbedor WoW Mover", .AutoSize = True, .Font = New Font("Segoe UI Semibold", 20.0F), .Location = New Point(22, 14)})
        lblEdition.SetBounds(26, 58, 300, 24)
        lblEdition.Font = New Font("Segoe UI Semibold", 11.0F)
        lblEdition.ForeColor = ThemeColors.Accent
        Controls.Add(lblEdition)
        ConfigureButton(btnCheckForUpdates, "Check for Updates", 620, 22, 150, Me)
        ConfigureButton(btnAccount, "Account", 780, 22, 116, Me)
        AddHandler btnCheckForUpdates.Click, AddressOf CheckForUpdatesClicked
        AddHandler btnAccount.Click, AddressOf AccountClicked
        ' StatusChanged may come off the UI thread, so the entitlements are applied on it.
        AddHandler accountService.StatusChanged, Sub(sender, e) BeginInvoke(New Action(AddressOf ApplyAccountEntitlements))
        ' Each tick saves a clock checkpoint. The timer only starts in MainFormLoad, which also
        ' takes one checkpoint at once.
        AddHandler clockTimer.Tick, Sub(sender, e) accountService.CheckpointClock()
        AddHandler FormClosed, Sub(sender, e) clockTimer.Dispose()

        ' Children of the panel use panel coordinates, so a row top of 214 sits at 294 in the
        ' window. The panel ends at 570, just above lblPlan at 580, which sits on the form.
        pnlInputs.SetBounds(0, 80, 920, 490)
        Controls.Add(pnlInputs)
        ' AddLabel and ConfigureCheckBox always add to pnlInputs, while ConfigureButton is told
        ' its container.
        AddLabel("Profile", 24, 10)
        cmbProfiles.SetBounds(84, 6, 240, 27)
        cmbProfiles.DropDownStyle = ComboBoxStyle.DropDownList
        cmbProfiles.BackColor = ThemeColors.InputBackground
        cmbProfiles.ForeColor = ThemeColors.TextPrimary
        pnlInputs.Controls.Add(cmbProfiles)
        ConfigureButton(btnLoadProfile, "Load", 336, 2, 80, pnlInputs)
        ConfigureButton(btnSaveProfile, "Save", 424, 2, 80, pnlInputs)
        ConfigureButton(btnRenameProfile, "Rename", 512, 2, 90, pnlInputs)
        ConfigureButton(btnDeleteProfile, "Delete", 610, 2, 84, pnlInputs)
        ConfigureButton(btnAdvancedOptions, "Advanced Options", 746, 2, 150, pnlInputs)
        AddHandler btnLoadProfile.Click, AddressOf LoadProfileClicked
        AddHandler btnSaveProfile.Click, AddressOf SaveProfileClicked
        AddHandler btnRenameProfile.Click, AddressOf RenameProfileClicked
        AddHandler btnDeleteProfile.Click, AddressOf DeleteProfileClicked
        AddHandler btnAdvancedOptions.Click, AddressOf AdvancedOptionsClicked

        AddLabel("Source folder", 24, 50)
        txtSource.SetBounds(24, 74, 740, 27)
        ConfigureButton(btnBrowseSource, "Browse", 776, 70, 120, pnlInputs)
        AddHandler btnBrowseSource.Click, Sub(sender, e) BrowseFolder(txtSource)

        ConfigureCheckBox(chkCopyAddOns, "Copy AddOns", 24, 114)
        ConfigureCheckBox(chkCopyWtf, "Copy WTF", 200, 114)
        ConfigureCheckBox(chkEntireSource, "Copy the entire source", 376, 114)
        ConfigureCheckBox(chkCreateWorldOfWarcraftFolder, "Create a ""World of Warcraft"" folder in each destination", 24, 144)
        ConfigureCheckBox(chkOverwriteExisting, "Overwrite existing files", 496, 144)

        AddLabel("Destinations", 24, 186)
        For index As Integer = 0 To DestinationRowCount - 1
            ' Rows are 44 px apart: row 0 starts at 214 and row 5 at 434, so the last 27 px box
            ' ends at 461, inside the panel's 490 px height.
            Dim rowTop As Integer = 214 + (index * 44)
            Dim pathBox As New TextBox()
            ' The visible numbers 1 to 6 match the DestinationNumber that CurrentSettings saves
            ' and FillWindow looks up.
            AddLabel((index + 1).ToString(), 24, rowTop + 3)
            pathBox.SetBounds(48, rowTop, 560, 27)
            txtDestinations(index) = pathBox
            btnBrowseDestinations(index) = New VelbedorButton()
            ConfigureButton(btnBrowseDestinations(index), "Browse", 620, rowTop - 4, 100, pnlInputs)
            ' The handler captures this row's pathBox, so each Browse button fills the text box of
            ' its own row.
            AddHandler btnBrowseDestinations(index).Click, Sub(sender, e) BrowseFolder(pathBox)
            chkSkipDestinations(index) = New CheckBox()
            ConfigureCheckBox(chkSkipDestinations(index), "Skip", 732, rowTop)
            ' The empty state label keeps a fixed 110 by 22 box so its width does not change when
            ' copy states are written to it.
            lblDestinationStates(index) = AddLabel(String.Empty, 800, rowTop + 3)
            lblDestinationStates(index).AutoSize = False
            lblDestinationStates(index).Size = New Size(110, 22)
        Next
        ' All seven text boxes get the same styling and are added to the panel here, not when they
        ' are created; Concat puts the source box last.
        For Each textBox As TextBox In txtDestinations.Concat({txtSource})
            textBox.BackColor = ThemeColors.InputBackground
            textBox.ForeColor = ThemeColors.TextPrimary
            textBox.BorderStyle = BorderStyle.FixedSingle
            pnlInputs.Controls.Add(textBox)
        Next

        ' Plan, progress and the Start and Cancel buttons live on the form, outside pnlInputs, so
        ' they stay usable while a copy runs.
        lblPlan.SetBounds(24, 580, 872, 22)
        lblPlan.ForeColor = ThemeColors.TextSecondary
        progressBar.SetBounds(24, 608, 872, 18)
        ' A range of 0 to 1000 gives a step of a tenth of a percent; ShowProgress scales its
        ' values to that range.
        progressBar.Maximum = 1000
        lblProgress.SetBounds(24, 632, 872, 22)
        lblProgress.ForeColor = ThemeColors.TextSecondary
        lblProgress.AutoEllipsis = True
        Controls.AddRange(New Control() {lblPlan, progressBar, lblProgress})
        ConfigureButton(btnStartCopy, "Start Copy", 656, 652, 130, Me)
        ConfigureButton(btnCancelCopy, "Cancel", 796, 652, 100, Me)
        ' Cancel is enabled only by SetCopying(True) and disabled again when the copy ends.
        btnCancelCopy.Enabled = False
        AddHandler btnStartCopy.Click, AddressOf StartCopyClicked
        ' The null-conditional covers a click that lands after the copy has ended.
        AddHandler btnCancelCopy.Click, Sub(sender, e) copyCancellation?.Cancel()
        AddHandler Load, AddressOf MainFormLoad
        AddHandler FormClosing, AddressOf MainFormClosing
    End Sub

    ''' <summary>
    ''' Returns the label it creates so the row loop can keep the state labels.
    ''' </summary>
    Private Function AddLabel(caption As String, left As Integer, top As Integer) As Label
        Dim label As New Label() With {.Text = caption, .AutoSize = True, .Location = New Point(left, top), .ForeColor = ThemeColors.TextSecondary}
        pnlInputs.Controls.Add(label)
        Return label
    End Function

    Private Sub ConfigureCheckBox(checkBox As CheckBox, caption As String, left As Integer, top As Integer)
        checkBox.Text = caption
        checkBox.AutoSize = True
        checkBox.Location = New Point(left, top)
        checkBox.ForeColor = ThemeColors.TextPrimary
        pnlInputs.Controls.Add(checkBox)
    End Sub

    ''' <summary>
    ''' Every button is 36 px high; the container parameter lets the same helper place buttons on
    ''' the form or on the panel.
    ''' </summary>
    Private Shared Sub ConfigureButton(button As VelbedorButton, caption As String, left As Integer, top As Integer, width As Integer, container As Control)
        button.Text = caption
        button.SetBounds(left, top, width, 36)
        button.Font = New Font("Segoe UI Semibold", 9.0F)
        container.Controls.Add(button)
    End Sub

    ''' <summary>
    ''' Only IsSupporter is copied from the account status into a new ProductEntitlements. The
    ''' edition name, limits and feature flags that ApplyEntitlements reads are then taken from that
    ''' object.
    ''' </summary>
    Private Sub ApplyAccountEntitlements()
        ApplyEntitlements(New ProductEntitlements With {.IsSupporter = accountService.GetStatus().IsSupporter})
    End Sub

    ''' <summary>
    ''' Shows the edition and enables only the destination rows and features that it allows.
    ''' </summary>
    Friend Sub ApplyEntitlements(value As ProductEntitlements)
        ' Disabled rows keep their text and skip state. StartCopyClicked ignores them through its
        ' loop bound, and CurrentSettings still saves all six rows.
        entitlements = value
        lblEdition.Text = value.EditionName
        For Each profileControl As Control In {cmbProfiles, btnLoadProfile, btnSaveProfile, btnRenameProfile, btnDeleteProfile}
            profileControl.Enabled = value.ProfilesEnabled
        Next
        btnAdvancedOptions.Enabled = value.AdvancedOptionsEnabled
        For index As Integer = 0 To DestinationRowCount - 1
            ' For example, a MaximumDestinations of 2 enables indexes 0 and 1, shown as rows 1 and
            ' 2, and disables rows 3 to 6.
            Dim allowed As Boolean = index < value.MaximumDestinations
            txtDestinations(index).Enabled = allowed
            btnBrowseDestinations(index).Enabled = allowed
            chkSkipDestinations(index).Enabled = allowed
        Next
    End Sub

    ''' <summary>
    ''' Messages go through here, so that tests can answer them.
    ''' </summary>
    Friend Overridable Function ShowMessage(message As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
        ' Passing Me as owner keeps the box above this window, and the form's Text is used as the
        ' caption.
        Return MessageBox.Show(Me, message, Text, buttons, icon)
    End Function

    ''' <summary>
    ''' Dialogs are shown through here, so that tests can answer them.
    ''' </summary>
    Friend Overridable Function ShowDialogBox(dialog As Form) As DialogResult
        Return dialog.ShowDialog(Me)
    End Function

    Private Sub BrowseFolder(target As TextBox)
        ' The dialog opens at the path already typed in the box, and the box changes only when the
        ' user confirms with OK.
        Using dialog As New FolderBrowserDialog() With {.SelectedPath = target.Text}
            If dialog.ShowDialog(Me) = DialogResult.OK Then target.Text = dialog.SelectedPath
        End Using
    End Sub

    ''' <summary>
    ''' Saved settings fill the window first. The profile list is then loaded with nothing selected,
    ''' and the clock gets one checkpoint now before the timer takes one every minute.
    ''' </summary>
    Private Sub MainFormLoad(sender As Object, e As EventArgs)
        FillWindow(AppSettingsService.Load())
        ' Wrapping this in RunProfileAction turns a profile read error into a warning, so the
        ' window still opens.
        RunProfileAction(Sub() RefreshProfiles(Nothing))
        accountService.CheckpointClock()
        clockTimer.Start()
    End Sub

    Private Sub AccountClicked(sender As Object, e As EventArgs)
        Using dialog As New VelbedorAccountForm(accountService)
            ShowDialogBox(dialog)
        End Using
        ' The entitlements are applied again whatever the dialog returned, so a status change made
        ' inside it shows at once.
        ApplyAccountEntitlements()
    End Sub

    Private Async Sub CheckForUpdatesClicked(sender As Object, e As EventArgs)
        ' Disabling the button stops a second check from starting during the first one; Finally
        ' enables it again on every path.
        btnCheckForUpdates.Enabled = False
        Try
            Dim currentVersion As String = My.Application.Info.Version.ToString()
            ' Task.Run moves the check off the UI thread, and the code after Await resumes on the
            ' UI thread, where ShowMessage runs. The arguments are the product id, the running
            ' version, the "Stable" channel and no cancellation.
            Dim update As UpdateInfo = Await Task.Run(Function() updateService.CheckForUpdatesAsync("velbedor-wow-mover", currentVersion, "Stable", Threading.CancellationToken.None))
            If update.UpdateAvailable Then
                ShowMessage($"Version {update.LatestVersion} is available; this is version {update.CurrentVersion}.{Environment.NewLine}Download it from {update.DownloadUrl}", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ShowMessage($"Version {update.CurrentVersion} is the latest version.", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' Any failure, including a network error, ends as a warning box instead of an
            ' unhandled exception in the Async Sub.
            ShowMessage("The update check failed: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            btnCheckForUpdates.Enabled = True
        End Try
    End Sub

    ''' <summary>
    ''' The three advanced options go into fields, not controls, because they are only edited in
    ''' AdvancedOptionsForm.
    ''' </summary>
    Private Sub FillWindow(settings As AppSettings)
        txtSource.Text = settings.SourcePath
        chkCopyAddOns.Checked = settings.CopyAddOns
        chkCopyWtf.Checked = settings.CopyWtf
        chkEntireSource.Checked = settings.EntireSource
        chkCreateWorldOfWarcraftFolder.Checked = settings.CreateWorldOfWarcraftFolder
        chkOverwriteExisting.Checked = settings.OverwriteExisting
        preserveTimestamps = settings.PreserveTimestamps
        preserveAttributes = settings.PreserveAttributes
        verifyCopiedFiles = settings.VerifyCopiedFiles
        For index As Integer = 0 To DestinationRowCount - 1
            Dim destinationNumber As Integer = index + 1
            ' Rows are matched by DestinationNumber, not by list position, so entries that are
            ' Nothing, out of order or missing are handled. If only number 3 is saved, rows 1, 2,
            ' 4, 5 and 6 get a new DestinationSettings with its defaults; with duplicate numbers
            ' the first entry wins, and numbers outside 1 to 6 are ignored.
            Dim destination As DestinationSettings = If(settings.Destinations.FirstOrDefault(Function(saved) saved IsNot Nothing AndAlso saved.DestinationNumber = destinationNumber), New DestinationSettings())
            txtDestinations(index).Text = destination.DestinationPath
            chkSkipDestinations(index).Checked = destination.SkipDestination
        Next
    End Sub

    ''' <summary>
    ''' Settings are saved on every close. Only I/O and access errors are caught, and e.Cancel is
    ''' never set, so the window closes even when saving fails.
    ''' </summary>
    Private Sub MainFormClosing(sender As Object, e As FormClosingEventArgs)
        Try
            AppSettingsService.Save(CurrentSettings())
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            ShowMessage("The settings could not be saved: " & ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the settings from the current controls and the three advanced fields; it is used both
    ''' for saving on close and as the source when saving a profile.
    ''' </summary>
    Private Function CurrentSettings() As AppSettings
        Dim settings As New AppSettings With {
            .SourcePath = txtSource.Text,
            .CopyAddOns = chkCopyAddOns.Checked,
            .CopyWtf = chkCopyWtf.Checked,
            .EntireSource = chkEntireSource.Checked,
            .CreateWorldOfWarcraftFolder = chkCreateWorldOfWarcraftFolder.Checked,
            .OverwriteExisting = chkOverwriteExisting.Checked,
            .PreserveTimestamps = preserveTimestamps,
            .PreserveAttributes = preserveAttributes,
            .VerifyCopiedFiles = verifyCopiedFiles
        }
        For index As Integer = 0 To DestinationRowCount - 1
            ' All six rows are written, numbered 1 to 6, including skipped rows and rows disabled
            ' by the edition.
            settings.Destinations.Add(New DestinationSettings With {.DestinationNumber = index + 1, .DestinationPath = txtDestinations(index).Text, .SkipDestination = chkSkipDestinations(index).Checked})
        Next
        Return settings
    End Function

    Private Sub AdvancedOptionsClicked(sender As Object, e As EventArgs)
        ' The dialog starts from the current field values.
        Using dialog As New AdvancedOptionsForm(preserveTimestamps, preserveAttributes, verifyCopiedFiles)
            ' The dialog's values follow its check boxes even after Cancel, so only OK keeps them.
            If ShowDialogBox(dialog) <> DialogResult.OK Then Return
            preserveTimestamps = dialog.PreserveTimestamps
            preserveAttributes = dialog.PreserveAttributes
            verifyCopiedFiles = dialog.VerifyCopiedFiles
        End Using
    End Sub

    ''' <summary>
    ''' A profile holds the same fields as the settings under the same names, so each is made from
    ''' the other through their JSON form.
    ''' </summary>
    Private Sub SaveProfileClicked(sender As Object, e As EventArgs)
        ' The lambda runs synchronously inside RunProfileAction, still within this Using block, so
        ' dialog.ProfileName can still be read.
        Using dialog As New ProfileNameForm()
            If ShowDialogBox(dialog) <> DialogResult.OK Then Return
            RunProfileAction(Sub()
                                 ' The window's settings are serialized and read back as a
                                 ' MoverProfile; any property that MoverProfile lacks is dropped.
                                 ' Name is set after the copy.
                                 Dim profile = JsonSerializer.Deserialize(Of MoverProfile)(JsonSerializer.Serialize(CurrentSettings()))
                                 profile.Name = dialog.ProfileName
                                 ProfileService.Save(profile)
                                 ' The list is reloaded and the new profile is selected.
                                 RefreshProfiles(profile.Name)
                             End Sub)
        End Using
    End Sub

    Private Sub LoadProfileClicked(sender As Object, e As EventArgs)
        ' The same JSON round trip runs the other way. With nothing selected, ChosenProfile throws
        ' ArgumentException, which shows "Choose a profile first."; an unreadable profile file
        ' raises JsonException, which is also shown as a warning.
        RunProfileAction(Sub() FillWindow(JsonSerializer.Deserialize(Of AppSettings)(JsonSerializer.Serialize(ProfileService.Load(ChosenProfile())))))
    End Sub

    Private Sub RenameProfileClicked(sender As Object, e As EventArgs)
        RunProfileAction(Sub()
                             ' The profile is chosen before the name dialog opens, so with nothing
                             ' selected the dialog never appears. Return leaves only this lambda.
                             Dim oldName = ChosenProfile()
                             Using dialog As New ProfileNameForm(oldName)
                                 If ShowDialogBox(dialog) <> DialogResult.OK Then Return
                                 ProfileService.Rename(oldName, dialog.ProfileName)
                                 RefreshProfiles(dialog.ProfileName)
                             End Using
                         End Sub)
    End Sub

    Private Sub DeleteProfileClicked(sender As Object, e As EventArgs)
        RunProfileAction(Sub()
                             Dim name = ChosenProfile()
                             ' Only Yes deletes. Afterwards the list is reloaded with no
                             ' selection.
                             If ShowMessage($"Delete the profile '{name}'?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return
                             ProfileService.Delete(name)
                             RefreshProfiles(Nothing)
                         End Sub)
    End Sub

    Private Function ChosenProfile() As String
        If cmbProfiles.SelectedItem Is Nothing Then Throw New ArgumentException("Choose a profile first.")
        ' The combo box only ever holds the strings from GetProfileNames, so CStr returns the
        ' profile name.
        Return CStr(cmbProfiles.SelectedItem)
    End Function

    Private Sub RefreshProfiles(selectedName As String)
        ' Clearing first leaves no selection; setting SelectedItem to Nothing, or to a name that
        ' is not in the list, leaves it that way.
        cmbProfiles.Items.Clear()
        cmbProfiles.Items.AddRange(ProfileService.GetProfileNames().ToArray())
        cmbProfiles.SelectedItem = selectedName
    End Sub

    ''' <summary>
    ''' A refused name, a name in use or a file that cannot be read or written is told to the user.
    ''' </summary>
    Private Sub RunProfileAction(action As Action)
        Try
            action()
        Catch ex As Exception When TypeOf ex Is ArgumentException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException OrElse TypeOf ex Is Text.Json.JsonException
            ShowMessage(ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Private Async Sub StartCopyClicked(sender As Object, e As EventArgs)
        ' While copyCancellation is set, a second Start click does nothing.
        If copyCancellation IsNot Nothing Then Return

        ' The rows in use: not skipped, a path given, and within the edition's limit.
        Dim destinations As New List(Of CopyDestination)
        Dim stateLabels As New Dictionary(Of String, Label)
        ' Math.Min keeps the loop inside both the edition's limit and the arrays; with a limit of
        ' 3, only indexes 0 to 2 are read or have their state cleared.
        For index As Integer = 0 To Math.Min(entitlements.MaximumDestinations, DestinationRowCount) - 1
            ' Each row in range has its old state cleared, including rows that are then skipped.
            lblDestinationStates(index).Text = String.Empty
            Dim selectedPath As String = txtDestinations(index).Text.Trim()
            ' Because of Trim, a path made only of spaces counts as empty and the row is left out.
            If chkSkipDestinations(index).Checked OrElse selectedPath = String.Empty Then Continue For
            Dim destination As New CopyDestination With {
                .SelectedPath = selectedPath,
                .CreateWorldOfWarcraftFolder = chkCreateWorldOfWarcraftFolder.Checked,
                .TargetPath = If(chkCreateWorldOfWarcraftFolder.Checked, Path.Combine(selectedPath, "World of Warcraft"), selectedPath)
            }
            destinations.Add(destination)
            ' Status reports come back keyed by TargetPath. If two rows give the same target, the
            ' indexer keeps the later row's label.
            stateLabels(destination.TargetPath) = lblDestinationStates(index)
        Next

        ' Every control value is read into a local here on the UI thread, because the plan is
        ' built on a worker thread that must not touch controls.
        Dim sourcePath As String = txtSource.Text.Trim()
        Dim copyAddOns As Boolean = chkCopyAddOns.Checked
        Dim copyWtf As Boolean = chkCopyWtf.Checked
        Dim entireSource As Boolean = chkEntireSource.Checked
        Dim overwriteExisting As Boolean = chkOverwriteExisting.Checked
        ' The saved advanced options only take effect while the edition allows them; each one is
        ' ANDed with this flag below.
        Dim advanced As Boolean = entitlements.AdvancedOptionsEnabled
        ' The token source is created before SetCopying enables Cancel, so a Cancel click always
        ' finds it.
        copyCancellation = New Threading.CancellationTokenSource()
        SetCopying(True)
        Try
            lblPlan.Text = "Building the copy plan..."
            Dim plan As CopyPlan = Await Task.Run(Function() CopyPlanService.BuildPlan(sourcePath, copyAddOns, copyWtf, entireSource, destinations, overwriteExisting))
            lblPlan.Text = $"Plan: {plan.FileCount} files ({FormatSize(plan.TotalBytes)}), {plan.FilesToCopy} to copy, {plan.FilesSkipped} already there."
            ' Both Progress objects are created on the UI thread, so ShowProgress and the
            ' state-label lambda run there and may set control text.
            Dim result As CopyResult = Await CopyEngine.ExecuteAsync(plan,
                New Progress(Of CopyProgressInfo)(AddressOf ShowProgress),
                copyCancellation.Token,
                New Progress(Of DestinationCopyStatus)(Sub(status) stateLabels(status.TargetPath).Text = status.State.ToString()),
                advanced AndAlso preserveTimestamps,
                advanced AndAlso preserveAttributes,
                advanced AndAlso verifyCopiedFiles)
            ShowResult(result)
        Catch ex As OperationCanceledException
            ShowMessage("The copy was cancelled.", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Catch ex As Exception
            ShowMessage(ex.Message, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Finally
            ' Clearing the field lets the guard at the top allow the next copy, and makes the
            ' Cancel handler's ?. do nothing.
            copyCancellation.Dispose()
            copyCancellation = Nothing
            SetCopying(False)
        End Try
    End Sub

    Private Sub SetCopying(copying As Boolean)
        ' Disabling the panel disables every input inside it at once. Re-enabling it restores each
        ' child's own Enabled value, so rows the edition disabled stay disabled.
        pnlInputs.Enabled = Not copying
        btnStartCopy.Enabled = Not copying
        btnCancelCopy.Enabled = copying
    End Sub

    Private Sub ShowProgress(info As CopyProgressInfo)
        ' Bytes give the bar its position; when nothing is left to copy, files do.
        progressBar.Value = CInt(If(info.TotalBytes > 0, info.BytesCompleted * 1000 \ info.TotalBytes, If(info.TotalFiles > 0, info.FilesCompleted * 1000 \ info.TotalFiles, 0)))
        lblProgress.Text = $"{info.CurrentFile} - {info.FilesCompleted} of {info.TotalFiles} files"
    End Sub

    Private Sub ShowResult(result As CopyResult)
        ' The first line depends on WasCancelled; the counts follow on a second line.
        Dim message As String = If(result.WasCancelled, "The copy was cancelled.", "The copy has finished.") & Environment.NewLine &
            $"Copied: {result.FilesCopied}, skipped: {result.FilesSkipped}, failed: {result.FilesFailed}."
        If result.Errors.Count > 0 Then
            ' At most ten errors are listed: with 13 errors, the first ten are shown, followed by
            ' "...and 3 more."
            message &= Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, result.Errors.Take(10))
            If result.Errors.Count > 10 Then message &= Environment.NewLine & $"...and {result.Errors.Count - 10} more."
        End If
        ' The icon depends on Succeeded, whatever the counts say.
        ShowMessage(message, MessageBoxButtons.OK, If(result.Succeeded, MessageBoxIcon.Information, MessageBoxIcon.Warning))
    End Sub

    Private Shared Function FormatSize(bytes As Long) As String
        ' The thresholds are 1024 cubed and 1024 squared: 1610612736 bytes gives "1.5 GB", 1536
        ' bytes gives "1.5 KB", and 0 gives "0.0 KB", because anything under 1 MB is shown in KB.
        If bytes >= 1073741824 Then Return (bytes / 1073741824.0).ToString("0.0") & " GB"
        If bytes >= 1048576 Then Return (bytes / 1048576.0).ToString("0.0") & " MB"
        Return (bytes / 1024.0).ToString("0.0") & " KB"
    End Function
End Class

''' <summary>
''' Owner-drawn flat button with rounded corners. It tracks hover, mouse press and Space press
''' itself, because the fill color is chosen from that state in OnPaint.
''' </summary>
Public Class VelbedorButton
    Inherits Button

    ''' <summary>
    ''' The radius is in 96 DPI pixels; OnPaint scales it to the screen.
    ''' </summary>
    Private _cornerRadius As Integer = 9
    Private _borderColor As Color = ThemeColors.Accent
    ''' <summary>
    ''' These three flags are read only by OnPaint; each event override below sets them and then
    ''' calls Invalidate.
    ''' </summary>
    Private mouseInside As Boolean
    Private mousePressed As Boolean
    Private keyboardPressed As Boolean

    ''' <summary>
    ''' DefaultValue(9) matches the field's starting value, so the designer writes the radius only
    ''' when it has been changed.
    ''' </summary>
    <Category("Velbedor"), DefaultValue(9)>
    Public Property CornerRadius As Integer
        Get
            Return _cornerRadius
        End Get
        Set(value As Integer)
            ' Negative radii become 0, which gives square corners.
            _cornerRadius = Math.Max(0, value)
            Invalidate()
        End Set
    End Property

    <Category("Velbedor"), DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
    Public Property BorderColor As Color
        Get
            Return _borderColor
        End Get
        Set(value As Color)
            _borderColor = value
            Invalidate()
        End Set
    End Property

    Public Sub New()
        ' A flat style with a zero border, together with UserPaint, leaves OnPaint to draw the
        ' whole button. AllPaintingInWmPaint skips the separate background erase that
        ' PaintParentBackground replaces.
        FlatStyle = FlatStyle.Flat
        FlatAppearance.BorderSize = 0
        UseVisualStyleBackColor = False
        BackColor = ThemeColors.ButtonBackground
        ForeColor = ThemeColors.TextPrimary
        Font = New Font("Segoe UI Semibold", 11.0F)
        Cursor = Cursors.Hand
        DoubleBuffered = True
        SetStyle(ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.UserPaint Or ControlStyles.ResizeRedraw, True)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The parent's background is painted first so the corners outside the rounded path show
        ' the parent instead of a BackColor rectangle. This also clears buttons too small to draw.
        PaintParentBackground(e)
        If Width < 4 OrElse Height < 4 Then
            Return
        End If

        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

        ' For example, at 144 DPI the scale is 1.5, so a radius of 9 becomes 13 px and the outline
        ' 2.25 px.
        Dim dpiScale As Single = e.Graphics.DpiX / 96.0F
        Dim fillColor As Color = BackColor
        Dim outlineColor As Color = BorderColor
        Dim textColor As Color = ForeColor

        ' Disabled wins over pressed, and pressed wins over hover. A mouse press counts only while
        ' the cursor is still inside, so dragging off the button drops the pressed fill.
        If Not Enabled Then
            fillColor = ThemeColors.InputBackground
            outlineColor = ThemeColors.Border
            textColor = ThemeColors.TextDisabled
        ElseIf keyboardPressed OrElse (mousePressed AndAlso mouseInside) Then
            fillColor = ThemeColors.ButtonPressed
        ElseIf mouseInside Then
            fillColor = ThemeColors.ButtonHover
        End If

        ' The 1 px inset and the extra -1 keep the path inside the client area so the outline is
        ' not cut off at the right and bottom edges.
        Dim inset As Integer = 1
        Using path As Drawing2D.GraphicsPath = GetRoundPath(
                New Rectangle(inset, inset, Width - (inset * 2) - 1, Height - (inset * 2) - 1),
                CInt(CornerRadius * dpiScale))
            Using fillBrush As New SolidBrush(fillColor)
                e.Graphics.FillPath(fillBrush, path)
            End Using

            ' The outline is at least 1 px wide: 1.5 px at 96 DPI and 2.25 px at 144 DPI.
            Using borderPen As New Pen(outlineColor, Math.Max(1.0F, 1.5F * dpiScale))
                e.Graphics.DrawPath(borderPen, path)
            End Using
        End Using

        Dim textBounds As Rectangle = ClientRectangle
        Dim flags As TextFormatFlags = TextFormatFlags.VerticalCenter Or TextFormatFlags.SingleLine Or TextFormatFlags.EndEllipsis
        ' Without mnemonics, an ampersand is drawn as written; with mnemonics, the underline is
        ' hidden until the system asks for keyboard cues.
        If Not UseMnemonic Then
            flags = flags Or TextFormatFlags.NoPrefix
        ElseIf Not ShowKeyboardCues Then
            flags = flags Or TextFormatFlags.HidePrefix
        End If

        If Image IsNot Nothing Then
            Dim imageLeft As Integer = CInt(12.0F * dpiScale)
            ' The image is 26 px scaled, but no taller than the height minus a 14 px margin, and
            ' never below 1. A 36 px high button at 96 DPI gives min(26, 22) = 22.
            Dim imageSize As Integer = Math.Max(1, Math.Min(CInt(26.0F * dpiScale), Height - CInt(14.0F * dpiScale)))
            ' The image is centered vertically: a 36 px button with a 22 px image puts its top at
            ' 7.
            Dim imageBounds As New Rectangle(imageLeft, (Height - imageSize) \ 2, imageSize, imageSize)

            If Enabled Then
                e.Graphics.DrawImage(Image, imageBounds)
            Else
                ' DrawImageDisabled draws at the image's own size, so a copy resized to
                ' imageBounds is drawn instead.
                Using disabledImage As New Bitmap(Image, imageBounds.Size)
                    ControlPaint.DrawImageDisabled(e.Graphics, disabledImage, imageBounds.X, imageBounds.Y, fillColor)
                End Using
            End If

            Dim textLeft As Integer = imageBounds.Right + CInt(10.0F * dpiScale)
            ' The right margin mirrors the left image padding.
            textBounds = New Rectangle(textLeft, 0, Math.Max(1, Width - textLeft - imageLeft), Height)
            flags = flags Or TextFormatFlags.Left
        Else
            flags = flags Or TextFormatFlags.HorizontalCenter
        End If

        TextRenderer.DrawText(e.Graphics, Text, Font, textBounds, textColor, flags)

        If Enabled AndAlso Focused AndAlso ShowFocusCues Then
            ' The focus inset is never below 4; at 144 DPI it is CInt(7.5), which rounds to 8.
            Dim focusInset As Integer = Math.Max(4, CInt(5.0F * dpiScale))
            Dim focusBounds As Rectangle = ClientRectangle
            focusBounds.Inflate(-focusInset, -focusInset)
            ' On a button too small to leave room after the inset, no focus rectangle is drawn.
            If focusBounds.Width > 0 AndAlso focusBounds.Height > 0 Then
                ControlPaint.DrawFocusRectangle(e.Graphics, focusBounds, ThemeColors.TextPrimary, fillColor)
            End If
        End If
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        mouseInside = True
        MyBase.OnMouseEnter(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseLeave(e As EventArgs)
        mouseInside = False
        MyBase.OnMouseLeave(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' Only the left button on an enabled button counts as a press.
        If Enabled AndAlso e.Button = MouseButtons.Left Then
            mousePressed = True
        End If

        MyBase.OnMouseDown(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' Releasing the left button clears the press even on a disabled button, so the flag cannot
        ' stay set.
        If e.Button = MouseButtons.Left Then
            mousePressed = False
        End If

        ' Hover is recomputed on release so it matches where the button was let go.
        mouseInside = ClientRectangle.Contains(e.Location)
        MyBase.OnMouseUp(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        ' Losing capture without a MouseUp would otherwise leave the button stuck looking pressed.
        If Not Capture Then
            mousePressed = False
        End If

        MyBase.OnMouseCaptureChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Only an unmodified Space starts a keyboard press. KeyUp clears it whatever the
        ' modifiers, so the state cannot stick.
        If Enabled AndAlso e.KeyCode = Keys.Space AndAlso e.Modifiers = Keys.None Then
            keyboardPressed = True
        End If

        MyBase.OnKeyDown(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnKeyUp(e As KeyEventArgs)
        If e.KeyCode = Keys.Space Then
            keyboardPressed = False
        End If

        MyBase.OnKeyUp(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnGotFocus(e As EventArgs)
        ' Repainting on focus changes shows or hides the focus rectangle that OnPaint draws.
        MyBase.OnGotFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnLostFocus(e As EventArgs)
        ' The matching KeyUp or MouseUp may go to another control once focus moves, so both press
        ' flags are cleared here.
        keyboardPressed = False
        mousePressed = False
        MyBase.OnLostFocus(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        ' An enable change can happen in the middle of a press, so both press flags are reset.
        mousePressed = False
        keyboardPressed = False
        ' Hover is rebuilt from the cursor position after an enable change. IsHandleCreated guards
        ' PointToClient before the window exists.
        mouseInside = Enabled AndAlso IsHandleCreated AndAlso ClientRectangle.Contains(PointToClient(MousePosition))
        MyBase.OnEnabledChanged(e)
        Invalidate()
    End Sub

    Protected Overrides Sub OnChangeUICues(e As UICuesEventArgs)
        ' A change in keyboard cues changes the mnemonic underline and the focus rectangle, so the
        ' button is repainted.
        MyBase.OnChangeUICues(e)
        Invalidate()
    End Sub

    Private Shared Function GetRoundPath(bounds As Rectangle, radius As Integer) As Drawing2D.GraphicsPath
        Dim path As New Drawing2D.GraphicsPath()
        ' The radius is clamped to half the shorter side so opposite arcs never overlap. A 20 px
        ' tall path with radius 13 uses 10.
        Dim r As Integer = Math.Max(0, Math.Min(radius, Math.Min(bounds.Width, bounds.Height) \ 2))

        ' With a zero radius a plain rectangle is used, so no zero-size arcs are added.
        If r = 0 Then
            path.AddRectangle(bounds)
            Return path
        End If

        Dim diameter As Integer = r * 2
        ' The four arcs start at the top-left corner and go clockwise; with r equal to half the
        ' height, the two ends become full semicircles.
        path.AddArc(bounds.Left, bounds.Top, diameter, diameter, 180, 90)
        path.AddArc(bounds.Right - diameter, bounds.Top, diameter, diameter, 270, 90)
        path.AddArc(bounds.Right - diameter, bounds.Bottom - diameter, diameter, diameter, 0, 90)
        path.AddArc(bounds.Left, bounds.Bottom - diameter, diameter, diameter, 90, 90)
        path.CloseFigure()
        Return path
    End Function

    Private Sub PaintParentBackground(e As PaintEventArgs)
        ' Without a parent there is nothing to copy, so the area is filled with the window
        ' background color.
        If Parent Is Nothing Then
            e.Graphics.Clear(ThemeColors.WindowBackground)
            Return
        End If

        Dim state As Drawing2D.GraphicsState = e.Graphics.Save()
        Try
            ' Shifting by the button's location lets the parent paint its own coordinates. The
            ' rectangle is given in parent coordinates for the same reason.
            e.Graphics.TranslateTransform(-Left, -Top)
            Dim rect As New Rectangle(Left, Top, Width, Height)
            Using args As New PaintEventArgs(e.Graphics, rect)
                ' The parent paints its own background for the area under the button, onto the
                ' shifted graphics, before the rounded shape is drawn over it.
                InvokePaintBackground(Parent, args)
            End Using
        Finally
            ' Restoring in Finally keeps later drawing from being offset even if the parent's
            ' painting throws.
            e.Graphics.Restore(state)
        End Try
    End Sub
End Class

''' <summary>
''' Flat progress bar that keeps Minimum &lt;= Value &lt;= Maximum after every property set.
''' </summary>
Public Class VelbedorProgressBar
    Inherits Control

    Private _minimum As Integer = 0
    Private _maximum As Integer = 100
    Private _value As Integer = 0

    ''' <summary>
    ''' ResizeRedraw repaints the whole bar when its size changes, because the fill width depends on
    ''' Width.
    ''' </summary>
    Public Sub New()
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                ControlStyles.OptimizedDoubleBuffer Or
                ControlStyles.UserPaint Or
                ControlStyles.ResizeRedraw, True)
        BackColor = ThemeColors.InputBackground
        ForeColor = ThemeColors.Accent
        Size = New Size(300, 18)
    End Sub

    <DefaultValue(0)>
    Public Property Minimum As Integer
        Get
            Return _minimum
        End Get
        Set(value As Integer)
            ' Raising Minimum past Maximum pulls Maximum and Value up with it rather than
            ' rejecting the value.
            _minimum = value
            ' Raising Minimum to 50 when Maximum is 20 and Value is 10 leaves Minimum 50, Maximum
            ' 50 and Value 50.
            If _maximum < _minimum Then _maximum = _minimum
            If _value < _minimum Then _value = _minimum
            Invalidate()
        End Set
    End Property

    <DefaultValue(100)>
    Public Property Maximum As Integer
        Get
            Return _maximum
        End Get
        Set(value As Integer)
            ' A Maximum below Minimum is raised to Minimum.
            _maximum = Math.Max(value, _minimum)
            ' Lowering Maximum also pulls Value down with it, so the range rule still holds.
            If _value > _maximum Then _value = _maximum
            Invalidate()
        End Set
    End Property

    <DefaultValue(0)>
    Public Property Value As Integer
        Get
            Return _value
        End Get
        Set(newValue As Integer)
            ' Out-of-range values are clamped, not rejected.
            _value = Math.Max(_minimum, Math.Min(newValue, _maximum))
            Invalidate()
        End Set
    End Property

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' The base call raises the Paint event before the bar draws its own background over the
        ' area.
        MyBase.OnPaint(e)

        ' DrawRectangle draws one pixel wider and taller than its rectangle, hence Width - 1 and
        ' Height - 1.
        Dim bounds As Rectangle = New Rectangle(0, 0, Width - 1, Height - 1)

        Using backgroundBrush As New SolidBrush(ThemeColors.InputBackground)
            e.Graphics.FillRectangle(backgroundBrush, bounds)
        End Using

        ' When Minimum equals Maximum the range is 0, so no fill is drawn and no division by zero
        ' occurs.
        Dim range As Integer = _maximum - _minimum
        ' A value equal to Minimum draws no fill, only the background and the border.
        If range > 0 AndAlso _value > _minimum Then
            Dim ratio As Double = (_value - _minimum) / range
            ' The fill spans the inside of the 1 px border. Width 300 at Value 50 of 0..100 gives
            ' 298 * 0.5 = 149 px.
            Dim fillWidth As Integer = CInt((Width - 2) * ratio)
            ' A very small ratio can round to 0 px; in that case no fill is drawn.
            If fillWidth > 0 Then
                Dim fillBounds As New Rectangle(1, 1, fillWidth, Math.Max(0, Height - 2))
                Using fillBrush As New SolidBrush(ThemeColors.Accent)
                    e.Graphics.FillRectangle(fillBrush, fillBounds)
                End Using
            End If
        End If

        ' The border is drawn last so it sits on top of the edge of the fill.
        Using borderPen As New Pen(ThemeColors.InputBorder)
            e.Graphics.DrawRectangle(borderPen, bounds)
        End Using
    End Sub

End Class
