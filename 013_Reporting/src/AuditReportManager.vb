' Records two kinds of SharePoint audit events as rows in SQL report tables: audit-log trimming
' and page views. Each collector's constructor opens a data adapter on its table with a generated
' insert command and fills the table, so the table has the right columns before any row is added.
' CollectReportData checks for cancellation and passes an event type to the base class's
' EnumerateAuditData. GetReportAuditQuery and ProcessAuditItem are the overrides that build the
' site-wide date-bounded query and turn each entry into one row. Each row is written immediately
' and then cleared from memory.
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

''' <summary>
''' Writes one ReportAuditLogTrimming row for each audit entry that records a trim of the site's
''' audit log.
''' </summary>
Public Class AuditLogTrimmingDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

    ''' <summary>
    ''' The report manager is shared with the caller. It supplies the job ID, the URL, the
    ''' connection string, the date range and the cancellation state.
    ''' </summary>
    Dim manager As IReportManager
    Private _table As New DataTable
    Private _dataAdapter As New SqlClient.SqlDataAdapter
    Private connection As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    Public Sub New(ByVal manager As IReportManager)
        MyBase.New()
        Me.manager = manager
        ' This writes to the manager passed in, so the caller sees its Category changed to "Site".
        Me.manager.Category = "Site"
        connection = New SqlClient.SqlConnection(Me.manager.ConnectionString)
        _table = New DataTable
        ' SqlCommandBuilder derives the insert command from this select-all query, so the row
        ' columns must match the table's column names.
        _dataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportAuditLogTrimming", Me.manager.ConnectionString)
        Dim builder As New SqlClient.SqlCommandBuilder(_dataAdapter)
        _dataAdapter.InsertCommand = builder.GetInsertCommand()
        ' Fill gives the table its schema. It also loads the existing rows, which stay Unchanged
        ' and are never re-inserted.
        _dataAdapter.Fill(_table)
    End Sub

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If manager.IsCancelRequested(manager.JobID) Then Return
            ' When trimming is off for the site collection, nothing is enumerated and no rows are
            ' written.
            If web.Site.TrimAuditLog = True Then
                ' EventsDeleted is the audit event type whose entries describe a trim.
                Dim auditFlag As SPAuditEventType = SPAuditEventType.EventsDeleted
                MyBase.EnumerateAuditData(web, list, auditFlag)
            End If
        Catch ex As Exception
            ' Failures go to the job log and the global error log and are not rethrown, so the
            ' caller simply continues.
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.URL, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditLogTrimmingDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try
    End Sub


    Public Overrides Function GetReportAuditQuery(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEvent As Microsoft.SharePoint.SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim startDate As DateTime = Nothing, endDate As DateTime = Nothing
        Dim query As SPAuditQuery = Nothing
        Try
            ' Returns Nothing on cancellation or on any exception, so callers must allow for a
            ' missing query.
            If manager.IsCancelRequested(manager.JobID) Then Return query
            objCommonFunctions.FindStartAndEndDate(manager, startDate, endDate)
            ' The query covers the whole site collection (web.Site), not just this web.
            query = New SPAuditQuery(web.Site)

            If query IsNot Nothing Then
                query.AddEventRestriction(auditEvent)
                query.SetRangeStart(startDate)
                query.SetRangeEnd(endDate)
            End If
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.URL, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditLogTrimmingDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return query
    End Function

    Public Overrides Function ProcessAuditItem(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntry As Microsoft.SharePoint.SPAuditEntry) As Boolean
        Try
            ' False means this entry was skipped, either on cancellation or on error.
            If manager.IsCancelRequested(manager.JobID) Then Return False
            Dim siteUsers As SPUserCollection
            siteUsers = web.SiteUsers
            Dim userName As String = Nothing
            Dim newRow As DataRow = _table.NewRow()

            newRow("Web_URL") = web.Url
            newRow("Web_Title") = web.Title
            newRow("JobID") = manager.JobID
            ' Audit timestamps are UTC and are stored in the web's regional time zone.
            newRow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)


            ' The audit entry holds only a numeric user ID, so the name is looked up in the site
            ' users.
            userName = (CommonFunctions.GetUserByID(siteUsers, auditEntry.UserId))
            newRow("Performed_By") = userName
            newRow("Performed_By_ID") = auditEntry.UserId

            'Parsing the EventData in xml format
            'The EventData will be as follows
            'This site's audit log was trimmed to remove entries older than 5/22/2015 11:38:05 PM.<xml><Import ChangeToken="1;3;8de533b7-5bb2-406b-b55f-90ee33425fc8;635679438890000000;111" /><User Type="" LoginName="System Account" ID="1073741823" /><DeleteEntriesInfo><Rows>4</Rows><EndDate>2015-05-22T17:38:05.000Z</EndDate></DeleteEntriesInfo><TimeStamp Format="DateTime">2015-05-26T17:38:09.000Z</TimeStamp></xml>
            Dim xDoc As System.Xml.XmlDocument
            xDoc = New Xml.XmlDocument
            ' EventData is free text followed by XML elements. Wrapping it in an outer <xml>
            ' element gives LoadXml a single root.
            xDoc.LoadXml("<xml>" & auditEntry.EventData & "</xml>")
            If xDoc IsNot Nothing Then
                Try
                    Try
                        ' If the Rows element is missing or not numeric, the inner Catch stores an
                        ' empty string. The end date is still read after that.
                        Dim noOfRows As String = xDoc.ChildNodes(0).Item("DeleteEntriesInfo").Item("Rows").InnerText
                        newRow("Number_of_Rows_Deleted") = Integer.Parse(noOfRows)
                    Catch ex As Exception
                        newRow("Number_of_Rows_Deleted") = ""
                    End Try
                    ' EndDate is an ISO UTC timestamp. It is parsed and converted to local time
                    ' like Occurred.
                    Dim lastDeletedOn As String = xDoc.ChildNodes(0).Item("DeleteEntriesInfo").Item("EndDate").InnerText
                    newRow("Date_Last_Deleted") = web.RegionalSettings.TimeZone.UTCToLocalTime(DateTime.Parse(lastDeletedOn))

                Catch ex As Exception
                    ' The date column takes no empty value, so a missing or unreadable end date
                    ' is stored as the smallest date SQL Server holds.
                    newRow("Date_Last_Deleted") = SqlTypes.SqlDateTime.MinValue.Value
                End Try
            End If
            ' At this point the table holds the Filled Unchanged rows plus this single Added row.
            ' Update inserts only the Added row.
            _table.Rows.Add(newRow)

            If newRow IsNot Nothing Then
                newRow = Nothing
            End If
            ' Clear runs even when Update throws. A failed row is therefore dropped rather than
            ' resent with the next entry, and after the first call the table holds at most one
            ' row.
            Try
                _dataAdapter.Update(_table)
            Finally
                _table.Rows.Clear()
            End Try
            Return True
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.URL, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditLogTrimmingDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        ' Reached only after an exception was logged.
        Return False
    End Function


