' Writes one row of general settings for a single SharePoint list to the ReportListGeneralSettings
' table each time CollectReportData is called with a web and a list. The constructor fills a
' DataTable to get the table's columns and builds the INSERT command.
' WriteListGeneralSettingsReportInfoIntoDB copies the list's properties into a new row, inserts it
' with Update and clears the table. Any failure, including a web or list that is Nothing, is
' logged, and the table is cleared so that the next list starts with no leftover row.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class ListGeneralSettingsDataCollector
    Implements ICollectReport
    Private _reportManager As IReportManager
    Private dtReportListGeneralSettings As New DataTable()
    Private dataAdapter As New SqlDataAdapter()
    Private _connection As SqlConnection
    Private objCommonFunctions As New CommonFunctions()
    Private qlist As SPList = Nothing

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "List"
        _connection = New SqlConnection(_reportManager.ConnectionString)
        dtReportListGeneralSettings = New DataTable()
        dataAdapter = New SqlDataAdapter("Select * from ReportListGeneralSettings", _reportManager.ConnectionString)
        Dim cb As New SqlCommandBuilder(dataAdapter)
        dataAdapter.InsertCommand = cb.GetInsertCommand()
        ' Rows loaded here are Unchanged, so only the newly added list row is inserted by Update.
        dataAdapter.Fill(dtReportListGeneralSettings)
    End Sub

    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' Both web and list must be supplied; if either is Nothing, the first property access
            ' throws and the error is logged without a row being written.
            WriteListGeneralSettingsReportInfoIntoDB(web, list)
        Catch exception As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListGeneralSettingsDataCollector", "CollectReportData()", exception.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, exception.Message})
        End Try
    End Sub

    Private Sub WriteListGeneralSettingsReportInfoIntoDB(ByVal spWeb As SPWeb, ByVal spList As SPList)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            Dim dr As DataRow = dtReportListGeneralSettings.NewRow()
            ' Joins the web URL and the root folder's site-relative URL. For example, a web ending
            ' in /sites/team with the root folder Lists/Tasks gives /sites/team/Lists/Tasks.
            dr("List_URL") = spWeb.Url & "/" & spList.RootFolder.Url
            dr("Base_Template") = spList.BaseTemplate.ToString()
            dr("List_Name") = spList.Title
            dr("Attachments_Enabled") = spList.EnableAttachments
            dr("Description") = spList.Description
            dr("On_Quick_Launch_Bar") = spList.OnQuickLaunch
            ' Stored as text that is the inverse of HasUniqueRoleAssignments. The raw flag is also
            ' stored, in Unique_Role_Assignments.
            dr("Permission_Inheritance") = IIf(spList.HasUniqueRoleAssignments = False, "True", "False")
            dr("Versioning_Enabled") = spList.EnableVersioning
            dr("Minor_Versions_Enabled") = spList.EnableMinorVersions
            dr("Folder_Creation_Enabled") = spList.EnableFolderCreation
            dr("RSS_Enabled") = spList.EnableSyndication
            ' Email counts as enabled only when the list has an alias and can receive email. In VB
            ' an empty alias compares equal to Nothing, so it counts as no alias.
            If spList.EmailAlias <> Nothing And spList.CanReceiveEmail = True Then
                dr("EMail_Enabled") = True
            Else
                dr("EMail_Enabled") = False
            End If
            dr("Major_Version_Limit") = spList.MajorVersionLimit
            dr("Major_With_Minor_Version_Limit") = spList.MajorWithMinorVersionsLimit
            dr("Unique_Role_Assignments") = spList.HasUniqueRoleAssignments 'part of permission inheritance column
            dr("Force_Check_Out") = spList.ForceCheckout
            dr("Allow_Content_Types") = spList.ContentTypesEnabled
            dr("Allow_Everyone_To_View_Items") = spList.AllowEveryoneViewItems
            ' These columns hold Yes or No text, while most other settings are stored as Boolean
            ' values.
            dr("Is_Site_Assets_Library") = IIf(spList.IsSiteAssetsLibrary = True, "Yes", "No")
            dr("Throttling_Enabled") = IIf(spList.IsThrottled = True, "Yes", "No")
            dr("Enforce_Data_Validation") = IIf(spList.EnforceDataValidation = True, "Yes", "No")
            ' Inverts NoCrawl: a list that is excluded from crawling is stored as False.
            dr("Allow_In_Search_Results") = IIf(spList.NoCrawl = True, "False", "True")
            dr("JobID") = _reportManager.JobID
            dtReportListGeneralSettings.Rows.Add(dr)
            If dr IsNot Nothing Then dr = Nothing
            dataAdapter.Update(dtReportListGeneralSettings)
            dtReportListGeneralSettings.Rows.Clear()
        Catch ex As Exception
            ' Clearing here removes a row that was added before a failed Update, so the next
            ' list's Update does not try to insert it again.
            dtReportListGeneralSettings.Rows.Clear()
            ErrorLog.ActiveErrorLogWriter.WriteToLog("ListGeneralSettingsDataCollector", "WriteListGeneralSettingsReportInfoIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, ex.Message})
        End Try
    End Sub
End Class
