Imports Microsoft.SharePoint
Imports System.Data.SqlClient

''' <summary>
''' Reports visible lists that break permission inheritance, with one row per role assignment and
''' all of its permission levels joined into one column.
''' </summary>
Public Class ListsWithUniquePermissionsDataCollector
    Implements ICollectReport
#Region "Declaration Area"
    ''' <summary>
    ''' Supplies the connection string, job ID, cancellation check, URL and report log writer used
    ''' throughout, and gets its Category set to "Site" by the constructor.
    ''' </summary>
    Private _manager As IReportManager
    Private _dtUniquePermission As New DataTable
    Private _adapterUniquePermission As New SqlDataAdapter
    Private _sqlconnection As SqlConnection
    Private objCommonFunctions As New CommonFunctions
#End Region
#Region "Constructor"
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "Site"
        _sqlconnection = New SqlConnection(_manager.ConnectionString)
        _dtUniquePermission = New DataTable
        ' Selecting every column of ReportListsWithUniquePermissions gives the adapter the table's
        ' schema, so rows made by NewRow have the positional columns and the named JobID column
        ' that the writers below fill.
        _adapterUniquePermission = New SqlDataAdapter("Select * from ReportListsWithUniquePermissions", _manager.ConnectionString)
        ' The command builder derives an INSERT from the select, which is the only command the
        ' Update calls here need, because every row they send is newly added.
        Dim _builderUniquePermission As New SqlCommandBuilder(_adapterUniquePermission)
        _adapterUniquePermission.InsertCommand = _builderUniquePermission.GetInsertCommand
        ' Fill loads the table's existing rows as Unchanged, so the first Update inserts only the
        ' newly added row, and the Rows.Clear after it drops the loaded rows too, leaving just the
        ' schema.
        _adapterUniquePermission.Fill(_dtUniquePermission)
    End Sub
#End Region
#Region "Collect Report Data"
    ''' <summary>
    ''' Only web is used; each of its lists is passed on in turn, and the list, listItem and
    ''' webApplication arguments are ignored.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            For Each list_ As SPList In web.Lists
                ' Rows are saved as soon as each is built, so stopping here keeps everything
                ' written for earlier lists.
                If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
                WriteListUniquePermissionBasedonScope(web, list_)
            Next
        Catch ex As Exception
            ' An exception here ends the walk over the remaining lists and is logged to both the
            ' error log and the job's report log.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListsWithUniquePermissionsDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
        End Try

    End Sub
#End Region
#Region "Private Methods"
    ''' <summary>
    ''' Writes rows straight to the database for one list; non-hidden lists with unique role
    ''' assignments are the only ones that produce rows.
    ''' </summary>
    Private Sub WriteListUniquePermissionBasedonScope(ByVal web As SPWeb, ByVal _list As SPList)
        Try
            If _list.Hidden = False Then
                ' Lists that inherit their permissions are skipped.
                If _list.HasUniqueRoleAssignments = True Then
                    Dim _roleAssignment As SPRoleAssignmentCollection = _list.RoleAssignments
                    If _roleAssignment.Count > 0 Then
                        For Each _permission As SPRoleAssignment In _roleAssignment
                            ' Exit Sub leaves only this list; the caller's loop then sees the same
                            ' cancel request before the next list and stops as well.
                            If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
                            Try
                                Dim loginName As String = String.Empty
                                ' For a login name containing "|", only the second segment is
                                ' kept. For example, "a|b|c" gives "b".
                                If _permission.Member.LoginName.Contains("|") Then
                                    loginName = Split(_permission.Member.LoginName, "|")(1)
                                Else
                                    loginName = _permission.Member.LoginName
                                End If
                                Dim rolebinface As SPRoleDefinitionBindingCollection = _permission.RoleDefinitionBindings
                                Dim permissionLevels As String = ""
                                For Each roleDefiniface As SPRoleDefinition In rolebinface
                                    ' Names are joined with a trailing separator. For example,
                                    ' Read and Contribute give "Read, Contribute, ", and Remove
                                    ' below trims the last two characters to "Read, Contribute".
                                    permissionLevels += roleDefiniface.Name + ", "
                                Next
                                ' An assignment with no bindings writes no row.
                                If Not String.IsNullOrEmpty(permissionLevels) Then
                                    ' Runs only when at least one name was added, so the string
                                    ' holds at least ", " and Length - 2 never goes negative.
                                    permissionLevels = permissionLevels.Remove(permissionLevels.Length - 2)
                                    Dim dataRowUniquePermission As DataRow = _dtUniquePermission.NewRow
                                    ' Columns 1 to 5 are set by position, so this depends on the
                                    ' column order of ReportListsWithUniquePermissions.
                                    dataRowUniquePermission(1) = web.Url & "/" & _list.RootFolder.Url
                                    dataRowUniquePermission(2) = _list.Title
                                    dataRowUniquePermission(3) = loginName
                                    dataRowUniquePermission(4) = _permission.Member.Name
                                    dataRowUniquePermission(5) = permissionLevels
                                    ' JobID is set by name, unlike the positional columns, and
                                    ' ties each row to the current report run.
                                    dataRowUniquePermission("JobID") = _manager.JobID
                                    _dtUniquePermission.Rows.Add(dataRowUniquePermission)
                                    ' Update sends one INSERT for the single Added row, and
                                    ' clearing right after keeps the table holding at most one
                                    ' pending row per call.
                                    _adapterUniquePermission.Update(_dtUniquePermission)
                                    _dtUniquePermission.Rows.Clear()
                                End If
                            Catch ex As Exception
                                ' If Update failed, the row stays in the Added state; clearing it
                                ' here stops the next assignment's Update from trying to insert it
                                ' again.
                                _dtUniquePermission.Rows.Clear()
                                ' A failure on one assignment is logged, and the loop continues
                                ' with the next assignment.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListsWithUniquePermissionsDataCollector", "WriteListUniquePermissionBasedonScope()", New String() {ex.Message})
                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
                            End Try
                        Next
                    Else
                        ' A list with unique permissions but no assignments still gets one row
                        ' with empty member columns. Column 5 stays null.
                        Dim dataRowUniquePermission As DataRow = _dtUniquePermission.NewRow
                        ' Uses the same URL and title format as the per-assignment rows, so both
                        ' kinds of row can be grouped by list.
                        dataRowUniquePermission(1) = web.Url & "/" & _list.RootFolder.Url
                        dataRowUniquePermission(2) = _list.Title
                        dataRowUniquePermission(3) = ""
                        dataRowUniquePermission(4) = ""
                        dataRowUniquePermission("JobID") = _manager.JobID
                        _dtUniquePermission.Rows.Add(dataRowUniquePermission)
                        ' This row is written and cleared the same way as the per-assignment rows.
                        _adapterUniquePermission.Update(_dtUniquePermission)
                        _dtUniquePermission.Rows.Clear()
                    End If
                End If
            End If
        Catch ex As Exception
            ' Catches failures outside the per-assignment handler, such as reading the list's
            ' properties or role assignments, clears any pending row, and logs the list's
            ' server-relative URL alongside the web URL.
            _dtUniquePermission.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListsWithUniquePermissionsDataCollector", "WriteListUniquePermissionBasedonScope()", New String() {web.Url, _list.RootFolder.ServerRelativeUrl, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region
End Class
