' Writes one row per permission level (role definition) of a given web into
' ReportSitePermissionLevels, with its name, description and base permissions. CollectReportData
' checks for cancellation and passes the web to WriteSitePermissionLevelsInfoIntoDB, which inserts
' each row with its own adapter Update and then clears the table. The constructor must run first,
' because it derives the INSERT command from a SELECT * on the table and fills rptDataTable to
' give it the table's columns.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.WebControls
Imports Microsoft.SharePoint.Administration

Public Class SitePermissionLevelsDataCollector
    Implements ICollectReport


    Dim rptManager As IReportManager
    Dim rptDataTable As New DataTable
    Dim rptDataAdapter As New SqlClient.SqlDataAdapter

    Dim sqlconnection As SqlClient.SqlConnection

    Dim objCommonFunctions As New CommonFunctions
#Region "Constructor"
    Public Sub New(ByVal manager As IReportManager)
        rptManager = manager
        rptManager.Category = "Site"

        sqlconnection = New SqlClient.SqlConnection(rptManager.ConnectionString)
        rptDataTable = New DataTable
        ' The INSERT built from this SELECT * covers exactly the table's columns, and Fill puts
        ' the same columns on rptDataTable for NewRow.
        rptDataAdapter = New SqlClient.SqlDataAdapter("Select * from ReportSitePermissionLevels", rptManager.ConnectionString)
        Dim sqlBuilder As New SqlClient.SqlCommandBuilder(rptDataAdapter)
        rptDataAdapter.InsertCommand = sqlBuilder.GetInsertCommand()
        rptDataAdapter.Fill(rptDataTable)
    End Sub
#End Region

#Region "CollectReportData"

    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If rptManager.IsCancelRequested(rptManager.JobID) Then
                Exit Sub
            End If
            WriteSitePermissionLevelsInfoIntoDB(web)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePermissionLevelsDataCollector", "CollectReportData()", web.Url.ToString, ex.Message)
            rptManager._reportLogWriter.WriteToLog(rptManager.JobID.ToString, rptManager.Url(), "", ex.Message)
        End Try
    End Sub

#End Region
#Region "WriteSitePermissionLevelsInfoIntoDB"

    Private Sub WriteSitePermissionLevelsInfoIntoDB(ByVal web As SPWeb)
        Try
            ' Cancellation is checked before starting and again for each role definition, so a
            ' cancel stops right after the last inserted row.
            If rptManager.IsCancelRequested(rptManager.JobID) Then
                Exit Sub
            End If

            ' A web that is Nothing, or whose URL is rejected by IsValidURL, produces no rows.
            If Not web Is Nothing AndAlso CommonFunctions.IsValidURL(web.Url) Then
                Dim siteRoleDefinitions As SPRoleDefinitionCollection
                Dim siteRoleDefinition As SPRoleDefinition

                siteRoleDefinitions = web.RoleDefinitions
                For Each siteRoleDefinition In siteRoleDefinitions
                    If rptManager.IsCancelRequested(rptManager.JobID) Then
                        Exit Sub
                    End If

                    Dim row As DataRow = rptDataTable.NewRow
                    row("Web_URL") = web.Url
                    row("Web_Title") = web.Title
                    row("Permission_Level") = siteRoleDefinition.Name
                    row("Description") = siteRoleDefinition.Description
                    ' Stored as the text form of the SPBasePermissions value rather than as its
                    ' number.
                    row("Permissions") = siteRoleDefinition.BasePermissions.ToString
                    row("JobID") = rptManager.JobID

                    rptDataTable.Rows.Add(row)
                    If Not (row Is Nothing) Then
                        row = Nothing
                    End If
                    ' Update inserts only this Added row, and clearing keeps the table at one row
                    ' per insert.
                    rptDataAdapter.Update(rptDataTable)
                    rptDataTable.Rows.Clear()
                Next
                siteRoleDefinitions = Nothing
            End If
        Catch ex As Exception
            ' Clearing drops a row that failed to insert, so a later Update does not send it
            ' again.
            rptDataTable.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SitePermissionLevelsDataCollector", "WriteSitePermissionLevelsInfoIntoDB()", web.Url.ToString, ex.Message)
            rptManager._reportLogWriter.WriteToLog(rptManager.JobID.ToString, rptManager.Url(), "", ex.Message)
        End Try
    End Sub

#End Region

End Class
