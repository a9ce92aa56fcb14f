' Records who holds which permission level on one SharePoint list by writing rows into the
' ReportListPermissions SQL table. The constructor builds a data adapter whose insert command
' comes from a command builder and fills a DataTable that supplies the columns for new rows.
' CollectReportData passes the web and list to the private writer. The writer walks each role
' assignment and each role definition bound to it, producing one row per member and permission
' level, or one per group user when the member is a SharePoint group. Each row is inserted through
' Update and the table cleared straight after, and cancellation is polled inside every loop.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient

Public Class ListPermissionsDataCollector
    Implements ICollectReport
#Region "Variables"
    ''' <summary>
    ''' Supplies the connection string, job id, cancel check, AD server name and the job's report
    ''' log; its Category is set to "List" when the collector is built.
    ''' </summary>
    Private _manager As IReportManager
    ''' <summary>
    ''' Holds the table's columns for NewRow and serves as a staging buffer that is emptied after
    ''' every insert.
    ''' </summary>
    Private _dtListRoleAssignments As New DataTable
    Private _adapterListRoleAssignments As New SqlDataAdapter
    Private _sqlconnection As SqlConnection
    ''' <summary>
    ''' Used only for the Active Directory lookup of non-group members.
    ''' </summary>
    Private objCommonFunctions As New CommonFunctions
#End Region
#Region "Constructor"
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        _sqlconnection = New SqlConnection(_manager.ConnectionString)
        _dtListRoleAssignments = New DataTable
        ' The select gives the command builder the table and column names it needs to generate the
        ' insert command.
        _adapterListRoleAssignments = New SqlDataAdapter("Select * from ReportListPermissions", _manager.ConnectionString)
        Dim _builderListRoleAssignments As New SqlCommandBuilder(_adapterListRoleAssignments)
        ' Only inserts are configured, since Update only ever sees newly added rows here.
        _adapterListRoleAssignments.InsertCommand = _builderListRoleAssignments.GetInsertCommand
        ' Fill loads the schema along with any existing rows; those rows are Unchanged, so Update
        ' does not send them, and the first Rows.Clear drops them from memory.
        _adapterListRoleAssignments.Fill(_dtListRoleAssignments)
    End Sub
#End Region
    ''' <summary>
    ''' Only web and list are used; if list is Nothing, the first access to it in the writer throws,
    ''' and the writer's outer catch logs it.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
            WriteListRoleAssignmentsReportInfoIntoDB(web, list)
        Catch ex As Exception
            ' Failures go to both the error log and the job's report log and are not rethrown, so
            ' the caller goes on with the next web or list.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListPermissionsDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
