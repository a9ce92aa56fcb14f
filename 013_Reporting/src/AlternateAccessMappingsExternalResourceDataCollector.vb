' Records alternate URLs of the local farm that resolve to no SharePoint web application, in the
' ReportAlternateAccessMappingsExternalResource table. It walks every alternate URL collection of
' SPFarm.Local and asks SPWebApplication.Lookup about each URL; only URLs with no matching web
' application get a row. The constructor prepares the DataTable columns and the INSERT command
' through Fill and a SqlCommandBuilder. Each row is added, written with Update and cleared before
' the next URL. The arguments passed to CollectReportData play no part, and the cancel flag is
' checked at the start and inside both loops.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration

Public Class AlternateAccessMappingsExternalResourceDataCollector
    Implements ICollectReport
    Private _reportManager As IReportManager
    ''' <summary>
    ''' Between inserts this holds only the rows loaded by Fill, which stay Unchanged; the one new
    ''' row is cleared after each Update.
    ''' </summary>
    Private dtReportAlternateAccessMappingsExternalResourceInfo As New DataTable()
    Private dataAdapter As New SqlDataAdapter()
    Private _connection As SqlConnection
    Private objCommonFunctions As New CommonFunctions()

    Public Sub New(ByVal manager As IReportManager)
        _reportManager = manager
        ' The data is read from the whole farm rather than from one web application, so the
        ' manager's category is set to No Scope.
        _reportManager.Category = "No Scope"
        _connection = New SqlConnection(_reportManager.ConnectionString)
        _connection.Open()
        dtReportAlternateAccessMappingsExternalResourceInfo = New DataTable()
        ' Given a connection string, the adapter manages its own connection for Fill and Update.
        dataAdapter = New SqlDataAdapter("Select * from ReportAlternateAccessMappingsExternalResource", _reportManager.ConnectionString)
        Dim cb As New SqlCommandBuilder(dataAdapter)
        dataAdapter.InsertCommand = cb.GetInsertCommand()
        ' Rows loaded here are Unchanged, so Update only inserts rows added later.
        dataAdapter.Fill(dtReportAlternateAccessMappingsExternalResourceInfo)
    End Sub

    Public Sub CollectReportData(ByVal web As SPWeb, Optional ByVal list As SPList = Nothing, Optional ByVal listItem As SPListItem = Nothing, Optional ByVal webApplication As SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' The web, list, listItem and webApplication arguments are not passed on, so every
            ' call scans the same farm-wide data.
            GetAlternateAccessMappingsExternalResourceInformation()
        Catch exception As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AlternateAccessMappingsExternalResourceDataCollector", "CollectReportData()", exception.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, exception.Message})
        End Try
    End Sub

    Private Sub GetAlternateAccessMappingsExternalResourceInformation()
        Dim webApplicationURL As String
        Dim sAlterNate As SPAlternateUrlCollection
        Dim sf As SPFarm = Nothing
        Dim am As SPAlternateUrlCollectionManager
        Dim ex1 As Exception
        Try
            If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

            ' A failure to get the local farm is caught here without logging, which leaves sf as
            ' Nothing so the method writes nothing.
            Try
                sf = SPFarm.Local
            Catch ex1
            End Try
            If sf IsNot Nothing Then
                am = sf.AlternateUrlCollections
                If am IsNot Nothing Then
                    For Each sAlterNate In am
                        If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                        If sAlterNate IsNot Nothing Then
                            ' The collection's display name is stored as the web application for
                            ' every URL the collection holds.
                            webApplicationURL = sAlterNate.DisplayName()
                            For Each a As SPAlternateUrl In sAlterNate
                                If _reportManager.IsCancelRequested(_reportManager.JobID) Then Return

                                If a IsNot Nothing Then
                                    ' Lookup maps the URL to a web application. A Nothing result
                                    ' means no web application in the farm answers this URL, and
                                    ' only that case is recorded. A URI that fails to parse throws
                                    ' here, outside the per-field Try blocks, and the outer Catch
                                    ' ends the whole scan.
                                    Dim w As SPWebApplication = SPWebApplication.Lookup(New Uri(a.Uri.ToString()))
                                    If w Is Nothing Then
                                        Dim dr As DataRow = dtReportAlternateAccessMappingsExternalResourceInfo.NewRow()
                                        Try
                                            ' Each field has its own Try block, so one failing
                                            ' property blanks only its column and the row is still
                                            ' written.
                                            dr("Web_Application") = webApplicationURL
                                        Catch ex2 As Exception
                                            dr("Web_Application") = ""
                                        End Try
                                        Try
                                            dr("Internal_URL") = a.Uri.ToString
                                        Catch ex2 As Exception
                                            dr("Internal_URL") = ""
                                        End Try

                                        Try
                                            dr("URL_Zone") = a.UrlZone.ToString()
                                        Catch ex2 As Exception
                                            dr("URL_Zone") = ""
                                        End Try

                                        Try
                                            dr("Public_URL_Zone") = a.IncomingUrl.ToString()
                                        Catch ex2 As Exception
                                            dr("Public_URL_Zone") = ""
                                        End Try

                                        Try
                                            ' Update inserts just the single Added row. A failed
                                            ' insert is logged and the loop moves on to the next
                                            ' URL.
                                            dr("JobID") = _reportManager.JobID
                                            dtReportAlternateAccessMappingsExternalResourceInfo.Rows.Add(dr)
                                            If dr IsNot Nothing Then dr = Nothing
                                            dataAdapter.Update(dtReportAlternateAccessMappingsExternalResourceInfo)
                                        Catch ex As Exception
                                            ErrorLog.ActiveErrorLogWriter.WriteToLog("AlternateAccessMappingsExternalResourceDataCollector", "WriteAlternateAccessMappingsExternalResourceInformationIntoDB()", "Insert", ex.Message)
                                            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, ex.Message})
                                        Finally
                                            ' Clearing in Finally drops the row whether or not it
                                            ' was saved, so no row is ever sent twice.
                                            dtReportAlternateAccessMappingsExternalResourceInfo.Rows.Clear()
                                        End Try
                                    End If
                                End If
                            Next
                            sAlterNate = Nothing
                        End If
                    Next

                    am = Nothing
                End If

                sf = Nothing
            End If
        Catch ex As Exception
            ' Logs failures from enumerating the collections or from Lookup; the remaining URLs
            ' are not scanned.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AlternateAccessMappingsExternalResourceDataCollector", "WriteAlternateAccessMappingsExternalResourceInformationIntoDB()", ex.Message)
            _reportManager._reportLogWriter.WriteToLog(_reportManager.JobID.ToString(), _reportManager.Url, {String.Empty, ex.Message})
        End Try
    End Sub
End Class
