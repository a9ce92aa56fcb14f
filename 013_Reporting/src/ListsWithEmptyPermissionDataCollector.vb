' Finds the visible lists of a web that have no role assignments, or whose assignments a helper
' reports as limited-access roles, and writes one row for each into the
' ReportListsWithEmptyPermission SQL table. The constructor prepares an insert-only adapter and
' fills a DataTable for its columns. CollectReportData walks every list of the web and hands each
' to the writer, which adds a row, inserts it through Update and clears the table at once.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient

Public Class ListsWithEmptyPermissionDataCollector
    Implements ICollectReport
#Region "Declaration Area"
    Private _manager As IReportManager
    Private _dtEmptyPermisssionList As New DataTable
    Private _adapterEmptyPermissionList As New SqlDataAdapter
    Private _sqlconnection As SqlConnection
    Private objCommonFunctions As New CommonFunctions
#End Region
#Region "Constructor"
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        ' Marks the manager's category as "Site" for this report.
        _manager.Category = "Site"
        _sqlconnection = New SqlConnection(_manager.ConnectionString)
        _dtEmptyPermisssionList = New DataTable
        _adapterEmptyPermissionList = New SqlDataAdapter("Select * from ReportListsWithEmptyPermission", _manager.ConnectionString)
        Dim _builderEmptyPermisssionList As New SqlCommandBuilder(_adapterEmptyPermissionList)
        _adapterEmptyPermissionList.InsertCommand = _builderEmptyPermisssionList.GetInsertCommand
        _adapterEmptyPermissionList.Fill(_dtEmptyPermisssionList)
    End Sub
#End Region
#Region "Collect Report Data"
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' Cancellation is checked before each list; an exception while enumerating the lists
            ' ends the rest of this web, while per-list failures are caught inside the writer.
            For Each list_ As SPList In web.Lists
                If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
                WriteEmptyPermissionListInfoIntoDB(web, list_)
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListsWithEmptyPermissionDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
#End Region
#Region "Private Methods"
    Private Sub WriteEmptyPermissionListInfoIntoDB(ByVal web As SPWeb, ByVal _list As SPList)
        Try
            If _list.Hidden = False Then
                ' OrElse skips the helper call when there are no role assignments at all.
                If _list.RoleAssignments.Count = 0 OrElse objCommonFunctions.DoesSPHasLimitedAccessRoles(_list.RoleAssignments) = True Then
                    Dim dataRowEmptyPermissionList As DataRow = _dtEmptyPermisssionList.NewRow
                    ' Columns 1–5 are set by position, so they depend on the table's column order;
                    ' column 0 is left unset.
                    dataRowEmptyPermissionList(1) = web.Url & "/" & _list.RootFolder.Url
                    dataRowEmptyPermissionList(2) = _list.Title
                    dataRowEmptyPermissionList(3) = _list.Created
                    dataRowEmptyPermissionList(4) = _list.LastItemModifiedDate
                    dataRowEmptyPermissionList(5) = _list.ItemCount
                    dataRowEmptyPermissionList("JobID") = _manager.JobID
                    _dtEmptyPermisssionList.Rows.Add(dataRowEmptyPermissionList)
                    _adapterEmptyPermissionList.Update(_dtEmptyPermisssionList)
                    _dtEmptyPermisssionList.Rows.Clear()
                End If
            End If
        Catch ex As Exception
            ' Drops any row that failed to insert so the next list's Update does not send it
            ' again.
            _dtEmptyPermisssionList.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListsWithEmptyPermissionDataCollector", "WriteEmptyPermissionListInfoIntoDB()", New String() {_list.RootFolder.ServerRelativeUrl, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
#End Region
End Class
