' Records, for one SharePoint list, one row per item per role assignment in the
' ReportListItemSecurity table. The constructor fills a DataTable from that table and builds an
' insert command from the same SELECT. CollectReportData checks for cancellation and hands the web
' and list to WriteListItemSecurityReportInfoIntoDB, which walks the items, builds each row and
' saves it at once. Errors go both to the shared error log and to the job's report log, and are
' not rethrown.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging

Public Class ListItemSecurityDataCollector
    Implements ICollectReport

    Dim _manager As IReportManager
    ' SQL
    Dim _dt As New DataTable
    Dim _sqlAdapter As New SqlDataAdapter
    Dim _sqlConnection As SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    Public Sub New(manager As IReportManager)
        Me._manager = manager
        Me._manager.Category = "List"
        Me._sqlConnection = New SqlConnection(Me._manager.ConnectionString)
        Me._dt = New DataTable()
        ' Only an insert command is generated from this SELECT, so the adapter can submit only
        ' rows in the Added state.
        Me._sqlAdapter = New SqlDataAdapter("Select * from ReportListItemSecurity", Me._manager.ConnectionString)
        Dim cmdbuilder As SqlCommandBuilder
        cmdbuilder = New SqlCommandBuilder(Me._sqlAdapter)
        Me._sqlAdapter.InsertCommand = cmdbuilder.GetInsertCommand()
        ' Fill gives _dt the table's columns, so NewRow and the named columns below work. The
        ' loaded rows are Unchanged, so Update sends only rows added later, and the first
        ' Rows.Clear drops them.
        Me._sqlAdapter.Fill(Me._dt)
    End Sub

    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If Me._manager.IsCancelRequested(Me._manager.JobID) Then
                Exit Sub
            End If
            WriteListItemSecurityReportInfoIntoDB(web, list)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemSecurityDataCollector", "CollectReportData()", _
                                       web.Url, ex.Message)
            Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub WriteListItemSecurityReportInfoIntoDB(web As SPWeb, list As SPList)
        Try
            ' A list of Nothing fails here and ends in the catch below. Cancellation is checked
            ' per item and per role assignment, and rows already saved stay in the database.
            Dim listItems As SPListItemCollection = list.Items
            Dim listItem As SPListItem
            For Each listItem In listItems
                If Me._manager.IsCancelRequested(Me._manager.JobID) Then
                    Exit Sub
                End If
                Dim ras As SPRoleAssignmentCollection = listItem.RoleAssignments
                Dim ra As SPRoleAssignment
                Dim webURL As String = ""
                Dim listItemWebURL As String = ""

                ' Both branches yield the site collection's root web URL. Only its scheme and host
                ' are kept below.
                If web.IsRootWeb Then
                    webURL = web.Url
                Else
                    webURL = web.Site.RootWeb.Url
                End If
                For Each ra In ras
                    If Me._manager.IsCancelRequested(Me._manager.JobID) Then
                        Exit Sub
                    End If
                    listItemWebURL = ""
                    Dim row As DataRow = Me._dt.NewRow
                    row("Base_Template") = list.BaseTemplate.ToString()
                    row("JobID") = Me._manager.JobID
                    If objCommonFunctions.IsLibrary(list) Then
                        listItemWebURL = New Uri(webURL).GetLeftPart(UriPartial.Authority) & listItem.File.ServerRelativeUrl
                        row("Item_URL") = listItemWebURL
                        row("Item_Name") = listItem.Name
                    Else
                        listItemWebURL = New Uri(webURL).GetLeftPart(UriPartial.Authority) & list.RootFolder.ServerRelativeUrl & "/" & listItem.Title

                        row("Item_URL") = listItemWebURL
                        ' For item types other than file or folder, Item_Name stays unset and goes
                        ' to the database as null.
                        If listItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                            row("Item_Name") = listItem.Title
                        ElseIf listItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                            row("Item_Name") = listItem.Name
                        End If

                    End If

                    row("Groups_Or_Users") = ra.Member.LoginName
                    row("Display_Name") = ra.Member.Name
                    Dim roles As String = ""
                    Dim rdbs As SPRoleDefinitionBindingCollection = ra.RoleDefinitionBindings
                    Dim rdb As SPRoleDefinition
                    ' Bindings Read and Contribute give "Read, Contribute, " and the trailing
                    ' separator is cut below. An assignment with no bindings stores an empty
                    ' string.
                    For Each rdb In rdbs
                        roles = roles & rdb.Name & ", "
                    Next rdb
                    If roles.EndsWith(", ") Then
                        roles = Mid$(roles, 1, Len(roles) - 2)
                    End If
                    row("Permission_Levels") = roles
                    Me._dt.Rows.Add(row)
                    row = Nothing
                    ' Each row is saved on its own. Finally empties the table even when Update
                    ' throws, so a failed row is not resent. The exception then reaches the outer
                    ' catch, which ends the rest of this list.
                    Try
                        Me._sqlAdapter.Update(Me._dt)
                    Finally
                        Me._dt.Rows.Clear()
                    End Try
                Next
                ras = Nothing
            Next listItem
            listItems = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemSecurityDataCollector", "WriteListItemSecurityReportInfoIntoDB()", _
                                       web.Url, ex.Message)
            Me._manager._reportLogWriter.WriteToLog(Me._manager.JobID.ToString, Me._manager.Url, "", ex.Message)
        Finally
        End Try
    End Sub
End Class
