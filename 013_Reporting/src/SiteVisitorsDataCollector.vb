' Collects per-user visit figures for SharePoint webs and inserts them into the ReportSiteVisitors
' table. CollectReportData chooses the webs from the report manager's scope: every URL in
' ReportListOfURL, the caller's URL list in reverse, or the single web passed in. For each web,
' LogUsageHitsGoupdBySite groups the job's hit rows under the web's server-relative path by user
' and deletes those rows from both work tables. It then passes the grouped rows to
' WriteSiteHitsDetailsIntoDBFromWorkTable, which stages them in the shared _dt and inserts them
' through the adapter _da that the constructor prepares. The job's cancel flag is checked before
' each web and again before each web's query.
Imports System.Data
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint


Public Class SiteVisitorsDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Supplies the connection string, job id, scope, cancel check, progress updater and report log
    ''' writer used by every method here.
    ''' </summary>
    Dim _ReportManager As IReportManager
    ''' <summary>
    ''' Staging buffer with the ReportSiteVisitors schema; rows are added, sent with _da.Update and
    ''' cleared, so each Update only carries the rows just added.
    ''' </summary>
    Dim _dt As Data.DataTable = New DataTable
    ''' <summary>
    ''' Its insert command is generated in the constructor, and all writes to ReportSiteVisitors go
    ''' through it.
    ''' </summary>
    Private _da As New SqlDataAdapter
    ''' <summary>
    ''' Opened for the All-scope reader, and reassigned to a new connection by
    ''' LogUsageHitsGoupdBySite for each web.
    ''' </summary>
    Private SPConn As SqlConnection
    ''' <summary>
    ''' Used only in the ListOfWebs scope; the constructor replaces it with the caller's list
    ''' object, so the in-place Reverse also reorders the caller's list.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)
    'variable to count total number of webs processed in site scope
    Dim intWebsCount As Integer = 0

    ''' <summary>
    ''' Sets the report category to "Site" and prepares the adapter and table that every later
    ''' insert relies on.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager, ByVal list As List(Of String))
        Me._ReportManager = manager
        '' since we are adding Category as "Site"
        Me._ReportManager.Category = "Site"
        ''setup sync connection
        SPConn = New SqlConnection(Me._ReportManager.ConnectionString)

        ''create report table to add data
        _dt = New Data.DataTable()
        ' Fill loads the schema and also the existing rows of ReportSiteVisitors; those rows stay
        ' Unchanged, so Update sends no commands for them, and the first Rows.Clear in the writer
        ' drops them.
        _da = New SqlDataAdapter("Select * from ReportSiteVisitors", Me._ReportManager.ConnectionString)
        Dim cmb As SqlCommandBuilder = New SqlCommandBuilder(_da)
        ' The insert command is generated from the column list of the select statement.
        _da.InsertCommand = cmb.GetInsertCommand
        _da.Fill(_dt)

        Me.ListOfUrlToCalculateData = list

    End Sub

    ''' <summary>
    ''' Collecting all required data to represent in Reports.
    ''' </summary>
    ''' <param name="web">SPWeb</param>
    ''' <param name="list">SPlist</param>
    ''' <param name="listItem">SPListItem</param>
    ''' <param name="webApplication">SPWebApplication</param>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        ' Any failure outside the inner handlers is logged here, with the passed web's URL as
        ' context.
        Try
            ' A cancelled job does no work at all.
            If Me._ReportManager.IsCancelRequested(Me._ReportManager.JobID) Then
                Exit Sub
            Else

                ' Reset so progress numbering starts at 1 on each call.
                intWebsCount = 0
                If Me._ReportManager.Scope = ReportScope.All Then
                    Try


                        SPConn.Open()
                        Dim intCount As Integer
                        ' Table name is the job-specific hit table; if it holds no non-null URL,
                        ' the All scope does nothing.
                        Using US As New SqlCommand("select count([URL]) from ReportUsageSiteHitsTable" & Me._ReportManager.JobID & "", SPConn)
                            intCount = CInt(US.ExecuteScalar)
                        End Using

                        If (intCount) > 0 Then
                            ' Counts the same distinct (URL, id, AbsoluteUrl) triples that the
                            ' reader below returns, so the progress total matches the number of
                            ' loop passes.
                            Using UL = New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", SPConn)
                                Me._ReportManager.TotalSiteCount = CInt(UL.ExecuteScalar)
                            End Using
                            ' Descending URL order matters because each web's hits are deleted
                            ' once counted: if URL holds paths, /sites/a/sub sorts before /sites/a
                            ' and claims its own rows first.
                            Using ULUrl As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by URL desc", SPConn)
                                Using urlList As SqlDataReader = ULUrl.ExecuteReader()
                                    Do While (urlList.Read())
                                        ' Cancel is checked once per URL row; Exit Sub leaves the
                                        ' Using blocks, which close the reader and the command.
                                        If Me._ReportManager.IsCancelRequested(Me._ReportManager.JobID) Then
                                            Exit Sub
                                        Else
                                            Dim SiteURl As String = String.Empty
                                            ' Incremented before the try, so a web that fails
                                            ' still uses up a number; if the third web fails, the
                                            ' next one reports 4.
                                            intWebsCount += 1
                                            Try
                                                ' Column 2 is AbsoluteUrl in the select order, and
                                                ' it is the value used to open the site.
                                                SiteURl = urlList.GetString(2)
                                                Using _site As New SPSite(SiteURl), _web As SPWeb = _site.OpenWeb()
                                                    Me._ReportManager.ProcessUpdater(_web.Title, "", "", Me._ReportManager.TotalSiteCount, intWebsCount, 0, 0, Me._ReportManager.JobID)
                                                    LogUsageHitsGoupdBySite(_web)
                                                End Using
                                            Catch ex As Exception
                                                ' A failing web is logged and the loop moves on to
                                                ' the next URL.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsDataCollector", "CollectReportData", "Processing usage page hits for every web", SiteURl, ex.Message)
                                                Me._ReportManager._reportLogWriter.WriteToLog(Me._ReportManager.JobID.ToString(), Me._ReportManager.Url, String.Empty, ex.Message)
                                            End Try

                                        End If
                                    Loop
                                End Using
                            End Using
                        End If
                        SPConn.Close()
                    Catch er As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsDataCollector", "CollectReportData", "Scope 1", er.Message)
                        Me._ReportManager._reportLogWriter.WriteToLog(Me._ReportManager.JobID.ToString(), Me._ReportManager.Url, String.Empty, er.Message)
                    End Try

                ElseIf Me._ReportManager.Scope = ReportScope.ListOfWebs Then

                    Try
                        'changed the collection to reverse order
                        'since logutilisationhits gets the latest URLL hits which can be already processed
                        Me.ListOfUrlToCalculateData.Reverse()
                        ' Reverse puts the list in back-to-front order first; because hits are
                        ' deleted once counted, this order decides which web receives shared
                        ' prefix rows.
                        For Each strUrl As String In Me.ListOfUrlToCalculateData
                            Try
                                ' Counted before the cancel check, and progress reports this count
                                ' out of the list's size.
                                Me.intWebsCount += 1
                                If Me._ReportManager.IsCancelRequested(Me._ReportManager.JobID) Then
                                    Exit Sub
                                Else

                                    Using _site As New SPSite(strUrl), _web As SPWeb = _site.OpenWeb()
                                        Me._ReportManager.ProcessUpdater(_web.Title, "", "", ListOfUrlToCalculateData.Count, intWebsCount, 0, 0, Me._ReportManager.JobID)
                                        LogUsageHitsGoupdBySite(_web)
                                    End Using

                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsDataCollector", "CollectReportData", "Scope 2 loop", ex.Message)
                                Me._ReportManager._reportLogWriter.WriteToLog(Me._ReportManager.JobID.ToString(), Me._ReportManager.Url, String.Empty, ex.Message)
                            End Try
                        Next
                    Catch er As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsDataCollector", "CollectReportData", "Scope 2", er.Message)
                        Me._ReportManager._reportLogWriter.WriteToLog(Me._ReportManager.JobID.ToString(), Me._ReportManager.Url, String.Empty, er.Message)
                    End Try


                ElseIf Me._ReportManager.Scope = ReportScope.SingleWeb Then
                    ' SingleWeb reports progress as 1 of 1 and uses the web given by the caller.
                    Me._ReportManager.ProcessUpdater(web.Title, "", "", 1, 1, 0, 0, Me._ReportManager.JobID)
                    LogUsageHitsGoupdBySite(web)
                End If


            End If


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsDataCollector", "CollectReportData()", web.Url, ex.Message)
            Me._ReportManager._reportLogWriter.WriteToLog(Me._ReportManager.JobID.ToString(), Me._ReportManager.Url, String.Empty, ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Function to log usage and site hits
    ''' </summary>
    Private Sub LogUsageHitsGoupdBySite(ByVal Site As SPWeb)
        Try
            'check if site is valid
            'check tables are exists
            'read data and load into datareader of current site
            'load the required data into report tables
            'delete the browsed data from current table
            If (Site IsNot Nothing AndAlso CommonFunctions.IsValidURL(Site.Url)) Then
                ' Holds one web's grouped user hits; the writer reads its columns by position.
                Dim dTable As New DataTable
                ' Each web gets its own connection, which is closed before the rows are written.
                SPConn = New SqlConnection(Me._ReportManager.ConnectionString)
                SPConn.Open()
                Try

                    'check for the cancel request in looping processing
                    If Me._ReportManager.IsCancelRequested(Me._ReportManager.JobID) Then
                        Exit Sub
                    End If
                    'convert the url to relative path
                    Dim relativePath As String = Site.ServerRelativeUrl
                    ' LIKE with the path plus "%" is a prefix match: "/sites/a" matches
                    ' "/sites/a/sub" and also "/sites/ab". The result has four columns in the
                    ' order user, total hits, latest date and latest-day hits, and the writer
                    ' copies them by index.
                    Using cmd As New SqlCommand("Select [UserName] as [User], sum([ttotal]) as [Total Hits], max([rdate]) as [Most Recent Day], sum([rdayhits]) as [Most Recent Day Hits] from ReportUsageSiteHitsTable" & Me._ReportManager.JobID & " where URL like @RelativePath group by [UserName] ", SPConn)
                        cmd.Parameters.AddWithValue("@RelativePath", relativePath & "%")
                        Dim usageAdapter As New System.Data.SqlClient.SqlDataAdapter(cmd)
                        Dim usageCommandBuilder As New System.Data.SqlClient.SqlCommandBuilder(usageAdapter)
                        usageAdapter.Fill(dTable)
                    End Using
                    'Just to avoid mem leak
                    'for start pushing data incrementally
                    If dTable.Rows.Count >= 100 Then
                        WriteSiteHitsDetailsIntoDBFromWorkTable(Site, dTable)
                        dTable.Rows.Clear()
                    End If
                    'delete the processed (web's ) data 
                    Using deleteCommand As SqlCommand = New SqlCommand("Delete from ReportUsageHitsTables where jobId = " & Me._ReportManager.JobID & " and url like @RelativePath  ", SPConn)
                        deleteCommand.Parameters.AddWithValue("@RelativePath", relativePath & "%")
                        deleteCommand.ExecuteNonQuery()
                    End Using
                    Using deleteCommand As SqlCommand = New SqlCommand("Delete from ReportUsageSiteHitsTable" & Me._ReportManager.JobID & " where url like @RelativePath  ", SPConn)
                        deleteCommand.Parameters.AddWithValue("@RelativePath", relativePath & "%")
                        deleteCommand.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    ' A failure here is logged, and control still reaches the close and write
                    ' below with whatever dTable holds.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsDataCollector", "WriteSiteUsageInfoIntoDBBasedOnIISLog()", "IISBased", ex.Message & vbTab & Site.Url)
                    Me._ReportManager._reportLogWriter.WriteToLog(Me._ReportManager.JobID.ToString(), Me._ReportManager.Url, String.Empty, ex.Message)
                End Try
                SPConn.Close()
                ' Runs after the connection is closed; the writer uses _da, which carries its own
                ' connection string.
                WriteSiteHitsDetailsIntoDBFromWorkTable(Site, dTable)
                dTable.Rows.Clear()
            End If
            ' The web is disposed here even though the callers' Using blocks also dispose it.
            Site.Dispose()


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsDataCollector", "WriteSiteVisitorsInfoIntoDBBasedOnIISLog()", ex.Message & vbTab & Site.Url)
            Me._ReportManager._reportLogWriter.WriteToLog(Me._ReportManager.JobID.ToString(), Me._ReportManager.Url, String.Empty, ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' This function will write the Site visitors  tables from workitem tables.
    ''' </summary>
    Private Sub WriteSiteHitsDetailsIntoDBFromWorkTable(ByVal site As SPWeb, ByVal userHits As DataTable)
        ' Any failure outside the per-row handler clears the staging table, so no half-built row
        ' is carried into later inserts.
        Try
            Dim userHitRows As DataRowCollection = Nothing
            If userHits IsNot Nothing Then
                If userHits.Rows.Count > 0 Then
                    ' Each grouped user becomes one ReportSiteVisitors row for this web and job.
                    userHitRows = userHits.Rows
                    If userHitRows.Count > 0 Then
                        For Each userHitRow As DataRow In userHitRows
                            If userHitRow IsNot Nothing Then

                                ' Update and Clear run once per row, so a failing row loses only
                                ' itself, and the rows before it are already inserted.
                                Try
                                    ' The web's title, URL and job id are set by column name on
                                    ' every row.
                                    Dim Dr1 As DataRow = _dt.NewRow()
                                    Dr1.Item("Web_Title") = site.Title
                                    Dr1.Item("Web_URl") = site.Url
                                    Dr1.Item("JobID") = Me._ReportManager.JobID
                                    ' Positions 3 to 6 receive the query's four columns in order,
                                    ' so the table's column order must match. Values go in as
                                    ' strings, and the DataTable converts them to each column's
                                    ' type.
                                    Dr1.Item(3) = userHitRow(0).ToString
                                    Dr1.Item(4) = userHitRow(1).ToString
                                    Dr1.Item(5) = userHitRow(2).ToString
                                    Dr1.Item(6) = userHitRow(3).ToString
                                    _dt.Rows.Add(Dr1)
                                    If Dr1 IsNot Nothing Then
                                        Dr1 = Nothing
                                    End If
                                    ' Update sends only rows in the Added state, and clearing
                                    ' afterwards keeps the row from being sent again.
                                    _da.Update(_dt)
                                    _dt.Rows.Clear()
                                Catch ex As Exception
                                    ' Clearing on failure stops the bad row from being retried
                                    ' with the next user's Update.
                                    _dt.Rows.Clear()
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsDataCollector", "WriteSiteVisitorsInfoIntoDBBasedOnIISLog()", ex.Message & vbTab & site.Url)
                                    Me._ReportManager._reportLogWriter.WriteToLog(Me._ReportManager.JobID.ToString(), Me._ReportManager.Url, String.Empty, ex.Message)
                                End Try

                            End If

                        Next

                    End If

                Else
                    ' With no user rows, the web still gets a placeholder: empty user, zero hits
                    ' and zero latest-day hits, while column 5 (the latest date) stays DBNull.
                    Dim rowNew As DataRow = _dt.NewRow()
                    rowNew.Item("JobID") = Me._ReportManager.JobID
                    rowNew.Item("Web_Title") = site.Title
                    rowNew.Item("Web_URl") = site.Url
                    rowNew.Item(3) = ""
                    rowNew.Item(4) = 0
                    rowNew.Item(6) = 0
                    _dt.Rows.Add(rowNew)
                    If rowNew IsNot Nothing Then
                        rowNew = Nothing
                    End If
                    _da.Update(_dt)
                    _dt.Rows.Clear()
                End If

            End If


            If userHitRows IsNot Nothing Then
                userHitRows = Nothing
            End If

            If userHits IsNot Nothing Then
                userHits = Nothing
            End If
        Catch ex As Exception
            ' Clearing here keeps a row from a failed attempt out of the next call's Update.
            _dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsDataCollector", "WriteSiteVisitorsDetailsIntoDBFromWorkTable()", ex.Message)
            Me._ReportManager._reportLogWriter.WriteToLog(Me._ReportManager.JobID.ToString(), Me._ReportManager.Url, String.Empty, ex.Message)
        End Try
    End Sub

End Class