#Region "Private methods"
    ''' <summary>
    ''' Errors are caught at three levels (per role definition, per role assignment, whole list), so
    ''' a failing entry skips only its own rows and the loops continue.
    ''' </summary>
    Private Sub WriteListRoleAssignmentsReportInfoIntoDB(ByVal web As SPWeb, ByVal _list As SPList, Optional ByRef hasConnectionLost As Boolean = False)
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
            Dim listUrl As String = ""
            Dim listBaseTemplate As String = ""
            Dim listname As String = ""
            Dim isADUser As Boolean = False
            ' Combined with the root folder URL on each row, e.g. a web URL ending in "/sites/a"
            ' plus "Lists/Tasks" gives ".../sites/a/Lists/Tasks".
            listUrl = web.Url
            Dim webName As String = web.Title
            Dim _listBaseTemplate As SPListTemplateType = _list.BaseTemplate
            ' Stores the enum member's name as text, such as "GenericList".
            listBaseTemplate = _listBaseTemplate.ToString
            listname = _list.Title
            Dim roleAssignments As SPRoleAssignmentCollection = _list.RoleAssignments
            For Each roleAssignment As SPRoleAssignment In roleAssignments
                Try
                    If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
                    Dim permissionLevels As String = ""
                    ' Each bound definition gets its own rows, so a user holding two levels yields
                    ' two rows.
                    Dim rolebinface As SPRoleDefinitionBindingCollection = roleAssignment.RoleDefinitionBindings
                    For Each roleDefiniface As SPRoleDefinition In rolebinface
                        Try
                            If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
                            Dim sharePointGroup As SPGroup = Nothing
                            If TypeOf roleAssignment.Member Is SPGroup Then
                                ' The group is looked up again by name in the parent web's Groups
                                ' to reach its Users, Owner and Description.
                                sharePointGroup = _list.ParentWeb.Groups(roleAssignment.Member.Name)
                            End If
                            If sharePointGroup IsNot Nothing Then
                                Dim spGrpUsers As SPUserCollection = sharePointGroup.Users
                                ' One row per group user: the group fills Groups_Or_Users and
                                ' Display_Name, and the user fills Group_Members. A group of three
                                ' users bound to two levels yields six rows.
                                For Each spGrpUser As SPUser In spGrpUsers
                                    If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
                                    If spGrpUser IsNot Nothing Then
                                        Dim dataRowListRoleAssignments As DataRow = _dtListRoleAssignments.NewRow()
                                        dataRowListRoleAssignments("List_URL") = listUrl & "/" & _list.RootFolder.Url
                                        dataRowListRoleAssignments("Base_Template") = listBaseTemplate
                                        dataRowListRoleAssignments("List_Name") = listname
                                        dataRowListRoleAssignments("Groups_Or_Users") = roleAssignment.Member.LoginName
                                        dataRowListRoleAssignments("Display_Name") = roleAssignment.Member.Name
                                        dataRowListRoleAssignments("Group_Owner") = sharePointGroup.Owner
                                        dataRowListRoleAssignments("Description") = sharePointGroup.Description
                                        dataRowListRoleAssignments("Group_Members") = spGrpUser.Name
                                        dataRowListRoleAssignments("Account_Type") = "SharePoint group"
                                        dataRowListRoleAssignments("JobID") = _manager.JobID
                                        permissionLevels = roleDefiniface.Name
                                        dataRowListRoleAssignments("Permission_Levels") = permissionLevels
                                        _dtListRoleAssignments.Rows.Add(dataRowListRoleAssignments)
                                        If dataRowListRoleAssignments IsNot Nothing Then
                                            dataRowListRoleAssignments = Nothing
                                        End If
                                        ' Update inserts the single Added row, and the Clear that
                                        ' follows keeps the next Update from sending it again.
                                        _adapterListRoleAssignments.Update(_dtListRoleAssignments)
                                        _dtListRoleAssignments.Rows.Clear()
                                        If _dtListRoleAssignments.Rows.Count >= 1000 Then
                                            hasConnectionLost = True
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListPermissionsDataCollector", "WriteListRoleAssignmentsReportInfoIntoDB()-Group", New String() {"SQL Connection Lost"})
                                            Exit Sub
                                        End If
                                    End If
                                Next
                                spGrpUsers = Nothing
                                sharePointGroup = Nothing
                            Else
                                ' A member that is not a SharePoint group, i.e. a user or an AD
                                ' group, gets a single row for this permission level.
                                Dim dataRowListRoleAssignments As DataRow = _dtListRoleAssignments.NewRow
                                dataRowListRoleAssignments("List_URL") = listUrl & "/" & _list.RootFolder.Url
                                dataRowListRoleAssignments("Base_Template") = listBaseTemplate
                                dataRowListRoleAssignments("List_Name") = listname
                                dataRowListRoleAssignments("Groups_Or_Users") = roleAssignment.Member.LoginName
                                dataRowListRoleAssignments("JobID") = _manager.JobID
                                Dim userAccount As String = roleAssignment.Member.Name
                                isADUser = False
                                Dim username As String = "", fullName As String = "", designation As String = "", company As String = ""
                                If isADUser = False Then
                                    ' Searches the web's users for a name matching the member,
                                    ' ignoring case, to find the account type and the SPUser that
                                    ' the AD lookup needs.
                                    Dim spUsers As SPUserCollection = _list.ParentWeb.Users
                                    For Each spUser As SPUser In spUsers
                                        If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
                                        If spUser.Name.ToString.ToLower = roleAssignment.Member.Name.ToString.ToLower Then
                                            If spUser.IsDomainGroup = True Then
                                                dataRowListRoleAssignments("Account_Type") = "AD group"
                                            Else
                                                dataRowListRoleAssignments("Account_Type") = "User"
                                            End If
                                            ' "System Account" skips the AD lookup, so username
                                            ' stays empty and the display name falls back to the
                                            ' SharePoint name.
                                            If roleAssignment.Member.Name.ToString <> "System Account" Then
                                                ' username, fullName, designation and company are
                                                ' read back after this call and fill the display
                                                ' name and the AD columns.
                                                objCommonFunctions.GetADUserDetails(spUser, _manager.ADServerName, username, fullName, designation, company, isADUser)

                                            End If
                                            If username = "" Then
                                                dataRowListRoleAssignments("Display_Name") = spUser.Name
                                                Exit For
                                            Else
                                                dataRowListRoleAssignments("Display_Name") = username
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    ' Written even when no user matched, in which case these
                                    ' columns get empty strings.
                                    dataRowListRoleAssignments("Full_Name") = fullName
                                    dataRowListRoleAssignments("Designation") = designation
                                    dataRowListRoleAssignments("Company_Name") = company

                                End If
                                ' Account_Type is set only when a web user matched; otherwise it
                                ' is still DBNull here and defaults to "User".
                                If IsDBNull(dataRowListRoleAssignments("Account_Type")) Then
                                    dataRowListRoleAssignments("Account_Type") = "User"
                                End If
                                permissionLevels = roleDefiniface.Name
                                dataRowListRoleAssignments("Permission_Levels") = permissionLevels
                                _dtListRoleAssignments.Rows.Add(dataRowListRoleAssignments)
                                If dataRowListRoleAssignments IsNot Nothing Then
                                    dataRowListRoleAssignments = Nothing
                                End If
                                _adapterListRoleAssignments.Update(_dtListRoleAssignments)
                                _dtListRoleAssignments.Rows.Clear()
                                If _dtListRoleAssignments.Rows.Count >= 1000 Then
                                    hasConnectionLost = True
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListPermissionsDataCollector", "WriteListRoleAssignmentsReportInfoIntoDB()", New String() {"SQL Connection Lost"})
                                    Exit Sub
                                End If
                            End If
                            permissionLevels = ""

                        Catch ex1 As Exception
                            ' If Update threw, its row is still in the table as Added; clearing it
                            ' keeps the next Update from trying to insert it again.
                            _dtListRoleAssignments.Rows.Clear()
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListPermissionsDataCollector", "WriteListRoleAssignmentsReportInfoIntoDB()", New String() {web.Url, ex1.Message})
                        End Try
                    Next
                    rolebinface = Nothing
                Catch ex1 As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListPermissionsDataCollector", "WriteListRoleAssignmentsReportInfoIntoDB()", New String() {web.Url, ex1.Message})
                End Try
            Next
            roleAssignments = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListPermissionsDataCollector", "WriteListRoleAssignmentsReportInfoIntoDB()", New String() {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
#End Region
End Class
