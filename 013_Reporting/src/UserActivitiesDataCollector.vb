' Records, for one reporting job, the latest usage date of each selected user at site, list and
' list-item level, and writes one row per user and object into the ReportUserActivities table.
' CollectReportData gathers the URL of the given web and of every subweb beneath it and reverses
' that order. CollectData then reopens each URL and passes the web, its lists or their items to
' the matching GetUserActivities method for each scope named in the manager's ADScope. Those
' methods read the current job's hit rows from ReportUsageHitsTables and push each result through
' the DataTable and adapter built in the constructor. The user list, the URL list and the progress
' counters are fields shared by every method.
Imports System.Data.SqlClient
Imports Microsoft.SharePoint

''' <summary>
''' Collects the usage activities of user at individual site,list,item level ..
''' </summary>
Public Class UserActivitiesDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Source of the connection string, job id, user text, scope text, cancellation check, progress
    ''' updater and report log used by every method.
    ''' </summary>
    Private reportmanager As IReportManager
    ''' <summary>
    ''' Working table for inserts; after each write it is cleared, so it holds at most the one row
    ''' being saved, and its columns come from the constructor's Fill.
    ''' </summary>
    Private dtUserActivities As New DataTable()
    ''' <summary>
    ''' Its SELECT over ReportUserActivities supplies the schema from which the command builder
    ''' generates the INSERT used by every Update call.
    ''' </summary>
    Private adpUserActivities As New SqlClient.SqlDataAdapter()
    Private activityConnection As SqlConnection
    Private objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' URLs of the web and all its subwebs in walk order; GetListOfUrl fills it and
    ''' CollectReportData reverses it before CollectData reads it.
    ''' </summary>
    Private lstSiteUrls As New List(Of String)
    ''' <summary>
    ''' User names queried for every site, list and item; each entry yields its own MAX query and at
    ''' most one stored row.
    ''' </summary>
    Dim arrUsers() As String
    ''' <summary>
    ''' Count of URLs handed to the progress updater; it starts at zero and is never reset here, so
    ''' a second CollectReportData call on the same instance continues from the previous total.
    ''' </summary>
    Dim totalsites As Integer = 0
    ''' <summary>
    ''' Position of the current list within its web for progress; CollectData resets it for each URL
    ''' in both the list and the item scope.
    ''' </summary>
    Dim totallists As Integer = 0

    Public Sub New(ByVal manager As IReportManager)
        reportmanager = manager
        reportmanager.Category = "No Scope"
        dtUserActivities = New DataTable()
        adpUserActivities = New SqlClient.SqlDataAdapter("Select * from ReportUserActivities", reportmanager.ConnectionString)
        Dim commandBuilder As SqlClient.SqlCommandBuilder = New SqlClient.SqlCommandBuilder(adpUserActivities)
        adpUserActivities.InsertCommand = commandBuilder.GetInsertCommand
        ' Fill loads the table's columns and its existing rows; those rows are Unchanged, so the
        ' first Update inserts only the newly added row, and the following Rows.Clear drops them.
        adpUserActivities.Fill(dtUserActivities)
        ' Every entry is queried as a user name, including an empty one from a trailing ";".
        ' "All users" is replaced by the site collection's users in CollectReportData.
        arrUsers = Split(reportmanager.ADUsers, ";")
        lstSiteUrls.Clear()
    End Sub

    ''' <summary>
    ''' Collects the data from each site depending upon the user selective scope
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData

        Try
            ' Checked before any SharePoint walk so that a cancelled job does no work at all.
            If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                Return
            End If

            ' With this exact text, ignoring case, the users of the walked site collection are
            ' queried, as the page lists them: no domain groups, the login after "|".
            If String.Equals(reportmanager.ADUsers, "All users/groups in the site collection", StringComparison.InvariantCultureIgnoreCase) Then
                arrUsers = (From user As SPUser In web.AllUsers Where Not user.IsDomainGroup Select user.LoginName.Split("|"c).Last()).ToArray()
            End If
            ' Emptied so that a repeated call on the same instance does not process the URLs of an
            ' earlier walk again.
            lstSiteUrls.Clear()
            GetListOfUrl(web)
            If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                Return
            End If
            ' GetListOfUrl records parents before children; for root A with subwebs B (which holds
            ' D) and C, the list A, B, D, C becomes C, D, B, A, so the root is processed last.
            lstSiteUrls.Reverse()
            CollectData()
        Catch ex As Exception
            ' Errors go to both the job log and the error log and are not rethrown, so the caller
            ' continues as if collection had finished.
            reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "CollectReportData()", web.Url, ex.Message)


        End Try

    End Sub

    ''' <summary>
    ''' Gets the list of Urls from the selective scope
    ''' </summary>
    Public Sub GetListOfUrl(ByVal web As SPWeb)
        Try
            ' Pre-order depth-first walk: each web's URL is added before any of its subwebs are
            ' visited.
            lstSiteUrls.Add(web.Url)
            ' A failure while enumerating this web's subwebs is caught at this level, so its
            ' remaining subwebs are skipped while the URLs already added stay in the list.
            For Each site As SPWeb In web.Webs
                GetListOfUrl(site)
            Next
        Catch ex As Exception
            reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetListOfUrl()", web.Url, ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Collects the Data From the each site,List and ListItem level
    ''' </summary>

    Public Sub CollectData()
        Dim siteWeb As SPWeb

        Try
            If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                Return
            End If
            ' The three scope checks are independent, so one URL can be processed at any
            ' combination of levels, and each level opens its own SPSite, which Using disposes.
            For Each rsite As String In lstSiteUrls
                totalsites += 1
                ' ADScope is matched by substring, so a single string can select several scopes at
                ' once.
                If reportmanager.ADScope.Contains("ADSiteSearchScope") Then
                    'if the scope contains site 
                    Using site As New SPSite(rsite)
                        siteWeb = site.OpenWeb()
                        ' A cancellation found at any point returns at once; rows already inserted
                        ' for earlier objects remain in the table.
                        If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                            Return
                        End If
                        ' Progress shows the site title with no list or item, plus overall site
                        ' and list totals against the running counters.
                        reportmanager.ProcessUpdater(siteWeb.Title, "", "", reportmanager.TotalSiteCount, totalsites, reportmanager.TotalListCount, totallists, reportmanager.JobID)
                        GetUserActivitiesForSite(siteWeb)
                    End Using
                End If
                If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                    Return
                End If
                If reportmanager.ADScope.Contains("ADListSearchScope") Then
                    'if the search scope contains list
                    Using site As New SPSite(rsite)
                        Dim lspWeb As SPWeb = site.OpenWeb()
                        ' Restarts the list index for this web, so the progress list total here is
                        ' this web's list count.
                        totallists = 0
                        For Each list As SPList In lspWeb.Lists
                            totallists = totallists + 1
                            If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                                Return
                            End If
                            reportmanager.ProcessUpdater(lspWeb.Title, list.Title, "", reportmanager.TotalSiteCount, totalsites, lspWeb.Lists.Count, totallists, reportmanager.JobID)
                            GetUserActivitiesForList(lspWeb, list)

                        Next
                    End Using
                End If
                If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                    Return
                End If
                If reportmanager.ADScope.Contains("ADListItemSearchScope") Then
                    ' In item scope the counter still counts lists, not items, so every item of
                    ' one list reports the same list index.
                    totallists = 0
                    'if the search scope contains itmes...
                    Using site As New SPSite(rsite)
                        Dim lspWeb As SPWeb = site.OpenWeb()
                        If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                            Return
                        End If
                        For Each itemList As SPList In lspWeb.Lists
                            totallists = totallists + 1
                            If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                                Return
                            End If
                            ' Each item of each list gets a progress update and its own set of
                            ' queries, one count plus one per user.
                            For Each splItem As SPListItem In itemList.Items
                                If reportmanager.IsCancelRequested(reportmanager.JobID) Then
                                    Return
                                End If
                                reportmanager.ProcessUpdater(lspWeb.Title, itemList.Title, splItem.Name, reportmanager.TotalSiteCount, totalsites, lspWeb.Lists.Count, totallists, reportmanager.JobID)
                                GetUserActivitiesForListItems(lspWeb, itemList, splItem)

                            Next
                        Next
                    End Using
                End If

            Next
        Catch ex As Exception
            ' The handler wraps the whole loop, so one exception stops all remaining URLs and
            ' scopes.
            reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "CollectData()", ex.Message)


        End Try
    End Sub

    ''' <summary>
    ''' Gets the data from each site based ON user activities with site as scope
    ''' </summary>
    Public Sub GetUserActivitiesForSite(ByVal web As Microsoft.SharePoint.SPWeb)
        Try
            Dim connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(reportmanager.ConnectionString)
            ' Count gate: when the job has no hits at all under the web's path, the per-user
            ' queries are skipped.
            Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand("select count(*) from ReportUsageHitsTables where jobid=" & reportmanager.JobID & " and Url like @url", connection)
            ' Prefix match: "/sites/hr%" also matches hits on pages of the web's subwebs, so a
            ' site row covers its whole subtree.
            command.Parameters.AddWithValue("@url", web.ServerRelativeUrl & "%")
            connection.Open()
            Dim itemcount As Int16 = command.ExecuteScalar
            If itemcount > 0 Then
                For Each user As String In arrUsers
                    Try
                        ' MAX without GROUP BY always returns exactly one row, holding NULL when
                        ' this user has no matching hit.
                        command = New SqlClient.SqlCommand("Select max(recentDate) from ReportUsageHitsTables where jobid=" & reportmanager.JobID & " and userName = @user and Url like @url", connection)
                        command.Parameters.AddWithValue("@user", user)
                        command.Parameters.AddWithValue("@url", web.ServerRelativeUrl & "%")
                        Dim reader As SqlClient.SqlDataReader = command.ExecuteReader
                        Dim sprow As DataRow = dtUserActivities.NewRow
                        ' HasRows is therefore true even for a user with no hits; GetDateTime then
                        ' throws on the NULL, and the per-row handler logs it, so no row is stored
                        ' for that user.
                        If reader.HasRows Then
                            While reader.Read
                                Try

                                    sprow("JobID") = reportmanager.JobID 'read
                                    sprow(2) = web.Url 'Read
                                    sprow(3) = web.Title 'Read
                                    sprow(4) = user ' Read
                                    sprow(5) = reader.GetDateTime(0) 'Read
                                    sprow(6) = "Site" 'Read
                                    ' The added row is the table's only pending insert, so Update
                                    ' sends one INSERT through the generated command.
                                    dtUserActivities.Rows.Add(sprow)
                                    Try
                                        adpUserActivities.Update(dtUserActivities)
                                    Finally
                                        ' Clearing in Finally keeps a row whose insert failed from
                                        ' being sent again with the next user's row.
                                        dtUserActivities.Rows.Clear()
                                    End Try
                                Catch ex As Exception
                                    reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetUserActivitiesForSite()", "Reader", ex.Message)

                                End Try

                            End While
                        End If
                        ' Closing the reader frees the shared connection for the next user's
                        ' command.
                        reader.Close()
                    Catch ex As Exception
                        reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetUserActivitiesForSite()", "user", ex.Message)

                    End Try
                Next
            End If
            ' One connection serves the count query and all user queries for this web.
            connection.Close()
        Catch ex As Exception
            reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetUserActivitiesForSite()", ex.Message)

        End Try
    End Sub
    ''' <summary>
    ''' Gets the details of each list user activities with list as scope
    ''' </summary>
    Public Sub GetUserActivitiesForList(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList)
        Try
            Dim connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(reportmanager.ConnectionString)
            Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand("select count(*) from ReportUsageHitsTables where jobid=" & reportmanager.JobID & " and Url like @url", connection)
            ' The list's root folder path limits matches to pages and files under that list.
            command.Parameters.AddWithValue("@url", list.RootFolder.ServerRelativeUrl & "%")
            connection.Open()
            Dim itemcount As Int16 = command.ExecuteScalar
            If itemcount > 0 Then
                For Each user As String In arrUsers
                    Try
                        command = New SqlClient.SqlCommand("Select max(recentDate) from ReportUsageHitsTables where jobid=" & reportmanager.JobID & " and userName = @user and Url like @url", connection)
                        command.Parameters.AddWithValue("@user", user)
                        command.Parameters.AddWithValue("@url", list.RootFolder.ServerRelativeUrl & "%")
                        Dim reader As SqlClient.SqlDataReader = command.ExecuteReader
                        Dim splrow As DataRow = dtUserActivities.NewRow
                        If reader.HasRows Then
                            While reader.Read
                                Try

                                    splrow("JobID") = reportmanager.JobID 'read
                                    ' The stored URL joins the web's URL with the root folder's
                                    ' web-relative URL, e.g. "/sites/hr" and "Shared Documents"
                                    ' give "/sites/hr/Shared Documents".
                                    splrow(2) = web.Url & "/" & list.RootFolder.Url 'Read
                                    splrow(3) = list.Title 'read
                                    splrow(4) = user ' Read
                                    splrow(5) = reader.GetDateTime(0) 'Read
                                    ' The scope label tells list rows apart from site and item
                                    ' rows written to the same table.
                                    splrow(6) = "List" 'Read
                                    dtUserActivities.Rows.Add(splrow)
                                    Try
                                        adpUserActivities.Update(dtUserActivities)
                                    Finally
                                        dtUserActivities.Rows.Clear()
                                    End Try
                                Catch ex As Exception
                                    reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetUserActivitiesForList()", "Reader", ex.Message)

                                End Try

                            End While
                        End If
                        reader.Close()
                    Catch ex As Exception
                        reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetUserActivitiesForList()", "user", ex.Message)

                    End Try
                Next
            End If
            connection.Close()
        Catch ex As Exception
            reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetUserActivitiesForList()", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Gets the data for each item Based on the useR activities with item as scope 
    ''' </summary>
    Public Sub GetUserActivitiesForListItems(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal item As Microsoft.SharePoint.SPListItem)
        Try
            Dim connection As SqlClient.SqlConnection = New SqlClient.SqlConnection(reportmanager.ConnectionString)
            ' The parent web's server-relative URL serves as the item path prefix.
            Dim listurl As String = item.ParentList.ParentWebUrl
            ' The root web reports "/", so it is emptied to avoid a double slash: "/" plus "Shared
            ' Documents/a.docx" yields "/Shared Documents/a.docx", not "//Shared
            ' Documents/a.docx".
            If listurl = "/" Then
                listurl = ""
            End If
            Dim itemUrl As String = listurl + "/" + item.Url
            Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand("select count(*) from ReportUsageHitsTables where jobid=" & reportmanager.JobID & " and Url like @url", connection)
            ' The trailing "%" also matches longer paths that begin with the item URL, such as
            ' query-string variants of the same page.
            command.Parameters.AddWithValue("@url", itemUrl & "%")
            connection.Open()
            Dim itemcount As Int16 = command.ExecuteScalar
            If itemcount > 0 Then

                For Each user As String In arrUsers
                    Try
                        command = New SqlClient.SqlCommand("Select max(recentDate) from ReportUsageHitsTables where jobid=" & reportmanager.JobID & " and userName = @user and Url like @url", connection)
                        command.Parameters.AddWithValue("@user", user)
                        command.Parameters.AddWithValue("@url", itemUrl & "%")
                        Dim reader As SqlClient.SqlDataReader = command.ExecuteReader
                        Dim spItemrow As DataRow = dtUserActivities.NewRow
                        If reader.HasRows Then
                            While reader.Read
                                Try

                                    spItemrow("JobID") = reportmanager.JobID 'read
                                    ' The stored URL is built from the web's URL rather than the
                                    ' server-relative prefix used in the query, matching the form
                                    ' of the site and list rows.
                                    spItemrow(2) = web.Url & "/" & item.Url 'Read
                                    spItemrow(3) = item.Name 'Read
                                    spItemrow(4) = user ' Read
                                    spItemrow(5) = reader.GetDateTime(0) 'Read
                                    spItemrow(6) = "List Item" 'Read
                                    dtUserActivities.Rows.Add(spItemrow)
                                    Try
                                        adpUserActivities.Update(dtUserActivities)
                                    Finally
                                        dtUserActivities.Rows.Clear()
                                    End Try
                                Catch ex As Exception
                                    reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetUserActivitiesForListItems()", "Reader", ex.Message)

                                End Try

                            End While
                        End If
                        reader.Close()
                    Catch ex As Exception
                        reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetUserActivitiesForListItems()", "User", ex.Message)

                    End Try
                Next
            End If
            connection.Close()
        Catch ex As Exception
            reportmanager._reportLogWriter.WriteToLog(reportmanager.JobID.ToString(), reportmanager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("UserActivitiesDataCollector", "GetUserActivitiesForListItems()", ex.Message)

        End Try
    End Sub


End Class
