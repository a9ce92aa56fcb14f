' Collects per-page hit totals for SharePoint webs from a job-specific usage work table and
' inserts them as rows into the ReportPageHits table. CollectReportData picks the webs from the
' report manager's Scope: every row of ReportListOfURL (3), the URL list given to the constructor
' (2), or only the web passed in (1). For each web, WritePageHitsInfoIntoDb aggregates hits for
' pages under the web's server-relative path and batches them in a work DataTable. It hands each
' batch to WritePageHitsDetailsIntoDbFromWorkTable, which inserts the rows through the adapter
' prepared in the constructor. The report manager's cancel flag is polled before each web, page
' and row, and in Scopes 2 and 3 an error is logged per web so the remaining webs still run.
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Text
Imports Microsoft.SharePoint
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Server.Search.Administration
Imports Microsoft.Office.Server.Search.Query
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.SharePoint.Utilities
Imports System.Web
Imports Microsoft.SharePoint.Administration.Claims
Imports System.Web.UI.WebControls
Imports Pelvera.DockitSPMgrService.Logging
Public Class PageHitsDataCollector
    Implements ICollectReport
#Region "Variables"
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Takes the ReportPageHits column schema from the constructor's Fill; new rows are staged here
    ''' one at a time and cleared after each insert.
    ''' </summary>
    Private _reportDataTable As New DataTable()
    ''' <summary>
    ''' Its insert command is generated from the Select * query, so the column names written below
    ''' must match ReportPageHits.
    ''' </summary>
    Private _sqlDataAdapter As New SqlDataAdapter()
    ''' <summary>
    ''' Shared connection used only by the Scope 3 queries; it is opened at the start of
    ''' CollectReportData.
    ''' </summary>
    Private cn As SqlConnection
    ''' <summary>
    ''' Progress position passed to ProcessUpdater; each scope branch resets it so the position
    ''' counts from 1.
    ''' </summary>
    Dim count As Integer = 0
    ''' <summary>
    ''' Web URLs visited when Scope is 2.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)
#End Region


#Region "Constructor"

    Public Sub New(manager As IReportManager, list As List(Of String))
        _reportManager = manager
        _reportManager.Category = "Site"

        cn = New SqlConnection(_reportManager.ConnectionString)
        _reportDataTable = New DataTable()
        ' The adapter reads ReportPageHits so that SqlCommandBuilder can derive an INSERT for that
        ' table.
        _sqlDataAdapter = New SqlDataAdapter("Select * from ReportPageHits", _reportManager.ConnectionString)
        Dim sqlCommand = New SqlCommandBuilder(_sqlDataAdapter)
        _sqlDataAdapter.InsertCommand = sqlCommand.GetInsertCommand()
        ' Fill opens and closes the connection on its own and gives _reportDataTable the columns
        ' that the later NewRow calls depend on.
        _sqlDataAdapter.Fill(_reportDataTable)

        ListOfUrlToCalculateData = list
    End Sub

