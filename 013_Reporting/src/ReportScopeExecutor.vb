' Runs one report job over a SharePoint farm, driven by the settings an IReportManager supplies.
' The constructor resolves the job user and opens the starting web under that user's token. For
' usage-based reports, Execute first copies prefix-matched hit rows from shared SQL tables into
' per-job tables named after the job ID. It then counts the objects in scope and walks webs, lists
' or web applications, handing each to ICollectReport.CollectReportData and reporting progress
' through ProcessUpdater. The URL list, progress counters and spUser carry state between these
' steps, cancellation is polled throughout, and most failures are logged rather than rethrown.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Web
Imports Pelvera.DockitSPMgrService.Logging
Public Class ReportScopeExecutor
    ''' <summary>
    ''' Web opened in the constructor under the job user's token from reportManager.Url. It is the
    ''' starting point for every single-web and web-tree walk, and the context web passed along with
    ''' web applications. Loops over site collections declare a local of the same name, so this
    ''' field keeps the constructor's web throughout.
    ''' </summary>
    Dim switchWeb As SPWeb = Nothing
    ''' <summary>
    ''' Reassigned during the walks, for each web reopened under the user's token. After enumeration
    ''' it holds the user object resolved in the last web reopened, not the one from the constructor.
    ''' </summary>
    Dim spUser As SPUser
    ''' <summary>
    ''' Source of every job setting and the sink for progress and cancellation. It is set once in
    ''' the constructor, which dereferences it immediately, and is read by every method that
    ''' follows.
    ''' </summary>
    Dim reportManager As IReportManager
    ''' <summary>
    ''' Values 0 to 2 name a single kind of change and 3 stands for all of them.
    ''' </summary>
    Public Enum ChangeEventType
#Region "Change Event Type"
        Added = 0
        Modified = 1
        Deleted = 2
        All = 3
