' Collects per-site permission rows from SharePoint and inserts them into the
' ReportSitePermissions table, one database round trip per row. The constructor fills a DataTable
' with that table's columns and builds an insert command from the same select. CollectReportData
' then walks the site's groups and users; for a site with its own assignments each row passes
' through AddSitePermissionsToDatatable, which builds it, sends it and clears it. A site that
' inherits permissions gets a single row naming the ancestor it inherits from instead. The job's
' cancel flag is checked before every loop step, so a cancelled job stops partway and keeps the
' rows already sent.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService.Logging
Imports Pelvera.Commons.Utils
Imports Pelvera.Common.I2CAD
Imports System.DirectoryServices

Public Class SitePermissionsDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Shared by every row-writing step: its Category is set to "Site" at construction, and its
    ''' JobID stamps each row.
    ''' </summary>
    Dim manager As IReportManager
    ''' <summary>
    ''' Working buffer whose columns come from the database table; after the first send it holds
    ''' only the row in flight.
    ''' </summary>
    Dim dt As DataTable = New DataTable
    Dim sqlDa As SqlDataAdapter = New SqlDataAdapter
    Dim sqlConn As SqlConnection
    Private objCommonFunctions As CommonFunctions = New CommonFunctions
    Sub New(ByVal manager As IReportManager)
        Me.manager = manager
        manager.Category = "Site"
        sqlConn = New SqlConnection(Me.manager.ConnectionString)
        dt = New DataTable
        ' The adapter opens and closes its own connection from the string for each Fill and
        ' Update, so no connection is held between sites.
        sqlDa = New SqlDataAdapter("Select * from " & "ReportSitePermissions", Me.manager.ConnectionString)
        ' The builder derives the INSERT from this single-table select's schema. Only an insert
        ' command is set, and rows are later removed with Rows.Clear rather than marked Deleted,
        ' so Update never needs a delete or update command.
        Dim cmdBuilder As SqlCommandBuilder = New SqlCommandBuilder(sqlDa)
        sqlDa.InsertCommand = cmdBuilder.GetInsertCommand()
        ' Fill gives dt the table's columns, so NewRow has Web_URL, JobID and the rest; existing
        ' rows come in as Unchanged, and Update does not insert them again.
        sqlDa.Fill(dt)
    End Sub

    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' Checked before any SharePoint access, so a job cancelled between sites costs no
            ' further reads.
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            Dim isBatchSizeExceeded As Boolean = False
            WriteSitePermissionsInfoIntoDB(web, isBatchSizeExceeded)
        Catch ex As Exception
            ' Logged to both the service error log, with the site URL, and the job's report log,
            ' and not rethrown, so the caller can go on to the next site.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePermissionsDataCollector", "CollectReportData()", {web.Url, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Chooses between two row shapes: a site with its own role assignments gets one row per group
    ''' or user and permission level, and an inheriting site gets one marker row.
    ''' </summary>
    Private Sub WriteSitePermissionsInfoIntoDB(web As Microsoft.SharePoint.SPWeb, Optional ByRef isBatchSizeExceeded As Boolean = False)
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            If Not web Is Nothing Then
                If CommonFunctions.IsValidURL(web.Url) Then
                    If web.HasUniqueRoleAssignments Then
                        Dim groups As SPGroupCollection

                        Dim group As SPGroup
                        Dim upm_users As SPUserCollection
                        Dim upm_user As SPUser
                        Dim upm_perms As SPRoleAssignmentCollection
                        Dim upm_perm As SPRoleAssignment
                        Dim perm_labels As SPRoleDefinitionBindingCollection
                        Dim perm_label As SPRoleDefinition
                        Dim permissionsLevels As String = ""
                        Dim accountType As String = ""
                        groups = web.Groups
                        accountType = "SharePoint group"
                        ' First pass covers SharePoint groups. For each user in a group, every
                        ' role assignment whose member string equals the group name adds one row
                        ' per bound permission level; for example, group Owners with 2 users bound
                        ' to Full Control and Design yields 4 rows.
                        For Each group In web.Groups
                            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                            upm_users = group.Users
                            ' A group with no users still gets its rows, with an empty login name,
                            ' so its permission levels are reported even when nobody is in it.
                            If Not upm_users Is Nothing And upm_users.Count > 0 Then
                                For Each upm_user In upm_users
                                    If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                    upm_perms = web.RoleAssignments
                                    For Each upm_perm In upm_perms
                                        If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                        ' Group names are compared case-sensitively here, unlike
                                        ' the user pass below, which lowercases both sides.
                                        If group.Name.ToString() = upm_perm.Member.ToString Then
                                            perm_labels = upm_perm.RoleDefinitionBindings
                                            For Each perm_label In perm_labels
                                                permissionsLevels = ""
                                                permissionsLevels = perm_label.Name.ToString
                                                ' Every row in this pass carries the group, so
                                                ' AddSitePermissionsToDatatable fills the group
                                                ' columns and puts the user's display name under
                                                ' Members.
                                                AddSitePermissionsToDatatable(web, upm_user.LoginName, accountType, permissionsLevels, group, isBatchSizeExceeded)
                                            Next
                                        End If
                                    Next
                                    upm_perms = Nothing
                                Next
                                upm_users = Nothing
                            Else
                                upm_perms = web.RoleAssignments
                                For Each upm_perm In upm_perms
                                    If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                    If group.Name.ToString() = upm_perm.Member.ToString Then
                                        perm_labels = upm_perm.RoleDefinitionBindings
                                        For Each perm_label In perm_labels
                                            permissionsLevels = ""
                                            permissionsLevels = perm_label.Name.ToString
                                            AddSitePermissionsToDatatable(web, "", accountType, permissionsLevels, group, isBatchSizeExceeded)
                                        Next
                                        perm_labels = Nothing
                                    End If
                                Next
                                upm_perms = Nothing
                            End If

                            upm_users = Nothing
                        Next
                        groups = Nothing
                        ' Second pass covers the site's users directly. GetAccountType returns the
                        ' account type and fills members; a non-empty list makes each entry its
                        ' own set of rows.
                        upm_users = web.Users
                        accountType = ""
                        For Each upm_user In upm_users
                            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                            Dim members As New List(Of String)
                            accountType = objCommonFunctions.GetAccountType(upm_user, manager.ADServerName, members)
                            ' With no members, one row is added per permission level of the role
                            ' assignment whose member matches the login name, ignoring case.
                            ' isUser True makes the user, not a group, the subject of the row.
                            If members.Count = 0 Then
                                upm_perms = web.RoleAssignments
                                For Each upm_perm In upm_perms
                                    If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                    If LCase(upm_user.LoginName.ToString) = LCase(upm_perm.Member.ToString) Then
                                        perm_labels = upm_perm.RoleDefinitionBindings
                                        For Each perm_label In perm_labels
                                            permissionsLevels = ""
                                            permissionsLevels = perm_label.Name
                                            AddSitePermissionsToDatatable(web, upm_user.LoginName, accountType, permissionsLevels, Nothing, isBatchSizeExceeded, True)
                                        Next
                                        perm_labels = Nothing
                                    End If
                                Next
                                upm_perms = Nothing
                            Else
                                ' Each member is repeated across all permission levels of the
                                ' user's matching assignment, so 3 members and 2 levels give 6
                                ' rows that differ only in the Members column.
                                Dim member As String
                                For Each member In members
                                    If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                    upm_perms = web.RoleAssignments
                                    For Each upm_perm In upm_perms
                                        If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                        If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                        If LCase(upm_user.LoginName.ToString) = LCase(upm_perm.Member.ToString) Then
                                            perm_labels = upm_perm.RoleDefinitionBindings
                                            For Each perm_label In perm_labels
                                                permissionsLevels = ""
                                                permissionsLevels = perm_label.Name
                                                AddSitePermissionsToDatatable(web, upm_user.LoginName, accountType, permissionsLevels, Nothing, isBatchSizeExceeded, True, member.ToString)
                                            Next
                                            perm_labels = Nothing
                                        End If
                                    Next
                                    upm_perms = Nothing
                                Next
                                members = Nothing
                            End If
                        Next
                        upm_users = Nothing
                    Else
                        ' Inheriting site: a single row with Unique "False" and the URL of the
                        ' first ancestor that has its own assignments, so the report shows where
                        ' the permissions come from.
                        Dim sReportDataRow As DataRow
                        sReportDataRow = dt.NewRow
                        sReportDataRow("Web_URL") = web.Url
                        sReportDataRow("Web_Title") = web.Title
                        sReportDataRow("Unique") = "False"
                        sReportDataRow("Unique_Ancestor") = web.FirstUniqueAncestorWeb.Url
                        sReportDataRow("JobID") = manager.JobID
                        dt.Rows.Add(sReportDataRow)
                        If Not sReportDataRow Is Nothing Then sReportDataRow = Nothing
                        ' The row is sent at once, as AddSitePermissionsToDatatable sends its rows.
                        Try
                            ' Clearing in Finally keeps a failed row from being sent again with
                            ' the next site's rows, since dt is reused across calls.
                            sqlDa.Update(dt)
                        Finally
                            dt.Rows.Clear()
                        End Try
                        If dt.Rows.Count >= 1000 Then
                            isBatchSizeExceeded = True
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePermissionsDataCollector", "WriteSitePermissionsInfoIntoDB()", {"SQL Connection Lost"})
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Logged and not rethrown, so an error mid-loop ends this site's collection after the
            ' rows already sent.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePermissionsDataCollector", "WriteSitePermissionsInfoIntoDB()", {web.Url, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
        isBatchSizeExceeded = False
    End Sub

    ''' <summary>
    ''' Builds one report row for a site with unique permissions and inserts it at once, so rows
    ''' reach the database in the order the loops above produce them.
    ''' </summary>
    Private Sub AddSitePermissionsToDatatable(ByVal web As SPWeb, ByVal LoginName As String, ByVal AccountType As String, ByVal permissionsLevels As String, ByVal group As SPGroup, ByRef isBatchSizeExceeded As Boolean, Optional isUser As Boolean = False, Optional member As String = "")
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            Dim rowSitePermissions As DataRow = dt.NewRow
            rowSitePermissions("Web_URL") = web.Url
            rowSitePermissions("Web_Title") = web.Title
            rowSitePermissions("Unique") = "True"
            ' Left empty because the site has its own assignments; only inheriting sites name an
            ' ancestor.
            rowSitePermissions("Unique_Ancestor") = ""
            rowSitePermissions("JobID") = manager.JobID
            Dim accountSPUser As SPUser = Nothing
            ' EnsureUser resolves the login to an SPUser to get its display name. An empty login
            ' means a group with no users, and the lookup is skipped.
            If LoginName <> "" Then
                Try
                    accountSPUser = web.EnsureUser(LoginName)

                Catch ex As Exception
                    ' When the lookup fails, accountSPUser stays Nothing. The Name read below then
                    ' throws, the outer handler logs it, and this row is not written.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePermissionsDataCollector", "AddSitePermissionsToDatatable()", {ex.Message})
                    manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                End Try
            End If
            ' User rows put the login in Groups_Or_Users and the passed member under Members; an
            ' empty login leaves Display_Name empty.
            If isUser Then
                rowSitePermissions("Groups_Or_Users") = LoginName
                rowSitePermissions("Members") = member
                If LoginName <> "" Then
                    rowSitePermissions("Display_Name") = accountSPUser.Name
                Else
                    rowSitePermissions("Display_Name") = LoginName
                End If
            Else
                ' Group rows name the group in both columns, add its description and owner, and
                ' put the resolved user's display name, or empty for a user-less group, under
                ' Members.
                rowSitePermissions("Display_Name") = group.Name
                rowSitePermissions("Groups_Or_Users") = group.Name

                rowSitePermissions("Description") = group.Description
                rowSitePermissions("Group_Owner") = group.Owner.ToString
                If LoginName <> "" Then
                    rowSitePermissions("Members") = accountSPUser.Name
                Else
                    rowSitePermissions("Members") = LoginName
                End If
            End If
            rowSitePermissions("Account_Type") = AccountType
            rowSitePermissions("Permission_Levels") = permissionsLevels

            dt.Rows.Add(rowSitePermissions)
            If Not rowSitePermissions Is Nothing Then rowSitePermissions = Nothing
            ' Each row is inserted as soon as it is built and cleared in Finally, so dt never
            ' carries a row into the next call, whether Update succeeded or threw.
            Try
                sqlDa.Update(dt)
            Finally
                dt.Rows.Clear()
            End Try
            '======Break Logic====
            If dt.Rows.Count >= 1000 Then
                isBatchSizeExceeded = True
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePermissionsDataCollector", "AddSitePermissionsToDatatable()", {"SQL Connection Lost"})
            End If
            '======Break Logic====
        Catch ex As Exception
            ' Logged and not rethrown, so one failed row does not stop the caller's loops.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePermissionsDataCollector", "AddSitePermissionsToDatatable1()", {ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
    End Sub

End Class
