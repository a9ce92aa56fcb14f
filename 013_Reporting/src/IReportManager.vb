' Describes what a report run exposes: its target, date window, job and user identifiers, Active
' Directory options, a cancellation check, running site and list totals, a log writer and progress
' callbacks.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Interface IReportManager
    Property Category As String
    ReadOnly Property ReportName As String
    ReadOnly Property Url As String
    ReadOnly Property Scope As Integer
    ReadOnly Property ConnectionString As String
    ReadOnly Property DateRange As String
    ReadOnly Property Days As Integer
    ReadOnly Property StartDate As Date
    ReadOnly Property EndDate As Date
    ReadOnly Property JobID() As String
    ReadOnly Property UserID() As String
    ReadOnly Property ADServerName() As String
    ReadOnly Property WebID() As Guid
    ReadOnly Property ADScope As List(Of String)
    ReadOnly Property ADUsers As String
    ReadOnly Property ListTemplates As String
    ''' <summary>
    ''' Returns True when cancellation has been requested for the given identifier.
    ''' </summary>
    Function IsCancelRequested(cancelId As String) As Boolean
    Property DataAvailableSince As Date
    Property TotalSiteCount As Integer
    Property TotalListCount As Integer
    Property _reportLogWriter As IErrorLogWriter

    ''' <summary>
    ''' Reports progress as current-versus-total site and list counts, plus the web, list and item
    ''' being processed, for the given job.
    ''' </summary>
    Sub ProcessUpdater(ByVal webTitle As String, ByVal listName As String, ByVal listItemName As String, ByVal totalSiteCount As Integer, ByVal currentSiteCount As Integer, ByVal totalListCount As Integer, ByVal currentListCount As Integer, ByVal jobId As String)
    Sub OnActivityLogUpdater()
End Interface
