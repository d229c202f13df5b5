''' <summary>
''' Dialog that shows the account state from VelbedorAccountService and runs sign-in, refresh and
''' sign-out one at a time. RefreshStatusView reads GetStatus and sets the labels and button states.
''' It is called from the constructor, a one-second timer, the service's StatusChanged event, and
''' before and after each action. RunActionAsync holds the busy flag and a CancellationTokenSource
''' that the Cancel button and a close attempt both cancel. A close made while busy is deferred and
''' repeated once the action ends. On FormClosed the timer is disposed and the service handler
''' detached.
''' </summary>
Public Class VelbedorAccountForm
    Inherits Form

    Private ReadOnly service As VelbedorAccountService
    Private ReadOnly lblAccount As New Label()
    Private ReadOnly lblEdition As New Label()
    Private ReadOnly lblStatus As New Label()
    Private ReadOnly btnSignIn As New VelbedorButton()
    Private ReadOnly btnRefresh As New VelbedorButton()
    Private ReadOnly btnSignOut As New VelbedorButton()
    Private ReadOnly btnCancelAction As New VelbedorButton()
    Private ReadOnly btnClose As New VelbedorButton()
    ''' <summary>
    ''' Polls the status every 1000 ms so the view follows changes even without a StatusChanged
    ''' event.
    ''' </summary>
    Private ReadOnly statusTimer As New Timer() With {.Interval = 1000}
    ''' <summary>
    ''' Not Nothing only while RunActionAsync is running an action.
    ''' </summary>
    Private operation As Threading.CancellationTokenSource
    Private busy As Boolean
    Private canCancel As Boolean
    ''' <summary>
    ''' Set when a close was blocked by a running action, so RunActionAsync closes the form
    ''' afterwards and suppresses error messages.
    ''' </summary>
    Private closeRequested As Boolean

    Public Sub New(accountService As VelbedorAccountService)
        service = accountService
        SuspendLayout()
        Text = "Velbedor WoW Mover - Account"
        StartPosition = FormStartPosition.CenterParent
        FormBorderStyle = FormBorderStyle.FixedDialog
        ClientSize = New Size(680, 330)
        MaximizeBox = False
        MinimizeBox = False
        ShowIcon = False
        BackColor = ThemeColors.WindowBackground
        ForeColor = ThemeColors.TextPrimary
        Font = New Font("Segoe UI", 9.5F)

        Dim title As New Label() With {
            .Text = "Velbedor Account",
            .AutoSize = True,
            .Font = New Font("Segoe UI Semibold", 20.0F),
            .Location = New Point(24, 20)
        }
        Controls.Add(title)
        lblAccount.SetBounds(28, 78, 624, 27)
        lblAccount.AutoEllipsis = True
        lblEdition.SetBounds(28, 112, 624, 26)
        lblEdition.Font = New Font("Segoe UI Semibold", 11.0F)
        lblEdition.ForeColor = ThemeColors.Accent
        lblStatus.SetBounds(28, 154, 624, 82)
        lblStatus.ForeColor = ThemeColors.TextSecondary
        Controls.AddRange(New Control() {lblAccount, lblEdition, lblStatus})

        ConfigureButton(btnSignIn, "Sign In", 28, 120)
        ConfigureButton(btnRefresh, "Refresh Status", 160, 140)
        ConfigureButton(btnSignOut, "Sign Out", 312, 100)
        ConfigureButton(btnCancelAction, "Cancel", 424, 96)
        ConfigureButton(btnClose, "Close", 532, 120)

        AddHandler btnSignIn.Click, AddressOf SignInClicked
        AddHandler btnRefresh.Click, AddressOf RefreshClicked
        AddHandler btnSignOut.Click, AddressOf SignOutClicked
        ' The null check covers clicks when no action is running.
        AddHandler btnCancelAction.Click, Sub(sender, e) operation?.Cancel()
        AddHandler btnClose.Click, Sub(sender, e) Close()
        ' Removed again in AccountFormClosed so the service no longer calls into this form after
        ' it closes.
        AddHandler service.StatusChanged, AddressOf ServiceStatusChanged
        AddHandler statusTimer.Tick, Sub(sender, e) RefreshStatusView()
        AddHandler FormClosing, AddressOf AccountFormClosing
        AddHandler FormClosed, AddressOf AccountFormClosed

        ' Layout coordinates above are at 96 DPI and are scaled to the screen's DPI when layout
        ' resumes.
        AutoScaleDimensions = New SizeF(96.0F, 96.0F)
        AutoScaleMode = AutoScaleMode.Dpi
        ResumeLayout(True)
        RefreshStatusView()
        statusTimer.Start()
    End Sub

    Private Sub ConfigureButton(button As VelbedorButton, caption As String, left As Integer, width As Integer)
        button.Text = caption
        ' All buttons share one row at y=264; each left edge clears the previous button, for
        ' example 28+120=148 before the next at 160.
        button.SetBounds(left, 264, width, 36)
        button.CornerRadius = 9
        button.BorderColor = ThemeColors.Accent
        button.BackColor = ThemeColors.ButtonBackground
        button.ForeColor = ThemeColors.TextPrimary
        button.Font = New Font("Segoe UI Semibold", 9.0F)
        Controls.Add(button)
    End Sub

    Private Sub RefreshStatusView()
        ' The timer or a queued BeginInvoke can still call this after the form is disposed.
        If IsDisposed OrElse Disposing Then
            Return
        End If

        Dim status = service.GetStatus()
        lblAccount.Text = If(status.IsConnected, "Connected as " & status.DisplayName, "No account connected")
        lblEdition.Text = If(status.IsSupporter, "Supporter access for WoW Mover", "Free access for WoW Mover")
        lblStatus.Text = status.Message
        ' While busy, only Cancel can be enabled, and only for a cancellable action.
        btnSignIn.Enabled = Not busy AndAlso Not status.IsConnected
        btnRefresh.Enabled = Not busy AndAlso status.IsConnected
        btnSignOut.Enabled = Not busy AndAlso status.IsConnected
        btnCancelAction.Enabled = busy AndAlso canCancel AndAlso operation IsNot Nothing
        btnClose.Enabled = Not busy
    End Sub

    Private Sub ServiceStatusChanged(sender As Object, e As EventArgs)
        If IsDisposed OrElse Disposing Then
            Return
        End If

        ' StatusChanged may be raised off the UI thread; BeginInvoke queues the refresh without
        ' blocking the raising thread.
        If InvokeRequired Then
            BeginInvoke(New Action(AddressOf RefreshStatusView))
            Return
        End If

        RefreshStatusView()
    End Sub

    Private Sub AccountFormClosing(sender As Object, e As FormClosingEventArgs)
        ' The first close while busy is refused and cancellation is requested. RunActionAsync
        ' calls Close again after clearing busy, and that second attempt passes.
        If busy Then
            e.Cancel = True
            closeRequested = True
            operation?.Cancel()
        End If
    End Sub

    Private Sub AccountFormClosed(sender As Object, e As FormClosedEventArgs)
        statusTimer.Stop()
        statusTimer.Dispose()
        RemoveHandler service.StatusChanged, AddressOf ServiceStatusChanged
    End Sub

    Private Async Sub SignInClicked(sender As Object, e As EventArgs)
        Await RunActionAsync(Function(token) service.SignInAsync(token))
    End Sub

    Private Async Sub RefreshClicked(sender As Object, e As EventArgs)
        Await RunActionAsync(Function(token) service.RefreshAsync(token))
    End Sub

    Private Async Sub SignOutClicked(sender As Object, e As EventArgs)
        ' SignOutAsync takes no token, so it is marked non-cancellable to keep Cancel disabled; a
        ' close during sign-out waits for it to finish.
        Await RunActionAsync(Function(token) service.SignOutAsync(), False)
    End Sub

    Private Async Function RunActionAsync(action As Func(Of Threading.CancellationToken, Task), Optional cancellable As Boolean = True) As Task
        ' Prevents a second action from starting while one is in flight.
        If busy Then
            Return
        End If

        busy = True
        canCancel = cancellable
        operation = New Threading.CancellationTokenSource()
        RefreshStatusView()
        Try
            Await action(operation.Token)
        Catch ex As OperationCanceledException
        Catch ex As Exception
            ' No warning is shown when the user is already closing the form.
            If Not closeRequested Then
                MessageBox.Show(Me, ex.Message, "Velbedor Account", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            End If
        Finally
            ' The source is cleared before busy is reset so the refresh disables Cancel. busy is
            ' reset before Close so AccountFormClosing lets the close through.
            operation.Dispose()
            operation = Nothing
            busy = False
            RefreshStatusView()
            If closeRequested Then
                Close()
            End If
        End Try
    End Function
End Class
