' Produces the site hits summary report. For each site in scope, it totals usage hits from the
' per-job table ReportUsageSiteHitsTable followed by JobID, inserts one row into
' ReportSiteHitsSummary, and deletes the usage rows it has counted. The constructor prepares an
' insert-only adapter on the summary table. CollectReportData picks the sites by the manager's
' Scope: 3 reads URLs from ReportListOfURL, 2 uses the list given to the constructor, and 1 uses
' the web passed in. It reports progress through ProcessUpdater before each site.
' WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog queries, deletes and inserts for one web.
' Cancellation is checked before each site and each row, and failures are logged without stopping
' the job.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration.Health
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient


''' <summary>
''' Generates Site Hits Summary Report
''' </summary>
Public Class SiteHitsSummaryDataCollector
    Implements ICollectReport

    Private _reportManager As IReportManager
    Dim SHSDT As New DataTable
    Dim sqladp As New SqlDataAdapter
    ''' <summary>
    ''' Opened in CollectReportData for the scope 3 count and URL queries; the per-site writer opens
    ''' its own connection.
    ''' </summary>
    Dim sqlconn As SqlConnection
    ''' <summary>
    ''' Site collection URLs processed when Scope is 2.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)
    ''' <summary>
    ''' Number of sites started in the current CollectReportData run, passed to ProcessUpdater as
    ''' progress.
    ''' </summary>
    Private TotalItemCount As Integer = 0

    ''' <summary>
    ''' Initializes an instance for SiteHitsSummaryDataCollector
    ''' </summary>
    Sub New(ByVal manager As IReportManager, ByVal list As List(Of String))
        _reportManager = manager
        _reportManager.Category = "Site"
        sqlconn = New SqlConnection(_reportManager.ConnectionString)
        SHSDT = New DataTable
        sqladp = New SqlDataAdapter("Select * from ReportSiteHitsSummary", _reportManager.ConnectionString)
        Dim ac_scb = New SqlCommandBuilder(sqladp)
        sqladp.InsertCommand = ac_scb.GetInsertCommand()
        ' Any rows loaded here are removed by the first Rows.Clear and are never re-sent, because
        ' Update only inserts added rows.
        sqladp.Fill(SHSDT)
        ' The caller's list is kept by reference, so the in-place Reverse in scope 2 also reorders
        ' the caller's list.
        ListOfUrlToCalculateData = list
    End Sub

    ''' <summary>
    ''' Generates Report for SiteHitsSummaryDataCollector
    ''' </summary>
    ''' <param name="web">SPWeb Object</param>
    ''' <param name="list">SPList Object. Can be null</param>
    ''' <param name="listItem">SPListItem Object. Can be null</param>
    ''' <param name="webApplication">SPWebApplication Object. Can be null</param>
    Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try


            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If
            ' Reset so that progress starts again at 1 on each run.
            Me.TotalItemCount = 0
            sqlconn = New SqlConnection(_reportManager.ConnectionString)
            sqlconn.Open()
            If _reportManager.Scope = 3 Then
                Try
                    Dim countofsitecollection As Integer
                    ' Counts the non-null ttotal values in this job's usage table. If there are
                    ' none, no site is opened and no row is written.
                    Using sqlCommand As SqlCommand = New SqlCommand("select count([ttotal]) from ReportUsageSiteHitsTable" & _reportManager.JobID, sqlconn)
                        countofsitecollection = sqlCommand.ExecuteScalar()
                    End Using
                    If (countofsitecollection > 0) Then
                        'Code to Get all the dB entries list  
                        Using sqlScalarSiteCount As SqlCommand = New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", sqlconn)
                            ' Progress denominator; it counts the same distinct URL, id,
                            ' AbsoluteUrl rows that the reader below returns.
                            _reportManager.TotalSiteCount = sqlScalarSiteCount.ExecuteScalar()
                        End Using

                        ' With URLs sorted in descending order, a child path such as /sites/a/b is
                        ' processed before /sites/a. Because each web deletes the usage rows under
                        ' its prefix, a parent then totals only the hits that no child site has
                        ' already taken.
                        Using collSiteCommand As SqlCommand = New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by URL desc", sqlconn)
                            Using sitercollSQLDataReader As SqlDataReader = collSiteCommand.ExecuteReader()
                                While sitercollSQLDataReader.Read()
                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        ' Exit Sub still disposes the reader and both commands
                                        ' through their Using blocks.
                                        Exit Sub
                                    End If
                                    'Code to Read sitecollection SqlDataReader 

                                    Dim siteCollection As String = String.Empty
                                    Me.TotalItemCount += 1
                                    Try
                                        ' Column 2 is AbsoluteUrl. A failure for one site is
                                        ' logged, and the loop moves on to the next row.
                                        siteCollection = sitercollSQLDataReader.GetString(2)
                                        Using site As New SPSite(siteCollection), rootweb As SPWeb = site.OpenWeb()
                                            _reportManager.ProcessUpdater(rootweb.Title, "", "", _reportManager.TotalSiteCount, Me.TotalItemCount, 0, 0, _reportManager.JobID)
                                            WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog(rootweb)
                                        End Using
                                    Catch ex As Exception
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryDataCollector", "CollectReportData", New String() {"Processing usage page hits for every web", siteCollection, ex.Message})
                                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                                    End Try
                                End While
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryDataCollector", "CollectReportData", New String() {"Scope 1", ex.Message})
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                End Try

            ElseIf _reportManager.Scope = 2 Then
                Try
                    ' Reversing puts the last URLs first. If the list is in ascending URL order,
                    ' this gives the same child-before-parent order as the descending query in
                    ' scope 3.
                    ListOfUrlToCalculateData.Reverse()
                    For Each siteCollectionlink In ListOfUrlToCalculateData
                        Me.TotalItemCount += 1
                        Try
                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                Exit Sub
                            End If
                            Using site As New SPSite(siteCollectionlink), rootweb As SPWeb = site.OpenWeb()
                                ' In this scope, progress is measured against the number of URLs
                                ' in the list.
                                _reportManager.ProcessUpdater(rootweb.Title, "", "", ListOfUrlToCalculateData.Count, Me.TotalItemCount, 0, 0, _reportManager.JobID)
                                WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog(rootweb)
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryDataCollector", "CollectReportData", New String() {"Scope 2 loop", ex.Message})
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryDataCollector", "CollectReportData", New String() {"Scope 2", ex.Message})
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                End Try

            ElseIf _reportManager.Scope = 1 Then
                ' A single web is reported as 1 of 1. Scope values other than 1, 2 and 3 write
                ' nothing.
                _reportManager.ProcessUpdater(web.Title, "", "", 1, 1, 0, 0, _reportManager.JobID)
                WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog(web)
            End If
            ' Reached only when no cancellation exit happened above.
            sqlconn.Close()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Write Site Hits Summary Info Into DB Based on IIS Log
    ''' </summary>
    ''' <param name="rootWeb">SPWeb Object</param>
    Private Sub WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog(ByVal rootWeb As SPWeb)
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If
            If Not rootWeb Is Nothing Then
                'Code to Check for URL format
                If CommonFunctions.IsValidURL(rootWeb.Url) Then
                    Dim objCommand As SqlCommandBuilder = New SqlCommandBuilder
                    Dim dTable As DataTable = New DataTable
                    Dim sqladpter As SqlDataAdapter = New SqlDataAdapter

                    Try
                        Using conn As SqlConnection = New SqlConnection(_reportManager.ConnectionString)
                            ' The server-relative URL is matched as a LIKE prefix, so /sites/a
                            ' also matches rows for /sites/a/b and /sites/ab.
                            Dim webUrl As String = rootWeb.ServerRelativeUrl
                            conn.Open()

                            ' Returns one row. Total Hits sums ttotal over the prefix, Most Recent
                            ' Day is the latest rdate, and Most Recent Day Hits sums rdayhits only
                            ' for rows on that date. For example, rows with (earlier date, 10, 3)
                            ' and (later date, 4, 2) give 14, the later date and 2. With no
                            ' matching rows, all three values are NULL.
                            Using commandhts As SqlCommand = New SqlCommand("Select  sum([ttotal]) as [Total Hits], max([rdate]) as [Most Recent Day], (select sum([rdayhits]) FROM [ReportUsageSiteHitsTable" & _reportManager.JobID & "] where rdate = (select MAX(rdate )from [ReportUsageSiteHitsTable" & _reportManager.JobID & "] where URL like @webUrl + '%'  ) and URL like @webUrl + '%')as [Most Recent Day Hits]  from ReportUsageSiteHitsTable" & _reportManager.JobID & " where URL like @webUrl + '%' ", conn)
                                commandhts.Parameters.AddWithValue("@webUrl", webUrl)
                                sqladpter = New SqlDataAdapter(commandhts)
                                objCommand = New SqlCommandBuilder(sqladpter)
                                sqladpter.Fill(dTable)
                            End Using

                            ' The totals must be read before these deletes. Removing this job's
                            ' rows under the prefix from both tables stops a later, shorter prefix
                            ' from counting them again.
                            Using cmdDelete1 As SqlCommand = New SqlCommand("Delete from ReportUsageHitsTables  where jobId = " & _reportManager.JobID & " and url like @webUrl + '%'  ", conn)
                                cmdDelete1.Parameters.AddWithValue("@webUrl", webUrl)
                                cmdDelete1.ExecuteNonQuery()
                            End Using

                            Using cmdDelete2 As SqlCommand = New SqlCommand("Delete from ReportUsageSiteHitsTable" & _reportManager.JobID & "  where url like @webUrl + '%'  ", conn)
                                cmdDelete2.Parameters.AddWithValue("@webUrl", webUrl)
                                cmdDelete2.ExecuteNonQuery()
                            End Using

                        End Using
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryDataCollector", "WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog()", New String() {"IISBased", ex.Message & vbTab & rootWeb.Url})
                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
                    End Try

                    sqladpter = Nothing

                    ' If the query failed, dTable is still the empty table created above, so the
                    ' loop below writes nothing.
                    If dTable Is Nothing Then
                        Exit Sub
                    End If
                    Dim dr As DataRow
                    Dim rowColl As DataRowCollection = dTable.Rows
                    If Not SHSDT Is Nothing Then

                        ' The aggregate query has no GROUP BY, so it returns one row and each web
                        ' gets one summary row.
                        For Each dr In rowColl
                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                Exit Sub
                            End If
                            Dim sRow As DataRow
                            sRow = SHSDT.NewRow()
                            sRow("Web_URL") = rootWeb.Url
                            sRow("Web_Title") = rootWeb.Title
                            sRow("JobID") = _reportManager.JobID
                            ' A NULL total means that no usage rows matched. Hits are then stored
                            ' as 0 and Recent_Day keeps its default.
                            If dr((0)) IsNot DBNull.Value Then
                                sRow("Total_Hits") = dr((0))
                                sRow("Recent_Day") = dr((1))
                                sRow("Recent_Day_Hits") = dr((2))
                            Else
                                sRow("Total_Hits") = 0
                                sRow("Recent_Day_Hits") = 0
                            End If
                            SHSDT.Rows.Add(sRow)
                            If Not sRow Is Nothing Then
                                sRow = Nothing
                            End If
                            ' Inserts the one new row, then clears the table so that each web is
                            ' written on its own.
                            sqladp.Update(SHSDT)
                            SHSDT.Rows.Clear()
                        Next

                    End If
                    If Not rowColl Is Nothing = True Then
                        rowColl = Nothing
                    End If

                    If dTable Is Nothing = False Then
                        dTable = Nothing
                    End If
                End If
            End If
            ' The web is disposed here once it has been used, including when the URL check skipped
            ' it.
            rootWeb.Dispose()
        Catch ex As Exception
            ' Clearing on failure keeps an unsent row from being inserted with the next web's
            ' Update.
            SHSDT.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryDataCollector", "WriteSiteHitsSummaryInfoIntoDBBasedOnIISLog()", New String() {ex.Message, rootWeb.Url})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub

End Class
