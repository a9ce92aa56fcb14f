' Records custom audit events of one list into the ReportAuditCustomEvents table, inserting one
' row per audit entry. The constructor loads the table schema and derives an insert command.
' CollectReportData passes the Custom event type to the inherited EnumerateAuditData, and
' GetReportAuditQuery narrows a site-collection query to that event, the list and the job's date
' range. ProcessAuditItem applies no root-folder filter. It stores the event name, raw event data,
' item type and numeric user ID next to the item name, URL, user name and local time.
Imports Microsoft.SharePoint
Imports System.Data
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Win.ManagementLibrary
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports Pelvera.Win.ADManagementLibrary
Imports System.Xml

Public Class AuditCustomEventsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

#Region "Members"
    Private _manager As IReportManager
    Private dtAuditCustomEvents As DataTable = New DataTable
    Private dataAdapter As SqlDataAdapter = New SqlDataAdapter
    Private sqlConnection As SqlConnection
    ''' <summary>
    ''' Built without the manager; the manager is passed to FindStartAndEndDate on each call
    ''' instead.
    ''' </summary>
    Dim objCommonFunctions As CommonFunctions = New CommonFunctions
#End Region ' Members

#Region "Constructors"

    ''' <summary>
    ''' Sets the job category to "List"; Fill runs outside any Try, so a missing table or database
    ''' makes construction throw, and it gives NewRow the table's column schema.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        sqlConnection = New SqlConnection(_manager.ConnectionString)
        dtAuditCustomEvents = New DataTable
        dataAdapter = New SqlDataAdapter("Select * from ReportAuditCustomEvents", _manager.ConnectionString)
        Dim _sqlCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(dataAdapter)
        ' Derived from the SELECT * metadata, so only Added rows can be saved.
        dataAdapter.InsertCommand = _sqlCommandBuilder.GetInsertCommand()
        dataAdapter.Fill(dtAuditCustomEvents)
    End Sub

#End Region ' Constructors

#Region "Functions"

    ''' <summary>
    ''' Collect custom events information from Site's List
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If
            ' This event type limits the report to custom audit events.
            Dim auditEvent As SPAuditEventType = SPAuditEventType.Custom
            EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCustomEventsDataCollector", "CollectReportData()", web.Url, ex.Message)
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
                query.AddEventRestriction(auditEvent)
                query.RestrictToList(list)
                ' Update Stop events by date
                query.SetRangeStart(startDate)
                query.SetRangeEnd(endDate)
            End If
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCustomEventsDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return query
    End Function

    ''' <summary>
    ''' Returns True after a row is saved and False on cancellation or an exception; unlike the
    ''' other list collectors, every entry reaching the row code is saved.
    ''' </summary>
    Public Overrides Function ProcessAuditItem(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEntry As SPAuditEntry) As Boolean
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return False
            ' The slash-prefixed location is turned into an absolute URL by MakeFullUrl.
            Dim docLocation As String = String.Concat("/", auditEntry.DocLocation)
            Dim OccuredDate As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            Dim users As Microsoft.SharePoint.SPUserCollection = web.SiteUsers

            Dim xml As XmlDocument = New XmlDocument


            Dim EventRow As DataRow = dtAuditCustomEvents.NewRow
            EventRow("Item_URL") = web.Site.MakeFullUrl(docLocation)
            EventRow("JobID") = _manager.JobID

            Dim itemID As Guid = auditEntry.ItemId
            ' The name lookup has its own Try, so a failure there stores NA and the row is still
            ' saved.
            Try
                Dim item As SPListItem = list.GetItemByUniqueId(itemID)
                If Not item Is Nothing Then
                    ' The name is taken from the item only when its UniqueId matches the entry's
                    ' ItemId.
                    If itemID.ToString() = item.UniqueId.ToString() Then
                        EventRow("Item_Name") = item.Name
                    Else
                        If Not xml Is Nothing Then
                            EventRow("Item_Name") = xml.InnerText
                        Else
                            EventRow("Item_Name") = "NA"
                        End If
                    End If
                Else
                    If Not xml Is Nothing Then
                        EventRow("Item_Name") = xml.InnerText
                    Else
                        EventRow("Item_Name") = "NA"
                    End If
                End If
            Catch ex As Exception
                EventRow("Item_Name") = "NA"
            End Try


            EventRow("Event_Name") = auditEntry.EventName
            ' Stored as the SPAuditItemType value, not as the text labels the other collectors
            ' write.
            EventRow("Item_Type") = auditEntry.ItemType
            ' An entry with no EventData throws here and is logged by the outer Catch instead of
            ' saved.
            EventRow("Event_Data") = auditEntry.EventData.ToString()
            EventRow("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            EventRow("Performed_By") = CommonFunctions.GetUserByID(users, auditEntry.UserId)
            ' The raw user ID is kept alongside the name from GetUserByID.
            EventRow("Performed_By_ID") = auditEntry.UserId
            If Not EventRow Is Nothing Then
                dtAuditCustomEvents.Rows.Add(EventRow)
            End If
            If Not EventRow Is Nothing Then
                EventRow = Nothing
            End If

            If Not dtAuditCustomEvents Is Nothing Then
                Try
                    ' One Update per entry; the Finally empties the buffer even when the insert
                    ' fails, so a failed row is never retried.
                    dataAdapter.Update(dtAuditCustomEvents)
                Finally
                    dtAuditCustomEvents.Rows.Clear()
                End Try
            End If

            Return True
        Catch ex As Exception
            ' Logged to both logs; the exception is not rethrown.
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCustomEventsDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function

#End Region ' Functions

End Class
