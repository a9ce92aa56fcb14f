' Records the resource throttling settings of every web application in the farm, including Central
' Administration, into ReportResourceThrottlingSettings for the current job. CollectReportData
' ignores the site it is given. It walks the content service's web applications with a progress
' update for each, then processes the local Central Administration application last. Each
' application becomes one DataRow, inserted through an adapter whose INSERT command the
' constructor derives from a SELECT on the table. Cancellation is polled before each application
' and again inside the writer, and exceptions go to both the error log and the job log.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Publishing
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.Office.Server.Search
Imports Pelvera.DockitSPMgrService.Logging

Public Class ResourceThrottlingSettingsDataCollector
Implements ICollectReport

    Dim _reportManager As IReportManager
    Dim dtResourceThrottlingSettings As New DataTable
    Dim daResourceThrottlingSettings As New SqlClient.SqlDataAdapter
    Dim sqlConnection As SqlClient.SqlConnection
    Public ListOfUrlToCalculateData As New List(Of String)
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Progress counter shared by the loop and the Central Administration step. It is not reset, so
    ''' a second CollectReportData call on the same instance continues from the previous total.
    ''' </summary>
    Private _numOfItemsProcessed As Integer = 0


    ''' <summary>
    ''' Fill loads the table's existing rows and its column schema; NewRow relies on that schema and
    ''' SqlCommandBuilder needs the SELECT to produce the INSERT.
    ''' </summary>
    Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "No Scope"
        sqlConnection = New SqlClient.SqlConnection(_reportManager.ConnectionString)

        'Create a DataTable with the columns you want to fill   
        'Populate the DataTable (get the values any way you like)   
        'Setup the sql command for inserting   
        'Pass the DataTable to the dataadapter  
        dtResourceThrottlingSettings = New DataTable
        daResourceThrottlingSettings = New SqlClient.SqlDataAdapter("Select * from ReportResourceThrottlingSettings", _reportManager.ConnectionString)
        Dim command As New SqlClient.SqlCommandBuilder(daResourceThrottlingSettings)
        daResourceThrottlingSettings.InsertCommand = command.GetInsertCommand()
        daResourceThrottlingSettings.Fill(dtResourceThrottlingSettings)
    End Sub

    ''' <summary>
    ''' web, list and listItem are not used, and any webApplication passed in is replaced by the
    ''' Central Administration application before use.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                Exit Sub
            End If
            Dim spWebApplicationContent As SPWebApplicationCollection
            spWebApplicationContent = SPWebService.ContentService.WebApplications
            For Each spWebApplication As SPWebApplication In spWebApplicationContent
                ' A cancellation inside the loop leaves the whole method, so Central
                ' Administration is skipped as well.
                If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                    Exit Sub
                End If
                _numOfItemsProcessed += 1
                ' The total is Count + 1 to include Central Administration. With three content
                ' applications the total is 4: the counter runs 1, 2, 3 in the loop and reaches 4
                ' on the final step.
                _reportManager.ProcessUpdater(spWebApplication.Name, "", "", spWebApplicationContent.Count + 1, _numOfItemsProcessed, 0, 0, _reportManager.JobID)
                WriteWebApplicationResourceThrottlingInfoIntoDB(spWebApplication)
            Next
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                Exit Sub
            End If
            ' SPAdministrationWebApplication.Local is the farm's Central Administration
            ' application, which the content service's collection does not enumerate.
            webApplication = SPAdministrationWebApplication.Local
            _numOfItemsProcessed += 1
            _reportManager.ProcessUpdater(webApplication.Name, "", "", spWebApplicationContent.Count + 1, _numOfItemsProcessed, 0, 0, _reportManager.JobID)
            WriteWebApplicationResourceThrottlingInfoIntoDB(webApplication)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ResourceThrottlingSettingsDataCollector", "CollectReportData()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes at most one row per call; a null application or a cancellation writes nothing.
    ''' </summary>
    Private Sub WriteWebApplicationResourceThrottlingInfoIntoDB(ByRef webApplication As SPWebApplication)
        Try
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                Exit Sub
            End If

            If (Not webApplication Is Nothing) Then
                Dim drResourceThrottlingSettings As DataRow
                drResourceThrottlingSettings = dtResourceThrottlingSettings.NewRow()
                If (webApplication.IsAdministrationWebApplication) Then
                    ' For Central Administration, the reported name comes from GetCentralAdminName
                    ' applied to the URL it answers on. That URL is taken for the zone that the
                    ' report manager's own URL belongs to.
                    Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)

                    drResourceThrottlingSettings("WebApplication") = objCommonFunctions.GetCentralAdminName(webApplication.GetResponseUri(zone).ToString())
                Else
                    drResourceThrottlingSettings("WebApplication") = webApplication.Name
                End If

                drResourceThrottlingSettings("ListViewThreshold") = webApplication.MaxItemsPerThrottledOperation
                ' Stored as the text "True" or "False" rather than as a Boolean.
                drResourceThrottlingSettings("ObjectModelOverride") = webApplication.AllowOMCodeOverrideThrottleSettings.ToString
                drResourceThrottlingSettings("ListViewThresholdforAuditorsandAdministrators") = webApplication.MaxItemsPerThrottledOperationOverride
                drResourceThrottlingSettings("ListViewLookupThreshold") = webApplication.MaxQueryLookupFields

                ' The three window columns are set only when the window is enabled; otherwise they
                ' stay DBNull in the row and are inserted as NULL.
                If (webApplication.UnthrottledPrivilegedOperationWindowEnabled = True) Then
                    drResourceThrottlingSettings("DailyTimeWindowforLargeQueries") = "Enabled"
                    drResourceThrottlingSettings("DailyUnthrottledOperationsHour") = webApplication.DailyStartUnthrottledPrivilegedOperationsHour
                    drResourceThrottlingSettings("DailyUnthrottledOperationsMinute") = webApplication.DailyStartUnthrottledPrivilegedOperationsMinute
                    drResourceThrottlingSettings("DailyUnthrottledOperationsDuration") = webApplication.DailyUnthrottledPrivilegedOperationsDuration
                Else
                    drResourceThrottlingSettings("DailyTimeWindowforLargeQueries") = "Disabled"
                End If

                drResourceThrottlingSettings("MaximumUniquePermissionsPerList") = webApplication.MaxUniquePermScopesPerList
                ' ChangeLogRetentionPeriod is a TimeSpan and only whole days are kept, so 36 hours
                ' would be stored as 1.
                drResourceThrottlingSettings("ChangeLogRetentionPeriod") = webApplication.ChangeLogRetentionPeriod.Days
                drResourceThrottlingSettings("JobId") = _reportManager.JobID
                dtResourceThrottlingSettings.Rows.Add(drResourceThrottlingSettings)
                If (drResourceThrottlingSettings IsNot Nothing) Then
                    drResourceThrottlingSettings = Nothing

                End If
                ' Update sends just this pending row. The Finally clears the table even when the
                ' insert fails, so a failed row is not sent again with the next application's row.
                Try
                    daResourceThrottlingSettings.Update(dtResourceThrottlingSettings)
                Finally
                    dtResourceThrottlingSettings.Rows.Clear()
                End Try
            End If

        Catch ex As Exception
            ' The exception stays inside this method, so the row is dropped and the caller goes on
            ' to the next application.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ResourceThrottlingSettingsDataCollector", "WriteWebApplicationResourceThrottlingInfoIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
        End Try
    End Sub
End Class
