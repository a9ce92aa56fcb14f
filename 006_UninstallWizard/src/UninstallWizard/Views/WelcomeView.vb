' Wizard page with no inputs of its own. It keeps the CleanupSettings it receives but never reads
' or writes them. Cancel is always offered. Back and Next appear only when Navigator names a
' previous or next view, and Finish only when no next view exists.
Imports Pelvera.Office.Application.UI

Namespace UninstallWizard.Views
Friend Class WelcomeView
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
            Return Navigator.NextViewName = String.Empty
        End Get
    End Property

    Public ReadOnly Property SupportsBack() As Boolean Implements IWizardViewTransition.SupportsBack
        Get
            ' An empty PreviousViewName means no earlier page exists, so Back is hidden.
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
            ' Going back from this page never triggers Validate.
            Return False
        End Get
    End Property

End Class
End Namespace
