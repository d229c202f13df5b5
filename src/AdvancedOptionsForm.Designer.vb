<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class AdvancedOptionsForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New ComponentModel.Container()
        AutoScaleMode = AutoScaleMode.Font
        ClientSize = New Size(800, 450)
        Text = "AdvancedOptionsForm"
    End Sub

    Private ReadOnly lblTitle As Label = New Label()
    Private ReadOnly lblSubtitle As Label = New Label()

    ' File Handling GroupBox
    Private ReadOnly grpFileHandling As GroupBox = New GroupBox()
    Private ReadOnly chkPreserveTimestamps As CheckBox = New CheckBox()
    Private ReadOnly chkPreserveAttributes As CheckBox = New CheckBox()
    Private ReadOnly chkVerifyCopiedFiles As CheckBox = New CheckBox()

    ' Buttons
    Private ReadOnly btnSave As VelbedorButton = New VelbedorButton()
    Private ReadOnly btnCancel As VelbedorButton = New VelbedorButton()
End Class
