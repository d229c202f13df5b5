''' <summary>
''' Modal dialog that asks for a profile name, used both to save a new profile and, through the
''' overloaded constructor, to rename one. Both constructors build the same controls; the rename
''' overload then swaps the captions and pre-fills the box. Save runs the text through
''' ProfileService.ValidateName and keeps the dialog open with a message if that throws
''' ArgumentException. After an OK result the caller reads ProfileName, which returns the trimmed
''' text.
''' </summary>
Public Class ProfileNameForm
    Inherits Form

    Private ReadOnly lblTitle As New Label()
    Private ReadOnly lblPrompt As New Label()
    Private ReadOnly txtProfileName As New TextBox()
    Private ReadOnly btnSave As New VelbedorButton()
    Private ReadOnly btnCancel As New VelbedorButton()

    Public ReadOnly Property ProfileName As String
        Get
            Return txtProfileName.Text.Trim()
        End Get
    End Property

    Public Sub New()
        ConfigureForm()
        BuildInterface()
    End Sub

    Public Sub New(existingName As String)
        ' Must run first so the controls exist and the save-mode captions are set before they are
        ' overwritten below.
        Me.New()
        Text = "Rename Profile"
        lblTitle.Text = "Rename Profile"
        lblPrompt.Text = "Enter a new name for this profile:"
        btnSave.Text = "Rename"
        txtProfileName.Text = existingName
        ' Selecting the old name lets typing replace it outright.
        txtProfileName.SelectAll()
    End Sub

    Private Sub ConfigureForm()
        Text = "Save Profile"
        StartPosition = FormStartPosition.CenterParent
        ClientSize = New Size(460, 205)
        ' Size is the outer window size after ClientSize was set, so the same value as minimum and
        ' maximum pins the dialog to one size.
        MinimumSize = Size
        MaximumSize = Size
        MaximizeBox = False
        MinimizeBox = False
        ShowIcon = False
        BackColor = ThemeColors.WindowBackground
        ForeColor = ThemeColors.TextPrimary
        Font = New Font("Segoe UI", 9.0F)
        ' Enter triggers SaveClicked, so it passes the same validation as clicking Save; Escape
        ' routes to CancelClicked.
        AcceptButton = btnSave
        CancelButton = btnCancel
    End Sub

    Private Sub BuildInterface()
        lblTitle.Text = "Save Profile"
        lblTitle.Font = New Font("Segoe UI Semibold", 18.0F)
        lblTitle.ForeColor = ThemeColors.TextPrimary
        lblTitle.AutoSize = True
        lblTitle.Location = New Point(24, 18)

        lblPrompt.Text = "Enter a name for this profile:"
        lblPrompt.ForeColor = ThemeColors.TextSecondary
        lblPrompt.AutoSize = True
        lblPrompt.Location = New Point(27, 65)

        txtProfileName.Location = New Point(28, 90)
        txtProfileName.Size = New Size(404, 27)
        txtProfileName.BackColor = ThemeColors.InputBackground
        txtProfileName.ForeColor = ThemeColors.TextPrimary
        txtProfileName.BorderStyle = BorderStyle.FixedSingle

        btnSave.Text = "Save"
        btnSave.Size = New Size(100, 36)
        btnSave.Location = New Point(222, 145)

        btnCancel.Text = "Cancel"
        btnCancel.Size = New Size(100, 36)
        btnCancel.Location = New Point(332, 145)

        AddHandler btnSave.Click, AddressOf SaveClicked
        AddHandler btnCancel.Click, AddressOf CancelClicked

        Controls.Add(lblTitle)
        Controls.Add(lblPrompt)
        Controls.Add(txtProfileName)
        Controls.Add(btnSave)
        Controls.Add(btnCancel)
        ActiveControl = txtProfileName
    End Sub

    Private Sub SaveClicked(sender As Object, e As EventArgs)
        Try
            ' The validated value is written back so ProfileName returns it. On ArgumentException,
            ' DialogResult stays unset and the user can correct the text.
            txtProfileName.Text = ProfileService.ValidateName(txtProfileName.Text)
        Catch ex As ArgumentException
            MessageBox.Show(ex.Message, Text, MessageBoxButtons.OK, MessageBoxIcon.Information)
            txtProfileName.Focus()
            txtProfileName.SelectAll()
            Return
        End Try

        ' OK is only reached after validation has succeeded.
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub CancelClicked(sender As Object, e As EventArgs)
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
