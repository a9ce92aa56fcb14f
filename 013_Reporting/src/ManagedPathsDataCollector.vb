' Records the managed paths of each content web application in the farm, followed by the Central
' Administration application, into the ReportManagedPaths table. The constructor prepares a
' SqlDataAdapter whose insert command is generated by SqlCommandBuilder. CollectReportData hands
' off to GetWebApplicationManagedPath, which walks the web applications and passes each one to
' WriteWebApplicationManagedPathIntoDB. That method adds one row per prefix, inserts it at once
' through the shared adapter, and then empties the shared DataTable. Cancellation is checked
' before each unit of work, and exceptions are logged to the error log and the report log instead
' of being rethrown.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration
Imports Reporting.SiteStructureAndSettingsDataCollector

Public Class ManagedPathsDataCollector
    Implements Reporting.ICollectReport
    Dim _rptMgr As IReportManager
    ''' <summary>
    ''' Fill also loads the table's existing rows in Unchanged state, so Update never re-inserts
    ''' them, and the first Rows.Clear discards them.
    ''' </summary>
    Dim _dtManagedPaths As DataTable = New DataTable
    Dim adpt As SqlDataAdapter = New SqlDataAdapter
    Dim con As SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Progress counter that is only ever incremented in this class, so a second CollectReportData
    ''' call on the same instance continues from the previous total.
    ''' </summary>
    Dim ManagedPathsTotalCount As Integer = 0


    Public Sub New(ByVal manager As IReportManager)
        _rptMgr = manager
        _rptMgr.Category = "No Scope"
        con = New SqlConnection(_rptMgr.ConnectionString)
        con.Open()
        _dtManagedPaths = New DataTable
        ' Fill and Update open and close their own connection from the connection string,
        ' independently of con.
        adpt = New SqlDataAdapter("Select * from ReportManagedPaths", _rptMgr.ConnectionString)
        Dim cmdb As SqlCommandBuilder = New SqlCommandBuilder(adpt)
        ' Only an insert command is assigned because this adapter only ever adds rows.
        adpt.InsertCommand = cmdb.GetInsertCommand()
        adpt.Fill(_dtManagedPaths)
        con.Close()
    End Sub

    '''<summary>
    ''' Procedure to collect report data
    '''</summary>
    '''<param name="web">SPWeb object</param>
    '''<param name="List">SPList Object</param>
    '''<param name="listItem">SPListItem Object</param>
    '''<param name="webApplication">SPWebApplication Object</param>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal List As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' A cancelled job returns silently without logging.
            If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                Return
            End If
            GetWebApplicationManagedPath()
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedPathsDataCollector", "CollectReportData()", ex.Message)
            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
        End Try
    End Sub

    '''<summary>
    ''' Procedure to collect report data
    '''</summary>
    Private Sub GetWebApplicationManagedPath()
        Try
            If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                Return
            End If
            ' ContentService lists the content web applications only, so the administration
            ' application is handled separately after the loop.
            Dim spWebApps As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
            If Not spWebApps Is Nothing Then
                Dim spWebAppService As SPWebApplication
                For Each spWebAppService In spWebApps
                    If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                        Return
                    End If
                    ManagedPathsTotalCount = ManagedPathsTotalCount + 1
                    ' The total is Count + 1 to include the administration application. For
                    ' example, with 3 content web applications the updater sees 1/4, 2/4 and 3/4
                    ' here, and 4/4 below.
                    _rptMgr.ProcessUpdater(spWebAppService.Name, "", "", spWebApps.Count + 1, ManagedPathsTotalCount, 0, 0, _rptMgr.JobID)
                    WriteWebApplicationManagedPathIntoDB(spWebAppService)
                Next
                spWebAppService = Nothing
                If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                    Return
                End If
                ' The farm's Central Administration application goes through the same writer, so
                ' its paths land in the same table.
                spWebAppService = SPAdministrationWebApplication.Local
                ManagedPathsTotalCount = ManagedPathsTotalCount + 1
                _rptMgr.ProcessUpdater(spWebAppService.Name, "", "", spWebApps.Count + 1, ManagedPathsTotalCount, 0, 0, _rptMgr.JobID)
                WriteWebApplicationManagedPathIntoDB(spWebAppService)
                spWebApps = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedPathsDataCollector", "GetWebApplicationManagedPath()", ex.Message)
            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' To write Web application Managed Paths In to DB
    ''' </summary>
    Private Sub WriteWebApplicationManagedPathIntoDB(ByVal spWebApp As SPWebApplication)
        Dim webApplicationName As String
        Dim zoneUrl As SPUrlZone
        Try
            If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                Return
            End If
            If Not spWebApp Is Nothing Then
                webApplicationName = ""
                zoneUrl = SPUrlZone.Default
                ' The zone comes from the report manager's Url. It is used only for the
                ' administration application, to resolve its response URI into a name through
                ' GetCentralAdminName.
                zoneUrl = CommonFunctions.FindUrlZone(_rptMgr.Url)
                If spWebApp.IsAdministrationWebApplication Then
                    webApplicationName = objCommonFunctions.GetCentralAdminName(spWebApp.GetResponseUri(zoneUrl).ToString)
                Else
                    webApplicationName = spWebApp.Name
                End If
                Dim prefixCollection As SPPrefixCollection = spWebApp.Prefixes
                For Each prefixInternal As SPPrefix In prefixCollection
                    If _rptMgr.IsCancelRequested(_rptMgr.JobID) = True Then
                        Return
                    End If
                    Dim dr As DataRow = _dtManagedPaths.NewRow()
                    dr("Web_Application") = webApplicationName
                    ' Each row repeats the prefix count of its web application, so a web
                    ' application with 3 managed paths yields 3 rows, each with "3".
                    dr("Number_of_Managed_Paths") = prefixCollection.Count.ToString
                    dr("Managed_Path_Name") = "/" + prefixInternal.Name
                    dr("Managed_Path_Type") = prefixInternal.PrefixType.ToString()
                    dr("JobID") = _rptMgr.JobID
                    _dtManagedPaths.Rows.Add(dr)
                    If Not dr Is Nothing Then
                        dr = Nothing
                    End If
                    ' Writing and clearing per row keeps at most one pending row in the table. If
                    ' Update throws, the row is still discarded, and the outer Catch ends the
                    ' loop, skipping the remaining prefixes of this web application.
                    Try
                        adpt.Update(_dtManagedPaths)
                    Finally
                        _dtManagedPaths.Rows.Clear()
                    End Try
                Next
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ManagedPathsDataCollector", "WriteWebApplicationManagedPathIntoDB()", ex.Message)
            _rptMgr._reportLogWriter.WriteToLog(_rptMgr.JobID.ToString(), _rptMgr.Url, "", ex.Message)
        End Try
    End Sub
End Class
