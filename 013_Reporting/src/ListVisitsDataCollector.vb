' Turns the IIS log entries stored for the current job into per-visit rows in ReportListVisits,
' resolving each visited .aspx address to a SharePoint list item, folder or view with a title, ID
' and action name. The constructor loads the ReportListVisits schema into an adapter whose insert
' command comes from a command builder, and opens a web under the manager's user.
' CollectReportData reads the log rows and hands them to WriteListVisitsInfoIntoDB, which calls
' the lookup helpers for each row and saves each row as soon as it is built. The helpers share the
' stored list, the stored web URL and three hashtable caches across all rows.
' GetListItemsVisitsCount is a separate later pass that fills the hit-count columns of the rows
' already written for the job.
Imports System.Data.SqlClient
Imports System.Web
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Utilities
Imports Pelvera.Windows.Application.Text
Public Class ListVisitsDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Supplies the connection string, site URL, user ID, job ID, cancellation check and report log
    ''' writer; every method reads it.
    ''' </summary>
    Dim _manager As IReportManager
    ''' <summary>
    ''' Holds only the ReportListVisits schema after the constructor's Fill; each visit row is
    ''' added, saved and cleared before the next one is built.
    ''' </summary>
    Private listVisitsTable As DataTable = New DataTable
    ''' <summary>
    ''' Used only to insert added rows into ReportListVisits, through the insert command generated
    ''' in the constructor.
    ''' </summary>
    Private listVisitsAdapter As SqlDataAdapter = New SqlDataAdapter

    ''' <summary>
    ''' Opened and closed around the log query in CollectReportData.
    ''' </summary>
    Private _connection As SqlConnection
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions
    Private _web As SPWeb
    ''' <summary>
    ''' URL cache shared by two helpers: GetListItemURLUsingUniqueID keys it by integer item ID and
    ''' GetListItemURLUsingURL by decoded URL string, so both kinds of keys live in one table.
    ''' </summary>
    Private _array As Hashtable = New Hashtable
    ''' <summary>
    ''' Item titles cached by decoded URL for GetListItemTitleUsingURL.
    ''' </summary>
    Private _userTitleArray As Hashtable = New Hashtable
    ''' <summary>
    ''' Item titles cached by item ID for GetListItemTitleUsingUniqueID.
    ''' </summary>
    Private _userIDTitleArray As Hashtable = New Hashtable
    ''' <summary>
    ''' Set by CollectReportData; the ID-based lookups call GetItemById on it, so they depend on
    ''' that call having run first.
    ''' </summary>
    Private _list As SPList
    Private _siteUser As SPUser

    ''' <summary>
    ''' Prepares everything the collecting methods need: the report category, the connection, the
    ''' insert adapter and the user-scoped web.
    ''' </summary>
    Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        _connection = New SqlConnection(_manager.ConnectionString)
        '---initialize the datatable
        listVisitsTable = New DataTable
        ' Selecting every column gives the command builder the full column set it needs to
        ' generate the INSERT, and gives NewRow the same columns.
        listVisitsAdapter = New SqlDataAdapter("Select * from ReportListVisits", _manager.ConnectionString)
        Dim listVisitCmdBuilder As New SqlCommandBuilder(listVisitsAdapter)
        listVisitsAdapter.InsertCommand = listVisitCmdBuilder.GetInsertCommand()
        '--fill the datatable
        listVisitsAdapter.Fill(listVisitsTable)

        ' The user is first looked up by ID through a site opened in the current context; a
        ' non-numeric UserID makes Convert.ToInt32 throw out of the constructor.
        Using _site As New SPSite(_manager.Url)
            Using _web As SPWeb = _site.OpenWeb
                _siteUser = _web.AllUsers.GetByID(Convert.ToInt32(_manager.UserID))
            End Using
        End Using
        ' Reopens the site with the user's token. The helpers below use only _web.Url and open
        ' their own SPSite from it.
        _web = New SPSite(_manager.Url, _siteUser.UserToken).OpenWeb
    End Sub

    ''' <summary>
    ''' Sets only _manager; the connection stays Nothing and _web is never opened, so the collecting
    ''' methods depend on the first constructor.
    ''' </summary>
    Sub New(ByVal manager As IReportManager, ByVal reportName As String)
        _manager = manager
    End Sub
    ''' <summary>
    ''' Collects report data
    ''' </summary>
    ''' <param name="web"></param>
    ''' <param name="list"></param>
    ''' <param name="listItem"></param>
    ''' <param name="webApplication"></param>
    ''' <remarks></remarks>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' Stores the list for the ID-based lookups made while the rows are written.
            _list = list
            Dim tempListVisitsTable As DataTable = New DataTable
            Dim tempListVisitsAdapter As SqlDataAdapter = New SqlDataAdapter
            Dim tempListVisitsCmdBuilder As SqlCommandBuilder = New SqlCommandBuilder
            ' The same open connection serves the log query and is closed once
            ' WriteListVisitsInfoIntoDB returns.
            _connection.Open()
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If
            ' Keeps only .aspx page requests with a user name other than "-", the IIS log marker
            ' for a request without an authenticated user. The column order matters: the writer
            ' reads them by position, 0 to 4.
            Using tempListVisitsCmd As New SqlCommand("select uristem,uriQuery,username,[date],[time]  from [dbo].[ReportIISLogEntries] where jobId =" & _manager.JobID & " and uristem like '%.aspx' and username != '-'", _connection)
                tempListVisitsAdapter = New SqlDataAdapter(tempListVisitsCmd)
                tempListVisitsCmdBuilder = New SqlCommandBuilder(tempListVisitsAdapter)
                tempListVisitsAdapter.Fill(tempListVisitsTable)
            End Using
            WriteListVisitsInfoIntoDB(webApplication, web, list, tempListVisitsTable)
            _connection.Close()
        Catch ex As Exception
            ' Failures are logged to both the error log and the report log and are not rethrown,
            ' so the caller carries on.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "CollectReportData()", web.Url, list.RootFolder.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For each log row, works out the item URL, title, ID and action, fills one ReportListVisits
    ''' row and saves it at once. Any exception ends the loop for all remaining rows, while rows
    ''' saved earlier stay in the database.
    ''' </summary>
    Private Sub WriteListVisitsInfoIntoDB(ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication, ByVal web As SPWeb, ByVal list As SPList, ByVal iisData As DataTable)
        Try
            Dim iisDataRowCollection As DataRowCollection = iisData.Rows
            Dim iisDataRow As DataRow
            Dim urlZone As Integer = CommonFunctions.FindUrlZone(_manager.Url)
            For Each iisDataRow In iisDataRowCollection
                ' Cancellation is checked for every row; rows already saved are kept.
                If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                Dim visitRow As DataRow = listVisitsTable.NewRow
                Dim ilURL, ilQuery As String
                ' Positions 0 and 1 are uristem and uriQuery from the log query.
                ilURL = CType(iisDataRow.Item(0), String)
                ilQuery = CType(iisDataRow.Item(1), String)
                Dim ilTotalVQuery As String = ""
                Dim ilTitle As String = ""
                Dim ilListItemURL As String = ""
                Dim ilItemID As Integer = 0
                Dim listURL As Boolean = False
                ' The query shape decides how the item is found. A query that starts with
                ' RootFolder= is folder navigation, resolved by GetListItemFields into the
                ' folder's URL, name and ID.
                If Not String.IsNullOrEmpty(ilQuery) Then
                    If ilQuery.StartsWith("RootFolder=") Then
                        GetListItemFields(ilQuery, ilListItemURL, ilTitle, ilItemID)
                        listURL = True
                    ElseIf ilQuery.StartsWith("View=") Or ilQuery.StartsWith("FolderCTID=") Then
                        If ilQuery.Contains("RootFolder=") Then
                            GetListItemFields(ilQuery, ilListItemURL, ilTitle, ilItemID)
                        ElseIf ilQuery.Contains("View=") Then
                            ' The View parameter need not come first, as after FolderCTID.
                            Dim viewGUID As String = ilQuery.Substring(ilQuery.IndexOf("View="))
                            ' Example: "FolderCTID=x&View=%7bG%7d&Paged=TRUE" gives
                            ' "View=%7bG%7d&Paged=TRUE" from the View= position, "View=%7bG%7d"
                            ' after cutting at the next &, and "%7bG%7d" once the five characters
                            ' of "View=" are dropped.
                            If viewGUID.Contains("&") Then
                                viewGUID = viewGUID.Substring(0, viewGUID.IndexOf("&"))
                            End If
                            viewGUID = viewGUID.Substring(5)
                            ' Strips the URL-encoded braces and turns the encoded hyphen back into
                            ' "-". Only the lowercase escapes are handled, and any text the Guid
                            ' constructor cannot parse throws into the outer Catch.
                            viewGUID = viewGUID.Replace("%7b", "").Replace("%7d", "").Replace("%2d", "-")
                            Dim viewID As Guid = New Guid(viewGUID)
                            ' The view is looked up in the list passed in. When it is found, its
                            ' URL becomes the item URL.
                            Dim view As SPView = list.Views(viewID)
                            If view IsNot Nothing Then
                                ilListItemURL = view.Url
                            End If
                        End If
                        ' Set for both subcases, so the URL and ID fallbacks below are skipped
                        ' even when no view was found.
                        listURL = True
                    End If
                End If
                ' Fallback for other addresses. With no query, the decoded page path is resolved
                ' through SharePoint for the URL, ID and title. With a query, an item ID is parsed
                ' from it and looked up in _list.
                If Not listURL Then
                    If String.IsNullOrEmpty(ilQuery) Then
                        ' DBNVL with replace set turns every & into a carriage return before URL
                        ' decoding.
                        ilListItemURL = GetListItemURLUsingURL(HttpUtility.UrlDecode(CType(DBNVL(ilURL, True), String)))
                        ilItemID = GetListItemUniqueID("", HttpUtility.UrlDecode(CType(DBNVL(ilURL, True), String)))
                        ilTitle = GetListItemTitleUsingURL(HttpUtility.UrlDecode(CType(DBNVL(ilURL, True), String)))
                    Else
                        ilItemID = GetListItemUniqueID(ilQuery, "")
                        ' Only a positive parsed ID is looked up; 0 means no ID was found or
                        ' parsing failed.
                        If ilItemID > 0 Then
                            ilListItemURL = GetListItemURLUsingUniqueID(ilQuery, ilItemID)
                            ilTitle = GetListItemTitleUsingUniqueID(ilQuery, ilItemID)
                        End If
                    End If
                End If
                ' Full visited address: the decoded path, plus "?" and the decoded query when
                ' there is one. Example: path "/Lists/T/DispForm.aspx" and query "ID=4&Source=x"
                ' give "/Lists/T/DispForm.aspx?ID=4", a carriage return, then "Source=x", because
                ' DBNVL replaced the &.
                If String.IsNullOrEmpty(ilQuery) Then
                    ilTotalVQuery = HttpUtility.UrlDecode(CType(DBNVL(ilURL, True), String))
                Else
                    ilTotalVQuery = HttpUtility.UrlDecode(CType(DBNVL(ilURL, True), String)) & "?" & HttpUtility.UrlDecode(CType(DBNVL(ilQuery, True), String))
                End If
                ' A bare AllItems.aspx request takes the page path without its first character as
                ' the item URL; the leading slash is put back further down.
                If String.IsNullOrEmpty(ilQuery) And ilTotalVQuery.EndsWith("AllItems.aspx") Then
                    ilListItemURL = Trim(ilTotalVQuery.Substring(1))
                End If

                ' Sort requests always use the page path without its first character, overriding
                ' any URL found above.
                If ilQuery.StartsWith("SortField=") Then
                    ilListItemURL = Trim(ilURL.Substring(1))
                End If
                ' Last resort: the raw uristem.
                If String.IsNullOrEmpty(ilListItemURL) Then
                    ilListItemURL = Trim(ilURL)
                End If
                ' The action is derived from the decoded full address and the raw query.
                Dim sAction As String = GetAction(ilTotalVQuery, ilQuery)
                If Not String.IsNullOrEmpty(Trim(ilListItemURL)) Then
                    ' Normalizes the item URL: "+" becomes a space, a leading slash is ensured
                    ' except on the deleted marker, and one trailing slash is dropped. Then
                    ' web.Url is prefixed. Example: "Lists/Tasks/" is stored as web.Url followed
                    ' by "/Lists/Tasks".
                    ilListItemURL = ilListItemURL.Replace("+", " ")
                    If Not ilListItemURL.StartsWith("/") And ilListItemURL <> "<Item deleted>" Then
                        ilListItemURL = "/" & ilListItemURL
                    End If
                    If ilListItemURL.EndsWith("/") Then
                        ilListItemURL = ilListItemURL.Remove(ilListItemURL.Length - 1)
                    End If
                    visitRow("Item_URL") = web.Url & Trim(ilListItemURL)
                End If
                ' Blank titles become "<Blank>", so the following check always passes and
                ' Item_Name is always set.
                If String.IsNullOrEmpty(Trim(ilTitle)) Then
                    ilTitle = "<Blank>"
                End If
                If Not String.IsNullOrEmpty(Trim(ilTitle)) Then
                    visitRow("Item_Name") = Trim(ilTitle)
                End If
                ' Item_ID stays unset (DBNull) when no positive ID was found or the item was
                ' reported deleted.
                If ilItemID > 0 AndAlso ilListItemURL <> "<Item deleted>" Then
                    visitRow("Item_ID") = ilItemID
                End If

                If ilTotalVQuery.EndsWith("/") Then
                    ilTotalVQuery = ilTotalVQuery.Remove(ilTotalVQuery.Length - 1)
                End If
                visitRow("Item_Visit_URL") = ilTotalVQuery
                If Not String.IsNullOrEmpty(sAction) Then
                    visitRow("Action") = sAction
                End If
                visitRow("Visited_By") = iisDataRow.Item(2)

                ' The log's date and time columns are joined with a space and parsed in the
                ' current culture; a value that cannot be parsed throws and ends the loop.
                Dim _visitedOn As DateTime = Convert.ToDateTime(iisDataRow.Item(3) + " " + iisDataRow.Item(4))
                visitRow("Visited_On") = _visitedOn
                visitRow("JobID") = _manager.JobID
                ' Both counts start at 0; GetListItemsVisitsCount fills them in a later pass.
                visitRow("total_Visit_Count") = 0
                visitRow("visit_Count") = 0
                listVisitsTable.Rows.Add(visitRow)
                If visitRow IsNot Nothing Then
                    visitRow = Nothing
                End If
                ' Saving and clearing after every row keeps at most one pending row in the table,
                ' so a later failure cannot lose rows saved before it.
                listVisitsAdapter.Update(listVisitsTable)
                listVisitsTable.Rows.Clear()
            Next
        Catch ex As Exception
            ' Drops the unsaved row so the shared table is empty for the next call.
            listVisitsTable.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "WriteListVisitsInfoIntoDB()", iisData.Rows.Count, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' GetListItemFields 
    ''' </summary>
    ''' <param name="uriQuery"></param>
    ''' <param name="title"></param>
    ''' <param name="itemID"></param>
    ''' <param name="url"></param>
    ''' <remarks></remarks>
    Function GetListItemFields(ByVal uriQuery As String, ByRef url As String, ByRef title As String, ByRef itemID As Integer) As Boolean
        ' Resolves a RootFolder= parameter to the folder's name, URL and item ID through the ByRef
        ' arguments. It returns True once parsing is done, even when no folder was found, and
        ' leaves the outputs untouched in that case. It returns False on cancellation or an
        ' exception.
        Dim folderURL As String = ""
        Dim valueStr As String = ""
        Dim allValues() As String
        Dim folder As SPFolder = Nothing
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return False
            ' When the query starts with RootFolder=, the value is the text after those 11
            ' characters up to the first &. Example: "RootFolder=%2fLists%2fDocs&View=x" gives
            ' "%2fLists%2fDocs". Otherwise the query is split on & and the first parameter
            ' starting with RootFolder= is used.
            If uriQuery.StartsWith("RootFolder=") Then
                If uriQuery.Contains("&") Then
                    folderURL = uriQuery.Substring(0, uriQuery.IndexOf("&"))
                    folderURL = folderURL.Substring(11)
                Else
                    folderURL = uriQuery.Substring(11)
                End If
            Else
                allValues = uriQuery.Split("&"c)
                For i As Integer = 0 To allValues.Length - 1
                    valueStr = allValues(i)
                    If valueStr.StartsWith("RootFolder=") Then
                        folderURL = valueStr.Substring(12)
                        Exit For
                    End If
                Next
            End If
            If Not String.IsNullOrEmpty(folderURL) Then
                ' Looked up through a freshly opened site on the stored web URL.
                folder = GetListFolderItemInstanceUsingURL(folderURL)
                If folder IsNot Nothing Then
                    title = folder.Name
                    url = folder.Url
                    ' The folder URL is used in two forms: with every "2f" or "2F" turned into "/"
                    ' for the ID lookup, and with them removed for the URL that is returned.
                    url = url.Replace("2f", "/")
                    url = url.Replace("2F", "/")
                    itemID = GetListItemUniqueID("", Trim(url))
                    url = folder.Url
                    url = url.Replace("2f", "")
                    url = url.Replace("2F", "")
                End If
            End If
            Return True
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemFields()", "uriQuery=" & uriQuery, "folderURL=" & folderURL, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        Finally
            If folder IsNot Nothing Then
                folder = Nothing
            End If
        End Try
        Return False
    End Function
    ''' <summary>
    ''' GetListFolderItemInstanceUsingURL
    ''' </summary>
    ''' <param name="iisLogURL"></param>
    ''' <remarks></remarks>
    Function GetListFolderItemInstanceUsingURL(ByVal iisLogURL As String) As SPFolder
        ' Returns the folder for a server-relative URL from a site opened on the stored web URL.
        ' It returns Nothing on cancellation, an empty URL or an exception, and the exception is
        ' logged.
        Dim site As SPSite = Nothing
        Dim siteWeb As SPWeb = Nothing
        Dim folder As SPFolder = Nothing
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return folder
            If iisLogURL <> "" Then
                site = New SPSite(_web.Url)
                If site IsNot Nothing Then
                    siteWeb = site.OpenWeb()
                    If siteWeb IsNot Nothing Then
                        folder = siteWeb.GetFolder(iisLogURL)
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListFolderItemInstanceUsingURL()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        Finally
            site = Nothing
            siteWeb = Nothing
        End Try
        Return folder
    End Function

    ''' <summary>
    ''' GetListItemUniqueID
    ''' </summary>
    ''' <param name="iisLogQuery"></param>
    ''' <param name="iisLogURL"></param>
    ''' <remarks></remarks>
    Function GetListItemUniqueID(ByVal iisLogQuery As String, ByVal iisLogURL As String) As Integer
        ' Finds an item ID in one of two ways. A non-empty query is parsed for an ID parameter;
        ' otherwise a URL is resolved with GetListItem. It returns 0 when nothing is found, on
        ' cancellation, or when the value is not a number, because the failed conversion is caught
        ' before the assignment.
        Dim valueStr As String = ""
        Dim listItemID As Integer = 0
        Dim value As String = ""
        Dim site As SPSite = Nothing
        Dim siteWeb As SPWeb = Nothing
        Dim listItem As SPListItem = Nothing
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return listItemID
            If Not String.IsNullOrEmpty(iisLogQuery) Then
                ' A query that starts with "ID" skips three characters and reads up to the first
                ' &. Example: "ID=42&Source=x" gives 42.
                If iisLogQuery.StartsWith("ID") Then
                    value = iisLogQuery.Substring(3)
                    If value.Contains("&") Then
                        listItemID = CType(value.Substring(0, value.IndexOf("&")), Integer)
                    Else
                        listItemID = CType(value, Integer)
                    End If
                ElseIf iisLogQuery.Contains("p_ID") Or iisLogQuery.Contains("ID=") Or Not iisLogQuery.Contains("FolderCTID=") Then
                    Dim allValues() As String = iisLogQuery.Split("&"c)
                    For i As Integer = 0 To allValues.Length - 1
                        valueStr = allValues(i)
                        If valueStr.StartsWith("p_ID") Then
                            If valueStr.Contains("p_ID") Then
                                listItemID = CType(valueStr.Substring(5), Integer)
                                Exit For
                            Else
                                Exit For
                            End If
                        ElseIf valueStr.StartsWith("ID=") Then
                            If valueStr.Contains("ID=") Then
                                listItemID = CType(valueStr.Substring(3), Integer)
                                Exit For
                            Else
                                Exit For
                            End If
                        End If
                    Next
                End If
            ElseIf iisLogURL <> "" Then
                site = New SPSite(_web.Url)
                If site IsNot Nothing Then
                    siteWeb = site.OpenWeb()
                    If siteWeb IsNot Nothing Then
                        ' Only the part of the URL before the first & is resolved.
                        If iisLogURL.Contains("&") Then
                            iisLogURL = iisLogURL.Substring(0, iisLogURL.IndexOf("&"))
                        End If
                        listItem = siteWeb.GetListItem(iisLogURL)
                        If listItem IsNot Nothing Then
                            listItemID = listItem.ID
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemUniqueID()", "URL=" & iisLogURL, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        Finally
            listItem = Nothing
            siteWeb = Nothing
            site = Nothing
        End Try
        Return listItemID
    End Function

    ''' <summary>
    ''' Normalizes a database value. DBNull becomes a single space. Without replace, the value is
    ''' returned as it is. With replace, an empty value (Nothing compares equal to "" in VB) is
    ''' returned as it is, and anything else becomes a string with each &amp; replaced by a carriage
    ''' return. An exception returns "".
    ''' </summary>
    Function DBNVL(ByVal info As Object, Optional ByVal replace As Boolean = False) As Object
        Try
            If IsDBNull(info) Then
                Return " "
            Else
                If Not replace Then
                    Return info
                Else
                    If info = "" Then
                        Return info
                    Else
                        Return info.ToString.Replace("&", vbCr)
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "DBNVL()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' GetListItemURLUsingUniqueID
    ''' </summary>
    ''' <param name="iisLogQuery"></param>
    ''' <param name="listItemID"></param>
    ''' <remarks></remarks>
    Function GetListItemURLUsingUniqueID(ByVal iisLogQuery As String, ByVal listItemID As Integer) As String
        ' Returns the HTML-encoded URL of an item in _list, caching it in _array by ID. An
        ' exception whose message equals the out-of-range text returns "<Item deleted>"; that
        ' result is not cached, so every later row with the same ID tries again.
        Dim listItemURL As String = ""
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return listItemURL
            If _array.ContainsKey(listItemID) Then
                listItemURL = _array(listItemID)
            Else
                Dim listItem As SPListItem = Nothing
                Try
                    listItem = _list.GetItemById(listItemID)
                    If listItem IsNot Nothing Then
                        listItemURL = SPEncode.HtmlEncode(listItem.Url)
                        _array.Add(listItemID, listItemURL)
                    End If
                Catch ex As Exception
                    If ex.Message = "Value does not fall within the expected range." Then
                        listItemURL = "<Item deleted>"
                    End If
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemURLUsingUniqueID() - Getting list item URL using ID", ex.Message, listItemID)
                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
                End Try
                ' Resets only the local copies; the caller's value is unaffected.
                listItemID = Nothing
                listItem = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemURLUsingUniqueID()", ex.Message, iisLogQuery)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        End Try
        Return listItemURL
    End Function
    ''' <summary>
    ''' GetListItemURLUsingURL
    ''' </summary>
    ''' <param name="iisLogURL"></param>
    ''' <remarks></remarks>
    Function GetListItemURLUsingURL(ByVal iisLogURL As String) As String
        ' Returns the HTML-encoded URL for a decoded page path, caching it in _array by that path.
        ' An empty result from a missing item is cached too, so repeated paths skip SharePoint.
        ' Exceptions are not cached, and only the exact "file not found" message turns into "<Item
        ' deleted>".
        Dim listItemURL As String = ""
        Dim site As SPSite = Nothing
        Dim siteWeb As SPWeb = Nothing
        Dim listItem As SPListItem = Nothing
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return listItemURL
            If iisLogURL <> "" Then
                If _array.ContainsKey(iisLogURL) Then
                    listItemURL = _array(iisLogURL)
                Else
                    site = New SPSite(_web.Url)
                    If site IsNot Nothing Then
                        siteWeb = site.OpenWeb()
                        If siteWeb IsNot Nothing Then
                            listItem = siteWeb.GetListItem(iisLogURL)
                            If listItem IsNot Nothing Then
                                listItemURL = SPEncode.HtmlEncode(listItem.Url)
                            End If
                            _array.Add(iisLogURL, listItemURL)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            If ex.Message = "The system cannot find the file specified." Then
                listItemURL = "<Item deleted>"
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemURLUsingURL()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        Finally
            site = Nothing
            siteWeb = Nothing
            listItem = Nothing
        End Try
        Return listItemURL
    End Function
    ''' <summary>
    ''' GetListItemTitleUsingURL
    ''' </summary>
    ''' <param name="iisLogURL"></param>
    ''' <remarks></remarks>
    Function GetListItemTitleUsingURL(ByVal iisLogURL As String) As String
        ' Returns a title for a decoded page path, cached by path in _userTitleArray. In libraries
        ' the item Name is used. In other lists a file's Title or a folder's Name is used, and any
        ' other object type gives "". An exception gives "" unless its message equals this exact
        ' text, which gives "<Item deleted>". The caller turns "" into "<Blank>".
        Dim listItemTitle As String = ""
        Dim site As SPSite = Nothing
        Dim siteWeb As SPWeb = Nothing
        Dim listItem As SPListItem = Nothing
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return listItemTitle
            If iisLogURL <> "" Then
                If _userTitleArray.ContainsKey(iisLogURL) Then
                    listItemTitle = _userTitleArray(iisLogURL)
                Else
                    site = New SPSite(_web.Url)
                    If site IsNot Nothing Then
                        siteWeb = site.OpenWeb()
                        If siteWeb IsNot Nothing Then
                            listItem = siteWeb.GetListItem(iisLogURL)
                            If listItem IsNot Nothing Then
                                If objCommonFunctions.IsLibrary(listItem.ParentList) Then
                                    listItemTitle = SPEncode.HtmlEncode(listItem.Name)
                                Else
                                    If listItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                        listItemTitle = SPEncode.HtmlEncode(listItem.Title)
                                    ElseIf listItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                        listItemTitle = SPEncode.HtmlEncode(listItem.Name)
                                    End If
                                End If
                            End If
                            _userTitleArray.Add(iisLogURL, listItemTitle)

                            listItem = Nothing
                        End If
                        siteWeb = Nothing
                    End If
                    site = Nothing
                End If
            End If
        Catch ex As Exception
            If ex.Message = "The system cannot find the file specified. (Exception from HRESULT: 0x80070002)" Then
                listItemTitle = "<Item deleted>"
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemTitleUsingURL()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        Finally
            site = Nothing
            siteWeb = Nothing
            listItem = Nothing
        End Try
        Return listItemTitle
    End Function
    ''' <summary>
    ''' GetListItemTitleUsingUniqueID
    ''' </summary>
    ''' <param name="iisLogQuery"></param>
    ''' <param name="listItemID"></param>
    ''' <remarks></remarks>
    Function GetListItemTitleUsingUniqueID(ByVal iisLogQuery As String, ByVal listItemID As Integer) As String
        ' Returns a title for an item ID in _list. The item's URL is first tried as a folder, and
        ' an existing folder supplies its name. Only when that fails does the library/file/folder
        ' rule of GetListItemTitleUsingURL apply. Folder names are not added to the cache, so
        ' repeat visits to a folder look it up again.
        Dim listItemTitle As String = ""
        Dim siteWeb As SPWeb = Nothing
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return listItemTitle
            If _userIDTitleArray.ContainsKey(listItemID) Then
                listItemTitle = _userIDTitleArray(listItemID)
            Else
                Dim listItem As SPListItem = Nothing
                Try
                    listItem = _list.GetItemById(listItemID)
                    Dim flag As Boolean = False
                    Try
                        Dim listItemURL As String = listItem.Url
                        ' A failure in this folder probe is logged and falls through to the
                        ' item-based title.
                        siteWeb = New SPSite(_web.Url).OpenWeb
                        Dim itemFolder As SPFolder = siteWeb.GetFolder(listItemURL)
                        If itemFolder IsNot Nothing AndAlso itemFolder.Exists Then
                            listItemTitle = siteWeb.GetFolder(listItemURL).Name
                            flag = True
                        End If

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemTitleUsingUniqueID() - Getting list item Folder using ID", ex.Message, listItemID)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
                    End Try

                    If listItem IsNot Nothing AndAlso flag = False Then
                        If objCommonFunctions.IsLibrary(listItem.ParentList) Then
                            listItemTitle = SPEncode.HtmlEncode(listItem.Name)
                        Else
                            If listItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                listItemTitle = SPEncode.HtmlEncode(listItem.Title)
                            ElseIf listItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                listItemTitle = SPEncode.HtmlEncode(listItem.Name)
                            End If
                        End If
                        _userIDTitleArray.Add(listItemID, listItemTitle)
                    End If
                Catch ex As Exception
                    ' A failure of GetItemById itself, with the out-of-range message, marks the
                    ' item as deleted; other messages leave the title empty.
                    If ex.Message = "Value does not fall within the expected range." Then
                        listItemTitle = "<Item deleted>"
                    End If
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemTitleUsingUniqueID() - Getting list item using ID", ex.Message, listItemID)
                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
                End Try
                listItemID = Nothing
                listItem = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemTitleUsingUniqueID()", ex.Message, iisLogQuery)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        End Try
        Return listItemTitle
    End Function
    ''' <summary>
    ''' Gets the user action name corresponding to the given string
    ''' </summary>
    ''' <param name="url"></param>
    ''' <param name="uriQuery"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetAction(ByVal url As String, ByVal uriQuery As String) As String
        ' Maps a visit to an action name, and the first matching rule wins. An empty query gives
        ' "View item", and the SortField= and Mode= prefixes come next. After that, page names are
        ' searched anywhere in the decoded full address, query included. Example:
        ' "/Lists/T/EditForm.aspx?ID=3" gives "Edit properties". Anything else gives "View items".
        Dim sAction As String = ""
        If uriQuery = "" Then
            sAction = "View item"
        ElseIf uriQuery.StartsWith("SortField=") Then
            sAction = "Sort item fields"
        ElseIf uriQuery.StartsWith("Mode=") Then
            sAction = "Upload item"
        ElseIf url.Contains("EditForm.aspx") Then
            sAction = "Edit properties"
        ElseIf url.Contains("DispForm.aspx") Then
            sAction = "View properties"
        ElseIf url.Contains("AllItems.aspx") Then
            sAction = "View items"
        ElseIf url.Contains("NewForm.aspx") Then
            sAction = "New item"
        Else
            sAction = "View items"
        End If
        Return sAction
    End Function
    ''' <summary>
    ''' GetListItemsVisitsCount
    ''' </summary>
    ''' <remarks></remarks>
    Sub GetListItemsVisitsCount()
        ' Separate pass run after the rows are written. It first clears the two count columns of
        ' ListVisits. Then it sets Total_Visit_Count to the number of this job's rows sharing an
        ' Item_URL, and Visit_Count to the number sharing both Item_URL and Item_Visit_URL.
        ' Example: three rows for one item, two with the same visit URL, get a total of 3 each,
        ' and visit counts of 2, 2 and 1.
        Dim dt As DataTable
        Dim SQL As String
        Dim toCount = False
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub

            Dim cntn As New SqlConnection(_manager.ConnectionString)
            cntn.Open()

            ' The VB Err object is cleared before each step; a non-zero Err.Number after a grouped
            ' query is treated as a failed query and skips that update loop.
            Err.Clear()
            SQL = "UPDATE ListVisits SET [VisitCount] = null"
            Err.Clear()
            objCommonFunctions.ExecuteQuery(SQL, cntn, "")
            SQL = "UPDATE ListVisits SET [TotalVisitCount] = null"
            Err.Clear()
            objCommonFunctions.ExecuteQuery(SQL, cntn, "")

            SQL = ""
            ' One row per distinct Item_URL in the job, with its row count as Hits.
            Dim SQLstring As String = "Select [Item_URL], count([Item_URL]) as Hits from ReportListVisits where jobID = " & _manager.JobID & " Group By [Item_URL]"
            Dim perID As String = ""
            toCount = False

            dt = CommonFunctions.OpenQuery(SQLstring, cntn, perID, toCount)
            If Err.Number Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemsVisitsCount() - Open Recordset", "")
            Else
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim moreRows As DataRowCollection = dt.Rows
                    Dim r As DataRow

                    For Each r In moreRows
                        If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                        ' Groups with an empty Item_URL are skipped; their rows keep the initial
                        ' count of 0.
                        If r.Item("Item_URL").ToString <> "" Then
                            ' The count and job ID are written into the SQL text, while the URL is
                            ' passed as a parameter. A failed update is logged and the loop moves
                            ' on.
                            SQL = "UPDATE ReportListVisits SET [Total_Visit_Count] = " & r.Item("Hits") & " WHERE [Item_URL] = @ItemURL and jobId = " & _manager.JobID & " "
                            Try
                                Using updateCmd As New SqlCommand(SQL, cntn)
                                    updateCmd.Parameters.AddWithValue("@ItemURL", r.Item("Item_URL"))
                                    updateCmd.ExecuteNonQuery()
                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & SQL)
                            End Try
                        End If

                        SQL = ""
                    Next
                End If
            End If
            If Not dt Is Nothing Then
                dt = Nothing
            End If
            ' Grouping by both URLs gives the per-address hit count for each item.
            Dim SQLstring2 As String = "Select [Item_URL],[Item_Visit_URL], count([Item_Visit_URL]) as Hits from ReportListVisits where jobId = " & _manager.JobID & " Group By [Item_URL],[Item_Visit_URL]"
            Dim perID1 As String = ""
            toCount = False
            dt = CommonFunctions.OpenQuery(SQLstring2, cntn, perID1, toCount)
            If Err.Number Then
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemsVisitsCount() - Open Recordset", Err.Number & vbTab & Err.Description)
            Else
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    Dim moreRows As DataRowCollection = dt.Rows
                    Dim r As DataRow
                    For Each r In moreRows
                        If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                        If r.Item("Item_URL").ToString <> "" Then
                            ' Matches on both URLs so that each (item, visit address) group
                            ' receives its own count.
                            SQL = "UPDATE ReportListVisits SET [Visit_Count] = " & r.Item("Hits") & " WHERE [Item_Visit_URL] = @ItemVisitURL and [Item_URL] = @ItemURL and jobId = " & _manager.JobID
                            Err.Clear()
                            Try
                                Using updateCmd As New SqlCommand(SQL, cntn)
                                    updateCmd.Parameters.AddWithValue("@ItemVisitURL", r.Item("Item_Visit_URL"))
                                    updateCmd.Parameters.AddWithValue("@ItemURL", r.Item("Item_URL"))
                                    updateCmd.ExecuteNonQuery()
                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemsVisitsCount() - Execute Query", Err.Number & vbTab & Err.Description & vbTab & SQL)
                            End Try
                        End If
                        SQL = ""
                    Next
                End If
            End If
            If Not dt Is Nothing Then
                dt = Nothing
            End If
            cntn.Close()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListVisitsDataCollector", "GetListItemsVisitsCount()", ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, "", ex.Message)
        End Try
    End Sub

End Class
