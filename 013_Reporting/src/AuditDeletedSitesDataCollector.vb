' Records site and web deletions from the SharePoint audit log into the ReportAuditDeletedSites
' table for one report job. The inherited EnumerateAuditData drives the work. CollectReportData
' starts it for Delete events, GetReportAuditQuery supplies a site-collection query over the job's
' date range, and ProcessAuditItem turns each returned entry into one inserted row. The DataTable
' and adapter built in the constructor are shared by every ProcessAuditItem call, and each method
' checks the job's cancellation flag first.
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService

Public Class AuditDeletedSitesDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport
    Dim manager As IReportManager
    Dim objAuditDeletedSites As New DataTable
    Dim objAuditDeletedSitesDA As New SqlClient.SqlDataAdapter
    Dim sqlConn As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Filling from the report table gives the DataTable the column schema that NewRow needs. The
    ''' loaded rows stay Unchanged, so later Update calls insert only rows added afterwards. The
    ''' command builder derives the INSERT from the SELECT * columns.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        Me.manager = manager
        manager.Category = "Site"
        Me.sqlConn = New SqlClient.SqlConnection(manager.ConnectionString)
        objAuditDeletedSites = New DataTable()
        objAuditDeletedSitesDA = New SqlClient.SqlDataAdapter("Select * from ReportAuditDeletedSites", manager.ConnectionString)
        Dim objCB As New SqlClient.SqlCommandBuilder(objAuditDeletedSitesDA)
        objAuditDeletedSitesDA.InsertCommand = objCB.GetInsertCommand
        objAuditDeletedSitesDA.Fill(objAuditDeletedSites)
    End Sub

    ''' <summary>
    ''' Errors are written to both the job log and the error log and are not rethrown, so the
    ''' exception never reaches the caller. Only the Delete event is requested here.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Dim auditEvent As Microsoft.SharePoint.SPAuditEventType
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            auditEvent = Microsoft.SharePoint.SPAuditEventType.Delete
            EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditDeletedSitesDataCollector", "CollectReportData()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The query covers the whole site collection of web, not only web or list. It is limited to
    ''' the dates that FindStartAndEndDate produces for the manager. On cancellation it returns
    ''' Nothing, and on an error it returns Nothing or a partly configured query.
    ''' </summary>
    Public Overrides Function GetReportAuditQuery(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEvent As Microsoft.SharePoint.SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim spQuery As Microsoft.SharePoint.SPAuditQuery = Nothing
        Dim startDate, endDate As Date
        Try
            If manager.IsCancelRequested(manager.JobID) Then Return spQuery
            objCommonFunctions.FindStartAndEndDate(manager, startDate, endDate)
            spQuery = New Microsoft.SharePoint.SPAuditQuery(web.Site)
            If spQuery IsNot Nothing Then
                spQuery.AddEventRestriction(auditEvent)
                spQuery.SetRangeStart(startDate)
                spQuery.SetRangeEnd(endDate)
            End If
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditDeletedSitesDataCollector", "GetReportAuditQuery()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
        Return spQuery
    End Function
    ''' <summary>
    ''' Only Site and Web entries produce a row; other item types are skipped but still return True.
    ''' False means either cancellation or a failure, which is logged.
    ''' </summary>
    Public Overrides Function ProcessAuditItem(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntry As Microsoft.SharePoint.SPAuditEntry) As Boolean
        Try
            If manager.IsCancelRequested(manager.JobID) Then Return False
            Dim userCol As Microsoft.SharePoint.SPUserCollection = web.SiteUsers
            If auditEntry.ItemType = Microsoft.SharePoint.SPAuditItemType.Site Or auditEntry.ItemType = Microsoft.SharePoint.SPAuditItemType.Web Then
                Dim userName As String
                Dim drow As DataRow = objAuditDeletedSites.NewRow()
                drow("Web_URL") = web.Url
                drow("Web_Title") = web.Title
                drow("Deleted_Site") = auditEntry.DocLocation
                ' Audit times are UTC, so the row stores them converted to the scanned web's
                ' regional time zone.
                drow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                userName = CommonFunctions.GetUserByID(userCol, auditEntry.UserId)
                drow("Performed_By") = userName
                drow("JobID") = manager.JobID
                objAuditDeletedSites.Rows.Add(drow)
                ' Each row is written at once. If Update throws, Finally still clears the table,
                ' and the outer Catch logs the error and returns False, so a failed row is not
                ' carried into the next Update.
                Try
                    objAuditDeletedSitesDA.Update(objAuditDeletedSites)
                Finally
                    objAuditDeletedSites.Rows.Clear()
                End Try
            End If
            Return True
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditDeletedSitesDataCollector", "ProcessAuditItem()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
        Return False
    End Function
End Class
