' Builds a per-user permission report for a SharePoint site tree and inserts one database row per
' site, list or list item that passes the permission test. CollectReportData walks a web and its
' subwebs recursively. For each web it resolves the users to check, either every entry of the site
' user information list or the login names in the manager's ADUsers string.
' WriteSharePointSiteUserPermissionsInfoIntoDBForSpecifieduser then checks the objects enabled by
' the manager's ADScope against DoesUserHasPermissionToObject. A shared DataTable and adapter hold
' at most one pending row between inserts, and the manager's cancel flag is polled throughout.
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports System.DirectoryServices.AccountManagement
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Administration.Claims
Imports Pelvera.Utility.Configuration
Imports System.Web.HttpUtility
Imports System.Web
Imports Pelvera.Windows.Management

''' <summary>
''' Report collector driven through ICollectReport. All state lives in instance fields, so one
''' instance serves a single job and its progress counters keep growing across the recursive calls.
''' </summary>
Public Class SharePointObjectsUserPermDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Supplies the connection string, job ID, cancel flag, user and scope settings, progress
    ''' totals and both log writers used throughout.
    ''' </summary>
    Private manager As IReportManager
    ''' <summary>
    ''' Row buffer for ReportSharePointObjectsUserPerm. Each writer adds one row, sends it with
    ''' da.Update and clears the table, so it never keeps Added rows between inserts.
    ''' </summary>
    Dim ds As DataTable = New DataTable
    ''' <summary>
    ''' Adapter whose INSERT command is generated from the SELECT in the constructor. Only Added
    ''' rows are sent, so rows loaded by Fill are never written back.
    ''' </summary>
    Dim da As SqlDataAdapter = New SqlDataAdapter()
    Dim con As SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Either the literal "All users/groups in the site collection", compared without regard to
    ''' case, or one login name, or several names separated by semicolons. It is reread from the
    ''' manager on every CollectReportData call.
    ''' </summary>
    Dim sADUsers As String = ""
    Dim myIteminwhichCurrentUserissitting As SPList = Nothing
    ''' <summary>
    ''' Prepares the table and insert command. Fill gives the DataTable the report table's column
    ''' schema, which NewRow needs for the "URL", "Title", "User_Name" and similar columns. It also
    ''' loads any existing rows, which the first Rows.Clear discards.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        Me.manager = manager
        Me.manager.Category = "No Scope"
        Dim sQuery As String
        con = New SqlConnection(Me.manager.ConnectionString)
        ds = New DataTable
        sQuery = "Select * from ReportSharePointObjectsUserPerm"
        da = New SqlDataAdapter(sQuery, Me.manager.ConnectionString)
        Dim sqlbuilder As SqlCommandBuilder = New SqlCommandBuilder(da)
        ' GetInsertCommand needs the SELECT's key and column metadata, so it is built before the
        ' first Update call.
        da.InsertCommand = sqlbuilder.GetInsertCommand()
        da.Fill(ds)
    End Sub

    ''' <summary>
    ''' Running count of webs visited by this instance, reported against manager.TotalSiteCount as
    ''' progress. It is never reset, so it accumulates across the whole recursion.
    ''' </summary>
    Dim TotalSiteCount As Integer = 0
    ''' <summary>
    ''' Position within the current web's lists. It is reset to 0 for each web scanned with a list
    ''' scope and read by the next ProcessUpdater call.
    ''' </summary>
    Dim TotalListCount As Integer = 0
    Dim issitereal As Boolean = False

    ''' <summary>
    ''' Entry point per web. Only web is used; the list, item and application arguments are ignored,
    ''' and the recursive calls pass only the subweb. A cancel request makes it return at once,
    ''' leaving earlier inserted rows in place.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            sADUsers = Me.manager.ADUsers
            If Me.manager.IsCancelRequested(Me.manager.JobID) Then
                Exit Sub
            End If

            ' The URL check filters out webs that CommonFunctions.IsValidURL rejects. Such a web
            ' and all its subwebs are skipped entirely, because the recursion is inside this If.
            If web IsNot Nothing And CommonFunctions.IsValidURL(web.Url) Then
                Dim mystrADUsers As String() = Nothing
                Dim siteuserinfolist As SPList = web.SiteUserInfoList
                Me.myIteminwhichCurrentUserissitting = siteuserinfolist
                ' Counts the web before the user work, so the progress total includes webs whose
                ' user processing later fails.
                TotalSiteCount = TotalSiteCount + 1
                Me.manager.ProcessUpdater(web.Title, "", "", Me.manager.TotalSiteCount, TotalSiteCount, Me.manager.TotalListCount, TotalListCount, Me.manager.JobID)

                ' In all-users mode, every entry of the site user information list is checked.
                ' Otherwise only the named logins are checked.
                If String.Equals(sADUsers, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) = True Then
                    Try
                        If siteuserinfolist IsNot Nothing Then
                            Me.manager.ProcessUpdater(web.Title, "", siteuserinfolist.Title, Me.manager.TotalSiteCount, TotalSiteCount, Me.manager.TotalListCount, TotalListCount, Me.manager.JobID)
                            WriteSharePointSiteUserPermissionsInfoIntoDB(siteuserinfolist, web)
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "CollectReportData()", New String() {"All Users", ex.Message})
                        Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
                    End Try
                Else
                    Try
                        If sADUsers.Contains(";") Then
                            ' With "a;b", Split gives {"a","b"} and UBound is 1, so the loop runs
                            ' i = 0 and 1. A trailing semicolon adds an empty name, whose failure
                            ' is logged inside the called method.
                            mystrADUsers = Split(sADUsers, ";")

                            For i As Integer = 0 To UBound(mystrADUsers)
                                If Me.manager.IsCancelRequested(Me.manager.JobID) Then
                                    Exit Sub
                                End If
                                Me.manager.ProcessUpdater(web.Title, "", "", Me.manager.TotalSiteCount, TotalSiteCount, Me.manager.TotalListCount, TotalListCount, Me.manager.JobID)
                                ' Each name is handled in its own call, whose outer Catch logs
                                ' failures, so one unknown login does not stop the remaining
                                ' names.
                                WriteSharePointSiteUserPermissionsInfoIntoDBForSpecifieduser(web, mystrADUsers(i))
                            Next
                        Else
                            Me.manager.ProcessUpdater(web.Title, "", "", Me.manager.TotalSiteCount, TotalSiteCount, Me.manager.TotalListCount, TotalListCount, Me.manager.JobID)
                            WriteSharePointSiteUserPermissionsInfoIntoDBForSpecifieduser(web, sADUsers)
                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "CollectReportData()", New String() {"Specific", ex.Message})
                        Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
                    End Try
                End If
                ' recursively intiate the calling of the method
                For Each subSite As SPWeb In web.Webs
                    Try
                        ' Cancel is checked before each subweb. Exit Sub inside the Try still runs
                        ' the Finally, so the current subweb is disposed.
                        If Me.manager.IsCancelRequested(Me.manager.JobID) Then
                            Exit Sub
                        End If
                        Me.manager.ProcessUpdater(subSite.Title, "", "", Me.manager.TotalSiteCount, TotalSiteCount, Me.manager.TotalListCount, TotalListCount, Me.manager.JobID)
                        ' The recursive call rereads ADUsers and applies the same user selection
                        ' to the subweb.
                        CollectReportData(subSite)
                    Finally
                        ' Each SPWeb obtained from Webs is opened for this loop, so it is disposed
                        ' here whether or not the recursion throws.
                        subSite.Dispose()
                    End Try
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Adds one to manager.TotalSiteCount for this web and each descendant. That total is passed to
    ''' ProcessUpdater next to the running TotalSiteCount. Exceptions are swallowed silently, so a
    ''' failure leaves a partial count.
    ''' </summary>
    Public Sub GetTotalCountOfTheObjects(ByVal web As SPWeb)
        Try
            Me.manager.TotalSiteCount = Me.manager.TotalSiteCount + 1
            For Each subSite As SPWeb In web.Webs
                Try
                    GetTotalCountOfTheObjects(subSite)
                Finally
                    ' Disposes each enumerated subweb even if its own count throws.
                    subSite.Dispose()
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes rows for one login on one web. Which object kinds are checked depends on the marker
    ''' strings found in manager.ADScope, and they can be combined. A user lookup that fails ends
    ''' the method through the outer Catch, which logs it.
    ''' </summary>
    Private Sub WriteSharePointSiteUserPermissionsInfoIntoDBForSpecifieduser(ByVal WEB As Microsoft.SharePoint.SPWeb, ByVal specificuser As String)
        Try
            ' The indexer looks the login up in the web's full user collection. Every later row
            ' copies Name and Email from this SPUser but stores the login string exactly as passed
            ' in.
            Dim myuserid As SPUser = web.AllUsers(specificuser)
            If manager.ADScope.Contains("ADSiteSearchScope") Then
                Try
                    Dim gotSiteRoleAssignmentCollection As SPRoleAssignmentCollection
                    gotSiteRoleAssignmentCollection = web.RoleAssignments
                    Dim bdosthisusersiteobject As Boolean = Me.DoesUserHasPermissionToObject(myuserid, gotSiteRoleAssignmentCollection)

                    ' A row is written only when DoesUserHasPermissionToObject returns True, which
                    ' means no role assignment matched the user or one of the user's groups.
                    If bdosthisusersiteobject = True Then
                        If manager.IsCancelRequested(Me.manager.JobID) Then
                            Exit Sub
                        End If
                        Dim dr As DataRow
                        dr = ds.NewRow()
                        dr("URL") = web.Url
                        dr("Title") = web.Title
                        dr("User_Name") = myuserid.Name
                        dr("User_LoginName") = specificuser
                        dr("Email_Address") = myuserid.Email
                        dr("Type") = "Site"
                        dr("JobID") = manager.JobID
                        ds.Rows.Add(dr)

                        If dr IsNot Nothing Then
                            dr = Nothing
                        End If
                        ' Update inserts the single Added row. Clearing afterwards keeps the next
                        ' Update from seeing it again.
                        da.Update(ds)
                        ds.Rows.Clear()
                    End If
                Catch ex As Exception
                    ' Clearing on failure discards a row whose insert failed, so it is not retried
                    ' with the next object's row.
                    ds.Rows.Clear()
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "WriteSharePointSiteUserPermissionsInfoIntoDB()", New String() {"ADSiteSearchScope", ex.Message})
                    Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
                End Try
            End If

            ' Both list-level and item-level scopes need the list loop. Each is then tested again
            ' per list.
            If manager.ADScope.Contains("ADListSearchScope") Or manager.ADScope.Contains("ADListItemSearchScope") Then
                Try

                    Dim siteuserinfolist As SPList = web.SiteUserInfoList

                    Dim mySPListCollection As SPListCollection = web.Lists
                    ' Sets the manager's list total to this web's list count, hidden lists
                    ' included, because hidden lists are counted before they are skipped.
                    Me.manager.TotalListCount = mySPListCollection.Count
                    TotalListCount = 0
                    For Each childList As SPList In mySPListCollection
                        Try
                            TotalListCount += 1
                            If manager.IsCancelRequested(Me.manager.JobID) Then
                                Exit Sub
                            End If
                            ' Skips hidden lists and the site user information list itself. The
                            ' Not binds to each comparison before And combines them.
                            If Not childList.Hidden And Not childList.ID = siteuserinfolist.ID Then
                                If manager.ADScope.Contains("ADListSearchScope") Then
                                    Dim gotMainListRoleAssignmentCollection As SPRoleAssignmentCollection
                                    gotMainListRoleAssignmentCollection = childList.RoleAssignments
                                    Dim bdosthisusersListobject As Boolean = Me.DoesUserHasPermissionToObject(myuserid, gotMainListRoleAssignmentCollection)

                                    If bdosthisusersListobject = True Then
                                        If manager.IsCancelRequested(Me.manager.JobID) Then
                                            Exit Sub
                                        End If

                                        Dim dr As DataRow
                                        dr = ds.NewRow()
                                        ' RootFolder.Url is relative to the web, so joining it
                                        ' with a slash gives the list's full URL.
                                        dr("URL") = web.Url & "/" & childList.RootFolder.Url
                                        dr("Title") = childList.Title
                                        dr("User_Name") = myuserid.Name
                                        dr("User_LoginName") = specificuser
                                        dr("Email_Address") = myuserid.Email
                                        dr("Type") = "List"
                                        dr("JobID") = manager.JobID
                                        ds.Rows.Add(dr)

                                        If dr IsNot Nothing Then
                                            dr = Nothing
                                        End If

                                        da.Update(ds)
                                        ds.Rows.Clear()
                                    End If
                                End If

                                If manager.ADScope.Contains("ADListItemSearchScope") Then
                                    ' Every item of the list is enumerated and tested. Each item
                                    ' has its own Try, so one failing item is logged and the loop
                                    ' continues.
                                    For Each itemInlist As SPListItem In childList.Items
                                        Try
                                            Dim gotListItemRoleAssignmentCollection As SPRoleAssignmentCollection
                                            gotListItemRoleAssignmentCollection = itemInlist.RoleAssignments
                                            Dim bdosthisuserListItemobject As Boolean = Me.DoesUserHasPermissionToObject(myuserid, gotListItemRoleAssignmentCollection)

                                            If bdosthisuserListItemobject = True Then
                                                If manager.IsCancelRequested(Me.manager.JobID) Then
                                                    Exit Sub
                                                End If
                                                Dim dr As DataRow
                                                dr = ds.NewRow()
                                                ' The item URL is built the same way as the list
                                                ' URL, by joining the web URL and the item's
                                                ' web-relative Url.
                                                dr("URL") = web.Url & "/" & itemInlist.Url
                                                dr("Title") = itemInlist.Name
                                                dr("User_Name") = myuserid.Name
                                                dr("User_LoginName") = specificuser
                                                dr("Email_Address") = myuserid.Email
                                                dr("Type") = "List Item"
                                                dr("JobID") = manager.JobID
                                                ds.Rows.Add(dr)

                                                If dr IsNot Nothing Then
                                                    dr = Nothing
                                                End If

                                                da.Update(ds)
                                                ds.Rows.Clear()
                                            End If
                                        Catch ex As Exception
                                            ds.Rows.Clear()
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "WriteSharePointSiteUserPermissionsInfoIntoDB()", New String() {"ADListItemSearchScope", ex.Message})
                                            Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
                                        End Try
                                    Next
                                End If
                            End If
                        Catch ex As Exception
                            ' A failure for one list, such as reading its properties or role
                            ' assignments, is logged and the loop moves on to the next list.
                            ds.Rows.Clear()
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "WriteSharePointSiteUserPermissionsInfoIntoDB()", New String() {"childList", ex.Message})
                            Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "WriteSharePointSiteUserPermissionsInfoIntoDB()", New String() {"ADListSearchScopeOrADListItemSearchScope", ex.Message})
                    Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
                End Try
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "WriteSharePointSiteUserPermissionsInfoIntoDB()", New String() {ex.Message})
            Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Used in all-users mode. It reads each entry of the site user information list and hands the
    ''' entry's "Name" field value, taken as the login name, to the per-user writer for the same
    ''' web.
    ''' </summary>
    Private Sub WriteSharePointSiteUserPermissionsInfoIntoDB(ByVal siteuserinfolist As SPList, ByVal web As SPWeb)
        Try
            Dim mySPListItemCollection As SPListItemCollection = siteuserinfolist.Items
            ' The field ID is resolved once by internal name, so the per-item lookup in the loop
            ' uses the Guid.
            Dim colID As Guid = siteuserinfolist.Fields.GetFieldByInternalName("Name").Id
            If Not mySPListItemCollection Is Nothing Then
                For Each item As SPListItem In mySPListItemCollection
                    If manager.IsCancelRequested(Me.manager.JobID) Then
                        Exit Sub
                    End If

                    Try
                        ' A missing or null Name value throws on ToString, and the exception is
                        ' logged for that entry only.
                        WriteSharePointSiteUserPermissionsInfoIntoDBForSpecifieduser(web, item(colID).ToString())
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", New String() {"ItemEnum", ex.Message})
                        Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
                    End Try
                Next
            Else
                ' This case is written only to the error log, not to the job's report log.
                ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", New String() {"ItemColl nothing"})
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "CallWriteSiteEffectivePermissionsInfoIntoDBForSpecifieduser()", New String() {ex.Message, web.Url})
            Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Returns True only when the user is not a site collection administrator and no role
    ''' assignment names the user directly or one of the user's groups. Every Exit Function path
    ''' leaves the function's implicit return value at its default, so those paths return False.
    ''' </summary>
    Private Function DoesUserHasPermissionToObject(ByVal myuserid As SPUser, ByVal gotRoleAssignmentCollection As SPRoleAssignmentCollection) As Boolean
        Dim UserHasPermissionToObject As Boolean

        ' Site collection administrators always get False, so no rows are written for them.
        If myuserid.IsSiteAdmin Then
            UserHasPermissionToObject = False
        Else
            Dim gotgroupcollection As SPGroupCollection
            gotgroupcollection = myuserid.Groups
            ' An assignment whose Member cannot be read is logged and skipped, so the loop can
            ' still reach True.
            For Each mySPRoleAssignment As SPRoleAssignment In gotRoleAssignmentCollection
                Try
                    ' A direct assignment to the user ends the search with False.
                    If mySPRoleAssignment.Member.ID = myuserid.ID Then
                        UserHasPermissionToObject = False
                        Exit Function
                    End If

                    ' Group assignments are compared by ID with each group the user belongs to. A
                    ' matching group also returns False.
                    If TypeOf mySPRoleAssignment.Member Is SPGroup Then
                        For Each mygroup As SPGroup In gotgroupcollection
                            If mySPRoleAssignment.Member.ID = mygroup.ID Then
                                UserHasPermissionToObject = False
                                Exit Function
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointObjectsUserPermDataCollector", "DoesUserHasPermissionToObject()", New String() {ex.Message})
                    Me.manager._reportLogWriter.WriteToLog(Me.manager.JobID.ToString(), Me.manager.Url, New String() {"", ex.Message})
                End Try
            Next
            ' Reached only when no assignment matched, including the case of an empty role
            ' assignment collection.
            UserHasPermissionToObject = True
        End If
        Return UserHasPermissionToObject
    End Function


End Class
