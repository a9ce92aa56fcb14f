' Asks whether settings should be copied, moved or left alone, and holds the answer for the caller
' after the form closes. Copy and move set DialogResult to OK and close returns Cancel, so callers
' read SettingsCopierConfirmationDialogResult for the exact choice.
Namespace Dialogs
Public Class SettingsCopierConfirmationDialog
    ''' <summary>
    ''' Starting at LeaveAsIs means closing the form without pressing any button still reports
    ''' leaving settings unchanged.
    ''' </summary>
    Private _SettingsCopierConfirmationDialogResult As SettingsCopierConfirmationType = SettingsCopierConfirmationType.LeaveAsIs

    Private Sub CopyButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyButton.Click
        _SettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.CopySettings
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub MoveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoveButton.Click
        _SettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.MoveSettings
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.Close()
    End Sub

    Private Sub CloseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CloseButton.Click
        _SettingsCopierConfirmationDialogResult = SettingsCopierConfirmationType.LeaveAsIs
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

    Public ReadOnly Property SettingsCopierConfirmationDialogResult() As SettingsCopierConfirmationType
        Get
            Return _SettingsCopierConfirmationDialogResult
        End Get
    End Property

    Public Sub New()
        InitializeComponent()

        ' Builds a 16x16 question icon and converts it to a bitmap, so the icon can be disposed
        ' right away.
        Using questionIcon As New Icon(SystemIcons.Question, 16, 16)
            Me.QueryTypePictureBox.Image = questionIcon.ToBitmap()
        End Using
    End Sub
End Class
End Namespace
