' Walks a SharePoint site tree and records, for chosen users and groups, which permission levels
' they hold on each site, list and list item, inserting one row at a time into the
' ReportEffectivePermissionsOfUsers table. The manager supplies the user selection (one phrase
' meaning every user, a semicolon-separated list, or a single name), the scopes to cover, the job
' ID, the cancellation check and the progress sink. CollectReportData sends each web to the site,
' list and item writers for the scopes that are switched on, then recurses into subwebs. For each
' name, SharePoint groups matching it are written first, and only when no group binding was
' written does the code ask SharePoint for that principal's effective permission info. Every write
' adds a row to the shared DataTable, calls the adapter's Update to insert it, and then clears the
' table.
#Region "Namespace"

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

#End Region

Public Class EffectivePermissionsOfUsersDataCollector
    Implements ICollectReport

#Region "Variable Declaration"

    ''' <summary>
    ''' Report manager passed to the constructor and used by every method: it holds the connection
    ''' string, user selection, scopes, job ID, AD server name, progress counters, cancellation
    ''' check and both logs.
    ''' </summary>
    Private _manager As IReportManager
    ''' <summary>
    ''' Shared buffer for every write in the class. Fill in the constructor gives it the table's
    ''' columns, so rows can be set by column name. Each writer adds one row, calls Update, and
    ''' clears it again.
    ''' </summary>
    Private dt_EffectivePermissionsOfUsers As New DataTable
    ''' <summary>
    ''' Adapter whose INSERT command is built in the constructor from the SELECT's columns. Update
    ''' sends one INSERT for each row that was added since the last clear.
    ''' </summary>
    Private da_EffectivePermissionsOfUsers As New SqlClient.SqlDataAdapter
    Private objConn As SqlClient.SqlConnection
    ''' <summary>
    ''' Helper for the Active Directory steps: checking the naming context and expanding a domain
    ''' group's members when the all-users mode is used.
    ''' </summary>
    Private objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Copy of the manager's user selection, read again at the start of every CollectReportData
    ''' call, including the recursive calls for subwebs.
    ''' </summary>
    Private adUsers As String = ""
    ''' <summary>
    ''' User information list of the web most recently passed to CollectReportData. The writers read
    ''' its Name and Title fields to turn an assignment member's name into a login. It must be set
    ''' before any writer runs, which CollectReportData does before choosing a scope.
    ''' </summary>
    Dim m_SPListsUsers As SPList = Nothing
    ''' <summary>
    ''' Running count of webs visited in this job. It is never reset, so it keeps counting across
    ''' recursive subweb calls and is reported as site progress.
    ''' </summary>
    Private currentSiteCount As Integer = 0
    ''' <summary>
    ''' Position within the current web's lists. It is set to zero before each pass over a web's
    ''' lists and reported as list progress.
    ''' </summary>
    Private currentListCount As Integer = 0
    Private getWebApp As Boolean = False

#End Region

#Region "Constructor"

    ''' <summary>
    ''' Makes the collector ready for use: it marks the manager's category, binds the adapter to the
    ''' report table with the manager's connection string, and loads the table's schema. There is no
    ''' error handling here, so a database failure is thrown to whoever constructs the collector.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "No Scope"
        dt_EffectivePermissionsOfUsers = New DataTable
        ' Only the adapter's INSERT command is used later. This SELECT supplies the column list
        ' for the command builder and for Fill.
        da_EffectivePermissionsOfUsers = New SqlClient.SqlDataAdapter("Select * from ReportEffectivePermissionsOfUsers", _manager.ConnectionString)
        ' The command builder reads the SELECT's result schema to build an INSERT whose parameters
        ' match the table's columns, one for each column the row sets.
        Dim cmdBuilder As New SqlClient.SqlCommandBuilder(da_EffectivePermissionsOfUsers)
        da_EffectivePermissionsOfUsers.InsertCommand = cmdBuilder.GetInsertCommand
        ' Fill creates the DataTable's columns and also loads any rows already in the table. Those
        ' rows are Unchanged, so the first Update sends nothing for them, and the first Rows.Clear
        ' after a write removes them from memory.
        da_EffectivePermissionsOfUsers.Fill(dt_EffectivePermissionsOfUsers)
    End Sub

#End Region

#Region "Collect Report Method"

    ''' <summary>
    ''' Entry point for one web, called again for each subweb. Each scope runs only when ADScope
    ''' contains its marker, and the scopes always run in the order site, list, item. For example,
    ''' if ADScope contains only "ADSiteSearchScope" and "ADListItemSearchScope", the list section
    ''' is skipped. The exact phrase "All users/groups in the site collection" picks the all-users
    ''' routines. Otherwise a selection containing ";" is split into names, and any other selection
    ''' is treated as one name. Cancellation is checked between sections and before each subweb.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' Refreshed on every call, so a change the manager makes between subwebs takes effect
            ' for the next subweb.
            adUsers = _manager.ADUsers
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If
            Dim users() As String
            Dim userString As String = adUsers
            ' The web's user information list. It feeds the all-users routines and, through
            ' m_SPListsUsers, the name lookups that decide "Given directly".
            Dim siteUserInfo As SPList = web.SiteUserInfoList
            m_SPListsUsers = siteUserInfo
            ' Incremented once for each web, including webs reached by recursion, so the total
            ' reflects the whole tree walked so far.
            currentSiteCount += 1

