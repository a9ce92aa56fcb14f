' Records the SharePoint Designer permissions of every web application in the farm, one database
' row each. Content web applications are handled first, then the local central administration
' application. For each one, CollectReportData reports progress through ProcessUpdater and then
' calls WriteWebApplicationSharePointDesignerSettingsInfoIntoDB. That method fills a row, inserts
' it through the adapter prepared in the constructor and empties the table again. The constructor
' also sets the manager's Category to "No Scope".
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Pelvera.DockitSPMgrService.Logging

Public Class SharePointDesignerSettingsWebApplicationLevelDataCollector
    Implements Reporting.ICollectReport

    Private _reportManager As IReportManager
    Private _dtTable As DataTable = New DataTable
    Private _sqlDtAdapter As SqlDataAdapter = New SqlDataAdapter
    Private _sqlConnection As SqlConnection
    Private objCommonFunctions As CommonFunctions = New CommonFunctions()
    Private boolProprietyChanged As Boolean
    ''' <summary>
    ''' Running position passed to ProcessUpdater. It grows by one for each web application handled,
    ''' central administration included.
    ''' </summary>
    Private objectUiCount As Integer = 0

    Public Sub New(ByVal manager As IReportManager)

        _reportManager = manager
        _reportManager.Category = "No Scope"

        _sqlConnection = New SqlConnection(_reportManager.ConnectionString)

        Me._dtTable = New DataTable
        ' Fill gives _dtTable the table's columns for the drow("...") lookups. The loaded rows are
        ' Unchanged, so Update inserts only newly added rows.
        Me._sqlDtAdapter = New SqlDataAdapter("Select * from ReportSharePointDesignerSettingsWebApplicationLevel", _reportManager.ConnectionString)

        Dim commandBuilder As SqlCommandBuilder = New SqlCommandBuilder(Me._sqlDtAdapter)
        Me._sqlDtAdapter.InsertCommand = commandBuilder.GetInsertCommand()
        Me._sqlDtAdapter.Fill(Me._dtTable)

    End Sub

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements Reporting.ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' Central administration is not among the content service's web applications, so it is
            ' handled separately after the loop.
            Dim currentwa As SPWebApplicationCollection = Microsoft.SharePoint.Administration.SPWebService.ContentService.WebApplications

            For Each webApp As SPWebApplication In currentwa
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                objectUiCount += 1
                ' The total is Count + 1 so that central administration is counted. With 3 content
                ' applications the total is 4, and the counts run 1, 2, 3, then 4 for central
                ' administration.
                _reportManager.ProcessUpdater(webApp.Name, "", "", currentwa.Count + 1, objectUiCount, 0, 0, _reportManager.JobID)
                WriteWebApplicationSharePointDesignerSettingsInfoIntoDB(webApp)
            Next

            ' A cancel that arrives during the last content application skips central
            ' administration.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' The webApplication argument is not read as input; it is overwritten with the local
            ' central administration application.
            webApplication = Microsoft.SharePoint.Administration.SPAdministrationWebApplication.Local
            objectUiCount += 1
            _reportManager.ProcessUpdater(webApplication.Name, "", "", currentwa.Count + 1, objectUiCount, 0, 0, _reportManager.JobID)
            WriteWebApplicationSharePointDesignerSettingsInfoIntoDB(webApplication)


        Catch ex As Exception
            ' An exception here skips all remaining applications, central administration included,
            ' and is logged to both logs.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointDesignerSettingsWebApplicationLevelDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)

        End Try


    End Sub

    Private Sub WriteWebApplicationSharePointDesignerSettingsInfoIntoDB(ByRef currentWebApp As SPWebApplication)


        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
            If currentWebApp IsNot Nothing Then

                Dim drow As DataRow = _dtTable.NewRow()
                ' Central administration is named through GetCentralAdminName, using the response
                ' URI for the zone matched from the manager's Url. Other applications use their
                ' Name.
                If currentWebApp.IsAdministrationWebApplication Then
                    Dim zones As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)
                    drow("WebApplication") = objCommonFunctions.GetCentralAdminName(currentWebApp.GetResponseUri(zones).ToString())
                Else
                    drow("WebApplication") = currentWebApp.Name
                End If

                ' Each Boolean setting is stored as the text Yes or No.
                drow("AllowSharePointDesignertobeusedinthisWebApplication") = IIf(currentWebApp.AllowDesigner, "Yes", "No")
                drow("AllowSiteCollectionAdministratorstoDetachPagesfromtheSiteTemplate") = IIf(currentWebApp.AllowRevertFromTemplate, "Yes", "No")
                drow("AllowSiteCollectionAdministratorstoCustomizeMasterPagesandLayoutPages") = IIf(currentWebApp.AllowMasterPageEditing, "Yes", "No")
                drow("AllowSiteCollectionAdministratorstoseetheURLStructureoftheirWebSite") = IIf(currentWebApp.ShowURLStructure, "Yes", "No")


                drow("JobId") = _reportManager.JobID
                _dtTable.Rows.Add(drow)
                If drow IsNot Nothing Then drow = Nothing

                Try
                    ' The Finally clears the table even if the insert throws, so a failed row is
                    ' not resent with the next application's row.
                    _sqlDtAdapter.Update(_dtTable)
                Finally
                    _dtTable.Rows.Clear()
                End Try


            End If
        Catch ex As Exception
            ' Errors are contained per web application, so the caller's loop continues.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointDesignerSettingsWebApplicationLevelDataCollector", "WriteWebApplicationResourceThrottlingInfoIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try

    End Sub


End Class