#End Region
    End Enum

    ''' <summary>
    ''' URLs that define the scope of the hit-table steps, filled by
    ''' CollectHitsDetailsForListBasedOnScope or CollectHitsDetailsBasedOnScope and read by the
    ''' Write...IntoDB methods. It holds either web URLs, compared exactly against
    ''' ReportListOfURL.AbsoluteUrl, or the single entry "All". That entry means every URL only when
    ''' it is the sole element.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)
    Dim commonFunction As New CommonFunctions
    ''' <summary>
    ''' Usage-based report names. In Execute they select the hit-table preparation branch. In
    ''' EnumerationForSiteReports, every one of them except "Stale Lists" makes the walk hand the
    ''' collector only the first root web; their per-job SQL tables are built in Execute before any
    ''' enumeration.
    ''' </summary>
    Dim UnSupportedContentReports As String() = {"Inactive Users", "List Hits", "List Hits - Monthly Usage", "List Visits", "Page Hits", "Page Hits - Monthly Usage", "Page Visits", "Site Hits Summary", "Site Hits Summary - Monthly Usage", "Site Usage Summary", "Site Visitors", "Site Visitors - Monthly Usage", "Stale Documents", "Stale Lists", "Stale Sites"}
    ''' <summary>
    ''' Progress counters passed to ProcessUpdater alongside reportManager.TotalSiteCount and
    ''' TotalListCount. GetObjectsTotalCount resets both to 0 before each enumeration.
    ''' SiteCurrentCount grows per web or web application visited and ListCurrentCount per list; the
    ''' list walks reset ListCurrentCount to 0 when a new web's lists start.
    ''' </summary>
    Dim SiteCurrentCount As Integer = 0
    Dim ListCurrentCount As Integer = 0
    ''' <summary>
    ''' Resolves the job user in the web at reportManager.Url by looking up reportManager.UserID in
    ''' AllUsers, then reopens the same URL with that user's token. Convert.ToInt32 throws
    ''' FormatException for a non-numeric ID. Nothing here catches exceptions, so a bad URL or
    ''' failed lookup makes construction fail and Execute is never reached.
    ''' </summary>
    Sub New(ByVal reportManager As IReportManager)
        Me.reportManager = reportManager
        Using site As New SPSite(reportManager.Url)
            Using web As SPWeb = site.OpenWeb
                ' The outer site and web are opened under the process's own context and disposed
                ' here. Only the SPUser is carried out of the Using blocks, and its UserToken is
                ' what the impersonation below depends on.
                spUser = web.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
            End Using
        End Using
        ' Opening with the user's token makes every later enumeration from switchWeb run in that
        ' user's context. For example, GetSubwebsForCurrentUser in CollectSubWebsInToList is
        ' evaluated for this user.
        switchWeb = New SPSite(reportManager.Url, spUser.UserToken).OpenWeb
    End Sub

    ''' <summary>
    ''' It is used to execute the report scope with the report object
    ''' </summary>
    ''' <param name="report">ICollectReport</param>
    ''' <remarks></remarks>
    Public Sub Execute(ByVal report As ICollectReport)
        Try
            ' Execute runs in two phases. First, by report name, it builds the per-job SQL tables
            ' from usage data; then, by Category, it counts the objects in scope and walks them.
            ' Cancellation is polled before the first phase and between its steps, and each Exit
            ' Sub abandons everything after it, including the enumeration.
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Exit Sub
            End If
            ' "Stale Documents" and the two "List Hits" names also appear in
            ' UnSupportedContentReports. Testing them first keeps them out of the general usage
            ' branch below, where they would otherwise fall through to WritePageHitsInitialIntoDB.
            If reportManager.ReportName = "Stale Documents" Then
                CollectHitsDetailsForListBasedOnScope(switchWeb)
                If reportManager.IsCancelRequested(reportManager.JobID) Then
                    Exit Sub
                End If
                ' Uses the list-category scope mapping: scope 1 or 2 gives the single web URL, 3
                ' gives the web plus its subwebs, and 4 gives the "All" entry.
                WriteStaleDocumentsDetailsToDB(ListOfUrlToCalculateData)
            ElseIf (reportManager.ReportName = "List Hits" Or reportManager.ReportName = "List Hits - Monthly Usage") Then
                ' Collects scope the same way as Stale Documents but with no cancellation check
                ' before the write; WriteListHitsInitialIntoDB polls cancellation for each row
                ' itself.
                CollectHitsDetailsForListBasedOnScope(switchWeb)
                WriteListHitsInitialIntoDB(switchWeb, ListOfUrlToCalculateData)
            ElseIf (UnSupportedContentReports.Contains(reportManager.ReportName) And reportManager.ReportName <> "Page Visits" And reportManager.ReportName <> "List Visits") Then
                ' Reached by the usage reports other than the three handled above and the two
                ' "Visits" reports. Those two get no SQL preparation here and only take part in
                ' the enumeration below. The site-category scope mapping applies: scope 1 gives
                ' the web, 2 gives the web and its subwebs, and 3 gives "All".
                CollectHitsDetailsBasedOnScope(switchWeb)
                If String.Equals(reportManager.ReportName, "Site Usage Summary") Or String.Equals(reportManager.ReportName, "Site Visitors") Or String.Equals(reportManager.ReportName, "Site Hits Summary") Then
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    ' WriteUsageDetails must run first. It creates and fills
                    ' ReportUsersTotalHitsTable plus the job ID, the per-path, per-user totals
                    ' that WriteSiteHitsInitialIntoDB then filters by scope. Reversing the two
                    ' calls would leave the site hits step reading a table that does not exist
                    ' yet.
                    WriteUsageDetails()
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    WriteSiteHitsInitialIntoDB(switchWeb, ListOfUrlToCalculateData)
                ElseIf String.Equals(reportManager.ReportName, "Stale Sites") Or String.Equals(reportManager.ReportName, "Inactive Users") Then
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    ' Both names share one preparation step, which lists the in-scope URLs from
                    ' ReportListOfURL into a per-job table.
                    WriteSiteNotVisitedDetails(ListOfUrlToCalculateData)
                ElseIf String.Equals(reportManager.ReportName, "Stale Lists") Then
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    ' For Stale Lists, matching rows are moved out of ReportUsageHitsTables into a
                    ' per-job table rather than copied.
                    WriteStaleListVisitsInitialIntoDB(ListOfUrlToCalculateData)
                Else
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    ' Handles the rest of this branch: "Page Hits", "Page Hits - Monthly Usage",
                    ' "Site Hits Summary - Monthly Usage" and "Site Visitors - Monthly Usage".
                    ' WritePageHitsInitialIntoDB chooses the IIS log table for the three monthly
                    ' names.
                    WritePageHitsInitialIntoDB(switchWeb, ListOfUrlToCalculateData)
                End If
            End If
            ' Every category recalculates the totals before walking, so progress starts from zero.
            ' A Category outside these four strings skips enumeration entirely and leaves no log
            ' entry.
            Select Case reportManager.Category
                Case "Site"
                    GetObjectsTotalCount()
                    EnumerationForSiteReports(report)
                Case "List"
                    GetObjectsTotalCount()
                    EnumerationForListReports(report)
                Case "Web Application"
                    GetObjectsTotalCount()
                    EnumerationForWebApplication(report)
                Case "No Scope"
                    GetObjectsTotalCount()
                    NoScopeReportsEnumeration(report)
            End Select
        Catch ex As Exception
            ' Only the message is logged and the exception is not rethrown, so a caller cannot
            ' tell a failed job from a finished one through this method.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "Execute()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills reportManager.TotalSiteCount and TotalListCount, the totals later passed to
    ''' ProcessUpdater, using the same Category and Scope numbering as the enumeration methods. Webs
    ''' are counted by GetSubWebCount, which only adds, so both totals are zeroed first.
    ''' </summary>
    Public Sub GetObjectsTotalCount()
        Try
            reportManager.TotalListCount = 0
            reportManager.TotalSiteCount = 0
            SiteCurrentCount = 0
            ListCurrentCount = 0
            ' For Site reports, scope 1 is one web, 2 is a web and all its descendants, and 3 is
            ' every web in every site collection of the web application that owns
            ' reportManager.Url.
            If reportManager.Category = "Site" Then
                If reportManager.Scope = 1 Then
                    reportManager.TotalListCount = 0
                    reportManager.TotalSiteCount = 1
                ElseIf reportManager.Scope = 2 Then
                    ' TotalSiteCount was just zeroed, so after this call it equals the number of
                    ' webs in switchWeb's tree.
                    GetSubWebCount(switchWeb)
                    reportManager.TotalListCount = 0
                ElseIf reportManager.Scope = 3 Then
                    reportManager.TotalListCount = 0
                    Dim site As SPWebApplication = SPWebApplication.Lookup(New System.Uri(reportManager.Url))
                    ' Each site collection's root web is reopened by URL under the process context
                    ' and disposed after counting. A site collection that fails is logged, and
                    ' counting continues with the next one.
                    For Each tsite As SPSite In site.Sites
                        Try
                            Using countSite As New SPSite(tsite.RootWeb.Url)
                                Using web As SPWeb = countSite.OpenWeb
                                    GetSubWebCount(web)
                                End Using
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForSiteReports()", "Site", ex.Message)
                        End Try
                    Next
                End If
            ElseIf reportManager.Category = "List" Then
                ' For List reports the scopes shift by one: 1 is a single list, 2 is every list of
                ' one web, 3 is a web tree, and 4 is the whole web application. In scopes 3 and 4,
                ' TotalListCount stays 0 here; the list walks overwrite it with each web's own
                ' list count as they go.
                If reportManager.Scope = 1 Then
                    reportManager.TotalListCount = 1
                    reportManager.TotalSiteCount = 1
                ElseIf reportManager.Scope = 2 Then
                    reportManager.TotalListCount = switchWeb.Lists.Count
                    reportManager.TotalSiteCount = 1
                ElseIf reportManager.Scope = 3 Then
                    GetSubWebCount(switchWeb)
                    reportManager.TotalListCount = 0
                ElseIf reportManager.Scope = 4 Then
                    reportManager.TotalListCount = 0
                    Dim site As SPWebApplication = SPWebApplication.Lookup(New System.Uri(reportManager.Url))
                    For Each tsite As SPSite In site.Sites
                        Try
                            Using countSite As New SPSite(tsite.RootWeb.Url)
                                Using web As SPWeb = countSite.OpenWeb
                                    GetSubWebCount(web)
                                End Using
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForSiteReports()", "Site", ex.Message)
                        End Try
                    Next
                End If
            ElseIf reportManager.Category = "Web Application" Or reportManager.Category = "No Scope" Then
                ' These three reports are walked as webs: scope 1 counts the web tree under
                ' switchWeb, and scope 2 counts every web of every site collection in the web
                ' application.
                If reportManager.ReportName = "User Visits" Or reportManager.ReportName = "Effective Permissions of Users" Or reportManager.ReportName = "Inaccessible Objects" Then
                    If reportManager.Scope = 1 Then
                        GetSubWebCount(switchWeb)
                        reportManager.TotalListCount = 0
                    ElseIf reportManager.Scope = 2 Then
                        reportManager.TotalListCount = 0
                        Dim site As SPWebApplication = SPWebApplication.Lookup(New System.Uri(reportManager.Url))
                        For Each tsite As SPSite In site.Sites
                            Try
                                Using countSite As New SPSite(tsite.RootWeb.Url)
                                    Using web As SPWeb = countSite.OpenWeb
                                        GetSubWebCount(web)
                                    End Using
                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForSiteReports()", "web app", ex.Message)
                            End Try
                        Next
                    End If
                Else
                    ' Other reports here count web applications. Scope 1 is one; scopes 2 and 3
                    ' are all content web applications plus one for the central administration web
                    ' application that EnumerationForWebApplication visits last. Example: three
                    ' content web applications give TotalSiteCount = 4. Scope 1 also presets
                    ' SiteCurrentCount to 1, which EnumerationForWebApplication resets to 0.
                    If reportManager.Scope = 1 Then
                        reportManager.TotalSiteCount = 1
                        SiteCurrentCount = 1
                    ElseIf reportManager.Scope = 2 Or reportManager.Scope = 3 Then
                        Dim waColl As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
                        reportManager.TotalSiteCount = waColl.Count + 1
                    End If
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "GetObjectsTotalCount()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Adds one for the given web and recurses into each child, so the whole tree's size is added
    ''' to TotalSiteCount. Example: a root with two subwebs, one of which has a child, adds 4.
    ''' Callers zero TotalSiteCount first. Failures are swallowed silently; each recursive call has
    ''' its own Try, so a failure reading one web's children stops only that web's remaining
    ''' children, after the web itself was counted.
    ''' </summary>
    Public Sub GetSubWebCount(ByVal web As SPWeb)
        Try
            reportManager.TotalSiteCount += 1
            For Each subWeb As SPWeb In web.Webs
                GetSubWebCount(subWeb)
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This view shows the List Hits Report Initial Table Insertion
    ''' </summary>
    ''' <param name="web">SPWeb</param>
    ''' <param name="listUrl">List Of String</param>
    ''' <remarks></remarks>
    Private Sub WriteListHitsInitialIntoDB(ByVal web As SPWeb, ByVal listUrl As List(Of String))
        ' Builds ReportUsageListHitsTable plus the job ID from the shared hit data. For every URL
        ' in ReportListOfURL, it copies the rows whose URL column starts with that URL's path when
        ' the URL is in scope. It then deletes the same rows from the source table whether or not
        ' they were copied, so rows claimed by an earlier URL are not seen by later ones.
        Try
            Dim ChoosenTable As String = ""
            Dim tableColumnName As String = ""
            Dim tableCommand As String = ""
            ' The monthly variant reads raw IIS log rows matched on uristem; the other reads
            ' ReportUsageHitsTables matched on URL. ChoosenTable and tableColumnName feed both the
            ' copy and the delete below, so they must stay paired.
            If reportManager.ReportName = "List Hits - Monthly Usage" Then
                ChoosenTable = "ReportIISLogEntries"
                tableColumnName = "uristem"
                ' Five values per IIS log row, with the literal 1 becoming RecentDayHits, to match
                ' the five-column monthly table created below. The select * in the other branch
                ' relies on ReportUsageHitsTables matching the nine-column layout in count and
                ' order.
                tableCommand = "select uristem,username,[date],1,jobId from " & ChoosenTable & ""
            Else
                ChoosenTable = "ReportUsageHitsTables"
                tableColumnName = "URL"
                tableCommand = "select * from " & ChoosenTable & ""
            End If
            Using spConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spConn.Open()
                If reportManager.ReportName = "List Hits - Monthly Usage" Then
                    ' Table names are the prefix plus reportManager.JobID; job 42, for example,
                    ' gives ReportUsageListHitsTable42. CREATE TABLE fails if the table already
                    ' exists, and that exception reaches the outer Catch, so a rerun under the
                    ' same job ID writes nothing.
                    Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Create Table ReportUsageListHitsTable" + reportManager.JobID + " ([URL] varchar(max),[UserName] varchar(max),[RecentDate] datetime,[RecentDayHits] integer,[jobId] integer)", spConn)
                        spUpdateCommand.ExecuteNonQuery()
                    End Using
                Else
                    Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Create Table ReportUsageListHitsTable" + reportManager.JobID + " ( [Id] integer,[URL] varchar(max),[UserName] varchar(max),[TotalHits] integer,[RecentDate] datetime,[RecentDayHits] integer,[Last31DayHits] integer, [GetMethodCount] integer,[jobId] integer)", spConn)
                        spUpdateCommand.ExecuteNonQuery()
                    End Using
                End If
                ' A second connection drives the reader because spConn runs the insert and delete
                ' commands while the reader is open. A single connection cannot do both unless
                ' multiple active result sets are enabled.
                Using spConnChild As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                    spConnChild.Open()
                    ' URLs are processed from the highest ID down. Each URL deletes the rows it
                    ' matched, so this order decides which URL claims a hit row when several paths
                    ' prefix it.
                    Using spCmdReader As New System.Data.SqlClient.SqlCommand("select DISTINCT AbsoluteUrl, ID from [ReportListOfURL] WITH (NOLOCK) order by ID desc", spConnChild)
                        Dim allCheck As Boolean = False
                        ' "All" switches off the per-URL scope test only when it is the list's
                        ' sole entry. Alongside web URLs it is just another string that matches no
                        ' AbsoluteUrl.
                        If listUrl.Count = 1 Then
                            If listUrl(0) = "All" Then
                                allCheck = True
                            End If
                        End If
                        Using reader As System.Data.SqlClient.SqlDataReader = spCmdReader.ExecuteReader()
                            Dim listAbsoulteUrl As String = String.Empty
                            Dim spwebAbsoluteUrl As String = String.Empty
                            While reader.Read()
                                Try
                                    ' Exit Sub leaves through the Using blocks, which dispose both
                                    ' connections and the reader. The job table keeps whatever
                                    ' rows were copied so far.
                                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                                        Exit Sub
                                    End If
                                    listAbsoulteUrl = reader.GetString(0)
                                    ' Example: an AbsoluteUrl whose path is /sites/my%20team
                                    ' becomes /sites/my team after decoding, and the commands
                                    ' below then match every row whose column starts with
                                    ' /sites/my team. A value that is not an absolute URI throws
                                    ' here, and the inner Catch skips only that row.
                                    Dim uriObj As New Uri(listAbsoulteUrl)
                                    spwebAbsoluteUrl = uriObj.AbsolutePath
                                    spwebAbsoluteUrl = HttpUtility.UrlDecode(spwebAbsoluteUrl)
                                    ' The scope test compares the full AbsoluteUrl, not the
                                    ' decoded path, exactly against the collected web URLs.
                                    If allCheck Or listUrl.Contains(listAbsoulteUrl) Then
                                        Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Insert into ReportUsageListHitsTable" + reportManager.JobID + " " + tableCommand + " where jobId = @jobId and [" + tableColumnName + "] like @url + '%'", spConn)
                                            spUpdateCommand.Parameters.AddWithValue("@jobId", reportManager.JobID)
                                            spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                            spUpdateCommand.ExecuteNonQuery()
                                        End Using
                                    End If
                                    ' A root path "/" followed by '%' matches every remaining row
                                    ' for the job. Root rows are therefore deleted only when
                                    ' reportManager.Url begins with this root's AbsoluteUrl; other
                                    ' roots leave the source table untouched.
                                    If spwebAbsoluteUrl = "/" Then
                                        If reportManager.Url.StartsWith(listAbsoulteUrl) Then
                                            Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("delete from " + ChoosenTable + " where jobId = @jobId and [" + tableColumnName + "] like @url + '%'", spConn)
                                                spUpdateCommand.Parameters.AddWithValue("@jobId", reportManager.JobID)
                                                spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                                spUpdateCommand.ExecuteNonQuery()
                                            End Using
                                        End If
                                    Else
                                        ' Every non-root URL removes its matching rows even when
                                        ' it was out of scope, so a shorter path processed later
                                        ' does not pick up those hits.
                                        Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("delete from " + ChoosenTable + " where jobId = @jobId and [" + tableColumnName + "] like @url + '%'", spConn)
                                            spUpdateCommand.Parameters.AddWithValue("@jobId", reportManager.JobID)
                                            spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                            spUpdateCommand.ExecuteNonQuery()
                                        End Using
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteListHitsInitialIntoDB()", "Filtering unwanted entries", allCheck, listAbsoulteUrl, spwebAbsoluteUrl, ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                    spConnChild.Close()
                End Using
                spConn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteListHitsInitialIntoDB()", web.Url, ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' It is used to get the hits detail for list based on scope
    ''' </summary>
    ''' <param name="web">SPWeb</param>
    ''' <remarks></remarks>
    Public Sub CollectHitsDetailsForListBasedOnScope(ByVal web As SPWeb)
        ' Turns a List-category scope into URLs for the hit-table steps. Scopes 1 and 2 both yield
        ' just the given web's URL, scope 3 adds every subweb the current user can see, and scope
        ' 4 yields the "All" sentinel. Any other scope leaves the list empty; the write methods
        ' then copy nothing but still delete non-root matches.
        Try
            ' Cleared first because the list is a field that an earlier call may have filled.
            ListOfUrlToCalculateData.Clear()
            If reportManager.Scope = 1 Then
                Try
                    ListOfUrlToCalculateData.Add(web.Url)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectHitsDetailsForListBasedOnScope()", ex.Message, "Scope 3")
                End Try
            ElseIf reportManager.Scope = 2 Then
                Try
                    ListOfUrlToCalculateData.Add(web.Url)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectHitsDetailsForListBasedOnScope()", ex.Message, "Scope 2")
                End Try
            ElseIf reportManager.Scope = 3 Then
                Try
                    ListOfUrlToCalculateData.Add(web.Url)
                    ' The web's own URL is added before recursing, so parents precede children;
                    ' CollectSubWebsInToList adds the descendants depth-first.
                    CollectSubWebsInToList(web)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectHitsDetailsForListBasedOnScope()", ex.Message, "Scope 1")
                End Try
            ElseIf reportManager.Scope = 4 Then
                ListOfUrlToCalculateData.Add("All")
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectHitsDetailsForListBasedOnScope()", ex.Message, web.Url)
        End Try
    End Sub

