' Records the explicit permissions of SharePoint list items that break permission inheritance in
' the ReportListItemsWithUniquePermissions table. Each row holds the item URL, name, Created and
' Modified values, the member's login and display name, the joined permission levels and the job
' ID. The constructor fills a DataTable from that table and prepares an insert command.
' CollectReportData checks for cancellation and calls WriteUniquePermissionListItemInfoIntoDB,
' which reads visible lists in pages of 20 items and saves one batch per page. Errors are caught
' and logged at assignment, item, page and list level, so processing continues past a single
' failure.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging

Public Class ListItemsWithUniquePermissionsDataCollector
    Implements ICollectReport

    Dim _manager As IReportManager

    ' SQL
    Dim _dt As New DataTable
    Dim _sqlAdapter As New SqlDataAdapter
    Dim _sqlConnection As SqlConnection
    ' Common Objects
    Dim objCommonFunctions As New CommonFunctions
    Public Sub New(manager As IReportManager)
        Me._manager = manager
        Me._manager.Category = "List"
        Me._sqlConnection = New SqlConnection(Me._manager.ConnectionString)
        Me._dt = New DataTable()
        ' Only an insert command is generated from this SELECT, so Update can submit only rows in
        ' the Added state.
        Me._sqlAdapter = New SqlDataAdapter("Select * from ReportListItemsWithUniquePermissions", Me._manager.ConnectionString)
        Dim cmdbuilder As SqlCommandBuilder
        cmdbuilder = New SqlCommandBuilder(Me._sqlAdapter)
        Me._sqlAdapter.InsertCommand = cmdbuilder.GetInsertCommand()
        ' Fill gives _dt the table's column order, which the positional writes row(1) to row(7)
        ' depend on. Loaded rows are Unchanged and are not resent.
        Me._sqlAdapter.Fill(Me._dt)
    End Sub

    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If Me._manager.IsCancelRequested(Me._manager.JobID) Then
                Exit Sub
            End If
            WriteUniquePermissionListItemInfoIntoDB(web, list, 1, 1)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithUniquePermissionsDataCollector", "CollectReportData()", _
                                       web.Url, ex.Message)
            Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub WriteUniquePermissionListItemInfoIntoDB(web As SPWeb, list As SPList, startItem As Integer, endItem As Integer)
        Dim listName As String = list.RootFolder.ServerRelativeUrl
        Dim listItemUrl As String = String.Empty
        Dim listItemCount As Integer = list.ItemCount
        Dim currentListItem As Integer = 0
        Try
            ' Cancellation is checked here, before each page, before each item and before each
            ' role assignment, and Exit Sub leaves the whole method at once.
            If Me._manager.IsCancelRequested(Me._manager.JobID) Then
                Exit Sub
            End If
            ' Hidden lists are skipped and produce no rows.
            If list.Hidden = False Then
                Dim query As New SPQuery()
                ' RecursiveAll includes items in subfolders and the folders themselves. Ordering
                ' by ID with a 20-row limit keeps pages stable while ListItemCollectionPosition
                ' moves through them.
                query.ViewAttributes = "Scope=""RecursiveAll"""
                query.Query = "<OrderBy><FieldRef Name=""ID""/></OrderBy>"
                query.RowLimit = 20
                Do
                    Try
                        If Me._manager.IsCancelRequested(Me._manager.JobID) Then
                            Exit Sub
                        End If
                        Dim listitems As SPListItemCollection = list.GetItems(query)
                        For Each listitem As SPListItem In listitems
                            Try
                                If Me._manager.IsCancelRequested(Me._manager.JobID) Then
                                    Exit Sub
                                End If
                                currentListItem = currentListItem + 1
                                'Checking If List Item Has Unique Permission
                                If listitem.HasUniqueRoleAssignments Then
                                    ' Only items that do not inherit permissions reach here, so
                                    ' inherited items produce no rows.
                                    Dim ras As SPRoleAssignmentCollection = listitem.RoleAssignments
                                    If ras.Count > 0 Then
                                        Dim ra As SPRoleAssignment
                                        ' One row is added per role assignment, so an item with
                                        ' three assignments yields three rows on this page.
                                        For Each ra In ras
                                            Try
                                                If Me._manager.IsCancelRequested(Me._manager.JobID) Then
                                                    Exit Sub
                                                End If
                                                Dim roles As String = ""
                                                Dim rdbs As SPRoleDefinitionBindingCollection = ra.RoleDefinitionBindings
                                                Dim rdb As SPRoleDefinition
                                                ' Builds the level list with a trailing separator,
                                                ' e.g. Read then Design gives "Read, Design, ".
                                                For Each rdb In rdbs
                                                    roles = roles & rdb.Name & ", "
                                                Next rdb
                                                'Remove last ", "
                                                If Not String.IsNullOrEmpty(roles) Then
                                                    ' Remove drops the last two characters, so "Read,
                                                    ' Design, " becomes "Read, Design". An assignment
                                                    ' with no bindings leaves roles empty and yields no
                                                    ' row.
                                                    roles = roles.Remove(roles.Length - 2)
                                                    Dim row As DataRow = Me._dt.NewRow
                                                    row(1) = web.Url & "/" & listitem.Url
                                                    row(2) = listitem.Name
                                                    row(3) = listitem("Created")
                                                    row(4) = listitem("Modified")
                                                    row(5) = ra.Member.LoginName
                                                    row(6) = ra.Member.Name
                                                    row(7) = roles
                                                    row("JobID") = Me._manager.JobID
                                                    Me._dt.Rows.Add(row)
                                                End If
                                            Catch ex As Exception
                                                ' An error on one assignment is logged without URLs,
                                                ' and the next assignment is still processed. Rows
                                                ' already added for this item stay in the batch.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithUniquePermissionsDataCollector", "WriteUniquePermissionListItemInfoIntoDB()", ex.Message)
                                                Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
                                            End Try
                                        Next ra
                                    Else
                                        ' An item with unique permissions but no role assignments
                                        ' still gets one row. Column 5 is an empty string, and
                                        ' columns 6 and 7 are left unset.
                                        Dim row As DataRow = Me._dt.NewRow
                                        row(1) = web.Url & "/" & listitem.Url
                                        row(2) = listitem.Name
                                        row(3) = listitem("Created")
                                        row(4) = listitem("Modified")
                                        row(5) = ""
                                        row("JobID") = Me._manager.JobID
                                        Me._dt.Rows.Add(row)
                                    End If
                                End If
                            Catch ex As Exception
                                ' An error on one item is logged with the web URL and list path,
                                ' and the loop continues with the next item of the page.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithUniquePermissionsDataCollector", "WriteUniquePermissionListItemInfoIntoDB()", "Processing list items", _
                                                                                      web.Url, listName, ex.Message)
                                Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
                            End Try
                        Next listitem
                        Try
                            ' The page's rows are sent in one Update. The table is cleared on
                            ' success and in the catch, so a failed batch is never carried into
                            ' the next page.
                            If Me._dt.Rows.Count > 0 Then
                                Me._sqlAdapter.Update(Me._dt)
                                Me._dt.Rows.Clear()
                            End If
                        Catch ex As Exception
                            Me._dt.Rows.Clear()
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithUniquePermissionsDataCollector", "WriteUniquePermissionListItemInfoIntoDB()", "Commiting list items data into DB", _
                                       web.Url, listName, ex.Message)
                            Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
                        Finally
                            ' The position is copied whether or not the save succeeded, so paging
                            ' moves on. It is Nothing after the final page, which ends the Do
                            ' loop.
                            query.ListItemCollectionPosition = listitems.ListItemCollectionPosition
                        End Try
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithUniquePermissionsDataCollector", "WriteUniquePermissionListItemInfoIntoDB()", "Gathering list items from SharePoint", _
                                                               web.Url, listName, ex.Message)
                        Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
                    End Try
                Loop While Not query.ListItemCollectionPosition Is Nothing
            End If
        Catch ex As Exception
            ' Errors outside the paging loop, such as reading the list's root folder or Hidden
            ' flag, are logged here and end work on this list.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithUniquePermissionsDataCollector", "WriteUniquePermissionListItemInfoIntoDB()", web.Url, ex.Message)
            Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
        End Try
    End Sub
End Class
