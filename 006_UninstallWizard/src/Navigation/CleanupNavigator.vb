' Runs a three-step cleanup wizard (welcome, options, process) inside the given panel and starts
' the cleanup from its last step. Step names are registered in order by Initialize and turned into
' views by CreateFormView, with all three views sharing one settings object. The process view is
' also kept in a field so DoCleanup can start it, which means that view must have been created
' before DoCleanup is called.
Namespace Navigation


    Friend Class CleanupNavigator
        Inherits Pelvera.Office.Application.UI.NavigatorBase

        Private settings As TaskCleaner.CleanupSettings
        Private cleanupProcessView As Global.UninstallWizard.Views.CleanupProcessView
        Private wizardClose As UninstallWizard.Contracts.IFinishable

        Public Sub New(ByVal containerPanel As System.Windows.Forms.Panel, ByVal settings As TaskCleaner.CleanupSettings, ByVal wizardClose As UninstallWizard.Contracts.IFinishable)
            MyBase.New(containerPanel)
            Me.IsWelcomeViewAttached = True
            Me.settings = settings
            Me.wizardClose = wizardClose
        End Sub

        Protected Overrides Sub Initialize()
            ' The order of these calls sets the order of the wizard steps.
            Me.Views.AddLast("Welcome")
            Me.Views.AddLast("CleanupOptions")
            Me.Views.AddLast("CleanupProcess")
        End Sub

        Protected Overrides Function CreateFormView(ByVal viewName As String) As Pelvera.Office.Application.UI.FormView

            Dim formView As Pelvera.Office.Application.UI.FormView = Nothing
            Select Case viewName
                Case "Welcome"
                    formView = New Global.UninstallWizard.Views.WelcomeView(viewName, Me.settings)
                Case "CleanupOptions"
                    formView = New Global.UninstallWizard.Views.CleanupOptionsView(viewName, Me.settings)
                Case "CleanupProcess"
                    ' This view is kept in a field because DoCleanup needs it later.
                    Me.cleanupProcessView = New Global.UninstallWizard.Views.CleanupProcessView(viewName, Me.settings, Me.wizardClose)
                    formView = Me.cleanupProcessView
            End Select
            Return formView
        End Function

        Public Sub DoCleanup()

            ' If the process view has not been created yet, or Start throws, the exception is
            ' logged here and not rethrown, so the caller gets no exception.
            Try
                ' Do Cleanup.
                Me.cleanupProcessView.Start()

            Catch ex As Exception
                Diagnostics2.LogProvider.GetInstance().Write("DefaultNavigator", "DoCleanup", New String() {ex.Message})
            End Try
        End Sub


    End Class
End Namespace
