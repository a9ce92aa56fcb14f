' Builds report rows showing where the login names stored in ReportDisabledUsersInAD still hold
' permissions in SharePoint, and writes those rows to ReportDisabledSiteDetails. The constructor
' loads the distinct names into a shared list and prepares a data adapter whose generated insert
' command writes rows from dtTable. CollectReportData is then called once per web. For each name
' that matches a web user, it records site, user-information, list and list-item entries,
' depending on the scopes in manager.ADScope. Each row is added to dtTable, inserted with one
' Update call and then cleared, so the table never holds more than one row. Cancellation is polled
' throughout, and failures are logged to both the error log and the report log and skipped at the
' level of the failing name, list, item or role assignment.
Imports System.Web
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.DockitSPMgrService.Logging
Imports System.Data.SqlClient

''' <summary>
''' One instance serves one report job. Every method reads the job ID, scopes, connection string and
''' log writer from manager.
''' </summary>
Public Class DisabledUsersInADDataCollector
    Implements ICollectReport
    Private manager As IReportManager
    Private userinfoTable As New DataTable
    ''' <summary>
    ''' Replaced in CreateDataTableforDisabledUsers by an adapter over ReportDisabledSiteDetails
    ''' that has a command-builder insert command. Every Update call in this class inserts the rows
    ''' added to dtTable.
    ''' </summary>
    Private sdaDisabledUser As New SqlDataAdapter
    Private SQLconns As SqlConnection
    Private objCommonFunc As New CommonFunctions
    ''' <summary>
    ''' Shared, so all instances in the process see the same list. Constructing another instance
    ''' clears and reloads it, which changes the names that existing instances iterate.
    ''' </summary>
    Public Shared listUserNames As New List(Of String)
    ''' <summary>
    ''' Gets its columns from ReportDisabledSiteDetails through Fill. The numeric indices used below
    ''' follow that table's column order: 1 URL, 2 name or title, 3 object type, 4 permission
    ''' source, 5 permission names, 6 login name. Index 0 is never assigned here.
    ''' </summary>
    Private dtTable As New DataTable
    Private sourceColDic As New Dictionary(Of String, SPUser)

    Public Sub New(ByVal manager As IReportManager)
        Me.manager = manager
        ' The category is set before any data is loaded, so the manager sees it from construction
        ' onward.
        Me.manager.Category = "Site"
        SQLconns = New SqlConnection(Me.manager.ConnectionString)
        userinfoTable = New DataTable

        ' Loading happens here so the adapter, the dtTable schema and the name list are ready
        ' before the first CollectReportData call. If cancellation is already requested, none of
        ' them are prepared.
        WriteSiteDetailsForAllADUsers()
    End Sub


    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            ' Checked before any SharePoint access, so a cancelled job does no work for this web.
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            WriteWebUniquePermissionDetailsForDisabledIntoDB(web)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    Private Sub WriteWebUniquePermissionDetailsForDisabledIntoDB(ByVal oWeb As SPWeb)
        Dim web As SPWeb
        Try
            web = oWeb
            Dim allUsers As SPUserCollection = web.AllUsers
            ' The outer Try catches per name, so a failure for one login name is logged and the
            ' loop continues with the next name.
            For Each listUserName As String In listUserNames
                Try
                    If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                    Dim user As SPUser = Nothing
                    ' The whole AllUsers collection is scanned for every name, and there is no
                    ' early exit, so when several users match, the last one in the collection
                    ' wins.
                    For Each siteUser As SPUser In allUsers
                        If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                        If siteUser.LoginName.Contains("|") Then
                            If String.Equals(siteUser.LoginName.Split(Char.Parse("|"))(1), listUserName, StringComparison.InvariantCultureIgnoreCase) Then
                                user = siteUser
                            End If
                        Else
                            If String.Equals(siteUser.LoginName, listUserName, StringComparison.InvariantCultureIgnoreCase) Then
                                user = siteUser
                            End If
                        End If

                    Next
                    Try
                        If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                        ' Names with no matching user in this web produce no rows at all.
                        If Not user Is Nothing Then
                            If (manager.ADScope.Contains("ADSiteSearchScope") = True) Then
                                ' A site row is written only when this web breaks inheritance, so
                                ' webs that inherit from their parent do not repeat the parent's
                                ' assignments.
                                If (web.HasUniqueRoleAssignments = True) Then
                                    WriteADWebDetailsIntoDB(web, user, listUserName)
                                End If
                            End If
                            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                            If (manager.ADScope.Contains("ADListSearchScope") = True) Or (manager.ADScope.Contains("ADListItemSearchScope") = True) Then
                                ' The user information list belongs to the site collection, so its
                                ' row is written only on the root web, once per site collection
                                ' rather than once per subweb.
                                If (manager.ADScope.Contains("ADListSearchScope") = True) AndAlso web.IsRootWeb Then
                                    ' This call sits outside the inner Try. An exception here
                                    ' reaches the per-user catch below, which skips the list scan
                                    ' for this user in this web.
                                    Dim userInfoItem As SPListItem = web.SiteUserInfoList.GetItemById(user.ID)
                                    Try
                                        If userInfoItem IsNot Nothing Then
                                            Dim userInfoRow As DataRow = dtTable.NewRow
                                            userInfoRow(1) = web.Url & "/" & userInfoItem.Url
                                            userInfoRow(2) = userInfoItem.Name
                                            userInfoRow(3) = "User Information"
                                            userInfoRow(4) = ""
                                            userInfoRow(5) = ""
                                            userInfoRow(6) = listUserName
                                            userInfoRow("JobID") = manager.JobID
                                            dtTable.Rows.Add(userInfoRow)
                                            Try
                                                ' Update inserts the single added row. The Finally
                                                ' clears it even if the insert fails, so a failed
                                                ' row is not sent again with the next one.
                                                sdaDisabledUser.Update(dtTable)
                                            Finally
                                                dtTable.Rows.Clear()
                                            End Try
                                        End If
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDisabledIntoDB()", New String() {"listItem", web.Url, ex.Message})
                                        manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                                    End Try
                                End If
                                ' Runs for either list scope or list-item scope.
                                ' WriteADUserListDetails decides which of the two checks to apply
                                ' to each list.
                                For Each childList As SPList In web.Lists
                                    Try
                                        ' An Exit Sub inside WriteADUserListDetails only leaves
                                        ' that method, and this check then stops the loop over the
                                        ' remaining lists.
                                        If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                        ' Hidden lists are skipped entirely, including their
                                        ' items.
                                        If childList.Hidden = False Then
                                            WriteADUserListDetails(web, childList, listUserName, user)
                                        End If
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDisabledIntoDB()", New String() {"childList", web.Url, ex.Message})
                                        manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                                    End Try
                                Next
                            End If
                        End If
                    Catch ex As Exception
                        ' The inner catch logs the matched user's name, while the outer catch logs
                        ' only the login name being searched.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDisabledIntoDB()", New String() {"userID", user.Name, ex.Message})
                        manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                    End Try
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDisabledIntoDB()", New String() {"listUserName", listUserName, ex.Message})
                    manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteWebUniquePermissionDetailsForDisabledIntoDB()", New String() {ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    Private Sub WriteADUserListDetails(ByVal web As SPWeb, ByVal list As SPList, ByVal userName As String, ByVal user As SPUser)
        ' The root folder URL is appended to the web URL to form the list link stored in column 1.
        Dim listurl As String = list.RootFolder.Url
        ' Used only to look up each user-type role member by ID and test whether it is a domain
        ' group.
        Dim userCol As SPUserCollection = web.AllUsers
        Try
            Dim query As New SPQuery
            ' RecursiveAll returns folders and the items inside them, so items nested in
            ' subfolders are also checked for unique permissions.
            query.ViewAttributes = "Scope=""RecursiveAll"""
            query.Query = "<OrderBy><FieldRef Name=""ID""/></OrderBy>"
            ' Items are read in pages of 20, ordered by ID, so large lists are never loaded in one
            ' query.
            query.RowLimit = 20
            Dim listItemCol As SPListItemCollection
            If manager.ADScope.Contains("ADListSearchScope") = True Then
                ' Only lists that break inheritance get list rows, which avoids repeating
                ' assignments inherited from the web.
                If list.HasUniqueRoleAssignments = True Then
                    ' Each role assignment that grants the user access to this list becomes one
                    ' row, tagged with the principal it comes through.
                    Dim roleAssign As SPPermissionInfo = list.GetUserEffectivePermissionInfo(user.LoginName)
                    If roleAssign IsNot Nothing And roleAssign.RoleAssignments.Count > 0 Then
                        For Each roleMember As SPRoleAssignment In roleAssign.RoleAssignments
                            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                            Dim siteMem As SPPrincipal = roleMember.Member
                            Try
                                Dim permissiontest As String = ""
                                Dim row As DataRow = dtTable.NewRow

                                row(1) = web.Url & "/" & listurl
                                row(2) = list.Title
                                row(3) = "List"
                                ' The permission source is the domain group's name when the member
                                ' is an AD group, "Given Directly" for an individual user, and the
                                ' SharePoint group's name for an SPGroup. For any other principal
                                ' type, column 4 is left unset.
                                If TypeOf (siteMem) Is SPUser Then
                                    If userCol.GetByID(siteMem.ID).IsDomainGroup Then
                                        row(4) = siteMem.Name
                                    Else
                                        row(4) = "Given Directly"
                                    End If
                                ElseIf TypeOf (siteMem) Is SPGroup Then
                                    row(4) = siteMem.Name
                                End If
                                row(6) = userName
                                row("JobID") = manager.JobID
                                Dim listroleDef As SPRoleDefinitionBindingCollection = roleMember.RoleDefinitionBindings
                                For Each roleDef As SPRoleDefinition In listroleDef
                                    permissiontest = permissiontest & roleDef.Name & ", "
                                Next

                                ' This strips the trailing ", ". For example, "Full Control, Read,
                                ' " becomes "Full Control, Read". With no bindings the string is
                                ' empty, Remove(-2) throws, and the catch logs it, so no row is
                                ' written for that assignment.
                                permissiontest = permissiontest.Remove(permissiontest.Length - 2)
                                row(5) = permissiontest
                                dtTable.Rows.Add(row)
                                Try
                                    sdaDisabledUser.Update(dtTable)
                                Finally
                                    dtTable.Rows.Clear()
                                End Try
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteADUserListDetails()", New String() {"roleMember", ex.Message})
                                manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                            End Try
                        Next
                    End If
                End If
            End If
            ' Independent of the list-scope block above, so an item scan runs even when list rows
            ' were not requested.
            If manager.ADScope.Contains("ADListItemSearchScope") = True Then
                Dim Itemcount As Integer = list.ItemCount
                Do
                    Try
                        ' Each call returns the next page, starting from the position saved at the
                        ' end of the previous pass. The position is Nothing on the first call.
                        listItemCol = list.GetItems(query)
                        Dim listItem As SPListItem
                        For Each listItem In listItemCol
                            Try
                                If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                ' As with lists, only items that break inheritance are examined.
                                If listItem.HasUniqueRoleAssignments = True Then
                                    Dim roleAssign As SPPermissionInfo = listItem.GetUserEffectivePermissionInfo(user.LoginName)
                                    If roleAssign IsNot Nothing And roleAssign.RoleAssignments.Count > 0 Then
                                        For Each listitemRoleAssignment As SPRoleAssignment In roleAssign.RoleAssignments
                                            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                            Dim listitemmem As SPPrincipal = listitemRoleAssignment.Member
                                            Try

                                                Dim listpermissiontest As String = ""
                                                Dim listrow As DataRow = dtTable.NewRow

                                                ' Column 1 for items is the web URL joined to the
                                                ' item's URL.
                                                listrow(1) = web.Url & "/" & listItem.Url
                                                listrow(2) = listItem.Name
                                                listrow(3) = "List Item"
                                                If TypeOf (listitemmem) Is SPUser Then
                                                    If userCol.GetByID(listitemmem.ID).IsDomainGroup Then
                                                        listrow(4) = listitemmem.Name
                                                    Else
                                                        listrow(4) = "Given Directly"
                                                    End If
                                                ElseIf TypeOf (listitemmem) Is SPGroup Then
                                                    listrow(4) = listitemmem.Name
                                                End If
                                                listrow(6) = userName
                                                listrow("JobID") = manager.JobID
                                                Dim listItemroleDef As SPRoleDefinitionBindingCollection = listitemRoleAssignment.RoleDefinitionBindings
                                                For Each roledef As SPRoleDefinition In listItemroleDef
                                                    listpermissiontest = listpermissiontest & roledef.Name & ", "
                                                Next
                                                ' Same trimming as for lists, and the same
                                                ' thrown-and-logged outcome when an item assignment
                                                ' has no bindings.
                                                listpermissiontest = listpermissiontest.Remove(listpermissiontest.Length - 2)
                                                listrow(5) = listpermissiontest
                                                dtTable.Rows.Add(listrow)
                                                Try
                                                    sdaDisabledUser.Update(dtTable)
                                                Finally
                                                    dtTable.Rows.Clear()
                                                End Try
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteADUserListDetails()", New String() {"listitemRoleassign", ex.Message})
                                                manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                                            End Try
                                        Next
                                    End If
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteADUserListDetails()", New String() {"listItem", listItem.Name, ex.Message})
                                manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                            End Try
                        Next
                        ' After the last page this position is Nothing, which ends the Do loop.
                        query.ListItemCollectionPosition = listItemCol.ListItemCollectionPosition
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteADUserListDetails()", New String() {"listItemcollection", ex.Message})
                        manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                    End Try
                Loop While query.ListItemCollectionPosition IsNot Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteADUserListDetails()", New String() {ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
        End Try

    End Sub

    Private Sub WriteADWebDetailsIntoDB(ByVal web As SPWeb, ByVal user As SPUser, ByVal userName As String)
        Dim userCol As SPUserCollection = web.AllUsers
        Try
            ' Lists the role assignments on the web through which the user receives permissions.
            ' Each assignment becomes one "Site" row.
            Dim roleAssignment As SPPermissionInfo = web.GetUserEffectivePermissionInfo(user.LoginName)
            If roleAssignment IsNot Nothing And roleAssignment.RoleAssignments.Count > 0 Then
                For Each roleAssign As SPRoleAssignment In roleAssignment.RoleAssignments
                    If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                    Dim sourceSPPrincipal As SPPrincipal = roleAssign.Member
                    Try
                        Dim permissiontest As String = ""
                        Dim row As DataRow = dtTable.NewRow
                        ' Site rows use the web's own URL, without a relative part appended.
                        row(1) = web.Url
                        row(2) = web.Title
                        row(3) = "Site"
                        If TypeOf (sourceSPPrincipal) Is SPUser Then
                            ' The same source rule as for lists and items: domain-group name,
                            ' "Given Directly", or SharePoint group name.
                            If userCol.GetByID(sourceSPPrincipal.ID).IsDomainGroup Then
                                row(4) = sourceSPPrincipal.Name
                            Else
                                row(4) = "Given Directly"
                            End If
                        ElseIf TypeOf (sourceSPPrincipal) Is SPGroup Then
                            row(4) = sourceSPPrincipal.Name
                        End If
                        row("JobID") = manager.JobID
                        row(6) = userName
                        Dim roleDefinition As SPRoleDefinitionBindingCollection = roleAssign.RoleDefinitionBindings
                        For Each role As SPRoleDefinition In roleDefinition
                            permissiontest = permissiontest & role.Name & ", "
                        Next

                        ' The same ", " trimming. An assignment with no bindings throws here and
                        ' is logged by the catch below rather than written.
                        permissiontest = permissiontest.Remove(permissiontest.Length - 2)
                        row(5) = permissiontest
                        dtTable.Rows.Add(row)
                        Try
                            sdaDisabledUser.Update(dtTable)
                        Finally
                            dtTable.Rows.Clear()
                        End Try
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteADWebDetailsIntoDB()", New String() {"roleassign", ex.Message})
                        manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                    End Try


                Next

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteADWebDetailsIntoDB()", New String() {ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Called only from the constructor. It prepares the adapter and table first, then rebuilds the
    ''' shared name list from the database.
    ''' </summary>
    Private Sub WriteSiteDetailsForAllADUsers()

        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            ' If this fails, the error is logged inside it and the name list is still loaded. Rows
            ' added later then depend on whatever adapter and schema are present.
            CreateDataTableforDisabledUsers()
            ' Because the list is shared, clearing it before the reload keeps names from a
            ' previous instance from piling up or appearing twice.
            listUserNames.Clear()
            ' This local connection shadows the SQLconns field. It is opened, used and disposed
            ' entirely within this block.
            Using SQLconns As New SqlConnection(manager.ConnectionString)
                SQLconns.Open()
                Using forDistnctcmd As New SqlCommand("Select DISTINCT [Login_Name] from ReportDisabledUsersInAD", SQLconns)
                    Using reader As SqlDataReader = forDistnctcmd.ExecuteReader
                        While reader.Read
                            Try
                                ' Exit Sub from inside the Using blocks still disposes the reader,
                                ' command and connection.
                                If manager.IsCancelRequested(manager.JobID) Then Exit Sub
                                ' A row whose value cannot be read as a string, such as a NULL,
                                ' throws here. It is logged and skipped, and reading continues.
                                listUserNames.Add(reader.GetString(0))
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteSiteDetailsForAllADUsers()", New String() {"Reader", ex.Message})
                                manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
                            End Try
                        End While
                    End Using
                End Using
                SQLconns.Close()
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "WriteSiteDetailsForAllADUsers()", New String() {ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
        End Try
    End Sub


#Region " Creating datatables for Disabled Users"
    Private Sub CreateDataTableforDisabledUsers()
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            ' The adapter's SELECT supplies the metadata SqlCommandBuilder needs to generate an
            ' INSERT for ReportDisabledSiteDetails.
            sdaDisabledUser = New SqlDataAdapter("SELECT DISTINCT * FROM ReportDisabledSiteDetails", manager.ConnectionString)
            Dim BuilderDisabledUser As SqlCommandBuilder = New SqlCommandBuilder(sdaDisabledUser)

            sdaDisabledUser.InsertCommand = BuilderDisabledUser.GetInsertCommand
            ' Fill is used to give dtTable the table's columns in order. The loaded rows are
            ' cleared straight away, so only rows added later are inserted by Update.
            sdaDisabledUser.Fill(dtTable)
            dtTable.Rows.Clear()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("DisabledUsersInADDataCollector", "CreateDataTableforDisabledUsers()", New String() {ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
#End Region
End Class
