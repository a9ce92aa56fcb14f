' Records items newly added to a SharePoint list within the report's date range into the
' ReportNewlyAddedItems table. CollectReportData hands the web and list to GetSPChanges.
' GetSPChanges asks GetStartAndEndTokens for a list-scoped change query, widens the manager's
' DataAvailableSince to the earliest change found, and passes the change collection to
' GetSPChangeItems. That method resolves each change to its list item, builds a row and inserts it
' at once through the adapter prepared in the constructor, fetching further pages until a short
' page arrives. Each step checks the manager's cancel flag first and logs its own exceptions
' rather than rethrowing them.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
''' <summary>
''' Responsible for collecting report data for Newly Added Items
''' </summary>
Public Class NewlyAddedItemsDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Supplies the connection string, job ID, date-range settings and cancel flag, and receives
    ''' Category and DataAvailableSince; every method here reads it.
    ''' </summary>
    Private _reportManager As IReportManager

    ''' <summary>
    ''' Holds the report's column layout loaded in the constructor; rows are added one at a time and
    ''' cleared right after each insert.
    ''' </summary>
    Private _dataTable As New DataTable
    Private _dataAdapter As New SqlDataAdapter
    Private _sqlConnection As SqlConnection
    Private objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' List template filter applied when the scope is not a single list; the value "All" skips the
    ''' template check entirely.
    ''' </summary>
    Private _listFilText As String = "All"

    Public Sub New(ByVal manager As IReportManager)
        ' Store a reference to the report manager
        _reportManager = manager

        ' Initialize scope
        _reportManager.Category = "List"

        ' Open a SQL connection for the report to use
        _sqlConnection = New SqlConnection(_reportManager.ConnectionString)

        ' Load the data table, data adapter, and SQL command builder
        _dataTable = New DataTable
        ' The select text only shapes the schema and the generated insert statement; no filter is
        ' applied.
        _dataAdapter = New SqlDataAdapter("Select * from ReportNewlyAddedItems", _reportManager.ConnectionString)
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(_dataAdapter)
        ' Only an insert command is generated, as this collector adds rows and does not update or
        ' delete them.
        _dataAdapter.InsertCommand = cb.GetInsertCommand
        ' Fill gives the table the report's columns so NewRow has Created_Date, Item_URL and the
        ' rest; any rows it loads are Unchanged, so later Update calls send only newly added rows.
        _dataAdapter.Fill(_dataTable)
        ' Initialize data available to Min
        _reportManager.DataAvailableSince = DateTime.MinValue
    End Sub

    ''' <summary>
    ''' Main Collector routine. Queries the list for the items added in the requested date range.
    ''' </summary>
    ''' <param name="web">SPWeb object representing the web to collect data for.</param>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData

        Try
            ' Stop before any work if the job has been cancelled.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' Get the changes for each list
            GetSPChanges(web, list)
        Catch ex As Exception
            ' Errors go both to the job's report log and to the shared error log; the exception is
            ' not rethrown, so the caller sees a normal return.
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, ReportingConstants.NewLine, ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("NewlyAddedItemsDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try

    End Sub

#Region " Get SPChanges "
    ''' <summary>Get changes from the target</summary>
    ''' <param name="spweb">Web to retrieve items from.</param>
    Private Sub GetSPChanges(ByVal spweb As SPWeb, ByVal splist As SPList)

        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            'Hold the starttoken
            Dim stToken As SPChangeToken = Nothing

            'Hold the endtoken
            Dim ndToken As SPChangeToken = Nothing

            Dim spChangeQuery As SPChangeQuery = Nothing

            ' Fills the three ByRef values; False means no change-log start date was found or the
            ' job was cancelled, and nothing is queried.
            Dim infoAvail As Boolean = GetStartAndEndTokens(spweb, stToken, ndToken, spChangeQuery, splist)

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            'Hold the changes
            Dim spChangeColl As SPChangeCollection = Nothing

            'Fetch the changes
            If infoAvail = True Then

                ' GetChanges returns one page of at most FetchLimit changes; later pages are
                ' fetched inside GetSPChangeItems.
                If spChangeQuery IsNot Nothing Then spChangeColl = splist.GetChanges(spChangeQuery)
                If spChangeColl IsNot Nothing Then
                    ' A result equal to DateTime.MinValue is treated as no change time at all.
                    Dim minChangeDate As DateTime = objCommonFunctions.GetFirstChangeTime(spChangeColl)

                    ' DataAvailableSince keeps the earliest change seen across calls, with
                    ' MinValue meaning none yet: stored day 5 and found day 2 gives day 2; a
                    ' stored MinValue takes the found time directly, and a MinValue found time
                    ' leaves it as it is.
                    If (_reportManager.DataAvailableSince = DateTime.MinValue) And (minChangeDate <> DateTime.MinValue) Then
                        _reportManager.DataAvailableSince = minChangeDate
                    ElseIf (_reportManager.DataAvailableSince <> DateTime.MinValue) And (minChangeDate <> DateTime.MinValue) Then
                        If _reportManager.DataAvailableSince > minChangeDate Then _reportManager.DataAvailableSince = minChangeDate
                    End If

                    ' stToken is passed ByRef and advances as later pages are read.
                    GetSPChangeItems(spweb, splist, spChangeColl, spChangeQuery, stToken)
                End If
            End If

            spweb = Nothing
            spChangeColl = Nothing
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, ReportingConstants.NewLine, ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("NewlyAddedItemsDataCollector", "GetSPChanges()", spweb.Url, ex.Message)
        End Try

    End Sub
#End Region

#Region "Get Start and End Tokens"
    ''' <summary>Get the start and end tokens for the change query.</summary>
    Private Function GetStartAndEndTokens(ByVal spWeb As SPWeb, ByRef startToken As SPChangeToken, ByRef endToken As SPChangeToken, ByRef changeQuery As SPChangeQuery, Optional ByVal targetList As SPList = Nothing) As Boolean
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return False

            ' Set by GetLastRunTimeOfChangeLogJob; when True the requested range is replaced by a
            ' wider one (web creation to now, or FirstItemDate onward for custom ranges).
            Dim isDateConfigured As Boolean = False

            Dim numberOfDays = _reportManager.Days
            Dim LastGeneratedDate As DateTime

            Dim FirstItemDate As DateTime
            ' Supplies LastGeneratedDate, whose time of day is reused below as a start time, and
            ' FirstItemDate, from which nDays is counted.
            objCommonFunctions.GetLastRunTimeOfChangeLogJob(spWeb.Url, LastGeneratedDate, isDateConfigured, True, FirstItemDate)
            Dim nDays As Integer = 0
            Dim filterStartDateTime As DateTime
            Dim dateFilter As String = _reportManager.DateRange
            Dim startDate As DateTime = _reportManager.StartDate
            Dim endDate As DateTime = _reportManager.EndDate
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return False

            Dim fromStartDate As DateTime
            ' Whole days since FirstItemDate: 10 days 3 hours ago gives 10, so filterStartDateTime
            ' becomes midnight ten days back plus LastGeneratedDate's time of day, the earliest
            ' start several ranges below may take.
            nDays = (Now.Subtract(FirstItemDate)).Days
            filterStartDateTime = Now.Date.AddDays(-nDays)
            filterStartDateTime = filterStartDateTime.Add(LastGeneratedDate.TimeOfDay)
            fromStartDate = objCommonFunctions.GetFirstDateOfChangeLog(spWeb)
            ' Without a change-log start date there is nothing to query, so no tokens are built
            ' and the caller skips the list.
            If fromStartDate = DateTime.MinValue Then
                Return False
            End If
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return False

            ' Named ranges are computed from today; "Custom Date" uses the manager's StartDate and
            ' EndDate.
            If Not dateFilter = "Custom Date" Then
                Try
                    If (isDateConfigured) Then
                        ' With a configured date the named range is ignored and everything from
                        ' the web's creation up to now is queried.
                        startDate = spWeb.Created
                        endDate = Now()
                    Else
                        If dateFilter = "Today" Then


                            startDate = DateTime.Now.Date

                            ' Last second of the same day: midnight plus one day minus one second
                            ' gives 23:59:59.
                            endDate = startDate.AddDays(1).AddSeconds(-1)
                            ' If the change log began today, start from its exact first time
                            ' instead of midnight.
                            If fromStartDate.Date = startDate Then startDate = fromStartDate

                        ElseIf dateFilter = "Yesterday" Then
                            startDate = DateTime.Now.Date

                            startDate = startDate.AddDays(-1)


                            endDate = startDate.AddDays(1).AddSeconds(-1)
                            If fromStartDate.Date <= startDate Then
                                ' Same adjustment as for today, applied to yesterday's date.
                                If fromStartDate.Date = startDate Then startDate = fromStartDate
                            End If
                        ElseIf dateFilter = "This Week" Then
                            startDate = Now.Date
                            ' The week start follows the current thread culture; on a Wednesday
                            ' with Sunday as first day the loop steps back three days.
                            Dim theFirstDayOfTheWeek As DayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                            Do Until startDate.DayOfWeek = theFirstDayOfTheWeek
                                startDate = startDate.AddDays(-1)
                            Loop

                            endDate = DateTime.Now

                            ' Move the start forward to the change log's first time when that
                            ' falls on the week's first day or later but before the end day.
                            If Not (fromStartDate.Date > startDate And fromStartDate.Date > endDate.Date) Then
                                If fromStartDate.Date = startDate Then
                                    startDate = fromStartDate
                                ElseIf fromStartDate.Date > startDate And fromStartDate.Date < endDate.Date Then
                                    startDate = fromStartDate
                                End If
                            End If

                        ElseIf dateFilter = "Last Week" Then
                            startDate = Now.Date
                            Dim theFirstDayOfTheWeek As DayOfWeek = System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                            Do Until startDate.DayOfWeek = theFirstDayOfTheWeek
                                startDate = startDate.AddDays(-1)
                            Loop
                            ' Back one more week, running to one second before this week began:
                            ' with Sunday first, the previous Sunday 00:00:00 to Saturday
                            ' 23:59:59.
                            startDate = startDate.AddDays(-7)
                            endDate = startDate.AddDays(+7)
                            endDate = endDate.AddSeconds(-1)

                            If Not (fromStartDate.Date > startDate And fromStartDate.Date > endDate.Date) Then
                                If fromStartDate.Date = startDate Then
                                    startDate = fromStartDate
                                ElseIf fromStartDate.Date > startDate And fromStartDate.Date < endDate.Date Then
                                    startDate = fromStartDate
                                End If
                            End If
                        ElseIf dateFilter = "Last N Days" Then


                            ' When N reaches past the data, such as N = 30 with nDays = 10, the
                            ' start is floored at filterStartDateTime; otherwise it is midnight N
                            ' days ago at LastGeneratedDate's time of day.
                            If numberOfDays > nDays Then
                                startDate = filterStartDateTime
                            Else
                                startDate = Now.Date.AddDays(-numberOfDays)
                                startDate = startDate.Add(LastGeneratedDate.TimeOfDay)
                            End If
                            endDate = Now()
                            ' If the change log's first date is on or after that start, begin at
                            ' the log's first time instead.
                            If fromStartDate.Date = startDate Or fromStartDate.Date > startDate Then
                                startDate = fromStartDate
                            End If
                        End If
                        ' Make sure our start date is greater than the time the web was created
                        If startDate < spWeb.Created Then startDate = spWeb.Created
                    End If
                Catch ex As Exception
                    ' A failure here is logged and the dates keep whatever values they had
                    ' reached, so tokens are still built from them.
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, ReportingConstants.NewLine, ex.Message)
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("NewlyAddedItemsDataCollector", "GetStartAndEndTokens()-1", spWeb.Url, ex.Message)
                End Try

            Else
                Try
                    If (isDateConfigured) Then
                        ' Configured date: start at FirstItemDate; the end still comes from the
                        ' requested EndDate below.
                        startDate = FirstItemDate
                    Else

                        startDate = Now.Date
                        Dim diff As Integer = 0
                        ' Today minus diff days is FirstItemDate's date, so the next test asks
                        ' whether the requested start is that first day.
                        diff = startDate.Date.Subtract(FirstItemDate.Date).Days

                        ' On that first day the start takes LastGeneratedDate's time of day; in
                        ' both branches it is never earlier than filterStartDateTime.
                        If startDate.AddDays(-diff) = _reportManager.StartDate Then
                            If _reportManager.StartDate < filterStartDateTime Then
                                startDate = filterStartDateTime
                            Else
                                startDate = _reportManager.StartDate.Add(LastGeneratedDate.TimeOfDay)
                            End If
                        Else
                            If _reportManager.StartDate < filterStartDateTime Then
                                startDate = filterStartDateTime
                            Else
                                startDate = _reportManager.StartDate
                            End If
                        End If


                        ' Make sure our start date is greater than the time the web was created
                        If startDate < spWeb.Created Then startDate = spWeb.Created
                    End If
                    endDate = _reportManager.EndDate.Date
                    ' End is the requested end day's last second in local time, so that whole day
                    ' is included.
                    endDate = New DateTime(endDate.Year, endDate.Month, endDate.Day, 23, 59, 59, DateTimeKind.Local)
                    ' Same move to the change log's first time as in the weekly ranges.
                    If Not (fromStartDate.Date > startDate And fromStartDate.Date > endDate.Date) Then
                        If fromStartDate.Date = startDate Then
                            startDate = fromStartDate
                        ElseIf fromStartDate.Date > startDate And fromStartDate.Date < endDate.Date Then
                            startDate = fromStartDate
                        End If
                    End If
                Catch ex As Exception
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, ReportingConstants.NewLine, ex.Message)
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("NewlyAddedItemsDataCollector", "GetStartAndEndTokens()-2", spWeb.Url, ex.Message)
                End Try

            End If
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return False

            'Initialize the start token
            startToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, targetList.ID, startDate)

            'Initialize the end token
            endToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, targetList.ID, endDate)
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return False

            ' Initialize the change query object
            changeQuery = New SPChangeQuery(False, False)
            ' The query is bounded by the two list-scoped tokens built from startDate and endDate.
            changeQuery.ChangeTokenStart = startToken
            changeQuery.ChangeTokenEnd = endToken
            ' Constructed with every change type and object type switched off, so turning on Item
            ' and Add returns only item additions.
            changeQuery.Item = True
            changeQuery.Add = True


        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, ReportingConstants.NewLine, ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("NewlyAddedItemsDataCollector", "GetStartAndEndTokens()", spWeb.Url, ex.Message)
        End Try
        Return True
    End Function
