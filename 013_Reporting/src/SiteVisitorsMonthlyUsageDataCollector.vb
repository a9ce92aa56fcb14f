' Builds a per-job report of monthly visits per web and per user from the raw page-hit rows in the
' job's ReportUsagePageHitsTable table. The constructor creates the job's result table.
' CollectReportData then runs two passes over the webs chosen by the manager's Scope: 3 means
' every URL in ReportListOfURL, 2 means the URL list given to the constructor, and 1 means only
' the web passed in. The first pass folds each web's hit rows into per-page, per-user rows with a
' count column per month, bulk-copies them into the shared SiteVisitorsMonthlyUsage staging table,
' and deletes the raw rows it used. Between the passes the result table's columns are aligned with
' staging; the second pass then groups each web's staging rows by web, title and user into the
' result table and removes them from staging. Cancellation is checked per URL and per row and ends
' the call early.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Public Class SiteVisitorsMonthlyUsageDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Supplies the connection string, job id, scope, cancel check, progress callback and logs used
    ''' by every step; its Category is set to "Site" when the collector is built.
    ''' </summary>
    Dim _manager As IReportManager
    ''' <summary>
    ''' URLs walked when Scope is 2. The constructor replaces this empty list with the caller's
    ''' list, and each call reverses it in place twice, so it returns to its original order unless
    ''' the call ends between the two reversals.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)()
    ''' <summary>
    ''' Helper used for month-name lookup, the table-existence check and the final pass over the
    ''' result table's columns.
    ''' </summary>
    Private db As New CommonFunctions()
    ''' <summary>
    ''' Used only by the constructor; the locals named scon inside
    ''' AddSiteVisitorsCompleteHitsInfoIntoDB shadow it.
    ''' </summary>
    Private scon As SqlConnection
    ''' <summary>
    ''' Position reported to ProcessUpdater during the first pass; it is reset at the start of each
    ''' call, so progress restarts from 1.
    ''' </summary>
    Dim _currentIteration As Int32 = 0

    ''' <summary>
    ''' Creates the job's result table, named ReportSiteVisitorsMonthlyUsage followed by the job id,
    ''' with the fixed columns the roll-up inserts into; month columns are appended to it later.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager, ByVal list As List(Of String))

        _manager = manager
        _manager.Category = "Site"
        scon = New SqlConnection(_manager.ConnectionString)
        scon.Open()
        ' Creating a table that already exists raises a SQL error, and nothing here catches it, so
        ' building a second collector for the same job id throws out of the constructor.
        Dim sqlcomm As New SqlCommand("create table ReportSiteVisitorsMonthlyUsage" + _manager.JobID + "(Id int identity(1,1), jobId int,webURL varchar(max),webTitle varchar(max),[UserName] varchar(max),lastAccessedDate  datetime,totalHits int)", scon)
        sqlcomm.ExecuteNonQuery()
        scon.Close()
        ListOfUrlToCalculateData = list

    End Sub

    ''' <summary>
    ''' Entry point from the report framework. Any exception escaping the work is written both to
    ''' the error log and to the job's report log, so one failing web does not stop the caller.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As SPWeb, ByVal Optional list As SPList = Nothing, ByVal Optional listItem As SPListItem = Nothing, ByVal Optional webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            AddSiteVisitorsCompleteHitsInfoIntoDB(web)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Runs the two-pass roll-up for the manager's scope. The first pass fills
    ''' SiteVisitorsMonthlyUsage through WriteMonthlySiteVisitorsInfoIntoDBUsingIISLog. The schema
    ''' sync then gives the result table every month column that staging has, and the second pass
    ''' moves grouped staging rows into the result table. The Finally disposes web, so callers must
    ''' not use it after this returns.
    ''' </summary>
    Private Sub AddSiteVisitorsCompleteHitsInfoIntoDB(ByVal web As SPWeb)
        Try
            ' conn stays open for the whole method and carries the column queries, ALTERs, inserts
            ' and deletes; steps that must run while a reader is open elsewhere use their own
            ' connection.
            Using conn As New SqlConnection(_manager.ConnectionString)
                conn.Open()
                _currentIteration = 0
                Dim strUrl As String = web.ServerRelativeUrl
                ' Scope 3: walk every URL listed in ReportListOfURL, but only when the job's raw
                ' hit table has rows to consume.
                If (_manager.Scope = 3) Then
                    Try


                        Dim scon As New SqlConnection(_manager.ConnectionString)
                        Dim totalhitscount As Integer
                        Using scon
                            scon.Open()
                            ' Counts the job's raw hit rows; a count of zero skips the whole first
                            ' pass for this scope.
                            Using cmd As New SqlCommand((("select count([URL]) from ReportUsagePageHitsTable" & _manager.JobID) + ""), scon)
                                If scon.State = ConnectionState.Closed Then
                                    scon.Open()
                                End If
                                ' ExecuteScalar returns an Object, which is converted to Integer
                                ' here by implicit conversion.
                                totalhitscount = cmd.ExecuteScalar
                            End Using
                            If (totalhitscount > 0) Then

                                ' This distinct-row count becomes the progress total that
                                ' ProcessUpdater shows for each URL.
                                Using command As SqlCommand = New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", conn)

                                    _manager.TotalSiteCount = command.ExecuteScalar()

                                End Using

                                ' For URLs that share a prefix, descending order puts the longer
                                ' one first. Each web's pass deletes the hit rows it matched with
                                ' a prefix LIKE, so a subsite takes its own hits before its
                                ' parent's pattern could also match them.
                                Using command As SqlCommand = New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by URL desc", conn)
                                    Using reader As SqlDataReader = command.ExecuteReader()
                                        While reader.Read()
                                            Dim UrlToProcess As String = String.Empty
                                            ' A cancel request leaves the method at once. The
                                            ' Using blocks close the reader and connections and
                                            ' the Finally still disposes web, but staging rows
                                            ' already written are not rolled up.
                                            If _manager.IsCancelRequested(_manager.JobID) Then
                                                Exit Sub
                                            End If
                                            _currentIteration += 1
                                            Try

                                                ' Column 2 is AbsoluteUrl. A fresh SPSite and SPWeb
                                                ' are opened for each URL and disposed by the Using.
                                                UrlToProcess = reader.GetString(2)
                                                Using site As New SPSite(UrlToProcess), web1 As SPWeb = site.OpenWeb()
                                                    _manager.ProcessUpdater(web1.Title, "", "", _manager.TotalSiteCount, _currentIteration, 0, 0, _manager.JobID)
                                                    WriteMonthlySiteVisitorsInfoIntoDBUsingIISLog(web1)

                                                End Using
                                            Catch ex As Exception
                                                ' A failure on one URL is logged, and the loop
                                                ' continues with the next row.
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteVisitorsInfoIntoDB", New String() {"Processing usage page hits for every web", UrlToProcess, ex.Message})
                                                _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
                                            End Try
                                        End While
                                    End Using
                                End Using
                            End If
                            scon.Close()
                        End Using
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteVisitorsInfoIntoDB", New String() {"Scope 1", ex.Message})
                        _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
                    End Try
                ElseIf (_manager.Scope = 2) Then
                    Try
                        ' List.Reverse works in place, so this pass runs last-to-first; the second
                        ' pass reverses the list again and runs first-to-last.
                        ListOfUrlToCalculateData.Reverse()
                        _currentIteration = 0
                        For Each UrlToProcess As String In ListOfUrlToCalculateData
                            Try
                                _currentIteration += 1
                                If _manager.IsCancelRequested(_manager.JobID) Then
                                    Exit Sub
                                End If
                                Using site As New SPSite(UrlToProcess), web1 As SPWeb = site.OpenWeb()
                                    ' The progress total here is the length of the supplied list
                                    ' rather than TotalSiteCount.
                                    _manager.ProcessUpdater(web1.Title, "", "", ListOfUrlToCalculateData.Count, _currentIteration, 0, 0, _manager.JobID)
                                    WriteMonthlySiteVisitorsInfoIntoDBUsingIISLog(web1)

                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteVisitorsInfoIntoDB", New String() {"Scope 2 loop", ex.Message})
                                _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
                            End Try
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteVisitorsInfoIntoDB", New String() {"Scope 2", ex.Message})
                        _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
                    End Try
                ElseIf (_manager.Scope = 1) Then
                    _manager.ProcessUpdater(web.Title, "", "", 1, 1, 0, 0, _manager.JobID)
                    WriteMonthlySiteVisitorsInfoIntoDBUsingIISLog(web)

                End If

                ' Schema sync begins: newList2 receives the staging table's column names from the
                ' system catalog.
                Dim newList2 As New List(Of String)()
                Dim command2Col As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                command2Col = command2Col & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                command2Col = command2Col & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                command2Col = command2Col & "WHERE c.object_id = OBJECT_ID('SiteVisitorsMonthlyUsage')"
                Using command As SqlCommand = New SqlCommand(command2Col, conn)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read()
                            newList2.Add(reader.GetString(0))
                        End While
                    End Using
                End Using

                ' PageURL exists only in staging; the result table is grouped per web and user, so
                ' this column must not be copied across.
                newList2.Remove("PageURL")

                ' newList receives the result table's current column names.
                Dim newList As New List(Of String)()
                Dim command1Col As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                command1Col = command1Col & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                command1Col = command1Col & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                command1Col = command1Col & "WHERE c.object_id = OBJECT_ID('" & ("ReportSiteVisitorsMonthlyUsage" + _manager.JobID) & "')"
                Using command As SqlCommand = New SqlCommand(command1Col, conn)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read()
                            newList.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
                ' newList1 ends up holding the result columns that staging also has, while
                ' finalstring6 collects the result columns that staging lacks, which are dropped
                ' below.
                Dim newList1 As New List(Of String)(newList)
                Dim finalstring6 As New List(Of String)()
                For Each columnName As String In newList
                    If Not newList2.Contains(columnName) Then
                        newList1.Remove(columnName)
                        finalstring6.Add(columnName)
                    End If
                Next
                ' Id is the result table's identity column and does not exist in staging, so
                ' without this removal it would be dropped; jobId is kept as well.
                finalstring6.Remove("Id")
                finalstring6.Remove("jobId")
                If finalstring6.Count > 0 Then

                    For Each columnName As String In finalstring6
                        Dim ConstraintStr As String = String.Empty
                        ' Finds default constraints on columns with this name in any table; a
                        ' column cannot be dropped while a default constraint is bound to it.
                        ConstraintStr = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        ConstraintStr = ConstraintStr & " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        ConstraintStr = ConstraintStr & " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        ConstraintStr = ConstraintStr & " where c.Name = @ColumnName"
                        Using command2 As SqlCommand = New SqlCommand(ConstraintStr, conn)
                            command2.Parameters.AddWithValue("@ColumnName", columnName)
                            Using reader1 As SqlDataReader = command2.ExecuteReader()
                                If reader1.HasRows Then
                                    While reader1.Read()
                                        ' The DROP CONSTRAINT runs on a separate connection
                                        ' because reader1 is still open on conn, and without
                                        ' multiple active result sets a SqlConnection cannot run a
                                        ' second command while a reader is open on it.
                                        Using sqlcon As New SqlConnection(_manager.ConnectionString)
                                            sqlcon.Open()
                                            Using sqlcmd2 As New SqlCommand(("ALTER TABLE [ReportSiteVisitorsMonthlyUsage" + _manager.JobID & "]") + (" DROP CONSTRAINT [" + reader1.GetString(0) & "]  "), sqlcon)
                                                sqlcmd2.ExecuteNonQuery()
                                            End Using
                                        End Using
                                    End While
                                End If
                            End Using
                        End Using
                        Using sqlcmd1 As New SqlCommand(("Alter table ReportSiteVisitorsMonthlyUsage" + _manager.JobID & " drop column ") + (" [" + columnName & "]  "), conn)
                            sqlcmd1.ExecuteNonQuery()
                        End Using
                    Next
                End If

                ' Adds each staging column that the result table lacks, mainly month columns, as a
                ' nullable integer defaulting to 0. The insert below names no columns, so its
                ' select list must line up with the result table's columns in order.
                For Each columnName As String In newList2
                    If Not newList1.Contains(columnName) Then
                        newList.Add(columnName)
                        Dim sqlcomm As New SqlCommand(("Alter table ReportSiteVisitorsMonthlyUsage" + _manager.JobID & " add ") + (" [" + columnName & "] integer default 0 null "), conn)
                        sqlcomm.ExecuteNonQuery()

                    End If
                Next
                Dim strsuml As String = ""
                Dim jcount As Integer
                ' Builds the month-sum list from staging's columns after the first six fixed ones
                ' (jobId, webURL, webTitle, UserName, lastAccessedDate and totalHits, once PageURL
                ' is removed), which assumes the catalog returns columns in table order. For
                ' example, month columns A and B give "sum([A]) as [A],sum([B]) as [B],".
                For jcount = 6 To newList2.Count - 1
                    strsuml = strsuml + "sum([" + newList2(jcount) + "]) as [" + newList2(jcount) + "],"
                Next
                ' Cuts the trailing comma. With no month columns strsuml is empty, so LastIndexOf
                ' returns -1 and Remove throws; the outer Catch logs this, and the second pass is
                ' skipped.
                strsuml = strsuml.Remove(strsuml.LastIndexOf(","))

                ' Second pass, Scope 3: moves staging rows into the result table one listed web at
                ' a time, but only when staging has rows.
                If (_manager.Scope = 3) Then
                    Try


                        Dim scon As New SqlConnection(_manager.ConnectionString)
                        Dim totalhitscount As Integer
                        Using scon
                            scon.Open()
                            Using cmd As New SqlCommand("select count([WebURL]) from SiteVisitorsMonthlyUsage", scon)
                                totalhitscount = cmd.ExecuteScalar
                            End Using
                            If (totalhitscount > 0) Then


                                ' The reader keeps scon busy, so the insert and delete for each
                                ' URL run on conn. Descending ID order decides which web takes
                                ' shared-prefix rows first, because each web deletes what it
                                ' matched.
                                Using cmd As New SqlCommand("select distinct AbsoluteUrl,id from [ReportListOfURL]  order by ID desc", scon)
                                    Using reader As SqlDataReader = cmd.ExecuteReader()
                                        While reader.Read()
                                            If _manager.IsCancelRequested(_manager.JobID) Then


                                                Exit Sub
                                            End If
                                            Dim AbsoluteUrl As String = String.Empty
                                            Dim WebRelativeUrl As String = String.Empty
                                            Try
                                                AbsoluteUrl = reader.GetString(0)
                                                ' AbsolutePath turns the listed absolute URL into
                                                ' its server-relative path, which is the form that
                                                ' staged PageURL values begin with.
                                                WebRelativeUrl = New Uri(AbsoluteUrl).AbsolutePath

                                                ' Inserts one row per web URL, title and user from
                                                ' the staging rows under this path, holding the
                                                ' latest access date, the summed hits and each
                                                ' month's summed count. Because no target columns
                                                ' are named, SQL Server skips the identity Id and
                                                ' fills the remaining columns in table order,
                                                ' starting with the job id literal.
                                                Using cmd1 As New SqlCommand((((("insert into ReportSiteVisitorsMonthlyUsage" + _manager.JobID & " select ") + _manager.JobID & ",[webURL],[webTitle],[UserName], MAX([lastAccessedDate]) as [lastAccessedDate],SUM([totalHits]) as [totalHits],") + strsuml & " FROM [SiteVisitorsMonthlyUsage]   where [PageURL] like @PageUrl group by [webURL],[webTitle],[userName]  ")), conn)
                                                    cmd1.Parameters.AddWithValue("@PageUrl", WebRelativeUrl & "%")
                                                    cmd1.ExecuteNonQuery()
                                                End Using
                                                ' Deleting the moved rows stops a later web whose
                                                ' path is a prefix of this one from counting them
                                                ' again.
                                                Using cmd2 As New SqlCommand("Delete from SiteVisitorsMonthlyUsage where [PageURL] like @PageUrl ", conn)
                                                    cmd2.Parameters.AddWithValue("@PageUrl", WebRelativeUrl & "%")
                                                    cmd2.ExecuteNonQuery()
                                                End Using
                                            Catch ex As Exception
                                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteHitsSummaryInfoIntoDB", New String() {"Processing usage page hits for every web", WebRelativeUrl, ex.Message})
                                                _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
                                            End Try
                                        End While
                                    End Using

                                End Using
                            End If
                            scon.Close()
                        End Using
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteVisitorsInfoIntoDB", New String() {"Scope 1", ex.Message})
                        _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
                    End Try

                ElseIf (_manager.Scope = 2) Then
                    Try

                        ' Reversing a second time restores the list's original order for this
                        ' pass.
                        ListOfUrlToCalculateData.Reverse()

                        For Each UrlToProcess As String In ListOfUrlToCalculateData
                            Try

                                If _manager.IsCancelRequested(_manager.JobID) Then

                                    Exit Sub
                                End If
                                Dim WebRelativeUrl As String = String.Empty
                                ' Same roll-up as for Scope 3, keyed on the path of each supplied
                                ' URL.
                                WebRelativeUrl = New Uri(UrlToProcess).AbsolutePath

                                Using cmd1 As New SqlCommand((((("insert into ReportSiteVisitorsMonthlyUsage" + _manager.JobID & " select ") + _manager.JobID & ",[webURL],[webTitle],[UserName], MAX([lastAccessedDate]) as [lastAccessedDate],SUM([totalHits]) as [totalHits],") + strsuml & " FROM [SiteVisitorsMonthlyUsage]   where [PageURL] like @PageUrl group by [webURL],[webTitle],[userName]  ")), conn)
                                    cmd1.Parameters.AddWithValue("@PageUrl", WebRelativeUrl & "%")
                                    cmd1.ExecuteNonQuery()
                                End Using
                                Using cmd2 As New SqlCommand("Delete from SiteVisitorsMonthlyUsage where [PageURL] like @PageUrl ", conn)
                                    cmd2.Parameters.AddWithValue("@PageUrl", WebRelativeUrl & "%")
                                    cmd2.ExecuteNonQuery()
                                End Using

                            Catch ex As Exception

                                ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteVisitorsInfoIntoDB", New String() {"Scope 2 loop", ex.Message})
                                _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
                            End Try

                        Next

                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteVisitorsInfoIntoDB", New String() {"Scope 2", ex.Message})
                        _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
                    End Try
                ElseIf (_manager.Scope = 1) Then
                    ' Scope 1 uses the passed web's own server-relative URL as the prefix.
                    strUrl = web.ServerRelativeUrl
                    Using cmd1 As New SqlCommand((((("insert into ReportSiteVisitorsMonthlyUsage" + _manager.JobID & " select ") + _manager.JobID & ",[webURL],[webTitle],[UserName], MAX([lastAccessedDate]) as [lastAccessedDate],SUM([totalHits]) as [totalHits],") + strsuml & " FROM [SiteVisitorsMonthlyUsage]   where [PageURL] like @PageUrl group by [webURL],[webTitle],[userName]  ")), conn)
                        cmd1.Parameters.AddWithValue("@PageUrl", strUrl & "%")
                        cmd1.ExecuteNonQuery()
                    End Using
                    Using cmd2 As New SqlCommand("Delete from SiteVisitorsMonthlyUsage where [PageURL] like @PageUrl ", conn)
                        cmd2.Parameters.AddWithValue("@PageUrl", strUrl & "%")
                        cmd2.ExecuteNonQuery()
                    End Using
                End If


                ' Reloads the result table's columns, which now include any month columns added
                ' above.
                newList1.Clear()
                Dim command1ColFinal As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                command1ColFinal = command1ColFinal & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                command1ColFinal = command1ColFinal & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                command1ColFinal = command1ColFinal & "WHERE c.object_id = OBJECT_ID('" & ("ReportSiteVisitorsMonthlyUsage" + _manager.JobID) & "')"
                Using sqlcommsc As SqlCommand = New SqlCommand(command1ColFinal, conn)
                    Using readers As SqlDataReader = sqlcommsc.ExecuteReader()
                        While readers.Read()
                            newList1.Add(readers.GetString(0))
                        End While
                    End Using
                End Using
                ' Takes the text and date columns out of the list before it is passed, together
                ' with the result table name, to UpdateTableNullValuesToZero.
                newList1.Remove("webURL")
                newList1.Remove("webTitle")
                newList1.Remove("UserName")
                newList1.Remove("lastAccessedDate")
                newList1.Remove("jobID")
                db.UpdateTableNullValuesToZero(conn, newList1, ("ReportSiteVisitorsMonthlyUsage" + _manager.JobID) + "")
                conn.Close()
            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteVisitorsInfoIntoDB()", New String() {ex.Message & vbTab & web.Url})
            _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
        Finally
            ' Disposes the web the caller passed in, whether or not the work succeeded.
            web.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Consumes the job's raw hit rows under one web. It folds them in memory into one row per page
    ''' and user, each holding a hit total, the latest access date and a count column per month. It
    ''' then bulk-copies those rows into SiteVisitorsMonthlyUsage, creating or widening that table
    ''' first, and finally deletes the raw rows it read.
    ''' </summary>
    Private Sub WriteMonthlySiteVisitorsInfoIntoDBUsingIISLog(ByVal web As SPWeb)
        Try


            ' collist records dt's columns in order. It drives both the staging CREATE (its
            ' entries from index 6 on) and the bulk-copy mappings, so every column added to dt
            ' must be added here as well.
            Dim collist As New List(Of String)()
            'DataTable With Zero Row
            Dim dt As New DataTable("Worktable")
            dt.Columns.Add("jobId", Type.GetType("System.Int32"))
            dt.Columns.Add("webURL", Type.GetType("System.String"))
            dt.Columns.Add("webTitle", Type.GetType("System.String"))
            ' PageURL and UserName go into the key array, and Rows.Find below looks up rows by
            ' that pair.
            Dim pks(2) As DataColumn
            Dim column = New DataColumn()
            'Set the ColumnDataType
            column.DataType = Type.GetType("System.String")
            'Set the ColumnName
            column.ColumnName = "PageURL"
            'Add column to the DataTable
            dt.Columns.Add(column)
            pks(0) = column
            column = New DataColumn()
            column.DataType = Type.GetType("System.String")
            column.ColumnName = "UserName"
            dt.Columns.Add(column)
            pks(1) = column
            collist.Add("jobId")
            collist.Add("webURL")
            collist.Add("webTitle")
            collist.Add("PageURL")
            dt.Columns.Add("lastAccessedDate", Type.GetType("System.DateTime"))
            dt.Columns.Add("totalHits", Type.GetType("System.Int32"))

            collist.Add("UserName")
            collist.Add("lastAccessedDate")
            collist.Add("totalHits")
            dt.PrimaryKey = pks
            ' Every row built here stores the web's full URL and title next to the page URL.
            Dim UrlToProcess As String = web.Url
            Dim webtitle As String = web.Title


            Using conn1 As New SqlConnection(_manager.ConnectionString)
                conn1.Open()
                Dim strUrl As String = web.ServerRelativeUrl
                ' Reads the raw rows whose url starts with the web's server-relative path, so a
                ' parent web also matches its subsites' rows unless those were already consumed
                ' and deleted. Columns are read by position: 0 is the url, 1 the user name, 2 the
                ' access time and 3 the hit count.
                Using AddRecord As New SqlCommand(("Select * from ReportUsagePageHitsTable" + _manager.JobID & " where url like @Url  "), conn1)
                    AddRecord.Parameters.AddWithValue("@Url", strUrl & "%")
                    Using readers As SqlDataReader = AddRecord.ExecuteReader()
                        Dim str As String = String.Empty
                        While readers.Read()
                            If _manager.IsCancelRequested(_manager.JobID) Then
                                Exit Sub
                            End If
                            str = readers.GetString(0)
                            Dim str1 As String = readers.GetString(1)
                            ' Looks up an existing aggregate row for this page and user.
                            Dim drRow As DataRow = dt.Rows.Find(New [Object]() {str, str1})
                            If drRow Is Nothing Then
                                Dim vurl As String = readers.GetString(0)
                                Dim vusername As String = readers.GetString(1)
                                Dim vlastaccessdate2 As DateTime = readers.GetDateTime(2)
                                ' Round-trips the value through the short date string to drop the
                                ' time part.
                                Dim vlastaccessdate As Date = CDate(vlastaccessdate2.ToShortDateString)
                                vlastaccessdate2 = readers.GetDateTime(2)
                                Dim Monthname As String = vlastaccessdate2.ToString("MM")
                                vlastaccessdate2 = readers.GetDateTime(2)
                                Dim Year As String = vlastaccessdate2.ToString("yyyy")
                                ' The month column's name is the month helper's result followed by
                                ' the four-digit year, so each month of each year gets its own
                                ' column.
                                Dim MonthNameinWord As String = db.SelectMonthName(Monthname)
                                ' A new month column is Int32 with default 0 and is appended to
                                ' collist, so it is created in staging and mapped in the bulk
                                ' copy.
                                If Not dt.Columns.Contains(MonthNameinWord + Year) Then
                                    dt.Columns.Add(MonthNameinWord + Year, Type.GetType("System.Int32"))
                                    dt.Columns(MonthNameinWord + Year).DefaultValue = 0
                                    collist.Add(MonthNameinWord + Year)
                                End If
                                ' Values follow dt's column order. The month column is set to 1,
                                ' so month columns count raw rows while totalHits sums column 3.
                                ' For example, two rows for one page and user in the same month
                                ' with hits 3 and 5 end up as totalHits 8 with that month's column
                                ' at 2.
                                Dim newRow As DataRow = dt.Rows.Add(New [Object]() {_manager.JobID, UrlToProcess, webtitle, vurl, vusername, vlastaccessdate.ToShortDateString, readers.GetInt32(3)})
                                newRow(MonthNameinWord + Year) = 1
                            Else
                                Dim vurl As String = readers.GetString(0)
                                Dim vusername As String = readers.GetString(1)
                                Dim cHit As Integer = readers.GetInt32(3)
                                Dim vlastaccessdate2 As DateTime = readers.GetDateTime(2)
                                Dim vlastaccessdate As Date = CDate(vlastaccessdate2.ToShortDateString)
                                ' Keeps whichever access date is later: the one already stored or
                                ' this row's.
                                If drRow("lastAccessedDate").date > (vlastaccessdate.Date) Then
                                    vlastaccessdate = CDate(drRow("lastAccessedDate"))
                                ElseIf drRow("lastAccessedDate").date <= (vlastaccessdate.Date) Then
                                    vlastaccessdate = vlastaccessdate
                                End If
                                vlastaccessdate2 = readers.GetDateTime(2)
                                Dim Monthname As String = vlastaccessdate2.ToString("MM")
                                vlastaccessdate2 = readers.GetDateTime(2)
                                Dim Year As String = vlastaccessdate2.ToString("yyyy")
                                Dim MonthNameinWord As String = db.SelectMonthName(Monthname)
                                If dt.Columns.Contains(MonthNameinWord + Year) Then
                                    drRow.BeginEdit()
                                    drRow("totalHits") += cHit
                                    drRow("lastAccessedDate") = vlastaccessdate.ToShortDateString
                                    ' Rows added before this month column existed hold DBNull in
                                    ' it rather than the default, so the value is set to 0 before
                                    ' adding 1.
                                    If drRow(MonthNameinWord + Year) Is DBNull.Value Then
                                        drRow(MonthNameinWord + Year) = 0
                                    End If
                                    drRow(MonthNameinWord + Year) += 1

                                    drRow.EndEdit()
                                Else
                                    ' First row of this month for an existing page and user: the
                                    ' column is created here and set to 1 on this row.
                                    dt.Columns.Add(MonthNameinWord + Year, Type.GetType("System.String"))
                                    dt.Columns(MonthNameinWord + Year).DefaultValue = 0
                                    collist.Add(MonthNameinWord + Year)
                                    drRow.BeginEdit()
                                    drRow("lastAccessedDate") = vlastaccessdate.ToShortDateString
                                    drRow("totalHits") += cHit
                                    drRow(MonthNameinWord + Year) = 1
                                    drRow.EndEdit()
                                End If
                            End If
                        End While
                    End Using
                End Using
                Dim str2 As String = String.Empty
                ' Builds the staging CREATE body from the fixed text and date columns, then each
                ' collist entry from index 6 on (totalHits and the month columns) as a nullable
                ' integer defaulting to 0. With one month column M, the body ends in "[totalHits]
                ' integer default 0 null   ,[M] integer default 0 null   ,"; the last comma is
                ' then cut and a closing parenthesis appended.
                str2 = "[jobId] int,[webURL] nvarchar(max),[webTitle] nvarchar(max),[PageURL] nvarchar(max),[UserName] nvarchar(max),[lastAccessedDate] Datetime,"
                Dim jcount As Integer
                For jcount = 6 To collist.Count - 1
                    str2 = str2 + "[" + collist(jcount) + "] integer default 0 null   ,"
                Next
                str2 = str2.Remove(str2.LastIndexOf(","))
                str2 = str2 + ") "


                ' The staging table's name carries no job id, so it is created once and shared by
                ' every web written here until the roll-up drains it.
                If Not db.DoesTableExistsInDatabase(conn1, "SiteVisitorsMonthlyUsage", "") Then
                    Using crtcmd As New SqlCommand(("Create table SiteVisitorsMonthlyUsage( " + str2) & "", conn1)
                        crtcmd.ExecuteNonQuery()
                    End Using
                End If
                Dim newList10 As New List(Of String)()
                Dim str5 = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                str5 = str5 & "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                str5 = str5 & "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                str5 = str5 & "WHERE c.object_id = OBJECT_ID('SiteVisitorsMonthlyUsage')"

                Using sqlcom3 As SqlCommand = New SqlCommand(str5, conn1)
                    Using reader6 As SqlDataReader = sqlcom3.ExecuteReader()
                        While reader6.Read()
                            newList10.Add(reader6.GetString(0))
                        End While
                    End Using
                End Using
                Dim newList11 As New List(Of String)(collist)

                ' Adds to staging any collist column it lacks, such as month columns first seen in
                ' this web's rows.
                For Each columnName As String In newList11
                    If Not newList10.Contains(columnName) Then
                        If Not collist.Contains(columnName) Then
                            collist.Add(columnName)
                        End If
                        Using sqlcomm1 As New SqlCommand(("Alter table SiteVisitorsMonthlyUsage" + " add ") + (" [" + columnName & "] integer default 0 null "), conn1)
                            sqlcomm1.ExecuteNonQuery()
                        End Using
                    End If
                Next

                ' Maps each collist name to the same-named staging column. A timeout of 0 removes
                ' the time limit, and the batch size sends all rows in one batch.
                Using bulkcopy As New SqlBulkCopy(conn1)
                    bulkcopy.BulkCopyTimeout = 0
                    For Each str As String In collist
                        If str <> "Id" Then
                            bulkcopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(str, str))
                        End If

                    Next
                    bulkcopy.BatchSize = dt.Rows.Count
                    bulkcopy.DestinationTableName = "SiteVisitorsMonthlyUsage"

                    bulkcopy.WriteToServer(dt)

                    bulkcopy.Close()
                End Using
                dt.Rows.Clear()

                ' Deleting the consumed raw rows with the same prefix stops a later parent-web
                ' pass from counting them again. This step runs only after the bulk copy has
                ' succeeded, because any exception jumps to the Catch.
                Using AddRecord1 As New SqlCommand(("Delete from ReportUsagePageHitsTable" + _manager.JobID & " where url like @Url  "), conn1)
                    AddRecord1.Parameters.AddWithValue("@Url", strUrl & "%")
                    AddRecord1.ExecuteNonQuery()
                End Using
                conn1.Close()


            End Using

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteVisitorsMonthlyUsageDataCollector", "WriteMonthlySiteVisitorsInfoIntoDBUsingIISLog()", New String() {ex.Message})
            _manager._reportLogWriter.WriteToLog((_manager.JobID.ToString()), _manager.Url, New String() {"", ex.Message})
        Finally
            ' Disposes the SPWeb passed in, even when the work failed.
            web.Dispose()
        End Try
    End Sub

End Class
