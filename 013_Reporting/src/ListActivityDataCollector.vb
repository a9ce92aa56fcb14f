Imports Pelvera.DockitSPMgrService.Reporting
Imports Microsoft.SharePoint
Imports System.Data.SqlClient


Public Class ListActivityDataCollector
    Implements ICollectReport

    Private _manager As IReportManager
    Private _dt As New DataTable
    Private _adp As New SqlDataAdapter
    Private _dataRange As String = "All"
    Private ObjCommonFunctions As New CommonFunctions

    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"

        Dim _cn As New SqlConnection(_manager.ConnectionString)
        _dt = New DataTable
        ' Fill gives _dt the table's column names so NewRow can address "list_Url" and the rest.
        ' Only an InsertCommand is built, so Update writes only Added rows; rows loaded here are
        ' Unchanged and are not sent back.
        _adp = New SqlDataAdapter("Select * from ReportListActivity", _manager.ConnectionString)
        Dim cb As New SqlCommandBuilder(_adp)
        _adp.InsertCommand = cb.GetInsertCommand()
        _adp.Fill(_dt)
        ' MinValue means no change has been seen yet in this job. The earliest-change logic in
        ' GetFirstAndLastActivity relies on this value.
        _manager.DataAvailableSince = System.DateTime.MinValue
    End Sub

