' Records lists deleted from a web into the ReportAuditDeletedLists table, inserting one row per
' audit entry. The constructor sets the category to "Site", loads the table schema and derives an
' insert command. CollectReportData passes the Delete event type to the inherited
' EnumerateAuditData. GetReportAuditQuery restricts the site-collection query only by event and
' date range, so the List item-type check in ProcessAuditItem is what keeps other deleted items
' out of this report.
Imports Microsoft.SharePoint
Imports System.Data
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Win.ManagementLibrary
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports Pelvera.Win.ADManagementLibrary

Public Class AuditDeletedListsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

#Region "Members"
    Dim _manager As IReportManager
    Dim dtDeletedList As DataTable = New DataTable
    ''' <summary>
    ''' Only its insert command is set, so Update saves Added rows alone.
    ''' </summary>
    Dim dataAdapter As SqlDataAdapter = New SqlDataAdapter
    Dim sqlConnection As SqlConnection
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions
#End Region ' Members

#Region "Constructors"

    ''' <summary>
    ''' Fill runs outside any Try, so an unreachable database or missing table makes construction
    ''' throw; it also gives NewRow the column schema.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "Site"
        sqlConnection = New SqlConnection(_manager.ConnectionString)
        dtDeletedList = New DataTable
        dataAdapter = New SqlDataAdapter("Select * from ReportAuditDeletedLists", _manager.ConnectionString)
        Dim _sqlCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(dataAdapter)
        dataAdapter.InsertCommand = _sqlCommandBuilder.GetInsertCommand()
        dataAdapter.Fill(dtDeletedList)
    End Sub

#End Region ' Constructors

#Region "Functions"

    ''' <summary>
    ''' Collect deleted lists information from Site
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If
            ' ProcessAuditItem keeps only those Delete entries whose item type is List.
            Dim auditEvent As SPAuditEventType = SPAuditEventType.Delete
            EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditDeletedListsDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Returns Nothing on cancellation or when building the query throws.
    ''' </summary>
    Public Overrides Function GetReportAuditQuery(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEvent As SPAuditEventType) As Microsoft.SharePoint.SPAuditQuery
        Dim startDate As DateTime
        Dim endDate As DateTime
        Dim query As SPAuditQuery = Nothing
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return query
            ' Step 1: Find the start and end dates
            objCommonFunctions.FindStartAndEndDate(_manager, startDate, endDate)
            ' Step 2: Create an AuditQuery object
            query = New SPAuditQuery(web.Site)

            If Not query Is Nothing Then
                ' No RestrictToList call here, so the query returns Delete entries from the whole
                ' site collection within the date range, and list is not used.
                query.AddEventRestriction(auditEvent)

                ' Update Stop events by date
                query.SetRangeStart(startDate)
                query.SetRangeEnd(endDate)
            End If
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditDeletedListsDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return query
    End Function

    ''' <summary>
    ''' Returns True whether or not the entry was a list, and False on cancellation or an exception.
    ''' </summary>
    Public Overrides Function ProcessAuditItem(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEntry As SPAuditEntry) As Boolean
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return False
            Dim OccuredDate As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            Dim users As Microsoft.SharePoint.SPUserCollection = web.SiteUsers
            ' Entries of any other item type return True without a row being saved.
            If auditEntry.ItemType = SPAuditItemType.List Then

                Dim data As String
                Dim rowDeletedList As DataRow = dtDeletedList.NewRow
                ' Web URL and title come from the web passed in, not from the audit entry.
                rowDeletedList("Web_URL") = web.Url
                rowDeletedList("Web_Title") = web.Title
                ' The list's location is stored as the entry gives it, without adding a leading
                ' slash or host.
                rowDeletedList("Deleted_List") = auditEntry.DocLocation
                rowDeletedList("JobID") = _manager.JobID
                rowDeletedList("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)

                ' The user is looked up in the web's site users by the entry's UserId.
                data = CommonFunctions.GetUserByID(users, auditEntry.UserId)
                rowDeletedList("Performed_By") = data

                dtDeletedList.Rows.Add(rowDeletedList)

                If Not rowDeletedList Is Nothing Then
                    rowDeletedList = Nothing
                End If

                Try
                    ' Each deleted list is inserted by its own Update call, and the Finally
                    ' empties the buffer even if the insert fails.
                    dataAdapter.Update(dtDeletedList)
                Finally
                    dtDeletedList.Rows.Clear()
                End Try

            End If

            Return True
        Catch ex As Exception
            ' Logged to the job log and the error log; the exception is not rethrown.
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditDeletedListsDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function

#End Region ' Functions

End Class
