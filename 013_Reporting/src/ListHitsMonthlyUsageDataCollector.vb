' Collects per-list usage hit counts for one reporting job and stores them in a SQL Server report
' table whose name ends with the job ID. The constructor creates that report table.
' CollectReportData then walks the webs chosen by the manager's Scope, and for each matching list
' it reads rows from a per-job staging table, folds them into one row of total hits plus one count
' per month, adds any new month columns to the report table and bulk-copies the row. After the
' walk, report columns that no list used are dropped, the remaining integer columns go to a
' null-to-zero update and the staging table is dropped. The field columnList carries column names
' from the per-list writes to that cleanup, and the manager is polled for cancellation throughout.
Imports System.Text
Imports System.DirectoryServices
Imports System.Management
Imports System.Data.SqlClient
Imports System.Data

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Security
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.WebPartPages
Imports Microsoft.SharePoint.Administration.Health

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


Imports Microsoft.Office.Server
Imports Microsoft.Office.Server.Search
Imports Microsoft.Office.Server.Search.Query
Imports Microsoft.Office.Server.UserProfiles
Imports Microsoft.Office.Server.SocialData
Imports Microsoft.Office.Server.FileServer
Imports System.Security.Permissions
Imports Microsoft.SharePoint.Publishing
Imports Microsoft.SharePoint.Publishing.Fields
Imports Pelvera.Windows.Management
Imports Pelvera.Services.Application.Logging
''' <summary>
''' One instance serves one job, since every table name it reads, writes or drops is suffixed with
''' manager.JobID.
''' </summary>
Public Class ListHitsMonthlyUsageDataCollector
    Implements ICollectReport
    ''' <summary>
    ''' Supplies JobID, Scope, ListTemplates, ConnectionString, progress reporting, cancellation
    ''' checks and the job's report log writer.
    ''' </summary>
    Private manager As IReportManager
    ''' <summary>
    ''' URLs of the webs walked when Scope is 2 or 3; the constructor replaces this initial list
    ''' with the caller's list object, so both refer to the same list.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)()
    Private objCommonFunctions As New CommonFunctions()
    Private connection As SqlConnection
    ''' <summary>
    ''' Every column name written by any list so far; the end-of-run cleanup drops report-table
    ''' columns that are missing from it.
    ''' </summary>
    Private columnList As New List(Of String)
    ''' <summary>
    ''' Progress counter of webs or URL rows visited, reset at the start of each run.
    ''' </summary>
    Dim listNameCount As Integer = 0
    ''' <summary>
    ''' Progress counter of lists visited in the current web, reset for each web.
    ''' </summary>
    Dim listhitCount As Integer = 0
    ''' <summary>
    ''' The CREATE TABLE below is not wrapped in a Try, so a report table that already exists for
    ''' this JobID makes construction throw.
    ''' </summary>
    Public Sub New(manager As IReportManager, list As List(Of String))

        Me.manager = manager
        manager.Category = "List"

        ' Create data table which will hold the report data
        connection = New SqlConnection(manager.ConnectionString)
        connection.Open()
        ' Id is an identity column, so the bulk copy later skips it; totalHits is the only count
        ' column at the start, and month columns are added as lists reveal them.
        Dim command As New SqlCommand("create table ReportListHitsMonthlyUsage" & manager.JobID & "(Id int identity(1,1), jobId int,webURL varchar(max),webTitle varchar(max),[listURL] varchar(max),[listName] varchar(max),totalHits int)", connection)
        command.ExecuteNonQuery()
        connection.Close()
        Me.ListOfUrlToCalculateData = list
    End Sub
    ''' <summary>
    ''' Exceptions are written to both the error log and the job's report log instead of being
    ''' rethrown, so they never reach the caller.
    ''' </summary>
    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' Cancellation is checked before any work and again inside every loop; leaving early
            ' also skips the column cleanup and the staging-table drop.
            If manager.IsCancelRequested(manager.JobID) Then
                Exit Sub
            End If

            ' The list argument matters only for Scope 1; the other scopes open their own webs and
            ' lists.
            WriteListHitsMonthlyInfoIntoDBUsingIISLog(web, list)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "CollectReportData()", {web.Url, list.Title, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
    End Sub
    ''' <summary>
    ''' Scope 4 reads web URLs from the ReportListOfURL table, Scopes 3 and 2 walk
    ''' ListOfUrlToCalculateData, and Scope 1 writes only the given list. With ListTemplates equal
    ''' to "All", every list is written; otherwise only lists whose BaseTemplate equals the Type of
    ''' the template named by ListTemplates are written. Afterwards the report table's columns are
    ''' reconciled and the staging table is dropped. Any other Scope value writes nothing but still
    ''' runs that cleanup.
    ''' </summary>
    Private Sub WriteListHitsMonthlyInfoIntoDBUsingIISLog(ByVal web1 As SPWeb, siteList As SPList)
        Dim sitesCollection2 As Microsoft.SharePoint.SPListCollection = Nothing
        Try
            listNameCount = 0
            If manager.IsCancelRequested(manager.JobID) Then
                Exit Sub
            End If
            ' One connection serves the Scope 4 reader and all cleanup queries; per-list writes
            ' open their own connections, so they can run while that reader is still open here.
            Using connection1 As New SqlConnection(manager.ConnectionString)
                connection1.Open()
                If manager.IsCancelRequested(manager.JobID) Then
                    Exit Sub
                End If
                Dim listofColumnsInSqldb As New List(Of String)
                If (manager.Scope = 4) Then
                    Try
                        listNameCount = 0
                        Dim count1 As Integer
                        ' An empty staging table means there are no hits to report, so Scope 4
                        ' skips the whole walk, while the cleanup below still runs.
                        Using Command As New SqlCommand("select count([URL]) from ReportUsageListHitsTable" & manager.JobID & "" & "", connection1)
                            count1 = Command.ExecuteScalar()
                        End Using
                        If count1 > 0 Then
                            ' Sets the progress total to the number of distinct URL rows, which
                            ' matches the number of iterations of the reader loop below.
                            Using command As New SqlCommand("select count(a.URL ) from (select distinct  URL,id, AbsoluteUrl from [ReportListOfURL] ) a", connection1)
                                manager.TotalSiteCount = command.ExecuteScalar()
                            End Using
                            ' Column 2, AbsoluteUrl, is the address that gets opened; descending
                            ' URL order fixes the processing order.
                            Using Command As SqlCommand = New SqlCommand("select distinct URL,id, AbsoluteUrl from [ReportListOfURL]  order by URL desc", connection1)
                                Using reader As SqlDataReader = Command.ExecuteReader()
                                    Dim Url1 As String = ""
                                    While reader.Read()
                                        Url1 = String.Empty
                                        If manager.IsCancelRequested(manager.JobID) Then
                                            Exit Sub
                                        End If
                                        listNameCount += 1
                                        ' A failure on one web is logged, and the loop continues
                                        ' with the next URL row.
                                        Try
                                            Url1 = reader.GetString(2)
                                            ' Opens the web at the stored absolute URL; the Using
                                            ' block disposes it when this row is done.
                                            Using currentWeb As Microsoft.SharePoint.SPWeb = New SPSite(Url1).OpenWeb()
                                                sitesCollection2 = currentWeb.Lists
                                                listhitCount = 0
                                                If manager.ListTemplates = "All" Then
                                                    For Each siteList2 As Microsoft.SharePoint.SPList In sitesCollection2
                                                        listhitCount += 1
                                                        If manager.IsCancelRequested(manager.JobID) Then
                                                            Exit Sub
                                                        End If
                                                        ' Progress arguments are the web title, list title,
                                                        ' total webs, current web number, lists in this web,
                                                        ' current list number and job.
                                                        manager.ProcessUpdater(currentWeb.Title, siteList2.Title, "", manager.TotalSiteCount, listNameCount, sitesCollection2.Count, listhitCount, manager.JobID)
                                                        WriteListHitsMonthlyInfoIntoDBByCheckingListTemplate(currentWeb, siteList2)
                                                    Next
                                                Else
                                                    Dim listTemplate1 As String = ""
                                                    Dim temp1 As Microsoft.SharePoint.SPListTemplate
                                                    Dim listemp2 As Microsoft.SharePoint.SPList
                                                    ' Finds the template whose Name equals the setting
                                                    ' and compares its numeric Type with each list's
                                                    ' BaseTemplate. listhitCount counts every list
                                                    ' visited, matching or not, so the progress position
                                                    ' can skip ahead.
                                                    For Each temp1 In currentWeb.ListTemplates
                                                        If temp1.Name = manager.ListTemplates Then
                                                            listTemplate1 = CInt(temp1.Type)
                                                            For Each listemp2 In sitesCollection2
                                                                listhitCount += 1
                                                                If manager.IsCancelRequested(manager.JobID) Then
                                                                    Exit Sub
                                                                End If
                                                                If listemp2.BaseTemplate = listTemplate1 Then
                                                                    manager.ProcessUpdater(currentWeb.Title, listemp2.Title, "", ListOfUrlToCalculateData.Count, listNameCount, sitesCollection2.Count, listhitCount, manager.JobID)
                                                                    WriteListHitsMonthlyInfoIntoDBByCheckingListTemplate(currentWeb, listemp2)
                                                                End If
                                                            Next
                                                        End If
                                                    Next
                                                End If
                                            End Using
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "CollectReportData", {"Processing usage page hits for every web", Url1, ex.Message})
                                            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                                        End Try
                                    End While
                                End Using
                            End Using
                        End If

                    Catch ex As Exception
                        ' An error outside the per-row Try abandons the Scope 4 walk, but the
                        ' column cleanup below still runs.
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "CollectReportData", {"Scope 1", ex.Message})
                        manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                    End Try
                ElseIf (manager.Scope = 3) Then
                    Try
                        ' Reverse works in place on the shared list, so each Scope 3 or Scope 2
                        ' run flips its order relative to the previous run.
                        ListOfUrlToCalculateData.Reverse()
                        For Each singleUrl As String In ListOfUrlToCalculateData
                            listNameCount += 1
                            If manager.IsCancelRequested(manager.JobID) Then
                                Exit Sub
                            End If
                            If manager.ListTemplates = "All" Then
                                listhitCount = 0
                                Try
                                    ' Each URL opens its own site and web; an error on one URL is
                                    ' logged, and the loop moves on to the next.
                                    Using currentWeb As Microsoft.SharePoint.SPWeb = New SPSite(singleUrl).OpenWeb()
                                        sitesCollection2 = currentWeb.Lists
                                        For Each siteList2 As Microsoft.SharePoint.SPList In sitesCollection2
                                            listhitCount += 1
                                            If manager.IsCancelRequested(manager.JobID) Then
                                                Exit Sub
                                            End If
                                            manager.ProcessUpdater(currentWeb.Title, siteList2.Title, "", ListOfUrlToCalculateData.Count, listNameCount, sitesCollection2.Count, listhitCount, manager.JobID)
                                            ' Scope 3 writes rows with the opened web's URL and
                                            ' title.
                                            WriteListHitsMonthlyInfoIntoDBByCheckingListTemplate(currentWeb, siteList2)
                                        Next
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "WriteListHitsMonthlyInfoIntoDB", {"Scope 1 loop", ex.Message})
                                    manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                                End Try
                            Else
                                Try
                                    Dim listTemplate As String = ""
                                    listhitCount = 0
                                    Using currentWeb As Microsoft.SharePoint.SPWeb = New SPSite(singleUrl).OpenWeb()
                                        sitesCollection2 = currentWeb.Lists
                                        Dim temp As Microsoft.SharePoint.SPListTemplate
                                        For Each temp In currentWeb.ListTemplates
                                            If temp.Name = manager.ListTemplates Then
                                                listTemplate = CInt(temp.Type)
                                                For Each currentList As Microsoft.SharePoint.SPList In sitesCollection2
                                                    listhitCount += 1
                                                    If manager.IsCancelRequested(manager.JobID) Then
                                                        Exit Sub
                                                    End If
                                                    If currentList.BaseTemplate = listTemplate Then
                                                        manager.ProcessUpdater(currentWeb.Title, currentList.Title, "", ListOfUrlToCalculateData.Count, listNameCount, sitesCollection2.Count, listhitCount, manager.JobID)
                                                        WriteListHitsMonthlyInfoIntoDBByCheckingListTemplate(currentWeb, currentList)
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "WriteListHitsMonthlyInfoIntoDB", {"Scope 1 loop", ex.Message})
                                    manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                                End Try
                            End If
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "WriteListHitsMonthlyInfoIntoDB", {"Scope 1", ex.Message})
                        manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                    End Try
                ElseIf (manager.Scope = 2) Then
                    Try
                        If manager.IsCancelRequested(manager.JobID) Then
                            Exit Sub
                        End If

                        ListOfUrlToCalculateData.Reverse()
                        For Each singleUrl As String In ListOfUrlToCalculateData
                            listNameCount += 1
                            listhitCount = 0
                            If manager.IsCancelRequested(manager.JobID) Then
                                Exit Sub
                            End If
                            If manager.ListTemplates = "All" Then
                                Try
                                    Using currentWeb As Microsoft.SharePoint.SPWeb = New SPSite(singleUrl).OpenWeb()
                                        sitesCollection2 = currentWeb.Lists
                                        For Each siteList2 As Microsoft.SharePoint.SPList In sitesCollection2
                                            listhitCount += 1
                                            If manager.IsCancelRequested(manager.JobID) Then
                                                Exit Sub
                                            End If
                                            manager.ProcessUpdater(currentWeb.Title, siteList2.Title, "", ListOfUrlToCalculateData.Count, listNameCount, sitesCollection2.Count, listhitCount, manager.JobID)
                                            ' In Scope 2 the row's web URL and title come from
                                            ' web1, the web passed in, while the lists themselves
                                            ' come from the web opened for each URL.
                                            WriteListHitsMonthlyInfoIntoDBByCheckingListTemplate(web1, siteList2)
                                        Next
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "WriteListHitsMonthlyInfoIntoDB", {"Scope 2 loop", ex.Message})
                                    manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                                End Try
                            Else
                                Try
                                    Dim listTemplate As String = ""
                                    Using currentWeb As Microsoft.SharePoint.SPWeb = New SPSite(singleUrl).OpenWeb()
                                        sitesCollection2 = currentWeb.Lists
                                        Dim temp As Microsoft.SharePoint.SPListTemplate
                                        For Each temp In currentWeb.ListTemplates
                                            If temp.Name = manager.ListTemplates Then
                                                listTemplate = CInt(temp.Type)
                                                For Each currentList As Microsoft.SharePoint.SPList In sitesCollection2
                                                    listhitCount += 1
                                                    If manager.IsCancelRequested(manager.JobID) Then
                                                        Exit Sub
                                                    End If
                                                    If currentList.BaseTemplate = listTemplate Then
                                                        manager.ProcessUpdater(currentWeb.Title, currentList.Title, "", ListOfUrlToCalculateData.Count, listNameCount, sitesCollection2.Count, listhitCount, manager.JobID)
                                                        WriteListHitsMonthlyInfoIntoDBByCheckingListTemplate(web1, currentList)
                                                    End If
                                                Next
                                            End If
                                        Next
                                    End Using
                                Catch ex As Exception
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "WriteListHitsMonthlyInfoIntoDB", {"Scope 2 loop", ex.Message})
                                    manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                                End Try
                            End If
                        Next
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "WriteListHitsMonthlyInfoIntoDB", {"Scope 2", ex.Message})
                        manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
                    End Try
                ElseIf (manager.Scope = 1) Then
                    If manager.IsCancelRequested(manager.JobID) Then
                        Exit Sub
                    End If
                    ' Scope 1 handles only the list passed in and reports progress as one of one;
                    ' a Nothing list makes the write a no-op.
                    sitesCollection2 = web1.Lists
                    manager.ProcessUpdater(web1.Title, "", "", 1, 1, 1, 1, manager.JobID)
                    WriteListHitsMonthlyInfoIntoDBByCheckingListTemplate(web1, siteList)
                End If
                ' Makes sure the shared connection is open before the schema queries that follow.
                If connection1.State <> ConnectionState.Open Then
                    connection1.Open()
                End If
                If manager.IsCancelRequested(manager.JobID) Then
                    Exit Sub
                End If
                Dim listOfColumn As New List(Of String)
                ' Reads the names of the report table's columns from the catalog view sys.columns.
                Dim columnSql As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                columnSql += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                columnSql += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                columnSql += "WHERE c.object_id = OBJECT_ID('ReportListHitsMonthlyUsage" & manager.JobID & "')"
                Using command As New SqlCommand(columnSql, connection1)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read
                            listOfColumn.Add(reader.GetString(0))
                        End While
                    End Using
                End Using

                ' Columns in the table that no list wrote are queued for dropping and taken out of
                ' listOfColumn; looping over a copy lets the original change inside the loop. If
                ' no per-list write ran, columnList is empty and every column except Id and jobId
                ' is queued.
                Dim colToDelte As New List(Of String)
                Dim copylistOfColumnIncolDb As New List(Of String)(listOfColumn)
                For Each col In copylistOfColumnIncolDb
                    If Not columnList.Contains(col) Then
                        colToDelte.Add(col)
                        listOfColumn.Remove(col)
                    End If
                Next
                ' Id is never recorded by a list write, so it has to be spared explicitly here;
                ' jobId is spared for runs where no list wrote.
                colToDelte.Remove("Id")
                colToDelte.Remove("jobId")

                If colToDelte.Count > 0 Then
                    For Each strCol In colToDelte
                        Dim getConstraintQry As String = String.Empty
                        ' Looks up default constraints by column name, because SQL Server refuses
                        ' to drop a column that has a default constraint bound to it, and the
                        ' month columns are created with defaults.
                        getConstraintQry = "Select df.name 'Constraint Name' ,t.name 'Table Name',c.NAME 'Column Name'"
                        getConstraintQry += " FROM sys.default_constraints df INNER JOIN sys.tables t ON df.parent_object_id = t.object_id"
                        getConstraintQry += " INNER JOIN sys.columns c ON df.parent_object_id = c.object_id AND df.parent_column_id = c.column_id"
                        getConstraintQry += " where c.Name = @columnName"
                        Using Command As New SqlCommand(getConstraintQry, connection1)
                            Command.Parameters.AddWithValue("@columnName", strCol)

                            Using reader As SqlDataReader = Command.ExecuteReader()
                                If reader.HasRows Then
                                    While reader.Read()
                                        ' A second connection runs the DROP CONSTRAINT because
                                        ' connection1 is still busy with the open reader.
                                        Using connection2 = New SqlConnection(manager.ConnectionString)
                                            connection2.Open()
                                            Using drop2 As New SqlClient.SqlCommand("ALTER TABLE [ReportListHitsMonthlyUsage" & manager.JobID & "] DROP CONSTRAINT [" & reader.GetString(0) & "]  ", connection2)
                                                drop2.ExecuteNonQuery()
                                            End Using

                                            connection2.Close()
                                        End Using
                                    End While
                                End If
                            End Using
                        End Using

                        ' Once its defaults are gone, the column itself is dropped on connection1,
                        ' after the reader there has closed.
                        Using com As New SqlCommand("Alter table ReportListHitsMonthlyUsage" & manager.JobID & " drop column  [" & strCol & "]  ", connection1)
                            com.ExecuteNonQuery()
                        End Using

                    Next
                End If
                ' Removes the text columns, so only integer columns are handed to
                ' UpdateTableNullValuesToZero.
                listOfColumn.Remove("webURL")
                listOfColumn.Remove("webTitle")
                listOfColumn.Remove("listURL")
                listOfColumn.Remove("listName")
                listOfColumn.Remove("jobID")
                objCommonFunctions.UpdateTableNullValuesToZero(connection1, listOfColumn, "ReportListHitsMonthlyUsage" & manager.JobID & "")

                ' Dropping the staging table ends the run; a later call for this job that reads it
                ' would fail on the missing table and be logged.
                Using command3 As New SqlCommand("Drop table ReportUsageListHitsTable" & manager.JobID & "", connection1)
                    command3.ExecuteNonQuery()
                End Using
                connection1.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "WriteListHitsMonthlyInfoIntoDB()", {ex.Message, web1.Url})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        Finally
            ' The web passed in is disposed on every exit path, including cancellation and errors,
            ' so the caller must not use it after this call returns.
            web1.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Writes one report row for a list: the total hits and one count per month found in the
    ''' staging table. Does nothing for a null list. The web passed in stays open for the caller.
    ''' </summary>
    Private Sub WriteListHitsMonthlyInfoIntoDBByCheckingListTemplate(ByVal currentweb As SPWeb, ByVal list As SPList)
        Try
            If list Is Nothing Then
                Exit Sub
            End If
            If manager.IsCancelRequested(manager.JobID) Then
                Exit Sub
            End If

            ' This local columnList shadows the field: it holds this list's DataTable columns in
            ' order, and it is merged into Me.columnList only later.
            Dim columnList As New List(Of String)
            Dim webListInfo As New DataTable("Worktable")
            webListInfo.Columns.Add("jobId", Type.GetType("System.Int32"))
            webListInfo.Columns.Add("webURL", Type.GetType("System.String"))
            webListInfo.Columns.Add("webTitle", Type.GetType("System.String"))
            webListInfo.Columns.Add("listURL", Type.GetType("System.String"))
            ' listName is the DataTable's key, so Rows.Find(listTitle) returns the single row this
            ' call builds.
            Dim pk(1) As DataColumn
            Dim sbColumn As New DataColumn()
            sbColumn.DataType = Type.GetType("System.String")
            sbColumn.ColumnName = "listName"
            webListInfo.Columns.Add(sbColumn)
            pk(0) = sbColumn
            columnList.Add("jobId")
            columnList.Add("webURL")
            columnList.Add("webTitle")
            columnList.Add("listURL")
            ' The column order jobId, webURL, webTitle, listURL, listName, totalHits, then the
            ' months, is the order the positional Rows.Add calls below rely on.
            webListInfo.Columns.Add("totalHits", Type.GetType("System.Int32"))
            columnList.Add("listName")
            columnList.Add("totalHits")
            webListInfo.PrimaryKey = pk
            Dim siteUrl As String = currentweb.Url
            Dim siteTitle As String = currentweb.Title
            Dim listUrl As String = list.RootFolder.Url
            Dim listTitle As String = list.Title
            Using connection1 = New SqlConnection(manager.ConnectionString)
                connection1.Open()


                ' Staging rows are matched by prefix on the root folder's server-relative URL, so
                ' pages and items under the list count, and so does any URL that merely starts
                ' with the same text.
                Dim absoluteUrl As String = list.RootFolder.ServerRelativeUrl
                Using cmd = New SqlClient.SqlCommand("Select * from ReportUsageListHitsTable" & manager.JobID & " where url like @url + '%'  ", connection1)
                    cmd.Parameters.AddWithValue("@url", absoluteUrl)


                    Using reader As SqlDataReader = cmd.ExecuteReader()
                        ' Stored as listURL: the web's absolute URL joined with the root folder's
                        ' web-relative URL.
                        Dim CombinedUrl As String = (currentweb.Url & "/" & list.RootFolder.Url)
                        If reader.HasRows Then
                            Dim month As String
                            Dim year As String
                            Dim monthName As String
                            ' Each staging row gives a date in column 2 and a hit count in column
                            ' 3. For rows (month A, 5), (A, 2), (B, 4), the first creates the row
                            ' with totalHits 5 and A = 1, the second makes totalHits 7 and A = 2,
                            ' and the third adds column B, giving totalHits 11 and B = 1. Month
                            ' columns count staging rows, while totalHits sums their hits.
                            While reader.Read()
                                If manager.IsCancelRequested(manager.JobID) Then
                                    Exit Sub
                                End If

                                Dim row As DataRow = webListInfo.Rows.Find(listTitle)
                                If row Is Nothing Then
                                    month = reader.GetDateTime(2).ToString("MM")
                                    year = reader.GetDateTime(2).ToString("yyyy")
                                    monthName = objCommonFunctions.SelectMonthName(month)
                                    ' The month column name is SelectMonthName's result for the
                                    ' two-digit month followed by the four-digit year; each name
                                    ' is added once and recorded in columnList for the SQL side.
                                    If Not webListInfo.Columns.Contains(monthName & year) Then
                                        webListInfo.Columns.Add(monthName & year, Type.GetType("System.Int32"))
                                        webListInfo.Columns(monthName & year).DefaultValue = 0
                                        columnList.Add(monthName & year)
                                    End If
                                    ' The positional values fill jobId through totalHits, and the
                                    ' trailing 1 lands in the seventh column, which is the month
                                    ' column just added because the row is created on the first
                                    ' staging row.
                                    webListInfo.Rows.Add(manager.JobID, siteUrl, siteTitle, CombinedUrl, listTitle, reader.GetInt32(3), 1)
                                Else
                                    Dim hits As Integer = reader.GetInt32(3)
                                    month = reader.GetDateTime(2).ToString("MM")
                                    year = reader.GetDateTime(2).ToString("yyyy")
                                    monthName = objCommonFunctions.SelectMonthName(month)
                                    If webListInfo.Columns.Contains(monthName & year) Then
                                        row.BeginEdit()
                                        row("totalHits") = row("totalHits") + hits
                                        ' A month column added after the row existed holds DBNull
                                        ' in that row, because its default is set only after the
                                        ' column is added, so it is treated as zero before
                                        ' counting.
                                        If row(monthName & year) Is DBNull.Value Then
                                            row(monthName & year) = 0
                                        End If
                                        row(monthName & year) = row(monthName & year) + 1
                                        row.EndEdit()
                                    Else
                                        ' A month first seen on an existing row starts at one for
                                        ' that row.
                                        webListInfo.Columns.Add(monthName & year, Type.GetType("System.String"))
                                        webListInfo.Columns(monthName & year).DefaultValue = 0
                                        columnList.Add(monthName & year)
                                        row.BeginEdit()
                                        row("totalHits") = row("totalHits") + hits
                                        row(monthName & year) = 1
                                        row.EndEdit()
                                    End If
                                End If
                            End While
                        Else
                            ' A list with no staging rows still gets a report row with total hits
                            ' of zero and no month values.
                            webListInfo.Rows.Add(manager.JobID, siteUrl, siteTitle, CombinedUrl, listTitle, 0)
                        End If
                    End Using
                End Using

                ' Builds a CREATE TABLE body from columnList: the five leading names become fixed
                ' text columns, and each name from index 5 on (totalHits and the months) becomes
                ' an integer with default 0. With eight names, i runs from 5 to 7; the trailing
                ' comma is then cut and the parenthesis closed.
                Dim getListQry As String = String.Empty
                getListQry = "[jobId] int,[webURL] nvarchar(max),[webTitle] nvarchar(max),[listURL] nvarchar(max),[listName] nvarchar(max),"
                For i As Integer = 5 To columnList.Count - 1
                    getListQry += "[" & columnList(i) & "] integer default 0 null   ,"
                Next
                getListQry = getListQry.Remove(getListQry.LastIndexOf(","))
                getListQry += ") "
                ' The table is created only if it does not exist; the constructor normally made it
                ' already, and missing month columns are added below either way.
                If objCommonFunctions.DoesTableExistsInDatabase(connection1, "ReportListHitsMonthlyUsage" & manager.JobID & "", "") = False Then
                    Using com As New SqlCommand("Create table ReportListHitsMonthlyUsage" & manager.JobID & "( " & getListQry & "", connection1)
                        com.ExecuteNonQuery()
                    End Using
                End If

                Dim listOfColumnInDb As New List(Of String)
                Dim columnSql As String = "SELECT  c.name 'Column Name' FROM sys.columns c INNER JOIN sys.types t ON c.user_type_id = t.user_type_id "
                columnSql += "LEFT OUTER JOIN sys.index_columns ic ON ic.object_id = c.object_id AND ic.column_id = c.column_id "
                columnSql += "LEFT OUTER JOIN sys.indexes i ON ic.object_id = i.object_id AND ic.index_id = i.index_id "
                columnSql += "WHERE c.object_id = OBJECT_ID('ReportListHitsMonthlyUsage" & manager.JobID & "')"
                Using command As New SqlCommand(columnSql, connection1)
                    Using reader As SqlDataReader = command.ExecuteReader()
                        While reader.Read
                            listOfColumnInDb.Add(reader.GetString(0))
                        End While
                    End Using
                End Using
                ' Publishes this list's column names to the field, so the end-of-run cleanup keeps
                ' these columns.
                For Each colm In columnList
                    If Not Me.columnList.Contains(colm) Then
                        Me.columnList.Add(colm)
                    End If
                Next
                If manager.IsCancelRequested(manager.JobID) Then
                    Exit Sub
                End If
                ' Adds to the report table each column the DataTable has but the table lacks, such
                ' as a month seen for the first time. This must come before the bulk copy, whose
                ' name mappings need every column to exist on both sides.
                Dim newcol As New List(Of String)(columnList)
                For Each col In newcol
                    If Not listOfColumnInDb.Contains(col) Then
                        If Not columnList.Contains(col) Then
                            columnList.Add(col)
                        End If
                        Using comm As New SqlCommand("Alter table ReportListHitsMonthlyUsage" & manager.JobID & " add  [" & col & "] integer default 0 null ", connection1)
                            comm.ExecuteNonQuery()
                        End Using
                    End If
                Next

                ' A BulkCopyTimeout of 0 removes the time limit; Id is skipped so the server fills
                ' the identity value.
                Using sqlbulkcopy As New SqlBulkCopy(connection1)
                    sqlbulkcopy.BulkCopyTimeout = 0
                    For Each col In columnList
                        If (col = "Id") Then
                            Continue For
                        End If
                        sqlbulkcopy.ColumnMappings.Add(New SqlBulkCopyColumnMapping(col, col))
                    Next
                    ' At most one row exists, keyed by the list title, so the copy goes in a
                    ' single batch.
                    sqlbulkcopy.BatchSize = webListInfo.Rows.Count
                    sqlbulkcopy.DestinationTableName = "ReportListHitsMonthlyUsage" & manager.JobID & ""
                    sqlbulkcopy.WriteToServer(webListInfo)
                    sqlbulkcopy.Close()
                End Using
                webListInfo.Rows.Clear()
                ' Deletes the staging rows just counted, using the same prefix match, so a list
                ' written later whose URL shares the prefix does not count them again.
                Using cmd = New SqlClient.SqlCommand("Delete from ReportUsageListHitsTable" & manager.JobID & " where URL like @url + '%'  ", connection1)
                    cmd.Parameters.AddWithValue("@url", absoluteUrl)
                    cmd.ExecuteNonQuery()
                End Using
                connection1.Close()
            End Using
        Catch ex As Exception
            ' Logs the failing list's server-relative URL; the web passed in is left open for the
            ' caller.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListHitsMonthlyUsageDataCollector", "WriteListHitsMonthlyInfoIntoDBUsingIISLog()", {list.RootFolder.ServerRelativeUrl, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
    End Sub
End Class
