' Walks every folder of a list recursively and records each role assignment on a folder's list
' item as one ReportListFoldersSecurity row with the folder URL, the principal and its
' comma-separated permission levels. The constructor binds a data adapter to that table and loads
' its schema. CollectReportData starts the walk at the list's root folder. Rows are inserted one
' at a time through the adapter and the buffer is cleared after each.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Public Class ListFoldersSecurityDataCollector
    Implements ICollectReport
    Private _manager As IReportManager
    Private dtFoldersBreakRoleInheritance As New DataTable
    ''' <summary>
    ''' Its generated INSERT sends each added row to ReportListFoldersSecurity.
    ''' </summary>
    Private DAFoldersBreakRoleInheritance As New SqlDataAdapter
    Private conFoldersBreakRoleInheritance As SqlConnection


    Private objCommonFunctions As New CommonFunctions
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        conFoldersBreakRoleInheritance = New SqlConnection(_manager.ConnectionString)
        dtFoldersBreakRoleInheritance = New DataTable()
        DAFoldersBreakRoleInheritance = New SqlDataAdapter("Select * from ReportListFoldersSecurity", _manager.ConnectionString)
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(DAFoldersBreakRoleInheritance)
        DAFoldersBreakRoleInheritance.InsertCommand = cb.GetInsertCommand()
        ' Fill gives the table its columns so rows can be addressed by column name.
        DAFoldersBreakRoleInheritance.Fill(dtFoldersBreakRoleInheritance)
    End Sub
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If
            ' The walk starts at the root folder; rows come from the folders beneath it.
            WriteListFoldersSecurityReportInfoIntoDB(web, list, list.RootFolder)

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListFoldersSecurityDataCollector", "CollectReportData()", web.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub
#Region "PROPERTIES"
#End Region

#Region "List Folders Security  Report Methods"
    ''' <summary>
    ''' inserting data for List Folders Security report.
    ''' </summary>
    Private Sub WriteListFoldersSecurityReportInfoIntoDB(ByVal oWeb As SPWeb, ByVal oList As SPList, ByVal oFolder As SPFolder)
        ' Writes rows for oFolder and then calls itself for each subfolder. Each call has its own
        ' Try, so a failure in one folder skips its remaining assignments and subfolders while the
        ' parent goes on with the next sibling.
        Try
            Dim oRoleAssignments As SPRoleAssignmentCollection = Nothing
            Dim oRoleAssignment As SPRoleAssignment
            Dim oRoleBindings As SPRoleDefinitionBindingCollection
            Dim oRoleDef As SPRoleDefinition
            Dim oSubFolder As SPFolder
            Dim sPermissionTypes As String = "" 'PermissionsTypes
            Dim dtFoldersBreakRoleInheritanceSet As DataRow

            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If

            '' Reapiting the entire group level if folder name is forms.
            If oFolder IsNot Nothing And oFolder.Name.ToLower() <> "forms" Then
                ' A folder without a list item, such as the root folder, leaves oRoleAssignments
                ' as Nothing and yields no rows.
                If oFolder.Item IsNot Nothing Then

                    oRoleAssignments = oFolder.Item.RoleAssignments
                End If
                Dim siteUrl = ""
                Dim folderName = ""
                ' Both branches give the site collection's root web URL. ServerRelativeUrl is
                ' appended to its scheme and host.
                If oFolder.ParentWeb.IsRootWeb Then
                    siteUrl = oFolder.ParentWeb.Url
                Else
                    siteUrl = oFolder.ParentWeb.Site.RootWeb.Url
                End If
                If oRoleAssignments IsNot Nothing Then
                    For Each oRoleAssignment In oRoleAssignments
                        If _manager.IsCancelRequested(_manager.JobID) Then
                            Return
                        End If
                        dtFoldersBreakRoleInheritanceSet = dtFoldersBreakRoleInheritance.NewRow()
                        ' Stored as the ToString of the list's BaseTemplate enum value.
                        dtFoldersBreakRoleInheritanceSet("Base_Template") = oList.BaseTemplate.ToString()
                        dtFoldersBreakRoleInheritanceSet("Folder_Name") = oFolder.Name
                        dtFoldersBreakRoleInheritanceSet("JobID") = _manager.JobID
                        folderName = New Uri(siteUrl).GetLeftPart(UriPartial.Authority) & oFolder.ServerRelativeUrl

                        dtFoldersBreakRoleInheritanceSet("Folder_URL") = folderName
                        ' The full login name is stored here, without any splitting on '|'.
                        dtFoldersBreakRoleInheritanceSet("Groups_Or_Users") = oRoleAssignment.Member.LoginName
                        dtFoldersBreakRoleInheritanceSet("Display_Name") = oRoleAssignment.Member.Name

                        sPermissionTypes = ""

                        oRoleBindings = oRoleAssignment.RoleDefinitionBindings
                        If oRoleBindings IsNot Nothing Then
                            For Each oRoleDef In oRoleBindings
                                sPermissionTypes &= oRoleDef.Name & ", "
                            Next oRoleDef
                            oRoleBindings = Nothing
                        End If
                        ' 'Read, Edit, ' becomes 'Read, Edit'; with no bindings the text stays
                        ' empty.
                        If sPermissionTypes.EndsWith(", ") Then
                            sPermissionTypes = Mid(sPermissionTypes, 1, Len(sPermissionTypes) - 2)
                        End If
                        dtFoldersBreakRoleInheritanceSet("Permission_Levels") = sPermissionTypes

                        dtFoldersBreakRoleInheritance.Rows.Add(dtFoldersBreakRoleInheritanceSet)
                        If dtFoldersBreakRoleInheritanceSet IsNot Nothing Then
                            dtFoldersBreakRoleInheritanceSet = Nothing
                        End If
                        ' Update inserts only the row in the Added state; Clear then drops it so
                        ' later Updates do not see it again.
                        DAFoldersBreakRoleInheritance.Update(dtFoldersBreakRoleInheritance)
                        dtFoldersBreakRoleInheritance.Rows.Clear()
                    Next oRoleAssignment

                    oRoleAssignments = Nothing
                End If
            End If

            ' Subfolders are visited even under a folder named forms, which itself writes no rows.
            For Each oSubFolder In oFolder.SubFolders
                WriteListFoldersSecurityReportInfoIntoDB(oWeb, oList, oSubFolder)
            Next oSubFolder
        Catch ex As Exception
            ' Discards a row that was added but not sent, so it is not inserted with the next
            ' folder's rows.
            dtFoldersBreakRoleInheritance.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListFoldersSecurityDataCollector", "WriteListFoldersSecurityReportInfoIntoDB()", oWeb.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try

    End Sub

#End Region
End Class
