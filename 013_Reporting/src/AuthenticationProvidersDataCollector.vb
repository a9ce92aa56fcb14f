' Builds one report row per configured URL zone of a SharePoint web application, holding that
' zone's IIS authentication settings, and writes it to the ReportAuthenticationProviders table.
' The constructor binds a data adapter to that table, derives its INSERT command and fills the
' local DataTable so new rows have the table's columns. CollectReportData checks for cancellation
' and passes the web application to WriteAuthenticationProviderSettingsInformationIntoDB, which
' walks the five zones. For each zone it adds one row, sends it with Update and then clears the
' table, so at most one pending row is held at a time.
Imports System.Data.SqlClient

Imports Pelvera.DockitSPMgrService.Logging

Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Administration
Imports Microsoft.SharePoint.Utilities

Public Class AuthenticationProvidersDataCollector
    Implements ICollectReport

    ''' <summary>
    ''' Shared job context: supplies the connection string, job ID, report URL, the cancellation
    ''' check and the report log writer.
    ''' </summary>
    Private reportManager As IReportManager

    ''' <summary>
    ''' Holds the table's schema and, while a zone is processed, the single row waiting to be
    ''' inserted.
    ''' </summary>
    Private _Data As New DataTable

    Private _Adapter As New SqlDataAdapter

    Private _ReportingDBCon As SqlConnection

    Dim objCommonFunctions As New CommonFunctions
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="manager"></param>
    ''' <remarks></remarks>
    Public Sub New(ByVal manager As IReportManager)
        reportManager = manager
        reportManager.Category = "Web Application"
        _ReportingDBCon = New SqlConnection(reportManager.ConnectionString)
        _Data = New DataTable
        _Adapter = New SqlDataAdapter("Select * from ReportAuthenticationProviders", reportManager.ConnectionString)
        ' The builder derives the INSERT statement from the columns of the SELECT above, so only
        ' inserts are configured for this adapter.
        Dim cmd As New SqlCommandBuilder(_Adapter)
        _Adapter.InsertCommand = cmd.GetInsertCommand()
        _Adapter.Fill(_Data)
    End Sub

    ''' <summary>
    ''' Method for collect report data
    ''' </summary>
    ''' <param name="web">A SharePoint web object for the site</param>
    ''' <param name="list">A SharePoint list object which need to collect the data</param>
    ''' <param name="listItem">A SharePoint listitem which need to collect the data</param>
    ''' <param name="webApplication">A webApplication for which the data need to collected</param>
    ''' <remarks></remarks>
    Public Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApplication As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            ' Stops before touching SharePoint when the job has been cancelled; any error from the
            ' settings walk is logged to both the error log and the job's report log rather than
            ' thrown to the caller.
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Exit Sub
            End If
            WriteAuthenticationProviderSettingsInformationIntoDB(webApplication)
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuthenticationProvidersDataCollector", "CollectReportData()", webApplication.Name, ex.Message)
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' This function Collects Authentication Provider Annonymous Access etc...
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub WriteAuthenticationProviderSettingsInformationIntoDB(ByVal oWebApplication As SPWebApplication)
        ' The five zones in SPUrlZone order, stored as integers so the Select Case below can match
        ' them against 0 to 4.
        Dim zoneId() As Integer = {CInt(SPUrlZone.Default), CInt(SPUrlZone.Intranet), CInt(SPUrlZone.Internet), CInt(SPUrlZone.Custom), CInt(SPUrlZone.Extranet)}
        Dim row As Microsoft.SharePoint.Administration.SPIisSettings = Nothing
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) Then
                Exit Sub
            End If
            If oWebApplication IsNot Nothing AndAlso zoneId IsNot Nothing Then
                For Each zone As Integer In zoneId
                    ' Checked once per zone, so a cancel stops the walk between rows; rows already
                    ' inserted for earlier zones stay in the table.
                    If reportManager.IsCancelRequested(reportManager.JobID) Then
                        Exit Sub
                    End If
                    ' A zone the web application has no IIS settings for is skipped, whether the
                    ' lookup throws or returns Nothing.
                    Try
                        row = oWebApplication.IisSettings(CType(zone, SPUrlZone))
                    Catch ex As Exception
                        Continue For
                    End Try
                    If row IsNot Nothing Then
                        Dim newRow As DataRow
                        newRow = _Data.NewRow()
                        ' For Central Administration the name comes from the response URI for the
                        ' zone of the report URL, passed through GetCentralAdminName; any other
                        ' web application uses its Name, and a failure stores an empty string.
                        Try
                            If oWebApplication.IsAdministrationWebApplication Then
                                Dim uriZone As SPUrlZone = CommonFunctions.FindUrlZone(reportManager.Url)
                                newRow.Item("Web_Application") = objCommonFunctions.GetCentralAdminName(oWebApplication.GetResponseUri(uriZone).ToString())
                            Else
                                newRow.Item("Web_Application") = oWebApplication.Name
                            End If
                        Catch ex As Exception
                            newRow.Item("Web_Application") = ""
                        End Try
                        ' Maps the zone number back to its label, for example zone 2 gives
                        ' "Internet".
                        Try
                            Select Case zone
                                Case 0
                                    newRow.Item("Zone") = "Default"
                                Case 1
                                    newRow.Item("Zone") = "Intranet"
                                Case 2
                                    newRow.Item("Zone") = "Internet"
                                Case 3
                                    newRow.Item("Zone") = "Custom"
                                Case 4
                                    newRow.Item("Zone") = "Extranet"
                            End Select
                        Catch ex As Exception
                            newRow.Item("Zone") = ""
                        End Try
                        ' Each setting is read inside its own Try so a failing property leaves
                        ' only that column as an empty string, while the rest of the row is still
                        ' filled with "Yes" or "No".
                        Try
                            If row.AllowAnonymous Then
                                newRow.Item("AllowAnonymous") = "Yes"
                            Else
                                newRow.Item("AllowAnonymous") = "No"
                            End If
                        Catch ex As Exception
                            newRow.Item("Allow_Anonymous") = ""
                        End Try
                        ' Stores the enum name of the zone's authentication mode as text.
                        Try
                            newRow.Item("Authentication_Mode") = row.AuthenticationMode.ToString()
                        Catch ex As Exception
                            newRow.Item("Authentication_Mode") = ""
                        End Try
                        Try
                            If row.ClientObjectModelRequiresUseRemoteAPIsPermission Then
                                newRow.Item("Allow_Client_Object_Model_Requires_Use_Remote_APIs_Permission") = "Yes"
                            Else
                                newRow.Item("Allow_Client_Object_Model_Requires_Use_Remote_APIs_Permission") = "No"
                            End If
                        Catch ex As Exception
                            newRow.Item("Allow_Client_Object_Model_Requires_Use_Remote_APIs_Permission") = ""
                        End Try
                        Try
                            If row.AllowAnonymous Then
                                newRow.Item("Allow_Anonymous") = "Yes"
                            Else
                                newRow.Item("Allow_Anonymous") = "No"
                            End If
                        Catch ex As Exception
                            newRow.Item("Allow_Anonymous") = ""
                        End Try
                        Try
                            If row.AllowAnonymous Then
                                newRow.Item("Allow_Anonymous") = "Yes"
                            Else
                                newRow.Item("Allow_Anonymous") = "No"
                            End If
                        Catch ex As Exception
                            newRow.Item("Allow_Anonymous") = ""
                        End Try
                        ' Client integration, Kerberos and basic authentication flags follow the
                        ' same "Yes", "No" or empty pattern.
                        Try
                            If row.EnableClientIntegration Then
                                newRow.Item("Enable_Client_Integration") = "Yes"
                            Else
                                newRow.Item("Enable_Client_Integration") = "No"
                            End If
                        Catch ex As Exception
                            newRow.Item("Enable_Client_Integration") = ""
                        End Try
                        Try
                            If row.DisableKerberos Then
                                newRow.Item("Disable_Kerberos") = "Yes"
                            Else
                                newRow.Item("Disable_Kerberos") = "No"
                            End If
                        Catch ex As Exception
                            newRow.Item("Disable_Kerberos") = ""
                        End Try
                        Try
                            If row.UseBasicAuthentication Then
                                newRow.Item("Allow_Use_Basic_Authentication") = "Yes"
                            Else
                                newRow.Item("Allow_Use_Basic_Authentication") = "No"
                            End If
                        Catch ex As Exception
                            newRow.Item("Allow_Use_Basic_Authentication") = ""
                        End Try
                        Try
                            ' Tags the row with the current job so rows from different report runs
                            ' can be told apart.
                            newRow.Item("JobID") = reportManager.JobID
                            _Data.Rows.Add(newRow)
                            If newRow IsNot Nothing Then
                                newRow = Nothing
                            End If
                            ' Update inserts only the row in Added state; Clear runs in Finally so
                            ' a row that failed to insert is not retried with the next zone's
                            ' update.
                            Try
                                _Adapter.Update(_Data)
                            Finally
                                _Data.Rows.Clear()
                            End Try
                        Catch ex As Exception
                            ' Insert failures are logged per zone and the loop moves on to the
                            ' next zone.
                            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuthenticationProvidersDataCollector", "WriteAuthenticationProviderSettingsInformationIntoDB()", "Table Upadtion", ex.Message)
                            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
                        End Try
                    End If
                Next
            End If
        Catch ex As Exception
            ' Errors outside the per-zone handling, such as from the cancellation check, end the
            ' walk and are logged to both logs.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("AuthenticationProvidersDataCollector", "WriteAuthenticationProviderSettingsInformationIntoDB()", ex.Message)
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString(), reportManager.Url, "", ex.Message)
        End Try
    End Sub

End Class
