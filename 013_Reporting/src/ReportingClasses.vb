' Three collectors implement ICollectReport and feed SharePoint site data into report tables in
' SQL. Each constructor loads its table through a SqlDataAdapter whose insert command is generated
' from the table's schema. CollectReportData then reads one SPWeb and inserts one row per found
' record: publishing pages with their layouts, first-stage recycle bin items, or one row of first
' and last change-log activity. Every step first checks IsCancelRequested for the manager's JobID.
' Errors are written to both ErrorLog.ActiveErrorLogWriter and the manager's report log writer
' instead of being rethrown, so one failing web does not stop the job.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Publishing
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.SharePoint.Utilities

''' <summary>
''' Writes one row per publishing page of a web to ReportPublishingPagesAndLayouts, including
''' details of the page layout that page uses.
''' </summary>
Public Class PublishingPagesAndLayoutsDataCollector
    Implements ICollectReport


    ''' <summary>
    ''' Supplies the connection string, the JobID stamped on every row, the cancel check and the
    ''' report log writer.
    ''' </summary>
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Receives the table schema (and existing rows) from Fill in the constructor; rows are later
    ''' added here one at a time and pushed by the adapter.
    ''' </summary>
    Private mDataTable As New DataTable
    Private mdataAdapter As New SqlClient.SqlDataAdapter

    ''' <summary>
    ''' Must run before CollectReportData, because it builds the adapter and the table schema that
    ''' the row-building code depends on.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        ' Every collector in this file sets the manager's Category to "Site" when it is
        ' constructed.
        _reportManager.Category = "Site"
        'using sql classes
        Dim connection As New SqlClient.SqlConnection(_reportManager.ConnectionString)
        mDataTable = New DataTable
        ' Select * defines both the columns filled into mDataTable and the columns the command
        ' builder uses for its generated INSERT.
        mdataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportPublishingPagesAndLayouts", _reportManager.ConnectionString)
        Dim builder As SqlClient.SqlCommandBuilder = New SqlClient.SqlCommandBuilder(mdataAdapter)
        ' Only inserts are issued; rows reach the database only through mdataAdapter.Update on
        ' rows in the Added state.
        mdataAdapter.InsertCommand = builder.GetInsertCommand()
        ' Fill runs a query against the report table, so a missing table or a bad connection
        ' string throws here, in the constructor, not during collection.
        mdataAdapter.Fill(mDataTable)

    End Sub
    ''' <summary>
    ''' Only web is used; list, listItem and webApplication are accepted to match ICollectReport and
    ''' are ignored.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData

        Try


            ' A cancel request ends the method quietly, with no log entry and no further rows.
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
            ' Pages are read only when the feature definition is present in the farm; the
            ' definition being present does not mean it is active on this web, which is why the
            ' page read has its own guard.
            If CheckPublishingFeature() = True Then

                Try

                    If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
                    Dim publishingPages As PublishingPageCollection = Nothing
                    Dim pagesRetrieved As Boolean = False
                    Dim ex As Exception
                    Try
                        ' If the publishing web or its pages cannot be read, the exception is
                        ' swallowed and pagesRetrieved stays False, so the web simply contributes
                        ' no rows.
                        publishingPages = PublishingWeb.GetPublishingWeb(web).GetPublishingPages()
                        pagesRetrieved = True
                    Catch ex
                        'Do nothing as publishing site feature can be deactivated.
                        pagesRetrieved = False
                    End Try

                    If pagesRetrieved Then
                        ' A cancel request inside the loop stops at the current page; rows
                        ' inserted for earlier pages stay in the database.
                        For Each page As PublishingPage In publishingPages

                            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
                            Dim dr As DataRow = mDataTable.NewRow()

                            ' Columns are set by position, so they depend on the column order
                            ' Select * returns; index 0 is never set here, and JobID is set by
                            ' name.
                            dr(1) = web.Url & "/" & page.Url
                            dr(2) = page.Title
                            ' Bytes become KB rounded to two places and then pass through a "#.00"
                            ' string back to Double; for example 1536 bytes gives 1.5, "1.50",
                            ' then 1.5.
                            dr(3) = CDbl(Format(Math.Round(page.ListItem.File.Length / 1024, 2), "#.00"))
                            dr(4) = page.LastModifiedDate
                            dr(5) = page.LastModifiedBy
                            dr(6) = page.Layout.ServerRelativeUrl
                            dr(7) = page.Layout.Title
                            dr(8) = page.Layout.Name
                            dr(9) = CDbl(Format(Math.Round(page.Layout.ListItem.File.Length / 1024, 2), "#.00"))
                            dr(10) = page.Layout.ListItem.File.TimeLastModified
                            dr(11) = page.Layout.ListItem.File.ModifiedBy
                            ' JobID ties each inserted row to the run that produced it.
                            dr("JobID") = _reportManager.JobID

                            mDataTable.Rows.Add(dr)

                            Try
                                ' Each page is inserted on its own, so a failure on one page loses
                                ' only that row before the outer Catch logs it.
                                mdataAdapter.Update(mDataTable)
                            Finally
                                ' Clearing in Finally drops the row whether or not the insert
                                ' succeeded, so a failed row is never sent again, and the rows
                                ' loaded by Fill are discarded on the first pass.
                                mDataTable.Rows.Clear()
                            End Try

                        Next
                    End If
                Catch ex As Exception
                    ' Errors while building or inserting page rows are logged here and end the
                    ' page loop for this web; the outer Catch only sees errors from the cancel
                    ' check or the feature check.
                    Dim loggingService As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter
                    loggingService.WriteToLog("PublishingPagesAndLayoutsDataCollector", "CollectReportData()", ex.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, String.Empty, ex.Message)
                End Try

            End If


        Catch ex As Exception

            Dim loggingService As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter
            loggingService.WriteToLog("PublishingPagesAndLayoutsDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, String.Empty, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Searches the farm's feature definitions for the GUID held in publishingId and returns True
    ''' on the first match.
    ''' </summary>
    Public Function CheckPublishingFeature() As Boolean
        Try
            'here we will get the feature definition
            Dim col As SPFeatureDefinitionCollection = SPFarm.Local.FeatureDefinitions
            ' The GUID is fixed in code and compared with Guid.Equals, so the match is by value
            ' and not by the definition's name.
            Dim publishingId As New Guid("f6924d36-2fa8-4f0b-b16d-06b7250180fa")
            ' An exception from one definition is logged and the loop moves on to the next one,
            ' while an exception from the enumeration itself reaches the outer Catch.
            For Each item As SPFeatureDefinition In col
                Try
                    ' Exit Function on a cancel request returns the default False, so the caller
                    ' skips the web as if the feature were absent.
                    If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Function
                    If item.Id.Equals(publishingId) Then Return True
                Catch ex As Exception
                    Dim loggingService As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter
                    loggingService.WriteToLog("PublishingPagesAndLayoutsDataCollector", "CheckPublishingFeature()", "error retrieving featurecollection", ex.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, String.Empty, ex.Message)
                End Try
            Next
        Catch ex As Exception
            Dim loggingService As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter
            loggingService.WriteToLog("PublishingPagesAndLayoutsDataCollector", "CheckPublishingFeature()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, String.Empty, ex.Message)
        End Try

        ' Reached when no definition matches, or when an exception escaped the loop; both cases
        ' read as "not present".
        Return False
    End Function

End Class
''' <summary>
''' Writes one row per first-stage recycle bin item that belongs to the web being scanned, to
''' ReportRecycleBinSummary.
''' </summary>
Public Class RecycleBinSummaryDataCollector
    Implements ICollectReport

    Private _reportManager As IReportManager
    Private mDataTable As New DataTable
    Private mdataAdapter As New SqlClient.SqlDataAdapter

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "Site"
        'using sql classes
        Dim connection As New SqlClient.SqlConnection(_reportManager.ConnectionString)
        mDataTable = New DataTable
        ' Sets up the adapter and the generated INSERT the same way as the publishing collector,
        ' against ReportRecycleBinSummary.
        mdataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportRecycleBinSummary", _reportManager.ConnectionString)
        Dim builder As SqlClient.SqlCommandBuilder = New SqlClient.SqlCommandBuilder(mdataAdapter)
        mdataAdapter.InsertCommand = builder.GetInsertCommand()
        mdataAdapter.Fill(mDataTable)

    End Sub


    ''' <summary>
    ''' Uses only web; the recycle bin is read from the web's site collection, then narrowed down to
    ''' this web.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
            ' A web that is Nothing or whose URL fails CommonFunctions.IsValidURL adds nothing;
            ' the cancel check runs before this test.
            If web IsNot Nothing AndAlso CommonFunctions.IsValidURL(web.Url) = True Then

                ' The bin holds items for the whole site collection, so both loops below compare
                ' item.Web.Url with the current web's URL.
                Dim deletedRecycleBinItems As SPRecycleBinItemCollection = web.Site.RecycleBin
                Dim webUrls As New List(Of String)
                ' Holds the count written to number_Of_Items, which is the number of this web's
                ' first-stage items and not a count of subsites.
                Dim totalSubsites As Integer = 0
                'getting sites under parent site

                For Each item As SPRecycleBinItem In deletedRecycleBinItems
                    If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
                    ' Second-stage items are excluded from the count, matching the rows written
                    ' below; for example, a bin with 5 first-stage items of which 3 belong to this
                    ' web gives 3.
                    If web.Url = item.Web.Url AndAlso item.ItemState <> SPRecycleBinItemState.SecondStageRecycleBin Then
                        totalSubsites = totalSubsites + 1
                    End If
                Next

                ' The second pass needs the finished count from the first pass, so that every row
                ' carries the same total.
                For Each item As SPRecycleBinItem In deletedRecycleBinItems
                    If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
                    ' A row is built for every first-stage item in the site collection, but only
                    ' rows for this web are added to the table.
                    If item.ItemState <> SPRecycleBinItemState.SecondStageRecycleBin Then

                        Dim dr As DataRow = mDataTable.NewRow()
                        dr("web_URL") = item.Web.Url
                        dr("web_Title") = item.Web.Title
                        dr("Item_id") = item.ID.ToString()
                        ' The same total repeats on each of this web's rows, e.g. 3 on each of the
                        ' 3 rows in the example above.
                        dr("number_Of_Items") = totalSubsites
                        dr("item_Name") = item.Title
                        dr("item_Type") = item.ItemType.ToString()
                        dr("original_Location") = item.DirName
                        dr("deleted_Date") = item.DeletedDate.ToLocalTime()
                        dr("deleted_By") = item.DeletedByName
                        ' DeletedBy and Author are dereferenced for their IDs, so an item without
                        ' one of them throws, ends the loop, and is logged by the Catch.
                        dr("deleted_By_ID") = item.DeletedBy.ID.ToString()
                        dr("deleted_By_Email") = item.DeletedByEmail.ToString()
                        dr("created_By") = item.AuthorName.ToString()
                        dr("created_By_ID") = item.Author.ID.ToString()
                        dr("created_By_Email") = item.AuthorEmail.ToString()
                        ' The size is stored in KB; items under 1 KB are stored as 1.
                        If SPUtility.FormatSize(item.Size) = "< 1 KB" Then
                            dr("size") = 1.0
                        Else
                            ' Other sizes are divided by 1024 without rounding, e.g. 3072 bytes
                            ' gives 3.0 and 1536 gives 1.5.
                            dr("size") = item.Size / 1024
                        End If

                        dr("JobID") = _reportManager.JobID
                        ' Rows from other webs are built and then dropped, so they never reach the
                        ' database.
                        If web.Url = item.Web.Url Then
                            mDataTable.Rows.Add(dr)
                        End If
                        If dr IsNot Nothing Then
                            dr = Nothing
                        End If
                        '=====Insert Operation Started======
                        Try
                            ' Update runs on every pass; when no row was added for this web it has
                            ' nothing to insert.
                            mdataAdapter.Update(mDataTable)
                        Finally
                            ' Clearing after each update keeps each insert to a single row and
                            ' stops a failed row from being sent again.
                            mDataTable.Rows.Clear()
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            Dim loggingService As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter
            loggingService.WriteToLog("RecycleBinSummaryDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, String.Empty, ex.Message)
        End Try
    End Sub

End Class
''' <summary>
''' The Site activity data collector.
''' </summary>
Public Class SiteActivityDataCollector
    Implements ICollectReport

    Private _reportManager As IReportManager
    Private mDataTable As New DataTable
    Private mdataAdapter As New SqlClient.SqlDataAdapter
    ''' <summary>
    ''' Provides the change-log helpers: first change time, change descriptions, the last-run time
    ''' of the change log job, and the change log's first date.
    ''' </summary>
    Private objCommonFunctions As New CommonFunctions

    ''' <summary>
    ''' Builds the adapter against ReportSiteActivity and also resets DataAvailableSince, which the
    ''' collection code then moves to the earliest change time found.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "Site"
        'using sql classes
        Dim connection As New SqlClient.SqlConnection(_reportManager.ConnectionString)
        mDataTable = New DataTable
        mdataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportSiteActivity", _reportManager.ConnectionString)
        Dim builder As SqlClient.SqlCommandBuilder = New SqlClient.SqlCommandBuilder(mdataAdapter)
        mdataAdapter.InsertCommand = builder.GetInsertCommand()
        mdataAdapter.Fill(mDataTable)
        ' Starting from Nothing lets the first web with a known first change time set
        ' DataAvailableSince directly.
        _reportManager.DataAvailableSince = Nothing
    End Sub

    ''' <summary>
    ''' Uses only web; a valid web goes on to GetSiteActivities_WAP, which writes exactly one row
    ''' for it.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try


            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
            If web IsNot Nothing AndAlso CommonFunctions.IsValidURL(web.Url) = True Then
                GetSiteActivities_WAP(web)
            End If
        Catch ex As Exception

            Dim loggingService As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter
            loggingService.WriteToLog("SiteActivityDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, String.Empty, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' To populate the site activity report with the required values.
    ''' </summary>
    ''' <param name="web"></param>
    ''' <remarks></remarks>
    Private Sub GetSiteActivities_WAP(ByVal web As SPWeb)

        ' Loads the site users once per web so that the names found in change descriptions can be
        ' mapped to login names.
        Try
            'Start - getting the login names for the users corresponding to their display names from the internal columns.
            Dim usersLoginNames As New Hashtable 'Hashtable to hold the users display name and login names mapping
            Dim arrUsersName As New Hashtable 'Hashtable to hold the users name and login name mapping
            ' The cancel check runs for each user, so a large user list can still be stopped
            ' partway through.
            For Each user As SPUser In web.SiteUsers
                If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
                ' If two users share a display name, the first one met keeps the mapping and later
                ' ones are skipped.
                If Not usersLoginNames.Contains(user.Name) Then
                    usersLoginNames.Add(user.Name, user.LoginName)
                End If
                ' User IDs are unique within the site, so this map gets one entry per user; it is
                ' passed on with the display-name map.
                If Not arrUsersName.Contains(user.ID) Then
                    arrUsersName.Add(user.ID, user.LoginName)
                End If
            Next
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
            ' GetFirstAndLastActivity_WAP catches and logs its own errors, so the Catch here
            ' handles mainly failures while reading SiteUsers.
            GetFirstAndLastActivity_WAP(web, usersLoginNames, arrUsersName)
            'Set Hash tables to Nothing
            usersLoginNames = Nothing
            arrUsersName = Nothing
        Catch ex As Exception
            Dim loggingService As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter
            loggingService.WriteToLog("SiteActivityDataCollector", "GetSiteActivities()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, String.Empty, ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' To get the first and last activity of the sites under the site collection.
    ''' </summary>
    ''' <param name="web"></param>
    ''' <param name="usersLoginNames"></param>
    ''' <remarks></remarks>

    Private Sub GetFirstAndLastActivity_WAP(ByVal web As SPWeb, ByVal usersLoginNames As Hashtable, arrUsersID As Hashtable)
        ' Writes one row for the web with its first and last change in the window. A web
        ' without changes has no activity dates, and the insert of its row fails.
        Dim spChangeQuery As SPChangeQuery = Nothing
        ' Holds the current batch of changes; it is replaced batch by batch while the code looks
        ' for the latest change.
        Dim spChangeCollection As SPChangeCollection = Nothing
        Dim spchanges As New DataTable
        Dim resourceName As String = ""
        Dim changeType As String = ""
        Dim userLoginName As String = ""
        Dim activity As String = ""
        Try

            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
            Dim spChange As SPChange = Nothing
            Dim latestSPChange As SPChange = Nothing
            ' Starts as the size of the first batch, then becomes each later batch's size, so that
            ' count - 1 always indexes the last item of the current batch.
            Dim count As Integer = 0
            Dim StartToken As SPChangeToken = Nothing
            Dim EndToken As SPChangeToken = Nothing
            Dim drRow As DataRow = Nothing
            count = 0

            'Getting start and end token
            Dim blnChangesExist As Boolean
            ' Fills StartToken, EndToken and a query bounded by them; a False result, for example
            ' when the change log has no first date, skips straight to adding the partly filled
            ' row.
            blnChangesExist = GetStartAndEndTokens_WAP(web, StartToken, EndToken, spChangeQuery)


            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Sub
            ' The row is started before checking for changes. With no changes, only the URL,
            ' title and job id are filled, and its insert fails.
            drRow = mDataTable.NewRow
            drRow.Item("web_Url") = web.Url
            drRow.Item("web_Title") = web.Title
            drRow.Item("JobID") = _reportManager.JobID
            If blnChangesExist = True Then

                ' Returns the changes between the two tokens, oldest first, up to the query's
                ' FetchLimit.
                spChangeCollection = web.GetChanges(spChangeQuery)
                If Not spChangeCollection Is Nothing Then
                    Dim FirstDateAvailable As DateTime
                    ' The earliest change time over all webs is kept in DataAvailableSince: it is
                    ' set by the first web that has one and moved earlier only when a later web
                    ' reports an earlier time.
                    FirstDateAvailable = objCommonFunctions.GetFirstChangeTime(spChangeCollection)
                    'Note that FirstDateAvailable will be Nothing when the action is being collected for the first time, for second instance and onwards, FirstdateAvailable will be populated
                    If _reportManager.DataAvailableSince = Nothing And FirstDateAvailable <> Nothing Then
                        'populate continuous DataAvailableSince value -- FirstchangeTime
                        _reportManager.DataAvailableSince = FirstDateAvailable
                    ElseIf _reportManager.DataAvailableSince <> Nothing And FirstDateAvailable <> Nothing Then
                        'populate DataAvailableSince value when collection is not continuous
                        If FirstDateAvailable < _reportManager.DataAvailableSince Then _reportManager.DataAvailableSince = FirstDateAvailable
                    End If
                    ' An empty result leaves only URL, title and JobID on the row.
                    If spChangeCollection.Count > 0 Then
                        count = count + spChangeCollection.Count

                        ' Item 0 is the oldest change in the window and supplies the
                        ' first-activity columns.
                        spChange = spChangeCollection.Item(0)
                        ' With a single change it is both first and last, so its description is
                        ' reused below for the last-activity columns.
                        If spChangeCollection.Count = 1 Then
                            'The change has to be the latestChangeToken
                            latestSPChange = spChange
                        Else
                            'Re-query to get last activity
                            spChangeQuery = New SPChangeQuery(True, True)
                            ' The follow-up query covers all change types and object types and
                            ' starts at EndToken; each later batch moves the start to the previous
                            ' batch's LastChangeToken.
                            spChangeQuery.ChangeTokenStart = EndToken

                            'Loop until there are no more changes
                            Do

                                ' If the first batch was within FetchLimit, it already holds the
                                ' whole window, so its last item is the latest change and no
                                ' further query runs.
                                If spChangeCollection.Count <= spChangeQuery.FetchLimit Then
                                    latestSPChange = spChangeCollection.Item(count - 1)
                                    Exit Do
                                Else
                                    ' Each later batch replaces the collection, and count is reset
                                    ' to that batch's size.
                                    spChangeCollection = web.GetChanges(spChangeQuery)
                                    'Making the NumberOfChanges equal to number of rows in this data table. 
                                    count = spChangeCollection.Count
                                    ' Moving the start token to the batch's LastChangeToken stops
                                    ' the next GetChanges from returning the same changes again.
                                    spChangeQuery.ChangeTokenStart = spChangeCollection.LastChangeToken

                                End If
                                ' An empty batch ends the loop without overwriting latestSPChange,
                                ' so the last item of the last non-empty batch stays the result.
                                If count > 0 Then
                                    latestSPChange = spChangeCollection.Item(count - 1)
                                End If

                            Loop While count > 0
                        End If
                        ' The description is filled through ByRef outputs (resourceName,
                        ' changeType, userLoginName, activity), and these same variables feed the
                        ' last-activity columns when there is only one change.
                        If spChange IsNot Nothing Then
                            drRow.Item("first_Activity_Date") = spChange.Time.ToLocalTime
                            ' For a Delete, only the first activity date is written; transaction
                            ' and user stay empty, since no description is requested for it.
                            If Not spChange.ChangeType = SPChangeType.Delete Then
                                objCommonFunctions.GetSPChangesDescription(web, spChange, Nothing, resourceName, changeType, userLoginName, activity)

                                If Not String.IsNullOrEmpty(activity) Then
                                    drRow.Item("first_Activity_Transaction") = activity
                                End If
                                If Not String.IsNullOrEmpty(userLoginName) Then
                                    ' The user name from the description is looked up as a display
                                    ' name, then replaced by the login name; a name not in the map
                                    ' is written as it is.
                                    If usersLoginNames.ContainsKey(userLoginName) Then
                                        userLoginName = CStr(usersLoginNames(userLoginName))
                                    End If
                                    drRow.Item("first_Activity_UserName") = userLoginName
                                End If
                            End If
                        End If
                        ' With more than one change, the outputs are cleared before describing the
                        ' latest change, so values from the first change cannot leak into the
                        ' last-activity columns.
                        If Not count = 1 Then

                            resourceName = ""
                            changeType = ""
                            userLoginName = ""
                            activity = ""

                            If Not latestSPChange Is Nothing Then
                                objCommonFunctions.GetSPChangesDescription(web, latestSPChange, Nothing, resourceName, changeType, userLoginName, activity)
                            End If
                        End If
                        ' The dates are converted with ToLocalTime before storage, the same as the
                        ' first-activity date.
                        drRow.Item("last_Activity_Date") = latestSPChange.Time.ToLocalTime
                        If Not String.IsNullOrEmpty(activity) Then
                            drRow.Item("last_Activity_Transaction") = activity
                        End If
                        If Not String.IsNullOrEmpty(userLoginName) Then
                            If usersLoginNames.ContainsKey(userLoginName) Then
                                userLoginName = CStr(usersLoginNames(userLoginName))
                            End If
                            drRow.Item("last_Activity_UserName") = userLoginName
                        End If
                        spChange = Nothing
                        latestSPChange = Nothing
                        spChangeCollection = Nothing
                    End If
                End If
            End If
            ' After Update the row is Unchanged and stays in mDataTable, so later webs insert
            ' only their own new row. A row whose insert failed is cleared in the Catch.
            mDataTable.Rows.Add(drRow)
            ' Update inserts only rows in the Added state, so the unchanged rows kept from earlier
            ' webs and from Fill are not inserted again.
            mdataAdapter.Update(mDataTable)
            drRow = Nothing
        Catch ex As Exception
            ' Clearing on failure removes the row that could not be inserted, along with the rows
            ' kept from earlier webs.
            mDataTable.Rows.Clear()
            Dim loggingService As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter
            loggingService.WriteToLog("SiteActivityDataCollector", "GetFirstAndLastActivity()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, String.Empty, ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' To get the start and end token.
    ''' </summary>
    ''' <param name="web"></param>
    ''' <param name="StartToken"></param>
    ''' <param name="EndToken"></param>
    ''' <param name="spChangeQuery"></param>
    ''' <param name="list"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetStartAndEndTokens_WAP(ByVal web As SPWeb, ByRef StartToken As SPChangeToken, ByRef EndToken As SPChangeToken, ByRef spChangeQuery As SPChangeQuery, Optional ByVal list As SPList = Nothing) As Boolean
        ' These two values become the token times at the end; which branch sets them depends on
        ' DateRange and on whether the change-log job has run before.
        Dim StartDateTime As DateTime
        Dim EndDateTime As DateTime
        'Start getting activities
        Try

            ' Set by GetLastRunTimeOfChangeLogJob; True means the web has been scanned before,
            ' which widens the window to the web's whole life in the preset ranges.
            Dim ModuleLogFirstRunState As Boolean = False
            Dim range As String = _reportManager.DateRange
            Dim DaysNumber As Integer = _reportManager.Days
            Dim StartTime As DateTime = _reportManager.StartDate
            Dim Endtime As DateTime = _reportManager.EndDate
            Dim LastExecutionStartDateTime As DateTime = Nothing
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Function
            Dim dateReportStartTimeInLocalTime As DateTime
            ' Fills, through ByRef, the last execution time, the first-run flag and the report
            ' start time in local time for this web's URL.
            objCommonFunctions.GetLastRunTimeOfChangeLogJob(web.Url, LastExecutionStartDateTime, ModuleLogFirstRunState, True, dateReportStartTimeInLocalTime)

            Dim preventTimerJobInterval As Integer = 0
            ' Whole days between the report start time and now; for example 3 days and 5 hours
            ' gives 3.
            preventTimerJobInterval = Now.Subtract(dateReportStartTimeInLocalTime).Days
            ' Goes back that many days from today and adds the last execution's time of day; with
            ' 3 days and a last run at 06:30, it gives midnight three days ago plus 06:30.
            Dim StartTimeLastExecutionStartTimeOfModule_New As DateTime = Now.Date.AddDays(-preventTimerJobInterval).Add(LastExecutionStartDateTime.TimeOfDay)
            Dim weblogfirstDate As New DateTime
            weblogfirstDate = Me.objCommonFunctions.GetFirstDateOfChangeLog(web)
            ' A web whose change log has no first date gets no tokens and no query, and the caller
            ' skips the change lookup.
            If weblogfirstDate = Nothing Then
                Return False
            End If
            'we will get the firstdate of ChangeLog
            If range <> "Custom Date" Then
                'Picking starttime as the creation time of web and enddatetime as in progress

                If ModuleLogFirstRunState Then 'If ModuleLogFirstRunState = True then it means sites are not scanned first time
                    ' For a web scanned before, the preset range is ignored: the window runs from
                    ' the web's creation to now.
                    StartDateTime = web.Created
                    EndDateTime = DateAndTime.Now
                Else 'Scanning is done first time for this web (sites and web), hence setting starttime based on date range listed below
                    If range = "Today" Then
                        ' Today runs from midnight to 23:59:59; if the change log started today,
                        ' the window starts at the log's first entry instead.
                        StartDateTime = DateTime.Now.Date
                        EndDateTime = StartDateTime.AddDays(1).AddSeconds(-1)
                        If weblogfirstDate.Date = StartDateTime Then
                            StartDateTime = weblogfirstDate
                        End If
                    ElseIf range = "Yesterday" Then
                        ' Yesterday spans one full day; the <= test is implied by the equality
                        ' test, so only a log that began yesterday moves the start.
                        StartDateTime = DateTime.Now.Date.AddDays(-1)
                        EndDateTime = StartDateTime.AddDays(1).AddSeconds(-1)
                        If weblogfirstDate.Date <= StartDateTime AndAlso weblogfirstDate.Date = StartDateTime Then
                            StartDateTime = weblogfirstDate
                        End If
                    ElseIf range = "This Week" Then
                        StartDateTime = DateAndTime.Now.Date
                        ' Walks back one day at a time to the current culture's first day of the
                        ' week; with Sunday as first day and today a Wednesday, this steps back
                        ' three days.
                        While StartDateTime.DayOfWeek <> System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                            StartDateTime = StartDateTime.AddDays(-1)
                        End While
                        EndDateTime = DateTime.Now
                        ' A log that begins after today leaves the start alone; a log that begins
                        ' on the start date or between the start and today moves the start to the
                        ' log's first entry.
                        If weblogfirstDate.Date > StartDateTime And weblogfirstDate.Date > EndDateTime.Date Then

                        ElseIf weblogfirstDate.Date = StartDateTime Then
                            StartDateTime = weblogfirstDate
                        ElseIf weblogfirstDate.Date > StartDateTime And weblogfirstDate.Date < EndDateTime.Date Then
                            StartDateTime = weblogfirstDate
                        End If
                    ElseIf range = "Last Week" Then
                        StartDateTime = DateAndTime.Now.Date
                        While StartDateTime.DayOfWeek <> System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.FirstDayOfWeek
                            StartDateTime = StartDateTime.AddDays(-1)
                        End While
                        ' Last Week is the seven days before this week's first day, ending one
                        ' second before this week starts.
                        StartDateTime = StartDateTime.AddDays(-7)
                        EndDateTime = StartDateTime.AddDays(7)
                        EndDateTime = EndDateTime.AddSeconds(-1)
                        If weblogfirstDate.Date > StartDateTime And weblogfirstDate.Date > EndDateTime.Date Then

                        ElseIf weblogfirstDate.Date = StartDateTime Then
                            StartDateTime = weblogfirstDate
                        ElseIf weblogfirstDate.Date > StartDateTime And weblogfirstDate.Date < EndDateTime.Date Then
                            StartDateTime = weblogfirstDate
                        End If
                    ElseIf range = "Last N Days" Then

                        ' When N is larger than the days since the report start, the window starts
                        ' at the last-run anchor instead of N days back.
                        If DaysNumber > preventTimerJobInterval Then
                            StartDateTime = StartTimeLastExecutionStartTimeOfModule_New
                        Else
                            ' Otherwise the start is N days before today at the last execution's
                            ' time of day; for example N = 2 with a last run at 06:30 gives two
                            ' days ago at 06:30.
                            StartDateTime = DateAndTime.Now.Date.AddDays(-DaysNumber)
                            StartDateTime = StartDateTime.Add(LastExecutionStartDateTime.TimeOfDay)
                        End If
                        EndDateTime = DateAndTime.Now

                        ' A log that began on or after the start date moves the start to the log's
                        ' first entry, so the window does not reach back before the log begins.
                        If weblogfirstDate.Date = StartDateTime Or weblogfirstDate.Date > StartDateTime Then
                            StartDateTime = weblogfirstDate
                        End If
                    End If
                    'Start - code to handle creation time when less than starttime
                    If StartDateTime < web.Created Then
                        ' No preset window starts before the web itself was created.
                        StartDateTime = web.Created
                    End If
                End If

                StartTime = StartDateTime
                Endtime = EndDateTime

            Else

                ' For a Custom Date range on a web scanned before, the window starts at the report
                ' start time and the configured StartDate is not used.
                If ModuleLogFirstRunState = True Then  'That's it has been run atleast once
                    StartDateTime = dateReportStartTimeInLocalTime
                Else 'If function has not run before
                    ' Days from the report start date to today; the next test checks whether
                    ' StartDate falls on that same day.
                    Dim daysUpTillNow As Integer = (Now.Date).Subtract(dateReportStartTimeInLocalTime.Date).Days
                    If Now.Date.AddDays(0 - daysUpTillNow) = StartTime Then
                        ' In both cases the later of StartDate and the last-run anchor is used;
                        ' when StartDate is the report start day, the last execution's time of day
                        ' is also added to it.
                        If StartTime < StartTimeLastExecutionStartTimeOfModule_New Then
                            StartDateTime = StartTimeLastExecutionStartTimeOfModule_New
                        Else
                            StartDateTime = StartTime.Add(LastExecutionStartDateTime.TimeOfDay)
                        End If
                    Else
                        If StartTime < StartTimeLastExecutionStartTimeOfModule_New Then
                            StartDateTime = StartTimeLastExecutionStartTimeOfModule_New
                        Else
                            StartDateTime = StartTime
                        End If
                    End If
                    If StartDateTime < web.Created Then
                        StartDateTime = web.Created
                    End If
                End If
                ' The custom window ends at EndDate on both paths, whatever the first-run state.
                EndDateTime = Endtime
                ' The end is pushed to 23:59:59 on EndDate's day, marked as local time, so changes
                ' made during that last day are included.
                EndDateTime = New DateTime(EndDateTime.Year, EndDateTime.Month, EndDateTime.Day, 23, 59, 59, DateTimeKind.Local)

            End If
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then Exit Function
            ' Both tokens are scoped to this web's ID, so GetChanges on the web covers only the
            ' computed time window.
            StartToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, web.ID, StartDateTime)
            EndToken = New SPChangeToken(SPChangeCollection.CollectionScope.Web, web.ID, EndDateTime)

            ' The query takes the window from the two tokens; GetFirstAndLastActivity_WAP reads
            ' its FetchLimit to decide whether more batches are needed.
            spChangeQuery = New SPChangeQuery(False, True)
            spChangeQuery.Field = True
            spChangeQuery.ContentType = True
            spChangeQuery.File = True
            spChangeQuery.Group = True
            spChangeQuery.Web = True
            spChangeQuery.User = True
            spChangeQuery.ChangeTokenStart = StartToken
            spChangeQuery.ChangeTokenEnd = EndToken

        Catch ex As Exception
            Dim loggingService As IErrorLogWriter = ErrorLog.ActiveErrorLogWriter
            loggingService.WriteToLog("SiteActivityDataCollector", "GetStartAndEndTokens()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, String.Empty, ex.Message)
        End Try
        ' True is returned whenever the method reaches the end; the False cases are an empty
        ' change-log first date and a cancel request, which returns the default value.
        Return True
    End Function

End Class
