' Records check-out audit events of one list into the ReportAuditCheckedOutItems table. The
' constructor loads that table's schema into a DataTable and derives an insert command.
' CollectReportData passes the web, the list and the CheckOut event type to the inherited
' EnumerateAuditData, and the overridden GetReportAuditQuery narrows a site-collection audit query
' to that event, the list and the job's date range. ProcessAuditItem turns each entry located
' under the list's root folder into one row, resolves a display name by item type, and inserts
' that row at once. Each method checks the job's cancel flag first and logs failures instead of
' throwing.
Imports Microsoft.SharePoint
Imports System.Data
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Win.ManagementLibrary
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports Pelvera.Win.ADManagementLibrary
Imports System.Xml

Public Class AuditCheckedOutItemsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

#Region "Members"
    ''' <summary>
    ''' Job context shared by every method: connection string, job ID, URL, cancel flag and the
    ''' report log writer.
    ''' </summary>
    Private _manager As IReportManager
    ''' <summary>
    ''' After the constructor's Fill this holds the table's existing rows in the Unchanged state,
    ''' which Update does not write back; ProcessAuditItem clears it after each save, so only the
    ''' new row is ever pending.
    ''' </summary>
    Private dtAuditCheckedOutItems As DataTable = New DataTable
    ''' <summary>
    ''' Only the insert command is configured, so Update can persist Added rows alone.
    ''' </summary>
    Private dataAdapter As SqlDataAdapter = New SqlDataAdapter
    Private sqlConnection As SqlConnection
    ''' <summary>
    ''' Supplies the job's date range and the name and user lookups used while building rows.
    ''' </summary>
    Dim objCommonFunctions As CommonFunctions = Nothing
#End Region ' Members

#Region "Constructors"

    ''' <summary>
    ''' Sets the job category to "List" and prepares the adapter; Fill runs outside any Try, so a
    ''' missing table or an unreachable database makes construction throw.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        sqlConnection = New SqlConnection(_manager.ConnectionString)
        objCommonFunctions = New CommonFunctions(manager)
        dtAuditCheckedOutItems = New DataTable
        dataAdapter = New SqlDataAdapter("Select * from ReportAuditCheckedOutItems", _manager.ConnectionString)
        Dim _sqlCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(dataAdapter)
        ' The builder derives the INSERT from the SELECT * metadata, so the DataTable columns
        ' match the table's columns by name.
        dataAdapter.InsertCommand = _sqlCommandBuilder.GetInsertCommand()
        ' Fill gives the DataTable the column schema that NewRow relies on for the named columns
        ' set in ProcessAuditItem.
        dataAdapter.Fill(dtAuditCheckedOutItems)
    End Sub

#End Region ' Constructors

