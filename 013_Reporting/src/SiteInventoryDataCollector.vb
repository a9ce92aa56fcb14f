' Writes a site inventory for one web: one database row for each permission level held by each
' principal in the web's role assignments, every row repeating the web's title, URL, dates,
' description and counts of columns, subwebs, lists, groups and content types. CollectReportData
' passes the web to WriteSiteInventoryIntoDB, which checks for cancellation once and then saves
' and clears one row at a time through the adapter prepared in the constructor. Failures are
' logged and skipped at the row and role assignment level.
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint
Imports System.Collections.Generic
Imports System.Data.SqlClient

''' <summary>
''' Collect Site Inventory Report in .Net 3.0 and greater
''' </summary>
''' <remarks></remarks>
Public Class SiteInventoryDataCollector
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

		' Fill on SELECT * supplies the ReportSiteInventory columns named below, and the builder's
		' INSERT is what Update runs for each added row.
		_daListItemInventory = New SqlDataAdapter("Select * from ReportSiteInventory", _reportMgr.ConnectionString)
		Dim listItemInventoryCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(_daListItemInventory)
		_daListItemInventory.InsertCommand = listItemInventoryCommandBuilder.GetInsertCommand()
		_daListItemInventory.Fill(_dtListItemInventory)
	End Sub

	Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
		Try
			WriteSiteInventoryIntoDB(web)

		Catch ex As Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteInventoryDataCollector", "CollectReportData()", web.Url, ex.Message)
			_reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
		End Try
	End Sub


	''' <summary>
	''' Unlike the site collection collector, there is no root check here, so any web passed in is
	''' reported.
	''' </summary>
	Private Sub WriteSiteInventoryIntoDB(ByVal SPWeb As Microsoft.SharePoint.SPWeb)
		Dim web As String = ""

           Try
               ' Cancellation is checked only here, before the loops, so a cancel during the loops
               ' does not stop them.
               If (_reportMgr.IsCancelRequested(_reportMgr.JobID)) Then
                   Exit Sub
               End If

               Dim roleAsgmts As SPRoleAssignmentCollection = SPWeb.RoleAssignments
               Dim rolesLIst As New List(Of String)()
               Dim levels As New List(Of String)()
               Dim usersAccessType As New Dictionary(Of String, List(Of String))()

               ' A web with two assignments, one holding two levels, gives three rows; a web with
               ' no assignments writes nothing.
               For Each roleAsignment As SPRoleAssignment In roleAsgmts
                   Try

                       For Each roleDef As SPRoleDefinition In roleAsignment.RoleDefinitionBindings

                           Try

                               Dim dataRow As DataRow = Nothing
                               dataRow = _dtListItemInventory.NewRow()
                               dataRow("JobID") = _reportMgr.JobID
                               dataRow("SiteTitle") = SPWeb.Title
                               dataRow("SiteURL") = SPWeb.Url
                               dataRow("CreatedDate") = SPWeb.Created
                               dataRow("ModifiedDate") = SPWeb.LastItemModifiedDate
                               dataRow("Description") = SPWeb.Description
                               dataRow("Numberofcolumns") = SPWeb.AvailableFields.Count

                               ' Webs.Count counts only direct subwebs, and it is stored as text,
                               ' unlike the numeric counts beside it.
                               dataRow("Numberofsubwebs") = SPWeb.Webs.Count.ToString()
                               dataRow("Numberoflists") = SPWeb.Lists.Count

                               dataRow("Numberofgroups") = SPWeb.SiteGroups.Count
                               dataRow("NumberofContenttypes") = SPWeb.ContentTypes.Count
                               ' This depends on the web alone, so every row for the web carries
                               ' the same value.
                               If SPWeb.HasUniqueRoleAssignments Then
                                   dataRow("PermissionType") = "Unique"
                               Else
                                   dataRow("PermissionType") = "Inherited"
                               End If
                               dataRow("PermissionLevels") = roleDef.Name
                               dataRow("GroupsOrUsers") = roleAsignment.Member.Name
                               dataRow("DisplayName") = roleAsignment.Member.Name
                               ' Add the row into the data table
                               _dtListItemInventory.Rows.Add(dataRow)
                               ' Inserting and clearing per row keeps one pending row; the Catch
                               ' below also clears, so a failed row is dropped and not resent with
                               ' the next.
                               _daListItemInventory.Update(_dtListItemInventory)
                               _dtListItemInventory.Rows.Clear()

                           Catch ex As Exception
                               _dtListItemInventory.Rows.Clear()
                               ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteInventoryDataCollector", "WriteSiteInventoryIntoDB()- Adding site details to Database", ex.Message & vbTab & web)
                               _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)

                           End Try
                       Next
                   Catch ex As Exception
                       ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteInventoryDataCollector", "WriteSiteInventoryIntoDB()- Adding site details to Database-1", ex.Message & vbTab & web)
                       _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)

                   End Try

               Next

           Catch ex As Exception
               ' Failures outside the per-assignment handlers, such as reading RoleAssignments,
               ' end the method after logging.
               ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteInventoryDataCollector", "WriteSiteInventoryIntoDB()", ex.Message & vbTab & SPWeb.Url)

               _reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
           End Try
	End Sub

End Class
