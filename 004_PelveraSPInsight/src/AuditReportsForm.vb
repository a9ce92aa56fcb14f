''' <summary>
''' The task window of an audit and compliance report task (T106). It runs the report as the
''' policy report window does: it connects to the desktop app's hub, sends the task's report to the
''' agent (Get-AuditReports, from the task's report category) and keeps the status, the task
''' history and the Jobs row up to date until the agent reports the task completed.
''' </summary>
Public Class AuditReportsForm
    Inherits PolicyReportsForm

End Class
