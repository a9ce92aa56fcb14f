' Records one row of regional settings per site into the ReportRegionalSettings table for the
' current report job. The constructor binds a data adapter to that table and fills a DataTable
' from it. This gives the DataTable its columns and lets SqlCommandBuilder derive the INSERT
' command. Each CollectReportData call checks for cancellation, reads the site's settings through
' the RegionalSettins wrapper, adds one row and pushes it with Update. Failures are caught and
' written to both the error log and the report manager's job log.
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Publishing
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Taxonomy
Imports Microsoft.Office.Server.Search
Imports Pelvera.DockitSPMgrService.Logging

Public Class RegionalSettingsDataCollector
Implements ICollectReport

    Dim _reportManager As IReportManager
    Dim dtRegionalSettings As New DataTable
    Dim daRegionalSettings As New SqlClient.SqlDataAdapter
    Dim sqlConnection As SqlClient.SqlConnection
    Public ListOfUrlToCalculateData As New List(Of String)
    Dim objCommonFunctions As New CommonFunctions

    ''' <summary>
    ''' Needs a reachable database at construction: Fill runs SELECT * here and loads every existing
    ''' row of the table, and nothing in the constructor catches a failure.
    ''' </summary>
    Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "Site"
        sqlConnection = New SqlClient.SqlConnection(_reportManager.ConnectionString)

        'Create a DataTable with the columns you want to fill   
        'Populate the DataTable (get the values any way you like)   
        'Setup the sql command for inserting   
        'Pass the DataTable to the dataadapter  
        dtRegionalSettings = New DataTable
        ' SqlCommandBuilder reads this SELECT to build the INSERT, so its columns must stay in
        ' step with the column names set on each row below.
        daRegionalSettings = New SqlClient.SqlDataAdapter("Select * from ReportRegionalSettings", _reportManager.ConnectionString)
        Dim command As New SqlClient.SqlCommandBuilder(daRegionalSettings)
        daRegionalSettings.InsertCommand = command.GetInsertCommand()
        ' Fill also creates the DataTable's columns from the query result; without it NewRow would
        ' have no WebURL, Locale or other columns to set.
        daRegionalSettings.Fill(dtRegionalSettings)
    End Sub

    ''' <summary>
    ''' Only web supplies data; list is read solely for the error log entry, and listItem and
    ''' webApplication are ignored.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try

            ' Cancellation is polled before any SharePoint or database work, so a cancelled job
            ' adds no row.
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                Exit Sub
            End If
            WriteSiteRegionalSettingsInfoIntoDB(web)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("RegionalSettingsDataCollector", "CollectReportData()", web.Url, If(list Is Nothing, "", list.Title), ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Writes at most one row per call. A null web, a URL that IsValidURL rejects, or a
    ''' cancellation leaves the table untouched.
    ''' </summary>
    Private Sub WriteSiteRegionalSettingsInfoIntoDB(ByVal web As Microsoft.SharePoint.SPWeb)
        Try
            If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                Exit Sub
            End If
            If (Not web Is Nothing) Then
                If CommonFunctions.IsValidURL(web.Url) Then



                    Dim regionalSettingsInUse As ReportWrapperClasses.RegionalSettins = Nothing
                    ' Every property read below goes through the settings captured here. If any of
                    ' them throws, control reaches the catch before Rows.Add, so no partial row is
                    ' added to the table.
                    regionalSettingsInUse = New ReportWrapperClasses.RegionalSettins(web)


                    If Not regionalSettingsInUse Is Nothing Then
                        ' Checked again after building the wrapper, so a cancellation requested in
                        ' the meantime still skips the insert.
                        If (_reportManager.IsCancelRequested(_reportManager.JobID) = True) Then
                            Exit Sub
                        End If
                        Dim drRegionalSettings As DataRow

                        drRegionalSettings = dtRegionalSettings.NewRow()

                        ' Each name must match a column of ReportRegionalSettings exactly; an
                        ' unknown name throws ArgumentException, and the site is logged instead of
                        ' recorded.
                        drRegionalSettings("WebURL") = web.Url.ToString
                        drRegionalSettings("WebTitle") = web.Title
                        drRegionalSettings("Locale") = regionalSettingsInUse.Locale
                        drRegionalSettings("TimeZone") = regionalSettingsInUse.TimeZone
                        drRegionalSettings("Calendar") = regionalSettingsInUse.CalendarType
                        drRegionalSettings("AlternateCalendar") = regionalSettingsInUse.AlternateCalendarType
                        drRegionalSettings("WorkDays") = regionalSettingsInUse.WeeklyWorkDays
                        drRegionalSettings("FirstDayofWeek") = regionalSettingsInUse.FirstDayOfWeek
                        drRegionalSettings("FirstWeekofYear") = regionalSettingsInUse.FirstWeekOfYear
                        drRegionalSettings("StartTime") = regionalSettingsInUse.WorkDayStartHour
                        drRegionalSettings("EndTime") = regionalSettingsInUse.WorkDayEndHour
                        drRegionalSettings("TimeFormat") = regionalSettingsInUse.TimeFormat
                        ' JobId ties the row to the running report, so rows left in the table by
                        ' earlier runs can be told apart.
                        drRegionalSettings("JobId") = _reportManager.JobID
                        dtRegionalSettings.Rows.Add(drRegionalSettings)
                        ' Only the newly added row is pending, so Update sends a single INSERT.
                        ' Rows loaded by Fill are unchanged and are not sent again.
                        ' Rows.Clear removes rows outright instead of marking them Deleted, so no
                        ' later Update turns them into DELETEs. It also keeps the table to one row
                        ' per call.
                        Try
                            daRegionalSettings.Update(dtRegionalSettings)
                        Finally
                            dtRegionalSettings.Rows.Clear()
                        End Try

                        If (drRegionalSettings IsNot Nothing) Then
                            drRegionalSettings = Nothing

                        End If

                        If (regionalSettingsInUse IsNot Nothing) Then
                            regionalSettingsInUse = Nothing

                        End If

                    End If

                End If

            End If

        Catch ex As Exception
            ' The site URL goes into the error log so the failing site can be identified; its row
            ' is not retried.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("RegionalSettingsDataCollector", "WriteSiteRegionalSettingsInfoIntoDB()", web.Url, ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString, _reportManager.Url, "", ex.Message)
        End Try
    End Sub
End Class