#Region "Functions"

    ''' <summary>
    ''' Collect checked out items information from Site's List
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' A cancelled job returns before any audit data is read.
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If
            ' This event type is what limits the report to check-outs.
            Dim auditEvent As SPAuditEventType = SPAuditEventType.CheckOut
            EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            ' Errors go to both the job's report log and the shared error log and are not
            ' rethrown.
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCheckedOutItemsDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing when the job is cancelled or when building the query throws, so a caller
    ''' gets no query rather than an exception.
    ''' </summary>
    Public Overrides Function GetReportAuditQuery(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEvent As SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim startDate As DateTime
        Dim endDate As DateTime
        Dim query As SPAuditQuery = Nothing
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return query
            ' Step 1: Find the start and end dates
            objCommonFunctions.FindStartAndEndDate(_manager, startDate, endDate)

            ' Step 2: Create an AuditQuery object
            query = New SPAuditQuery(web.Site)

            If Not query Is Nothing Then
                ' Narrows the site-collection query to one event type, to entries of this list
                ' only, and to the start and end dates FindStartAndEndDate computed for the job.
                query.AddEventRestriction(auditEvent)
                query.RestrictToList(list)
                ' Update Stop events by date
                query.SetRangeStart(startDate)
                query.SetRangeEnd(endDate)
            End If
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCheckedOutItemsDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return query
    End Function

    ''' <summary>
    ''' Returns True both when a row was saved and when the entry was skipped for lying outside the
    ''' list; False means cancellation or an exception.
    ''' </summary>
    Public Overrides Function ProcessAuditItem(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEntry As SPAuditEntry) As Boolean

        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return False
            ' A leading slash is prepended so the location can be compared with the
            ' server-relative root folder URL and passed to MakeFullUrl.
            Dim docLocation As String = String.Concat("/", auditEntry.DocLocation)
            ' Local time of the event, used below to match List entries against the getItemName
            ' table.
            Dim CheckedOutDate As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            Dim users As Microsoft.SharePoint.SPUserCollection = web.SiteUsers
            ' The trailing slash stops prefix matches on a sibling list: root /Docs matches
            ' /Docs/a.txt but not /DocsOld/a.txt; case is ignored.
            If docLocation.StartsWith(String.Concat(list.RootFolder.ServerRelativeUrl, "/"), StringComparison.InvariantCultureIgnoreCase) Then

                Dim rowCheckOutItems As DataRow = dtAuditCheckedOutItems.NewRow
                Dim itemID As Guid = auditEntry.ItemId
                Dim itemName As String = ""
                Dim dt1 As DataTable = Nothing
                ' getItemName yields a DataTable that is searched below by its Occurred column for
                ' List entries and by its GUID column when the name is still NA; its ItemName
                ' column supplies the name.
                dt1 = objCommonFunctions.getItemName(web, list)
                rowCheckOutItems("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                rowCheckOutItems("Performed_By") = CommonFunctions.GetUserByID(users, auditEntry.UserId)
                rowCheckOutItems("Item_URL") = web.Site.MakeFullUrl(docLocation)
                rowCheckOutItems("JobID") = _manager.JobID
                ' itemName mirrors Item_Name so later steps can tell a failed lookup ("NA") from
                ' one not yet attempted (empty).
                Select Case auditEntry.ItemType
                    Case SPAuditItemType.Document
                        rowCheckOutItems("Item_Type") = "Document"
                        ' A missing item, or one whose UniqueId differs from the entry's ItemId,
                        ' marks the name NA, which triggers the GUID lookup after the Select.
                        Dim item As SPListItem = FindItemByUniqueId(list, itemID)
                        If Not item Is Nothing Then
                            If itemID.ToString() = item.UniqueId.ToString() Then
                                rowCheckOutItems("Item_Name") = item.Name
                                itemName = item.Name
                            Else
                                rowCheckOutItems("Item_Name") = "NA"
                                itemName = "NA"
                            End If
                        Else
                            rowCheckOutItems("Item_Name") = "NA"
                            itemName = "NA"
                        End If
                    Case SPAuditItemType.Folder
                        rowCheckOutItems("Item_Type") = "Folder"
                        Dim folder As SPFolder = web.GetFolder(itemID)
                        If Not folder Is Nothing Then
                            If folder.UniqueId.ToString() = itemID.ToString() Then
                                rowCheckOutItems("Item_Name") = folder.Name
                                itemName = folder.Name
                            Else
                                rowCheckOutItems("Item_Name") = "NA"
                                itemName = "NA"
                            End If
                        Else
                            rowCheckOutItems("Item_Name") = "NA"
                            itemName = "NA"
                        End If
                    Case SPAuditItemType.List
                        rowCheckOutItems("Item_Type") = "List"
                        Dim rowsItemName() As DataRow
                        ' CheckedOutDate.ToString() uses the current culture's format, so a stored
                        ' Occurred value matches only if it was written as the same text.
                        rowsItemName = dt1.Select(String.Concat("Occurred='", CheckedOutDate.ToString(), "'"))
                        If Not rowsItemName Is Nothing And rowsItemName.Length > 0 Then
                            Dim row As DataRow = rowsItemName(0)

                            rowCheckOutItems("Item_Name") = row("ItemName")

                            itemName = CStr(row("ItemName"))
                        End If
                        ' Falls back to the list title when no row matched the event time.
                        If itemName = "" Then
                            rowCheckOutItems("Item_Name") = list.Title
                            itemName = list.Title
                        End If
                    Case SPAuditItemType.ListItem
                        rowCheckOutItems("Item_Type") = "ListItem"
                        Dim listItem As SPListItem = FindItemByUniqueId(list, itemID)
                        If Not listItem Is Nothing Then
                            If itemID.ToString() = listItem.UniqueId.ToString() Then
                                rowCheckOutItems("Item_Name") = listItem.Name
                                itemName = listItem.Name
                            Else
                                rowCheckOutItems("Item_Name") = "NA"
                                itemName = "NA"
                            End If
                        Else
                            rowCheckOutItems("Item_Name") = "NA"
                            itemName = "NA"
                        End If
                    ' The placeholder name is replaced by the title of the root web opened from
                    ' SiteId; the Using blocks dispose both objects opened here, and an exception
                    ' while opening them reaches the outer Catch, so no row is saved.
                    Case SPAuditItemType.Site
                        rowCheckOutItems("Item_Type") = "Site"
                        rowCheckOutItems("Item_Name") = "siteCollection"
                        Dim siteID As Guid = auditEntry.SiteId
                        Using spsite As SPSite = New SPSite(siteID)
                            Using site As SPWeb = spsite.OpenWeb()
                                rowCheckOutItems("Item_Name") = site.Title
                            End Using
                        End Using
                    ' Named the same way as Site entries, from the root web of the site collection
                    ' in SiteId.
                    Case SPAuditItemType.Web
                        rowCheckOutItems("Item_Type") = "Web"
                        rowCheckOutItems("Item_Name") = "WebSite"
                        Dim siteID As Guid = auditEntry.SiteId
                        Using spsite As SPSite = New SPSite(siteID)
                            Using site As SPWeb = spsite.OpenWeb()
                                rowCheckOutItems("Item_Name") = site.Title
                            End Using
                        End Using
                End Select
                ' Second chance for Document, Folder and ListItem entries: the entry's GUID is
                ' looked up in the getItemName table, and NA is saved if no row matches.
                If itemName = "NA" Then
                    Dim rowsItemName() As DataRow
                    rowsItemName = dt1.Select(String.Concat("GUID='", auditEntry.ItemId.ToString(), "'"))
                    If Not rowsItemName Is Nothing And rowsItemName.Length > 0 Then
                        Dim row As DataRow = rowsItemName(0)

                        rowCheckOutItems("Item_Name") = row("ItemName")

                        itemName = CStr(row("ItemName"))
                    End If
                End If
                If Not rowCheckOutItems Is Nothing Then
                    dtAuditCheckedOutItems.Rows.Add(rowCheckOutItems)
                End If
                If Not dtAuditCheckedOutItems Is Nothing Then
                    Try
                        ' Each entry is inserted by its own Update call; the Finally clears the
                        ' buffer even when the insert fails, so a failed row is not retried with
                        ' the next entry.
                        dataAdapter.Update(dtAuditCheckedOutItems)
                    Finally
                        dtAuditCheckedOutItems.Rows.Clear()
                    End Try
                End If
            End If
            Return True
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCheckedOutItemsDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function

#End Region ' Functions

End Class
