' Collects one summary row per site collection of a web application and stores it in the
' ReportSiteCollectionSummary table. The constructor loads that table into a DataTable and derives
' an insert command from its select query. CollectReportData then walks the web application's
' sites, checking the manager's cancel flag before each one. It hands each site to the private
' writer, which fills a row, inserts it through the adapter and clears the table again. Errors are
' written both to the error log and to the job's report log.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration.Health
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.Administration
Imports System.Data.SqlClient

''' <summary>
''' Generates Site Collection Summary Report
''' </summary>
Public Class SiteCollectionSummaryDataCollector
    Implements ICollectReport
    Private _responseUri As String
    Dim objCommonFunctions As New CommonFunctions
    Dim _reportManager As IReportManager
    Dim SCSDT As New DataTable
    Dim sqladp As New SqlDataAdapter

    ''' <summary>
    ''' Initializes the instance for SiteCollectionSummaryDataCollector
    ''' </summary>
    Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        ' The constructor marks the report manager's category as "Web Application" before any data
        ' is collected.
        _reportManager.Category = "Web Application"
        _responseUri = _reportManager.Url
        Dim sqlconn As New SqlConnection(_reportManager.ConnectionString)
        SCSDT = New DataTable
        ' The "Select *" query lets SqlCommandBuilder generate an INSERT covering every column of
        ' the report table.
        sqladp = New SqlDataAdapter("Select * from ReportSiteCollectionSummary", _reportManager.ConnectionString)
        Dim scb = New SqlCommandBuilder(sqladp)
        sqladp.InsertCommand = scb.GetInsertCommand()
        ' Fill gives SCSDT the table's columns, so NewRow can address them by name. The rows it
        ' loads are Unchanged, so a later Update sends only rows added afterwards.
        sqladp.Fill(SCSDT)
    End Sub

    ''' <summary>
    ''' Generates Site Collection Summary Report
    ''' </summary>
    ''' <param name="web">SPWeb Object</param>
    ''' <param name="list">SPList Object. Can be null</param>
    ''' <param name="listItem">SPListItem Object. Can be null</param>
    ''' <param name="webApplication">SPWebApplication Object. Can be null</param>
    Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Dim sitecolls As SPSiteCollection
        Dim site As SPSite
        Try

            sitecolls = Nothing
            ' Cancellation is checked once before the web application's sites are enumerated.
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If
            ' Only webApplication is read here; the web, list and listItem arguments are not used
            ' by this method.
            sitecolls = webApplication.Sites
            For Each site In sitecolls
                'Stop the execution, if the user cancels the job 
                If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                    ' Each SPSite yielded by the enumeration is disposed by this loop, both on a
                    ' cancel exit and after its row is written.
                    site.Dispose()
                    Exit Sub
                End If
                ' The writer catches its own exceptions, so a failure on one site is logged and
                ' the loop moves on to the next site.
                WriteWebApplicationSiteCollectionSummaryInfoIntoDB(webApplication, site)
                site.Dispose()
            Next
            sitecolls = Nothing
            webApplication = Nothing
        Catch expErr As Exception
            ' The error log entry names the web application by its response URI for the zone found
            ' from the manager's URL.
            Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(_responseUri)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionSummaryDataCollector", "CollectReportData()", New String() {webApplication.GetResponseUri(urlZone).ToString(), expErr.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", expErr.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Write Web Application,Site Collection Summary Info To DB
    ''' </summary>
    ''' <param name="webApplication">SPWebApplication Object</param>
    ''' <param name="site">SPSite Object</param>
    Private Sub WriteWebApplicationSiteCollectionSummaryInfoIntoDB(ByVal webApplication As SPWebApplication, ByVal site As SPSite)
        Dim sRow As DataRow
        Try

            'Stop the execution, if the user cancels the job 
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Exit Sub
            End If
            If Not webApplication Is Nothing Then
                sRow = SCSDT.NewRow()
                ' The Central Administration application is recorded under the name
                ' GetCentralAdminName derives from its response URI, not under its Name property.
                If webApplication.IsAdministrationWebApplication Then
                    Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(_responseUri)
                    sRow("web_Application") = objCommonFunctions.GetCentralAdminName(webApplication.GetResponseUri(urlZone).ToString())
                Else
                    sRow("web_Application") = webApplication.Name
                End If
                sRow("site_Url") = site.Url
                Using rootWeb As SPWeb = site.OpenWeb()
                    sRow("created_Date") = rootWeb.Created
                    sRow("last_Item_Modified_Date") = rootWeb.LastItemModifiedDate
                    sRow("last_Content_Modified_Date") = site.LastContentModifiedDate
                    sRow("last_Security_Modified_Date") = site.LastSecurityModifiedDate
                    sRow("primary_Owner_Name") = site.Owner.LoginName
                    sRow("primary_Owner_Display_Name") = site.Owner.Name
                    sRow("primary_Owner_Email") = site.Owner.Email
                    ' When the site has no secondary contact, the three secondary owner columns
                    ' stay unset and are inserted as nulls.
                    If Not (site.SecondaryContact Is Nothing) Then
                        sRow("secondary_Owner_Name") = IIf(site.SecondaryContact.LoginName.ToString() <> "", site.SecondaryContact.LoginName.ToString(), "")
                        sRow("secondary_Owner_Display_Name") = IIf(site.SecondaryContact.Name.ToString() <> "", site.SecondaryContact.Name.ToString(), "")
                        sRow("secondary_Owner_Email") = IIf(site.SecondaryContact.Email.ToString() <> "", site.SecondaryContact.Email.ToString(), "")
                    End If
                    Dim iTotalSubWeb As Long
                    ' GetSubWebsCount returns its count through the ByRef argument. One is then
                    ' subtracted from any positive count, so a count of 4 is stored as 3, while 0
                    ' stays 0.
                    objCommonFunctions.GetSubWebsCount(rootWeb, iTotalSubWeb)
                    If (iTotalSubWeb > 0) Then
                        iTotalSubWeb = iTotalSubWeb - 1
                    End If
                    sRow("number_Of_Sub_Webs") = iTotalSubWeb
                    sRow("number_Of_Users") = rootWeb.Users.Count
                    sRow("number_Of_Groups") = rootWeb.SiteGroups.Count
                    sRow("number_Of_Alerts") = rootWeb.Alerts.Count
                End Using
                sRow("JobID") = _reportManager.JobID

                ' The retention period is only filled when audit log trimming is on; otherwise
                ' that column is left null.
                If site.TrimAuditLog Then
                    sRow("Automatically_Trim_The_Audit_Log") = "True"
                    sRow("Audit_Log_Trimming_Retention_Period") = site.AuditLogTrimmingRetention
                Else
                    sRow("automatically_Trim_The_Audit_Log") = "False"
                End If
                sRow("content_Database_Name") = site.ContentDatabase.Name
                SCSDT.Rows.Add(sRow)
                ' Update inserts the single added row with the generated command. Clearing
                ' afterwards keeps the table from accumulating rows across sites.
                sqladp.Update(SCSDT)
                SCSDT.Rows.Clear()
                If Not sRow Is Nothing Then
                    sRow = Nothing
                End If
            End If
        Catch expErr As Exception
            ' Clearing on failure discards a partly filled or unsent row, so it is not inserted
            ' together with the next site's row.
            SCSDT.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteCollectionSummaryDataCollector", "WriteWebApplicationSiteCollectionSummaryInfoIntoDB()", New String() {site.Url, expErr.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", expErr.Message})
        End Try
    End Sub

End Class
