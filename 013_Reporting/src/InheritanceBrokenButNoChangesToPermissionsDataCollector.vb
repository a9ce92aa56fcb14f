' Finds SharePoint webs, lists and list items whose permission inheritance is broken yet whose
' role assignments still equal their parent's, and inserts one row for each into the
' ReportSameAsParentPermissions table. The constructor loads that table into a shared DataTable,
' and the three writer methods reuse its schema: each adds rows, sends them through the adapter's
' generated insert command, then clears the table. CollectReportData checks the web first and then
' the list, and the list pass hands over to the paged item pass unless cancellation stops it. All
' three comparisons pair role assignments by member ID and leave the comparison of bindings to
' HasParentPermissions. Every loop polls the report manager for cancellation, so a cancel request
' takes effect between items.
#Region "Imports"
Imports Microsoft.SharePoint
Imports System.Data
Imports System.Data.SqlClient
Imports WL_BAL
Imports WL_UTILITY
Imports Pelvera.DockitSPMgrService.Logging

#End Region

Public Class InheritanceBrokenButNoChangesToPermissionsDataCollector
    Implements ICollectReport
    Dim _reportManager As IReportManager
    ''' <summary>
    ''' Buffer shared by every writer. It must be emptied after each Update so that rows already
    ''' inserted are not sent again. Its columns 1 to 5 plus JobID define the layout of every report
    ''' row.
    ''' </summary>
    Dim WSDT As DataTable = New DataTable
    Dim WSAdapter As SqlDataAdapter = New SqlDataAdapter
    Dim SqlConn As SqlConnection
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "List"
        SqlConn = New SqlConnection(_reportManager.ConnectionString)
        WSDT = New DataTable
        WSAdapter = New SqlDataAdapter("select * from ReportSameAsParentPermissions", _reportManager.ConnectionString)
        Dim WSDBComm As SqlCommandBuilder = New SqlCommandBuilder(WSAdapter)
        ' The builder derives the INSERT statement from the select query's table, so rows added to
        ' WSDT become inserts into ReportSameAsParentPermissions.
        WSAdapter.InsertCommand = WSDBComm.GetInsertCommand
        ' Fill also loads the existing rows, which gives the table its schema. Those rows stay
        ' unchanged, so Update inserts only new rows, and the first Rows.Clear drops them from
        ' memory without marking them for deletion.
        WSAdapter.Fill(WSDT)
    End Sub

#Region "ICollectReport Members"


    ''' <summary>
    ''' Method is used to collect report data for the particular job
    ''' </summary>
    ''' <param name="web">SharePoint Web object, collection of params need to be collected for this object.</param>
    ''' <param name="list">SharePoint List object, collection of params need to be collected for this object.</param>
    ''' <param name="listItem">SharePoint List Item object, collection of params need to be collected for this object.</param>
    ''' <param name="webApplication">SharePoint Web Application object, collection of params need to be collected for this object.</param>
    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
            ' The web is checked before the list. Both writers catch their own errors, so a
            ' failure in the web check still lets the list and item passes run.
            WriteSharedWithInfo(web)
            ' The list pass ends by calling the item pass, so this one call covers the list and
            ' every item in it.
            WriteParentPermissionListItemsInfoIntoDB(web, list, 1, 1)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InheritanceBrokenButNoChangesToPermissionsDataCollector", "CollectReportData()", New String() {If(webApplication Is Nothing, String.Empty, webApplication.Name), ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region
    Private Sub WriteSharedWithInfo(o As SPWeb)
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
            Dim isSharedWith As Boolean = False
            ' Root webs and webs that still inherit are never reported, because isSharedWith stays
            ' False.
            If Not o.IsRootWeb Then
                If o.HasUniqueRoleAssignments Then
                    Dim spParentWeb As SPWeb = o.ParentWeb
                    Dim roles As SPRoleAssignmentCollection = o.RoleAssignments
                    Dim parentroles As SPRoleAssignmentCollection = spParentWeb.RoleAssignments
                    ' Unequal counts mean the sets cannot match, so the web is skipped. Equal
                    ' counts of zero leave isSharedWith False, so an empty assignment set is not
                    ' reported either.
                    If roles.Count.Equals(parentroles.Count) Then
                        For Each role As SPRoleAssignment In roles

                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
                            isSharedWith = False
                            For Each parentRole As SPRoleAssignment In parentroles
                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
                                ' Assignments are paired by member ID, so their order within the
                                ' collections does not matter. A matching member with different
                                ' bindings, or a member the parent lacks, ends the check without
                                ' writing a row.
                                If role.Member.ID.Equals(parentRole.Member.ID) Then
                                    If HasParentPermissions(role, parentRole) Then
                                        isSharedWith = True
                                        Exit For
                                    Else
                                        isSharedWith = False
                                        Exit Sub
                                    End If
                                End If
                            Next
                            If Not isSharedWith Then Exit Sub
                        Next
                    End If

                End If
            End If
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
            If isSharedWith = True Then
                Dim drSelectedWSRow As DataRow = WSDT.NewRow()
                ' Column 1 holds the object kind, and columns 2 to 5 hold the object's URL and
                ' title followed by its parent's. List and List Item rows use the same layout.
                drSelectedWSRow.Item(2) = o.Url
                drSelectedWSRow.Item(3) = o.Title
                drSelectedWSRow.Item(4) = o.ParentWeb.Url
                drSelectedWSRow.Item(5) = o.ParentWeb.Title
                drSelectedWSRow.Item(1) = "Web"
                drSelectedWSRow.Item("JobID") = _reportManager.JobID
                WSDT.Rows.Add(drSelectedWSRow)
                ' Each web row is inserted at once and the buffer is cleared, so the list and item
                ' writers do not resend it.
                WSAdapter.Update(WSDT)
                WSDT.Rows.Clear()
                isSharedWith = False
            End If
        Catch ex As Exception
            ' Clearing on failure stops a rejected row from being sent again by the next writer's
            ' Update.
            WSDT.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InheritanceBrokenButNoChangesToPermissionsDataCollector", "WriteParentPermissionSiteInfoIntoDB()", New String() {o.Url, ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when both assignments carry the same number of role definitions and every
    ''' definition of o is found in toCompare. Example: {Read, Contribute} against {Contribute,
    ''' Read} gives 2 = 2 and both are found, so True; {Read} against {Read, Contribute} fails the
    ''' count. Two empty binding sets return False, because the loop never sets isSame. Cancellation
    ''' or an exception also yields False, the default of the unassigned result.
    ''' </summary>
    Private Function HasParentPermissions(ByVal o As SPRoleAssignment, ByVal toCompare As SPRoleAssignment) As Boolean
        Dim isSame As Boolean
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Function
            isSame = False
            Dim col1 As SPRoleDefinitionBindingCollection = o.RoleDefinitionBindings
            Dim col2 As SPRoleDefinitionBindingCollection = toCompare.RoleDefinitionBindings
            If col1.Count.Equals(col2.Count) Then
                For Each def As SPRoleDefinition In col1
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Function
                    If col2.Contains(def) Then
                        isSame = True
                    Else
                        isSame = False
                        Exit For
                    End If

                Next
            Else
                isSame = False
            End If
            Return isSame
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InheritanceBrokenButNoChangesToPermissionsDataCollector", "HasParentPermissions()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Function
    ''' <summary>
    ''' Runs the web check on a list, comparing its assignments with those of its parent web, and
    ''' writes a List row when they match. Every outcome except cancellation ends at
    ''' DataReconSPLists, so the item pass runs whether the list matched, differed, inherited or
    ''' threw.
    ''' </summary>
    Private Sub WriteParentPermissionListItemsInfoIntoDB(ByVal o As SPWeb, ByVal l As SPList, ByVal itemsbatch As Integer, ByVal totalbatch As Integer)
        Try
            Dim isSameAsParentPermission As Boolean = False

            If l.HasUniqueRoleAssignments Then
                Dim spParentWeb As SPWeb = l.ParentWeb
                Dim roles As SPRoleAssignmentCollection = l.RoleAssignments
                Dim parentroles As SPRoleAssignmentCollection = spParentWeb.RoleAssignments
                If roles.Count.Equals(parentroles.Count) Then
                    For Each role As SPRoleAssignment In roles
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
                        isSameAsParentPermission = False
                        For Each parentRole As SPRoleAssignment In parentroles
                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
                            If role.Member.ID.Equals(parentRole.Member.ID) Then
                                If HasParentPermissions(role, parentRole) Then
                                    isSameAsParentPermission = True
                                    Exit For
                                Else
                                    isSameAsParentPermission = False
                                    ' Jumping past the row write still reaches the item pass at
                                    ' the label.
                                    GoTo DataReconSPLists
                                End If
                            End If
                        Next
                        If Not isSameAsParentPermission Then GoTo DataReconSPLists
                    Next
                End If

            End If
            If isSameAsParentPermission = True Then

                Dim drSelectedListRow As DataRow = WSDT.NewRow()
                ' The list URL joins the web URL to the root folder's web-relative path, for
                ' example a web URL plus "/" plus "Shared Documents".
                drSelectedListRow.Item(2) = o.Url & "/" & l.RootFolder.Url
                drSelectedListRow.Item(3) = l.Title
                drSelectedListRow.Item(4) = l.ParentWeb.Url
                drSelectedListRow.Item(5) = l.ParentWeb.Title
                drSelectedListRow.Item(1) = "List"
                drSelectedListRow.Item("JobID") = _reportManager.JobID
                WSDT.Rows.Add(drSelectedListRow)

                WSAdapter.Update(WSDT)
                WSDT.Rows.Clear()
                isSameAsParentPermission = False
            End If
        Catch ex As Exception
            WSDT.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InheritanceBrokenButNoChangesToPermissionsDataCollector", " WriteParentPermissionListItemsInfoIntoDB()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, New String() {"", ex.Message})
        End Try
' Reached after a match, a mismatch, inherited permissions or a caught error alike.
DataReconSPLists:
        WriteParentPermissionListInfoIntoDB(o, l)
    End Sub
    ''' <summary>
    ''' Pages through every item in the list and compares each item that has unique permissions with
    ''' the list's own assignments. It buffers one List Item row per match and inserts each page's
    ''' rows together before it requests the next page.
    ''' </summary>
    Private Sub WriteParentPermissionListInfoIntoDB(ByVal o As SPWeb, ByVal l As SPList)

        Dim webUrl, listUrl, siteCollUrl As String
        ' webUrl holds the list's folder path rather than the web URL, and it appears only in the
        ' log messages below.
        webUrl = l.RootFolder.Url
        listUrl = String.Empty
        siteCollUrl = l.ItemCount
        Dim counter As Integer = Nothing
        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
        Try
            Dim isSameAsParentPerm As Boolean = False
            Dim spListQuery As SPQuery = New SPQuery
            ' RecursiveAll returns items inside subfolders and the folders themselves. Ordering by
            ' ID keeps the paging stable. Example: 45 items are read as pages of 20, 20 and 5.
            spListQuery.ViewAttributes = "Scope=""RecursiveAll"""
            spListQuery.Query = "<OrderBy><FieldRef Name=""ID""/></OrderBy>"
            spListQuery.RowLimit = 20

            Do
                Try
                    Dim collListItems As SPListItemCollection = l.GetItems(spListQuery)
                    For Each listItem As SPListItem In collListItems
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
                        ' A failure on one item is logged by the matching catch, and the loop
                        ' moves on to the next item.
                        Try
                            counter = counter + 1

                            If listItem.HasUniqueRoleAssignments Then
                                Dim listItemParentL As SPList
                                listItemParentL = listItem.ParentList
                                Dim roles As SPRoleAssignmentCollection = listItem.RoleAssignments
                                ' Items are compared with the list itself, not with any folder
                                ' that contains them.
                                Dim parentroles As SPRoleAssignmentCollection = listItemParentL.RoleAssignments
                                If roles.Count.Equals(parentroles.Count) Then
                                    For Each role As SPRoleAssignment In roles

                                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
                                        isSameAsParentPerm = False
                                        For Each parentRole As SPRoleAssignment In parentroles
                                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Exit Sub
                                            If role.Member.ID.Equals(parentRole.Member.ID) Then
                                                If HasParentPermissions(role, parentRole) Then
                                                    isSameAsParentPerm = True
                                                    Exit For
                                                Else
                                                    isSameAsParentPerm = False
                                                    ' The label finished sits at the end of the item
                                                    ' loop body, so this skips the row and continues
                                                    ' with the next item.
                                                    GoTo finished
                                                End If
                                            End If
                                        Next
                                        If Not isSameAsParentPerm Then GoTo finished
                                    Next
                                End If

                            End If
                            ' For an item without unique permissions the flag is still False here,
                            ' because it is reset after each write and on every mismatch.
                            If isSameAsParentPerm = True Then
                                Dim drSelectedListRow As DataRow = WSDT.NewRow()
                                drSelectedListRow.Item(2) = o.Url & "/" & listItem.Url
                                drSelectedListRow.Item(3) = listItem.Name
                                ' The parent columns hold the list's URL and title, not a web's.
                                drSelectedListRow.Item(4) = o.Url & "/" & listItem.ParentList.RootFolder.Url
                                drSelectedListRow.Item(5) = listItem.ParentList.Title
                                drSelectedListRow.Item(1) = "List Item"
                                drSelectedListRow.Item("JobID") = _reportManager.JobID
                                WSDT.Rows.Add(drSelectedListRow)

                                isSameAsParentPerm = False
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("InheritanceBrokenButNoChangesToPermissionsDataCollector", "WriteParentPermissionListInfoIntoDB()-1", New String() {ex.Message})
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, New String() {"", ex.Message})
                        End Try