#Region "Enumeration For Site Reports"
    ''' <summary>
    ''' It is used to do all enumeration activity for site report
    ''' </summary>
    ''' <param name="report">ICollectReport</param>
    ''' <remarks></remarks>
    Private Sub EnumerationForSiteReports(ByVal report As ICollectReport)
        ' Walks webs for Site reports according to Scope (3 is the web application, 2 a web tree,
        ' 1 a single web), calling CollectReportData once per web with no list or web application.
        ' It then runs follow-up SQL steps for a few reports, unless cancellation was requested.
        Try
            If reportManager.Scope = 3 Then
                Try
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    Dim webApp As SPWebApplication = SPWebApplication.Lookup(New System.Uri(reportManager.Url))
                    ' Each site collection's root web is reopened with the user's token, the user
                    ' resolved in that site collection, as CollectReportDataForSubs does for subwebs.
                    For Each site As SPSite In webApp.Sites
                        Try
                            If reportManager.IsCancelRequested(reportManager.JobID) Then
                                Exit Sub
                            End If
                            spUser = site.RootWeb.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
                            ' A local that shadows the field, so the field keeps the constructor's
                            ' web.
                            Dim switchWeb As SPWeb = New SPSite(site.RootWeb.Url, spUser.UserToken).OpenWeb
                            ' Progress for a web passes empty list and item titles, together with
                            ' the totals set by GetObjectsTotalCount.
                            SiteCurrentCount += 1
                            reportManager.ProcessUpdater(switchWeb.Title, "", "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                            report.CollectReportData(switchWeb, Nothing, Nothing, Nothing)
                            ' Subwebs are walked unless the report is usage-based (other than
                            ' "Stale Lists") or is "Audit Permission Changes". For those reports,
                            ' the Exit For below ends the loop over site collections once the
                            ' first root web has been collected.
                            If Not (UnSupportedContentReports.Contains(reportManager.ReportName) And reportManager.ReportName <> "Stale Lists") And reportManager.ReportName <> "Audit Permission Changes" Then
                                For Each subWeb As SPWeb In switchWeb.Webs
                                    ' A failure on one child is swallowed without logging, and the
                                    ' loop moves on to the next child.
                                    Try
                                        ' In this scope, "Audit Deleted Lists" visits no subweb;
                                        ' the loop still iterates but does nothing for each child.
                                        If reportManager.ReportName <> "Audit Deleted Lists" Then
                                            If reportManager.IsCancelRequested(reportManager.JobID) Then
                                                Exit Sub
                                            End If
                                            SiteCurrentCount += 1
                                            reportManager.ProcessUpdater(subWeb.Title, "", "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                                            report.CollectReportData(subWeb, Nothing, Nothing, Nothing)
                                            ' Direct children come from switchWeb.Webs and are
                                            ' already under the user's token; deeper levels are
                                            ' reopened web by web inside CollectReportDataForSubs.
                                            CollectReportDataForSubs(subWeb, report)
                                            If UnSupportedContentReports.Contains(reportManager.ReportName) And reportManager.ReportName <> "Stale Lists" Then
                                                Exit For
                                            End If
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Next
                            Else
                                Exit For
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForSiteReports()", "Site", ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForSiteReports()", "Scope 1", ex.Message)
                End Try
            ElseIf reportManager.Scope = 2 Then
                ' Scope 2 covers switchWeb and every descendant. Here the progress update comes
                ' before the cancellation check, so a cancelled job may still report this web as
                ' started.
                Try
                    SiteCurrentCount += 1
                    reportManager.ProcessUpdater(switchWeb.Title, "", "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    report.CollectReportData(switchWeb, Nothing, Nothing, Nothing)
                    If Not (UnSupportedContentReports.Contains(reportManager.ReportName) And reportManager.ReportName <> "Stale Lists") And reportManager.ReportName <> "Audit Permission Changes" Then
                        CollectReportDataForSubs(switchWeb, report)
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForSiteReports()", "Scope 2", ex.Message)
                End Try
            ElseIf reportManager.Scope = 1 Then
                ' Scope 1 visits only switchWeb.
                SiteCurrentCount += 1
                If reportManager.IsCancelRequested(reportManager.JobID) Then
                    Exit Sub
                End If
                reportManager.ProcessUpdater(switchWeb.Title, "", "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                report.CollectReportData(switchWeb, Nothing, Nothing, Nothing)
            End If
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Exit Sub
            End If
            ' Follow-ups run after the walk. Content type and taxonomy reports get usage counts
            ' filled in, and the two AD user reports get a permissions count for each user name.
            If (reportManager.ReportName = "Content Type Utilization") Then
                GetTotalContentUsageCount()
            ElseIf reportManager.ReportName = "Taxonomy Terms Utilization" Then
                GetTotalTaxTermCount()
            Else
                If reportManager.ReportName = "Deleted Users in AD" Then
                    ' The user name lists are read from the collector types after the walk; each
                    ' name gets its own count query and update.
                    For Each userName In DeletedUsersInADDataCollector.listUserNames
                        If reportManager.IsCancelRequested(reportManager.JobID) Then
                            Exit Sub
                        End If
                        WriteItemCountForADUsers(userName)
                    Next
                ElseIf reportManager.ReportName = "Disabled Users in AD" Then
                    For Each userName In DisabledUsersInADDataCollector.listUserNames
                        If reportManager.IsCancelRequested(reportManager.JobID) Then
                            Exit Sub
                        End If
                        WriteItemCountForADUsers(userName)
                    Next
                End If
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForSiteReports()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' It is used to enumerate the sub sites
    ''' </summary>
    ''' <param name="web">SPWeb</param>
    ''' <param name="report">ICollectReport</param>
    ''' <remarks></remarks>
    Private Sub CollectReportDataForSubs(ByVal web As SPWeb, ByVal report As ICollectReport)
        ' Depth-first, pre-order walk below a web. Each child is reopened by URL under the token
        ' of the job user as resolved in that child's own user list; it is then counted, reported
        ' and collected. The walk recurses into the reopened web, so deeper levels also run under
        ' that user. Any failure on a child, including the user lookup, skips that child and its
        ' whole subtree without logging.
        Try
            For Each subWeb As SPWeb In web.Webs
                Try
                    spUser = subWeb.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
                    ' Assigning the loop variable does not disturb the enumeration of web.Webs; it
                    ' only changes which object the rest of this iteration uses.
                    subWeb = New SPSite(subWeb.Url, spUser.UserToken).OpenWeb
                    SiteCurrentCount += 1
                    ' Exit Sub returns from this level of recursion only. The caller's loop
                    ' continues, but each later child reaches the same check before collecting, so
                    ' nothing more is collected. SiteCurrentCount has already been increased for
                    ' this child.
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    reportManager.ProcessUpdater(subWeb.Title, "", "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                    report.CollectReportData(subWeb, Nothing, Nothing, Nothing)
                    CollectReportDataForSubs(subWeb, report)
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            ' Errors outside the per-child Try, such as a failure enumerating web.Webs, arrive
            ' here. They are written to the report's own log when a manager exists, and always to
            ' the shared error log.
            If reportManager IsNot Nothing Then
                reportManager._reportLogWriter.WriteToLog("CommonFunctions", "CollectReportDataForSubs()", ex.Message)
            End If
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectReportDataForSubs()", ex.Message, web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' It is used to write the item count for the ad users
    ''' </summary>
    ''' <param name="userName">String</param>
    ''' <remarks></remarks>
    Private Sub WriteItemCountForADUsers(ByVal userName As String)
        ' Writes the Permissions_Count text for one AD user. It counts the distinct URLs recorded
        ' for that login in this job's site-details table and updates the matching row of the AD
        ' users table. Example: 0 gives "No permissions in SharePoint", 1 gives "1 object", 7
        ' gives "7 objects".
        Try
            Dim totalCount As Integer = 0
            Dim spPermissions As String = ""
            Dim tableName As String = ""
            Dim updateTableName As String = ""
            ' Any other report name leaves both table names empty, so the SQL fails and the error
            ' is logged. EnumerationForSiteReports calls this only for the two AD reports.
            If reportManager.ReportName = "Deleted Users in AD" Then
                tableName = "ReportDeletedSiteDetails"
                updateTableName = "ReportDeletedUsersInAD"
            ElseIf reportManager.ReportName = "Disabled Users in AD" Then
                tableName = "ReportDisabledSiteDetails"
                updateTableName = "ReportDisabledUsersInAD"
            End If
            Using spConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spConn.Open()
                ' One connection serves both statements because no reader is held open between
                ' them. ExecuteScalar's result is converted to Integer on assignment.
                Using spCmdReader As New System.Data.SqlClient.SqlCommand("SELECT COUNT (DISTINCT URL) FROM " + tableName + " Where [jobId] =@jobId and [Login_Name]=@loginName", spConn)
                    spCmdReader.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    spCmdReader.Parameters.AddWithValue("@loginName", userName.ToString())
                    totalCount = spCmdReader.ExecuteScalar()
                End Using
                If (totalCount = 0) Then
                    spPermissions = "No permissions in SharePoint"
                ElseIf (totalCount = 1) Then
                    spPermissions = totalCount.ToString() + " object"
                Else
                    spPermissions = totalCount.ToString() + " objects"
                End If
                ' Every row of the AD table for this login and job is updated, so duplicate rows
                ' all receive the same text.
                Using spUpdateCmd As New System.Data.SqlClient.SqlCommand("Update " + updateTableName + " SET [Permissions_Count]=@permissions Where [jobId] =@jobId and [Login_Name]=@loginName", spConn)
                    spUpdateCmd.Parameters.AddWithValue("@permissions", spPermissions.ToString())
                    spUpdateCmd.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    spUpdateCmd.Parameters.AddWithValue("@loginName", userName.ToString())
                    spUpdateCmd.ExecuteNonQuery()
                End Using
                spConn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteItemCountForADUsers()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Fills Term_Usage_Count for taxonomy terms. It reads each distinct Term_ID and hands it to
    ''' the overload, which counts and writes each term on its own connection while this connection
    ''' is held by the open reader.
    ''' </summary>
    Private Sub GetTotalTaxTermCount()
        Try
            Dim SourceTableName As String = "ReportTaxonomyTermsUtilization"
            Dim TargetTableName As String = "ReportTaxonomyTermsDetails"
            Using spconn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spconn.Open()
                ' The distinct read has no jobId filter, so terms from any job are visited. The
                ' overload's update is limited to this job, so rows of other jobs are not changed.
                Using spCmd As New System.Data.SqlClient.SqlCommand("Select DISTINCT [Term_ID] from " & SourceTableName & "", spconn)
                    Using sdr As System.Data.SqlClient.SqlDataReader = spCmd.ExecuteReader()
                        While sdr.Read()
                            Try
                                If reportManager.IsCancelRequested(reportManager.JobID) Then
                                    Exit Sub
                                End If
                                ' GetString needs a string Term_ID; a null or non-string value
                                ' throws, and only that row is skipped and logged.
                                Dim TermID As String = sdr.GetString(0)
                                ' ReportTaxonomyTermsDetails is passed as the table to count and
                                ' ReportTaxonomyTermsUtilization as the table to update, matching
                                ' the overload's parameter order.
                                GetTotalTaxTermCount(TermID, TargetTableName, SourceTableName)
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "GetTaxTermCount()", "Reaader", ex.Message)
                            End Try
                        End While
                    End Using
                End Using
                spconn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "GetTaxTermCount()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the distinct URLs in TableName where this job recorded TermID, and stores that number
    ''' in updateTable's Term_Usage_Count for the same job and term. Example: three rows sharing one
    ''' URL plus one row with another URL count 2.
    ''' </summary>
    Private Sub GetTotalTaxTermCount(ByVal TermID As String, ByVal TableName As String, ByVal updateTable As String)
        Try
            Dim UsageCount As Integer = 0
            Using spconn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spconn.Open()
                Using spCmd As New System.Data.SqlClient.SqlCommand("SELECT COUNT (DISTINCT [URL]) FROM " + TableName + " Where [jobId] =@jobId and [Term_ID]=@termId", spconn)
                    spCmd.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    spCmd.Parameters.AddWithValue("@termId", TermID)
                    UsageCount = spCmd.ExecuteScalar()
                End Using
                Using spCmdUpdate As New System.Data.SqlClient.SqlCommand("Update " + updateTable + " SET [Term_Usage_Count]=@usageCount Where [jobId] =@jobId and [Term_ID]=@termId", spconn)
                    spCmdUpdate.Parameters.AddWithValue("@usageCount", UsageCount.ToString())
                    spCmdUpdate.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    spCmdUpdate.Parameters.AddWithValue("@termId", TermID)
                    spCmdUpdate.ExecuteNonQuery()
                End Using
                spconn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "GetTotalTaxTermCount()", ex.Message)
        End Try
    End Sub
