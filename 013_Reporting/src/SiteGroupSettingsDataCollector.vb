' Writes one row per group of a given web into ReportSiteGroupSettings, recording the group's
' membership settings and the permission levels bound to it on that web. CollectReportData checks
' for cancellation and hands the web to GetSiteGroupSettingsandUsersInfo. That method builds each
' row, inserts it with its own adapter Update and then clears the table. The constructor must run
' first, because it derives the INSERT command from a SELECT * on the table and fills rptDataTable
' to get its columns.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.WebControls
Imports Microsoft.SharePoint.Administration

Public Class SiteGroupSettingsDataCollector
    Implements ICollectReport

    Dim rptManager As IReportManager
    Dim rptDataTable As New DataTable
    Dim rptDataAdapter As New SqlClient.SqlDataAdapter

    Dim sqlconnection As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions
#Region "Constructor"

    Public Sub New(ByVal manager As IReportManager)
        rptManager = manager
        rptManager.Category = "Site"

        sqlconnection = New SqlClient.SqlConnection(rptManager.ConnectionString)
        rptDataTable = New DataTable
        ' The command builder derives an INSERT from the SELECT * column list, and Fill gives
        ' rptDataTable those columns so that NewRow matches the table.
        rptDataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportSiteGroupSettings", rptManager.ConnectionString)
        Dim sqlBuilder As New SqlClient.SqlCommandBuilder(rptDataAdapter)
        rptDataAdapter.InsertCommand = sqlBuilder.GetInsertCommand()
        rptDataAdapter.Fill(rptDataTable)
    End Sub

#End Region

#Region "CollectReportData"

    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If rptManager.IsCancelRequested(rptManager.JobID) Then
                Exit Sub
            End If
            GetSiteGroupSettingsandUsersInfo(web)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteGroupSettingsDataCollector", "CollectReportData()", web.Url.ToString, ex.Message)
            rptManager._reportLogWriter.WriteToLog(rptManager.JobID.ToString, rptManager.Url(), "", ex.Message)
        End Try
    End Sub

#End Region

#Region "GetSitegroupSettingsandUsersInfo"

    Private Sub GetSiteGroupSettingsandUsersInfo(ByVal web As SPWeb)
        Try

            ' A web that is Nothing, or whose URL fails CommonFunctions.IsValidURL, produces no
            ' rows.
            If Not web Is Nothing AndAlso CommonFunctions.IsValidURL(web.Url) Then
                Dim siteGroups As SPGroupCollection
                Dim siteGroup As SPGroup
                Dim assignments As SPRoleAssignmentCollection
                Dim assignment As SPRoleAssignment
                Dim roleDefinitions As SPRoleDefinitionBindingCollection
                Dim roleDefinition As SPRoleDefinition
                Dim permissionLevels As String = ""
                siteGroups = web.Groups
                For Each siteGroup In siteGroups
                    If rptManager.IsCancelRequested(rptManager.JobID) Then
                        Exit Sub
                    End If
                    Dim row As DataRow = rptDataTable.NewRow
                    row("Web_URL") = web.Url
                    row("Web_Title") = web.Title
                    row("Group_Name") = siteGroup.Name
                    ' Holds the inverse of HasUniqueRoleAssignments as text, so "True" means the web
                    ' inherits its role assignments.
                    row("Inherit_Permissions") = IIf(web.HasUniqueRoleAssignments = False, "True", "False")
                    ' These are stored as text: OnlyAllowMembersViewMembership True gives "Group
                    ' Members" and False gives "Everyone", while AllowMembersEditMembership False
                    ' gives "Group Owner" and True gives "Group Members".
                    row("View_Membership") = IIf(siteGroup.OnlyAllowMembersViewMembership = True, "Group Members", "Everyone")
                    row("Edit_Membership") = IIf(siteGroup.AllowMembersEditMembership = False, "Group Owner", "Group Members")
                    row("Join_Or_Leave_Group") = siteGroup.AllowRequestToJoinLeave
                    row("Auto_Accept") = siteGroup.AutoAcceptRequestToJoinLeave
                    row("JobID") = rptManager.JobID

                    ' Every role assignment on the web is scanned for each group, and a match
                    ' compares the group name with the member's string form.
                    assignments = web.RoleAssignments
                    For Each assignment In assignments
                        If rptManager.IsCancelRequested(rptManager.JobID) Then
                            Exit Sub
                        End If
                        If (siteGroup.Name.ToString = assignment.Member.ToString()) Then
                            roleDefinitions = assignment.RoleDefinitionBindings
                            For Each roleDefinition In roleDefinitions
                                ' Binding names are appended with a trailing ", ". For example,
                                ' Full Control and Read give "Full Control, Read, ", which is
                                ' trimmed below to "Full Control, Read".
                                permissionLevels = permissionLevels & roleDefinition.Name.ToString() & ", "
                            Next
                        End If
                    Next
                    assignments = Nothing
                    If permissionLevels.EndsWith(", ") Then
                        ' Mid is 1-based, so taking Len - 2 characters from position 1 drops the
                        ' final separator. A group with no matching assignment keeps an empty
                        ' string.
                        permissionLevels = Mid(permissionLevels, 1, Len(permissionLevels) - 2)
                    End If
                    row("Permission_Levels") = permissionLevels
                    rptDataTable.Rows.Add(row)
                    If Not (row Is Nothing) Then
                        row = Nothing
                    End If
                    ' Inserts just this row, then clears the table so the next group starts from
                    ' an empty buffer.
                    rptDataAdapter.Update(rptDataTable)
                    rptDataTable.Rows.Clear()
                    ' This reset is required because permissionLevels is declared outside the
                    ' group loop and would otherwise carry over the previous group's levels.
                    permissionLevels = ""
                Next
                siteGroups = Nothing
            End If
        Catch ex As Exception
            ' Clearing drops a row that failed to insert, so a later Update does not send it
            ' again.
            rptDataTable.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteGroupSettingsDataCollector", "WriteSiteGroupsandUsersInfoIntoDB()", web.Url.ToString, ex.Message)
            rptManager._reportLogWriter.WriteToLog(rptManager.JobID.ToString, rptManager.Url(), "", ex.Message)
        End Try
    End Sub
#End Region

End Class
