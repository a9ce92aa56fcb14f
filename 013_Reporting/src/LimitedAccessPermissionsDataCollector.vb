' Records the principals of a SharePoint web whose only role binding is the role held in pmLevel.
' For each such principal, it also records the lists and list items where that principal holds
' other roles. Results go to two SQL tables. The constructor opens the web at the manager's URL,
' writes one ReportLimitedAccessPermissions row per qualifying principal and fills htGroupIDs with
' login name to principal ID. Each CollectReportData call then rebinds the shared adapter to
' ReportLimitedSiteDetails, reads back the distinct login names and, for each, sets g_IL before
' scanning the list and its items, then refreshes that login's Permissions_Count.
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class LimitedAccessPermissionsDataCollector
    Implements ICollectReport
    Private _manager As IReportManager
    Private dtlimited As New DataTable
    ''' <summary>
    ''' Shared adapter: the constructor binds it to ReportLimitedAccessPermissions and
    ''' CreateLimitedSiteDetailsTable replaces it with one for ReportLimitedSiteDetails, so every
    ''' Update after the first CollectReportData inserts into the details table.
    ''' </summary>
    Private DAlimitedAccess As New SqlDataAdapter
    Private conLimitedAccess As SqlConnection

    Private objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Maps the stored login name to the principal ID; filled only in
    ''' WriteLimitedSharePointUsersIntoDB and read in WriteLimitedAccessDetails to match role
    ''' assignments by member ID.
    ''' </summary>
    Private htGroupIDs As New Dictionary(Of String, Integer)
    ''' <summary>
    ''' Login name currently being processed; WriteLimitedListDetailsInfoIntoDB sets it before each
    ''' WriteLimitedAccessDetails call, which reads it instead of taking a parameter.
    ''' </summary>
    Private g_IL As String = ""

    ''' <summary>
    ''' Buffer for ReportLimitedSiteDetails rows; its columns come from the Fill in
    ''' CreateLimitedSiteDetailsTable.
    ''' </summary>
    Dim dtlimitedSiteDetails As New DataTable


    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        conLimitedAccess = New SqlConnection(_manager.ConnectionString)

        dtlimited = New DataTable()
        ' Select * gives the command builder the full column list for the generated INSERT, and
        ' the positional row indexes used later follow this column order.
        DAlimitedAccess = New SqlDataAdapter("Select * from ReportLimitedAccessPermissions", _manager.ConnectionString)
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(DAlimitedAccess)
        DAlimitedAccess.InsertCommand = cb.GetInsertCommand()
        ' Fill loads the table's schema together with its existing rows, which NewRow needs to
        ' create rows with the right columns.
        DAlimitedAccess.Fill(dtlimited)
        htGroupIDs.Clear()
        ' The principals are read from the web at the manager's URL, not from the web later passed
        ' to CollectReportData.
        Dim currentSite As SPSite = New SPSite(manager.Url)
        Dim webCurrent As SPWeb = currentSite.OpenWeb()

        ' Runs during construction so htGroupIDs is populated before any CollectReportData call
        ' looks names up in it.
        WriteLimitedSharePointUsersIntoDB(webCurrent)

    End Sub
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If
            ' A cancelled job returns above and writes nothing for this list.
            WriteLimitedListDetailsInfoIntoDB(web, list)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "CollectReportData()", webApplication.Name, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub


