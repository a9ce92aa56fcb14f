' Records restored (undeleted) items from a SharePoint list's audit log into the
' ReportAuditRestoredItems SQL table, one row per matching audit entry. The constructor loads that
' table through a SqlDataAdapter with a generated insert command, and CollectReportData starts the
' base class's audit enumeration for the Undelete event. GetReportAuditQuery builds a site-scoped
' audit query limited to the list and the report's date range. It also fills dt with item names
' from CommonFunctions.getItemName, so it must run before ProcessAuditItem looks names up.
' ProcessAuditItem works out the item's type and name, inserts one row and then clears the table
' again.
Imports System.Data
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Xml

Public Class AuditRestoredItemsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

#Region "Private variables"
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Holds the report table's schema and at most the row being written, because ProcessAuditItem
    ''' clears it after each Update.
    ''' </summary>
    Private resultDataTable As DataTable = New DataTable
    Private DataAdapt As SqlDataAdapter = New SqlDataAdapter()
    Private connection As SqlConnection
    Private objCommonFunctions As CommonFunctions = New CommonFunctions
    ''' <summary>
    ''' Item names with Occurred and GUID columns, set by GetReportAuditQuery and read by
    ''' ProcessAuditItem; it stays Nothing until a query has been built.
    ''' </summary>
    Private dt As DataTable
