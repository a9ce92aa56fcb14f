' Collects SharePoint audit entries about permission and group changes and writes each one as a
' row of the ReportAuditPermissionChanges table for the current report job. CollectReportData
' starts the pass through the inherited EnumerateAuditData. GetReportAuditQuery and
' ProcessAuditItem override base members: the first builds the audit query for the job's date
' range, and the second turns one audit entry into a row and inserts it at once. For role-binding
' updates, the nested AuditPermissionChangeGetCache replays earlier audit entries for the same
' principal to rebuild the roles it held just before the change, so each row can show old and new
' permission sets. Each public step checks the job's cancel flag, and most failures are logged to
' both the job log and the error log rather than rethrown.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Linq
Imports Pelvera.DockitSPMgrService.Logging
Imports System.Xml

#Region "Audit Permission Changes DataCollector"
Public Class AuditPermissionChangesDataCollector : Inherits AuditReportsExecutor
    Implements ICollectReport
#Region "Variables"
    ''' <summary>
    ''' Supplies the job ID, connection string, report URL, cancel check and log writers used
    ''' throughout. The same instance is handed to every nested cache object.
    ''' </summary>
    Dim ReportManager As IReportManager
    ''' <summary>
    ''' Holds at most the single row being written at a time. ProcessAuditItem clears it after every
    ''' insert attempt.
    ''' </summary>
    Private AuditPermissionChangesTable As New DataTable
    Private AuditPermissionChangesAdapter As New SqlClient.SqlDataAdapter
    Dim SqlConnection As SqlConnection

    Dim objCommonFunctions As New CommonFunctions
#End Region
#Region "Constructor"
    ''' <summary>
    ''' Fill loads the table's schema from "Select * from ReportAuditPermissionChanges", so NewRow
    ''' later has columns such as JobID and Audit_URL. SqlCommandBuilder derives the INSERT command
    ''' from that same SELECT. Rows loaded by Fill are Unchanged, so Update never resends them, and
    ''' the first Rows.Clear in ProcessAuditItem drops them.
    ''' </summary>
    Public Sub New(manager As IReportManager)
        ReportManager = manager
        ReportManager.Category = "Site"
        SqlConnection = New SqlConnection(ReportManager.ConnectionString)
        AuditPermissionChangesTable = New DataTable
        AuditPermissionChangesAdapter = New SqlClient.SqlDataAdapter("Select * from ReportAuditPermissionChanges", ReportManager.ConnectionString)
        Dim Builder As SqlCommandBuilder = New SqlCommandBuilder(AuditPermissionChangesAdapter)
        Me.AuditPermissionChangesAdapter.InsertCommand = Builder.GetInsertCommand()
        AuditPermissionChangesAdapter.Fill(AuditPermissionChangesTable)
    End Sub
