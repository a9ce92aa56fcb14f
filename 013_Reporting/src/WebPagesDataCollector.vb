' Builds a per-web-part report of the .aspx pages in one SharePoint web and inserts it, row by
' row, into the ReportWebPages table. The constructor prepares an adapter whose INSERT command is
' derived from that table. CollectReportData calls PopulateContentDBProperty twice across every
' content database of the web's application: once for the web's page documents, filtered by the
' WebID condition from GetAllWebInSiteCollection, and once for every stored web part's id and
' size. It then opens each page's shared web part manager and writes one row per web part, or one
' row for a page with none. Cancellation is polled through _manager at each level, and errors are
' written to two logs and swallowed so the run carries on.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient

Public Class WebPagesDataCollector
    Implements ICollectReport

#Region "Private objects"
    ''' <summary>
    ''' Supplies JobID, ConnectionString, Url, cancellation polling and the report log writer. The
    ''' constructor also sets its Category to "Site".
    ''' </summary>
    Private _manager As IReportManager
    ''' <summary>
    ''' Staging buffer shaped like ReportWebPages. Rows are added and flushed one at a time and the
    ''' buffer is cleared after every flush, so it never holds more than the row being inserted.
    ''' </summary>
    Private _reportTable As DataTable = New DataTable()
    ''' <summary>
    ''' Its InsertCommand comes from a SqlCommandBuilder over "Select * from ReportWebPages", so the
    ''' column names used in CollectReportData must match that table.
    ''' </summary>
    Private _adapter As SqlDataAdapter = New SqlDataAdapter()
