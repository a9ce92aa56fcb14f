' Collects, for one SharePoint list, the permission levels that users, SharePoint groups and
' members of Active Directory groups hold, and inserts one row per finding into the
' ReportEffectivePermissionsOfLists table. The constructor loads that table's columns and builds
' an insert command. CollectReportData then takes one of two paths: it walks the root web's user
' information list and every expanded domain group, or it takes the semicolon-separated logins set
' on the report manager. Either way it hands each login to WriteListPermissionsInfoIntoDB, which
' reports direct SharePoint group bindings through AddListPermissionsToDatatable and otherwise
' asks the list for the login's effective permission info. Every row goes to the database in its
' own adapter update, and the shared table is emptied straight after. The job's cancel flag is
' polled inside each loop, and failures are logged to two logs and not rethrown.
#Region "Imports"

Imports Microsoft.SharePoint

#End Region


''' <summary>
''' Every write in an instance goes through the one dt and da pair, which holds at most one pending
''' row between NewRow and the Clear that follows its update.
''' </summary>
Public Class EffectivePermissionsOfListsDataCollector

    Implements ICollectReport

#Region "Private Variables"

    Dim _reportManager As IReportManager
    ''' <summary>
    ''' Gets its columns from the Fill in the constructor, so every dt.NewRow() call has the report
    ''' columns such as Web_URL and JobID.
    ''' </summary>
    Private dt As New DataTable()
    ''' <summary>
    ''' Select-all adapter. Update sends only rows in the Added state, using the insert command
    ''' taken from the command builder.
    ''' </summary>
    Private da As New SqlClient.SqlDataAdapter
    Private conn As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Root web's user information list, set by CollectReportData before any login is written.
    ''' WriteListPermissionsInfoIntoDB reads its Title and Name fields to decide
    ''' Permission_Inherited_From.
    ''' </summary>
    Private cSiteUsers As SPList = Nothing
    ''' <summary>
    ''' Copy of the manager's selection: either the fixed all-users phrase or one or more logins
    ''' separated by semicolons.
    ''' </summary>
    Private adUsers As String = ""

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Inializes a new instance of the <see cref="EffectivePermissionsOfListsDataCollector" /> class.
    ''' </summary>
    ''' <param name="manager">The manager.</param>
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "List"


        conn = New SqlClient.SqlConnection(_reportManager.ConnectionString)
        dt = New DataTable()
        ' Fill does two jobs here: it gives dt the table's schema, which the NewRow calls rely on,
        ' and it loads the existing rows as Unchanged, so a later Update does not send them again.
        da = New SqlClient.SqlDataAdapter("Select * from ReportEffectivePermissionsOfLists", _reportManager.ConnectionString)
        Dim cb As SqlClient.SqlCommandBuilder = New SqlClient.SqlCommandBuilder(da)
        ' Only an INSERT is needed, because this class only adds rows. Rows are removed from dt
        ' with Clear, not marked deleted, so no UPDATE or DELETE is ever generated.
        da.InsertCommand = cb.GetInsertCommand()
        da.Fill(dt)

    End Sub

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Collects the report data.
    ''' </summary>
    ''' <param name="web">The web.</param>
    ''' <param name="list">The list.</param>
    ''' <param name="listItem">The list item.</param>
    ''' <param name="webApplication">The web application.</param>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' The selection is read again on each call, so each list processed uses the manager's
            ' current value.
            adUsers = _reportManager.ADUsers
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
            Dim collWeb As SPWebCollection
            Dim objWeb As SPWeb
            ' The fixed phrase, compared without regard to case, selects the full user information
            ' list plus the expanded domain groups. Any other value is treated as a list of
            ' logins.
            If String.Equals("All users/groups in the site collection", adUsers, StringComparison.InvariantCultureIgnoreCase) Then

                ' From AllWebs only the root web is used, since its user information list covers
                ' the site collection. The web passed in, not objWeb, is handed on, so the rows
                ' describe the list being collected.
                collWeb = New SPSite(_reportManager.Url).AllWebs

                For Each objWeb In collWeb
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                    If objWeb.IsRootWeb Then
                        cSiteUsers = objWeb.SiteUserInfoList
                        CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser(list, web, cSiteUsers)


                    End If

                Next
            Else
                ' This loop only finds the root web so that cSiteUsers is set before any login is
                ' written. It stops at the first root web.
                Dim CurrentSc As New SPSite(_reportManager.Url)

                For Each rootweb As SPWeb In CurrentSc.AllWebs
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                    If rootweb.IsRootWeb Then
                        cSiteUsers = rootweb.SiteUserInfoList
                        Exit For
                    End If
                Next

                Dim arr() As String
                ' Example: "domain\a;domain\b" splits into two logins, each written on its own. A
                ' trailing semicolon adds an empty entry, for which the effective-permission
                ' lookup is skipped.
                If adUsers.Contains(";") Then
                    arr = Split(adUsers, ";")
                    For i As Integer = 0 To UBound(arr)
                        WriteListPermissionsInfoIntoDB(web, list, arr(i))

                    Next
                Else
                    WriteListPermissionsInfoIntoDB(web, list, Me.adUsers)

                End If

            End If

        Catch ex As Exception
            ' The error is logged to both the error log and the job's report log and is not
            ' rethrown, so a failure ends only this call.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListsDataCollector", "CollectReportData()", New String() {"All Users", ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try

    End Sub
