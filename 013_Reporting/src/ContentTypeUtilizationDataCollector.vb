' Builds a content type utilization report for a SharePoint web in two SQL tables, both keyed by
' job ID. CollectReportData first calls WriteSiteContentTypesInfoIntoDB, which adds one
' ReportContentTypeUtilization row for each content type available to the web unless that ID is
' already recorded for the job. It then calls WriteContentTypesInformationIntoDB, which reads back
' every distinct ID for the job. For each ID available in this web, that method writes one
' ReportSiteContentDetails row per list holding a content type of the same name.
' GetListItemContentTypeCount supplies each list's item count, querying directly when it can and
' otherwise paging through all items. Every save goes through an adapter prepared up front, and
' the working table is cleared straight after.
Imports System
Imports System.Collections.Generic
Imports System.Text
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient
Imports System.Data
Imports Pelvera.DockitSPMgrService.Logging

''' <summary>
''' Both adapters filter their Fill by the manager's job ID as read at construction, while each
''' written row takes JobID at the time it is built.
''' </summary>
Public Class ContentTypeUtilizationDataCollector
    Implements ICollectReport


#Region "Private class varibles"

    ''' <summary>
    ''' Shared by every method for the job ID, connection string, cancellation check and both logs.
    ''' </summary>
    Private _commonFunctions As IReportManager
    ''' <summary>
    ''' Working table for ReportContentTypeUtilization rows; the constructor replaces this initial
    ''' instance.
    ''' </summary>
    Private _dtContentTypeTable As New DataTable
    Private _sqlAdcontentTypeTable As New SqlDataAdapter
    ''' <summary>
    ''' Adapter and table for ReportSiteContentDetails, set up by CreateSiteContentDetailsTable.
    ''' </summary>
    Private _sqlAdContentList As New SqlDataAdapter
    Private _dtContentlist As New DataTable
