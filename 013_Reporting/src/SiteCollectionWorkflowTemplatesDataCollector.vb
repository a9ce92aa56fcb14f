' Gathers the workflow templates of every site collection in a web application and stores one row
' per template in the ReportSiteCollectionWorkflowTemplates table. The constructor binds a data
' adapter and a shared DataTable to that table. CollectReportData walks the site collections and
' passes each one to the private writer. The writer fills a row, inserts it through the adapter
' and empties the table again. The report manager's cancel flag is checked before each site
' collection and each template, and errors are logged without being rethrown.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Workflow

Public Class SiteCollectionWorkflowTemplatesDataCollector
	Implements ICollectReport
	Dim objReportManager As IReportManager
	''' <summary>
	''' Shared buffer whose columns come from Fill in the constructor; the writer clears it after
	''' every insert, so it holds at most one new row at a time.
	''' </summary>
	Dim dtWorkflowTemplatesInfo As DataTable = New DataTable()
	Dim sdaWorkflowTemplatesInfo As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
	Dim sqlConnec As SqlClient.SqlConnection
	Dim objCommonFunctions As New CommonFunctions

	''' <summary>
	''' Initialization of SiteCollectionWorkflowTemplatesDataCollector class.
	''' </summary>
	''' <param name="manager">
	''' Manager object of IReportManager interface.
	''' </param>
	Public Sub New(ByVal manager As IReportManager)

		objReportManager = manager
		objReportManager.Category = "Web Application"

		' Opening and closing the connection right away makes an unreachable server or a bad
		' connection string throw here, during construction.
		sqlConnec = New SqlClient.SqlConnection(objReportManager.ConnectionString())
		sqlConnec.Open()
		sqlConnec.Close()

		dtWorkflowTemplatesInfo = New DataTable()
		' Select * gives the adapter the table's column schema, which the command builder needs to
		' derive the INSERT statement.
		sdaWorkflowTemplatesInfo = New SqlClient.SqlDataAdapter("Select * from ReportSiteCollectionWorkflowTemplates", objReportManager.ConnectionString())
		Dim cmdSiteWorkflowTemplatescmdBuilder As New SqlClient.SqlCommandBuilder(sdaWorkflowTemplatesInfo)
		sdaWorkflowTemplatesInfo.InsertCommand = cmdSiteWorkflowTemplatescmdBuilder.GetInsertCommand()
		' Fill also loads the rows already stored; they are Unchanged, so Update never resends
		' them, and the writer's first Clear discards them.
		sdaWorkflowTemplatesInfo.Fill(dtWorkflowTemplatesInfo)

	End Sub

	''' <summary>
	''' Start collecting report data for this class.
	''' </summary>
	''' <param name="web">
	''' Current SPWeb object.
	''' </param>
	''' <param name="list">
	''' Optional SPList object. By default it is null.
	''' </param>
	''' <param name="listItem">
	''' Optional SPListItem object. By default it is null.
	''' </param>
	''' <param name="webApplication">
	''' Optional SPWebApplication object. By default it is null.
	''' </param>
	Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData

		Try
			If objReportManager.IsCancelRequested(objReportManager.JobID) Then
				Exit Sub
			End If

			' The parameter is optional; if it is Nothing, reading Sites throws and the Catch
			' below logs the error.
			Dim objWebApplicationSiteCollections As SPSiteCollection = webApplication.Sites
			Dim siteCollection As SPSite

			For Each siteCollection In objWebApplicationSiteCollections
				If objReportManager.IsCancelRequested(objReportManager.JobID) Then
					' Each SPSite yielded by the enumeration is disposed before leaving, including
					' on cancellation.
					siteCollection.Dispose()
					Exit Sub
				End If
				' Write site collection workflow templates info into DB for each site collection.
				If siteCollection IsNot Nothing Then
					WriteWebApplicationSiteCollectionWorkflowTemplatesInfoIntoDB(webApplication, siteCollection)
					siteCollection.Dispose()
				End If
			Next

			webApplication = Nothing
			objWebApplicationSiteCollections = Nothing
			siteCollection = Nothing
		Catch ex As System.Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionWorkflowTemplatesDataCollector", "CollectReportData()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Write web application site collection workflow templates info into reporting database.
	''' </summary>
	''' <param name="objWebApplication">
	''' SPWebApplication object.
	''' </param>
	''' <param name="objSiteCollection">
	''' SPSite object.
	''' </param>
	Private Sub WriteWebApplicationSiteCollectionWorkflowTemplatesInfoIntoDB(ByVal objWebApplication As SPWebApplication, ByVal objSiteCollection As SPSite)

		Try
			If objReportManager.IsCancelRequested(objReportManager.JobID) Then
				Exit Sub
			End If
			If objWebApplication IsNot Nothing Then
				' The Using disposes the web even when the cancel check inside the loop exits
				' early.
				Using templateWeb As SPWeb = objSiteCollection.OpenWeb()
					Dim siteWorkflowTemplates As SPWorkflowTemplateCollection = templateWeb.WorkflowTemplates

					For Each siteWorkflowTemplate As SPWorkflowTemplate In siteWorkflowTemplates
						If objReportManager.IsCancelRequested(objReportManager.JobID) Then
							Exit Sub
						End If
						Dim drSiteCollectionWorkflowTemplatesRow As DataRow = dtWorkflowTemplatesInfo.NewRow()

						' For Central Administration the stored name comes from its response URI
						' in the zone matching the report URL; other applications store their
						' Name.
						If objWebApplication.IsAdministrationWebApplication Then
							Dim z As SPUrlZone = CommonFunctions.FindUrlZone(objReportManager.Url)
							drSiteCollectionWorkflowTemplatesRow("Web_Application") = Me.objCommonFunctions.GetCentralAdminName(objWebApplication.GetResponseUri(z).ToString())
						Else
							drSiteCollectionWorkflowTemplatesRow("Web_Application") = objWebApplication.Name
						End If

						drSiteCollectionWorkflowTemplatesRow("Site_URL") = objSiteCollection.Url
						drSiteCollectionWorkflowTemplatesRow("Workflow_Template_Name") = siteWorkflowTemplate.Name.ToString()
						drSiteCollectionWorkflowTemplatesRow("Description") = siteWorkflowTemplate.Description.ToString()
						' Both counts are asked of the site collection's workflow manager, scoped
						' to this template and this site collection.
						drSiteCollectionWorkflowTemplatesRow("Associations") = objSiteCollection.WorkflowManager.CountWorkflowAssociations(siteWorkflowTemplate, objSiteCollection)
						drSiteCollectionWorkflowTemplatesRow("In_Progress") = objSiteCollection.WorkflowManager.CountWorkflows(siteWorkflowTemplate, objSiteCollection)
						drSiteCollectionWorkflowTemplatesRow("JobID") = objReportManager.JobID

						dtWorkflowTemplatesInfo.Rows.Add(drSiteCollectionWorkflowTemplatesRow)
						If drSiteCollectionWorkflowTemplatesRow IsNot Nothing Then
							drSiteCollectionWorkflowTemplatesRow = Nothing
						End If
						' Update sends only rows in the Added state as INSERTs, so each template
						' costs one round trip. Clear then leaves the table empty for the next
						' template.
						sdaWorkflowTemplatesInfo.Update(dtWorkflowTemplatesInfo)
						dtWorkflowTemplatesInfo.Rows.Clear()

					Next

					siteWorkflowTemplates = Nothing
				End Using
			End If

		Catch ex As System.Exception
			' Dropping any pending row stops a failed row from being inserted again by the next
			' site collection's first Update.
			dtWorkflowTemplatesInfo.Rows.Clear()
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionWorkflowTemplatesDataCollector", "WriteWebApplicationSiteCollectionWorkflowTemplatesInfoIntoDB()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub
End Class
