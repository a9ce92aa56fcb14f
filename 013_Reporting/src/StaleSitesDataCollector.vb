' Builds the Stale Sites report: it walks a set of SharePoint webs, skips those with usage hits
' for the current job, and inserts a row into ReportStaleSites for each remaining web whose last
' item modification and last change-log entry both fall outside the report's date range.
' CollectReportData picks the webs according to manager.Scope: from the job's URL tables, from the
' list given to the constructor, or from the single web passed in. Each web goes through
' GetUnmodifieddSites and then WriteStaleSitesBasedonIISLog. That method calls GetWebChanges,
' which relies on GetStartAndEndTokens to build the change query. The IReportManager supplies the
' job id, date settings, connection string, cancellation and progress reporting, and each catch
' here logs to both the error log and the report log without rethrowing.
Imports Pelvera.DockitSPMgrService.Logging
Imports System.Text
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.Office.Server.Search
Imports Microsoft.SharePoint.Publishing

Public Class StaleSitesDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Shared with the caller and read throughout for JobID, Scope, ReportName, date settings and
    ''' cancellation; the constructor also writes its Category.
    ''' </summary>
    Private manager As IReportManager
    ''' <summary>
    ''' Gets the ReportStaleSites schema in the constructor and is only a staging buffer: each stale
    ''' web is added as one row, pushed through _sda and cleared again.
    ''' </summary>
    Private _dt As New DataTable
    ''' <summary>
    ''' Replaced in the constructor by an adapter over ReportStaleSites whose InsertCommand comes
    ''' from a SqlCommandBuilder.
    ''' </summary>
    Dim _sda As New SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Connection used only by the Scope 3 branch of CollectReportData; GetUnmodifieddSites opens
    ''' its own connection because this one may be busy with an open reader.
    ''' </summary>
    Dim con As SqlClient.SqlConnection
    ''' <summary>
    ''' URLs walked when Scope is 2; the constructor replaces this with the caller's list object.
    ''' </summary>
    Public ListOfUrlToCalculateData As New System.Collections.Generic.List(Of String)
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Running position for ProcessUpdater progress, reset at the start of each CollectReportData
    ''' call.
    ''' </summary>
    Dim loopcnt As Integer = 0

    Public Sub New(ByVal manager As IReportManager,ByVal list As System.Collections.Generic.List(Of String))
        Me.manager = manager
        Me.manager.Category = "Site"
        ' Created here but opened and closed only inside CollectReportData.
        Me.con = New SqlConnection(Me.manager.ConnectionString)
        _dt = New DataTable
        ' The SELECT * gives the adapter the column layout the command builder needs to derive an
        ' INSERT for ReportStaleSites.
        _sda = New SqlClient.SqlDataAdapter("Select * from ReportStaleSites", Me.manager.ConnectionString)
        Dim cmdBuilder As New SqlCommandBuilder(_sda)
        _sda.InsertCommand = cmdBuilder.GetInsertCommand()
        ' Fill gives _dt its columns so NewRow in WriteStaleSitesBasedonIISLog has the right
        ' schema; any rows it loads stay Unchanged, so Update does not resend them.
        _sda.Fill(_dt)
        ListOfUrlToCalculateData = list

    End Sub


    ''' <summary>
    ''' Entry point from the report framework. Only Web is read here; the other optional parameters
    ''' are ignored. Scope 3 and 2 reopen each web by URL, and Scope 1 uses the web that was passed
    ''' in.
    ''' </summary>
    Public Sub CollectReportData(Web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            ' Progress restarts at zero for each call, so the counts given to ProcessUpdater
            ' describe this run only.
            loopcnt = 0

            If manager.Scope = 3 Then
                Try
                    con.Open()

                    Dim count As Integer = 0

                    ' The URL table name is built from the job id, so each job has its own table.
                    ' Nothing else runs unless that table holds at least one URL.
                    Using cmd As New SqlCommand("select count([URL]) from ReportStaleSitesURLTable" & manager.JobID & "", con)
                        count = cmd.ExecuteScalar()
                    End Using

                    If count > 0 Then

                        ' The distinct count becomes TotalSiteCount, the denominator shown in
                        ' progress updates while the reader below is consumed.
                        Using command As New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", con)
                            manager.TotalSiteCount = command.ExecuteScalar()
                        End Using
                        ' Column 2 is AbsoluteUrl, which opens the web. Rows come newest ID first.
                        Using cmd As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by ID desc", con)
                            Using reader As SqlDataReader = cmd.ExecuteReader
                                While reader.Read
                                    ' Exit Sub leaves the Using blocks, so the reader and command
                                    ' are disposed, but con.Close below is skipped and con stays
                                    ' open.
                                    If manager.IsCancelRequested(manager.JobID) Then
                                        Exit Sub
                                    End If
                                    Dim AbsoluteUrl As String = String.Empty
                                    loopcnt = loopcnt + 1
                                    ' The per-row Try means that one web that fails to open or
                                    ' process is logged with its URL and the loop continues with
                                    ' the next row.
                                    Try
                                        AbsoluteUrl = reader.GetString(2)
                                        Using _site As New Microsoft.SharePoint.SPSite(AbsoluteUrl)
                                            Using spweb As Microsoft.SharePoint.SPWeb = _site.OpenWeb
                                                manager.ProcessUpdater(spweb.Title, "", "", manager.TotalSiteCount, loopcnt, 0, 0, manager.JobID)
                                                ' Passes the server-relative URL, which
                                                ' GetUnmodifieddSites matches against the URL
                                                ' columns of the report tables.
                                                GetUnmodifieddSites(spweb.ServerRelativeUrl)

                                            End Using
                                        End Using
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "CollectReportData()", "Processing Stale Sites for All Webs", AbsoluteUrl, ex.Message)
                                        manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)

                                    End Try
                                End While
                            End Using
                        End Using
                        ' After the walk, the job's URL table is cleared for every URL beginning
                        ' with the passed web's root folder URL; RootFolder.Url falls back to an
                        ' empty string, and '' + '%' matches every row.
                        Using cmd As New SqlCommand("delete from ReportStaleSitesURLTable" & manager.JobID & " where [URL] like @url + '%'", con)
                            cmd.Parameters.AddWithValue("@url", If(web.RootFolder.Url, String.Empty))
                            cmd.ExecuteNonQuery()
                        End Using
                    End If
                    con.Close()
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "CollectReportData()", ex.Message)
                    manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
                End Try
            ElseIf manager.Scope = 2 Then
                Try
                    ' Reverse works in place on the list object handed to the constructor, so the
                    ' caller's list also changes order and a second call would flip it back.
                    ListOfUrlToCalculateData.Reverse()
                    For Each url As String In ListOfUrlToCalculateData
                        If manager.IsCancelRequested(manager.JobID) Then
                            Exit Sub
                        End If
                        loopcnt = loopcnt + 1
                        Try
                            Using _site As New Microsoft.SharePoint.SPSite(url)
                                Using _web As Microsoft.SharePoint.SPWeb = _site.OpenWeb
                                    ' The total passed for progress is the list length, so loopcnt
                                    ' runs from 1 to Count.
                                    manager.ProcessUpdater(_web.Title, "", "", ListOfUrlToCalculateData.Count, loopcnt, 0, 0, manager.JobID)
                                    GetUnmodifieddSites(_web.ServerRelativeUrl)
                                End Using
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "CollectReportData()", "Scope 2 loop", url, ex.Message)
                            manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "CollectReportData()", "Scope 2", ex.Message)
                    manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
                End Try
            ElseIf manager.Scope = 1 Then
                ' A single web is reported as item 1 of 1.
                manager.ProcessUpdater(web.Title, "", "", 1, 1, 0, 0, manager.JobID)
                GetUnmodifieddSites(web.ServerRelativeUrl)
            End If
        Catch ex As Exception
            ' The outer catch covers the Scope 1 path and any failure outside the inner handlers,
            ' such as manager calls.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "CollectReportData()", web.Url, ex.Message)
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Method used to Get the To Review site from the database table filterd by url and remove unwanted unmodified sites simutaneously.
    ''' </summary>
    ''' <param name="url">Sever translated Url of the selected web</param>
    ''' <remarks></remarks>
    Private Sub GetUnmodifieddSites(ByVal url As String)
        ' Number of usage-hit rows for this job whose URL begins with the given URL; it decides
        ' whether the web is treated as active.
        Dim currentCount As Integer = 0
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub

            ' A separate connection is needed because this method runs while CollectReportData
            ' still holds an open reader on con.
            Using connection As New SqlClient.SqlConnection(manager.ConnectionString)
                connection.Open()
                Using command As New SqlClient.SqlCommand
                    command.Connection = connection
                    ' The job id is concatenated into the SQL while the URL goes in as a
                    ' parameter; appending '%' makes this a prefix match, so hits on any subsite
                    ' count too.
                    command.CommandText = "select count([URL]) from [ReportUsageHitsTables] where jobId = " & manager.JobID & " and URL like @url + '%'"
                    command.Parameters.AddWithValue("@url", If(url, String.Empty))
                    currentCount = command.ExecuteScalar()
                End Using

                '********************* Fisrt Method To Get Modified Sites Number of Webs

                If currentCount > 0 Then
                    ' A web with hits is not stale. Its hit rows, including those of subsites by
                    ' prefix, are deleted so they are not counted again.
                    Using cmd As New SqlClient.SqlCommand("Delete from [ReportUsageHitsTables] where jobId = " & manager.JobID & " and URL like @url + '%'", connection)
                        cmd.Parameters.AddWithValue("@url", If(url, String.Empty))
                        cmd.ExecuteNonQuery()
                    End Using
                    ' This LIKE has no '%', so it removes only ReportListOfURL rows whose URL
                    ' matches the given URL as a pattern, normally just the web itself.
                    Using cmd As New SqlClient.SqlCommand("Delete from [ReportListOfURL] where URL like @url", connection)
                        cmd.Parameters.AddWithValue("@url", If(url, String.Empty))
                        cmd.ExecuteNonQuery()
                    End Using
                Else
                    ' With no hits, each matching ReportListOfURL row is opened by its AbsoluteUrl
                    ' and tested for staleness against the date range.
                    Using cmd As New SqlClient.SqlCommand("select AbsoluteUrl from [ReportListOfURL] where URL like @url", connection)
                        cmd.Parameters.AddWithValue("@url", If(url, String.Empty))
                        Using _reader As SqlDataReader = cmd.ExecuteReader
                            While _reader.Read
                                ' Per-row handling keeps one unreadable or inaccessible web from
                                ' stopping the rest of the reader.
                                Try
                                    Using _site As New Microsoft.SharePoint.SPSite(_reader.GetString(0)), _web As Microsoft.SharePoint.SPWeb = _site.OpenWeb
                                        WriteStaleSitesBasedonIISLog(_web)
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "GetUnModifiedSites()", ex.Message)
                                    manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
                                End Try
                            End While
                        End Using

                    End Using

                End If
                connection.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "GetUnModifiedSites()", ex.Message)
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Method To Calculate the Stale Sites based on the Last Modified date and selected Date. TimerJOb History is also Checked in this Method
    ''' </summary>
    ''' <param name="web">Selected Web to Collect the Data</param>
    ''' <remarks></remarks>
    Private Sub WriteStaleSitesBasedonIISLog(ByVal web As Microsoft.SharePoint.SPWeb)
        Dim fromDate As DateTime
        Dim toDate As DateTime
        Try
            ' Fills fromDate and toDate from the manager's report date settings; both are later
            ' compared with dates read from the web.
            objCommonFunctions.FindStartAndEndDate(manager, fromDate, toDate)
            If manager.IsCancelRequested(manager.JobID) Then
                Exit Sub
            End If

            ' First test: if the last item modification falls inside the range, the web is active
            ' and nothing is written. Example: range day 1 to day 30 and a modification on day 12
            ' makes the web active.
            If Not (web.LastItemModifiedDate >= fromDate And web.LastItemModifiedDate <= toDate) Then

                ' Second test uses the change log. A MinValue result, given when no usable change
                ' is found or on failure, is outside any real range, so the web then counts as
                ' stale.
                Dim webLastChangeDate As DateTime = GetWebChanges(web, ReportScopeExecutor.ChangeEventType.Modified, Nothing)

                If Not (webLastChangeDate >= fromDate And webLastChangeDate <= toDate) Then

                    ' Size is only calculated for webs already judged stale, which keeps this call
                    ' off the active webs.
                    Dim size As Double = _
                                            (objCommonFunctions.GetWebSiteSize(web))

                    Dim r As DataRow
                    r = _dt.NewRow

                    web.Author.Name.TrimStart("\"c)
                    ' Columns are set by position 1 to 6 and JobID by name; column 0 is left to
                    ' its default.
                    r(1) = web.Url
                    r(2) = web.Title
                    r(3) = size
                    r(4) = web.Created
                    r(5) = web.Author.Name
                    r(6) = web.LastItemModifiedDate
                    r("JobID") = manager.JobID
                    _dt.Rows.Add(r)
                    ' Update sends only rows in the Added state through the InsertCommand, so the
                    ' new row is written at once and one stale web is one INSERT.
                    _sda.Update(_dt)
                    ' Clearing after each write keeps _dt from growing; the rows are removed from
                    ' the table, not marked as deleted, so nothing is deleted from the database.
                    _dt.Rows.Clear()

                End If
            End If

        Catch ex As Exception
            ' Clearing here also discards a half-built row, so it cannot be inserted again with
            ' the next web.
            _dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "WriteStaleSitesBasedonIISLog()", ex.Message)
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Method to find out the last modified date of the web using change log date
    ''' </summary>
    ''' <param name="web">uses web to find the last modified date</param>
    ''' <param name="eventType">use ChangeEventType</param>
    ''' <param name="childList">use null</param>
    ''' <returns>if  valid date then return the date else return Date.MinValue</returns>
    ''' <remarks></remarks>
   Public Function GetWebChanges(ByVal web As Microsoft.SharePoint.SPWeb, ByVal eventType As ReportScopeExecutor.ChangeEventType, Optional childList As Microsoft.SharePoint.SPList = Nothing) As DateTime
        Dim currentState As Microsoft.SharePoint.SPChange = Nothing
        Dim previousState As Microsoft.SharePoint.SPChange = Nothing
        ' Holds the size of the batch currently being examined; after the loop, a value of 1 skips
        ' the date assignment below.
        Dim previousChangesCount As Integer = 0
        Dim previousChangeDescription As String = ""
        Dim itemModifiedByDescription As String = ""
        Dim itemPropertDescription As String = ""
        Dim itemModifiedByLoginName As String = ""
        Dim changeQuery As SPChangeQuery = Nothing
        Dim changes As SPChangeCollection = Nothing
        Dim startToken As SPChangeToken = Nothing
        Dim endToken As SPChangeToken = Nothing
        Dim changeObjectModifiedDate As DateTime
        'Find out the web's last modified time based on the change log date

        Try
            If manager.IsCancelRequested(manager.JobID) Then

                Return DateTime.Now
            End If

            ' GetStartAndEndTokens fills the tokens and the query. When it returns False, changes
            ' stays Nothing and the default date is returned.
            If Me.GetStartAndEndTokens(web, startToken, endToken, changeQuery, childList) Then

                ' ReportName decides whether the list's or the web's change log is read; for any
                ' other name changes stays Nothing.
                If manager.ReportName = "Stale Lists" Then
                    changes = childList.GetChanges(changeQuery)
                ElseIf manager.ReportName = "Stale Sites" Then
                    changes = web.GetChanges(changeQuery)

                End If
                If Not changes Is Nothing AndAlso changes.Count > 0 Then
                    previousChangesCount = previousChangesCount + changes.Count
                    currentState = changes(0)
                    ' With exactly one change, previousChangesCount stays 1, so the check below
                    ' leaves the result at DateTime.MinValue.
                    If changes.Count = 1 Then
                        previousState = currentState
                    Else
                        ' The follow-up query asks for all change types and object types, starting
                        ' at endToken, so it reads changes recorded after the report range.
                        changeQuery = New SPChangeQuery(True, True)
                        changeQuery.ChangeTokenStart = endToken
                        Do
                            ' If the current batch fits within the fetch limit, its last entry
                            ' gives the date. Example: 5 range changes within the limit sets
                            ' previousState to changes(4), and that entry's Time is returned.
                            If changes.Count <= changeQuery.FetchLimit Then
                                previousState = changes(previousChangesCount - 1)
                                Exit Do
                            Else
                                ' Otherwise the next batch is read from the web, the start token
                                ' moves to its last token, and the loop ends once a batch comes
                                ' back empty.
                                changes = web.GetChanges(changeQuery)
                                previousChangesCount = changes.Count
                                changeQuery.ChangeTokenStart = changes.LastChangeToken
                                If previousChangesCount > 0 Then
                                    previousState = changes(previousChangesCount - 1)
                                End If
                            End If
                        Loop While (previousChangesCount > 0)
                    End If
                    If previousChangesCount <> 1 Then
                        previousChangeDescription = ""
                        itemModifiedByDescription = ""
                        itemModifiedByLoginName = ""
                        itemPropertDescription = ""
                        If Not previousState Is Nothing Then

                            ' Fills the description and user strings ByRef from the chosen change
                            ' and the optional list.
                            objCommonFunctions.GetSPChangesDescription(web, previousState, childList, previousChangeDescription, itemModifiedByDescription, itemModifiedByLoginName, itemPropertDescription)
                        End If
                        changeObjectModifiedDate = previousState.Time.ToLocalTime
                    End If
                End If


            End If
            Return changeObjectModifiedDate
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "GetWebChanges()", Err.Number & vbTab & Err.Description & vbTab & web.Url)
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
        End Try

    End Function

        ''' <summary>
        ''' Turns the manager's date range and the change-log job's last run into a from/to window
        ''' and builds the SPChangeQuery with matching start and end tokens. It returns False when
        ''' cancelled or when no start time is known, and True otherwise, including after a logged
        ''' exception.
        ''' </summary>
        Private Function GetStartAndEndTokens(ByVal web As Microsoft.SharePoint.SPWeb, ByRef startToken As SPChangeToken, ByRef endToken As SPChangeToken, ByRef changeQuery As SPChangeQuery, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing) As Boolean

            Dim selected As Boolean = False
            Dim sDateRange As String = manager.DateRange()
            Dim iDays As Integer = manager.Days
            Dim dStartDate As DateTime = manager.StartDate
            Dim dEndDate As DateTime = manager.EndDate
            Dim dStartTime As DateTime = DateTime.MinValue
            Dim changeLogLastDate As DateTime
            Dim fromDate As DateTime
            Dim toDate As DateTime
            Dim daysDifference As Integer
            Dim newStartFromDate As DateTime

            Try
                If manager.IsCancelRequested(manager.JobID) Then
                    Return False
                End If

                ' Supplies the change-log job's last run date, the selected flag and dStartTime,
                ' which the code below reads as outputs.
                objCommonFunctions.GetLastRunTimeOfChangeLogJob(web.Url, changeLogLastDate, selected, True, dStartTime)
                ' Whole days since the log's last run. Example: with now at day 10 09:00 and the
                ' log date at day 7 15:00, the gap is 2 days 18 hours, so the value is 2, and
                ' newStartFromDate becomes day 8 at 15:00.
                daysDifference = (Now.Subtract(changeLogLastDate)).Days

                newStartFromDate = Now.Date.AddDays(-daysDifference)
                newStartFromDate = newStartFromDate.Add(changeLogLastDate.TimeOfDay)

                ' Without a known start time no window can be built, so the caller skips
                ' change-log checking.
                If dStartTime = DateTime.MinValue Then
                    Return False
                End If

                If sDateRange <> "Custom Date" Then
                    ' Selected widens the window to the web's whole life, from creation until now.
                    If selected Then
                        fromDate = web.Created
                        toDate = DateTime.Now
                    Else
                        If sDateRange = "Today" Then
                            fromDate = DateTime.Now.Date
                            ' One second before next midnight gives an inclusive end of the day at
                            ' 23:59:59.
                            toDate = fromDate.AddDays(1).AddSeconds(-1)

                            If dStartTime.Date = fromDate Then
                                fromDate = dStartTime
                            End If

                        ElseIf sDateRange = "Yesterday" Then
                            fromDate = DateTime.Now.Date.AddDays(-1)
                            toDate = fromDate.AddDays(1).AddSeconds(-1)

                            ' Both clauses reduce to dStartTime falling on yesterday's date; then
                            ' the window starts at dStartTime rather than at midnight.
                            If dStartTime.Date <= fromDate And dStartTime.Date = fromDate Then
                                fromDate = dStartTime
                            End If
                        ElseIf sDateRange = "This Week" Then
                            fromDate = DateTime.Now.Date
                            ' Steps back day by day to the current culture's first weekday.
                            ' Example: on a Wednesday with Sunday first, it moves back three days.
                            Do While fromDate.DayOfWeek <> Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                fromDate = fromDate.AddDays(-1)
                            Loop
                            toDate = DateTime.Now
                            ' The start is moved to dStartTime only when that time falls within
                            ' this week, from its first day up to the day before today.
                            If Not (dStartTime.Date > fromDate And dStartTime.Date > toDate.Date) Then
                                If dStartTime.Date = fromDate Then
                                    fromDate = dStartTime
                                ElseIf dStartTime.Date > fromDate And dStartTime.Date < toDate.Date Then
                                    fromDate = dStartTime
                                End If
                            End If
                        ElseIf sDateRange = "Last Week" Then
                            fromDate = DateTime.Now.Date
                            Do While fromDate.DayOfWeek <> Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                fromDate = fromDate.AddDays(-1)
                            Loop
                            ' One more week back: the window starts on the first day of last week
                            ' and ends one second before this week begins.
                            fromDate = fromDate.AddDays(-7)
                            toDate = fromDate.AddDays(7).AddSeconds(-1)

                            If Not (dStartTime.Date > fromDate And dStartTime.Date > toDate.Date) Then
                                If dStartTime.Date = fromDate Then
                                    fromDate = dStartTime
                                ElseIf dStartTime.Date > fromDate And dStartTime.Date < toDate.Date Then
                                    fromDate = dStartTime
                                End If
                            End If
                        ElseIf sDateRange = "Last N Days" Then
                            ' A request for more days than the log covers is cut to
                            ' newStartFromDate. Otherwise it counts back iDays and keeps the log's
                            ' time of day.
                            If iDays > daysDifference Then
                                fromDate = newStartFromDate
                            Else
                                fromDate = (DateTime.Now.Date).AddDays(-iDays)
                                fromDate = fromDate.Add(changeLogLastDate.TimeOfDay)
                            End If
                            toDate = DateTime.Now

                            If dStartTime.Date = fromDate Or dStartTime.Date > fromDate Then
                                fromDate = dStartTime
                            End If
                        End If
                        ' Changes cannot come before the web exists, so the start is clamped to
                        ' its creation time.
                        If fromDate < web.Created Then
                            fromDate = web.Created
                        End If
                    End If
                Else
                    If selected Then
                        fromDate = dStartTime
                    Else
                        ' Subtracting the whole-day gap from today gives the date of the log's
                        ' last run at midnight.
                        fromDate = (DateTime.Now.Date).AddDays(0 - DateTime.Now.Date.Subtract(changeLogLastDate.Date).Days)
                        ' When the custom start equals that date, the log's time of day is added.
                        ' In both branches, a custom start earlier than newStartFromDate is raised
                        ' to it.
                        If fromDate = dStartDate Then
                            If dStartDate < newStartFromDate Then
                                fromDate = newStartFromDate
                            Else
                                fromDate = dStartDate.Add(changeLogLastDate.TimeOfDay)
                            End If
                        Else
                            If dStartDate < newStartFromDate Then
                                fromDate = newStartFromDate
                            Else
                                fromDate = dStartDate
                            End If
                        End If
                        If fromDate < web.Created Then
                            fromDate = web.Created
                        End If
                    End If

                    toDate = dEndDate
                    ' The custom end date is extended to 23:59:59 local time so that whole day is
                    ' included.
                    toDate = New DateTime(toDate.Year, toDate.Month, toDate.Day, 23, 59, 59, DateTimeKind.Local)


                End If

                ' A list gives list-scoped tokens, and otherwise the tokens are scoped to the web.
                ' Both carry the same ID and the computed from/to dates.
                If Not list Is Nothing Then
                    startToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, list.ID, fromDate)

                    endToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, list.ID, toDate)
                Else
                    startToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, web.ID, fromDate)

                    endToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, web.ID, toDate)
                End If

                If manager.IsCancelRequested(manager.JobID) Then
                    ' Exit Function here returns the default False, so the tokens are set but the
                    ' query is not.
                    Exit Function
                End If

                ' The first argument selects no change types and the second all object types; the
                ' object-kind properties set below are then also switched on.
                changeQuery = New SPChangeQuery(False, True)
                changeQuery.Field = True
                changeQuery.ContentType = True
                changeQuery.File = True
                changeQuery.Group = True
                If Not list Is Nothing Then
                    changeQuery.List = True
                Else
                    changeQuery.Web = True
                End If
                changeQuery.User = True
                ' The start and end tokens limit GetChanges in GetWebChanges to the computed
                ' window.
                changeQuery.ChangeTokenStart = startToken
                changeQuery.ChangeTokenEnd = endToken
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleSitesDataCollector", "GetStartAndEndTokens()", web.Url, ex.Message)
                manager._reportLogWriter.WriteToLog(manager.JobID.ToString, manager.Url, "", ex.Message)
            End Try

            Return True
        End Function


End Class
