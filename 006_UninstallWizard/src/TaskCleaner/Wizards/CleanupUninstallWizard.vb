Namespace TaskCleaner.Wizards

    ''' <summary>
    ''' Wizard form. It implements IWizardClose so the cleanup process view can call Finish when the
    ''' cleanup is done.
    ''' </summary>
    Public Class CleanupUninstallWizard
        Implements UninstallWizard.Contracts.IFinishable

        Friend WithEvents Navigator As Pelvera.Office.Application.UI.NavigatorBase

        Private settings As New CleanupSettings()
        ''' <summary>
        ''' Set to False while cleanup runs, and FormClosing cancels every close while it is False.
        ''' Finish sets it back to True, as does a failure to start cleanup.
        ''' </summary>
        Private canClose As Boolean = True

        Public Sub New()

            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
        End Sub

        ''' <summary>
        ''' ''' Next Navigation Handler
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub NextButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NextButton.Click
            Navigator.Navigate("next")
        End Sub

        ''' <summary>
        ''' ''' Back Navigation Handler
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub BackButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BackButton.Click
            Navigator.Navigate("back")
        End Sub

        ''' <summary>
        '''  Cancel Navigation Handler
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub TaskCancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TaskCancelButton.Click
            If (Navigator.CanCancel()) Then
                Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
                Me.Close()
            End If
        End Sub

        ''' <summary>
        ''' Finish the Task
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub FinishButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FinishButton.Click
            Try
                ' Set this before starting cleanup. FinishButton has DialogResult OK, so without
                ' it the click would also close the modal dialog at once.
                canClose = False
                ' Needs Navigator to be the CleanupNavigator created in OnLoad.
                DirectCast(Navigator, Navigation.CleanupNavigator).DoCleanup()
            Catch ex As Exception
                ' Exceptions from DoCleanup are logged there and do not reach this handler.
                canClose = True
                Diagnostics2.LogProvider.GetInstance().Write("CleanupUninstallWizard", "FinishButton_Click", New String() {ex.Message})
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Sub

        ''' <summary>
        ''' Initializes the navigator 
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
            ' Load failures are only logged. MyBase.OnLoad runs in Finally, so the Load event is
            ' still raised.
            Try
                ' create a new instance of the task navigator
                Navigator = New Navigation.CleanupNavigator(Me.ContainerPanel, settings, Me)
                Navigator.StartNavigation()
            Catch ex As Exception
                Diagnostics2.LogProvider.GetInstance().Write("CleanupUninstallWizard", "OnLoad", New String() {ex.Message})
            Finally
                MyBase.OnLoad(e)
            End Try
        End Sub


        ''' <summary>
        ''' ' View Activation Handler
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub Navigator_ViewActivated(ByVal sender As Object, ByVal e As Pelvera.Office.Application.UI.ViewActivatedEventArgs) Handles Navigator.ViewActivated
            Dim view As Pelvera.Office.Application.UI.IWizardViewTransition
            ' With no view, only Cancel stays enabled, so the user can still leave the wizard.
            If (e.View IsNot Nothing) Then
                view = e.View
                Me.FinishButton.Enabled = view.SupportsFinish
                Me.TaskCancelButton.Enabled = view.SupportsCancel
                Me.BackButton.Enabled = view.SupportsBack
                Me.NextButton.Enabled = view.SupportsNext
            Else
                Me.BackButton.Enabled = False
                Me.NextButton.Enabled = False
                Me.FinishButton.Enabled = False
                Me.TaskCancelButton.Enabled = True
            End If
        End Sub

        ''' <summary>
        ''' Called when window is getting closed
        ''' </summary>
        ''' <param name="sender"></param>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub Me_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
            Dim result As DialogResult
            ' This blocks Cancel, Finish and the title bar close alike.
            If Not canClose Then
                e.Cancel = True
                Exit Sub
            End If
            ' result of the dialog
            ' ask for confirmation if done button is not clicked
            result = Me.DialogResult
            ' Any result but OK, including None from the close box, asks for confirmation. Button2
            ' is the default, so Enter answers No and keeps the wizard open.
            If (result <> Windows.Forms.DialogResult.OK) Then
                ' display the dialog that task is not finished to the user
                If (MessageBox.Show("Are you sure you want to cancel the uninstall process?", "SPInsight Uninstall Wizard", _
                    MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No) Then
                    ' stop task form to get closed
                    e.Cancel = True

                End If

            End If
        End Sub

        ''' <summary>
        ''' Called when last possible page is finished
        ''' </summary>
        ''' <remarks></remarks>
        Public Sub Finish() Implements UninstallWizard.Contracts.IFinishable.Finish
            Try
                ' Must come before Close, or FormClosing would cancel it.
                canClose = True
                ' Closes only when the navigator accepts the "finish" step.
                If Navigator.Navigate("finish") Then
                    ' Invoke runs the setter on the form's thread and waits, so UninstallRequested
                    ' is set before the dialog closes.
                    Me.Invoke(New SetUninstallInvokeCallBack(AddressOf SetUninstallInvoke), settings.UninstallProduct)
                    ' OK here makes FormClosing skip the confirmation prompt.
                    Me.DialogResult = DialogResult.OK
                    Me.Close()
                End If
            Catch ex As Exception
                Diagnostics2.LogProvider.GetInstance().Write("CleanupUninstallWizard.IWizardClose", "Finish", New String() {ex.Message})
                MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Finally
                ' Restores the cursor whether or not finishing succeeded.
                Cursor.Current = Cursors.Default
            End Try
        End Sub


        Public Delegate Sub SetUninstallInvokeCallBack(ByVal uninstallInvoke As Boolean)

        Public Sub SetUninstallInvoke(ByVal uninstallInvoke As Boolean)

            My.Application._uninstallRequested = uninstallInvoke
        End Sub

    End Class

End Namespace
