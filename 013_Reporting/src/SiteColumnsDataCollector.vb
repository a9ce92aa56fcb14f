Imports Microsoft.SharePoint

''' <summary>
''' Writes one row per site column defined on a web into ReportSiteColumns, tagged with the job
''' ID: the columns that Site Summary counts (group not "_hidden", accepted by IsProperField).
''' </summary>
Public Class SiteColumnsDataCollector
	Implements ICollectReport
	Dim objReportManager As IReportManager
	Dim dtSiteColumnsInfo As DataTable = New DataTable()
	Dim sdaSiteColumnsInfo As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
	Dim objCommonFunctions As New CommonFunctions

	''' <summary>
	''' Initialization of SiteColumnsDataCollector class.
	''' </summary>
	''' <param name="manager">
	''' Manager object of IReportManager interface.
	''' </param>
	Public Sub New(ByVal manager As IReportManager)

		objReportManager = manager
		objReportManager.Category = "Site"

		dtSiteColumnsInfo = New DataTable()
		sdaSiteColumnsInfo = New SqlClient.SqlDataAdapter("Select * from ReportSiteColumns", objReportManager.ConnectionString())
		Dim cmdSiteColumnscmdBuilder As New SqlClient.SqlCommandBuilder(sdaSiteColumnsInfo)
		sdaSiteColumnsInfo.InsertCommand = cmdSiteColumnscmdBuilder.GetInsertCommand()
		sdaSiteColumnsInfo.Fill(dtSiteColumnsInfo)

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
				For Each field As SPField In web.Fields
					If objReportManager.IsCancelRequested(objReportManager.JobID) Then
						Exit Sub
					End If
					If field.Group.ToLower() <> "_hidden" AndAlso objCommonFunctions.IsProperField(field) Then
						WriteSiteColumnInfoIntoDB(web, field)
					End If
				Next
			End If
		Catch ex As System.Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteColumnsDataCollector", "CollectReportData()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Write one site column of a web into reporting database, with the web's content types that
	''' use it.
	''' </summary>
	Private Sub WriteSiteColumnInfoIntoDB(ByVal web As SPWeb, ByVal field As SPField)

		Try
			Dim usedIn As New List(Of String)
			For Each contentType As SPContentType In web.ContentTypes
				If contentType.FieldLinks(field.Id) IsNot Nothing Then
					usedIn.Add(contentType.Name)
				End If
			Next
			Dim drSiteColumnRow As DataRow = dtSiteColumnsInfo.NewRow()

			drSiteColumnRow("Web_URL") = web.Url
			drSiteColumnRow("Web_Title") = web.Title
			drSiteColumnRow("Column_Name") = field.Title
			drSiteColumnRow("Type_Internal_Name") = field.TypeAsString
			drSiteColumnRow("Type_Display_Name") = field.TypeDisplayName
			drSiteColumnRow("Group") = field.Group
			drSiteColumnRow("Description") = Convert.ToString(field.Description)
			drSiteColumnRow("Required") = field.Required.ToString()
			drSiteColumnRow("Default_Value") = Convert.ToString(field.DefaultValue)
			drSiteColumnRow("Enforce_Unique_Values") = field.EnforceUniqueValues.ToString()
			drSiteColumnRow("Push_Changes_To_Lists") = field.PushChangesToLists.ToString()
			drSiteColumnRow("ReadOnly_Field") = field.ReadOnlyField.ToString()
			drSiteColumnRow("Used_In_Web_Content_Types") = String.Join(", ", usedIn)
			drSiteColumnRow("Version") = field.Version
			drSiteColumnRow("JobID") = objReportManager.JobID

			dtSiteColumnsInfo.Rows.Add(drSiteColumnRow)
			sdaSiteColumnsInfo.Update(dtSiteColumnsInfo)
			dtSiteColumnsInfo.Rows.Clear()
		Catch ex As System.Exception
			dtSiteColumnsInfo.Rows.Clear()
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteColumnsDataCollector", "WriteSiteColumnInfoIntoDB()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub
End Class
