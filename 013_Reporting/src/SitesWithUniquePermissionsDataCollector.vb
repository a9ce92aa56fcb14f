' Reports the role assignments of sites that have their own permissions, writing one row per
' assigned member into ReportSitesWithUniquePermissions. Each row holds the member's login,
' display name and a comma-joined list of its permission levels. Sites that inherit permissions
' produce no row, and a unique site with no assignments gets one row with empty member fields.
' Each row is inserted and cleared at once, and the cancel check runs before each assignment.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService.Logging
Imports Pelvera.Commons.Utils
Imports Microsoft.SharePoint.Taxonomy


Public Class SitesWithUniquePermissionsDataCollector
    Implements ICollectReport
    Dim manager As IReportManager
    Dim dt As DataTable = New DataTable
    Dim sqlDa As SqlDataAdapter = New SqlDataAdapter
    Dim sqlConn As SqlConnection
    Private objCommonFunctions As CommonFunctions = New CommonFunctions
    Sub New(ByVal manager As IReportManager)
        Me.manager = manager
        manager.Category = "Site"
        sqlConn = New SqlConnection(Me.manager.ConnectionString)
        dt = New DataTable
        ' The adapter manages its own connection for each call; the builder derives the insert
        ' from this single-table select, and Fill supplies the columns that NewRow uses.
        sqlDa = New SqlDataAdapter("Select * from" & " ReportSitesWithUniquePermissions", Me.manager.ConnectionString)
        Dim cmdBuilder As SqlCommandBuilder = New SqlCommandBuilder(sqlDa)
        sqlDa.InsertCommand = cmdBuilder.GetInsertCommand()
        sqlDa.Fill(dt)
    End Sub


    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            WriteSiteUniquePermissionBasedonScope(web)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitesWithUniquePermissionsDataCollector", "CollectReportData()", {web.Url, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
    End Sub

    Private Sub WriteSiteUniquePermissionBasedonScope(web As Microsoft.SharePoint.SPWeb)
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            If web.HasUniqueRoleAssignments Then
                Dim sp_RoleAssignments As SPRoleAssignmentCollection = web.RoleAssignments
                If sp_RoleAssignments.Count > 0 Then
                    Dim sp_roleassignment As SPRoleAssignment
                    For Each sp_roleassignment In sp_RoleAssignments
                        If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                        Try
                            Dim objMembers As String = String.Empty

                            ' Logins containing a pipe keep only the second segment: "a|b" becomes
                            ' "b", and "a|b|c" also gives "b".
                            If sp_roleassignment.Member.LoginName.Contains("|") Then
                                objMembers = Split(sp_roleassignment.Member.LoginName, "|")(1)
                            Else
                                objMembers = sp_roleassignment.Member.LoginName
                            End If

                            Dim sp_roleassignment_roleDefinition As SPRoleDefinitionBindingCollection = sp_roleassignment.RoleDefinitionBindings
                            Dim sp_rolename As String = ""
                            ' Level names are joined with a trailing separator, e.g. "Read, " then
                            ' "Read, Edit, "; the last two characters are cut below to give "Read,
                            ' Edit".
                            For Each sp_roleDefinition As SPRoleDefinition In sp_roleassignment_roleDefinition
                                sp_rolename += sp_roleDefinition.Name + ", "
                            Next
                            ' An assignment with no bound levels leaves the name empty and yields
                            ' no row.
                            If Not String.IsNullOrEmpty(sp_rolename) Then
                                sp_rolename = sp_rolename.Remove(sp_rolename.Length - 2)
                                Dim dRow As DataRow
                                dRow = dt.NewRow
                                ' Columns are filled by position: 1 URL, 2 title, 3 login, 4
                                ' display name, 5 levels. Reordering the table's columns shifts
                                ' where these land.
                                dRow(1) = web.Url
                                dRow(2) = web.Title
                                dRow(3) = objMembers
                                dRow(4) = sp_roleassignment.Member.Name
                                dRow(5) = sp_rolename
                                dRow("JobID") = manager.JobID
                                dt.Rows.Add(dRow)
                                sqlDa.Update(dt)
                                dt.Rows.Clear()
                            End If
                        Catch ex As Exception
                            ' This per-assignment handler clears the unsent row and logs the
                            ' error, then the loop continues with the next assignment.
                            dt.Rows.Clear()
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitesWithUniquePermissionsDataCollector", "WriteSiteUniquePermissionBasedonScope()", {"Error retrieving group collection", ex.Message})
                            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                        End Try
                    Next
                Else
                    ' A unique site with no assignments is still listed, with empty login and
                    ' display name and column 5 left unset.
                    Dim dRow As DataRow
                    dRow = dt.NewRow
                    dRow(1) = web.Url
                    dRow(2) = web.Title
                    dRow(3) = ""
                    dRow(4) = ""
                    dRow("JobID") = manager.JobID
                    dt.Rows.Add(dRow)
                    sqlDa.Update(dt)
                    dt.Rows.Clear()
                End If
            End If
        Catch ex As Exception
            ' Clearing here drops any row left from a failed Update, so the next site starts with
            ' an empty table.
            dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitesWithUniquePermissionsDataCollector", "WriteSiteUniquePermissionBasedonScope()", {web.Url, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
    End Sub
End Class
