' Collects per-list hit totals for a reporting job by reading usage rows from a per-job SQL table
' and writing one summary row per SharePoint list into ReportListHits. CollectReportData uses the
' manager's Scope and ListTemplates settings to pick which webs and lists to cover, reports
' progress through ProcessUpdater, and calls WriteListHitsInfoIntoDBBasedOnIISLog once per chosen
' list. That method selects the usage rows whose URL starts with the list's root folder path,
' totals their hits, finds the latest access date, then adds a row to the shared _finalTable and
' inserts it through the shared _adapter. The constructor must run first, because it builds the
' insert command and loads the column schema both of these rely on. The job's cancel flag is
' checked before each web and list, and errors are written to both ErrorLog and the manager's
' report log.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.Office.Server.Search.Query
Imports System.DateTime
Imports System.Globalization
Imports System.Security.Permissions
Imports System.Data.SqlClient

Public Class ListHitsDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Report manager supplying the job ID, connection string, scope, template filter, user ID,
    ''' progress updates and cancellation state for the whole run.
    ''' </summary>
    Dim _manager As IReportManager
    ''' <summary>
    ''' Holds at most one pending summary row between NewRow and Update, because every write clears
    ''' the rows straight after inserting.
    ''' </summary>
    Dim _finalTable As DataTable = New DataTable()
    ''' <summary>
    ''' Adapter over ReportListHits whose insert command is generated in the constructor; it is used
    ''' for every row this class writes.
    ''' </summary>
    Dim _adapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter()
    Dim _con As SqlConnection
    ''' <summary>
    ''' Web URLs visited when the scope is neither List nor Site; the constructor replaces this with
    ''' the caller's list.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions()
    ''' <summary>
    ''' Progress counters passed to ProcessUpdater; the web count is reset at the start of each run
    ''' and the list count at the start of each web.
    ''' </summary>
    Dim _updateNoOfWebProcessed As Integer = 0
    Dim _updateNoOfListProcessed As Integer = 0
    Public Sub New(ByVal manager As Reporting.IReportManager, ByVal list As System.Collections.Generic.List(Of String))
        _manager = manager
        ' Category is set on the manager before anything else so the rest of the job sees this
        ' collector as the List report.
        _manager.Category = "List"
        _con = New SqlConnection(_manager.ConnectionString)
        _finalTable = New DataTable()

        ' Fill gives _finalTable the ReportListHits columns that NewRow and the named Item
        ' assignments depend on; rows loaded here are Unchanged, so Update does not insert them
        ' again.
        _adapter = New SqlDataAdapter("Select * from ReportListHits", _manager.ConnectionString)
        ' The builder derives the INSERT statement from the select, so the columns written later
        ' must match those in ReportListHits.
        Dim builder As SqlCommandBuilder = New SqlCommandBuilder(_adapter)
        _adapter.InsertCommand = builder.GetInsertCommand()
        _adapter.Fill(_finalTable)
        ' The field now refers to the caller's list object itself, so the in-place Reverse in
        ' CollectReportData also changes the order of the caller's list.
        ListOfUrlToCalculateData = list
    End Sub
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.sharepoint.splist = Nothing, Optional ByVal listItem As Microsoft.sharepoint.splistitem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            _con.Open()
            ' Cancellation checked before any work; Exit Try leaves the method without processing
            ' anything.
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Try
            End If
            ' List.Reverse works in place, so webs are visited in the opposite order from the list
            ' supplied.
            ListOfUrlToCalculateData.Reverse()
            _updateNoOfWebProcessed = 0
            If _manager.Scope = ScopeType.List Then
                ' List scope covers exactly the one list passed in, so progress is reported as one
                ' web of one and one list of one.
                _manager.ProcessUpdater(web.Title, "", "", 1, 1, 1, 1, _manager.JobID)
                WriteListHitsInfoIntoDBBasedOnIISLog(web, list)
            Else
                Dim listCollection As SPListCollection
                If _manager.Scope = ScopeType.Site Then
                    Try
                        _updateNoOfWebProcessed = 0
                        Dim count As Integer
                        ' The per-job usage table's name is the fixed prefix followed by JobID; a
                        ' count of zero means there is no usage data, and the Site branch then
                        ' writes nothing.
                        Using cmd As New SqlCommand("select count([URL]) from ReportUsageListHitsTable" & _manager.JobID & "", _con)
                            count = CInt(cmd.ExecuteScalar())
                        End Using
                        If (count > 0) Then

                            ' Same distinct set as the reader below, counted first so
                            ' TotalSiteCount is known before any progress update.
                            Using cmdd As New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", _con)
                                _manager.TotalSiteCount = CInt(cmdd.ExecuteScalar())
                            End Using
                            Using cmd As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by URL desc", _con)
                                Using reader As SqlDataReader = cmd.ExecuteReader()
                                    While reader.Read()
                                        Dim strWeb As String = String.Empty
                                        If _manager.IsCancelRequested(_manager.JobID) Then
                                            Exit Try
                                        End If
                                        _updateNoOfWebProcessed += 1
                                        Try
                                            ' Column 2 of the select is AbsoluteUrl, the full
                                            ' address used to open the site and web.
                                            strWeb = reader.GetString(2)
                                            Using _spweb As SPWeb = (New SPSite(strWeb)).OpenWeb()
                                                listCollection = _spweb.Lists
                                                _updateNoOfListProcessed = 0
                                                ' "All" processes every list in the web; any other
                                                ' value is matched against list template names.
                                                If _manager.ListTemplates = "All" Then
                                                    'Select every list present inside the site. Done
                                                    For Each currentList As SPList In listCollection
                                                        _updateNoOfListProcessed += 1
                                                        If _manager.IsCancelRequested(_manager.JobID) Then
                                                            Return
                                                        End If
                                                        _manager.ProcessUpdater(_spweb.Title, currentList.Title, "", _manager.TotalSiteCount, _updateNoOfWebProcessed, listCollection.Count, _updateNoOfListProcessed, _manager.JobID)
                                                        WriteListHitsInfoIntoDBBasedOnIISLog(_spweb, currentList)
                                                    Next
                                                Else
                                                    Dim ListTemplate As SPListTemplate
                                                    Dim templatetype As String = ""
                                                    For Each ListTemplate In _spweb.ListTemplates
                                                        ' Only the template whose Name equals the setting is
                                                        ' used; its Type number is then compared with each
                                                        ' list's BaseTemplate, so lists of other templates
                                                        ' are skipped but still counted in the list
                                                        ' progress.
                                                        If ListTemplate.Name = _manager.ListTemplates Then
                                                            templatetype = ListTemplate.Type
                                                            For Each currentList As SPList In listCollection
                                                                _updateNoOfListProcessed += 1
                                                                If _manager.IsCancelRequested(_manager.JobID) Then
                                                                    Return
                                                                End If
                                                                If (CInt(currentList.BaseTemplate) = CDbl(templatetype)) Then
                                                                    _manager.ProcessUpdater(_spweb.Title, currentList.Title, "", ListOfUrlToCalculateData.Count, _updateNoOfWebProcessed, listCollection.Count, _updateNoOfListProcessed, _manager.JobID)
                                                                    WriteListHitsInfoIntoDBBasedOnIISLog(_spweb, currentList)
                                                                End If

                                                            Next
                                                        End If
                                                    Next
                                                End If


                                            End Using
                                        Catch ex As Exception
                                            ' A failure on one web is logged to both logs and the
                                            ' reader continues with the next web.
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsDataCollector", "CollectReportData", "Processing usage page hits for every web", strWeb, ex.Message)
                                            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
                                        End Try
                                    End While
                                End Using
                            End Using

                        End If
                    Catch ex As Exception
                        ' Failures outside the per-web handler, such as the count queries or
                        ' opening the reader, end the Site branch after logging.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsDataCollector", "CollectReportData", "Scope 1", ex.Message)
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
                    End Try
                Else
                    If _manager.ListTemplates = "All" Then
                        For Each strWeb As String In ListOfUrlToCalculateData
                            Try
                                If _manager.IsCancelRequested(_manager.JobID) Then
                                    Return
                                End If
                                Using currentSPWeb As SPWeb = (New SPSite(strWeb)).OpenWeb()
                                    ' Looks up the job's user by the numeric UserID in this web,
                                    ' then reopens the site with that user's token so the lists
                                    ' enumerated are those that user can see.
                                    Dim _userToken As SPUser = currentSPWeb.AllUsers.GetByID(Convert.ToInt32(_manager.UserID))
                                    Dim _currentSPWeb As SPWeb = (New SPSite(strWeb, _userToken.UserToken)).OpenWeb()
                                    _updateNoOfWebProcessed += 1
                                    listCollection = _currentSPWeb.Lists
                                    _updateNoOfListProcessed = 0
                                    'Select every list present inside the site. Done
                                    For Each currentList As SPList In listCollection
                                        _updateNoOfListProcessed += 1
                                        If _manager.IsCancelRequested(_manager.JobID) Then
                                            Return
                                        End If
                                        _manager.ProcessUpdater(_currentSPWeb.Title, currentList.Title, "", ListOfUrlToCalculateData.Count, _updateNoOfWebProcessed, listCollection.Count, _updateNoOfListProcessed, _manager.JobID)
                                        WriteListHitsInfoIntoDBBasedOnIISLog(_currentSPWeb, currentList)
                                    Next
                                End Using
                            Catch ex As Exception
                                ' Errors are caught per web, so one failing URL is logged and the
                                ' loop moves on to the next.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsDataCollector", "CollectReportData()", ex.Message)
                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
                            End Try
                        Next
                    Else
                        ' Declared outside the loop, so the template Type found in one web is kept
                        ' until a later web finds a matching template.
                        Dim templatetype As String = ""
                        For Each strWeb As String In ListOfUrlToCalculateData
                            Try
                                If _manager.IsCancelRequested(_manager.JobID) Then
                                    Return
                                End If
                                Using currentSPWeb As SPWeb = (New SPSite(strWeb)).OpenWeb()
                                    Dim _userToken As SPUser = currentSPWeb.AllUsers.GetByID(Convert.ToInt32(_manager.UserID))
                                    Dim _currentSPWeb As SPWeb = (New SPSite(strWeb, _userToken.UserToken)).OpenWeb()
                                    _updateNoOfListProcessed = 0
                                    _updateNoOfWebProcessed += 1
                                    listCollection = _currentSPWeb.Lists
                                    Dim ListTemplate1 As SPListTemplate
                                    For Each ListTemplate1 In _currentSPWeb.ListTemplates
                                        If ListTemplate1.Name = _manager.ListTemplates Then
                                            templatetype = ListTemplate1.Type
                                            For Each currentList As SPList In listCollection
                                                _updateNoOfListProcessed += 1
                                                ' Unlike the other loops, cancellation is checked
                                                ' only for lists whose template matches, after the
                                                ' list counter has already advanced.
                                                If CInt(currentList.BaseTemplate) = CDbl(templatetype) Then
                                                    If _manager.IsCancelRequested(_manager.JobID) Then
                                                        Return
                                                    End If
                                                    _manager.ProcessUpdater(_currentSPWeb.Title, currentList.Title, "", ListOfUrlToCalculateData.Count, _updateNoOfWebProcessed, listCollection.Count, _updateNoOfListProcessed, _manager.JobID)
                                                    WriteListHitsInfoIntoDBBasedOnIISLog(_currentSPWeb, currentList)
                                                End If
                                            Next

                                        End If
                                    Next
                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsDataCollector", "CollectReportData()", ex.Message)
                                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
                            End Try
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures outside every inner handler, including opening _con, end the run for this
            ' call after logging the web URL and the list title when a list was given.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsDataCollector", "CollectReportData()", web.Url, If(list IsNot Nothing, list.Title, ""), ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
            Return
        End Try
    End Sub
    ''' <summary>
    ''' Builds and inserts one ReportListHits row for the given list; a list with no usage rows
    ''' still gets a row with zero hits.
    ''' </summary>
    Private Sub WriteListHitsInfoIntoDBBasedOnIISLog(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList)
        Try
            Dim Total_Hits As Long
            Dim Total_bandwidth As Long
            Dim lastAccessDate As DateTime = DateTime.MinValue
            Dim Last_Accessed_Date_Hits As Long
            Dim flag As Boolean = False
            Dim currentListHitTable As New DataTable("SiteUsage")
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Try
            End If
            '-----------------------------------------Fetching usage table-----------------------------------------
            Try
                Using webLevelConnection As New SqlConnection(_manager.ConnectionString)
                    webLevelConnection.Open()
                    Dim webRelativeUrl As String = web.ServerRelativeUrl
                    Dim listRelativeURL As String = list.RootFolder.ServerRelativeUrl
                    ' Uses its own connection instead of _con, so this query does not run on the
                    ' connection that holds the Site-scope reader open.
                    Using webLevelCMD As New SqlCommand("Select * from ReportUsageListHitsTable" & _manager.JobID & " where URL like @listUrl", webLevelConnection)
                        ' The parameter adds a trailing wildcard, so for a root folder of
                        ' "/sites/a/Lists/Tasks" rows such as "/sites/a/Lists/Tasks/AllItems.aspx"
                        ' are included.
                        webLevelCMD.Parameters.AddWithValue("@listUrl", listRelativeURL & "%")
                        Dim webLevelDA As New SqlDataAdapter(webLevelCMD)
                        Dim webLevelDB As New SqlCommandBuilder(webLevelDA)
                        webLevelDA.Fill(currentListHitTable)
                    End Using
                    webLevelConnection.Close()
                End Using
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsDataCollector", "WriteListHitsInfoIntoDBBasedOnIISLog()", "IISBased", ex.Message & vbTab & web.Url)
                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
            End Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Try
            End If
            '----------------------------------------------------------------------------------------------------------

            If Not currentListHitTable Is Nothing Then
                ' With no filter and no sort, this returns every current row of the usage table in
                ' its stored order.
                Dim localDTR() As DataRow = currentListHitTable.Select(Nothing, Nothing, DataViewRowState.CurrentRows)

                '-----------------------------------------------------------------------------------------
                Dim dateTimeProvider As CultureInfo = New CultureInfo(web.Locale.LCID, False)
                Dim dtgmt As DateTime = System.DateTime.UtcNow
                ' Columns are read by position: 3 is the hit count, 4 the access date and 5 the
                ' hits on that date.
                For Each dtr As DataRow In localDTR

                    Dim Row_SiteID As String = CStr(dtr.Item(1))
                    Total_Hits += dtr.Item(3)
                    Total_bandwidth += dtr.Item(6)
                    ' Tracks the newest date and its hits; rows (D1, 5), (D2, 3) and (D2, 4) with
                    ' D2 later than D1 give lastAccessDate D2 and Last_Accessed_Date_Hits 7, while
                    ' rows older than the current newest date add nothing to that count.
                    If (dtr.Item(4) > lastAccessDate) Then
                        lastAccessDate = CDate(dtr.Item(4))
                        Last_Accessed_Date_Hits = dtr.Item(5)
                    ElseIf dtr.Item(4) = lastAccessDate Then
                        Last_Accessed_Date_Hits += dtr.Item(5)
                    End If
                    ' Set by any matching row, so it separates lists that have usage data from
                    ' lists that have none.
                    flag = True
                Next
                Dim aRow As DataRow
                aRow = _finalTable.NewRow
                aRow.Item("JobID") = _manager.JobID
                If flag = True Then
                    aRow.Item("List_URL") = New Uri(web.Url).GetLeftPart(UriPartial.Authority) & list.RootFolder.ServerRelativeUrl
                    aRow.Item("List_Name") = list.Title
                    aRow.Item("Total_Hits") = Total_Hits
                    ' The round trip through the short date string drops the time of day, leaving
                    ' midnight of the last access day.
                    aRow.Item("Last_Accessed_Date") = DateTime.Parse(lastAccessDate.ToShortDateString())
                    aRow.Item("Last_Accessed_Date_Hits") = Last_Accessed_Date_Hits
                Else
                    aRow.Item("List_URL") = New Uri(web.Url).GetLeftPart(UriPartial.Authority) & list.RootFolder.ServerRelativeUrl
                    aRow.Item("List_Name") = list.Title
                    aRow.Item("Total_Hits") = 0
                    aRow.Item("Last_Accessed_Date_Hits") = 0
                End If
                _finalTable.Rows.Add(aRow)
                If Not aRow Is Nothing Then
                    aRow = Nothing
                End If
                ' Update sends only the newly added row through the generated INSERT, and the
                ' clear that follows empties _finalTable for the next list.
                _adapter.Update(_finalTable)
                _finalTable.Rows.Clear()
            End If
            If Not currentListHitTable Is Nothing Then
                currentListHitTable = Nothing
            End If
        Catch ex As Exception
            ' Clearing here keeps a row that failed to insert from being sent again with the next
            ' list's Update.
            _finalTable.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsDataCollector", "WriteListHitsInfoIntoDBBasedOnIISLog()", web.Url, ex.Message)
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
End Class
