' Writes per-web usage rows into ReportSiteUsageSummary from hit data already held in a
' job-specific table named ReportUsageSiteHitsTable followed by the job ID. CollectReportData
' picks the webs by the report manager's Scope: 3 reads them from ReportListOfURL, 2 walks the URL
' list given to the constructor, and 1 uses the web passed in. Each web goes through
' WriteSiteUsageInfoIntoDBBasedOnIISLog. That method reads the hit rows whose URL starts with the
' web's server-relative URL and deletes them. It then inserts one summary row per hit row, or a
' single zeroed row when there are none. The recursive GetSubWebsCount supplies the sub-web
' figure, and the loops over webs, over sub-webs and the insert loop all check the job's cancel
' flag.
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports System.Web
Imports System.Text
Imports System.Runtime.InteropServices
Public Class SiteUsageSummaryDataCollector
    Implements ICollectReport

    Dim _reportManager As IReportManager
    Dim objSiteUsageSummaryData As New DataTable
    Dim objSiteUsageSummaryDataAdapter As New SqlDataAdapter
    ''' <summary>
    ''' SqlConn1 is opened and closed only by the scope 3 branch, around its reads of ReportUrlLists
    ''' and the hit count.
    ''' </summary>
    Dim SqlConn1 As SqlConnection

    ''' <summary>
    ''' Holds the caller's list by reference, not a copy.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)

    Public Sub New(ByVal manager As IReportManager, ByVal list As List(Of String))
        _reportManager = manager
        _reportManager.Category = "Site"
        SqlConn1 = New SqlConnection(_reportManager.ConnectionString)
        objSiteUsageSummaryData = New DataTable
        ' Fill supplies the column schema that both the named and the positional row columns below
        ' depend on. The command builder derives the INSERT from SELECT *, and that is the only
        ' command Update needs because rows are only added.
        objSiteUsageSummaryDataAdapter = New SqlDataAdapter("Select * from " & "ReportSiteUsageSummary", _reportManager.ConnectionString)
        Dim sqlCmdObj As New SqlCommandBuilder(objSiteUsageSummaryDataAdapter)
        objSiteUsageSummaryDataAdapter.InsertCommand = sqlCmdObj.GetInsertCommand
        objSiteUsageSummaryDataAdapter.Fill(objSiteUsageSummaryData)
        ListOfUrlToCalculateData = list
    End Sub
    ''' <summary>
    ''' Collects the distinct user names seen in hit rows, compared case-insensitively. It is never
    ''' cleared, so it grows across every web this instance processes.
    ''' </summary>
    Dim columndistinctValues As New List(Of String)
    ''' <summary>
    ''' Progress counter passed to ProcessUpdater. It is reset to 0 at the start of every
    ''' CollectReportData call.
    ''' </summary>
    Dim webCount As Integer = 0
    ''' <summary>
    ''' Scope values other than 1, 2 and 3 do nothing. Scope 1 works on web directly, while scopes 2
    ''' and 3 open their own webs by URL and use web only for logging.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements Reporting.ICollectReport.CollectReportData
        Try
            If (_reportManager.IsCancelRequested(_reportManager.JobID)) Then Exit Sub
            webCount = 0
            If _reportManager.Scope = 3 Then
                Try
                    SqlConn1.Open()

                    Dim totalTimeZoneSiteHitCount As Integer
                    ' The job ID is concatenated into the table name because a table name cannot
                    ' be passed as a parameter. A count of 0 skips the whole scope and leaves
                    ' TotalSiteCount untouched.
                    Using Cmd2 As New SqlCommand("select count([URL]) from ReportUsageSiteHitsTable" & _reportManager.JobID & "", SqlConn1)
                        totalTimeZoneSiteHitCount = Cmd2.ExecuteScalar()
                    End Using

                    If totalTimeZoneSiteHitCount > 0 Then

                        ' The distinct subquery matches the distinct reader below. TotalSiteCount
                        ' therefore equals the number of rows the loop visits, and ProcessUpdater
                        ' reports webCount out of that total.
                        Using Cmd1 As New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", SqlConn1)
                            _reportManager.TotalSiteCount = Cmd1.ExecuteScalar()
                        End Using

                        ' Suppose the URL column holds paths such as /sites/a and /sites/a/b.
                        ' Descending order puts /sites/a/b first, so the child's hit rows are read
                        ' and deleted first, and the parent's later LIKE '/sites/a%' query no
                        ' longer counts them.
                        Using cmd4 As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by URL desc", SqlConn1)

                            Using reader As SqlDataReader = cmd4.ExecuteReader()
                                While reader.Read()
                                    Dim url As String = String.Empty
                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        Return
                                    End If
                                    Try
                                        ' Column 2 is AbsoluteUrl, the full URL that SPSite needs.
                                        ' A failure for one URL is logged and the loop moves on to
                                        ' the next row.
                                        url = reader.GetString(2)
                                        webCount += 1
                                        Using oSPSite As New SPSite(url)
                                            Using oSPWeb As SPWeb = oSPSite.OpenWeb()
                                                _reportManager.ProcessUpdater(oSPWeb.Title, "", "", _reportManager.TotalSiteCount, webCount, 0, 0, _reportManager.JobID)
                                                WriteSiteUsageInfoIntoDBBasedOnIISLog(oSPWeb)
                                            End Using
                                        End Using
                                    Catch ex As Exception

                                        _reportManager._reportLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData", {"Processing usage page hits for every web", url, ex.Message})
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData", {"Processing usage page hits for every web", url, ex.Message})
                                    End Try
                                End While
                            End Using
                        End Using
                    End If
                    SqlConn1.Close()
                Catch ex As Exception
                    _reportManager._reportLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData", {"Scope 1", ex.Message})
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData", {"Scope 1", ex.Message})
                End Try

            ElseIf _reportManager.Scope = 2 Then
                Try

                    ' Reverse works in place on the list object the constructor received, so the
                    ' caller's list is reordered too and a second call walks it in the opposite
                    ' order.
                    ListOfUrlToCalculateData.Reverse()

                    For Each ListUrl As String In ListOfUrlToCalculateData
                        Try
                            webCount += 1
                            If (_reportManager.IsCancelRequested(_reportManager.JobID)) Then Exit Sub
                            Using oSPSite As New SPSite(ListUrl)
                                Using oSPWeb As SPWeb = oSPSite.OpenWeb()
                                    ' Progress is reported against the list's count, so the third
                                    ' of five URLs reports 3 of 5.
                                    _reportManager.ProcessUpdater(oSPWeb.Title, "", "", ListOfUrlToCalculateData.Count, webCount, 0, 0, _reportManager.JobID)
                                    WriteSiteUsageInfoIntoDBBasedOnIISLog(oSPWeb)
                                End Using
                            End Using
                        Catch ex As Exception
                            _reportManager._reportLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData", {"Scope 2 loop", ListUrl, ex.Message})
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData", {"Scope 2 loop", ListUrl, ex.Message})
                        End Try
                    Next
                Catch ex As Exception
                    _reportManager._reportLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData", {"Scope 2", ex.Message})
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData", {"Scope 2", ex.Message})
                End Try

            ElseIf _reportManager.Scope = 1 Then
                ' A single web reports its progress as 1 of 1.
                _reportManager.ProcessUpdater(web.Title, "", "", 1, 1, 0, 0, _reportManager.JobID)
                WriteSiteUsageInfoIntoDBBasedOnIISLog(web)
            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData", {web.Url, ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "CollectReportData()", {web.Url, ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Reads, deletes and then summarises the hit rows for one web, then disposes oSPWeb. This
    ''' includes the web a scope 1 caller passed in, so the caller must not use it afterwards. If
    ''' the read fails, Dtable stays empty and the web gets the zeroed row. If a delete fails after
    ''' the read, the rows already read are still summarised.
    ''' </summary>
    Private Sub WriteSiteUsageInfoIntoDBBasedOnIISLog(ByVal oSPWeb As SPWeb)
        Try

            Dim count1 As Integer = 0
            Dim pageHitCount As Integer = 0
            If oSPWeb Is Nothing Then Exit Sub
            Dim commonfunctionsObj As New CommonFunctions()
            If CommonFunctions.IsValidURL(oSPWeb.Url) = True Then

                Dim dataSource As DataRowCollection = Nothing
                Dim Dtable As New DataTable
                Try
                    Using Con As New SqlConnection(_reportManager.ConnectionString)
                        Con.Open()
                        Dim WebUrl As String = oSPWeb.ServerRelativeUrl

                        ' The hit columns come back in a fixed order: 0 user, 1 total hits, 2 most
                        ' recent day, 3 that day's hits, 4 total page views. The loops below read
                        ' them by index. The trailing % makes LIKE a prefix match, so /sites/a
                        ' also matches /sites/a/b and /sites/ab.
                        Using cm As New SqlCommand("Select [UserName] as [User], [ttotal] as [Total Hits], [rdate] as [Most Recent Day], [rdayhits] as [Most Recent Day Hits], [GetMethodCount] as [Total Page Views] from ReportUsageSiteHitsTable" & _reportManager.JobID & " where URL like @webUrl ", Con)
                            cm.Parameters.AddWithValue("@webUrl", WebUrl & "%")
                            Using sda As New SqlDataAdapter(cm)
                                sda.Fill(Dtable)
                            End Using
                        End Using

                        ' Deleting this web's rows from both hit tables after reading them means a
                        ' web processed later, whose URL is a prefix of this one, does not count
                        ' them again.
                        Using cm As New SqlCommand("Delete from ReportUsageHitsTables where jobId = " & _reportManager.JobID & " and url like @webUrl  ", Con)
                            cm.Parameters.AddWithValue("@webUrl", WebUrl & "%")
                            cm.ExecuteNonQuery()
                        End Using

                        Using cm As New SqlCommand("Delete from ReportUsageSiteHitsTable" & _reportManager.JobID & " where url like @webUrl  ", Con)
                            cm.Parameters.AddWithValue("@webUrl", WebUrl & "%")
                            cm.ExecuteNonQuery()
                        End Using


                        Con.Close()
                    End Using
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", {"IISBased", ex.Message & vbTab & oSPWeb.Url})
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {"", ex.Message})
                End Try
                ' First pass: sums column 1 into hits and column 4 into pageHitCount across all
                ' rows, skipping empty cells, since DBNull converts to an empty string. Rows with
                ' 10 and 5 total hits give hits = 15. A non-numeric value makes Integer.Parse
                ' throw into the outer catch, and no row is written for the web.
                If Dtable IsNot Nothing AndAlso Dtable.Rows.Count > 0 Then
                    dataSource = Dtable.Rows
                    Dim hits As Integer = 0
                    For Each dr As DataRow In dataSource
                        If (dr IsNot Nothing) Then
                            For i As Integer = 0 To Dtable.Columns.Count - 1
                                If dr(i).ToString() <> "" Then
                                    If (i = 1) Then
                                        hits = hits + Integer.Parse(dr(i).ToString())
                                    End If
                                    If (i = 4) Then
                                        pageHitCount = pageHitCount + Integer.Parse(dr(i).ToString())
                                    End If
                                End If
                            Next
                        End If
                    Next
                    ' Second pass: writes one summary row per hit row. Each row repeats the
                    ' web-level figures and the totals, then adds that hit row's user and hit
                    ' count. Each row is inserted and the table cleared before the next one, so a
                    ' cancel partway through keeps the rows already written.
                    For Each dr As DataRow In dataSource
                        If (_reportManager.IsCancelRequested(_reportManager.JobID)) Then Exit Sub
                        Dim tableRow As DataRow = Nothing
                        count1 += 1
                        Try
                            If (dr IsNot Nothing) Then
                                tableRow = objSiteUsageSummaryData.NewRow()
                                tableRow("web_URL") = oSPWeb.Url
                                tableRow("web_Title") = oSPWeb.Title

                                ' The helper counts the web itself, so one is subtracted. A web
                                ' with two sub-webs, one of which holds a further sub-web, counts
                                ' 4 and stores 3.
                                Dim SubWebsCount As Long
                                GetSubWebsCount(oSPWeb, SubWebsCount)
                                If SubWebsCount > 0 Then SubWebsCount = SubWebsCount - 1
                                tableRow("Number_of_sub_webs") = SubWebsCount

                                tableRow("Number_of_lists") = oSPWeb.Lists.Count

                                ' Sums ItemCount over this web's own lists only, not over its
                                ' sub-webs' lists.
                                Dim listItemscount As Double = 0
                                For Each splist As SPList In oSPWeb.Lists
                                    listItemscount += splist.ItemCount
                                Next
                                tableRow("Number_of_lists_items") = listItemscount
                                tableRow("JobID") = _reportManager.JobID
                                listItemscount = 0
                                SubWebsCount = 0

                                Dim spsite As New SPSite(oSPWeb.Url)

                                Dim out_KB = New Decimal()
                                ' A positive size is rounded to two decimals and stored as a
                                ' Double, so 52.348 becomes 52.35. Otherwise Storage gets 0. The
                                ' zero-hit branch below does the same.
                                out_KB = commonfunctionsObj.GetWebSizeFromContentDatabase(oSPWeb, False)

                                Dim out_KB_Double As Double
                                If out_KB > 0 Then
                                    Dim fractional_Part As Decimal = out_KB
                                    If fractional_Part > 0 Then
                                        fractional_Part = Decimal.Round(fractional_Part, 2)
                                    End If
                                    out_KB_Double = Convert.ToDouble(fractional_Part)
                                End If
                                Dim webSize = spsite.Usage
                                spsite.Dispose()
                                tableRow("Storage") = out_KB_Double
                                out_KB = New Decimal()
                                tableRow("Total_Page_Views") = pageHitCount
                                tableRow("Created_Date") = oSPWeb.Created.Date
                                tableRow("Modified_Date") = oSPWeb.LastItemModifiedDate.Date


                                ' Copies only hit columns 0 and 1, the user and that user's total
                                ' hits, into row ordinals 10 and 11, and stops at column 2. This
                                ' depends on the summary table's column order. The zero-hit branch
                                ' sets User and User_Hits by name instead.
                                For i As Integer = 0 To Dtable.Columns.Count - 1
                                    If (i = 2) Then
                                        Exit For
                                    Else
                                        If (i = 0) Then
                                            If Not columndistinctValues.Exists(Function(s) String.Equals(s, dr(i).ToString(), StringComparison.InvariantCultureIgnoreCase)) Then
                                                columndistinctValues.Add(dr(i).ToString())
                                            End If
                                        End If
                                        If dr(i).ToString() <> "" Then
                                            tableRow(10 + i) = dr(i).ToString()
                                        Else
                                            tableRow(10 + i) = ""
                                        End If

                                    End If
                                Next
                                ' Number_of_visited_users is the number of hit rows read for the
                                ' prefix, and Total_Hits is the sum over all of them. Both values
                                ' are the same on every row written for this web.
                                tableRow("Number_of_visited_users") = Dtable.Rows.Count
                                tableRow("Total_Hits") = hits
                            End If
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", {"Data", ex.Message & vbTab & oSPWeb.Url})
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {"", ex.Message})
                        End Try
                        objSiteUsageSummaryData.Rows.Add(tableRow)
                        tableRow = Nothing
                        objSiteUsageSummaryDataAdapter.Update(objSiteUsageSummaryData)
                        objSiteUsageSummaryData.Rows.Clear()
                    Next
                End If

                ' When there are no hit rows, or the read failed, a single row is written with
                ' zero usage figures and an empty User, so the web still appears in the report.
                If (Dtable Is Nothing OrElse Dtable.Rows.Count = 0) Then
                    Dim tableRow As DataRow = Nothing
                    tableRow = objSiteUsageSummaryData.NewRow()
                    tableRow("web_URL") = oSPWeb.Url
                    tableRow("web_Title") = oSPWeb.Title

                    Dim SubWebsCount As Long
                    GetSubWebsCount(oSPWeb, SubWebsCount)
                    If SubWebsCount > 0 Then SubWebsCount = SubWebsCount - 1
                    tableRow("Number_of_sub_webs") = SubWebsCount

                    tableRow("Number_of_lists") = oSPWeb.Lists.Count

                    Dim listItemscount As Double = 0
                    For Each splist As SPList In oSPWeb.Lists
                        listItemscount += splist.ItemCount
                    Next
                    tableRow("Number_of_lists_items") = listItemscount
                    listItemscount = 0
                    SubWebsCount = 0

                    Dim spsite As New SPSite(oSPWeb.Url)
                    Dim out_KB = New Decimal()
                    out_KB = commonfunctionsObj.GetWebSizeFromContentDatabase(oSPWeb, False)

                    Dim out_KB_Double As Double
                    If out_KB > 0 Then
                        Dim fractional_Part As Decimal = out_KB
                        If fractional_Part > 0 Then
                            fractional_Part = Decimal.Round(fractional_Part, 2)
                        End If
                        out_KB_Double = Convert.ToDouble(fractional_Part)
                    End If
                    Dim webSize = spsite.Usage
                    spsite.Dispose()
                    tableRow("Storage") = out_KB_Double
                    out_KB = New Decimal()
                    tableRow("Total_Page_Views") = pageHitCount
                    tableRow("Created_Date") = oSPWeb.Created.Date
                    tableRow("Modified_Date") = oSPWeb.LastItemModifiedDate.Date
                    tableRow("Number_of_visited_users") = 0
                    tableRow("Total_Hits") = 0
                    tableRow("User") = ""
                    tableRow("User_Hits") = 0

                    tableRow("JobID") = _reportManager.JobID
                    objSiteUsageSummaryData.Rows.Add(tableRow)
                    tableRow = Nothing
                    objSiteUsageSummaryDataAdapter.Update(objSiteUsageSummaryData)
                    objSiteUsageSummaryData.Rows.Clear()
                End If
                dataSource = Nothing
                Dtable = Nothing
            End If
            ' This also runs when IsValidURL rejects the URL, so the web is disposed even when no
            ' row is written. A full garbage collection is then forced after every web.
            oSPWeb.Dispose()
            GC.Collect()
        Catch ex As Exception
            ' Clears any row left in the table by a failed Update, so a later call does not insert
            ' it.
            objSiteUsageSummaryData.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", {ex.Message & vbTab & oSPWeb.Url})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {"", ex.Message})
        End Try
    End Sub
    ''' <summary>
    ''' Recursively adds one for web and one for each descendant, so the result includes the web
    ''' itself. count is ByRef and adds to the caller's value, so callers start it at 0. Each
    ''' sub-web is disposed once its subtree is counted. On cancel or an exception the method stops
    ''' and keeps the partial count.
    ''' </summary>
    Public Sub GetSubWebsCount(ByVal web As SPWeb, ByRef count As Long)
        Try
            count = count + 1
            For Each SubWeb As SPWeb In web.Webs
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                    SubWeb.Dispose()
                    Exit Sub
                End If
                GetSubWebsCount(SubWeb, count)
                If SubWeb IsNot Nothing Then
                    SubWeb.Close()
                    SubWeb.Dispose()
                    SubWeb = Nothing
                End If
            Next

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteUsageSummaryDataCollector", "GetSubWebsCount()", {web.Url, ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {"", ex.Message})
        End Try
    End Sub

End Class
