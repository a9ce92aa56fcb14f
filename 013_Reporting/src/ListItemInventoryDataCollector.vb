' Writes an inventory of the items in a SharePoint list, one database row for each permission
' level granted to each principal on an item, with its URL, title, author, editor, dates, folder,
' version, file type and, for libraries, size. CollectReportData passes the web and list to
' WriteListItemInventoryInfoIntoDB, which walks items, then role assignments, then their role
' definition bindings, saving each row through the adapter prepared in the constructor. Nested
' handlers log and skip at the row, assignment and item level, so one bad entry does not stop the
' rest of the list.
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint
Imports System.Collections.Generic
Imports System.Data.SqlClient

''' <summary>
''' Collect Listing Item Inventory Report in .Net 3.0 and greater
''' </summary>
''' <remarks></remarks>
Public Class ListItemInventoryDataCollector
	Implements ICollectReport
	'Declare private variables
	Private _reportMgr As IReportManager
	Private _dtListItemInventory As New DataTable()
	Private _daListItemInventory As New SqlDataAdapter()
	Private _conn As SqlConnection
	Private objCommonFunctions As New CommonFunctions()
	Dim itemCount As Integer = 0
	Dim rowCount As Integer = 0
       ''' <summary>
       ''' Constructor
       ''' </summary>
       ''' <param name="manager"></param>
       ''' <remarks></remarks>
	Public Sub New(ByVal manager As IReportManager)

		_reportMgr = manager
		_reportMgr.Category = "List"
		_conn = New SqlConnection(_reportMgr.ConnectionString)
		_dtListItemInventory = New DataTable()

		' Fill on SELECT * gives the DataTable the ReportListItemInventory columns used by name
		' below, and the builder's INSERT is what Update uses for each new row.
		_daListItemInventory = New SqlDataAdapter("Select * from ReportListItemInventory", _reportMgr.ConnectionString)
		Dim listItemInventoryCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(_daListItemInventory)
		_daListItemInventory.InsertCommand = listItemInventoryCommandBuilder.GetInsertCommand()
		_daListItemInventory.Fill(_dtListItemInventory)
	End Sub

	Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
		Try
			WriteListItemInventoryInfoIntoDB(web, list)

		Catch ex As Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemInventoryDataCollector", "CollectReportData()", web.Url, ex.Message)
			_reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
		End Try
	End Sub

	Private Sub WriteListItemInventoryInfoIntoDB(ByVal SPWeb As Microsoft.SharePoint.SPWeb, ByVal SPList As Microsoft.SharePoint.SPList)
		Dim web As String = SPWeb.Url
		Dim DocURL As String = ""
		' Items is read before the Try, so a Nothing list or a failure fetching items reaches
		' CollectReportData's handler; a list with no items writes no rows.
		Dim SPListItemCollection As SPListItemCollection = SPList.Items
		Try

			If (_reportMgr.IsCancelRequested(_reportMgr.JobID)) Then
				Exit Sub
			End If
			If SPListItemCollection.Count <> 0 Then
				For Each SPListItem As SPListItem In SPListItemCollection
					Try
						' Cancellation is checked per item, so a cancel keeps rows already saved
						' and skips later items.
						If (_reportMgr.IsCancelRequested(_reportMgr.JobID)) Then
							Exit Sub
						End If

						Dim listItemTitle As String = ""
						Dim fileSize As String = ""
						Dim fileType As String = ""
						' Libraries take the URL and name from the item's file; other lists use
						' the item URL, with Title for files and Name for folders, leaving the
						' title empty for any other object type.
						If objCommonFunctions.IsLibrary(SPList) Then
							DocURL = SPWeb.Url & "/" & SPListItem.File.Url
							listItemTitle = SPListItem.Name
							If SPListItem.File.Exists Then
								' Size in MB to three places: 1572864 bytes / 1048576 = 1.5,
								' formatted as 1.500, then turned back into a number and a string
								' as 1.5. An item whose file does not exist keeps an empty size.
								fileSize = CStr(CDbl(Format(SPListItem.File.TotalLength / 1048576, "#.000")))
							End If
							If SPListItem("File_x0020_Type") IsNot Nothing AndAlso SPListItem("File_x0020_Type").ToString() <> "" Then
								fileType = SPListItem("File_x0020_Type").ToString()
							End If
						Else
							DocURL = SPWeb.Url & "/" & SPListItem.Url
							If SPListItem.FileSystemObjectType = SPFileSystemObjectType.File Then
								listItemTitle = SPListItem.Title
							ElseIf SPListItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
								listItemTitle = SPListItem.Name
							End If
						End If

						Dim usersAccessType As New Dictionary(Of String, List(Of String))()
						Dim rolesLIst As New List(Of String)()
						Dim levels As New List(Of String)()
						Dim tmpStr As String = String.Empty
						Dim strRoles As String = String.Empty

						Dim roleAsgmts As SPRoleAssignmentCollection = SPListItem.RoleAssignments
						' Rows come only from role assignments, so an item with none is not
						' written, while one principal holding two levels yields two rows for that
						' item.
						For Each roleAsignment As SPRoleAssignment In roleAsgmts

							Try

								For Each roleDef As SPRoleDefinition In roleAsignment.RoleDefinitionBindings
									' An error on one row is logged here and its row dropped, and
									' the loop goes on to the next permission level.
									Try
										Dim dataRow As DataRow = Nothing
										dataRow = _dtListItemInventory.NewRow()
										dataRow("JobID") = _reportMgr.JobID
										dataRow("ListName") = SPList.Title
										dataRow("ListItemURL") = DocURL
										dataRow("ListItemID") = SPListItem("ID").ToString()
										dataRow("ListItemTitle") = listItemTitle
										' The user field text is cut after its first '#': a value
										' like 5;#Name yields Name, and with no '#' InStr returns
										' 0, so Mid starts at 1 and keeps the whole text.
										dataRow("Author") = Mid(SPListItem("Author").ToString(), InStr(SPListItem("Author").ToString(), "#") + 1)
										dataRow("CreatedDate") = SPListItem("Created")
										dataRow("Editor") = Mid(SPListItem("Editor").ToString(), InStr(SPListItem("Editor").ToString(), "#") + 1)
										dataRow("ModifiedDate") = SPListItem("Modified")


										' This depends on the item alone, so every row for one
										' item carries the same value.
										If SPListItem.HasUniqueRoleAssignments Then
											dataRow("PermissionType") = "Unique"
										Else
											dataRow("PermissionType") = "Inherited"
										End If
										dataRow("PermissionLevels") = roleDef.Name
										dataRow("GroupsOrUsers") = roleAsignment.Member.LoginName
										dataRow("DisplayName") = roleAsignment.Member.Name

										dataRow("FileDirectory") = SPListItem("FileDirRef").ToString()
										dataRow("FileType") = fileType
										dataRow("Version") = SPListItem("_UIVersionString").ToString()
										' Only libraries get a size; for other lists the column is
										' left unset in the new row.
										If objCommonFunctions.IsLibrary(SPList) Then
											dataRow("FileSizeinMB") = fileSize

										End If


										' Add the row into the data table
										_dtListItemInventory.Rows.Add(dataRow)
										' Inserting and clearing per row keeps at most one pending
										' row, so earlier rows are not resent; the Catch below
										' also clears, so a failed row is dropped rather than
										' retried with the next.
										_daListItemInventory.Update(_dtListItemInventory)

										_dtListItemInventory.Rows.Clear()

									Catch ex As Exception
										_dtListItemInventory.Rows.Clear()
										ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemInventoryDataCollector", "WriteListItemInventoryInfoIntoDB()", DocURL, ex.Message)
										_reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
									End Try


								Next
							Catch ex As Exception
								ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemInventoryDataCollector", "WriteListItemInventoryInfoIntoDB()", DocURL, ex.Message)
								_reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
							End Try

						Next
						usersAccessType.Clear()
						rolesLIst.Clear()
					Catch ex As Exception
						ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemInventoryDataCollector", "WriteListItemInventoryInfoIntoDB()", SPWeb.Url, ex.Message)
						_reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
					End Try
				Next

				DocURL = ""
			End If
		Catch ex As Exception
			ErrorLog.ActiveErrorLogWriter.WriteToLog("ListItemInventoryDataCollector", "WriteListItemInventoryInfoIntoDB()", SPWeb.Url, ex.Message)
			_reportMgr._reportLogWriter.WriteToLog(_reportMgr.JobID.ToString(), _reportMgr.Url, "", ex.Message)
		End Try

	End Sub


End Class
