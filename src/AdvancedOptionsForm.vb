''' <summary>
''' A settings dialog that holds three copy-behavior flags: preserve timestamps, preserve attributes
''' and verify copied files. The constructor runs InitializeComponent, then ConfigureForm, then
''' BuildInterface, and only then seeds the checkboxes from its arguments. The three read-only
''' properties read the checkboxes live, so a caller gets the user's choices by reading them after
''' the dialog closes. Save and Cancel differ only in the DialogResult they set, and the caller uses
''' that result to decide whether to keep the values.
''' </summary>
Public Class AdvancedOptionsForm
    Inherits Form

    ' Public Properties
    Public ReadOnly Property PreserveTimestamps As Boolean
        Get
            ' The value is taken straight from the control, so it reflects the box even after
            ' Cancel; the DialogResult says whether to use it.
            Return chkPreserveTimestamps.Checked
        End Get
    End Property

    Public ReadOnly Property PreserveAttributes As Boolean
        Get
            Return chkPreserveAttributes.Checked
        End Get
    End Property

    Public ReadOnly Property VerifyCopiedFiles As Boolean
        Get
            Return chkVerifyCopiedFiles.Checked
        End Get
    End Property

    ''' <summary>
    ''' The checkbox fields must already be instances here, because ConfigureForm and BuildInterface
    ''' only set their properties and never create them.
    ''' </summary>
    Public Sub New(initialPreserveTimestamps As Boolean, initialPreserveAttributes As Boolean, initialVerifyCopiedFiles As Boolean)
        InitializeComponent()
        ConfigureForm()
        BuildInterface()

        ' This runs after BuildInterface, so the caller's values are the boxes' starting state and
        ' nothing in the layout code resets them.
        chkPreserveTimestamps.Checked = initialPreserveTimestamps
        chkPreserveAttributes.Checked = initialPreserveAttributes
        chkVerifyCopiedFiles.Checked = initialVerifyCopiedFiles
    End Sub

    Private Sub ConfigureForm()
        Me.Text = "Velbedor WoW Mover - Advanced Options"
        Me.StartPosition = FormStartPosition.CenterParent
        ' ClientSize must be set first, because Size adds the window border; fixing the minimum
        ' and maximum to that Size makes the window non-resizable.
        Me.ClientSize = New Size(620, 390)
        Me.MinimumSize = Me.Size
        Me.MaximumSize = Me.Size
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.ShowIcon = False
        Me.BackColor = ThemeColors.WindowBackground
        Me.ForeColor = ThemeColors.TextPrimary
        Me.Font = New Font("Segoe UI", 9.0!)
        ' Enter then triggers Save and Escape triggers Cancel, so both keyboard paths reach the
        ' same handlers as the mouse clicks.
        Me.AcceptButton = btnSave
        Me.CancelButton = btnCancel
    End Sub

    Private Sub BuildInterface()
        ' Title
        lblTitle.Text = "Advanced Options"
        lblTitle.Font = New Font("Segoe UI Semibold", 18.0!)
        lblTitle.ForeColor = ThemeColors.TextPrimary
        lblTitle.AutoSize = True
        lblTitle.Location = New Point(24, 18)

        ' Subtitle
        lblSubtitle.Text = "Configure advanced copy behavior."
        lblSubtitle.ForeColor = ThemeColors.TextSecondary
        lblSubtitle.AutoSize = True
        lblSubtitle.Location = New Point(27, 56)

        ' File Handling GroupBox
        grpFileHandling.Text = "File Handling"
        ' The group box uses a semibold font, so each checkbox sets its own regular 10-point font
        ' instead of inheriting it.
        grpFileHandling.Font = New Font("Segoe UI Semibold", 10.0!)
        grpFileHandling.ForeColor = ThemeColors.TextPrimary
        grpFileHandling.BackColor = ThemeColors.CardBackground
        grpFileHandling.Location = New Point(28, 95)
        grpFileHandling.Size = New Size(564, 205)

        ' Checkboxes
        chkPreserveTimestamps.Text = "Preserve file timestamps"
        chkPreserveTimestamps.AutoSize = True
        chkPreserveTimestamps.Font = New Font("Segoe UI", 10.0!)
        chkPreserveTimestamps.ForeColor = ThemeColors.TextPrimary
        chkPreserveTimestamps.Location = New Point(22, 42)

        chkPreserveAttributes.Text = "Preserve file attributes"
        chkPreserveAttributes.AutoSize = True
        chkPreserveAttributes.Font = New Font("Segoe UI", 10.0!)
        chkPreserveAttributes.ForeColor = ThemeColors.TextPrimary
        chkPreserveAttributes.Location = New Point(22, 82)

        chkVerifyCopiedFiles.Text = "Verify copied files after writing (increases copy time)"
        chkVerifyCopiedFiles.AutoSize = True
        chkVerifyCopiedFiles.Font = New Font("Segoe UI", 10.0!)
        chkVerifyCopiedFiles.ForeColor = ThemeColors.TextPrimary
        chkVerifyCopiedFiles.Location = New Point(22, 122)

        ' Help text
        Dim helpText As Label = New Label()
        helpText.Text = "Verification compares copied files for integrity and may significantly increase total copy time."
        helpText.Font = New Font("Segoe UI", 9.0!)
        helpText.ForeColor = ThemeColors.TextSecondary
        helpText.AutoSize = False
        helpText.Size = New Size(510, 42)
        helpText.Location = New Point(22, 155)

        ' Child locations are relative to the group box, so (22, 42) sits inside its 564x205 area.
        grpFileHandling.Controls.Add(chkPreserveTimestamps)
        grpFileHandling.Controls.Add(chkPreserveAttributes)
        grpFileHandling.Controls.Add(chkVerifyCopiedFiles)
        grpFileHandling.Controls.Add(helpText)

        ' Buttons
        btnSave.Text = "Save"
        btnSave.Size = New Size(100, 36)
        btnSave.Location = New Point(372, 328)

        btnCancel.Text = "Cancel"
        btnCancel.Size = New Size(100, 36)
        btnCancel.Location = New Point(482, 328)

        ' BuildInterface runs once per instance, so each button gets one handler; running it again
        ' would attach a second one.
        AddHandler btnSave.Click, AddressOf SaveClicked
        AddHandler btnCancel.Click, AddressOf CancelClicked

        ' Assemble
        Me.Controls.Add(lblTitle)
        Me.Controls.Add(lblSubtitle)
        Me.Controls.Add(grpFileHandling)
        Me.Controls.Add(btnSave)
        Me.Controls.Add(btnCancel)
    End Sub

    Private Sub SaveClicked(sender As Object, e As EventArgs)
        ' For a modal dialog, setting DialogResult already ends it; Close also covers the form
        ' being shown modelessly.
        Me.DialogResult = DialogResult.OK
        Me.Close()
    End Sub

    Private Sub CancelClicked(sender As Object, e As EventArgs)
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub
End Class