#End Region

    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            ' Checked before cn is opened, so a job already cancelled does no database work here.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            cn.Open()
            If _reportManager.Scope = 3 Then
                Try
                    count = 0
                    ' The work table name ends with the job ID, so each job reads only its own
                    ' usage rows; when the table is empty, no web is visited.
                    Dim sqlr As String = "select count([URL]) from ReportUsagePageHitsTable" & _reportManager.JobID
                    Dim usageRowCount As Integer
                    Using cmd As New SqlCommand(sqlr, cn)
                        usageRowCount = CInt(cmd.ExecuteScalar())
                    End Using

                    If usageRowCount > 0 Then

                        ' The distinct count matches the rows returned by the next query and
                        ' becomes the total shown in progress updates.
                        Dim sscount As String = "select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a"

                        Using cmd_count As New SqlCommand(sscount, cn)
                            _reportManager.TotalSiteCount = CInt(cmd_count.ExecuteScalar())
                        End Using

                        ' Descending order puts a URL ahead of any shorter URL it extends, e.g.
                        ' "/sites/a/b" before "/sites/a". Each visit then deletes its pages from
                        ' the work table before the parent's prefix match runs.
                        Dim command As String = "select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by URL desc"

                        Using cmd1 As New SqlCommand(command, cn)
                            Using reader1 As SqlDataReader = cmd1.ExecuteReader()
                                While reader1.Read()
                                    Dim strURL As String = String.Empty
                                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                        Return
                                    End If
                                    count += 1

                                    Try
                                        ' Column 2 is AbsoluteUrl, which is what SPSite needs to
                                        ' open the web.
                                        strURL = reader1.GetString(2)

                                        ' Both objects are disposed when the block ends, even if
                                        ' writing fails.
                                        Using oSite As New SPSite(strURL), oWeb As SPWeb = oSite.OpenWeb

                                            _reportManager.ProcessUpdater(oWeb.Title, "", "", _reportManager.TotalSiteCount, count, 0, 0, _reportManager.JobID)
                                            WritePageHitsInfoIntoDb(oWeb)
                                        End Using
                                    Catch ex As Exception
                                        ' The per-web catch logs the URL and lets the loop go on
                                        ' to the next web.
                                        ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsDataCollector", "CollectReportData", "Processing usage page hits for every web", strURL, ex.Message)
                                        _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                                    End Try
                                End While
                            End Using
                        End Using
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsDataCollector", "CollectReportData", "Scope 1", ex.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                End Try

            ElseIf _reportManager.Scope = 2 Then
                Try
                    count = 0
                    ' Reverse works in place on the list given to the constructor, so each call
                    ' flips its order again.
                    ListOfUrlToCalculateData.Reverse()
                    For Each weburl As String In ListOfUrlToCalculateData
                        count += 1
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If
                        Try
                            Using oSite As New SPSite(weburl), oWeb As SPWeb = oSite.OpenWeb
                                ' The list size is the progress total, and count is the 1-based
                                ' position of this web.
                                _reportManager.ProcessUpdater(oWeb.Title, "", "", ListOfUrlToCalculateData.Count, count, 0, 0, _reportManager.JobID)
                                WritePageHitsInfoIntoDb(oWeb)
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsDataCollector", "CollectReportData", "Scope 2 loop", ex.Message)
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                        End Try
                    Next
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsDataCollector", "CollectReportData", "Scope 2", ex.Message)
                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                End Try

            ElseIf _reportManager.Scope = 1 Then
                ' Only the given web is processed, so progress is reported as 1 of 1.
                _reportManager.ProcessUpdater(web.Title, "", "", 1, 1, 0, 0, _reportManager.JobID)
                WritePageHitsInfoIntoDb(web)
            End If
            cn.Close()

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
        End Try

    End Sub


    Private Sub WritePageHitsInfoIntoDb(currentWeb As SPWeb)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            Using connection As New SqlConnection(_reportManager.ConnectionString)
                connection.Open()
                ' A second connection is needed because the first one stays busy with the open
                ' reader while the aggregate queries run. Fill opens and closes it for each query.
                Dim queryConnection As New SqlConnection(_reportManager.ConnectionString)
                If currentWeb IsNot Nothing Then
                    If CommonFunctions.IsValidURL(currentWeb.Url) Then
                        Dim _siteUsageTable As DataTable
                        _siteUsageTable = New DataTable("SiteUsage")
                        Dim flushedRows As Boolean = False
                        Try
                            Dim currentSiteRelativeUrl As String = currentWeb.ServerRelativeUrl
                            ' The LIKE parameter is the web's server-relative URL plus "%", so it
                            ' matches every page URL that starts with that path.
                            Dim command As String = "Select DISTINCT URL from ReportUsagePageHitsTable" & _reportManager.JobID & " where url like @siteUrl "
                            Dim dataAdapter As SqlDataAdapter

                            Using cmd As New SqlCommand(command, connection)
                                cmd.Parameters.AddWithValue("@siteUrl", currentSiteRelativeUrl & "%")
                                Try
                                    Using reader As SqlDataReader = cmd.ExecuteReader()
                                        While reader.Read()
                                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                                                Return
                                            End If
                                            Dim currentFileUrl As String = reader.GetString(0)
                                            ' Quotes are doubled because the URL is pasted into
                                            ' string literals in the next query.
                                            currentFileUrl = currentFileUrl.Replace("'", "''")

                                            ' Returns one row per page. TotalHits and RecentDate
                                            ' come from all its rows; RecentDayHits and
                                            ' Last31DayHits sum only the rows with the latest
                                            ' RecentDate. Example: rows (5 hits, day 1, 2 recent)
                                            ' and (3 hits, day 2, 1 recent) give TotalHits 8,
                                            ' RecentDate day 2, RecentDayHits 1.
                                            Dim cmdText As String = " select a.URL,a.TotalHits,a.recentdate,b.RecentDayHits,b.Last31DayHits from(select URL,sum(TotalHits) as TotalHits, MAX(RecentDate) as RecentDate from ReportUsagePageHitsTable" & _reportManager.JobID & "   where url = '" & currentFileUrl & "' group by URL)a left outer join(select a.url,SUM(a.[RecentDayHits]) as RecentDayHits,sum(a.[Last31DayHits])as Last31DayHits from " & _
