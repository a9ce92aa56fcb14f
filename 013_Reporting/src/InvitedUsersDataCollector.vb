' Builds a per-web report of which SharePoint groups and users hold which permission levels on a
' web, writing one row to the ReportInvitedUsersFeatureStatus table for each pairing of a
' principal with a role definition. The constructor builds a data adapter whose insert command is
' derived from that table, and fills a DataTable that gives every row its columns.
' CollectReportData handles the web's groups first, then its users, and passes each matching role
' definition to AddSiteInvitedUsersFeatureStatusToDatatable. That method adds two Yes/No feature
' flags, inserts the row at once and empties the table again. The manager's cancel check is
' repeated at every loop level, and any exception is written both to the error log and to the
' manager's report log.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService.Logging

Public Class InvitedUsersDataCollector
    Implements ICollectReport

    Private manager As IReportManager
    ''' <summary>
    ''' Kept empty between rows, so each adapter Update sends only the one row just added.
    ''' </summary>
    Private objInvitedUsersDatatable As New DataTable
    Private obj_ReportInvitedUsersDataAdapter As New SqlDataAdapter
    Dim objCommonFunctions As New CommonFunctions
    Public Sub New(manager As IReportManager)
        Me.manager = manager
        ' Construction also sets the manager's category to "Site".
        manager.Category = "Site"
        Dim mSQLConnection As New System.Data.SqlClient.SqlConnection(manager.ConnectionString)
        objInvitedUsersDatatable = New DataTable

        obj_ReportInvitedUsersDataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportInvitedUsersFeatureStatus", manager.ConnectionString)
        Dim sqlcmdbulider = New SqlClient.SqlCommandBuilder(obj_ReportInvitedUsersDataAdapter)
        ' The command builder derives the INSERT from the SELECT's single table; no update or
        ' delete commands are set up.
        obj_ReportInvitedUsersDataAdapter.InsertCommand = sqlcmdbulider.GetInsertCommand
        ' Fill supplies the column schema used by the row fields later on. It also loads existing
        ' rows as Unchanged, so Update never re-inserts them, and the first Rows.Clear drops them.
        obj_ReportInvitedUsersDataAdapter.Fill(objInvitedUsersDatatable)
    End Sub
    ''' <summary>
    ''' Only the web argument is used. Nothing is collected when it is Nothing or when its URL fails
    ''' IsValidURL.
    ''' </summary>
    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData

        Try
            If manager.IsCancelRequested(manager.JobID) Then Return
            If Not web Is Nothing Then

                If CommonFunctions.IsValidURL(web.Url) Then
                    Dim _Web As SPWeb = web

                    If manager.IsCancelRequested(manager.JobID) Then Return
                    Dim UserRoleName As String = ""
                    Dim UserLoginName As String = ""
                    Dim SPUsers As SPUserCollection
                    Dim UserAccountType As String = ""

                    ' Every group row gets this fixed account type, whatever kind of members the
                    ' group holds.
                    UserAccountType = "SharePoint group"
                    Dim grps As SPGroupCollection = _Web.Groups
                    If grps IsNot Nothing AndAlso grps.Count > 0 Then
                        ' Each group is matched against all of the web's role assignments, with
                        ' one row per role definition bound. For example, a group bound to
                        ' Contribute and Read gives two rows.
                        For Each grp As SPGroup In grps
                            If manager.IsCancelRequested(manager.JobID) Then Return
                            Dim ra As SPRoleAssignmentCollection = _Web.RoleAssignments
                            For Each role As SPRoleAssignment In ra
                                If manager.IsCancelRequested(manager.JobID) Then Return
                                ' This group match is case-sensitive, unlike the user matches
                                ' below, which lowercase both sides.
                                If grp.Name.ToString = role.Member.ToString Then
                                    Dim roles As SPRoleDefinitionBindingCollection = role.RoleDefinitionBindings
                                    For Each roled As SPRoleDefinition In roles
                                        If manager.IsCancelRequested(manager.JobID) Then Return
                                        UserRoleName = ""

                                        UserRoleName = roled.Name.ToString

                                        AddSiteInvitedUsersFeatureStatusToDatatable(_Web, "", UserAccountType, UserRoleName, grp)

                                    Next
                                    roles = Nothing
                                End If
                            Next
                            ra = Nothing
                        Next
                    End If
                    grps = Nothing
                    ' Users pass next. Only users who are themselves members of a role assignment
                    ' produce rows; rights gained through a group are reported under the group
                    ' only.
                    SPUsers = _Web.Users
                    UserRoleName = ""
                    If manager.IsCancelRequested(manager.JobID) Then Return
                    If SPUsers IsNot Nothing AndAlso SPUsers.Count > 0 Then
                        For Each su As SPUser In SPUsers
                            If manager.IsCancelRequested(manager.JobID) Then Return
                            Dim AccountDomainName As New List(Of String)
                            ' GetAccountType returns the account type and also fills
                            ' AccountDomainName, which decides the branch below.
                            UserAccountType = objCommonFunctions.GetAccountType(su, manager.ADServerName, AccountDomainName)
                            UserLoginName = su.LoginName
                            If AccountDomainName.Count = 0 Then
                                Dim ra As SPRoleAssignmentCollection = _Web.RoleAssignments
                                For Each role As SPRoleAssignment In ra
                                    If manager.IsCancelRequested(manager.JobID) Then Return
                                    If LCase(su.LoginName.ToString) = LCase(role.Member.ToString) Then
                                        Dim roles As SPRoleDefinitionBindingCollection = role.RoleDefinitionBindings
                                        For Each roled As SPRoleDefinition In roles
                                            If manager.IsCancelRequested(manager.JobID) Then Return
                                            UserRoleName = ""

                                            UserRoleName = roled.Name
                                            ' Passing Nothing for the group together with True
                                            ' makes the row use the user's display name and login
                                            ' name.
                                            AddSiteInvitedUsersFeatureStatusToDatatable(_Web, su.Name, UserAccountType, UserRoleName, Nothing, UserLoginName, True)

                                        Next
                                        roles = Nothing
                                    End If
                                Next
                                ra = Nothing
                            Else
                                ' This branch does the same matching as the empty-list branch.
                                ' Because of the Exit For below, it runs only once however many
                                ' domain names were returned, so a user with two domain entries
                                ' still gets one set of rows.
                                For Each AccDom As String In AccountDomainName
                                    If manager.IsCancelRequested(manager.JobID) Then Return
                                    Dim ra As SPRoleAssignmentCollection = _Web.RoleAssignments
                                    For Each role As SPRoleAssignment In ra
                                        If manager.IsCancelRequested(manager.JobID) Then Return
                                        If LCase(su.LoginName.ToString) = LCase(role.Member.ToString) Then
                                            Dim roles As SPRoleDefinitionBindingCollection = role.RoleDefinitionBindings
                                            For Each roled As SPRoleDefinition In roles
                                                If manager.IsCancelRequested(manager.JobID) Then Return
                                                UserRoleName = ""

                                                UserRoleName = roled.Name
                                                AddSiteInvitedUsersFeatureStatusToDatatable(_Web, su.Name, UserAccountType, UserRoleName, Nothing, UserLoginName, True)

                                            Next
                                            roles = Nothing
                                        End If
                                    Next
                                    ra = Nothing
                                    Exit For
                                Next
                                AccountDomainName = Nothing
                            End If
                        Next
                        SPUsers = Nothing
                    End If
                End If
            End If
        Catch ex As Exception
            ' The exception is swallowed after logging, so a failure partway through leaves this
            ' web's remaining groups and users unreported.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InvitedUsersDataCollector", "CollectReportData()", web.Url, ex.Message)
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
        End Try
    End Sub


#Region "For Invited Users feature status "
    'SiteInvitedUsersFeatureStatus 
    Private Sub AddSiteInvitedUsersFeatureStatusToDatatable(_WebDetails As SPWeb, UserDisplayName As String, UserAccountType As String, _
    UserRoleName As String, grp As SPGroup, Optional UserLoginName As String = "", Optional UserAsAssignedPermissions As Boolean = False)
        ' Each call makes one database insert, so a web with many principals and roles makes many
        ' round trips.
        Try
            If manager.IsCancelRequested(manager.JobID) Then Return
            Dim dr As DataRow = objInvitedUsersDatatable.NewRow()
            dr("web_URL") = _WebDetails.Url
            dr("web_Title") = _WebDetails.Title

            ' When this flag is False the row is a group row. In that case grp must not be
            ' Nothing, and its name fills both account fields.
            If UserAsAssignedPermissions Then
                dr("account_Display_Name") = UserDisplayName
                dr("account_Name") = UserLoginName
            Else
                dr("account_Display_Name") = grp.Name
                dr("account_Name") = grp.Name
            End If

            dr("account_Type") = UserAccountType
            dr("permission_Levels") = UserRoleName

            dr("JobID") = manager.JobID
            ' Two fixed feature IDs. The second is checked among the site collection's features
            ' and the first among the web's own features.
            Dim CentralAdminconstFeature1 = New Guid("0806D127-06E6-447a-980E-2E90B03101B8")
            Dim CentralAdminconstFeature2 = New Guid("8581A8A7-CF16-4770-AC54-260265DDB0B2")
            ' The site-collection flag can be Yes only on the root web. Subwebs always record No,
            ' even when the collection has the feature active.
            If _WebDetails.IsRootWeb Then
                Dim _Site As SPSite = _WebDetails.Site
                    If _Site.Features.Count > 0 Then
                        ' The feature collection's Guid indexer returns Nothing when that feature
                        ' is not activated, which gives the No result.
                        If _Site.Features(CentralAdminconstFeature2) IsNot Nothing Then
                            dr("enterprise_Site_Collection_Features") = "Yes"
                        Else
                            dr("enterprise_Site_Collection_Features") = "No"
                        End If
                    Else
                        dr("enterprise_Site_Collection_Features") = "No"
                    End If
            Else
                dr("enterprise_Site_Collection_Features") = "No"
            End If

            If _WebDetails.Features.Count > 0 Then
                If _WebDetails.Features(CentralAdminconstFeature1) IsNot Nothing Then
                    dr("enterprise_Site_Features") = "Yes"
                Else
                    dr("enterprise_Site_Features") = "No"
                End If
            Else
                dr("enterprise_Site_Features") = "No"
            End If
            CentralAdminconstFeature1 = Nothing
            CentralAdminconstFeature2 = Nothing

            objInvitedUsersDatatable.Rows.Add(dr)
            If dr IsNot Nothing Then
                dr = Nothing
            End If
            ' Only the newly added row is in the Added state, so this sends exactly one INSERT.
            obj_ReportInvitedUsersDataAdapter.Update(objInvitedUsersDatatable)

            ' Clear removes rows without marking them Deleted, so no delete is ever sent, and the
            ' table is empty for the next call.
            objInvitedUsersDatatable.Rows.Clear()
        Catch ex As Exception
            ' Clearing on failure as well stops a row that failed to insert from being sent again
            ' by the next call's Update.
            objInvitedUsersDatatable.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InvitedUsersDataCollector", "AddSiteInvitedUsersFeatureStatusToDatatable()", _WebDetails.Url, ex.Message)
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
        End Try
    End Sub
#End Region
End Class
