' Builds rows for a SharePoint effective-permissions report on one web and inserts them into the
' ReportEffectivePermissionsOfSites table, one row per database round trip. CollectReportData
' picks the users to report. With the all-users phrase it walks the site user info list and then
' expands domain groups through directory lookups. Otherwise it splits a semicolon-separated list
' of logins. Each login reaches CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser. That
' method writes SharePoint group bindings through AddSiteEffectivePermissionsToDatatable, or else
' reads the user's effective permission info and writes one row per role binding. The shared _dt
' and _sqlAdapter are prepared in the constructor, and objSPSiteUserInfoList must be set by
' CollectReportData before any login is written. Errors are logged to both logs and swallowed, and
' the cancel flag is polled throughout.
Imports System.Data.SqlClient
Imports System.Xml
Imports System.Web.UI
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.SharePoint.Administration
Imports System.DirectoryServices
Imports Pelvera.DockitSPMgrService.Logging
Imports Pelvera.DockitSPMgrService.Common

Public Class EffectivePermissionsOfSitesDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Supplies the connection string, job ID, cancel check, AD user selection, AD server name and
    ''' the report log writer used by every method.
    ''' </summary>
    Dim _reportManager As IReportManager
    ''' <summary>
    ''' Holds the report table's columns, so rows made with NewRow carry the Web_URL,
    ''' Permission_Levels and other column names. Each insert adds one row, pushes it with the
    ''' adapter and then clears the table.
    ''' </summary>
    Dim _dt As New DataTable
    ''' <summary>
    ''' Only an insert command is generated for it, so Update can only insert. That works because
    ''' each insert site leaves just one newly added row in _dt when Update runs.
    ''' </summary>
    Dim _sqlAdapter As New SqlDataAdapter

    Dim _sqlCon As SqlConnection
    ''' <summary>
    ''' Instance used for the directory naming-context check and the group member traversal. URL
    ''' validation goes through the shared method instead.
    ''' </summary>
    Dim _CommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Refreshed from the manager at the start of each CollectReportData call. It is either the
    ''' all-users phrase, matched ignoring case, or one or more logins separated by semicolons.
    ''' </summary>
    Dim _ADUsers As String = ""

    ''' <summary>
    ''' Set by CollectReportData for the current web. The specific-user method reads it to map a
    ''' role assignment member's Title to that entry's Name field, so calling that method before
    ''' CollectReportData has run would find it Nothing.
    ''' </summary>
    Dim objSPSiteUserInfoList As SPList = Nothing

    Public Sub New(manager As IReportManager)
        Me._reportManager = manager

        ' Tags this collector's output as site-level for the manager.
        _reportManager.Category = "Site"
        _sqlCon = New SqlConnection(_reportManager.ConnectionString)
        _dt = New DataTable
        ' Selecting every column gives the command builder the table schema it needs to derive an
        ' INSERT statement and gives _dt matching columns.
        _sqlAdapter = New SqlDataAdapter("Select * from ReportEffectivePermissionsOfSites", _reportManager.ConnectionString)
        Dim MycommandBuilder As New SqlCommandBuilder(_sqlAdapter)
        _sqlAdapter.InsertCommand = MycommandBuilder.GetInsertCommand
        ' Fill loads the table's existing rows as Unchanged, so Update does not resend them. The
        ' first Rows.Clear after an insert removes them from memory.
        _sqlAdapter.Fill(_dt)
    End Sub

    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' Read on every call, so a change to the manager's selection takes effect for the next
            ' web processed.
            _ADUsers = _reportManager.ADUsers
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If

            ' A Nothing web or a URL that fails validation produces no rows and no log entry.
            If web IsNot Nothing AndAlso CommonFunctions.IsValidURL(web.Url) Then
                Dim userArray As String()
                Dim adUsers As String = _ADUsers
                Dim spSiteUserInfoList As SPList = web.SiteUserInfoList
                ' Kept in a field because the specific-user method needs the same list to resolve
                ' how a permission was granted.
                objSPSiteUserInfoList = spSiteUserInfoList
                ' Only this exact phrase, ignoring case, selects the all-users path. Any other
                ' text, including an empty string, is treated as logins.
                If String.Equals(adUsers, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) Then
                    Try

                        If spSiteUserInfoList IsNot Nothing Then
                            CallWriteSiteEffectivePermissionsInfoIntoDBForAllusers(spSiteUserInfoList, web)
                        End If

                    Catch ex As Exception
                        ' The failure goes to both the error log and the job's report log, then
                        ' the collector returns normally so the job moves on to the next web.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CollectReportData()", "All Users", ex.Message)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                    End Try
                Else
                    Try
                        ' Entries are neither trimmed nor filtered. "a;b;" yields "a", "b" and an
                        ' empty entry. The empty login writes nothing, because it skips the
                        ' permission lookup and leaves the assignment count at zero.
                        If adUsers.Contains(";") Then
                            userArray = Split(adUsers, ";")
                            For iCount As Integer = 0 To UBound(userArray)
                                ' Cancellation is checked between logins, so a long list stops
                                ' after the login in progress.
                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                    Exit Sub
                                End If
                                CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser(web, userArray(iCount))
                            Next
                        Else
                            ' A single login, or an empty string, is passed through unchanged.
                            CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser(web, adUsers)
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CollectReportData()", "Specific", ex.Message)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                    End Try
                End If
            End If
        Catch ex As Exception
            ' Outer guard for failures outside the inner Try blocks, such as reading the cancel
            ' flag or the user info list.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes the site collection in two passes. First, every item in the user info list is written
    ''' by its Name field, covering both users and SharePoint groups. Then every domain group among
    ''' the site users is expanded through the directory, and each member is written as a separate
    ''' login.
    ''' </summary>
    Private Sub CallWriteSiteEffectivePermissionsInfoIntoDBForAllusers(ByVal oList As SPList, ByVal ownerWeb As SPWeb)
        Dim oSPListItemCollection As SPListItemCollection = Nothing
        Dim FieldID_Name As Guid
        Try

            Dim userstoWriteInfo As Object = Nothing

            oSPListItemCollection = oList.Items
            ' The Name field's ID is resolved once so each item lookup below avoids repeated name
            ' resolution.
            FieldID_Name = oList.Fields.GetFieldByInternalName("Name").Id
            If oSPListItemCollection IsNot Nothing Then
                For Each objSPListItem As SPListItem In oSPListItemCollection
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                        Exit Sub
                    End If
                    Try
                        ' A failure on one item, such as a missing Name value, is logged here and
                        ' the loop continues with the next item.
                        CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser(ownerWeb, objSPListItem(FieldID_Name).ToString(), objSPListItem.DisplayName)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "ItemEnum", ex.Message)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                    End Try
                Next
            End If
            Try
                ' The query is deferred. The IsDomainGroup filter runs only when the loop below
                ' enumerates it, so failures during filtering are caught by the loop's handlers
                ' rather than this one.
                userstoWriteInfo = (From user As SPUser In ownerWeb.SiteUsers Where user.IsDomainGroup Select user.LoginName)
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "User Query", ex.Message)
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            End Try

            For Each user As String In userstoWriteInfo
                Try
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                        Exit Sub
                    End If
                    ' With no AD server configured, domain groups are not expanded, and the second
                    ' pass writes nothing for them.
                    Dim sDomainName As String = _reportManager.ADServerName
                    Dim sFilterOption As String = ""
                    Dim sFilterData As String = ""

                    If sDomainName <> "" Then

                        Dim xmlDoc As New XmlDocument()
                        Dim distinctItemList As New List(Of String)
                        Try
                            ' The group's own login is seeded into the list. The group itself was
                            ' already written from the user info list, so only the other entries
                            ' the traversal leaves in the list are written below.
                            If Not distinctItemList.Contains(user) Then
                                distinctItemList.Add(user)
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "Add to MemColl", ex.Message)
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                        End Try

                        Dim dsUsers As DataTable = Nothing
                        Try
                            ' The traversal runs only when the naming context check passes.
                            ' Otherwise the list holds just the group's own login, and nothing is
                            ' written below.
                            If _CommonFunctions.IsDirectoryServiceNamingContextValid(sDomainName, sFilterOption, sFilterData, "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser") = True Then
                                ' The traversal receives the list already holding the group's
                                ' login and adds the members it finds. Duplicates are kept out by
                                ' the list's Contains check on entry.
                                _CommonFunctions.GetADGroupMembersTraversal(sDomainName, sFilterOption, sFilterData, user, "", distinctItemList, False, dsUsers, False)
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "call GetADMember", ex.Message)
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                        End Try
                        ' Members are written in the order the traversal added them. Cancellation
                        ' is checked before each one.
                        For Each siteUser As String In distinctItemList
                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                Exit Sub
                            End If
                            ' Case-insensitive skip of the seeded group login, so a group such as
                            ' DOMAIN\Staff is not written again as DOMAIN\staff.
                            If String.Equals(siteUser, user, StringComparison.InvariantCultureIgnoreCase) Then
                                Continue For
                            End If
                            Try
                                ' Each member goes through the same per-login path as a named
                                ' user, so a member with no effective permissions on the web
                                ' produces no row.
                                CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser(ownerWeb, siteUser)
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "Enume MemColl", ex.Message)
                                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                            End Try
                        Next
                    End If

                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "User Enum", ex.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                End Try
            Next

        Catch ex As Exception
            ' This entry puts the message before the URL, in the reverse order from the other
            ' entries.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", ex.Message, ownerWeb.Url)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes the rows for one login. If the login names a SharePoint group that holds a role
    ''' assignment on the web, one row per bound permission level is written for that group.
    ''' Otherwise the web's effective permission info for the login is read, and one row is written
    ''' for each role binding of each granting assignment.
    ''' </summary>
    Private Sub CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser(ByVal ownerWeb As SPWeb, ByVal loginName As String, Optional ByVal displayName As String = "")
        Try
            Dim spPermissionInfo As SPPermissionInfo = Nothing
            Dim AccountType As String = ""
            Dim groupwithSameName As Object = Nothing
            Dim spRoleDefinition As SPRoleDefinition
            Dim roleDefinitionBindingCollection As SPRoleDefinitionBindingCollection

            Try
                ' Matches a group by either its Name or its LoginName, ignoring case. The query is
                ' deferred and runs in the For Each below.
                groupwithSameName = (From grp As SPGroup In ownerWeb.Groups Where String.Equals(grp.Name, loginName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(grp.LoginName, loginName, StringComparison.InvariantCultureIgnoreCase) Select grp)

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "get chkGroup", ex.Message, ownerWeb.Url)
                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
            End Try

            ' Stays True unless at least one binding row is attempted for a matching group. Only
            ' then is the effective-permission lookup skipped for this login.
            Dim bGroupNotHasRoleOnWeb As Boolean = True

            ' The query is Nothing only when building it failed above. An empty result simply
            ' skips the loop.
            If groupwithSameName Is Nothing = False Then

                For Each chkGroup As SPGroup In groupwithSameName
                    Try
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Exit Sub
                        End If
                        ' The web's own role assignments are used, so only permissions granted
                        ' directly to the group on this web are reported here.
                        Dim roleAssignmentCollection As SPRoleAssignmentCollection = ownerWeb.RoleAssignments
                        If roleAssignmentCollection Is Nothing = False Then
                            ' A group without an assignment on this web fails here or on the
                            ' member check below. The failure is logged, and the flag stays True
                            ' if no other group matched.
                            Dim roleAssignment As SPRoleAssignment = roleAssignmentCollection.GetAssignmentByPrincipal(chkGroup)
                            Try
                                ' A case-sensitive comparison of the group name with the
                                ' assignment member's text. Rows are written only when they are
                                ' equal.
                                If chkGroup.Name.ToString() = roleAssignment.Member.ToString() Then
                                    roleDefinitionBindingCollection = roleAssignment.RoleDefinitionBindings
                                    For Each spRoleDefinition In roleDefinitionBindingCollection
                                        Try
                                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                                Exit Sub
                                            End If
                                            Dim permissionLevel As String = ""
                                            permissionLevel = spRoleDefinition.Name.ToString
                                            ' Cleared before the insert, so even a failed insert
                                            ' for a group still suppresses the
                                            ' effective-permission path for this login.
                                            bGroupNotHasRoleOnWeb = False
                                            'Directly tagged User/Group
                                            AddSiteEffectivePermissionsToDatatable(ownerWeb, spRoleDefinition.Description, "SharePoint Group", permissionLevel, chkGroup, roleAssignment.Member.ToString(), False, "")
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "enum roleDefinitionBindingCollection", ex.Message)
                                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                        End Try
                                    Next
                                    roleDefinitionBindingCollection = Nothing
                                End If

                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "enum roleAssignmentCollection", ex.Message)
                                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                            End Try
                        End If

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "enum chkgroup", ex.Message)
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                    End Try
                Next
            End If

            ' Despite the name, this becomes True only when the lookup finishes without an
            ' exception and False when it throws. Rows are written only in the True case.
            Dim errorOccurredInGetUserEffectivePermInfoCall As Boolean = False

            ' Defaults to zero. It stays zero for an empty login or when no permission info is
            ' returned, and then nothing is written.
            Dim definitionCount As Integer

            If bGroupNotHasRoleOnWeb Then
                Try
                    If loginName <> "" Then
                        ' Returns the role assignments on this web through which the login holds
                        ' permissions, either directly or through a group it belongs to.
                        spPermissionInfo = ownerWeb.GetUserEffectivePermissionInfo(loginName)
                    End If
                    If spPermissionInfo IsNot Nothing Then
                        definitionCount = spPermissionInfo.RoleAssignments.Count
                    End If

                    errorOccurredInGetUserEffectivePermInfoCall = True
                Catch ex As Exception
                    errorOccurredInGetUserEffectivePermInfoCall = False
                End Try

                If errorOccurredInGetUserEffectivePermInfoCall Then

                    ' Zero assignments means the login has no access to report, so no row is
                    ' written for it.
                    If definitionCount <> 0 Then
                        Dim userCollection As SPUserCollection = ownerWeb.SiteUsers

                        Dim ownerGroupMembers As New List(Of String)

                        ' One pass per granting assignment. The assignment's member is the
                        ' principal that carries the permission, either the login itself or a
                        ' group that contains it.
                        For GroupDefIndex As Integer = 0 To definitionCount - 1
                            Dim spRoleAssignment As SPRoleAssignment
                            spRoleAssignment = spPermissionInfo.RoleAssignments(GroupDefIndex)
                            roleDefinitionBindingCollection = spRoleAssignment.RoleDefinitionBindings
                            ' The binding count decides the row shape. A positive count gives one
                            ' row per permission level, and zero gives a single row with
                            ' Description and Permission_Levels left unset.
                            Dim roledefinationCount As Integer = roleDefinitionBindingCollection.Count
                            Try
                                ' AccountType is declared outside this loop, so it keeps its value
                                ' across assignments. The last matching site user sets it, and it
                                ' stays empty if the login never matches a site user.
                                Dim mySPuser = From user As SPUser In ownerWeb.SiteUsers Where String.Equals(user.LoginName, loginName, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(user.Name, loginName, StringComparison.InvariantCultureIgnoreCase) Select user

                                For Each user As SPUser In mySPuser
                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        Exit Sub
                                    End If
                                    If user.IsDomainGroup Then
                                        AccountType = "DomainGroup"

                                    Else
                                        AccountType = "User"
                                    End If
                                Next
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()-No such user found in Collection method-", ex.Message & vbTab & Err.Description & vbTab & ownerWeb.Url)
                                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                            End Try

                            ' This depends on CollectReportData having set the list for the
                            ' current web. A Nothing list here sends the failure to the method's
                            ' outer catch.
                            Dim siteUserInfoFields As SPFieldCollection = objSPSiteUserInfoList.Fields
                            Dim FieldID_Name As Guid = siteUserInfoFields.GetFieldByInternalName("Name").Id

                            Dim objSPListItemCollection As SPListItemCollection = objSPSiteUserInfoList.Items
                            Dim FieldID_Title As Guid = siteUserInfoFields.GetFieldByInternalName("Title").Id


                            ' Finds user info entries whose Title equals the assignment member's
                            ' name, so the member can be compared with the login by its Name
                            ' field.
                            Dim resultItems = From objSPListItem As SPListItem In objSPListItemCollection
                                 Where String.Equals(objSPListItem.Item(FieldID_Title).ToString(), spRoleAssignment.Member.Name, StringComparison.InvariantCultureIgnoreCase)
                                 Select objSPListItem

                            Dim userCollAdmin As String = ""
                            ' Only the first match is used. With no match userCollAdmin stays
                            ' empty, and the member name is then recorded as the source.
                            For Each csAdmin In resultItems
                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                    Exit Sub
                                End If
                                userCollAdmin = csAdmin.Item(FieldID_Name).ToString()
                                Exit For
                            Next

                            ' Example: a login given Read and Contribute directly yields two rows,
                            ' both with Permission_Inherited_From set to "Given directly".
                            If roledefinationCount > 0 Then
                                For roleIndex As Integer = 0 To roledefinationCount - 1
                                    'Permission_Levels
                                    Try
                                        Dim rowb As DataRow = Nothing
                                        rowb = _dt.NewRow()
                                        rowb("Web_URL") = ownerWeb.Url
                                        rowb("Web_Title") = ownerWeb.Title
                                        rowb("User_Or_Group") = loginName
                                        Try
                                            ' EnsureUser resolves the login to a site user, adding
                                            ' the user to the site if needed. If it fails, the row
                                            ' is still inserted without a display name.
                                            Dim user As SPUser = ownerWeb.EnsureUser(loginName)
                                            rowb("Display_Name") = user.Name
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                        End Try

                                        ' "Given directly" is written when the login equals the
                                        ' Name of the entry matched for the member. Otherwise the
                                        ' member's name is written, such as a group called Members
                                        ' through which the login gains access.
                                        rowb("Permission_Inherited_From") = IIf(String.Equals(loginName, userCollAdmin, StringComparison.InvariantCultureIgnoreCase), "Given directly", spRoleAssignment.Member.Name)
                                        rowb("Description") = roleDefinitionBindingCollection(roleIndex).Description
                                        rowb("Permission_Levels") = roleDefinitionBindingCollection(roleIndex).Name
                                        rowb("Account_Type") = AccountType
                                        rowb("JobID") = _reportManager.JobID
                                        _dt.Rows.Add(rowb)
                                        If rowb IsNot Nothing Then
                                            rowb = Nothing
                                        End If
                                        Try
                                            ' The Finally clears the table even when the insert
                                            ' fails, so a rejected row is never resent with the
                                            ' next insert.
                                            _sqlAdapter.Update(_dt)
                                        Finally
                                            _dt.Rows.Clear()
                                        End Try
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "Insert definitionCount>0", ex.Message)
                                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                    End Try
                                Next
                            Else
                                Try
                                    'Permission_Levels
                                    Dim rowb As DataRow = Nothing
                                    rowb = _dt.NewRow()
                                    rowb("Web_URL") = ownerWeb.Url
                                    rowb("Web_Title") = ownerWeb.Title
                                    rowb("User_Or_Group") = loginName
                                    Try
                                        Dim user As SPUser = ownerWeb.EnsureUser(loginName)
                                        rowb("Display_Name") = user.Name
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                    End Try
                                    ' Same source rule as in the per-binding rows above, for an
                                    ' assignment that carries no bindings.
                                    rowb("Permission_Inherited_From") = IIf(String.Equals(loginName, userCollAdmin, StringComparison.InvariantCultureIgnoreCase), "Given directly", spRoleAssignment.Member.Name)
                                    rowb("JobID") = _reportManager.JobID
                                    rowb("Account_Type") = AccountType
                                    _dt.Rows.Add(rowb)
                                    If rowb IsNot Nothing Then
                                        rowb = Nothing
                                    End If
                                    Try
                                        ' Same insert-then-clear pattern, with one row per round
                                        ' trip.
                                        _sqlAdapter.Update(_dt)
                                    Finally
                                        _dt.Rows.Clear()
                                    End Try
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "Insert definitionCount=0", ex.Message)
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
                                End Try
                            End If
                        Next
                    End If

                Else

                End If

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", Err.Number & vbTab & ex.Message & vbTab & ownerWeb.Url)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row for a SharePoint group's permission level on the web. The shown caller passes
    ''' type "SharePoint Group" and the assignment member's text as the source.
    ''' </summary>
    Private Sub AddSiteEffectivePermissionsToDatatable(ByVal ownerWeb As SPWeb, ByVal roleDefinitionDescription As String, ByVal type As String, ByVal permissionLevel As String, ByVal chkGroup As SPGroup, ByVal permissionInheritedFrom As String, Optional ByVal discoverAndAddUsers As Boolean = False, Optional ByVal userName As String = "")
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If
            Dim row As DataRow = _dt.NewRow()
            row("Web_URL") = ownerWeb.Url
            row("Web_Title") = ownerWeb.Title
            ' The shown caller always passes False, so the group name, description and source are
            ' filled. When True, only the web, type, level and job columns are set.
            If discoverAndAddUsers = False Then
                row("User_Or_Group") = chkGroup.Name
                row("Display_Name") = chkGroup.Name
                row("Description") = roleDefinitionDescription
                ' Example: for group Owners with source text "Owners", the comparison ignores case
                ' and records "Given directly". Any other source text is recorded as given.
                row("Permission_Inherited_From") = IIf(String.Equals(chkGroup.Name, permissionInheritedFrom, StringComparison.InvariantCultureIgnoreCase), "Given directly", permissionInheritedFrom)
            End If
            row("Account_Type") = type
            row("Permission_Levels") = permissionLevel
            row("JobID") = _reportManager.JobID
            _dt.Rows.Add(row)
            If row IsNot Nothing Then
                row = Nothing
            End If
            Try
                ' The row is inserted on its own, and the table is emptied even if the insert
                ' throws, matching the other insert sites.
                _sqlAdapter.Update(_dt)
            Finally
                _dt.Rows.Clear()
            End Try
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "AddSiteEffectivePermissionsToDatatable()", ownerWeb.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub
End Class