#End Region

#Region "Enumeration Of List Reports"
    ''' <summary>
    ''' Recursive list walk below a web for List reports. Each child web is reopened under the job
    ''' user's token, and its lists are reported and collected: either all of them, or only those
    ''' whose BaseTemplate equals the Type of the template named in reportManager.ListTemplates. The
    ''' walk then recurses into the reopened web. One Try covers each level, so a failure ends that
    ''' level's loop after logging while the parent level continues.
    ''' </summary>
    Public Sub CollectReportDataForSubsForList(ByVal web As SPWeb, ByVal report As ICollectReport)
        Try
            If reportManager.ListTemplates = "All" Then
                For Each subWeb As SPWeb In web.Webs
                    ' TotalListCount is taken from the child before it is reopened, and it is
                    ' overwritten for every web so progress shows the current web's list total.
                    reportManager.TotalListCount = subWeb.Lists.Count
                    spUser = subWeb.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
                    subWeb = New SPSite(subWeb.Url, spUser.UserToken).OpenWeb
                    ' ListCurrentCount restarts for each web, matching the per-web TotalListCount.
                    ListCurrentCount = 0
                    SiteCurrentCount += 1
                    For Each list As SPList In subWeb.Lists
                        ListCurrentCount += 1
                        ' As in CollectReportDataForSubs, Exit Sub leaves only this recursion
                        ' level. Every later list reaches the same check, so nothing more is
                        ' collected.
                        If reportManager.IsCancelRequested(reportManager.JobID) Then
                            Exit Sub
                        End If
                        reportManager.ProcessUpdater(subWeb.Title, list.Title, "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                        report.CollectReportData(subWeb, list, Nothing, Nothing)
                    Next
                    CollectReportDataForSubsForList(subWeb, report)
                Next
            Else
                Dim spTemplateListID As String = ""
                For Each subWeb As SPWeb In web.Webs
                    spUser = subWeb.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
                    subWeb = New SPSite(subWeb.Url, spUser.UserToken).OpenWeb
                    ListCurrentCount = 0
                    SiteCurrentCount += 1
                    ' Templates are matched by name. Each match starts a pass over all lists,
                    ' counting every list in ListCurrentCount but collecting only those whose
                    ' BaseTemplate equals the template's Type. spTemplateListID holds that Type as
                    ' text and is compared after conversion; if the Type is 100, only lists whose
                    ' BaseTemplate converts to 100 qualify.
                    For Each template As SPListTemplate In subWeb.ListTemplates
                        If template.Name = reportManager.ListTemplates Then
                            spTemplateListID = CInt(template.Type)
                            reportManager.TotalListCount = subWeb.Lists.Count
                            For Each list As SPList In subWeb.Lists
                                ListCurrentCount += 1
                                If reportManager.IsCancelRequested(reportManager.JobID) Then
                                    Exit Sub
                                End If
                                If list.BaseTemplate = spTemplateListID Then
                                    reportManager.ProcessUpdater(subWeb.Title, list.Title, "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                                    report.CollectReportData(subWeb, list, Nothing, Nothing)
                                End If
                            Next
                        End If
                    Next
                    ' Recursion continues even when no template matched in this web, so matching
                    ' lists deeper down are still found.
                    CollectReportDataForSubsForList(subWeb, report)
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectReportDataForSubsForList()", ex.Message)
        End Try
    End Sub
#End Region

#Region "Enumeration for List Reports"
    ''' <summary>
    ''' Walks lists for List reports by Scope (4 is the web application, 3 a web tree, 2 one web, 1
    ''' one list) and calls CollectReportData with the web and the list. "List Visits" then runs its
    ''' own collector after the walk.
    ''' </summary>
    Private Sub EnumerationForListReports(ByVal report As ICollectReport)
        Try
            ' For "Stale Documents" and both "List Hits" names, the walk stops after the first
            ' collected list, at the site collection level too, so the collector sees at most one
            ' list. Their per-job tables were built in Execute before this walk.
            If reportManager.Scope = 4 Then
                Try
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    Dim webApp As SPWebApplication = SPWebApplication.Lookup(New System.Uri(reportManager.Url))
                    For Each site As SPSite In webApp.Sites
                        Try
                            If reportManager.ListTemplates = "All" Then
                                If reportManager.IsCancelRequested(reportManager.JobID) Then
                                    Exit Sub
                                End If
                                ' Each root web is reopened under the token of the job user
                                ' resolved in that site collection, and this local switchWeb
                                ' shadows the field.
                                spUser = site.RootWeb.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
                                Dim switchWeb As SPWeb = New SPSite(site.RootWeb.Url, spUser.UserToken).OpenWeb
                                ListCurrentCount = 0
                                SiteCurrentCount += 1
                                ' The total is the root web's list count;
                                ' CollectReportDataForSubsForList replaces it for each subweb.
                                reportManager.TotalListCount = switchWeb.Lists.Count
                                For Each list As SPList In switchWeb.Lists
                                    ListCurrentCount += 1
                                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                                        Exit Sub
                                    End If
                                    reportManager.ProcessUpdater(switchWeb.Title, list.Title, "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                                    report.CollectReportData(switchWeb, list, Nothing, Nothing)
                                    If reportManager.ReportName = "Stale Documents" Or reportManager.ReportName = "List Hits" Or reportManager.ReportName = "List Hits - Monthly Usage" Then
                                        Exit For
                                    End If
                                Next
                                ' Other reports continue into the subwebs of this root, under the
                                ' same template rule.
                                If reportManager.ReportName <> "Stale Documents" And reportManager.ReportName <> "List Hits" And reportManager.ReportName <> "List Hits - Monthly Usage" Then
                                    CollectReportDataForSubsForList(switchWeb, report)
                                End If
                            Else
                                ' ListCurrentCount is reset for each site collection. In this
                                ' branch, SiteCurrentCount grows once per matching template rather
                                ' than once per web.
                                ListCurrentCount = 0
                                If reportManager.IsCancelRequested(reportManager.JobID) Then
                                    Exit Sub
                                End If
                                spUser = site.RootWeb.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
                                Dim switchWeb As SPWeb = New SPSite(site.RootWeb.Url, spUser.UserToken).OpenWeb
                                Dim spTemplateListID As String = ""
                                For Each template As SPListTemplate In switchWeb.ListTemplates
                                    If template.Name = reportManager.ListTemplates Then
                                        spTemplateListID = CInt(template.Type)
                                        reportManager.TotalListCount = switchWeb.Lists.Count
                                        SiteCurrentCount += 1
                                        For Each list As SPList In switchWeb.Lists
                                            ListCurrentCount += 1
                                            If reportManager.IsCancelRequested(reportManager.JobID) Then
                                                Exit Sub
                                            End If
                                            If list.BaseTemplate = spTemplateListID Then
                                                reportManager.ProcessUpdater(switchWeb.Title, list.Title, "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                                                report.CollectReportData(switchWeb, list, Nothing, Nothing)
                                                If reportManager.ReportName = "Stale Documents" Or reportManager.ReportName = "List Hits" Or reportManager.ReportName = "List Hits - Monthly Usage" Then
                                                    Exit For
                                                End If
                                            End If
                                        Next
                                    End If
                                Next
                                If reportManager.ReportName <> "Stale Documents" And reportManager.ReportName <> "List Hits" And reportManager.ReportName <> "List Hits - Monthly Usage" Then
                                    CollectReportDataForSubsForList(switchWeb, report)
                                End If
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForListReports()", "list", ex.Message)
                        End Try
                        ' Checked after each site collection, including one that failed, so these
                        ' three reports never move past the first site collection.
                        If reportManager.ReportName = "Stale Documents" Or reportManager.ReportName = "List Hits" Or reportManager.ReportName = "List Hits - Monthly Usage" Then
                            Exit For
                        End If
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForListReports()", "Scope 4", ex.Message)
                End Try
            ElseIf reportManager.Scope = 3 Then
                ' Scope 3 walks switchWeb's lists and then its subweb tree, with the same early
                ' stop for the three prepared reports.
                Try
                    If reportManager.ListTemplates = "All" Then
                        reportManager.TotalListCount = switchWeb.Lists.Count
                        SiteCurrentCount += 1
                        For Each list As SPList In switchWeb.Lists
                            ListCurrentCount += 1
                            If reportManager.IsCancelRequested(reportManager.JobID) Then
                                Exit Sub
                            End If
                            reportManager.ProcessUpdater(switchWeb.Title, list.Title, "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                            report.CollectReportData(switchWeb, list, Nothing, Nothing)
                            If reportManager.ReportName = "Stale Documents" Or reportManager.ReportName = "List Hits" Or reportManager.ReportName = "List Hits - Monthly Usage" Then
                                Exit For
                            End If
                        Next
                        If reportManager.ReportName <> "Stale Documents" And reportManager.ReportName <> "List Hits" And reportManager.ReportName <> "List Hits - Monthly Usage" Then
                            CollectReportDataForSubsForList(switchWeb, report)
                        End If
                    Else
                        Dim spTemplateListID As String = ""
                        ' SiteCurrentCount counts switchWeb once before the template search. The
                        ' list counter is not reset here; GetObjectsTotalCount left it at 0.
                        SiteCurrentCount += 1
                        For Each template As SPListTemplate In switchWeb.ListTemplates
                            If template.Name = reportManager.ListTemplates Then
                                spTemplateListID = CInt(template.Type)
                                reportManager.TotalListCount = switchWeb.Lists.Count
                                For Each list As SPList In switchWeb.Lists
                                    ListCurrentCount += 1
                                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                                        Exit Sub
                                    End If
                                    If list.BaseTemplate = spTemplateListID Then
                                        reportManager.ProcessUpdater(switchWeb.Title, list.Title, "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                                        report.CollectReportData(switchWeb, list, Nothing, Nothing)
                                        If reportManager.ReportName = "Stale Documents" Or reportManager.ReportName = "List Hits" Or reportManager.ReportName = "List Hits - Monthly Usage" Then
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        If reportManager.ReportName <> "Stale Documents" And reportManager.ReportName <> "List Hits" And reportManager.ReportName <> "List Hits - Monthly Usage" Then
                            CollectReportDataForSubsForList(switchWeb, report)
                        End If
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForListReports()", "Scope 3", ex.Message)
                End Try
            ElseIf reportManager.Scope = 2 Then
                ' Scope 2 walks only switchWeb's lists, with no subwebs. TotalListCount already
                ' equals switchWeb.Lists.Count from GetObjectsTotalCount.
                Try
                    If reportManager.ListTemplates = "All" Then
                        Dim templListColl As SPListCollection = switchWeb.Lists
                        ' SiteCurrentCount is set to 1 only in the "All" branch; the template
                        ' branch reports the 0 that GetObjectsTotalCount left.
                        SiteCurrentCount = 1
                        For Each list As SPList In templListColl
                            ListCurrentCount += 1
                            If reportManager.IsCancelRequested(reportManager.JobID) Then
                                Exit Sub
                            End If
                            reportManager.ProcessUpdater(switchWeb.Title, list.Title, "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                            report.CollectReportData(switchWeb, list, Nothing, Nothing)
                            If reportManager.ReportName = "Stale Documents" Or reportManager.ReportName = "List Hits" Or reportManager.ReportName = "List Hits - Monthly Usage" Then
                                Exit For
                            End If
                        Next
                    Else
                        Dim templListColl As SPListCollection = switchWeb.Lists
                        Dim spTemplateListID As String = ""
                        ' The Exit For below leaves only the list loop. The template loop goes on,
                        ' so another template with the same name would start a fresh pass.
                        For Each template As SPListTemplate In switchWeb.ListTemplates
                            If template.Name = reportManager.ListTemplates Then
                                spTemplateListID = CInt(template.Type)
                                For Each list As SPList In templListColl
                                    ListCurrentCount += 1
                                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                                        Exit Sub
                                    End If
                                    If list.BaseTemplate = spTemplateListID Then
                                        reportManager.ProcessUpdater(switchWeb.Title, list.Title, "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                                        report.CollectReportData(switchWeb, list, Nothing, Nothing)
                                        If reportManager.ReportName = "Stale Documents" Or reportManager.ReportName = "List Hits" Or reportManager.ReportName = "List Hits - Monthly Usage" Then
                                            Exit For
                                        End If
                                    End If
                                Next
                            End If
                        Next
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForListReports()", "Scope 2", ex.Message)
                End Try
            ElseIf reportManager.Scope = 1 Then
                ' In scope 1, reportManager.Url addresses the list itself, and GetList resolves it
                ' within switchWeb. A URL that does not resolve throws, and only the outer log
                ' entry records it.
                ListCurrentCount = 1
                SiteCurrentCount = 1
                Dim list As SPList = switchWeb.GetList(reportManager.Url)
                If reportManager.IsCancelRequested(reportManager.JobID) Then
                    Exit Sub
                End If
                reportManager.ProcessUpdater(switchWeb.Title, list.Title, "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                report.CollectReportData(switchWeb, list, Nothing, Nothing)
            End If
            ' Runs once after the walk, not for each list, and is skipped if the walk ended
            ' through cancellation.
            If reportManager.ReportName = "List Visits" Then
                If reportManager.IsCancelRequested(reportManager.JobID) Then
                    Exit Sub
                End If
                Dim visitsReportGenerator As New ListVisitsDataCollector(reportManager, reportManager.ReportName)
                visitsReportGenerator.GetListItemsVisitsCount()
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForListReports()", ex.Message)
        End Try
    End Sub

#End Region

#Region "Enumeration For Web Application"
    ''' <summary>
    ''' It is used to enumerate the web application level report
    ''' </summary>
    ''' <param name="report">ICollectReport</param>
    ''' <remarks></remarks>
    Private Sub EnumerationForWebApplication(ByVal report As ICollectReport)
        ' Passes web applications to the collector, each with switchWeb as the accompanying web
        ' and no list. Scope 1 uses the web application that owns reportManager.Url; scopes 2 and
        ' 3 use every content web application and then the local central administration web
        ' application.
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Exit Sub
            End If
            ' Reset because GetObjectsTotalCount presets it to 1 for scope 1.
            SiteCurrentCount = 0
            If reportManager.Scope = 1 Then
                Dim webapp As SPWebApplication = SPWebApplication.Lookup(New System.Uri(reportManager.Url))
                SiteCurrentCount += 1
                reportManager.ProcessUpdater(webapp.Name, "", "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                If reportManager.IsCancelRequested(reportManager.JobID) Then
                    Exit Sub
                End If
                report.CollectReportData(switchWeb, Nothing, Nothing, webapp)
            ElseIf reportManager.Scope = 2 Or reportManager.Scope = 3 Then
                Dim waColl As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
                If reportManager.IsCancelRequested(reportManager.JobID) Then
                    Exit Sub
                End If
                For Each webApp As SPWebApplication In waColl
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    SiteCurrentCount += 1
                    reportManager.ProcessUpdater(webApp.Name, "", "", reportManager.TotalSiteCount, SiteCurrentCount, reportManager.TotalListCount, ListCurrentCount, reportManager.JobID)
                    report.CollectReportData(switchWeb, Nothing, Nothing, webApp)
                Next
                ' The central administration call gets a counter increment but no ProcessUpdater
                ' call, so SiteCurrentCount ends at waColl.Count + 1, equal to the total from
                ' GetObjectsTotalCount. With three content web applications, the last reported
                ' progress is 3 of 4.
                SiteCurrentCount += 1
                Dim centralAdimWebApplication As SPAdministrationWebApplication = SPAdministrationWebApplication.Local
                report.CollectReportData(switchWeb, Nothing, Nothing, centralAdimWebApplication)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "EnumerationForWebApplication()", ex.Message)
        End Try
    End Sub
#End Region

#Region "No Scope"
    ''' <summary>
    ''' It is used to enumerate all objects where there is no scope for report
    ''' </summary>
    ''' <param name="report"></param>
    ''' <remarks></remarks>
    Private Sub NoScopeReportsEnumeration(ByVal report As ICollectReport)
        ' For "User Visits", "Effective Permissions of Users" and "Inaccessible Objects", root
        ' webs go to the collector under the job user's token: one web for scope 1, every site
        ' collection's root for scope 2. Any other report gets a single call with all four
        ' arguments Nothing, leaving the collector to pick its own targets. No progress updates
        ' are sent from here.
        Try
            If reportManager.ReportName = "User Visits" Or reportManager.ReportName = "Effective Permissions of Users" Or reportManager.ReportName = "Inaccessible Objects" Then
                If reportManager.IsCancelRequested(reportManager.JobID) Then
                    Exit Sub
                End If
                ' "User Visits" with scope 2 goes through the site collections by index, from last
                ' to first. This branch comes first, so the forward loop further down serves only
                ' the other two reports. A site collection that fails is skipped silently.
                If reportManager.ReportName = "User Visits" And reportManager.Scope = 2 Then
                    Dim cntWebApp As SPWebApplication = SPWebApplication.Lookup(New System.Uri(reportManager.Url))
                    For i As Integer = cntWebApp.Sites.Count - 1 To 0 Step -1
                        Try
                            If reportManager.IsCancelRequested(reportManager.JobID) Then
                                Exit Sub
                            End If
                            ' The user is looked up in each root web's own AllUsers. Where that
                            ' lookup throws, the empty Catch skips that site collection.
                            spUser = cntWebApp.Sites.Item(i).RootWeb.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
                            Dim spWebCla As SPWeb = New SPSite(cntWebApp.Sites.Item(i).RootWeb.Url, spUser.UserToken).OpenWeb
                            report.CollectReportData(spWebCla, Nothing, Nothing, Nothing)
                        Catch ex As Exception

                        End Try
                    Next
                ElseIf reportManager.Scope = 1 Then
                    ' The web is reopened under the job user's token, as the scope 2 loops do for
                    ' each root web.
                    Dim web As SPWeb = New SPSite(reportManager.Url).OpenWeb
                    ' Only the web handed to the collector is under the user's token; the first
                    ' web, opened in the process context, serves just for the user lookup.
                    spUser = web.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
                    web = New SPSite(reportManager.Url, spUser.UserToken).OpenWeb
                    report.CollectReportData(web, Nothing, Nothing, Nothing)
                ElseIf reportManager.Scope = 2 Then
                    ' Forward order over the site collections, used by the other two reports.
                    Dim switchWebApp As SPWebApplication = SPWebApplication.Lookup(New System.Uri(reportManager.Url))
                    For Each site As SPSite In switchWebApp.Sites
                        Try
                            If reportManager.IsCancelRequested(reportManager.JobID) Then
                                Exit Sub
                            End If
                            spUser = site.RootWeb.AllUsers.GetByID(Convert.ToInt32(reportManager.UserID))
                            Dim web As SPWeb = New SPSite(site.RootWeb.Url, spUser.UserToken).OpenWeb
                            report.CollectReportData(web, Nothing, Nothing, Nothing)
                        Catch ex As Exception

                        End Try
                    Next
                End If
            Else
                If reportManager.IsCancelRequested(reportManager.JobID) Then
                    Exit Sub
                End If
                ' Neither scope nor progress applies here, and the collector receives no
                ' SharePoint object.
                report.CollectReportData(Nothing, Nothing, Nothing, Nothing)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "NoScopeReportsEnumeration()", ex.Message)
        End Try
    End Sub

#Region "Content Type Utilization"
    ''' <summary>
    ''' Fills Usage_Count for content types, the same way as the taxonomy step. Distinct
    ''' Content_Type_ID values are read from ReportContentTypeUtilization across all jobs, and
    ''' GetContentUsage counts and updates each one on its own connection while this reader holds
    ''' the first.
    ''' </summary>
    Private Sub GetTotalContentUsageCount()
        Try
            Dim SourceTableName As String = "ReportContentTypeUtilization"
            Dim TargetTableName As String = "ReportSiteContentDetails"
            Using spconn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spconn.Open()
                Using spCmd As New System.Data.SqlClient.SqlCommand("Select DISTINCT [Content_Type_ID] from " & SourceTableName & "", spconn)
                    Using sdr As System.Data.SqlClient.SqlDataReader = spCmd.ExecuteReader()
                        While sdr.Read()
                            If reportManager.IsCancelRequested(reportManager.JobID) Then
                                Exit Sub
                            End If
                            Try
                                Dim ContentTypeID As String = sdr.GetString(0)
                                ' ReportSiteContentDetails is passed as the table to count and
                                ' ReportContentTypeUtilization as the table to update.
                                GetContentUsage(ContentTypeID, TargetTableName, SourceTableName)
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "GetTotalContentUsageCount()", "Reader", ex.Message)
                            End Try
                        End While
                    End Using
                End Using
                spconn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "GetTotalContentUsageCount()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Counts the distinct URLs in TableName for this job and content type ID, and writes the
    ''' number to updateTable's Usage_Count for the same job and ID. Example: five rows for the ID
    ''' spread over two URLs give 2; an ID with no rows in this job gives 0.
    ''' </summary>
    Private Sub GetContentUsage(ByVal ContentTypeID As String, ByVal TableName As String, ByVal updateTable As String)
        Try
            Dim UsageCount As Integer = 0
            Using spconn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spconn.Open()
                Using spCmd As New System.Data.SqlClient.SqlCommand("SELECT COUNT (DISTINCT [URL]) FROM " + TableName + " Where [jobId] =@jobId and [Content_Type_ID]=@contentTypeId", spconn)
                    spCmd.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    spCmd.Parameters.AddWithValue("@contentTypeId", ContentTypeID)
                    UsageCount = spCmd.ExecuteScalar()
                End Using
                Using spCmdUpdate As New System.Data.SqlClient.SqlCommand("Update " + updateTable + " SET [Usage_Count]=@usageCount Where [jobId] =@jobId and [Content_Type_ID]=@contentTypeId", spconn)
                    spCmdUpdate.Parameters.AddWithValue("@usageCount", UsageCount.ToString())
                    spCmdUpdate.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    spCmdUpdate.Parameters.AddWithValue("@contentTypeId", ContentTypeID)
                    spCmdUpdate.ExecuteNonQuery()
                End Using
                spconn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "GetContentUsage()", ex.Message)
        End Try
    End Sub
#End Region
#End Region

#Region "Hits Details"
    ''' <summary>
    ''' It is used to collect the Web having scope for sum calculation 
    ''' </summary>
    ''' <param name="web">SPWeb</param>
    ''' <remarks></remarks>
    Private Sub CollectHitsDetailsBasedOnScope(ByVal web As SPWeb)
        ' Turns a Site-category scope into URLs for the hit-table steps. Scope 1 gives the web's
        ' URL, scope 2 the web and every subweb visible to the current user, and scope 3 the "All"
        ' sentinel. The numbers are shifted by one compared with the list variant; any other scope
        ' leaves the list empty.
        Try
            ListOfUrlToCalculateData.Clear()
            If reportManager.Scope = 1 Then
                Try
                    ListOfUrlToCalculateData.Add(web.Url)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectHitsDetailsBasedOnScope()", ex.Message, "Scope 3")
                End Try
            ElseIf reportManager.Scope = 2 Then
                Try
                    ListOfUrlToCalculateData.Add(web.Url)
                    CollectSubWebsInToList(web)
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectHitsDetailsBasedOnScope()", ex.Message, "Scope 2")
                End Try
            ElseIf reportManager.Scope = 3 Then
                Try
                    ListOfUrlToCalculateData.Add("All")
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectHitsDetailsBasedOnScope()", ex.Message, "Scope 1")
                End Try
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectHitsDetailsBasedOnScope()", ex.Message, web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' Depth-first collection of descendant URLs, limited by GetSubwebsForCurrentUser to webs the
    ''' given web's context user may see; for switchWeb that is the job user. Each child's URL is
    ''' added before its own children, and each child web is disposed once its subtree is done.
    ''' </summary>
    Private Sub CollectSubWebsInToList(ByVal web As SPWeb)
        Dim subwebUrls As String = String.Empty
        Try
            ' Set before anything can fail, so the outer log entry names the web whose children
            ' could not be read.
            subwebUrls = web.Url
            Dim subwebCol As SPWebCollection = web.GetSubwebsForCurrentUser()
            For Each subweb As SPWeb In subwebCol
                ' Exit Sub here returns to the parent's loop, which checks again before its next
                ' child. URLs gathered so far stay in the list, and Execute checks cancellation
                ' before its later write steps.
                If reportManager.IsCancelRequested(reportManager.JobID) Then
                    Exit Sub
                End If
                Try
                    Try
                        ListOfUrlToCalculateData.Add(subweb.Url)
                        ' A failure adding or recursing is logged, and the loop continues with the
                        ' next sibling.
                        CollectSubWebsInToList(subweb)
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectSubWebsInToList()", "Enumerating each subwebs", ex.Message)
                    End Try
                Finally
                    ' Disposal runs after the recursion, so the child stays open while its own
                    ' subwebs are read.
                    If subweb IsNot Nothing Then
                        subweb.Dispose()
                        subweb = Nothing
                    End If
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "CollectSubWebsInToList()", ex.Message, subwebUrls)
        End Try
    End Sub

    ''' <summary>
    ''' It is used to enumerate write the page hits details into DB
    ''' </summary>
    ''' <param name="web">SPWeb</param>
    ''' <param name="webUrl">ist of String</param>
    ''' <remarks></remarks>
    Private Sub WritePageHitsInitialIntoDB(ByVal web As SPWeb, ByVal webUrl As List(Of String))
        ' Builds ReportUsagePageHitsTable plus the job ID from the shared hit data, with the same
        ' copy-then-delete walk as WriteListHitsInitialIntoDB. In-scope URLs copy prefix-matched
        ' rows, every non-root URL deletes them from the source, and the root path deletes only
        ' when reportManager.Url starts with that root's AbsoluteUrl.
        Try
            Dim sqlQuery As String = reportManager.ReportName
            Dim ChoosenTable As String = ""
            Dim tableColumnName As String = ""
            Dim tableCommand As String = ""
            ' The three monthly names read the IIS log table by uristem into a five-column table;
            ' "Page Hits" reads ReportUsageHitsTables by URL into the nine-column layout.
            If (sqlQuery = "Page Hits - Monthly Usage") Or (sqlQuery = "Site Hits Summary - Monthly Usage") Or (sqlQuery = "Site Visitors - Monthly Usage") Then
                ChoosenTable = "ReportIISLogEntries"
                tableColumnName = "uristem"
                tableCommand = "select uristem,username,[date],1,jobId from " & ChoosenTable & ""
            Else
                ChoosenTable = "ReportUsageHitsTables"
                tableColumnName = "URL"
                tableCommand = "select * from " & ChoosenTable & ""
            End If
            Using spConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spConn.Open()
                If (sqlQuery = "Page Hits - Monthly Usage") Or (sqlQuery = "Site Hits Summary - Monthly Usage") Or (sqlQuery = "Site Visitors - Monthly Usage") Then
                    Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Create Table ReportUsagePageHitsTable" + reportManager.JobID + " ( [URL] varchar(max),[UserName] varchar(max),[RecentDate] datetime,[RecentDayHits] integer,[jobId] integer)", spConn)
                        spUpdateCommand.ExecuteNonQuery()
                    End Using
                Else
                    Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Create Table ReportUsagePageHitsTable" + reportManager.JobID + " ( [id] integer ,[Url] varchar(max),[userName] varchar(max),[totalHits] integer,[recentDate] datetime,[recentDayHits] integer,[last31DayHits] integer, [getMethodCount] integer,[jobId] integer)", spConn)
                        spUpdateCommand.ExecuteNonQuery()
                    End Using
                End If
                Using spConnChild As New SqlClient.SqlConnection(reportManager.ConnectionString)
                    spConnChild.Open()
                    ' A separate connection drives the reader because spConn runs the inserts and
                    ' deletes while the reader is open. The ID-descending order decides which URL
                    ' claims overlapping rows first.
                    Using spCmdReader As New SqlClient.SqlCommand("select DISTINCT AbsoluteUrl, ID from [ReportListOfURL]  order by ID desc", spConnChild)
                        Dim allCheck As Boolean = False
                        If webUrl.Count = 1 Then
                            If (webUrl(0) = "All") Then
                                allCheck = True
                            End If
                        End If
                        Using reader As SqlClient.SqlDataReader = spCmdReader.ExecuteReader()
                            Dim listAbsoulteUrl As String = String.Empty
                            Dim listUrl As String = String.Empty
                            Dim spwebAbsoluteUrl As String = String.Empty
                            While reader.Read()
                                ' Checked outside the per-row Try, so cancellation leaves the
                                ' method instead of being logged as a row failure.
                                If reportManager.IsCancelRequested(reportManager.JobID) Then
                                    Exit Sub
                                End If
                                listUrl = String.Empty
                                Try
                                    listAbsoulteUrl = reader.GetString(0)
                                    Dim uriObj As New Uri(listAbsoulteUrl)
                                    spwebAbsoluteUrl = uriObj.AbsolutePath
                                    spwebAbsoluteUrl = HttpUtility.UrlDecode(spwebAbsoluteUrl)
                                    ' Requires an exact match of the full AbsoluteUrl against the
                                    ' scope list, or accepts every URL when "All" is the only
                                    ' entry.
                                    If (allCheck Or webUrl.Contains(listAbsoulteUrl)) Then
                                        Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Insert into ReportUsagePageHitsTable" + reportManager.JobID + " " + tableCommand + " where jobId = @jobId and [" + tableColumnName + "] like @url + '%'", spConn)
                                            spUpdateCommand.Parameters.AddWithValue("@jobId", reportManager.JobID)
                                            spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                            spUpdateCommand.ExecuteNonQuery()
                                        End Using
                                    End If
                                    ' A "/" pattern matches every remaining row for the job, so
                                    ' deleting is limited to the root that reportManager.Url
                                    ' starts with.
                                    If (spwebAbsoluteUrl = "/") Then
                                        If reportManager.Url.StartsWith(listAbsoulteUrl) = True Then
                                            Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("delete from " + ChoosenTable + " where jobId = @jobId and [" + tableColumnName + "] like @url + '%'", spConn)
                                                spUpdateCommand.Parameters.AddWithValue("@jobId", reportManager.JobID)
                                                spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                                spUpdateCommand.ExecuteNonQuery()
                                            End Using
                                        End If
                                    Else
                                        Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("delete from " + ChoosenTable + " where jobId = @jobId and [" + tableColumnName + "] like @url + '%'", spConn)
                                            spUpdateCommand.Parameters.AddWithValue("@jobId", reportManager.JobID)
                                            spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                            spUpdateCommand.ExecuteNonQuery()
                                        End Using
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WritePageHitsInitialIntoDB()", "Filtering unwanted entries", allCheck, listAbsoulteUrl, spwebAbsoluteUrl, ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                End Using
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WritePageHitsInitialIntoDB()", ex.Message, web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' It is used to create the report usage hits table and update the columns
    ''' </summary>
    ''' <remarks></remarks>
    Sub WriteUsageDetails()
        ' Creates ReportUsersTotalHitsTable plus the job ID and fills it, through
        ' UpdateUsageTotalHitsTable, with one row per URL path and user summed from
        ' ReportUsageHitsTables. No scope filter is applied here; WriteSiteHitsInitialIntoDB
        ' narrows these rows afterwards. CREATE TABLE fails for an existing name, and the whole
        ' step is then only logged.
        Try
            Using spConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spConn.Open()

                ' create copy table from tables
                Using spCmd As New System.Data.SqlClient.SqlCommand("CREATE TABLE ReportUsersTotalHitsTable" + reportManager.JobID + " ([URL] nVarchar(255),[UserName] nvarchar(255),[ttotal] Integer,[rdate] datetime,[rdayhits] Integer, [GetMethodCount] integer,[jobId] integer)", spConn)
                    spCmd.ExecuteNonQuery()
                End Using
                ' The reader can share spConn because each update opens its own connections;
                ' nothing else runs on spConn while the reader is open.
                Using spCmdReader As New System.Data.SqlClient.SqlCommand("select distinct AbsoluteUrl,id from [ReportListOfURL]  order by ID desc", spConn)
                    Using reader As System.Data.SqlClient.SqlDataReader = spCmdReader.ExecuteReader()
                        While reader.Read()
                            Try
                                If reportManager.IsCancelRequested(reportManager.JobID) Then
                                    Exit Sub
                                End If
                                Dim purl As String = String.Empty
                                ' GetString throws for a null AbsoluteUrl; the inner Catch logs it
                                ' and moves on to the next row.
                                Dim webUrl As String = reader.GetString(0)
                                Dim uriObj As New Uri(webUrl)
                                purl = uriObj.AbsolutePath
                                purl = HttpUtility.UrlDecode(purl)
                                ' The guard skips only an empty path. An absolute URL with no path
                                ' still decodes to "/", which as a prefix aggregates every
                                ' remaining row of the job.
                                If Not String.IsNullOrEmpty(purl) Then
                                    UpdateUsageTotalHitsTable(purl)
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteUsageDetails()", "WebUrl might be null", ex.Message)
                            End Try
                        End While
                    End Using
                End Using
                spConn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteUsageDetails()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' For one path prefix, aggregates this job's rows in ReportUsageHitsTables into one row per
    ''' user in the totals table. It then deletes those source rows, so a later, shorter prefix does
    ''' not count them again.
    ''' </summary>
    Private Sub UpdateUsageTotalHitsTable(ByVal purl As String)
        Try
            Using SpConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                SpConn.Open()
                ' insert query
                Using SpUpdateCommand As New System.Data.SqlClient.SqlCommand()
                    SpUpdateCommand.Connection = SpConn
                    ' Subquery a gives, per user, summed TotalHits (ttotal), summed GetMethodCount
                    ' and the latest RecentDate (rdate). Subquery b sums RecentDayHits per user
                    ' and date, and the join keeps b's sum for the latest date. Example: rows
                    ' (TotalHits 5, day D1, RecentDayHits 2, GetMethodCount 3) and (4, later day
                    ' D2, 1, 1) give ttotal 9, GetMethodCount 4, rdate D2, rdayhits 1. The
                    ' inserted URL is purl itself; if every RecentDate is null, rdate and rdayhits
                    ' are null.
                    SpUpdateCommand.CommandText = "insert into ReportUsersTotalHitsTable" + reportManager.JobID + " select @purl,a.UserName,a.ttotal,a.rdate,b.rdayhits,a.GetMethodCount,a.jobId from  (SELECT [UserName],sum([TotalHits]) as ttotal,sum([GetMethodCount]) as GetMethodCount,max(RecentDate) as rdate, jobId FROM [ReportUsageHitsTables] where jobId = @jobId and URL like @purl + '%' group by [UserName], [jobId]) a  left outer join (select  [UserName],[RecentDate],sum([RecentDayHits]) as rdayhits FROM [ReportUsageHitsTables]   where jobId = @jobId and URL like @purl + '%' group by [UserName],[RecentDate]) b  on a.userName=b.UserName and a.Rdate=b.RecentDate"
                    SpUpdateCommand.Parameters.AddWithValue("@purl", purl)
                    SpUpdateCommand.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    SpUpdateCommand.ExecuteNonQuery()
                End Using
                SpConn.Close()
            End Using
            Using SpConnDate As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                SpConnDate.Open()
                ' The delete uses the same job and prefix filter as the insert, so it removes the
                ' rows just aggregated.
                Using SpDateUpdateCmd As New System.Data.SqlClient.SqlCommand("Delete from [ReportUsageHitsTables] where jobId = @jobId and URL like @purl + '%'", SpConnDate)
                    SpDateUpdateCmd.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    SpDateUpdateCmd.Parameters.AddWithValue("@purl", purl)
                    SpDateUpdateCmd.ExecuteNonQuery()
                End Using
                SpConnDate.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "UpdateUsageTotalHitsTable", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' It is used to write Site Hits Report Initial Table Insertion
    ''' </summary>
    ''' <param name="web">SPWeb</param>
    ''' <param name="webUrl">List of String</param>
    ''' <remarks></remarks>
    Private Sub WriteSiteHitsInitialIntoDB(ByVal web As SPWeb, ByVal webUrl As List(Of String))
        ' Narrows the job's totals table to scope. For each URL in ReportListOfURL, in-scope URLs
        ' copy totals rows whose URL starts with the decoded path into ReportUsageSiteHitsTable
        ' plus the job ID. Non-root URLs then delete those rows from the totals table, and the
        ' root path is deleted only for the root that reportManager.Url starts with. No jobId
        ' filter appears because both tables carry the job ID in their names.
        Try
            Using spConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spConn.Open()
                ' Seven columns in the same order as the totals table, which the select * copy
                ' below relies on.
                Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Create Table ReportUsageSiteHitsTable" + reportManager.JobID + " ([URL] nVarchar(max),[UserName] nvarchar(max),[ttotal] Integer,[rdate] datetime,[rdayhits] Integer,[GetMethodCount] Integer,[jobId] integer)", spConn)
                    spUpdateCommand.ExecuteNonQuery()
                End Using
                Using spConnChild As New SqlClient.SqlConnection(reportManager.ConnectionString)
                    spConnChild.Open()
                    Using spCmdReader As New SqlClient.SqlCommand("select DISTINCT AbsoluteUrl, ID from [ReportListOfURL]  order by ID desc", spConnChild)
                        Dim allCheck As Boolean = False
                        If webUrl.Count = 1 Then
                            If webUrl(0) = "All" Then
                                allCheck = True
                            End If
                        End If
                        Using reader As SqlClient.SqlDataReader = spCmdReader.ExecuteReader()
                            Dim listAbsoulteUrl As String = String.Empty
                            Dim spwebAbsoluteUrl As String = String.Empty
                            While reader.Read()
                                Try
                                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                                        Exit Sub
                                    End If
                                    listAbsoulteUrl = reader.GetString(0)
                                    Dim uriObj As New Uri(listAbsoulteUrl)
                                    spwebAbsoluteUrl = uriObj.AbsolutePath
                                    spwebAbsoluteUrl = HttpUtility.UrlDecode(spwebAbsoluteUrl)
                                    If allCheck Or webUrl.Contains(listAbsoulteUrl) Then
                                        ' UpdateUsageTotalHitsTable stored each row under its
                                        ' aggregating prefix, so a path here matches that prefix
                                        ' and any longer prefix that begins with it.
                                        Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Insert into ReportUsageSiteHitsTable" + reportManager.JobID + " select * from ReportUsersTotalHitsTable" + reportManager.JobID + " where [URL] like @url + '%'", spConn)
                                            spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                            spUpdateCommand.ExecuteNonQuery()
                                        End Using
                                    End If
                                    If (spwebAbsoluteUrl = "/") Then
                                        If reportManager.Url.StartsWith(listAbsoulteUrl) = True Then
                                            Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("delete from ReportUsersTotalHitsTable" + reportManager.JobID + " where [URL] like @url + '%'", spConn)
                                                spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                                spUpdateCommand.ExecuteNonQuery()
                                            End Using
                                        End If
                                    Else
                                        Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("delete from ReportUsersTotalHitsTable" + reportManager.JobID + " where [URL] like @url + '%'", spConn)
                                            spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                            spUpdateCommand.ExecuteNonQuery()
                                        End Using
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteSiteHitsInitialIntoDB()", "Filtering unwanted entries", allCheck, listAbsoulteUrl, spwebAbsoluteUrl, ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                    spConnChild.Close()
                End Using
                spConn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteSiteHitsInitialIntoDB()", ex.Message, web.Url)
        End Try
    End Sub

    ''' <summary>
    ''' It is used for write site not vsited details
    ''' </summary>
    ''' <param name="webUrl">List of String</param>
    ''' <remarks></remarks>
    Private Sub WriteSiteNotVisitedDetails(ByVal webUrl As List(Of String))
        ' Lists the in-scope entries of ReportListOfURL, with their URL and AbsoluteUrl, into
        ' ReportStaleSitesURLTable plus the job ID. Unlike the hit steps it deletes nothing, so
        ' each in-scope URL is looked up independently.
        Try
            Using spConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spConn.Open()
                Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Create Table ReportStaleSitesURLTable" + reportManager.JobID + " ( [URL] varchar(2500), [AbsoluteUrl] varchar(2500))", spConn)
                    spUpdateCommand.ExecuteNonQuery()
                End Using
                Using spConnChild As New SqlClient.SqlConnection(reportManager.ConnectionString)
                    spConnChild.Open()
                    Using spCmdReader As New System.Data.SqlClient.SqlCommand("select distinct AbsoluteUrl,id from [ReportListOfURL]  order by ID desc", spConnChild)
                        Dim allCheck As Boolean = False
                        If webUrl.Count = 1 Then
                            If webUrl(0) = "All" Then
                                allCheck = True
                            End If
                        End If
                        Using reader As System.Data.SqlClient.SqlDataReader = spCmdReader.ExecuteReader()
                            Dim listAbsoulteUrl As String = String.Empty
                            Dim spwebAbsoluteUrl As String = String.Empty
                            While reader.Read()
                                Try
                                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                                        Exit Sub
                                    End If
                                    listAbsoulteUrl = reader.GetString(0)
                                    Dim uriObj As New Uri(listAbsoulteUrl)
                                    spwebAbsoluteUrl = uriObj.AbsolutePath
                                    spwebAbsoluteUrl = HttpUtility.UrlDecode(spwebAbsoluteUrl)
                                    If (allCheck Or webUrl.Contains(listAbsoulteUrl)) Then
                                        ' LIKE without a trailing '%' matches URL column values
                                        ' equal to the decoded path (wildcard characters in the
                                        ' path aside), so only the entry itself is copied, not
                                        ' those below it.
                                        Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Insert into ReportStaleSitesURLTable" + reportManager.JobID + " select [URL],[AbsoluteUrl] from ReportListOfURL where [URL] like @url", spConn)
                                            spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                            spUpdateCommand.ExecuteNonQuery()
                                        End Using
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteSiteNotVisitedDetails()", "WebUrl might be null", ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                    spConnChild.Close()
                End Using
                spConn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteSiteNotVisitedDetails()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' It is used to write the stale list visits initial table insertion
    ''' </summary>
    ''' <param name="webUrl">List of String</param>
    ''' <remarks></remarks>
    Private Sub WriteStaleListVisitsInitialIntoDB(ByVal webUrl As List(Of String))
        ' Moves this job's hit rows for in-scope URLs from ReportUsageHitsTables into
        ' ReportUsageStaleListHitsTable plus the job ID. Only in-scope URLs touch the source
        ' table, so out-of-scope rows stay there, and the root path gets no special handling.
        Try
            Using spConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spConn.Open()
                Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Create Table ReportUsageStaleListHitsTable" + reportManager.JobID + " ([ID] integer, [URL] nVarchar(max),[UserName] nvarchar(max),[TotalHits] Integer,[RecentDate] datetime,[RecentDayHits] Integer, [Last31DayHits] integer, [GetMethodCount] integer,[jobId] integer)", spConn)
                    spUpdateCommand.ExecuteNonQuery()
                End Using
                ' The creating connection is closed before the walk; GetStaleListDetailsFromDB
                ' opens its own connection per URL, and the reader has a connection of its own.
                spConn.Close()
            End Using
            Using spConnChild As New SqlClient.SqlConnection(reportManager.ConnectionString)
                spConnChild.Open()
                Using spCmdReader As New SqlClient.SqlCommand("select DISTINCT AbsoluteURL,ID from [ReportListOfURL] order by ID desc", spConnChild)
                    Dim allCheck As Boolean = False
                    If webUrl.Count = 1 Then
                        If webUrl(0) = "All" Then
                            allCheck = True
                        End If
                    End If
                    Using reader As SqlClient.SqlDataReader = spCmdReader.ExecuteReader()
                        Dim listAbsoulteUrl As String = String.Empty
                        Dim spwebAbsoluteUrl As String = String.Empty
                        While reader.Read()
                            Try
                                If reportManager.IsCancelRequested(reportManager.JobID) Then
                                    Exit Sub
                                End If
                                listAbsoulteUrl = reader.GetString(0)
                                Dim uriObj As New Uri(listAbsoulteUrl)
                                spwebAbsoluteUrl = uriObj.AbsolutePath
                                spwebAbsoluteUrl = HttpUtility.UrlDecode(spwebAbsoluteUrl)
                                ' With "All", every URL is moved in ID-descending order, so a row
                                ' under several prefixes goes to whichever of them comes first.
                                If allCheck Or webUrl.Contains(listAbsoulteUrl) Then
                                    GetStaleListDetailsFromDB(spwebAbsoluteUrl)
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteStaleListVisitsInitialIntoDB()", "Filtering unwanted entries", allCheck, listAbsoulteUrl, spwebAbsoluteUrl, ex.Message)
                            End Try
                        End While
                    End Using
                End Using
                spConnChild.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteStaleListVisitsInitialIntoDB()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' It is used to get the stale list detail from DB
    ''' </summary>
    ''' <param name="spwebAbsoluteUrl">String</param>
    ''' <remarks></remarks>
    Private Sub GetStaleListDetailsFromDB(ByVal spwebAbsoluteUrl As String)
        ' Copies this job's rows whose URL starts with the given path into the stale list table,
        ' then deletes them from ReportUsageHitsTables, so each row is moved once. Example: if
        ' /sites/a/b is processed before /sites/a, the hits under /sites/a/b go in with the first
        ' call, and the second call finds only the remaining /sites/a rows.
        Try
            Using spConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spConn.Open()
                ' The select * relies on ReportUsageHitsTables having as many columns as the stale
                ' list table, in the same order.
                Using spCmdReader As New System.Data.SqlClient.SqlCommand("Insert into ReportUsageStaleListHitsTable" + reportManager.JobID + " select * from ReportUsageHitsTables where jobId = @jobId and [URL] like @url + '%'", spConn)
                    spCmdReader.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    spCmdReader.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                    spCmdReader.ExecuteNonQuery()
                End Using
                Using spDelcmd As New System.Data.SqlClient.SqlCommand("Delete from [ReportUsageHitsTables] where jobId = @jobId and URL like @url + '%'", spConn)
                    spDelcmd.Parameters.AddWithValue("@jobId", reportManager.JobID)
                    spDelcmd.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                    spDelcmd.ExecuteNonQuery()
                End Using
                spConn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "GetStaleListDetailsFromDB()", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' It is used to write the stale documents details
    ''' </summary>
    ''' <param name="webUrl">List of String</param>
    ''' <remarks></remarks>
    Private Sub WriteStaleDocumentsDetailsToDB(ByVal webUrl As List(Of String))
        ' Builds ReportUsageStaleDocumentsTable plus the job ID from ReportUsageHitsTables, with
        ' the same copy-then-delete walk as the list hits step, always using the URL column and
        ' the nine-column layout.
        Try
            Using spConn As New System.Data.SqlClient.SqlConnection(reportManager.ConnectionString)
                spConn.Open()
                ' CREATE TABLE fails for an existing name, so a rerun under the same job ID skips
                ' this whole step after logging.
                Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Create Table ReportUsageStaleDocumentsTable" + reportManager.JobID + " ([Id] integer, [URL] nVarchar(max),[UserName] nvarchar(max),[TotalHits] Integer,[RecentDate] datetime,[RecentDayHits] Integer, [Last31DayHits] integer, [GetMethodCount] integer,[jobId] integer)", spConn)
                    spUpdateCommand.ExecuteNonQuery()
                End Using
                Using spConnChild As New SqlClient.SqlConnection(reportManager.ConnectionString)
                    spConnChild.Open()
                    Using spCmdReader As New SqlClient.SqlCommand("select DISTINCT AbsoluteUrl, ID from [ReportListOfURL]  order by ID desc", spConnChild)
                        Dim allCheck As Boolean = False
                        If webUrl.Count = 1 Then
                            If webUrl(0) = "All" Then
                                allCheck = True
                            End If
                        End If
                        Using reader As SqlClient.SqlDataReader = spCmdReader.ExecuteReader()
                            Dim listAbsoulteUrl As String = String.Empty
                            Dim spwebAbsoluteUrl As String = String.Empty
                            While reader.Read()
                                ' Cancellation is checked before the per-row Try, so it leaves the
                                ' method rather than being logged.
                                If reportManager.IsCancelRequested(reportManager.JobID) Then
                                    Exit Sub
                                End If
                                Try
                                    listAbsoulteUrl = reader.GetString(0)
                                    Dim uriObj As New Uri(listAbsoulteUrl)
                                    spwebAbsoluteUrl = uriObj.AbsolutePath
                                    spwebAbsoluteUrl = HttpUtility.UrlDecode(spwebAbsoluteUrl)
                                    ' Scope comes from the list-category mapping of
                                    ' CollectHitsDetailsForListBasedOnScope and is compared on the
                                    ' full AbsoluteUrl.
                                    If allCheck Or webUrl.Contains(listAbsoulteUrl) Then
                                        Using spUpdateCommand As New System.Data.SqlClient.SqlCommand("Insert into ReportUsageStaleDocumentsTable" + reportManager.JobID + " select * from ReportUsageHitsTables where jobId = @jobId and [URL] like @url + '%'", spConn)
                                            spUpdateCommand.Parameters.AddWithValue("@jobId", reportManager.JobID)
                                            spUpdateCommand.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                            spUpdateCommand.ExecuteNonQuery()
                                        End Using
                                    End If
                                    ' The root path matches every remaining row, so it is deleted
                                    ' only for the root that reportManager.Url starts with; any
                                    ' other root path leaves the source rows for later URLs.
                                    If (spwebAbsoluteUrl = "/") Then
                                        If reportManager.Url.StartsWith(listAbsoulteUrl) = True Then
                                            Using spDelcmd As New System.Data.SqlClient.SqlCommand("Delete from [ReportUsageHitsTables] where jobId = @jobId and URL like @url + '%'", spConn)
                                                spDelcmd.Parameters.AddWithValue("@jobId", reportManager.JobID)
                                                spDelcmd.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                                spDelcmd.ExecuteNonQuery()
                                            End Using
                                        End If
                                    Else
                                        Using spDelcmd As New System.Data.SqlClient.SqlCommand("Delete from [ReportUsageHitsTables] where jobId = @jobId and URL like @url + '%'", spConn)
                                            spDelcmd.Parameters.AddWithValue("@jobId", reportManager.JobID)
                                            spDelcmd.Parameters.AddWithValue("@url", spwebAbsoluteUrl)
                                            spDelcmd.ExecuteNonQuery()
                                        End Using
                                    End If
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteStaleDocumentsVisitsInitialIntoDB()", "Reader", ex.Message)
                                End Try
                            End While
                        End Using
                    End Using
                    spConnChild.Close()
                End Using
                spConn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ReportScopeExecutor", "WriteStaleDocumentsVisitsInitialIntoDB()", ex.Message)
        End Try
    End Sub

#End Region
End Class
