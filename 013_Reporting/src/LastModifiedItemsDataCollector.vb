' Records which items of one SharePoint list were modified in the report's date range. For each
' item it writes a row to the ReportLastModifiedItems table. CollectReportData is the entry point:
' it calls GetSPChanges, which asks GetStartAndEndTokens for a list-scoped change query and passes
' the resulting change collection to GetSPChangeItems. GetSPChangeItems pages through the changes
' and inserts the rows. The manager supplies the job settings, connection string and cancel flag,
' and receives the earliest change time seen through DataAvailableSince. Each stage checks for
' cancellation and logs exceptions to both the job log and the error log instead of rethrowing
' them.
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Public Class LastModifiedItemsDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Shared by every method: it supplies the job ID, range settings, scope and logs, and this
    ''' class writes Category and DataAvailableSince back to it.
    ''' </summary>
    Private _manager As IReportManager

    ''' <summary>
    ''' Receives its columns from the Fill in the constructor, which NewRow needs. During collection
    ''' it only ever holds the row about to be inserted.
    ''' </summary>
    Dim dtLastModified As New DataTable
    ''' <summary>
    ''' Its InsertCommand is generated from the SELECT on ReportLastModifiedItems, so rows added to
    ''' dtLastModified are sent as INSERTs by Update.
    ''' </summary>
    Dim daLastModified As New SqlClient.SqlDataAdapter
    Dim connLastModified As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions

    ''' <summary>
    ''' While this is "All", GetSPChangeItems skips the CheckListTemplate test and reports items
    ''' from the list whatever its template.
    ''' </summary>
    Dim strSiteColumns As String = "All"

    ''' <summary>
    ''' Must complete before any collection call, because it builds the insert command and the table
    ''' schema that GetSPChangeItems writes through.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        connLastModified = New SqlClient.SqlConnection(_manager.ConnectionString)

        dtLastModified = New DataTable
        daLastModified = New SqlClient.SqlDataAdapter("Select * from ReportLastModifiedItems", _manager.ConnectionString)
        Dim primarysite_cmdbuilder As New SqlClient.SqlCommandBuilder(daLastModified)
        daLastModified.InsertCommand = primarysite_cmdbuilder.GetInsertCommand
        ' Fill also loads the rows already stored. They are Unchanged, so Update never re-inserts
        ' them, and the first Rows.Clear in GetSPChangeItems drops them from memory only.
        daLastModified.Fill(dtLastModified)

        ' MinValue means no change time has been seen yet; GetSPChanges treats it as unset when it
        ' records the earliest change.
        _manager.DataAvailableSince = DateTime.MinValue
    End Sub

    ''' <summary>
    ''' Only web and list are used. The list is required, because the tokens are built from list.ID;
    ''' without it token building throws, is logged, and no changes are read.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then Exit Sub
            GetSPChanges(web, list)
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LastModifiedItemsDataCollector", "CollectReportData()", {web.Url, ex.Message})
        End Try
    End Sub

    Private Sub GetSPChanges(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList)
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Exit Sub
            End If
            Dim startToken As Microsoft.SharePoint.SPChangeToken = Nothing
            Dim endToken As SPChangeToken = Nothing
            Dim queryObj As SPChangeQuery = Nothing
            ' moreData is False only when cancellation was requested or the change log has no
            ' first date. In those cases no query is run.
            Dim moreData As Boolean = GetStartAndEndTokens(web, startToken, endToken, queryObj, list)
            Dim changeCol As Microsoft.SharePoint.SPChangeCollection = Nothing

            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Exit Sub
            End If
            If moreData Then
                ' queryObj can still be Nothing when moreData is True, because
                ' GetStartAndEndTokens logs its exceptions and returns True anyway.
                If Not queryObj Is Nothing Then
                    changeCol = list.GetChanges(queryObj)
                End If
                If Not changeCol Is Nothing Then
                    Dim dtFirstChangeTime As Date = objCommonFunctions.GetFirstChangeTime(changeCol)
                    ' Keeps the earliest change time across calls. If it is unset and the first
                    ' change is at 09:00, it becomes 09:00. A later list whose first change is at
                    ' 08:00 lowers it, while one at 10:00 leaves it unchanged.
                    If _manager.DataAvailableSince = Date.MinValue And dtFirstChangeTime <> Date.MinValue Then
                        _manager.DataAvailableSince = dtFirstChangeTime
                    ElseIf _manager.DataAvailableSince <> Date.MinValue And dtFirstChangeTime <> Date.MinValue _
                        AndAlso dtFirstChangeTime < _manager.DataAvailableSince Then
                        _manager.DataAvailableSince = dtFirstChangeTime
                    End If
                    GetSPChangeItems(web, list, changeCol, queryObj, startToken)
                End If
            End If
            web = Nothing
            changeCol = Nothing
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LastModifiedItemsDataCollector", "GetSPChanges()", {web.Url, ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Turns the manager's DateRange into a start and end time, narrowed by the last collection
    ''' run, the first change in the log and the web's creation time. It returns list-scoped tokens
    ''' and a query over that span through the ByRef arguments.
    ''' </summary>
    Private Function GetStartAndEndTokens(ByVal web As Microsoft.SharePoint.SPWeb, _
    ByRef startToken As Microsoft.SharePoint.SPChangeToken, ByRef endToken As SPChangeToken, ByRef queryObj As SPChangeQuery, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing) As Boolean
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Return False
            End If
            Dim dtystdate, dtyenddate As DateTime
            Dim bfullchangeLogRecollect As Boolean = False
            Dim dtLastCollectionDoneSP As DateTime
            Dim dtLastCollectionDone As DateTime
            Dim days As Integer = _manager.Days
            objCommonFunctions.GetLastRunTimeOfChangeLogJob(web.Url, dtLastCollectionDone, bfullchangeLogRecollect, True, dtLastCollectionDoneSP)
            Dim lastCollectionDoneDiffLocalServerTime As Integer = 0
            Dim lastFullRecollectDate As DateTime
            Dim dateRange As String = _manager.DateRange
            Dim startDate As DateTime = _manager.StartDate
            Dim endDate As DateTime = _manager.EndDate
            Dim firstChangeDateOfDB As DateTime
            ' Whole days since the last collection run. If it finished two days and 22 hours ago,
            ' Days is 2, so lastFullRecollectDate is the day before yesterday at
            ' dtLastCollectionDone's time of day.
            lastCollectionDoneDiffLocalServerTime = Now.Subtract(dtLastCollectionDoneSP).Days
            lastFullRecollectDate = Now.Date.AddDays(-lastCollectionDoneDiffLocalServerTime)
            lastFullRecollectDate = lastFullRecollectDate.Add(dtLastCollectionDone.TimeOfDay)
            '---Check First Change Date of DB
            firstChangeDateOfDB = objCommonFunctions.GetFirstDateOfChangeLog(web)
            ' An empty change log returns False, so GetSPChanges reads nothing for this list.
            If firstChangeDateOfDB = Date.MinValue Then
                Return False
            End If
            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Return False
            End If
            If dateRange <> "Custom Date" Then
                Try
                    '------Set Start and End Date Based on the dateRange Selection 
                    If bfullchangeLogRecollect Then
                        dtystdate = web.Created
                        dtyenddate = Now
                    Else
                        If dateRange = "Today" Then
                            dtystdate = Date.Now.Date
                            ' The day ends one second before the next midnight, so the end is
                            ' 23:59:59 today.
                            dtyenddate = dtystdate.AddDays(1).AddSeconds(-1)
                            ' If logging began today, the start moves to the exact first change
                            ' time, since nothing earlier is recorded.
                            If firstChangeDateOfDB.Date = dtystdate Then dtystdate = firstChangeDateOfDB
                        ElseIf dateRange = "Yesterday" Then
                            dtystdate = Date.Now.Date
                            dtystdate = dtystdate.AddDays(-1)
                            dtyenddate = dtystdate.AddDays(1).AddSeconds(-1)
                            If firstChangeDateOfDB.Date <= dtystdate Then
                                ' Only an exact match on yesterday's date moves the start. A first
                                ' change before yesterday leaves the whole day in range.
                                If firstChangeDateOfDB.Date = dtystdate Then dtystdate = firstChangeDateOfDB
                            End If
                        ElseIf dateRange = "This Week" Then
                            dtystdate = Now
                            dtystdate = dtystdate.Date
                            ' Walks back to the first day of the week for the current thread's
                            ' culture. With Sunday first and today a Wednesday, this steps back
                            ' three days to Sunday 00:00.
                            While dtystdate.DayOfWeek <> System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                dtystdate = dtystdate.AddDays(-1)
                            End While
                            dtyenddate = Date.Now
                            ' The start is adjusted unless the first change lies after both ends
                            ' of the range. It moves to the first change when that date equals the
                            ' week start or falls strictly between the start and today's date.
                            If Not (firstChangeDateOfDB.Date > dtystdate And firstChangeDateOfDB.Date > dtyenddate.Date) Then
                                If firstChangeDateOfDB.Date = dtystdate Then
                                    dtystdate = firstChangeDateOfDB
                                ElseIf firstChangeDateOfDB.Date > dtystdate And firstChangeDateOfDB.Date < dtyenddate.Date Then
                                    dtystdate = firstChangeDateOfDB
                                End If
                            End If
                        ElseIf dateRange = "Last Week" Then
                            dtystdate = Now
                            dtystdate = dtystdate.Date
                            While dtystdate.DayOfWeek <> System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                                dtystdate = dtystdate.AddDays(-1)
                            End While
                            ' From this week's first day, step back seven days. The end is one
                            ' second before this week began, e.g. Sunday 00:00 to Saturday
                            ' 23:59:59 of the previous week.
                            dtystdate = dtystdate.AddDays(-7)
                            dtyenddate = dtystdate.AddDays(7)
                            dtyenddate = dtyenddate.AddSeconds(-1)
                            If Not (firstChangeDateOfDB.Date > dtystdate And firstChangeDateOfDB.Date > dtyenddate.Date) Then
                                If firstChangeDateOfDB.Date = dtystdate Then
                                    dtystdate = firstChangeDateOfDB
                                ElseIf firstChangeDateOfDB.Date > dtystdate And firstChangeDateOfDB.Date < dtyenddate.Date Then
                                    dtystdate = firstChangeDateOfDB
                                End If
                            End If
                        ElseIf dateRange = "Last N Days" Then
                            ' If more days are asked for than have passed since the last run, the
                            ' start is capped at lastFullRecollectDate. Otherwise it is N days
                            ' back at the last run's time of day, e.g. N=3 gives three days ago at
                            ' that time.
                            If days > lastCollectionDoneDiffLocalServerTime Then
                                dtystdate = lastFullRecollectDate
                            Else
                                dtystdate = Now.Date
                                dtystdate = dtystdate.AddDays(-days)
                                dtystdate = dtystdate.Add(dtLastCollectionDone.TimeOfDay)
                            End If
                            dtyenddate = Now
                            ' A first change on or after the computed start becomes the start.
                            If firstChangeDateOfDB.Date = dtystdate Or firstChangeDateOfDB.Date > dtystdate Then
                                dtystdate = firstChangeDateOfDB
                            End If
                        End If
                        ' No range may start before the web existed. An unmatched DateRange leaves
                        ' both dates at their defaults, so the start becomes web.Created and the
                        ' end stays at the default.
                        If dtystdate < web.Created Then
                            dtystdate = web.Created
                        End If
                    End If
                    startDate = dtystdate
                    endDate = dtyenddate
                Catch ex As Exception
                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LastModifiedItemsDataCollector", "GetStartAndEndTokens()-1", {web.Url, ex.Message})
                End Try
            Else
                Try
                    If bfullchangeLogRecollect Then
                        ' For a custom range, a full recollect starts at the last collection run's
                        ' timestamp rather than at startDate.
                        dtystdate = dtLastCollectionDoneSP
                    Else
                        ' For a past run this expression equals the date of the last collection
                        ' run. When the chosen start day is that day, the last run's time of day
                        ' is added to it.
                        If Now.Date.AddDays(-Now.Date.Subtract(dtLastCollectionDoneSP.Date).Days).Date = startDate Then   '---------This is to check startdate is same as last collection date
                            If startDate < lastFullRecollectDate Then
                                dtystdate = lastFullRecollectDate
                            Else
                                dtystdate = startDate.Add(dtLastCollectionDone.TimeOfDay)
                            End If
                        Else
                            ' On any other start day, the chosen date is used as is, but never
                            ' earlier than lastFullRecollectDate.
                            If startDate < lastFullRecollectDate Then
                                dtystdate = lastFullRecollectDate
                            Else
                                dtystdate = startDate
                            End If
                        End If
                        If dtystdate < web.Created Then
                            dtystdate = web.Created
                        End If
                    End If
                    dtyenddate = endDate
                    ' The custom end day is taken as inclusive, ending at 23:59:59 local time.
                    dtyenddate = New Date(dtyenddate.Year, dtyenddate.Month, dtyenddate.Day, 23, 59, 59, DateTimeKind.Local)
                    ' Applies the same first-change rule as the week ranges. A first change that
                    ' falls after the whole range leaves the start untouched.
                    If Not (firstChangeDateOfDB.Date > dtystdate And firstChangeDateOfDB.Date > dtyenddate.Date) Then
                        If firstChangeDateOfDB.Date = dtystdate Then
                            dtystdate = firstChangeDateOfDB
                        ElseIf firstChangeDateOfDB.Date > dtystdate And firstChangeDateOfDB.Date < dtyenddate.Date Then
                            dtystdate = firstChangeDateOfDB
                        End If
                    End If
                Catch ex As Exception
                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("LastModifiedItemsDataCollector", "GetStartAndEndTokens()-2", {web.Url, ex.Message})
                End Try
            End If

            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Return False
            End If
            ' Both tokens are scoped to this list and built from the computed times, so GetChanges
            ' returns only changes between them.
            startToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, list.ID, dtystdate)
            endToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, list.ID, dtyenddate)
            ' The two False arguments start with no object types and no change types selected.
            ' Setting Item and Update then limits the query to item updates.
            queryObj = New SPChangeQuery(False, False)
            queryObj.ChangeTokenStart = startToken
            queryObj.ChangeTokenEnd = endToken
            queryObj.Item = True
            queryObj.Update = True

        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LastModifiedItemsDataCollector", "GetStartAndEndTokens()", {web.Url, ex.Message})
        End Try
        ' Also reached after a logged exception, so the caller must check queryObj for Nothing.
        Return True
    End Function

    ''' <summary>
    ''' Reads every page of changes and inserts one row per change whose item still exists. Paging
    ''' continues by advancing queryObj's start token, and startToken ends at the last page's token.
    ''' </summary>
    Private Sub GetSPChangeItems(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByRef changeCol As Microsoft.SharePoint.SPChangeCollection, ByRef queryObj As SPChangeQuery, ByRef startToken As Microsoft.SharePoint.SPChangeToken)
        Try
            If _manager.IsCancelRequested(_manager.JobID) = True Then
                Exit Sub
            End If
            If Not changeCol Is Nothing Then

                Dim changeHT, changeHTusers As New Hashtable
                Dim itemID As Integer = 0
                Dim userLoginName As String

                userLoginName = ""
                Dim itemName As String = ""
                Dim itemUrl As String = ""
                Dim itemSize As Double
                ' Maps display names and user IDs to login names. When two users share a display
                ' name, the first one in SiteUsers is kept.
                For Each user As SPUser In web.SiteUsers
                    If changeHT.Contains(user.Name) = False Then
                        changeHT.Add(user.Name, user.LoginName)
                    End If
                    If changeHTusers.Contains(user.ID) = False Then
                        changeHTusers.Add(user.ID, user.LoginName)
                    End If
                Next

                Do
                    For Each change As SPChange In changeCol
                        If _manager.IsCancelRequested(_manager.JobID) = True Then
                            Exit Sub
                        End If
                        ' DirectCast throws on any change that is not an item change. The outer
                        ' Catch then logs it and ends the pass for this list.
                        Dim itemChange As SPChangeItem = DirectCast(change, SPChangeItem)
                        Dim spList As SPList = Nothing
                        spList = list
                        If Not spList Is Nothing Then
                            Dim strtype As Boolean = True
                            ' strtype stays True unless Scope is not 3 and strSiteColumns names
                            ' something other than "All", in which case CheckListTemplate decides.
                            If _manager.Scope <> 3 AndAlso strSiteColumns <> "All" Then
                                strtype = objCommonFunctions.CheckListTemplate(web, spList, strSiteColumns)
                            End If
                            If strtype = True Then
                                Dim spReportItem As SPListItem = Nothing
                                itemID = itemChange.Id
                                ' An item that no longer exists makes GetItemById throw; it is
                                ' skipped.
                                Try
                                    spReportItem = spList.GetItemById(itemID)
                                Catch
                                End Try
                                If Not spReportItem Is Nothing Then
                                    Dim reportRow As DataRow = Nothing
                                    reportRow = dtLastModified.NewRow()
                                    reportRow.Item("Modified_Date") = change.Time.ToLocalTime
                                    reportRow.Item("JobID") = _manager.JobID

                                    itemUrl = spReportItem.Url
                                    ' Libraries use the file name. Other lists use Title for
                                    ' file-type items and Name for folders, and Name is the
                                    ' fallback when nothing was set.
                                    If objCommonFunctions.IsLibrary(spList) Then
                                        itemName = spReportItem.Name
                                    Else
                                        If spReportItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                            itemName = spReportItem.Title
                                        ElseIf spReportItem.FileSystemObjectType = SPFileSystemObjectType.Folder Then
                                            itemName = spReportItem.Name
                                        End If
                                    End If
                                    If itemName = "" Then itemName = spReportItem.Name
                                    If spReportItem.FileSystemObjectType = SPFileSystemObjectType.File Then
                                        ' A size is only computed for file items in the listed
                                        ' library templates, including the template numbers 130
                                        ' and 212.
                                        If (spList.BaseTemplate = SPListTemplateType.DocumentLibrary) Or (spList.BaseTemplate = SPListTemplateType.PictureLibrary) Or (spList.BaseTemplate = SPListTemplateType.XMLForm) Or spList.BaseTemplate = 130 Or spList.BaseTemplate = 212 Or spList.BaseTemplate = SPListTemplateType.WebPageLibrary Then
                                            If spReportItem.File.Exists Then
                                                Dim dblSizeMB As Double = 0
                                                ' TotalLength is in bytes, so dividing by 1048576
                                                ' gives megabytes. 524288 bytes gives 0.5, and 100
                                                ' bytes gives about 0.0001, which is raised to
                                                ' 0.001. Format then keeps three decimals.
                                                dblSizeMB = (spReportItem.File.TotalLength / 1048576)
                                                If dblSizeMB < 0.001 Then
                                                    dblSizeMB = 0.001
                                                End If
                                                itemSize = CDbl(Format(dblSizeMB, "#.000"))
                                            End If
                                        End If
                                    End If

                                    ' Keeps the text after the first "#". A value of the form
                                    ' ID;#Display Name yields the display name, and a value
                                    ' without "#" is kept whole because InStr returns 0.
                                    Dim strModifiedBy As String = Mid(spReportItem("Editor").ToString(), InStr(spReportItem("Editor").ToString(), "#") + 1)

                                    If Not IsDBNull(itemUrl) Then
                                        reportRow.Item("Item_URL") = web.Url & "/" & itemUrl
                                    End If
                                    If Not IsDBNull(itemName) Then
                                        reportRow.Item("Item_Name") = itemName
                                    End If
                                    ' itemSize is reset after each row, so items without a
                                    ' computed size are stored with Size 0.
                                    If itemSize > 0.0 Then
                                        reportRow.Item("Size") = itemSize
                                    Else
                                        reportRow.Item("Size") = 0
                                    End If
                                    If String.IsNullOrEmpty(strModifiedBy) = False Then
                                        userLoginName = strModifiedBy
                                        ' The display name is stored as the user name unless a
                                        ' site user with that display name exists, in which case
                                        ' their login name is used.
                                        If changeHT.ContainsKey(strModifiedBy) Then
                                            userLoginName = CStr(changeHT(strModifiedBy))
                                        End If
                                        reportRow.Item("Modified_By_Display_Name") = strModifiedBy
                                        reportRow.Item("Modified_By_UserName") = userLoginName
                                        reportRow.Item("Modified_Date") = change.Time.ToLocalTime
                                    End If
                                    dtLastModified.Rows.Add(reportRow)

                                    ' Each row is inserted immediately and then cleared, so at
                                    ' most one row is ever pending in dtLastModified.
                                    daLastModified.Update(dtLastModified)
                                    dtLastModified.Rows.Clear()

                                    userLoginName = ""
                                    strModifiedBy = ""
                                    itemName = ""
                                    itemUrl = ""
                                    itemSize = 0
                                    spReportItem = Nothing
                                End If
                            End If
                        End If
                    Next
                    ' A page shorter than FetchLimit is the last one. A full page means more
                    ' changes may follow from its last token.
                    If changeCol.Count < queryObj.FetchLimit Then
                        Exit Do
                    End If
                    startToken = changeCol.LastChangeToken
                    queryObj.ChangeTokenStart = startToken
                    changeCol = Nothing
                    ' The next page is read from the same list, since the tokens are list-scoped.
                    changeCol = list.GetChanges(queryObj)
                Loop
                changeHT.Clear()
                changeHT = Nothing
            End If
        Catch ex As Exception
            ' dtLastModified is a field reused by later calls, so a row left pending by the
            ' failure is dropped here instead of being inserted on the next Update.
            dtLastModified.Rows.Clear()
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("LastModifiedItemsDataCollector", "GetSPChangeItems()", {web.Url, ex.Message})
        End Try
    End Sub
End Class
