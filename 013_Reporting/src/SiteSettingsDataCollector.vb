' Writes one row of settings for a given web to ReportSiteSettings. The constructor checks the
' connection, builds an adapter with a generated INSERT and fills the DataTable to get its
' columns. CollectReportData passes its web to the write method, which fills a new row, inserts it
' with Update and clears the table. Errors go to the error log and the report log and are not
' rethrown.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Navigation

Public Class SiteSettingsDataCollector
	Implements ICollectReport
	Dim objReportManager As IReportManager
	Dim dtSiteSettingsInfo As DataTable = New DataTable()
	Dim sdaSiteSettingsInfo As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
	Dim sqlConnec As SqlClient.SqlConnection
	Dim objCommonFunctions As New CommonFunctions

	''' <summary>
	''' Initialization of SiteSettingsDataCollector class.
	''' </summary>
	''' <param name="manager">
	''' Manager object of IReportManager interface.
	''' </param>
	Public Sub New(ByVal manager As IReportManager)

		objReportManager = manager
		objReportManager.Category = "Site"

		' Opening and closing right away makes a bad connection string or an unreachable server
		' fail at construction rather than during collection.
		sqlConnec = New SqlClient.SqlConnection(objReportManager.ConnectionString())
		sqlConnec.Open()
		sqlConnec.Close()

		dtSiteSettingsInfo = New DataTable()
		sdaSiteSettingsInfo = New SqlClient.SqlDataAdapter("Select * from ReportSiteSettings", objReportManager.ConnectionString())
		Dim cmdSiteSettingscmdBuilder As New SqlClient.SqlCommandBuilder(sdaSiteSettingsInfo)
		sdaSiteSettingsInfo.InsertCommand = cmdSiteSettingscmdBuilder.GetInsertCommand()
		' Rows loaded by Fill are Unchanged, so each Update inserts only the row added for the
		' current web.
		sdaSiteSettingsInfo.Fill(dtSiteSettingsInfo)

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
			' Write site information into DB.
			WriteSiteSettingsInfoIntoDB(web)

		Catch ex As System.Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteSettingsDataCollector", "CollectReportData()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try


	End Sub

	''' <summary>
	''' Write site settings information into reporting database.
	''' </summary>
	''' <param name="objCurrentWeb">
	''' Current SPWeb object.
	''' </param>
	Private Sub WriteSiteSettingsInfoIntoDB(ByVal objCurrentWeb As SPWeb)

		Try
			If objReportManager.IsCancelRequested(objReportManager.JobID) Then
				Exit Sub
			End If
			' A Nothing web, or one whose URL fails IsValidURL, writes no row.
			If objCurrentWeb IsNot Nothing AndAlso CommonFunctions.IsValidURL(objCurrentWeb.Url) Then
				Dim drSiteSettingsRow As DataRow = Nothing

				drSiteSettingsRow = dtSiteSettingsInfo.NewRow()

				drSiteSettingsRow("Web_URL") = objCurrentWeb.Url
				drSiteSettingsRow("Web_Title") = objCurrentWeb.Title
				' Text settings that are Nothing are not assigned, leaving that column at the
				' value NewRow gave it.
				If objCurrentWeb.Description IsNot Nothing Then
					drSiteSettingsRow("Description") = objCurrentWeb.Description
				End If

				If objCurrentWeb.RegionalSettings.TimeZone.Description IsNot Nothing Then
					drSiteSettingsRow("Time_Zone") = objCurrentWeb.RegionalSettings.TimeZone.Description
				End If

				If objCurrentWeb.Theme IsNot Nothing Then
					drSiteSettingsRow("Theme") = objCurrentWeb.Theme.ToString()
				End If

				If objCurrentWeb.WebTemplate IsNot Nothing Then
					drSiteSettingsRow("Template") = objCurrentWeb.WebTemplate
				End If

				' The flags below are written only when True; a False flag leaves the column at
				' its NewRow value instead of storing False.
				If objCurrentWeb.QuickLaunchEnabled Then
					drSiteSettingsRow("Quick_Launch_Enabled") = objCurrentWeb.QuickLaunchEnabled
				End If

				If objCurrentWeb.TreeViewEnabled Then
					drSiteSettingsRow("Tree_View_Enabled") = objCurrentWeb.TreeViewEnabled
				End If

				If objCurrentWeb.SyndicationEnabled Then
					drSiteSettingsRow("RSS_Enabled") = objCurrentWeb.SyndicationEnabled
				End If

				If objCurrentWeb.MasterPageReferenceEnabled Then
					' This flag is stored in its string form, "True", while the other flags are
					' stored as Booleans.
					drSiteSettingsRow("Master_Page_Reference_Enabled") = objCurrentWeb.MasterPageReferenceEnabled.ToString()
				End If

				If objCurrentWeb.MasterUrl IsNot Nothing Then
					drSiteSettingsRow("Master_Page_URL") = objCurrentWeb.MasterUrl
				End If

				drSiteSettingsRow("JobID") = objReportManager.JobID

				dtSiteSettingsInfo.Rows.Add(drSiteSettingsRow)
				' Update inserts the single Added row; Clear then empties the table, so the next
				' web starts from no rows.
				sdaSiteSettingsInfo.Update(dtSiteSettingsInfo)
				dtSiteSettingsInfo.Rows.Clear()
				If drSiteSettingsRow IsNot Nothing Then
					drSiteSettingsRow = Nothing
				End If

			End If
		Catch ex As System.Exception
			' Drops a row whose insert failed so it is not sent again with the next web's row.
			dtSiteSettingsInfo.Rows.Clear()
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteSettingsDataCollector", "WriteSiteSettingsInfoIntoDB()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub
End Class
