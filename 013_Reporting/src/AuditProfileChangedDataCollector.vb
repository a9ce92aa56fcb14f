' Writes content-type profile-change audit entries for one list into the ReportAuditProfileChanged
' SQL table, one row per entry. CollectReportData hands the ProfileChange event type to the
' inherited EnumerateAuditData. The GetReportAuditQuery override limits the query to that event,
' the given list and the job's date window. The ProcessAuditItem override reads the content type's
' name and group from the entry data and inserts a row straight away. Every method except the
' constructor checks the job's cancel flag first and logs failures to both the report and error
' logs.
Imports System
Imports System.Collections.Generic
Imports Microsoft.SharePoint
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports Pelvera.DockitSPMgrService.Logging

Public Class AuditProfileChangedDataCollector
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
        _da = New SqlDataAdapter("Select * from ReportAuditProfileChanged", _reportManager.ConnectionString)
        Dim cmdBuilder As New SqlCommandBuilder(_da)
        _da.InsertCommand = cmdBuilder.GetInsertCommand()

        ' Fill supplies the columns for NewRow; the rows it loads stay Unchanged, so Update only
        ' inserts rows added later.
        _da.Fill(_dt)
    End Sub
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If

            Dim result As Boolean = False
            ' ProfileChange is the only event type the query built below accepts.
            Dim _auditEventType As SPAuditEventType = Microsoft.SharePoint.SPAuditEventType.ProfileChange
            EnumerateAuditData(web, list, _auditEventType)
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditProfileChangedDataCollector", "CollectReportData()", web.Url, ex.Message)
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
                ' The query is scoped to this list, so entries from elsewhere in the site
                ' collection are not returned.
                query.RestrictToList(list)
                query.SetRangeStart(AuditStartTime)
                query.SetRangeEnd(AuditEndTime)
            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditProfileChangedDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return query
    End Function

    Public Overrides Function ProcessAuditItem(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEntry As SPAuditEntry) As Boolean
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return False
            End If
            Dim itemName As String = "/" + auditEntry.DocLocation
            Dim occurredTime As Date = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            Dim SiteUsers As SPUserCollection = web.SiteUsers
            Dim doc As XmlDocument = New XmlDocument()
            Dim dr As DataRow = _dt.NewRow()
            ' EventData is wrapped in <xml> so its elements share one root. If EventData is
            ' Nothing the wrapper is empty, and the ContentType lookup below fails into the catch.
            doc.LoadXml("<xml>" + auditEntry.EventData + "</xml>")
            ' For example, a web at .../site with root folder Docs gives .../site/Docs.
            dr("List_URL") = web.Url + "/" + list.RootFolder.Url
            dr("List_Name") = list.Title
            dr("JobID") = _reportManager.JobID
            ' Performed_On holds the entry time converted from UTC to the web's regional time
            ' zone.
            dr("Performed_On") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            dr("Performed_By") = CommonFunctions.GetUserByID(SiteUsers, auditEntry.UserId)
            If doc IsNot Nothing Then
                ' Name and Group are attributes of the ContentType element, for example
                ' <ContentType Name="Doc" Group="Custom">. An entry missing the element or either
                ' attribute throws, is logged, and returns False with no row written.
                dr("Content_Type_Name") = doc.ChildNodes(0)("ContentType").Attributes.GetNamedItem("Name").InnerText
                dr("Group_Name") = doc.ChildNodes(0)("ContentType").Attributes.GetNamedItem("Group").InnerText
            End If

            If dr IsNot Nothing Then
                _dt.Rows.Add(dr)
            End If
            If _dt IsNot Nothing Then
                ' Each entry is inserted on its own; Clear in Finally empties _dt even if the
                ' insert throws, so the row is not resent with the next entry.
                Try
                    _da.Update(_dt)
                Finally
                    _dt.Rows.Clear()
                End Try
            End If
            Return True
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditProfileChangedDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function
End Class
