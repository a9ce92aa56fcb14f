' Copies the workflow association settings of one list into the ReportListWorkflowSettings table,
' one row per association, stamped with the manager's job ID. The constructor must run first: it
' fills the DataTable from that table to get its columns, and SqlCommandBuilder derives the insert
' command from the select. CollectReportData then adds one row at a time, sends it with Update and
' clears the table, so at most one new row is ever pending. A cancel request stops the work before
' or between associations, and any exception ends the loop and is written to both logs.
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Reporting
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint.Workflow
Imports Pelvera.Windows.Application.Ribbon
Imports Pelvera.DockitSPMgrService.Resources


Public Class ListWorkflowSettingsDataCollector
    Implements ICollectReport

#Region "Global Variables"
    Dim _manager As IReportManager
    Dim _listWorkflowSettingDT As New Data.DataTable()
    Dim _listWorkflowSettingDA As New SqlDataAdapter()

#End Region


    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        Dim _con As New SqlConnection(_manager.ConnectionString)
        _listWorkflowSettingDT = New DataTable

        _listWorkflowSettingDA = New SqlDataAdapter("Select * from ReportListWorkflowSettings", _manager.ConnectionString)
        Dim listWorkflowSettingCB As New SqlCommandBuilder(_listWorkflowSettingDA)
        _listWorkflowSettingDA.InsertCommand = listWorkflowSettingCB.GetInsertCommand
        ' Fill gives the DataTable the table's columns; any rows it loads are Unchanged, so Update
        ' never re-inserts them, and the first Rows.Clear drops them.
        _listWorkflowSettingDA.Fill(_listWorkflowSettingDT)
    End Sub

    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
            ' The list argument is optional in the interface but this collector reads it directly;
            ' a list with no associations writes no rows.
            Dim associations As SPWorkflowAssociationCollection = list.WorkflowAssociations
            For Each association As SPWorkflowAssociation In associations
                If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                Dim dr As DataRow = _listWorkflowSettingDT.NewRow
                dr("List_URL") = web.Url & "/" & list.RootFolder.Url
                dr("base_Template") = list.BaseTemplate.ToString
                dr("list_Name") = list.Title
                dr("workflow_Template") = association.BaseTemplate.Name.ToString
                dr("workflow_Name") = association.Name.ToString
                dr("description") = association.Description.ToString
                dr("created_Date") = association.Created
                dr("modified_Date") = association.Modified
                dr("task_List") = association.TaskListTitle.ToString
                dr("history_List") = association.HistoryListTitle.ToString
                dr("allow_Manual_Start") = association.AllowManual
                dr("auto_Start_Workflow_On_Item_Creation") = association.AutoStartCreate.ToString
                dr("auto_Start_Workflow_On_Item_Change") = association.AutoStartChange.ToString
                dr("permissions") = association.PermissionsManual.ToString
                dr("JobID") = _manager.JobID
                _listWorkflowSettingDT.Rows.Add(dr)
                If dr IsNot Nothing Then dr = Nothing

                Try
                    ' Only the row just added is in the Added state, so Update runs a single
                    ' insert; Finally clears the table even when the insert fails, so a failed row
                    ' is not sent again with the next association.
                    _listWorkflowSettingDA.Update(_listWorkflowSettingDT)
                Finally
                    _listWorkflowSettingDT.Rows.Clear()
                End Try
            Next
            associations = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListWorkflowSettingsDataCollector", "CollectReportData()", web.Url, list.RootFolder.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try
    End Sub

End Class
