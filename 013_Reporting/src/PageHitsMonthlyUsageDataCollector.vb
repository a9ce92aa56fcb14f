' Builds a per-job table of monthly page hits, ReportPageHitsMonthlyUsage plus the job ID, from
' rows already staged in ReportUsagePageHitsTable plus the job ID. The manager's Scope decides
' which webs are processed: scope 1 uses the passed web, scope 2 the URL list given to the
' constructor, and scope 3 every distinct URL in ReportListOfURL. Each web goes to
' WriteMonthlyPageHitsInfoIntoDBUsingIISLog, which folds that web's staged rows into one row per
' page with a column per month, creates or widens the target table, bulk-copies the rows and
' deletes the staged rows it used. Every column name those calls produce is gathered in the
' ColumnList field. Only after all webs are done does WriteMonthlyPageHitsInfoIntoDB drop table
' columns missing from that field and pass the numeric ones to UpdateTableNullValuesToZero, so the
' per-web calls must come first.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.WebControls
Imports Microsoft.SharePoint.WebPartPages
Imports Microsoft.SharePoint.WebPartPages.Communication
Imports System
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Public Class PageHitsMonthlyUsageDataCollector
    Implements ICollectReport
    Private reportManager As IReportManager

    Dim Dt As New DataTable
    Dim Da As New SqlDataAdapter
    Dim sqlConnection1 As SqlConnection
    ''' <summary>
    ''' URLs processed when Scope is 2. The constructor keeps the caller's list object itself rather
    ''' than a copy, so the in-place Reverse in scope 2 reorders the caller's list as well.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Union of every column name produced by WriteMonthlyPageHitsInfoIntoDBUsingIISLog on this
    ''' instance, plus Id. The cleanup step treats any table column absent from it as removable.
    ''' Nothing here clears it, so it keeps growing across calls on the same instance.
    ''' </summary>
    Dim ColumnList As New List(Of String)
    ''' <summary>
    ''' One-based progress counter passed to ProcessUpdater. It is reset at the start of each run.
    ''' </summary>
    Dim totalSiteProcessed As Integer = 0
    Public Sub New(ByVal manager As IReportManager, ByVal list As List(Of String))
        Me.reportManager = manager
        Me.reportManager.Category = "Site"
        ListOfUrlToCalculateData = list
    End Sub

    ''' <summary>
    ''' Only web is used; list, listItem and webApplication are ignored. Exceptions are written to
    ''' both the error log and the job's report log and are not rethrown.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                Exit Sub
            End If
            WriteMonthlyPageHitsInfoIntoDB(web)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsMonthlyUsageDataCollector", "CollectReportData()", web.Url, ex.Message)
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)

        End Try
    End Sub

    ''' <summary>
    ''' Runs the scope-specific per-web collection, then reconciles the monthly table's columns with
    ''' ColumnList. The passed web is disposed in Finally in every scope, even scopes 2 and 3 that
    ''' open their own webs, so callers must not use it after this call.
    ''' </summary>
    Private Sub WriteMonthlyPageHitsInfoIntoDB(ByVal web As SPWeb)
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                Exit Sub
            End If
            Dim columnNames As New List(Of String)
            totalSiteProcessed = 0
            If reportManager.Scope = 3 Then
                Try
                    Dim totalSiteCount As Integer
                    Using Con As New SqlConnection(reportManager.ConnectionString)
                        Con.Open()
                        ' Staged rows are counted first. With none, no URLs are enumerated,
                        ' TotalSiteCount is left unchanged and only the column reconciliation
                        ' runs.
                        Using sqlCmd As New SqlCommand("select count([URL]) from ReportUsagePageHitsTable" & reportManager.JobID & "", Con)
                            totalSiteCount = sqlCmd.ExecuteScalar()
                        End Using
                        If totalSiteCount > 0 Then
                            ' Counts the same distinct rows the reader below returns, so
                            ' TotalSiteCount equals the number of ProcessUpdater steps.
                            Using sqlCmd4 As New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", Con)
                                reportManager.TotalSiteCount = sqlCmd4.ExecuteScalar()

                            End Using
                            ' Descending order puts a value that extends another, such as
                            ' /sites/a/b, before /sites/a. Each processed web deletes its staged
                            ' rows by prefix, so a child's rows are consumed before the parent's
                            ' prefix query could match them too.
                            Using sqlCmd3 As New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by URL desc", Con)
                                Using Dr2 As SqlDataReader = sqlCmd3.ExecuteReader
                                    While Dr2.Read 'Loading Site and Subsites
                                        ' Exit Sub here still closes the reader and connection
                                        ' through Using, and Finally still disposes web. The
                                        ' column reconciliation below is skipped.
                                        If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                                            Exit Sub
                                        End If
                                        Dim WebUrl As String = String.Empty
                                        ' The counter is bumped before the web opens, so a web
                                        ' that fails to open still advances the progress count.
                                        totalSiteProcessed += 1
                                        Try
                                            ' Column 2 is AbsoluteUrl; OpenWeb without arguments
                                            ' opens the web at exactly that URL.
                                            WebUrl = Dr2.GetString(2)
                                            Using site As New SPSite(WebUrl), spWeb As SPWeb = site.OpenWeb()
                                                reportManager.ProcessUpdater(spWeb.Title, "", "", reportManager.TotalSiteCount, totalSiteProcessed, 0, 0, reportManager.JobID)
                                                WriteMonthlyPageHitsInfoIntoDBUsingIISLog(spWeb)
                                            End Using
                                        Catch ex As Exception
                                            ' A failure for one web is logged, and the loop
                                            ' continues with the next URL.
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsMonthlyUsageDataCollector", "WriteMonthlyPageHitsInfoIntoDB", "Processing usage page hits for every web", WebUrl, ex.Message)
                                            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
                                        End Try
                                    End While
                                End Using
                            End Using
                        End If
                        Con.Close()
                    End Using
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsMonthlyUsageDataCollector", "WriteMonthlyPageHitsInfoIntoDB", "Scope 1", ex.Message)
                    reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
                End Try
            Else
                If reportManager.Scope = 2 Then
                    Try
                        ListOfUrlToCalculateData.Reverse() 'To show list as like it is showing on Treeview Control
                        totalSiteProcessed = 0
                        For Each WebUrl As String In ListOfUrlToCalculateData
                            Try
                                totalSiteProcessed += 1
                                If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                                    Exit Sub
                                End If
                                Using site As New SPSite(WebUrl), spWeb As SPWeb = site.OpenWeb()
                                    ' The total is the list count, so progress runs from 1 to N
                                    ' over the list.
                                    reportManager.ProcessUpdater(spWeb.Title, "", "", ListOfUrlToCalculateData.Count, totalSiteProcessed, 0, 0, reportManager.JobID)
                                    WriteMonthlyPageHitsInfoIntoDBUsingIISLog(spWeb)
                                End Using
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsMonthlyUsageDataCollector", "WriteMonthlyPageHitsInfoIntoDB", "Scope 2 loop", ex.Message)
                                reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
                            End Try
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsMonthlyUsageDataCollector", "WriteMonthlyPageHitsInfoIntoDB", "Scope 2", ex.Message)
                        reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
                    End Try
                ElseIf reportManager.Scope = 1 Then
                    ' Scope 1 processes only the passed web, reported as step 1 of 1.
                    reportManager.ProcessUpdater(web.Title, "", "", 1, 1, 0, 0, reportManager.JobID)
                    WriteMonthlyPageHitsInfoIntoDBUsingIISLog(web)
                End If
            End If
            ' Reconciliation runs after every scope branch. It depends on the calls above having
            ' filled ColumnList.
            columnNames.Clear()
            ' Reads the monthly table's column names from the catalog. If the table does not
            ' exist, OBJECT_ID yields NULL, no names come back, and only the final null-to-zero
            ' call runs, with an empty list.
            Dim StrCmdText As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
            StrCmdText += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
            StrCmdText += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
            StrCmdText += "WHERE c.object_id = OBJECT_ID('ReportPageHitsMonthlyUsage" & reportManager.JobID & "')"
            Using connectionColumsAndDefaultValue As New SqlConnection(reportManager.ConnectionString)
                connectionColumsAndDefaultValue.Open()
                Using command As New SqlCommand(StrCmdText, connectionColumsAndDefaultValue)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read
                            columnNames.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
                ' Iterates a copy because columnNames is modified inside the loop.
                Dim allCoulmOfTable As New List(Of String)(columnNames)
                Dim DeletedColumnList As New List(Of String)
                For Each colum As String In allCoulmOfTable
                    ' A column the table has but no processed web produced is queued for dropping
                    ' and left out of the null-to-zero list.
                    If ColumnList.Contains(colum) = False Then
                        DeletedColumnList.Add(colum)
                        columnNames.Remove(colum)
                    End If
                Next
                If DeletedColumnList.Count > 0 Then
                    For Each Deletedcolum As String In DeletedColumnList
                        Dim StrdropConstingValueCmd As String = String.Empty
                        ' SQL Server refuses to drop a column that still has a default constraint,
                        ' so any such constraint is found and dropped first.
                        StrdropConstingValueCmd = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        StrdropConstingValueCmd += " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        StrdropConstingValueCmd += " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        StrdropConstingValueCmd += " where c.Name = @ColumnName"
                        Using sqlCmd As New SqlCommand(StrdropConstingValueCmd, connectionColumsAndDefaultValue)
                            sqlCmd.Parameters.AddWithValue("@ColumnName", Deletedcolum)
                            Using rdc As SqlDataReader = sqlCmd.ExecuteReader()
                                If rdc.HasRows Then
                                    While rdc.Read
                                        ' A second connection is needed because rdc still holds an
                                        ' open reader on connectionColumsAndDefaultValue. Without
                                        ' MARS, that connection cannot run another command while
                                        ' the reader is active.
                                        Using Con As New SqlConnection(reportManager.ConnectionString)
                                            Con.Open()
                                            ' Closing brackets in names are doubled so the
                                            ' bracketed identifier stays intact.
                                            Dim StrdropConstingCmd = "ALTER TABLE [ReportPageHitsMonthlyUsage" & reportManager.JobID & "] DROP CONSTRAINT [" & rdc.GetString(0).Replace("]", "]]") & "]  "
                                            Using sqlCmd1 As New SqlCommand(StrdropConstingCmd, Con)
                                                sqlCmd1.ExecuteNonQuery()
                                            End Using
                                            Con.Close()
                                        End Using
                                    End While
                                End If
                            End Using
                        End Using
                        ' Runs on the original connection, after rdc has been closed.
                        Using sqlCmd As New SqlCommand("Alter table ReportPageHitsMonthlyUsage" & reportManager.JobID & " drop column  [" & Deletedcolum.Replace("]", "]]") & "]  ", connectionColumsAndDefaultValue)
                            sqlCmd.ExecuteNonQuery()
                        End Using
                    Next
                End If
                ' Removing the text, date and jobId columns leaves Id, totalHits and the month
                ' columns for UpdateTableNullValuesToZero.
                columnNames.Remove("webURL")
                columnNames.Remove("webTitle")
                columnNames.Remove("PageURL")
                columnNames.Remove("lastAccessedDate")
                columnNames.Remove("jobId")
                objCommonFunctions.UpdateTableNullValuesToZero(connectionColumsAndDefaultValue, columnNames, "ReportPageHitsMonthlyUsage" & reportManager.JobID & "")
                connectionColumsAndDefaultValue.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsMonthlyUsageDataCollector", "WriteMonthlyPageHitsInfoIntoDB()", ex.Message + vbTab + web.Url)
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
        Finally
            web.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Aggregates the staged rows whose url starts with this web's server-relative URL into one row
    ''' per page, then writes them to the monthly table. Afterwards it deletes the staged rows it
    ''' read, so each staged row is counted once.
    ''' </summary>
    Private Sub WriteMonthlyPageHitsInfoIntoDBUsingIISLog(ByVal web As SPWeb)
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                Exit Sub
            End If
            ' This local list shadows the field. It records the worktable's columns in insertion
            ' order, and the positions matter: index 5 onward become integer SQL columns.
            Dim ColumnList As New List(Of String)

            Dim worktable As New DataTable("Worktable")
            worktable.Columns.Add("jobId", Type.GetType("System.Int32"))
            worktable.Columns.Add("webURL", Type.GetType("System.String"))
            worktable.Columns.Add("webTitle", Type.GetType("System.String"))

            ' The worktable is keyed on PageURL so that Rows.Find can merge repeated entries for
            ' the same page into one row.
            Dim PrimaryKeyColumnOfWorkTable1(1) As DataColumn
            Dim column As New DataColumn
            column.DataType = System.Type.GetType("System.String")
            column.ColumnName = "PageURL"
            worktable.Columns.Add(column)
            PrimaryKeyColumnOfWorkTable1(0) = column
            ColumnList.Add("jobId")
            ColumnList.Add("webURL")
            ColumnList.Add("webTitle")
            ColumnList.Add("PageURL")
            worktable.Columns.Add("lastAccessedDate", Type.GetType("System.DateTime"))
            worktable.Columns.Add("totalHits", Type.GetType("System.Int32"))
            ColumnList.Add("lastAccessedDate")
            ColumnList.Add("totalHits")
            worktable.PrimaryKey = PrimaryKeyColumnOfWorkTable1
            Dim webURL As String = web.Url
            Dim webTitle As String = web.Title
            Using connectionCoreData As New SqlConnection(reportManager.ConnectionString) 'Core DATA
                connectionCoreData.Open()
                Dim weburl1 As String = web.ServerRelativeUrl
                ' LIKE with the server-relative URL plus % is a prefix match. It also picks up
                ' rows for webs below this one unless they were deleted earlier.
                Using CommandCoreData As New SqlCommand("Select * from ReportUsagePageHitsTable" & reportManager.JobID & " where url like @WebUrl and jobID = " & reportManager.JobID & "  ", connectionCoreData)
                    CommandCoreData.Parameters.AddWithValue("@WebUrl", weburl1 & "%")

                    Using Rd As SqlDataReader = CommandCoreData.ExecuteReader()
                        While Rd.Read
                            If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                                Exit Sub
                            End If
                            Dim FoundRows As DataRow
                            ' Staged columns are read by position: 0 is the page URL, 2 the access
                            ' time, 3 the hit count.
                            FoundRows = worktable.Rows.Find(New Object() {Rd.GetString(0)})
                            If FoundRows Is Nothing Then
                                Dim pageVisitedDate As Date = Rd.GetDateTime(2)
                                ' Assigning the short date string back to a Date drops the time of
                                ' day.
                                Dim visitedDate As Date = pageVisitedDate.ToShortDateString
                                Dim visitedMonthNo As String = Rd.GetDateTime(2).ToString("MM")
                                Dim visitedYear As String = Rd.GetDateTime(2).ToString("yyyy")
                                ' The month column name is SelectMonthName's result for the
                                ' two-digit month, followed by the four-digit year.
                                Dim visitedMonthName As String = objCommonFunctions.SelectMonthName(visitedMonthNo)
                                If Not (worktable.Columns.Contains(visitedMonthName + visitedYear)) Then
                                    worktable.Columns.Add(visitedMonthName + visitedYear, Type.GetType("System.Int32"))
                                    ' DefaultValue is set only after the column is added, so rows
                                    ' already in the worktable hold DBNull in it. That is why the
                                    ' update branch tests for DBNull.
                                    worktable.Columns(visitedMonthName + visitedYear).DefaultValue = 0
                                    ColumnList.Add(visitedMonthName + visitedYear)
                                End If
                                Dim newRow As DataRow = worktable.Rows.Add(reportManager.JobID, webURL, webTitle, Rd.GetString(0), visitedDate.ToShortDateString, Rd.GetInt32(3))
                                ' Month columns count staged rows, not hits. For example, a page
                                ' with rows (a January, 5 hits), (the same January, 3 hits) and (a
                                ' February, 2 hits) ends with totalHits 10, that January's column
                                ' at 2 and that February's column at 1.
                                newRow.Item(visitedMonthName + visitedYear) = 1
                            Else
                                Dim accessedpage As String = Rd.GetString(0)
                                Dim totalHits As Integer = Rd.GetInt32(3)
                                Dim pageLastAccessedDate As Date = Rd.GetDateTime(2)
                                Dim lastAccessedDate As Date = pageLastAccessedDate.ToShortDateString
                                ' Keeps the later of the stored and incoming dates; the ElseIf
                                ' branch keeps the incoming one.
                                If FoundRows.Item("lastAccessedDate").date > lastAccessedDate.Date Then
                                    lastAccessedDate = FoundRows.Item("lastAccessedDate")
                                ElseIf FoundRows.Item("lastAccessedDate").date <= lastAccessedDate.Date Then
                                    lastAccessedDate = lastAccessedDate
                                End If
                                Dim visitedMonthNo As String = Rd.GetDateTime(2).ToString("MM")
                                Dim visitedYear As String = Rd.GetDateTime(2).ToString("yyyy")
                                Dim visitedMonthName As String = objCommonFunctions.SelectMonthName(visitedMonthNo)
                                If worktable.Columns.Contains(visitedMonthName + visitedYear) Then

                                    FoundRows.BeginEdit()
                                    FoundRows.Item("totalHits") += totalHits
                                    FoundRows.Item("lastAccessedDate") = lastAccessedDate.ToShortDateString
                                    ' DBNull here means this page's row was added before this
                                    ' month column existed.
                                    If FoundRows.Item(visitedMonthName + visitedYear) Is System.DBNull.Value Then
                                        FoundRows.Item(visitedMonthName + visitedYear) = 0
                                    End If
                                    FoundRows.Item(visitedMonthName + visitedYear) += 1
                                    FoundRows.EndEdit()

                                Else
                                    ' A month first seen on an already-stored page. The other rows
                                    ' get DBNull in this column, and the bulk copy writes those as
                                    ' NULL.
                                    worktable.Columns.Add(visitedMonthName + visitedYear, Type.GetType("System.String"))
                                    worktable.Columns(visitedMonthName + visitedYear).DefaultValue = 0
                                    ColumnList.Add(visitedMonthName + visitedYear)

                                    FoundRows.BeginEdit()
                                    FoundRows.Item("lastAccessedDate") = lastAccessedDate.ToShortDateString
                                    FoundRows.Item("totalHits") += totalHits
                                    FoundRows.Item(visitedMonthName + visitedYear) = 1
                                    FoundRows.EndEdit()

                                End If

                            End If
                        End While
                    End Using
                End Using
                Dim strcmd1 As String = String.Empty
                ' Fixed part of the CREATE column list. Id is an identity column whose values come
                ' from the server.
                strcmd1 = "[Id] int identity(1,1), [webURL] nvarchar(max),[webTitle] nvarchar(max),[PageURL] nvarchar(max),[lastAccessedDate] Datetime,"
                ' Starts at index 5 to skip jobId, webURL, webTitle, PageURL and lastAccessedDate,
                ' so totalHits and each month become integer columns with default 0. jobId is
                ' therefore not created here; the ALTER loop below adds it.
                For i As Integer = 5 To ColumnList.Count - 1
                    strcmd1 += "[" & ColumnList(i).Replace("]", "]]") & "] integer default 0 null   ,"
                Next
                ' Cuts the list at its last comma. For example, "...[totalHits] integer default 0
                ' null   ," becomes "...[totalHits] integer default 0 null   " before ") " closes
                ' the list.
                strcmd1 = strcmd1.Remove(strcmd1.LastIndexOf(","))
                strcmd1 += ") "
                ' Adding Id lets the merged field keep it, so the caller's cleanup never drops it.
                ColumnList.Add("Id")
                ' The table is created only for the first web of a job. Later webs depend on the
                ' ALTER loop for months the table lacks.
                If Not objCommonFunctions.DoesTableExistsInDatabase(connectionCoreData, "ReportPageHitsMonthlyUsage" & reportManager.JobID & "", "") Then
                    Using sqlcmd As New SqlCommand("Create table ReportPageHitsMonthlyUsage" & reportManager.JobID & "( " & strcmd1 & "", connectionCoreData)
                        sqlcmd.ExecuteNonQuery()
                    End Using
                End If
                ' A cancel here returns before the bulk copy and delete, so the staged rows for
                ' this web stay in place.
                If reportManager.IsCancelRequested(reportManager.JobID) = True Then
                    Exit Sub
                End If


                ' Merges this web's columns into the field that the caller uses to decide which
                ' table columns to keep.
                For Each ColumnName As String In ColumnList
                    If Me.ColumnList.Contains(ColumnName) = False Then
                        Me.ColumnList.Add(ColumnName)
                    End If
                Next

                Dim columnNames As New List(Of String)
                Dim StrCmdText As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                StrCmdText += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                StrCmdText += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                StrCmdText += "WHERE c.object_id = OBJECT_ID('ReportPageHitsMonthlyUsage" & reportManager.JobID & "')"

                Using command As New SqlCommand(StrCmdText, connectionCoreData)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read
                            columnNames.Add(reader.GetString(0))
                        End While
                    End Using
                End Using

                ' Any worktable column the table lacks is added as integer default 0 null. That
                ' covers jobId after creation and months first seen for this web.
                Dim allCoulmOfTable As New List(Of String)(ColumnList)
                For Each coulm In allCoulmOfTable
                    If Not columnNames.Contains(coulm) Then
                        If Not ColumnList.Contains(coulm) Then
                            ColumnList.Add(coulm)
                        End If
                        Dim sqlcmd As New SqlCommand("Alter table ReportPageHitsMonthlyUsage" & reportManager.JobID & " add  [" & coulm.Replace("]", "]]") & "] integer default 0 null ", connectionCoreData)
                        sqlcmd.ExecuteNonQuery()
                    End If
                Next

                Using objBulk As New SqlBulkCopy(connectionCoreData)
                    ' Timeout 0 means no limit. BatchSize equal to the row count sends the rows as
                    ' one batch, and a value of 0 for an empty worktable also means a single
                    ' batch.
                    objBulk.BulkCopyTimeout = 0
                    For Each str As String In ColumnList
                        ' Id is not mapped, so identity values come from the server. Every other
                        ' column maps by identical name, so each of them must already exist in the
                        ' table.
                        If Not str = "Id" Then
                            objBulk.ColumnMappings.Add(New SqlBulkCopyColumnMapping(str, str))
                        End If
                    Next
                    objBulk.BatchSize = worktable.Rows.Count
                    objBulk.DestinationTableName = "ReportPageHitsMonthlyUsage" & reportManager.JobID & ""
                    objBulk.WriteToServer(worktable)
                    objBulk.Close()
                End Using
                worktable.Rows.Clear()
                ' Deletes the staged rows with the same prefix so that a later web whose prefix
                ' also covers them does not count them again.
                Using Cmd As New SqlCommand("Delete from ReportUsagePageHitsTable" & reportManager.JobID & " where url like @WebUrl  ", connectionCoreData)
                    Cmd.Parameters.AddWithValue("@WebUrl", weburl1 & "%")
                    Cmd.ExecuteNonQuery()
                End Using
                connectionCoreData.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("PageHitsMonthlyUsageDataCollector", "WriteMonthlyPageHitsInfoIntoDBUsingIISLog()", ex.Message + vbTab + web.Url)
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
        End Try

    End Sub


End Class