" ReportUsagePageHitsTable" & _reportManager.JobID & " a , (select MAX(RecentDate) as RecentDate from ReportUsagePageHitsTable" & _reportManager.JobID & " where url = '" & currentFileUrl & "' ) b where a.url = '" & currentFileUrl & "'  and a.RecentDate=b.RecentDate group by a.url)b on a.URL=b.url"

                                            Dim dCmd1 As New SqlCommand(cmdText, queryConnection)
                                            Using dCmd1
                                                dataAdapter = New SqlDataAdapter(dCmd1)
                                                Dim cd As New SqlCommandBuilder(dataAdapter)
                                                ' Fill appends to the rows already in the work
                                                ' table, so the table grows by one row per page
                                                ' until flushed.
                                                dataAdapter.Fill(_siteUsageTable)
                                            End Using

                                            ' Flushes in blocks of 100: 250 pages are written as
                                            ' 100, 100 and a final 50. With exactly 100 pages, the
                                            ' table is empty after the flush and flushedRows stops
                                            ' a placeholder row from being written.
                                            If _siteUsageTable.Rows.Count() >= 100 Then
                                                WritePageHitsDetailsIntoDbFromWorkTable(currentWeb, _siteUsageTable)
                                                flushedRows = True
                                                _siteUsageTable.Rows.Clear()
                                            End If
                                        End While
                                        ' A cancel inside this loop returns before the delete and
                                        ' the final write, so this web's work rows remain.
                                        reader.Close()
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsDataCollector", "WritePageHitsInfoIntoDBasedOnIISLog()", "Reader", ex.Message)
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                                End Try
                            End Using

                            ' Removes this web's pages from the work table after reading them, so
                            ' a later web whose path is a prefix of this one does not count them
                            ' again.
                            Using dCmd As New SqlCommand("Delete from ReportUsagePageHitsTable" & _reportManager.JobID & "  where url like @siteUrl  ", connection)
                                dCmd.Parameters.AddWithValue("@siteUrl", currentSiteRelativeUrl & "%")
                                dCmd.ExecuteNonQuery()
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsDataCollector", "WritePageHitsInfoIntoDBasedOnIISLog()", "IISBased", ex.Message & vbTab & currentWeb.Url)
                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
                        End Try

                        ' Cancelling here skips the rows still held in the work table.
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If

                        ' This writes the remainder. An empty work table yields one
                        ' placeholder row only when no rows were written for the web.
                        If _siteUsageTable.Rows.Count() > 0 OrElse Not flushedRows Then
                            WritePageHitsDetailsIntoDbFromWorkTable(currentWeb, _siteUsageTable)
                        End If
                        ' Clears the remaining rows whether or not they were written, so nothing
                        ' carries over into another call.
                        _siteUsageTable.Rows.Clear()
                    End If
                End If
                connection.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsDataCollector", "WritePageHitsInfoIntoDBasedOnIISLog()", ex.Message & vbTab & currentWeb.Url)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub WritePageHitsDetailsIntoDbFromWorkTable(web As SPWeb, _siteUsageTable As DataTable)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            If _siteUsageTable IsNot Nothing Then
                ' A null filter and sort with CurrentRows returns every row that is not deleted,
                ' in table order.
                Dim filteredRows = _siteUsageTable.Select(Nothing, Nothing, DataViewRowState.CurrentRows)
                If filteredRows.Count() > 0 Then
                    For Each row As DataRow In filteredRows


                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                            Return
                        End If

                        Dim dataRow1 As DataRow = _reportDataTable.NewRow()
                        dataRow1("Web_Title") = web.Title

                        dataRow1("Web_URl") = web.Url

                        ' Columns are read by position and follow the aggregate query's select
                        ' list: URL, TotalHits, RecentDate, RecentDayHits.
                        dataRow1("File_Url") = row.Item(0)
                        dataRow1("Total_Hits") = row.Item(1)

                        dataRow1("Recent_Day") = row.Item(2)
                        dataRow1("Recent_Day_Hits") = row.Item(3)

                        ' JobID ties each inserted row to the run that produced it.
                        dataRow1("JobID") = _reportManager.JobID
                        _reportDataTable.Rows.Add(dataRow1)
                        If dataRow1 IsNot Nothing Then
                            dataRow1 = Nothing
                        End If
                        Try
                            ' Each row is inserted with its own Update call. Clearing in Finally
                            ' stops the staged row from being inserted again by a later call, even
                            ' if Update throws.
                            _sqlDataAdapter.Update(_reportDataTable)
                        Finally
                            _reportDataTable.Rows.Clear()
                        End Try
                    Next

                Else
                    ' With no page rows, one placeholder row records the web with an empty file
                    ' URL and zero hits. Recent_Day is left unset.
                    Dim dataRow1 As DataRow
                    dataRow1 = _reportDataTable.NewRow()
                    dataRow1("JobID") = _reportManager.JobID
                    dataRow1("Web_Title") = web.Title
                    dataRow1("Web_URl") = web.Url
                    dataRow1("File_Url") = ""
                    dataRow1("Total_Hits") = 0
                    dataRow1("Recent_Day_Hits") = 0
                    _reportDataTable.Rows.Add(dataRow1)
                    If dataRow1 IsNot Nothing Then
                        dataRow1 = Nothing
                    End If
                    Try
                        _sqlDataAdapter.Update(_reportDataTable)
                    Finally
                        _reportDataTable.Rows.Clear()
                    End Try
                End If

                If filteredRows IsNot Nothing Then
                    filteredRows = Nothing
                End If
                If _siteUsageTable IsNot Nothing Then
                    _siteUsageTable = Nothing
                End If
            End If
        Catch ex As Exception
            ' Any failure, including a failed insert, ends this batch. The error is logged, and
            ' the caller goes on with the next block of pages.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsDataCollector", "WritePageHitsDetailsIntoDbFromWorkTable()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
        End Try
    End Sub

End Class
