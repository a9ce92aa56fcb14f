' Finds items of a visible SharePoint list that have no role assignments, or whose assignments
' CommonFunctions.DoesSPHasLimitedAccessRoles accepts. For each it stores the URL, name, Created
' and Modified values and the job ID in ReportListItemsWithEmptyPermission. The constructor fills
' a DataTable from that table and prepares an insert command. CollectReportData checks for
' cancellation and calls WriteEmptyPermissionListItemInfoIntoDB, which reads the list in pages of
' 20 and saves each page's rows in one batch. Failures are logged at item, page and list level, so
' one bad item does not stop the others.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging

Public Class ListItemsWithEmptyPermissionDataCollector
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
        ' The command builder derives the insert command from this SELECT, so only Added rows can
        ' be submitted.
        Me._sqlAdapter = New SqlDataAdapter("Select * from ReportListItemsWithEmptyPermission", Me._manager.ConnectionString)
        Dim cmdbuilder As SqlCommandBuilder
        cmdbuilder = New SqlCommandBuilder(Me._sqlAdapter)
        Me._sqlAdapter.InsertCommand = cmdbuilder.GetInsertCommand()
        ' Fill supplies the table's column layout, which the positional column writes below rely
        ' on. The loaded rows are Unchanged, so Update never resends them.
        Me._sqlAdapter.Fill(Me._dt)
    End Sub

    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If Me._manager.IsCancelRequested(Me._manager.JobID) Then
                Exit Sub
            End If
            WriteEmptyPermissionListItemInfoIntoDB(web, list, 1, 1)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithEmptyPermissionDataCollector", "CollectReportData()", _
                                       web.Url, ex.Message)
            Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub WriteEmptyPermissionListItemInfoIntoDB(web As SPWeb, list As SPList, startItem As Integer, endItem As Integer)
        Dim listName As String = list.RootFolder.ServerRelativeUrl
        Dim listItemUrl As String = String.Empty
        Dim listItemCount As Integer = list.ItemCount
        Dim currentListItem As Integer = 0
        Try
            ' Hidden lists are skipped entirely and produce no rows.
            If list.Hidden = False Then

                Dim query As New SPQuery()
                ' RecursiveAll returns items inside subfolders as well as the folders themselves.
                ' Ordering by ID with a 20-row limit gives stable pages, and
                ' ListItemCollectionPosition carries the place from one page to the next.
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
                                If listitem.RoleAssignments.Count = 0 OrElse objCommonFunctions.DoesSPHasLimitedAccessRoles(listitem.RoleAssignments) Then
                                    Dim row As DataRow = Me._dt.NewRow
                                    row(1) = web.Url & "/" & listitem.Url
                                    row(2) = listitem.Name
                                    row(3) = listitem("Created")
                                    row(4) = listitem("Modified")
                                    row("JobID") = Me._manager.JobID
                                    Me._dt.Rows.Add(row)
                                End If
                            Catch ex As Exception
                                ' A failure on one item is logged with the list's server-relative
                                ' URL, and the loop moves on to the next item of the page.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithEmptyPermissionDataCollector", "WriteEmptyPermissionListItemInfoIntoDB()", "Processing list items", _
                                                           web.Url, listName, ex.Message)
                                Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
                            End Try
                        Next
                        Try
                            ' Rows are sent once per page. They are cleared after a successful
                            ' save and also in the catch, so a failed page is not resent with the
                            ' next one.
                            If Me._dt.Rows.Count > 0 Then
                                Me._sqlAdapter.Update(Me._dt)
                                Me._dt.Rows.Clear()
                            End If
                        Catch ex As Exception
                            Me._dt.Rows.Clear()
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithEmptyPermissionDataCollector", "WriteEmptyPermissionListItemInfoIntoDB()", "Commiting list items data into DB", _
                                       web.Url, listName, ex.Message)
                            Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
                        Finally
                            ' This runs whether or not the save failed, so paging still advances.
                            ' After the last page the position is Nothing, which ends the Do loop.
                            query.ListItemCollectionPosition = listitems.ListItemCollectionPosition
                        End Try
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithEmptyPermissionDataCollector", "WriteEmptyPermissionListItemInfoIntoDB()", "Gathering list items from SharePoint", _
                                                               web.Url, listName, ex.Message)
                        Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
                    End Try
                Loop While Not query.ListItemCollectionPosition Is Nothing
            End If
        Catch ex As Exception
            ' Errors outside the paging loop, such as reading the root folder or the Hidden flag,
            ' end processing of this list.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemsWithEmptyPermissionDataCollector", "WriteEmptyPermissionListItemInfoIntoDB()", _
                                       listName, ex.Message)
            Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
        End Try
    End Sub
End Class
