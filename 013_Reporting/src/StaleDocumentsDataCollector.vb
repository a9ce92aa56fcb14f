' Builds a stale-documents report. For each document library it reaches, it pages through every
' file. Files that have rows in the job's usage table are not reported; those rows are deleted
' instead. Every other file whose Modified date lies outside the reporting window is inserted into
' ReportStaleDocuments. The constructor loads that table and derives its insert command, and
' CollectReportData passes the given web and list, or every list of every URL in
' ListOfUrlToCalculateData, to FindStaleDocuments. Errors are logged at item, page, list and call
' level, so one failure does not stop the rest.
Imports System.Data.OleDb
Imports System.IO
Imports Pelvera.DockitSPMgrService.Reporting
Imports Microsoft.SharePoint
Imports System.Data.SqlClient

Public Class StaleDocumentsDataCollector
    Implements ICollectReport
    Private _Manager As IReportManager
    ''' <summary>
    ''' Holds the ReportStaleDocuments schema so NewRow gets its named columns. Its rows are cleared
    ''' after each insert, so the next Update sends only the new row.
    ''' </summary>
    Dim dt As New DataTable
    Dim da As New SqlDataAdapter
    Dim myConnection As SqlConnection

    ''' <summary>
    ''' This is the same List instance the caller passes to the constructor, so the in-place Reverse
    ''' in CollectReportData also reorders the caller's list.
    ''' </summary>
    Public ListOfUrlToCalculateData As New List(Of String)
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Progress counters for ProcessUpdater. countWeb is the 1-based position of the current URL,
    ''' and countList is the position of the current list within its web.
    ''' </summary>
    Dim countWeb As Integer = 0
    Dim countList As Integer = 0


    Public Sub New(manager As IReportManager, list As List(Of String))
        _Manager = manager
        _Manager.Category = "List"
        myConnection = New SqlConnection(_Manager.ConnectionString)
        Me.dt = New DataTable
        ' The command builder needs this select to derive the insert command. Fill loads existing
        ' rows as Unchanged, so Update will not insert them again.
        da = New SqlDataAdapter("Select * from ReportStaleDocuments", _Manager.ConnectionString)

        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)
        da.InsertCommand = cb.GetInsertCommand()
        da.Fill(dt)
        ListOfUrlToCalculateData = list
    End Sub

    Public Sub CollectReportData(web As SPWeb, Optional list As SPList = Nothing, Optional listItem As SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _Manager.IsCancelRequested(_Manager.JobID) Then Exit Sub
            Try
                ' Reverses the list in place on every call, so two calls on the same instance walk
                ' the URLs in opposite orders.
                ListOfUrlToCalculateData.Reverse()
                countWeb = 0
                ' Scope 1 handles only the passed web and list and reports them as step 1 of 1.
                ' Any other scope opens each URL in turn and walks all of its lists.
                If _Manager.Scope = 1 Then
                    _Manager.ProcessUpdater(web.Title, "", "", 1, 1, 1, 1, _Manager.JobID)
                    FindStaleDocuments(web, list)
                Else
                    For Each url In ListOfUrlToCalculateData
                        If _Manager.IsCancelRequested(_Manager.JobID) Then Exit Sub
                        Try
                            countWeb = countWeb + 1
                            ' The site and web opened for each URL are disposed when their
                            ' Using block ends.
                            Using site As New SPSite(url), sw As SPWeb = site.OpenWeb
                                countList = 0
                                Dim lst As SPListCollection = sw.Lists
                                For Each l As SPList In lst
                                    countList = countList + 1
                                    _Manager.ProcessUpdater(sw.Title, l.Title, "", ListOfUrlToCalculateData.Count, countWeb, lst.Count, countList, _Manager.JobID)
                                    FindStaleDocuments(sw, l)
                                Next
                            End Using
                        Catch ex As Exception
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleDocumentsDataCollector", "CollectReportData()", New String() {"Scope 1 loop", ex.Message})
                            _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, New String() {"", ex.Message})
                        End Try
                    Next
                End If
            Catch ex1 As Exception
                ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleDocumentsDataCollector", "CollectReportData()", New String() {"Scope 1", ex1.Message})
                _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, New String() {"", ex1.Message})
            End Try

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleDocumentsDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    Private Sub FindStaleDocuments(web As SPWeb, list As SPList)
        Try
            If (list.BaseType = SPBaseType.DocumentLibrary) Then

                Dim biblio As SPList = list
                Dim BiblioURLRel As String = biblio.RootFolder.ServerRelativeUrl

                Dim itm As SPListItem = Nothing
                Dim q As New SPQuery

                ' RecursiveAll reaches items inside subfolders, FSObjType 0 keeps files and drops
                ' folders, and ordering by ID gives the stable order that paging relies on.
                q.ViewAttributes = "Scope=""RecursiveAll"""
                q.Query = "<Where><Eq><FieldRef Name='FSObjType'/><Value Type='Integer'>0</Value></Eq></Where><OrderBy><FieldRef Name=""ID""/></OrderBy>"
                ' Fetches pages of 20 items. The Do loop carries ListItemCollectionPosition
                ' forward until no position is returned.
                q.RowLimit = 20


                Using connection As New SqlClient.SqlConnection(_Manager.ConnectionString)
                    connection.Open()
                    Do
                        Try
                            Dim listCollection As SPListItemCollection = biblio.GetItems(q)

                            For Each itm In listCollection
                                Try


                                    ' Exit Sub leaves the Using block, so the connection is
                                    ' disposed when the job is cancelled mid-page.
                                    If _Manager.IsCancelRequested(_Manager.JobID) Then Exit Sub

                                    Dim countDOCS As Integer = 0

                                    ' The usage table is matched on a URL prefix. For example, an
                                    ' item Url of Docs/a.docx becomes the pattern /Docs/a.docx%.
                                    Dim newItemUrl As String = "/" & itm.Url & ""
                                    'CHECKING WHETHER RECORD EXISTS WITH THE INCOMING JOBID AND LISTURL
                                    Using countCommand As New SqlCommand("Select count([URL]) from ReportUsageStaleDocumentsTable" & _Manager.JobID & " where URL like @url", connection)
                                        countCommand.Parameters.AddWithValue("@url", newItemUrl & "%")
                                        countDOCS = countCommand.ExecuteScalar
                                    End Using

                                    'If record found then delete that data
                                    If countDOCS > 0 Then
                                        Using deleteCommand As New SqlCommand("Delete from ReportUsageStaleDocumentsTable" & _Manager.JobID & " where URL like @url", connection)
                                            deleteCommand.Parameters.AddWithValue("@url", newItemUrl & "%")
                                            deleteCommand.ExecuteNonQuery()
                                        End Using
                                    Else

                                        'Calculating  start date and end date

                                        Dim startDate As DateTime
                                        Dim endDate As DateTime

                                        objCommonFunctions.FindStartAndEndDate(_Manager, startDate, endDate)

                                        Dim itemModifiedDate As Date = itm.Item("Modified")

                                        ' A file modified before startDate or after endDate is
                                        ' reported; one modified on either boundary date is not.
                                        If Not (itemModifiedDate >= startDate And itemModifiedDate <= endDate) Then

                                            Dim items As DataRow = Me.dt.NewRow

                                            items("Item_URL") = web.Url & "/" & itm.Url
                                            items("Item_Name") = itm.Name
                                            items("Content_Type") = itm.ContentType.Name
                                            items("JobID") = _Manager.JobID
                                            If itm.File.Exists Then
                                                ' Converts TotalLength from bytes to megabytes with
                                                ' three decimals; for example, 1,572,864 bytes gives
                                                ' 1.500, stored as 1.5. Size stays unset when the
                                                ' file does not exist.
                                                items("Size") = CDbl(Format(itm.File.TotalLength / (1024 * 1024), "#.000"))
                                            End If
                                            ' User fields read as id;#name, so only the text after
                                            ' the first # is kept; for example, 7;#Name gives
                                            ' Name. With no #, InStr returns 0 and Mid keeps the
                                            ' whole string.
                                            items("Created_By") = Mid(itm.Item("Author").ToString, InStr(itm.Item("Author").ToString, "#") + 1)
                                            items("Modified_By") = Mid(itm.Item("Editor").ToString, InStr(itm.Item("Editor").ToString, "#") + 1)
                                            items("Last_Modified_Date") = itemModifiedDate
                                            dt.Rows.Add(items)
                                            ' Inserts one row per stale file. The clear that
                                            ' follows leaves the table empty for the next Update.
                                            da.Update(dt)

                                            dt.Rows.Clear()
                                        End If
                                    End If
                                Catch ex As Exception
                                    ' Drops a row whose insert failed, so the next Update does not
                                    ' try it again.
                                    dt.Rows.Clear()
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleDocumentsDataCollector", "WriteStaleDocumentsInfoIntoDB()", New String() {ex.Message})
                                    _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, New String() {"", ex.Message})
                                End Try
                            Next
                            ' Moves to the next page. A position of Nothing after the last page
                            ' ends the Do loop.
                            q.ListItemCollectionPosition = listCollection.ListItemCollectionPosition
                        Catch ex As Exception
                            ' Ends paging when a page fails, since the position cannot be
                            ' advanced; files in later pages are not examined.
                            q.ListItemCollectionPosition = Nothing
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleDocumentsDataCollector", "WriteStaleDocumentsInfoIntoDB()", New String() {ex.Message})
                            _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, New String() {"", ex.Message})
                        End Try
                    Loop While Not q.ListItemCollectionPosition Is Nothing
                    connection.Close()
                End Using
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("StaleDocumentsDataCollector", "WriteStaleDocumentsInfoIntoDB()", New String() {"Retrieving List Items information failed", ex.Message})
            _Manager._reportLogWriter.WriteToLog(_Manager.JobID.ToString, _Manager.Url, New String() {"", ex.Message})
        End Try
    End Sub
End Class
