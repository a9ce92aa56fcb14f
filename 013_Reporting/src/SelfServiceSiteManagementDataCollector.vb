' Records, for every web application in the farm plus Central Administration, whether self-service
' site creation is enabled and whether a secondary contact is required. It writes one row per
' application to ReportSelfServiceSiteManagement. CollectReportData ignores its site arguments and
' walks the content service's applications with progress updates, then handles the local Central
' Administration application last. The writer inserts each row through an adapter whose INSERT the
' constructor derives from a SELECT on the table. Exceptions are caught and logged to the error
' log and the job log.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Publishing
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.Office.Server.Search
Imports Pelvera.DockitSPMgrService.Logging

Public Class SelfServiceSiteManagementDataCollector
Implements ICollectReport

    Dim _reportManager As IReportManager
    Dim dtSelfServiceSiteManagement As New DataTable
    Dim daSelfServiceSiteManagement As New SqlClient.SqlDataAdapter
    Dim sqlConnection As SqlClient.SqlConnection
    Public ListOfUrlToCalculateData As New List(Of String)
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Counts applications handled for progress reporting and is not reset between calls on the
    ''' same instance.
    ''' </summary>
    Private _numOfItemsProcessed As Integer = 0
    Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "No Scope"
        sqlConnection = New SqlClient.SqlConnection(_reportManager.ConnectionString)

        'Create a DataTable with the columns you want to fill   
        'Populate the DataTable (get the values any way you like)   
        'Setup the sql command for inserting   
        'Pass the DataTable to the dataadapter  
        dtSelfServiceSiteManagement = New DataTable
        ' SqlCommandBuilder derives the INSERT from this SELECT, and Fill supplies the column
        ' schema that NewRow depends on.
        daSelfServiceSiteManagement = New SqlClient.SqlDataAdapter("Select * from ReportSelfServiceSiteManagement", _reportManager.ConnectionString)
        Dim command As New SqlClient.SqlCommandBuilder(daSelfServiceSiteManagement)
        daSelfServiceSiteManagement.InsertCommand = command.GetInsertCommand()
        daSelfServiceSiteManagement.Fill(dtSelfServiceSiteManagement)
    End Sub

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                Exit Sub
            End If
            Dim spWebApplicationContent As SPWebApplicationCollection
            spWebApplicationContent = SPWebService.ContentService.WebApplications
            For Each spWebApplication As SPWebApplication In spWebApplicationContent
                If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                    Exit Sub
                End If
                _numOfItemsProcessed += 1
                ' The total is Count + 1, so the final Central Administration step brings the
                ' counter to the total; for example, two content applications give a total of 3.
                _reportManager.ProcessUpdater(spWebApplication.Name, "", "", spWebApplicationContent.Count + 1, _numOfItemsProcessed, 0, 0, _reportManager.JobID)
                WriteWebApplicationSelfServiceSiteManagementInfoIntoDB(spWebApplication)
            Next

            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                Exit Sub
            End If
            ' The webApplication argument is overwritten here, so the caller's value never decides
            ' which application is reported.
            webApplication = SPAdministrationWebApplication.Local

            _numOfItemsProcessed += 1
            _reportManager.ProcessUpdater(webApplication.Name, "", "", spWebApplicationContent.Count + 1, _numOfItemsProcessed, 0, 0, _reportManager.JobID)
            WriteWebApplicationSelfServiceSiteManagementInfoIntoDB(webApplication)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SelfServiceSiteManagementDataCollector", "CollectReportData()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub WriteWebApplicationSelfServiceSiteManagementInfoIntoDB(ByVal webApplication As SPWebApplication)
        Try
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                Exit Sub
            End If
            If (Not webApplication Is Nothing) Then
                Dim drSelfSiteManagement As DataRow
                drSelfSiteManagement = dtSelfServiceSiteManagement.NewRow()
                ' Central Administration is labelled by GetCentralAdminName from its response URL
                ' in the zone of the report manager's URL; other applications use their Name.
                If (webApplication.IsAdministrationWebApplication) Then
                    Dim z As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)

                    drSelfSiteManagement("WebApplication") = objCommonFunctions.GetCentralAdminName(webApplication.GetResponseUri(z).ToString())
                Else
                    drSelfSiteManagement("WebApplication") = webApplication.Name
                End If
                ' Both flags are written as Boolean values, so the target columns must accept
                ' them.
                drSelfSiteManagement("SelfServiceSiteCreationEnabled") = webApplication.SelfServiceSiteCreationEnabled
                drSelfSiteManagement("RequireSecondaryContact") = webApplication.RequireContactForSelfServiceSiteCreation
                drSelfSiteManagement("JobId") = _reportManager.JobID
                dtSelfServiceSiteManagement.Rows.Add(drSelfSiteManagement)
                If (drSelfSiteManagement IsNot Nothing) Then
                    drSelfSiteManagement = Nothing

                End If
                ' Update inserts only the row just added, because the table is emptied after every
                ' write.
                daSelfServiceSiteManagement.Update(dtSelfServiceSiteManagement)
                dtSelfServiceSiteManagement.Rows.Clear()

            End If

        Catch ex As Exception
            ' Clearing here as well keeps a row that was added but failed to insert from being
            ' sent again by the next application's Update.
            dtSelfServiceSiteManagement.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SelfServiceSiteManagementDataCollector", "WriteWebApplicationSelfServiceSiteManagementInfoIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
        End Try
    End Sub
End Class
