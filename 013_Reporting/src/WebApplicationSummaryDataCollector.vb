' Collects one summary row for each web application in the SharePoint farm's content service, plus
' one for the local Central Administration application, and inserts each row into the
' ReportWebApplicationSummary table. The constructor loads that table's schema and builds an
' insert command. CollectReportData walks the applications, reports progress through the report
' manager, and passes each application to WriteWebApplicationSummaryInfoIntoDB, which fills a row,
' sends it through the adapter and then empties the table. Before each unit of work the code
' checks the manager's IsCancelRequested. Exceptions are logged and not rethrown.
Imports System.Data.SqlClient
Imports Microsoft.Office.Server.Search.Administration
Imports Microsoft.SharePoint
Imports Microsoft.SharePoint.Publishing
Imports Microsoft.SharePoint.Administration

Public Class WebApplicationSummaryDataCollector
    Implements ICollectReport

#Region "Private Variables"
    Private strUrl As String
    Private reportManager As Reporting.IReportManager
    ''' <summary>
    ''' Fill in the constructor gives this table its column schema and also its existing rows. After
    ''' the first write it holds no rows, because each write clears them.
    ''' </summary>
    Private objWebAppInfoDataTable As New DataTable
    Private objWebAppInfoSQLDataAdapter As New SqlDataAdapter
    ''' <summary>
    ''' Progress position shared by every call to CollectReportData and never reset, so it keeps
    ''' counting if that method runs more than once on the same instance.
    ''' </summary>
    Private intWebAppSummaryCount As Integer = 0
#End Region