#End Region


    ''' <summary>
    ''' Must run before CollectReportData, because it is what gives _reportTable its columns and
    ''' _adapter its insert command.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "Site"

        _reportTable = New DataTable
        ' The adapter is built on a connection string, not an open connection, so Fill and Update
        ' open and close the connection themselves.
        _adapter = New SqlDataAdapter("Select * from ReportWebPages", _manager.ConnectionString)
        Dim builder As SqlCommandBuilder = New SqlCommandBuilder(_adapter)
        _adapter.InsertCommand = builder.GetInsertCommand()
        ' Fill supplies the columns NewRow relies on, but it also loads every existing report row.
        ' Those rows stay Unchanged, so Update never resends them, and the first Rows.Clear
        ' discards them.
        _adapter.Fill(_reportTable)

    End Sub

    ''' <summary>
    ''' Handles one web per call. It reads pages from the content databases rather than the object
    ''' model, then pairs each page with its web parts through their storage keys.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal lists As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        ' This outer handler has an empty Catch, so anything escaping the inner handler, including
        ' a failure while logging, ends the call silently.
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return
            End If

            Try
                ' And binds tighter than AndAlso, so a Nothing web short-circuits before either
                ' URL check runs, while both checks are always evaluated for a non-null web.
                If web IsNot Nothing AndAlso CommonFunctions.IsValidWeb(web.Url) And CommonFunctions.IsValidURL(web.Url) Then

                    Dim dst As DataSet = New DataSet()
                    Dim dsWebPart As New DataSet()
                    Dim dtPages As New DataTable()
                    Dim pageUrl As String = ""
                    Dim pageTitle As String = ""


                    'Populate the pages of this web from the content databases of its web application
                    dst = PopulateContentDBProperty(web)
                    ' The web-part query does not filter by web: it returns tp_id and tp_size for
                    ' all web parts in each content database.
                    dsWebPart = PopulateContentDBProperty(web, True)

                    If dsWebPart IsNot Nothing Then
                        'To merge multiple Datatables into one datatable
                        For Each dt As DataTable In dsWebPart.Tables
                            ' Merging gives one lookup table, so a web part's storage key is found
                            ' whichever content database held its row.
                            dtPages.Merge(dt)
                        Next
                    End If
                    ' PopulateContentDBProperty never returns Nothing. Its data set holds one
                    ' table per content database whose page query returned rows.
                    If dst IsNot Nothing And dst.Tables.Count > 0 Then
                        For Each Table As DataTable In dst.Tables
                            If _manager.IsCancelRequested(_manager.JobID) Then
                                Return
                            End If

                            If Table IsNot Nothing And Table.Rows.Count > 0 Then
                                Dim tableName As String = Table.TableName
                                Try
                                    ' An exception before the inner Try (a DBNull name, a leaf
                                    ' name without ".aspx", a failing web part manager) is caught
                                    ' by the table-level handler, which skips the rest of this
                                    ' table's rows.
                                    For Each row As DataRow In Table.Rows

                                        Dim dirname As String = row("DirName")
                                        Dim leafname As String = row("LeafName")
                                        pageTitle = String.Empty

                                        If String.IsNullOrEmpty(dirname) Then
                                            ' Example: DirName "sites/hr/Pages" and LeafName
                                            ' "Home.aspx" give "/sites/hr/Pages/Home.aspx". An
                                            ' empty DirName gives "/Home.aspx".
                                            pageUrl = String.Format("/{0}", leafname)
                                        Else
                                            pageUrl = String.Format("/{0}/{1}", dirname, leafname)
                                        End If

                                        ' Page title is the leaf name cut at its last ".aspx" in any
                                        ' case, as the query matches the extension, so "Home.aspx"
                                        ' and "Home.ASPX" give "Home".
                                        pageTitle = leafname.Substring(0, leafname.LastIndexOf(".aspx", StringComparison.OrdinalIgnoreCase))

                                        ' Shared scope reads the page's common web part layout,
                                        ' not any user's personalised view.
                                        Dim limitedWebPartManager As Microsoft.SharePoint.WebPartPages.SPLimitedWebPartManager = web.GetLimitedWebPartManager(pageUrl, System.Web.UI.WebControls.WebParts.PersonalizationScope.Shared)
                                        Dim limitedWebPartCollection As Microsoft.SharePoint.WebPartPages.SPLimitedWebPartCollection = limitedWebPartManager.WebParts

                                        Try


                                            If limitedWebPartManager IsNot Nothing Then
                                                If limitedWebPartCollection.Count > 0 Then

                                                    ' Each web part produces its own report row;
                                                    ' page-level columns are repeated on every one.
                                                    For Each webpart As Object In limitedWebPartCollection
                                                        If _manager.IsCancelRequested(_manager.JobID) Then
                                                            Return
                                                        End If
                                                        Try
                                                            Dim webPageRow As DataRow = _reportTable.NewRow()
                                                            webPageRow("Web_Url") = web.Url
                                                            webPageRow("Web_Title") = web.Title
                                                            webPageRow("Web_Page_Title") = pageTitle
                                                            webPageRow("Web_Page_Url") = pageUrl
                                                            webPageRow("JobID") = _manager.JobID
                                                            webPageRow("Author") = row("SetupPathUser")
                                                            ' The stored times are treated as UTC and converted
                                                            ' to the web's regional time zone before being
                                                            ' written.
                                                            webPageRow("Created_On") = web.RegionalSettings.TimeZone.UTCToLocalTime(CType(row("TimeCreated"), DateTime))
                                                            webPageRow("Last_Modified") = web.RegionalSettings.TimeZone.UTCToLocalTime(CType(row("TimeLastModified"), DateTime))
                                                            ' Bytes become kilobytes rounded to two places, then
                                                            ' pass through the "#.00" string and back to Double.
                                                            ' Example: Size 1536 gives 1.5, formatted "1.50",
                                                            ' stored as 1.5.
                                                            webPageRow("Page_Size") = CDbl(Format(Math.Round(row("Size") / 1024, 2), "#.00"))
                                                            If webpart IsNot Nothing Then
                                                                Dim respectiveWebPartTitle As String = String.Empty
                                                                Try
                                                                    ' webpart is typed Object, so Title is resolved
                                                                    ' late-bound at run time. A part without it throws
                                                                    ' into the Catch below.
                                                                    respectiveWebPartTitle = webpart.Title
                                                                    webPageRow("Web_Part_Title") = respectiveWebPartTitle
                                                                    ' The storage key is the GUID that matches a tp_id
                                                                    ' value in the AllWebparts rows merged into dtPages.
                                                                    Dim g As Guid = limitedWebPartManager.GetStorageKey(webpart)
                                                                    Dim webpartId As String = g.ToString
                                                                    'Select the data from webpart table content datatable and fillout the specific webpart size.
                                                                    Dim drWebParts As DataRow() = dtPages.Select("[tp_id] = '" & webpartId & "'")
                                                                    Dim tpSize As Integer = 0
                                                                    If drWebParts IsNot Nothing AndAlso drWebParts.Length > 0 Then
                                                                        tpSize = CInt(drWebParts(0)("tp_size"))
                                                                        ' Total size adds this web part's stored bytes to
                                                                        ' the page's bytes. Example: Size 10240 plus tp_size
                                                                        ' 2048 is 12288 bytes, giving 12.00.
                                                                        webPageRow("Total_Size") = CDbl(Format(Math.Round((row("Size") + tpSize) / 1024, 2), "#.00"))
                                                                        tpSize = 0
                                                                        drWebParts = Nothing
                                                                    Else
                                                                        ' With no matching web part row, the total falls
                                                                        ' back to the page size alone.
                                                                        webPageRow("Total_Size") = CDbl(Format(Math.Round(row("Size") / 1024, 2), "#.00"))
                                                                    End If
                                                                Catch ex As Exception
                                                                    ' The row is still added after this error. It keeps
                                                                    ' whatever columns were set before the failure, so
                                                                    ' Web_Part_Title or Total_Size may be missing.
                                                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPagesDataCollector", "CollectReportData()-if webpart exist - webpart not nothing", respectiveWebPartTitle, ex.Message)
                                                                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                                                                End Try
                                                            Else
                                                                webPageRow("Total_Size") = CDbl(Format(Math.Round(row("Size") / 1024, 2), "#.00"))
                                                                webPageRow("Web_Part_Title") = String.Empty
                                                            End If

                                                            _reportTable.Rows.Add(webPageRow)
                                                            If webPageRow IsNot Nothing Then
                                                                webPageRow = Nothing
                                                            End If
                                                            Try
                                                                ' Update sends only rows in the Added state, through
                                                                ' the builder's INSERT, so each web part costs one
                                                                ' round trip.
                                                                _adapter.Update(_reportTable)
                                                            Finally
                                                                ' Clearing in Finally removes a row whose insert
                                                                ' failed, so it is not retried with the next row's
                                                                ' Update.
                                                                _reportTable.Rows.Clear()
                                                            End Try
                                                        Catch ex As Exception
                                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPagesDataCollector", "CollectReportData()-webpage doesnot exist- webpart ", ex.Message, web.Url)
                                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                                                        End Try

                                                    Next

                                                Else
                                                    'if page has no webpart
                                                    Dim withoutWbpt As DataRow = _reportTable.NewRow
                                                    ' A page with no web parts still gets one row: empty
                                                    ' part title and Total_Size equal to Page_Size.
                                                    withoutWbpt("Web_Url") = web.Url
                                                    withoutWbpt("Web_Title") = web.Title
                                                    withoutWbpt("Web_Page_Title") = pageTitle
                                                    withoutWbpt("Web_Page_Url") = pageUrl
                                                    withoutWbpt("Author") = row("SetupPathUser")
                                                    withoutWbpt("Created_On") = web.RegionalSettings.TimeZone.UTCToLocalTime(CType(row("TimeCreated"), DateTime))
                                                    withoutWbpt("Last_Modified") = web.RegionalSettings.TimeZone.UTCToLocalTime(CType(row("TimeLastModified"), DateTime))
                                                    withoutWbpt("JobID") = _manager.JobID
                                                    withoutWbpt("Page_Size") = CDbl(Format(Math.Round(row("Size") / 1024, 2), "#.00"))
                                                    withoutWbpt("Total_Size") = CDbl(Format(Math.Round(row("Size") / 1024, 2), "#.00"))
                                                    withoutWbpt("Web_Part_Title") = String.Empty
                                                    _reportTable.Rows.Add(withoutWbpt)
                                                    If withoutWbpt IsNot Nothing Then
                                                        withoutWbpt = Nothing
                                                    End If
                                                    Try
                                                        _adapter.Update(_reportTable)
                                                    Finally
                                                        _reportTable.Rows.Clear()
                                                    End Try
                                                End If
                                            End If
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPagesDataCollector", "CollectReportData()- webpage doesnot exist  - ", web.Url, ex.Message)
                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                                        End Try
                                    Next

                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPagesDataCollector", "CollectReportData()- webpage doesnot exist  - ", ex.Message, tableName, pageUrl, web.Url)
                                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
                                End Try

                            End If
                        Next

                        dst = Nothing
                    End If

                End If

            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPagesDataCollector", "CollectReportData()", web.Url, ex.Message)
                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)

            End Try

        Catch ex As Exception

        End Try
    End Sub