finished:
                    Next
                    Try
                        ' All rows of the page go in one Update, and a page with no matches skips
                        ' the database call.
                        If WSDT.Rows.Count > 0 Then
                            WSAdapter.Update(WSDT)
                            WSDT.Rows.Clear()
                        End If
                    Catch ex As Exception
                        ' Dropping the page's rows after a failed insert stops them from being
                        ' retried with the next page.
                        WSDT.Rows.Clear()
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("InheritanceBrokenButNoChangesToPermissionsDataCollector", "WriteParentPermissionListInfoIntoDB()", New String() {"Commiting list items data into DB", o.Url, webUrl, ex.Message})
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, New String() {"", ex.Message})
                    Finally
                        ' This is set in Finally so the next page is requested even when the
                        ' insert failed. The last page returns a null position, which ends the Do
                        ' loop.
                        spListQuery.ListItemCollectionPosition = collListItems.ListItemCollectionPosition
                    End Try
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("InheritanceBrokenButNoChangesToPermissionsDataCollector", "WriteParentPermissionListInfoIntoDB()", New String() {"Gathering list items from SharePoint", o.Url, webUrl, ex.Message})
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, New String() {"", ex.Message})
                End Try
            Loop While spListQuery.ListItemCollectionPosition IsNot Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("InheritanceBrokenButNoChangesToPermissionsDataCollector", "WriteParentPermissionListInfoIntoDB()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub
End Class
