' Writes one row per sandboxed solution of each site collection in a web application into the
' ReportSandboxedSolutions table. The constructor prepares an insert-only adapter and a table
' carrying the report's columns. CollectReportData walks the web application's site collections
' and calls WriteSandBoxedSolutionsInformationIntoDB for each, which fills a row per solution and
' inserts it immediately. Each field is read in its own Try, so one failing property stores an
' empty string rather than losing the row, and the cancel flag is checked before each site and
' each solution.
Imports Microsoft.SharePoint
Imports System.Data.SqlClient
Imports Microsoft.SharePoint.Administration



''' <summary>
''' Responsible for collecting report data for Sandboxed Solutions
''' </summary>
Public Class SandboxedSolutionsDataCollector
    Implements ICollectReport

    Private _reportManager As IReportManager

    ''' <summary>
    ''' Receives one row at a time and is cleared after each insert.
    ''' </summary>
    Private _dataTable As New DataTable
    Private _dataAdapter As New SqlDataAdapter
    Private _sqlConnection As SqlConnection
    Private objCommonFunctions As New CommonFunctions

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        ' Marks this report as collected at web-application level.
        _reportManager.Category = "Web Application"

        ' Open a SQL connection for the report to use
        _sqlConnection = New SqlConnection(_reportManager.ConnectionString)
        'Load the data table, data adapter, and SQL command builder
        _dataTable = New DataTable
        ' Fill below gives the table its columns; any rows it loads are Unchanged, so Update sends
        ' only the new rows.
        _dataAdapter = New SqlDataAdapter("Select * from ReportSandboxedSolutions", _reportManager.ConnectionString)
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(_dataAdapter)
        ' Only inserts are needed, as rows are never updated or deleted here.
        _dataAdapter.InsertCommand = cb.GetInsertCommand
        _dataAdapter.Fill(_dataTable)
    End Sub

    ''' <summary>
    ''' Collection is driven only by webApplication; list and listItem are not read.
    ''' </summary>
    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            If webApplication IsNot Nothing Then
                Dim siteColls As SPSiteCollection
                siteColls = webApplication.Sites
                If siteColls IsNot Nothing Then
                    For Each siteColl As SPSite In siteColls
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
                        If siteColl IsNot Nothing Then
                            ' The opened root web is kept in web so that a logged error carries
                            ' the latest site's URL.
                            web = siteColl.OpenWeb
                            ' The flag is set to True here, so the solution gallery is read for
                            ' each site collection reached.
                            Dim isSandboxedSolutExists As Boolean = True
                            WriteSandBoxedSolutionsInformationIntoDB(webApplication, siteColl, isSandboxedSolutExists)
                        End If
                    Next
                    siteColls = Nothing
                End If
            End If
        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, ReportingConstants.NewLine, ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SandboxedSolutionsDataCollector", "CollectReportData()", web.Url, ex.Message)
        End Try
    End Sub

#Region " Write Sandboxed Solutions Information "
    Private Sub WriteSandBoxedSolutionsInformationIntoDB(ByRef spWebApp As SPWebApplication, ByRef spSite As SPSite, ByVal isSandboxedSolutExists As Boolean)
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return
            Dim userSolutionColl As SPUserSolutionCollection

            ' Both references must be present; with either missing the method writes nothing.
            If spWebApp IsNot Nothing And spSite IsNot Nothing Then


                If isSandboxedSolutExists = True Then
                    userSolutionColl = spSite.Solutions
                    If userSolutionColl IsNot Nothing Then
                        For Each usrSolution As SPUserSolution In userSolutionColl
                            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                            If usrSolution IsNot Nothing Then
                                Dim dataRow As DataRow = _dataTable.NewRow
                                dataRow.Item("JobID") = _reportManager.JobID

                                Try
                                    ' Central Administration is named from its response URL for
                                    ' the zone matching the report URL; other web applications use
                                    ' their Name.
                                    If spWebApp.IsAdministrationWebApplication Then
                                        Dim zone As SPUrlZone
                                        zone = CommonFunctions.FindUrlZone(_reportManager.Url)
                                        dataRow.Item("Web_Application") = objCommonFunctions.GetCentralAdminName(spWebApp.GetResponseUri(zone).ToString)
                                    Else
                                        dataRow.Item("Web_Application") = spWebApp.Name
                                    End If
                                Catch ex As Exception
                                    dataRow.Item("Web_Application") = ""
                                End Try

                                Try
                                    dataRow.Item("Site_Collection_URL") = spSite.Url.ToString
                                Catch ex As Exception
                                    dataRow.Item("Site_Collection_URL") = ""
                                End Try
                                Try
                                    dataRow.Item("Solution_Name") = usrSolution.Name.ToString
                                Catch ex As Exception
                                    dataRow.Item("Solution_Name") = ""
                                End Try
                                Try
                                    dataRow.Item("Solution_Id") = usrSolution.SolutionId.ToString
                                Catch ex As Exception
                                    dataRow.Item("Solution_Id") = ""
                                End Try

                                Try
                                    dataRow.Item("Solution_Status") = usrSolution.Status.ToString
                                Catch ex As Exception
                                    dataRow.Item("Solution_Status") = ""
                                End Try

                                Try
                                    ' Resource usage is a site-collection total, so every solution
                                    ' row of one site repeats the same values.
                                    dataRow.Item("Total_Average_Resource_Usage") = spSite.AverageResourceUsage.ToString

                                Catch ex As Exception
                                    dataRow.Item("Total_Average_Resource_Usage") = ""
                                End Try
                                Try
                                    dataRow.Item("Total_Current_Resource_Usage") = spSite.CurrentResourceUsage

                                Catch ex As Exception
                                    dataRow.Item("Total_Current_Resource_Usage") = ""
                                End Try

                                ' Insert at once and clear; on failure the row is dropped, the
                                ' error logged, and the loop moves on to the next solution.
                                Try
                                    _dataTable.Rows.Add(dataRow)
                                    _dataAdapter.Update(_dataTable)
                                    _dataTable.Rows.Clear()


                                Catch ex As Exception
                                    _dataTable.Rows.Clear()
                                    _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, ReportingConstants.NewLine, ex.Message)
                                    ErrorLog.ActiveErrorLogWriter.WriteToLog("SandboxedSolutionsDataCollector", "WriteSandBoxedSolutionsInformationIntoDB", "Table Updation", ex.Message)
                                End Try
                            End If
                        Next

                        userSolutionColl = Nothing
                    End If

                End If

            End If


        Catch ex As Exception
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, ReportingConstants.NewLine, ex.Message)
            ErrorLog.ActiveErrorLogWriter.WriteToLog("SandboxedSolutionsDataCollector", "WriteSandBoxedSolutionsInformationIntoDB", ex.Message)
        End Try
    End Sub
#End Region


End Class