End Class

''' <summary>
''' Writes one ReportAuditPageVisits row for each View audit entry. It follows the same flow as the
''' trimming collector.
''' </summary>
Public Class AuditPageVisitsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

    Dim manager As IReportManager
    Private _table As New DataTable
    Private _dataAdapter As New SqlClient.SqlDataAdapter
    Private connection As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Same setup as the trimming collector: Fill must succeed here, or NewRow in ProcessAuditItem
    ''' has no columns.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        MyBase.New()
        Me.manager = manager
        Me.manager.Category = "Site"
        connection = New SqlClient.SqlConnection(Me.manager.ConnectionString)
        _table = New DataTable
        _dataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportAuditPageVisits", Me.manager.ConnectionString)
        Dim builder As New SqlClient.SqlCommandBuilder(_dataAdapter)
        _dataAdapter.InsertCommand = builder.GetInsertCommand()
        _dataAdapter.Fill(_table)
    End Sub

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If manager.IsCancelRequested(manager.JobID) Then Return
            ' No site setting is checked first; View events are enumerated whenever the job is not
            ' cancelled.
            Dim auditFlag As SPAuditEventType = SPAuditEventType.View
            MyBase.EnumerateAuditData(web, list, auditFlag)
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.URL, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPageVisitsDataCollector", "CollectReportData()", web.Url, ex.Message)

        End Try
    End Sub


    ''' <summary>
    ''' Builds a site-collection-wide query restricted to the given event type and bounded by the
    ''' job's dates.
    ''' </summary>
    Public Overrides Function GetReportAuditQuery(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEvent As Microsoft.SharePoint.SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim startDate As DateTime = Nothing, endDate As DateTime = Nothing
        Dim query As SPAuditQuery = Nothing
        Try
            ' Returns Nothing on cancellation or on failure.
            If manager.IsCancelRequested(manager.JobID) Then Return query
            objCommonFunctions.FindStartAndEndDate(manager, startDate, endDate)
            query = New SPAuditQuery(web.Site)

            If query IsNot Nothing Then
                query.AddEventRestriction(auditEvent)
                query.SetRangeStart(startDate)
                query.SetRangeEnd(endDate)
            End If
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.URL, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPageVisitsDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)

        End Try
        Return query
    End Function

    Public Overrides Function ProcessAuditItem(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntry As Microsoft.SharePoint.SPAuditEntry) As Boolean
        Try
            If manager.IsCancelRequested(manager.JobID) Then Return False
            Dim siteUsers As SPUserCollection
            siteUsers = web.SiteUsers
            Dim userName As String = Nothing
            Dim newRow As DataRow = _table.NewRow()

            newRow("Web_URL") = web.Url
            newRow("Web_Title") = web.Title
            ' DocLocation is the visited item's location as the audit entry records it.
            newRow("Page_URL") = auditEntry.DocLocation
            newRow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            newRow("JobID") = manager.JobID


            ' Only the resolved user name is stored; this table gets no user ID column value.
            userName = (CommonFunctions.GetUserByID(siteUsers, auditEntry.UserId))
            newRow("Performed_By") = userName

            _table.Rows.Add(newRow)

            ' Inserts the single Added row and then empties the table whatever the outcome, so
            ' memory does not grow with the number of entries.
            Try
                _dataAdapter.Update(_table)
            Finally
                _table.Rows.Clear()
            End Try
            Return True
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.URL, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPageVisitsDataCollector", "ProcessAuditItem()", web.Url, ex.Message)

        End Try
        ' False tells the caller this entry produced no stored row.
        Return False
    End Function
End Class