#End Region
    ''' <summary>
    ''' Initializes a new instance of the <see cref="ContentTypeUtilizationDataCollector"/> class.
    ''' </summary>
    ''' <param name="manager">The manager.</param>
    Sub New(ByVal manager As IReportManager)
        _commonFunctions = manager
        _commonFunctions.Category = "Site"
        Dim myConn As New SqlConnection(_commonFunctions.ConnectionString)
        _dtContentTypeTable = New DataTable

        ' Because of the WHERE on job ID, Fill loads only this job's rows, but the SELECT still
        ' gives the builder the full column list for its INSERT.
        _sqlAdcontentTypeTable = New SqlDataAdapter("Select * from ReportContentTypeUtilization where [jobId]=@jobId", _commonFunctions.ConnectionString)
        _sqlAdcontentTypeTable.SelectCommand.Parameters.AddWithValue("@jobId", _commonFunctions.JobID)
        Dim cb As New SqlCommandBuilder(_sqlAdcontentTypeTable)
        _sqlAdcontentTypeTable.InsertCommand = cb.GetInsertCommand()
        _sqlAdcontentTypeTable.Fill(_dtContentTypeTable)
        ' Prepares the second adapter; unlike the statements above it, its failures are logged and
        ' swallowed.
        CreateSiteContentDetailsTable()
    End Sub


    ''' <summary>
    ''' Collects information from given web
    ''' </summary>
    ''' <param name="web">web</param>
    ''' <param name="list">list</param>
    ''' <param name="listItem">listItem</param>
    ''' <param name="webApplication">webApplication</param>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements [ICollectReport].CollectReportData
        Try
            If _commonFunctions.IsCancelRequested(_commonFunctions.JobID) = True Then
                Return
            Else
                ' The order matters, because the second call reads back the IDs that the first
                ' call has just written for this job.
                WriteSiteContentTypesInfoIntoDB(web)
                WriteContentTypesInformationIntoDB(web)
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "CollectReportData", New String() {ex.Message})
            _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
        End Try
    End Sub


    Private Sub WriteSiteContentTypesInfoIntoDB(ByVal o As SPWeb)
        Try
            ' AvailableContentTypes includes types inherited from parent webs, so the same ID
            ' recurs across webs and is filtered out below.
            Dim siteContentTypeCollection As SPContentTypeCollection = o.AvailableContentTypes
            ' One connection is opened for all the existence checks on this web.
            Using connection As New SqlConnection(_commonFunctions.ConnectionString)
                connection.Open()
                Dim count As Integer = 0
                For Each siteContentType As SPContentType In siteContentTypeCollection
                    ' Works per content type: an error is logged and the loop moves on to the next
                    ' type.
                    Try
                        If _commonFunctions.IsCancelRequested(_commonFunctions.JobID) = True Then
                            Return
                        Else
                            Using cmd As New SqlCommand("Select count([Content_Type_ID]) from ReportContentTypeUtilization where [jobId]=@jobId and [Content_Type_ID] =@contentTypeId", connection)
                                cmd.Parameters.AddWithValue("@jobId", _commonFunctions.JobID)
                                cmd.Parameters.AddWithValue("@contentTypeId", siteContentType.Id.ToString())
                                ' The ID's string form is checked against the job's rows, so a
                                ' type already written from an earlier web is skipped and keeps
                                ' that web's URL.
                                count = CInt(cmd.ExecuteScalar())
                            End Using

                            If count = 0 Then

                                ' Columns are addressed by ordinal from 1, so the table's column
                                ' order must be name, ID, parent name, group, web URL; column 0 is
                                ' not set here.
                                Dim row As DataRow = _dtContentTypeTable.NewRow()
                                row(1) = siteContentType.Name
                                row(2) = siteContentType.Id
                                row(3) = siteContentType.Parent.Name
                                row(4) = siteContentType.Group
                                row(5) = o.Url
                                row("JobID") = _commonFunctions.JobID
                                _dtContentTypeTable.Rows.Add(row)
                                Try
                                    ' Inserted right away so that later existence checks, for this
                                    ' web or the next, find it; Finally empties the table for the
                                    ' next type even if the insert fails.
                                    _sqlAdcontentTypeTable.Update(_dtContentTypeTable)
                                Finally
                                    _dtContentTypeTable.Rows.Clear()
                                End Try
                            End If

                        End If
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "GetSiteContentTypesInfoIntoDB()", New String() {"Error retreiving content type", ex.Message})
                        _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
                    End Try
                Next
                connection.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "GetSiteContentTypesInfoIntoDB()", New String() {o.Url, ex.Message})
            _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
        End Try
    End Sub


    Private Sub WriteContentTypesInformationIntoDB(ByVal o As SPWeb)
        Try

            Using connection As New SqlConnection(_commonFunctions.ConnectionString)
                connection.Open()
                ' Reads every ID recorded for the job so far, not only this web's, which is why
                ' availability is checked below.
                Using command As New SqlCommand("Select DISTINCT [Content_Type_ID] from ReportContentTypeUtilization where [jobId]=@jobId", connection)
                    command.Parameters.AddWithValue("@jobId", _commonFunctions.JobID)
                    Using reader As SqlDataReader = command.ExecuteReader()

                        While reader.Read()
                            Try
                                ' Return passes through the Using blocks, which still close the
                                ' reader and the connection.
                                If _commonFunctions.IsCancelRequested(_commonFunctions.JobID) = True Then
                                    Return
                                Else
                                    Dim id As String = reader.GetString(0)
                                    ' The stored string is parsed back into an SPContentTypeId for
                                    ' the lookup.
                                    Dim spId As New SPContentTypeId(id)
                                    ' IDs recorded from other webs that this web cannot see are
                                    ' skipped.
                                    If o.AvailableContentTypes(spId) IsNot Nothing Then
                                        Dim contentType As SPContentType = o.AvailableContentTypes(spId)
                                        WriteContentTypeInformation(contentType, o)
                                    End If
                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "WriteContentTypesInformationIntoDB()", New String() {ex.Message})
                                _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
                            End Try
                        End While
                    End Using
                End Using
                connection.Close()
            End Using
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "WriteContentTypesInformationIntoDB()", New String() {ex.Message})
            _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
        End Try
    End Sub


    Private Sub WriteContentTypeInformation(ByVal contentType As SPContentType, ByVal o As SPWeb)
        Try
            For Each oList As SPList In o.Lists
                Try
                    If _commonFunctions.IsCancelRequested(_commonFunctions.JobID) = True Then
                        Return
                    Else
                        ' List content types carry their own IDs derived from the web's type, so
                        ' lists are matched by name rather than by ID.
                        If oList.ContentTypes(contentType.Name) IsNot Nothing Then
                            Dim listCount As Integer = oList.ItemCount
                            ' Can take long on large lists; a cancel during it is caught by the
                            ' re-check on the next line, so no row is written.
                            Dim itemsCount As Integer = GetListItemContentTypeCount(oList, contentType)
                            If _commonFunctions.IsCancelRequested(_commonFunctions.JobID) = True Then Return
                            Dim row As DataRow = _dtContentlist.NewRow()
                            ' The list address joins the web URL and the list root folder's URL
                            ' with a slash.
                            row(1) = String.Concat(o.Url, "/", oList.RootFolder.Url)
                            row(2) = oList.Title
                            row(3) = itemsCount
                            row(4) = listCount
                            ' Percentage of the list's items that use the type, stored as text
                            ' with two decimals: 15 of 60 gives 25, stored as "25.00". An empty
                            ' list stores "0" instead of dividing by zero.
                            If listCount = 0 Then
                                row(5) = "0"
                            Else
                                row(5) = Format((CDbl(itemsCount) / listCount) * 100, "#.00")
                            End If

                            ' Stores the web-level type's ID, which links this row back to the
                            ' utilization table.
                            row(6) = contentType.Id
                            row("JobID") = _commonFunctions.JobID
                            _dtContentlist.Rows.Add(row)
                            Try
                                ' Saved per list and cleared in Finally, the same way as the
                                ' utilization rows.
                                _sqlAdContentList.Update(_dtContentlist)
                            Finally
                                _dtContentlist.Rows.Clear()
                            End Try
                        End If

                    End If
                Catch ex As Exception
                    ' A failure on one list is logged, and the remaining lists are still checked.
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "WriteContentTypeInformation()", New String() {ex.Message})
                    _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "WriteContentTypeInformation()", New String() {ex.Message})
            _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
        End Try
    End Sub


    Private Function GetListItemContentTypeCount(ByVal oList As SPList, ByVal contentType As SPContentType) As Integer
        Dim count As Integer = 0
        Try
            Dim oQuery As New SPQuery()
            ' RecursiveAll includes items inside folders, as well as the folders themselves.
            oQuery.ViewAttributes = "Scope=""RecursiveAll"""
            ' The filter compares the ContentType field's text with the type's name.
            oQuery.Query = "<Where><Eq><FieldRef Name='ContentType'/><Value Type='Text'>" & contentType.Name & "</Value></Eq></Where><OrderBy><FieldRef Name=""ID""/></OrderBy>"
            ' The probe runs this same query, and only when it succeeds is the query run again
            ' here to take the count.
            If CheckListHasleastThreshold(oList, oQuery) Then
                count = oList.GetItems(oQuery).Count
            Else
                ' Fallback path: drop the filter, read the whole list 20 items per page in ID
                ' order, and count the matches in code.
                oQuery.Query = "<OrderBy><FieldRef Name=""ID""/></OrderBy>"
                oQuery.RowLimit = 20
                Do
                    Try
                        Dim collListItems As SPListItemCollection = oList.GetItems(oQuery)
                        For Each item As SPListItem In collListItems
                            Try
                                If _commonFunctions.IsCancelRequested(_commonFunctions.JobID) = True Then
                                    ' Exit Function returns the function's default 0, not the
                                    ' partial count; the caller's cancel re-check right afterwards
                                    ' keeps that value from being written.
                                    Exit Function
                                Else
                                    If item.ContentType IsNot Nothing Then
                                        ' Names are compared ignoring case on this path, while the
                                        ' direct path relies on the CAML match.
                                        If String.Equals(item.ContentType.Name, contentType.Name, StringComparison.InvariantCultureIgnoreCase) Then
                                            count += 1
                                        End If
                                    End If

                                End If
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "GetListItemContentTypeCount()", New String() {ex.Message})
                                _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
                            End Try
                        Next
                        ' Carries the paging position forward; it is Nothing after the last page,
                        ' which ends the loop.
                        oQuery.ListItemCollectionPosition = collListItems.ListItemCollectionPosition
                    Catch ex As Exception
                        ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "GetListItemContentTypeCount()", New String() {ex.Message})
                        _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
                    End Try
                Loop While oQuery.ListItemCollectionPosition IsNot Nothing
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "GetListItemContentTypeCount()", New String() {ex.Message})
            _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
        End Try
        ' Returns whatever count has reached, so an error yields the partial total instead of an
        ' exception.
        Return count
    End Function


    ''' <summary>
    ''' True only when the query, which reading Count runs, did not throw. Any exception,
    ''' throttling or not, returns False and sends the caller down the paging path.
    ''' </summary>
    Private Function CheckListHasleastThreshold(ByVal list As SPList, ByVal query As SPQuery) As Boolean
        Dim result As Boolean = False
        Try
            ' Reading Count is what runs the query, so a throttling failure surfaces at the next
            ' line.
            Dim listitems As SPListItemCollection = list.GetItems(query)
            Dim itemCount As Integer = listitems.Count
            result = True
        Catch ex As Exception
            If ex.Message.Contains("SPQueryThrottledException") Then
                result = False
            End If
        End Try
        Return result
    End Function


    ''' <summary>
    ''' Called from the constructor; builds the ReportSiteContentDetails adapter in the same way as
    ''' the first one, filtered to the job.
    ''' </summary>
    Private Sub CreateSiteContentDetailsTable()
        Try
            _sqlAdContentList = New SqlDataAdapter("SELECT  * FROM ReportSiteContentDetails where [jobId]=@jobId", _commonFunctions.ConnectionString)
            _sqlAdContentList.SelectCommand.Parameters.AddWithValue("@jobId", _commonFunctions.JobID)
            Dim cb3 As New SqlCommandBuilder(_sqlAdContentList)
            _sqlAdContentList.InsertCommand = cb3.GetInsertCommand()
            ' Fill supplies the columns that WriteContentTypeInformation addresses by ordinals 1
            ' to 6, plus JobID.
            _sqlAdContentList.Fill(_dtContentlist)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentTypeUtilizationDataCollector", "CreateSiteContentDetailsTable()", New String() {ex.Message})
            _commonFunctions._reportLogWriter.WriteToLog(_commonFunctions.JobID.ToString(), _commonFunctions.Url, New String() {"", ex.Message})
        End Try
    End Sub

End Class
