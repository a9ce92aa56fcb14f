' Collects, for one SharePoint list, the permissions that selected accounts hold on its items and
' inserts them one row at a time into the ReportEffectivePermissionsOfListItems table, tagged with
' the current job. CollectReportData reads the account selection from the report manager. The
' selection is either every entry of the root web's user information list plus the directory
' members of domain groups, through WitemEffectivePermissionsInfoIntoDB, or an explicit
' semicolon-separated list. For each account, WriteItemEffectivePermissionsInfoIntoDB reports
' direct SharePoint-group assignments or else the account's effective permissions per item, then
' Recursive_CSOMFolderPermission repeats those checks folder by folder. The root web's user
' information list, kept in oSPSg, is shared state that CollectReportData sets before the writers
' read it. Most loops poll the manager for cancellation and return at once, leaving rows already
' inserted in place.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.DirectoryServices
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.SharePoint.Publishing
Imports Pelvera.DockitSPMgrService.Logging

''' <summary>
''' The constructor has to run before any collection call, because it loads the table schema and
''' builds the insert command that all the writers share.
''' </summary>
Public Class EffectivePermissionsOfListItemsDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Supplies the site URL, job ID, account selection and directory server name, answers the
    ''' cancellation polls, and owns the job log that every catch block writes to.
    ''' </summary>
    Private _reportMgr As IReportManager
    ''' <summary>
    ''' Staging table for inserts. Each writer adds one row, calls Update and then clears the table
    ''' in a Finally block, so no more than one new row is pending at any moment.
    ''' </summary>
    Private dtListEffectivePermissions As New DataTable()
    Private sqlAdapter As New SqlDataAdapter
    Private _sqlconn As SqlClient.SqlConnection
    ''' <summary>
    ''' Used only in WitemEffectivePermissionsInfoIntoDB, for the directory naming-context check and
    ''' the group member traversal.
    ''' </summary>
    Private objCommonFunctions As New CommonFunctions
    Public Sub New(ByVal manager As IReportManager)
        _reportMgr = manager
        _reportMgr.Category = "List"

        _sqlconn = New SqlClient.SqlConnection(_reportMgr.ConnectionString)
        dtListEffectivePermissions = New Global.System.Data.DataTable
        ' Selecting every column lets the command builder derive an INSERT statement that covers
        ' all columns of the report table.
        sqlAdapter = New SqlDataAdapter("Select * from ReportEffectivePermissionsOfListItems", _reportMgr.ConnectionString)
        Dim commd As SqlCommandBuilder
        commd = New SqlCommandBuilder(sqlAdapter)
        sqlAdapter.InsertCommand = commd.GetInsertCommand()
        ' Fill gives the table the named columns (Web_URL, Item_URL, JobID and the rest) that the
        ' writers set by name. Rows loaded here come in as Unchanged, so Update inserts only rows
        ' added later, and the first Rows.Clear discards them.
        sqlAdapter.Fill(dtListEffectivePermissions)
    End Sub
    ''' <summary>
    ''' Holds the root web's user information list. The writers look up an assignment member's Title
    ''' in this list to find its Name value. If it is still Nothing when the effective-permission
    ''' path runs, reading Fields throws and the writer's catch logs the failure.
    ''' </summary>
    Dim oSPSg As SPList = Nothing
    Dim strItemUserAccountName As String = ""
    ''' <summary>
    ''' Reports on the given list inside the given web, for the accounts named by the manager's
    ''' ADUsers value. Errors from the site lookups are logged here. Errors from the writers are
    ''' logged inside the writers themselves.
    ''' </summary>
    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            strItemUserAccountName = _reportMgr.ADUsers
            If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                Return
            End If
            ' The comparison ignores case. Any other value, including an empty one, is treated as
            ' one account or a semicolon-separated list of accounts.
            If (String.Equals(strItemUserAccountName, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase)) Then
                ' Opens the site at the manager's URL, which is not necessarily the site of the
                ' web parameter. This branch does not stop after the root web, so the loop keeps
                ' enumerating the remaining webs even though only the root web triggers any work.
                Dim websSPSite As SPWebCollection = New SPSite(_reportMgr.Url).AllWebs
                For Each w As SPWeb In websSPSite
                    If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                        Return
                    End If
                    If w.IsRootWeb = True Then
                        oSPSg = w.SiteUserInfoList
                        ' The method's own web and list are passed, not w, so the report stays on
                        ' the requested list while the account list comes from the root web.
                        WitemEffectivePermissionsInfoIntoDB(list, web, oSPSg)
                    End If
                Next
            Else
                ' Same root-web search as above, but it stops at the first match. If no web
                ' reports IsRootWeb, oSPSg keeps whatever value an earlier call left, or Nothing.
                Dim webcollection As SPSite = New SPSite(_reportMgr.Url)
                For Each w As SPWeb In webcollection.AllWebs
                    If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                        Return
                    End If
                    If w.IsRootWeb = True Then
                        oSPSg = w.SiteUserInfoList
                        Exit For
                    End If
                Next
                If strItemUserAccountName.Contains(";") Then
                    ' Entries are not trimmed. For example, "DOMAIN\a; DOMAIN\b" yields "DOMAIN\a"
                    ' and " DOMAIN\b" with a leading space, and a trailing ";" adds an empty final
                    ' entry that is also passed on.
                    Dim Items() As String = Split(strItemUserAccountName, ";")

                    For ItemIndex As Integer = 0 To UBound(Items)
                        WriteItemEffectivePermissionsInfoIntoDB(web, list, Items(ItemIndex))
                    Next
                Else
                    WriteItemEffectivePermissionsInfoIntoDB(web, list, strItemUserAccountName)
                End If
            End If
        Catch ex As Exception
            ' Any failure ends collection for this call. The same message goes both to the
            ' component error log and to the job's report log.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListItemsDataCollector", "CollectReportData()", "All Users", ex.Message)
            _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString, _reportMgr.Url, "", ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Reports every entry of the user information list by its Name value. It then writes the
    ''' directory members of each domain group from SiteUsers. Does nothing when
    ''' oSpSGList is Nothing.
    ''' </summary>
    Private Sub WitemEffectivePermissionsInfoIntoDB(ListObject As SPList, Web As SPWeb, oSpSGList As SPList)

        Try
            If oSpSGList IsNot Nothing Then
                Dim oSPWItems As SPListItemCollection = oSpSGList.Items
                ' The Name field's ID is resolved once and reused for every entry. An entry whose
                ' Name value is Nothing throws on ToString, and the catch below then ends the walk
                ' for all remaining entries and groups.
                Dim nFieldId As Guid = oSpSGList.Fields.GetFieldByInternalName("Name").Id
                For Each oSpSG As SPListItem In oSPWItems
                    If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                        Return
                    End If
                    WriteItemEffectivePermissionsInfoIntoDB(Web, ListObject, oSpSG(nFieldId).ToString, oSpSG.DisplayName)
                Next
                oSPWItems = Nothing
                ' Lazy query over the SiteUsers of the web being reported, not the root web. It is
                ' evaluated when the loop below enumerates it.
                Dim UsersCol = (From o As SPUser In Web.SiteUsers
                                Where o.IsDomainGroup
                                Select o.LoginName)
                For Each User As String In UsersCol
                    If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                        Return
                    End If
                    ' The server name is fetched again for each group. When it is empty, that
                    ' group's directory members are not expanded or reported.
                    Dim adSERVERName As String = _reportMgr.ADServerName()
                    Dim username As String = ""
                    Dim password As String = ""
                    If Not adSERVERName = "" Then
                        Dim Xmldoc As New XmlDocument
                        ' The list starts with the group's own login. The group itself was
                        ' already written from the user information list, so only the other
                        ' entries the traversal leaves in the list are written below.
                        Dim Usernames As New List(Of String)
                        If Not Usernames.Contains(User) Then
                            Usernames.Add(User)
                        End If
                        ' When the naming context check fails, the list holds only the group
                        ' login, and nothing is written.
                        If objCommonFunctions.IsDirectoryServiceNamingContextValid(adSERVERName, username, password, "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser") = True Then
                            objCommonFunctions.GetADGroupMembersTraversal(adSERVERName, username, password, User, "", Usernames, False, Nothing, False)

                        End If
                        For Each Str As String In Usernames
                            If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                                Return
                            End If
                            ' The comparison ignores case, so a copy of the group login that
                            ' differs only in casing is skipped as well.
                            If String.Equals(Str, User, StringComparison.InvariantCultureIgnoreCase) Then
                                Continue For
                            End If
                            WriteItemEffectivePermissionsInfoIntoDB(Web, ListObject, Str)
                        Next
                    End If
                Next
                UsersCol = Nothing
            End If
        Catch ex As Exception
            ' A failure at any point, whether reading an entry or expanding a group, ends the
            ' whole walk. The message is logged to both logs.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListItemsDataCollector", "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser()", ex.Message)
            _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString, _reportMgr.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes report rows for one account, which may be a login name or a display name, on the
    ''' items of sp_List. It works in three passes. The first reports direct assignments when the
    ''' account names a SharePoint group of the web. The second, only if the first wrote nothing,
    ''' reports the account's effective permissions per item. The third walks the list's subfolders.
    ''' </summary>
    Private Sub WriteItemEffectivePermissionsInfoIntoDB(ByVal web As SPWeb, ByVal sp_List As SPList, ByVal UserAccount As String, Optional ByVal ItemDisplayName As String = "")
        Try
            Dim ItemPpermissionInfo As SPPermissionInfo = Nothing
            Dim UsersType As String = ""
            ' Lazy query for SharePoint groups of the web whose Name or LoginName matches the
            ' account, ignoring case. It is empty for plain users and directory groups, which
            ' leaves bNeedsToCheckCSOM True.
            Dim collectionGroups = (From o As SPGroup In web.Groups
                       Where String.Equals(o.Name, UserAccount, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(o.LoginName, UserAccount, StringComparison.InvariantCultureIgnoreCase)
                       Select o)
            ' Becomes False as soon as one direct group binding is written on any item. The
            ' effective-permission pass is then skipped for the whole list, but the folder walk
            ' still runs with its own per-item flag.
            Dim bNeedsToCheckCSOM As Boolean = True
            If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                Return
            End If
            ' Built once here and reused by every GetItems call below. It is then handed to the
            ' folder walk, which changes its Folder property.
            Dim squery As New SPQuery()
            squery.ViewAttributes = "Scope=" + """" + "RecursiveAll" + """"
            squery.Query = "<View><Query><OrderBy><FieldRef Name=" + """" + "FileLeafRef" + """" + "/></OrderBy></Query></View>"
            squery.ViewXml = "<View><Query><OrderBy><FieldRef Name=" + """" + "FileLeafRef" + """" + "/></OrderBy></Query></View>"
            For Each item In collectionGroups

                If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                    Return
                End If
                ' The Count check executes the query, and the For Each line below executes it a
                ' second time.
                If sp_List.GetItems(squery).Count > 0 Then
                    For Each item1 As SPListItem In sp_List.GetItems(squery)
                        If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                            Return
                        End If
                        Dim collectroleAssignments As SPRoleAssignmentCollection = item1.RoleAssignments
                        ' The count is used as a Boolean, so any nonzero count enters the loop.
                        ' Items with no role assignments only produce a log line.
                        If collectroleAssignments.Count Then
                            For Each roleAssign As SPRoleAssignment In collectroleAssignments
                                If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                                    Return
                                End If
                                ' Only assignments whose member matches the group are reported.
                                ' Assignments to other principals on the same item are ignored in
                                ' this pass.
                                If item.Name.ToString() = roleAssign.Member.ToString() Then
                                    Dim rolecol As SPRoleDefinitionBindingCollection = roleAssign.RoleDefinitionBindings
                                    For Each roleDefinition As SPRoleDefinition In rolecol
                                        If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                                            Return
                                        End If
                                        Dim s As String = ""
                                        s = roleDefinition.Name.ToString()
                                        bNeedsToCheckCSOM = False
                                        ' The row is labelled "SharePoint Group", carries the
                                        ' binding's name and description, and takes its identity
                                        ' columns from the group.
                                        AddListPermissionsToDatatable(web, sp_List, roleDefinition.Description, "SharePoint Group", s, item, roleAssign.Member.ToString(), False, False, True, item1)
                                    Next
                                    rolecol = Nothing
                                End If
                            Next
                            collectroleAssignments = Nothing
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteItemEffectivePermissionsInfoIntoDB()", "User '" + UserAccount + "' does not have permission in the item '" + item1.Name + "'")
                        End If
                    Next
                End If
            Next
            Dim checkcamlPermissionInfo As Boolean = False
            If bNeedsToCheckCSOM = True Then
                For Each item1 As SPListItem In sp_List.GetItems(squery)
                    If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                        Return
                    End If

                    ' This call sits outside the inner Try. If it throws, the outer catch ends the
                    ' method, which skips the remaining items and the folder walk.
                    ItemPpermissionInfo = item1.GetUserEffectivePermissionInfo(UserAccount)
                    Dim RoleCount As System.Int32
                    ' The inner Try covers only reading the assignment count. If that read fails,
                    ' the item is logged and skipped, and the loop moves on.
                    Try
                        If (Not (ItemPpermissionInfo) Is Nothing) Then
                            RoleCount = ItemPpermissionInfo.RoleAssignments.Count
                        End If
                        checkcamlPermissionInfo = True
                    Catch ex2 As System.Exception
                        checkcamlPermissionInfo = False
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString, _reportMgr.Url, "", ex2.Message)
                    End Try
                    If checkcamlPermissionInfo = True Then
                        ' A zero count writes nothing for this item.
                        If (RoleCount <> 0) Then
                            Dim AllSiteUsers As SPUserCollection = web.SiteUsers
                            Dim roledefname As New List(Of String)
                            For i As Integer = 0 To RoleCount - 1

                                ' Each effective assignment names a principal through which the
                                ' account gets access, either the account itself or a group that
                                ' contains it.
                                Dim sAssign As SPRoleAssignment = ItemPpermissionInfo.RoleAssignments(i)

                                Dim rolecol As SPRoleDefinitionBindingCollection = sAssign.RoleDefinitionBindings
                                Dim rolecount2 As Integer = rolecol.Count
                                Dim itemname As String = String.Empty

                                Try
                                    ' Sets Account_Type from the site user whose login or name
                                    ' matches the account. UsersType is declared at method level,
                                    ' so when no site user matches it keeps the value from an
                                    ' earlier assignment, or stays empty.
                                    Dim AsUser = (From o As SPUser In web.SiteUsers
                                                       Where String.Equals(o.LoginName, UserAccount, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(o.Name, UserAccount, StringComparison.InvariantCultureIgnoreCase)
                                                       Select o)
                                    For Each User As SPUser In AsUser
                                        If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                                            Return
                                        End If
                                        If User.IsDomainGroup = True Then
                                            UsersType = "AD Group"
                                        Else
                                            UsersType = "User"
                                        End If
                                    Next

                                Catch ex2 As System.Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteItemEffectivePermissionsInfoIntoDB()-No such user found in Collection method-", ex2.Message & vbTab & Err.Description & vbTab & web.Url)
                                    _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString, _reportMgr.Url, "", ex2.Message)
                                End Try

                                Dim oSPH As SPFieldCollection = oSPSg.Fields
                                Dim nFieldId As Guid = oSPH.GetFieldByInternalName("Name").Id
                                Dim userInfoItems As SPListItemCollection = oSPSg.Items
                                Dim titleFieldId As Guid = oSPH.GetFieldByInternalName("Title").Id
                                ' Takes the first user-information entry whose Title equals the
                                ' assignment member's name, and uses its Name value as Groupname.
                                ' When no entry matches, Groupname stays empty.
                                Dim matchingItems = (From o As SPListItem In userInfoItems
                                                     Where String.Equals(o(titleFieldId).ToString(), sAssign.Member.Name, StringComparison.InvariantCultureIgnoreCase)
                                                     Select o)
                                Dim Groupname As String = ""
                                For Each oItem As SPListItem In matchingItems
                                    If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                                        Return
                                    End If
                                    'Get the SPgroup name from the AD Usergroup for the current ADgroup
                                    Groupname = oItem(nFieldId).ToString()
                                    Exit For
                                Next

                                ' Writes one row per permission level in the binding. With no
                                ' bindings, the Else branch writes a single row that leaves
                                ' Description and Permission_Levels empty.
                                If rolecount2 > 0 Then
                                    For rolecount3 As Integer = 0 To rolecount2 - 1

                                        Dim parentrow As DataRow = Nothing
                                        parentrow = dtListEffectivePermissions.NewRow()
                                        parentrow("Web_URL") = web.Url
                                        parentrow("Web_Title") = web.Title
                                        parentrow("List_Name") = sp_List.Title
                                        parentrow("Item_URL") = item1.Url

                                        parentrow("Item_Type") = item1.ContentType.Name
                                        parentrow("Item_Name") = item1.Name
                                        parentrow("User_Or_Group") = UserAccount
                                        Try
                                            ' If EnsureUser fails, the failure is logged and the
                                            ' row is still written, with Display_Name left unset.
                                            Dim spuser As SPUser = web.EnsureUser(UserAccount)
                                            parentrow("Display_Name") = spuser.Name
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListItemsDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                            _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString, _reportMgr.Url, "", ex.Message)
                                        End Try
                                        parentrow("JobID") = _reportMgr.JobID
                                        parentrow("Permission_Inherited_From") = IIf(String.Equals(UserAccount, Groupname, StringComparison.InvariantCultureIgnoreCase), "Given directly", sAssign.Member.Name)
                                        parentrow("Description") = rolecol(rolecount3).Description
                                        parentrow("Permission_Levels") = rolecol(rolecount3).Name
                                        parentrow("Account_Type") = UsersType
                                        dtListEffectivePermissions.Rows.Add(parentrow)
                                        If Not parentrow Is Nothing Then
                                            parentrow = Nothing
                                        End If
                                        ' The Finally block removes the row even when the insert
                                        ' fails, so a failed row is not retried by the next
                                        ' Update. The exception then reaches the outer catch and
                                        ' ends the method.
                                        Try
                                            sqlAdapter.Update(dtListEffectivePermissions)
                                        Finally
                                            dtListEffectivePermissions.Rows.Clear()
                                        End Try
                                    Next
                                Else

                                    ' This row is written once for the assignment as a whole, not
                                    ' once per level, because there are no levels to list.
                                    Dim parentrowLabel As DataRow = Nothing
                                    parentrowLabel = dtListEffectivePermissions.NewRow()
                                    parentrowLabel("Web_URL") = web.Url
                                    parentrowLabel("Web_Title") = web.Title
                                    parentrowLabel("List_Name") = sp_List.Title
                                    parentrowLabel("Item_URL") = item1.Url
                                    parentrowLabel("Item_Type") = item1.ContentType.Name
                                    parentrowLabel("Item_Name") = item1.Name
                                    parentrowLabel("User_Or_Group") = UserAccount
                                    Try
                                        Dim spuser As SPUser = web.EnsureUser(UserAccount)
                                        parentrowLabel("Display_Name") = spuser.Name
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListItemsDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                        _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString, _reportMgr.Url, "", ex.Message)
                                    End Try
                                    parentrowLabel("JobID") = _reportMgr.JobID
                                    parentrowLabel("Permission_Inherited_From") = IIf(String.Equals(UserAccount, Groupname, StringComparison.InvariantCultureIgnoreCase), "Given directly", sAssign.Member.Name)
                                    parentrowLabel("Account_Type") = UsersType
                                    dtListEffectivePermissions.Rows.Add(parentrowLabel)
                                    If Not parentrowLabel Is Nothing Then
                                        parentrowLabel = Nothing
                                    End If
                                    Try
                                        sqlAdapter.Update(dtListEffectivePermissions)
                                    Finally
                                        dtListEffectivePermissions.Rows.Clear()
                                    End Try
                                End If
                            Next

                        End If
                    End If
                Next
            End If
            ' The folder walk runs whatever the first two passes found, unless cancellation or an
            ' exception ended the method first.
            Recursive_CSOMFolderPermission(sp_List.RootFolder.SubFolders, squery, UserAccount, sp_List, web)
        Catch ex As Exception
            ' Logs the account and web URL along with the message, then gives up on this account.
            ' The caller moves on to the next account.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListItemsDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", ex.Message, UserAccount, web.Url)
            _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString, _reportMgr.Url, "", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the folder tree depth-first, reporting the items of each folder before recursing into
    ''' its subfolders, with the same group and effective-permission checks as the list-level
    ''' passes. It has no catch of its own, so an exception propagates to the catch in
    ''' WriteItemEffectivePermissionsInfoIntoDB, which logs it and stops the walk.
    ''' </summary>
    Private Sub Recursive_CSOMFolderPermission(subfolders As SPFolderCollection, squery As SPQuery, UserAccount As String, sp_List As SPList, web As SPWeb)
        Dim itemPermissionInfo As SPPermissionInfo = Nothing
        For Each subfold As SPFolder In subfolders
            Dim checkcamlPermissionInfo As Boolean
            Dim UserType As String = ""
            ' The recursive call below reassigns squery.Folder. Setting it at the top of each
            ' iteration is what points the shared query back at the current sibling folder.
            squery.Folder = subfold
            squery.ViewAttributes = "Scope=" + """" + "RecursiveAll" + """"
            squery.Query = "<View><Query><OrderBy><FieldRef Name=" + """" + "FileLeafRef" + """" + "/></OrderBy></Query></View>"
            squery.ViewXml = "<View><Query><OrderBy><FieldRef Name=" + """" + "FileLeafRef" + """" + "/></OrderBy></Query></View>"
            Dim Listcollection As SPListItemCollection = sp_List.GetItems(squery)
            For Each item1 As SPListItem In Listcollection
                ' The group lookup is rebuilt for every item, and the flag below is reset for
                ' every item. A direct group binding therefore suppresses the effective-permission
                ' check only for the item where it was found, unlike the list-level pass.
                Dim collectionGroups1 = (From o As SPGroup In web.Groups
                           Where String.Equals(o.Name, UserAccount, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(o.LoginName, UserAccount, StringComparison.InvariantCultureIgnoreCase)
                           Select o)
                Dim bNeedsToCheckCSOM As Boolean = True
                For Each item As SPGroup In collectionGroups1

                    If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                        Return
                    End If
                    ' Executes the folder query again only to test its count, once for each
                    ' matching group and each item.
                    If sp_List.GetItems(squery).Count > 0 Then
                        Dim collectroleAssignments As SPRoleAssignmentCollection = item1.RoleAssignments
                        If collectroleAssignments.Count Then
                            For Each roleAssign As SPRoleAssignment In collectroleAssignments
                                If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                                    Return
                                End If

                                If item.Name.ToString() = roleAssign.Member.ToString() Then
                                    Dim rolecol As SPRoleDefinitionBindingCollection = roleAssign.RoleDefinitionBindings
                                    For Each roleDefinition As SPRoleDefinition In rolecol
                                        Dim s As String = ""
                                        s = roleDefinition.Name.ToString()
                                        bNeedsToCheckCSOM = False

                                        AddListPermissionsToDatatable(web, sp_List, roleDefinition.Description, "SharePoint Group", s, item, roleAssign.Member.ToString(), False, False, True, item1)
                                    Next
                                    rolecol = Nothing
                                End If
                            Next
                            collectroleAssignments = Nothing
                        End If
                    End If
                Next
                collectionGroups1 = Nothing
                If bNeedsToCheckCSOM = True Then
                    Try
                        ' Errors from the effective-permission lookup are ignored here, and the
                        ' code continues with the null check below.
                        itemPermissionInfo = item1.GetUserEffectivePermissionInfo(UserAccount)
                    Catch ex As Exception

                    End Try
                    Dim RoleCount As System.Int32

                    Try
                        If (Not (itemPermissionInfo) Is Nothing) Then
                            RoleCount = itemPermissionInfo.RoleAssignments.Count
                        End If
                        checkcamlPermissionInfo = True
                    Catch ex2 As System.Exception
                        checkcamlPermissionInfo = False
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
                        _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString, _reportMgr.Url, "", ex2.Message)
                    End Try
                    If checkcamlPermissionInfo = True Then
                        If (RoleCount <> 0) Then
                            Dim AllSiteUsers As SPUserCollection = web.SiteUsers
                            Dim roledefname As New List(Of String)
                            For i As Integer = 0 To RoleCount - 1

                                Dim sAssign As SPRoleAssignment = itemPermissionInfo.RoleAssignments(i)

                                Dim rolecol As SPRoleDefinitionBindingCollection = sAssign.RoleDefinitionBindings
                                Dim rolecount2 As Integer = rolecol.Count

                                Try
                                    Dim AsUser = (From o As SPUser In web.SiteUsers
                                                       Where String.Equals(o.LoginName, UserAccount, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(o.Name, UserAccount, StringComparison.InvariantCultureIgnoreCase)
                                                       Select o)
                                    ' UserType is declared inside the folder loop, so it starts
                                    ' out empty for each folder and then keeps the last
                                    ' classification made within that folder.
                                    For Each User As SPUser In AsUser
                                        If User.IsDomainGroup = True Then
                                            UserType = "AD Group"
                                        Else
                                            UserType = "User"
                                        End If
                                    Next

                                Catch ex2 As System.Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteItemEffectivePermissionsInfoIntoDB()-No such user found in Collection method-", ex2.Message & vbTab & Err.Description & vbTab & web.Url)
                                    _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString, _reportMgr.Url, "", ex2.Message)
                                End Try

                                Dim oSPH As SPFieldCollection = oSPSg.Fields
                                Dim nFieldId As Guid = oSPH.GetFieldByInternalName("Name").Id
                                Dim userInfoItems As SPListItemCollection = oSPSg.Items
                                Dim titleFieldId As Guid = oSPH.GetFieldByInternalName("Title").Id
                                Dim matchingItems = (From o As SPListItem In userInfoItems
                                                     Where String.Equals(o(titleFieldId).ToString(), sAssign.Member.Name, StringComparison.InvariantCultureIgnoreCase)
                                                     Select o)
                                Dim Groupname As String = ""
                                For Each oItem As SPListItem In matchingItems
                                    'Get the SPgroup name from the AD Usergroup for the current ADgroup
                                    Groupname = oItem(nFieldId).ToString()
                                    Exit For
                                Next

                                If rolecount2 > 0 Then
                                    For rolecount3 As Integer = 0 To rolecount2 - 1

                                        Dim parentrow As DataRow = Nothing
                                        parentrow = dtListEffectivePermissions.NewRow()
                                        parentrow("Web_URL") = web.Url
                                        parentrow("Web_Title") = web.Title
                                        parentrow("List_Name") = sp_List.Title
                                        parentrow("Item_URL") = item1.Url

                                        parentrow("Item_Type") = item1.ContentType.Name
                                        parentrow("Item_Name") = item1.Name
                                        parentrow("User_Or_Group") = UserAccount
                                        ' Rows from the folder walk do not set Display_Name; only
                                        ' the list-level pass fills it through EnsureUser.
                                        parentrow("Permission_Inherited_From") = IIf(String.Equals(UserAccount, Groupname, StringComparison.InvariantCultureIgnoreCase), "Given directly", sAssign.Member.Name)
                                        parentrow("Description") = rolecol(rolecount3).Description
                                        parentrow("Permission_Levels") = rolecol(rolecount3).Name
                                        parentrow("Account_Type") = UserType
                                        parentrow("JobID") = _reportMgr.JobID
                                        dtListEffectivePermissions.Rows.Add(parentrow)
                                        If Not parentrow Is Nothing Then
                                            parentrow = Nothing
                                        End If
                                        ' Same pattern as the list-level pass: insert the single
                                        ' pending row, then clear the table even when the insert
                                        ' fails.
                                        Try
                                            sqlAdapter.Update(dtListEffectivePermissions)
                                        Finally
                                            dtListEffectivePermissions.Rows.Clear()
                                        End Try
                                    Next
                                Else

                                    Dim parentrowLabel As DataRow = Nothing
                                    parentrowLabel = dtListEffectivePermissions.NewRow()
                                    parentrowLabel("Web_URL") = web.Url
                                    parentrowLabel("Web_Title") = web.Title
                                    parentrowLabel("List_Name") = sp_List.Title
                                    parentrowLabel("Item_URL") = item1.Url
                                    parentrowLabel("Item_Type") = item1.ContentType.Name
                                    parentrowLabel("Item_Name") = item1.Name
                                    parentrowLabel("User_Or_Group") = UserAccount
                                    parentrowLabel("Permission_Inherited_From") = IIf(String.Equals(UserAccount, Groupname, StringComparison.InvariantCultureIgnoreCase), "Given directly", sAssign.Member.Name)
                                    parentrowLabel("Account_Type") = UserType
                                    parentrowLabel("JobID") = _reportMgr.JobID
                                    dtListEffectivePermissions.Rows.Add(parentrowLabel)
                                    If Not parentrowLabel Is Nothing Then
                                        parentrowLabel = Nothing
                                    End If
                                    Try
                                        sqlAdapter.Update(dtListEffectivePermissions)
                                    Finally
                                        dtListEffectivePermissions.Rows.Clear()
                                    End Try
                                End If
                            Next

                        End If
                    End If
                End If
            Next
            ' Recursion goes one level deeper for each nested folder, and folders with no
            ' subfolders end the descent.
            If subfold.SubFolders.Count > 0 Then
                Recursive_CSOMFolderPermission(subfold.SubFolders, squery, UserAccount, sp_List, web)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Inserts one report row for a SharePoint group's role binding on a list item. Both callers
    ''' pass isSharepointGroup False and Itemdatalevel True, so the identity and item columns are
    ''' filled and Item must not be Nothing.
    ''' </summary>
    Private Sub AddListPermissionsToDatatable(web As SPWeb, sp_List As SPList, description As String, ByVal UserType As String, ByVal PermissionLevels As String, ByVal GrpOrUser As SPGroup, ByVal DirectPermissions As String, Optional ByVal isSharepointGroup As Boolean = False, Optional ByVal Itemlevel As String = "", Optional ByVal Itemdatalevel As Boolean = False, Optional ByVal Item As SPListItem = Nothing)
        Try
            If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
                Return
            End If
            Dim parentrow As DataRow = Nothing
            parentrow = dtListEffectivePermissions.NewRow()
            parentrow("Web_URL") = web.Url
            parentrow("Web_Title") = web.Title
            parentrow("List_Name") = sp_List.Title
            ' When isSharepointGroup is True, the Display_Name, User_Or_Group, Description and
            ' Permission_Inherited_From columns are left unset.
            If isSharepointGroup = False Then
                parentrow("Display_Name") = GrpOrUser.Name
                parentrow("User_Or_Group") = GrpOrUser.Name
                parentrow("Description") = description
                ' This is an ordinal, case-sensitive comparison. A group name equal to
                ' DirectPermissions yields "Given directly"; otherwise the column names
                ' DirectPermissions.
                parentrow("Permission_Inherited_From") = IIf(String.Equals(GrpOrUser.Name, DirectPermissions), "Given directly", DirectPermissions)
            End If
            If Itemdatalevel = True Then
                parentrow("Item_URL") = Item.Url
                parentrow("Item_Name") = Item.Name
                parentrow("Item_Type") = Item.ContentType.Name
            End If
            parentrow("Account_Type") = UserType
            parentrow("Permission_Levels") = PermissionLevels

            parentrow("JobID") = _reportMgr.JobID
            dtListEffectivePermissions.Rows.Add(parentrow)
            If Not parentrow Is Nothing Then
                parentrow = Nothing
            End If
            ' The insert and the clear follow the same one-row-at-a-time pattern as the other
            ' writers, so a failed insert leaves no staged row behind.
            Try
                sqlAdapter.Update(dtListEffectivePermissions)
            Finally
                dtListEffectivePermissions.Rows.Clear()
            End Try
        Catch ex As Exception
            ' A failure writes no row, and the calling loop carries on with the next binding.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListItemsDataCollector", "AddListPermissionsToDatatable()", Err.Number & vbTab & Err.Description & vbTab & web.Url)

            _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url(), "", ex.Message)
        End Try
    End Sub
End Class
