' Gathers the general settings of each content web application in the farm, plus Central
' Administration, into the ReportWebApplicationGeneralSettings table. The constructor prepares a
' DataTable and an insert-only adapter. CollectReportData hands off to
' GetWebApplicationGeneralSettingsInformation, which walks the web applications, reports progress
' and passes each one to WriteWebApplicationGeneralSettingsInfoIntoDB. That method builds one row,
' resolving the time zone name through GetTimeZone with the setup path from
' GetSharePointInstallPath, and inserts the row at once. Every method except the constructor
' checks the manager's cancel flag or logs its own exceptions instead of rethrowing them.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities
Imports Microsoft.SharePoint.WebPartPages
Imports Microsoft.SharePoint.WebControls
Imports System.Xml
Imports Microsoft.SharePoint.Web.UI.Controls
Imports System.Web.UI.WebControls
Imports System.Xml.XPath
Imports Microsoft.SharePoint.Search.Administration


Public Class WebApplicationGeneralSettingsDataCollector
    Implements ICollectReport

    Private _reportManager As IReportManager
    Private dt As New DataTable
    Private da As New SqlClient.SqlDataAdapter
    Private con As SqlClient.SqlConnection
    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Counts the applications already reported, so it feeds the progress position passed to
    ''' ProcessUpdater.
    ''' </summary>
    Dim applicationsCounter As Integer = 0

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "No Scope"
        con = New SqlClient.SqlConnection(_reportManager.ConnectionString)
        con.Open()
        dt = New DataTable()
        ' Fill loads the table's schema along with any existing rows, which arrive Unchanged, so
        ' Update never re-inserts them. The command builder derives an INSERT from this SELECT, so
        ' dt's columns must match the table.
        da = New SqlClient.SqlDataAdapter("Select * from ReportWebApplicationGeneralSettings", _reportManager.ConnectionString)
        Dim commandBuilder As New SqlClient.SqlCommandBuilder(da)
        da.InsertCommand = commandBuilder.GetInsertCommand
        da.Fill(dt)
        con.Dispose()
    End Sub

    ''' <summary>
    ''' The arguments are not used, because the settings are read farm-wide whatever web is passed
    ''' in.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            GetWebApplicationGeneralSettingsInformation()

        Catch ex As Exception
            ' Failures go to two places: the shared error log, keyed by class and method, and the
            ' job's report log, keyed by job ID and URL. The other methods follow the same
            ' pattern.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationGeneralSettingsDataCollector", "CollectReportData()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try


    End Sub

    Private Sub GetWebApplicationGeneralSettingsInformation()
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            ' The content service's collection does not contain Central Administration, so that
            ' application is handled separately after the loop.
            Dim webApplications As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
            Dim wa As SPWebApplication
            ' The setup path is resolved once and reused for every application's time zone lookup.
            Dim sharepointInstallPath As String = GetSharePointInstallPath()

            If webApplications IsNot Nothing Then
                For Each wa In webApplications
                    If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                        Return
                    End If

                    applicationsCounter += 1
                    ' The total is Count + 1 to include Central Administration. With three content
                    ' applications, progress runs 1, 2, 3 of 4 in the loop, and then 4 of 4 for
                    ' Central Administration.
                    _reportManager.ProcessUpdater(wa.Name, "", "", webApplications.Count + 1, applicationsCounter, 0, 0, _reportManager.JobID)
                    WriteWebApplicationGeneralSettingsInfoIntoDB(wa, sharepointInstallPath)

                Next

                wa = Nothing
                ' Central Administration is written last with the same row builder. This runs even
                ' when the collection is empty, but it is skipped if the loop returned on cancel.
                wa = SPAdministrationWebApplication.Local
                applicationsCounter += 1
                _reportManager.ProcessUpdater(wa.Name, "", "", webApplications.Count + 1, applicationsCounter, 0, 0, _reportManager.JobID)
                WriteWebApplicationGeneralSettingsInfoIntoDB(wa, sharepointInstallPath)

                webApplications = Nothing
            End If

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationGeneralSettingsDataCollector", "GetWebApplicationGeneralSettingsInformation()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub

    Private Function GetSharePointInstallPath() As String
        Try
            Dim sharepointInstallPath As String = String.Empty
            Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)

            ' With an empty argument this gives the root of the SharePoint setup folder, under
            ' which CONFIG\timezone.xml is read.
            sharepointInstallPath = SPUtility.GetGenericSetupPath(String.Empty)

            Return sharepointInstallPath


        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationGeneralSettingsDataCollector", "GetSharePointInstallPath()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try

        ' Reached only after a logged failure. An empty root makes the later time zone load look
        ' for a relative path.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Turns a web application's numeric DefaultTimeZone into its display name by reading the setup
    ''' folder's timezone.xml again on each call.
    ''' </summary>
    Private Function GetTimeZone(ByVal index As Short, ByVal sharepointInstallPath As String, ByVal wa As SPWebApplication) As String

        Dim timeZone As String
        Dim xmlDataDocument As New XmlDataDocument()
        Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)

        Try
            xmlDataDocument.Load(sharepointInstallPath & "\CONFIG\timezone.xml")
            ' The index is matched against the ID attribute of each child of TimeZones. A missing
            ' file is logged and gives an empty string, and an unmatched index gives an empty
            ' string.
            timeZone = String.Empty
            ' If there is no TimeZones element, item 0 is Nothing and ChildNodes throws. The catch
            ' logs that case and returns an empty string.
            For Each node As XmlNode In DirectCast(xmlDataDocument.DocumentElement, System.Xml.XmlElement).GetElementsByTagName("TimeZones")(0).ChildNodes
                ' The Attributes check skips comment and text nodes, whose Attributes is Nothing.
                ' The match is on strings, so index 13 matches ID="13". A matching node with no
                ' Name attribute throws and is logged.
                If node.Attributes IsNot Nothing AndAlso node.Attributes("ID") IsNot Nothing AndAlso node.Attributes("ID").Value = index.ToString() Then
                    timeZone = node.Attributes("Name").Value
                    Exit For
                End If
            Next
            Return timeZone

        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationGeneralSettingsDataCollector", "GetTimeZone()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Despite its name, the second argument carries the setup root and is only passed on to
    ''' GetTimeZone.
    ''' </summary>
    Private Sub WriteWebApplicationGeneralSettingsInfoIntoDB(ByVal webApplication As SPWebApplication, ByVal sharePointTimeZone As String)
        Try

            If _reportManager.IsCancelRequested(_reportManager.JobID) Then
                Return
            End If

            ' Columns that are never assigned stay DBNull and are inserted as NULL. This is the
            ' case for the conditional fields below when their feature is off.
            If webApplication IsNot Nothing Then
                Dim dr As DataRow = dt.NewRow


                If webApplication.IsAdministrationWebApplication Then
                    Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)
                    ' For Central Administration the name comes from the response URI for the zone
                    ' of the report URL, not from Name.
                    dr.Item("Web_Application") = objCommonFunctions.GetCentralAdminName(webApplication.GetResponseUri(urlZone).ToString())
                Else
                    dr.Item("Web_Application") = webApplication.Name
                End If

                ' A value of -1 means no default time zone is set, so the column is left NULL.
                If webApplication.DefaultTimeZone <> -1 Then
                    dr.Item("Default_Time_Zone") = GetTimeZone(webApplication.DefaultTimeZone, sharePointTimeZone, webApplication)
                End If
                dr.Item("Default_Quota_Template") = webApplication.DefaultQuotaTemplate
                dr.Item("Presence_Enabled") = webApplication.PresenceEnabled
                dr.Item("Max_Upload_Size") = webApplication.MaximumFileSize
                dr.Item("Alerts_Enabled") = webApplication.AlertsEnabled
                dr.Item("Alerts_Limited") = webApplication.AlertsLimited
                If webApplication.AlertsLimited Then
                    dr.Item("Max_Alerts") = webApplication.AlertsMaximum
                End If
                dr.Item("RSS_Feeds_Enabled") = webApplication.SyndicationEnabled
                dr.Item("Blog_API_Enabled") = webApplication.MetaWeblogEnabled
                dr.Item("Blog_API_Auth_Enabled") = webApplication.MetaWeblogAuthenticationEnabled
                dr.Item("Sec_Valid_Enabled") = webApplication.FormDigestSettings.Enabled
                dr.Item("Security_Validation_Expires") = webApplication.FormDigestSettings.Expires
                If webApplication.FormDigestSettings.Expires Then
                    ' CInt rounds half to even, so a 90.5-minute timeout is stored as 90 and a
                    ' 30-minute timeout as 30.
                    dr.Item("Security_Validation_Timeout") = CInt(webApplication.FormDigestSettings.Timeout.TotalMinutes)
                End If
                dr.Item("Send_Login_Credentials") = webApplication.SendLoginCredentialsByEmail
                dr.Item("Event_Handlers_Enabled") = webApplication.EventHandlersEnabled
                dr.Item("Delete_Log_Entries") = webApplication.ChangeLogExpirationEnabled
                If webApplication.ChangeLogExpirationEnabled Then
                    ' Only whole days are kept, so a retention of 15 days 12 hours is stored as
                    ' 15.
                    dr.Item("Log_Retention_Period") = webApplication.ChangeLogRetentionPeriod.Days
                End If
                dr.Item("Recycle_Bin_Enabled") = webApplication.RecycleBinEnabled
                dr.Item("Recycle_Bin_Cleanup_Enabled") = webApplication.RecycleBinCleanupEnabled
                If webApplication.RecycleBinCleanupEnabled Then
                    dr.Item("Recycle_Bin_Retention_Period") = webApplication.RecycleBinRetentionPeriod
                    dr.Item("Second_Stage_Recycle_Bin_Quota") = webApplication.SecondStageRecycleBinQuota
                End If


                ' The job ID lets rows from different runs share the table.
                dr.Item("JobID") = _reportManager.JobID

                dt.Rows.Add(dr)
                dr = Nothing

                ' Each row is saved as soon as it is built, so rows already written remain if a
                ' later application fails or the job is cancelled. Clearing afterwards, also when the
                ' insert fails, keeps the table from growing across the loop.
                Try
                    da.Update(dt)
                Finally
                    dt.Rows.Clear()
                End Try

            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationGeneralSettingsDataCollector", "WriteWebApplicationGeneralSettingsInfoIntoDB()", New String() {ex.Message})
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, New String() {"", ex.Message})
        End Try

    End Sub

    

End Class
