' Records, for each site collection of one web application, whether SharePoint Designer use, page
' detaching, master and layout page editing and URL structure display are allowed, as Yes/No text
' in one database row per site. The constructor loads the report table's columns and derives an
' insert command. CollectReportData walks the sites and hands each one to
' WriteSiteCollectionSPDSettingsInfoIntoDB, which fills a row, inserts it and empties the table
' again. Cancellation is checked before the walk, before each site and before each write.
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class SharePointDesignerSettingsSiteCollectionLevelDataCollector
    Implements Reporting.ICollectReport
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Between writes this table is kept empty, so each Update inserts only the row just added.
    ''' </summary>
    Private _dtTable As DataTable = New DataTable
    Private _sqlDtAdapter As SqlDataAdapter = New SqlDataAdapter
    Private _sqlConnection As SqlConnection
    Private objCommonFunctions As CommonFunctions = New CommonFunctions()
    Private boolProprietyChanged As Boolean

    Public Sub New(ByVal manager As IReportManager)

        _reportManager = manager
        _reportManager.Category = "Web Application"

        _sqlConnection = New SqlConnection(_reportManager.ConnectionString)

        Me._dtTable = New DataTable
        ' Fill runs this select so that _dtTable gets the table's columns, which the drow("...")
        ' lookups need. The rows it loads stay Unchanged, so Update never inserts them again.
        Me._sqlDtAdapter = New SqlDataAdapter("Select * from ReportSharePointDesignerSettingsSiteCollectionLevel", _reportManager.ConnectionString)

        Dim commandBuilder As SqlCommandBuilder = New SqlCommandBuilder(Me._sqlDtAdapter)
        Me._sqlDtAdapter.InsertCommand = commandBuilder.GetInsertCommand()
        Me._sqlDtAdapter.Fill(Me._dtTable)

    End Sub

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements Reporting.ICollectReport.CollectReportData
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
            ' webApplication is optional in the signature but needed here: a Nothing value throws
            ' inside the Try and ends the call through the Catch.
            Dim currentSiteColls As SPSiteCollection = webApplication.Sites

            ' Each site collection is disposed after its row is written, and also when
            ' cancellation stops the walk.
            For Each siteColl As Object In currentSiteColls
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                    siteColl.Dispose()
                    Return
                End If

                web = siteColl.OpenWeb()
                ' The flag is set True before every call, so every site collection reaches the
                ' row-writing branch.
                boolProprietyChanged = True
                WriteSiteCollectionSPDSettingsInfoIntoDB(webApplication, siteColl, boolProprietyChanged)
                siteColl.Dispose()
            Next

        Catch ex As Exception
            ' Any exception here stops the walk for the remaining site collections and is written
            ' to both the service error log and the job's report log.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointDesignerSettingsSiteCollectionLevelDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub WriteSiteCollectionSPDSettingsInfoIntoDB(ByRef currentwebapp As Microsoft.SharePoint.Administration.SPWebApplication, ByRef scol As Microsoft.SharePoint.SPSite, ByVal boolProprietyChanged As Boolean)

        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
            ' Without both a web application and a site, nothing is written and nothing is logged.
            If currentwebapp IsNot Nothing And scol IsNot Nothing Then

                If boolProprietyChanged Then
                    Dim drow As DataRow = _dtTable.NewRow()
                    ' Central administration is named by passing the response URI of the zone
                    ' matched from the manager's Url to GetCentralAdminName. Other applications
                    ' use their Name.
                    If currentwebapp.IsAdministrationWebApplication Then
                        Dim zones As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)
                        drow("WebApplication") = objCommonFunctions.GetCentralAdminName(currentwebapp.GetResponseUri(zones).ToString())
                    Else
                        drow("WebApplication") = currentwebapp.Name
                    End If
                    drow("SiteCollectionURL") = scol.Url
                    drow("AllowSiteOwnersandDesignerstouseSharePointDesignerinthisSiteCollection") = IIf(scol.AllowDesigner, "Yes", "No")
                    drow("AllowSiteOwnersandDesignerstoDetachPagesfromtheSiteDefinition") = IIf(scol.AllowRevertFromTemplate, "Yes", "No")
                    drow("AllowSiteOwnersandDesignerstoCustomizeMasterPagesandLayoutPages") = IIf(scol.AllowMasterPageEditing, "Yes", "No")
                    drow("AllowSiteOwnersandDesignerstoSeetheHiddenURLstructureoftheirWebSite") = IIf(scol.ShowURLStructure, "Yes", "No")
                    drow("JobId") = _reportManager.JobID
                    _dtTable.Rows.Add(drow)
                    If drow IsNot Nothing Then drow = Nothing

                    Try
                        ' The Finally empties the table even when the insert fails, so a rejected
                        ' row is not sent again with the next site's row.
                        _sqlDtAdapter.Update(_dtTable)
                    Finally
                        _dtTable.Rows.Clear()
                    End Try

                End If
            End If
        Catch ex As Exception
            ' Errors are handled per site collection, so the caller's loop goes on to the next
            ' one.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SharePointDesignerSettingsSiteCollectionLevelDataCollector", "WriteSiteCollectionSPDSettingsInfoIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

End Class
