Imports System.Collections.Generic
Imports Pelvera.Windows.Application.Logging
Imports Reporting

Namespace Part013
    ''' <summary>
    ''' The report request as the agent hands it to the collectors: the settings a test chooses,
    ''' plus the progress calls the executor makes.
    ''' </summary>
    Public Class TestReportManager
        Implements IReportManager

        Public Property Category As String Implements IReportManager.Category
        Public Property ReportName As String
        Public Property Url As String
        Public Property Scope As Integer
        Public Property ConnectionString As String = ""
        Public Property DateRange As String = "Custom Date"
        Public Property Days As Integer
        Public Property StartDate As Date = Date.Today.AddDays(-30)
        Public Property EndDate As Date = Date.Today
        Public Property JobID As String = "7"
        Public Property UserID As String = "1"
        Public Property ADServerName As String = ""
        Public Property WebID As Guid
        Public Property ADScope As New List(Of String)
        Public Property ADUsers As String = ""
        Public Property ListTemplates As String = "All"
        Public Property DataAvailableSince As Date Implements IReportManager.DataAvailableSince
        Public Property TotalSiteCount As Integer Implements IReportManager.TotalSiteCount
        Public Property TotalListCount As Integer Implements IReportManager.TotalListCount
        Public Property ReportLogWriter As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter Implements IReportManager._reportLogWriter
        Public ReadOnly Property Progress As New List(Of String)

        Private ReadOnly Property ReportNameValue As String Implements IReportManager.ReportName
            Get
                Return ReportName
            End Get
        End Property
        Private ReadOnly Property UrlValue As String Implements IReportManager.Url
            Get
                Return Url
            End Get
        End Property
        Private ReadOnly Property ScopeValue As Integer Implements IReportManager.Scope
            Get
                Return Scope
            End Get
        End Property
        Private ReadOnly Property ConnectionStringValue As String Implements IReportManager.ConnectionString
            Get
                Return ConnectionString
            End Get
        End Property
        Private ReadOnly Property DateRangeValue As String Implements IReportManager.DateRange
            Get
                Return DateRange
            End Get
        End Property
        Private ReadOnly Property DaysValue As Integer Implements IReportManager.Days
            Get
                Return Days
            End Get
        End Property
        Private ReadOnly Property StartDateValue As Date Implements IReportManager.StartDate
            Get
                Return StartDate
            End Get
        End Property
        Private ReadOnly Property EndDateValue As Date Implements IReportManager.EndDate
            Get
                Return EndDate
            End Get
        End Property
        Private ReadOnly Property JobIDValue As String Implements IReportManager.JobID
            Get
                Return JobID
            End Get
        End Property
        Private ReadOnly Property UserIDValue As String Implements IReportManager.UserID
            Get
                Return UserID
            End Get
        End Property
        Private ReadOnly Property ADServerNameValue As String Implements IReportManager.ADServerName
            Get
                Return ADServerName
            End Get
        End Property
        Private ReadOnly Property WebIDValue As Guid Implements IReportManager.WebID
            Get
                Return WebID
            End Get
        End Property
        Private ReadOnly Property ADScopeValue As List(Of String) Implements IReportManager.ADScope
            Get
                Return ADScope
            End Get
        End Property
        Private ReadOnly Property ADUsersValue As String Implements IReportManager.ADUsers
            Get
                Return ADUsers
            End Get
        End Property
        Private ReadOnly Property ListTemplatesValue As String Implements IReportManager.ListTemplates
            Get
                Return ListTemplates
            End Get
        End Property

        Public Function IsCancelRequested(cancelId As String) As Boolean Implements IReportManager.IsCancelRequested
            Return False
        End Function

        Public Sub ProcessUpdater(webTitle As String, listName As String, listItemName As String, totalSiteCount As Integer, currentSiteCount As Integer, totalListCount As Integer, currentListCount As Integer, jobId As String) Implements IReportManager.ProcessUpdater
            Progress.Add(webTitle & "|" & listName)
        End Sub

        Public Sub OnActivityLogUpdater() Implements IReportManager.OnActivityLogUpdater
        End Sub
    End Class
End Namespace
