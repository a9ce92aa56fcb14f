' Records additions and removals of SharePoint group members from the audit log into
' ReportAuditGroupMemberChanges. CollectReportData starts the inherited EnumerateAuditData with
' the add event, and GetReportAuditQuery widens the query to the delete event as well, over the
' job's date range. ProcessAuditItem parses each entry's EventData into one inserted row. The
' constructor's DataTable and adapter are shared across all entries, and each call clears the
' table after its Update.
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService

Public Class AuditGroupMemberChangesDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

    Dim manager As IReportManager
    Dim objAuditGroupMemberChanges As New DataTable
    Dim objAuditGroupMemberChangesDA As New SqlClient.SqlDataAdapter
    Dim sqlConn As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Fill loads the table's schema for NewRow along with any existing rows. Those rows stay
    ''' Unchanged, so Update later inserts only new rows. The INSERT is derived by the command
    ''' builder from the SELECT * columns.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        Me.manager = manager
        manager.Category = "Site"
        Me.sqlConn = New SqlClient.SqlConnection(manager.ConnectionString)
        objAuditGroupMemberChanges = New DataTable()
        objAuditGroupMemberChangesDA = New SqlClient.SqlDataAdapter("Select * from ReportAuditGroupMemberChanges", manager.ConnectionString)
        Dim objCB As New SqlClient.SqlCommandBuilder(objAuditGroupMemberChangesDA)
        objAuditGroupMemberChangesDA.InsertCommand = objCB.GetInsertCommand
        objAuditGroupMemberChangesDA.Fill(objAuditGroupMemberChanges)
    End Sub

    ''' <summary>
    ''' Only SecGroupMemberAdd is passed here. The matching delete event is added inside
    ''' GetReportAuditQuery, so both kinds reach ProcessAuditItem in one enumeration.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Dim auditEvent As Microsoft.SharePoint.SPAuditEventType
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            auditEvent = Microsoft.SharePoint.SPAuditEventType.SecGroupMemberAdd
            EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditGroupMemberChangesDataCollector", "CollectReportData()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Two event restrictions are added, so the query returns both added and removed group members
    ''' across the whole site collection within the job's date range.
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
                spQuery.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecGroupMemberDel)
                spQuery.SetRangeStart(startDate)
                spQuery.SetRangeEnd(endDate)
            End If
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditGroupMemberChangesDataCollector", "GetReportAuditQuery()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
        Return spQuery
    End Function

    ''' <summary>
    ''' An entry whose EventData is Nothing produces no row yet returns True. Any exception,
    ''' including a missing element in EventData, is logged and returns False with no row written.
    ''' </summary>
    Public Overrides Function ProcessAuditItem(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntry As Microsoft.SharePoint.SPAuditEntry) As Boolean
        Try
            If manager.IsCancelRequested(manager.JobID) Then Return False
            Dim userCol As Microsoft.SharePoint.SPUserCollection = web.SiteUsers
            Dim userName As String = ""
            Dim xmlEventActivity As Xml.XmlDocument = New Xml.XmlDocument()
            Dim strGroupName As String
            Dim groupCol As Microsoft.SharePoint.SPGroupCollection = web.SiteGroups
            If (Not System.Object.Equals(auditEntry.EventData, Nothing)) Then
                Err.Clear()
                ' Wrapping EventData in one root lets it parse even when it holds several sibling
                ' elements. ChildNodes(0) is then that xml element, and Item picks a named child
                ' from it. For example, "<groupid>7</groupid><user>12</user>" becomes
                ' "<xml><groupid>7</groupid><user>12</user></xml>", and Item("user") then yields
                ' 12.
                xmlEventActivity.LoadXml(("<xml>" + auditEntry.EventData + "</xml>"))
                Dim drow As DataRow = objAuditGroupMemberChanges.NewRow()
                drow("Web_URL") = web.Url
                drow("Web_Title") = web.Title
                ' Any event other than the two queried ones leaves Action_Performed unset.
                Select Case auditEntry.Event
                    Case Microsoft.SharePoint.SPAuditEventType.SecGroupMemberAdd
                        drow("Action_Performed") = "Group Member Added"
                    Case Microsoft.SharePoint.SPAuditEventType.SecGroupMemberDel
                        drow("Action_Performed") = "Group Member Deleted"
                End Select
                If Not xmlEventActivity Is Nothing Then
                    ' For an add, the member's name is read directly from the username element.
                    ' For a delete, the user element holds an id, which GetUserByID resolves
                    ' against the site users.
                    If auditEntry.Event = Microsoft.SharePoint.SPAuditEventType.SecGroupMemberAdd Then
                        userName = xmlEventActivity.ChildNodes(0).Item("username").InnerText
                    ElseIf auditEntry.Event = Microsoft.SharePoint.SPAuditEventType.SecGroupMemberDel Then
                        Dim userElement As Xml.XmlElement = xmlEventActivity.ChildNodes(0).Item("user")
                        Dim userId As String = userElement.InnerText
                        Dim memberName As String = CommonFunctions.GetUserByID(userCol, userId)
                        userElement.InnerText = userId
                        userName = memberName
                    End If

                    drow("UserName") = userName
                    ' For both events, the groupid element holds an id that GetGroupByID resolves
                    ' to a name through the site groups.
                    Dim groupIdElement As Xml.XmlElement = xmlEventActivity.ChildNodes(0).Item("groupid")
                    Dim groupId As String = groupIdElement.InnerText
                    Dim groupName As String = CommonFunctions.GetGroupByID(groupCol, groupId)
                    groupIdElement.InnerText = groupId
                    strGroupName = groupName
                    drow("Group_Name") = strGroupName
                End If
                Err.Clear()
                drow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                ' Performed_By is the user who made the change, taken from the entry's UserId.
                ' UserName is different: it is the member who was added or removed.
                userName = CommonFunctions.GetUserByID(userCol, auditEntry.UserId)
                drow("Performed_By") = userName
                drow("JobID") = manager.JobID
                objAuditGroupMemberChanges.Rows.Add(drow)
                ' Each row is inserted immediately and the table is cleared in Finally. A failed
                ' Update therefore drops that row, and the outer Catch logs the error and returns
                ' False.
                Try
                    objAuditGroupMemberChangesDA.Update(objAuditGroupMemberChanges)
                Finally
                    objAuditGroupMemberChanges.Rows.Clear()
                End Try
            End If
            Return True
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditGroupMemberChangesDataCollector", "ProcessAuditItem()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
        Return False
    End Function

End Class
