' Records quota and lock details for every site collection of one web application. Each row holds
' the owner, the quota template name, the maximum, warning and used storage in megabytes, and the
' read and write lock flags. CollectReportData walks the application's sites, passes each to
' WriteWebApplicationSiteCollectionQuotasAndLocksInfoIntoDB and then disposes it. The write method
' fills one row, inserts it and empties the table. The constructor sets the manager's Category to
' "Web Application" and prepares the insert-only adapter.
Imports System.Data.SqlClient
Imports Pelvera.DockitSPMgrService.Logging
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class SiteCollectionQuotasAndLocksDataCollector
    Implements Reporting.ICollectReport
    Private _reportManager As IReportManager
    Private _dtTable As DataTable = New DataTable
    Private _sqlDtAdapter As SqlDataAdapter = New SqlDataAdapter
    Private _sqlConnection As SqlConnection
    Public ListOfUrlToCalculateData As System.Collections.Generic.List(Of String) = New System.Collections.Generic.List(Of String)()
    Private objCommonFunctions As CommonFunctions = New CommonFunctions()

    Public Sub New(ByVal manager As IReportManager)

        _reportManager = manager
        _reportManager.Category = "Web Application"

        _sqlConnection = New SqlConnection(_reportManager.ConnectionString)

        Me._dtTable = New DataTable
        Me._sqlDtAdapter = New SqlDataAdapter("Select * from ReportSiteCollectionQuotasAndLocks", _reportManager.ConnectionString)

        Dim commandBuilder As SqlCommandBuilder = New SqlCommandBuilder(Me._sqlDtAdapter)
        Me._sqlDtAdapter.InsertCommand = commandBuilder.GetInsertCommand()
        ' Fill supplies the column schema that the drow("...") lookups rely on. Its rows are
        ' Unchanged, so Update never inserts them again.
        Me._sqlDtAdapter.Fill(Me._dtTable)

    End Sub

    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements Reporting.ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
            ' A Nothing webApplication throws here and is handled by the Catch below.
            Dim compSiteCol As SPSiteCollection = webApplication.Sites

            ' Nothing entries are skipped. Every site collection that is visited is disposed,
            ' whether after writing or on cancellation.
            For Each siteCol As Object In compSiteCol
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                    If siteCol IsNot Nothing Then siteCol.Dispose()
                    Return
                End If
                If siteCol IsNot Nothing Then
                    WriteWebApplicationSiteCollectionQuotasAndLocksInfoIntoDB(webApplication, siteCol)
                    siteCol.Dispose()
                End If
            Next
        Catch ex As Exception
            ' An exception outside the per-site write ends the walk and is logged to both logs.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionQuotasAndLocksDataCollector", "CollectReportData()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    Private Sub WriteWebApplicationSiteCollectionQuotasAndLocksInfoIntoDB(ByVal currentwebapp As Microsoft.SharePoint.Administration.SPWebApplication, ByVal scol As Microsoft.SharePoint.SPSite)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' Only the web application is checked for Nothing. A missing site or owner throws and
            ' is handled by this method's Catch.
            If currentwebapp IsNot Nothing Then
                Dim drow As DataRow = _dtTable.NewRow()
                If currentwebapp.IsAdministrationWebApplication Then
                    Dim zones As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)
                    drow("WebApplication") = objCommonFunctions.GetCentralAdminName(currentwebapp.GetResponseUri(zones).ToString())
                Else
                    drow("WebApplication") = currentwebapp.Name
                End If
                drow("SiteURL") = scol.Url
                drow("OwnerLoginName") = scol.Owner.LoginName
                ' The site's quota is matched to a farm template by QuotaID. When no template
                ' matches, the name stays "Individual Quota".
                Dim quotaTemplates As SPQuotaTemplateCollection = Microsoft.SharePoint.Administration.SPWebService.ContentService.QuotaTemplates
                Dim quotaTemplateName As String = "Individual Quota"
                For Each quotaTemplate As SPQuotaTemplate In quotaTemplates
                    If scol.Quota.QuotaID = quotaTemplate.QuotaID Then
                        quotaTemplateName = quotaTemplate.Name
                        Exit For
                    End If
                Next

                drow("QuotaTemplate") = quotaTemplateName
                ' Bytes are turned into megabytes rounded to two decimals through a string:
                ' 1572864 / 1048576 = 1.5, formatted as "1.50", read back as 1.5.
                drow("StorageMaximumLevelinMB") = CDbl(Format(scol.Quota.StorageMaximumLevel / 1048576, "#.00"))

                Dim usage As SPSite.UsageInfo = scol.Usage
                drow("CurrentStorageUsedinMB") = CDbl(Format(usage.Storage / 1048576, "#.00"))

                drow("StorageWarningLevelinMB") = CDbl(Format(scol.Quota.StorageWarningLevel / 1048576, "#.00"))
                ' Unlike the Yes/No text of the other collectors, the lock flags are stored as raw
                ' Boolean values.
                drow("ReadLocked") = scol.ReadLocked
                drow("WriteLocked") = scol.WriteLocked

                drow("JobId") = _reportManager.JobID
                _dtTable.Rows.Add(drow)
                If drow IsNot Nothing Then drow = Nothing

                ' The table is cleared here only after a successful insert. A failure goes to the
                ' Catch, which clears it instead.
                _sqlDtAdapter.Update(_dtTable)
                _dtTable.Rows.Clear()


            End If
        Catch ex As Exception
            ' Clearing on error keeps a failed row from being inserted again with the next site
            ' collection's row.
            _dtTable.Rows.Clear()
            ' Errors are contained per site collection, so the caller's loop goes on.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionQuotasAndLocksDataCollector", "WriteWebApplicationSiteCollectionQuotasAndLocksInfoIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, "", ex.Message)
        End Try
    End Sub

End Class
