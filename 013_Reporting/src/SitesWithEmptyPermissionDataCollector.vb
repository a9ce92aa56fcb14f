' Reports sites whose role assignments are empty, or that a CommonFunctions check finds holding
' limited-access roles. Each such site gets one row in ReportSitesWithEmptyPermission with its
' URL, title, creation and last-modified dates, subsite and list counts, size and description. The
' constructor prepares the adapter and columns; each call tests one site and inserts at most one
' row.
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Pelvera.DockitSPMgrService.Logging
Imports Pelvera.Commons.Utils
Imports Microsoft.SharePoint.Taxonomy

Public Class SitesWithEmptyPermissionDataCollector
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
        ' Opening and closing at once makes a bad connection string or an unreachable server throw
        ' from the constructor, before any site is read.
        sqlConn.Open()
        sqlConn.Close()
        dt = New DataTable
        sqlDa = New SqlDataAdapter("Select * from " & "ReportSitesWithEmptyPermission", Me.manager.ConnectionString)
        Dim cmdBuilder As SqlCommandBuilder = New SqlCommandBuilder(sqlDa)
        sqlDa.InsertCommand = cmdBuilder.GetInsertCommand()
        sqlDa.Fill(dt)
    End Sub


    Public Sub CollectReportData(web As Microsoft.SharePoint.SPWeb, Optional list As Microsoft.SharePoint.SPList = Nothing, Optional listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            WriteEmptySitePermissionBasedonScope(web)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitesWithEmptyPermissionDataCollector", "CollectReportData()", {web.Url, ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
    End Sub

    Private Sub WriteEmptySitePermissionBasedonScope(web As Microsoft.SharePoint.SPWeb)
        Try
            If manager.IsCancelRequested(manager.JobID) Then Exit Sub
            If web.RoleAssignments.Count = 0 OrElse objCommonFunctions.DoesSPHasLimitedAccessRoles(web.RoleAssignments) Then
                Dim webSize As Double = objCommonFunctions.GetWebSiteSize(web)
                Dim webColl As SPWebCollection = web.Webs
                Dim listColl As SPListCollection = web.Lists
                Dim drow As DataRow
                drow = dt.NewRow
                ' Columns 1 to 8 are set by position in the selected table's column order, so
                ' reordering the table's columns shifts these values; column 0 is not written
                ' here.
                drow(1) = web.Url
                drow(2) = web.Title
                drow(3) = web.Created
                drow(4) = web.LastItemModifiedDate
                drow(5) = webColl.Count
                drow(6) = listColl.Count
                drow(7) = webSize
                drow(8) = web.Description
                drow("JobID") = manager.JobID
                dt.Rows.Add(drow)
                sqlDa.Update(dt)
                ' Clearing after each insert, and in the handler below, keeps dt holding only the
                ' row in flight, so no row is sent twice.
                dt.Rows.Clear()
            End If
        Catch ex As Exception
            dt.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitesWithEmptyPermissionDataCollector", "WriteEmptySitePermissionBasedonScope()", {ex.Message})
            manager._reportLogWriter.WriteToLog(manager.JobID.ToString(), manager.Url, {"", ex.Message})
        End Try
    End Sub
End Class
