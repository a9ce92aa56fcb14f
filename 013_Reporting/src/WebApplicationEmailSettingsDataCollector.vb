Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

''' <summary>
''' Writes the e-mail settings of every web application in the farm, followed by Central
''' Administration, into ReportWebApplicationEmailSettings. None of the CollectReportData
''' arguments are used.
''' </summary>
Public Class WebApplicationEmailSettingsDataCollector
	Implements ICollectReport
	Dim objReportManager As IReportManager
	Dim dtWebApplicationEmailSettings As DataTable = New DataTable()
	Dim sdaWebApplicationEmailSettings As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
	Dim sqlConnec As SqlClient.SqlConnection
	Dim objCommonFunctions As New CommonFunctions
	Private iWebApplicationCount As Integer = 0

	''' <summary>
	''' Initialization of WebApplicationEmailSettingsDataCollector class.
	''' </summary>
	''' <param name="manager">
	''' Manager object of IReportManager interface.
	''' </param>
	Public Sub New(ByVal manager As IReportManager)

		objReportManager = manager
		objReportManager.Category = "No Scope"

		sqlConnec = New SqlClient.SqlConnection(objReportManager.ConnectionString())
		sqlConnec.Open()
		sqlConnec.Close()

		dtWebApplicationEmailSettings = New DataTable()
		sdaWebApplicationEmailSettings = New SqlClient.SqlDataAdapter("Select * from ReportWebApplicationEmailSettings", objReportManager.ConnectionString())
		Dim cmdWebApplicationemailsettingscmdBuilder As New SqlClient.SqlCommandBuilder(sdaWebApplicationEmailSettings)
		sdaWebApplicationEmailSettings.InsertCommand = cmdWebApplicationemailsettingscmdBuilder.GetInsertCommand()
		sdaWebApplicationEmailSettings.Fill(dtWebApplicationEmailSettings)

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
			' Get web application email settings information.
			GetWebApplicationEmailSettingsInformation()

		Catch ex As System.Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationEmailSettingsDataCollector", "CollectReportData()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub

	''' <summary>
	''' Get web application email settings information.
	''' </summary>
	Private Sub GetWebApplicationEmailSettingsInformation()
		Try
			If objReportManager.IsCancelRequested(objReportManager.JobID) Then
				Exit Sub
			End If
			Dim objWebApplications As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
			Dim objWebApplication As SPWebApplication

			If objWebApplications IsNot Nothing Then

				' Iterate through each web application within SPWebApplicationCollection object.
				For Each objWebApplication In objWebApplications
					If objReportManager.IsCancelRequested(objReportManager.JobID) Then
						Exit Sub
					End If
					' iWebApplicationCount is an instance field and is not reset here, so the
					' progress numbering assumes one call per collector instance.
					iWebApplicationCount += 1
					' The total is Count + 1 so that it includes Central Administration, which
					' is reported after the loop. With 3 web applications, progress runs from
					' 1 to 4 of 4.
					objReportManager.ProcessUpdater(objWebApplication.Name, "", "", objWebApplications.Count + 1, iWebApplicationCount, 0, 0, objReportManager.JobID)
					' Write web application email settings info into DB for each web application.
					WriteWebApplicationEmailSettingsInfoIntoDB(objWebApplication)
				Next

				objWebApplication = Nothing

				' Get administration web application to include the settings of Central Administration in report.
				If objReportManager.IsCancelRequested(objReportManager.JobID) Then
					Exit Sub
				End If
				' ContentService.WebApplications does not contain Central Administration, so
				' it is fetched separately here.
				objWebApplication = SPAdministrationWebApplication.Local
				iWebApplicationCount += 1
				objReportManager.ProcessUpdater(objWebApplication.Name, "", "", objWebApplications.Count + 1, iWebApplicationCount, 0, 0, objReportManager.JobID)
				' Write web application email settings info into DB for administration web application.
				WriteWebApplicationEmailSettingsInfoIntoDB(objWebApplication)
				objWebApplications = Nothing
			End If

		Catch ex As System.Exception
			' Reached for errors outside the per-web-application write, such as reading the
			' collection or Central Administration. Any web applications not yet processed are
			' skipped.
			ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationEmailSettingsDataCollector", "GetWebApplicationEmailSettingsInformation()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try


	End Sub

	''' <summary>
	''' Write web application email settings info into reporting database.
	''' </summary>
	''' <param name="objWebApplication">
	''' SPWebApplication object.
	''' </param>
	Private Sub WriteWebApplicationEmailSettingsInfoIntoDB(ByVal objWebApplication As SPWebApplication)

		Try
			If objReportManager.IsCancelRequested(objReportManager.JobID) Then
				Exit Sub
			End If
			If objWebApplication IsNot Nothing Then
				Dim drEmailSettingsRow As DataRow = dtWebApplicationEmailSettings.NewRow()

				' Same naming rule as the workflow templates collector, so both tables label
				' Central Administration the same way.
				If objWebApplication.IsAdministrationWebApplication Then
					Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(objReportManager.Url)
					drEmailSettingsRow("Web_Application") = Me.objCommonFunctions.GetCentralAdminName(objWebApplication.GetResponseUri(urlZone).ToString())
				Else
					drEmailSettingsRow("Web_Application") = objWebApplication.Name
				End If


				drEmailSettingsRow("From_Address") = objWebApplication.OutboundMailSenderAddress
				drEmailSettingsRow("Reply_To_Address") = objWebApplication.OutboundMailReplyToAddress

				Dim outboundMailService As SPOutboundMailServiceInstance = objWebApplication.OutboundMailServiceInstance
				' When no outbound mail service instance is set, Outbound_SMTP_Server stays
				' NULL.
				If outboundMailService IsNot Nothing Then
					drEmailSettingsRow("Outbound_SMTP_Server") = outboundMailService.Server.Name
				End If

				drEmailSettingsRow("JobID") = objReportManager.JobID

				dtWebApplicationEmailSettings.Rows.Add(drEmailSettingsRow)
				' Inserts the single row at once and clears the table, also when the insert fails, so
				' the table never accumulates rows between web applications.
				Try
					sdaWebApplicationEmailSettings.Update(dtWebApplicationEmailSettings)
				Finally
					dtWebApplicationEmailSettings.Rows.Clear()
				End Try

				drEmailSettingsRow = Nothing

			End If

		Catch ex As System.Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationEmailSettingsDataCollector", "WriteWebApplicationEmailSettingsInfoIntoDB()", ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub

End Class
