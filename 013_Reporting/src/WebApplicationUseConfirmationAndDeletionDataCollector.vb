' Records how each farm web application handles unused site collections: whether owners are
' notified, the notice interval in days, whether unconfirmed site collections are deleted, and how
' many notices come before deletion. CollectReportData walks the content web applications, then
' the local central administration application, reporting progress for each. It passes each one to
' WriteWebApplicationUseConfirmationAndDeletionInfoIntoDB, which fills, inserts and clears one
' row. The constructor sets Category to "No Scope" and prepares the insert-only adapter.
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class WebApplicationUseConfirmationAndDeletionDataCollector
    Implements Reporting.ICollectReport
    Private _reportManager As IReportManager
    Private _dtTable As DataTable = New DataTable
    Private _sqlDtAdapter As SqlDataAdapter = New SqlDataAdapter
    Private _sqlConnection As SqlConnection
    Public ListOfUrlToCalculateData As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)()
    Private objCommonFunctions As CommonFunctions = New CommonFunctions()
    ''' <summary>
    ''' Progress position sent to ProcessUpdater. It goes up by one per application, central
    ''' administration included.
    ''' </summary>
    Private objectUiCount As Integer = 0
    Public Sub New(ByVal manager As IReportManager)

        _reportManager = manager
        _reportManager.Category = "No Scope"

        _sqlConnection = New SqlConnection(_reportManager.ConnectionString)

        Me._dtTable = New DataTable
        ' Fill gives _dtTable the report table's columns. The rows it loads are Unchanged, so
        ' later Updates insert only newly added rows.
        Me._sqlDtAdapter = New SqlDataAdapter("Select * from ReportWebApplicationUseConfirmationAndDeletion", _reportManager.ConnectionString)

        Dim commandBuilder As SqlCommandBuilder = New SqlCommandBuilder(Me._sqlDtAdapter)
        Me._sqlDtAdapter.InsertCommand = commandBuilder.GetInsertCommand()
        Me._sqlDtAdapter.Fill(Me._dtTable)

    End Sub

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements Reporting.ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            Dim currentwa As SPWebApplicationCollection = Microsoft.SharePoint.Administration.SPWebService.ContentService.WebApplications

            For Each webApp As SPWebApplication In currentwa
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                objectUiCount += 1
                ' Count + 1 makes room for central administration, which is not in the content
                ' collection. With 5 content applications, progress runs 1 to 5 in the loop and
                ' then 6 of 6.
                _reportManager.ProcessUpdater(webApp.Name, "", "", currentwa.Count + 1, objectUiCount, 0, 0, _reportManager.JobID)
                WriteWebApplicationUseConfirmationAndDeletionInfoIntoDB(webApp)
            Next

            ' A cancel during the loop also skips central administration.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' The webApplication argument is replaced by the local central administration
            ' application, so the caller's value is never used.
            webApplication = Microsoft.SharePoint.Administration.SPAdministrationWebApplication.Local
            objectUiCount += 1
            _reportManager.ProcessUpdater(webApplication.Name, "", "", currentwa.Count + 1, objectUiCount, 0, 0, _reportManager.JobID)
            WriteWebApplicationUseConfirmationAndDeletionInfoIntoDB(webApplication)

        Catch ex As Exception
            ' An exception here skips the applications not yet handled and is written to both
            ' logs.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationUseConfirmationAndDeletionDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub WriteWebApplicationUseConfirmationAndDeletionInfoIntoDB(ByVal currentWebApp As SPWebApplication)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
            If currentWebApp IsNot Nothing Then

                Dim drow As DataRow = _dtTable.NewRow()
                ' Central administration gets its display name from GetCentralAdminName, applied
                ' to the response URI for the zone matched from the manager's Url.
                If currentWebApp.IsAdministrationWebApplication Then
                    Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)
                    drow("WebApplication") = objCommonFunctions.GetCentralAdminName(currentWebApp.GetResponseUri(urlZone).ToString())
                Else
                    drow("WebApplication") = currentWebApp.Name
                End If

                ' These settings are stored as raw Boolean and Integer values, not Yes/No text.
                drow("SendUnusedSiteCollectionEMailNotification") = currentWebApp.SendUnusedSiteCollectionNotifications
                ' Only the whole-day part of the TimeSpan is kept: a period of 90 days gives 90,
                ' and any leftover hours are dropped.
                drow("SendNotificationsAfterindays") = currentWebApp.UnusedSiteNotificationPeriod.Days
                drow("UnconfirmedSiteCollectionDeletionEnabled") = currentWebApp.AutomaticallyDeleteUnusedSiteCollections
                drow("NumberofNotificationsBeforeDeletion") = currentWebApp.UnusedSiteNotificationsBeforeDeletion

                drow("JobId") = _reportManager.JobID
                _dtTable.Rows.Add(drow)
                If drow IsNot Nothing Then drow = Nothing

                Try
                    ' The Finally clears the table even when the insert throws, so a failed row is
                    ' never resent with the next one.
                    _sqlDtAdapter.Update(_dtTable)
                Finally
                    _dtTable.Rows.Clear()
                End Try


            End If
        Catch ex As Exception
            ' Errors are caught per web application, so the remaining applications are still
            ' written.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationUseConfirmationAndDeletionDataCollector", "WriteWebApplicationUseConfirmationAndDeletionInfoIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

End Class