#Region "public Methods"
    ''' <summary>
    ''' The order matters: InsertCommand must be set before any Update, and Fill must run before any
    ''' NewRow so the row has columns such as Web_Application and Content_Databases.
    ''' </summary>
    Public Sub New(ByVal manager As IReportManager)
        reportManager = manager
        reportManager.Category = "No Scope"
        strUrl = reportManager.Url
        objWebAppInfoDataTable = New DataTable
        objWebAppInfoSQLDataAdapter = New SqlDataAdapter("Select * from ReportWebApplicationSummary", reportManager.ConnectionString)
        ' The builder derives an INSERT from the SELECT's metadata. Rows that NewRow creates and
        ' Rows.Add appends are in the Added state, so Update sends them through this command.
        Dim objWebAppInfoDSBuilder = New SqlCommandBuilder(objWebAppInfoSQLDataAdapter)
        objWebAppInfoSQLDataAdapter.InsertCommand = objWebAppInfoDSBuilder.GetInsertCommand()
        ' Rows loaded here are Unchanged, so the first Update inserts only the newly added row and
        ' does not insert them again.
        objWebAppInfoSQLDataAdapter.Fill(objWebAppInfoDataTable)
    End Sub

    Sub CollectReportData(ByVal web As Microsoft.SharePoint.SPWeb, Optional ByVal list As Microsoft.SharePoint.SPList = Nothing, Optional ByVal listItem As Microsoft.SharePoint.SPListItem = Nothing, Optional ByVal webApp As Microsoft.SharePoint.Administration.SPWebApplication = Nothing) Implements ICollectReport.CollectReportData
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) = True Then Exit Sub
            ' The set of applications comes from the farm's content service, not from the web or
            ' webApp arguments.
            Dim objSPWebApps As SPWebApplicationCollection = SPWebService.ContentService.WebApplications
            If objSPWebApps IsNot Nothing Then
                Dim objWebApp As Microsoft.SharePoint.Administration.SPWebApplication = Nothing
                For Each objWebApp In objSPWebApps
                    intWebAppSummaryCount += 1
                    ' The total is Count + 1 to leave room for Central Administration, which is
                    ' reported after the loop. With 3 applications and a fresh counter, the loop
                    ' reports 1, 2 and 3 of 4.
                    reportManager.ProcessUpdater(objWebApp.Name, "", "", objSPWebApps.Count + 1, intWebAppSummaryCount, 0, 0, reportManager.JobID)
                    ' Cancellation is checked after the progress update but before the database
                    ' write, so a cancelled application shows as in progress but gets no row.
                    If reportManager.IsCancelRequested(reportManager.JobID) = True Then Exit Sub
                    WriteWebApplicationSummaryInfoIntoDB(objWebApp)
                Next
                objWebApp = Nothing
                ' The counter is advanced before the cancel check so that Central Administration
                ' reports position Count + 1, for example 4 of 4.
                intWebAppSummaryCount += 1
                If reportManager.IsCancelRequested(reportManager.JobID) = True Then Exit Sub
                ' Central Administration is handled separately after the loop, and it takes the
                ' same write path as the other applications.
                objWebApp = Microsoft.SharePoint.Administration.SPAdministrationWebApplication.Local
                reportManager.ProcessUpdater(objWebApp.Name, "", "", objSPWebApps.Count + 1, intWebAppSummaryCount, 0, 0, reportManager.JobID)
                objSPWebApps = Nothing
                WriteWebApplicationSummaryInfoIntoDB(objWebApp)
                objWebApp = Nothing
            End If
        Catch ex As Exception
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationSummaryDataCollector", "CollectReportData()", New String() {web.Url, ex.Message})
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString, reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Builds one row for the given application and inserts it at once. A Nothing application
    ''' writes nothing.
    ''' </summary>
    Private Sub WriteWebApplicationSummaryInfoIntoDB(ByVal objWebApp As Microsoft.SharePoint.Administration.SPWebApplication)
        Try
            If reportManager.IsCancelRequested(reportManager.JobID) = True Then Exit Sub
            Dim oCommonFunctions As New CommonFunctions
            If objWebApp IsNot Nothing Then
                Dim objWebAppInfoDatarow As DataRow = objWebAppInfoDataTable.NewRow
                ' The zone of the manager's URL chooses which response URI of Central
                ' Administration is passed to GetCentralAdminName. The zone columns below do not
                ' use it.
                Dim urlZone As SPUrlZone = CommonFunctions.FindUrlZone(strUrl)
                If objWebApp.IsAdministrationWebApplication Then
                    objWebAppInfoDatarow("Web_Application") = oCommonFunctions.GetCentralAdminName(objWebApp.GetResponseUri(urlZone).ToString)
                Else
                    objWebAppInfoDatarow("Web_Application") = objWebApp.Name
                End If
                objWebAppInfoDatarow("Version") = objWebApp.Version
                objWebAppInfoDatarow("JobID") = reportManager.JobID
                ' Only the first configured zone is recorded, tried in the order Default, Custom,
                ' Extranet, Internet, Intranet. An application extended only to Intranet and
                ' Internet records Internet. If none of these zones is present, the zone,
                ' authentication, host, port and SSL columns stay unset.
                If objWebApp.IisSettings.ContainsKey(SPUrlZone.Default) = True Then
                    objWebAppInfoDatarow("Zone") = "Default"
                    objWebAppInfoDatarow("Allow_Anonymous") = objWebApp.IisSettings(SPUrlZone.Default).AllowAnonymous
                    objWebAppInfoDatarow("Authentication_Mode") = objWebApp.IisSettings(SPUrlZone.Default).AuthenticationMode.ToString()
                    ' The provider comes only from DisableKerberos: True gives NTLM and anything
                    ' else gives Kerberos, whatever the authentication mode.
                    If objWebApp.IisSettings(SPUrlZone.Default).DisableKerberos Then
                        objWebAppInfoDatarow("Authentication_Provider") = "NTLM"
                    Else
                        objWebAppInfoDatarow("Authentication_Provider") = "Kerberos"
                    End If
                    ' Host, port and SSL come from the zone's public response URI and not from the
                    ' IIS binding.
                    objWebAppInfoDatarow("Host_Name") = objWebApp.GetResponseUri(SPUrlZone.Default).Host
                    objWebAppInfoDatarow("Port_Number") = objWebApp.GetResponseUri(SPUrlZone.Default).Port
                    objWebAppInfoDatarow("Use_Secure_Sockets_Layer") = objWebApp.GetResponseUri(SPUrlZone.Default).AbsoluteUri.ToLower.StartsWith("https://")
                ElseIf objWebApp.IisSettings.ContainsKey(SPUrlZone.Custom) = True Then
                    objWebAppInfoDatarow("Zone") = "Custom"
                    objWebAppInfoDatarow("Allow_Anonymous") = objWebApp.IisSettings(SPUrlZone.Custom).AllowAnonymous
                    objWebAppInfoDatarow("Authentication_Mode") = objWebApp.IisSettings(SPUrlZone.Custom).AuthenticationMode.ToString()
                    If objWebApp.IisSettings(SPUrlZone.Custom).DisableKerberos Then
                        objWebAppInfoDatarow("Authentication_Provider") = "NTLM"
                    Else
                        objWebAppInfoDatarow("Authentication_Provider") = "Kerberos"
                    End If
                    objWebAppInfoDatarow("Host_Name") = objWebApp.GetResponseUri(SPUrlZone.Custom).Host
                    objWebAppInfoDatarow("Port_Number") = objWebApp.GetResponseUri(SPUrlZone.Custom).Port
                    objWebAppInfoDatarow("Use_Secure_Sockets_Layer") = objWebApp.GetResponseUri(SPUrlZone.Custom).AbsoluteUri.ToLower.StartsWith("https://")
                ElseIf objWebApp.IisSettings.ContainsKey(SPUrlZone.Extranet) = True Then
                    objWebAppInfoDatarow("Zone") = "Extranet"
                    objWebAppInfoDatarow("Allow_Anonymous") = objWebApp.IisSettings(SPUrlZone.Extranet).AllowAnonymous
                    objWebAppInfoDatarow("Authentication_Mode") = objWebApp.IisSettings(SPUrlZone.Extranet).AuthenticationMode.ToString()
                    If objWebApp.IisSettings(SPUrlZone.Extranet).DisableKerberos Then
                        objWebAppInfoDatarow("Authentication_Provider") = "NTLM"
                    Else
                        objWebAppInfoDatarow("Authentication_Provider") = "Kerberos"
                    End If
                    objWebAppInfoDatarow("Host_Name") = objWebApp.GetResponseUri(SPUrlZone.Extranet).Host
                    objWebAppInfoDatarow("Port_Number") = objWebApp.GetResponseUri(SPUrlZone.Extranet).Port
                    objWebAppInfoDatarow("Use_Secure_Sockets_Layer") = objWebApp.GetResponseUri(SPUrlZone.Extranet).AbsoluteUri.ToLower.StartsWith("https://")
                ElseIf objWebApp.IisSettings.ContainsKey(SPUrlZone.Internet) = True Then
                    objWebAppInfoDatarow("Zone") = "Internet"
                    objWebAppInfoDatarow("Allow_Anonymous") = objWebApp.IisSettings(SPUrlZone.Internet).AllowAnonymous
                    objWebAppInfoDatarow("Authentication_Mode") = objWebApp.IisSettings(SPUrlZone.Internet).AuthenticationMode.ToString()
                    If objWebApp.IisSettings(SPUrlZone.Internet).DisableKerberos Then
                        objWebAppInfoDatarow("Authentication_Provider") = "NTLM"
                    Else
                        objWebAppInfoDatarow("Authentication_Provider") = "Kerberos"
                    End If
                    objWebAppInfoDatarow("Host_Name") = objWebApp.GetResponseUri(SPUrlZone.Internet).Host
                    objWebAppInfoDatarow("Port_Number") = objWebApp.GetResponseUri(SPUrlZone.Internet).Port
                    objWebAppInfoDatarow("Use_Secure_Sockets_Layer") = objWebApp.GetResponseUri(SPUrlZone.Internet).AbsoluteUri.ToLower.StartsWith("https://")
                ElseIf objWebApp.IisSettings.ContainsKey(SPUrlZone.Intranet) = True Then
                    objWebAppInfoDatarow("Zone") = "Intranet"
                    objWebAppInfoDatarow("Allow_Anonymous") = objWebApp.IisSettings(SPUrlZone.Intranet).AllowAnonymous
                    objWebAppInfoDatarow("Authentication_Mode") = objWebApp.IisSettings(SPUrlZone.Intranet).AuthenticationMode.ToString()
                    If objWebApp.IisSettings(SPUrlZone.Intranet).DisableKerberos Then
                        objWebAppInfoDatarow("Authentication_Provider") = "NTLM"
                    Else
                        objWebAppInfoDatarow("Authentication_Provider") = "Kerberos"
                    End If
                    objWebAppInfoDatarow("Host_Name") = objWebApp.GetResponseUri(SPUrlZone.Intranet).Host
                    objWebAppInfoDatarow("Port_Number") = objWebApp.GetResponseUri(SPUrlZone.Intranet).Port
                    objWebAppInfoDatarow("Use_Secure_Sockets_Layer") = objWebApp.GetResponseUri(SPUrlZone.Intranet).AbsoluteUri.ToLower.StartsWith("https://")
                End If
                ' The application pool columns are filled for every application, whichever zone
                ' branch ran.
                objWebAppInfoDatarow("Application_Pool_Name") = objWebApp.ApplicationPool.Name.ToString
                objWebAppInfoDatarow("Application_Pool_Status") = objWebApp.ApplicationPool.Status.ToString
                objWebAppInfoDatarow("Identity_Type") = objWebApp.ApplicationPool.CurrentIdentityType.ToString
                objWebAppInfoDatarow("UserName") = objWebApp.ApplicationPool.Username
                objWebAppInfoDatarow("Number_of_Content_Databases") = objWebApp.ContentDatabases.Count
                ' Names are joined with a trailing separator that is then trimmed. For databases
                ' DB1 and DB2 this gives "DB1, DB2, " and then "DB1, DB2".
                Dim strContDb As String = ""
                For Each database As Microsoft.SharePoint.Administration.SPContentDatabase In objWebApp.ContentDatabases
                    strContDb = strContDb + database.Name + ", "
                Next
                If (strContDb <> "" AndAlso strContDb.EndsWith(", ")) Then
                    ' Mid is 1-based, so this keeps everything except the last two characters,
                    ' which are the ", " separator.
                    strContDb = Mid(strContDb, 1, Len(strContDb) - 2)
                End If
                ' With no content databases the loop never runs, so an empty string is stored here
                ' and not DBNull.
                objWebAppInfoDatarow("Content_Databases") = strContDb
                objWebAppInfoDataTable.Rows.Add(objWebAppInfoDatarow)
                Try
                    ' Update sends only the Added row to the database, using the insert command
                    ' set up in the constructor.
                    objWebAppInfoSQLDataAdapter.Update(objWebAppInfoDataTable)
                    If Not objWebAppInfoDatarow Is Nothing Then
                        objWebAppInfoDatarow = Nothing
                    End If
                Finally
                    ' Removing the rows, rather than deleting them, leaves the database
                    ' untouched. It keeps the table empty, also when the insert fails, so the
                    ' next call inserts only its own row.
                    objWebAppInfoDataTable.Rows.Clear()
                End Try
            End If
        Catch ex As Exception
            ' The log entry identifies the application by name and carries the exception message.
            ' The exception is swallowed, so CollectReportData moves on to the next application.
            ErrorLog.ActiveErrorLogWriter.WriteToLog("WebApplicationSummaryDataCollector", "WriteWebApplicationSummaryInfoIntoDB()", New String() {objWebApp.Name, ex.Message})
            reportManager._reportLogWriter.WriteToLog(reportManager.JobID.ToString, reportManager.Url, New String() {"", ex.Message})
        End Try
    End Sub
#End Region
End Class
