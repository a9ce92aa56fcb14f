' Gathers web part usage figures for one SharePoint web and stores them as rows in report tables
' reached through the manager's connection string. Page data comes from direct SQL queries of the
' AllDocs and AllWebparts tables in every content database of the web application. Gallery data
' comes from the site's web part catalog through the object model. Each writer stages one row at a
' time in the shared DataTable and pushes it with an INSERT generated by SqlCommandBuilder.
' Cancellation is polled through the manager before and inside the loops, and exceptions are
' logged through the manager's log writer and never rethrown.
Imports System.Data.SqlClient
Imports Microsoft.Office.Server.Search.Query
Imports System.IO
Imports Microsoft.SharePoint.WebPartPages
Imports System.Web.UI.WebControls.WebParts
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService.Logging
Imports System.Web
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Administration

''' <summary>
''' Collects usage for one SPWeb in three steps: pages into ReportWebPages, gallery web parts into
''' ReportWebParts, then both joined into ReportWebPartsUtilization. Both writers add rows through
''' _dt and _adapter, so these must be bound to the writer's table before each call.
''' </summary>
Public Class WebPartsUtilizationDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Supplies the job ID, connection string, cancellation check and log writer that every method
    ''' here relies on.
    ''' </summary>
    Private _impManager As IReportManager
    ''' <summary>
    ''' Staging table whose schema comes from Fill on the currently bound report table; the writers
    ''' add one row, call Update, then clear it.
    ''' </summary>
    Dim _dt As New DataTable
    ''' <summary>
    ''' Adapter holding the generated INSERT for whichever report table _dt is currently bound to.
    ''' </summary>
    Dim _adapter As New SqlDataAdapter

    ''' <summary>
    ''' One connection shared by every report-table adapter; SqlDataAdapter opens it for each Fill
    ''' or Update when it is closed and closes it again afterwards.
    ''' </summary>
    Dim _sqlConn As SqlConnection


    ''' <summary>
    ''' Sets the manager category to "Site", creates the shared connection, and binds _dt and
    ''' _adapter to ReportWebPartsUtilization; CollectReportData rebinds both before either writer
    ''' uses them.
    ''' </summary>
    Public Sub New(ByVal manager As Reporting.IReportManager)
        Me._impManager = manager
        Me._impManager.Category = "Site"
        _sqlConn = New SqlConnection(Me._impManager.ConnectionString)
        _dt = New DataTable
        _adapter = New SqlDataAdapter("Select * from ReportWebPartsUtilization", Me._impManager.ConnectionString)
        ' The builder derives its INSERT statement from the columns returned by the SELECT.
        Dim sqlb As New SqlCommandBuilder(_adapter)
        _adapter.InsertCommand = sqlb.GetInsertCommand()
        ' Filling with the whole table loads its existing rows as well as its column schema.
        _adapter.Fill(_dt)


    End Sub


    ''' <summary>
    ''' Does no work when the job is cancelled or the web URL fails validation. Otherwise it runs
    ''' the page writer, then the gallery writer, then builds utilization rows by reading back what
    ''' those two just stored for this job and web, so the three steps must stay in this order.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            Dim cancelRequest As Boolean = Me._impManager.IsCancelRequested(Me._impManager.JobID)

            If cancelRequest Then
                Exit Sub
            Else
                If CommonFunctions.IsValidURL(web.Url) Then
                    Dim utilizationTable As New DataTable
                    Dim webPartsTable As New DataTable
                    Dim pagesTable As New DataTable
                    ' Rebinds the shared pair to ReportWebPages; Fill gives _dt the column schema
                    ' the page writer needs for NewRow.
                    _adapter = New SqlDataAdapter("SELECT * FROM ReportWebPages", _sqlConn)
                    Dim sqlb As New SqlCommandBuilder(_adapter)

                    _adapter.InsertCommand = sqlb.GetInsertCommand()
                    _dt = New DataTable
                    _adapter.Fill(_dt)
                    If Not _dt Is Nothing Then
                        'Site report webpages
                        WriteSiteWebPagesInfoIntoDB(web)
                    End If

                    If Not _dt Is Nothing Then
                        ' Both references are released so the next step starts from a fresh table
                        ' and adapter.
                        _dt = Nothing
                    End If
                    sqlb = Nothing
                    If Not _adapter Is Nothing Then
                        _adapter = Nothing
                    End If

                    ' WriteSiteWebPartsInfoIntoDB writes through _dt and _adapter, so both must
                    ' now point at ReportWebParts.
                    _adapter = New SqlDataAdapter("SELECT * FROM ReportWebParts", _sqlConn)
                    sqlb = New SqlCommandBuilder(_adapter)

                    _adapter.InsertCommand = sqlb.GetInsertCommand()
                    _dt = New DataTable
                    ' Fill again supplies the ReportWebParts schema that the gallery writer's
                    ' NewRow depends on.
                    _adapter.Fill(_dt)
                    If Not _dt Is Nothing Then
                        WriteSiteWebPartsInfoIntoDB(web)
                    End If
                    If Not _dt Is Nothing Then
                        _dt = Nothing
                    End If
                    sqlb = Nothing
                    If Not _adapter Is Nothing Then
                        _adapter = Nothing
                    End If



                    ' A local adapter serves the utilization table, leaving the shared pair unused
                    ' from here on.
                    Dim sqlDtAdp As New SqlDataAdapter("SELECT * FROM ReportWebPartsUtilization", _sqlConn)
                    Dim sqlbCmdBldr As New SqlCommandBuilder(sqlDtAdp)

                    sqlDtAdp.InsertCommand = sqlbCmdBldr.GetInsertCommand()
                    ' Existing utilization rows load as Unchanged, so the first Update inserts
                    ' only rows added below.
                    sqlDtAdp.Fill(utilizationTable)

                    If Not utilizationTable Is Nothing Then
                        ' Reads the ReportWebParts rows of this job and web, and matches each one
                        ' to the pages of this job and web by title.
                        webPartsTable = OpenQueryOfWeb("SELECT * FROM ReportWebParts WHERE [jobId] = @jobId AND [WebUrl] = @webUrl", web.Url)
                        ' When no ReportWebParts rows exist for this job and web, no utilization
                        ' rows are written.
                        If Not webPartsTable Is Nothing AndAlso webPartsTable.Rows.Count > 0 Then
                            Dim webPartRows As DataRowCollection = webPartsTable.Rows
                            For Each row As DataRow In webPartRows
                                ' The gallery title is compared exactly with the Web_Part_Title
                                ' stored for each page, so a part titled "Content Editor" matches
                                ' only pages whose part carries that same text.
                                pagesTable = GetWebPageTitleURLFromWebParts(row("WebPartTitle"), web.Url)
                                ' With matches, one utilization row is written per page; a gallery
                                ' part found on three pages gives three rows.
                                If pagesTable.Rows.Count >= 1 Then
                                    Dim webPageRows As DataRowCollection = pagesTable.Rows
                                    For Each pageRow As DataRow In webPageRows
                                        Dim newRow As DataRow = utilizationTable.NewRow()
                                        newRow("Web_Url") = row("WebUrl")
                                        newRow("Web_Title") = row("WebTitle")
                                        newRow("Web_Part_Title") = row("WebPartTitle")
                                        newRow("Web_Part_Name") = row("WebPartName")
                                        newRow("Size") = row("Size")
                                        newRow("Web_Page_Title") = pageRow("Web_Page_Title")
                                        newRow("Web_Page_Url") = pageRow("Web_Page_URL")
                                        newRow("JobID") = Me._impManager.JobID
                                        utilizationTable.Rows.Add(newRow)
                                        If Not newRow Is Nothing Then
                                            newRow = Nothing
                                        End If
                                        ' Each call inserts only the row just added, because
                                        ' earlier rows became Unchanged after the previous Update.
                                        ' utilizationTable still keeps every row in memory.
                                        sqlDtAdp.Update(utilizationTable)
                                    Next
                                    If Not webPageRows Is Nothing Then
                                        webPageRows = Nothing
                                    End If
                                Else
                                    ' A gallery part found on no page still gets one row, with its
                                    ' page title and URL left unset.
                                    Dim newRow As DataRow = utilizationTable.NewRow()
                                    newRow("Web_Url") = row("WebUrl")
                                    newRow("Web_Title") = row("WebTitle")
                                    newRow("Web_Part_Title") = row("WebPartTitle")
                                    newRow("Web_Part_Name") = row("WebPartName")
                                    newRow("Size") = row("Size")
                                    newRow("JobID") = Me._impManager.JobID
                                    utilizationTable.Rows.Add(newRow)
                                    If Not newRow Is Nothing Then
                                        newRow = Nothing
                                    End If
                                    sqlDtAdp.Update(utilizationTable)
                                End If

                                If Not pagesTable Is Nothing Then
                                    pagesTable = Nothing
                                End If
                            Next
                            If Not webPartRows Is Nothing Then
                                webPartRows = Nothing
                            End If
                        End If
                    End If

                    If Not utilizationTable Is Nothing Then
                        utilizationTable = Nothing
                    End If

                    If Not webPartsTable Is Nothing Then
                        webPartsTable = Nothing
                    End If

                    If Not pagesTable Is Nothing Then
                        pagesTable = Nothing
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any exception ends collection for this web; it is logged twice and not rethrown, so
            ' the caller carries on.
            _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "CollectReportData()", web.Url)
            Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Writes one ReportWebPages row per web part on each .aspx page of the web, and one row with
    ''' an empty Web_Part_Title for a page with none. _dt and _adapter must already be bound to
    ''' ReportWebPages.
    ''' </summary>
    Private Sub WriteSiteWebPagesInfoIntoDB(ByVal web As SPWeb)
        Try
            ' Requires a non-null web whose URL passes both checks; otherwise nothing is written.
            If (Not web Is Nothing) AndAlso (CommonFunctions.IsValidWeb(web.Url) And CommonFunctions.IsValidURL(web.Url)) Then
                Dim ds As New DataSet
                Dim addDS As New DataSet
                Dim addDT As New DataTable

                Dim NewServerRelativeURL As String = ""
                Dim webpageTitle As String = ""
                ' ds receives one table of this web's .aspx documents per content database that
                ' has any.
                ds = GetContentDBRecords(web, False)
                ' addDS receives one table of web part sizes and IDs per content database.
                addDS = GetContentDBRecords(web, True)
                If Not addDS Is Nothing Then
                    For Each dt1 As DataTable In addDS.Tables
                        ' Merging gives a single table to search by storage key, whichever
                        ' database holds the web part.
                        addDT.Merge(dt1)
                    Next
                End If
                'At the end addDT holds the web part records of all content databases

                If Not ds Is Nothing And ds.Tables.Count > 0 Then
                    For Each dt As DataTable In ds.Tables
                        ' Cancellation is checked once per content-database table, not once per
                        ' page.
                        If Me._impManager.IsCancelRequested(Me._impManager.JobID) = True Then
                            Exit Sub
                        End If
                        If Not dt Is Nothing And dt.Rows.Count > 0 Then
                            Dim tableName As String = dt.TableName
                            ' An exception that escapes the per-page handling abandons the
                            ' remaining rows of this table only; later tables are still processed.
                            Try
                                For Each dr As DataRow In dt.Rows
                                    Dim DirName As String = dr("DirName")
                                    Dim LeafName As String = dr("LeafName")
                                    webpageTitle = String.Empty
                                    ' DirName "sites/a/Pages" with LeafName "Home.aspx" gives
                                    ' "/sites/a/Pages/Home.aspx"; an empty DirName gives
                                    ' "/Home.aspx".
                                    If String.IsNullOrEmpty(DirName) Then
                                        NewServerRelativeURL = String.Format("/{0}", LeafName)
                                    Else
                                        NewServerRelativeURL = String.Format("/{0}/{1}", DirName, LeafName)
                                    End If


                                    ' "Home.aspx" and "Home.ASPX" give "Home", as the query
                                    ' matches the extension in any case.
                                    webpageTitle = LeafName.Substring(0, LeafName.LastIndexOf(".aspx", StringComparison.OrdinalIgnoreCase))
                                    ' The shared-scope manager lists the web parts every user
                                    ' sees, without personal customizations.
                                    Dim spLimitedWebPartMngr As SPLimitedWebPartManager = web.GetLimitedWebPartManager(NewServerRelativeURL, PersonalizationScope.Shared)
                                    Dim webPartCol As SPLimitedWebPartCollection = spLimitedWebPartMngr.WebParts()
                                    ' A failure for one page is logged and the loop moves on to
                                    ' the next page.
                                    Try

                                        If Not spLimitedWebPartMngr Is Nothing Then

                                            If webPartCol.Count > 0 Then
                                                For Each selectedWp In webPartCol
                                                    Try
                                                        Dim newRow As DataRow = _dt.NewRow
                                                        newRow("Web_Url") = web.Url
                                                        newRow("Web_Title") = web.Title
                                                        newRow("Web_Page_Title") = webpageTitle

                                                        newRow("Web_Page_Url") = NewServerRelativeURL
                                                        newRow("Author") = dr("SetupPathUser")
                                                        ' AllDocs times are converted from UTC to the web's
                                                        ' regional time zone.
                                                        newRow("Created_On") = web.RegionalSettings.TimeZone.UTCToLocalTime(dr("TimeCreated"))
                                                        newRow("Last_Modified") = web.RegionalSettings.TimeZone.UTCToLocalTime(dr("TimeLastModified"))

                                                        ' Sizes are stored in KB rounded to two places; 1536
                                                        ' bytes gives 1536 / 1024 = 1.5.
                                                        newRow("Page_Size") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                        If Not selectedWp Is Nothing Then
                                                            Dim _WebPartTitle As String = String.Empty
                                                            Try
                                                                _WebPartTitle = selectedWp.Title
                                                                newRow("Web_Part_Title") = _WebPartTitle
                                                                ' The storage key's string form is what gets matched
                                                                ' against tp_id in the merged AllWebparts table.
                                                                Dim wpStoragekey As Guid = spLimitedWebPartMngr.GetStorageKey(selectedWp)
                                                                Dim tpId As String = wpStoragekey.ToString()
                                                                Dim foundRows() As DataRow
                                                                foundRows = addDT.Select("[tp_id] = '" + tpId + "'")
                                                                Dim tpSize As Integer = 0
                                                                If foundRows IsNot Nothing AndAlso foundRows.Length > 0 Then
                                                                    ' Total size adds the first matching tp_size to the
                                                                    ' page size; a 2048-byte page with a 1024-byte part
                                                                    ' gives 3072 / 1024 = 3.
                                                                    tpSize = CInt(foundRows(0)("tp_size"))
                                                                    newRow("Total_Size") = CDbl(Format(Math.Round((dr("Size") + tpSize) / 1024, 2), "#.00"))
                                                                    tpSize = 0
                                                                    foundRows = Nothing
                                                                Else
                                                                    'If no record exist in AllWebParts for the Webpart, Web part total Size will be assigned page size
                                                                    newRow("Total_Size") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                                End If


                                                            Catch ex As Exception
                                                                ' After this is logged, the row is still written,
                                                                ' but with Total_Size and possibly the title left
                                                                ' unset.
                                                                _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "WriteSiteWebPagesInfoIntoDB()-if webpart exist - webpart not nothing", _WebPartTitle, ex.Message)
                                                                Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
                                                            End Try
                                                        Else
                                                            ' A null entry still produces a row, with an empty
                                                            ' title and the page size as its total.
                                                            newRow("Total_Size") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                            newRow("Web_Part_Title") = String.Empty
                                                        End If
                                                        newRow("JobID") = Me._impManager.JobID
                                                        ' Each row is inserted as soon as it is built,
                                                        ' rather than batched per page.
                                                        _dt.Rows.Add(newRow)
                                                        If Not newRow Is Nothing Then
                                                            newRow = Nothing
                                                        End If
                                                        ' Clearing in Finally leaves _dt empty even when
                                                        ' Update fails, so a failed row is not retried
                                                        ' alongside the next one.
                                                        Try
                                                            _adapter.Update(_dt)
                                                        Finally
                                                            _dt.Rows.Clear() ' The Rows.Clear() also removes the row values in the DataTable. There is no need to call for a DataTable.Clear().
                                                        End Try
                                                    Catch ex As Exception
                                                        ' A failure for one web part is logged and the next
                                                        ' web part on the page is still processed.
                                                        _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "WriteSiteWebPagesInfoIntoDB()-webpage doesnot exist- webpart", web.Url.ToString, ex.Message)
                                                        Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
                                                    End Try
                                                Next
                                            Else
                                                'added this because if page is newly added and no web parts 
                                                Dim newRow As DataRow = _dt.NewRow
                                                newRow("Web_Url") = web.Url
                                                newRow("Web_Title") = web.Title
                                                newRow("Web_Page_Title") = webpageTitle
                                                newRow("Web_Page_Url") = NewServerRelativeURL
                                                newRow("Author") = dr("SetupPathUser")
                                                newRow("Created_On") = web.RegionalSettings.TimeZone.UTCToLocalTime(dr("TimeCreated"))
                                                newRow("Last_Modified") = web.RegionalSettings.TimeZone.UTCToLocalTime(dr("TimeLastModified"))
                                                newRow("JobID") = Me._impManager.JobID
                                                newRow("Page_Size") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                ' A page without web parts has a total size equal to
                                                ' its page size.
                                                newRow("Total_Size") = CDbl(Format(Math.Round(dr("Size") / 1024, 2), "#.00"))
                                                newRow("Web_Part_Title") = String.Empty
                                                _dt.Rows.Add(newRow)
                                                If Not newRow Is Nothing Then
                                                    newRow = Nothing
                                                End If
                                                Try
                                                    _adapter.Update(_dt)
                                                Finally
                                                    _dt.Rows.Clear()
                                                End Try
                                            End If
                                        End If
                                    Catch ex As Exception
                                        _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "WriteSiteWebPagesInfoIntoDB()- webpage doesnot exist", web.Url.ToString, ex.Message)
                                        Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
                                    End Try

                                Next
                            Catch ex As Exception
                                ' The log entry includes the table name and the last URL built,
                                ' which shows where the table's loop stopped.
                                _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "WriteSiteWebPagesInfoIntoDB()- webpage doesnot exist", tableName, NewServerRelativeURL, web.Url.ToString, ex.Message)
                                Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
                            End Try
                        End If
                    Next
                    ds = Nothing
                End If
            End If
        Catch ex As Exception
            _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "WriteSiteWebPagesInfoIntoDB()", web.Url.ToString, ex.Message)
            Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Returns one DataTable per content database that has matching rows: all AllWebparts sizes and
    ''' IDs when isWPs is True, otherwise the distinct .aspx documents of this web from AllDocs.
    ''' Databases without rows add no table, so an empty DataSet can mean nothing was found,
    ''' cancellation, or an error that has already been logged.
    ''' </summary>
    Private Function GetContentDBRecords(ByVal web As SPWeb, Optional ByVal isWPs As Boolean = False) As DataSet
        Dim webRecord As String = ""
        Dim strSQL As String = ""
        Dim dsContentDB As New DataSet
        Dim dTContentDB As New DataTable
        Dim dtAdp As SqlDataAdapter = Nothing
        Dim connectionObj As SqlConnection = Nothing
        Dim webApp As SPWebApplication = Nothing
        Dim connectionString As String = ""
        Try
            If Me._impManager.IsCancelRequested(Me._impManager.JobID) Then
                Return dsContentDB
            Else
                webApp = web.Site.WebApplication
                If isWPs = True Then
                    ' The web part query has no web filter, so it reads every web part in each
                    ' database.
                    strSQL = "Select tp_size,tp_id from AllWebparts "
                Else
                    webRecord = GetSPwebsGUID(web)
                    ' webRecord holds the WebID condition that limits the page query to this web.
                    strSQL = "Select distinct DirName,LeafName,TimeCreated,TimeLastModified,Size,SetupPathUser from AllDocs where Extension='aspx' and (" & webRecord & ")"

                End If

                If webApp.ContentDatabases.Count > 0 Then
                    ' Every content database of the web application is queried, because the SQL
                    ' alone decides which rows belong to the web.
                    For Each contentDB As SPContentDatabase In webApp.ContentDatabases
                        ' Cancellation returns whatever tables were already collected.
                        If Me._impManager.IsCancelRequested(Me._impManager.JobID) Then
                            Return dsContentDB
                        Else
                            connectionString = contentDB.DatabaseConnectionString
                            connectionObj = New SqlConnection(connectionString)
                            connectionObj.Open()
                            If connectionObj IsNot Nothing And connectionObj.State = ConnectionState.Open Then
                                Dim flag As Boolean = False
                                If isWPs = True Then
                                    flag = True
                                Else
                                    ' Without a web condition the page query is skipped for this
                                    ' database.
                                    flag = Not String.IsNullOrEmpty(webRecord)
                                End If
                                If flag = True Then
                                    dtAdp = New SqlDataAdapter(strSQL, connectionObj)
                                    dTContentDB = New DataTable
                                    dtAdp.Fill(dTContentDB)
                                    If dTContentDB IsNot Nothing And dTContentDB.Rows.Count > 0 Then
                                        dsContentDB.Tables.Add(dTContentDB)
                                    End If
                                End If
                            End If

                            ' Each connection is closed before moving on to the next database.
                            If connectionObj.State = ConnectionState.Open Then
                                connectionObj.Close()
                                connectionObj = Nothing
                            End If

                            If dTContentDB IsNot Nothing Then
                                dTContentDB = Nothing
                            End If

                            If dtAdp IsNot Nothing Then
                                dtAdp = Nothing
                            End If
                            connectionString = ""
                        End If
                    Next
                End If
                strSQL = ""
                webRecord = ""
            End If

        Catch ex As Exception
            ' On error the tables gathered so far are still returned below.
            _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "PopulateContentDBRecords()", web.Url.ToString, ex.Message)
            Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
        End Try
        Return dsContentDB
    End Function

    ''' <summary>
    ''' Builds the condition WebID='&lt;the web's GUID&gt;'; returns an empty string on cancellation
    ''' or a Nothing web, which makes GetContentDBRecords skip the page query.
    ''' </summary>
    Private Function GetSPwebsGUID(ByVal selectedWebs As SPWeb) As String
        Dim webRecord As String = ""
        Try
            If Me._impManager.IsCancelRequested(Me._impManager.JobID) Then
                Return webRecord
            Else
                If selectedWebs IsNot Nothing Then
                    webRecord = " WebID='" + selectedWebs.ID.ToString + "'"
                    ' Trim removes the leading space added by the concatenation above.
                    webRecord = Trim(webRecord)
                End If
            End If
        Catch ex As Exception
            _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "GetSiteGUID()", selectedWebs.Url.ToString, ex.Message)
            Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
        End Try

        Return webRecord
    End Function

    ''' <summary>
    ''' Writes one ReportWebParts row per .dwp or .webpart file in the web part gallery. _dt and
    ''' _adapter must already be bound to ReportWebParts.
    ''' </summary>
    Private Sub WriteSiteWebPartsInfoIntoDB(ByVal web As SPWeb)

        Try
            If Me._impManager.IsCancelRequested(Me._impManager.JobID) Then
                Exit Sub
            Else


                If Not web Is Nothing AndAlso CommonFunctions.IsValidURL(web.Url) Then
                    ' A new SPSite is opened from the web URL and disposed by the Using block;
                    ' GetCatalog returns its web part gallery.
                    Using site As New SPSite(web.Url.ToString)
                        Dim items As SPListItemCollection = site.GetCatalog(SPListTemplateType.WebPartCatalog).Items
                        Dim lcid As Integer

                        For Each item As SPListItem In items
                            ' Cancellation leaves the rows already inserted in place.
                            If Me._impManager.IsCancelRequested(Me._impManager.JobID) Then
                                Exit Sub
                            Else
                                ' Only .dwp and .webpart files are counted, and the extension
                                ' match is case-sensitive.
                                If item.File.Name.EndsWith(".dwp") Or item.File.Name.EndsWith(".webpart") Then
                                    Dim newRow As DataRow = _dt.NewRow
                                    newRow("WebUrl") = web.Url
                                    newRow("WebTitle") = web.Title
                                    newRow("ParentFolder") = item.File.ParentFolder.ToString()
                                    ' This localized title is the value that the utilization step
                                    ' compares with page web part titles.
                                    newRow("WebPartTitle") = GetLocalizedString(item.File.Title, lcid)
                                    newRow("WebPartName") = item.File.Name
                                    ' The user field text keeps only what follows the first "#",
                                    ' so "5;#Site Owner" gives "Site Owner"; without a "#", InStr
                                    ' returns 0 and the whole text is kept.
                                    newRow("Author") = Mid(item("Created By").ToString, InStr(item("Created By").ToString(), "#") + 1)
                                    newRow("CreatedDate") = web.RegionalSettings.TimeZone.UTCToLocalTime(item.File.TimeCreated)
                                    newRow("LastModifiedBy") = Mid(item("Modified By").ToString(), InStr(item("Modified By").ToString(), "#") + 1)
                                    newRow("LastModifiedDate") = web.RegionalSettings.TimeZone.UTCToLocalTime(item.File.TimeLastModified)
                                    ' File length converts to KB the same way as page sizes; 2560
                                    ' bytes gives 2.5.
                                    newRow("Size") = CDbl(Format(Math.Round(item.File.Length / 1024, 2), "#.00"))
                                    newRow("JobID") = Me._impManager.JobID
                                    _dt.Rows.Add(newRow)
                                    If Not newRow Is Nothing Then
                                        newRow = Nothing
                                    End If
                                    ' Each item is inserted as it is read, then cleared so that
                                    ' the next Update inserts only the next row.
                                    _adapter.Update(_dt)
                                    _dt.Rows.Clear()
                                End If
                            End If
                        Next
                    End Using
                End If
            End If
        Catch ex As Exception
            ' An error stops the gallery scan; rows inserted before it remain in the table.
            _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "WriteSiteWebPartsInfoIntoDB()", web.Url.ToString, ex.Message)
            Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns the pages of this job on the given web whose stored Web_Part_Title equals the given
    ''' title exactly. Returns Nothing when cancellation is requested.
    ''' </summary>
    Private Function GetWebPageTitleURLFromWebParts(ByVal webPartTitle As String, ByVal webUrl As String) As DataTable
        If Me._impManager.IsCancelRequested(Me._impManager.JobID) Then
            Return Nothing
        Else
            ' Single quotes are doubled so the title fits inside the quoted SQL literal, for
            ' example It's New becomes It''s New; both branches then run the same query.
            If webPartTitle.Contains("'") Then
                webPartTitle = webPartTitle.Replace("'", "''")
                Return OpenQueryOfWeb("SELECT [Web_Page_Title] , [Web_Page_URL] FROM ReportWebPages WHERE [Web_Part_Title]= '" & webPartTitle & "' AND [jobId] = @jobId AND [Web_URL] = @webUrl", webUrl)
            Else
                Return OpenQueryOfWeb("SELECT [Web_Page_Title] , [Web_Page_URL] FROM ReportWebPages WHERE [Web_Part_Title]= '" & webPartTitle & "' AND [jobId] = @jobId AND [Web_URL] = @webUrl", webUrl)
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs a query of the report tables on _sqlConn, with @jobId set to this job and @webUrl to the
    ''' given web URL.
    ''' </summary>
    Private Function OpenQueryOfWeb(ByVal query As String, ByVal webUrl As String) As DataTable
        Dim table As New DataTable
        ' Using disposes the adapter; Fill opens _sqlConn when it is closed and closes it again
        ' afterwards.
        Using adapter As New SqlDataAdapter(query, _sqlConn)
            ' Only the job and web URL are passed as parameters; anything else must already be
            ' written into the query text.
            adapter.SelectCommand.Parameters.AddWithValue("@jobId", Me._impManager.JobID)
            adapter.SelectCommand.Parameters.AddWithValue("@webUrl", webUrl)
            adapter.Fill(table)
        End Using
        Return table
    End Function
    ''' <summary>
    ''' Resolves the title through SPUtility.GetLocalizedString, using the text itself as the
    ''' default value. It returns an empty string for empty input or on cancellation, and returns
    ''' the input unchanged if the lookup throws, because result is set before the call.
    ''' </summary>
    Private Function GetLocalizedString(ByVal str As String, Optional ByVal lcid As UInteger = 0UI) As String
        Dim result As String = String.Empty

        Try
            If Me._impManager.IsCancelRequested(Me._impManager.JobID) Then
                Return result
            Else
                If Not String.IsNullOrEmpty(str) Then
                    result = str
                    result = SPUtility.GetLocalizedString(str, str, lcid)
                End If
            End If
        Catch ex As Exception
            _impManager._reportLogWriter.WriteToLog("WebPartsUtilizationDataCollector", "GetLocalizedString()", str, ex.Message)
            Me._impManager._reportLogWriter.WriteToLog(Me._impManager.JobID.ToString, Me._impManager.Url, "", ex.Message)
        End Try
        Return result
    End Function

End Class
