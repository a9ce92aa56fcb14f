''' <summary>
''' The task window of a migration planning or inventory report task (T111). It runs the report as
''' the policy report window does: it connects to the desktop app's hub, sends the task's report to
''' the agent (Get-MigrationPlanning, from the task's report category) and keeps the status, the
''' task history and the Jobs row up to date until the agent reports the task completed.
''' </summary>
Public Class MigrationPlanning
    Inherits PolicyReportsForm

End Class