#End Region

    Public Sub New(ByVal manager As IReportManager)


        _reportManager = manager
        _reportManager.Category = "List"
        connection = New SqlConnection(_reportManager.ConnectionString)
        resultDataTable = New DataTable

        ' Fill gives resultDataTable the table's columns; any rows it loads are Unchanged, so
        ' Update does not insert them again.
        DataAdapt = New SqlDataAdapter("Select * from ReportAuditRestoredItems", _reportManager.ConnectionString)
        ' The command builder derives the INSERT from the SELECT's columns, which is the only
        ' command Update needs because rows are only ever added.
        Dim comm As SqlCommandBuilder = New SqlCommandBuilder(DataAdapt)
        DataAdapt.InsertCommand = comm.GetInsertCommand()
        DataAdapt.Fill(resultDataTable)
    End Sub

    Public Overloads Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If
            Dim auditEvent As SPAuditEventType = SPAuditEventType.Undelete
            ' Undelete limits the enumeration to restore events; any error is written to both the
            ' job's report log and the service error log and is not rethrown.
            MyBase.EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditRestoredItemsDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
        End Try

    End Sub

    Public Overrides Function GetReportAuditQuery(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEvent As SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim starts, ends As Date
        Dim query As Microsoft.SharePoint.SPAuditQuery = Nothing
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                ' A cancelled job gets Nothing instead of a query.
                Return query
            End If

            objCommonFunctions.FindStartAndEndDate(_reportManager, starts, ends)

            query = New Microsoft.SharePoint.SPAuditQuery(web.Site)

            If query IsNot Nothing Then
                query.AddEventRestriction(auditEvent)
                ' Unlike the search collector, entries are limited to the given list as well as to
                ' the event and the date range.
                query.RestrictToList(list)
                query.SetRangeStart(starts)
                query.SetRangeEnd(ends)
            End If
            ' dt is refreshed for each list here; the List branch of ProcessAuditItem matches its
            ' rows by Occurred and the NA fallback matches them by GUID.
            dt = objCommonFunctions.getItemName(web, list)
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditRestoredItemsDataCollector", "GetReportAuditQuery()", New String() {web.Url, ex.Message})
        End Try
        Return query
    End Function

    Public Overrides Function ProcessAuditItem(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntry As Microsoft.SharePoint.SPAuditEntry) As Boolean
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return False
            End If

            ' DocLocation is prefixed with "/" so it can be compared with the server-relative root
            ' folder URL; for example "sites/hr/Docs/a.docx" becomes "/sites/hr/Docs/a.docx",
            ' which starts with "/sites/hr/Docs/".
            Dim docLoc As String = "/" & auditEntry.DocLocation
            Dim siteUserCollection As SPUserCollection = web.SiteUsers
            Dim performedBy As String
            Dim item_name As String = ""

            ' The event's local time; the List branch uses its string form to find the name in dt.
            Dim modify_date As Date = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            ' The trailing "/" keeps a sibling such as "/sites/hr/Docs2/x" from matching
            ' "/sites/hr/Docs"; entries outside the list's folder write nothing but still return
            ' True.
            If docLoc.StartsWith(list.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) Then

                Dim rRows As DataRow = resultDataTable.NewRow()
                rRows("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                'IRM coversion of date from UTC to localtime
                rRows("Performed_By") = CommonFunctions.GetUserByID(siteUserCollection, auditEntry.UserId)
                ' Item_URL is the absolute URL built from the prefixed server-relative path.
                rRows("Item_URL") = web.Site.MakeFullUrl(docLoc)
                rRows("JobID") = _reportManager.JobID
                Dim itemGUID As Guid = auditEntry.ItemId

                ' Each branch sets Item_Type and Item_Name, and item_name mirrors the name so the
                ' GUID fallback below can tell whether it is NA.
                Select Case auditEntry.ItemType
                    Case SPAuditItemType.Document
                        rRows("Item_Type") = "Document"
                        ' The name is used only if the found item's UniqueId equals the audit
                        ' ItemId; a mismatch or a missing item gives NA.
                        Dim documentItem As SPListItem = FindItemByUniqueId(list, itemGUID)
                        If documentItem IsNot Nothing Then
                            If itemGUID.ToString() = documentItem.UniqueId.ToString() Then
                                rRows("Item_Name") = documentItem.Name
                                item_name = documentItem.Name
                            Else
                                rRows("Item_Name") = "NA"
                                item_name = "NA"
                            End If
                        Else
                            rRows("Item_Name") = "NA"
                            item_name = "NA"
                        End If

                    Case SPAuditItemType.Folder
                        rRows("Item_Type") = "Folder"
                        ' Same rule as for documents, using the folder looked up by its GUID in
                        ' this web.
                        Dim folderItem As SPFolder = web.GetFolder(itemGUID)
                        If folderItem IsNot Nothing Then
                            If folderItem.UniqueId.ToString() = itemGUID.ToString() Then
                                rRows("Item_Name") = folderItem.Name
                                item_name = folderItem.Name
                            Else
                                rRows("Item_Name") = "NA"
                                item_name = "NA"
                            End If
                        Else
                            rRows("Item_Name") = "NA"
                            item_name = "NA"
                        End If

                    Case SPAuditItemType.List
                        rRows("Item_Type") = "List"
                        ' Matches dt rows whose Occurred equals the event's local time in its
                        ' default string form; the first match wins, and with no match the list
                        ' title is used.
                        Dim arrUpdate As DataRow() = dt.[Select]("Occurred='" & modify_date.ToString() & "'")
                        If arrUpdate IsNot Nothing And arrUpdate.Length > 0 Then
                            Dim drowUpdate As DataRow = arrUpdate(0)
                            rRows("Item_Name") = drowUpdate("ItemName")
                            item_name = drowUpdate("ItemName")
                        End If
                        If item_name = "" Then
                            rRows("Item_Name") = list.Title
                            item_name = list.Title
                        End If

                    Case SPAuditItemType.ListItem
                        rRows("Item_Type") = "ListItem"

                        Dim ListItemObject As SPListItem = FindItemByUniqueId(list, itemGUID)
                        If ListItemObject IsNot Nothing Then
                            If itemGUID.ToString() = ListItemObject.UniqueId.ToString() Then
                                rRows("Item_Name") = ListItemObject.Name
                                item_name = ListItemObject.Name
                            Else
                                rRows("Item_Name") = "NA"
                                item_name = "NA"
                            End If
                        Else
                            rRows("Item_Name") = "NA"
                            item_name = "NA"
                        End If

                    Case SPAuditItemType.Site
                        rRows("Item_Type") = "Site"
                        ' The placeholder is replaced by the title below; if opening the site
                        ' fails, the exception ends the method and no row is stored.
                        rRows("Item_Name") = "siteCollection"

                        Dim itemid As Guid = auditEntry.SiteId
                        ' The site collection is opened from the entry's SiteId, and the Using
                        ' blocks dispose it together with its web.
                        Using siteColl As SPSite = New SPSite(itemid)
                            Using siteWeb As SPWeb = siteColl.OpenWeb()
                                rRows("Item_Name") = siteWeb.Title
                            End Using
                        End Using

                    Case SPAuditItemType.Web
                        rRows("Item_Type") = "Web"
                        rRows("Item_Name") = "WebSite"
                        ' The title comes from the web given by auditEntry.ItemId, opened
                        ' within the site collection given by SiteId.
                        Dim itemid As Guid = auditEntry.SiteId
                        Using siteColl As SPSite = New SPSite(itemid)
                            Using siteWeb As SPWeb = siteColl.OpenWeb(auditEntry.ItemId)
                                rRows("Item_Name") = siteWeb.Title
                            End Using
                        End Using

                End Select

                ' A last try for Document, Folder and ListItem entries left as NA: the first dt
                ' row with the same GUID supplies the name. The Site and Web branches never set
                ' item_name, so they skip this.
                If item_name = "NA" Then
                    Dim arrUpdate As DataRow() = dt.[Select]("GUID='" & auditEntry.ItemId.ToString() & "'")
                    If arrUpdate IsNot Nothing And arrUpdate.Length > 0 Then
                        Dim drowUpdate As DataRow = arrUpdate(0)
                        rRows("Item_Name") = drowUpdate("ItemName")
                        item_name = drowUpdate("ItemName")
                    End If
                End If
                If rRows IsNot Nothing Then
                    resultDataTable.Rows.Add(rRows)
                End If
                If resultDataTable IsNot Nothing Then
                    Try
                        ' Each audit entry is inserted on its own, and clearing in Finally empties
                        ' the table even when the insert fails. Clear detaches rows instead of
                        ' marking them deleted, so later Updates send no deletes.
                        DataAdapt.Update(resultDataTable)
                    Finally
                        resultDataTable.Rows.Clear()
                    End Try
                End If
            End If
            ' True means the entry was handled, whether or not it produced a row; False comes from
            ' a cancel or a caught error.
            Return True
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditRestoredItemsDataCollector", "ProcessAuditItem()", New String() {web.Url, ex.Message})
        End Try
        Return False
    End Function
End Class
