' Writes rename and move audit entries (ChildMove events) for one list into the
' ReportAuditRenamedItems SQL table. CollectReportData hands the event type to the inherited
' EnumerateAuditData. The GetReportAuditQuery override restricts the query to that event, the list
' and the job's date window. The ProcessAuditItem override keeps only entries located inside the
' list's root folder and stores the old location and the new name taken from the entry data. Rows
' are inserted one at a time, and every method except the constructor checks the job's cancel flag
' and logs failures to both logs.
Imports System
Imports System.Collections.Generic
Imports Microsoft.SharePoint
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports Pelvera.DockitSPMgrService.Logging

Public Class AuditRenamedItemsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport
    Private _reportManager As IReportManager

    Dim _dt As New DataTable()
    Dim _da As New SqlDataAdapter()
    Dim _connection As SqlConnection
    Dim objCommonFunctions As New CommonFunctions()
    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="manager"></param>
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "List"
        _connection = New SqlConnection(_reportManager.ConnectionString)
        _dt = New DataTable()
        _da = New SqlDataAdapter("Select * from ReportAuditRenamedItems", _reportManager.ConnectionString)
        Dim cmdBuilder As New SqlCommandBuilder(_da)
        _da.InsertCommand = cmdBuilder.GetInsertCommand()

        ' Fill supplies the columns for NewRow; the rows it loads stay Unchanged, so Update only
        ' inserts rows added afterwards.
        _da.Fill(_dt)
    End Sub
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If

            Dim result As Boolean = False
            ' ChildMove is the event type the query accepts.
            Dim _auditEventType As SPAuditEventType = Microsoft.SharePoint.SPAuditEventType.ChildMove
            EnumerateAuditData(web, list, _auditEventType)
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditRenamedItemsDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try
    End Sub
    Public Overrides Function GetReportAuditQuery(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEvent As SPAuditEventType) As SPAuditQuery
        Dim AuditStartTime As DateTime, AuditEndTime As DateTime
        Dim query As SPAuditQuery = Nothing
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return query
            End If
            objCommonFunctions.FindStartAndEndDate(_reportManager, AuditStartTime, AuditEndTime)
            query = New SPAuditQuery(web.Site)
            If query IsNot Nothing Then
                query.AddEventRestriction(auditEvent)
                ' Restricting the query to the list keeps entries from other lists out of the
                ' results.
                query.RestrictToList(list)
                query.SetRangeStart(AuditStartTime)
                query.SetRangeEnd(AuditEndTime)
            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditRenamedItemsDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return query
    End Function

    Public Overrides Function ProcessAuditItem(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEntry As SPAuditEntry) As Boolean
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return False
            End If
            ' DocLocation has no leading slash, so one is added before comparing it with the
            ' server-relative root folder URL.
            Dim itemName As String = "/" + auditEntry.DocLocation
            Dim SiteUsers As SPUserCollection = web.SiteUsers
            Dim doc As XmlDocument = New XmlDocument()
            ' This is a case-insensitive prefix test on the root folder plus a slash.
            ' "/sites/a/Docs/x.docx" matches root "/sites/a/Docs", while "/sites/a/Docs2/x.docx"
            ' does not. Entries outside the folder return True with no row written.
            If itemName.StartsWith(list.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) Then
                Dim dr As DataRow = _dt.NewRow()
                dr("List_URL") = web.Url & "/" & list.RootFolder.Url
                dr("List_Name") = list.Title
                dr("JobID") = _reportManager.JobID
                ' The entry's UTC time is stored in the web's regional time zone.
                dr("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                dr("Performed_By") = CommonFunctions.GetUserByID(SiteUsers, auditEntry.UserId)
                doc.LoadXml("<xml>" + auditEntry.EventData + "</xml>")
                ' Old_Name is the entry's whole location, not just the file name. New_Name is the
                ' NewName text under RelatedItem, and a missing element throws and ends in the
                ' catch with False.
                dr("Old_Name") = auditEntry.DocLocation
                If doc IsNot Nothing Then
                    dr("New_Name") = doc.ChildNodes(0)("RelatedItem")("NewName").InnerText
                End If
                If dr IsNot Nothing Then
                    _dt.Rows.Add(dr)
                End If
                If _dt IsNot Nothing Then
                    ' Each matching entry is inserted on its own; Clear in Finally empties _dt
                    ' even if the insert throws, so a failed row is not resent with the next
                    ' entry.
                    Try
                        _da.Update(_dt)
                    Finally
                        _dt.Rows.Clear()
                    End Try
                End If
            End If
            Return True
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditRenamedItemsDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function
End Class
