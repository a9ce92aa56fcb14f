' Writes a site collection inventory from its root web: one database row for each member of each
' site group, each repeating site-wide figures such as the counts of subwebs, lists, groups and
' visible content types and a cumulative size. CollectReportData passes the web to
' WriteSiteCollectionInventoryIntoDB, which does nothing for a web that has a parent, computes the
' shared figures once, then loops over groups and members, saving and clearing one row at a time
' through the adapter prepared in the constructor. A group without users still gets one row with
' an empty member.
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint
Imports System.Data.SqlClient

''' <summary>
''' Collect Site Collection Inventory Report in .Net 3.0 and greater
''' </summary>
''' <remarks></remarks>
Public Class SiteCollectionInventoryDataCollector
	Implements ICollectReport
	Private _reportMgr As IReportManager
	Private _dtListItemInventory As New DataTable()
	Private _daListItemInventory As New SqlDataAdapter()
	Private _conn As SqlConnection
	Private objCommonFunctions As New CommonFunctions()
       ''' <summary>
       ''' Constructor
       ''' </summary>
       ''' <param name="manager"></param>
       ''' <remarks></remarks>
	Public Sub New(ByVal manager As IReportManager)

		_reportMgr = manager
		_reportMgr.Category = "Site"
		_conn = New SqlConnection(_reportMgr.ConnectionString)
		_dtListItemInventory = New DataTable()

		' SELECT * lets Fill supply the ReportSiteCollectionInventory columns the rows are filled
		' by name, and the generated INSERT is what each Update runs for the new row.
		_daListItemInventory = New SqlDataAdapter("Select * from ReportSiteCollectionInventory", _reportMgr.ConnectionString)
		Dim listItemInventoryCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(_daListItemInventory)
		_daListItemInventory.InsertCommand = listItemInventoryCommandBuilder.GetInsertCommand()
		_daListItemInventory.Fill(_dtListItemInventory)
	End Sub


	Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
		Try
			WriteSiteCollectionInventoryIntoDB(web)

		Catch ex As Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionInventoryDataCollector", "CollectReportData()", web.Url, ex.Message)
			_reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
		End Try
	End Sub

	Private Sub WriteSiteCollectionInventoryIntoDB(ByVal SPWeb As Microsoft.SharePoint.SPWeb)
		Try

			' A web with no parent is the root of its site collection; any subweb passed in
			' returns without writing.
			If ((SPWeb.ParentWeb Is Nothing)) Then
				' Only process the Root Web information
				If _reportMgr.IsCancelRequested(_reportMgr.JobID) Then
					Exit Sub
				End If
				Dim contentTypesCount As Integer
				' Content types in the _Hidden group are left out of the count.
				For Each contttype As SPContentType In SPWeb.AvailableContentTypes
					If contttype.Group <> "_Hidden" Then
						contentTypesCount = contentTypesCount + 1
					End If
				Next
				Dim subWebsCount As Long = 0
				objCommonFunctions.GetSubWebsCount(SPWeb, subWebsCount)
				' The count filled in by GetSubWebsCount is lowered by one when positive, so 4
				' becomes 3 while 0 stays 0.
				If subWebsCount > 0 Then
					subWebsCount = subWebsCount - 1
				End If

				Dim tmpStr As String = String.Empty
				Dim SPGroupsCollection As List(Of SPGroup) = New List(Of SPGroup)()
				Dim usersAccessType As New Dictionary(Of String, List(Of String))()

				Dim sizeInMB As New Decimal()
				sizeInMB = objCommonFunctions.GetWebSizeFromContentDatabase(SPWeb, False)
				Dim totalCumulativeSize As Double = 0
				' Subweb sizes are added only when the root's size is positive; a root size of 0
				' leaves the total at 0. Example: 10.123 for the root plus 2.456 for one subweb
				' gives 12.579, rounded to 12.58.
				If sizeInMB > 0 Then
					Dim cumulativeSizeInMB As Decimal = sizeInMB
					Dim subWebCol As SPWebCollection = SPWeb.GetSubwebsForCurrentUser()
					For Each iSubWeb As SPWeb In subWebCol
						sizeInMB = New Decimal()
						sizeInMB = objCommonFunctions.GetWebSizeFromContentDatabase(iSubWeb, False)
						cumulativeSizeInMB = cumulativeSizeInMB + sizeInMB
						' Each subweb from the collection is disposed once its size has been read.
						iSubWeb.Dispose()
					Next
					If cumulativeSizeInMB > 0 Then
						cumulativeSizeInMB = Math.Round(cumulativeSizeInMB, 2)
					End If
					totalCumulativeSize = Convert.ToDouble(cumulativeSizeInMB)
				End If

				' Groups are copied into a list, skipping any already in it, and a failure on one
				' group is logged without stopping the others.
				For Each SPGroup As SPGroup In SPWeb.SiteGroups
					Try
						If (Not SPGroupsCollection.Contains(SPGroup)) Then
							SPGroupsCollection.Add(SPGroup)
						End If
					Catch ex As Exception
						ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionInventoryDataCollector", "WriteSiteCollectionInventoryIntoDB()-Group", SPWeb.Url, ex.Message)
						_reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
					End Try
				Next

				For Each siteGroup As SPGroup In SPGroupsCollection
					' Cancellation is checked per group and per member; rows already saved stay in
					' the database.
					If (_reportMgr.IsCancelRequested(_reportMgr.JobID)) Then
						Exit Sub
					End If
					Dim GroupMembers As New List(Of String)()
					For Each groupmember As SPUser In siteGroup.Users
						Dim nname As String = groupmember.Name
						' Names holding any of these four prefixes keep only the text after the
						' first '|'; other names pass through unchanged.
						If nname.Contains("i:0#.w|") OrElse nname.Contains("c:0(.s|") OrElse nname.Contains("i:0#.f|") OrElse nname.Contains("c:0!.s|") Then
							nname = nname.Substring((nname.IndexOf("|") + 1))
						End If
						GroupMembers.Add(nname)
					Next

					' A group with three users yields three rows; one with none yields a single
					' row with an empty GroupMembers, so the group still appears.
					If GroupMembers.Count <> 0 Then
						For Each grpMember As String In GroupMembers
							If (_reportMgr.IsCancelRequested(_reportMgr.JobID)) Then
								Exit Sub
							End If
							Dim dataRow As DataRow = Nothing
							dataRow = _dtListItemInventory.NewRow()
							dataRow("JobID") = _reportMgr.JobID
							dataRow("SiteTitle") = SPWeb.Title
							dataRow("SiteURL") = SPWeb.Url
							dataRow("CreatedDate") = SPWeb.Created
							dataRow("ModifiedDate") = SPWeb.LastItemModifiedDate
							dataRow("Description") = SPWeb.Description
							dataRow("Numberofsubwebs") = subWebsCount
							dataRow("CumulativesizeInMB") = totalCumulativeSize.ToString()
							dataRow("Numberofgroups") = SPWeb.SiteGroups.Count
							dataRow("GroupName") = siteGroup.LoginName
							dataRow("UIversion") = SPWeb.UIVersion
							dataRow("GroupMembers") = grpMember

							dataRow("Numberoflists") = SPWeb.Lists.Count
							dataRow("NumberofContenttypes") = contentTypesCount
							' Add the row into the data table
							_dtListItemInventory.Rows.Add(dataRow)
							' Inserting and clearing per row keeps one pending row; if an Update
							' fails, the outer Catch clears the table and ends the method, so
							' later members and groups are skipped.
							_daListItemInventory.Update(_dtListItemInventory)
							_dtListItemInventory.Rows.Clear()
						Next

					Else
						Dim dataRow As DataRow = Nothing
						dataRow = _dtListItemInventory.NewRow()
						dataRow("JobID") = _reportMgr.JobID
						dataRow("SiteTitle") = SPWeb.Title
						dataRow("SiteURL") = SPWeb.Url
						dataRow("CreatedDate") = SPWeb.Created
						dataRow("ModifiedDate") = SPWeb.LastItemModifiedDate
						dataRow("Description") = SPWeb.Description
						dataRow("Numberofsubwebs") = subWebsCount
						dataRow("CumulativesizeInMB") = totalCumulativeSize.ToString()
						dataRow("Numberofgroups") = SPWeb.SiteGroups.Count
						dataRow("GroupName") = siteGroup.LoginName
						dataRow("UIversion") = SPWeb.UIVersion
						dataRow("GroupMembers") = ""
						dataRow("Numberoflists") = SPWeb.Lists.Count
						dataRow("NumberofContenttypes") = contentTypesCount
						' Add the row into the data table
						_dtListItemInventory.Rows.Add(dataRow)
						_daListItemInventory.Update(_dtListItemInventory)
						_dtListItemInventory.Rows.Clear()
					End If
				Next
			End If
		Catch ex As Exception
			_dtListItemInventory.Rows.Clear()
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionInventoryDataCollector", "WriteSiteCollectionInventoryIntoDB()", SPWeb.Url, ex.Message)
			_reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
		End Try
	End Sub
End Class
