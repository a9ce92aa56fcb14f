' Records permission-level (role definition) changes from a site collection's audit log into the
' ReportAuditPermissionLevelChanges SQL table, one row per audit entry. CollectReportData hands
' the modify event type to the inherited EnumerateAuditData. GetReportAuditQuery and
' ProcessAuditItem override base members: the first builds a site-collection query for create,
' delete, modify and break-inheritance events inside the job's date window, and the second turns
' one entry into a row and inserts it. When an entry's earlier values are not at hand,
' GetpermissionlevelInfo searches the audit log again for earlier create and modify entries with
' the same role id. Every method except the constructor checks the job's cancel flag first, and
' failures are written to both the report log and the error log.
Imports System
Imports System.Collections.Generic
Imports Microsoft.SharePoint
Imports System.Xml
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports Pelvera.DockitSPMgrService.Logging
Public Class AuditPermissionLevelChangesDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport
    ''' <summary>
    ''' Manager shared with the caller; it supplies the connection string, job id, cancel flag, date
    ''' window and report log writer that every method here reads.
    ''' </summary>
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Buffer with the report table's columns; ProcessAuditItem adds one row to it, saves it and
    ''' clears it again.
    ''' </summary>
    Dim _dt As New DataTable()
    ''' <summary>
    ''' Adapter whose InsertCommand, built in the constructor, writes each added _dt row to the
    ''' report table.
    ''' </summary>
    Dim _da As New SqlDataAdapter()
    Dim _connection As SqlConnection
    ''' <summary>
    ''' Instance used only for FindStartAndEndDate; GetUserByID and IsValidURL are called on the
    ''' type itself.
    ''' </summary>
    Dim objCommonFunctions As New CommonFunctions()
    ''' <summary>
    ''' constructor
    ''' </summary>
    ''' <param name="manager"></param>
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        ' The category is written onto the manager object passed in, so anything else holding that
        ' manager sees "Site".
        _reportManager.Category = "Site"
        _connection = New SqlConnection(_reportManager.ConnectionString)
        _dt = New DataTable()
        ' SELECT * lets SqlCommandBuilder derive an INSERT that covers every column of
        ' ReportAuditPermissionLevelChanges.
        _da = New SqlDataAdapter("Select * from ReportAuditPermissionLevelChanges", _reportManager.ConnectionString)
        Dim cmdBuilder As New SqlCommandBuilder(_da)
        _da.InsertCommand = cmdBuilder.GetInsertCommand()

        ' Fill gives _dt the table's columns, so NewRow in ProcessAuditItem has Web_URL, Event and
        ' the other fields. The rows it loads stay Unchanged, so Update never sends them again,
        ' and the first Rows.Clear drops them.
        _da.Fill(_dt)
    End Sub
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' A cancelled job stops here before any audit query is built.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If

            Dim result As Boolean = False
            ' Only the modify type is passed on; GetReportAuditQuery adds the create, delete and
            ' break-inheritance restrictions itself.
            Dim _auditEventType As SPAuditEventType = Microsoft.SharePoint.SPAuditEventType.SecRoleDefModify
            EnumerateAuditData(web, list, _auditEventType)
        Catch ex As Exception
            ' The exception is logged to the job's report log and the service error log and then
            ' swallowed, so it does not reach the caller.
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionLevelChangesDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The list argument is not used, so the query covers the whole site collection of web.
    ''' </summary>
    Public Overrides Function GetReportAuditQuery(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEvent As SPAuditEventType) As SPAuditQuery
        Dim AuditStartTime As DateTime, AuditEndTime As DateTime
        Dim query As SPAuditQuery = Nothing
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                ' On cancel, Nothing is returned instead of a query.
                Return query
            End If
            ' AuditStartTime and AuditEndTime come out of this call and bound the query range
            ' below.
            objCommonFunctions.FindStartAndEndDate(_reportManager, AuditStartTime, AuditEndTime)
            query = New SPAuditQuery(web.Site)
            If query IsNot Nothing Then
                ' Each AddEventRestriction adds one more accepted event type. The query therefore
                ' returns entries of four types: the one passed in (SecRoleDefModify from
                ' CollectReportData) plus create, delete and inheritance break.
                query.AddEventRestriction(auditEvent)
                query.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecRoleDefCreate)
                query.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecRoleDefDelete)
                query.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecRoleDefBreakInherit)
                ' Entries outside the job's start and end times are left out of the results.
                query.SetRangeStart(AuditStartTime)
                query.SetRangeEnd(AuditEndTime)
            End If
        Catch ex As Exception
            ' If the failure happens after the query was created, the partly configured query is
            ' still returned below.
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionLevelChangesDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return query
    End Function

    ''' <summary>
    ''' Turns one audit entry into a report row and inserts it at once. Returns True on success or
    ''' when the entry has no event data, and False on cancel or on any exception.
    ''' </summary>
    Public Overrides Function ProcessAuditItem(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEntry As SPAuditEntry) As Boolean
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return False
            End If
            Dim SiteUsers As SPUserCollection = web.SiteUsers
            Dim doc As XmlDocument = New XmlDocument()
            Dim newRoleID As String = ""
            ' Local lookup of id, last-known permissions and name. It is created empty on each
            ' call, so the Select at the OldPermInfo line finds no row, and the branches that need
            ' a match fall through to their alternatives.
            Dim oldPermLevelInfo As DataTable = New DataTable()

            oldPermLevelInfo.Columns.Add("PermissionLevelID")
            oldPermLevelInfo.Columns.Add("OldBasePermissions")
            oldPermLevelInfo.Columns.Add("PermissionLevel")

            ' An entry without event data counts as processed (True) but writes no row.
            If auditEntry.EventData IsNot Nothing Then
                Err.Clear()
                ' EventData is a run of sibling elements. Wrapping it in <xml> gives it one root
                ' so it parses, and ChildNodes(0) below is that wrapper. For example,
                ' "<id>5</id><name>Edit</name><perm>...</perm>" yields id 5 and name Edit.
                doc.LoadXml("<xml>" + auditEntry.EventData + "</xml>")
                Dim _performedBY As String

                Dim dr As DataRow = _dt.NewRow()
                dr("Web_URL") = web.Url
                dr("Web_Title") = web.Title
                dr("JobID") = _reportManager.JobID
                ' Maps the four queried event types to the text stored in Event; any other type
                ' leaves the column unset.
                Select Case auditEntry.Event
                    Case Microsoft.SharePoint.SPAuditEventType.SecRoleDefCreate
                        dr("Event") = "Create"
                    Case Microsoft.SharePoint.SPAuditEventType.SecRoleDefDelete
                        dr("Event") = "Delete"
                    Case Microsoft.SharePoint.SPAuditEventType.SecRoleDefModify
                        dr("Event") = "Modify"
                    Case Microsoft.SharePoint.SPAuditEventType.SecRoleDefBreakInherit
                        dr("Event") = "Inheritance Broken"
                End Select
                Dim newPermLvl As SPRoleDefinition

                If doc IsNot Nothing Then
                    ' The id element is read for every event type, including break-inheritance,
                    ' whose id is blanked again below. Data without an id element throws here and
                    ' ends in the catch.
                    newRoleID = doc.ChildNodes(0)("id").InnerText
                    dr("Permission_Level_ID") = newRoleID
                End If
                If web.Url.EndsWith("/") Then
                    web.Url.TrimEnd("/"c)
                End If
                ' Audit_Location is the web URL when DocLocation is empty. Otherwise the
                ' server-relative DocLocation, e.g. "sites/a/sub", is made a full URL on the site
                ' collection's host.
                If auditEntry.DocLocation = "" Then
                    dr("Audit_Location") = web.Url
                Else
                    dr("Audit_Location") = web.Site.MakeFullUrl("/" + auditEntry.DocLocation)
                End If
                Err.Clear()
                ' The entry's UTC time is stored in the web's regional time zone.
                dr("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                ' The audit user id is resolved against the site users of this web.
                _performedBY = CommonFunctions.GetUserByID(SiteUsers, auditEntry.UserId)
                dr("Performed_By") = _performedBY
                Dim OldPermInfo() As DataRow = oldPermLevelInfo.Select("PermissionLevelID='" + newRoleID + "'")

                ' Create and modify entries carry the level's name and permissions in their data.
                ' Delete and break-inheritance entries are handled by the branches further down.
                If auditEntry.Event.ToString <> "SecRoleDefDelete" AndAlso auditEntry.Event.ToString <> "SecRoleDefBreakInherit" Then
                    Dim _newPermlvl As String = doc.ChildNodes(0)("name").InnerText
                    newPermLvl = New SPRoleDefinition()
                    ' The perm text is converted to SPBasePermissions, so New_Base_Permissions,
                    ' and the lookup's old value, hold the enum's ToString form.
                    newPermLvl.BasePermissions = doc.ChildNodes(0)("perm").InnerText
                    dr("Permission_Level") = _newPermlvl

                    dr("New_Base_Permissions") = newPermLvl.BasePermissions.ToString
                    If OldPermInfo IsNot Nothing And OldPermInfo.Length > 0 Then
                        Dim currRow As DataRow = OldPermInfo(0)
                        dr("Old_Base_Permissions") = currRow("OldBasePermissions")
                        currRow("PermissionLevelID") = newRoleID
                        currRow("OldBasePermissions") = newPermLvl.BasePermissions.ToString
                        currRow("PermissionLevel") = _newPermlvl
                        oldPermLevelInfo.Rows.Add(currRow)
                    Else
                        ' The first sighting of an id records its current name and permissions in
                        ' the local lookup.
                        Dim dr1 As DataRow = oldPermLevelInfo.NewRow()
                        dr1("PermissionLevelID") = newRoleID
                        dr1("OldBasePermissions") = newPermLvl.BasePermissions.ToString
                        dr1("PermissionLevel") = _newPermlvl
                        oldPermLevelInfo.Rows.Add(dr1)
                        If dr1 IsNot Nothing Then
                            dr1 = Nothing
                        End If
                        ' Only a modify needs an earlier value. GetpermissionlevelInfo looks back
                        ' through create and modify entries for this id up to this entry's time
                        ' and supplies their permissions as Old_Base_Permissions. For a create,
                        ' the old column stays unset.
                        If auditEntry.Event.ToString = "SecRoleDefModify" Then
                            Dim Info As DataTable = GetpermissionlevelInfo(web, newRoleID, auditEntry.Occurred)
                            Dim FoundPermDefInfo() As DataRow = Info.Select("PermissionLevelID='" + newRoleID + "'")
                            If FoundPermDefInfo IsNot Nothing And FoundPermDefInfo.Length > 0 Then
                                Dim currRow As DataRow = FoundPermDefInfo(0)
                                dr("Old_Base_Permissions") = currRow("OldBasePermissions")
                            End If
                        End If
                    End If
                    newPermLvl = Nothing
                ElseIf auditEntry.Event.ToString = "SecRoleDefBreakInherit" Then
                    ' Breaking inheritance is not tied to one permission level, so every level
                    ' column is stored empty.
                    dr("Permission_Level_ID") = ""
                    dr("Permission_Level") = ""
                    dr("Old_Base_Permissions") = ""
                    dr("New_Base_Permissions") = ""
                ElseIf OldPermInfo IsNot Nothing And OldPermInfo.Length > 0 Then
                    Dim currRow As DataRow = OldPermInfo(0)
                    dr("Old_Base_Permissions") = currRow("OldBasePermissions")
                    dr("Permission_Level") = currRow("PermissionLevel")
                Else
                    ' Otherwise they come from earlier audit entries for the same id; the delete
                    ' entry's own data is read only for its id.
                    Dim Info As DataTable = GetpermissionlevelInfo(web, newRoleID, auditEntry.Occurred)
                    Dim FoundPermDefInfo() As DataRow = Info.Select("PermissionLevelID='" + newRoleID + "'")
                    If FoundPermDefInfo IsNot Nothing And FoundPermDefInfo.Length > 0 Then
                        Dim currRow As DataRow = FoundPermDefInfo(0)
                        dr("Old_Base_Permissions") = currRow("OldBasePermissions")
                        dr("Permission_Level") = currRow("PermissionLevel")
                    End If
                End If
                ' Each entry is written immediately: Update inserts the one added row, and Clear
                ' in Finally empties _dt even when the insert fails, so a failed row is not sent
                ' again with the next entry.
                _dt.Rows.Add(dr)
                Try
                    _da.Update(_dt)
                Finally
                    _dt.Rows.Clear()
                End Try
            End If
            Return True
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditPermissionLevelChangesDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Builds a table of id, permissions and name for givenRoleID from the site collection's create
    ''' and modify audit entries up to givendate. Under On Error Resume Next a failing statement is
    ''' skipped and execution carries on, so malformed entries do not stop the search. An empty
    ''' table comes back on cancel, for a null or invalid web, or when no entry matches.
    ''' </summary>
    Public Function GetpermissionlevelInfo(ByVal web As SPWeb, ByVal givenRoleID As String, ByVal givendate As DateTime) As DataTable
        On Error Resume Next
        Dim audit As SPAudit = Nothing
        Dim SPAuditEntryCollection As SPAuditEntryCollection = Nothing
        Dim SPAuditQuery As SPAuditQuery = Nothing
        Dim oldPermLevelInfo As DataTable = New DataTable()

        oldPermLevelInfo.Columns.Add("PermissionLevelID")
        oldPermLevelInfo.Columns.Add("OldBasePermissions")
        oldPermLevelInfo.Columns.Add("PermissionLevel")
        ' Checked before the search and again on every loop pass; a cancel returns whatever rows
        ' have been gathered so far.
        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
            Return oldPermLevelInfo
        End If

        If web IsNot Nothing Then
            If CommonFunctions.IsValidURL(web.Url) Then
                audit = web.Audit
                If audit IsNot Nothing Then
                    SPAuditQuery = New SPAuditQuery(web.Site)
                    If SPAuditQuery IsNot Nothing Then
                        SPAuditQuery.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecRoleDefModify)
                        SPAuditQuery.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.SecRoleDefCreate)
                        ' Only an end is set, so every earlier create or modify entry in the log
                        ' is considered. ProcessAuditItem passes the reported entry's own time as
                        ' givendate.
                        SPAuditQuery.SetRangeEnd(givendate)
                        SPAuditEntryCollection = audit.GetEntries(SPAuditQuery)
                        If SPAuditEntryCollection.Count > 0 Then
                            Dim doc As XmlDocument = New XmlDocument()

                            Dim initialPermLevelID As String = ""

                            Dim tempentry As SPAuditEntry
                            Dim newPermLvl As SPRoleDefinition

                            Dim matchfound() As DataRow

                            For Each tempentry In (SPAuditEntryCollection)
                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                    Return oldPermLevelInfo
                                End If
                                If tempentry.EventData IsNot Nothing Then
                                    Err.Clear()
                                    doc.LoadXml("<xml>" + tempentry.EventData + "</xml>")
                                    ' Entries for other ids are parsed and passed over; only those
                                    ' whose id equals givenRoleID touch the table.
                                    initialPermLevelID = doc.ChildNodes(0)("id").InnerText
                                    If initialPermLevelID = givenRoleID Then
                                        matchfound = oldPermLevelInfo.Select("PermissionLevelID='" + initialPermLevelID + "'")
                                        If tempentry.Event.ToString <> "SecRoleDefDelete" Then
                                            Dim _newPermlvl As String = doc.ChildNodes(0)("name").InnerText
                                            newPermLvl = New SPRoleDefinition()
                                            newPermLvl.BasePermissions = doc.ChildNodes(0)("perm").InnerText

                                            ' A later matching entry overwrites the existing row's
                                            ' permissions and name in place. The row therefore
                                            ' ends holding the values of the last matching entry
                                            ' in the collection's order.
                                            If matchfound IsNot Nothing And matchfound.Length > 0 Then
                                                Dim currRow As DataRow = matchfound(0)
                                                currRow("PermissionLevelID") = initialPermLevelID
                                                currRow("OldBasePermissions") = newPermLvl.BasePermissions.ToString
                                                currRow("PermissionLevel") = _newPermlvl
                                                oldPermLevelInfo.Rows.Add(currRow)
                                            Else
                                                Dim dr As DataRow = oldPermLevelInfo.NewRow
                                                dr("PermissionLevelID") = initialPermLevelID
                                                dr("OldBasePermissions") = newPermLvl.BasePermissions.ToString
                                                dr("PermissionLevel") = _newPermlvl
                                                oldPermLevelInfo.Rows.Add(dr)
                                                If dr IsNot Nothing Then
                                                    dr = Nothing
                                                End If
                                            End If
                                            newPermLvl = Nothing
                                        End If
                                    End If
                                End If
                            Next
                            ' Both outcomes return the same table, and the caller runs its own
                            ' Select for givenRoleID on it.
                            Dim FoundPermDefInfo() As DataRow = oldPermLevelInfo.Select("PermissionLevelID='" + givenRoleID + "'")
                            If FoundPermDefInfo IsNot Nothing And FoundPermDefInfo.Length > 0 Then
                                Return oldPermLevelInfo
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return oldPermLevelInfo
    End Function
End Class
