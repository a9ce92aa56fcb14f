' Records one security-settings row per site into ReportSiteSecurity. The row holds the anonymous
' access state, authentication mode, unsafe-update flag, request-access settings, and whether the
' site inherits its role assignments and definitions. The constructor loads the table's columns
' and an insert command; each CollectReportData call then builds one row and inserts it through
' the adapter.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService.Logging
Imports Pelvera.Commons.Utils
Imports Microsoft.SharePoint.Taxonomy

Public Class SiteSecurityDataCollector
    Implements ICollectReport
    Dim manager As IReportManager
    Dim dt As DataTable = New DataTable
    Dim sqlDa As SqlDataAdapter = New SqlDataAdapter
    Dim sqlConn As SqlConnection
    Private objCommonFunctions As CommonFunctions = New CommonFunctions
    Sub New(ByVal manager As IReportManager)
        Me.manager = manager
        manager.Category = "Site"
        sqlConn = New SqlConnection(Me.manager.ConnectionString)
        dt = New DataTable
        ' The adapter opens its own connection for each Fill and Update. The builder derives the
        ' insert from this single-table select, and Fill gives dt the columns that are set by name
        ' below.
        sqlDa = New SqlDataAdapter("Select * from ReportSiteSecurity", Me.manager.ConnectionString)
        Dim cmdBuilder As SqlCommandBuilder = New SqlCommandBuilder(sqlDa)
        sqlDa.InsertCommand = cmdBuilder.GetInsertCommand()
        sqlDa.Fill(dt)
    End Sub

    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            WriteSiteSecurityInfoIntoDB(web)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteSecurityDataCollector", "CollectReportData()", {web.Url, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
    End Sub

    Private Sub WriteSiteSecurityInfoIntoDB(web As Microsoft.SharePoint.SPWeb)
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            If Not web Is Nothing Then
                If CommonFunctions.IsValidURL(web.Url) Then
                    Dim dRow As DataRow = dt.NewRow
                    dRow = dt.NewRow
                    dRow("Web_URL") = web.Url
                    dRow("Web_Title") = web.Title
                    dRow("Allow_Anonymous_Access") = web.AllowAnonymousAccess
                    dRow("Anonymous_State") = web.AnonymousState.ToString()
                    dRow("Allow_Unsafe_Updates") = web.AllowUnsafeUpdates
                    dRow("Authentication_Mode") = web.AuthenticationMode.ToString()
                    dRow("Has_External_Security_Provider") = web.HasExternalSecurityProvider
                    ' The table stores inheritance, the opposite of the SharePoint flag, as text;
                    ' a site with unique role assignments gets "False".
                    dRow("Inherits_Role_Assignments") = IIf(web.HasUniqueRoleAssignments = False, "True", "False")
                    dRow("Inherits_Role_Definitions") = IIf(web.HasUniqueRoleDefinitions = False, "True", "False")
                    dRow("Request_Access_Enabled") = web.RequestAccessEnabled
                    dRow("Request_Access_EMail") = web.RequestAccessEmail
                    dRow("JobID") = manager.JobID
                    dt.Rows.Add(dRow)
                    ' The row stays in dt after a successful Update, but Update accepts its
                    ' changes and marks it Unchanged, so the next site's Update inserts only its
                    ' own new row.
                    sqlDa.Update(dt)
                    If dRow IsNot Nothing Then dRow = Nothing
                End If
            End If
        Catch ex As Exception
            ' Clearing on failure drops the unsent row, so it is not retried together with the
            ' next site's row.
            dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SiteSecurityDataCollector", "WriteSiteSecurityInfoIntoDB()", {web.Url, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
  
    End Sub
End Class
