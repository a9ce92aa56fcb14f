' Builds a per-job monthly site-hits report by moving page-hit rows into a shared page-level table
' and then rolling them up per web into a table named after the job. The public entry point checks
' for cancellation and calls the main routine. That routine first runs the per-web page
' aggregation for every web in scope. It then makes the per-job table's columns match the shared
' table's monthly columns. It then sums each web's pages into the per-job table and deletes those
' pages from the shared table. The constructor must create the per-job table before any collection
' call.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System
Imports System.Security
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Xml.XPath
Imports System.Text.RegularExpressions
Imports System.Web


''' <summary>
''' Collector for the "Site" report category; it implements ICollectReport so the report manager can
''' call CollectReportData once per web.
''' </summary>
Public Class SiteHitsSummaryMonthlyUsageDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Supplies the job id, connection string, scope, cancellation checks, progress updates and the
    ''' job log for every step below.
    ''' </summary>
    Private _reportmanager As IReportManager
    Private _listOfUrls As New List(Of String)
    ''' <summary>
    ''' URLs of the webs to process when the scope is CollectForWebSite. It is replaced by the
    ''' constructor's list, and WriteMonthlySiteHitsSummaryInfoIntoDB reverses it in place.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)
    ''' <summary>
    ''' Helper that turns a two-digit month into a month name, tests whether a table exists and
    ''' post-processes null values; its code is not in this class.
    ''' </summary>
    Private CommonFunctionsObject As New CommonFunctions

    ''' <summary>
    ''' Used only by the constructor; WriteMonthlySiteHitsSummaryInfoIntoDB declares its own local
    ''' conn, which hides this field.
    ''' </summary>
    Dim conn As SqlConnection

    ''' <summary>
    ''' Running 1-based position of the web being processed, passed to ProcessUpdater as the
    ''' progress counter.
    ''' </summary>
    Dim totalCountOfWebs As Integer = 0

    ''' <summary>
    ''' Precondition: the per-job table must not exist yet. CREATE TABLE has no existence check and
    ''' no Try here, so a second construction for the same JobID throws out of the constructor.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager, ByVal list As List(Of String))

        _reportmanager = manager
        ' Sets the category on the shared manager before any work, so its later logging and
        ' progress calls carry "Site".
        _reportmanager.Category = "Site"

        conn = New SqlConnection(_reportmanager.ConnectionString)
        conn.Open()
        ' The per-job table starts with only Id, jobId, webURL, webTitle and totalHits; monthly
        ' columns are added later to match the shared table.
        Dim createTable As New SqlCommand("create table ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & "(Id int identity(1,1), jobId int,webURL varchar(max),webTitle varchar(max),totalHits int)", conn)
        createTable.ExecuteNonQuery()
        conn.Close()
        ' Assigned after the table is created, so a failed CREATE leaves the field holding its
        ' empty initial list.
        ListOfUrlToCalculateData = list
    End Sub

    ''' <summary>
    ''' Only web is used; list, listItem and webApplication are accepted to satisfy the interface.
    ''' The web passed in is disposed by the routine this calls, so the caller must not use it
    ''' afterwards.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb,
                                     Optional ByVal list As SPList = Nothing,
                                     Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData

        Try
            ' Exits before any database work if the job was cancelled; nothing is written for this
            ' web.
            If (_reportmanager.IsCancelRequested(_reportmanager.JobID)) Then

                Exit Sub
            End If
            ' Any exception that escapes is logged to both the error log and the job log and is
            ' not rethrown, so the manager carries on with the next call.
            WriteMonthlySiteHitsSummaryInfoIntoDB(web)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
        End Try


    End Sub

    ''' <summary>
    ''' Runs in four phases on one connection: page aggregation per web, column alignment of the
    ''' per-job table, per-web roll-up into that table, and a final pass over its columns. Each of
    ''' the three scopes chooses which webs go through the first and third phases.
    ''' </summary>
    Private Sub WriteMonthlySiteHitsSummaryInfoIntoDB(ByVal w As SPWeb)


        Try
            ' Reset per call, so progress counts restart at 1 each time the manager calls in.
            totalCountOfWebs = 0

            Using conn As New SqlConnection(_reportmanager.ConnectionString)
                conn.Open()
                ' Tenant scope takes its webs from ReportListOfURL rather than from
                ' ListOfUrlToCalculateData or the passed web.
                If (_reportmanager.Scope = CollectFor.CollectForTenant) Then

                    Try
                        Dim TotalRowCount As Integer
                        Using checkRowCount As New SqlConnection(_reportmanager.ConnectionString)
                            checkRowCount.Open()
                            ' A second connection is opened because conn stays busy while a reader
                            ' is open on it; this one holds the count query and later the URL
                            ' reader.
                            Using CommandCheckRowCount As SqlCommand = New SqlCommand("select count([URL]) from ReportUsagePageHitsTable" & _reportmanager.JobID & "", checkRowCount)

                                TotalRowCount = CommandCheckRowCount.ExecuteScalar()
                            End Using

                            ' If the job's raw page-hits table is empty, phase one is skipped for
                            ' the tenant and the roll-up later finds nothing to sum for these
                            ' webs.
                            If TotalRowCount > 0 Then

                                ' Runs on conn, which is free at this point, and gives
                                ' ProcessUpdater its total so progress reads as current position
                                ' out of this count.
                                Using command As SqlCommand = New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", conn)
                                    _reportmanager.TotalSiteCount = command.ExecuteScalar()
                                End Using

                                ' Descending URL order puts a subsite such as /sites/a/b before
                                ' /sites/a. WriteIntoDB claims and deletes every hit row whose url
                                ' starts with the web's path, so children must claim their pages
                                ' before the parent's shorter prefix takes them.
                                Using Commandnew As SqlCommand = New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by URL desc", checkRowCount)
                                    Using readerforcheck As SqlDataReader = Commandnew.ExecuteReader()
                                        While readerforcheck.Read()
                                            Dim AbsoluteUrl = String.Empty
                                            If (_reportmanager.IsCancelRequested(_reportmanager.JobID)) Then
                                                Exit Sub
                                            End If
                                            ' Incremented before the open attempt, so a web that
                                            ' fails to open still advances the progress position.
                                            totalCountOfWebs += 1

                                            Try
                                                AbsoluteUrl = readerforcheck.GetString(2)
                                                ' Each web is opened from its absolute URL and
                                                ' disposed when the block ends. WriteIntoDB also
                                                ' disposes myWeb in its Finally before this block
                                                ' ends.
                                                Using site As New SPSite(AbsoluteUrl), myWeb = site.OpenWeb()

                                                    _reportmanager.ProcessUpdater(myWeb.Title, "", "", _reportmanager.TotalSiteCount, totalCountOfWebs, 0, 0, _reportmanager.JobID)
                                                    ' Moves this web's raw hit rows into
                                                    ' SiteHitsSummaryMonthlyUsage, one row per page with
                                                    ' a column per month.
                                                    WriteIntoDB(myWeb)
                                                End Using
                                            Catch ex As Exception
                                                ' A failure on one web is logged with its URL and
                                                ' the loop moves to the next row.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB", New String() {"Processing usage page hits for every web", AbsoluteUrl, ex.Message})
                                                _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
                                            End Try
                                        End While
                                    End Using
                                End Using
                            End If
                            checkRowCount.Close()
                        End Using
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB", New String() {"Scope 1", ex.Message})
                        _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
                        'Continue With other process without halting it
                    End Try

                ElseIf (_reportmanager.Scope = CollectFor.CollectForWebSite) Then
                    ' Failures in web-site scope are caught here or per URL and logged, so later
                    ' phases still run.
                    Try
                        ' Reverses the shared list in place. The roll-up phase reverses it again,
                        ' so that phase walks the list in the order it had on entry.
                        ListOfUrlToCalculateData.Reverse()
                        totalCountOfWebs = 0
                        ' Each URL is opened as a site and its root web, then aggregated as in
                        ' tenant scope; ProcessUpdater is given the list length as the total.
                        For Each url As String In ListOfUrlToCalculateData
                            Try
                                totalCountOfWebs += 1
                                If (_reportmanager.IsCancelRequested(_reportmanager.JobID)) Then
                                    Exit Sub
                                End If
                                Using site As New SPSite(url), myWeb = site.OpenWeb()
                                    _reportmanager.ProcessUpdater(myWeb.Title, "", "", ListOfUrlToCalculateData.Count, totalCountOfWebs, 0, 0, _reportmanager.JobID)
                                    WriteIntoDB(myWeb)
                                End Using

                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB", New String() {"Scope 2 loop", ex.Message})
                                _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
                                'Continue With other process without halting it
                            End Try

                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB", New String() {"Scope 2", ex.Message})
                        _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
                        'Continue With other process without halting it
                    End Try
                End If
                ' A separate If rather than ElseIf, but the scopes are distinct values, so only
                ' one of the three branches runs.
                If (_reportmanager.Scope = CollectFor.CollectForWebOnly) Then


                    ' Web-only scope reports progress as 1 of 1 and aggregates just the web passed
                    ' in.
                    _reportmanager.ProcessUpdater(w.Title, "", "", 1, 1, 0, 0, _reportmanager.JobID)
                    WriteIntoDB(w)

                End If
                ' Reads the column names of the shared page-level table from the catalog; columns
                ' that are part of several indexes may be listed more than once.
                Dim columns As List(Of String) = New List(Of String)
                Dim command1 As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                command1 = command1 & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                command1 = command1 & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                command1 = command1 & "WHERE c.object_id = OBJECT_ID('SiteHitsSummaryMonthlyUsage')"

                'collecting column name into list 
                Using com As New SqlCommand(command1, conn)
                    Using reader As SqlDataReader = com.ExecuteReader()
                        While reader.Read()
                            columns.Add(reader.GetString(0))
                        End While
                    End Using
                End Using

                'to get temporary table working columnname into list 
                Dim columnsTemp As New List(Of String)
                ' Same catalog query for the per-job table, to compare its columns with the shared
                ' table's.
                Dim command2 As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                command2 = command2 & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                command2 = command2 & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                command2 = command2 & "WHERE c.object_id = OBJECT_ID('ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & "')"


                Using com2 As New SqlCommand(command2, conn)
                    Using reader2 As SqlDataReader = com2.ExecuteReader()
                        While reader2.Read()
                            columnsTemp.Add(reader2.GetString(0))
                        End While
                    End Using
                End Using


                ' Last cancellation point before the schema of the per-job table is changed.
                If (_reportmanager.IsCancelRequested(_reportmanager.JobID)) Then
                    Exit Sub
                End If
                'comparing two list   
                columns.Remove("PageURL")
                ' PageURL and lastAccessedDate exist only at page level and are dropped from the
                ' comparison, so they are never added to the per-job table.
                columns.Remove("lastAccessedDate")

                Dim columnsTemp1 As List(Of String) = New List(Of String)(columnsTemp)
                Dim newcolumns As New List(Of String)
                For Each column As String In columnsTemp
                    If Not columns.Contains(column) Then
                        columnsTemp1.Remove(column)
                        newcolumns.Add(column)
                    End If
                Next

                'drop the columns of the temporary table which are not in the main table
                newcolumns.Remove("Id")
                ' Id and jobId belong only to the per-job table, so they are never dropped. What
                ' remains in newcolumns are per-job columns the shared table no longer has.
                newcolumns.Remove("jobId")
                ' Each stale column is dropped after its default constraints, since SQL Server
                ' refuses to drop a column that a default constraint is bound to.
                If newcolumns.Count > 0 Then
                    For Each Column In newcolumns

                        'to find default constraint of perticular column
                        Dim commanddefaultconstraint As String = String.Empty

                        ' Finds default constraints by column name alone, so constraints on
                        ' same-named columns of other tables are also returned and dropped from
                        ' the per-job table.
                        commanddefaultconstraint = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        commanddefaultconstraint = commanddefaultconstraint & " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        commanddefaultconstraint = commanddefaultconstraint & " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        ' The column name is passed as a parameter in this lookup, while the later
                        ' ALTER statements build the name into the SQL text.
                        commanddefaultconstraint = commanddefaultconstraint & " where c.Name = @columnName"

                        Using comStaleDays As SqlCommand = New SqlCommand(commanddefaultconstraint, conn)
                            comStaleDays.Parameters.AddWithValue("@columnName", Column)
                            Using staleDayReader As SqlDataReader = comStaleDays.ExecuteReader()
                                If (staleDayReader.HasRows) Then
                                    While staleDayReader.Read()
                                        ' The drop runs on its own connection because conn is
                                        ' occupied by staleDayReader while it is open.
                                        Using conn8 As New SqlConnection(_reportmanager.ConnectionString)
                                            conn8.Open()
                                            'drop perticular default constraitn if exist
                                            Using comdrop As SqlCommand = New SqlCommand("ALTER TABLE [ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & "] DROP CONSTRAINT [" & staleDayReader.GetString(0) & "]  ", conn8)
                                                comdrop.ExecuteNonQuery()
                                            End Using
                                            conn8.Close()
                                        End Using

                                    End While
                                End If
                            End Using
                        End Using
                        'Dropping paerticulat column
                        Using comdrop As SqlCommand = New SqlCommand("Alter table ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & " drop column  " & Column & "  ", conn)
                            ' Runs on conn after the constraint reader has closed; the column
                            ' named here is removed from the per-job table.
                            comdrop.ExecuteNonQuery()

                        End Using


                    Next

                End If
                'add the columns of the main table which are not in the temporary table
                For Each column As String In columns

                    ' Monthly columns present in the shared table but not in the per-job table are
                    ' added and appended to columnsTemp1, which keeps the two in step for the SUM
                    ' list below.
                    If Not columnsTemp1.Contains(column) Then
                        columnsTemp1.Add(column)
                        ' New columns are nullable integers defaulting to 0, so existing rows get
                        ' 0 in them.
                        Using coms9 As SqlCommand = New SqlCommand("Alter table ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & " add  [" & column & "] integer default 0 null ", conn)
                            coms9.ExecuteNonQuery()
                        End Using

                    End If
                Next

                'sum(totalhits) as totalhits,sum(Col1)ascol1
                Dim commandAccurate As String = String.Empty
                ' Builds one ",sum([col]) as [col]" term for each entry from the fifth position of
                ' columnsTemp1 onward. The INSERT below relies on these terms lining up with the
                ' per-job table's columns after its own four selected values.
                If columnsTemp1.Count > 4 Then
                    ' Example: with seven entries, indexes 4 to 6 give three SUM terms; with four
                    ' or fewer entries the string stays empty.
                    For i As Integer = 4 To columnsTemp1.Count - 1
                        commandAccurate = commandAccurate & ",sum([" & columnsTemp1(i) & "]) as [" & columnsTemp1(i) & "]"
                    Next i

                End If


                ' Phase three for tenant scope: every listed web has its pages summed into the
                ' per-job table and then removed from the shared table.
                If (_reportmanager.Scope = CollectFor.CollectForTenant) Then
                    Try

                        Using conn1 As New SqlConnection(_reportmanager.ConnectionString)
                            conn1.Open()

                            ' Uses a separate connection because conn is needed for the INSERT and
                            ' DELETE commands while this reader is open.
                            Using Commandnew As SqlCommand = New SqlCommand("select distinct  AbsoluteUrl,id from [ReportListOfURL]  order by ID desc", conn1)

                                Using readerNew As SqlDataReader = Commandnew.ExecuteReader()


                                    While readerNew.Read()
                                        If (_reportmanager.IsCancelRequested(_reportmanager.JobID)) Then
                                            Exit Sub
                                        End If
                                        Dim AbsoluteUrl = String.Empty
                                        Dim WebRelativeUrl = String.Empty
                                        'For each site


                                        Try
                                            AbsoluteUrl = readerNew.GetString(0)
                                            ' The prefix is the path of the absolute URL, for
                                            ' example /sites/a, matched against the
                                            ' server-relative PageURL values stored by
                                            ' WriteIntoDB.
                                            WebRelativeUrl = New Uri(AbsoluteUrl).AbsolutePath
                                            ' Groups all pages under the prefix by webURL and
                                            ' webTitle, giving one row per web with the job id,
                                            ' its summed totalHits and the summed monthly columns.
                                            Using insertWebHits As SqlCommand = New SqlCommand("insert into ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & " select " & _reportmanager.JobID & ",[WebURL],[WebTitle],SUM([TotalHits]) as [totalHits]" & commandAccurate & " from SiteHitsSummaryMonthlyUsage where [pageURL] like @webRelativeUrl + '%'  group by [webURL],[webTitle]", conn)
                                                insertWebHits.Parameters.AddWithValue("@webRelativeUrl", WebRelativeUrl)

                                                insertWebHits.ExecuteNonQuery()
                                            End Using
                                            ' Deleting right after the insert stops a later web
                                            ' whose path is a prefix of this one from counting the
                                            ' same pages again.
                                            Using deleteWebPageHits As SqlCommand = New SqlCommand("Delete from SiteHitsSummaryMonthlyUsage where [PageURL] like @webRelativeUrl + '%' ", conn)
                                                deleteWebPageHits.Parameters.AddWithValue("@webRelativeUrl", WebRelativeUrl)

                                                deleteWebPageHits.ExecuteNonQuery()
                                            End Using
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB", New String() {"Processing usage page hits for every web", WebRelativeUrl, ex.Message})
                                            _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
                                            'Continue With other process without halting it
                                        End Try
                                    End While

                                End Using
                            End Using
                            conn1.Close()
                        End Using
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB", New String() {"Scope 1", ex.Message})
                        _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
                        'Continue With other process without halting it
                    End Try

                End If

                ' Phase three for web-site scope, using the same insert-then-delete pair as tenant
                ' scope for each URL in the list.
                If (_reportmanager.Scope = CollectFor.CollectForWebSite) Then
                    Try
                        ' This second in-place reversal returns the list to the order it had
                        ' before phase one.
                        ListOfUrlToCalculateData.Reverse()
                        For Each url As String In ListOfUrlToCalculateData
                            Try
                                If (_reportmanager.IsCancelRequested(_reportmanager.JobID)) Then
                                    Exit Sub
                                End If

                                Dim _WebRelativeUrl As String
                                ' A URL that Uri cannot parse throws here; the error is logged for
                                ' that entry and the loop continues.
                                _WebRelativeUrl = New Uri(url).AbsolutePath


                                ' Same roll-up query as tenant scope, keyed on this URL's path.
                                Using insertWebHits As SqlCommand = New SqlCommand("insert into ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & " select " & _reportmanager.JobID & ",[WebURL],[WebTitle],SUM([TotalHits]) as [totalHits]" & commandAccurate & " from SiteHitsSummaryMonthlyUsage where [pageURL] like @webRelativeUrl + '%'  group by [webURL],[webTitle]", conn)
                                    insertWebHits.Parameters.AddWithValue("@webRelativeUrl", _WebRelativeUrl)

                                    insertWebHits.ExecuteNonQuery()
                                End Using
                                ' Clears the rolled-up pages from the shared table so they cannot
                                ' be summed again under another prefix.
                                Using deleteWebPageHits As SqlCommand = New SqlCommand("Delete from SiteHitsSummaryMonthlyUsage where [PageURL] like @webRelativeUrl + '%' ", conn)
                                    deleteWebPageHits.Parameters.AddWithValue("@webRelativeUrl", _WebRelativeUrl)

                                    deleteWebPageHits.ExecuteNonQuery()
                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB", New String() {"Scope 2 loop", ex.Message})
                                _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
                                'Continue With other process without halting it
                            End Try
                        Next

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB", New String() {"Scope 2", ex.Message})
                        _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
                        'Continue With other process without halting it
                    End Try
                End If


                ' Web-only scope rolls up just the passed web, using its ServerRelativeUrl as the
                ' prefix.
                If (_reportmanager.Scope = CollectFor.CollectForWebOnly) Then
                    Dim WebRelativeUrl As String = w.ServerRelativeUrl

                    Using insertWebHits As SqlCommand = New SqlCommand("insert into ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & " select " & _reportmanager.JobID & ",[webURL],[webTitle],SUM([totalHits]) as [totalHits]" & commandAccurate & " from SiteHitsSummaryMonthlyUsage where [PageURL] like @webRelativeUrl + '%'  group by [webURL],[webTitle]", conn)
                        insertWebHits.Parameters.AddWithValue("@webRelativeUrl", WebRelativeUrl)

                        insertWebHits.ExecuteNonQuery()
                    End Using
                    Using deleteWebPageHits As SqlCommand = New SqlCommand("Delete from SiteHitsSummaryMonthlyUsage where [PageURL] like @webRelativeUrl + '%' ", conn)
                        deleteWebPageHits.Parameters.AddWithValue("@webRelativeUrl", WebRelativeUrl)

                        deleteWebPageHits.ExecuteNonQuery()
                    End Using
                End If

                ' Re-reads the per-job table's columns after the adds and drops above, so the list
                ' reflects its current layout.
                columns.Clear()
                Dim command4 As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                command4 = command4 & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                command4 = command4 & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                ' Same catalog query as before; the list is reused for the final call on the
                ' per-job table.
                command4 = command4 & "WHERE c.object_id = OBJECT_ID('ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & "')"


                Using comd As New SqlCommand(command4, conn)
                    Using readerd As SqlDataReader = comd.ExecuteReader()
                        While readerd.Read()
                            columns.Add(readerd.GetString(0))
                        End While
                    End Using
                End Using

                ' webURL, webTitle and jobId are taken out of the list handed to the helper, so
                ' that call covers only the remaining columns, including the monthly ones.
                columns.Remove("webURL")
                columns.Remove("webTitle")
                columns.Remove("jobId")
                ' Passes the open connection, the column list and the per-job table name to the
                ' shared helper.
                CommonFunctionsObject.UpdateTableNullValuesToZero(conn, columns, "ReportSiteHitsSummaryMonthlyUsage" & _reportmanager.JobID & "")

                conn.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB()", New String() {ex.Message + vbTab + w.Url})
            _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
            'Continue With other process without halting it
        Finally
            ' The web passed by the caller is disposed whatever the outcome, so the caller no
            ' longer owns it after this method returns.
            w.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Reads this web's rows from the job's raw page-hits table and builds one row per PageURL.
    ''' Each row holds summed hits, the latest access date and one count column per month seen. It
    ''' then widens the shared table to match, bulk-copies the rows in and deletes the consumed raw
    ''' rows.
    ''' </summary>
    Private Sub WriteIntoDB(ByVal web As SPWeb)
        Try

            Dim columns As New List(Of String)

            'create datatable containing 
            Dim dt As New DataTable("Worktable")
            ' The DataTable's column names must match the shared table's names, because the bulk
            ' copy maps each column by name.
            dt.Columns.Add("jobId", Type.GetType("System.Int32"))
            dt.Columns.Add("webUrl", Type.GetType("System.String"))
            dt.Columns.Add("webTitle", Type.GetType("System.String"))
            ' pk has two slots but only the first is filled, with PageURL, which Rows.Find uses to
            ' look up an existing page row.
            Dim pk(1) As DataColumn
            Dim column As DataColumn
            column = New DataColumn()
            column.DataType = Type.GetType("System.String")
            column.ColumnName = "PageURL"
            dt.Columns.Add(column)
            pk(0) = column

            ' columns mirrors the DataTable's order. Entries from index 5 onward (totalHits, then
            ' months) become integer columns when the shared table is created.
            columns.Add("jobId")
            columns.Add("webURL")
            columns.Add("webTitle")
            columns.Add("PageURL")

            ' Monthly columns are appended after totalHits as new months appear in the data.
            dt.Columns.Add("lastAccessedDate", Type.GetType("System.DateTime"))
            dt.Columns.Add("totalHits", Type.GetType("System.Int32"))
            columns.Add("lastAccessedDate")
            columns.Add("totalHits")
            ' With PageURL as the key, a second Rows.Add for the same page would throw; the Find
            ' check below avoids that by updating the existing row instead.
            dt.PrimaryKey = pk


            Dim webUrl As String
            Dim webTitle As String

            ' Every page row written for this web carries its full URL and title, which the
            ' roll-up later groups on.
            webUrl = web.Url
            webTitle = web.Title

            Using conn3 As New SqlConnection(_reportmanager.ConnectionString)
                conn3.Open()
                ' The server-relative path is the prefix, so pages of subsites under this web
                ' match too unless a subsite already claimed and deleted them.
                Dim pageUrl As String = web.ServerRelativeUrl
                ' Reads by column position: 0 is the page URL, 2 the access time and 3 the hit
                ' count.
                Using com As SqlCommand = New SqlCommand("Select * from ReportUsagePageHitsTable" & _reportmanager.JobID & " where url like @pageUrl + '%' and jobID = " & _reportmanager.JobID & "  ", conn3)
                    com.Parameters.AddWithValue("@pageUrl", pageUrl)
                    Using reader As SqlDataReader = com.ExecuteReader()
                        While reader.Read()
                            If (_reportmanager.IsCancelRequested(_reportmanager.JobID)) Then
                                Exit Sub
                            End If
                            ' Each raw row either starts a new page row or is merged into the page
                            ' row already built for this URL.
                            Dim dr As DataRow = dt.Rows.Find(reader.GetString(0))
                            If (dr Is Nothing) Then
                                ' Round-trips through the short-date text to drop the time part.
                                Dim lastAccessedDate = CDate(reader.GetDateTime(2).ToShortDateString())


                                ' The month column name is the helper's month name joined to the
                                ' four-digit year, so each calendar month of each year gets its
                                ' own column.
                                Dim CurrentRowMonth = reader.GetDateTime(2).ToString("MM")
                                Dim currentRowYear = reader.GetDateTime(2).ToString("yyyy")
                                Dim monthName As String = CommonFunctionsObject.SelectMonthName(CurrentRowMonth)
                                ' A new month column is Int32 with default 0 and is also recorded
                                ' in columns so the shared table gets it too.
                                If Not (dt.Columns.Contains(monthName & currentRowYear)) Then
                                    dt.Columns.Add(monthName & currentRowYear, Type.GetType("System.Int32"))
                                    dt.Columns(monthName & currentRowYear).DefaultValue = 0
                                    columns.Add(monthName & currentRowYear)

                                End If


                                ' The first row for a page takes its hit count as totalHits and
                                ' sets that month's count to 1.
                                Dim newRow As DataRow = dt.Rows.Add(_reportmanager.JobID, webUrl, webTitle, reader.GetString(0), lastAccessedDate.ToShortDateString(), reader.GetInt32(3))
                                ' Month columns count raw rows for the page in that month, not
                                ' hits. Example: three rows with hits 2, 5 and 1, two of them in
                                ' month A, give totalHits 8, A = 2 and the other month = 1.
                                newRow(monthName & currentRowYear) = 1
                            Else
                                Dim dd = reader.GetString(0)
                                Dim totalhit = reader.GetInt32(3)

                                ' The later of the stored date and this row's date is kept as
                                ' lastAccessedDate.
                                Dim dates As DateTime = CDate(reader.GetDateTime(2).ToShortDateString())

                                'to find latest accessdate
                                If (dr("lastAccessedDate").Date > dates.Date) Then
                                    dates = dr("lastAccessedDate")
                                ElseIf (dr("lastAccessedDate").Date <= dates.Date) Then
                                    dates = dates
                                End If
                                ' Works out the month column for this merged row the same way as
                                ' for a new page row.
                                Dim CurrentRowMonth = reader.GetDateTime(2).ToString("MM")
                                Dim currentRowYear = reader.GetDateTime(2).ToString("yyyy")
                                Dim monthName As String = CommonFunctionsObject.SelectMonthName(CurrentRowMonth)

                                ' A month first seen on an already existing page row adds its
                                ' column here. This row's count for that month starts at 1 and its
                                ' totalHits grows by this row's hits.
                                If Not (dt.Columns.Contains(monthName & currentRowYear)) Then

                                    dt.Columns.Add(monthName & currentRowYear, Type.GetType("System.String"))
                                    dt.Columns(monthName & currentRowYear).DefaultValue = 0
                                    columns.Add(monthName & currentRowYear)
                                    ' BeginEdit and EndEdit group the three field changes on the
                                    ' row.
                                    dr.BeginEdit()
                                    dr("lastAccessedDate") = dates.ToShortDateString()
                                    dr("totalHits") = dr("totalHits") + totalhit
                                    dr(monthName & currentRowYear) = 1

                                    dr.EndEdit()

                                Else

                                    ' Existing month column: hits are added and the month count
                                    ' goes up by one.
                                    dr.BeginEdit()
                                    dr("totalHits") = dr("totalHits") + totalhit
                                    dr("lastAccessedDate") = dates.ToShortDateString()
                                    ' A page row created before this month's column existed can
                                    ' hold DBNull there, so the value is set to 0 before the
                                    ' increment.
                                    If (dr(monthName & currentRowYear) Is System.DBNull.Value) Then
                                        dr(monthName & currentRowYear) = 0
                                    End If
                                    dr(monthName & currentRowYear) = dr(monthName & currentRowYear) + 1

                                    dr.EndEdit()


                                End If
                            End If

                        End While
                    End Using
                End Using
                ' Column list for creating the shared table. It is used only when that table does
                ' not exist yet.
                Dim sb As String = String.Empty
                ' The fixed text columns and lastAccessedDate come first; jobId is not in this
                ' list and is added by the schema sync below.
                sb = "[webURL] nvarchar(max),[webTitle] nvarchar(max),[PageURL] nvarchar(max),[lastAccessedDate] Datetime,"
                'dividing date value into seperate dates

                For i As Integer = 5 To columns.Count - 1
                    ' Example: columns jobId, webURL, webTitle, PageURL, lastAccessedDate,
                    ' totalHits, M1, M2 gives totalHits, M1 and M2 as "integer default 0 null"
                    ' columns.
                    sb = sb & "[" & columns(i) & "] integer default 0 null   ,"
                Next
                ' Removes the trailing comma left by the loop. The closing parenthesis is then
                ' appended, matching the "( " added when the CREATE TABLE text is built.
                sb = sb.Remove(sb.LastIndexOf(","))
                sb = sb & ") "

                If (_reportmanager.IsCancelRequested(_reportmanager.JobID)) Then
                    Exit Sub
                End If


                ' The existence check runs on conn3, the same connection the following commands
                ' use.
                If Not (CommonFunctionsObject.DoesTableExistsInDatabase(conn3, "SiteHitsSummaryMonthlyUsage", "")) Then

                    ' Creates the shared table from the first web processed; later webs only add
                    ' the columns it lacks.
                    Using commands As SqlCommand = New SqlCommand("Create table SiteHitsSummaryMonthlyUsage( " & sb & "", conn3)
                        commands.ExecuteNonQuery()

                    End Using

                End If
                'collecting column name into list 

                Dim columns1 As List(Of String) = New List(Of String)
                ' Reads the shared table's actual columns, so month columns new to this web can be
                ' added before the copy.
                Dim command1 As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                command1 = command1 & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                command1 = command1 & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                command1 = command1 & "WHERE c.object_id = OBJECT_ID('SiteHitsSummaryMonthlyUsage')"

                Using com As New SqlCommand(command1, conn3)
                    Using reader As SqlDataReader = com.ExecuteReader()
                        While reader.Read()
                            columns1.Add(reader.GetString(0))
                        End While
                    End Using
                End Using

                'comparing two list 
                Dim columns2 As New List(Of String)(columns)
                ' Each DataTable column missing from the shared table, jobId included on the first
                ' run, is added as a nullable integer defaulting to 0.
                For Each column2 As String In columns2
                    If Not columns1.Contains(column2) Then
                        If Not (columns.Contains(column2)) Then
                            columns.Add(column2)
                        End If
                        ' The column name comes from the month helper or the fixed list and is
                        ' built into the ALTER text in brackets.
                        Using com9 As SqlCommand = New SqlCommand("Alter table SiteHitsSummaryMonthlyUsage add  [" & column2 & "] integer default 0 null ", conn3)
                            com9.ExecuteNonQuery()

                        End Using
                    End If


                Next

                ' Writes every page row for this web in one batch. Each column is mapped by the
                ' same name on both sides, with Id excluded.
                Using bcp As New SqlBulkCopy(conn3)
                    ' A timeout of 0 lets the bulk copy run without a time limit.
                    bcp.BulkCopyTimeout = 0
                    For Each column2 In columns

                        ' Id is never a DataTable column here, so this check leaves the mapping
                        ' list unchanged.
                        If Not (column2 = "Id") Then
                            bcp.ColumnMappings.Add(New SqlBulkCopyColumnMapping(column2, column2))

                        End If
                    Next
                    ' One batch holding all rows; with zero rows SqlBulkCopy treats the size as a
                    ' single batch.
                    bcp.BatchSize = dt.Rows.Count
                    bcp.DestinationTableName = "SiteHitsSummaryMonthlyUsage"

                    bcp.WriteToServer(dt)
                    bcp.Close()
                End Using

                ' Empties the local DataTable once the copy is done.
                dt.Rows.Clear()

                ' Removes the consumed raw rows by prefix, without the jobID filter used in the
                ' read. A parent web processed later therefore does not pick up pages already
                ' claimed by a subsite.
                Using Command As SqlCommand = New SqlCommand("Delete from ReportUsagePageHitsTable" & _reportmanager.JobID & " where url like @pageUrl + '%'  ", conn3)
                    Command.Parameters.AddWithValue("@pageUrl", pageUrl)
                    Command.ExecuteNonQuery()
                End Using
                conn3.Close()
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteHitsSummaryMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDBUsingIISLog()", New String() {ex.Message})
            _reportmanager._reportLogWriter.WriteToLog(_reportmanager.JobID.ToString(), _reportmanager.Url, "", ex.Message)
            'Continue With other process without halting it
        Finally
            ' Disposes the web in all cases. Callers pass webs they opened, or the one handed to
            ' CollectReportData, and must not use it after this call.
            web.Dispose()
        End Try
    End Sub

End Class
