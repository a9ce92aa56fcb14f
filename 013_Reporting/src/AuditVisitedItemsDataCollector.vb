' Records views of a list's content in the ReportAuditVisitedItems table, one row per View audit
' entry whose document location lies under the list's root folder. CollectReportData hands the
' View event to the inherited EnumerateAuditData. GetReportAuditQuery returns a query bounded by
' event, list and date range, and also loads ListItemNameTable, which ProcessAuditItem consults
' when it cannot name an item directly. Each row carries local time, user, full item URL, item
' type and name, plus Active Directory details from GetADUserDetails when an AD server is
' configured. Rows are inserted one at a time, and the in-memory table is cleared after each
' insert.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Xml
Imports Pelvera.DockitSPMgrService.ActiveDirectory
Imports System.Data

Public Class AuditVisitedItemsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

    Private _manager As IReportManager
    Private _dtAudit As New DataTable
    Private _adpt As New SqlDataAdapter
    Private _SqlCon As SqlConnection
    Private objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Name lookup from getItemName for the current web and list, searched by Occurred text and by
    ''' GUID. Every GetReportAuditQuery call replaces it, so entries are named from the list that
    ''' the latest query was built for.
    ''' </summary>
    Private ListItemNameTable As DataTable = Nothing


    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        _SqlCon = New SqlClient.SqlConnection(_manager.ConnectionString)
        _dtAudit = New DataTable
        ' Fill supplies the column schema for NewRow, and the command builder's INSERT is what
        ' Update runs for each added row.
        _adpt = New SqlDataAdapter("Select * from ReportAuditVisitedItems", _manager.ConnectionString)
        Dim sqlcb As New SqlClient.SqlCommandBuilder(_adpt)
        _adpt.InsertCommand = sqlcb.GetInsertCommand
        _adpt.Fill(_dtAudit)
    End Sub
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
            Dim auditEvent As SPAuditEventType = SPAuditEventType.View
            MyBase.EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditVisitedItemsDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try
    End Sub
    Public Overrides Function GetReportAuditQuery(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEvent As Microsoft.SharePoint.SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim auditq As SPAuditQuery = Nothing
        Try
            ' When the job is cancelled, Nothing is returned and ListItemNameTable is left
            ' unchanged.
            If _manager.IsCancelRequested(_manager.JobID) Then Return auditq
            Dim st_date As Date
            Dim end_date As Date
            objCommonFunctions.FindStartAndEndDate(_manager, st_date, end_date)
            auditq = New SPAuditQuery(web.Site)
            If Not auditq Is Nothing Then
                auditq.AddEventRestriction(auditEvent)
                auditq.RestrictToList(list)
                auditq.SetRangeStart(st_date)
                auditq.SetRangeEnd(end_date)
            End If
            ListItemNameTable = objCommonFunctions.getItemName(web, list)
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditVisitedItemsDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return auditq
    End Function
    Public Overrides Function ProcessAuditItem(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntry As Microsoft.SharePoint.SPAuditEntry) As Boolean
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return Nothing
            ' The leading slash lets DocLocation be compared with the server-relative URL of the
            ' list's root folder.
            Dim DocLoc As String = "/" & auditEntry.DocLocation
            Dim Occurred As Date = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            Dim siteUsers As SPUserCollection = web.SiteUsers
            ' The appended slash keeps a list at /Docs from matching entries under /Docs2, and the
            ' comparison ignores case. Entries outside the list are skipped but still return True.
            If DocLoc.StartsWith(list.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) Then
                Dim drAudit As DataRow = _dtAudit.NewRow
                Dim itemGUID As Guid = auditEntry.ItemId
                Dim itemType As SPAuditItemType = auditEntry.ItemType
                Dim itemName As String = ""
                Dim fullName As String = ""
                Dim displayName As String = ""
                Dim designation As String = ""
                Dim companyName As String = ""
                drAudit("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                drAudit("Performed_By") = CommonFunctions.GetUserByID(siteUsers, auditEntry.UserId)
                drAudit("Item_URL") = web.Site.MakeFullUrl(DocLoc)
                drAudit("JobID") = _manager.JobID
                ' A UserId of -1 skips the user and AD lookup, leaving the four AD columns as
                ' empty strings.
                If auditEntry.UserId.ToString = "-1" Then
                Else
                    Dim siteUserObj As SPUser = siteUsers.GetByID(auditEntry.UserId)
                    ' The System Account user is excluded from the AD lookup.
                    If Not siteUserObj Is Nothing And Not siteUserObj.Name = "System Account" Then
                        GetADUserDetails(siteUserObj, fullName, displayName, designation, companyName)
                    End If
                End If
                drAudit("Display_Name") = displayName
                drAudit("Full_Name") = fullName
                drAudit("Designation") = designation
                drAudit("Company_Name") = companyName
                ' Item types outside these six cases leave Item_Type and Item_Name unset.
                Select Case itemType
                    Case SPAuditItemType.Document
                        drAudit("Item_Type") = "Document"
                        ' Document and ListItem entries are named from the item whose UniqueId
                        ' equals the entry's ItemId. Any miss gives NA, which the GUID lookup
                        ' after the Select may replace.
                        Dim l As SPListItem = FindItemByUniqueId(list, itemGUID)
                        If Not l Is Nothing Then
                            If itemGUID.ToString = l.UniqueId.ToString Then
                                drAudit("Item_Name") = l.Name
                                itemName = l.Name
                            Else
                                drAudit("Item_Name") = "NA"
                                itemName = "NA"
                            End If
                        Else
                            drAudit("Item_Name") = "NA"
                            itemName = "NA"
                        End If
                    Case SPAuditItemType.Folder
                        drAudit("Item_Type") = "Folder"
                        ' Folders are found on the web by GUID and follow the same NA rule.
                        Dim l As SPFolder = web.GetFolder(itemGUID)
                        If Not l Is Nothing Then
                            If l.UniqueId.ToString = itemGUID.ToString Then
                                drAudit("Item_Name") = l.Name
                                itemName = l.Name
                            Else
                                drAudit("Item_Name") = "NA"
                                itemName = "NA"
                            End If
                        Else
                            drAudit("Item_Name") = "NA"
                            itemName = "NA"
                        End If
                    Case SPAuditItemType.List
                        drAudit("Item_Type") = "List"
                        ' A List entry is named by the lookup row whose Occurred text equals this
                        ' entry's local time. With no match, the list title is used.
                        Dim selRows() As DataRow = ListItemNameTable.Select("Occurred='" & Occurred.ToString & "'")
                        If Not selRows Is Nothing And selRows.Length > 0 Then
                            Dim selRow As DataRow = selRows(0)
                            drAudit("Item_Name") = selRow("ItemName")
                            itemName = selRow("ItemName")
                        End If
                        If itemName = "" Then
                            drAudit("Item_Name") = list.Title
                            itemName = list.Title
                        End If
                    Case SPAuditItemType.ListItem
                        drAudit("Item_Type") = "ListItem"
                        Dim l As SPListItem = FindItemByUniqueId(list, itemGUID)
                        If Not l Is Nothing Then
                            If itemGUID.ToString = l.UniqueId.ToString Then
                                drAudit("Item_Name") = l.Name
                                itemName = l.Name
                            Else
                                drAudit("Item_Name") = "NA"
                                itemName = "NA"
                            End If
                        Else
                            drAudit("Item_Name") = "NA"
                            itemName = "NA"
                        End If
                    ' Site entries take their name from the root web of the entry's SiteId, Web
                    ' entries from the web given by the entry's ItemId.
                    Case SPAuditItemType.Site
                        drAudit("Item_Type") = "Site"
                        drAudit("Item_Name") = "siteCollection"
                        Dim SiteId As Guid = auditEntry.SiteId
                        ' Using disposes the SPSite and SPWeb opened here, which are separate from
                        ' the web passed in.
                        Using SiteCol As New SPSite(SiteId)
                            Using WebSite As SPWeb = SiteCol.OpenWeb()
                                drAudit("Item_Name") = WebSite.Title
                            End Using
                        End Using
                    Case SPAuditItemType.Web
                        drAudit("Item_Type") = "Web"
                        drAudit("Item_Name") = "WebSite"
                        Dim SiteId As Guid = auditEntry.SiteId
                        Using SiteCol As New SPSite(SiteId)
                            Using WebSite As SPWeb = SiteCol.OpenWeb(auditEntry.ItemId)
                                drAudit("Item_Name") = WebSite.Title
                            End Using
                        End Using
                End Select
                ' Second chance for NA names: the lookup row whose GUID equals the entry's ItemId
                ' supplies the name. Site and Web entries leave itemName empty and never reach
                ' this.
                If itemName = "NA" Then
                    Dim selRows() As DataRow = ListItemNameTable.Select("GUID='" & auditEntry.ItemId.ToString & "'")
                    If Not selRows Is Nothing And selRows.Length > 0 Then
                        Dim selRow As DataRow = selRows(0)
                        drAudit("Item_Name") = selRow("ItemName")
                        itemName = selRow("ItemName")
                    End If
                End If
                If Not drAudit Is Nothing Then
                    _dtAudit.Rows.Add(drAudit)
                End If
                If Not _dtAudit Is Nothing Then
                    Try
                        ' One insert per recorded entry. Finally clears the rows so a failed
                        ' insert is not sent again with the next entry.
                        _adpt.Update(_dtAudit)
                    Finally
                        _dtAudit.Rows.Clear()
                    End Try
                End If
            End If
            ' True also for entries skipped by the folder check; only cancellation or an exception
            ' gives False.
            Return True
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditVisitedItemsDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Fills the four ByRef fields from Active Directory by the user's SID, and does nothing when
    ''' the manager has no AD server name. The SID is the Sid attribute of the first element in the
    ''' user's Xml. A missing attribute makes GetNamedItem return Nothing, so reading Value throws;
    ''' the error is logged and the outputs stay as the caller passed them.
    ''' </summary>
    Private Sub GetADUserDetails(ByVal siteUserObj As SPUser, ByRef fullName As String, ByRef displayName As String, ByRef designation As String, ByRef companyName As String)
        Try
            Dim sADServerName As String = _manager.ADServerName
            Dim sFullName As String = ""
            Dim sDisplayName As String = ""
            If Not sADServerName = "" Then
                Dim sid As String
                Dim strxmlUser As New XmlDocument()
                strxmlUser.LoadXml(siteUserObj.Xml)
                If Not strxmlUser Is Nothing Then
                    sid = strxmlUser.FirstChild.Attributes.GetNamedItem("Sid").Value.ToString()
                    If Not sid = "" Then
                        objCommonFunctions.GetADUserProperties(sADServerName, sFullName, sDisplayName, siteUserObj.Name, sid, fullName, displayName, designation, companyName, False)
                    End If
                End If
                strxmlUser = Nothing
            End If
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditVisitedItemsDataCollector", "GetADUserDetails()", siteUserObj.Name, ex.Message)
        End Try
    End Sub
End Class