#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Writes the list permissions info into database for every user of the site and every member of its AD groups.
    ''' </summary>
    ''' <param name="objList">The object list.</param>
    ''' <remarks></remarks>
    Private Sub CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser(ByVal objList As SPList, ByVal objWeb As SPWeb, ByVal lstUsers As SPList)
        ' Feeds WriteListPermissionsInfoIntoDB in two passes. The first pass takes every item of
        ' the user information list, using its Name field as the login and passing its display
        ' name. The second pass takes each member found by expanding the web's domain groups
        ' against the configured directory server. A null list writes nothing.
        Try


            If Not lstUsers Is Nothing Then
                Dim objListItemCollection As SPListItemCollection
                objListItemCollection = lstUsers.Items
                Dim nameFieldId As Guid
                ' The Name field id is looked up once, outside the loop, and reused to read each
                ' item's login.
                nameFieldId = lstUsers.Fields.GetFieldByInternalName("Name").Id
                For Each objListItemUsers As SPListItem In objListItemCollection
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                    WriteListPermissionsInfoIntoDB(objWeb, objList, objListItemUsers(nameFieldId).ToString(), objListItemUsers.DisplayName)
                Next

                objListItemCollection = Nothing
                ' Only domain groups are expanded, each starting from its LoginName. The query is
                ' deferred and runs when the loop enumerates it.
                Dim grList As IEnumerable(Of String) = objWeb.SiteUsers.Cast(Of SPUser)().Where(Function(o) _
                                                                                                  o.IsDomainGroup) _
                                                                                                   .Select(Function(o) _
                                                                                                           o.LoginName)

                For Each prm As String In grList

                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                    Dim con As String
                    Dim user As String
                    Dim pass As String
                    con = _reportManager.ADServerName
                    user = ""
                    pass = ""
                    ' With no AD server configured, domain groups are not expanded. Empty
                    ' user and password values are passed to the directory calls.
                    If con <> "" Then
                        Dim ADDoc As New Xml.XmlDocument
                        ' The list is rebuilt for each domain group and starts with the
                        ' group's own login. The group itself was already reported from the
                        ' user information list, so it is passed over below.
                        Dim list As New List(Of String)
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                        If list.Contains(prm) = False Then
                            list.Add(prm)

                        End If
                        ' Members are added to the list only when the naming-context check
                        ' succeeds. Otherwise the list holds only the group login, which the loop
                        ' below skips, so nothing is written for that group.
                        If objCommonFunctions.IsDirectoryServiceNamingContextValid(con, user, pass, "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser") Then
                            objCommonFunctions.GetADGroupMembersTraversal(con, user, pass, prm, "", list, False, Nothing, False)
                        End If

                        For Each perm As String In list

                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                            If String.Equals(perm, prm, StringComparison.InvariantCultureIgnoreCase) Then
                                Continue For
                            End If
                            ' Members found through the directory get an empty display name. A
                            ' member of two groups is written once per group, because the list is
                            ' rebuilt for each group.
                            WriteListPermissionsInfoIntoDB(objWeb, objList, perm, "")

                        Next

                    End If
                Next


                grList = Nothing
            End If
        Catch ex As Exception
            ' Any failure ends both passes for this call. Rows already inserted stay in the
            ' database.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListsDataCollector", "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try

    End Sub


    ''' <summary>
    ''' Writes the list effective permissions info into database.
    ''' </summary>
    ''' <param name="objWeb">The object web.</param>
    ''' <param name="objList">The object list.</param>
    ''' <param name="userlogin">The userlogin.</param>
    ''' <param name="displayName">The display name.</param>
    Private Sub WriteListPermissionsInfoIntoDB(ByVal objWeb As SPWeb, ByVal objList As SPList, ByVal userlogin As String, Optional ByVal displayName As String = "")
        ' Chooses between two sources for a login. If the login names a SharePoint group of the
        ' web that has a binding with role definitions on the list, one SharePoint Group row is
        ' written per role definition. Only when no such row was written is the list asked for the
        ' login's effective permission info. That branch writes one row per permission level of
        ' each role assignment, or one row without levels when an assignment has none.
        Dim oPerm As SPPermissionInfo
        Dim oPermission As SPRoleDefinitionBindingCollection
        Dim userType As String
        Dim perfrmLevel As String
        Dim crntWebUsrsInGroup As IEnumerable(Of SPGroup)
        Dim oRoles As SPRoleAssignmentCollection
        Dim lookupSucceeded As Boolean
        Dim perCount As Integer

        Try
            If Not objWeb Is Nothing And CommonFunctions.IsValidURL(objWeb.Url) Then
                oPerm = Nothing
                userType = ""
                ' Groups match on either Name or LoginName, ignoring case. The query runs only
                ' when the loop below enumerates it.
                crntWebUsrsInGroup = (From gp As SPGroup In objWeb.Groups() _
                    Where (String.Equals(gp.Name, userlogin, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(gp.LoginName, userlogin, StringComparison.InvariantCultureIgnoreCase))
                    Select gp)
                Dim noUniPerm As Boolean

                noUniPerm = True
                'check user has permission to the web (inherit , Unique perm)
                For Each grp As SPGroup In crntWebUsrsInGroup
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                    oRoles = objList.RoleAssignments
                    If oRoles.Count <> 0 Then
                        For Each role As SPRoleAssignment In oRoles

                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                            ' If Retrieved group has any permission in current list

                            If grp.Name.ToString() = role.Member.ToString() Then

                                oPermission = role.RoleDefinitionBindings

                                For Each roleDef As SPRoleDefinition In oPermission

                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                                    perfrmLevel = ""

                                    perfrmLevel = roleDef.Name.ToString()

                                    noUniPerm = False


                                    ' The role definition's description goes to the Description
                                    ' column and its name to Permission_Levels. Passing
                                    ' role.Member as the login makes Permission_Inherited_From
                                    ' read "Given directly", since it equals the group name
                                    ' checked above.
                                    AddListPermissionsToDatatable(objWeb, objList, roleDef.Description, "SharePoint Group", perfrmLevel, grp, role.Member.ToString())

                                Next
                                oPermission = Nothing
                            End If
                        Next
                    End If
                Next
                crntWebUsrsInGroup = Nothing
                lookupSucceeded = False
                ' noUniPerm is still True when no group row was written. That covers a login that
                ' is not a group, a group with no binding on the list, and a binding without role
                ' definitions.
                If noUniPerm Then

                    Try

                        ' With an empty login the lookup is skipped. oPerm stays Nothing and
                        ' perCount stays 0, so this branch writes no rows.
                        If userlogin <> "" Then
                            oPerm = objList.GetUserEffectivePermissionInfo(userlogin)
                        End If

                        If Not oPerm Is Nothing Then
                            perCount = oPerm.RoleAssignments.Count
                        End If
                        ' lookupSucceeded records whether the lookup finished without throwing.
                        ' On a failure it is logged and the login gets no effective-permission
                        ' rows.
                        lookupSucceeded = True
                    Catch ex As Exception
                        lookupSucceeded = False
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteReportCategory", "WriteSiteEffectivePermissionsInfoIntoDB()", New String() {Err.Number & vbTab & Err.Description & vbTab & objWeb.Url})
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                    End Try

                    If lookupSucceeded Then
                        If perCount <> 0 Then

                            Dim oObsUsers As SPUserCollection = objWeb.SiteUsers
                            Dim userLogins As New List(Of String)
                            For i As Integer = 0 To perCount - 1
                                ' Each role assignment in the effective permission info is one
                                ' path by which the login gets access, through its own assignment
                                ' or through the assignment's member.
                                Dim roleAssignment As SPRoleAssignment = oPerm.RoleAssignments.Item(i)
                                oPermission = roleAssignment.RoleDefinitionBindings
                                Dim permLevelCount As Integer = oPermission.Count
                                Try

                                    ' The lookup depends only on userlogin, so it gives the same
                                    ' result for every assignment. When no site user matches,
                                    ' userType stays empty.
                                    Dim mmbr As IEnumerable(Of SPUser) = (From grp As Object In objWeb.SiteUsers Let gps As SPUser = CType(grp, SPUser) Where (String.Equals(gps.LoginName, userlogin, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(gps.Name, userlogin, StringComparison.InvariantCultureIgnoreCase)) Select gps)
                                    For Each usr As SPUser In mmbr

                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                                        If usr.IsDomainGroup Then
                                            userType = "AD Group"
                                        Else
                                            userType = "User"
                                        End If
                                    Next

                                Catch ex As Exception
                                    ' A failure here loses only the account type. The rows below
                                    ' are still written.
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListReportCategory", "WriteListffectivePermissionsInfoIntoDB()-No such user found in Collection method-", New String() {ex.Message & vbTab & Err.Description & vbTab & objWeb.Url})
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                                End Try


                                Dim fieldColl As SPFieldCollection
                                Dim nameFieldId As Guid
                                ' Precondition: cSiteUsers must already be set by
                                ' CollectReportData. Its Title and Name fields turn the assignment
                                ' member's name into a login.
                                fieldColl = cSiteUsers.Fields
                                nameFieldId = fieldColl.GetFieldByInternalName("Name").Id
                                Dim objListItemColl As SPListItemCollection
                                objListItemColl = cSiteUsers.Items
                                Dim titleFieldId As Guid = fieldColl.GetFieldByInternalName("Title").Id
                                Dim effectivepermission As IEnumerable(Of SPListItem) = (From lstitm As Object In objListItemColl Let lstitmcs As SPListItem = CType(lstitm, SPListItem) _
                                                                            Where String.Equals(lstitmcs(titleFieldId).ToString(), roleAssignment.Member.Name, StringComparison.InvariantCultureIgnoreCase)
                                                                            Select lstitmcs)
                                Dim fieldvalue As String = ""
                                For Each currentUser As SPListItem In effectivepermission

                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                                    fieldvalue = currentUser(nameFieldId).ToString
                                    ' Only the first matching item is used.
                                    Exit For
                                Next

                                ' With bindings, one row is written per permission level. With
                                ' none, the Else branch still writes a single row without
                                ' Description or Permission_Levels, so the assignment still
                                ' appears in the report.
                                If permLevelCount > 0 Then
                                    For j As Integer = 0 To permLevelCount - 1

                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                                        Dim rowList As DataRow = Nothing

                                        rowList = dt.NewRow()
                                        rowList("Web_URL") = objWeb.Url
                                        rowList("Web_Title") = objWeb.Title
                                        rowList("List_Name") = objList.Title
                                        rowList("User_Or_Group") = userlogin
                                        Try
                                            ' EnsureUser resolves the login to a web user. If it
                                            ' throws, the row is still written, with no
                                            ' Display_Name value.
                                            Dim users As SPUser = objWeb.EnsureUser(userlogin)
                                            rowList("Display_Name") = users.Name
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListsDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", New String() {"User Display Name", ex.Message})
                                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                                        End Try


                                        rowList("Permission_Inherited_From") = IIf(String.Equals(userlogin, fieldvalue, StringComparison.InvariantCultureIgnoreCase), "Given directly", roleAssignment.Member.Name)
                                        rowList("Description") = oPermission.Item(j).Description
                                        rowList("Permission_Levels") = oPermission.Item(j).Name
                                        rowList("Account_Type") = userType
                                        rowList("JobID") = _reportManager.JobID


                                        dt.Rows.Add(rowList)
                                        If rowList IsNot Nothing Then
                                            rowList = Nothing
                                        End If
                                        Try
                                            ' Each row is inserted at once, and dt is cleared even
                                            ' when the insert throws, so a failed row is not sent
                                            ' again with the next one. The exception then ends
                                            ' this login in the outer catch.
                                            da.Update(dt)
                                        Finally
                                            dt.Rows.Clear()
                                        End Try
                                    Next

                                Else
                                    Dim rowList As DataRow = Nothing
                                    rowList = dt.NewRow()
                                    rowList("Web_URL") = objWeb.Url
                                    rowList("Web_Title") = objWeb.Title
                                    rowList("List_Name") = objList.Title
                                    rowList("User_Or_Group") = userlogin
                                    Try
                                        Dim users As SPUser = objWeb.EnsureUser(userlogin)
                                        rowList("Display_Name") = users.Name
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListsDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", New String() {"User Display Name", ex.Message})
                                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                                    End Try

                                    rowList("JobID") = _reportManager.JobID
                                    ' Same "Given directly" rule as in the per-level rows, applied
                                    ' to the single row without levels.
                                    rowList("Permission_Inherited_From") = IIf(String.Equals(userlogin, fieldvalue, StringComparison.InvariantCultureIgnoreCase), "Given directly", roleAssignment.Member.Name)
                                    rowList("Account_Type") = userType
                                    dt.Rows.Add(rowList)
                                    If rowList IsNot Nothing Then
                                        rowList = Nothing

                                    End If

                                    Try
                                        da.Update(dt)
                                    Finally
                                        dt.Rows.Clear()
                                    End Try

                                End If
                            Next

                        End If
                    Else

                    End If
                End If
            End If
        Catch ex As Exception
            ' The error is logged and swallowed, so the callers' loops go on to their next login.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListsDataCollector", "WriteListEffectivePermissionsInfoIntoDB()", New String() {Err.Number & vbTab & ex.Message & vbTab & objWeb.Url})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})

        End Try
    End Sub

    ''' <summary>
    ''' Adds the list permissions to datatable.
    ''' </summary>
    ''' <param name="objWeb">The object web.</param>
    ''' <param name="objlist">The objlist.</param>
    ''' <param name="permLevel">The perm level.</param>
    ''' <param name="userType">Type of the user.</param>
    ''' <param name="permScope">The perm scope.</param>
    ''' <param name="objGroups">The obj groups.</param>
    ''' <param name="currentuserLogin">The currentuser login.</param>
    ''' <param name="bDirect">if set to <c>true</c> [b direct].</param>
    ''' <param name="parentWebGroupName">Name of the parent web group.</param>
    ''' <remarks></remarks>
    Private Sub AddListPermissionsToDatatable(ByVal objWeb As SPWeb, ByVal objlist As SPList, ByVal permLevel As String, ByVal userType As String, ByVal permScope As String, ByVal objGroups As SPGroup, ByVal currentuserLogin As String, Optional ByVal bDirect As Boolean = False, Optional ByVal parentWebGroupName As String = "", Optional ByVal blistItem As Boolean = False, Optional ByVal ObjListitem As SPListItem = Nothing)

        ' Writes one row for a SharePoint group binding. With bDirect left False, the group name
        ' fills Display_Name and User_Or_Group, and permLevel is stored as Description.
        ' Permission_Inherited_From is "Given directly" only when the group name equals
        ' currentuserLogin exactly, case included, and otherwise names currentuserLogin. Item
        ' columns are filled only when blistItem is True, which requires a list item.
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
            Dim rowList As DataRow
            rowList = dt.NewRow()
            rowList("Web_URL") = objWeb.Url
            rowList("Web_Title") = objWeb.Title
            rowList("List_Name") = objlist.Title
            If Not bDirect Then
                rowList("Display_Name") = objGroups.Name

                rowList("User_Or_Group") = objGroups.Name
                rowList("Description") = permLevel
                rowList("Permission_Inherited_From") = IIf(String.Equals(objGroups.Name, currentuserLogin), "Given directly", currentuserLogin)
            End If
            If blistItem = True Then

                rowList("Item_URL") = ObjListitem.Url
                rowList("Item_Name") = ObjListitem.Name
                rowList("Item_Type") = ObjListitem.ContentType.Name

            End If
            rowList("Account_Type") = userType

            ' permScope carries the role definition's name from the caller, so it lands in
            ' Permission_Levels.
            rowList("Permission_Levels") = permScope

            rowList("JobID") = _reportManager.JobID


            dt.Rows.Add(rowList)
            If rowList IsNot Nothing Then
                rowList = Nothing
            End If

            Try
                ' If the insert fails, Clear still runs, so the row is dropped. The outer catch
                ' then logs the error.
                da.Update(dt)
            Finally
                dt.Rows.Clear()
            End Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListsDataCollector", "AddListPermissionsToDatatable()", New String() {Err.Number & vbTab & Err.Description & vbTab & objWeb.Url})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

End Class
