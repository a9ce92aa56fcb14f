' Records the alternate access mappings of one SharePoint web application in the
' ReportAlternateAccessMappings table, with one database row per alternate URL. The constructor
' fills a DataTable from that table so it carries the table's columns, and a SqlCommandBuilder
' derives the INSERT command that the adapter uses. CollectReportData passes its web application
' argument to GetAlternateAccessMappingsInformation. That method builds each row, adds it to the
' shared DataTable, sends it with dataAdapter.Update and then clears the table so the next row
' starts alone. The job's cancel flag is checked before each step, and errors are written to both
' the error log and the report log.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class AlternateAccessMappingsDataCollector
    Implements ICollectReport
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Holds the rows loaded by Fill plus at most one new row at a time; the Rows.Clear after each
    ''' insert empties it again.
    ''' </summary>
    Private dtReportAlternateAccessMappingsInfo As New DataTable()
    Private dataAdapter As New SqlDataAdapter()
    Private _connection As SqlConnection
    Private objCommonFunctions As New CommonFunctions()

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        _reportManager.Category = "Web Application"
        _connection = New SqlConnection(_reportManager.ConnectionString)
        _connection.Open()
        dtReportAlternateAccessMappingsInfo = New DataTable()
        ' Because the adapter gets a connection string rather than a connection, it creates its
        ' own connection and opens and closes it around each Fill and Update.
        dataAdapter = New SqlDataAdapter("Select * from ReportAlternateAccessMappings", _reportManager.ConnectionString)
        Dim cb As New SqlCommandBuilder(dataAdapter)
        ' The builder generates the INSERT from the SELECT's column metadata, so Update can insert
        ' rows whose state is Added.
        dataAdapter.InsertCommand = cb.GetInsertCommand()
        ' Fill also loads the rows already in the table, but they are in the Unchanged state, so
        ' the first Update does not insert them again.
        dataAdapter.Fill(dtReportAlternateAccessMappingsInfo)
    End Sub

    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' Only the webApplication argument is used, so a call that leaves it Nothing writes no
            ' rows.
            GetAlternateAccessMappingsInformation(webApplication)
        Catch exception As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AlternateAccessMappingsDataCollector", "CollectReportData()", exception.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, exception.Message})
        End Try
    End Sub

    ''' <summary>
    ''' Each field is read in its own Try block, so a property that throws leaves only that column
    ''' as an empty string and the row is still written.
    ''' </summary>
    Private Sub GetAlternateAccessMappingsInformation(ByRef wa As SPWebApplication)
        Dim sm As SPAlternateUrlCollection

        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            If wa IsNot Nothing Then
                sm = wa.AlternateUrls
                If sm IsNot Nothing Then
                    For Each a As SPAlternateUrl In sm
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                        If a IsNot Nothing Then
                            Dim dr As DataRow = dtReportAlternateAccessMappingsInfo.NewRow()
                            Try
                                ' For Central Administration, the name comes from
                                ' GetCentralAdminName, applied to the response URI of the zone
                                ' that matches the report URL; other web applications store their
                                ' own Name.
                                If wa.IsAdministrationWebApplication = True Then
                                    Dim zone As SPUrlZone = CommonFunctions.FindUrlZone(_reportManager.Url)
                                    dr("Web_Application") = objCommonFunctions.GetCentralAdminName(wa.GetResponseUri(zone).ToString())
                                Else
                                    dr("Web_Application") = wa.Name
                                End If
                            Catch ex1 As Exception
                                dr("Web_Application") = ""
                            End Try
                            Try
                                dr("Internal_URL") = a.Uri.ToString
                            Catch ex1 As Exception
                                dr("Internal_URL") = ""
                            End Try

                            Try
                                dr("URL_Zone") = a.UrlZone.ToString()
                            Catch ex1 As Exception
                                dr("URL_Zone") = ""
                            End Try

                            Try
                                dr("Public_URL_Zone") = a.IncomingUrl.ToString()
                            Catch ex1 As Exception
                                dr("Public_URL_Zone") = ""
                            End Try

                            Try
                                ' Rows are sent one at a time. If an insert fails, it is logged,
                                ' only that URL's row is lost, and the loop goes on to the next
                                ' alternate URL.
                                dr("JobID") = _reportManager.JobID
                                dtReportAlternateAccessMappingsInfo.Rows.Add(dr)
                                If dr IsNot Nothing Then dr = Nothing
                                dataAdapter.Update(dtReportAlternateAccessMappingsInfo)
                            Catch ex As Exception
                                ErrorLog.ActiveErrorLogWriter.WriteToLog("AlternateAccessMappingsDataCollector", "WriteAlternateAccessMappingsIntoDB()", "Insert", ex.Message)
                                _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, ex.Message})
                            Finally
                                ' Clearing in Finally empties the table whether or not the insert
                                ' succeeded, so a failed row is never retried by a later Update.
                                dtReportAlternateAccessMappingsInfo.Rows.Clear()
                            End Try
                        End If
                    Next
                    sm = Nothing
                End If
            End If
        Catch ex As Exception
            ' Catches failures outside the per-row insert, such as reading AlternateUrls, and ends
            ' the scan for this web application.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AlternateAccessMappingsDataCollector", "WriteAlternateAccessMappingsIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, ex.Message})
        End Try
    End Sub
End Class
