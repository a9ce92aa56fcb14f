' Captures the SEO fields of the publishing pages in the web passed in, one row per page, into
' ReportSEOProperties. The constructor prepares a SqlDataAdapter with a generated insert command
' over that table. CollectReportData first calls CheckPublishingFeature to see whether the
' publishing feature definition exists in the farm. If it does and the web is a publishing web, it
' reads each page's list item fields and inserts them one row at a time. An error inside the page
' loop is logged and ends processing for this web, while cancellation stops it silently.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Publishing
Imports Reporting.SiteStructureAndSettingsDataCollector
Imports Pelvera.DockitSPMgrService.Logging
Public Class SEOPropertiesDataCollector
    Implements Reporting.ICollectReport

    Private _rptMgr As IReportManager
    Private _dtSeoProperties As DataTable = New DataTable
    Private adpt As SqlDataAdapter = New SqlDataAdapter
    Private con As SqlConnection
    Private objCommonFunctions As New CommonFunctions


    Public Sub New(ByVal manager As IReportManager)
        _rptMgr = manager
        _rptMgr.Category = "Site"
        con = New SqlConnection(_rptMgr.ConnectionString)
        con.Open()
        con.Close()
        _dtSeoProperties = New DataTable
        adpt = New SqlDataAdapter("Select * from ReportSEOProperties", _rptMgr.ConnectionString)
        Dim cmdb As SqlCommandBuilder = New SqlCommandBuilder(adpt)
        adpt.InsertCommand = cmdb.GetInsertCommand()
        ' Fill gives the DataTable its column layout. Rows loaded here stay Unchanged, so Update
        ' inserts only rows added later.
        adpt.Fill(_dtSeoProperties)
    End Sub

    ''' <summary>
    ''' Procedure to collect Seo report data
    ''' </summary>
    ''' <param name="web">SPWeb object</param>
    ''' <param name="List">SPList Object</param>
    ''' <param name="listItem">SPListItem Object</param>
    ''' <param name="webApplication">SPWebApplication Object</param>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal List As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                Return
            End If
            If CheckPublishingFeature() = True Then
                Try
                    ' IsPublishingWeb guards GetPublishingWeb, so non-publishing webs produce no
                    ' rows.
                    If PublishingWeb.IsPublishingWeb(web) Then
                        For Each page As PublishingPage In PublishingWeb.GetPublishingWeb(web).GetPublishingPages()
                            If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                                Return
                            End If
                            Dim dr As DataRow = _dtSeoProperties.NewRow()
                            ' The page's web-relative Url is joined to the web URL with a slash.
                            dr("PageUrl") = web.Url & "/" & page.Url
                            dr("PageTitle") = page.Title
                            ' Convert.ToString turns a null field value into an empty string, so
                            ' empty SEO fields are stored as "" rather than DBNull.
                            dr("BrowserTitle") = Convert.ToString(page.ListItem("SeoBrowserTitle"))
                            dr("MetaDescription") = Convert.ToString(page.ListItem("SeoMetaDescription"))
                            dr("Keywords") = Convert.ToString(page.ListItem("SeoKeywords"))
                            dr("ExcludeFromSearchEngines") = Convert.ToString(page.ListItem("RobotsNoIndex"))
                            dr("JobID") = _rptMgr.JobID
                            _dtSeoProperties.Rows.Add(dr)
                            ' Each page is inserted on its own. Finally clears the table so a
                            ' failed row is not resent with the next page, and the inner Catch
                            ' then logs the error and ends the loop.
                            Try
                                adpt.Update(_dtSeoProperties)
                            Finally
                                _dtSeoProperties.Rows.Clear()
                            End Try
                        Next
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SEOProperties", "CollectReportData()", "SEO", ex.Message)
                    _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
                End Try
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SEOProperties", "CollectReportData()", ex.Message)
            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Procedure to check that Publish feature is activate or not at farm level
    ''' </summary>
    Public Function CheckPublishingFeature() As Boolean
        Try
            Dim _featureCollection As SPFeatureDefinitionCollection = SPFarm.Local.FeatureDefinitions
            Dim publishGuid As Guid = New Guid("f6924d36-2fa8-4f0b-b16d-06b7250180fa")
            For Each feature As SPFeatureDefinition In _featureCollection
                Try
                    If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                        Exit Function
                    End If
                    If feature.Id.Equals(publishGuid) Then
                        Return True
                    End If
                Catch ex As Exception
                    ErrorLog.ActiveErrorLogWriter.WriteToLog("PublishingPagesAndLayoutsDataCollector", "CheckPublishingFeature()", "error retrieving featurecollection", ex.Message)
                    _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
                End Try
            Next
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SEOProperties", "CheckPublishingFeature()", ex.Message)
            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
        End Try
        Return False
    End Function

End Class
