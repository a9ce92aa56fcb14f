' Records items deleted from one SharePoint list into the ReportLastDeletedItems SQL table for a
' report job. The constructor loads that table through an adapter with a generated insert command.
' CollectReportData hands off to GetSPDeletedItems, which asks GetStartAndEndTokens for a change
' query bounded by the job's date range and reads the list's deletion changes page by page. Each
' change is matched to the recycle-bin rows that GetTitleAndUrlOfDeletedItems pulls from every
' content database, enriched with user names from the site's users and dates parsed by
' FormatDateTime, then inserted at once. The cancel flag is checked before each stage, and
' exceptions are written to both the job log and the error log rather than rethrown.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Threading
Imports Pelvera.DockitSPMgrService.Logging


Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Publishing
Imports Microsoft.SharePoint.Publishing.Fields
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.WebControls
Imports Microsoft.SharePoint.WebPartPages

''' <summary>
''' The fields below are shared by every call on one instance; dtData and adapter act as a reusable
''' one-row buffer for inserts.
''' </summary>
Public Class LastDeletedItemsDataCollector
	Implements ICollectReport
    Dim reportManager As IReportManager
    ''' <summary>
    ''' Gets its columns from the constructor's Fill; the insert code reads and writes these columns
    ''' by name.
    ''' </summary>
    Dim dtData As DataTable = New DataTable
    ''' <summary>
    ''' Selects the whole report table so that SqlCommandBuilder can derive an insert command from
    ''' it.
    ''' </summary>
    Dim adapter As New SqlDataAdapter
    Dim con As SqlConnection
    Dim _cdb As New CommonFunctions
    Dim TypeFilterValue As String = "All"

    ''' <summary>
    ''' Sets the report category to "List", loads the report table's schema and rows, and clears
    ''' DataAvailableSince so the earliest change time found later can be recorded.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        reportManager = manager
        reportManager.Category = "List"
        con = New SqlConnection(reportManager.ConnectionString)
        dtData = New DataTable
        adapter = New SqlDataAdapter("Select * from ReportLastDeletedItems", reportManager.ConnectionString)
        ' Only the insert command is taken, so rows only ever reach the database as inserts
        ' through this adapter.
        Dim cmdBuilder As SqlCommandBuilder = New SqlCommandBuilder(adapter)
        adapter.InsertCommand = cmdBuilder.GetInsertCommand
        ' Fill brings in the existing rows along with the schema; the first Rows.Clear after an
        ' insert drops them from memory but not from the database.
        adapter.Fill(dtData)
        ' Nothing for a Date is DateTime.MinValue, which GetSPDeletedItems treats as "not yet
        ' set".
        reportManager.DataAvailableSince = Nothing

    End Sub


	''' <summary>
	''' Only web and list are used. A Nothing list makes the token and change calls throw, and those
	''' exceptions are only logged.
	''' </summary>
	Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
		Try

			If reportManager.IsCancelRequested(reportManager.JobID) Then
				Return
			End If

		   GetSPDeletedItems(web, list)


		Catch ex As Exception
			' The exception is logged and not rethrown, so the call returns normally.
			reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
			ErrorLog.ActiveErrorLogWriter.WriteToLog("LastDeletedItemsDataCollector", "CollectReportData()", web.Url, ex.Message)
		End Try
	End Sub

    ''' <summary>
    ''' Builds the change query, reads deletions in pages and inserts one report row per change,
    ''' matching each change to recycle-bin data by the item's unique ID.
    ''' </summary>
    Private Sub GetSPDeletedItems(ByVal web As SPWeb, ByVal list As SPList)
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Return
            End If

            Dim htUsers As New Hashtable
            Dim htDisplayNames As New Hashtable
            Dim dtDescription As DataTable = New DataTable
            Dim listCollection As SPListCollection = web.Lists
            Dim tz As SPTimeZone = web.RegionalSettings.TimeZone
            Dim username As String = ""
            Dim nextToken As SPChangeToken = Nothing
            Dim endToken As SPChangeToken = Nothing
            Dim query As SPChangeQuery = Nothing
            ' Fills nextToken, endToken and query by reference. It returns False only on cancel or
            ' when the change log has no first date.
            Dim result As Boolean = Me.GetStartAndEndTokens(web, nextToken, endToken, query, list)
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Return
            End If

            If result Then
                Dim changes As SPChangeCollection = list.GetChanges(query)
                If changes IsNot Nothing Then
                    ' DataAvailableSince keeps the earliest first-change time across all lists
                    ' handled by this collector; for example, lists whose first changes are on day
                    ' 3 and then on day 1 leave day 1.
                    Dim firstDeletedTime As DateTime = _cdb.GetFirstChangeTime(changes)
                    ' Nothing here compares as DateTime.MinValue, so an unset manager value or an
                    ' empty change time selects the branch.
                    If reportManager.DataAvailableSince = Nothing And firstDeletedTime <> Nothing Then
                        reportManager.DataAvailableSince = firstDeletedTime
                    ElseIf reportManager.DataAvailableSince <> Nothing And firstDeletedTime <> Nothing Then
                        If firstDeletedTime < reportManager.DataAvailableSince Then
                            reportManager.DataAvailableSince = firstDeletedTime
                        End If
                    End If

                    ' The recycle-bin rows are fetched once per call and searched for every
                    ' change.
                    dtDescription = GetTitleAndUrlOfDeletedItems(web)

                    Dim collUsers As SPUserCollection = web.SiteUsers
                    Dim user As SPUser
                    ' Builds two lookups: user ID to login name, and display name to login name.
                    ' For a duplicate display name the first user wins.
                    For Each user In web.SiteUsers
                        If reportManager.IsCancelRequested(reportManager.JobID) Then
                            Exit Sub
                        End If
                        If Not htUsers.Contains(user.ID) Then
                            htUsers.Add(user.ID, user.LoginName)
                        End If
                        If Not htDisplayNames.Contains(user.Name) Then
                            htDisplayNames.Add(user.Name, user.LoginName)
                        End If

                    Next
                    ' Each pass handles one page of changes; the check at the bottom decides
                    ' whether to fetch another page.
                    Do
                        ' The query asks only for item deletions, so each entry is cast to
                        ' SPChangeItem.
                        For Each item As SPChangeItem In changes
                            Dim docLib As SPList = Nothing
                            docLib = list
                            If Not docLib Is Nothing Then
                                Dim newDeletedrow As DataRow = Nothing
                                newDeletedrow = dtData.NewRow
                                newDeletedrow("JobID") = reportManager.JobID
                                If Not dtDescription Is Nothing Then
                                    ' Matches on the recycle-bin row's document id. With no match,
                                    ' the row keeps only JobID and Deleted_Date.
                                    Dim rows() As DataRow = dtDescription.Select("Id='" & item.UniqueId.ToString & "'")
                                    Dim newrow As DataRow
                                    ' And evaluates both sides; Select returns an empty array
                                    ' rather than Nothing, so the Length test is the real check.
                                    If rows IsNot Nothing And rows.Length > 0 Then
                                        newrow = rows(0)
                                        If newrow IsNot Nothing Then
                                            If Not IsDBNull(newrow("DirName")) Then
                                                ' The URL is the scheme and host of the web's URL, a
                                                ' slash, DirName, a slash and the title; any path in
                                                ' the web URL is dropped because DirName carries the
                                                ' full folder path.
                                                newDeletedrow("Item_URL") = New Uri(web.Url).GetLeftPart(UriPartial.Authority) + "/" + newrow("DirName") & "/" & newrow("title")
                                            End If
                                            If Not IsDBNull(newrow("title")) Then
                                                newDeletedrow("Item_Name") = newrow("title")
                                            End If
                                            Dim deletebyuserid As Integer
                                            Dim dname As String
                                            Dim createdByUserId As Integer
                                            ' Size is recorded only for library-type templates:
                                            ' document, picture, form and web page libraries, plus
                                            ' the two templates given by number.
                                            If (docLib.BaseTemplate = SPListTemplateType.DocumentLibrary Or docLib.BaseTemplate = SPListTemplateType.PictureLibrary Or docLib.BaseTemplate = SPListTemplateType.XMLForm Or docLib.BaseTemplate = 130 Or docLib.BaseTemplate = 212 Or docLib.BaseTemplate = SPListTemplateType.WebPageLibrary) AndAlso (Not IsDBNull(newrow("size"))) Then
                                                Dim deletedItemSize As Decimal
                                                ' Divides by 1,048,576 (1024 × 1024); for example,
                                                ' 1,500,000 gives 1.43051... and rounding to three
                                                ' places stores 1.431.
                                                deletedItemSize = newrow("size") / 1048576
                                                ' Zero or negative results are stored as 0.
                                                If deletedItemSize > 0 Then
                                                    deletedItemSize = Decimal.Round(deletedItemSize, 3)
                                                    newDeletedrow("Size") = deletedItemSize
                                                Else
                                                    newDeletedrow("Size") = 0
                                                End If

                                            End If
                                            deletebyuserid = 0
                                            dname = ""
                                            ' The Integer ID is boxed as a key and matches the
                                            ' Integer keys stored from SPUser.ID.
                                            deletebyuserid = newrow("deleteuserid")
                                            If htUsers.Contains(deletebyuserid) Then
                                                username = htUsers.Item(deletebyuserid)
                                                If Not IsDBNull(username) Then
                                                    newDeletedrow("Deleted_By_UserName") = username
                                                    dname = username.Substring(username.IndexOf("\") + 1)

                                                    newDeletedrow("Deleted_By_Display_Name") = dname
                                                End If
                                            End If
                                            createdByUserId = 0
                                            createdByUserId = newrow("AuthorId")
                                            If htUsers.Contains(createdByUserId) Then
                                                newDeletedrow("Created_By_UserName") = htUsers.Item(createdByUserId)
                                            End If
                                            ' The raw value goes through FormatDateTime.
                                            ' ToLocalTime treats a result of unspecified kind as
                                            ' UTC and shifts it to the server's time zone.
                                            newDeletedrow("Created_Date") = FormatDateTime(newrow("TimeCreated")).ToLocalTime
                                            ' Positions 7 and 8 are the query's two unnamed
                                            ' subquery columns: the latest event time and the
                                            ' ModifiedBy of that event for the document.
                                            If Not IsDBNull(newrow.Item(7)) Then
                                                newDeletedrow("Last_Modified_Date") = FormatDateTime(newrow.Item(7)).ToLocalTime
                                            Else
                                                newDeletedrow("Last_Modified_Date") = DBNull.Value
                                            End If
                                            If Not IsDBNull(newrow.Item(8)) Then
                                                ' ModifiedBy is looked up as a display name and
                                                ' mapped to a login name; unknown names leave the
                                                ' column empty.
                                                If htDisplayNames.Contains(newrow.Item(8)) Then
                                                    newDeletedrow("Last_Modified_By_UserName") = htDisplayNames.Item(newrow.Item(8))
                                                End If

                                            End If
                                            deletebyuserid = 0
                                            username = ""
                                            newrow = Nothing
                                        End If
                                        rows = Nothing
                                    End If
                                End If
                                ' The deletion time comes from the change itself, so it is set
                                ' even when no recycle-bin row matched.
                                newDeletedrow("Deleted_Date") = item.Time.ToLocalTime
                                dtData.Rows.Add(newDeletedrow)
                                ' Each change is inserted on its own. Clearing afterwards means
                                ' the next Update sends only the new row; it also drops the rows
                                ' loaded in the constructor.
                                adapter.Update(dtData)
                                dtData.Rows.Clear()
                            End If

                        Next

                        ' A page that reaches FetchLimit may have more after it, so the query
                        ' resumes from the page's last token. A shorter page ends the loop. A full
                        ' last page costs one extra fetch, which returns an empty page.
                        If changes.Count >= query.FetchLimit Then
                            nextToken = changes.LastChangeToken
                            query.ChangeTokenStart = nextToken
                            changes = list.GetChanges(query)

                        Else
                            Exit Do
                        End If
                    Loop
                    ' The lookups are released once all pages are done.
                    htUsers.Clear()
                    htUsers = Nothing
                    htDisplayNames.Clear()
                    htDisplayNames = Nothing
                    dtDescription = Nothing
                End If
            End If
            web = Nothing
        Catch ex As Exception
            ' Clears any row left pending by a failed insert so it is not sent again by the next
            ' Update.
            dtData.Rows.Clear()
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LastDeletedItemsDataCollector", "GetSPDeletedItems()", web.Url, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Queries each content database of the web's application directly and returns recycle-bin rows
    ''' joined to their documents for this web. The table is empty on cancel, and holds partial
    ''' results if a later database fails.
    ''' </summary>
    Private Function GetTitleAndUrlOfDeletedItems(ByVal webObj As SPWeb) As DataTable

        Dim cmdText As String = ""
        Dim webAppUrl As String = ""
        Dim con As SqlConnection = Nothing
        Dim webApp As SPWebApplication = Nothing
        Dim dtNew As New DataTable
        Dim coldbArrayList As New Hashtable
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Return dtNew
            End If
            webApp = webObj.Site.WebApplication
            ' Columns: id, title, DirName, deleteuserid, size, TimeCreated, AuthorId, then two
            ' unnamed subqueries. These pick the eventcache row with the latest time of the given
            ' event type, which is why callers read them by position.
            cmdText = "select d.id,rb.title,d.DirName,rb.deleteuserid,d.size,d.TimeCreated,rb.AuthorId,(select eventtime from eventcache where docid=d.id and eventtype=8194 and eventtime = (select max(eventtime) from eventcache where docid=d.id and eventtype=8194)),(select ModifiedBy from eventcache where docid=d.id and eventtype=8194 and eventtime = (select max(eventtime) from eventcache where docid=d.id and eventtype=8194)) from Recyclebin rb inner join alldocs d on rb.docid=d.id and d.webid=@webid"
            If webApp.ContentDatabases.Count > 0 Then
                Dim coldb As SPContentDatabase
                For Each coldb In webApp.ContentDatabases
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Return dtNew
                    End If
                    webAppUrl = coldb.DatabaseConnectionString
                    ' This connection only checks that the database opens; the adapter below opens
                    ' its own connection from the same string.
                    con = New SqlConnection(webAppUrl)
                    con.Open()
                    If Not con Is Nothing And con.State = ConnectionState.Open Then
                        Dim dtAccess As New DataTable
                        Dim adpCont As New SqlDataAdapter(cmdText, webAppUrl)
                        ' The web's ID limits results to documents of this web in every database.
                        adpCont.SelectCommand.Parameters.AddWithValue("@webid", webObj.ID)
                        adpCont.Fill(dtAccess)
                        ' Every database runs the same query and yields the same columns, so
                        ' merged rows line up; the first merge gives the empty dtNew its schema.
                        dtNew.Merge(dtAccess, True)
                        dtAccess = Nothing
                        con.Close()
                        con = Nothing
                    End If

                    webAppUrl = ""
                Next
            End If
            cmdText = ""
        Catch ex As Exception
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LastDeletedItemsDataCollector", "GetTitleAndUrlOfDeletedItems()", webObj.Url, ex.Message)
        End Try
        Return dtNew

    End Function

    ''' <summary>
    ''' Parses the text by culture and then by the standard G, g, f and F patterns. If both fail, it
    ''' rewrites the date and time separators and tries once more. A value that still fails is
    ''' returned as DateTime.MinValue.
    ''' </summary>
    Public Function FormatDateTime(ByVal dateTimeStr As String) As DateTime
        Dim formatdate As DateTime
        Try
            ' TryParse runs first; the exact patterns are tried only if it fails, and their result
            ' is adjusted to universal time.
            If (Not DateTime.TryParse(dateTimeStr, formatdate)) AndAlso (Not DateTime.TryParseExact(dateTimeStr, New String() {"G", "g", "f", "F"}, DateTimeFormatInfo.CurrentInfo, DateTimeStyles.AdjustToUniversal, formatdate)) Then
                Dim datearray As String() = dateTimeStr.Split(" "c)
                Dim date_separator As Char
                If datearray.Length >= 1 Then
                    ' When the culture uses "/" as its time separator, the date separator becomes
                    ' "."; otherwise it becomes "/". In both branches the time part gets ":".
                    If DateTimeFormatInfo.CurrentInfo.TimeSeparator = "/" Then
                        ' Takes the first non-digit in the date part, for example '-', and
                        ' replaces every occurrence of it.
                        For i = 0 To datearray(0).Length - 1
                            If Char.IsNumber(datearray(0)(i)) = False Then
                                date_separator = datearray(0)(i)
                                Exit For
                            End If
                        Next
                        datearray(0) = datearray(0).Replace(date_separator, ".")
                        If datearray.Length >= 2 Then
                            For i = 0 To datearray(1).Length - 1
                                If Char.IsNumber(datearray(1)(i)) = False Then
                                    date_separator = datearray(1)(i)
                                    Exit For
                                End If
                            Next
                            datearray(1) = datearray(1).Replace(date_separator, ":")
                        End If
                    Else
                        For i = 0 To datearray(0).Length - 1
                            If Char.IsNumber(datearray(0)(i)) = False Then
                                date_separator = datearray(0)(i)
                                Exit For
                            End If
                        Next
                        datearray(0) = datearray(0).Replace(date_separator, "/")
                        If datearray.Length >= 2 Then
                            For i = 0 To datearray(1).Length - 1
                                If Char.IsNumber(datearray(1)(i)) = False Then
                                    date_separator = datearray(1)(i)
                                    Exit For
                                End If
                            Next
                            datearray(1) = datearray(1).Replace(date_separator, ":")
                        End If
                    End If

                End If
                ' Rebuilds the string from its parts with single spaces, leaving a trailing space.
                dateTimeStr = String.Empty
                For Each datevalue As String In datearray
                    dateTimeStr = dateTimeStr & datevalue & " "
                Next
                If (Not DateTime.TryParse(dateTimeStr, formatdate)) AndAlso (Not DateTime.TryParseExact(dateTimeStr, New String() {"G", "g", "f", "F"}, DateTimeFormatInfo.CurrentInfo, DateTimeStyles.AdjustToUniversal, formatdate)) Then
                    ' A second failure is only logged; formatdate keeps its default value.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LastDeletedItemsDataCollector", "FormatDateTime", "Unable to convert string parameter containing DateTime value to current System Regional or Culture Specific")
                End If
            End If

        Catch ex As Exception
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LastDeletedItemsDataCollector", "FormatDateTime()", ex.Message)
        End Try
        Return formatdate
    End Function


    ''' <summary>
    ''' Works out start and end times from the job's date range and the change-log job state, moves
    ''' them to site creation or the first change-log date where needed, and builds a list-scoped
    ''' query for item deletions. It returns True even after a logged exception.
    ''' </summary>
    Private Function GetStartAndEndTokens(ByVal site As SPWeb, ByRef startToken As SPChangeToken, ByRef endToken As SPChangeToken, ByRef query As SPChangeQuery, Optional ByVal spList As SPList = Nothing) As Boolean
        Dim dStartTime As DateTime
        Dim dEndTime As DateTime

        Dim current_time As DateTime

        Dim lastruntime As DateTime
        Dim change_Completed As Boolean
        Dim currentday_Diff As Integer
        Dim nowminusNdays As DateTime
        Dim expectedStartTime As Date

        Try
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Return False
            End If
            change_Completed = False
            current_time = Nothing
            Dim ndaterange As Integer = reportManager.Days
            Dim lastchangelogdate As Date
            ' The values left in lastruntime, change_Completed and lastchangelogdate drive every
            ' branch below.
            _cdb.GetLastRunTimeOfChangeLogJob(site.Url, lastruntime, change_Completed, True, lastchangelogdate)
            currentday_Diff = 0
            Dim date_range As String = reportManager.DateRange
            Dim start_date As DateTime = reportManager.StartDate
            Dim end_date As DateTime = reportManager.EndDate
            ' Whole days since the last change-log date; nowminusNdays is midnight that many days
            ' ago plus the last run's time of day. For example, 4 days and an earlier run at 02:30
            ' give 02:30 four days back.
            currentday_Diff = Now.Subtract(lastchangelogdate).Days
            nowminusNdays = CDate(Now.Date.AddDays(-1 * currentday_Diff))

            nowminusNdays = nowminusNdays.Add(lastruntime.TimeOfDay)

            Dim firstchangeDate As DateTime = _cdb.GetFirstDateOfChangeLog(site)
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Return False
            End If

            ' No first change-log date means there is no change history to query, so no tokens are
            ' built.
            If firstchangeDate = Nothing Then
                Return False
            End If
            If date_range <> "Custom Date" Then
                Try
                    ' When the change-log job is marked complete, the range covers the whole life
                    ' of the site.
                    If change_Completed = True Then
                        dStartTime = site.Created
                        dEndTime = Now
                    Else
                        ' Today spans midnight to 23:59:59. If the first change falls today, the
                        ' start moves to that exact time.
                        If date_range = "Today" Then
                            dStartTime = DateTime.Now
                            dStartTime = dStartTime.Date
                            dEndTime = dStartTime.AddDays(1)
                            dEndTime = dEndTime.AddSeconds(-1)

                            If firstchangeDate.Date = dStartTime Then
                                dStartTime = firstchangeDate
                            End If

                        ElseIf date_range = "Yesterday" Then
                            dStartTime = DateTime.Now
                            dStartTime = dStartTime.Date
                            dStartTime = dStartTime.AddDays(-1)
                            dEndTime = dStartTime.AddDays(1)
                            dEndTime = dEndTime.AddSeconds(-1)

                            If firstchangeDate.Date <= dStartTime Then
                                If firstchangeDate.Date = dStartTime Then
                                    dStartTime = firstchangeDate
                                End If

                            End If
                        ElseIf date_range = "This Week" Then
                            dStartTime = Now
                            dStartTime = dStartTime.Date
                            Dim firstDayOfWeek As DayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                            ' Steps back to the culture's first day of the week; a Wednesday with
                            ' Monday first steps back two days.
                            While dStartTime.DayOfWeek <> firstDayOfWeek
                                dStartTime = dStartTime.AddDays(-1)

                            End While
                            dEndTime = System.DateTime.Now

                            ' The empty Then branch leaves the start alone when the first change
                            ' comes after the end date. Otherwise the start moves to the first
                            ' change if it falls on the start day or strictly inside the range.
                            If firstchangeDate.Date > dStartTime And firstchangeDate.Date > dEndTime.Date Then
                            Else
                                If firstchangeDate.Date = dStartTime Then
                                    dStartTime = firstchangeDate
                                ElseIf firstchangeDate.Date > dStartTime And firstchangeDate.Date < dEndTime.Date Then
                                    dStartTime = firstchangeDate
                                End If
                            End If
                        ElseIf date_range = "Last Week" Then
                            dStartTime = Now
                            dStartTime = dStartTime.Date
                            Dim firstDayOfWeek As DayOfWeek = Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                            While dStartTime.DayOfWeek <> firstDayOfWeek
                                dStartTime = dStartTime.AddDays(-1)

                            End While
                            ' Last week runs from seven days before this week's first day to one
                            ' second before this week begins.
                            dStartTime = dStartTime.AddDays(-7)
                            dEndTime = dStartTime.AddDays(7)
                            dEndTime = dEndTime.AddSeconds(-1)
                            If firstchangeDate.Date > dStartTime And firstchangeDate.Date > dEndTime.Date Then

                            Else
                                If firstchangeDate.Date = dStartTime Then
                                    dStartTime = firstchangeDate
                                ElseIf firstchangeDate.Date > dStartTime And firstchangeDate.Date < dEndTime.Date Then
                                    dStartTime = firstchangeDate
                                End If
                            End If
                        ElseIf date_range = "Last N Days" Then
                            ' If N exceeds the days since the last change-log date, the start is
                            ' nowminusNdays; otherwise it is N days ago at the last run's time.
                            ' For example, N=30 with a 10-day gap uses nowminusNdays, while N=5
                            ' uses 5 days back.
                            If ndaterange > currentday_Diff Then
                                dStartTime = nowminusNdays
                            Else
                                dStartTime = Now.Date.AddDays(-1 * ndaterange)
                                dStartTime = dStartTime.Add(lastruntime.TimeOfDay)
                            End If

                            dEndTime = Now

                            ' The first change's date is compared with a start that may carry a
                            ' time of day. If it is on or after the start, the start becomes the
                            ' first change.
                            If firstchangeDate.Date = dStartTime Or firstchangeDate.Date > dStartTime Then
                                dStartTime = firstchangeDate
                            End If

                        End If
                        ' A start earlier than site creation is moved up to the creation time.
                        If dStartTime < site.Created Then
                            dStartTime = site.Created
                        End If

                    End If
                    ' These are local copies only; the manager's dates are not changed.
                    start_date = dStartTime
                    end_date = dEndTime
                Catch ex As Exception
                    reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LastDeletedItemsDataCollector", "GetStartAndEndTokens()", ex.Message)
                End Try

            Else
                'Custom Date Range
                Try

                    ' When the change log is complete, a custom range starts at the last
                    ' change-log date but still ends at the chosen end date.
                    If change_Completed = True Then
                        dStartTime = lastchangelogdate

                    Else
                        current_time = Now
                        current_time = current_time.Date
                        Dim currentday_Diff2 As Integer = 0
                        ' expectedStartTime is the day of the last change-log date. If the chosen
                        ' start equals it, the last run's time of day is added unless that start
                        ' falls before nowminusNdays.
                        currentday_Diff2 = Now.Date.Subtract(lastchangelogdate.Date).Days
                        expectedStartTime = current_time.AddDays(-1 * currentday_Diff2)

                        If Date.Compare(expectedStartTime, start_date) = 0 Then
                            If start_date < nowminusNdays Then

                                dStartTime = nowminusNdays
                            Else
                                dStartTime = start_date.Add(lastruntime.TimeOfDay)
                            End If
                        ElseIf start_date < nowminusNdays Then
                            dStartTime = nowminusNdays
                        Else
                            dStartTime = start_date
                        End If


                        If dStartTime < site.Created Then
                            dStartTime = site.Created
                        End If

                    End If

                    dEndTime = end_date
                    dEndTime = New DateTime(dEndTime.Year, dEndTime.Month, dEndTime.Day, 23, 59, 59, DateTimeKind.Local) ' to take the upto time of the end date
                    If firstchangeDate.Date > dStartTime And firstchangeDate.Date > dEndTime.Date Then
                    Else
                        If firstchangeDate.Date = dStartTime Then
                            dStartTime = firstchangeDate
                        ElseIf firstchangeDate.Date > dStartTime And firstchangeDate.Date < dEndTime.Date Then
                            dStartTime = firstchangeDate
                        End If
                    End If

                Catch ex As Exception
                    reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LastDeletedItemsDataCollector", "GetStartAndEndTokens()-2", ex.Message)

                End Try

            End If

            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Return False
            End If


            ' Both tokens are scoped to the list and built from the computed times.
            startToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, spList.ID, dStartTime)
            endToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, spList.ID, dEndTime)
            ' The two False arguments turn off all change and object types; only Item and Delete
            ' are then turned on, so the query returns item deletions alone.
            query = New SPChangeQuery(False, False)
            query.ChangeTokenStart = startToken
            query.ChangeTokenEnd = endToken


            query.Item = True
            query.Delete = True

        Catch ex As Exception
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LastDeletedItemsDataCollector", "GetStartAndEndTokens()", site.Url, ex.Message)
        End Try
        ' Also reached after an exception caught above, in which case the ByRef values may still
        ' be Nothing.
        Return True
    End Function

End Class
