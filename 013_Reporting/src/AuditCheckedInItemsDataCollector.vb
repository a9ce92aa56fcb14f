' Records check-in audit events for one SharePoint list into the ReportAuditCheckedInItems SQL
' table. The constructor prepares a data adapter and an in-memory table shaped by that table's
' columns. CollectReportData hands the web and list to the inherited EnumerateAuditData, which
' calls back GetReportAuditQuery for the query and ProcessAuditItem once per audit entry. Each
' processed entry becomes one row that is inserted at once and then cleared from memory. A cancel
' request on the manager's job is checked at every entry point, and failures go to both the job's
' report log and the shared error log.
Imports System
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Publishing

Public Class AuditCheckedInItemsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

    Private _Manager As IReportManager
    Private dt As System.Data.DataTable = New Data.DataTable
    Private sqlDa As SqlDataAdapter = New SqlDataAdapter
    Private sqlConnection As SqlConnection
    Private objCommonFunctions As CommonFunctions = Nothing

    Public Sub New(ByVal manager As IReportManager)
        _Manager = manager
        _Manager.Category = "List"
        sqlConnection = New SqlConnection(_Manager.ConnectionString)
        objCommonFunctions = New CommonFunctions(manager)
        dt = New System.Data.DataTable
        ' The SELECT gives the command builder the schema it needs to derive the insert command,
        ' and Fill gives dt the matching columns so NewRow has every field set later; the rows
        ' Fill loads stay unchanged, so Update never resends them, and the first clear after an
        ' insert drops them.
        sqlDa = New SqlDataAdapter("Select * from ReportAuditCheckedInItems", _Manager.ConnectionString)
        Dim sqlBuilder As SqlCommandBuilder
        sqlBuilder = New SqlCommandBuilder(sqlDa)
        sqlDa.InsertCommand = sqlBuilder.GetInsertCommand
        sqlDa.Fill(dt)
    End Sub

    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _Manager.IsCancelRequested(_Manager.JobID) Then Return
            ' Only check-in events are requested; GetReportAuditQuery restricts the query to this
            ' event type.
            Dim DocumentsAuditEventId As SPAuditEventType = SPAuditEventType.CheckIn
            EnumerateAuditData(web, list, DocumentsAuditEventId)

        Catch ex As Exception
            ' Errors are logged rather than rethrown, so the exception never reaches the caller.
            _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, {"Web", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCheckedInItemsDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try
    End Sub

    Public Overrides Function GetReportAuditQuery(web As SPWeb, list As SPList, auditEvent As SPAuditEventType) As SPAuditQuery
        Dim startTime As DateTime
        Dim endTime As DateTime
        Dim auditQuery As SPAuditQuery = Nothing

        Try
            If _Manager.IsCancelRequested(_Manager.JobID) Then Return Nothing
            ' The reporting window's start and end are filled in by the shared helper from the
            ' manager and applied to the query below.
            objCommonFunctions.FindStartAndEndDate(_Manager, startTime, endTime)

            '-- Configure Audit Query.
            auditQuery = New SPAuditQuery(web.Site)

            If Not auditQuery Is Nothing Then

                '-- set audit event to be processed.
                auditQuery.AddEventRestriction(auditEvent)

                '-- restrict to the list.
                auditQuery.RestrictToList(list)

                '-- set start date to process.
                auditQuery.SetRangeStart(startTime)

                '-- set end date to process.
                auditQuery.SetRangeEnd(endTime)

            End If
        Catch ex As Exception
            ' On failure the returned query is Nothing or whatever part of it was configured
            ' before the exception.
            _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCheckedInItemsDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return auditQuery
    End Function

    Public Overrides Function ProcessAuditItem(web As SPWeb, list As SPList, auditEntry As SPAuditEntry) As Boolean
        Try
            ' Returning False on cancel makes EnumerateAuditData log each remaining entry as not
            ' processed.
            If _Manager.IsCancelRequested(_Manager.JobID) Then Return False
            Dim sLocation As String = "/" + auditEntry.DocLocation

            ' Audit times are in UTC; converting to the web's regional time zone gives the value
            ' stored in Occurred and the text matched against the lookup table for list entries.
            Dim checkedInDate As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            Dim usercol As SPUserCollection = web.SiteUsers

            ' Entries outside the list's root folder write no row but still return True. For
            ' example DocLocation sites/hr/Docs/a.docx becomes /sites/hr/Docs/a.docx, which starts
            ' with /sites/hr/Docs/; the trailing slash keeps /sites/hr/Docs2/b.docx from matching.
            If sLocation.StartsWith(list.RootFolder.ServerRelativeUrl + "/", StringComparison.InvariantCultureIgnoreCase) Then
                Dim dr As DataRow = dt.NewRow
                Dim itemGuid As Guid = auditEntry.ItemId
                Dim itemName As String = ""
                Dim itemTable As Data.DataTable = Nothing
                ' The shared helper's lookup table, with Occurred, GUID and ItemName columns,
                ' supplies fallback names when the item itself can no longer be read.
                itemTable = objCommonFunctions.getItemName(web, list)
                dr("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                dr("Performed_By") = CommonFunctions.GetUserByID(usercol, auditEntry.UserId)
                dr("Item_URL") = web.Site.MakeFullUrl(sLocation)
                dr("JobID") = _Manager.JobID
                ' Item types not handled below still produce a row, with Item_Type and Item_Name
                ' left unset.
                Select Case auditEntry.ItemType
                    Case SPAuditItemType.Document
                        dr("Item_Type") = "Document"
                        Dim file As SPListItem = FindItemByUniqueId(list, itemGuid)
                        If Not file Is Nothing Then
                            ' A found item whose UniqueId differs from the audit entry's id is
                            ' treated like a missing one and named NA.
                            If itemGuid.ToString = file.UniqueId.ToString Then
                                dr("Item_Name") = file.Name
                                itemName = file.Name
                            Else
                                dr("Item_Name") = "NA"
                                itemName = "NA"
                            End If
                        Else
                            dr("Item_Name") = "NA"
                            itemName = "NA"
                        End If
                    Case SPAuditItemType.Folder
                        dr("Item_Type") = "Folder"
                        Dim f As SPFolder = web.GetFolder(itemGuid)
                        If Not f Is Nothing Then
                            If f.UniqueId.ToString = itemGuid.ToString Then
                                dr("Item_Name") = f.Name
                                itemName = f.Name
                            Else
                                dr("Item_Name") = "NA"
                                itemName = "NA"
                            End If
                        Else
                            dr("Item_Name") = "NA"
                            itemName = "NA"
                        End If
                    Case SPAuditItemType.List
                        dr("Item_Type") = "List"
                        ' List-level entries have no item to read, so the name comes from the
                        ' first lookup row whose Occurred text equals the local check-in time;
                        ' with no match the list title is used.
                        Dim rowList As DataRow() = itemTable.Select("Occurred='" + checkedInDate.ToString + "'")
                        If Not rowList Is Nothing And rowList.Length > 0 Then
                            Dim itemRow As DataRow = rowList(0)
                            dr("Item_Name") = itemRow("ItemName")
                            itemName = itemRow("ItemName")
                        End If
                        If itemName = "" Then
                            dr("Item_Name") = list.Title
                            itemName = list.Title
                        End If

                    Case SPAuditItemType.ListItem

                        dr("Item_Type") = "ListItem"
                        Dim listitem As SPListItem = FindItemByUniqueId(list, itemGuid)
                        If Not listitem Is Nothing Then
                            If itemGuid.ToString = listitem.UniqueId.ToString Then
                                dr("Item_Name") = listitem.Name
                                itemName = listitem.Name
                            Else
                                dr("Item_Name") = "NA"
                                itemName = "NA"
                            End If
                        Else
                            dr("Item_Name") = "NA"
                            itemName = "NA"
                        End If
                    Case SPAuditItemType.Site
                        dr("Item_Type") = "Site"
                        dr("Item_Name") = "siteCollection"
                        ' The placeholder name is replaced by the title of the web opened from the
                        ' entry's site collection, and Using disposes both objects; if opening
                        ' fails, the exception skips the insert and the method returns False.
                        Dim SiteGuid As Guid = auditEntry.SiteId
                        Using entrySite As New SPSite(SiteGuid)
                            Using rootWeb As SPWeb = entrySite.OpenWeb
                                dr("Item_Name") = rootWeb.Title
                            End Using
                        End Using
                    Case SPAuditItemType.Web
                        dr("Item_Type") = "Web"
                        dr("Item_Name") = "WebSite"
                        Dim SiteGuid As Guid = auditEntry.SiteId
                        Using entrySite As New SPSite(SiteGuid)
                            Using rootWeb As SPWeb = entrySite.OpenWeb
                                dr("Item_Name") = rootWeb.Title
                            End Using
                        End Using
                End Select
                ' Any NA name gets a second chance from the lookup table by the entry's item GUID;
                ' if that also misses, the row is saved with NA.
                If itemName = "NA" Then
                    Dim rowList1 As DataRow() = itemTable.Select("GUID='" + auditEntry.ItemId.ToString + "'")
                    If Not rowList1 Is Nothing And rowList1.Length > 0 Then
                        Dim itemRow As DataRow = rowList1(0)
                        dr("Item_Name") = itemRow("ItemName")
                        itemName = itemRow("ItemName")
                    End If
                End If
                If Not dr Is Nothing Then dt.Rows.Add(dr)
                If Not dt Is Nothing Then

                    Try
                        ' Update runs the builder's insert for the newly added row only. Clearing
                        ' in Finally keeps dt to at most one new row per entry and, when the
                        ' insert fails, stops that row from being sent again with the next entry,
                        ' while the exception still reaches the catch below.
                        sqlDa.Update(dt)
                    Finally
                        dt.Rows.Clear()
                    End Try
                End If
            End If

            Return True
        Catch ex As Exception
            _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCheckedInItemsDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function
End Class