#Region "Collect site level users"

            ' Site scope. The phrase is compared exactly, so a selection holding the phrase
            ' together with other names falls through to the ";" branch and the phrase is handled
            ' as an ordinary name.
            If _manager.ADScope.Contains("ADSiteSearchScope") Then
                If userString = "All users/groups in the site collection" Then
                    ' In all-users mode, errors are caught here so the list and item sections
                    ' still run. In the other two modes an exception that escapes goes to the
                    ' outer handler, which skips the remaining sections and the subwebs of this
                    ' web.
                    Try
                        _manager.ProcessUpdater(web.Title, "", "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                        WriteEffectivePermissionsForAllUsersAtSiteLevel(siteUserInfo, web)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "CollectReportData()", "ADSiteSearchScope", web.Url, ex.Message)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                    End Try
                ElseIf userString.Contains(";") Then
                    ' Split keeps empty parts. "a;b;" gives {"a", "b", ""}, so UBound is 2 and
                    ' three passes run. For the empty name the site writer skips the permission
                    ' lookup and writes no row.
                    users = Split(userString, ";")
                    Dim i As Integer
                    For i = 0 To UBound(users)
                        ' Checked before each name, so a cancel stops between users without
                        ' finishing the list of names.
                        If _manager.IsCancelRequested(_manager.JobID) Then
                            Exit Sub
                        End If
                        _manager.ProcessUpdater(web.Title, "", "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                        WriteEffectivePermissionsInfoIntoDB(web, users(i))
                    Next
                Else
                    ' Single-name mode: the whole selection string is used as one login or group
                    ' name.
                    _manager.ProcessUpdater(web.Title, "", "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                    WriteEffectivePermissionsInfoIntoDB(web, userString)
                End If
            End If

#End Region

            ' Lets a cancel that arrived during the site section skip the list and item sections
            ' and the subwebs.
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If

#Region "Collect list level users"

            ' List scope. In all-users mode the work grows as lists times users, because the
            ' all-users list routine goes through every site user for each list.
            If _manager.ADScope.Contains("ADListSearchScope") Then
                If userString = "All users/groups in the site collection" Then
                    Try
                        ' The manager's total becomes this web's list count and the counter
                        ' restarts, so list progress is always relative to the current web.
                        currentListCount = 0
                        _manager.TotalListCount = web.Lists.Count
                        For Each spList As SPList In web.Lists
                            currentListCount += 1
                            _manager.ProcessUpdater(web.Title, spList.Title, "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                            WriteEffectivePermissionsInfoIntoDB(spList, web, siteUserInfo)
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "CollectReportData()", "ADListSearchScope", web.Url, ex.Message)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                    End Try
                ElseIf userString.Contains(";") Then
                    ' In multi-name mode the outer loop is over names and the inner loop over
                    ' lists. Progress therefore restarts for each name: with two names and five
                    ' lists, it reports 1 to 5 twice.
                    users = Split(userString, ";")
                    Dim i As Integer
                    For i = 0 To UBound(users)
                        ' Reset for each name so that the progress count matches the list loop
                        ' that follows.
                        currentListCount = 0
                        _manager.TotalListCount = web.Lists.Count
                        ' Only the multi-name loops check cancellation for each list. The
                        ' all-users and single-name loops rely on the checks inside the writers.
                        For Each spList As SPList In web.Lists
                            currentListCount += 1
                            If _manager.IsCancelRequested(_manager.JobID) Then
                                Exit Sub
                            End If
                            _manager.ProcessUpdater(web.Title, spList.Title, "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                            WriteEffectivePermissionsInfoIntoDB(web, spList, users(i))
                        Next
                    Next
                Else
                    ' Single-name list pass: one writer call for each list in the web, with the
                    ' selection string as the name.
                    currentListCount = 0
                    _manager.TotalListCount = web.Lists.Count
                    For Each spList As SPList In web.Lists
                        currentListCount += 1
                        _manager.ProcessUpdater(web.Title, spList.Title, "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                        WriteEffectivePermissionsInfoIntoDB(web, spList, userString)
                    Next
                End If
            End If

#End Region

            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If

#Region "Collects items level users"

            ' Item scope. It uses the same three modes as the list scope, but the writers walk
            ' every item of every list, and they also walk folder by folder.
            If _manager.ADScope.Contains("ADListItemSearchScope") Then
                If userString = "All users/groups in the site collection" Then
                    Try
                        Dim spList As SPList
                        currentListCount = 0
                        _manager.TotalListCount = web.Lists.Count
                        For Each spList In web.Lists
                            currentListCount += 1
                            _manager.ProcessUpdater(web.Title, spList.Title, "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                            ' In all-users mode, one call for each list. The callee runs the item
                            ' writer for every site user and then for every AD member it can
                            ' expand.
                            WriteItemEffectivePermissionsInfoIntoDB(spList, web, siteUserInfo)
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "CollectReportData()", "ADListItemSearchScope", web.Url, ex.Message)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                    End Try
                ElseIf userString.Contains(";") Then
                    ' The same split as the other sections. Each name is passed through every list
                    ' of this web before the next name starts.
                    users = Split(userString, ";")
                    Dim i As Integer
                    For i = 0 To UBound(users)
                        currentListCount = 0
                        _manager.TotalListCount = web.Lists.Count
                        For Each spList As SPList In web.Lists
                            currentListCount += 1
                            If _manager.IsCancelRequested(_manager.JobID) Then
                                Exit Sub
                            End If
                            _manager.ProcessUpdater(web.Title, spList.Title, "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                            WriteItemEffectivePermissionsInfoIntoDB(web, spList, users(i))
                        Next
                    Next
                Else
                    ' Single-name item pass. The list counter was already reset, so progress
                    ' restarts from the first list.
                    currentListCount = 0
                    _manager.TotalListCount = web.Lists.Count
                    For Each spList As SPList In web.Lists
                        currentListCount += 1
                        _manager.ProcessUpdater(web.Title, spList.Title, "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                        WriteItemEffectivePermissionsInfoIntoDB(web, spList, userString)
                    Next
                End If
            End If

#End Region

            ' Last cancellation check before recursion, so a cancelled job does not open any
            ' subweb.
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If

            ' Depth first: all three sections for this web finish before any child is visited, and
            ' each child's whole subtree finishes before the next sibling.
            For Each subWeb As SPWeb In web.Webs
                Try
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If
                    _manager.ProcessUpdater(subWeb.Title, "", "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                    ' The recursive call resets m_SPListsUsers to the child's user information
                    ' list. This is safe because this web's writers have already finished.
                    CollectReportData(subWeb)
                Finally
                    ' Webs from the Webs collection are disposed after use. Being in Finally, this
                    ' also runs when the recursive call or the check just above exits early
                    ' because of a cancel.
                    subWeb.Dispose()
                End Try
            Next

        Catch ex As Exception
            ' Logs to both the error log and the job's report log. The caller's loop then goes on
            ' with the next sibling web.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "CollectReportData()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

#Region "Get Total Number of Sites in the web application to be crawled"

    ''' <summary>
    ''' Walks subwebs itself instead of relying on CollectReportData's own recursion. Each subweb is
    ''' reopened through a new SPSite created with the manager's user's token, so reads run with
    ''' that user's rights. An error in one subweb is swallowed by the empty inner handler and the
    ''' loop moves on.
    ''' </summary>
    Private Sub CollectReportDataForSubWebs(ByVal o As SPWeb)
        Try
            For Each web As SPWeb In o.Webs
                Try
                    ' UserID is converted to an integer and looked up among the web's users. A
                    ' lookup failure goes to the inner handler and skips that subweb silently.
                    Dim spUser As Microsoft.SharePoint.SPUser = web.AllUsers.GetByID(Convert.ToInt32(_manager.UserID))
                    ' Opening the site with this token makes all later SharePoint calls on the
                    ' reopened web act as that user, not as the process identity.
                    Dim Site3 As New SPSite(web.Url, spUser.UserToken)
                    web = Site3.OpenWeb
                    currentSiteCount += 1
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If
                    _manager.ProcessUpdater(web.Title, "", "", _manager.TotalSiteCount, currentSiteCount, _manager.TotalListCount, currentListCount, _manager.JobID)
                    ' The reopened web is collected, including CollectReportData's own subweb
                    ' recursion, and then walked again by this method.
                    CollectReportData(web)
                    CollectReportDataForSubWebs(web)
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectReportDataForSubs()", ex.Message, o.Url)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Adds one to the manager's total for this web and then recurses into every descendant. For a
    ''' root with two children, one of which has one child, the total grows by 4. Errors are
    ''' swallowed, so the count can be partial.
    ''' </summary>
    Public Sub GetSubWebCount(ByVal web As SPWeb)
        Try
            _manager.TotalSiteCount += 1
            For Each subWeb As SPWeb In web.Webs
                GetSubWebCount(subWeb)
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Prepares the progress total. The manager's total is only ever added to and never reset here,
    ''' so calling this twice doubles it. Scopes other than Web and WebApplication add nothing.
    ''' </summary>
    Public Sub GetTotalCountOfTheObjects(ByVal web As SPWeb)
        Try
            ' Web scope counts only descendants, not the starting web: a root with two children
            ' and one grandchild adds 3.
            If _manager.Scope = ScopePriority.Web Then
                For Each subWeb As SPWeb In web.Webs
                    _manager.TotalSiteCount += 1
                    GetTotalCountOfTheObjects(subWeb)
                Next
            ElseIf _manager.Scope = ScopePriority.WebApplication Then
                ' WebApplication scope looks up the web application from the manager's URL and
                ' counts every site collection's root web and all of its descendants.
                Dim webApplication As SPWebApplication = SPWebApplication.Lookup(New Uri(_manager.Url))
                For Each site As SPSite In webApplication.Sites
                    Try
                        ' A separate SPSite and web are opened from the root web's URL and
                        ' released by Using, so the counting does not hold the enumerated site's
                        ' objects open.
                        Using countSite As New SPSite(site.RootWeb.Url)
                            Using subWeb As SPWeb = countSite.OpenWeb
                                GetSubWebCount(subWeb)
                            End Using
                        End Using
                    Catch ex As Exception
                        ' A failing site collection is logged and skipped, so the remaining
                        ' collections are still counted.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForSiteReports()", "Site", ex.Message)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                    End Try
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

#Region "Write users in to DB"

#Region "Write  site level users  in to DB"

    ''' <summary>
    ''' Site-level writer for one name. First, every SharePoint group of the web whose Name or
    ''' LoginName matches the name (ignoring case) has its assignment on the web written through
    ''' AddSitePermissionsToDatatable. If no group binding was written, the name is treated as a
    ''' user or domain group: its effective permission info is fetched, and one row is written for
    ''' each role definition binding of each assignment. The userDisplayName parameter is accepted
    ''' but not read here.
    ''' </summary>
    Private Sub WriteEffectivePermissionsInfoIntoDB(ByVal site As SPWeb, ByVal userOrGroup As String, Optional ByVal userDisplayName As String = "")
        'Check whether Web Site contains site level user/Group
        'If user/group is present then get the site level permission
        Try
            'Getting the site Level grps and Users
            Dim userPermissionInfo As SPPermissionInfo = Nothing
            Dim accountType As String = ""
            Dim strAccountType As String
            Dim definitionEnumerator As SPRoleDefinitionBindingCollection
            Dim bIsGroup As Boolean
            Dim definitionCount As Integer
            ' Typed as Object, so the group loop below binds late.
            Dim chkGroup As Object = Nothing

            'get the siteusergroups based on userlogin name
            Try
                ' LINQ runs lazily, so this Try only covers building the query. Errors from
                ' reading the group collection appear when the loop below enumerates it, and the
                ' outer handler catches them there.
                chkGroup = From s In site.Groups.Cast(Of Object)() Where (String.Equals(CType(s, SPGroup).Name, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(CType(s, SPGroup).LoginName, userOrGroup, StringComparison.InvariantCultureIgnoreCase)) Select CType(s, SPGroup)

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "get chkGroup", ex.Message, site.Url)
                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
            End Try

            'check the user enterd is in siteUserGroups .If yes then get permission      
            bIsGroup = True

            ' chkGroup stays Nothing only if building the query failed. In that case the group
            ' phase is skipped and the name goes straight to the user lookup.
            If Not chkGroup Is Nothing Then
                For Each groupUser As SPGroup In chkGroup
                    Try
                        If _manager.IsCancelRequested(_manager.JobID) Then
                            Exit Sub
                        End If
                        ' Cancellation is checked for each matching group, before the web's role
                        ' assignments are read.
                        Dim siteSPRoleAssigns As SPRoleAssignmentCollection = site.RoleAssignments

                        If Not siteSPRoleAssigns Is Nothing Then
                            ' Asks for the web's assignment for this group principal. Any
                            ' exception is caught by the per-group handler, which logs it and
                            ' moves on to the next group.
                            Dim siteSPRoleAssig As SPRoleAssignment = siteSPRoleAssigns.GetAssignmentByPrincipal(groupUser)

                            Try
                                ' Rows are written only when the group's name equals the string
                                ' form of the assignment's member.
                                If groupUser.Name.ToString = siteSPRoleAssig.Member.ToString Then
                                    definitionEnumerator = siteSPRoleAssig.RoleDefinitionBindings
                                    For Each definition As SPRoleDefinition In definitionEnumerator
                                        Try
                                            strAccountType = ""
                                            strAccountType = definition.Name.ToString
                                            bIsGroup = False
                                            ' Arguments go in the callee's order. "SharePoint
                                            ' Group" fills the account type, and the definition's
                                            ' name fills the permission level. The member string
                                            ' has just matched the group name, so the callee
                                            ' writes "Given directly" as the source.
                                            AddSitePermissionsToDatatable(site, definition.Description, "SharePoint Group", strAccountType, groupUser, siteSPRoleAssig.Member.ToString)
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "enum roleDefinitionBindingCollection", ex.Message)
                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                        End Try

                                    Next
                                    definitionEnumerator = Nothing
                                End If

                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "enum roleAssignmentCollection", ex.Message)
                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                            End Try
                        End If

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "enum chkgroup", ex.Message)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                    End Try
                Next
            End If

            'Getting the user permissions if user is part of the site Groups.
            Dim validUser As Boolean = False
            ' Reached only when no group binding was written. This covers names that are not
            ' SharePoint groups and groups whose assignment had no bindings or did not match.
            If bIsGroup Then
                Try

                    ' An empty name skips the lookup. userPermissionInfo stays Nothing, the count
                    ' stays 0, and validUser becomes True, so nothing is written and nothing is
                    ' logged.
                    If userOrGroup <> "" Then
                        ' Any exception from this lookup marks the name as not valid. That leads
                        ' to the "cannot be found" log line instead of rows.
                        userPermissionInfo = site.GetUserEffectivePermissionInfo(userOrGroup)
                    End If
                    If Not userPermissionInfo Is Nothing Then
                        ' Each role assignment is one principal through which the name gets
                        ' access: the name itself, or a group that contains it. Each assignment
                        ' produces at least one row below.
                        definitionCount = userPermissionInfo.RoleAssignments.Count
                    End If
                    validUser = True
                Catch ex As Exception
                    validUser = False
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "Not valid user", ex.Message, userOrGroup)
                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                End Try

                If validUser = True Then
                    ' No assignments means no rows. At site level this case is not logged, unlike
                    ' the list and item writers.
                    If definitionCount <> 0 Then
                        Dim listOfSiteUsers As SPUserCollection = site.SiteUsers
                        Dim memColl As New List(Of String)
                        ' accountType is declared outside this loop and is not reset. If no site
                        ' user matches the name, it keeps the value from an earlier pass, or "" on
                        ' the first pass.
                        For u As Integer = 0 To definitionCount - 1
                            Dim itemGuid As Guid
                            Dim titleFieldId As Guid
                            Dim listItems As SPListItemCollection
                            Dim assignment As SPRoleAssignment = userPermissionInfo.RoleAssignments(u)
                            Dim rdefBindings As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings
                            Dim count As Integer = rdefBindings.Count
                            Try
                                ' The query depends only on the name, not on the assignment, so it
                                ' gives the same result on every pass. If several users match, the
                                ' last one decides "DomainGroup" or "User".
                                Dim siteUsersQuery As IEnumerable(Of SPUser) = From u1 As SPUser In site.SiteUsers.Cast(Of Object)() Where String.Equals(u1.LoginName, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(u1.Name, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Select u1

                                For Each user As SPUser In siteUsersQuery
                                    If user.IsDomainGroup Then
                                        accountType = "DomainGroup"
                                    Else
                                        accountType = "User"
                                    End If
                                Next
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()-No such user found in Collection method-", ex.Message & vbTab & Err.Description & vbTab & site.Url)
                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                            End Try
                            ' Uses the user information list of the web last passed to
                            ' CollectReportData. That list's Name field holds logins and its Title
                            ' field holds display names.
                            Dim listFields As SPFieldCollection = m_SPListsUsers.Fields
                            itemGuid = listFields.GetFieldByInternalName("Name").Id
                            listItems = m_SPListsUsers.Items

                            titleFieldId = listFields.GetFieldByInternalName("Title").Id

                            ' Finds the user information entries whose Title equals the assignment
                            ' member's name, ignoring case. The first match's Name, a login, is
                            ' compared with the requested name below.
                            Dim displayNamequery = From lstItem As SPListItem In listItems Where String.Equals(lstItem(titleFieldId).ToString, assignment.Member.Name, StringComparison.InvariantCultureIgnoreCase) Select lstItem

                            Dim userName As String = ""

                            ' Only the first match is used. When nothing matches, userName stays
                            ' "", and the row names the member as the source.
                            For Each lstItem As SPListItem In displayNamequery
                                userName = lstItem(itemGuid).ToString
                                Exit For
                            Next

                            ' One row for each role definition binding of the assignment, holding
                            ' its description and level. An assignment with no bindings still gets
                            ' one row, with those two columns left unset.
                            If count > 0 Then
                                For ind As Integer = 0 To count - 1
                                    Try
                                        Dim rowEffectivePermissions As DataRow = Nothing
                                        rowEffectivePermissions = dt_EffectivePermissionsOfUsers.NewRow

                                        rowEffectivePermissions.Item("URL") = site.Url
                                        rowEffectivePermissions.Item("Title") = site.Title
                                        rowEffectivePermissions.Item("UserOrGroup") = userOrGroup
                                        rowEffectivePermissions.Item("ObjectType") = "Site"
                                        Try

                                            ' EnsureUser resolves the name to a site user and can
                                            ' add it to the site's users if it is missing. If it
                                            ' fails, only DisplayName and EmailAddress are left
                                            ' empty and the row is still written.
                                            Dim spUser As Microsoft.SharePoint.SPUser = site.EnsureUser(userOrGroup)
                                            rowEffectivePermissions.Item("DisplayName") = spUser.Name
                                            rowEffectivePermissions.Item("EmailAddress") = spUser.Email
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                        End Try

                                        rowEffectivePermissions.Item("Permissioninheritedfrom") = IIf(String.Equals(userOrGroup, userName, StringComparison.InvariantCultureIgnoreCase), "Given directly", assignment.Member.Name)

                                        rowEffectivePermissions.Item("Description") = rdefBindings(ind).Description
                                        rowEffectivePermissions.Item("PermissionLevels") = rdefBindings(ind).Name
                                        rowEffectivePermissions.Item("AccountType") = accountType
                                        rowEffectivePermissions.Item("JobID") = _manager.JobID
                                        dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
                                        If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
                                        da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
                                        ' Rows.Clear removes rows without marking them Deleted, so
                                        ' the next Update sends no DELETE. The table therefore
                                        ' holds at most the one row being written. If Update
                                        ' throws, the handler clears the row, so the next row's
                                        ' Update does not send it again.
                                        dt_EffectivePermissionsOfUsers.Rows.Clear()

                                    Catch ex As Exception
                                        dt_EffectivePermissionsOfUsers.Rows.Clear()
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "Insert definitionCount>0", ex.Message)
                                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                    End Try
                                Next
                            Else
                                ' Bindings-empty case: the same columns as above except
                                ' Description and PermissionLevels. It is guarded by its own
                                ' handler, which clears the table on failure.
                                Try
                                    Dim rowEffectivePermissions As DataRow = Nothing
                                    rowEffectivePermissions = dt_EffectivePermissionsOfUsers.NewRow

                                    rowEffectivePermissions.Item("URL") = site.Url
                                    rowEffectivePermissions.Item("Title") = site.Title
                                    rowEffectivePermissions.Item("UserOrGroup") = userOrGroup
                                    rowEffectivePermissions.Item("JobID") = _manager.JobID
                                    rowEffectivePermissions.Item("ObjectType") = "Site"
                                    Try

                                        Dim spUser As Microsoft.SharePoint.SPUser = site.EnsureUser(userOrGroup)
                                        rowEffectivePermissions.Item("DisplayName") = spUser.Name
                                        rowEffectivePermissions.Item("EmailAddress") = spUser.Email
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                    End Try

                                    rowEffectivePermissions.Item("Permissioninheritedfrom") = IIf(String.Equals(userOrGroup, userName, StringComparison.InvariantCultureIgnoreCase), "Given directly", assignment.Member.Name)

                                    rowEffectivePermissions.Item("AccountType") = accountType
                                    dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
                                    If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
                                    da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
                                    dt_EffectivePermissionsOfUsers.Rows.Clear()
                                Catch ex As Exception
                                    dt_EffectivePermissionsOfUsers.Rows.Clear()
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "Insert definitionCount=0", ex.Message)
                                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                End Try
                            End If
                        Next
                    End If

                ElseIf validUser = False Then

                    ' A name whose lookup failed is recorded only in the error log, not in the
                    ' job's report log.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "User/Group '" & userOrGroup & "' cannot be found. " & site.Url)

                End If
            End If
        Catch ex As Exception
            ' Catches anything outside the inner handlers, such as errors while enumerating groups
            ' or reading the user information fields. The rest of this name's work at this site is
            ' abandoned.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", CStr(Err.Number) & vbTab & ex.Message & vbTab & site.Url)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Writes one Site row for a SharePoint group binding and inserts it at once. With
    ''' IsSitePermission True, the group columns are left unset and only URL, Title, type, account
    ''' type, level and job ID are filled. The permissionInheritedFrom parameter is not read.
    ''' </summary>
    Private Sub AddSitePermissionsToDatatable(ByVal web As SPWeb, ByVal permissionDescription As String, ByVal accountType As String, ByVal permissionLevel As String, ByVal group As SPGroup, ByVal userOrGroup As String, Optional ByVal IsSitePermission As Boolean = False, Optional ByVal permissionInheritedFrom As String = "")
        Try
            ' A cancel stops the write before the row is built, so nothing partial is inserted.
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If
            Dim rowEffectivePermissions As DataRow = dt_EffectivePermissionsOfUsers.NewRow

            rowEffectivePermissions.Item("URL") = web.Url
            rowEffectivePermissions.Item("Title") = web.Title
            rowEffectivePermissions.Item("ObjectType") = "Site"
            ' Group columns hold the group's name both as the principal and as its display name.
            If Not IsSitePermission Then
                rowEffectivePermissions.Item("UserOrGroup") = group.Name
                rowEffectivePermissions.Item("DisplayName") = group.Name
                rowEffectivePermissions.Item("Description") = permissionDescription
                ' Case-insensitive: group "Owners" with member string "owners" gives "Given
                ' directly". Any other member string is written as the source.
                rowEffectivePermissions.Item("PermissionInheritedFrom") = IIf(String.Equals(group.Name, userOrGroup, StringComparison.InvariantCultureIgnoreCase), "Given directly", userOrGroup)
            End If
            rowEffectivePermissions.Item("AccountType") = accountType
            rowEffectivePermissions.Item("PermissionLevels") = permissionLevel
            rowEffectivePermissions.Item("JobID") = _manager.JobID
            dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
            If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
            ' On failure the handler clears the table, so the failed row is not sent again with
            ' the next write.
            da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
            dt_EffectivePermissionsOfUsers.Rows.Clear()
        Catch ex As Exception
            dt_EffectivePermissionsOfUsers.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "AddSiteEffectivePermissionsToDatatable()", web.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

#Region "Write list level users in to db"

    ''' <summary>
    ''' List-level counterpart of the site writer. Matching groups are checked against every role
    ''' assignment on the list, and then the name's effective permission info on the list is written
    ''' assignment by assignment. Rows use ObjectType "List", and the URL is the web's URL plus the
    ''' list's root folder. Unlike the site writer, the row loops have no handler of their own, so a
    ''' failed insert ends the whole call through the outer handler.
    ''' </summary>
    Private Sub WriteEffectivePermissionsInfoIntoDB(ByVal web As SPWeb, ByVal list As SPList, ByVal userOrGroup As String, Optional ByVal userDisplayName As String = "")
        'Check whether Web Site contains list level user/Group
        'If user/group is present then get the list Level permission
        Try
            ' Nothing is written unless IsValidURL accepts the web's URL.
            If Not web Is Nothing And ((CommonFunctions.IsValidURL(web.Url) = True)) Then

                'Getting the list Level grps and Users
                Dim userPermissionInfo As SPPermissionInfo = Nothing
                Dim accountType As String = ""
                Dim strAccountType As String
                Dim definitionEnumerator As SPRoleDefinitionBindingCollection
                Dim bIsGroup As Boolean
                Dim definitionCount As Integer

                ' Lazy query over the web's groups, matching the name or the login ignoring case.
                ' It runs when the loop below enumerates it.
                Dim chkGroup = From s In web.Groups.Cast(Of Object)
                               Where (String.Equals(CType(s, SPGroup).Name, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(CType(s, SPGroup).LoginName, userOrGroup, StringComparison.InvariantCultureIgnoreCase))
                               Select CType(s, SPGroup)

                'check the user enterd is in listUserGroups .If yes then get permission
                Dim validUser As Boolean
                bIsGroup = True

                ' There is no handler for each group here, so an error reading the list's
                ' assignments ends the call for this name and list.
                For Each groupUser As SPGroup In chkGroup
                    Dim listSPRoleAssigns As SPRoleAssignmentCollection = list.RoleAssignments
                    ' Every assignment on the list is scanned, and rows are written only where the
                    ' member's string form equals the group's name exactly.
                    If listSPRoleAssigns.Count <> 0 Then
                        For Each assign As SPRoleAssignment In listSPRoleAssigns
                            If groupUser.Name.ToString = assign.Member.ToString Then
                                definitionEnumerator = assign.RoleDefinitionBindings
                                For Each definition As SPRoleDefinition In definitionEnumerator
                                    strAccountType = ""
                                    strAccountType = definition.Name.ToString
                                    bIsGroup = False
                                    ' Called with the list-row defaults. The callee fills URL and
                                    ' Title from the list and sets ObjectType to "List".
                                    AddListPermissionsToDatatable(web, list, definition.Description, "SharePoint Group", strAccountType, groupUser, assign.Member.ToString)
                                Next
                                definitionEnumerator = Nothing
                            End If
                        Next
                    End If
                Next
                ' Releases the query reference. The group phase is complete at this point.
                chkGroup = Nothing

                'Getting the user permissions if user is part of the list Groups.
                validUser = False
                ' The same gate as at site level: the user lookup runs only when no group binding
                ' was written.
                If bIsGroup = True Then
                    Try

                        If userOrGroup <> "" Then
                            userPermissionInfo = list.GetUserEffectivePermissionInfo(userOrGroup)
                        End If
                        If Not userPermissionInfo Is Nothing Then
                            definitionCount = userPermissionInfo.RoleAssignments.Count
                        End If
                        validUser = True
                    Catch ex As Exception
                        validUser = False
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & web.Url)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                    End Try

                    If validUser = True Then
                        ' Zero assignments is logged as "no permission in the list". A failed
                        ' lookup gets a different "cannot be found" message.
                        If definitionCount <> 0 Then
                            Dim listOfSiteUsers As SPUserCollection = web.SiteUsers
                            Dim memColl As New List(Of String)
                            For u As Integer = 0 To definitionCount - 1
                                Dim itemGuid As Guid
                                Dim titleFieldId As Guid
                                Dim assignment As SPRoleAssignment = userPermissionInfo.RoleAssignments(u)
                                Dim rdefBindings As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings
                                Dim count As Integer = rdefBindings.Count
                                Dim displayName As String = String.Empty
                                Try

                                    Dim siteUsersQuery As IEnumerable(Of SPUser) = From u1 As SPUser In web.SiteUsers.Cast(Of Object)() Where String.Equals(u1.LoginName, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(u1.Name, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Select u1

                                    For Each user As SPUser In siteUsersQuery
                                        If user.IsDomainGroup Then
                                            ' The list and item writers label domain groups "AD
                                            ' Group", while the site writer uses "DomainGroup".
                                            ' Both strings can appear in the report.
                                            accountType = "AD Group"
                                        Else
                                            accountType = "User"
                                        End If
                                    Next
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteListffectivePermissionsInfoIntoDB()-No such user found in Collection method-", ex.Message & vbTab & Err.Description & vbTab & web.Url)
                                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                End Try
                                ' The same login lookup as at site level, through the user
                                ' information list of the last web passed to CollectReportData.
                                Dim listFields As SPFieldCollection = m_SPListsUsers.Fields
                                itemGuid = listFields.GetFieldByInternalName("Name").Id
                                Dim listItems As SPListItemCollection = m_SPListsUsers.Items

                                titleFieldId = listFields.GetFieldByInternalName("Title").Id

                                Dim displayNamequery = From lstItem As SPListItem In listItems Where String.Equals(lstItem(titleFieldId).ToString, assignment.Member.Name, StringComparison.InvariantCultureIgnoreCase) Select lstItem

                                Dim usrName As String = ""

                                For Each lstItem As SPListItem In displayNamequery
                                    usrName = lstItem(itemGuid).ToString
                                    Exit For
                                Next

                                ' One row for each binding. Without a per-row handler, an
                                ' exception from EnsureUser is still caught, but an exception from
                                ' Update leaves the row in the table until the outer handler
                                ' clears it.
                                If count > 0 Then
                                    For ind As Integer = 0 To count - 1

                                        Dim rowEffectivePermissions As DataRow = Nothing
                                        rowEffectivePermissions = dt_EffectivePermissionsOfUsers.NewRow
                                        ' The URL is built by joining the web's URL, a slash and
                                        ' the root folder's site-relative URL.
                                        rowEffectivePermissions.Item("URL") = web.Url & "/" & list.RootFolder.Url
                                        rowEffectivePermissions.Item("Title") = list.Title
                                        rowEffectivePermissions.Item("ObjectType") = "List"
                                        rowEffectivePermissions.Item("JobID") = _manager.JobID
                                        rowEffectivePermissions.Item("UserOrGroup") = userOrGroup
                                        Try

                                            Dim spUser As Microsoft.SharePoint.SPUser = web.EnsureUser(userOrGroup)
                                            rowEffectivePermissions.Item("DisplayName") = spUser.Name
                                            rowEffectivePermissions.Item("EmailAddress") = spUser.Email
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                        End Try

                                        rowEffectivePermissions.Item("Permissioninheritedfrom") = IIf(String.Equals(userOrGroup, usrName, StringComparison.InvariantCultureIgnoreCase), "Given directly", assignment.Member.Name)
                                        rowEffectivePermissions.Item("Description") = rdefBindings(ind).Description
                                        rowEffectivePermissions.Item("PermissionLevels") = rdefBindings(ind).Name
                                        rowEffectivePermissions.Item("AccountType") = accountType
                                        dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
                                        If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
                                        da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
                                        dt_EffectivePermissionsOfUsers.Rows.Clear()
                                    Next
                                Else

                                    ' Bindings-empty case: one row without Description or
                                    ' PermissionLevels.
                                    Dim rowEffectivePermissions As DataRow = Nothing
                                    rowEffectivePermissions = dt_EffectivePermissionsOfUsers.NewRow

                                    rowEffectivePermissions.Item("URL") = web.Url & "/" & list.RootFolder.Url
                                    rowEffectivePermissions.Item("Title") = list.Title
                                    rowEffectivePermissions.Item("UserOrGroup") = userOrGroup
                                    rowEffectivePermissions.Item("JobID") = _manager.JobID
                                    rowEffectivePermissions.Item("ObjectType") = "List"
                                    Try

                                        Dim spUser As Microsoft.SharePoint.SPUser = web.EnsureUser(userOrGroup)
                                        rowEffectivePermissions.Item("DisplayName") = spUser.Name
                                        rowEffectivePermissions.Item("EmailAddress") = spUser.Email
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                    End Try

                                    rowEffectivePermissions.Item("Permissioninheritedfrom") = IIf(String.Equals(userOrGroup, usrName, StringComparison.InvariantCultureIgnoreCase), "Given directly", assignment.Member.Name)
                                    rowEffectivePermissions.Item("AccountType") = accountType
                                    dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
                                    If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
                                    da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
                                    dt_EffectivePermissionsOfUsers.Rows.Clear()
                                End If
                            Next
                        Else
                            ' Here the zero-assignment case is logged, unlike at site level.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteListEffectivePermissionsInfoIntoDB()", "User '" & userOrGroup & "' does not have permission in the list '" & list.Title & "'")
                        End If
                    ElseIf validUser = False Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteListEffectivePermissionsInfoIntoDB()", "User/Group '" & userOrGroup & "' cannot be found in the list '" & list.Title & "'")
                    End If
                End If
            End If
        Catch ex As Exception
            ' Clears the table, so a row added before the failure is not inserted by a later
            ' write.
            dt_EffectivePermissionsOfUsers.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteListEffectivePermissionsInfoIntoDB()", ex.Message, web.Url)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Shared row builder for list and item group rows. IsItemPermission replaces the list's URL
    ''' and Title with the item's and adds the item's content type. IsListPermission True leaves the
    ''' group columns unset. permissionInheritedFrom is not read.
    ''' </summary>
    Private Sub AddListPermissionsToDatatable(ByVal web As SPWeb, ByVal list As SPList, ByVal permissionDescription As String, ByVal accountType As String, ByVal permissionLevel As String, ByVal group As SPGroup, ByVal userOrGroup As String, Optional ByVal IsListPermission As Boolean = False, Optional ByVal permissionInheritedFrom As String = "", Optional ByVal IsItemPermission As Boolean = False, Optional ByVal _listItem As SPListItem = Nothing)
        Try
            Dim rowEffectivePermissions As DataRow = dt_EffectivePermissionsOfUsers.NewRow

            ' For item rows, the list's URL and Title are not written at all. The item block below
            ' sets them instead.
            If Not IsItemPermission Then
                rowEffectivePermissions.Item("URL") = web.Url & "/" & list.RootFolder.Url
                rowEffectivePermissions.Item("Title") = list.Title
            End If
            ' Unlike the site row builder, this one leaves EmailAddress unset.
            If Not IsListPermission Then
                rowEffectivePermissions.Item("DisplayName") = group.Name
                rowEffectivePermissions.Item("UserOrGroup") = group.Name
                rowEffectivePermissions.Item("Description") = permissionDescription
                ' String.Equals without a comparison option is case-sensitive here, unlike the
                ' site row builder. Callers pass a member string they have just compared equal to
                ' the group name.
                rowEffectivePermissions.Item("Permissioninheritedfrom") = IIf(String.Equals(group.Name, userOrGroup), "Given directly", userOrGroup)
            End If

            ' Needs _listItem whenever IsItemPermission is True. A missing item would throw, and
            ' the handler would log the error and clear the table.
            If IsItemPermission Then
                rowEffectivePermissions.Item("URL") = web.Url & "/" & _listItem.Url
                rowEffectivePermissions.Item("Title") = _listItem.Name
                rowEffectivePermissions.Item("ItemType") = _listItem.ContentType.Name
            End If

            ' ObjectType follows the same flag, so item rows always say "List Item" and list rows
            ' say "List".
            rowEffectivePermissions.Item("ObjectType") = If(IsItemPermission, "List Item", "List")
            rowEffectivePermissions.Item("JobID") = _manager.JobID
            rowEffectivePermissions.Item("AccountType") = accountType
            rowEffectivePermissions.Item("Permissionlevels") = permissionLevel

            dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
            If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
            da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
            dt_EffectivePermissionsOfUsers.Rows.Clear()
        Catch ex As Exception
            dt_EffectivePermissionsOfUsers.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "AddListPermissionsToDatatable()", ex.Message, web.Url)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
#End Region

#Region "Write Item level users in to DB"

    ''' <summary>
    ''' Item-level writer for one name on one list. It fetches every item in every folder at once,
    ''' writes group bindings on each item, and, if none were written, writes the name's effective
    ''' permission info item by item. It then walks the list's folders through
    ''' GetListFolderCollection using the same query object. The userDisplayName parameter is not
    ''' read.
    ''' </summary>
    Private Sub WriteItemEffectivePermissionsInfoIntoDB(ByVal web As SPWeb, ByVal list As SPList, ByVal userOrGroup As String, Optional ByVal userDisplayName As String = "")
        'Check whether Web Site contains list level user/Group
        'If user/group is present then get the list Level permission
        Try
            'Getting the list Level grps and Users
            Dim userPermissionInfo As SPPermissionInfo = Nothing
            Dim accountType As String = ""
            Dim strAccountType As String
            Dim definitionEnumerator As SPRoleDefinitionBindingCollection
            Dim bIsGroup As Boolean
            Dim definitionCount As Integer
            ' This query object is reused by the folder walk, which sets its Folder property for
            ' each folder it visits.
            Dim query As SPQuery = New SPQuery

            Dim chkGroup = From s In web.Groups.Cast(Of Object)
                           Where (String.Equals(CType(s, SPGroup).Name, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(CType(s, SPGroup).LoginName, userOrGroup, StringComparison.InvariantCultureIgnoreCase))
                           Select CType(s, SPGroup)
            'check the user enterd is in listUserGroups .If yes then get permission
            Dim validUser As Boolean
            bIsGroup = True

            ' RecursiveAll returns items and folders from every level of the list, not just its
            ' root.
            query.ViewAttributes = "Scope=""RecursiveAll"""
            query.Query = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
            query.ViewXml = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"

            ' Cancellation is checked once for the whole list. The loops below do not check it
            ' again.
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If

            ' Group phase: for each matching group, every item's own assignments are scanned.
            ' GetItems runs once for the count and again for the loop.
            For Each groupUser As SPGroup In chkGroup
                If (list.GetItems(query).Count > 0) Then

                    For Each listItem As SPListItem In list.GetItems(query)
                        Dim listSPRoleAssigns As SPRoleAssignmentCollection = listItem.RoleAssignments
                        If listSPRoleAssigns.Count <> 0 Then
                            For Each assign As SPRoleAssignment In listSPRoleAssigns
                                If groupUser.Name.ToString = assign.Member.ToString Then
                                    definitionEnumerator = assign.RoleDefinitionBindings
                                    For Each definition As SPRoleDefinition In definitionEnumerator
                                        strAccountType = ""
                                        strAccountType = definition.Name.ToString
                                        bIsGroup = False
                                        ' Passes IsItemPermission True and the item, so the row
                                        ' carries the item's URL, name and content type.
                                        AddListPermissionsToDatatable(web, list, definition.Description, "SharePoint Group", strAccountType, groupUser, assign.Member.ToString, False, False, True, listItem)
                                    Next
                                    definitionEnumerator = Nothing
                                End If
                            Next
                            listSPRoleAssigns = Nothing
                        Else
                            ' Items with no role assignments are only logged, and the next item is
                            ' processed.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User '" & userOrGroup & "' does not have permission in the item '" & listItem.Name & "'")
                        End If
                    Next
                End If
            Next

            'Getting the user permissions if user is part of the list Groups.
            validUser = False
            ' User phase over every item. validUser and definitionCount carry over from one item
            ' to the next and are set again only when the lookup succeeds.
            If bIsGroup = True Then

                For Each listItem As SPListItem In list.GetItems(query)
                    ' This lookup is outside the Try. A failure on any item ends the whole call
                    ' through the outer handler, and that skips the folder walk as well.
                    userPermissionInfo = listItem.GetUserEffectivePermissionInfo(userOrGroup)
                    Try
                        If Not userPermissionInfo Is Nothing Then
                            definitionCount = userPermissionInfo.RoleAssignments.Count
                        End If
                        validUser = True
                    Catch ex As Exception
                        validUser = False
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & web.Url)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                    End Try
                    If validUser = True Then
                        ' Zero assignments for an item is logged with the item's name, and the
                        ' next item is processed.
                        If definitionCount <> 0 Then

                            Dim listOfSiteUsers As SPUserCollection = web.SiteUsers
                            Dim memColl As New List(Of String)
                            For u As Integer = 0 To definitionCount - 1
                                Dim itemGuid As Guid
                                Dim titleFieldId As Guid
                                Dim assignment As SPRoleAssignment = userPermissionInfo.RoleAssignments(u)
                                Dim rdefBindings As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings
                                Dim count As Integer = rdefBindings.Count
                                Dim displayName As String = String.Empty
                                Try

                                    Dim siteUsersQuery As IEnumerable(Of SPUser) = From u1 As SPUser In web.SiteUsers.Cast(Of Object)() Where String.Equals(u1.LoginName, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(u1.Name, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Select u1

                                    For Each user As SPUser In siteUsersQuery
                                        If user.IsDomainGroup Then
                                            accountType = "AD Group"
                                        Else
                                            accountType = "User"
                                        End If
                                    Next
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()-No such user found in Collection method-", ex.Message & vbTab & Err.Description & vbTab & web.Url)
                                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                End Try
                                Dim listFields As SPFieldCollection = m_SPListsUsers.Fields
                                itemGuid = listFields.GetFieldByInternalName("Name").Id
                                Dim listItems As SPListItemCollection = m_SPListsUsers.Items

                                titleFieldId = listFields.GetFieldByInternalName("Title").Id

                                Dim displayNamequery = From lstItem As SPListItem In listItems Where String.Equals(lstItem(titleFieldId).ToString, assignment.Member.Name, StringComparison.InvariantCultureIgnoreCase) Select lstItem

                                Dim usrName As String = ""

                                For Each lstItem As SPListItem In displayNamequery
                                    usrName = lstItem(itemGuid).ToString
                                    Exit For
                                Next

                                ' One row for each binding, with the item's URL, content type and
                                ' name. The bindings-empty case writes a single row without
                                ' description or level.
                                If count > 0 Then
                                    For ind As Integer = 0 To count - 1
                                        Dim rowEffectivePermissions As DataRow = Nothing
                                        rowEffectivePermissions = dt_EffectivePermissionsOfUsers.NewRow
                                        rowEffectivePermissions.Item("JobID") = _manager.JobID
                                        ' The item's URL is site-relative, so it is joined to the
                                        ' web's URL with a slash, as for lists.
                                        rowEffectivePermissions.Item("URL") = web.Url & "/" & listItem.Url
                                        rowEffectivePermissions.Item("ItemType") = listItem.ContentType.Name
                                        rowEffectivePermissions.Item("Title") = listItem.Name
                                        rowEffectivePermissions.Item("ObjectType") = "List Item"
                                        rowEffectivePermissions.Item("UserOrGroup") = userOrGroup
                                        Try
                                            Dim spUser As Microsoft.SharePoint.SPUser = web.EnsureUser(userOrGroup)
                                            rowEffectivePermissions.Item("DisplayName") = spUser.Name
                                            rowEffectivePermissions.Item("EmailAddress") = spUser.Email
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                        End Try

                                        rowEffectivePermissions.Item("PermissionInheritedFrom") = IIf(String.Equals(userOrGroup, usrName, StringComparison.InvariantCultureIgnoreCase), "Given directly", assignment.Member.Name)
                                        rowEffectivePermissions.Item("Description") = rdefBindings(ind).Description
                                        rowEffectivePermissions.Item("PermissionLevels") = rdefBindings(ind).Name
                                        rowEffectivePermissions.Item("AccountType") = accountType
                                        dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
                                        If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
                                        da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
                                        dt_EffectivePermissionsOfUsers.Rows.Clear()
                                    Next
                                Else
                                    Dim rowEffectivePermissions As DataRow = Nothing
                                    rowEffectivePermissions = dt_EffectivePermissionsOfUsers.NewRow

                                    rowEffectivePermissions.Item("JobID") = _manager.JobID
                                    rowEffectivePermissions.Item("URL") = web.Url & "/" & listItem.Url
                                    rowEffectivePermissions.Item("ItemType") = listItem.ContentType.Name
                                    rowEffectivePermissions.Item("Title") = listItem.Name
                                    rowEffectivePermissions.Item("ObjectType") = "List Item"
                                    rowEffectivePermissions.Item("UserOrGroup") = userOrGroup
                                    Try

                                        Dim spUser As Microsoft.SharePoint.SPUser = web.EnsureUser(userOrGroup)
                                        rowEffectivePermissions.Item("DisplayName") = spUser.Name
                                        rowEffectivePermissions.Item("EmailAddress") = spUser.Email
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                    End Try

                                    rowEffectivePermissions.Item("PermissionInheritedFrom") = IIf(String.Equals(userOrGroup, usrName, StringComparison.InvariantCultureIgnoreCase), "Given directly", assignment.Member.Name)
                                    rowEffectivePermissions.Item("AccountType") = accountType
                                    dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
                                    If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
                                    da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
                                    dt_EffectivePermissionsOfUsers.Rows.Clear()
                                End If
                            Next
                        Else
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User '" & userOrGroup & "' does not have permission in the list item'" & listItem.Name & "'")
                        End If
                    ElseIf validUser = False Then
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User/Group '" & userOrGroup & "' cannot be found in the list item'" & listItem.Name & "'")
                    End If
                Next
            End If
            ' Starts from the root folder's subfolders. The folder walk then visits every folder
            ' beneath them, querying items folder by folder.
            GetListFolderCollection(list.RootFolder.SubFolders, query, userOrGroup, list, web)

        Catch ex As Exception
            ' Clears any row left in the table when a step throws before the clear that follows
            ' its Update.
            dt_EffectivePermissionsOfUsers.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", CStr(Err.Number) & vbTab & ex.Message & vbTab & userOrGroup & vbTab & web.Url)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Recursive folder walk for one name. For each folder it points the shared query at the
    ''' folder, fetches that folder's items (recursively), and repeats the group phase and the user
    ''' phase on each item. It then descends into subfolders. Each folder has its own handler, so a
    ''' failure logs the error, clears the table and moves on to the next sibling, but that folder's
    ''' subfolders are skipped.
    ''' </summary>
    Private Sub GetListFolderCollection(ByVal folderColl As SPFolderCollection, ByVal query As SPQuery, ByVal userOrGroup As String, ByVal list As SPList, ByVal web As SPWeb)
        Dim userPermissionInfo As SPPermissionInfo = Nothing
        Dim definitionCount As Integer
        ' Locals are declared inside the loop body, so each folder starts with fresh flags.
        ' userPermissionInfo and definitionCount are shared, but they are reset for each item
        ' below.
        For Each folder As SPFolder In folderColl
            Try
                Dim definitionEnumerator As SPRoleDefinitionBindingCollection
                Dim accountType As String = ""
                Dim strAccountType As String
                Dim bIsGroup As Boolean
                Dim validUser As Boolean
                ' Setting Folder on the shared query changes it for the caller too. After the
                ' walk, the query still points at the last folder visited.
                query.Folder = folder
                query.ViewAttributes = "Scope=""RecursiveAll"""
                query.Query = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
                query.ViewXml = "<View><Query><OrderBy><FieldRef Name=""FileLeafRef""/></OrderBy></Query></View>"
                ' With RecursiveAll and Folder set, this returns the folder's items and the items
                ' of all folders beneath it.
                Dim listItem2 As SPListItemCollection = list.GetItems(query)

                'Getting the list Level grps and Users

                For Each listItem As SPListItem In listItem2
                    ' Cancellation is checked for each item. Exit Sub leaves only this level, and
                    ' each enclosing level stops at its own next item check.
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If

                    Dim chkGroup = From s In web.Groups.Cast(Of Object)
                                   Where (String.Equals(CType(s, SPGroup).Name, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(CType(s, SPGroup).LoginName, userOrGroup, StringComparison.InvariantCultureIgnoreCase))
                                   Select CType(s, SPGroup)
                    'check the user enterd is in listUserGroups .If yes then get permission
                    bIsGroup = True

                    ' The group query is rebuilt for each item. It still matches name or login
                    ' ignoring case, as in the other writers.
                    For Each groupUser As SPGroup In chkGroup
                        ' Runs the folder query again for every group and item, only to confirm
                        ' that the folder has items.
                        If (list.GetItems(query).Count > 0) Then
                            Dim listSPRoleAssigns As SPRoleAssignmentCollection = listItem.RoleAssignments

                            If listSPRoleAssigns.Count <> 0 Then
                                For Each assign As SPRoleAssignment In listSPRoleAssigns
                                    If groupUser.Name.ToString = assign.Member.ToString Then
                                        definitionEnumerator = assign.RoleDefinitionBindings
                                        For Each definition As SPRoleDefinition In definitionEnumerator
                                            strAccountType = ""
                                            strAccountType = definition.Name.ToString
                                            bIsGroup = False
                                            AddListPermissionsToDatatable(web, list, definition.Description, "SharePoint Group", strAccountType, groupUser, assign.Member.ToString, False, False, True, listItem)
                                        Next
                                        definitionEnumerator = Nothing
                                    End If
                                Next
                                listSPRoleAssigns = Nothing
                            End If
                        End If
                    Next
                    chkGroup = Nothing

                    ' As in the other writers, the user phase runs only when no group binding was
                    ' written for this item.
                    If bIsGroup Then
                        Try

                            userPermissionInfo = Nothing
                            definitionCount = 0
                            ' If this throws, the exception is logged and no rows are written
                            ' for this item.
                            userPermissionInfo = listItem.GetUserEffectivePermissionInfo(userOrGroup)
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "GetListFolderCollection()", "Not valid user", ex.Message, userOrGroup)
                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                        End Try

                        ' With the lookup failed, userPermissionInfo is Nothing and the count
                        ' stays 0. validUser still becomes True, so no rows and no log line come
                        ' from this item.
                        Try
                            If Not userPermissionInfo Is Nothing Then
                                definitionCount = userPermissionInfo.RoleAssignments.Count
                            End If
                            validUser = True
                        Catch ex As Exception
                            validUser = False
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteSiteEffectivePermissionsInfoIntoDB()", CStr(Err.Number) & vbTab & Err.Description & vbTab & web.Url)
                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                        End Try
                        ' A valid lookup with zero assignments writes nothing here and logs
                        ' nothing.
                        If validUser = True Then
                            If definitionCount <> 0 Then

                                Dim listOfSiteUsers As SPUserCollection = web.SiteUsers
                                Dim memColl As New List(Of String)
                                For u As Integer = 0 To definitionCount - 1
                                    Dim itemGuid As Guid
                                    Dim titleFieldId As Guid
                                    Dim assignment As SPRoleAssignment = userPermissionInfo.RoleAssignments(u)
                                    Dim rdefBindings As SPRoleDefinitionBindingCollection = assignment.RoleDefinitionBindings
                                    Dim countOfBindings As Integer = rdefBindings.Count
                                    Try

                                        Dim siteUsersQuery As IEnumerable(Of SPUser) = From u1 As SPUser In web.SiteUsers.Cast(Of Object)() Where String.Equals(u1.LoginName, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Or String.Equals(u1.Name, userOrGroup, StringComparison.InvariantCultureIgnoreCase) Select u1

                                        For Each user As SPUser In siteUsersQuery
                                            If user.IsDomainGroup Then
                                                accountType = "AD Group"
                                            Else
                                                accountType = "User"
                                            End If
                                        Next
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()-No such user found in Collection method-", ex.Message & vbTab & Err.Description & vbTab & web.Url)
                                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                    End Try
                                    Dim listFields As SPFieldCollection = m_SPListsUsers.Fields
                                    itemGuid = listFields.GetFieldByInternalName("Name").Id
                                    Dim listItems As SPListItemCollection = m_SPListsUsers.Items

                                    titleFieldId = listFields.GetFieldByInternalName("Title").Id

                                    Dim displayNamequery = From lstItem As SPListItem In listItems Where String.Equals(lstItem(titleFieldId).ToString, assignment.Member.Name, StringComparison.InvariantCultureIgnoreCase) Select lstItem

                                    Dim usrName As String = ""

                                    For Each lstItem As SPListItem In displayNamequery
                                        usrName = lstItem(itemGuid).ToString
                                        Exit For
                                    Next

                                    ' One row for each binding. ObjectType and JobID are set last,
                                    ' just before the insert.
                                    If countOfBindings > 0 Then
                                        For ind As Integer = 0 To countOfBindings - 1
                                            Dim rowEffectivePermissions As DataRow = Nothing
                                            rowEffectivePermissions = dt_EffectivePermissionsOfUsers.NewRow
                                            rowEffectivePermissions.Item("URL") = web.Url & "/" & listItem.Url
                                            rowEffectivePermissions.Item("ItemType") = listItem.ContentType.Name
                                            rowEffectivePermissions.Item("Title") = listItem.Name
                                            rowEffectivePermissions.Item("UserOrGroup") = userOrGroup
                                            Try
                                                Dim spUser As Microsoft.SharePoint.SPUser = web.EnsureUser(userOrGroup)
                                                rowEffectivePermissions.Item("DisplayName") = spUser.Name
                                                rowEffectivePermissions.Item("EmailAddress") = spUser.Email
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                            End Try

                                            rowEffectivePermissions.Item("PermissionInheritedFrom") = IIf(String.Equals(userOrGroup, usrName, StringComparison.InvariantCultureIgnoreCase), "Given directly", assignment.Member.Name)
                                            rowEffectivePermissions.Item("Description") = rdefBindings(ind).Description
                                            rowEffectivePermissions.Item("PermissionLevels") = rdefBindings(ind).Name
                                            rowEffectivePermissions.Item("AccountType") = accountType
                                            rowEffectivePermissions.Item("JobID") = _manager.JobID
                                            rowEffectivePermissions.Item("ObjectType") = "List Item"
                                            dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
                                            If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
                                            da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
                                            dt_EffectivePermissionsOfUsers.Rows.Clear()
                                        Next
                                    Else
                                        Dim rowEffectivePermissions As DataRow = Nothing
                                        rowEffectivePermissions = dt_EffectivePermissionsOfUsers.NewRow
                                        rowEffectivePermissions.Item("URL") = web.Url & "/" & listItem.Url
                                        rowEffectivePermissions.Item("ItemType") = listItem.ContentType.Name
                                        rowEffectivePermissions.Item("Title") = listItem.Name
                                        rowEffectivePermissions.Item("UserOrGroup") = userOrGroup
                                        Try
                                            Dim spUser As Microsoft.SharePoint.SPUser = web.EnsureUser(userOrGroup)
                                            rowEffectivePermissions.Item("DisplayName") = spUser.Name
                                            rowEffectivePermissions.Item("EmailAddress") = spUser.Email
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User Display Name", ex.Message)
                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                                        End Try

                                        rowEffectivePermissions.Item("PermissionInheritedFrom") = IIf(String.Equals(userOrGroup, usrName, StringComparison.InvariantCultureIgnoreCase), "Given directly", assignment.Member.Name)
                                        rowEffectivePermissions.Item("AccountType") = accountType
                                        rowEffectivePermissions.Item("JobID") = _manager.JobID
                                        rowEffectivePermissions.Item("ObjectType") = "List Item"
                                        dt_EffectivePermissionsOfUsers.Rows.Add(rowEffectivePermissions)
                                        If Not (rowEffectivePermissions Is Nothing) Then rowEffectivePermissions = Nothing
                                        da_EffectivePermissionsOfUsers.Update(dt_EffectivePermissionsOfUsers)
                                        dt_EffectivePermissionsOfUsers.Rows.Clear()
                                    End If
                                Next
                            End If
                        ElseIf validUser = False Then
                            ' Reached only when reading the assignment count throws.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "WriteItemEffectivePermissionsInfoIntoDB()", "User/Group '" & userOrGroup & "' cannot be found in the list '" & list.Title & "'")
                        End If
                    End If

                Next
                ' Descends only when subfolders exist. Each recursive call resets the shared
                ' query's Folder to the child folder.
                If folder.SubFolders.Count > 0 Then
                    GetListFolderCollection(folder.SubFolders, query, userOrGroup, list, web)
                End If

            Catch ex As Exception
                ' The error is logged for the folder, and the loop continues with its next
                ' sibling.
                dt_EffectivePermissionsOfUsers.Rows.Clear()
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfUsersDataCollector", "GetListFolderCollection()", ex.Message)
                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
            End Try

        Next
    End Sub

#End Region

#End Region

#Region "Write all users into db"

#Region "Write all site users into DB"

    ''' <summary>
    ''' All-users site pass. First, every entry in the web's user information list is written by
    ''' login through the site writer. Then every domain group among the web's site users is
    ''' expanded through Active Directory, and the site writer runs for the group and for each
    ''' member found. Each user and each group has its own handler, so one failure does not stop the
    ''' rest.
    ''' </summary>
    Private Sub WriteEffectivePermissionsForAllUsersAtSiteLevel(ByVal site1 As SPList, ByVal web As SPWeb)
        Try
            Dim rgSiteUsers As Object = Nothing
            ' site1 is the user information list passed in by CollectReportData. Its items are the
            ' principals known to the web.
            Dim site As SPListItemCollection = site1.Items
            ' The Name field holds each entry's login. If the field is missing, the outer handler
            ' ends the pass.
            Dim userInfoId As Guid = site1.Fields.GetFieldByInternalName("Name").Id
            If Not site Is Nothing Then

                For Each listItem As SPListItem In site
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If
                    ' An entry whose Name is empty makes ToString throw. That entry is logged and
                    ' skipped.
                    Try
                        'For getting site level user
                        WriteEffectivePermissionsInfoIntoDB(web, listItem(userInfoId).ToString, listItem.DisplayName)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "ItemEnum", ex.Message)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                    End Try
                Next

            End If

            'Get the login names of the domain groups of the site
            Try

                ' Lazy query yielding the login name of every site user flagged as a domain group.
                rgSiteUsers = From User As SPUser In web.SiteUsers.Cast(Of Object)() Where User.IsDomainGroup Select User.LoginName
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "User Query", ex.Message)
                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
            End Try

            'Enumerate in the list of User
            For Each sField As String In rgSiteUsers
                Try
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If

                    Dim HostName As String = _manager.ADServerName
                    Dim samAccountName As String = ""
                    Dim distinguishedName As String = ""
                    ' With no AD server configured, the domain group is skipped entirely: neither
                    ' the group nor its members are written by this loop.
                    If HostName <> "" Then

                        Dim memberXmlDoc As New System.Xml.XmlDocument()
                        Dim genericNodeList As New List(Of String)

                        'Adding the user to the generic list
                        Try
                            ' The list is new for each group, so the group's own login is always
                            ' its first entry and is written even when the traversal adds nothing.
                            If Not genericNodeList.Contains(sField) Then genericNodeList.Add(sField)

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "Add to MemColl", ex.Message)
                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                        End Try
                        Try
                            ' The traversal runs only when the naming-context check returns True.
                            ' Whatever genericNodeList holds afterwards is written by the loop
                            ' below.
                            If objCommonFunctions.IsDirectoryServiceNamingContextValid(HostName, samAccountName, distinguishedName, "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser") Then
                                objCommonFunctions.GetADGroupMembersTraversal(HostName, samAccountName, distinguishedName, sField, "", genericNodeList, False, Nothing, False)
                            End If

                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "call GetADMember", ex.Message)
                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                        End Try

                        'Enumerate through the generic collection
                        Dim item As String
                        ' Cancellation is checked before each expanded name, so a large group can
                        ' be stopped partway through.
                        For Each item In genericNodeList
                            If _manager.IsCancelRequested(_manager.JobID) Then
                                Exit Sub
                            End If

                            'call the method to insert into DB
                            Try
                                ' Each name is written with an empty display name. Any failure is
                                ' logged for that name alone.
                                WriteEffectivePermissionsInfoIntoDB(web, item, "")
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "Enume MemColl", ex.Message)
                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                            End Try
                        Next
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", "User Enum", ex.Message)
                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                End Try
            Next

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfSitesDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", ex.Message, web.Url)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

#Region "Write all list users into DB"

    ''' <summary>
    ''' All-users list pass for one list. The list writer runs for every login in the user
    ''' information list, and then for every domain group and its AD members. Unlike the site
    ''' version, there is no handler for each group, so an error in the AD steps ends the rest of
    ''' this list's pass through the outer handler.
    ''' </summary>
    Private Sub WriteEffectivePermissionsInfoIntoDB(ByVal list As SPList, ByVal web As SPWeb, ByVal siteUserInfo As SPList)
        Try
            ' Without a user information list, nothing is written for this list.
            If Not siteUserInfo Is Nothing Then
                Dim listItm As SPListItemCollection = siteUserInfo.Items
                Dim listFields As SPFieldCollection = siteUserInfo.Fields
                Dim userInfoID As Guid = listFields.GetFieldByInternalName("Name").Id

                ' Cancellation is checked once for each user, and each call covers only this list.
                For Each siteUsersListItem As SPListItem In listItm
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If
                    WriteEffectivePermissionsInfoIntoDB(web, list, siteUsersListItem(userInfoID).ToString, siteUsersListItem.DisplayName)
                Next
                listItm = Nothing

                'Get the login names of the domain groups of the site
                Dim rgSiteUsers As IEnumerable(Of String)
                ' The same domain-group login query as the site pass, rebuilt for every list.
                rgSiteUsers = From User As SPUser In web.SiteUsers.Cast(Of Object)() Where User.IsDomainGroup Select User.LoginName

                'Enumerate in the list of User
                For Each sField As String In rgSiteUsers
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If
                    Dim HostName As String = _manager.ADServerName
                    Dim samAccountName As String = ""
                    Dim distinguishedName As String = ""
                    ' An empty AD server name skips both the group and its members, as in the site
                    ' pass.
                    If HostName <> "" Then

                        Dim memberXmlDoc As New System.Xml.XmlDocument()
                        Dim genericNodeList As New List(Of String)

                        'Adding the user to the generic list
                        If _manager.IsCancelRequested(_manager.JobID) Then
                            Exit Sub
                        End If
                        If Not genericNodeList.Contains(sField) Then genericNodeList.Add(sField)

                        ' The check and the traversal receive the same host and the two strings.
                        ' The list is then enumerated, so anything the traversal leaves in it is
                        ' written.
                        If objCommonFunctions.IsDirectoryServiceNamingContextValid(HostName, samAccountName, distinguishedName, "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser") Then
                            objCommonFunctions.GetADGroupMembersTraversal(HostName, samAccountName, distinguishedName, sField, "", genericNodeList, False, Nothing, False)
                        End If
                        'Enumerate through the generic collection
                        Dim item As String
                        ' Every expanded name, the group's own login first, goes through the list
                        ' writer with an empty display name.
                        For Each item In genericNodeList
                            If _manager.IsCancelRequested(_manager.JobID) Then
                                Exit Sub
                            End If
                            'call the method to insert into DB
                            WriteEffectivePermissionsInfoIntoDB(web, list, item, "")

                        Next
                    End If
                Next

                rgSiteUsers = Nothing

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListsDataCollector", "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

#Region "Write all list item users into DB"

    ''' <summary>
    ''' All-users item pass for one list. The item writer, which includes the folder walk, runs for
    ''' every login in the user information list, and then for every domain group and its AD
    ''' members. The cost grows as users times items.
    ''' </summary>
    Private Sub WriteItemEffectivePermissionsInfoIntoDB(ByVal list As SPList, ByVal web As SPWeb, ByVal siteUserInfo As SPList)
        Try
            If Not siteUserInfo Is Nothing Then
                Dim listItm As SPListItemCollection = siteUserInfo.Items
                Dim listFields As SPFieldCollection = siteUserInfo.Fields
                Dim userInfoID As Guid = listFields.GetFieldByInternalName("Name").Id

                For Each siteUsersListItem As SPListItem In listItm
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If

                    ' Each call runs the full item and folder walk for one user, so this loop
                    ' repeats that walk once for each site user.
                    WriteItemEffectivePermissionsInfoIntoDB(web, list, siteUsersListItem(userInfoID).ToString, siteUsersListItem.DisplayName)
                Next
                listItm = Nothing

                'Get the login names of the domain groups of the site
                Dim rgSiteUsers As IEnumerable(Of String)
                ' Domain-group logins are read again from the web's site users for each list.
                rgSiteUsers = From User As SPUser In web.SiteUsers.Cast(Of Object)() Where User.IsDomainGroup Select User.LoginName


                'Enumerate in the list of User
                For Each sField As String In rgSiteUsers
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Exit Sub
                    End If
                    Dim domainName As String = _manager.ADServerName
                    Dim samAccountName As String = ""
                    Dim distinguishedName As String = ""
                    ' An empty AD server name means the group's items are not written by this
                    ' loop.
                    If domainName <> "" Then

                        Dim memberXmlDoc As New System.Xml.XmlDocument()
                        Dim genericNodeList As New List(Of String)

                        'Adding the user to the generic list
                        If Not genericNodeList.Contains(sField) Then genericNodeList.Add(sField)

                        If objCommonFunctions.IsDirectoryServiceNamingContextValid(domainName, samAccountName, distinguishedName, "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser") Then
                            objCommonFunctions.GetADGroupMembersTraversal(domainName, samAccountName, distinguishedName, sField, "", genericNodeList, False, Nothing, False)
                        End If
                        'Enumerate through the generic collection
                        Dim item As String
                        ' The group's own login comes first, followed by any members the traversal
                        ' added, each written with an empty display name.
                        For Each item In genericNodeList
                            If _manager.IsCancelRequested(_manager.JobID) Then
                                Exit Sub
                            End If
                            'call the method to insert into DB
                            WriteItemEffectivePermissionsInfoIntoDB(web, list, item, "")

                        Next
                    End If
                Next

                rgSiteUsers = Nothing

            End If
        Catch ex As Exception
            ' Catches errors from the AD steps and from reading the user information list. The
            ' remaining users for this list are skipped.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("EffectivePermissionsOfListItemsDataCollector", "CallWriteListEffectivePermissionsInfoIntoDBForSpecifieduser()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

#End Region

End Class
