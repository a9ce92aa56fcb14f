' Collects every alert defined on a SharePoint web into the ReportContentAlerts SQL table, writing
' one row per alert tagged with the current job ID. The constructor sets up a SqlDataAdapter with
' a builder-generated insert command and fills a DataTable so that the table carries the report
' table's columns. CollectReportData then builds a row for each alert, saves it at once and clears
' the table again. Cancellation is checked through the report manager before the web and before
' each alert. Failures go to both the error log and the manager's report log and are not rethrown.
Imports System
Imports System.Collections.Generic
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports System.Data
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging

''' <summary>
''' Represents ContentAlerts Report for admin
''' </summary>
Public Class ContentAlertsDataCollector
    Implements ICollectReport

#Region "Private class varibles"

    ''' <summary>
    ''' Supplies the job ID, connection string, cancellation check and report log writer used by
    ''' both methods.
    ''' </summary>
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Gets its columns from the constructor's Fill; the rows that CollectReportData adds are saved
    ''' and removed one at a time.
    ''' </summary>
    Private _dtContentAlertsTable As DataTable
    ''' <summary>
    ''' Its insert command comes from a SqlCommandBuilder working from the SELECT * schema.
    ''' </summary>
    Private _sqlAdcontentAlertsTable As SqlDataAdapter
#End Region

#Region "Constructor"

    '''<summary>
    ''' Initializes a new instance of the <see cref="ContentAlertsDataCollector"/> class.
    ''' </summary>
    ''' <param name="manager"></param>
    Public Sub New(ByVal manager As IReportManager)
        ' Any failure here, a failed Fill included, is logged and swallowed, so the instance is
        ' still returned to the caller.
        Try
            _reportManager = manager
            _reportManager.Category = "Site"
            Dim myConn As New SqlConnection(_reportManager.ConnectionString)
            _dtContentAlertsTable = New DataTable
            ' Selecting every column lets SqlCommandBuilder build an INSERT that covers all of
            ' them.
            _sqlAdcontentAlertsTable = New SqlDataAdapter("Select * from ReportContentAlerts", _reportManager.ConnectionString)
            Dim cb4 As New SqlCommandBuilder(_sqlAdcontentAlertsTable)
            _sqlAdcontentAlertsTable.InsertCommand = cb4.GetInsertCommand()
            ' Fill also loads the table's existing rows. They stay Unchanged, so the first Update
            ' writes nothing for them, and the first Clear drops them from the local table.
            _sqlAdcontentAlertsTable.Fill(_dtContentAlertsTable)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentAlertsDataCollector", "New()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub
#End Region

#Region "ICollectReport Members"
    ''' <summary>
    ''' Collects information from given web
    ''' </summary>
    ''' <param name="web"></param>
    ''' <param name="list"></param>
    ''' <param name="listItem"></param>
    ''' <param name="webApp"></param>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApp As SPWebApplication = Nothing) Implements [ICollectReport].CollectReportData
        Try
            ' A cancelled job skips the web entirely; the check is repeated for each alert so a
            ' long alert list stops promptly.
            If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                Return
            Else
                Dim listUrl As String = ""
                Dim listName = ""
                Dim itemName As String = ""
                Dim alerts As SPAlertCollection = web.Alerts
                For Each alert As SPAlert In alerts
                    If _reportManager.IsCancelRequested(_reportManager.JobID) = True Then
                        Return
                    End If
                    Dim row4 As DataRow = _dtContentAlertsTable.NewRow()
                    row4("web_Url") = web.Url
                    row4("web_Title") = web.Title
                    row4("alert_Title") = alert.Title
                    row4("alert_Type") = alert.EventType.ToString()
                    row4("alert_Frequency") = alert.AlertFrequency.ToString()
                    ' Weekly alerts record both day and time, and daily alerts record only the
                    ' time; any other frequency leaves both columns unset. For example, a weekly
                    ' alert whose AlertTime falls on a Monday gets alert_Day "Monday".
                    If alert.AlertFrequency = SPAlertFrequency.Weekly Then
                        row4("alert_Day") = alert.AlertTime.DayOfWeek.ToString()
                        row4("alert_Time") = alert.AlertTime.ToShortTimeString()
                    ElseIf alert.AlertFrequency = SPAlertFrequency.Daily Then
                        row4("alert_Time") = alert.AlertTime.ToShortTimeString()
                    End If
                    row4("JobID") = _reportManager.JobID
                    ' listUrl is reused here to hold the owner text: the alert user's string form,
                    ' or empty when the alert has no user.
                    If Not IsNothing(alert.User) Then
                        listUrl = alert.User.ToString()
                    Else
                        listUrl = ""
                    End If
                    row4("Owner") = listUrl

                    ' An alert type other than List, Item or Custom leaves set_For unset.
                    If alert.AlertType = SPAlertType.List Then
                        row4("set_For") = "SharePoint List or Document Library"
                    ElseIf alert.AlertType = SPAlertType.Item Then
                        row4("set_For") = "SharePoint List Item"
                    ElseIf alert.AlertType = SPAlertType.Custom Then
                        row4("set_for") = "Custom object"
                    End If
                    ' Only item alerts have an item name; other kinds store an empty string rather
                    ' than null.
                    If alert.AlertType = SPAlertType.Item Then
                        itemName = alert.Item.Name
                        row4("item_Name") = itemName
                    Else
                        itemName = ""
                        row4("item_Name") = itemName
                    End If
                    row4("List_Url") = alert.List.RootFolder.ServerRelativeUrl
                    listName = alert.List.Title
                    row4("list_Name") = listName
                    Dim propertyBag As SPPropertyBag = alert.Properties
                    Dim key As Integer = 0
                    ' A missing filterindex converts to 0 under CInt and so reads as "Anything
                    ' changes"; a value outside 0 to 3 leaves alert_Filter unset.
                    key = CInt(propertyBag("filterindex"))
                    If key = 0 Then
                        row4("alert_Filter") = "Anything changes"
                    ElseIf key = 1 Then
                        row4("alert_Filter") = "Someone else changes a document"
                    ElseIf key = 2 Then
                        row4("alert_Filter") = "Someone else changes a document created by me"
                    ElseIf key = 3 Then
                        row4("alert_Filter") = "Someone else changes a document last modified by me"
                    End If

                    row4("delivery_Methods") = alert.DeliveryChannels.ToString()
                    ' Uses the same null guard as the owner, so an alert without a user stores an
                    ' empty recipient.
                    If alert.User IsNot Nothing Then
                        row4("email_Recipient") = alert.User.Email
                    Else
                        row4("email_Recipient") = ""
                    End If

                    row4("alert_Status") = alert.Status.ToString()
                    _dtContentAlertsTable.Rows.Add(row4)
                    row4 = Nothing
                    ' Each alert is inserted immediately. Finally clears the table even when
                    ' Update throws, so a failed row is not retried; the exception then ends the
                    ' loop through the outer handler, and the web's remaining alerts are skipped.
                    Try
                        _sqlAdcontentAlertsTable.Update(_dtContentAlertsTable)
                    Finally
                        _dtContentAlertsTable.Rows.Clear()
                    End Try
                Next
                alerts = Nothing
            End If
        Catch ex As Exception
            ' Errors are logged with the web URL and not rethrown, so the caller goes on to its
            ' next web.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ContentAlertsDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub
#End Region
End Class
