' Records copy audit events of one list into the ReportAuditCopiedItems table, inserting one row
' per audit entry. The constructor loads the table schema and derives an insert command.
' CollectReportData passes the Copy event type to the inherited EnumerateAuditData, and
' GetReportAuditQuery narrows a site-collection query to that event, the list and the job's date
' range. ProcessAuditItem keeps entries located under the list's root folder and reads the copy
' destination from the entry's event data. It stores source and destination URLs and names with
' the user and local time.
Imports Microsoft.SharePoint
Imports System.Data
Imports Microsoft.SharePoint.Administration
Imports Pelvera.Win.ManagementLibrary
Imports System.DirectoryServices
Imports System.Data.SqlClient
Imports Pelvera.Win.ADManagementLibrary
Imports System.Xml

Public Class AuditCopiedItemsDataCollector
    Inherits AuditReportsExecutor
    Implements ICollectReport

#Region "Members"
    Private _manager As IReportManager
    ''' <summary>
    ''' Holds at most the row being saved; ProcessAuditItem clears it after every Update.
    ''' </summary>
    Private dtAuditCopiedItems As DataTable = New DataTable
    Private dataAdapter As SqlDataAdapter = New SqlDataAdapter
    Private sqlConnection As SqlConnection
    Dim objCommonFunctions As CommonFunctions = Nothing
#End Region ' Members

#Region "Constructors"

    Public Sub New(ByVal manager As IReportManager)
        _manager = manager
        _manager.Category = "List"
        sqlConnection = New SqlConnection(_manager.ConnectionString)
        objCommonFunctions = New CommonFunctions(manager)
        dtAuditCopiedItems = New DataTable
        dataAdapter = New SqlDataAdapter("Select * from ReportAuditCopiedItems", _manager.ConnectionString)
        Dim _sqlCommandBuilder As SqlCommandBuilder = New SqlCommandBuilder(dataAdapter)
        ' Derived from the SELECT * metadata; only Added rows can be saved through this adapter.
        dataAdapter.InsertCommand = _sqlCommandBuilder.GetInsertCommand()
        dataAdapter.Fill(dtAuditCopiedItems)
    End Sub

#End Region ' Constructors

#Region "Functions"

    ''' <summary>
    ''' Collect copied items information from Site's List
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _manager.IsCancelRequested(_manager.JobID) Then
                Exit Sub
            End If
            ' This event type limits the report to copy operations.
            Dim auditEvent As SPAuditEventType = SPAuditEventType.Copy
            EnumerateAuditData(web, list, auditEvent)
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCopiedItemsDataCollector", "CollectReportData()", web.Url, ex.Message)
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
                ' Restricts the site-collection query to this list, then bounds it by the job's
                ' start and end dates.
                query.RestrictToList(list)
                ' Update Stop events by date
                query.SetRangeStart(startDate)
                query.SetRangeEnd(endDate)
            End If
        Catch ex As Exception
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCopiedItemsDataCollector", "GetReportAuditQuery()", web.Url, ex.Message)
        End Try
        Return query
    End Function

    ''' <summary>
    ''' Returns True for a saved row and for an entry skipped because it lies outside the list;
    ''' False for cancellation or an exception.
    ''' </summary>
    Public Overrides Function ProcessAuditItem(ByVal web As SPWeb, ByVal list As SPList, ByVal auditEntry As SPAuditEntry) As Boolean

        Try
            If _manager.IsCancelRequested(_manager.JobID) Then Return False
            Dim docLocation As String = String.Concat("/", auditEntry.DocLocation)
            Dim CopyDate As DateTime = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
            Dim users As Microsoft.SharePoint.SPUserCollection = web.SiteUsers
            Dim xml As XmlDocument = New XmlDocument
            ' With no resolver, parsing the event data does not fetch external DTDs or entities.
            xml.XmlResolver = Nothing
            ' The trailing slash keeps sibling lists with a common URL prefix, such as /Docs and
            ' /DocsOld, apart; case is ignored.
            If docLocation.StartsWith(String.Concat(list.RootFolder.ServerRelativeUrl, "/"), StringComparison.InvariantCultureIgnoreCase) Then

                Dim rowCopyItems As DataRow = dtAuditCopiedItems.NewRow
                ' EventData is wrapped in a root element so it parses as one document even when it
                ' is bare text or several elements; InnerText then returns all of its text.
                xml.LoadXml(String.Concat("<xml>", auditEntry.EventData, "</xml>"))
                rowCopyItems("Occurred") = web.RegionalSettings.TimeZone.UTCToLocalTime(auditEntry.Occurred)
                rowCopyItems("Performed_By") = CommonFunctions.GetUserByID(users, auditEntry.UserId)
                rowCopyItems("JobID") = _manager.JobID
                ' Scheme and host of the web, plus the slash-prefixed site-relative location, give
                ' the absolute source URL.
                rowCopyItems("Source_URL") = String.Concat(New Uri(web.Url).GetLeftPart(UriPartial.Authority), docLocation)
                Dim item As SPListItem = web.GetListItem(auditEntry.DocLocation)
                ' The source name is left unset (DBNull) when the source item cannot be found.
                If Not item Is Nothing AndAlso Not item.Name Is Nothing Then
                    rowCopyItems("Source_Item_Name") = item.Name
                End If
                If Not xml Is Nothing Then
                    ' The whole event text is treated as the destination URL; if GetListItem
                    ' cannot resolve it, the exception reaches the outer Catch and the entry is
                    ' not saved.
                    rowCopyItems("Destination_URL") = xml.InnerText
                    Dim NewItemName As String = ""
                    NewItemName = web.GetListItem(xml.InnerText).Name
                    rowCopyItems("Destination_Item_Name") = NewItemName
                End If
                ' Only the type label varies by item type; a type not listed leaves Item_Type
                ' unset.
                Select Case auditEntry.ItemType
                    Case SPAuditItemType.Document
                        rowCopyItems("Item_Type") = "Document"
                    Case SPAuditItemType.Folder
                        rowCopyItems("Item_Type") = "Folder"
                    Case SPAuditItemType.List
                        rowCopyItems("Item_Type") = "List"
                    Case SPAuditItemType.ListItem
                        rowCopyItems("Item_Type") = "ListItem"
                    Case SPAuditItemType.Site
                        rowCopyItems("Item_Type") = "Site"
                    Case SPAuditItemType.Web
                        rowCopyItems("Item_Type") = "Web"
                End Select
                If Not rowCopyItems Is Nothing Then
                    dtAuditCopiedItems.Rows.Add(rowCopyItems)
                End If
                If Not dtAuditCopiedItems Is Nothing Then
                    Try
                        ' Each entry is inserted by its own Update call, and the Finally empties
                        ' the buffer even if that insert fails.
                        dataAdapter.Update(dtAuditCopiedItems)
                    Finally
                        dtAuditCopiedItems.Rows.Clear()
                    End Try
                End If
            End If
            Return True
        Catch ex As Exception
            ' Logged to the job log and the error log without rethrowing.
            _manager._reportLogWriter.WriteToLog(_manager.JobID.ToString(), _manager.Url, "", ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuditCopiedItemsDataCollector", "ProcessAuditItem()", web.Url, ex.Message)
        End Try
        Return False
    End Function

#End Region ' Functions

End Class
