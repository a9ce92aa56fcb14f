' Wizard page where the user picks which cleanup work runs, recorded in the CleanupSettings passed
' to its constructor. Validate lets the user proceed only when at least one of the two check boxes
' is ticked. Save copies both check states into the settings and then runs the base Save. Toggling
' either box marks the page dirty. Its button flags come from the view names that Navigator
' reports.
Imports Pelvera.Office.Application.UI

Namespace UninstallWizard.Views
Friend Class CleanupOptionsView
    Implements IWizardViewTransition
    Dim cleanupSettings As TaskCleaner.CleanupSettings
    Friend Sub New(ByVal name As String, ByVal cleanupSettings As TaskCleaner.CleanupSettings)
        MyBase.New(name)

        Me.cleanupSettings = cleanupSettings
        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public ReadOnly Property SupportsCancel() As Boolean Implements IWizardViewTransition.SupportsCancel
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property SupportsFinish() As Boolean Implements IWizardViewTransition.SupportsFinish
        Get
            ' Finish is offered only when Navigator reports no next view, which means this is the
            ' last page.
            Return Navigator.NextViewName = String.Empty
        End Get
    End Property

    Public ReadOnly Property SupportsBack() As Boolean Implements IWizardViewTransition.SupportsBack
        Get
            Return Not (Navigator.PreviousViewName = String.Empty)
        End Get
    End Property

    Public ReadOnly Property SupportsNext() As Boolean Implements IWizardViewTransition.SupportsNext
        Get
            Return Not (Navigator.NextViewName = String.Empty)
        End Get
    End Property

    Public ReadOnly Property ValidateOnBack() As Boolean Implements IWizardViewTransition.ValidateOnBack
        Get
            Return False
        End Get
    End Property

    Public Overrides Function Validate() As Boolean
        ' Example: with both boxes unchecked, the user sees the message and the method returns
        ' False.
        If CleanupWorkerFilesOption.Checked = True Or UninstallProductOption.Checked = True Then
            'If calll comes here it means that atleast one option has been selected for cleanup.
            Return True
        Else
            MessageBox.Show("Select atleast one cleanup option to proceed", "SPInsight Uninstall Wizard", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Return False
        End If
    End Function

    Public Overrides Sub [Save]()
        Try
            cleanupSettings.CleanupWorkerFiles = Me.CleanupWorkerFilesOption.Checked
            cleanupSettings.UninstallProduct = Me.UninstallProductOption.Checked
        Catch ex As Exception
            LogManager.GetLogger().Log("CleanupOptionsView", "Save", ex.Message)
        Finally
            ' The base Save sits in Finally, so it runs even when copying the check states throws;
            ' that failure is only logged.
            MyBase.Save()
        End Try
    End Sub

#Region "EventHandling"
    ''' <summary>
    ''' A single handler covers both check boxes, so any toggle flags the page as having unsaved
    ''' changes.
    ''' </summary>
    Private Sub CleanupOptions_CheckChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CleanupWorkerFilesOption.CheckedChanged, UninstallProductOption.CheckedChanged
        Me.IsDirty = True
    End Sub

#End Region
End Class
End Namespace