#Region "ICollectReport Members"

    ''' <summary>
    ''' Errors are logged and not rethrown, so one failing list does not stop the job from moving on
    ''' to the next list.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            'Return list activity information of a List
            If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
            GetListActivityInformation(web, list)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

    'Get List Activity Information
    Private Sub GetListActivityInformation(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList)
        Try
            ' When two site users share a display name, the first one keeps the entry and later
            ' ones are skipped.
            Dim hshTblUser As New Hashtable 'Stores user name, login name as key,value pair
            Dim htblUsersLoginName As New Hashtable 'Stores user ID, login name as key,value pair
            'Foreach Users add name as key and Login Name as value in Hash Table
            For Each user As SPUser In web.SiteUsers
                If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                'Check whether hshTblUser Hashtable is already contains this user
                If Not hshTblUser.Contains(user.Name) Then
                    hshTblUser.Add(user.Name, user.LoginName)
                End If
                'Check whether htblUsersLoginName Hashtable is already contains this user
                If Not htblUsersLoginName.Contains(user.ID) Then
                    htblUsersLoginName.Add(user.ID, user.LoginName)
                End If
            Next
            Dim boolFlag As Boolean = True
            ' The list is checked against its template only when _dataRange is something other
            ' than "All".
            If _dataRange <> "All" Then
                boolFlag = ObjCommonFunctions.CheckListTemplate(web, list, _dataRange)
            End If
            If boolFlag Then
                If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub
                GetFirstAndLastActivity(web, list, hshTblUser, htblUsersLoginName)
            End If
            'Nullify localvariables
            hshTblUser = Nothing
            htblUsersLoginName = Nothing
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetListActivityInformation()", New String() {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
    'Get List First and Last Activity
    Private Sub GetFirstAndLastActivity(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal hshTblUsers As Hashtable, ByVal htblUsersLoginName As Hashtable)
        Dim changeQuery As SPChangeQuery = Nothing
        Dim changes As SPChangeCollection = Nothing
        Dim _dtChanges As New DataTable
        Dim itemName As String = ""
        Dim itemUrl As String = ""
        Dim lastTransaction As String = ""
        Dim lastAcess As String = ""
        Try
            Dim firstChange As Microsoft.SharePoint.SPChange = Nothing
            Dim lastChange As Microsoft.SharePoint.SPChange = Nothing
            Dim changesCount As Integer = 0
            Dim fromChangeToken As SPChangeToken = Nothing
            Dim endChangeToken As SPChangeToken = Nothing
            Dim dr As DataRow = Nothing

            changesCount = 0
            'Check Job is Cancelled or not
            If _manager.IsCancelRequested(_manager.JobID) Then Exit Sub

            ' This returns False when the job is cancelled or the list has no change-log start
            ' date. The row is still built in that case, holding only the URL and the name, and
            ' its insert fails (no JobID, no dates).
            Dim changetoken As Boolean = GetStartAndEndTokens(list.ParentWeb, fromChangeToken, endChangeToken, changeQuery, list)
            'Create a New Row in DataTable
            dr = _dt.NewRow()
            dr("list_Url") = web.Url & "/" & list.RootFolder.Url
            dr("list_Name") = list.Title

            If changetoken Then
                changes = list.GetChanges(changeQuery) 'Get List Change collection according to ChangeQuery
                ' Only a non-empty change set fills the activity columns. An empty one still
                ' leaves a row for the list, which the insert refuses.
                If changes IsNot Nothing And changes.Count > 0 Then
                    ' Change to token at overall job level, to report what activity is available.
                    Dim firstChangeDate As DateTime = ObjCommonFunctions.GetFirstChangeTime(changes)
                    ' DataAvailableSince keeps the earliest first-change time across all lists in
                    ' the job. A MinValue from GetFirstChangeTime means no time was found, and it
                    ' is ignored. Example: the job holds 10:00 and this list's first change is at
                    ' 09:00, so it becomes 09:00.
                    If _manager.DataAvailableSince = System.DateTime.MinValue And firstChangeDate <> System.DateTime.MinValue Then
                        _manager.DataAvailableSince = firstChangeDate
                    ElseIf _manager.DataAvailableSince <> System.DateTime.MinValue And firstChangeDate <> System.DateTime.MinValue Then
                        If firstChangeDate < _manager.DataAvailableSince Then
                            _manager.DataAvailableSince = firstChangeDate
                        End If
                    End If

                    changesCount += changes.Count
                    firstChange = changes(0)
                    If changes.Count = 1 Then
                        lastChange = firstChange
                    Else
                        ' Each pass moves ChangeTokenStart to the previous page's LastChangeToken;
                        ' ChangeTokenEnd keeps the range's end. The loop stops when a page holds
                        ' fewer than FetchLimit changes or comes back empty. An empty page leaves
                        ' lastChange at the last change of the previous page.
                        changeQuery = New SPChangeQuery(True, True) 'By passing this true,true we get all change types and object types
                        changeQuery.ChangeTokenStart = changes.LastChangeToken
                        changeQuery.ChangeTokenEnd = endChangeToken
                        lastChange = changes(changes.Count - 1)
                        'GetList SPChanges with in this TokenStart
                        Do

                            'Check Whether Change Collection Items are less than Change Limit
                            If changes.Count < changeQuery.FetchLimit Then
                                'LastChange
                                lastChange = changes(changes.Count - 1)
                                Exit Do
                            End If
                            'Else get next changeset
                            changes = list.GetChanges(changeQuery)
                            changesCount += changes.Count
                            changeQuery.ChangeTokenStart = changes.LastChangeToken
                            'LastChange
                            If changes.Count > 0 Then
                                lastChange = changes(changes.Count - 1)
                            End If
                        Loop Until changes.Count <= 0
                    End If
                    ' A failure here is logged and the partially filled row is still inserted at
                    ' the end of the method.
                    Try

                        If firstChange IsNot Nothing Then
                            ' SPChange.Time is UTC, so it is stored converted to the server's
                            ' local time.
                            dr("first_Activity_Date") = firstChange.Time.ToLocalTime()
                            ' For a delete only the date is recorded. The transaction, item and
                            ' user columns stay null.
                            If firstChange.ChangeType <> SPChangeType.[Delete] Then

                                ' The four strings after list are read back as outputs and feed
                                ' the first-activity columns.
                                ObjCommonFunctions.GetSPChangesDescription(list.ParentWeb, firstChange, list, itemName, itemUrl, lastAcess, lastTransaction)
                                If Not String.IsNullOrEmpty(lastTransaction) Then
                                    dr("first_Activity_Transaction") = lastTransaction
                                End If
                                If Not String.IsNullOrEmpty(itemName) Then
                                    dr("first_Activity_Item_Name") = itemName
                                End If
                                If Not String.IsNullOrEmpty(itemUrl) Then
                                    dr("first_Activity_Item_Url") = itemUrl
                                End If
                                If Not String.IsNullOrEmpty(lastAcess) Then
                                    ' A user name is replaced by its login name when the site user
                                    ' map knows it. Otherwise the value is stored as returned.
                                    If hshTblUsers.ContainsKey(lastAcess) Then
                                        lastAcess = hshTblUsers(lastAcess)
                                    End If
                                    dr("first_Activity_UserName") = lastAcess
                                End If
                            End If
                        End If
                        ' When there was only one change, the strings from the first change are
                        ' reused for the last-activity columns. For a single delete they are still
                        ' empty, so those columns stay null.
                        If changesCount <> 1 Then
                            itemName = ""
                            itemUrl = ""
                            lastAcess = ""
                            lastTransaction = ""
                            If lastChange IsNot Nothing Then
                                ObjCommonFunctions.GetSPChangesDescription(list.ParentWeb, lastChange, list, itemName, itemUrl, lastAcess, lastTransaction)
                            End If
                        End If
                        dr("last_Activity_Date") = lastChange.Time.ToLocalTime()
                        dr("JobID") = _manager.JobID
                        If Not String.IsNullOrEmpty(lastTransaction) Then
                            dr("last_Activity_Transaction") = lastTransaction
                        End If
                        If Not String.IsNullOrEmpty(itemName) Then
                            dr("last_Activity_Item_Name") = itemName
                        End If
                        If Not String.IsNullOrEmpty(itemUrl) Then
                            dr("last_Activity_Item_Url") = itemUrl
                        End If
                        If Not String.IsNullOrEmpty(lastAcess) Then
                            If hshTblUsers.ContainsKey(lastAcess) Then
                                lastAcess = hshTblUsers(lastAcess)
                            End If
                            dr("last_Activity_UserName") = lastAcess
                        End If
                        firstChange = Nothing
                        lastChange = Nothing
                        changes = Nothing
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetFirstAndLastActivity()-1", New String() {ex.Message})
                        _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                    End Try
                End If
            End If
            'add row
            _dt.Rows.Add(dr)
            'update db
            _adp.Update(_dt)
            ' Clearing keeps at most one pending row in _dt between lists.
            _dt.Rows.Clear()
            dr = Nothing
        Catch ex As Exception
            ' A row whose insert failed is dropped too, so the next list's insert does not resend it.
            _dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetFirstAndLastActivity()", New String() {ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
    'Get StartAndEnd Tokens according to date range
    Private Function GetStartAndEndTokens(ByVal web As Microsoft.SharePoint.SPWeb, ByRef startToken As SPChangeToken, ByRef endToken As SPChangeToken, ByRef changeQuery As SPChangeQuery, Optional ByVal list As SPList = Nothing) As Boolean
        Dim tmeStartAt As DateTime
        Dim tmeEndAt As DateTime
        Try
            Dim endTime As DateTime = DateTime.MinValue
            Dim lastChangedDateTime As DateTime = DateTime.MinValue
            Dim changeLogStarted As Boolean = False
            If _manager.IsCancelRequested(_manager.JobID) Then Return False
            ' Fills lastChangedDateTime, changeLogStarted and endTime for this web.
            ObjCommonFunctions.GetLastRunTimeOfChangeLogJob(web.Url, lastChangedDateTime, changeLogStarted, True, endTime)
            'Changelog was obsolete for last N days, so  N days changelog
            'wasn't available up to "EndingDate-nDays". So it can't be 
            'used as Starting time for change query.
            Dim obsoleteDays As Integer = 0
            ' Whole days only. Example: an endTime 3.5 days ago gives 3.
            obsoleteDays = Now.Subtract(endTime).Days
            'To get ChangeToken
            Dim tmenow As DateTime = (Now.Date.AddDays(-obsoleteDays))
            ' Example: with obsoleteDays 3 and a last change at 14:30, tmenow is three days before
            ' today at 14:30.
            tmenow = tmenow.Add(lastChangedDateTime.TimeOfDay)
            Dim firstlogTime As DateTime
            firstlogTime = ObjCommonFunctions.GetFirstDateOfChangeLog(list)

            'Compute StartAtDate and StartAtTime for change query
            'upper limit
            Dim dateRage As String
            Dim days As Integer
            Dim startDate As DateTime
            Dim endDate As DateTime
            dateRage = _manager.DateRange
            days = _manager.Days
            startDate = _manager.StartDate
            endDate = _manager.EndDate

            ' With no first change-log date, no tokens are built and the caller writes the row
            ' without activity.
            If firstlogTime = DateTime.MinValue Then
                Return False
            End If

            If _manager.IsCancelRequested(_manager.JobID) Then Return False
            ' Preset ranges are computed here and then jump to step1. Only "Custom Date" falls
            ' through to the block below.
            If dateRage <> "Custom Date" Then
                Try
                    ' Once the change log has started, the window covers the whole life of the web
                    ' up to now, whatever range was chosen.
                    If changeLogStarted Then
                        tmeStartAt = web.Created
                        tmeEndAt = Now
                    Else
                        If dateRage = "Today" Then
                            'Start Time
                            tmeStartAt = System.DateTime.Now.Date
                            'End Time
                            tmeEndAt = tmeStartAt.AddDays(1).AddSeconds(-1)
                            ' If the log began today, the window starts at the first log time
                            ' instead of midnight.
                            If firstlogTime.Date = tmeStartAt Then
                                tmeStartAt = firstlogTime
                            End If
                        ElseIf dateRage = "Yesterday" Then
                            'Start Time
                            tmeStartAt = Date.Now.Date.AddDays(-1)
                            'End Time
                            tmeEndAt = tmeStartAt.AddDays(1).AddSeconds(-1)
                            'Start check
                            If firstlogTime.Date > tmeStartAt Then
                                ' This case is only logged. The range is left unchanged.
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetStartAndEndTokens()", New String() {"Job not started at given date"})
                            ElseIf firstlogTime.Date = tmeStartAt Then
                                tmeStartAt = firstlogTime
                            End If
                        ElseIf dateRage = "This Week" Then

                            'Start Time
                            'Goto  current week's starting day
                            tmeStartAt = Now.Date
                            ' This walks back at most six days. It depends on the current thread's
                            ' culture. Example: with Sunday as the first day and today a
                            ' Wednesday, it steps back three days.
                            While (tmeStartAt.DayOfWeek <> Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek)
                                tmeStartAt = tmeStartAt.AddDays(-1)
                            End While

                            'End Time
                            tmeEndAt = Date.Now
                            ' Both tests use dates, so this case only logs when the log began
                            ' after the whole range.
                            If firstlogTime.Date > tmeStartAt And firstlogTime.Date > tmeEndAt.Date Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetStartAndEndTokens()", New String() {"Job not started at given date"})
                            ElseIf firstlogTime.Date = tmeStartAt Then
                                tmeStartAt = firstlogTime
                                'Check Log Start in between the Date Range
                            ElseIf firstlogTime.Date > tmeStartAt And firstlogTime.Date < tmeEndAt.Date Then
                                tmeStartAt = firstlogTime
                            End If
                        ElseIf dateRage = "Last Week" Then

                            'Start Time
                            'Goto  previous week's starting day
                            tmeStartAt = Now.Date
                            While (tmeStartAt.DayOfWeek <> Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek)
                                tmeStartAt = tmeStartAt.AddDays(-1)
                            End While
                            ' Moves to the previous week's first day. The end is one second before
                            ' the current week starts.
                            tmeStartAt = tmeStartAt.AddDays(-7)

                            'End Time

                            tmeEndAt = tmeStartAt.AddDays(7)
                            tmeEndAt = tmeEndAt.AddSeconds(-1)
                            If firstlogTime.Date > tmeStartAt And firstlogTime.Date > tmeEndAt.Date Then
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetStartAndEndTokens()", New String() {"Job not started at given date"})
                            ElseIf firstlogTime.Date = tmeStartAt Then
                                tmeStartAt = firstlogTime
                                'Check Log Start in between the Date Range
                            ElseIf firstlogTime.Date > tmeStartAt And firstlogTime.Date < tmeEndAt.Date Then
                                tmeStartAt = firstlogTime
                            End If

                        ElseIf dateRage = "Last N Days" Then
                            'Start Time
                            If days > obsoleteDays Then
                                tmeStartAt = tmenow
                            Else
                                tmeStartAt = Now.Date.AddDays(-days)
                                tmeStartAt = tmeStartAt.Add(lastChangedDateTime.TimeOfDay)
                            End If

                            'End Time
                            tmeEndAt = Now
                            ' If the log began on or after the computed start, the window starts
                            ' at the first log time.
                            If firstlogTime.Date = tmeStartAt Or firstlogTime.Date > tmeStartAt Then
                                tmeStartAt = firstlogTime
                            End If

                        End If
                        ' The start is never earlier than the web's creation time.
                        If tmeStartAt < web.Created Then
                            tmeStartAt = web.Created
                        End If
                    End If
                    startDate = tmeStartAt
                    endDate = tmeEndAt
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetStartAndEndTokens()-1", New String() {web.Url, ex.Message})
                    _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
                End Try
                ' After a logged failure in this block, execution still reaches step1. Any start
                ' or end that was never set is DateTime.MinValue.
                GoTo step1
            End If


            'Custom Date Condition

            ' List StartAt(Server Time) 
            'Date = Older of [located at the beginning of this method], [SelectedStart].
            'Time = Older of [LCDate and LCTime], [SelectedStartTime].
            If _manager.IsCancelRequested(_manager.JobID) Then Return False
            Try
                If changeLogStarted Then
                    ' With the change log started, a custom range starts at endTime.
                    tmeStartAt = endTime
                Else
                    Dim lcDate As DateTime = Now.Date
                    ' Date inteval by date part only.
                    Dim lcDateDiff As Integer = 0

                    ' If LCDate = SelectedStart
                    If lcDate.AddDays(lcDateDiff - Now.Date.Subtract(endTime.Date).Days) = startDate Then
                        ' Time = Older of LCTime and SelectedStartTime
                        If startDate < tmenow Then
                            ' The start is never before tmenow.
                            tmeStartAt = tmenow
                        Else
                            tmeStartAt = startDate.Add(lastChangedDateTime.TimeOfDay)
                        End If
                    Else
                        ' If LCDate < SelectedStart
                        If startDate < tmenow Then
                            tmeStartAt = tmenow
                            ' If LCDate > SelectedStart
                        Else
                            tmeStartAt = startDate
                        End If
                    End If
                    ' List start at time must be greater than or equal to Web Created Date.
                    If tmeStartAt < web.Created Then
                        tmeStartAt = web.Created
                    End If
                End If
                'Only date part is considered
                'Change query EndAt = date set by user + 23:59.59 (H:M:S).
                tmeEndAt = endDate
                ' The time part of EndDate is ignored. The window ends at 23:59:59 local time on
                ' that date.
                tmeEndAt = New DateTime(tmeEndAt.Year, tmeEndAt.Month, tmeEndAt.Day, 23, 59, 59, DateTimeKind.Local)
                If firstlogTime.Date > tmeStartAt And firstlogTime.Date > tmeEndAt.Date Then
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetStartAndEndTokens()", New String() {"Job not started at given date"})
                ElseIf firstlogTime.Date = tmeStartAt Then
                    tmeStartAt = firstlogTime
                    'Check Log Start in between the Date Range
                ElseIf firstlogTime.Date > tmeStartAt And firstlogTime.Date < tmeEndAt.Date Then
                    tmeStartAt = firstlogTime
                End If
            Catch ex As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetStartAndEndTokens()-2", New String() {web.Url, ex.Message})
                _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
            End Try

' Both the preset and the custom branches build their tokens here from tmeStartAt and tmeEndAt.
step1:
            If _manager.IsCancelRequested(_manager.JobID) Then Return False
            'ChangeToken Start with  StartDate
            startToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, list.ID, tmeStartAt)
            endToken = New SPChangeToken(SPChangeCollection.CollectionScope.List, list.ID, tmeEndAt)
            'Get ChangeQuery
            changeQuery = New SPChangeQuery(False, True)
            changeQuery.List = True
            changeQuery.Item = True
            changeQuery.Field = True
            changeQuery.ContentType = True
            changeQuery.Alert = True
            changeQuery.File = True

            changeQuery.Folder = True

            changeQuery.Group = True
            changeQuery.User = True
            changeQuery.View = True
            changeQuery.ChangeTokenStart = startToken
            changeQuery.ChangeTokenEnd = endToken
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListActivityDataCollector", "GetStartAndEndTokens()", New String() {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString, _manager.Url, New String() {"", ex.Message})
        End Try
        ' Exceptions caught above still return True. Only cancellation and a missing log start
        ' return False.
        Return True
    End Function
End Class
