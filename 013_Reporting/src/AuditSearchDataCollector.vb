' Records SharePoint search events from a site collection's audit log into the ReportAuditSearch
' SQL table, one row per entry that carries event data. The constructor loads the table's schema
' through a SqlDataAdapter with a generated insert command, and CollectReportData starts the base
' class's audit enumeration for the Search event. GetReportAuditQuery limits the query to that
' event and the report's date range only. ProcessAuditItem parses the query text and scope from
' each entry, inserts one row and then clears the table again.
Imports System.Data
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class AuditSearchDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport


#Region "Private variables"
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Holds the table's schema and the single row being inserted, and is cleared after each
    ''' Update.
    ''' </summary>
    Private resultDataTable As DataTable = New DataTable
    Private DataAdapt As SqlDataAdapter = New SqlDataAdapter()
    Private connection As SqlConnection
    Private objCommonFunctions As CommonFunctions = New CommonFunctions
#End Region

    Public Sub New(ByVal manager As IReportManager)

        _reportManager = manager
        ' Category is set to Site, where the restored-items collector uses List.
        _reportManager.Category = "Site"
        connection = New SqlConnection(_reportManager.ConnectionString)
        resultDataTable = New DataTable

        ' Fill supplies the column schema; any rows it loads are Unchanged and are not inserted
        ' again by Update.
        DataAdapt = New SqlDataAdapter("Select * from ReportAuditSearch", _reportManager.ConnectionString)
        Dim comm As SqlCommandBuilder = New SqlCommandBuilder(DataAdapt)
        DataAdapt.InsertCommand = comm.GetInsertCommand()
        DataAdapt.Fill(resultDataTable)
    End Sub

    Public Overloads Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If
            Dim auditEvent As SPAuditEventType = SPAuditEventType.Search
            ' Errors are written to both the job log and the service error log and are not
            ' rethrown, so the caller sees a normal return.
            MyBase.EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSearchDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
        End Try

    End Sub


    ''' <summary>
    ''' This function will return the audit query for the report.
    ''' </summary>
    ''' <param name="web">SPWeb object </param>
    ''' <param name="list">List object </param>
    ''' <param name="auditEvent">SPAuditEventType</param>
    ''' <returns>SPAuditQuery object</returns>
    Public Overrides Function GetReportAuditQuery(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEvent As SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim starts, ends As Date
        Dim query As Microsoft.SharePoint.SPAuditQuery = Nothing
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return query
            End If

            objCommonFunctions.FindStartAndEndDate(_reportManager, starts, ends)

            query = New Microsoft.SharePoint.SPAuditQuery(web.Site)

            ' There is no RestrictToList call, so the list argument is ignored and search events
            ' from the whole site collection within the range match.
            If query IsNot Nothing Then
                query.AddEventRestriction(auditEvent)
                query.SetRangeStart(starts)
                query.SetRangeEnd(ends)
            End If

        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSearchDataCollector", "GetReportAuditQuery()", New String() {web.Url, ex.Message})
        End Try
        Return query
    End Function


    ''' <summary>
    ''' This function will return true if the report execution is successfully completed.
    ''' </summary>
    ''' <param name="web">SPWeb object </param>
    ''' <param name="list">List object </param>
    ''' <param name="auditEntry">SPAuditEntry</param>
    ''' <returns>Boolean object</returns>
    Public Overrides Function ProcessAuditItem(ByVal web As Microsoft.SharePoint.SPWeb, ByVal list As Microsoft.SharePoint.SPList, ByVal auditEntry As Microsoft.SharePoint.SPAuditEntry) As Boolean
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return False
            End If
            Dim SiteUserCollection As SPUserCollection = web.SiteUsers
            Dim performedBy As String
            Dim str() As String = Nothing
            Dim query As String = ""
            Dim scope As String = ""
            ' Entries without event data write no row but still return True.
            If auditEntry.EventData IsNot Nothing Then
                ' EventData is read as two ";"-separated parts; for example
                ' query="budget";constraint='All Sites' gives the query budget and the scope All
                ' Sites. With no ";", str(1) throws, and the catch below logs it and returns
                ' False.
                str = Split(auditEntry.EventData, ";")
                If str IsNot Nothing Then
                    query = str(0).Replace("query=", "")
                    query = query.Replace("""", "")
                    scope = str(1).Replace("constraint=", "")
                    scope = scope.Replace("'", "")
                End If
                Dim rRow As DataRow = resultDataTable.NewRow()
                ' The web URL and title come from the web passed in, not from the audit entry.
                rRow("Web_URL") = web.Url
                rRow("Web_Title") = web.Title
                rRow("Query") = query
                rRow("Search_Scope") = scope
                rRow("JobID") = _reportManager.JobID
                rRow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                'IRM coversion of date from UTC to localtime
                performedBy = CommonFunctions.GetUserByID(SiteUserCollection, auditEntry.UserId)
                rRow("Performed_By") = performedBy
                resultDataTable.Rows.Add(rRow)
                Try
                    ' One insert per entry; Finally empties the table even if the insert fails, so
                    ' a failed row is not sent again with the next one.
                    DataAdapt.Update(resultDataTable)
                Finally
                    resultDataTable.Rows.Clear()
                End Try
                str = Nothing
                query = ""
                scope = ""
            End If
            ' True for handled entries with or without a row; False on cancel or a caught error.
            Return True
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditSearchDataCollector", "ProcessAuditItem()", New String() {web.Url, ex.Message})
        End Try
        Return False
    End Function

End Class