#End Region

    ''' <summary>Get the change items from the SharePoint object model and save them to the report data store.</summary>
    Private Sub GetSPChangeItems(ByVal spWeb As SPWeb, _
ByVal spList As SPList, _
ByRef spChangeColl As SPChangeCollection, _
ByRef changeQuery As SPChangeQuery, _
ByRef startToken As SPChangeToken)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            'Hold the changes
            If spChangeColl IsNot Nothing Then

                ' Maps each site user's display name to login name, first user wins on a repeated
                ' name; the Author value read below is looked up here.
                Dim ht As New Hashtable
                ' The same login names keyed by user ID.
                Dim htUserId As New Hashtable
                Dim userLogin As String = ""
                Dim itemPath As String = ""
                Dim ListCollection As SPListCollection = spWeb.Lists
                For Each usr As SPUser In spWeb.SiteUsers
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return


                    If Not ht.Contains(usr.Name) Then ht.Add(usr.Name, usr.LoginName)
                    If Not htUserId.Contains(usr.ID) Then htUserId.Add(usr.ID, usr.LoginName)

                Next

                ' One pass per page of changes; the test after the For Each decides whether
                ' another page is fetched.
                Do While (True)
                    For Each aChange As SPChange In spChangeColl
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                        ' The query asks only for item changes, so each entry is cast to
                        ' SPChangeItem for its item Id and Time.
                        Dim changeItem As SPChangeItem = CType(aChange, SPChangeItem)

                        Dim aList As SPList = Nothing
                        aList = spList

                        If aList IsNot Nothing Then

                            Dim includeList As Boolean = True
                            ' The template filter applies only when the report is not scoped to a
                            ' single list.
                            If _reportManager.Scope <> Utilities.ScopeOptions.spScope_List Then
                                If _listFilText <> "All" Then
                                    includeList = objCommonFunctions.CheckListTemplate(spWeb, aList, _listFilText)
                                End If
                            End If
                            If includeList Then
                                Dim listItemChanged As SPListItem = Nothing

                                Try
                                    ' GetItemById throws when the item no longer exists; the error
                                    ' is swallowed, listItemChanged stays Nothing and the change
                                    ' is skipped.
                                    listItemChanged = aList.GetItemById(changeItem.Id)
                                Catch
                                End Try

                                If listItemChanged IsNot Nothing Then
                                    Dim datarow As DataRow = Nothing

                                    datarow = _dataTable.NewRow

                                    Dim sourceItemLink As String = ""
                                    Dim sourceItemName As String = ""

                                    ' The change time is stored in local time.
                                    datarow.Item("Created_Date") = changeItem.Time.ToLocalTime

                                    datarow.Item("JobID") = _reportManager.JobID


                                    itemPath = listItemChanged.Url

                                    ' Libraries use the file name; other lists use Title for
                                    ' ordinary items and Name for folders.
                                    If objCommonFunctions.IsLibrary(aList) Then
                                        sourceItemName = listItemChanged.Name

                                    Else
                                        If listItemChanged.FileSystemObjectType = SPFileSystemObjectType.File Then
                                            sourceItemName = listItemChanged.Title
                                        ElseIf listItemChanged.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                            sourceItemName = listItemChanged.Name
                                        End If

                                    End If

                                    ' Falls back to Name when Title was empty or the object was
                                    ' neither a file nor a folder.
                                    If sourceItemName = "" Then sourceItemName = listItemChanged.Name


                                    Dim sizeOfDoc As Double = 0.0
                                    ' Sizes are recorded only for files in document, picture, form
                                    ' and web-page libraries and two templates given by number;
                                    ' everything else stores 0.
                                    If ((listItemChanged.FileSystemObjectType = SPFileSystemObjectType.File) And (aList.BaseTemplate = SPListTemplateType.DocumentLibrary Or aList.BaseTemplate = SPListTemplateType.PictureLibrary Or aList.BaseTemplate = SPListTemplateType.XMLForm Or aList.BaseTemplate = 130 Or aList.BaseTemplate = 212 Or aList.BaseTemplate = SPListTemplateType.WebPageLibrary)) Then
                                        If (listItemChanged.File.Exists) Then
                                            Dim sp As SPFile = listItemChanged.File
                                            ' Bytes to MB, floored at 0.001 and rounded to three
                                            ' places through Format: 1536000 bytes gives
                                            ' 1.46484375, stored as 1.465, and a 100-byte file
                                            ' gives 0.001.
                                            sizeOfDoc = sp.TotalLength / (1024 * 1024) 'convert bytes to MB
                                            If sizeOfDoc < 0.001 Then sizeOfDoc = 0.001
                                            sizeOfDoc = Format(sizeOfDoc, "#.000")
                                        End If

                                    End If

                                    Dim createdBy As String
                                    createdBy = listItemChanged("Author").ToString()
                                    ' Author reads as ID;#display name, so the text after the
                                    ' first # is kept: "7;#Display Name" gives "Display Name", and
                                    ' with no # the whole string stays.
                                    createdBy = Mid(createdBy, InStr(listItemChanged("Author").ToString(), "#") + 1)
                                    If Not IsDBNull(itemPath) Then

                                        datarow.Item("Item_URL") = spWeb.Url & "/" & itemPath
                                    End If
                                    If Not IsDBNull(sourceItemName) Then
                                        datarow.Item("Item_Name") = sourceItemName
                                    End If
                                    If sizeOfDoc > 0 Then

                                        datarow.Item("Size") = sizeOfDoc
                                    Else
                                        datarow.Item("Size") = 0
                                    End If

                                    If Not String.IsNullOrEmpty(createdBy) Then

                                        userLogin = createdBy

                                        ' Resolve the login through the site-user map; an unknown
                                        ' display name is also used as the login.
                                        If ht.ContainsKey(createdBy) = True Then
                                            userLogin = ht.Item(createdBy)
                                        End If
                                        datarow.Item("Created_By_Display_Name") = createdBy
                                        datarow.Item("Created_By_UserName") = userLogin


                                        datarow.Item("Created_Date") = changeItem.Time.ToLocalTime

                                    End If

                                    ' Each row is inserted as soon as it is built; clearing in
                                    ' Finally keeps at most one pending row even when Update
                                    ' throws, and that exception reaches the outer handler.
                                    _dataTable.Rows.Add(datarow)
                                    Try
                                        _dataAdapter.Update(_dataTable)
                                    Finally
                                        _dataTable.Rows.Clear()
                                    End Try
                                    userLogin = ""
                                    createdBy = ""
                                    sourceItemName = ""
                                    itemPath = ""
                                    sizeOfDoc = 0.0
                                    listItemChanged = Nothing
                                End If
                            End If
                        End If
                    Next

                    ' A page shorter than FetchLimit is the last; otherwise the next page starts
                    ' at this page's last change token, and the caller's startToken and
                    ' changeQuery move with it because they are ByRef.
                    If spChangeColl.Count < changeQuery.FetchLimit Then Exit Do
                    startToken = spChangeColl.LastChangeToken
                    changeQuery.ChangeTokenStart = startToken
                    spChangeColl = Nothing
                    ' The next page is read from the same list, since the tokens are list-scoped.
                    spChangeColl = spList.GetChanges(changeQuery)

                Loop

                ht.Clear()
                ht = Nothing


            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, ReportingConstants.NewLine, ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("NewlyAddedItemsDataCollector", "GetSPChangeItems()", spWeb.Url, ex.Message)
        End Try
    End Sub
End Class
