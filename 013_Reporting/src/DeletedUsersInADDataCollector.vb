' Builds a report of where a set of login names still hold permissions in SharePoint, inserting
' one row per finding into ReportDeletedSiteDetails. At construction it loads the distinct login
' names recorded for the current job in ReportDeletedUsersInAD into a shared list, and it prepares
' a data adapter whose generated INSERT command writes rows. CollectReportData is then called for
' each web. For each name it finds the matching web user. Then, depending on the manager's scope
' flags, it checks the web's own role assignments, the user information list entry on the root
' web, each visible list's assignments and the assignments of items that break inheritance,
' recording direct grants and grants through groups the user belongs to. Each row is written at
' once with Update and the table is emptied, the job's cancel flag is polled inside the loops, and
' errors are logged to both the error log and the job's report log rather than thrown.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient

''' <summary>
''' Implements ICollectReport so the report manager can hand it each web; the shared name list and
''' the adapter are set up once by the constructor and reused by every later CollectReportData call.
''' </summary>
Public Class DeletedUsersInADDataCollector
    Implements ICollectReport

#Region "Declarations"

    ''' <summary>
    ''' Supplies the connection string, job ID, cancel check, scope flags and report log writer that
    ''' every method here relies on.
    ''' </summary>
    Private _reportIManager As IReportManager

    Private _dataTableD As New DataTable
    ''' <summary>
    ''' Replaced in CreateDataTableforDisabledUsers by an adapter over ReportDeletedSiteDetails; its
    ''' Update inserts whatever rows of dataTable are in the Added state.
    ''' </summary>
    Private _dataAdapterD As New SqlDataAdapter
    Private coneDocMgr As SqlConnection
    Dim DMS_CommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Takes the ReportDeletedSiteDetails schema from Fill; each finding is added as one row,
    ''' written by Update and then cleared, so the table holds at most one pending row at a time.
    ''' </summary>
    Private dataTable As New DataTable
    ''' <summary>
    ''' Shared by all instances, so each constructor call clears and refills the same list that
    ''' every collector iterates.
    ''' </summary>
    Public Shared listUserNames As New List(Of String)

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Order matters here: the manager must be stored before WriteSiteDetailsForAllADUsers, which
    ''' reads its connection string and job ID. That load must also finish before CollectReportData
    ''' runs, or the name list is empty and no rows are produced.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _reportIManager = manager
        _reportIManager.Category = "Site"

        coneDocMgr = New SqlConnection(_reportIManager.ConnectionString)
        _dataTableD = New DataTable
        listUserNames.Clear()
        WriteSiteDetailsForAllADUsers()

    End Sub


#End Region