#Region "PROPERTIES"
#End Region

    ''' <summary>
    ''' Insert Values
    ''' </summary>
    Private Sub WriteLimitedSharePointUsersIntoDB(ByVal TempObject As SPWeb)
        ' Walks the web's role assignments, keeps only those whose single binding has the ID in
        ' pmLevel, and writes each as one row at once while recording its login name and ID in
        ' htGroupIDs.
        Try
            ' The same ID appears as level in WriteLimitedAccessDetails, where bindings with it
            ' are excluded from the reported roles.
            Dim pmLevel As Integer = 1073741825
            Dim users As SPUserCollection = TempObject.AllUsers

            Dim assignments = TempObject.RoleAssignments
            For Each assignment As SPRoleAssignment In assignments
                ' Per-assignment Try so one failing principal is logged and skipped while the loop
                ' goes on to the next.
                Try
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Return
                    End If
                    Dim roles As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings

                    ' Assignments with zero bindings are skipped too, not just those with several.
                    If roles.Count = 1 Then
                        '' avoid the users/Groups which has more than one permission other than Limited Access Permission
                        For Each role As SPRoleDefinition In roles
                            If _manager.IsCancelRequested(_manager.JobID) Then
                                Return
                            End If
                            If role.Id.Equals(pmLevel) Then
                                Dim spPrincipal As SPPrincipal = assignment.Member

                                Dim newrw As DataRow = dtlimited.NewRow()

                                Dim loginname As String = ""
                                ' Only the part after the first '|' is kept (Split index 1): 'a|b'
                                ' is stored as 'b' and 'a|b|c' also as 'b'. That shortened name is
                                ' the key used later and the value of column 1.
                                If spPrincipal.LoginName.Contains("|") Then
                                    loginname = Split(spPrincipal.LoginName, "|")(1)
                                    ' Dictionary.Add throws on a duplicate login name; the catch
                                    ' below then clears the buffer and logs, so that principal
                                    ' gets no row.
                                    htGroupIDs.Add(loginname, spPrincipal.ID)
                                Else
                                    loginname = spPrincipal.LoginName
                                    htGroupIDs.Add(loginname, spPrincipal.ID)
                                End If
                                ' Column 0 is never set here; columns 1 to 5 are assigned by
                                ' position.
                                newrw(1) = loginname
                                newrw(2) = spPrincipal.Name

                                ' Users get a type, email and job title, SharePoint groups only a
                                ' type, leaving columns 4 and 5 unset for groups.
                                If TypeOf spPrincipal Is SPUser Then
                                    If users.GetByID(spPrincipal.ID).IsDomainGroup = True Then
                                        newrw(3) = "Domain Group"
                                    Else
                                        newrw(3) = "User"
                                    End If

                                    ' Looked up by the full login name, not the shortened one
                                    ' stored in the row.
                                    Dim objUsers As SPUser = TempObject.Users(spPrincipal.LoginName)


                                    newrw(4) = objUsers.Email
                                    ' The job title is read from the site's user information list
                                    ' item with this user's ID.
                                    newrw(5) = TempObject.SiteUserInfoList.GetItemById(objUsers.ID)("JobTitle")
                                ElseIf TypeOf spPrincipal Is SPGroup Then
                                    newrw(3) = "SharePoint Group"

                                End If
                                newrw("JobID") = _manager.JobID
                                dtlimited.Rows.Add(newrw)
                                ' Update sends only rows in the Added state, so each row is
                                ' inserted on its own; Clear then empties the buffer but keeps the
                                ' schema for the next NewRow.
                                DAlimitedAccess.Update(dtlimited)
                                dtlimited.Rows.Clear()


                            End If

                        Next
                    End If
                Catch ex As Exception
                    ' Drops a row that was added but not sent, so it is not inserted together with
                    ' the next principal.
                    dtlimited.Rows.Clear()
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedSiteUsersIntoDB()", "roleassignments", ex.Message)
                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                End Try
            Next


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedSiteUsersIntoDB()", TempObject.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Write the limited access details of the list for each limited access user
    ''' </summary>
    Private Sub WriteLimitedListDetailsInfoIntoDB(ByVal webCurrent As SPWeb, ByVal oList As SPList)

        ' Runs once per list: for every distinct Login_Name in ReportLimitedAccessPermissions,
        ' with no job filter in the query, it writes detail rows and then updates that login's
        ' count.
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If

            ''create limitedSiteDetails datatable
            CreateLimitedSiteDetailsTable()
#Region "LimitedSiteDetailsTable"
            ' Fixed name, passed on so WriteLimitedUniquePermissionCount updates the same table
            ' the names were read from.
            Dim tableName As String = "ReportLimitedAccessPermissions"

            Using objCon As New SqlConnection(_manager.ConnectionString)
                objCon.Open()
                Using objCommUsers As New SqlCommand("Select DISTINCT [Login_Name] from " & tableName, objCon)

                    ' While this reader is open on objCon, WriteLimitedUniquePermissionCount runs
                    ' its queries on a connection of its own.
                    Using dr As SqlDataReader = objCommUsers.ExecuteReader()

                        While dr.Read()
                            ' Per-login Try so a failure for one login is logged and the remaining
                            ' logins are still processed.
                            Try

                                If _manager.IsCancelRequested(_manager.JobID) Then
                                    Return
                                End If
                                ' Must be set before the next call, which takes the login to match
                                ' from g_IL.
                                g_IL = dr.GetString(0)
                                WriteLimitedAccessDetails(webCurrent, oList, 1, 1)
                                ' Runs after the details are written so the count query sees this
                                ' list's new rows.
                                WriteLimitedUniquePermissionCount(tableName, g_IL)
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedListDetailsInfoIntoDB()", ex.Message)
                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                            End Try

                        End While
                    End Using
                End Using

                objCon.Close()
            End Using
#End Region

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedListDetailsInfoIntoDB()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub

#Region "Limited Site Details Functions / Procedures"

    ''' <summary>
    ''' Methos to Create limited Site Details Table
    ''' </summary>
    Private Sub CreateLimitedSiteDetailsTable()
        ' Replaces the shared adapter with one bound to ReportLimitedSiteDetails and fills
        ' dtlimitedSiteDetails with its schema. On cancellation, neither happens and the adapter
        ' keeps its previous table.
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If
            DAlimitedAccess = New SqlDataAdapter("SELECT DISTINCT * FROM ReportLimitedSiteDetails", _manager.ConnectionString)
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(DAlimitedAccess)
            ' The generated INSERT is the only command Update needs, since rows are only ever
            ' added.
            DAlimitedAccess.InsertCommand = cb.GetInsertCommand()
            DAlimitedAccess.Fill(dtlimitedSiteDetails)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "CreateLimitedSiteDetailsTable()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one ReportLimitedSiteDetails row for the list, and one per item, where the principal
    ''' named in g_IL holds roles besides the one in level; only those other roles are listed.
    ''' Hidden lists produce nothing.
    ''' </summary>
    Private Sub WriteLimitedAccessDetails(ByVal TempObject As SPWeb, ByVal tempList As SPList, ByVal writeMode As Integer, ByVal fileSize As Integer)
        ' Evaluated outside the Try, so an exception here reaches the per-login catch in
        ' WriteLimitedListDetailsInfoIntoDB.
        Dim siteSubUrl As String = tempList.RootFolder.Url
        Try
            If Not tempList.Hidden Then
                Dim level As Integer = 1073741825
                ' Throws KeyNotFoundException when g_IL was read from the table but not recorded
                ' by this instance's constructor; the outer catch logs it and no rows are written
                ' for that login.
                Dim LIVal As Integer = htGroupIDs(g_IL)

                ' The list's own assignments are checked only when it has unique role assignments,
                ' while its items are scanned either way.
                If tempList.HasUniqueRoleAssignments Then

                    Dim assignments = tempList.RoleAssignments
                    For Each assignment As SPRoleAssignment In assignments
                        Try
                            If _manager.IsCancelRequested(_manager.JobID) Then
                                Return
                            End If
                            ' Matching is by principal ID, not by login name.
                            If assignment.Member.ID.Equals(LIVal) Then

                                Dim roles As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings

                                Dim roleString As String = ""

                                For Each role As SPRoleDefinition In roles
                                    If _manager.IsCancelRequested(_manager.JobID) Then
                                        Return
                                    End If
                                    ' Bindings Read, Contribute plus the excluded role give 'Read,
                                    ' Contribute, ', trimmed below to 'Read, Contribute'. If only
                                    ' the excluded role is bound, roleString stays empty and no
                                    ' row is written.
                                    If Not role.Id.Equals(level) Then
                                        roleString = roleString + role.Name + ", "
                                    End If
                                Next

                                If Not String.IsNullOrEmpty(roleString) Then
                                    roleString = roleString.Remove(roleString.Length - 2)
                                    Dim newrwDetail As DataRow = dtlimitedSiteDetails.NewRow()

                                    ' The list URL is the web URL plus the root folder's
                                    ' web-relative URL.
                                    newrwDetail(1) = TempObject.Url & "/" & siteSubUrl
                                    newrwDetail(2) = tempList.Title
                                    newrwDetail(3) = roleString
                                    newrwDetail(4) = "List"
                                    newrwDetail(5) = g_IL
                                    newrwDetail("JobID") = _manager.JobID
                                    dtlimitedSiteDetails.Rows.Add(newrwDetail)
                                    ' Inserts into ReportLimitedSiteDetails because
                                    ' CreateLimitedSiteDetailsTable rebound the adapter; the Clear
                                    ' keeps one row per Update.
                                    DAlimitedAccess.Update(dtlimitedSiteDetails)
                                    dtlimitedSiteDetails.Rows.Clear()

                                End If
                            End If
                        Catch ex As Exception
                            dtlimitedSiteDetails.Rows.Clear()
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedAccessDetails()", ex.Message)
                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                        End Try
                    Next

                End If
                ' Items are read in pages of 20 ordered by ID; RecursiveAll also returns folders
                ' and items inside subfolders.
                Dim oQuery As SPQuery = New SPQuery()
                oQuery.ViewAttributes = "Scope=""RecursiveAll"""
                oQuery.Query = "<OrderBy><FieldRef Name=""ID""/></OrderBy>"
                oQuery.RowLimit = 20

                Do
                    Try
                        ' Each call returns the page starting at ListItemCollectionPosition, which
                        ' is Nothing on the first call.
                        Dim col As SPListItemCollection = tempList.GetItems(oQuery)


                        For Each item As SPListItem In col
                            Try
                                If _manager.IsCancelRequested(_manager.JobID) Then
                                    Return
                                End If
                                ' Only items with unique role assignments are examined; the
                                ' filtering and row writing mirror the list-level block, with type
                                ' 'List Item'.
                                If item.HasUniqueRoleAssignments Then

                                    Dim assignments = item.RoleAssignments
                                    For Each assignment As SPRoleAssignment In assignments
                                        Try
                                            If _manager.IsCancelRequested(_manager.JobID) Then
                                                Return
                                            End If
                                            If assignment.Member.ID.Equals(LIVal) Then

                                                Dim roles As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings

                                                Dim roleString As String = ""

                                                For Each role As SPRoleDefinition In roles
                                                    If _manager.IsCancelRequested(_manager.JobID) Then
                                                        Return
                                                    End If
                                                    If Not role.Id.Equals(level) Then
                                                        roleString &= role.Name & ", "
                                                    End If
                                                Next

                                                If Not String.IsNullOrEmpty(roleString) Then
                                                    roleString = roleString.Remove(roleString.Length - 2)
                                                    Dim newrwDetail As DataRow = dtlimitedSiteDetails.NewRow()

                                                    ' The item URL is the web URL plus the item's
                                                    ' web-relative URL, and the item Name is stored
                                                    ' rather than a title.
                                                    newrwDetail(1) = TempObject.Url & "/" & item.Url
                                                    newrwDetail(2) = item.Name
                                                    newrwDetail(3) = roleString
                                                    newrwDetail(4) = "List Item"
                                                    newrwDetail(5) = g_IL
                                                    newrwDetail("JobID") = _manager.JobID
                                                    dtlimitedSiteDetails.Rows.Add(newrwDetail)
                                                    DAlimitedAccess.Update(dtlimitedSiteDetails)
                                                    dtlimitedSiteDetails.Rows.Clear()

                                                End If
                                            End If
                                        Catch ex As Exception
                                            dtlimitedSiteDetails.Rows.Clear()
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedAccessDetails()", ex.Message)
                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                                        End Try
                                    Next

                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedAccessDetails()", "Processing list items", TempObject.Url, siteSubUrl, ex.Message)
                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                            End Try
                        Next


                        ' After the last page this is Nothing, which ends the Do loop.
                        oQuery.ListItemCollectionPosition = col.ListItemCollectionPosition

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedAccessDetails()", "Gathering list items from SharePoint", TempObject.Url, siteSubUrl, ex.Message)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                    End Try
                Loop While oQuery.ListItemCollectionPosition IsNot Nothing

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedAccessDetails()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub WriteLimitedUniquePermissionCount(ByVal tempTable As String, ByVal logInName As String)
        ' Counts distinct URLs recorded for this login and job and writes the result as text into
        ' every matching row of tempTable. A count of 0 gives 'No permissions in SharePoint', 1
        ' gives '1 object' and 3 gives '3 objects'.
        Try
            Dim countLI As Integer = 0
            Dim permissionsCount As String = ""
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If
            Using staticodScon As New SqlConnection(_manager.ConnectionString)
                staticodScon.Open()
                '' Changes to get the limited access permission count for specific site
                '' This query will return the Counts of LimitedAccess object per site, So it wrong value update after the full crawl completes
                Using objCaculatePermissionCountLINew As New SqlCommand("SELECT COUNT (DISTINCT URL) FROM ReportLimitedSiteDetails Where [jobId] =@JobID and [Login_Name]=@LoginName", staticodScon)
                    objCaculatePermissionCountLINew.Parameters.AddWithValue("@JobID", _manager.JobID)
                    ' If turns a Nothing login into an empty string, so the parameter always
                    ' carries a value.
                    objCaculatePermissionCountLINew.Parameters.AddWithValue("@LoginName", If(logInName, ""))
                    ' COUNT returns a single row even when nothing matches, giving 0 in that case.
                    countLI = CInt(objCaculatePermissionCountLINew.ExecuteScalar())
                End Using

                If countLI = 0 Then
                    permissionsCount = "No permissions in SharePoint"
                ElseIf countLI = 1 Then
                    permissionsCount = countLI.ToString() + " object"
                Else
                    permissionsCount = countLI.ToString() + " objects"
                End If
                ''Update the permission count value in the table
                Using objCmdForPermissionsCount As New SqlCommand("Update " & tempTable & " SET [Permissions_Count]=@PermissionsCount Where [jobId] =@JobID and [Login_Name]=@LoginName", staticodScon)
                    ' tempTable is concatenated into the SQL text; the only caller passes a fixed
                    ' table name.
                    objCmdForPermissionsCount.Parameters.AddWithValue("@PermissionsCount", permissionsCount)
                    objCmdForPermissionsCount.Parameters.AddWithValue("@JobID", _manager.JobID)
                    objCmdForPermissionsCount.Parameters.AddWithValue("@LoginName", If(logInName, ""))
                    objCmdForPermissionsCount.ExecuteNonQuery()
                End Using
                staticodScon.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LimitedAccessPermissionsDataCollector", "WriteLimitedUniquePermissionCount()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub

#End Region
End Class
