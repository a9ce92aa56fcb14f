Imports Microsoft.SharePoint

''' <summary>
''' Writes one row per site template available on a web, in the web's language, into
''' ReportSiteTemplates, tagged with the job ID.
''' </summary>
Public Class SiteTemplatesDataCollector
	Implements ICollectReport
	Dim objReportManager As IReportManager
	Dim dtSiteTemplatesInfo As DataTable = New DataTable()
	Dim sdaSiteTemplatesInfo As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()

	''' <summary>
	''' Initialization of SiteTemplatesDataCollector class.
	''' </summary>
	''' <param name="manager">
	''' Manager object of IReportManager interface.
	''' </param>
	Public Sub New(ByVal manager As IReportManager)

		objReportManager = manager
		objReportManager.Category = "Site"

		dtSiteTemplatesInfo = New DataTable()
		sdaSiteTemplatesInfo = New SqlClient.SqlDataAdapter("Select * from ReportSiteTemplates", objReportManager.ConnectionString())
		Dim cmdSiteTemplatescmdBuilder As New SqlClient.SqlCommandBuilder(sdaSiteTemplatesInfo)
		sdaSiteTemplatesInfo.InsertCommand = cmdSiteTemplatescmdBuilder.GetInsertCommand()
		sdaSiteTemplatesInfo.Fill(dtSiteTemplatesInfo)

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
			If web IsNot Nothing AndAlso CommonFunctions.IsValidURL(web.Url) Then
				For Each template As SPWebTemplate In web.GetAvailableWebTemplates(web.Language)
					If objReportManager.IsCancelRequested(objReportManager.JobID) Then
						Exit Sub
					End If
					Dim drSiteTemplateRow As DataRow = dtSiteTemplatesInfo.NewRow()

					drSiteTemplateRow("Web_URL") = web.Url
					drSiteTemplateRow("Web_Title") = web.Title
					drSiteTemplateRow("Category") = Convert.ToString(template.DisplayCategory)
					drSiteTemplateRow("Template_Title") = template.Title
					drSiteTemplateRow("Description") = Convert.ToString(template.Description)
					drSiteTemplateRow("Template_Name") = template.Name
					drSiteTemplateRow("Template_ID") = template.ID
					drSiteTemplateRow("JobID") = objReportManager.JobID

					dtSiteTemplatesInfo.Rows.Add(drSiteTemplateRow)
					sdaSiteTemplatesInfo.Update(dtSiteTemplatesInfo)
					dtSiteTemplatesInfo.Rows.Clear()
				Next
			End If
		Catch ex As System.Exception
			dtSiteTemplatesInfo.Rows.Clear()
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteTemplatesDataCollector", "CollectReportData()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub
End Class