#Region "Methods"
    ''' <summary>
    ''' Entry point for each web; only the web argument is used. Any exception from the walk is
    ''' logged with the web's URL instead of being passed back to the caller.
    ''' </summary>
    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements Reporting.ICollectReport.CollectReportData
        Try
            ' A cancelled job skips this web without touching SharePoint.
            If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return

            WriteWebUniquePermissionDetailsForDeletedIntoDB(web)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Walks every loaded login name against this web. The nested Try blocks keep one failing name,
    ''' assignment or list from stopping the rest, while a cancel check at any depth returns out of
    ''' the whole method.
    ''' </summary>
    Private Sub WriteWebUniquePermissionDetailsForDeletedIntoDB(ByVal web As Microsoft.SharePoint.SPWeb)
        Try
            If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return

            ' Fetched once and rescanned for each name, so the work grows with the number of names
            ' times the number of web users.
            Dim allUsers As SPUserCollection = web.AllUsers

            For Each listUserName As String In listUserNames

                Try
                    If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return

                    ' Stays Nothing when no web user matches, and the name is then skipped for
                    ' this web without writing a row.
                    Dim user As Microsoft.SharePoint.SPUser = Nothing
                    For Each SingleUser As Microsoft.SharePoint.SPUser In allUsers
                        If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return
                        ' Login names containing a pipe are compared on the segment after the
                        ' first pipe, so 'x|domain\name' matches 'DOMAIN\Name' ignoring case. The
                        ' first such match ends the scan.
                        If SingleUser.LoginName.Contains("|") Then
                            If Not String.Equals(SingleUser.LoginName.Split("|"c)(1), listUserName, StringComparison.InvariantCultureIgnoreCase) Then
                                Continue For
                            Else
                                user = SingleUser
                                Exit For
                            End If

                        Else

                            ' Plain login names are compared whole, and this branch does not leave
                            ' the loop, so a later matching user replaces an earlier one.
                            If String.Equals(SingleUser.LoginName, listUserName, StringComparison.InvariantCultureIgnoreCase) Then
                                user = SingleUser
                            Else
                                Continue For
                            End If


                        End If

                    Next


                    Try

                        If user IsNot Nothing Then


                            ' In site scope, only webs that break inheritance are examined, so a
                            ' grant inherited from a parent web produces no Site row here.
                            If _reportIManager.ADScope.Contains("ADSiteSearchScope") Then

                                If web.HasUniqueRoleAssignments Then
                                    'check web
                                    For Each assignment As Microsoft.SharePoint.SPRoleAssignment In web.RoleAssignments

                                        If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return
                                        Dim principal As Microsoft.SharePoint.SPPrincipal = assignment.Member
                                        Try
                                            If TypeOf principal Is SPUser Then

                                                ' A direct grant is one where the assignment's
                                                ' member is this user, matched by ID rather than by
                                                ' name.
                                                If principal.ID.Equals(user.ID) Then
                                                    Dim permissionLevels As String = ""
                                                    ' Columns are set by position: 1 is the URL, 2 the
                                                    ' title, 3 the object kind, 4 how the grant arrives
                                                    ' ('Given Directly' or the group name), 5 the
                                                    ' permission levels and 6 the login name as loaded.
                                                    ' JobID is set by name, and column 0 is left unset.
                                                    Dim row As DataRow = dataTable.NewRow
                                                    row(1) = web.Url
                                                    row(2) = web.Title
                                                    row(3) = "Site"
                                                    row(4) = "Given Directly"
                                                    row(6) = listUserName

                                                    row("JobID") = _reportIManager.JobID


                                                    Dim RolesList As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings

                                                    For Each role As SPRoleDefinition In RolesList
                                                        permissionLevels = permissionLevels + role.Name + ", "
                                                    Next
                                                    ' Each role name is appended with ', ' and the last
                                                    ' two characters are then removed, so roles Full
                                                    ' Control and Read give 'Full Control, Read, ' and
                                                    ' then 'Full Control, Read'. With no bindings the
                                                    ' string is empty, Remove receives -2 and throws,
                                                    ' and the catch below logs it.
                                                    permissionLevels = permissionLevels.Remove(permissionLevels.Length - 2)
                                                    row(5) = permissionLevels
                                                    dataTable.Rows.Add(row)
                                                    Try
                                                        ' Update inserts only rows in the Added state, so
                                                        ' just the new row is written; rows loaded earlier
                                                        ' by Fill are Unchanged and are not sent.
                                                        _dataAdapterD.Update(dataTable)
                                                    Finally
                                                        ' Clearing in Finally empties the table even when
                                                        ' the insert fails, so a failed row is not carried
                                                        ' into the next Update.
                                                        dataTable.Rows.Clear()
                                                    End Try
                                                End If
                                            ElseIf TypeOf principal Is SPGroup Then
                                                'Check if name matches to a user

                                                For Each userGroup As SPGroup In user.Groups
                                                    If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return
                                                    Try

                                                        ' For a group grant, the assignment is reported when
                                                        ' the group's ID matches one of the groups the user
                                                        ' belongs to, and the group name goes into column 4.
                                                        If userGroup.ID.Equals(principal.ID) Then
                                                            Dim permissionLevels As String = ""
                                                            Dim row As DataRow = dataTable.NewRow
                                                            row(1) = web.Url
                                                            row(2) = web.Title
                                                            row(3) = "Site"
                                                            row(4) = principal.Name
                                                            row(6) = listUserName
                                                            row("JobID") = _reportIManager.JobID

                                                            Dim RolesList As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings

                                                            For Each role As SPRoleDefinition In RolesList
                                                                permissionLevels = permissionLevels + role.Name + ", "
                                                            Next
                                                            permissionLevels = permissionLevels.Remove(permissionLevels.Length - 2)
                                                            row(5) = permissionLevels
                                                            dataTable.Rows.Add(row)
                                                            Try
                                                                _dataAdapterD.Update(dataTable)
                                                            Finally
                                                                dataTable.Rows.Clear()
                                                            End Try
                                                        End If
                                                    Catch ex As Exception
                                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDeletedIntoDB()", "User groups", ex.Message)
                                                        _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                                                    End Try
                                                Next

                                            End If

                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDeletedIntoDB()", "roleassigments", ex.Message)
                                            _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)

                                        End Try
                                    Next

                                End If

                            End If

                            ' List and item scopes share the walk over the web's lists;
                            ' WriteADDeletedUserListDetails checks the scope flags again to decide
                            ' which checks run for each list.
                            If _reportIManager.ADScope.Contains("ADListSearchScope") Or _reportIManager.ADScope.Contains("ADListItemSearchScope") Then

                                If _reportIManager.ADScope.Contains("ADListSearchScope") Then

                                    ' The user information list belongs to the site collection, so
                                    ' checking it only on the root web gives one User Information
                                    ' row per site collection rather than one per web.
                                    If web.IsRootWeb Then
                                        ' The user's ID is used as the item ID. This lookup sits
                                        ' outside the inner Try, so a failed lookup is caught by
                                        ' the outer handler that logs the user name.
                                        Dim listItem2 As SPListItem = web.SiteUserInfoList.GetItemById(user.ID)
                                        Try
                                            If listItem2 IsNot Nothing Then
                                                Dim row As DataRow = dataTable.NewRow
                                                ' Columns 4 and 5 are empty because this row records
                                                ' the user's profile entry, not a permission.
                                                row(1) = web.Url & "/" & listItem2.Url
                                                row(2) = listItem2.Name
                                                row(3) = "User Information"
                                                row(4) = ""
                                                row(5) = ""
                                                row(6) = listUserName
                                                row("JobID") = _reportIManager.JobID
                                                dataTable.Rows.Add(row)
                                                Try
                                                    _dataAdapterD.Update(dataTable)
                                                Finally
                                                    dataTable.Rows.Clear()
                                                End Try
                                            End If
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDeletedIntoDB()", "listItem", listItem2.Name, ex.Message)
                                            _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                                        End Try
                                    End If
                                End If

                                'check lists

                                Dim childlists As SPListCollection = web.Lists


                                For Each childList As SPList In childlists

                                    Try

                                        If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return

                                        ' Hidden lists are skipped. Each visible list is passed
                                        ' along with the matched user, so the list method does not
                                        ' search for the user again.
                                        If Not childList.Hidden Then

                                            WriteADDeletedUserListDetails(web, childList, listUserName, user)

                                        End If

                                    Catch ex As Exception
                                        ' Logs the list title so a failure can be traced to one
                                        ' list while the loop continues with the next.
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDeletedIntoDB()", "childList", childList.Title, ex.Message)
                                        _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                                    End Try
                                Next

                            End If

                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDeletedIntoDB()", "userID", user.Name, ex.Message)
                        _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                    End Try

                Catch ex As Exception
                    ' Catches errors from the user scan itself, logs the name being matched, and
                    ' continues with the next name.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDeletedIntoDB()", "listUserName", listUserName, ex.Message)
                    _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                End Try
            Next


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDeletedIntoDB()", ex.Message)
            _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Reports one user's grants on one list and, when item scope is set, on the items of that
    ''' list. The caller has already matched the user and skipped hidden lists.
    ''' </summary>
    Private Sub WriteADDeletedUserListDetails(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As SPList, ByVal listUserName As String, ByVal user As SPUser)

        ' Server-relative root folder URL of the list, appended to the web URL to form column 1 of
        ' the List rows.
        Dim strURLWeb As String = list.RootFolder.Url
        Dim allUsers As SPUserCollection = web.AllUsers

        Try
            'check list
            Dim spQry As SPQuery = New SPQuery()
            ' The query is built before the scope checks but is used only for items. RecursiveAll
            ' returns items inside folders as well as the folders themselves.
            spQry.ViewAttributes = "Scope=""RecursiveAll"""
            spQry.Query = "<OrderBy><FieldRef Name=""ID""/></OrderBy>"
            ' Results are ordered by ID and read 20 per page, so a large list is never loaded at
            ' once.
            spQry.RowLimit = 20

            ' Found user. Generate URL, check access and add data to the final table

            If _reportIManager.ADScope.Contains("ADListSearchScope") Then
                ' Only lists that break inheritance are examined, so list permissions inherited
                ' from the web are not reported here.
                If list.HasUniqueRoleAssignments Then
                    For Each assignment As Microsoft.SharePoint.SPRoleAssignment In list.RoleAssignments
                        If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return

                        Dim principal As Microsoft.SharePoint.SPPrincipal = assignment.Member

                        Try
                            If TypeOf principal Is SPUser Then

                                ' Direct grant on the list, matched by user ID; column 4 is then
                                ' 'Given Directly'.
                                If principal.ID.Equals(user.ID) Then
                                    Dim permissionLevels As String = ""
                                    Dim row As DataRow = dataTable.NewRow
                                    row(1) = web.Url + "/" + strURLWeb
                                    row(2) = list.Title
                                    row(3) = "List"
                                    row(4) = "Given Directly"
                                    row(6) = listUserName
                                    row("JobID") = _reportIManager.JobID

                                    Dim RolesList As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings

                                    For Each role As SPRoleDefinition In RolesList
                                        permissionLevels = permissionLevels + role.Name + ", "
                                    Next
                                    permissionLevels = permissionLevels.Remove(permissionLevels.Length - 2)
                                    row(5) = permissionLevels
                                    dataTable.Rows.Add(row)
                                    Try
                                        _dataAdapterD.Update(dataTable)
                                    Finally
                                        dataTable.Rows.Clear()
                                    End Try

                                End If
                            ElseIf TypeOf principal Is SPGroup Then

                                ' Group grant on the list: each of the user's groups is compared
                                ' with the assignment's group by ID.
                                For Each userGroup As SPGroup In user.Groups

                                    Try

                                        If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return
                                        If userGroup.ID.Equals(principal.ID) Then
                                            Dim permissionLevels As String = ""
                                            Dim row As DataRow = dataTable.NewRow
                                            row(1) = web.Url + "/" + strURLWeb
                                            row(2) = list.Title
                                            row(3) = "List"
                                            row(4) = principal.Name
                                            row(6) = listUserName
                                            row("JobID") = _reportIManager.JobID
                                            Dim RolesList As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings

                                            For Each role As SPRoleDefinition In RolesList
                                                permissionLevels = permissionLevels + role.Name + ", "
                                            Next
                                            permissionLevels = permissionLevels.Remove(permissionLevels.Length - 2)
                                            row(5) = permissionLevels
                                            dataTable.Rows.Add(row)
                                            Try
                                                _dataAdapterD.Update(dataTable)
                                            Finally
                                                dataTable.Rows.Clear()
                                            End Try

                                        End If
                                    Catch ex As Exception
                                        ' Logs the group name and continues with the user's
                                        ' remaining groups.
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteADDeletedUserListDetails()", "userGroup", userGroup.Name, ex.Message)
                                        _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                                    End Try
                                Next

                            End If

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteADDeletedUserListDetails()", "roleMember", ex.Message)
                            _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                        End Try
                    Next
                End If
            End If

            'check listItems
            If _reportIManager.ADScope.Contains("ADListItemSearchScope") Then
                ' Reads page after page and stops once GetItems returns no further position; 45
                ' items, for example, come back as pages of 20, 20 and 5.
                Do
                    Try
                        Dim listItemCollection As SPListItemCollection = list.GetItems(spQry)

                        For Each listItem As SPListItem In listItemCollection

                            ' Errors at the item level not caught further in are dropped without
                            ' logging, and the loop moves on to the next item.
                            Try
                                If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return

                                ' Items that inherit from their list are skipped, so only items
                                ' with their own assignments can produce List Item rows.
                                If listItem.HasUniqueRoleAssignments Then
                                    For Each assignment As Microsoft.SharePoint.SPRoleAssignment In listItem.RoleAssignments

                                        If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return
                                        Dim principal As Microsoft.SharePoint.SPPrincipal = assignment.Member

                                        Try
                                            If TypeOf principal Is SPUser Then


                                                If principal.ID.Equals(user.ID) Then
                                                    Dim permissionLevels As String = ""
                                                    Dim row As DataRow = dataTable.NewRow
                                                    ' The item URL is relative to the site, so it is
                                                    ' joined to the web URL with a slash to form column
                                                    ' 1.
                                                    row(1) = web.Url + "/" + listItem.Url
                                                    row(2) = listItem.Name
                                                    row(3) = "List Item"
                                                    row(4) = "Given Directly"
                                                    row(6) = listUserName
                                                    row("JobID") = _reportIManager.JobID
                                                    Dim RolesList As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings

                                                    For Each role As SPRoleDefinition In RolesList
                                                        permissionLevels = permissionLevels + role.Name + ", "
                                                    Next
                                                    permissionLevels = permissionLevels.Remove(permissionLevels.Length - 2)
                                                    row(5) = permissionLevels

                                                    dataTable.Rows.Add(row)
                                                    Try
                                                        _dataAdapterD.Update(dataTable)
                                                    Finally
                                                        dataTable.Rows.Clear()
                                                    End Try
                                                End If
                                            ElseIf TypeOf principal Is SPGroup Then

                                                ' The same group membership check as for lists,
                                                ' applied to the item's assignment.
                                                For Each userGroup As SPGroup In user.Groups

                                                    Try

                                                        If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return
                                                        If userGroup.ID.Equals(principal.ID) Then
                                                            Dim permissionLevels As String = ""
                                                            Dim row As DataRow = dataTable.NewRow
                                                            row(1) = web.Url + "/" + listItem.Url
                                                            row(2) = listItem.Name
                                                            row(3) = "List Item"
                                                            row(4) = principal.Name
                                                            row(6) = listUserName
                                                            row("JobID") = _reportIManager.JobID
                                                            Dim RolesList As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings

                                                            For Each role As SPRoleDefinition In RolesList
                                                                permissionLevels = permissionLevels + role.Name + ", "
                                                            Next
                                                            permissionLevels = permissionLevels.Remove(permissionLevels.Length - 2)
                                                            row(5) = permissionLevels
                                                            dataTable.Rows.Add(row)
                                                            Try
                                                                _dataAdapterD.Update(dataTable)
                                                            Finally
                                                                dataTable.Rows.Clear()
                                                            End Try
                                                        End If
                                                    Catch ex As Exception
                                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteADDeletedUserListDetails()", "userGroup", userGroup.Name, ex.Message)
                                                        _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                                                    End Try
                                                Next

                                            End If

                                        Catch ex As Exception
                                            ' Logs the principal's name, then continues with the
                                            ' item's other assignments.
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteADDeletedUserListDetails()", "roleMember", principal.Name, ex.Message)
                                            _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                                        End Try
                                    Next
                                End If
                            Catch ex As Exception
                            End Try

                        Next

                        ' Copying the page position into the query makes the next GetItems call
                        ' continue after the last item read.
                        spQry.ListItemCollectionPosition = listItemCollection.ListItemCollectionPosition
                    Catch ex As Exception
                        ' A failure while reading a page is logged here; the loop condition then
                        ' decides from the stored position whether another pass runs.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteADDeletedUserListDetails()", "listItemcollection", ex.Message)
                        _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                    End Try

                Loop While Not spQry.ListItemCollectionPosition Is Nothing
            End If


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteADDeletedUserListDetails()", ex.Message)
            _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' Loads the distinct login names recorded for this job into the shared list, after preparing
    ''' the adapter and table that later inserts use.
    ''' </summary>
    Private Sub WriteSiteDetailsForAllADUsers()
        Try
            ' Runs first so the adapter and schema exist before any row is built.
            CreateDataTableforDisabledUsers()
            ' Clearing again here means the list never holds names from an earlier load once
            ' reading starts.
            listUserNames.Clear()
            If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return

            Using con As New SqlConnection(_reportIManager.ConnectionString)
                con.Open()
                ' The job ID is passed as a parameter. DISTINCT removes duplicate names, so each
                ' name is searched only once per web.
                Using cmdListItem As New SqlCommand("Select DISTINCT [Login_Name] from ReportDeletedUsersInAD where jobID=@jobID", con)
                    cmdListItem.Parameters.AddWithValue("@jobID", _reportIManager.JobID)
                    Using drListItem As SqlDataReader = cmdListItem.ExecuteReader

                        While drListItem.Read

                            Try
                                ' Returning inside the Using blocks still disposes the reader,
                                ' command and connection, and names read so far stay in the list.
                                If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return
                                ' GetString throws on a NULL login name; that row is logged and
                                ' skipped while reading continues.
                                listUserNames.Add(drListItem.GetString(0))
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteSiteDetailsForAllADUsers()", ex.Message)
                                _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
                            End Try
                        End While
                    End Using
                End Using
                con.Close()
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "WriteSiteDetailsForAllADUsers()", ex.Message)
            _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Points the adapter at ReportDeletedSiteDetails and fills dataTable so its columns match the
    ''' table that later inserts write to.
    ''' </summary>
    Private Sub CreateDataTableforDisabledUsers()
        Try
            If _reportIManager.IsCancelRequested(_reportIManager.JobID) Then Return

            ' The overload that takes a connection string lets the adapter open and close its own
            ' connection for both Fill and Update.
            _dataAdapterD = New SqlDataAdapter("SELECT DISTINCT * FROM ReportDeletedSiteDetails", _reportIManager.ConnectionString)
            Dim ObjCmdBuilder As SqlCommandBuilder = New SqlCommandBuilder(_dataAdapterD)
            ' The command builder derives an INSERT from the SELECT's columns; without an
            ' InsertCommand, Update could not write Added rows.
            _dataAdapterD.InsertCommand = ObjCmdBuilder.GetInsertCommand()
            ' Fill also brings in the table's existing rows. They stay Unchanged, so Update never
            ' sends them, and the first Rows.Clear after an insert removes them.
            _dataAdapterD.Fill(dataTable)
        Catch ex As Exception
            ' A failure here leaves the adapter without an insert command, and the later Update
            ' calls then fail inside their own catches.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DeletedUsersInADDataCollector", "CreateDataTableforDisabledUsers", ex.Message)
            _reportIManager._reportLogWriter.WriteToLog(_reportIManager.JobID.ToString(), _reportIManager.Url, "", ex.Message)
        End Try

    End Sub
#End Region
End Class
