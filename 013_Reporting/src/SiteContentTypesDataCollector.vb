' Writes the content types of one web to ReportSiteContentTypes, one row for each field of each
' content type whose group is not "_hidden". The constructor prepares the DataTable and an adapter
' whose INSERT is generated from the table schema. CollectReportData passes its web parameter to
' the write method, which inserts each row on its own with Update and clears the table before the
' next. Cancellation is checked before each content type and each field, and errors are logged,
' not rethrown.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class SiteContentTypesDataCollector
	Implements ICollectReport
	Dim objReportManager As IReportManager
	Dim dtContentTypesInfo As DataTable = New DataTable()
	Dim sdaContentTypesInfo As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
	Dim sqlConnec As SqlClient.SqlConnection
	Dim objCommonFunctions As New CommonFunctions

	''' <summary>
	''' Initialization of SiteContentTypesDataCollector class.
	''' </summary>
	''' <param name="manager">
	''' Manager object of IReportManager interface.
	''' </param>
	Public Sub New(ByVal manager As IReportManager)

		objReportManager = manager
		objReportManager.Category = "Site"

		' Opening and closing at once makes a bad connection string or an unreachable server fail
		' in the constructor.
		sqlConnec = New SqlClient.SqlConnection(objReportManager.ConnectionString())
		sqlConnec.Open()
		sqlConnec.Close()

		dtContentTypesInfo = New DataTable()
		sdaContentTypesInfo = New SqlClient.SqlDataAdapter("Select * from ReportSiteContentTypes", objReportManager.ConnectionString())
		Dim cmdSiteContenttypecmdBuilder As New SqlClient.SqlCommandBuilder(sdaContentTypesInfo)
		sdaContentTypesInfo.InsertCommand = cmdSiteContenttypecmdBuilder.GetInsertCommand()
		' Fill supplies the columns that the row assignments below use; loaded rows stay Unchanged
		' and are not re-inserted by Update.
		sdaContentTypesInfo.Fill(dtContentTypesInfo)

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
			' Write site content types info into DB.
			WriteSiteContentTypesInfoIntoDB(web)

		Catch ex As System.Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteContentTypesDataCollector", "CollectReportData()", web.Url, ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try


	End Sub

	''' <summary>
	''' Write site content types info into reporting database.
	''' </summary>
	''' <param name="objCurrentWeb">
	''' Current SPWeb object.
	''' </param>
	Private Sub WriteSiteContentTypesInfoIntoDB(ByVal objCurrentWeb As SPWeb)

		Try
			If objReportManager.IsCancelRequested(objReportManager.JobID) Then
				Exit Sub
			End If
			' A web that is Nothing or whose URL fails IsValidURL produces no rows.
			If objCurrentWeb IsNot Nothing AndAlso CommonFunctions.IsValidURL(objCurrentWeb.Url) Then
				Dim contentTypes As SPContentTypeCollection = objCurrentWeb.ContentTypes
				Dim currentContentType As SPContentType
				Dim strURL As String = ""
				Dim strTitle As String = ""

				' URL and title are read once per web and reused for every row.
				strURL = objCurrentWeb.Url
				strTitle = objCurrentWeb.Title

				For Each currentContentType In contentTypes
					If objReportManager.IsCancelRequested(objReportManager.JobID) Then
						Exit Sub
					End If
					' The group is lowercased before comparing, so "_Hidden" or "_HIDDEN" are
					' skipped as well.
					If Not currentContentType.Group.ToLower() = "_hidden" Then
						' Rows repeat all content type values and differ only in
						' Column_References; for example, a content type with three fields writes
						' three rows, and one with no fields writes none.
						For Each f As SPField In currentContentType.Fields
							If objReportManager.IsCancelRequested(objReportManager.JobID) Then
								Exit Sub
							End If
							Dim drContentTypeRow As DataRow = dtContentTypesInfo.NewRow()

							drContentTypeRow("Web_URL") = strURL
							drContentTypeRow("Web_Title") = strTitle
							drContentTypeRow("Content_Type") = currentContentType.Name
							drContentTypeRow("Description") = currentContentType.Description
							drContentTypeRow("Group") = currentContentType.Group.ToString()
							drContentTypeRow("Document_Template") = currentContentType.DocumentTemplate
							drContentTypeRow("Document_Template_URL") = currentContentType.DocumentTemplateUrl
							drContentTypeRow("Read_Only") = currentContentType.ReadOnly
							drContentTypeRow("Column_References") = f.Title
							drContentTypeRow("Version") = currentContentType.Version
							drContentTypeRow("JobID") = objReportManager.JobID

							dtContentTypesInfo.Rows.Add(drContentTypeRow)
							' Update sends only this Added row, then Clear empties the table for
							' the next field.
							sdaContentTypesInfo.Update(dtContentTypesInfo)
							dtContentTypesInfo.Rows.Clear()
							If drContentTypeRow IsNot Nothing Then
								drContentTypeRow = Nothing
							End If
						Next
					End If
				Next

			End If

		Catch ex As System.Exception
			' Discards a row whose insert failed so a later Update does not send it again; any
			' exception also ends the remaining loops for this web.
			dtContentTypesInfo.Rows.Clear()
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteContentTypesDataCollector", "WriteSiteContentTypesInfoIntoDB()", objCurrentWeb.Url, ex.Message)
			objReportManager._reportLogWriter.WriteToLog(objReportManager.JobID.ToString(), objReportManager.Url, System.String.Empty, ex.Message)
		End Try

	End Sub
End Class