#Region "Support functions to the collect report data"


    ''' <summary>
    ''' Runs one query per content database and returns a data set with one table per database that
    ''' produced rows. When hasWebPart is True it queries web part sizes; otherwise it queries this
    ''' web's .aspx documents. On cancellation it returns what has been collected so far. On an
    ''' exception it logs, skips the remaining databases and returns the partial set.
    ''' </summary>
    Private Function PopulateContentDBProperty(ByVal _web As SPWeb, Optional ByVal hasWebPart As Boolean = False) As DataSet
        Dim _dsContentDbProperty As New DataSet
        Dim _dtContentDBProperty As New DataTable
        Dim _sqlAdapter As SqlDataAdapter = Nothing
        Dim _sqlCon As SqlConnection = Nothing
        Dim _webAppContentDBString As String = ""
        Dim _webAppInfo As SPWebApplication = Nothing
        Dim _sqlStatement As String = ""
        Dim _whereCond As String = ""

        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return _dsContentDbProperty
            End If
            _webAppInfo = _web.Site.WebApplication

            If hasWebPart Then
                ' Selects the id and size pairs that CollectReportData merges into its lookup
                ' table.
                _sqlStatement = "Select tp_size,tp_id from AllWebparts "
            Else
                _whereCond = GetAllWebInSiteCollection(_web)
                ' Example: with _whereCond "WebID='<guid>'" the statement ends "where
                ' Extension='aspx' and (WebID='<guid>')". Distinct drops rows that repeat all six
                ' columns.
                _sqlStatement = "Select distinct DirName,LeafName,TimeCreated,TimeLastModified,Size,SetupPathUser from AllDocs where Extension='aspx' and (" + _whereCond + ")"
            End If


            If _webAppInfo.ContentDatabases.Count > 0 Then

                For Each webAppContentDB As SPContentDatabase In _webAppInfo.ContentDatabases
                    If _manager.IsCancelRequested(_manager.JobID) Then
                        Return _dsContentDbProperty
                    End If
                    _webAppContentDBString = webAppContentDB.DatabaseConnectionString
                    _sqlCon = New SqlConnection(_webAppContentDBString)
                    ' A connection failure throws straight to the Catch, so later databases are
                    ' not queried.
                    _sqlCon.Open()

                    If _sqlCon IsNot Nothing And _sqlCon.State = ConnectionState.Open Then
                        Dim DocPresent As Boolean = False
                        If hasWebPart Then
                            DocPresent = True

                        Else
                            ' An empty condition, from cancellation or an error in
                            ' GetAllWebInSiteCollection, means the page query is not run at all.
                            DocPresent = Not String.IsNullOrEmpty(_whereCond)
                        End If

                        If DocPresent Then
                            _sqlAdapter = New SqlDataAdapter(_sqlStatement, _sqlCon)
                            _dtContentDBProperty = New DataTable
                            _sqlAdapter.Fill(_dtContentDBProperty)
                            ' Tables with no rows are never added, so callers only see tables that
                            ' hold data.
                            If _dtContentDBProperty IsNot Nothing And _dtContentDBProperty.Rows.Count > 0 Then

                                _dsContentDbProperty.Tables.Add(_dtContentDBProperty)

                            End If
                        End If
                    End If
                    ' The connection is closed per database inside the loop, so at most one is
                    ' open at a time.
                    If _sqlCon.State = ConnectionState.Open Then
                        _sqlCon.Close()
                        _sqlCon = Nothing
                    End If
                    If _dtContentDBProperty IsNot Nothing Then
                        _dtContentDBProperty = Nothing
                    End If
                    If _sqlAdapter IsNot Nothing Then
                        _sqlAdapter = Nothing
                    End If
                    _webAppContentDBString = ""

                Next
            End If
            _sqlStatement = ""
            _whereCond = ""

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPagesDataCollector", "PopulateContentDBRecords()", _web.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try

        Return _dsContentDbProperty
    End Function


    ''' <summary>
    ''' Despite iterating nothing, it returns the SQL condition for the given web's ID alone. It
    ''' returns an empty string on cancellation, on a Nothing web, or on an error.
    ''' </summary>
    Private Function GetAllWebInSiteCollection(ByVal _web As SPWeb) As String
        Dim GuidCond As String = ""
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Return GuidCond

            End If
            If _web IsNot Nothing Then

                ' The GUID's ToString output is quoted as a string literal, e.g. " WebID='<guid>'"
                ' before trimming.
                GuidCond = " WebID='" + _web.ID.ToString() + "'"

                ' Trimming removes the leading space, leaving "WebID='<guid>'".
                GuidCond = Trim(GuidCond)

            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebPagesDataCollector", "GetSiteGUID()", _web.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
        End Try

        Return GuidCond
    End Function
#End Region


End Class