#End Region
#Region "ICollectReport Members"
    ''' <summary>
    ''' Entry point from the report framework. Only web and list are used here, and only
    ''' SecRoleBindUpdate is passed on as the base event. GetReportAuditQuery adds the other four
    ''' event types.
    ''' </summary>
    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If ReportManager.IsCancelRequested(ReportManager.JobID) = True Then
                Return
            End If
            Dim AuditEvent As Microsoft.SharePoint.SPAuditEventType
            ' This value reaches GetReportAuditQuery as its auditEvent argument.
            AuditEvent = SPAuditEventType.SecRoleBindUpdate
            EnumerateAuditData(web, list, AuditEvent)
        Catch ex As Exception
            ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Returns Nothing when the job is cancelled or when building the query throws. The query spans
    ''' the whole site collection of web and five event types: the passed event plus group create
    ''' and delete and the two inheritance events.
    ''' </summary>
    Public Overrides Function GetReportAuditQuery(web As Microsoft.SharePoint.SPWeb, list As Microsoft.SharePoint.SPList, auditEvent As Microsoft.SharePoint.SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim AuditQuery As Microsoft.SharePoint.SPAuditQuery = Nothing
        Try
            If ReportManager.IsCancelRequested(ReportManager.JobID) = True Then
                Return AuditQuery
            End If
            Dim StartDate As DateTime
            Dim EndDate As DateTime
            ' StartDate and EndDate are filled in by reference from the job's settings held by
            ' ReportManager.
            objCommonFunctions.FindStartAndEndDate(ReportManager, StartDate, EndDate)
            AuditQuery = New Microsoft.SharePoint.SPAuditQuery(web.Site)
            If AuditQuery IsNot Nothing Then
                AuditQuery.AddEventRestriction(auditEvent)
                AuditQuery.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecGroupCreate)
                AuditQuery.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecGroupDelete)
                AuditQuery.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecRoleBindInherit)
                AuditQuery.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecRoleBindBreakInherit)
                AuditQuery.SetRangeStart(StartDate)
                AuditQuery.SetRangeEnd(EndDate)
            End If
        Catch ex As Exception
            ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "GetReportAuditQuery()", New String() {web.Url, ex.Message})
        End Try
        Return AuditQuery
    End Function


    ''' <summary>
    ''' Returns True when the entry was handled, including entries without EventData, which write
    ''' nothing. Returns False on cancellation or on any exception, in which case no row is kept.
    ''' </summary>
    Public Overrides Function ProcessAuditItem(web As Microsoft.SharePoint.SPWeb, list As Microsoft.SharePoint.SPList, entry As Microsoft.SharePoint.SPAuditEntry) As Boolean

        Try
            If ReportManager.IsCancelRequested(ReportManager.JobID) = True Then
                Return False
            End If
            Dim userList As Microsoft.SharePoint.SPUserCollection = web.SiteUsers

            Dim Doc As New XmlDocument
            Dim Operation As String = ""
            Dim role As Integer
            Dim listOfRoles As List(Of Integer) = New List(Of Integer)
            ' These last* values are compared below to decide whether the prior role set must be
            ' rebuilt from audit history. They start at these defaults on every call.
            Dim lastPrincipalId As Integer = 0
            Dim lastUserId As Integer = 0
            Dim lastOccurred As DateTime = DateTime.MinValue
            Dim lastLocation As String = String.Empty

            If entry.EventData IsNot Nothing Then
                ' EventData is a fragment of sibling elements such as operation, principalid and
                ' roleid. The <xml> wrapper gives it a single root, which becomes lastNode.
                Doc.LoadXml(String.Format("<xml>{0}</xml>", entry.EventData))
                Dim lastNode As XmlElement = CType((Doc.FirstChild), XmlElement)
                Dim newrow As DataRow = AuditPermissionChangesTable.NewRow
                Dim objLocation As String = entry.DocLocation
                newrow("JobID") = ReportManager.JobID
                ' An empty DocLocation means the change was on the web itself. Otherwise it
                ' is server-relative, such as "sites/x/Lists/Docs", and is made a full URL on
                ' the site collection's host.
                If objLocation = "" Then
                    newrow("Audit_URL") = web.Url
                Else
                    newrow("Audit_URL") = web.Site.MakeFullUrl("/" & entry.DocLocation)

                End If
                ' Audit times are in UTC; the row stores them in the web's regional time zone. The
                ' raw UTC value is still used for the history lookup below.
                newrow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(entry.Occurred)
                newrow("Performed_By") = GetUserName(web, entry.UserId)
                ' A SecRoleBindUpdate whose operation is neither "ensure added" nor "ensure
                ' removed" leaves Event unset. It then matches neither branch at the add/remove
                ' step further down.
                Select Case entry.Event
                    Case SPAuditEventType.SecGroupCreate
                        newrow("Event") = "Create Group"
                    Case SPAuditEventType.SecGroupDelete
                        newrow("Event") = "Delete Group"
                    Case SPAuditEventType.SecRoleBindUpdate   '(38)
                        Operation = GetNodeValue(lastNode, "operation")
                        If Operation = "ensure added" Then
                            newrow("Event") = "Add Permission"
                        Else
                            If Operation = "ensure removed" Then
                                newrow("Event") = "Remove Permission"
                            End If

                        End If

                    Case SPAuditEventType.SecRoleBindInherit
                        newrow("Event") = "Inherit parent permissions"
                    Case SPAuditEventType.SecRoleBindBreakInherit
                        newrow("Event") = "Assign unique permissions"

                End Select
                ' Inherit and break-inherit rows carry only URL, time, actor and event. Group
                ' create and delete rows add the group. Role-binding updates also add old, changed
                ' and new permissions.
                If Not (entry.Event = SPAuditEventType.SecRoleBindInherit) And Not (entry.Event = SPAuditEventType.SecRoleBindBreakInherit) Then
                    If entry.Event = SPAuditEventType.SecGroupCreate Or entry.Event = SPAuditEventType.SecGroupDelete Then
                        Dim groupId As Integer
                        If lastNode IsNot Nothing Then
                            ' A missing or non-numeric groupid leaves the three principal columns
                            ' empty, but the row is still saved.
                            If Integer.TryParse(GetNodeValue(lastNode, "groupid"), groupId) Then
                                newrow("Group_Or_Users") = GetPrincipalLogInName(web, groupId)
                                newrow("Group_Or_Users_ID") = groupId
                                newrow("Display_Name") = GetPrincipalName(web, groupId)
                            End If
                        End If
                    Else
                        If lastNode IsNot Nothing Then
                            Dim currPrincipalId As String = GetNodeValue(lastNode, "principalid")
                            If Integer.TryParse(currPrincipalId, currPrincipalId) Then

                                newrow("Group_Or_Users") = GetPrincipalLogInName(web, currPrincipalId)
                                newrow("Group_Or_Users_ID") = currPrincipalId
                                newrow("Display_Name") = GetPrincipalName(web, currPrincipalId)
                            End If

                            'If the current principal id is different from the prev principal explicitly reload the list to get it for that guy don't use the cache
                            If (Not (currPrincipalId = lastPrincipalId)) Or (Not (entry.DocLocation = lastLocation)) Or (Not (entry.Occurred = lastOccurred)) Or (Not (entry.UserId = lastUserId)) Then
                                lastPrincipalId = currPrincipalId
                                lastLocation = entry.DocLocation
                                lastOccurred = entry.Occurred
                                lastUserId = entry.UserId
                                Dim policy As New AuditPermissionChangeGetCache(web, currPrincipalId, ReportManager)
                                listOfRoles = policy.GetLastPermissionOn(entry.Occurred)
                            End If
                            'Must previous to this retain the current permission because after this we will be started removing the current new permission to compare next time
                            If listOfRoles.Count > 0 Then
                                Dim hsOfRoles As HashSet(Of Integer) = New HashSet(Of Integer)(listOfRoles)
                                Dim setOfRoleNames As List(Of String) = New List(Of String)
                                For Each currRoleId As Integer In hsOfRoles
                                    Dim roleName As String = GetRoleNames(web, currRoleId.ToString())
                                    ' Role IDs that no longer resolve to a definition are shown as
                                    ' their number, so the permission text never drops an entry.
                                    If Not roleName Is Nothing And Not roleName = "" Then
                                        setOfRoleNames.Add(roleName)
                                    Else
                                        setOfRoleNames.Add(currRoleId.ToString())
                                    End If
                                Next
                                newrow("Old_Permission") = String.Join(", ", setOfRoleNames.Distinct().ToArray())
                            End If

                            ' If roleid is missing, Convert.ToInt32 of the empty string throws.
                            ' The outer Catch logs it and the entry returns False with no row
                            ' saved.
                            role = Convert.ToInt32(GetNodeValue(lastNode, "roleid"))
                            Dim roleName1 As String = ""
                            Try
                                ' GetById throws for a deleted role definition; the numeric ID is
                                ' reported instead.
                                roleName1 = web.RoleDefinitions.GetById(role).Name
                            Catch ex As Exception

                                roleName1 = role.ToString()
                            End Try

                            newrow("Changes_in_Permission") = roleName1
                            'Here we are adding and removing the current new permission
                            If newrow("Event").ToString() = "Add Permission" Then
                                listOfRoles.Add(role)
                            ElseIf newrow("Event").ToString() = "Remove Permission" Then
                                ' Removing a role that is not in the list changes nothing. If the
                                ' list ends up empty, New_Permission stays empty.
                                listOfRoles.Remove(role)
                            End If
                            'Here we are preparing the list of current permission which will allow if any cache missing next time to add those old permissions knowingly otherwise
                            'next time iteration we will be missing the permissions which we have already deleted
                            If listOfRoles.Count > 0 Then
                                Dim hsOfRoles As HashSet(Of Integer) = New HashSet(Of Integer)(listOfRoles)
                                Dim setOfRoleNames As List(Of String) = New List(Of String)
                                For Each currRoleId As Integer In hsOfRoles
                                    Dim roleName As String = GetRoleNames(web, currRoleId.ToString())
                                    If Not roleName Is Nothing And Not roleName = "" Then
                                        setOfRoleNames.Add(roleName)
                                    Else
                                        setOfRoleNames.Add(currRoleId.ToString())
                                    End If
                                Next
                                newrow("New_Permission") = String.Join(", ", setOfRoleNames.Distinct().ToArray())
                            End If
                        End If
                    End If
                End If
                ' Each row is inserted on its own. The Finally clears the table even when Update
                ' throws, so a failed row is not sent again with the next entry. The exception
                ' still reaches the outer Catch.
                AuditPermissionChangesTable.Rows.Add(newrow)
                Try
                    AuditPermissionChangesAdapter.Update(AuditPermissionChangesTable)
                Finally
                    AuditPermissionChangesTable.Rows.Clear()
                End Try
            End If
            Return True
        Catch ex As Exception
            ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "ProcessAuditItem()", New String() {web.Url, ex.Message})
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Resolves the acting user's display name from all users known to the web. Returns an empty
    ''' string and logs if the ID is not found.
    ''' </summary>
    Private Function GetUserName(web As SPWeb, id As Integer) As String
        Dim UserName As String = String.Empty
        Try
            UserName = web.AllUsers.GetByID(id).Name
        Catch ex As Exception
            ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "GetUserName()", New String() {web.Url, ex.Message})
        End Try
        Return UserName
    End Function
    ''' <summary>
    ''' The XmlElement indexer returns the first child element with that name. A missing element
    ''' yields an empty string rather than Nothing.
    ''' </summary>
    Private Function GetNodeValue(node As XmlElement, name As String) As String
        If node(name) IsNot Nothing Then
            Return node(name).InnerText
        Else
            Return String.Empty
        End If
    End Function
    ''' <summary>
    ''' The ID may belong to a site group or a user, so the group lookup is tried first and the user
    ''' lookup second. Only a failure of both is logged, and the result is then an empty string.
    ''' </summary>
    Private Function GetPrincipalLogInName(web As SPWeb, id As Integer) As String
        Dim groupName As String = String.Empty
        Try
            groupName = web.SiteGroups.GetByID(id).LoginName
        Catch
            Try
                groupName = web.AllUsers.GetByID(id).LoginName
            Catch ex As Exception
                ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "GetPrincipalLogInName()", New String() {web.Url, ex.Message})
            End Try
        End Try
        Return groupName
    End Function

    ''' <summary>
    ''' Same group-then-user fallback as GetPrincipalLogInName, returning the display name instead
    ''' of the login name.
    ''' </summary>
    Private Function GetPrincipalName(web As SPWeb, id As Integer) As String
        Dim groupName As String = String.Empty
        Try
            groupName = web.SiteGroups.GetByID(id).Name
        Catch
            Try
                groupName = web.AllUsers.GetByID(id).Name
            Catch ex As Exception
                ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "GetPrincipalName()", New String() {id, ex.Message})
            End Try
        End Try
        Return groupName
    End Function

    ''' <summary>
    ''' Returns an empty string for a non-numeric ID or a role that cannot be found. Callers then
    ''' show the numeric ID instead.
    ''' </summary>
    Private Function GetRoleNames(web As SPWeb, roleId As String) As String
        Dim nRoleId As Integer = 0
        Try
            If Integer.TryParse(roleId, nRoleId) Then
                Dim roleDef As SPRoleDefinition = web.RoleDefinitions.GetById(nRoleId)
                If roleDef IsNot Nothing Then
                    Return roleDef.Name
                End If
            End If
        Catch ex As Exception
            ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "GetRoleNames", New String() {"Unable to find out the role definition", nRoleId, ex.Message})
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Rebuilds the set of role IDs bound to one principal at a point in time by replaying its
    ''' earlier audit entries in the order GetEntries returns them. categoryId holds that
    ''' principal's ID.
    ''' </summary>
    Friend Class AuditPermissionChangeGetCache
        Private categoryId As Integer
        Private webItem As SPWeb
        Private cachedGroup As SPGroup = Nothing
        Private cachedUser As SPUser = Nothing
        Private ReportManager As IReportManager
        Public Sub New(web As Microsoft.SharePoint.SPWeb, pId As Integer, manager As IReportManager)
            webItem = web
            categoryId = pId
            ReportManager = manager
        End Sub

        ''' <summary>
        ''' Has no range start, so every retained entry up to the end is considered. The end is one
        ''' second before occurred, so the entry being reported, stamped at occurred, is not part of
        ''' the prior state.
        ''' </summary>
        Public Function CreateAuditQuery(occurred As DateTime) As SPAuditQuery
            Dim AuditQuery As SPAuditQuery = Nothing
            Try
                AuditQuery = New SPAuditQuery(webItem.Site)
                If AuditQuery IsNot Nothing Then
                    AuditQuery.AddEventRestriction(SPAuditEventType.SecGroupCreate)
                    AuditQuery.AddEventRestriction(SPAuditEventType.SecRoleBindUpdate)
                    AuditQuery.SetRangeEnd(occurred.AddSeconds(-1))
                End If
            Catch ex As Exception
                ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "CreateAuditQuery", New String() {webItem.Url, occurred, categoryId, ex.Message})
            End Try
            Return AuditQuery
        End Function


        ''' <summary>
        ''' Returns the replayed role IDs. The list is empty when there is no history, and partial
        ''' if the query fails partway.
        ''' </summary>
        Public Function GetLastPermissionOn(occurred As DateTime) As List(Of Integer)
            Dim lstOfPermission As List(Of Integer) = New List(Of Integer)

            Try
                Dim AuditQuery As SPAuditQuery = CreateAuditQuery(occurred)
                ' The query covers the whole site collection. Entries are filtered only by
                ' principal ID below, not by location.
                Dim items As SPAuditEntryCollection = webItem.Audit.GetEntries(AuditQuery)
                If items.Count > 0 Then
                    For Each spAuditEntry As SPAuditEntry In items
                        Try
                            Dim xDoc As XmlDocument = New XmlDocument()
                            ' Same fragment-wrapping as in ProcessAuditItem. Here the root is
                            ' named EventData, and FirstChild(name) selects child elements of that
                            ' root.
                            xDoc.LoadXml(String.Format("<EventData>{0}</EventData>", spAuditEntry.EventData))

                            Dim node As XmlElement = xDoc.FirstChild("principalid")
                            If Not (node Is Nothing) Then
                                ' A non-numeric principalid makes CInt throw. The inner Catch logs
                                ' it and skips only this entry.
                                Dim principalId As Integer = CInt(node.InnerText)

                                If Me.categoryId = principalId Then
                                    Dim nodeOperation As XmlElement = xDoc.FirstChild("operation")
                                    Dim nodeRoleId As XmlElement = xDoc.FirstChild("roleid")
                                    If Not (nodeOperation Is Nothing) AndAlso Not (nodeRoleId Is Nothing) Then
                                        Dim operation As String = nodeOperation.InnerText
                                        Dim nRole As Integer = CInt(nodeRoleId.InnerText)
                                        ' "ensure added" adds the role once and "ensure removed"
                                        ' removes it. An add of a role already present, or a
                                        ' removal of a role not present, is logged and otherwise
                                        ' ignored. For example, add 5, add 5, remove 7 gives {5}
                                        ' with two log entries.
                                        If operation = "ensure added" Then
                                            If Not lstOfPermission.Contains(nRole) Then
                                                lstOfPermission.Add(nRole)
                                            Else
                                                ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, "Role already exist"})
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "GetLastPermissionOn", New String() {"Role already exist", nRole.ToString()})
                                            End If
                                        ElseIf operation = "ensure removed" Then
                                            If lstOfPermission.Contains(nRole) Then
                                                lstOfPermission.Remove(nRole)
                                            Else
                                                ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, "Role not exist"})
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "GetLastPermissionOn", New String() {"Role not exist", nRole.ToString()})
                                            End If

                                        End If

                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "GetLastPermissionOn", New String() {"Inner loop", webItem.Url, occurred, categoryId, ex.Message})
                        End Try
                    Next
                End If
            Catch ex As Exception
                ReportManager._reportLogWriter.WriteToLog(ReportManager.JobID.ToString(), ReportManager.Url, New String() {String.Empty, ex.Message})
                ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionChangesDataCollector", "GetLastPermissionOn", New String() {webItem.Url, occurred, categoryId, ex.Message})
            End Try

            Return lstOfPermission
        End Function


    End Class

End Class
#End Region
