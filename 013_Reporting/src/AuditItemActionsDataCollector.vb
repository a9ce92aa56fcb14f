' Records update and delete actions on documents, folders, list items, lists, sites and webs
' within one list, taken from the SharePoint audit log, into ReportAuditItemActions.
' CollectReportData runs the inherited EnumerateAuditData twice, first for Update and then for
' Delete. GetReportAuditQuery builds a list-scoped query and reloads the itemNameDT name lookup,
' and ProcessAuditItem writes one row per entry. auditReportName and itemNameDT are state shared
' between these calls. getItemName1 and getAuditItemName1 build a second name table from update
' entries, and it is built only when the report name is "Audit Created Items".
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService

Public Class AuditItemActionsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport
    Dim manager As IReportManager
    Dim objAuditItemActions As New DataTable
    Dim objAuditItemActionsDA As New SqlClient.SqlDataAdapter
    Dim sqlConn As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Decides both which name table the query builds and which Action each row records. "Audit
    ''' Created Items" and "Audit Deleted Items" are tested explicitly; any other value is written
    ''' as Updated.
    ''' </summary>
    Private auditReportName As String = ""
    ''' <summary>
    ''' Name lookup searched by its Occurred, ItemName and GUID columns. GetReportAuditQuery
    ''' rebuilds it on each pass, and ProcessAuditItem searches it when an entry's own object gives
    ''' no name.
    ''' </summary>
    Private itemNameDT As DataTable = Nothing
    Private itemNameList As DataTable = Nothing
    Public Sub New(ByVal manager As IReportManager)
        Me.manager = manager
        manager.Category = "List"
        Me.sqlConn = New SqlClient.SqlConnection(manager.ConnectionString)
        objAuditItemActions = New DataTable()
        objAuditItemActionsDA = New SqlClient.SqlDataAdapter("Select * from ReportAuditItemActions", manager.ConnectionString)
        Dim objCB As New SqlClient.SqlCommandBuilder(objAuditItemActionsDA)
        objAuditItemActionsDA.InsertCommand = objCB.GetInsertCommand
        objAuditItemActionsDA.Fill(objAuditItemActions)
    End Sub

    ''' <summary>
    ''' The Update pass runs before the Delete pass. Cancellation is checked before each pass, so a
    ''' stop between them skips the second. An exception in the first pass is logged and also skips
    ''' the second.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Dim auditEvent As Microsoft.SharePoint.SPAuditEventType
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            auditEvent = Microsoft.SharePoint.SPAuditEventType.Update
            ' This must be set before EnumerateAuditData, because the query builder and the
            ' row writer both read it during that call.
            auditReportName = "Audit Updated Items"
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            EnumerateAuditData(web, list, auditEvent)
            auditEvent = Microsoft.SharePoint.SPAuditEventType.Delete
            auditReportName = "Audit Deleted Items"
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditItemActionsDataCollector", "CollectReportData()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the site-level collectors, this query is restricted to list, so it needs a list.
    ''' Because the name table is reloaded here, each pass searches names fetched at its own start.
    ''' </summary>
    Public Overrides Function GetReportAuditQuery(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEvent As Microsoft.SharePoint.SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim spQuery As Microsoft.SharePoint.SPAuditQuery = Nothing
        Dim startDate, endDate As Date
        Try
            If manager.IsCancelRequested(manager.JobID) Then Return spQuery
            objCommonFunctions.FindStartAndEndDate(manager, startDate, endDate)
            spQuery = New Microsoft.SharePoint.SPAuditQuery(web.Site)
            If spQuery IsNot Nothing Then
                spQuery.AddEventRestriction(auditEvent)
                spQuery.RestrictToList(list)
                spQuery.SetRangeStart(startDate)
                spQuery.SetRangeEnd(endDate)
            End If
            ' Only one of the two lookup tables is rebuilt. For "Audit Created Items" it is
            ' itemNameList, built by getItemName1; for any other name it is itemNameDT, built by
            ' CommonFunctions.getItemName.
            If auditReportName = "Audit Created Items" Then
                itemNameList = getItemName1(web, list)
            End If
            If auditReportName <> "Audit Created Items" Then
                itemNameDT = objCommonFunctions.getItemName(web, list)
            End If
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditItemActionsDataCollector", "GetReportAuditQuery()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
        Return spQuery
    End Function

    Public Overrides Function ProcessAuditItem(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntry As Microsoft.SharePoint.SPAuditEntry) As Boolean
        ' With On Error Resume Next, a failing statement is skipped and the next one runs. A
        ' failed lookup therefore leaves its column as already set, or empty, and the row is still
        ' written. The function returns False only when cancellation is reported.
        On Error Resume Next


        If manager.IsCancelRequested(manager.JobID) Then Return False
        Dim userCol As Microsoft.SharePoint.SPUserCollection = web.SiteUsers
        Dim strSiteRelativeUrl = "/" + auditEntry.DocLocation
        Dim drow As DataRow = objAuditItemActions.NewRow()
        drow("JobID") = manager.JobID
        If auditReportName = "Audit Created Items" Then
            drow("Action") = "Created"
        ElseIf auditReportName = "Audit Deleted Items" Then
            drow("Action") = "Deleted"
        Else
            drow("Action") = "Updated"
        End If
        drow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
        drow("Performed_By") = CommonFunctions.GetUserByID(userCol, auditEntry.UserId)
        ' DocLocation is server-relative without its leading slash, so it is joined to the host
        ' of the site collection, not to the web's URL.
        drow("Item_URL") = web.Site.MakeFullUrl(strSiteRelativeUrl)
        Dim itemName As String = ""
        ' The same local time is kept as a value so that its ToString form can be matched as text
        ' against the name table's Occurred column in the List case.
        Dim occurred As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)

        Dim itemId As Guid = auditEntry.ItemId
        Select Case auditEntry.ItemType

            Case Microsoft.SharePoint.SPAuditItemType.Document
                drow("Item_Type") = "Document"
                ' A document's name is taken only when the looked-up item's UniqueId equals the
                ' entry's ItemId. Otherwise "NA" marks it for the GUID lookup after the Select
                ' Case.
                Dim item As Microsoft.SharePoint.SPListItem = list.GetItemByUniqueId(itemId)
                If item IsNot Nothing Then
                    If itemId.ToString = item.UniqueId.ToString Then
                        drow("Item_Name") = item.Name
                        itemName = item.Name
                    Else
                        drow("Item_Name") = "NA"
                        itemName = "NA"
                    End If
                Else
                    drow("Item_Name") = "NA"
                    itemName = "NA"
                End If
            Case Microsoft.SharePoint.SPAuditItemType.Folder
                drow("Item_Type") = "Folder"
                ' Folders are looked up across the web by GUID and named the same way. The name is
                ' "NA" when no folder comes back or its UniqueId differs.
                Dim folder As Microsoft.SharePoint.SPFolder = web.GetFolder(itemId)
                If folder IsNot Nothing Then
                    If folder.UniqueId.ToString = itemId.ToString Then
                        drow("Item_Name") = folder.Name
                        itemName = folder.Name
                    Else
                        drow("Item_Name") = "NA"
                        itemName = "NA"
                    End If
                Else
                    drow("Item_Name") = "NA"
                    itemName = "NA"
                End If
            Case Microsoft.SharePoint.SPAuditItemType.List
                drow("Item_Type") = "List"

                ' For a list entry, the name comes from the first lookup row whose Occurred text
                ' equals this entry's local time. When no row matches, the list title is used
                ' instead.
                Dim drA As DataRow() = itemNameDT.Select("Occurred='" & occurred.ToString & "'")
                If ((drA IsNot Nothing) And (drA.Length > 0)) Then
                    Dim dataItem As DataRow = drA(0)
                    drow("Item_Name") = dataItem("ItemName")
                    itemName = CType(dataItem("ItemName"), String)
                End If
                If itemName = "" Then
                    drow("Item_Name") = list.Title
                    itemName = list.Title
                End If
            Case Microsoft.SharePoint.SPAuditItemType.ListItem
                drow("Item_Type") = "ListItem"
                Dim item As Microsoft.SharePoint.SPListItem = list.GetItemByUniqueId(itemId)
                If item IsNot Nothing Then
                    If itemId.ToString = item.UniqueId.ToString Then
                        drow("Item_Name") = item.Name
                        itemName = item.Name
                    Else
                        drow("Item_Name") = "NA"
                        itemName = "NA"
                    End If
                Else
                    drow("Item_Name") = "NA"
                    itemName = "NA"
                End If
            ' Site and Web entries are named after the title of the web that SPSite.OpenWeb
            ' returns for the entry's SiteId. If opening fails, the placeholder names stay. Both
            ' objects are created here, so they are disposed here.
            Case Microsoft.SharePoint.SPAuditItemType.Site
                drow("Item_Type") = "Site"
                drow("Item_Name") = "siteCollection"
                Dim siteId As Guid = auditEntry.SiteId
                Dim site As New Microsoft.SharePoint.SPSite(siteId)
                Dim spweb = site.OpenWeb()
                drow("Item_Name") = spweb.Title
                spweb.Dispose()
                site.Dispose()
            Case Microsoft.SharePoint.SPAuditItemType.Web
                drow("Item_Type") = "Web"
                drow("Item_Name") = "WebSite"
                Dim siteId As Guid = auditEntry.SiteId
                Dim site As New Microsoft.SharePoint.SPSite(siteId)
                Dim spweb = site.OpenWeb()
                drow("Item_Name") = spweb.Title
                spweb.Dispose()
                site.Dispose()
        End Select
        ' Entries left at "NA" get a second lookup: the first name-table row whose GUID equals the
        ' entry's ItemId supplies the name. If no row matches, "NA" is written.
        If itemName = "NA" Then
            Dim drA As DataRow() = itemNameDT.Select("GUID='" & auditEntry.ItemId.ToString & "'")
            If ((drA IsNot Nothing) And (drA.Length > 0)) Then
                Dim dataItem As DataRow = drA(0)
                drow("Item_Name") = dataItem("ItemName")
                itemName = CType(dataItem("ItemName"), String)
            End If
        End If
        Err.Clear()
        If drow IsNot Nothing Then
            ' The table is cleared after each Update, whether or not it succeeded, so each
            ' Update sends only the new row.
            objAuditItemActions.Rows.Add(drow)
        End If
        If drow IsNot Nothing Then
            drow = Nothing
        End If
        If objAuditItemActions IsNot Nothing Then
            objAuditItemActionsDA.Update(objAuditItemActions)
            objAuditItemActions.Rows.Clear()
        End If
        Return True
    End Function


    ''' <summary>
    ''' Builds a name table from Update entries for the whole list, with no date range. It queries
    ''' list.Audit and hands the entries to getAuditItemName1. Because web and list are typed
    ''' Object, their members are bound at run time. Early cancellation returns a table with no
    ''' columns; Nothing input or an error returns one with columns but no rows.
    ''' </summary>
    Private Function getItemName1(ByVal web As Object, ByVal list As Object) As DataTable
        Dim itemNameTable As New DataTable
        If manager.IsCancelRequested(manager.JobID) Then Return itemNameTable
        Try

            Dim audit As Microsoft.SharePoint.SPAudit = Nothing
            Dim auditEntryCol As Microsoft.SharePoint.SPAuditEntryCollection = Nothing
            Dim auditQuery As Microsoft.SharePoint.SPAuditQuery = Nothing
            Dim userCol As Microsoft.SharePoint.SPUserCollection
            Dim xmlEventActivity As Xml.XmlDocument = New Xml.XmlDocument()
            itemNameTable.Columns.Add("Occurred")
            itemNameTable.Columns.Add("ItemName")
            itemNameTable.Columns.Add("GUID")
            itemNameTable.Columns.Add("URL")
            If web IsNot Nothing AndAlso list IsNot Nothing Then
                userCol = web.SiteUsers
                audit = list.Audit
                auditQuery = New Microsoft.SharePoint.SPAuditQuery(web.Site)
                If auditQuery IsNot Nothing Then
                    auditQuery.AddEventRestriction(Microsoft.SharePoint.SPAuditEventType.Update)
                    auditQuery.RestrictToList(list)
                    If audit IsNot Nothing Then
                        auditEntryCol = audit.GetEntries(auditQuery)
                        ' The table built above is replaced, not merged, by the one
                        ' getAuditItemName1 returns.
                        itemNameTable = getAuditItemName1(web, list, auditEntryCol)
                    End If
                End If

            End If

        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditItemActionsDataCollector", "getItemName1()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
        Return itemNameTable
    End Function

    ''' <summary>
    ''' Pairs list-level update entries with document update entries logged at the same local time.
    ''' Each Document entry's EventData text is staged in documentDt. Each List entry with non-empty
    ''' text that matches staged rows by Occurred adds one row to dta, holding that text as ItemName
    ''' plus the document's URL and GUID. A Document entry is matched only if it comes before the
    ''' List entry in the collection. An error ends the scan and returns the rows gathered so far.
    ''' </summary>
    Private Function getAuditItemName1(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntryCol As Microsoft.SharePoint.SPAuditEntryCollection) As DataTable
        Dim auditEntry As Microsoft.SharePoint.SPAuditEntry = Nothing
        Dim dta As New DataTable
        Try

            If manager.IsCancelRequested(manager.JobID) Then Return dta

            Dim documentDt As New DataTable
            documentDt.Columns.Add("Occurred")
            documentDt.Columns.Add("ItemName")
            documentDt.Columns.Add("GUID")
            documentDt.Columns.Add("URL")
            dta.Columns.Add("Occurred")
            dta.Columns.Add("ItemName")
            dta.Columns.Add("GUID")
            dta.Columns.Add("URL")
            For Each auditEntry In auditEntryCol
                If manager.IsCancelRequested(manager.JobID) Then Return dta
                ' Keeps only entries under the list's root folder. A slash is prepended to
                ' DocLocation, and the trailing slash on the root URL stops a sibling folder with
                ' a longer name from matching. For example, with root "/sites/a/Docs",
                ' "sites/a/Docs/x.docx" becomes "/sites/a/Docs/x.docx" and matches
                ' "/sites/a/Docs/", while "sites/a/Docs2/y.docx" does not. Case is ignored.
                If ("/" + auditEntry.DocLocation).StartsWith(list.RootFolder.ServerRelativeUrl & "/", StringComparison.InvariantCultureIgnoreCase) Then
                    Dim occurred As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                    Dim itemId As Guid = auditEntry.ItemId
                    Select Case auditEntry.ItemType
                        Case Microsoft.SharePoint.SPAuditItemType.Document
                            Dim xmlEventActivity As Xml.XmlDocument = New Xml.XmlDocument()
                            ' The xml root lets EventData parse when it holds several elements or
                            ' plain text, and InnerText joins all of its text into one name.
                            xmlEventActivity.LoadXml(("<xml>" + auditEntry.EventData + "</xml>"))
                            Dim fileName As String = xmlEventActivity.InnerText
                            Dim drV As DataRow = documentDt.NewRow()
                            ' These columns were added without a type, so they hold strings.
                            ' Occurred is stored in ToString form, which is what the later Select
                            ' compares, so entries match only when their local times format
                            ' identically.
                            drV("Occurred") = occurred.ToString
                            drV("ItemName") = fileName
                            drV("URL") = auditEntry.DocLocation.ToString()
                            drV("GUID") = auditEntry.ItemId
                            documentDt.Rows.Add(drV)
                            If drV IsNot Nothing Then
                                drV = Nothing
                            End If
                        Case Microsoft.SharePoint.SPAuditItemType.List
                            Dim xmlEventActivity As Xml.XmlDocument = New Xml.XmlDocument()
                            xmlEventActivity.LoadXml(("<xml>" + auditEntry.EventData + "</xml>"))
                            Dim folderName As String = xmlEventActivity.InnerText
                            If folderName <> "" Then
                                Dim drA As DataRow() = documentDt.Select("Occurred='" & occurred.ToString & "'")
                                If ((drA IsNot Nothing) And (drA.Length > 0)) Then
                                    Dim drNV As DataRow = dta.NewRow()
                                    Dim dataItem As DataRow
                                    ' If several staged documents share the same time, each
                                    ' iteration overwrites the same new row. The last match's URL
                                    ' and GUID are kept, and only one row is added.
                                    For Each dataItem In drA
                                        drNV("URL") = dataItem("URL").ToString
                                        drNV("Occurred") = dataItem("Occurred").ToString
                                        drNV("GUID") = dataItem("GUID").ToString
                                    Next
                                    drNV("ItemName") = folderName
                                    dta.Rows.Add(drNV)
                                    If drNV IsNot Nothing Then
                                        drNV = Nothing
                                    End If
                                End If
                            End If
                        Case Else
                    End Select
                End If
            Next
        Catch ex As Exception
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditItemActionsDataCollector", "getAuditItemName1()", New String() {web.Url, ex.Message}, System.Diagnostics.EventLogEntryType.Error)
        End Try
        Return dta
    End Function

End Class
