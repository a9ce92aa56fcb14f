Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Workflow

''' <summary>
''' Writes the workflows running on each web (its site workflows) into ReportSiteWorkflows: one
''' row per task, or one row for a workflow that has no task.
''' </summary>
Public Class SiteWorkflowsDataCollector
	Implements ICollectReport
	Dim objReportManager As IReportManager
	Dim dtSiteWorkflowsInfo As DataTable = New DataTable()
	Dim sdaSiteWorkflowsInfo As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()

	''' <summary>
	''' Initialization of SiteWorkflowsDataCollector class.
	''' </summary>
	''' <param name="manager">
	''' Manager object of IReportManager interface.
	''' </param>
	Public Sub New(ByVal manager As IReportManager)

		objReportManager = manager
		objReportManager.Category = "Site"

		dtSiteWorkflowsInfo = New DataTable()
		sdaSiteWorkflowsInfo = New SqlClient.SqlDataAdapter("Select * from ReportSiteWorkflows", objReportManager.ConnectionString())
		Dim cmdSiteWorkflowscmdBuilder As New SqlClient.SqlCommandBuilder(sdaSiteWorkflowsInfo)
		sdaSiteWorkflowsInfo.InsertCommand = cmdSiteWorkflowscmdBuilder.GetInsertCommand()
		sdaSiteWorkflowsInfo.Fill(dtSiteWorkflowsInfo)

	End Sub

	''' <summary>
	''' Start collecting report data for this class.
	''' </summary>
	''' <param name="web">
	''' Current SPWeb object.
	''' </param>
	Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData

		Try
			If objReportManager.IsCancelRequested(objReportManager.JobID) Then
				Exit Sub
			End If
			For Each workflow As SPWorkflow In web.Workflows
				If objReportManager.IsCancelRequested(objReportManager.JobID) Then
					Exit Sub
				End If
				If workflow.Tasks.Count > 0 Then
					For Each task As SPWorkflowTask In workflow.Tasks
						WriteSiteWorkflowInfoIntoDB(web, workflow, task)
					Next
				Else
					WriteSiteWorkflowInfoIntoDB(web, workflow, Nothing)
				End If
			Next
		Catch ex As System.Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteWorkflowsDataCollector", "CollectReportData()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Write one workflow of a web, with one of its tasks, into reporting database. The dates are
	''' kept in the web's time zone; Due_Date takes no null, so a row without a due date keeps the
	''' earliest date the column holds.
	''' </summary>
	Private Sub WriteSiteWorkflowInfoIntoDB(ByVal web As SPWeb, ByVal workflow As SPWorkflow, ByVal task As SPWorkflowTask)

		Try
			Dim drSiteWorkflowsRow As DataRow = dtSiteWorkflowsInfo.NewRow()

			drSiteWorkflowsRow("Web_URL") = web.Url
			drSiteWorkflowsRow("Web_Title") = web.Title
			drSiteWorkflowsRow("Workflow_Name") = workflow.ParentAssociation.Name
			drSiteWorkflowsRow("Initiator") = Mid(workflow.AuthorUser.ToString, InStr(workflow.AuthorUser.ToString, "#") + 1)
			drSiteWorkflowsRow("Started_On") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Created)
			drSiteWorkflowsRow("Last_Run") = web.RegionalSettings.TimeZone.UTCToLocalTime(workflow.Modified)
			drSiteWorkflowsRow("Workflow_Status") = workflow.InternalState.ToString()
			drSiteWorkflowsRow("Due_Date") = SqlTypes.SqlDateTime.MinValue.Value
			If task IsNot Nothing Then
				If task("Title") IsNot Nothing Then
					drSiteWorkflowsRow("Task_Title") = task("Title").ToString()
				End If
				If task("AssignedTo") IsNot Nothing Then
					drSiteWorkflowsRow("Task_Assigned_To") = Mid(task("AssignedTo").ToString, InStr(task("AssignedTo").ToString, "#") + 1)
				End If
				If task("DueDate") IsNot Nothing Then
					drSiteWorkflowsRow("Due_Date") = web.RegionalSettings.TimeZone.UTCToLocalTime(CDate(task("DueDate").ToString()))
				End If
				If task("Status") IsNot Nothing Then
					drSiteWorkflowsRow("Task_Status") = task("Status").ToString()
				End If
				If task("WorkflowOutcome") IsNot Nothing Then
					drSiteWorkflowsRow("Outcome") = task("WorkflowOutcome").ToString()
				End If
			End If
			drSiteWorkflowsRow("JobID") = objReportManager.JobID

			dtSiteWorkflowsInfo.Rows.Add(drSiteWorkflowsRow)
			sdaSiteWorkflowsInfo.Update(dtSiteWorkflowsInfo)
			dtSiteWorkflowsInfo.Rows.Clear()
		Catch ex As System.Exception
			dtSiteWorkflowsInfo.Rows.Clear()
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteWorkflowsDataCollector", "WriteSiteWorkflowInfoIntoDB()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub
End Class
